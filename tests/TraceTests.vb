' History entries loaded in the window are traced to an XML file, a delimited text file and an
' ODBC data source's TALog table, and this test checks all three. The settings file names the
' three targets only inside the Settings block. A fresh operator name keys both the files and the
' rows, so the cleanup removes only what this run wrote. Trace listeners added during the run are
' removed again in the Finally block.
Imports System.Data.Odbc
Imports System.IO
Imports TaskAssistantHost

''' <summary>History entries traced to an XML file, a delimited text file and the TALog table.</summary>
Public Class TraceTests

    Private Const DataSource As String = "TaskAssistantLog"

    ''' <summary>
    ''' Each ? is filled from values in order. Each row comes back as its fields joined with ";" and
    ''' NULL written as "NULL", the same form as the text trace lines.
    ''' </summary>
    Private Shared Function Query(ByVal sSql As String, ByVal ParamArray values() As String) As List(Of String)
        Dim rows As New List(Of String)
        Using connection As New OdbcConnection("DSN=" & DataSource)
            connection.Open()
            Using command As New OdbcCommand(sSql, connection)
                For Each v As String In values
                    command.Parameters.Add(New OdbcParameter With {.Value = v})
                Next
                Using reader As OdbcDataReader = command.ExecuteReader()
                    While reader.Read()
                        rows.Add(String.Join(";", Enumerable.Range(0, reader.FieldCount).Select(Function(i) If(reader.IsDBNull(i), "NULL", reader.GetString(i)))))
                    End While
                End Using
            End Using
        End Using
        Return rows
    End Function

    <Fact>
    Public Sub EntriesWithAndWithoutNotesReachAllThreeTraces()
        Dim sOperator As String = "tester-" & Guid.NewGuid().ToString("N")
        Dim sXml As String = Path.Combine(Path.GetTempPath(), sOperator & ".xml")
        Dim sText As String = Path.Combine(Path.GetTempPath(), sOperator & ".txt")
        ' This snapshot lets the Finally block remove only the listeners the window added.
        Dim before As List(Of TraceListener) = Trace.Listeners.Cast(Of TraceListener).ToList()
        Try
            Using Settings("TraceToXML", sXml, "TraceToText", sText, "TraceToDB", DataSource)
                Using w = NewWindow(SampleHost.Build())
                    w.LoadHistoryEntry("Show the parcels", sOperator, "Monday", "")
                    w.LoadHistoryEntry("Check the inset", sOperator, "Tuesday", "late")
                    w.LoadHistoryEntry("Draw a lot", sOperator, "Friday", "north;south")
                End Using
            End Using

            ' An empty note leaves a trailing ";" ("…;Monday;"), and the note "north;south"
            ' appears as it was given.
            Dim lines As String() = {"Show the parcels;" & sOperator & ";Monday;", "Check the inset;" & sOperator & ";Tuesday;late", "Draw a lot;" & sOperator & ";Friday;north;south"}
            Assert.Equal(lines, File.ReadAllLines(sText))
            Dim xmlText As String = File.ReadAllText(sXml)
            Assert.All(lines, Sub(l) Assert.Contains(l, xmlText))
            ' Only the Monday and Tuesday rows are expected. The first row's empty note matches ""
            ' rather than "NULL", so it is stored as empty text.
            Assert.Equal({lines(0), lines(1)}, Query("SELECT Task, Operator, EntryDate, Notes FROM TALog WHERE Operator = ? ORDER BY EntryDate", sOperator))
        Finally
            For Each listener As TraceListener In Trace.Listeners.Cast(Of TraceListener).Except(before).ToList()
                Trace.Listeners.Remove(listener)
            Next
            ' The DELETE returns no rows, and the operator name limits it to this run.
            Query("DELETE FROM TALog WHERE Operator = ?", sOperator)
            File.Delete(sXml)
            File.Delete(sText)
        End Try
    End Sub

End Class
