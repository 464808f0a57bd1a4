' Exercises the window's history list through its menu items and list events, answering the file
' and message dialogs they raise with handlers passed to Answering. The expected count in each
' Answering call equals the number of handlers given to it. Entries are loaded directly with
' LoadHistoryEntry so each test controls the task, user, date and notes columns. The saved file is
' checked as one line of semicolon-separated fields per entry.
Imports System.IO
Imports Esri.Apf.Apps.TaskAssistantSDK.Arcmap
Imports TaskAssistantHost

''' <summary>Job 4: the history list, its file, its notes and its sorting.</summary>
Public Class HistoryJobTests

    ''' <summary>
    ''' Task names in display order, used to check loading and sorting.
    ''' </summary>
    Private Shared Function Tasks(ByVal w As frmTaskAssistant) As String()
        Return w.lvwHistory.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray()
    End Function

    <Fact>
    Public Sub HistoryIsSavedClearedAndLoadedAgain()
        Dim sFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")
        Using w = NewWindow(SampleHost.Build())
            w.LoadHistoryEntry("Show the parcels", "ann", "Monday", "")
            w.LoadHistoryEntry("Check the inset", "bob", "Tuesday", "late")

            ' One dialog, the file chooser, is answered; the file then holds task;user;date;notes
            ' per line, and an empty notes field is kept as a trailing semicolon.
            Assert.Equal(1, Answering(Sub() w.mnuSaveHistory.PerformClick(), FileName(sFile)))
            Assert.Equal("Show the parcels;ann;Monday;" & vbCrLf & "Check the inset;bob;Tuesday;late" & vbCrLf, File.ReadAllText(sFile))

            w.mnuClearHistory.PerformClick()
            Assert.Empty(Tasks(w))
            Assert.Equal(1, Answering(Sub() w.mnuLoadHistory.PerformClick(), FileName(sFile)))
            ' GetHistory returns the entries in the same semicolon form that was saved.
            Assert.Equal({"Show the parcels;ann;Monday;", "Check the inset;bob;Tuesday;late"}, w.GetHistory().Cast(Of String))
        End Using
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub LoadingAsksBeforeReplacingAndStopsAtABadLine()
        Dim sFile As String = Path.GetTempFileName()
        Using w = NewWindow(SampleHost.Build())
            w.LoadHistoryEntry("Old", "ann", "Monday", "")
            File.WriteAllText(sFile, "")
            ' An empty file raises no replace question and leaves the existing entry in place.
            Assert.Equal(1, Answering(Sub() w.mnuLoadHistory.PerformClick(), FileName(sFile)))
            Assert.Equal({"Old"}, Tasks(w))

            File.WriteAllText(sFile, "A;ann;Monday;" & vbCrLf & "B;bob;Tuesday;" & vbCrLf)
            ' Two dialogs are answered, the file chooser and the replace question: Cancel keeps
            ' the list, No appends after Old, and Yes replaces it.
            Assert.Equal(2, Answering(Sub() w.mnuLoadHistory.PerformClick(), FileName(sFile), Reply(DialogResult.Cancel)))
            Assert.Equal({"Old"}, Tasks(w))
            Assert.Equal(2, Answering(Sub() w.mnuLoadHistory.PerformClick(), FileName(sFile), Reply(DialogResult.No)))
            Assert.Equal({"Old", "A", "B"}, Tasks(w))
            Assert.Equal(2, Answering(Sub() w.mnuLoadHistory.PerformClick(), FileName(sFile), Reply(DialogResult.Yes)))
            Assert.Equal({"A", "B"}, Tasks(w))

            File.WriteAllText(sFile, "C;ann;Monday;" & vbCrLf & "D;bob" & vbCrLf & "E;eve;Friday;" & vbCrLf)
            ' D;bob has only two fields, so loading stops there: C stays, E is never added, and
            ' the extra message is answered with OK.
            Assert.Equal(3, Answering(Sub() w.mnuLoadHistory.PerformClick(), FileName(sFile), Reply(DialogResult.Yes), Reply(DialogResult.OK)))
            Assert.Equal({"C"}, Tasks(w))
        End Using
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub NotesAreEditedCleanedAndKeptOnCancel()
        Using w = NewWindow(SampleHost.Build())
            w.LoadHistoryEntry("Show the parcels", "ann", "Monday", "first")
            ShowTab(w, w.tabHistory)
            ' No entry is selected yet, so editing notes shows a message instead of the notes
            ' dialog.
            Assert.Equal(1, Answering(Sub() w.mnuEditNotes.PerformClick(), Reply(DialogResult.OK)))

            Dim entry As ListViewItem = w.lvwHistory.Items(0)
            entry.Selected = True
            Dim typeNotes = Function(sText As String, bOk As Boolean) As Action(Of Form)
                                Return Sub(f)
                                           Dim notes As frmNotes = CType(f, frmNotes)
                                           notes.TextBox1.Text = sText
                                           If bOk Then notes.btnOk.PerformClick() Else notes.btnCancel.PerformClick()
                                       End Sub
                            End Function
            Assert.Equal(1, Answering(Sub() w.mnuEditNotes.PerformClick(), typeNotes("it's;" & vbCrLf & "done" & vbTab & "now" & New String("x"c, 2000), True)))
            ' The semicolon with its line break, and the tab, each come out as a single space,
            ' turning the 15-character prefix into the 13-character "it's done now". The expected
            ' 1024 - 15 = 1009 x characters are what remains when the raw 2015-character text is
            ' cut to 1024 characters, the first 15 of which are the prefix.
            Assert.Equal("it's done now" & New String("x"c, 1024 - 15), entry.SubItems(3).Text)

            ' Double-clicking the list opens the same notes dialog, and Cancel must leave the
            ' earlier notes in place.
            Assert.Equal(1, Answering(Sub() GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(w.lvwHistory, {EventArgs.Empty}),
                                      typeNotes("changed", False)))
            Assert.StartsWith("it's done now", entry.SubItems(3).Text)
        End Using
    End Sub

    <Fact>
    Public Sub ColumnClicksSortAndReverse()
        Using w = NewWindow(SampleHost.Build())
            w.LoadHistoryEntry("B", "ann", "2026-03-01", "")
            w.LoadHistoryEntry("A", "bob", "2026-12-01", "")
            w.LoadHistoryEntry("C", "eve", "2026-04-01", "")
            ShowTab(w, w.tabHistory)
            Dim click = Sub(iColumn As Integer) GetType(ListView).GetMethod("OnColumnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(w.lvwHistory, {New ColumnClickEventArgs(iColumn)})

            ' The first click on a column sorts it ascending, a second click on the same column
            ' reverses it, and a click on another column sorts that column ascending.
            click(0)
            Assert.Equal({"A", "B", "C"}, Tasks(w))
            click(0)
            Assert.Equal({"C", "B", "A"}, Tasks(w))
            ' Column 2 holds the dates, which sort March (B), April (C), December (A).
            click(2)
            Assert.Equal({"B", "C", "A"}, Tasks(w))
        End Using
    End Sub

End Class
