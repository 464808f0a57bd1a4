' Stand-in for the framework library (Esri.Apf.ArcGIS.Framework): wraps the host application and
' gives its document, focus map and editor.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto

Namespace Esri.Apf.ArcGIS.Framework

    Public Class AppHelper

        Public Sub New(ByVal ipApp As ESRI.ArcGIS.Framework.IApplication)
            Application = ipApp
        End Sub

        Public ReadOnly Property Application As ESRI.ArcGIS.Framework.IApplication

        Public ReadOnly Property Document As IMxDocument
            Get
                Return TryCast(Application.Document, IMxDocument)
            End Get
        End Property

        Public ReadOnly Property FocusMap As IMap
            Get
                Dim doc As IMxDocument = Document
                If doc Is Nothing Then Return Nothing
                Return doc.FocusMap
            End Get
        End Property

        ''' <summary>The host's editor extension, found by its name; Nothing when the host has none.</summary>
        Public ReadOnly Property Editor As ESRI.ArcGIS.Editor.IEditor
            Get
                Return TryCast(Application.FindExtensionByName(ESRI.ArcGIS.Editor.Editor.ExtensionName), ESRI.ArcGIS.Editor.IEditor)
            End Get
        End Property

    End Class

    ''' <summary>The tool strip renderer of the host's look.</summary>
    Public Class ArcGISToolstripRenderer
        Inherits ToolStripProfessionalRenderer
    End Class

    ''' <summary>The host's editor settings in the current user's registry.</summary>
    Public Class ArcGISRegistryHelper
        Private Const EditorKey As String = "Software\ArcMap\Editor"

        ''' <summary>HKCU\Software\ArcMap\Editor "UseTemplates": True when absent, else the value is not 0.</summary>
        Public Function UsingTemplates() As Boolean
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(EditorKey)
                If key Is Nothing Then Return True
                Dim value As Object = key.GetValue("UseTemplates")
                If value Is Nothing Then Return True
                Return Convert.ToInt32(value) <> 0
            End Using
        End Function
    End Class

End Namespace
