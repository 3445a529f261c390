Namespace ApHydro

    ''' <summary>
    ''' Raster helpers shared by the hydro functions.
    ''' </summary>
    Public Class RasterHelper

        ''' <summary>The mean of a raster's cell width and height; 0 with exMessage set when it has none.</summary>
        Public Shared Function GetMeanCellSize(ByVal raster As Object, ByRef exMessage As String) As Double
            Dim rasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps = TryCast(raster, ESRI.ArcGIS.DataSourcesRaster.IRasterProps)
            If rasterProps Is Nothing Then
                exMessage = "The dataset is not a raster."
                Return 0
            End If
            Return (rasterProps.MeanCellSize.X + rasterProps.MeanCellSize.Y) / 2
        End Function

    End Class

End Namespace
