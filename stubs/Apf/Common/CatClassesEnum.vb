' Stand-in for the framework library (Esri.Apf.Common): walks the classes registered in a
' component category of the host.
Imports ESRI.ArcGIS.esriSystem

Namespace Esri.Apf.Common

    Public Class CatClassesEnum
        Private ReadOnly mClasses As List(Of Type)
        Private mIndex As Integer

        Public Sub New(ByVal categoryID As Guid)
            mClasses = ComponentCategoryManager.ClassesInCategory(categoryID.ToString("B"))
        End Sub

        ''' <summary>Gives the next class's id and ProgID (as ProgIdFromCLSID gives it); False at the end.</summary>
        Public Function NextCLSIDAndProgID(ByRef clsid As Guid, ByRef sProgID As String) As Boolean
            If mIndex >= mClasses.Count Then Return False
            clsid = mClasses(mIndex).GUID
            sProgID = ComInterop.ProgIdFromCLSID(clsid)
            mIndex += 1
            Return True
        End Function

    End Class

End Namespace
