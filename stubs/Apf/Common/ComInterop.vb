' Stand-in for the framework library (Esri.Apf.Common.ComInterop): the ProgID of a class id, found
' among the classes the host's component category manager knows by their Guid attribute.
Imports ESRI.ArcGIS.esriSystem

Namespace Esri.Apf.Common.ComInterop

    Public Module ComInteropSupport

        ''' <summary>What ProgIdFromCLSID gives for a class id that no class carries.</summary>
        Private Const ClassNotRegistered As String = "Class not registered"

        ''' <summary>The ProgId attribute of the class whose Guid is clsid, else its full type name.</summary>
        Public Function ProgIdFromCLSID(ByVal clsid As Guid) As String
            Dim t As Type = ComponentCategoryManager.FindClass(clsid)
            If t Is Nothing Then Return ClassNotRegistered
            Dim sProgID As String = ComponentCategoryManager.ProgIdOf(t)
            If String.IsNullOrEmpty(sProgID) Then Return t.FullName
            Return sProgID
        End Function

        ''' <summary>The same for the "{...}" text of a UID value.</summary>
        Public Function ProgIdFromCLSID(ByVal sCLSID As String) As String
            Dim clsid As Guid
            If sCLSID Is Nothing OrElse Not Guid.TryParse(sCLSID.Trim(), clsid) Then Return ClassNotRegistered
            Return ProgIdFromCLSID(clsid)
        End Function

    End Module

End Namespace
