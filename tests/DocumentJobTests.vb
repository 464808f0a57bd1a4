' Checks that the window and the shared StepConfiguration.Instance follow the in-memory host
' document built by SampleHost. The events covered are opening, creating and closing documents,
' adding and deleting maps and layers, and adding, renaming and removing edit templates on the
' focus map. Because the configuration is one shared instance, each assertion reads whatever the
' last document event left. The second test covers closing: with chkCloseWorkflow off the workflow
' stays loaded. With it on, each close runs through Answering with one Reply per expected
' question, and the result is asserted to equal that count before the saved files are compared.
Imports System.IO
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Esri.Apf.Apps.TaskAssistantSDK
Imports TaskAssistantHost

''' <summary>Job 1: the window follows the host's document, its maps, layers and edit templates.</summary>
Public Class DocumentJobTests

    ''' <summary>
    ''' Turns the data frame names into a String array, so Assert.Equal compares both the names and
    ''' their order.
    ''' </summary>
    Private Shared Function Names(ByVal config As StepConfiguration) As String()
        Return config.GetDataFrameNames().Cast(Of String).ToArray()
    End Function

    <Fact>
    Public Sub FollowsDocumentsMapsLayersAndTemplates()
        Dim app = SampleHost.Build()
        Using w = NewWindow(app)
            Dim config As StepConfiguration = StepConfiguration.Instance
            Dim doc = app.Document

            ' A document whose only map is "Streets" replaces the frames with that one name and
            ' leaves the tree with no workflow loaded.
            doc.Open("Roads.mxd", "", New Map("Streets", New FeatureLayer("Streets", New FeatureClass("Streets", esriGeometryType.esriGeometryPolyline))))
            Assert.Equal({"Streets"}, Names(config))
            Assert.Equal(0, w.TaskAssistantControl.TreeView.Nodes.Count)

            ' The parcels document gives the frames "Layers" and "Inset" and loads "Parcel
            ' editing" as the single root node.
            SampleHost.OpenParcels(app)
            Assert.Equal({"Layers", "Inset"}, Names(config))
            Assert.Equal("Parcel editing", w.TaskAssistantControl.TreeView.Nodes.Cast(Of TreeNode).Single().Text)

            Dim overview As New Map("Overview")
            ' An added map is appended after the existing frames, and deleting it restores the
            ' former list exactly.
            doc.AddMap(overview)
            Assert.Equal({"Layers", "Inset", "Overview"}, Names(config))
            doc.DeleteMap(overview)
            Assert.Equal({"Layers", "Inset"}, Names(config))

            Dim focus As Map = CType(doc.FocusMap, Map)
            ' Only the feature layer nested inside the group is checked by name. Once the group is
            ' deleted, neither the nested layer nor the group's own name is found under "Layers".
            Dim utilities As New GroupLayer("Utilities", New FeatureLayer("Pipes", New FeatureClass("Pipes", esriGeometryType.esriGeometryPolyline)))
            focus.AddLayer(utilities)
            Assert.NotNull(config.GetLayerItem("Layers", "Pipes"))
            focus.DeleteLayer(utilities)
            Assert.Null(config.GetLayerItem("Layers", "Pipes"))
            Assert.Null(config.GetLayerItem("Layers", "Utilities"))

            Dim editor = SampleHost.Editor(app)
            editor.StartEditing(focus)
            Dim parcels = CType(SampleHost.FindLayer(focus, "Parcels"), FeatureLayer)
            ' The template's tool id is the "{GUID}" string of PolygonTool's class, the same form
            ' a UID holds.
            Dim lot As New EditTemplate("Commercial lot", parcels, "{" & GetType(PolygonTool).GUID.ToString() & "}")
            Dim templates = Function() config.GetLayerItem("Layers", "Parcels").LayerTemplates.Select(Function(t) t.Name).ToArray()
            editor.AddTemplates(lot)
            ' A new template is appended after the existing "Residential lot". Renaming it keeps
            ' its position, and removing it leaves only the original template.
            Assert.Equal({"Residential lot", "Commercial lot"}, templates())
            editor.ModifyTemplate(lot, "Shop lot")
            Assert.Equal({"Residential lot", "Shop lot"}, templates())
            editor.RemoveTemplates(lot)
            Assert.Equal({"Residential lot"}, templates())

            ' The new document's map is also named "Layers", yet the tree is emptied, so a
            ' matching frame name does not keep the workflow loaded.
            doc.CreateNew(New Map("Layers"))
            Assert.Equal({"Layers"}, Names(config))
            Assert.Equal(0, w.TaskAssistantControl.TreeView.Nodes.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheDocumentSavesAChangedWorkflowOnlyWhenAskedTo()
        Dim app = SampleHost.Build()
        Using w = NewWindow(app)
            ' This is the sample workflow's own file. The test writes to it, and the Finally block
            ' restores it from sBefore.
            Dim sFile As String = w.TaskAssistantControl.WorkflowFile
            ' With the box unchecked, closing the document asks nothing and the workflow stays in
            ' the tree.
            w.chkCloseWorkflow.Checked = False
            app.Document.Close()
            Assert.Equal(1, w.TaskAssistantControl.TreeView.Nodes.Count)

            w.TaskAssistantControl.TreeView.SelectedNode = StepNode(w, "Check the inset")
            ' Adding a step after "Check the inset" makes the loaded workflow differ from its
            ' file. With the box checked, answering No to the one question leaves the file byte
            ' for byte as it was and empties the tree.
            w.TaskAssistantControl.AddNewStep(New StepInfo With {.Name = "Print the map"})
            w.chkCloseWorkflow.Checked = True
            Dim sBefore As String = File.ReadAllText(sFile)
            Assert.Equal(1, Answering(Sub() app.Document.Close(), Reply(DialogResult.No)))
            Assert.Equal(sBefore, File.ReadAllText(sFile))
            Assert.Equal(0, w.TaskAssistantControl.TreeView.Nodes.Count)

            SampleHost.OpenParcels(app)
            Dim sLakes As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
            File.WriteAllText(sLakes, "<Workflow Name=""Lakes"" LogHistory=""true"" LockSteps=""false"" EvaluateSteps=""false"" EnforceStepOrder=""false""><Steps/></Workflow>")
            ' Loading Lakes after reopening the parcels document gives two changed workflows, so
            ' closing asks two questions.
            w.TaskAssistantControl.LoadWorkflowFile(sLakes)
            w.TaskAssistantControl.AddNewStep(New StepInfo With {.Name = "Map the shore"})
            w.TaskAssistantControl.TreeView.SelectedNode = StepNode(w, "Check the inset")
            w.TaskAssistantControl.AddNewStep(New StepInfo With {.Name = "Print the map"})
            ' The click comes while a parcels step is selected. Parcels is then saved with
            ' LogHistory "false", while Lakes keeps the "true" it was loaded with.
            Click(w.tbtnLogHistory)
            ' The Finally block puts the sample file back and deletes the Lakes file even if an
            ' assertion fails.
            Try
                ' Each workflow is saved with its own switches, not the toolbar's.
                Assert.Equal(2, Answering(Sub() app.Document.Close(), Reply(DialogResult.Yes), Reply(DialogResult.Yes)))
                Assert.Contains("Print the map", File.ReadAllText(sFile))
                Assert.Equal({"false", "true"}, {XElement.Load(sFile).@LogHistory, XElement.Load(sLakes).@LogHistory})
            Finally
                File.WriteAllText(sFile, sBefore)
                File.Delete(sLakes)
            End Try
        End Using
    End Sub

End Class
