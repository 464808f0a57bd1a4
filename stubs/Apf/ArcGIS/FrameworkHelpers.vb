' Stand-in for the framework library (Esri.Apf.ArcGIS.Framework): command items of the document's
' command bars, and a small progress window.
Imports ESRI.ArcGIS.esriSystem

Namespace Esri.Apf.ArcGIS.Framework

    Public Class ManipulateCommandItems
        Private ReadOnly mApp As ESRI.ArcGIS.Framework.IApplication

        Public Sub New(ByVal ipApp As ESRI.ArcGIS.Framework.IApplication)
            mApp = ipApp
        End Sub

        ''' <summary>The command item whose id is sGuid (braces optional) in the document's command bars; Nothing when absent.</summary>
        Public Function GetCommandItem(ByVal sGuid As String) As ESRI.ArcGIS.Framework.ICommandItem
            Dim id As Guid
            If sGuid Is Nothing OrElse Not Guid.TryParse(sGuid.Trim(), id) Then Return Nothing
            Dim doc As ESRI.ArcGIS.Framework.IDocument = mApp.Document
            If doc Is Nothing OrElse doc.CommandBars Is Nothing Then Return Nothing
            Dim uid As New UID With {.Value = id.ToString("B")}
            Return doc.CommandBars.Find(uid, False, True)
        End Function
    End Class

    ''' <summary>A small non-modal, top-most window with a message and a progress bar.</summary>
    Public Class CProgressDlgHelper
        Private ReadOnly mApp As ESRI.ArcGIS.Framework.IApplication
        Private mForm As Form
        Private mLabel As Label
        Private mBar As ProgressBar

        Public Sub New(ByVal ipApp As ESRI.ArcGIS.Framework.IApplication)
            mApp = ipApp
        End Sub

        ''' <summary>Shows the window over hWndParent (the application's window when 0); bCancel lets the user close it.</summary>
        Public Sub Create(ByVal sTitle As String, ByVal hWndParent As Integer, ByVal bCancel As Boolean, ByVal iMin As Integer, ByVal iMax As Integer, ByVal iStep As Integer)
            Clear()
            mForm = New Form With {.Text = sTitle, .FormBorderStyle = FormBorderStyle.FixedDialog, .ControlBox = bCancel,
                .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False, .TopMost = True,
                .StartPosition = FormStartPosition.CenterScreen, .ClientSize = New Size(320, 64)}
            mLabel = New Label With {.AutoEllipsis = True, .Location = New Point(10, 8), .Size = New Size(300, 18)}
            mBar = New ProgressBar With {.Minimum = iMin, .Maximum = iMax, .Step = iStep, .Value = iMin, .Location = New Point(10, 32), .Size = New Size(300, 20)}
            mForm.Controls.Add(mLabel)
            mForm.Controls.Add(mBar)
            If hWndParent = 0 AndAlso mApp IsNot Nothing Then hWndParent = mApp.hWnd
            Dim owner As Control = Nothing
            If hWndParent <> 0 Then owner = Control.FromHandle(New IntPtr(hWndParent))
            If owner IsNot Nothing AndAlso owner.FindForm() IsNot Nothing Then
                mForm.Show(owner.FindForm())
            Else
                mForm.Show()
            End If
            mForm.Refresh()
        End Sub

        ''' <summary>Steps the bar, shows sMsg and paints the window.</summary>
        Public Sub StepAndContinue(ByVal sMsg As String)
            If mForm Is Nothing OrElse mForm.IsDisposed Then Return
            mBar.PerformStep()
            mLabel.Text = sMsg
            mForm.Refresh()
        End Sub

        Public Sub Clear()
            If mForm Is Nothing Then Return
            If Not mForm.IsDisposed Then
                mForm.Close()
                mForm.Dispose()
            End If
            mForm = Nothing
            mLabel = Nothing
            mBar = Nothing
        End Sub
    End Class

End Namespace
