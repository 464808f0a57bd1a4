Imports Microsoft.Win32

''' <summary>Reads the program's install settings from HKEY_LOCAL_MACHINE\SOFTWARE\TaskAssistant.</summary>
Public Class TAMRegistryHelper
    Public Const KeyPath As String = "SOFTWARE\TaskAssistant"

    ''' <summary>The InstallDir value; "" when absent.</summary>
    Public Function GetInstallPath() As String
        Return CStr(ReadValue("InstallDir", ""))
    End Function

    ''' <summary>True when the Designer value is 1; absent means a runtime install.</summary>
    Public Function IsDesignerInstall() As Boolean
        Return CInt(ReadValue("Designer", 0)) = 1
    End Function

    Private Function ReadValue(ByVal sName As String, ByVal oDefault As Object) As Object
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(KeyPath)
            If key Is Nothing Then Return oDefault
            Return key.GetValue(sName, oDefault)
        End Using
    End Function
End Class
