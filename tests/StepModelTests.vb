' These tests cover the rules of the step model. Setters on StepInfo check names against the
' shared StepConfiguration unless forced, and a fully filled step survives an XML round trip. The
' configuration gathered from the sample host matches what its saved file reloads, and the tests
' also cover caption matching, the copy of data frame names and the registry readings.
' StepConfiguration.Instance is one shared object, so each test that fills it directly clears it
' first, and NewWindow clears it as well.
Imports Esri.Apf.Apps.TaskAssistantSDK

''' <summary>The rules of the step model and the step configuration that the jobs rest on.</summary>
Public Class StepModelTests

    <Fact>
    Public Sub DataFrameAndEditTaskTakeOnlyConfiguredNamesUnlessForced()
        ' Clearing first leaves "Layers" and "Create New Feature" as the only names the setters
        ' below accept.
        StepConfiguration.Instance.ClearAllContent()
        StepConfiguration.Instance.AddDataframe(New DataFrameConfig("Layers"))
        StepConfiguration.Instance.AddEditTaskItem("Create Tasks", "Create New Feature")
        ' These assignments run before ForceProperties is set, so they succeed only because both
        ' names were just configured.
        Dim s As New StepInfo With {.DataFrame = "Layers", .EditTask = "Create New Feature"}

        ' A name that is not configured throws ArgumentException, and the check on the next line
        ' shows the failed set left "Layers" in place.
        Assert.Throws(Of ArgumentException)(Sub() s.DataFrame = "Elsewhere")
        Assert.Throws(Of ArgumentException)(Sub() s.EditTask = "Elsewhere")
        Assert.Equal("Layers", s.DataFrame)

        ' With ForceProperties on, the same unconfigured names are accepted as they stand.
        s.ForceProperties = True
        s.DataFrame = "Elsewhere"
        s.EditTask = "Elsewhere"
        Assert.Equal("Elsewhere", s.DataFrame)
        Assert.Equal("Elsewhere", s.EditTask)
    End Sub

    <Fact>
    Public Sub StepWithEveryPartComesBackFromItsXml()
        ' ForceProperties comes first in the initializer, which assigns in order, so DataFrame and
        ' EditTask skip the configuration check that this test never fills.
        Dim s As New StepInfo With {.ForceProperties = True, .Name = "Digitize", .ReadOnly = True, .DataFrame = "Layers", .EditTask = "Reshape Feature"}
        s.Description.Description = "Draw the parcel."
        s.TargetLayer = New TargetLayerItem("Parcels", "Residential")
        s.TemplateItem = New StepTemplateInfo("Layers", "Parcels", "Lot") With {.ConstructionTool = New ConstructionToolItem("8f79967b-66a0-4a1c-b884-f44bc7e26921")}
        ' "Roads" sets only Visibility, so its other states stay Unset and must come back Unset
        ' from the XML.
        s.Layers = New StepLayerInfo("Layers", New ArrayList From {
            New LayerInfo("Parcels") With {.Visibility = StepInfo.enumChangeState.ON, .TOCHighlight = StepInfo.enumChangeState.OFF, .Selectable = StepInfo.enumChangeState.ON,
                                           .Vertex = StepInfo.enumChangeState.ON, .Edge = StepInfo.enumChangeState.OFF, .End = StepInfo.enumChangeState.ON},
            New LayerInfo("Roads") With {.Visibility = StepInfo.enumChangeState.OFF}})
        ' The command string splits on semicolons, and the test expects the display name from
        ' "Zoom &In" to come back as "Zoom In", with the ampersand dropped.
        s.Commands = New StepCmdInfo(New ArrayList From {New ArcCommandItemConfig("Host.ZoomIn;View;Zoom &In")})
        s.SnapAgents.SetSnapping("Intersection", StepInfo.enumChangeState.ON)
        s.SnapCommands.SetSnapping("Vertex", StepInfo.enumChangeState.OFF)

        ' The copy is parsed from the text, so it shares no XElement with the original.
        Dim copy As StepInfo = StepInfo.FromXml(XElement.Parse(s.ToXml().ToString()))

        Assert.Equal(s.ToXml().ToString(), copy.ToXml().ToString())
        ' CompareTo gives 0 for the copy and nonzero for a default step, so it compares contents.
        Assert.Equal(0, copy.CompareTo(s))
        Assert.NotEqual(0, New StepInfo().CompareTo(s))
        Assert.Equal("Draw the parcel.", copy.Description.DescriptionText)
        Assert.Equal(StepInfo.enumChangeState.ON, copy.Layers.GetLayer("Parcels").End)
        Assert.Equal(StepInfo.enumChangeState.Unset, copy.Layers.GetLayer("Roads").Selectable)
        Assert.Equal("Residential", copy.TargetLayer.Subtype)
        Assert.Equal("Zoom In", copy.Commands.Commands(0).DisplayName)
        Assert.Equal(StepInfo.enumChangeState.OFF, copy.SnapCommands.GetSnapping("Vertex"))
        ' Snap agents and snap commands are kept apart: "Vertex" was set only on SnapCommands.
        Assert.Equal(StepInfo.enumChangeState.Unset, copy.SnapAgents.GetSnapping("Vertex"))
        ' ForceProperties does not survive the round trip, since the copy has it False.
        Assert.False(copy.ForceProperties)
    End Sub

    <Fact>
    Public Sub WhatIsGatheredComesBackEqualFromTheConfigurationFile()
        ' NewWindow empties the configuration and deletes the user copy first, so these counts (3
        ' GP tools, 1 construction tool, 1 snap command, 1 snap agent) come only from the start.
        Using w = NewWindow(TaskAssistantHost.SampleHost.Build())
            Dim config As StepConfiguration = StepConfiguration.Instance
            Assert.Equal({3, 1, 1, 1}, {config.GetAllGPTools().Count, config.GetAllConstructionTools().Count, config.GetAllSnapCmds().Count, config.GetAllSnapAgentNames().Count})
            Dim gathered As String = config.ToXml().ToString()

            ' Clearing, then loading the configuration file, must rebuild exactly what was
            ' gathered.
            config.ClearAllContent()
            w.StepDesigner.LoadConfigFileOnStartup()

            Assert.Equal(gathered, config.ToXml().ToString())
        End Using
    End Sub

    <Fact>
    Public Sub CommandCategoryMatchesCaptionsWithoutAmpersands()
        StepConfiguration.Instance.ClearAllContent()
        StepConfiguration.Instance.AddArcCommandItem("View", New ArcCommandItemConfig("Host.ZoomIn;View;Zoom &In"))
        Dim category As ArcCommandItemCategoryConfig = StepConfiguration.Instance.GetAllCommandItemCategories().Cast(Of ArcCommandItemCategoryConfig).Single()

        ' The second argument makes the match ignore case: "zoom in" matches with True but fails
        ' with False. "Zoom" alone fails, so the whole caption must match.
        Assert.True(category.ContainsCommandsWithText("Zoom In", False))
        Assert.True(category.ContainsCommandsWithText("zoom in", True))
        Assert.False(category.ContainsCommandsWithText("zoom in", False))
        Assert.False(category.ContainsCommandsWithText("Zoom", True))
    End Sub

    <Fact>
    Public Sub DataFrameNamesAreACopy()
        StepConfiguration.Instance.ClearAllContent()
        StepConfiguration.Instance.AddDataframe(New DataFrameConfig("Layers"))
        StepConfiguration.Instance.AddDataframe(New DataFrameConfig("Inset"))

        ' Removing from the returned list leaves the configuration untouched, and the names keep
        ' the order they were added in.
        StepConfiguration.Instance.GetDataFrameNames().Remove("Layers")

        Assert.Equal(New String() {"Layers", "Inset"}, StepConfiguration.Instance.GetDataFrameNames().Cast(Of String))
    End Sub

    <Fact>
    Public Sub RegistryGivesTheInstallFolderAndKindOrTheirDefaults()
        ' A Nothing folder removes the key, and the helper then gives "" and no designer install;
        ' each Using puts back the key as it was before.
        Using TestHost.InstallKey(Nothing, False)
            Assert.Equal("", New TAMRegistryHelper().GetInstallPath())
            Assert.False(New TAMRegistryHelper().IsDesignerInstall())
        End Using
        Using TestHost.InstallKey("/opt/TaskAssistant", True)
            Assert.Equal("/opt/TaskAssistant", New TAMRegistryHelper().GetInstallPath())
            Assert.True(New TAMRegistryHelper().IsDesignerInstall())
        End Using
    End Sub

End Class
