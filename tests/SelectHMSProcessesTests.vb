Imports ESRI.ArcGIS.Geometry

Public Class SelectHMSProcessesTests

    <Fact>
    Public Sub SelectHMSProcessesStoresTheChosenMethods()
        Dim map = TestHost.NewMap()
        Dim subbasins = TestHost.AddLayer(map, "Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID")
        Dim rivers = TestHost.AddLayer(map, "River", esriGeometryType.esriGeometryPolyline, "HYDROID")
        Dim basin = TestHost.AddFeature(subbasins, TestHost.Shape(True, 0, 0, 0, 10, 10, 10, 10, 0, 0, 0), "HYDROID", 1)
        Dim reach = TestHost.AddFeature(rivers, TestHost.Shape(False, 5, 10, 5, 0), "HYDROID", 2)
        ' The watcher answers the tool's dialog with the subbasin and river layers and one choice
        ' for each of the four methods, all given as name, value pairs.
        Using watcher As New DialogWatcher() With {.Answer = AddLatLongTests.Fill("in_subbasin_features", "Subbasin", "in_river_features", "River",
                                                                                    "loss_method", "SCS", "transform_method", "Clark", "baseflow_method", "None", "route_method", "Muskingum")}
            TestHost.Click(watcher, "Hydrologic Parameters", "Select HMS Processes")
        End Using
        ' Each feature is fetched again by its OID, so the asserts read the stored row and not the
        ' object that AddFeature returned.
        Dim stored = subbasins.FeatureClass.GetFeature(basin.OID)
        Assert.Equal("SCS", stored.Value(subbasins.FeatureClass.FindField("LOSSMET")))
        Assert.Equal("Clark", stored.Value(subbasins.FeatureClass.FindField("TRANSMET")))
        ' The baseflow choice "None" is kept as a null field, not as the text "None".
        Assert.True(IsDBNull(stored.Value(subbasins.FeatureClass.FindField("BASEMET"))))
        ' The routing method goes on the river feature, not on the subbasin.
        Assert.Equal("Muskingum", rivers.FeatureClass.GetFeature(reach.OID).Value(rivers.FeatureClass.FindField("ROUTEMET")))
    End Sub

End Class
