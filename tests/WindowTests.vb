' Starting the window over the sample host with the extension on must fill StepConfiguration with
' data frames, layer subtypes, commands and edit tasks. It must also write the user copy of the
' configuration and load the document's workflow into the tree. With the extension off, none of
' that happens. NewWindow clears the configuration and deletes the user copy beforehand, so each
' check sees only what the start produced.
Imports System.IO
Imports Esri.Apf.Apps.TaskAssistantSDK

''' <summary>The window starts as the example host starts it.</summary>
Public Class WindowTests

    <Fact>
    Public Sub StartGathersTheConfigurationAndLoadsTheDocumentsWorkflow()
        Using w = NewWindow(TaskAssistantHost.SampleHost.Build())
            Dim config As StepConfiguration = StepConfiguration.Instance
            Assert.Equal(New String() {"Layers", "Inset"}, config.GetDataFrameNames().Cast(Of String))
            Assert.Equal(New String() {"Residential", "Commercial"}, config.GetLayerItem("Layers", "Parcels").Subtypes)
            ' The gathered command keeps its caption with the ampersand, "Zoom &In".
            Assert.Contains(config.GetAllCommandItems(), Function(c) c.msName = "TaskAssistantHost.ZoomInCommand" AndAlso c.msCaption = "Zoom &In")
            Assert.Contains("Create New Feature", config.GetAllEditTaskNames())
            Assert.True(File.Exists(w.StepDesigner.LocalUserConfigFile))

            Dim tree As TreeView = w.TaskAssistantControl.TreeView
            Assert.Equal("Parcel editing", tree.Nodes(0).Text)
            Assert.Equal(4, w.TaskAssistantControl.CountSteps)
            ' The tabs must appear in exactly this order.
            Assert.Equal(New String() {"tabHelp", "tabHistory", "tabDesigner", "tabProperties"}, w.tabTaskAssistant.TabPages.Cast(Of TabPage).Select(Function(t) t.Name))
            Assert.True(w.IsInitialized)
        End Using
    End Sub

    <Fact>
    Public Sub WithTheExtensionOffNothingIsGatheredOrLoaded()
        Using w = NewWindow(TaskAssistantHost.SampleHost.Build(bTaskAssistantOn:=False))
            Assert.Empty(StepConfiguration.Instance.GetDataFrameNames())
            Assert.Empty(StepConfiguration.Instance.GetAllCommandItems())
            Assert.False(File.Exists(w.StepDesigner.LocalUserConfigFile))
            Assert.Equal(0, w.TaskAssistantControl.TreeView.Nodes.Count)
            ' With the extension off, no step is read from the document.
            Assert.Null(w.StepInfoFromMXD)
        End Using
    End Sub

End Class
