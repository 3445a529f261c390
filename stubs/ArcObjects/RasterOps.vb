' Stand-in for the host's raster operators (ESRI.ArcGIS.GeoAnalyst and ESRI.ArcGIS.SpatialAnalyst):
' each operator class keeps its own analysis environment. The grid computations come with the
' raster stage; until then a call reports that the operation is not available here.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.GeoAnalyst

    Public Class RasterOperator
        Inherits RasterAnalysis

        Protected Shared Function NotAvailable(ByVal operation As String) As NotImplementedException
            Return New NotImplementedException(operation & " is not available in this host stand-in yet.")
        End Function
    End Class

    Public Class FeatureClassDescriptor
        Implements IFeatureClassDescriptor

        Public Sub Create(ByVal FeatureClass As IFeatureClass, ByVal QueryFilter As IQueryFilter, ByVal fieldName As String) Implements IFeatureClassDescriptor.Create
            Throw New NotImplementedException("FeatureClassDescriptor.Create")
        End Sub

        Public Sub CreateFromSelectionSet(ByVal selectionSet As ISelectionSet, ByVal QueryFilter As IQueryFilter, ByVal fieldName As String) Implements IFeatureClassDescriptor.CreateFromSelectionSet
            Throw New NotImplementedException("FeatureClassDescriptor.CreateFromSelectionSet")
        End Sub
    End Class

    Public Class FeatureClassDescriptorClass
        Inherits FeatureClassDescriptor
    End Class

    Public Class RasterConversionOp
        Inherits RasterOperator
        Implements IConversionOp

        Public Function RasterDataToPolygonFeatureData(ByVal geoDataset As IGeoDataset, ByVal outWorkspace As IWorkspace, ByVal outName As String, ByVal doWeed As Boolean) As IGeoDataset Implements IConversionOp.RasterDataToPolygonFeatureData
            Throw NotAvailable("RasterDataToPolygonFeatureData")
        End Function

        Public Function RasterDataToPointFeatureData(ByVal geoDataset As IGeoDataset, ByVal outWorkspace As IWorkspace, ByVal outName As String) As IGeoDataset Implements IConversionOp.RasterDataToPointFeatureData
            Throw NotAvailable("RasterDataToPointFeatureData")
        End Function

        Public Function ToRasterDataset(ByVal geoDataset As IGeoDataset, ByVal rasterFormat As String, ByVal outWorkspace As IWorkspace, ByVal outName As String) As IRasterDataset Implements IConversionOp.ToRasterDataset
            Throw NotAvailable("ToRasterDataset")
        End Function
    End Class

    Public Class RasterConversionOpClass
        Inherits RasterConversionOp
    End Class

End Namespace

Namespace ESRI.ArcGIS.SpatialAnalyst

    Public Class RasterHydrologyOp
        Inherits ESRI.ArcGIS.GeoAnalyst.RasterOperator
        Implements IHydrologyOp

        Public Function Watershed(ByVal directionRaster As IGeoDataset, ByVal sourceRaster As IGeoDataset) As IGeoDataset Implements IHydrologyOp.Watershed
            Throw NotAvailable("Watershed")
        End Function

        Public Function FlowLength(ByVal directionRaster As IGeoDataset, ByVal downstream As Boolean, Optional ByVal weightRaster As Object = Nothing) As IGeoDataset Implements IHydrologyOp.FlowLength
            Throw NotAvailable("FlowLength")
        End Function
    End Class

    Public Class RasterHydrologyOpClass
        Inherits RasterHydrologyOp
    End Class

    Public Class RasterExtractionOp
        Inherits ESRI.ArcGIS.GeoAnalyst.RasterOperator
        Implements IExtractionOp

        Public Function Points(ByVal inRaster As IGeoDataset, ByVal inPoints As IPointCollection, ByVal selectInside As Boolean) As IGeoDataset Implements IExtractionOp.Points
            Throw NotAvailable("Points")
        End Function
    End Class

    Public Class RasterExtractionOpClass
        Inherits RasterExtractionOp
    End Class

    Public Class RasterDistanceOp
        Inherits ESRI.ArcGIS.GeoAnalyst.RasterOperator
        Implements IDistanceOp

        Public Function EucDistanceFull(ByVal sourceData As IGeoDataset, ByVal createDistance As Boolean, ByVal createDirection As Boolean, ByVal createAllocation As Boolean, Optional ByVal valueRaster As Object = Nothing, Optional ByVal maxDistance As Object = Nothing) As IGeoDataset Implements IDistanceOp.EucDistanceFull
            Throw NotAvailable("EucDistanceFull")
        End Function

        Public Function CostPathAsPolyline(ByVal sourceData As IGeoDataset, ByVal distanceRaster As IGeoDataset, ByVal backlinkRaster As IGeoDataset) As IGeoDataset Implements IDistanceOp.CostPathAsPolyline
            Throw NotAvailable("CostPathAsPolyline")
        End Function
    End Class

    Public Class RasterDistanceOpClass
        Inherits RasterDistanceOp
    End Class

    Public Class RasterConditionalOp
        Inherits ESRI.ArcGIS.GeoAnalyst.RasterOperator
        Implements IConditionalOp

        Public Function Con(ByVal conditionalRaster As IRaster, ByVal trueRaster As IGeoDataset, Optional ByVal falseRaster As Object = Nothing) As IGeoDataset Implements IConditionalOp.Con
            Throw NotAvailable("Con")
        End Function

        Public Function SetNull(ByVal conditionalRaster As IGeoDataset, ByVal falseRaster As IGeoDataset) As IGeoDataset Implements IConditionalOp.SetNull
            Throw NotAvailable("SetNull")
        End Function
    End Class

    Public Class RasterConditionalOpClass
        Inherits RasterConditionalOp
    End Class

End Namespace
