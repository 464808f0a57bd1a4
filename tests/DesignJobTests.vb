' Drives a host window built by SampleHost through designing a workflow, checking the toolbar
' switches, the Designer tab's step grid and the step tree against the control's WorkflowItem.
' Each test builds its own window inside a Using block, so the window is disposed even when an
' assertion fails. The first test runs through the switches, a new step, a grid edit, an undo,
' closing the workflow and a delete in one fixed order, and each assertion depends on the state
' the steps before it left. The other two tests load a workflow file and switch the control's
' Mode, then check the toolbar, the label and the tab pages.
Imports System.IO
Imports Esri.Apf.Apps.TaskAssistantSDK
Imports Esri.Apf.Apps.TaskAssistantSDK.Arcmap
Imports TaskAssistantHost

''' <summary>Job 5: designing a workflow in the Designer tab and the tree.</summary>
Public Class DesignJobTests

    <Fact>
    Public Sub SwitchesNewStepsGridEditsResetAndDelete()
        Using w = NewWindow(SampleHost.Build())
            Dim ta As TaskAssistant = w.TaskAssistantControl
            Dim wf As WorkflowItem = ta.WorkflowItem
            ' After one click on each button, the WorkflowItem reads LogHistory off and the other
            ' three switches on, so the buttons write straight into the loaded workflow.
            For Each button In {w.tbtnLogHistory, w.tbtnLockStep, w.tbtnEvaluate, w.tbtnEnforceOrder}
                Click(button)
            Next
            Assert.Equal({False, True, True, True}, {wf.LogHistory, wf.LockSteps, wf.EvaluateSteps, wf.EnforceStepOrder})

            ' Windows Forms gives focus only to a visible control, so the window is shown before
            ' the grid is focused for the key presses below.
            w.Show()
            w.tabTaskAssistant.SelectedTab = w.tabDesigner
            ta.TreeView.SelectedNode = StepNode(w, "Show the parcels")
            w.StepPropertyGrid2.Focus()
            ' Ctrl+N inserts the new step right after the selected one. If "Show the parcels" is
            ' at index 1, the new node lands at index 2, and the sample's step count goes to 5.
            Press(w, Keys.Control Or Keys.N)
            Assert.Equal(5, ta.CountSteps)
            Assert.Equal(ta.TreeView.SelectedNode.Index, StepNode(w, "Show the parcels").Index + 1)

            Dim shown As StepInfo = w.StepDesigner.SelectedStep
            Dim grid As PropertyGrid = w.StepDesigner.Controls.OfType(Of PropertyGrid).Single()
            ' Setting Name through TypeDescriptor changes the step but raises no grid event.
            ' OnPropertyValueChanged is therefore invoked by reflection, as if the user had edited
            ' the grid, with "New Step" as the old value that Ctrl+Z brings back below.
            ComponentModel.TypeDescriptor.GetProperties(shown)("Name").SetValue(shown, "Trace the fence")
            GetType(PropertyGrid).GetMethod("OnPropertyValueChanged", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, {New PropertyValueChangedEventArgs(grid.SelectedGridItem, "New Step")})
            Assert.Equal("Trace the fence", ta.TreeView.SelectedNode.Text)

            w.StepPropertyGrid2.Focus()
            ' The undo restores both the tree node's text and the step shown in the designer, so
            ' the two stay in step.
            Press(w, Keys.Control Or Keys.Z)
            Assert.Equal("New Step", ta.TreeView.SelectedNode.Text)
            Assert.Equal("New Step", w.StepDesigner.SelectedStep.Name)

            ' Even with the workflow closed, Ctrl+N still adds a step, giving a count of 1. Delete
            ' on the tree then removes it and leaves the designer with no step.
            ta.CloseWorkflow(False)
            w.StepPropertyGrid2.Focus()
            Press(w, Keys.Control Or Keys.N)
            Assert.Equal(1, ta.CountSteps)
            Assert.Equal("New Step", w.StepDesigner.SelectedStep.Name)
            Press(ta.TreeView, Keys.Delete)
            Assert.Equal(0, ta.CountSteps)
            Assert.Null(w.StepDesigner.SelectedStep)
        End Using
    End Sub

    <Fact>
    Public Sub ALoadedWorkflowSetsTheSwitches()
        Using w = NewWindow(SampleHost.Build())
            ' A random file name in the temp folder keeps separate runs from sharing the file. It
            ' is deleted straight after loading, so the switches and the label below are what the
            ' load itself set.
            Dim sFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
            File.WriteAllText(sFile, "<Workflow Name=""Audit"" LogHistory=""false"" LockSteps=""true"" EvaluateSteps=""false"" EnforceStepOrder=""true""><Steps/></Workflow>")
            w.TaskAssistantControl.LoadWorkflowFile(sFile)
            File.Delete(sFile)
            ' The toolbar's checked states follow the file's false, true, false, true attributes
            ' in order. The label shows the file name without its folder.
            Assert.Equal({False, True, False, True}, {w.tbtnLogHistory.Checked, w.tbtnLockStep.Checked, w.tbtnEvaluate.Checked, w.tbtnEnforceOrder.Checked})
            Assert.Equal(Path.GetFileName(sFile), w.lblWorkflow.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ChangingTheModeRemovesAndRestoresTheDesignerTab()
        Using w = NewWindow(SampleHost.Build())
            ' A lambda rather than a stored array, so each call reads the tab pages as they are at
            ' that moment.
            Dim tabs = Function() w.tabTaskAssistant.TabPages.Cast(Of TabPage).Select(Function(t) t.Name).ToArray()
            w.tabTaskAssistant.SelectedTab = w.tabProperties
            ' ExecuteOnly removes tabDesigner, and the selected Properties tab stays selected.
            w.TaskAssistantControl.Mode = TaskAssistant.enumTAMode.ExecuteOnly
            Assert.Equal({"tabHelp", "tabHistory", "tabProperties"}, tabs())
            Assert.Same(w.tabProperties, w.tabTaskAssistant.SelectedTab)

            ' Editing puts tabDesigner back in its old place between History and Properties, not
            ' at the end.
            w.TaskAssistantControl.Mode = TaskAssistant.enumTAMode.Editing
            Assert.Equal({"tabHelp", "tabHistory", "tabDesigner", "tabProperties"}, tabs())
            Assert.Same(w.tabProperties, w.tabTaskAssistant.SelectedTab)

            w.tabTaskAssistant.SelectedTab = w.tabDesigner
            w.TaskAssistantControl.Mode = TaskAssistant.enumTAMode.ExecuteOnly
            ' When the selected tab is the one removed, the selection falls back to tabHelp, the
            ' first page.
            Assert.Same(w.tabHelp, w.tabTaskAssistant.SelectedTab)
        End Using
    End Sub

End Class
