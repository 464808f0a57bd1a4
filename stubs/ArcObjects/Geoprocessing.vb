' Stand-in for the host application's API (ESRI.ArcGIS.Geoprocessing): toolboxes and their tools,
' kept in memory. The host itself is not rebuilt.
Namespace ESRI.ArcGIS.Geoprocessing

    Public Enum esriGPToolType
        esriGPFunctionTool
        esriGPModelTool
        esriGPScriptTool
        esriGPCustomTool
    End Enum

    Public Interface IGPToolbox2
        ReadOnly Property [Alias] As String
        ReadOnly Property DisplayName As String
        ReadOnly Property Tools As IEnumGPTool
    End Interface

    Public Interface IEnumGPTool
        Function [Next]() As IGPTool
    End Interface

    Public Interface IGPTool
        ReadOnly Property Name As String
        ReadOnly Property DisplayName As String
        ReadOnly Property Description As String
        ReadOnly Property ToolCategory As String
        ReadOnly Property ToolType As esriGPToolType
    End Interface

    ''' <summary>What holds toolboxes: the application's geoprocessing environment or a workspace.</summary>
    Public Interface IToolboxContainer
        ReadOnly Property Toolboxes As List(Of IGPToolbox2)
    End Interface

    Public Class GPToolbox
        Implements IGPToolbox2

        Public Sub New(ByVal sDisplayName As String, ByVal sAlias As String, ByVal ParamArray tools() As GPTool)
            DisplayName = sDisplayName
            [Alias] = sAlias
            Items.AddRange(tools)
        End Sub

        Public ReadOnly Property [Alias] As String Implements IGPToolbox2.Alias
        Public ReadOnly Property DisplayName As String Implements IGPToolbox2.DisplayName
        Public ReadOnly Property Items As New List(Of GPTool)

        ''' <summary>
        ''' Each read returns a fresh enumerator that starts at the first tool. The stub's
        ''' IEnumGPTool has no Reset, unlike ArcObjects', so a walk restarts only by reading Tools
        ''' again.
        ''' </summary>
        Public ReadOnly Property Tools As IEnumGPTool Implements IGPToolbox2.Tools
            Get
                Return New EnumGPTool(Items.GetEnumerator())
            End Get
        End Property
    End Class

    Friend Class EnumGPTool
        Implements IEnumGPTool
        Private mTools As List(Of GPTool).Enumerator

        Public Sub New(ByVal tools As List(Of GPTool).Enumerator)
            mTools = tools
        End Sub

        Public Function [Next]() As IGPTool Implements IEnumGPTool.Next
            If mTools.MoveNext() Then Return mTools.Current
            Return Nothing
        End Function
    End Class

    Public Class GPTool
        Implements IGPTool

        Public Sub New(ByVal sName As String, ByVal sDisplayName As String, ByVal sDescription As String, ByVal sToolCategory As String, ByVal eToolType As esriGPToolType)
            Name = sName
            DisplayName = sDisplayName
            Description = sDescription
            ToolCategory = sToolCategory
            ToolType = eToolType
        End Sub

        Public ReadOnly Property Name As String Implements IGPTool.Name
        Public ReadOnly Property DisplayName As String Implements IGPTool.DisplayName
        Public ReadOnly Property Description As String Implements IGPTool.Description
        Public ReadOnly Property ToolCategory As String Implements IGPTool.ToolCategory
        Public ReadOnly Property ToolType As esriGPToolType Implements IGPTool.ToolType
    End Class

End Namespace
