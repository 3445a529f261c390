Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Runs the CN Lag command on one square subbasin joined by DRAINID to its longest flowpath, then
''' reads back the lag and method written onto that subbasin's feature.
''' </summary>
Public Class CNLagTests

    <Fact>
    Public Sub CNLagComputesTheBasinLagFromFlowLengthSlopeAndCN()
        Dim map = TestHost.NewMap()
        Dim subbasins = TestHost.AddLayer(map, "Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID")
        Dim paths = TestHost.AddLayer(map, "LongestFlowpath", esriGeometryType.esriGeometryPolyline, "DRAINID")
        subbasins.FeatureClass.AddField(New ESRI.ArcGIS.Geodatabase.Field() With {.Name = "BASINSLOPE", .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble})
        subbasins.FeatureClass.AddField(New ESRI.ArcGIS.Geodatabase.Field() With {.Name = "BASINCN", .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble})
        paths.FeatureClass.AddField(New ESRI.ArcGIS.Geodatabase.Field() With {.Name = "LONGESTFL", .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble})
        ' Slope 4 and CN 80 feed the lag, and HYDROID 10 is what the flowpath's DRAINID points at.
        Dim basin = TestHost.AddFeature(subbasins, TestHost.Shape(True, 0, 0, 0, 3000, 3000, 3000, 3000, 0, 0, 0), "HYDROID", 10, "BASINSLOPE", 4.0, "BASINCN", 80.0)
        ' 3048 m is 10000 ft; the polyline, 3000 m down then 48 m across, is as long as the
        ' LONGESTFL it carries.
        TestHost.AddFeature(paths, TestHost.Shape(False, 0, 3000, 0, 0, 48, 0), "DRAINID", 10, "LONGESTFL", 3048.0)
        ' Every dialog is closed with OK and its controls are left as they are.
        Using watcher As New DialogWatcher() With {.Answer = Sub(dialog) dialog.DialogResult = DialogResult.OK}
            Assert.Equal({"Basin Lag CN Method", "Basin lag computation is completed!"}, TestHost.Click(watcher, "Hydrologic Parameters", "CN Lag"))
        End Using
        Dim stored = subbasins.FeatureClass.GetFeature(basin.OID)
        ' (10000 ft)^0.8 * (1000/80 - 9)^0.7 / (1900 * 4^0.5) hours
        Assert.Equal(1.00245, CDbl(stored.Value(subbasins.FeatureClass.FindField("BASINLAG"))), 3)
        Assert.Equal("CNLag", CStr(stored.Value(subbasins.FeatureClass.FindField("LAGMETHOD"))))
    End Sub

End Class
