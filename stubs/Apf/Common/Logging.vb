' Stand-in for the framework library (Esri.Apf.Common.Logging): a logger that appends timestamped
' lines to a log file in the temp folder. It never writes to Trace or Debug.
Imports System.IO

Namespace Esri.Apf.Common.Logging

    ''' <summary>Gives the program's default logger.</summary>
    Public Class NewLogger
        Private Shared ReadOnly mDefault As New FileLogger(Path.Combine(Path.GetTempPath(), "TaskAssistant.log"))

        Public Shared ReadOnly Property DefaultLogger As FileLogger
            Get
                Return mDefault
            End Get
        End Property
    End Class

    ''' <summary>Appends one timestamped line per message to its file; a failed write is dropped.</summary>
    Public Class FileLogger
        Private ReadOnly mLock As New Object
        Private ReadOnly msFile As String

        Friend Sub New(ByVal sFile As String)
            msFile = sFile
        End Sub

        Public Sub Log(ByVal sMsg As String)
            Write(sMsg)
        End Sub

        Public Sub LogException(ByVal sMsg As String, ByVal ex As Exception)
            If ex Is Nothing Then
                Write(sMsg)
            Else
                Write(sMsg & " " & ex.ToString())
            End If
        End Sub

        Private Sub Write(ByVal sMsg As String)
            Dim sLine As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "  " & sMsg & Environment.NewLine
            SyncLock mLock
                Try
                    File.AppendAllText(msFile, sLine)
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
            End SyncLock
        End Sub
    End Class

End Namespace
