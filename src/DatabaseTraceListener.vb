' Writes trace messages as rows of the TALog table through ODBC. Write splits a
' semicolon-separated message into fields and picks a parameterized INSERT by field count.
' WriteLine sends its message to Write. ExecuteSQL opens a new connection for each statement and
' closes it afterwards. Any exception in these steps is caught and dropped, so logging never
' raises to the caller.
Option Explicit On
Imports System.Data
Imports System.Data.Odbc

Public Class DatabaseTraceListener
    Inherits System.Diagnostics.TraceListener

    Private msConnection As String

    Public Sub New(ByVal sConnection As String, ByVal sName As String)
        MyBase.New(sName)

        ' The constructor argument is used as an ODBC data source name, not as a full connection
        ' string.
        msConnection = ("DSN=" & sConnection)

    End Sub

    Public Overloads Overrides Sub Write(ByVal message As String)
        Dim sSQL As String = ""
        Dim alSplit() As String
        Dim aValues() As String = Nothing

        Try
            alSplit = message.Split(";".ToCharArray)

            ' For example "Load;jsmith;2020-01-01" gives three fields (Task, Operator, EntryDate),
            ' and a fourth field adds Notes. Any other count leaves sSQL empty, so ExecuteSQL does
            ' nothing.
            If alSplit.Length = 3 Then
                sSQL = "INSERT INTO TALog (Task, Operator, EntryDate) Values(?,?,?)"
                aValues = New String() {alSplit(0), alSplit(1), alSplit(2)}
            ElseIf alSplit.Length = 4 Then
                sSQL = "INSERT INTO TALog (Task, Operator, EntryDate, Notes) Values(?,?,?,?)"
                aValues = New String() {alSplit(0), alSplit(1), alSplit(2), alSplit(3)}
            End If

            ExecuteSQL(sSQL, aValues)
        Catch ex As Exception

        End Try
    End Sub

    Public Overloads Overrides Sub WriteLine(ByVal message As String)
        Write(message)
    End Sub

    Private Sub UpdateLogEntry(ByVal message As String)
        Dim sSQL As String = ""
        Dim alSplit() As String
        Dim aValues() As String = Nothing

        Try
            alSplit = message.Split(";".ToCharArray)

            If alSplit.Length = 3 Then
                ' Skip
            ElseIf alSplit.Length = 4 Then
                ' The key columns come last in the statement, so the Notes value (field 3) is
                ' placed first in aValues to match the placeholder order.
                sSQL = "UPDATE TALog SET Notes = ? WHERE " & _
                        "Task = ? AND Operator = ? AND EntryDate = ?"
                aValues = New String() {alSplit(3), alSplit(0), alSplit(1), alSplit(2)}
            End If

            ExecuteSQL(sSQL, aValues)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ExecuteSQL(ByVal sQuery As String, ByVal aValues() As String)
        Dim oConnection As OdbcConnection = Nothing
        Dim oCommand As IDbCommand = Nothing

        Try
            If sQuery.Length > 0 Then
                oConnection = New OdbcConnection(msConnection)
                oConnection.Open()

                oCommand = New OdbcCommand(sQuery, oConnection)
                ' ODBC placeholders are positional, so parameters must be added in the same order
                ' as the question marks.
                If Not aValues Is Nothing Then
                    For Each sValue As String In aValues
                        Dim oParameter As IDbDataParameter = oCommand.CreateParameter()
                        oParameter.Value = sValue
                        oCommand.Parameters.Add(oParameter)
                    Next
                End If
                oCommand.ExecuteNonQuery()
            End If
        Catch exp As Exception

        Finally
            ' Make sure to destroy the query, and
            ' close the database connection.
            If Not oCommand Is Nothing Then
                oCommand = Nothing
            End If

            ' The connection is closed only if Open succeeded, so a failed Open does not cause a
            ' second error in Finally.
            If Not oConnection Is Nothing AndAlso oConnection.State = ConnectionState.Open Then oConnection.Close()
            oConnection = Nothing
        End Try
    End Sub

End Class
