' Stand-in for the host's raster contracts: ESRI.ArcGIS.DataSourcesRaster (raster properties, bands,
' statistics, raster workspaces), ESRI.ArcGIS.GeoAnalyst (analysis environment, conversion) and
' ESRI.ArcGIS.SpatialAnalyst (the map-algebra operators).
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.DataSourcesRaster

    Public Interface IRasterProps
        ReadOnly Property Extent() As IEnvelope
        ReadOnly Property SpatialReference() As ISpatialReference
        ReadOnly Property MeanCellSize() As IPoint
        ReadOnly Property Width() As Integer
        ReadOnly Property Height() As Integer
        ReadOnly Property NoDataValue() As Object
    End Interface

    ''' <summary>
    ''' Declares only Maximum, Minimum and Mean. The library's interface also reports
    ''' StandardDeviation and other statistics.
    ''' </summary>
    Public Interface IRasterStatistics
        ReadOnly Property Maximum() As Double
        ReadOnly Property Minimum() As Double
        ReadOnly Property Mean() As Double
    End Interface

    Public Interface IRasterBand
        ReadOnly Property RasterDataset() As IRasterDataset
        Function Statistics() As IRasterStatistics
    End Interface

    Public Interface IRasterBandCollection
        ReadOnly Property Count() As Integer
        ReadOnly Property Item(ByVal index As Integer) As IRasterBand
    End Interface

    Public Interface IRasterWorkspace
        Function OpenRasterDataset(ByVal Name As String) As IRasterDataset
    End Interface

End Namespace

Namespace ESRI.ArcGIS.GeoAnalyst

    Public Enum esriRasterEnvSettingEnum
        esriRasterEnvMinOf = 1
        esriRasterEnvMaxOf = 2
        esriRasterEnvValue = 3
        esriRasterEnvIntersectionOf = 4
        esriRasterEnvUnionOf = 5
    End Enum

    Public Enum esriGeoAnalysisStatisticsEnum
        esriGeoAnalysisStatsMean = 0
        esriGeoAnalysisStatsMajority = 1
        esriGeoAnalysisStatsMaximum = 2
        esriGeoAnalysisStatsMedian = 3
        esriGeoAnalysisStatsMinimum = 4
        esriGeoAnalysisStatsMinority = 5
        esriGeoAnalysisStatsRange = 6
        esriGeoAnalysisStatsStd = 7
        esriGeoAnalysisStatsSum = 8
        esriGeoAnalysisStatsVariety = 9
    End Enum

    Public Interface IRasterAnalysisEnvironment
        Property Mask() As IGeoDataset
        Property OutSpatialReference() As ISpatialReference
        Property OutWorkspace() As IWorkspace
        Sub SetCellSize(ByVal envType As esriRasterEnvSettingEnum, Optional ByVal cellSizeProvider As Object = Nothing)
        Sub GetCellSize(ByRef envType As esriRasterEnvSettingEnum, ByRef cellSize As Object)
        Sub SetExtent(ByVal envType As esriRasterEnvSettingEnum, Optional ByVal extentProvider As Object = Nothing, Optional ByVal snapRasterData As Object = Nothing)
        Sub GetExtent(ByRef envType As esriRasterEnvSettingEnum, ByRef extent As IEnvelope)
        Sub SetAsNewDefaultEnvironment()
        Sub RestoreToPreviousDefaultEnvironment()
        Sub Reset()
    End Interface

    Public Interface IFeatureClassDescriptor
        Sub Create(ByVal FeatureClass As IFeatureClass, ByVal QueryFilter As IQueryFilter, ByVal fieldName As String)
        Sub CreateFromSelectionSet(ByVal selectionSet As ISelectionSet, ByVal QueryFilter As IQueryFilter, ByVal fieldName As String)
    End Interface

    Public Interface IConversionOp
        Function RasterDataToPolygonFeatureData(ByVal geoDataset As IGeoDataset, ByVal outWorkspace As IWorkspace, ByVal outName As String, ByVal doWeed As Boolean) As IGeoDataset
        Function RasterDataToPointFeatureData(ByVal geoDataset As IGeoDataset, ByVal outWorkspace As IWorkspace, ByVal outName As String) As IGeoDataset
        Function ToRasterDataset(ByVal geoDataset As IGeoDataset, ByVal rasterFormat As String, ByVal outWorkspace As IWorkspace, ByVal outName As String) As IRasterDataset
    End Interface

    Public Interface IRasterConvertHelper
        Function ToRaster1(ByVal geoDataset As IGeoDataset, ByVal rasterFormat As String, ByVal environment As IRasterAnalysisEnvironment) As IGeoDataset
        Function ToShapefile(ByVal geoDataset As IGeoDataset, ByVal geometryType As esriGeometryType, ByVal environment As IRasterAnalysisEnvironment) As IFeatureClass
    End Interface

    Public Interface IRasterMakerOp
        Function MakeConstant(ByVal constantValue As Double, ByVal isInteger As Boolean) As IGeoDataset
    End Interface

End Namespace

Namespace ESRI.ArcGIS.SpatialAnalyst

    ''' <summary>
    ''' Declares only Watershed and FlowLength. The Spatial Analyst interface of this name also has
    ''' FlowDirection, FlowAccumulation, Fill and Sink, so code written against this stub cannot
    ''' call those.
    ''' </summary>
    Public Interface IHydrologyOp
        Function Watershed(ByVal directionRaster As IGeoDataset, ByVal sourceRaster As IGeoDataset) As IGeoDataset
        Function FlowLength(ByVal directionRaster As IGeoDataset, ByVal downstream As Boolean, Optional ByVal weightRaster As Object = Nothing) As IGeoDataset
    End Interface

    Public Interface IZonalOp
        Function ZonalStatistics(ByVal zoneDataset As IGeoDataset, ByVal valueRaster As IGeoDataset, ByVal statisticsType As ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisStatisticsEnum, Optional ByVal ignoreNoData As Boolean = True) As IGeoDataset
        Function ZonalStatisticsAsTable(ByVal zoneDataset As IGeoDataset, ByVal valueRaster As IGeoDataset, Optional ByVal ignoreNoData As Boolean = True) As ITable
    End Interface

    Public Interface IDistanceOp
        Function EucDistanceFull(ByVal sourceData As IGeoDataset, ByVal createDistance As Boolean, ByVal createDirection As Boolean, ByVal createAllocation As Boolean, Optional ByVal valueRaster As Object = Nothing, Optional ByVal maxDistance As Object = Nothing) As IGeoDataset
        Function CostPathAsPolyline(ByVal sourceData As Object, ByVal distanceRaster As IGeoDataset, ByVal backlinkRaster As IGeoDataset) As IGeoDataset
    End Interface

    Public Interface IExtractionOp
        Function Points(ByVal inRaster As IGeoDataset, ByVal inPoints As ESRI.ArcGIS.Geometry.IPointCollection, ByVal selectInside As Boolean) As IGeoDataset
    End Interface

    Public Interface IConditionalOp
        Function Con(ByVal conditionalRaster As IRaster, ByVal trueRaster As IGeoDataset, Optional ByVal falseRaster As Object = Nothing) As IGeoDataset
        Function SetNull(ByVal conditionalRaster As IGeoDataset, ByVal falseRaster As IGeoDataset) As IGeoDataset
    End Interface

    Public Interface IMathOp
        Function Minus(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
    End Interface

    Public Interface ILogicalOp
        Function GreaterThan(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
        Function LessThanEqual(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
        Function NotEqual(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
    End Interface

End Namespace
