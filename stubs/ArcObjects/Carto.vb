' Stand-in for the host's ESRI.ArcGIS.Carto: the map, its layers, selections, graphics, renderers and
' label properties (renderers and labels are plain holders: nothing is drawn from them).
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display

Namespace ESRI.ArcGIS.Carto

    Public Interface ILayer
        Property Name() As String
        Property Visible() As Boolean
        ReadOnly Property Valid() As Boolean
        ReadOnly Property AreaOfInterest() As IEnvelope
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass() As IFeatureClass
        Function Search(ByVal queryFilter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor
    End Interface

    Public Interface IGeoFeatureLayer
        Inherits IFeatureLayer
        Property Renderer() As IFeatureRenderer
        Property DisplayField() As String
        Property DisplayAnnotation() As Boolean
        ReadOnly Property AnnotationProperties() As IAnnotateLayerPropertiesCollection
        Property RendererPropertyPageClassID() As UID
    End Interface

    Public Interface IFeatureLayerDefinition
        Property DefinitionExpression() As String
    End Interface

    Public Interface ISelectionEvents
        Sub SelectionChanged()
    End Interface

    Public Interface IBasicGeoprocessor
        Function Dissolve(ByVal inputTable As ITable, ByVal useSelected As Boolean, ByVal dissolveField As String, ByVal summaryFields As String, ByVal outputName As IDatasetName) As ITable
    End Interface

    Public Interface IFeatureSelection
        Property SelectionSet() As ISelectionSet
        Sub Add(ByVal Feature As IFeature)
        Sub Clear()
        Sub SelectFeatures(ByVal Filter As IQueryFilter, ByVal Method As esriSelectionResultEnum, ByVal justOne As Boolean)
    End Interface

    Public Enum esriSelectionResultEnum
        esriSelectionResultNew = 0
        esriSelectionResultAdd = 1
        esriSelectionResultSubtract = 2
        esriSelectionResultAnd = 3
        esriSelectionResultXOR = 4
    End Enum

    Public Interface IRasterLayer
        Inherits ILayer
        ReadOnly Property Raster() As IRaster
        Sub CreateFromDataset(ByVal rasterDataset As IRasterDataset)
        Sub CreateFromRaster(ByVal Raster As IRaster)
        Sub CreateFromFilePath(ByVal path As String)
    End Interface

    Public Interface ICompositeLayer
        ReadOnly Property Count() As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
    End Interface

    Public Interface IGroupLayer
        Inherits ILayer
        Sub Add(ByVal Layer As ILayer)
    End Interface

    Public Interface IEnumLayer
        Function [Next]() As ILayer
        Sub Reset()
    End Interface

    Public Interface IIdentify
        Function Identify(ByVal geom As IGeometry) As IArray
    End Interface

    Public Interface IIdentifyObj
        ReadOnly Property Name() As String
    End Interface

    Public Interface IRasterIdentifyObj
        ReadOnly Property MapTip() As String
        ReadOnly Property Location() As IPoint
    End Interface

    Public Interface IStandaloneTable
        Property Name() As String
        Property Table() As ITable
    End Interface

    Public Interface IStandaloneTableCollection
        ReadOnly Property StandaloneTableCount() As Integer
        ReadOnly Property StandaloneTable(ByVal index As Integer) As IStandaloneTable
        Sub AddStandaloneTable(ByVal table As IStandaloneTable)
        Sub RemoveStandaloneTable(ByVal table As IStandaloneTable)
    End Interface

    Public Interface IMap
        Property Name() As String
        ReadOnly Property LayerCount() As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
        ReadOnly Property Layers(Optional ByVal uid As UID = Nothing, Optional ByVal recursive As Boolean = False) As IEnumLayer
        Sub AddLayer(ByVal Layer As ILayer)
        Sub DeleteLayer(ByVal Layer As ILayer)
        Property SpatialReference() As ISpatialReference
        Property MapUnits() As esriUnits
        ReadOnly Property FeatureSelection() As ISelection
        ReadOnly Property SelectionCount() As Integer
        Sub ClearSelection()
    End Interface

    ''' <summary>The selected features of a map, read as an enumeration of features.</summary>
    Public Interface ISelection
    End Interface

    Public Interface IActiveView
        Property Extent() As IEnvelope
        ReadOnly Property GraphicsContainer() As IGraphicsContainer
        ReadOnly Property ScreenDisplay() As IScreenDisplay
        ReadOnly Property FocusMap() As IMap
        Sub Refresh()
        Sub ContentsChanged()
        Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope)
    End Interface

    Public Enum esriViewDrawPhase
        esriViewNone = 0
        esriViewBackground = 1
        esriViewGeography = 2
        esriViewGeoSelection = 4
        esriViewGraphics = 8
        esriViewGraphicSelection = 16
        esriViewForeground = 32
    End Enum

    Public Interface IGraphicsContainer
        Sub AddElement(ByVal Element As IElement, ByVal zorder As Integer)
        Sub DeleteElement(ByVal Element As IElement)
        Sub DeleteAllElements()
        Function [Next]() As IElement
        Sub Reset()
    End Interface

    ''' <summary>
    ''' Only Geometry is declared here; the ArcObjects element also has Locked, Draw, QueryBounds
    ''' and HitTest.
    ''' </summary>
    Public Interface IElement
        Property Geometry() As IGeometry
    End Interface

    Public Interface IElementProperties
        Property Name() As String
    End Interface

    Public Interface IMarkerElement
        Property Symbol() As IMarkerSymbol
    End Interface

    Public Interface ILineElement
        Property Symbol() As ILineSymbol
    End Interface

    Public Interface IFillShapeElement
        Property Symbol() As IFillSymbol
    End Interface

    Public Interface IPolygonElement
    End Interface

    ''' <summary>
    ''' Empty in this stub, while the ArcObjects renderer interface declares drawing members such as
    ''' Draw and CanRender.
    ''' </summary>
    Public Interface IFeatureRenderer
    End Interface

    Public Interface IUniqueValueRenderer
        Property FieldCount() As Integer
        Property Field(ByVal index As Integer) As String
        Property FieldType(ByVal index As Integer) As Boolean
        Property DefaultSymbol() As ISymbol
        Property UseDefaultSymbol() As Boolean
        Property ColorScheme() As String
        Property Label(ByVal valueText As String) As String
        Property Symbol(ByVal valueText As String) As ISymbol
        Sub AddValue(ByVal Value As String, ByVal Heading As String, ByVal Symbol As ISymbol)
    End Interface

    Public Interface ILegendGroup
        Property Visible() As Boolean
    End Interface

    Public Interface ILegendInfo
        ReadOnly Property LegendGroup(ByVal index As Integer) As ILegendGroup
        ReadOnly Property LegendGroupCount() As Integer
    End Interface

    Public Interface IAnnotateLayerProperties
        Property [Class]() As String
        Property WhereClause() As String
    End Interface

    Public Interface IAnnotateLayerPropertiesCollection
        ReadOnly Property Count() As Integer
        Sub QueryItem(ByVal index As Integer, ByRef properties As IAnnotateLayerProperties, ByRef placedElements As Object, ByRef unplacedElements As Object)
    End Interface

    Public Interface ILabelEngineLayerProperties
        Property Expression() As String
        Property Symbol() As ITextSymbol
    End Interface

    Public Interface IActiveViewEvents_Event
        Event SelectionChanged()
        Event FocusMapChanged()
    End Interface

    Public Delegate Sub IActiveViewEvents_SelectionChangedEventHandler()
    Public Delegate Sub IActiveViewEvents_FocusMapChangedEventHandler()

End Namespace
