' Stand-in for the framework library (Esri.Apf.ArcGIS): a feature layer's subtypes and the
' geoprocessing toolboxes the host application and a workspace hold.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

Namespace Esri.Apf.ArcGIS

    Public Class LayerSubtype

        Public Sub New(ByVal iCode As Integer, ByVal sName As String)
            SubtypeCode = iCode
            SubtypeName = sName
        End Sub

        Public ReadOnly Property SubtypeCode As Integer
        Public ReadOnly Property SubtypeName As String
    End Class

    Public Class FeatureLayerHelper
        Private ReadOnly mLayer As IFeatureLayer

        Public Sub New(ByVal ipFeatureLayer As IFeatureLayer)
            mLayer = ipFeatureLayer
        End Sub

        ''' <summary>Subtype code to LayerSubtype, in code order, from the feature class; empty when it has no subtypes.</summary>
        Public ReadOnly Property LayerSubtypes As IDictionary
            Get
                Dim list As New SortedList
                Dim ipSubtypes As ISubtypes = Nothing
                If mLayer IsNot Nothing Then ipSubtypes = TryCast(mLayer.FeatureClass, ISubtypes)
                If ipSubtypes Is Nothing OrElse ipSubtypes.Subtypes Is Nothing Then Return list
                For Each entry As KeyValuePair(Of Integer, String) In ipSubtypes.Subtypes
                    list(entry.Key) = New LayerSubtype(entry.Key, entry.Value)
                Next
                Return list
            End Get
        End Property
    End Class

    Public Class GPToolboxUtils

        Public Function GetToolboxDisplayName(ByVal ipToolbox As IGPToolbox2) As String
            Return ipToolbox.DisplayName
        End Function

    End Class

    ''' <summary>The geoprocessing toolboxes of the application and of a workspace, keyed by display name.</summary>
    Public Class ManipulateGPItems
        Private ReadOnly mApp As ESRI.ArcGIS.Framework.IApplication

        Public Sub New(ByVal ipApp As ESRI.ArcGIS.Framework.IApplication)
            mApp = ipApp
        End Sub

        ''' <summary>The toolboxes of the application's geoprocessing environment (sPath is the caller's search folder).</summary>
        Public Function GetArcToolboxToolboxes(ByVal sPath As String) As Hashtable
            Return ToolboxesOf(TryCast(mApp, IToolboxContainer))
        End Function

        ''' <summary>The toolboxes the workspace holds; empty when it holds none.</summary>
        Public Function GetGeodatabaseToolboxes(ByVal ipWorkspace As IWorkspace) As Hashtable
            Return ToolboxesOf(TryCast(ipWorkspace, IToolboxContainer))
        End Function

        Private Shared Function ToolboxesOf(ByVal container As IToolboxContainer) As Hashtable
            Dim table As New Hashtable
            If container Is Nothing OrElse container.Toolboxes Is Nothing Then Return table
            For Each ipToolbox As IGPToolbox2 In container.Toolboxes
                table(ipToolbox.DisplayName) = ipToolbox
            Next
            Return table
        End Function
    End Class

End Namespace
