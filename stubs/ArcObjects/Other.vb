' Stand-in for the host application's API: the remaining interfaces and enums the program names
' (Catalog, DataSourcesFile, Display, Geometry, GISClient, Location). The host is not rebuilt.
Namespace ESRI.ArcGIS.Catalog
    Public Interface IGxCatalogDefaultDatabase
        ReadOnly Property DefaultDatabaseName As Geodatabase.IWorkspaceName
    End Interface
End Namespace

Namespace ESRI.ArcGIS.DataSourcesFile
    Public Interface ICadDrawingLayers
    End Interface
End Namespace

Namespace ESRI.ArcGIS.Display
    Public Interface IRepresentationRule
    End Interface

    Public Interface ISymbolCollection
        Sub Reset()
        Function [Next]() As ISymbolIdentifier2
    End Interface

    Public Interface ISymbolIdentifier2
        ReadOnly Property Name As String
    End Interface
End Namespace

Namespace ESRI.ArcGIS.Geometry
    Public Enum esriGeometryType
        esriGeometryNull
        esriGeometryPoint
        esriGeometryMultipoint
        esriGeometryPolyline
        esriGeometryPolygon
        esriGeometryLine
        esriGeometryMultiPatch
    End Enum
End Namespace

Namespace ESRI.ArcGIS.GISClient
    Public Interface IIMSFeatureClass
    End Interface
End Namespace

Namespace ESRI.ArcGIS.Location
    Public Interface IRouteEventSource
    End Interface
End Namespace
