' Main writes the install folder to the registry key that TAMRegistryHelper reads, so
' WorkflowFolder and the rest resolve to it, then runs a HostWindow over the session built by
' SampleHost. HostWindow embeds frmTaskAssistant as a docked child form. Its menu items all route
' through RunCommand, matched by item text, which either changes the document, map or editor or
' calls one of the assistant's public methods. After each command, and on a 500 ms timer,
' ShowState rebuilds the table-of-contents listing and the status bar text from the session.
Imports Microsoft.Win32
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports Esri.Apf.Apps.TaskAssistantSDK.Arcmap

''' <summary>
''' Starts the sample host session and shows the task assistant window docked in a host window.
''' The optional argument is the install folder (settings, users and workflows); it defaults to
''' this program's folder and is recorded as the install folder in the registry, as an install would.
''' </summary>
Public Module Program
    ''' <summary>
    ''' Windows Forms and the COM-based host objects require a single-threaded apartment.
    ''' </summary>
    <STAThread>
    Public Sub Main(ByVal args() As String)
        ' GetFullPath stores a relative argument as an absolute folder; Registry.SetValue creates
        ' the key if it does not exist.
        Dim sInstallDir As String = If(args.Length > 0, IO.Path.GetFullPath(args(0)), AppDomain.CurrentDomain.BaseDirectory)
        Registry.SetValue("HKEY_LOCAL_MACHINE\" & Esri.Apf.Apps.TaskAssistantSDK.TAMRegistryHelper.KeyPath, "InstallDir", sInstallDir)
        System.Windows.Forms.Application.EnableVisualStyles()
        System.Windows.Forms.Application.Run(New HostWindow(SampleHost.Build()))
    End Sub
End Module

''' <summary>
''' The host's main window: its menus stand for the host's own commands and for the buttons that
''' call the task assistant window's public methods; the table of contents and the status bar
''' show the session's state.
''' </summary>
Public Class HostWindow
    Inherits Form

    Private ReadOnly mApp As ESRI.ArcGIS.Framework.Application
    Private ReadOnly mTaskAssistant As frmTaskAssistant
    Private ReadOnly mToc As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    Private ReadOnly mStatus As New StatusStrip
    Private ReadOnly mStatusText As New ToolStripStatusLabel With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly mTimer As New Timer With {.Interval = 500}

    Public Sub New(ByVal app As ESRI.ArcGIS.Framework.Application)
        mApp = app
        Text = "Map host"
        ClientSize = New Size(900, 650)
        mApp.hWnd = Handle.ToInt32()
        Dim menu As New MenuStrip
        menu.Items.Add(MenuOf("&File", {"New document", "Open Parcels.mxd", "Close document"}))
        menu.Items.Add(MenuOf("&Map", {"Add layer Lakes", "Remove layer Lakes", "Add data frame", "Select features"}))
        menu.Items.Add(MenuOf("&Editor", {"Start editing", "Stop editing", "Classic snapping", "Add template", "Remove template", "Rename template"}))
        menu.Items.Add(MenuOf("&Task Assistant", {"Add step from map", "Validate workflows", "Reset workflows", "Workflow properties", "Update configuration"}))
        mStatus.Items.Add(mStatusText)
        ' TopLevel must be False before a Form can be added to another control's Controls.
        mTaskAssistant = New frmTaskAssistant(mApp, True) With {.TopLevel = False, .FormBorderStyle = FormBorderStyle.None, .Dock = DockStyle.Left, .Width = 340}
        ' Docking is laid out from the end of this list, so the menu and status bar take their
        ' edges first, then the assistant and splitter dock left, and the Fill list takes the
        ' rest; the Fill control must stay first.
        Controls.AddRange({mToc, New Splitter With {.Dock = DockStyle.Left}, mTaskAssistant, mStatus, menu})
        MainMenuStrip = menu
        mTaskAssistant.Show()
        ' Polling catches changes made by the assistant itself, which do not pass through
        ' RunCommand.
        AddHandler mTimer.Tick, Sub() ShowState()
        mTimer.Start()
        ShowState()
    End Sub

    Private Function MenuOf(ByVal sText As String, ByVal items() As String) As ToolStripMenuItem
        Dim m As New ToolStripMenuItem(sText)
        For Each s As String In items
            ' Each loop iteration has its own s, so every item dispatches its own text; renaming
            ' an item here requires the matching Case in RunCommand to change too.
            m.DropDownItems.Add(s, Nothing, Sub(sender, e) RunCommand(s))
        Next
        Return m
    End Function

    Private Sub RunCommand(ByVal sCommand As String)
        Dim doc As ESRI.ArcGIS.ArcMapUI.MxDocument = mApp.Document
        Dim focus As Map = TryCast(doc.FocusMap, Map)
        Dim editor As Editor = SampleHost.Editor(mApp)
        ' parcels is Nothing when there is no focus map, no layer named "Parcels", or it is not a
        ' FeatureLayer; the template cases check for this.
        Dim parcels As FeatureLayer = If(focus Is Nothing, Nothing, TryCast(SampleHost.FindLayer(focus, "Parcels"), FeatureLayer))
        Select Case sCommand
            Case "New document" : doc.CreateNew(New Map("Layers"))
            Case "Open Parcels.mxd" : SampleHost.OpenParcels(mApp)
            Case "Close document" : doc.Close()
            Case "Add layer Lakes" : focus?.AddLayer(New FeatureLayer("Lakes", New ESRI.ArcGIS.Geodatabase.FeatureClass("Lakes", ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon)))
            Case "Remove layer Lakes"
                Dim lakes As ILayer = If(focus Is Nothing, Nothing, SampleHost.FindLayer(focus, "Lakes"))
                If lakes IsNot Nothing Then focus.DeleteLayer(lakes)
            ' The number follows the map count; for example, with one map the new frame is "New
            ' Data Frame 2".
            Case "Add data frame" : doc.AddMap(New Map("New Data Frame " & (doc.Maps.Count + 1).ToString()))
            Case "Select features" : focus?.SelectFeatures()
            Case "Start editing" : If focus IsNot Nothing Then editor.StartEditing(focus)
            Case "Stop editing" : editor.StopEditing()
            Case "Classic snapping" : editor.ClassicSnapping = Not editor.ClassicSnapping
            Case "Add template" : If parcels IsNot Nothing Then editor.AddTemplates(New EditTemplate("Commercial lot", parcels, "{" & GetType(PolygonTool).GUID.ToString() & "}"))
            ' Remove acts on the last template; Rename acts on the first.
            Case "Remove template" : If parcels IsNot Nothing AndAlso parcels.Templates.Count > 0 Then editor.RemoveTemplates(CType(parcels.Templates.Items.Last(), EditTemplate))
            Case "Rename template" : If parcels IsNot Nothing AndAlso parcels.Templates.Count > 0 Then editor.ModifyTemplate(CType(parcels.Templates.Items(0), EditTemplate), parcels.Templates.Items(0).Name & " (renamed)")
            Case "Add step from map" : mTaskAssistant.AddStepFromMXDToTaskAssistant()
            Case "Validate workflows" : mTaskAssistant.ValidateWorkflows()
            Case "Reset workflows" : mTaskAssistant.ResetWorkflows()
            Case "Workflow properties" : mTaskAssistant.WorkflowProperties()
            Case "Update configuration" : mTaskAssistant.UpdateConfiguration()
        End Select
        ' Refreshes at once instead of waiting up to 500 ms for the timer.
        ShowState()
    End Sub

    ''' <summary>The table of contents (focus map marked, layer visibility and selectability, highlighted layers) and the status bar.</summary>
    Private Sub ShowState()
        Dim doc As ESRI.ArcGIS.ArcMapUI.MxDocument = mApp.Document
        Dim lines As New List(Of String) From {doc.Title}
        For Each map As Map In doc.Maps.Items
            lines.Add(If(map Is doc.FocusMap, "> ", "  ") & map.Name)
            ' A Nothing UID with recursive True enumerates every layer, including those inside
            ' group layers.
            Dim layers As IEnumLayer = map.Layers(Nothing, True)
            Dim ipLayer As ILayer = layers.Next()
            Do Until ipLayer Is Nothing
                Dim fl As IFeatureLayer = TryCast(ipLayer, IFeatureLayer)
                ' For example, a visible, selectable, highlighted Parcels layer gives "      [x]
                ' Parcels *".
                lines.Add(String.Format("      [{0}] {1}{2}{3}", If(ipLayer.Visible, "x", " "), ipLayer.Name,
                                        If(fl IsNot Nothing AndAlso Not fl.Selectable, " (not selectable)", ""), If(IsSelected(doc, ipLayer), " *", "")))
                ipLayer = layers.Next()
            Loop
        Next
        Dim editor As Editor = SampleHost.Editor(mApp)
        If editor.EditState = esriEditState.esriStateEditing Then
            lines.Add("Editing: template " & If(editor.CurrentTemplate?.Name, "-") & ", task " & If(editor.CurrentTask?.Name, "-") &
                      ", target " & If(editor.CurrentLayer?.Name, "-") & ", snap agents " & String.Join(", ", editor.SnapAgents.Select(Function(a) a.Name)))
        End If
        lines.Add("Current tool: " & If(mApp.CurrentTool?.Caption, "-"))
        For Each item As ESRI.ArcGIS.Framework.CommandItem In doc.CommandBars.Items.Where(Function(i) i.Command.Checked)
            lines.Add("Checked: " & item.Caption)
        Next
        ' Items are replaced only when the content differs, so the timed refresh does not reset
        ' the list's scroll position and selection on every tick.
        If Not lines.SequenceEqual(mToc.Items.Cast(Of String)) Then
            mToc.Items.Clear()
            mToc.Items.AddRange(lines.ToArray())
        End If
        mStatusText.Text = mApp.StatusBar.Message(0)
    End Sub

    Private Shared Function IsSelected(ByVal doc As ESRI.ArcGIS.ArcMapUI.MxDocument, ByVal ipLayer As ILayer) As Boolean
        ' SelectedItem is either a single layer or a set of items; the set is walked from Reset
        ' until Next returns Nothing.
        If doc.SelectedItem Is ipLayer Then Return True
        Dim items As ESRI.ArcGIS.esriSystem.ISet = TryCast(doc.SelectedItem, ESRI.ArcGIS.esriSystem.ISet)
        If items Is Nothing Then Return False
        items.Reset()
        Dim o As Object = items.Next()
        Do Until o Is Nothing
            If o Is ipLayer Then Return True
            o = items.Next()
        Loop
        Return False
    End Function
End Class
