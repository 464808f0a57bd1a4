''' <summary>What the window hosting the controls tells them about the host's editing settings.</summary>
Public Interface ITaskAssistantControlHost
    Function UsingClassicSnapping() As Boolean
    Function UsingEditTemplates() As Boolean
End Interface

''' <summary>How a step's layer is found in the map: by the layer's name or by its dataset's name.</summary>
Public Enum enumLayerSearchOption
    LayerName = 0
    DatasetName = 1
    None = 2
End Enum

''' <summary>Whether the first layer found takes a step's layer setting, or every layer found.</summary>
Public Enum enumLayerSearchResults
    FirstMatch = 0
    AllMatches = 1
End Enum

Public Class StepEventArgs
    Inherits EventArgs
    Public Sub New(ByVal stepInfo As StepInfo)
        Me.StepInfo = stepInfo
    End Sub
    Public ReadOnly Property StepInfo As StepInfo
End Class

Public Class StepEditEventArgs
    Inherits EventArgs
    Public Sub New(ByVal stepInfoAfter As StepInfo)
        Me.StepInfoAfter = stepInfoAfter
    End Sub
    Public ReadOnly Property StepInfoAfter As StepInfo
End Class

Public Class StepPropertyEventArgs
    Inherits EventArgs
    Public Sub New(ByVal stepInfo As StepInfo)
        Me.StepInfo = stepInfo
    End Sub
    Public ReadOnly Property StepInfo As StepInfo
End Class

Public Class StepLabelEditEventArgs
    Inherits EventArgs
End Class

Public Class WorkflowEventArgs
    Inherits EventArgs
End Class

Public Class WorkflowXMLEventArgs
    Inherits EventArgs
End Class

Public Class ValidateWorkflowEventArgs
    Inherits EventArgs
    Public Sub New(ByVal errors As List(Of String))
        ValidationErrors = errors
    End Sub
    Public ReadOnly Property ValidationErrors As List(Of String)
End Class

Namespace ArcGIS
    Public Enum enumParameterDialogEditStyle
        None = 0
        TextBox = 1
        ComboBox = 2
    End Enum

    ''' <summary>A host command that asks for a parameter in a dialog may implement this.</summary>
    Public Interface ICommandParams2
        Function GetParameterDialogEditStyle() As enumParameterDialogEditStyle
        Function GetParameterDialogValues() As String
        Function GetParameterDialogText() As String
    End Interface
End Namespace
