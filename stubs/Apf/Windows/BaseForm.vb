' Stand-in for the framework library (Esri.Apf.Windows): a Form whose Log and LogException write
' through the default logger.
Imports Esri.Apf.Common.Logging

Namespace Esri.Apf.Windows

    Public Class BaseForm
        Inherits Form

        Protected Sub Log(ByVal sMsg As String)
            NewLogger.DefaultLogger.Log(sMsg)
        End Sub

        Protected Sub LogException(ByVal sMsg As String, ByVal ex As Exception)
            NewLogger.DefaultLogger.LogException(sMsg, ex)
        End Sub

    End Class

End Namespace
