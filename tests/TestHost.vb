Imports System.IO
Imports Microsoft.Win32
Imports Esri.Apf.Apps.TaskAssistantSDK
Imports Esri.Apf.Apps.TaskAssistantSDK.Arcmap

''' <summary>Test helpers: the machine settings a test puts in place, and answers to the dialogs a job shows.</summary>
Public Module TestHost

    Private msInstallDir As String

    ''' <summary>
    ''' A copy of the sample install folder (settings, users, workflows) made once per run and set as
    ''' the registry's install folder of a designer install; the registry is put back at the end.
    ''' </summary>
    Public Function InstallDir() As String
        If msInstallDir Is Nothing Then
            msInstallDir = Path.Combine(Path.GetTempPath(), "TaskAssistantTests-" & Guid.NewGuid().ToString("N"))
            Dim sSample As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")
            For Each sFile As String In Directory.GetFiles(sSample, "*", SearchOption.AllDirectories)
                Dim sTarget As String = Path.Combine(msInstallDir, "Data", sFile.Substring(sSample.Length + 1))
                Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
                File.Copy(sFile, sTarget)
            Next
            Dim restore As IDisposable = InstallKey(msInstallDir, True)
            AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() restore.Dispose()
            TAFormConfig.Instance = New TAFormConfig
        End If
        Return msInstallDir
    End Function

    ''' <summary>
    ''' Sets these keys (Nothing removes one) in the install folder's settings file and reads the settings again;
    ''' disposing puts the file and the settings back.
    ''' </summary>
    Public Function Settings(ByVal ParamArray keysAndValues() As String) As IDisposable
        Dim sFile As String = Path.Combine(InstallDir(), "Data", "resources", "Config", "TaskAssistantManager.dll.config")
        Dim sSaved As String = File.ReadAllText(sFile)
        Dim x As XElement = XElement.Parse(sSaved)
        For i As Integer = 0 To keysAndValues.Length - 1 Step 2
            Dim sKey As String = keysAndValues(i)
            x.<TaskAssistantForm>.<add>.Where(Function(a) a.@key = sKey).Remove()
            If keysAndValues(i + 1) IsNot Nothing Then x.<TaskAssistantForm>.Single().Add(<add key=<%= sKey %> value=<%= keysAndValues(i + 1) %>/>)
        Next
        x.Save(sFile)
        TAFormConfig.Instance = New TAFormConfig
        Return New Restore(Sub()
                               File.WriteAllText(sFile, sSaved)
                               TAFormConfig.Instance = New TAFormConfig
                           End Sub)
    End Function

    ''' <summary>The window as the example host makes it, over the session, with an empty step configuration and no user copy of it.</summary>
    Public Function NewWindow(ByVal app As ESRI.ArcGIS.Framework.Application) As frmTaskAssistant
        InstallDir()
        StepConfiguration.Instance.ClearAllContent()
        File.Delete(New StepPropertyGrid().LocalUserConfigFile)
        Return New frmTaskAssistant(app, True)
    End Function

    ''' <summary>The window is shown on that tab, as the user sees it.</summary>
    Public Sub ShowTab(ByVal w As frmTaskAssistant, ByVal tab As TabPage)
        w.Show()
        w.tabTaskAssistant.SelectedTab = tab
        Application.DoEvents()
    End Sub

    ''' <summary>The node of the step with that name.</summary>
    Public Function StepNode(ByVal w As frmTaskAssistant, ByVal sName As String) As TreeNode
        Return w.TaskAssistantControl.TreeView.Nodes.Cast(Of TreeNode).SelectMany(Function(r) r.Nodes.Cast(Of TreeNode)).First(Function(n) n.Text = sName)
    End Function

    ''' <summary>The user presses the keys on the control.</summary>
    Public Function Press(ByVal target As Control, ByVal keys As Keys) As KeyEventArgs
        Dim e As New KeyEventArgs(keys)
        GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(target, {e})
        Return e
    End Function

    ''' <summary>The user clicks a tool strip button: its tool strip reports the click.</summary>
    Public Sub Click(ByVal button As ToolStripItem)
        GetType(ToolStrip).GetMethod("OnItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(button.Owner, {New ToolStripItemClickedEventArgs(button)})
    End Sub

    ''' <summary>An answer to an open or save file dialog: the file name, then OK.</summary>
    Public Function FileName(ByVal sFile As String) As Action(Of Form)
        Return Sub(f)
                   Dim box As ComboBox = AllControls(f).OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                   box.Text = sFile
                   CType(f.AcceptButton, Button).PerformClick()
               End Sub
    End Function

    Private Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>
    ''' Runs the action; the modal dialogs it opens are answered in turn by the functions given,
    ''' each getting the dialog's form and closing it.
    ''' </summary>
    Public Function Answering(ByVal action As Action, ByVal ParamArray answers() As Action(Of Form)) As Integer
        Dim pending As New Queue(Of Action(Of Form))(answers)
        Dim answered As Integer = 0
        Dim before As List(Of Form) = System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToList()
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       Dim dialog As Form = System.Windows.Forms.Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso Not before.Contains(f))
                                       If dialog Is Nothing OrElse pending.Count = 0 Then Return
                                       before.Add(dialog)
                                       answered += 1
                                       pending.Dequeue()(dialog)
                                   End Sub
            timer.Start()
            action()
        End Using
        Return answered
    End Function

    ''' <summary>An answer that closes a message box or dialog with the result.</summary>
    Public Function Reply(ByVal result As DialogResult) As Action(Of Form)
        Return Sub(f) f.DialogResult = result
    End Function

    ''' <summary>
    ''' Sets HKLM\SOFTWARE\TaskAssistant (InstallDir, and Designer = 1 when bDesigner) or, with
    ''' sInstallDir Nothing, removes it; disposing puts back what was there.
    ''' </summary>
    Public Function InstallKey(ByVal sInstallDir As String, ByVal bDesigner As Boolean) As IDisposable
        Dim saved As Dictionary(Of String, Object) = ReadKey()
        WriteKey(If(sInstallDir Is Nothing, Nothing, New Dictionary(Of String, Object) From {{"InstallDir", sInstallDir}, {"Designer", If(bDesigner, 1, 0)}}))
        Return New Restore(Sub() WriteKey(saved))
    End Function

    Private Function ReadKey() As Dictionary(Of String, Object)
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(TAMRegistryHelper.KeyPath)
            If key Is Nothing Then Return Nothing
            Return key.GetValueNames().ToDictionary(Function(n) n, Function(n) key.GetValue(n))
        End Using
    End Function

    Private Sub WriteKey(ByVal values As Dictionary(Of String, Object))
        Registry.LocalMachine.DeleteSubKeyTree(TAMRegistryHelper.KeyPath, False)
        If values Is Nothing Then Return
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(TAMRegistryHelper.KeyPath)
            For Each v In values
                key.SetValue(v.Key, v.Value)
            Next
        End Using
    End Sub

    Private Class Restore
        Implements IDisposable
        Private ReadOnly mUndo As Action

        Public Sub New(ByVal undo As Action)
            mUndo = undo
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mUndo()
        End Sub
    End Class

End Module
