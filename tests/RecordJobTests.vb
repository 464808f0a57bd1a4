' Tests recording a step from the live map state. Each test sets layer visibility, selectability,
' the selected item, the editor template or task, snapping and the current tool by hand, then
' reads back the StepInfo the window builds. One test records in template mode and inserts the
' step into the workflow tree. The other switches the ArcMap editor registry value to classic
' mode, reads only StepInfoFromMXD, and removes the value afterwards.
Imports Microsoft.Win32
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports Esri.Apf.Apps.TaskAssistantSDK
Imports TaskAssistantHost

''' <summary>Job 6: recording a step from the live map.</summary>
Public Class RecordJobTests

    ''' <summary>
    ''' Finds a command bar item by the exact type of its command rather than by its caption.
    ''' </summary>
    Private Shared Function ItemOf(ByVal app As Application, ByVal commandType As Type) As CommandItem
        Return app.Document.CommandBars.Items.First(Function(i) i.Command.GetType() Is commandType)
    End Function

    <Fact>
    Public Sub RecordsTheMapTheTemplateAndTheSnapCommandsAfterTheSelectedStep()
        Dim app = SampleHost.Build()
        Dim map As Map = CType(app.Document.FocusMap, Map)
        Dim parcels = CType(SampleHost.FindLayer(map, "Parcels"), FeatureLayer)
        SampleHost.FindLayer(map, "Roads").Visible = False
        CType(SampleHost.FindLayer(map, "Wells"), FeatureLayer).Selectable = False
        app.Document.SelectedItem = parcels
        Dim editor As Editor = SampleHost.Editor(app)
        editor.StartEditing(map)
        editor.CurrentTemplate = parcels.Templates.Items(0)
        app.CurrentTool = ItemOf(app, GetType(PolygonTool))
        ' Executing the snapping command turns point snapping on, which the recorded step must
        ' capture.
        ItemOf(app, GetType(PointSnappingCommand)).Execute()

        Using w = NewWindow(app)
            Dim ta As TaskAssistant = w.TaskAssistantControl
            ' No step is selected yet, so recording shows a message and the workflow keeps its
            ' four steps.
            Assert.Equal(1, Answering(Sub() w.AddStepFromMXDToTaskAssistant(), Reply(DialogResult.OK)))
            Assert.Equal(4, ta.CountSteps)

            ta.TreeView.SelectedNode = StepNode(w, "Show the parcels")
            w.AddStepFromMXDToTaskAssistant()
            Assert.Equal(5, ta.CountSteps)
            Dim recorded As StepInfo = ta.SelectedStep
            ' The recorded step is inserted right after the selected first step and becomes the
            ' selection.
            Assert.Equal(1, ta.TreeView.SelectedNode.Index)
            Assert.Equal("Layers", recorded.DataFrame)
            ' Each change made above shows up on its layer: Roads hidden, Wells unselectable, and
            ' Parcels highlighted as the selected item, while Land's selectability comes back
            ' Unset.
            Assert.Equal(StepInfo.enumChangeState.OFF, recorded.Layers.GetLayer("Roads").Visibility)
            Assert.Equal(StepInfo.enumChangeState.OFF, recorded.Layers.GetLayer("Wells").Selectable)
            Assert.Equal(StepInfo.enumChangeState.ON, recorded.Layers.GetLayer("Parcels").TOCHighlight)
            Assert.Equal(StepInfo.enumChangeState.Unset, recorded.Layers.GetLayer("Land").Selectable)
            ' In template mode the construction tool is stored with the template by its class
            ' GUID, and Commands stays Nothing.
            Assert.Equal({"Parcels", "Residential lot", GetType(PolygonTool).GUID.ToString()}, {recorded.TemplateItem.Layer, recorded.TemplateItem.Template, recorded.TemplateItem.ConstructionTool.Guid})
            Assert.Null(recorded.Commands)
            ' Snapping is captured as named snap commands, and the classic snap agents stay empty.
            Assert.Equal(StepInfo.enumChangeState.ON, recorded.SnapCommands.GetSnapping("Point Snapping"))
            Assert.Empty(recorded.SnapAgents.Names)

            ' With the workflow closed, recording again shows a message and adds no step.
            ta.CloseWorkflow(False)
            Assert.Equal(1, Answering(Sub() w.AddStepFromMXDToTaskAssistant(), Reply(DialogResult.OK)))
            Assert.Equal(0, ta.CountSteps)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutTemplatesRecordsTheTaskTargetLayerClassicSnappingAndTool()
        Dim app = SampleHost.Build()
        Dim map As Map = CType(app.Document.FocusMap, Map)
        Dim parcels = CType(SampleHost.FindLayer(map, "Parcels"), FeatureLayer)
        Dim editor As Editor = SampleHost.Editor(app)
        editor.StartEditing(map)
        editor.ClassicSnapping = True
        editor.CurrentTask = New ReshapeFeatureTask()
        ' Subtype 2 of Parcels is what the target layer later reports as Parcels/Commercial.
        editor.SetCurrentLayer(parcels, 2)
        editor.AddSnapAgent(New IntersectionSnapAgent())
        ' These vertex, edge and end flags come back as ON, OFF and ON on the Parcels layer entry.
        editor.AddSnapAgent(New FeatureSnapAgent With {.FeatureClass = parcels.FeatureClass, .Vertex = True, .Edge = False, .End = True})
        app.CurrentTool = ItemOf(app, GetType(SelectFeaturesTool))

        Registry.SetValue("HKEY_CURRENT_USER\Software\ArcMap\Editor", "UseTemplates", 0)
        Try
            Using w = NewWindow(app)
                w.TaskAssistantControl.TreeView.SelectedNode = StepNode(w, "Show the parcels")
                Dim recorded As StepInfo = w.StepInfoFromMXD
                Assert.Equal("Reshape Feature", recorded.EditTask)
                Assert.Equal("Parcels/Commercial", recorded.TargetLayer.ToString())
                Assert.Null(recorded.TemplateItem)
                Assert.Equal(StepInfo.enumChangeState.ON, recorded.SnapAgents.GetSnapping("Intersection Snap Agent"))
                Dim layer As LayerInfo = recorded.Layers.GetLayer("Parcels")
                Assert.Equal({StepInfo.enumChangeState.ON, StepInfo.enumChangeState.OFF, StepInfo.enumChangeState.ON}, {layer.Vertex, layer.Edge, layer.End})
                ' Roads has no feature snap agent, so its vertex snapping is recorded as OFF.
                Assert.Equal(StepInfo.enumChangeState.OFF, recorded.Layers.GetLayer("Roads").Vertex)
                ' Without templates, the current tool is recorded as a command by type name and
                ' caption, and no snap commands are kept.
                Assert.Equal({"TaskAssistantHost.SelectFeaturesTool", "Select Features"}, {recorded.Commands.Commands(0).msName, recorded.Commands.Commands(0).msCaption})
                Assert.Empty(recorded.SnapCommands.Names)
            End Using
        Finally
            Registry.CurrentUser.OpenSubKey("Software\ArcMap\Editor", True).DeleteValue("UseTemplates")
        End Try
    End Sub

End Class
