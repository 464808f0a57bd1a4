' Stand-in for the host application's API (ESRI.ArcGIS.Geodatabase): feature classes with their
' subtypes, and the default geodatabase workspace, kept in memory. The host itself is not rebuilt.
Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriFeatureType
        esriFTSimple = 1
        esriFTSimpleJunction
        esriFTSimpleEdge
        esriFTComplexJunction
        esriFTComplexEdge
        esriFTAnnotation
        esriFTDimension
    End Enum

    Public Interface IFeatureClass
        ReadOnly Property Extension As Object
        ReadOnly Property FeatureType As esriFeatureType
    End Interface

    ''' <summary>The dataset's own name, which a layer showing it may not share.</summary>
    Public Interface IDataset
        ReadOnly Property Name As String
    End Interface

    ''' <summary>The subtype codes and names of a feature class.</summary>
    Public Interface ISubtypes
        ReadOnly Property Subtypes As IDictionary(Of Integer, String)
    End Interface

    Public Interface IRepresentationClass
        ReadOnly Property RepresentationRules As IRepresentationRules
    End Interface

    Public Interface IRepresentationRules
        Sub Reset()
        Sub [Next](ByRef ruleID As Integer, ByRef rule As Display.IRepresentationRule)
        ReadOnly Property Name(ByVal ruleID As Integer) As String
    End Interface

    Public Interface IWorkspaceName
    End Interface

    Public Interface IWorkspace
    End Interface

    Public Class FeatureClass
        Implements IFeatureClass, IDataset, ISubtypes

        Public Sub New(ByVal sName As String, ByVal eShapeType As Geometry.esriGeometryType, Optional ByVal eFeatureType As esriFeatureType = esriFeatureType.esriFTSimple)
            Name = sName
            ShapeType = eShapeType
            FeatureType = eFeatureType
        End Sub

        Public ReadOnly Property Name As String Implements IDataset.Name
        Public ReadOnly Property ShapeType As Geometry.esriGeometryType
        Public ReadOnly Property FeatureType As esriFeatureType Implements IFeatureClass.FeatureType
        Public Property Extension As Object Implements IFeatureClass.Extension
        ''' <summary>
        ''' A sorted dictionary from code to name, so codes come out in ascending order. ArcObjects'
        ''' ISubtypes.Subtypes gives an IEnumSubtype enumerator instead of a dictionary.
        ''' </summary>
        Public ReadOnly Property Subtypes As IDictionary(Of Integer, String) = New SortedDictionary(Of Integer, String) Implements ISubtypes.Subtypes
    End Class

    ''' <summary>A geodatabase; it may hold geoprocessing toolboxes.</summary>
    Public Class Workspace
        Implements IWorkspace, Geoprocessing.IToolboxContainer
        Public ReadOnly Property Toolboxes As New List(Of Geoprocessing.IGPToolbox2) Implements Geoprocessing.IToolboxContainer.Toolboxes
    End Class

    Public Class WorkspaceName
        Implements IWorkspaceName, esriSystem.IName
        Private ReadOnly mWorkspace As Workspace

        Public Sub New(ByVal ipWorkspace As Workspace)
            mWorkspace = ipWorkspace
        End Sub

        Public Function Open() As Object Implements esriSystem.IName.Open
            Return mWorkspace
        End Function
    End Class

End Namespace
