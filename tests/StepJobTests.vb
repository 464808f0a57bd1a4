' Follows a user through a workflow's steps. Selecting a node fills the help text and the
' designer, and pressing Enter applies the step to the map, marks it complete and adds a history
' entry. The help tests cover the floating popup that swaps places with the Help tab, and the keys
' the help box swallows.
Imports ESRI.ArcGIS.Carto
Imports Esri.Apf.Apps.TaskAssistantSDK
Imports Esri.Apf.Apps.TaskAssistantSDK.Arcmap
Imports TaskAssistantHost

''' <summary>Jobs 2 and 3: working through a workflow's steps, and their help.</summary>
Public Class StepJobTests

    <Fact>
    Public Sub SelectingShowsTheStepAndExecutingAppliesMarksAndLogsIt()
        Dim app = SampleHost.Build()
        Using w = NewWindow(app)
            Dim tree As TreeView = w.TaskAssistantControl.TreeView
            tree.SelectedNode = StepNode(w, "Show the parcels")
            Assert.StartsWith("Shows and highlights the parcels", w.txtHelp.Text)
            Assert.Equal("Show the parcels", w.StepDesigner.SelectedStep.Name)
            Assert.Equal("", w.ToolTip1.GetToolTip(tree))

            ' Running the first step hides Roads, makes Wells unselectable and selects Parcels,
            ' then checks the node and logs the current user name with empty notes.
            Press(tree, Keys.Enter)
            Dim map As IMap = app.Document.FocusMap
            Assert.False(SampleHost.FindLayer(map, "Roads").Visible)
            Assert.False(CType(SampleHost.FindLayer(map, "Wells"), IFeatureLayer).Selectable)
            Assert.Same(SampleHost.FindLayer(map, "Parcels"), app.Document.SelectedItem)
            Assert.Equal(StepInfo.enumStepStatus.Complete, CType(tree.SelectedNode.Tag, StepInfo).Status)
            Assert.True(tree.SelectedNode.Checked)
            Dim entry As ListViewItem = w.lvwHistory.Items.Cast(Of ListViewItem).Single()
            Assert.Equal({"Show the parcels", Environment.UserName, ""}, {entry.Text, entry.SubItems(1).Text, entry.SubItems(3).Text})

            tree.SelectedNode = StepNode(w, "Select the new lot")
            Assert.Equal("Makes Select Features the current tool.", w.ToolTip1.GetToolTip(tree))
            ' With execution unchecked, Enter changes neither the focus map nor the history.
            w.chkExecuteStep.Checked = False
            tree.SelectedNode = StepNode(w, "Check the inset")
            Press(tree, Keys.Enter)
            Assert.Equal("Layers", app.Document.FocusMap.Name)
            Assert.Equal(1, w.lvwHistory.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub HelpShowsTheDescriptionOrItsAbsenceAndFloats()
        Using w = NewWindow(SampleHost.Build())
            Dim tree As TreeView = w.TaskAssistantControl.TreeView
            tree.SelectedNode = StepNode(w, "Check the inset")
            Assert.Equal("Moves to the Inset data frame and zooms in.", w.txtHelp.Text.TrimEnd())
            w.TaskAssistantControl.AddNewStep(New StepInfo With {.Name = "Blank"})
            ' A step with no description shows the sHelpNone resource text filled in with the step
            ' name.
            Assert.Equal(String.Format(Esri.Apf.Apps.TaskAssistantSDK.Arcmap.My.Resources.sHelpNone, "Blank"), w.txtHelp.Text.TrimEnd())

            w.mnuHelpPopup.PerformClick()
            Dim popup As frmHelpPopup = Application.OpenForms.OfType(Of frmHelpPopup).Single()
            Assert.True(popup.Visible)
            Assert.DoesNotContain(w.tabHelp, w.tabTaskAssistant.TabPages.Cast(Of TabPage))
            Assert.Equal(w.txtHelp.Text.TrimEnd(), popup.txtHelp.Text.TrimEnd())
            ' Closing the popup does not hide it, but its Help tab menu item does, and that item
            ' also puts the Help tab back in first place.
            popup.Close()
            Assert.True(popup.Visible)

            popup.mnuHelpTab.PerformClick()
            Assert.False(popup.Visible)
            Assert.Same(w.tabHelp, w.tabTaskAssistant.TabPages(0))
        End Using
    End Sub

    <Fact>
    Public Sub HelpTextEatsTheKeysThatWouldChangeIt()
        Using w = NewWindow(SampleHost.Build())
            ' Keys that would paste, cut, delete or add a line are marked handled so the text
            ' cannot change, while copy and navigation keys pass through.
            For Each k As Keys In {Keys.Control Or Keys.V, Keys.Control Or Keys.X, Keys.Shift Or Keys.Insert, Keys.Delete, Keys.Back, Keys.Return}
                Assert.True(Press(w.txtHelp, k).Handled, k.ToString())
            Next
            For Each k As Keys In {Keys.Control Or Keys.C, Keys.Control Or Keys.Home, Keys.Down}
                Assert.False(Press(w.txtHelp, k).Handled, k.ToString())
            Next
        End Using
    End Sub

End Class
