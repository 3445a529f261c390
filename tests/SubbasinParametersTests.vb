Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Public Class SubbasinParametersTests

    ''' <summary>Two subbasins side by side; one soil polygon covers the first and half the second, another the rest.</summary>
    <Fact>
    Public Sub SubbasinParametersFromFeaturesAreAreaWeighted()
        Dim map = TestHost.NewMap()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), map.Name)
        IO.Directory.CreateDirectory(folder)
        ' Both feature classes go into one file geodatabase in the map's temporary folder instead
        ' of the map's in-memory workspace.
        Dim gdb = CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory().OpenFromFile(IO.Path.Combine(folder, "Basin.gdb"), 0), IFeatureWorkspace)
        Dim subbasins = TestHost.AddLayerIn(gdb, map, "Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID")
        Dim soils = TestHost.AddLayerIn(gdb, map, "Soils", esriGeometryType.esriGeometryPolygon, "CN")
        ' West spans x 0 to 100 and east spans 100 to 200, each 10000 square metres.
        Dim west = TestHost.AddFeature(subbasins, TestHost.Shape(True, 0, 0, 0, 100, 100, 100, 100, 0, 0, 0), "HYDROID", 1)
        Dim east = TestHost.AddFeature(subbasins, TestHost.Shape(True, 100, 0, 100, 100, 200, 100, 200, 0, 100, 0), "HYDROID", 2)
        ' The soil with CN 60 covers x 0 to 150: all of west and half of east.
        TestHost.AddFeature(soils, TestHost.Shape(True, 0, 0, 0, 100, 150, 100, 150, 0, 0, 0), "CN", 60)
        TestHost.AddFeature(soils, TestHost.Shape(True, 150, 0, 150, 100, 200, 100, 200, 0, 150, 0), "CN", 80)
        ' BASINCN names the subbasin field that receives the result, and CN is the soil field that
        ' is averaged.
        Using watcher As New DialogWatcher() With {.Answer = AddLatLongTests.Fill("in_subbasin_features", "Subbasin", "in_param_features", "Soils", "param_tag", "BASINCN", "param_field", "CN")}
            TestHost.Click(watcher, "Hydrologic Parameters", "Subbasin Parameters from Features")
        End Using
        Dim cn = subbasins.FeatureClass.FindField("BASINCN")
        Assert.Equal(60.0, CDbl(subbasins.FeatureClass.GetFeature(west.OID).Value(cn)), 6)
        ' East is (60 × 5000 + 80 × 5000) / 10000 = 70, and west is 60 from its one soil, both to
        ' six decimal places.
        Assert.Equal(70.0, CDbl(subbasins.FeatureClass.GetFeature(east.OID).Value(cn)), 6)
        ' The folder is deleted only after the asserts pass.
        IO.Directory.Delete(folder, True)
    End Sub

End Class
