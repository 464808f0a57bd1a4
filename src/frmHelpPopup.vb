''' <summary>
''' Shows help text in a read-only box that still allows copying, moving the cursor and clicking
''' links. Link clicks open the target with the system handler, and a context menu item raises
''' ShowHelpTab. A user close is cancelled, so the form is not closed by the user.
''' </summary>
Public Class frmHelpPopup
    Inherits Esri.Apf.Windows.BaseForm

    Public Event ShowHelpTab()

    Private Sub txtHelp_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtHelp.KeyPress
        e.Handled = True
    End Sub

    Private Sub txtHelp_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtHelp.KeyDown

        ' All Ctrl shortcuts except Ctrl+C, Ctrl+Home and Ctrl+End are suppressed, which blocks
        ' paste and cut. Shift+Insert is blocked as a second paste path.
        If e.Control = True Then If Not e.KeyCode = Keys.C And _
                                     Not e.KeyCode = Keys.Home And _
                                     Not e.KeyCode = Keys.End Then e.Handled = True
        If e.Shift = True Then If e.KeyCode = Keys.Insert Then e.Handled = True
        If e.KeyCode = Keys.Delete Or e.KeyCode = Keys.Back _
                   Or e.KeyCode = Keys.Enter _
                       Or e.KeyCode = Keys.Return Then e.Handled = True

    End Sub

    Private Sub txtHelp_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkClickedEventArgs) Handles txtHelp.LinkClicked

        Try
            ' Failures such as an unknown protocol are shown as a warning and do not escape the
            ' handler.
            Process.Start(e.LinkText)
        Catch ex As Exception
            MessageBox.Show(ex.Message, My.Resources.sStepHelp, MessageBoxButtons.OK, MessageBoxIcon.Warning)

        End Try
    End Sub

    Private Sub ContextMenuHelpItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuHelpTab.Click
        RaiseEvent ShowHelpTab()
    End Sub

    Private Sub frmHelpPopup_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Only closes started by the user are cancelled. Closes from the application or Windows
        ' still go ahead.
        If e.CloseReason = CloseReason.UserClosing Then e.Cancel = True

    End Sub


End Class
