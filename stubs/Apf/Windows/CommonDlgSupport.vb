' Stand-in for the framework library (Esri.Apf.Windows): the open and save file dialogs.

Namespace Esri.Apf.Windows

    Public Class CommonDlgSupport

        Public Const TEXTFILEFILTER As String = "Text files (*.txt)|*.txt|All files (*.*)|*.*"

        Private Shared msInitialFolder As String = ""

        ''' <summary>The folder the next dialog starts in; "" leaves the choice to the dialog.</summary>
        Public WriteOnly Property InitialFolder As String
            Set(ByVal value As String)
                msInitialFolder = If(value, "")
            End Set
        End Property

        ''' <summary>The file chosen, or "" when the user cancels.</summary>
        Public Shared Function OpenFile(ByVal owner As Form, ByVal sTitle As String, ByVal sFilter As String) As String
            Using dlg As New OpenFileDialog
                dlg.CheckFileExists = True
                Return ShowFileDialog(dlg, owner, sTitle, sFilter)
            End Using
        End Function

        ''' <summary>The file chosen, or "" when the user cancels.</summary>
        Public Shared Function SaveFileAs(ByVal owner As Form, ByVal sTitle As String, ByVal sFilter As String) As String
            Using dlg As New SaveFileDialog
                dlg.OverwritePrompt = True
                Return ShowFileDialog(dlg, owner, sTitle, sFilter)
            End Using
        End Function

        Private Shared Function ShowFileDialog(ByVal dlg As FileDialog, ByVal owner As Form, ByVal sTitle As String, ByVal sFilter As String) As String
            dlg.Title = sTitle
            dlg.Filter = sFilter
            If msInitialFolder.Length > 0 Then dlg.InitialDirectory = msInitialFolder
            Dim result As DialogResult
            If owner Is Nothing Then
                result = dlg.ShowDialog()
            Else
                result = dlg.ShowDialog(owner)
            End If
            If result <> DialogResult.OK Then Return ""
            Return dlg.FileName
        End Function

    End Class

End Namespace
