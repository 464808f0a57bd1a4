' Drives the Task Assistant window as a user would, by selecting a step node and pressing Enter,
' then checks what execution did to the sample host's editor, tools, snapping, layers and focus
' map. Tests that change the ArcMap editor registry value remove it in a Finally block, so later
' tests run in template mode. The step order and lock rules are read back through the history
' list, which gains one entry for each step that actually ran. Autoloading is checked against
' workflow files written to a throwaway install folder.
Imports System.IO
Imports Microsoft.Win32
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports Esri.Apf.Apps.TaskAssistantSDK
Imports TaskAssistantHost

''' <summary>The workflow tree and step execution, as the window joins them.</summary>
Public Class ExecutionTests

    ''' <summary>
    ''' Enter on the tree acts on whichever node is selected, so the node must be selected before
    ''' the key press.
    ''' </summary>
    Private Shared Sub Execute(ByVal w As Esri.Apf.Apps.TaskAssistantSDK.Arcmap.frmTaskAssistant, ByVal sStep As String)
        w.TaskAssistantControl.TreeView.SelectedNode = StepNode(w, sStep)
        Press(w.TaskAssistantControl.TreeView, Keys.Enter)
    End Sub

    <Fact>
    Public Sub ExecutingSetsTemplateToolSnapCommandsCommandsAndFocusMap()
        Dim app = SampleHost.Build()
        Dim editor As Editor = SampleHost.Editor(app)
        editor.StartEditing(app.Document.FocusMap)
        Dim task As IEditTask = editor.CurrentTask
        Using w = NewWindow(app)
            Dim executed As New List(Of String)
            ' StepExecuted fires once for each step that runs, so the list records the execution
            ' order that the test checks at the end.
            AddHandler w.StepInfoExecute1.StepExecuted, Sub(s, e) executed.Add(e.StepInfo.Name)

            Execute(w, "Draw a residential lot")
            Assert.Equal("Residential lot", editor.CurrentTemplate.Name)
            Assert.Equal("Polygon", app.CurrentTool.Caption)
            Assert.True(app.Document.CommandBars.Items.Single(Function(i) i.Caption = "Point Snapping").Command.Checked)
            Assert.Same(task, editor.CurrentTask)

            Execute(w, "Select the new lot")
            Assert.Equal("Select Features", app.CurrentTool.Caption)
            Execute(w, "Check the inset")
            Assert.Equal("Inset", app.Document.FocusMap.Name)
            Assert.True(app.Document.CommandBars.Items.Single(Function(i) i.Caption = "Zoom &In").Command.Checked)
            Assert.Equal({"Draw a residential lot", "Select the new lot", "Check the inset"}, executed)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutTemplatesExecutingSetsTaskTargetLayerAndClassicSnapping()
        Dim app = SampleHost.Build()
        Dim editor As Editor = SampleHost.Editor(app)
        editor.StartEditing(app.Document.FocusMap)
        editor.CurrentTask = New ReshapeFeatureTask()
        editor.ClassicSnapping = True
        ' A UseTemplates value of 0 switches execution to the classic path: task, target layer and
        ' subtype, and snap agents, instead of templates and snap commands.
        Registry.SetValue("HKEY_CURRENT_USER\Software\ArcMap\Editor", "UseTemplates", 0)
        Try
            Using w = NewWindow(app)
                Execute(w, "Draw a residential lot")
                Assert.Equal("Create New Feature", editor.CurrentTask.Name)
                ' The target is the Parcels layer with subtype 1, compared as strings.
                Assert.Equal({"Parcels", "1"}, {editor.CurrentLayer.Name, editor.CurrentSubtype.ToString()})
                Assert.Null(editor.CurrentTemplate)
                Assert.Contains("Intersection Snap Agent", editor.SnapAgents.Select(Function(a) a.Name))
                Dim fsa As IFeatureSnapAgent = editor.SnapAgents.OfType(Of IFeatureSnapAgent).Single()
                Assert.Same(CType(SampleHost.FindLayer(editor.Map, "Parcels"), IFeatureLayer).FeatureClass, fsa.FeatureClass)
                ' Vertex and edge snapping are on and end snapping is off for the single feature
                ' snap agent, which must point at the Parcels feature class itself.
                Assert.Equal({True, True, False}, {fsa.Vertex, fsa.Edge, fsa.End})
            End Using
        Finally
            ' Removed even when an assert fails, so other tests run in template mode.
            Registry.CurrentUser.OpenSubKey("Software\ArcMap\Editor", True).DeleteValue("UseTemplates")
        End Try
    End Sub

    <Fact>
    Public Sub StepOrderAndLockedStepsRefuseToRun()
        Using w = NewWindow(SampleHost.Build())
            Dim ta As TaskAssistant = w.TaskAssistantControl
            ' With order enforced, running the last step before the first is refused and leaves no
            ' history entry.
            ta.EnforceStepOrder = True
            Execute(w, "Check the inset")
            Assert.Equal(0, w.lvwHistory.Items.Count)
            Execute(w, "Show the parcels")
            Assert.Equal(1, w.lvwHistory.Items.Count)

            ta.EnforceStepOrder = False
            ' With locking on, a step that has already run cannot run again, while a step that has
            ' not run still can, whatever the order.
            ta.LockSteps = True
            Execute(w, "Show the parcels")
            Assert.Equal(1, w.lvwHistory.Items.Count)
            Execute(w, "Check the inset")
            Assert.Equal(2, w.lvwHistory.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ALayerIsFoundByItsDatasetNameWhenNoLayerHasTheName()
        Dim app = SampleHost.Build()
        Using w = NewWindow(app)
            Dim s As New StepInfo With {.Name = "Hide the land parcels"}
            ' No layer is named LandParcels, so the first search finds Parcels through its dataset
            ' name, and Wells must be left untouched.
            s.Layers = New StepLayerInfo("Layers", New ArrayList From {New LayerInfo("LandParcels") With {.Visibility = StepInfo.enumChangeState.OFF}})
            w.TaskAssistantControl.TreeView.SelectedNode = StepNode(w, "Check the inset")
            ' The new step becomes the selected node, which is why the Enter below runs it.
            w.TaskAssistantControl.AddNewStep(s)
            Press(w.TaskAssistantControl.TreeView, Keys.Enter)
            Assert.False(SampleHost.FindLayer(app.Document.FocusMap, "Parcels").Visible)
            Assert.True(SampleHost.FindLayer(app.Document.FocusMap, "Wells").Visible)

            ' With the second search turned off, the name no longer resolves, so asking for ON
            ' changes nothing and Parcels stays hidden.
            w.StepInfoExecute1.SecondSearchOption = enumLayerSearchOption.None
            s.Layers.GetLayer("LandParcels").Visibility = StepInfo.enumChangeState.ON
            Press(w.TaskAssistantControl.TreeView, Keys.Enter)
            Assert.False(SampleHost.FindLayer(app.Document.FocusMap, "Parcels").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub AutoloadTakesExactlyTheWorkflowsThatNameTheDocument()
        Dim sInstall As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim sFolder As String = Path.Combine(sInstall, "Data", "Workflows")
        Directory.CreateDirectory(sFolder)
        File.WriteAllText(Path.Combine(sFolder, "a.xml"), "<Workflow Name=""A""><AutoLoad><Document>Other.mxd</Document><Document>PARCELS.MXD</Document></AutoLoad><Steps/></Workflow>")
        File.WriteAllText(Path.Combine(sFolder, "b.xml"), "<Workflow Name=""B""><AutoLoad><Document>Roads.mxd</Document></AutoLoad><Steps/></Workflow>")
        Using InstallKey(sInstall, True)
            Dim ta As New TaskAssistant
            ' Called twice: matching ignores case (PARCELS.MXD matches Parcels.mxd), B names a
            ' different document, and the second call must not add A again.
            ta.AutoLoadWorkflows("Parcels.mxd", False)
            ta.AutoLoadWorkflows("Parcels.mxd", False)
            Assert.Equal({"A"}, ta.TreeView.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        End Using
        Directory.Delete(sInstall, True)
    End Sub

End Class
