' Covers the settings read from the install folder's configuration files, the designer user list,
' the install kind and the dialog owner built from a native window handle. Settings and InstallKey
' are used in Using blocks, so the configuration values and install registration they change are
' put back when each test ends. The users file is saved first and written back in a Finally block.
' Several tests read the configuration file after opening a window to see which values start-up
' writes back.
Imports System.IO
Imports Esri.Apf.Apps.TaskAssistantSDK
Imports Esri.Apf.Apps.TaskAssistantSDK.Arcmap
Imports Esri.Apf.Common.Security
Imports TaskAssistantHost

''' <summary>Settings (TAFormConfig), designer users (TAMUsers), the install kind and the window wrapper.</summary>
Public Class SettingsTests

    ''' <summary>
    ''' The path of a file in the install folder's Data\resources\Config directory, where the
    ''' settings and users files are kept.
    ''' </summary>
    Private Shared Function ConfigFile(ByVal sName As String) As String
        Return Path.Combine(InstallDir(), "Data", "resources", "Config", sName)
    End Function

    <Fact>
    Public Sub SettingsComeFromTheInstallFolderWithDefaultsForMissingKeys()
        ' Keys are paired with values, and Nothing leaves a key out so its default can be checked.
        Using Settings("ShowTooltips", "True", "ShowHistory", Nothing, "DefaultTabOnOpen", Nothing, "FirstLayerSearchOption", Nothing)
            Dim config As TAFormConfig = TAFormConfig.Instance
            Assert.True(config.ShowTooltips)
            Assert.True(config.ShowHistory)
            Assert.Equal("Help", config.DefaultTabOnOpen)
            Assert.Equal("", config.FirstLayerSearchOption)
            ' A defaulted value is not reported as a stored parameter.
            Assert.False(config.HasParameter("ShowHistory"))
            Assert.False(config.TraceToDB)
        End Using
    End Sub

    <Fact>
    Public Sub StartAppliesTabsSearchOptionsAndWritesExecuteSteps()
        ' Hiding history and help leaves the designer and properties tabs, the lower-case tab and
        ' search option names still match, and the missing ExecuteSteps is written back as True.
        Using Settings("ShowHistory", "False", "ShowHelp", "False", "DefaultTabOnOpen", "properties", "ExecuteSteps", Nothing,
                       "FirstLayerSearchOption", "Bogus", "SecondLayerSearchOption", "layername", "LayerSearchResultsOption", "AllMatches")
            Using w = NewWindow(SampleHost.Build())
                Assert.Equal({"tabDesigner", "tabProperties"}, w.tabTaskAssistant.TabPages.Cast(Of TabPage).Select(Function(t) t.Name))
                Assert.Same(w.tabProperties, w.tabTaskAssistant.SelectedTab)
                Assert.Equal(enumLayerSearchOption.LayerName, w.StepInfoExecute1.SecondSearchOption)
                Assert.Equal(enumLayerSearchResults.AllMatches, w.StepInfoExecute1.SearchResults)
                ' An unrecognised search option value is reported in TaskAssistant.log in the temp
                ' folder.
                Assert.Contains("invalid value 'Bogus' for FirstLayerSearchOption", File.ReadAllText(Path.Combine(Path.GetTempPath(), "TaskAssistant.log")))
                Assert.Contains("<add key=""ExecuteSteps"" value=""True"" />", File.ReadAllText(ConfigFile("TaskAssistantManager.dll.config")))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ARuntimeInstallOnlyExecutesAndADesignerInstallDesigns()
        Using w = NewWindow(SampleHost.Build())
            Assert.Equal(TaskAssistant.enumTAMode.Editing, w.TaskAssistantControl.Mode)
            Assert.True(w.chkExecuteStep.Enabled)
        End Using
        ' Registering the install with False makes it a runtime install: ExecuteOnly mode, no
        ' designer tab, and execution forced on with its box disabled.
        Using restoreSettings = Settings(), restoreKey = InstallKey(InstallDir(), False)
            Using w = NewWindow(SampleHost.Build())
                Assert.Equal(TaskAssistant.enumTAMode.ExecuteOnly, w.TaskAssistantControl.Mode)
                Assert.DoesNotContain(w.tabDesigner, w.tabTaskAssistant.TabPages.Cast(Of TabPage))
                Assert.Equal({True, False}, {w.chkExecuteStep.Checked, w.chkExecuteStep.Enabled})
                Assert.Contains("<add key=""ShowDesigner"" value=""False"" />", File.ReadAllText(ConfigFile("TaskAssistantManager.dll.config")))
                ' Ctrl+E cannot turn execution off in a runtime install.
                Press(w, Keys.Control Or Keys.E)
                Assert.True(w.chkExecuteStep.Checked)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DesignersAreTheUsersFileEntriesValuedDesigner()
        Dim sFile As String = ConfigFile("TaskAssistantUsers.xml")
        Dim sSaved As String = File.ReadAllText(sFile)
        Dim sMe As String = New UserUtil().FullCurrentUserName
        Try
            File.WriteAllText(sFile, "<Users><add key=""CORP\ann"" value=""Designer"" /><add key=""CORP\bob"" value=""Viewer"" /></Users>")
            Dim users As New TAMUsers
            ' Entries valued Designer are listed and Viewer entries are not, and a user not listed
            ' as Designer is a designer only when an administrator.
            Assert.Equal({"CORP\ann"}, users.Designers.Cast(Of String))
            Assert.Equal(New UserUtil().CurrentUserIsAdministrator, users.CurrentUserIsDesigner)

            File.WriteAllText(sFile, "<Users><add key=""" & sMe & """ value=""Viewer"" /></Users>")
            Assert.Equal(New UserUtil().CurrentUserIsAdministrator, New TAMUsers().CurrentUserIsDesigner)
            File.WriteAllText(sFile, "<Users><add key=""" & sMe & """ value=""Designer"" /></Users>")
            Assert.True(New TAMUsers().CurrentUserIsDesigner)

            File.WriteAllText(sFile, "<Users><add key=""CORP\ann"" value=""Designer"" /><add key=""CORP\bob"" value=""Viewer"" /></Users>")
            users = New TAMUsers
            users.RemoveDesigners()
            users.WriteParams()
            ' RemoveDesigners drops the Designer entries, and WriteParams keeps the rest.
            Assert.Equal({"CORP\bob"}, New TAMUsers().Params.RawParameters.Keys.Cast(Of String))
            users = New TAMUsers
            users.RemoveDesigners()
            File.Delete(sFile)
            Directory.CreateDirectory(sFile)
            ' A directory standing where the file should be makes the write fail with
            ' ApplicationException.
            Assert.Throws(Of ApplicationException)(Sub() users.WriteParams())
            Directory.Delete(sFile)

            File.Delete(sFile)
            users = New TAMUsers
            users.RemoveDesigners()
            users.WriteParams()
            ' With no entries and no file present, writing creates no file.
            Assert.False(File.Exists(sFile))
        Finally
            File.WriteAllText(sFile, sSaved)
        End Try
    End Sub

    <Fact>
    Public Sub ANativeWindowHandleOwnsADialog()
        Using owner As New Form, notes As New frmNotes
            owner.Show()
            Dim result As DialogResult
            ' WindowWrapper turns a bare handle into a dialog owner, and the one dialog answered
            ' closes with OK.
            Assert.Equal(1, Answering(Sub() result = notes.ShowDialog(New WindowWrapper(owner.Handle)), Reply(DialogResult.OK)))
            Assert.Equal(DialogResult.OK, result)
        End Using
    End Sub

End Class
