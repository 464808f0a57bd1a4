' Stand-in for the host application's API (ESRI.ArcGIS.Editor): the editor with its edit state,
' current template, task and target layer (as in the host, editing starts with a task and the first
' feature layer as target when none is set), snapping environment and template events, kept in
' memory. The host itself is not rebuilt.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Editor

    Public Enum esriEditState
        esriStateNotEditing = 0
        esriStateEditing = 1
    End Enum

    Public Interface IEditor
        ReadOnly Property Map As IMap
        ReadOnly Property EditState As esriEditState
    End Interface

    Public Interface IEditor3
        Inherits IEditor
        Property CurrentTemplate As IEditTemplate
        Property CurrentTask As IEditTask
    End Interface

    Public Interface IEditProperties4
        Property ClassicSnapping As Boolean
    End Interface

    ''' <summary>The layer, and its subtype code, that new features go to.</summary>
    Public Interface IEditLayers
        ReadOnly Property CurrentLayer As IFeatureLayer
        ReadOnly Property CurrentSubtype As Integer
        Sub SetCurrentLayer(ByVal layer As IFeatureLayer, ByVal subtype As Integer)
    End Interface

    Public Interface ISnapEnvironment
        ReadOnly Property SnapAgentCount As Integer
        ReadOnly Property SnapAgent(ByVal index As Integer) As ISnapAgent
        Sub AddSnapAgent(ByVal snapAgent As ISnapAgent)
        Sub RemoveSnapAgent(ByVal index As Integer)
    End Interface

    Public Interface IEditTask
        ReadOnly Property Name As String
    End Interface

    Public Interface ISnapAgent
        ReadOnly Property Name As String
    End Interface

    Public Interface ISnapAgentCategory
        ReadOnly Property Category As String
    End Interface

    ''' <summary>Snaps to the vertices, edges and ends of one feature class's features.</summary>
    Public Interface IFeatureSnapAgent
        Inherits ISnapAgent
        Property FeatureClass As Geodatabase.IFeatureClass
        Property Vertex As Boolean
        Property Edge As Boolean
        Property [End] As Boolean
    End Interface

    Public Class FeatureSnapAgent
        Implements IFeatureSnapAgent

        Public ReadOnly Property Name As String Implements ISnapAgent.Name
            Get
                Return "Feature Snap Agent"
            End Get
        End Property

        Public Property FeatureClass As Geodatabase.IFeatureClass Implements IFeatureSnapAgent.FeatureClass
        Public Property Vertex As Boolean Implements IFeatureSnapAgent.Vertex
        Public Property Edge As Boolean Implements IFeatureSnapAgent.Edge
        Public Property [End] As Boolean Implements IFeatureSnapAgent.End
    End Class

    ''' <summary>The edit templates an event concerns.</summary>
    Public Class TemplatesEventArgs
        Inherits EventArgs
        Public Sub New(ByVal ipTemplates As IArray)
            Templates = ipTemplates
        End Sub
        Public ReadOnly Property Templates As IArray
    End Class

    ''' <summary>
    ''' The host's editor, an extension found by its name. Host actions start and stop editing and
    ''' add, remove or modify edit templates, raising the template events.
    ''' </summary>
    Public Class Editor
        Implements IExtension, IEditor3, IEditProperties4, IEditLayers, ISnapEnvironment

        ''' <summary>
        ''' The real editor extension's name is "ESRI Object Editor". A lookup by name must use this
        ''' constant to find the stub, and it would not find the real editor.
        ''' </summary>
        Public Const ExtensionName As String = "Editor"

        Public Event TemplatesAdded As EventHandler(Of TemplatesEventArgs)
        Public Event TemplatesRemoved As EventHandler(Of TemplatesEventArgs)
        Public Event TemplateModified As EventHandler(Of TemplatesEventArgs)

        Public ReadOnly Property Name As String Implements IExtension.Name
            Get
                Return ExtensionName
            End Get
        End Property

        Public Property Map As IMap Implements IEditor.Map
        Public Property EditState As esriEditState Implements IEditor.EditState
        Public Property CurrentTemplate As IEditTemplate Implements IEditor3.CurrentTemplate
        Public Property CurrentTask As IEditTask Implements IEditor3.CurrentTask
        Public Property ClassicSnapping As Boolean Implements IEditProperties4.ClassicSnapping
        Public ReadOnly Property CurrentLayer As IFeatureLayer Implements IEditLayers.CurrentLayer
        Public ReadOnly Property CurrentSubtype As Integer Implements IEditLayers.CurrentSubtype
        Public ReadOnly Property SnapAgents As New List(Of ISnapAgent)
        ''' <summary>The task editing starts with while none is current (the host's Create New Feature), handed in by the host.</summary>
        Public Property DefaultTask As IEditTask

        Public Sub SetCurrentLayer(ByVal layer As IFeatureLayer, ByVal subtype As Integer) Implements IEditLayers.SetCurrentLayer
            _CurrentLayer = layer
            _CurrentSubtype = subtype
        End Sub

        ''' <summary>
        ''' The real IEditor.StartEditing takes a workspace. This stub takes a map and starts
        ''' editing at once. It checks nothing about the data or the current edit state, so calling
        ''' it while already editing just starts again.
        ''' </summary>
        Public Sub StartEditing(ByVal ipMap As IMap)
            Map = ipMap
            EditState = esriEditState.esriStateEditing
            If CurrentTask Is Nothing Then CurrentTask = DefaultTask
            If CurrentLayer Is Nothing Then
                Dim layers As IEnumLayer = ipMap.Layers(Nothing, True)
                Dim ipLayer As ILayer = layers.Next()
                Do Until ipLayer Is Nothing OrElse TypeOf ipLayer Is IFeatureLayer
                    ipLayer = layers.Next()
                Loop
                SetCurrentLayer(TryCast(ipLayer, IFeatureLayer), 0)
            End If
        End Sub

        ''' <summary>
        ''' The real IEditor.StopEditing takes a flag that says whether to save edits. This stub
        ''' takes none and only changes the state. It keeps the map, task, current layer and
        ''' template.
        ''' </summary>
        Public Sub StopEditing()
            EditState = esriEditState.esriStateNotEditing
        End Sub

        Public ReadOnly Property SnapAgentCount As Integer Implements ISnapEnvironment.SnapAgentCount
            Get
                Return SnapAgents.Count
            End Get
        End Property

        Public ReadOnly Property SnapAgent(ByVal index As Integer) As ISnapAgent Implements ISnapEnvironment.SnapAgent
            Get
                Return SnapAgents(index)
            End Get
        End Property

        Public Sub AddSnapAgent(ByVal snapAgent As ISnapAgent) Implements ISnapEnvironment.AddSnapAgent
            SnapAgents.Add(snapAgent)
        End Sub

        Public Sub RemoveSnapAgent(ByVal index As Integer) Implements ISnapEnvironment.RemoveSnapAgent
            SnapAgents.RemoveAt(index)
        End Sub

        Public Sub AddTemplates(ByVal ParamArray templates() As EditTemplate)
            For Each t As EditTemplate In templates
                CType(t.Layer, FeatureLayer).Templates.Items.Add(t)
            Next
            RaiseEvent TemplatesAdded(Me, New TemplatesEventArgs(ToArray(templates)))
        End Sub

        Public Sub RemoveTemplates(ByVal ParamArray templates() As EditTemplate)
            For Each t As EditTemplate In templates
                CType(t.Layer, FeatureLayer).Templates.Items.Remove(t)
            Next
            RaiseEvent TemplatesRemoved(Me, New TemplatesEventArgs(ToArray(templates)))
        End Sub

        Public Sub ModifyTemplate(ByVal template As EditTemplate, ByVal sNewName As String)
            template.Name = sNewName
            RaiseEvent TemplateModified(Me, New TemplatesEventArgs(ToArray(New EditTemplate() {template})))
        End Sub

        Private Shared Function ToArray(ByVal templates() As EditTemplate) As IArray
            Dim list As New ArrayClass
            For Each t As EditTemplate In templates
                list.Add(t)
            Next
            Return list
        End Function
    End Class

End Namespace
