' Stand-in for the framework library (Esri.Apf.ArcGIS.Editing): the host editor's state, target
' layer and snapping, and the snap agents registered in the host's snap agent category.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace Esri.Apf.ArcGIS.Editing

    ''' <summary>The host editor (found by its name): edit state, target layer and subtype.</summary>
    Public Class BaseEditor

        Public Sub New(ByVal ipApp As ESRI.ArcGIS.Framework.IApplication)
            Editor = TryCast(ipApp.FindExtensionByName(ESRI.ArcGIS.Editor.Editor.ExtensionName), IEditor3)
        End Sub

        Public ReadOnly Property Editor As IEditor3

        Public ReadOnly Property IsEditing As Boolean
            Get
                Return Editor IsNot Nothing AndAlso Editor.EditState = esriEditState.esriStateEditing
            End Get
        End Property

        Public ReadOnly Property TargetLayer As ILayer
            Get
                Dim ipLayers As IEditLayers = TryCast(Editor, IEditLayers)
                If ipLayers Is Nothing Then Return Nothing
                Return ipLayers.CurrentLayer
            End Get
        End Property

        ''' <summary>The name of the current subtype in the target layer's feature class; "" when it has none.</summary>
        Public ReadOnly Property TargetLayerSubtype As String
            Get
                Dim ipLayers As IEditLayers = TryCast(Editor, IEditLayers)
                If ipLayers Is Nothing OrElse ipLayers.CurrentLayer Is Nothing Then Return ""
                Dim ipSubtypes As ISubtypes = TryCast(ipLayers.CurrentLayer.FeatureClass, ISubtypes)
                If ipSubtypes Is Nothing OrElse ipSubtypes.Subtypes Is Nothing Then Return ""
                Dim sName As String = Nothing
                If ipSubtypes.Subtypes.TryGetValue(ipLayers.CurrentSubtype, sName) Then Return sName
                Return ""
            End Get
        End Property

    End Class

    ''' <summary>The snap agents of the host editor's snap environment.</summary>
    Public Class Snapping
        Private ReadOnly mEnvironment As ISnapEnvironment

        Public Sub New(ByVal ipApp As ESRI.ArcGIS.Framework.IApplication)
            mEnvironment = TryCast(ipApp.FindExtensionByName(ESRI.ArcGIS.Editor.Editor.ExtensionName), ISnapEnvironment)
        End Sub

        ''' <summary>The editor's snap agent called sName, or Nothing.</summary>
        Public ReadOnly Property SnapAgent(ByVal sName As String) As ISnapAgent
            Get
                If mEnvironment Is Nothing Then Return Nothing
                For i As Integer = 0 To mEnvironment.SnapAgentCount - 1
                    If mEnvironment.SnapAgent(i).Name = sName Then Return mEnvironment.SnapAgent(i)
                Next
                Return Nothing
            End Get
        End Property

        ''' <summary>The vertex, edge and end flags of the feature snap agent of the layer's feature class; False when it has none.</summary>
        Public Function FeatureSnapAgentProperties(ByVal ipFeatureLayer As IFeatureLayer, ByRef bVertex As Boolean, ByRef bEdge As Boolean, ByRef bEnd As Boolean) As Boolean
            If mEnvironment Is Nothing OrElse ipFeatureLayer Is Nothing Then Return False
            For i As Integer = 0 To mEnvironment.SnapAgentCount - 1
                Dim ipAgent As IFeatureSnapAgent = TryCast(mEnvironment.SnapAgent(i), IFeatureSnapAgent)
                If ipAgent IsNot Nothing AndAlso ipAgent.FeatureClass Is ipFeatureLayer.FeatureClass Then
                    bVertex = ipAgent.Vertex
                    bEdge = ipAgent.Edge
                    bEnd = ipAgent.End
                    Return True
                End If
            Next
            Return False
        End Function

    End Class

    ''' <summary>A snap agent registered in the host's snap agent category: its name, class and one instance.</summary>
    Public Class SnapAgentWrapper

        Public Sub New(ByVal ipAgent As ISnapAgent)
            SnapAgent = ipAgent
        End Sub

        Public ReadOnly Property SnapAgent As ISnapAgent

        Public ReadOnly Property Name As String
            Get
                Return SnapAgent.Name
            End Get
        End Property

    End Class

    ''' <summary>Every snap agent class registered in the host's snap agent category, keyed by agent name.</summary>
    Public Class MakeSnapAgent
        Private Const SnapAgentCategory As String = "{5844F9F6-DC03-11D2-9F26-00C04F6BC979}"
        Private ReadOnly mAgents As New Hashtable

        Public Sub New()
            For Each t As Type In ComponentCategoryManager.ClassesInCategory(SnapAgentCategory)
                If Not GetType(ISnapAgent).IsAssignableFrom(t) OrElse t.GetConstructor(Type.EmptyTypes) Is Nothing Then Continue For
                Dim wrapper As New SnapAgentWrapper(CType(Activator.CreateInstance(t), ISnapAgent))
                mAgents(wrapper.Name) = wrapper
            Next
        End Sub

        Public ReadOnly Property SnapAgents As IDictionary
            Get
                Return mAgents
            End Get
        End Property

    End Class

End Namespace
