' Stand-in for the host application's API (ESRI.ArcGIS.SystemUI): the command interfaces that
' the host's commands and tools implement. The host itself is not rebuilt.
Namespace ESRI.ArcGIS.SystemUI

    Public Interface ICommand
        ReadOnly Property Checked As Boolean
        ReadOnly Property Name As String
        ReadOnly Property Category As String
        ReadOnly Property Caption As String
        ReadOnly Property Message As String
        Sub OnClick()
    End Interface

    Public Interface ICommandSubType
        Function GetCount() As Integer
    End Interface

    Public Interface ITool
    End Interface

End Namespace
