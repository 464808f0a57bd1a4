' Stand-in for the host application's API (ESRI.ArcGIS.Carto): maps, layers, renderers and edit
' templates, kept in memory, with the host actions that change a map and the events they raise.
' The host itself is not rebuilt.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Carto

    Public Interface ILayer
        ReadOnly Property Name As String
        Property Visible As Boolean
    End Interface

    Public Interface IMap
        ReadOnly Property Name As String
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
        ReadOnly Property Layers(ByVal uid As UID, ByVal recursive As Boolean) As IEnumLayer
    End Interface

    Public Interface IMaps
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal index As Integer) As IMap
    End Interface

    Public Interface IEnumLayer
        Sub Reset()
        Function [Next]() As ILayer
    End Interface

    Public Interface ICompositeLayer
        ReadOnly Property Count As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property Selectable As Boolean
        ReadOnly Property FeatureClass As IFeatureClass
    End Interface

    Public Interface IFeatureLayer2
        ReadOnly Property ShapeType As Geometry.esriGeometryType
        ReadOnly Property FeatureClass As IFeatureClass
    End Interface

    Public Interface IEditTemplate
        ReadOnly Property Layer As ILayer
        ReadOnly Property Name As String
        ReadOnly Property Tool As UID
        ReadOnly Property Tags As String
    End Interface

    Public Interface IEditTemplateManager
        ReadOnly Property Count As Integer
        ReadOnly Property EditTemplate(ByVal index As Integer) As IEditTemplate
    End Interface

    Public Interface ILayerExtensions
        ReadOnly Property ExtensionCount As Integer
        ReadOnly Property Extension(ByVal index As Integer) As Object
    End Interface

    Public Interface IDocumentInfo2
        ReadOnly Property Folder As String
    End Interface

    Public Interface IGeoFeatureLayer
        ReadOnly Property Renderer As IFeatureRenderer
    End Interface

    Public Interface IFeatureRenderer
    End Interface

    Public Interface IUniqueValueRenderer
        ReadOnly Property ValueCount As Integer
        ReadOnly Property Value(ByVal index As Integer) As String
        ReadOnly Property Label(ByVal sValue As String) As String
    End Interface

    Public Interface ISimpleRenderer
    End Interface

    Public Interface IRepresentationRenderer
        ReadOnly Property RepresentationClass As IRepresentationClass
    End Interface

    Public Interface IDimensionLayer
    End Interface

    Public Interface IDimensionClassExtension
        ReadOnly Property DimensionStyles As IDimensionStyles
    End Interface

    Public Interface IDimensionStyles
        Function GetStyles() As IEnumDimensionStyle
    End Interface

    Public Interface IEnumDimensionStyle
        Function [Next]() As IDimensionStyle
    End Interface

    Public Interface IDimensionStyle
        ReadOnly Property Name As String
    End Interface

    Public Interface IAnnotationLayer
    End Interface

    Public Interface IAnnoClass
        ReadOnly Property SymbolCollection As Display.ISymbolCollection
    End Interface

    Public Interface IFDOGraphicsLayer
    End Interface
    Public Interface IBasemapLayer
    End Interface
    Public Interface IGroupLayer
    End Interface
    Public Interface ICadastralFabricLayer
    End Interface
    Public Interface ICadastralFabricSubLayer
    End Interface
    Public Interface ICoverageAnnotationLayer
    End Interface
    Public Interface ITopologyLayer
    End Interface
    Public Interface ICompositeGraphicsLayer
    End Interface
    Public Interface ICadLayer
    End Interface
    Public Interface IRasterLayer
    End Interface
    Public Interface IRasterCatalogLayer
    End Interface
    Public Interface INetworkLayer
    End Interface
    Public Interface ITinLayer
    End Interface
    Public Interface IWMSLayer
    End Interface
    Public Interface IIMSMapLayer
    End Interface
    Public Interface IMapServerLayer
    End Interface

    ''' <summary>The layer (Item) a map added or deleted.</summary>
    Public Class MapItemEventArgs
        Inherits EventArgs
        Public Sub New(ByVal oItem As Object)
            Item = oItem
        End Sub
        Public ReadOnly Property Item As Object
    End Class

    ''' <summary>A data frame. The host actions AddLayer and DeleteLayer raise ItemAdded and ItemDeleted.</summary>
    Public Class Map
        Implements IMap

        Public Event ItemAdded As EventHandler(Of MapItemEventArgs)
        Public Event ItemDeleted As EventHandler(Of MapItemEventArgs)
        Public Event ContentsChanged As EventHandler
        Public Event FocusMapChanged As EventHandler
        Public Event SelectionChanged As EventHandler

        Public Sub New(ByVal sName As String, ByVal ParamArray layers() As ILayer)
            Name = sName
            Items.AddRange(layers)
        End Sub

        Public Property Name As String Implements IMap.Name
        Public ReadOnly Property Items As New List(Of ILayer)

        Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
            Get
                Return Items.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements IMap.Layer
            Get
                Return Items(index)
            End Get
        End Property

        ''' <summary>Every layer; with recursive True the layers inside group layers follow their group.</summary>
        Public ReadOnly Property Layers(ByVal uid As UID, ByVal recursive As Boolean) As IEnumLayer Implements IMap.Layers
            Get
                ' The uid argument is never read, so every layer comes back whatever interface the
                ' caller names. The real IMap.Layers returns only the layers that implement the
                ' interface the UID gives. Tests that pass a filter still see group, raster and
                ' other non-feature layers here.
                Dim all As New List(Of ILayer)
                AddAll(Items, recursive, all)
                Return New EnumLayer(all)
            End Get
        End Property

        Private Shared Sub AddAll(ByVal layers As IEnumerable(Of ILayer), ByVal recursive As Boolean, ByVal all As List(Of ILayer))
            For Each ipLayer As ILayer In layers
                all.Add(ipLayer)
                Dim group As GroupLayer = TryCast(ipLayer, GroupLayer)
                If recursive AndAlso group IsNot Nothing Then AddAll(group.Items, True, all)
            Next
        End Sub

        Public Sub AddLayer(ByVal ipLayer As ILayer)
            Items.Add(ipLayer)
            RaiseEvent ItemAdded(Me, New MapItemEventArgs(ipLayer))
            RaiseEvent ContentsChanged(Me, EventArgs.Empty)
        End Sub

        Public Sub DeleteLayer(ByVal ipLayer As ILayer)
            Items.Remove(ipLayer)
            RaiseEvent ItemDeleted(Me, New MapItemEventArgs(ipLayer))
            RaiseEvent ContentsChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' This only raises SelectionChanged. No feature is selected and no selection set changes,
        ''' unlike a real selection in the host.
        ''' </summary>
        Public Sub SelectFeatures()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub

        Friend Sub OnFocusMapChanged()
            RaiseEvent FocusMapChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class Maps
        Implements IMaps

        Public ReadOnly Property Items As New List(Of Map)

        Public ReadOnly Property Count As Integer Implements IMaps.Count
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As IMap Implements IMaps.Item
            Get
                Return Items(index)
            End Get
        End Property
    End Class

    Friend Class EnumLayer
        Implements IEnumLayer
        Private ReadOnly mItems As List(Of ILayer)
        Private mIndex As Integer

        Public Sub New(ByVal items As List(Of ILayer))
            mItems = items
        End Sub

        Public Sub Reset() Implements IEnumLayer.Reset
            mIndex = 0
        End Sub

        Public Function [Next]() As ILayer Implements IEnumLayer.Next
            If mIndex >= mItems.Count Then Return Nothing
            mIndex += 1
            Return mItems(mIndex - 1)
        End Function
    End Class

    ''' <summary>A layer drawing a feature class; its edit templates live in an EditTemplateManager extension.</summary>
    Public Class FeatureLayer
        Implements IFeatureLayer, IFeatureLayer2, IGeoFeatureLayer, ILayerExtensions

        Public Sub New(ByVal sName As String, ByVal ipFeatureClass As FeatureClass)
            Name = sName
            FeatureClass = ipFeatureClass
            Visible = True
            Selectable = True
            Extensions.Add(New EditTemplateManager())
        End Sub

        Public Property Name As String Implements ILayer.Name
        Public Property Visible As Boolean Implements ILayer.Visible
        Public Property Selectable As Boolean Implements IFeatureLayer.Selectable
        Public ReadOnly Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass, IFeatureLayer2.FeatureClass
        Public Property Renderer As IFeatureRenderer Implements IGeoFeatureLayer.Renderer
        Public ReadOnly Property Extensions As New List(Of Object)

        Public ReadOnly Property ShapeType As Geometry.esriGeometryType Implements IFeatureLayer2.ShapeType
            Get
                Return CType(FeatureClass, FeatureClass).ShapeType
            End Get
        End Property

        Public ReadOnly Property Templates As EditTemplateManager
            Get
                Return Extensions.OfType(Of EditTemplateManager).First()
            End Get
        End Property

        Public ReadOnly Property ExtensionCount As Integer Implements ILayerExtensions.ExtensionCount
            Get
                Return Extensions.Count
            End Get
        End Property

        Public ReadOnly Property Extension(ByVal index As Integer) As Object Implements ILayerExtensions.Extension
            Get
                Return Extensions(index)
            End Get
        End Property
    End Class

    Public Class GroupLayer
        Implements ILayer, ICompositeLayer, IGroupLayer

        Public Sub New(ByVal sName As String, ByVal ParamArray layers() As ILayer)
            Name = sName
            Visible = True
            Items.AddRange(layers)
        End Sub

        Public Property Name As String Implements ILayer.Name
        Public Property Visible As Boolean Implements ILayer.Visible
        Public ReadOnly Property Items As New List(Of ILayer)

        Public ReadOnly Property Count As Integer Implements ICompositeLayer.Count
            Get
                Return Items.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements ICompositeLayer.Layer
            Get
                Return Items(index)
            End Get
        End Property
    End Class

    Public Class EditTemplate
        Implements IEditTemplate

        Public Sub New(ByVal sName As String, ByVal ipLayer As ILayer, ByVal sToolCLSID As String, Optional ByVal sTags As String = "")
            Name = sName
            Layer = ipLayer
            Tool = New UID With {.Value = sToolCLSID}
            Tags = sTags
        End Sub

        Public Property Name As String Implements IEditTemplate.Name
        Public ReadOnly Property Layer As ILayer Implements IEditTemplate.Layer
        Public ReadOnly Property Tool As UID Implements IEditTemplate.Tool
        Public Property Tags As String Implements IEditTemplate.Tags
    End Class

    Public Class EditTemplateManager
        Implements IEditTemplateManager

        Public ReadOnly Property Items As New List(Of IEditTemplate)

        Public ReadOnly Property Count As Integer Implements IEditTemplateManager.Count
            Get
                Return Items.Count
            End Get
        End Property

        Public ReadOnly Property EditTemplate(ByVal index As Integer) As IEditTemplate Implements IEditTemplateManager.EditTemplate
            Get
                Return Items(index)
            End Get
        End Property
    End Class

    Public Class SimpleRenderer
        Implements IFeatureRenderer, ISimpleRenderer
    End Class

    Public Class UniqueValueRenderer
        Implements IFeatureRenderer, IUniqueValueRenderer

        Public ReadOnly Property Labels As New Dictionary(Of String, String)

        Public ReadOnly Property ValueCount As Integer Implements IUniqueValueRenderer.ValueCount
            Get
                Return Labels.Count
            End Get
        End Property

        Public ReadOnly Property Value(ByVal index As Integer) As String Implements IUniqueValueRenderer.Value
            Get
                Return Labels.Keys.ElementAt(index)
            End Get
        End Property

        Public ReadOnly Property Label(ByVal sValue As String) As String Implements IUniqueValueRenderer.Label
            Get
                Return Labels(sValue)
            End Get
        End Property
    End Class

End Namespace
