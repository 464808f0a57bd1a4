' Stand-in for the framework library (Esri.Apf.Common.IO): reads and writes whole text files.
Imports System.IO

Namespace Esri.Apf.Common.IO

    Public Class TextFileIO

        Public Shared Function GetFileAsString(ByVal sFile As String) As String
            Return File.ReadAllText(sFile)
        End Function

        Public Shared Sub PutFileAsString(ByVal sFile As String, ByVal sText As String)
            File.WriteAllText(sFile, sText)
        End Sub

    End Class

End Namespace
