' Stand-in for the host's raster system geoprocessing tools that the plug-in runs by name:
' FeatureToRaster_conversion burns a field of features into an ASCII grid.
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Geoprocessing

    Friend NotInheritable Class RasterTools

        ''' <summary>
        ''' Input features (class, layer, layer name or path), value field, output grid path, cell size.
        ''' The extent is the geoprocessor's "extent" setting ("xmin ymin xmax ymax", optionally
        ''' followed by a raster whose cells it snaps to), else the features'; without a cell size
        ''' the snap raster's is used, else a 250th of the extent's smaller side.
        ''' </summary>
        Friend Shared Sub FeatureToRaster(ByVal a As IVariantArray, ByVal r As GeoProcessorResult)
            Dim features = CType(SystemTools.Dataset(a.Element(0)), IFeatureClass)
            Dim output = CStr(a.Element(2)).Replace("\"c, IO.Path.DirectorySeparatorChar)
            Dim descriptor As New FeatureClassDescriptor()
            descriptor.Create(features, Nothing, CStr(a.Element(1)))
            Dim env As New RasterAnalysis() With {.OutSpatialReference = CType(features, IGeoDataset).SpatialReference}
            Dim extent As Object = descriptor
            Dim snap As RasterDataset = Nothing
            Dim parts = CStr(New GeoProcessor().GetEnvironmentValue("extent")).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim corners(3) As Double
            If parts.Length >= 4 AndAlso Enumerable.Range(0, 4).All(Function(i) Number(parts(i), corners(i))) Then
                Dim envelope As New ESRI.ArcGIS.Geometry.Envelope()
                envelope.PutCoords(corners(0), corners(1), corners(2), corners(3))
                extent = envelope
                If parts.Length > 4 Then snap = RasterAnalysis.RasterOf(String.Join(" ", parts.Skip(4)))
            End If
            env.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, extent, snap)
            Dim size As Double
            If a.Count > 3 AndAlso a.Element(3) IsNot Nothing AndAlso Number(Convert.ToString(a.Element(3), Globalization.CultureInfo.InvariantCulture), size) AndAlso size > 0 Then
                env.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, size)
            ElseIf snap IsNot Nothing Then
                env.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, snap)
            Else
                env.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, Math.Min(env.Extent.Width, env.Extent.Height) / 250)
            End If
            Dim grid = RasterAnalysis.GridOf(descriptor, env.Frame({descriptor}))
            Dim folder = IO.Path.GetDirectoryName(output)
            If Not String.IsNullOrEmpty(folder) Then IO.Directory.CreateDirectory(folder)
            grid.Save(output)
            r.Value = grid.Path
            r.Messages.AddMessage("Created " & grid.Path & " (" & grid.Columns & " x " & grid.Rows & " cells of " & grid.CellSize & ").")
        End Sub

        Private Shared Function Number(ByVal text As String, ByRef value As Double) As Boolean
            Return Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, value) OrElse
                Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value)
        End Function
    End Class

End Namespace
