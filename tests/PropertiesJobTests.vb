' Checks the Properties tab controls and the window's public methods against a freshly built
' sample host. The execute-steps setting is driven from three places, and each must stay in step
' with the tree's check boxes. Refresh is checked by changing the host's maps and registered
' commands between clicks, then reading back the shared StepConfiguration. Validation, reset,
' configuration update and save are called in turn on one window, so each assertion depends on the
' state the previous call left.
Imports System.IO
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports Esri.Apf.Apps.TaskAssistantSDK
Imports Esri.Apf.Apps.TaskAssistantSDK.Arcmap
Imports TaskAssistantHost

''' <summary>Jobs 7 and 8: the Properties tab, and the window's public methods.</summary>
Public Class PropertiesJobTests

    <Fact>
    Public Sub ExecuteStepsFollowsTheBoxThePictureAndCtrlE()
        Using w = NewWindow(SampleHost.Build())
            Dim tree As TreeView = w.TaskAssistantControl.TreeView
            Assert.True(w.StepInfoExecute1.ExecuteSteps)
            w.chkExecuteStep.Checked = False
            ' Unchecking the box turns off both execution and the tree's check boxes, and the
            ' picture click and Ctrl+E each flip them back.
            Assert.Equal({False, False}, {w.StepInfoExecute1.ExecuteSteps, tree.CheckBoxes})
            GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(w.PictureBox1, {EventArgs.Empty})
            Assert.Equal({True, True}, {w.StepInfoExecute1.ExecuteSteps, tree.CheckBoxes})
            Press(w, Keys.Control Or Keys.E)
            Assert.False(w.StepInfoExecute1.ExecuteSteps)

            w.chkTooltips.Checked = True
            Assert.True(tree.ShowNodeToolTips)
            ' With tooltips on, each node carries its step's description as its tooltip.
            Assert.Equal("Moves to the Inset data frame and zooms in.", StepNode(w, "Check the inset").ToolTipText)
        End Using
    End Sub

    <Fact>
    Public Sub RefreshAsksThenRereadsAllTheMapOnlyOrAppending()
        Dim app = SampleHost.Build()
        Using w = NewWindow(app)
            Dim config As StepConfiguration = StepConfiguration.Instance
            Dim names = Function() config.GetDataFrameNames().Cast(Of String).ToArray()
            Dim sConfigFile As String = w.StepDesigner.LocalUserConfigFile
            ' Deleted so the final assertion proves that a refresh writes the user configuration
            ' file again.
            File.Delete(sConfigFile)
            ComponentCategoryManager.Unregister(SampleHost.CommandsCategory)
            ' The commands category now holds only ZoomInCommand, so a full reread must drop
            ' SelectFeaturesTool.
            ComponentCategoryManager.Register(SampleHost.CommandsCategory, GetType(ZoomInCommand))
            app.Document.Maps.Items.Add(New Map("Overview"))
            ShowTab(w, w.tabProperties)

            ' Answering No to the confirmation leaves the data frames as they were, without
            ' Overview.
            Assert.Equal(1, Answering(Sub() w.btnRefresh.PerformClick(), Reply(DialogResult.No)))
            Assert.Equal({"Layers", "Inset"}, names())

            w.chkRefreshOnlyMxd.Checked = True
            Assert.Equal(1, Answering(Sub() w.btnRefresh.PerformClick(), Reply(DialogResult.Yes)))
            ' A map-only refresh picks up the new frame but keeps the earlier command list.
            Assert.Equal({"Layers", "Inset", "Overview"}, names())
            Assert.Contains(config.GetAllCommandItems(), Function(c) c.msName = "TaskAssistantHost.SelectFeaturesTool")

            w.chkAppendMxd.Checked = True
            ' Appending keeps Overview even after its map has been removed from the document.
            app.Document.Maps.Items.RemoveAt(2)
            Assert.Equal(1, Answering(Sub() w.btnRefresh.PerformClick(), Reply(DialogResult.Yes)))
            Assert.Equal({"Layers", "Inset", "Overview"}, names())

            w.chkAppendMxd.Checked = False
            w.chkRefreshOnlyMxd.Checked = False
            Assert.Equal(1, Answering(Sub() w.btnRefresh.PerformClick(), Reply(DialogResult.Yes)))
            ' A full refresh replaces both the frames and the commands from the current document
            ' and category.
            Assert.Equal({"Layers", "Inset"}, names())
            Assert.DoesNotContain(config.GetAllCommandItems(), Function(c) c.msName = "TaskAssistantHost.SelectFeaturesTool")
            Assert.True(File.Exists(sConfigFile))
        End Using
    End Sub

    <Fact>
    Public Sub ValidateResetPropertiesAndThePublicMethods()
        Dim app = SampleHost.Build()
        ' A window built with False as its second argument yields no step recorded from the map.
        Assert.Null(New frmTaskAssistant(app, False).StepInfoFromMXD)
        Using w = NewWindow(app)
            Dim ta As TaskAssistant = w.TaskAssistantControl
            Dim inset As TreeNode = StepNode(w, "Check the inset")
            ' Removing the Inset frame makes the Check the inset step invalid, which validation
            ' shows by disabling execution and colouring that node red.
            StepConfiguration.Instance.RemoveDataFrame("Inset")
            w.ValidateWorkflows()
            Assert.Equal({False, False}, {w.chkExecuteStep.Checked, w.chkExecuteStep.Enabled})
            Assert.Equal(Color.Red, inset.ForeColor)

            CType(inset.Tag, StepInfo).Status = StepInfo.enumStepStatus.Complete
            ' Reset re-enables execution and puts the completed step back to NotStarted.
            w.ResetWorkflows()
            Assert.Equal({True, True}, {w.chkExecuteStep.Checked, w.chkExecuteStep.Enabled})
            Assert.Equal(StepInfo.enumStepStatus.NotStarted, CType(inset.Tag, StepInfo).Status)

            ' Updating the configuration brings back the Inset frame from the open document.
            w.UpdateConfiguration()
            Assert.NotNull(StepConfiguration.Instance.GetDataFrame("Inset"))

            Dim sFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
            w.SaveConfigFile(sFile)
            Assert.Equal(StepConfiguration.Instance.ToXml().ToString(), XElement.Load(sFile).ToString())
            File.Delete(sFile)

            Dim rename As Action(Of Form) = Sub(f)
                                                ' The workflow name is typed into the dialog's first
                                                ' single-line text box, and the accept button
                                                ' confirms it, which renames the root node and marks
                                                ' the workflow changed.
                                                f.Controls.OfType(Of TextBox).First(Function(t) Not t.Multiline).Text = "Parcel audit"
                                                CType(f.AcceptButton, Button).PerformClick()
                                            End Sub
            Assert.Equal(1, Answering(Sub() w.WorkflowProperties(), rename))
            Assert.Equal("Parcel audit", ta.TreeView.Nodes(0).Text)
            Assert.True(ta.WorkflowItem.Changed)

            w.EnableForm(False)
            Assert.Equal({False, False}, {w.Enabled, ta.Enabled})
        End Using
    End Sub

End Class
