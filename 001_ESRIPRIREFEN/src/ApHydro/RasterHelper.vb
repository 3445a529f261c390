Namespace ApHydro

    ''' <summary>
    ''' Raster helpers shared by the hydro functions.
    ''' </summary>
    Public Class RasterHelper

        ''' <summary>The mean of a raster's cell width and height; 0 with exMessage set when it has none.</summary>
        Public Shared Function GetMeanCellSize(ByVal raster As Object, ByRef exMessage As String) As Double
            ' TryCast returns Nothing for any object that lacks IRasterProps, including Nothing
            ' itself, so a dataset that is not a raster takes the error path instead of throwing.
            ' exMessage is written only on failure and keeps its passed value on success.
            Dim rasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps = TryCast(raster, ESRI.ArcGIS.DataSourcesRaster.IRasterProps)
            If rasterProps Is Nothing Then
                exMessage = "The dataset is not a raster."
                Return 0
            End If
            ' The two axes are averaged. For example, cells 30 wide and 10 high give (30 + 10) / 2
            ' = 20.
            Return (rasterProps.MeanCellSize.X + rasterProps.MeanCellSize.Y) / 2
        End Function

        ''' <summary>
        ''' Makes the analysis environment of a raster (its cell size, extent and coordinate system)
        ''' the default one; exMessage tells when the dataset is not a raster.
        ''' </summary>
        Public Shared Function SetNewDefaultEnvironment(ByVal geoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset, ByRef exMessage As String) As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
            Dim environment As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment = HECGeoHMS9.HMSFunctions.SetNewDefaultEnvironment(geoDataset)
            ' The environment is returned whether or not it is Nothing, so callers must check the
            ' result as well as exMessage.
            If environment Is Nothing Then exMessage = "Could not set the raster analysis environment."
            Return environment
        End Function

        ''' <summary>The value of the raster cell under a point; 0 with exMessage set where there is no data.</summary>
        Public Shared Function GetCellValue(ByVal point As ESRI.ArcGIS.Geometry.IPoint, ByVal rasterLayer As ESRI.ArcGIS.Carto.IRasterLayer, ByRef exMessage As String) As Double
            ' Identify collects what the layer holds under the point. Only the first result is
            ' read, and its MapTip text carries the cell value.
            Dim found As ESRI.ArcGIS.esriSystem.IArray = CType(rasterLayer, ESRI.ArcGIS.Carto.IIdentify).Identify(point)
            ' mapTip starts as "", so a Nothing or empty result falls through to the numeric test
            ' and is reported like a cell without data.
            Dim mapTip As String = ""
            If Not found Is Nothing AndAlso found.Count > 0 Then mapTip = CType(found.Element(0), ESRI.ArcGIS.Carto.IRasterIdentifyObj).MapTip
            ' Any text that is not a number yields 0 with a message giving the point's X and Y. A
            ' returned 0 alone therefore does not show whether a cell held 0.
            If Not IsNumeric(mapTip) Then
                exMessage = "No raster value at " & point.X & ", " & point.Y & "."
                Return 0
            End If
            Return CDbl(mapTip)
        End Function

        ''' <summary>Saves a raster as a grid of this name in a folder, replacing one already there when bOverwrite is set.</summary>
        Public Shared Sub MakePermanentGrid(ByVal geoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset, ByVal folder As String, ByVal name As String, ByVal bOverwrite As Boolean, ByRef exMessage As String)
            Try
                ' The folder is opened as a raster workspace. A failure here, or in any later
                ' step, is caught by the outer handler and reported through exMessage.
                Dim workspace As ESRI.ArcGIS.Geodatabase.IWorkspace = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory().OpenFromFile(folder, 0)
                If bOverwrite Then
                    ' The inner Try lets the delete fail quietly, for example when no grid of that
                    ' name exists yet, so overwrite mode still goes on to write.
                    Try
                        CType(CType(workspace, ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace).OpenRasterDataset(name), ESRI.ArcGIS.Geodatabase.IDataset).Delete()
                    Catch ex As Exception
                    End Try
                End If
                Dim conversion As ESRI.ArcGIS.GeoAnalyst.IConversionOp = New ESRI.ArcGIS.GeoAnalyst.RasterConversionOp
                conversion.ToRasterDataset(geoDataset, "GRID", workspace, name)
            Catch ex As Exception
                exMessage = ex.Message
            End Try
        End Sub

        ''' <summary>The statistics (minimum, maximum, mean) of a raster's first band.</summary>
        Public Shared Function GetRasterStatistics(ByVal raster As ESRI.ArcGIS.Geodatabase.IRaster, ByRef exMessage As String) As ESRI.ArcGIS.DataSourcesRaster.IRasterStatistics
            Dim bands As ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection = TryCast(raster, ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection)
            ' Both a non-raster and a raster with zero bands return Nothing with exMessage set.
            If bands Is Nothing OrElse bands.Count = 0 Then
                exMessage = "The raster has no bands."
                Return Nothing
            End If
            ' Only band 0 is read, so a multiband raster reports the statistics of its first band.
            Return bands.Item(0).Statistics
        End Function

        ''' <summary>
        ''' The statistics of a raster in each zone that a field of a feature class gives (VALUE is
        ''' the zone), as a table written at a path (folder and name); bAddToMap adds it to the map.
        ''' </summary>
        Public Shared Function ZonalStatsAsTableGP(ByVal zones As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal zoneField As String, ByVal rasterPath As String, ByVal tablePath As String,
                                                   ByRef exMessage As String, ByVal bAddToMap As Boolean) As ESRI.ArcGIS.Geodatabase.ITable
            Try
                Dim gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
                Dim raster As ESRI.ArcGIS.Geodatabase.IGeoDataset = gpUtilities.OpenDatasetFromLocation(rasterPath)
                Dim descriptor As ESRI.ArcGIS.GeoAnalyst.IFeatureClassDescriptor = New ESRI.ArcGIS.GeoAnalyst.FeatureClassDescriptor
                ' The descriptor turns the zoneField value of each feature into the zone value.
                descriptor.Create(zones, Nothing, zoneField)
                Dim zonal As ESRI.ArcGIS.SpatialAnalyst.IZonalOp = New ESRI.ArcGIS.SpatialAnalyst.RasterZonalOp
                ' The cell size and extent are taken from the value raster, so the zones are
                ' sampled on the value raster's own grid.
                CType(zonal, ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment).SetCellSize(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, raster)
                CType(zonal, ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment).SetExtent(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, raster.Extent, raster)
                ' The True argument is the ignore-NoData flag.
                Dim statistics As ESRI.ArcGIS.Geodatabase.ITable = zonal.ZonalStatisticsAsTable(descriptor, raster, True)
                ' Backslashes are converted to the platform separator before the path is split.
                ' For example, "C:\Out\stats.dbf" gives the folder "C:\Out" and the name "stats",
                ' so any extension is dropped.
                Dim folder As String = System.IO.Path.GetDirectoryName(tablePath.Replace("\", System.IO.Path.DirectorySeparatorChar))
                Dim name As String = System.IO.Path.GetFileNameWithoutExtension(tablePath.Replace("\", System.IO.Path.DirectorySeparatorChar))
                ' The folder is opened as a shapefile workspace, so the table is created there as
                ' a dBASE table.
                Dim workspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory().OpenFromFile(folder, 0)
                Dim fields As New ESRI.ArcGIS.Geodatabase.Fields
                ' Every field except those of OID type is copied into the new schema.
                For i As Integer = 0 To statistics.Fields.FieldCount - 1
                    If statistics.Fields.Field(i).Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID Then fields.AddField(statistics.Fields.Field(i))
                Next
                Dim table As ESRI.ArcGIS.Geodatabase.ITable = workspace.CreateTable(name, fields, Nothing, Nothing, "")
                Dim rows As ESRI.ArcGIS.Geodatabase.ICursor = statistics.Search(Nothing, False)
                Dim row As ESRI.ArcGIS.Geodatabase.IRow = rows.NextRow
                Do While Not row Is Nothing
                    ' Each statistics row becomes one new row. Values are matched by field name
                    ' rather than by position, because positions shift once the OID field is left
                    ' out.
                    Dim copy As ESRI.ArcGIS.Geodatabase.IRow = table.CreateRow
                    For i As Integer = 0 To statistics.Fields.FieldCount - 1
                        ' FindField returns -1 for a name that is missing from the new table, and
                        ' that value is then skipped.
                        Dim target As Integer = table.FindField(statistics.Fields.Field(i).Name)
                        If target >= 0 AndAlso statistics.Fields.Field(i).Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID Then copy.Value(target) = row.Value(i)
                    Next
                    copy.Store()
                    row = rows.NextRow
                Loop
                ' The table is added to the map only when the flag is set and the shared map
                ' exists.
                If bAddToMap AndAlso Not ApFramework9.ApConfig.pMap Is Nothing Then
                    Dim standalone As New ESRI.ArcGIS.Carto.StandaloneTable
                    standalone.Table = table
                    CType(ApFramework9.ApConfig.pMap, ESRI.ArcGIS.Carto.IStandaloneTableCollection).AddStandaloneTable(standalone)
                End If
                ' The returned table is the one written to disk, not the in-memory statistics
                ' table.
                Return table
            Catch ex As Exception
                ' A failure part-way through returns Nothing, but a table already created stays on
                ' disk with the rows stored so far.
                exMessage = ex.Message
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
