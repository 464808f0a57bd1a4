Imports Microsoft.Win32

''' <summary>Test helpers: the machine settings a test puts in place and takes away again.</summary>
Public Module TestHost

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
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(Esri.Apf.Apps.TaskAssistantSDK.TAMRegistryHelper.KeyPath)
            If key Is Nothing Then Return Nothing
            Return key.GetValueNames().ToDictionary(Function(n) n, Function(n) key.GetValue(n))
        End Using
    End Function

    Private Sub WriteKey(ByVal values As Dictionary(Of String, Object))
        Registry.LocalMachine.DeleteSubKeyTree(Esri.Apf.Apps.TaskAssistantSDK.TAMRegistryHelper.KeyPath, False)
        If values Is Nothing Then Return
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(Esri.Apf.Apps.TaskAssistantSDK.TAMRegistryHelper.KeyPath)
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
