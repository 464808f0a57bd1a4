' Build assembles the sample session in a fixed order: extensions first, then category
' registrations and command-bar items, then toolboxes and the default database, and opening
' Parcels.mxd through OpenParcels last. Editor and FindLayer are lookups that callers use on the
' finished session. The HostCommand subclasses and the edit and snap classes carry ProgId and Guid
' attributes, which command names and the Parcels edit template read back.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' Puts a small sample session of the host application in place: the document Parcels.mxd with
''' two data frames, the editor, the task assistant extension (switched on), host commands, a tool,
''' a construction tool, edit tasks, a snap agent and a snap command registered in their component
''' categories, and geoprocessing toolboxes.
''' </summary>
Public Module SampleHost
    ''' <summary>
    ''' These four strings are the category keys that Build unregisters and then registers into.
    ''' SnapAgentsCategory is the same string that MakeSnapAgent enumerates, so
    ''' IntersectionSnapAgent registered here is what that class instantiates.
    ''' </summary>
    Public Const CommandsCategory As String = "{B56A7C42-83D4-11D2-A2E9-080009B6F22B}"
    Public Const EditTasksCategory As String = "{58122E50-D89C-11D2-9F25-00C04F6BC979}"
    Public Const PolygonToolsCategory As String = "{D0567AD9-3F8D-4C51-8DEF-4321DB00C15C}"
    Public Const SnapAgentsCategory As String = "{5844F9F6-DC03-11D2-9F26-00C04F6BC979}"
    Public Const TaskAssistantExtension As String = "{A9B14990-7D97-4fd6-9717-7017700F386E}"

    ''' <summary>The sample session; the task assistant extension is enabled unless bTaskAssistantOn is False.</summary>
    Public Function Build(Optional ByVal bTaskAssistantOn As Boolean = True) As Application
        Dim app As New Application
        ' The editor's default task is a CreateNewFeatureTask instance, and that same class is
        ' also registered in EditTasksCategory below.
        app.Extensions.Add(New ESRI.ArcGIS.Editor.Editor() With {.DefaultTask = New CreateNewFeatureTask()})
        ' The extension is added whether bTaskAssistantOn is True or False; only its state
        ' differs, so Build(False) still has two extensions.
        app.Extensions.Add(New Extension("Task Assistant", TaskAssistantExtension, If(bTaskAssistantOn, esriExtensionState.esriESEnabled, esriExtensionState.esriESDisabled)))

        ' Every category is passed to Unregister before any Register call runs.
        For Each sCategory As String In {CommandsCategory, EditTasksCategory, PolygonToolsCategory, SnapAgentsCategory}
            ComponentCategoryManager.Unregister(sCategory)
        Next
        ComponentCategoryManager.Register(CommandsCategory, GetType(ZoomInCommand), GetType(SelectFeaturesTool))
        ComponentCategoryManager.Register(EditTasksCategory, GetType(CreateNewFeatureTask), GetType(ReshapeFeatureTask))
        ' PolygonTool is registered only under PolygonToolsCategory, not CommandsCategory.
        ComponentCategoryManager.Register(PolygonToolsCategory, GetType(PolygonTool))
        ComponentCategoryManager.Register(SnapAgentsCategory, GetType(IntersectionSnapAgent))
        ' All four commands go on the command bars, including PointSnappingCommand, which is
        ' registered in none of the categories above.
        For Each cmd As ESRI.ArcGIS.SystemUI.ICommand In New ESRI.ArcGIS.SystemUI.ICommand() {New ZoomInCommand(), New SelectFeaturesTool(), New PolygonTool(), New PointSnappingCommand()}
            app.Document.CommandBars.Items.Add(New CommandItem(cmd))
        Next

        ' These two function tools hang off the application. The SplitParcel model tool is
        ' reachable only through DefaultDatabase.Toolboxes.
        app.Toolboxes.Add(New GPToolbox("Analysis Tools", "analysis",
            New GPTool("Buffer", "Buffer", "Buffers features by a distance.", "Proximity", esriGPToolType.esriGPFunctionTool),
            New GPTool("Clip", "Clip", "Clips features by a polygon.", "Extract", esriGPToolType.esriGPFunctionTool)))
        ' The next line dereferences DefaultDatabase, so it must be assigned first.
        app.DefaultDatabase = New Workspace()
        app.DefaultDatabase.Toolboxes.Add(New GPToolbox("Parcel Models", "", New GPTool("SplitParcel", "Split Parcel", "Splits a parcel in two.", "Parcels", esriGPToolType.esriGPModelTool)))

        OpenParcels(app)
        Return app
    End Function

    ''' <summary>Opens Parcels.mxd: data frame Layers (Wells, Roads, and Parcels inside the group Land) and data frame Inset (Roads).</summary>
    Public Sub OpenParcels(ByVal app As Application)
        Dim parcelClass As New FeatureClass("LandParcels", esriGeometryType.esriGeometryPolygon)
        ' BaseEditor.TargetLayerSubtype looks up the editor's current subtype code in this table.
        ' Code 2 yields "Commercial", and a code not added here yields "".
        parcelClass.Subtypes.Add(1, "Residential")
        parcelClass.Subtypes.Add(2, "Commercial")
        Dim parcels As New FeatureLayer("Parcels", parcelClass)
        ' The tool id is PolygonTool's Guid attribute wrapped in braces, the same braced form that
        ' GetCommandItem builds with "B".
        parcels.Templates.Items.Add(New EditTemplate("Residential lot", parcels, "{" & GetType(PolygonTool).GUID.ToString() & "}"))
        ' Only Wells is given a renderer.
        Dim wells As New FeatureLayer("Wells", New FeatureClass("Wells", esriGeometryType.esriGeometryPoint)) With {.Renderer = New SimpleRenderer()}
        Dim roads As New FeatureLayer("Roads", New FeatureClass("Roads", esriGeometryType.esriGeometryPolyline))
        ' Each map gets its own Roads layer over its own FeatureClass, so a Roads layer found in
        ' Layers is a different object from the one in Inset. Parcels sits inside the group Land
        ' rather than directly in the map.
        app.Document.Open("Parcels.mxd", "", New Map("Layers", wells, roads, New GroupLayer("Land", parcels)),
                          New Map("Inset", New FeatureLayer("Roads", New FeatureClass("Roads", esriGeometryType.esriGeometryPolyline))))
    End Sub

    Public Function Editor(ByVal app As Application) As ESRI.ArcGIS.Editor.Editor
        ' CType throws when the extension found has another type, whereas the stubs use TryCast,
        ' which gives Nothing.
        Return CType(app.FindExtensionByName(ESRI.ArcGIS.Editor.Editor.ExtensionName), ESRI.ArcGIS.Editor.Editor)
    End Function

    Public Function FindLayer(ByVal map As IMap, ByVal sName As String) As ILayer
        ' The second argument True makes the enumeration descend into group layers, which is how
        ' FindLayer(map, "Parcels") reaches the layer inside Land.
        Dim layers As IEnumLayer = map.Layers(Nothing, True)
        Dim ipLayer As ILayer = layers.Next()
        ' The loop returns the first layer in enumeration order whose name matches, or Nothing
        ' once the enumeration is exhausted.
        Do Until ipLayer Is Nothing OrElse ipLayer.Name = sName
            ipLayer = layers.Next()
        Loop
        Return ipLayer
    End Function
End Module

''' <summary>A host command: clicking it toggles its checked state and reports on the status bar.</summary>
Public MustInherit Class HostCommand
    Implements ESRI.ArcGIS.SystemUI.ICommand

    Protected Sub New(ByVal sCategory As String, ByVal sCaption As String)
        Category = sCategory
        Caption = sCaption
    End Sub

    Public Property Checked As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
    Public ReadOnly Property Category As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
    Public ReadOnly Property Caption As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption

    Public ReadOnly Property Name As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            ' The name is looked up by the concrete subclass type, so each subclass reports its
            ' own ProgId.
            Return ComponentCategoryManager.ProgIdOf(Me.GetType())
        End Get
    End Property

    Public ReadOnly Property Message As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
        Get
            ' For example, "Zoom &In" in category "View" gives "Zoom In (View)"; the ampersand
            ' only marks the access key.
            Return Caption.Replace("&", "") & " (" & Category & ")"
        End Get
    End Property

    Public Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        ' OnClick only toggles Checked, so a second click restores the previous state.
        Checked = Not Checked
    End Sub
End Class

<ProgId("TaskAssistantHost.ZoomInCommand"), Guid("6C2BF1C3-5E3A-4E55-9C2E-1E0A4C7A0A01")>
Public Class ZoomInCommand
    Inherits HostCommand
    Public Sub New()
        MyBase.New("View", "Zoom &In")
    End Sub
End Class

''' <summary>
''' Although it implements ITool, this class is registered under CommandsCategory beside
''' ZoomInCommand.
''' </summary>
<ProgId("TaskAssistantHost.SelectFeaturesTool"), Guid("6C2BF1C3-5E3A-4E55-9C2E-1E0A4C7A0A02")>
Public Class SelectFeaturesTool
    Inherits HostCommand
    Implements ESRI.ArcGIS.SystemUI.ITool
    Public Sub New()
        MyBase.New("Selection", "Select Features")
    End Sub
End Class

''' <summary>
''' OpenParcels reads this Guid attribute into the Residential lot edit template.
''' </summary>
<ProgId("TaskAssistantHost.PolygonTool"), Guid("8f79967b-66a0-4a1c-b884-f44bc7e26921")>
Public Class PolygonTool
    Inherits HostCommand
    Implements ESRI.ArcGIS.SystemUI.ITool
    Public Sub New()
        MyBase.New("Construction", "Polygon")
    End Sub
End Class

''' <summary>
''' This command is on the command bars but is registered in no category.
''' </summary>
<ProgId("TaskAssistantHost.PointSnappingCommand"), Guid("551d91bf-8145-44b8-9641-b21601467ef7")>
Public Class PointSnappingCommand
    Inherits HostCommand
    Public Sub New()
        MyBase.New("Snapping", "Point Snapping")
    End Sub
End Class

<ProgId("TaskAssistantHost.CreateNewFeatureTask"), Guid("6C2BF1C3-5E3A-4E55-9C2E-1E0A4C7A0A05")>
Public Class CreateNewFeatureTask
    Implements ESRI.ArcGIS.Editor.IEditTask
    ''' <summary>
    ''' The name is fixed by the property initializer.
    ''' </summary>
    Public ReadOnly Property Name As String = "Create New Feature" Implements ESRI.ArcGIS.Editor.IEditTask.Name
End Class

<ProgId("TaskAssistantHost.ReshapeFeatureTask"), Guid("6C2BF1C3-5E3A-4E55-9C2E-1E0A4C7A0A06")>
Public Class ReshapeFeatureTask
    Implements ESRI.ArcGIS.Editor.IEditTask
    Public ReadOnly Property Name As String = "Reshape Feature" Implements ESRI.ArcGIS.Editor.IEditTask.Name
End Class

''' <summary>
''' MakeSnapAgent can create this class through its implicit parameterless constructor, and it keys
''' the instance by Name, "Intersection Snap Agent".
''' </summary>
<ProgId("TaskAssistantHost.IntersectionSnapAgent"), Guid("6C2BF1C3-5E3A-4E55-9C2E-1E0A4C7A0A07")>
Public Class IntersectionSnapAgent
    Implements ESRI.ArcGIS.Editor.ISnapAgent, ESRI.ArcGIS.Editor.ISnapAgentCategory
    Public ReadOnly Property Name As String = "Intersection Snap Agent" Implements ESRI.ArcGIS.Editor.ISnapAgent.Name
    Public ReadOnly Property Category As String = "Topology" Implements ESRI.ArcGIS.Editor.ISnapAgentCategory.Category
End Class
