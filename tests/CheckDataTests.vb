Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Builds a map with two stacked subbasins and two river reaches, saves its document, runs Check
''' Data and reads the log written in a folder under the document's to see which basin and which
''' reach are flagged. The log is read from that folder, so the document is saved before the command
''' runs. Afterwards the test clears the document path and deletes the folder.
''' </summary>
Public Class CheckDataTests

    ''' <summary>One subbasin drains no river; the other holds two reaches, the lower of which leads nowhere.</summary>
    <Fact>
    Public Sub CheckDataLogsBasinsWithoutRiversAndRiversWithoutOutlet()
        Dim map = TestHost.NewMap()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), map.Name)
        IO.Directory.CreateDirectory(folder)
        TestHost.App.HostDocument.Save(IO.Path.Combine(folder, "Basin.mxd"))
        Dim subbasins = TestHost.AddLayer(map, "Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID")
        Dim rivers = TestHost.AddLayer(map, "River", esriGeometryType.esriGeometryPolyline, "HYDROID", "DRAINID", "FROM_NODE", "TO_NODE", "NEXTDOWNID")
        TestHost.AddLayer(map, "ProjectPoint", esriGeometryType.esriGeometryPoint, "TYPE")
        TestHost.AddLayer(map, "Centroid", esriGeometryType.esriGeometryPoint, "DRAINID")
        subbasins.FeatureClass.AddField(New ESRI.ArcGIS.Geodatabase.Field() With {.Name = "NAME", .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString})
        TestHost.AddFeature(subbasins, TestHost.Shape(True, 0, 0, 0, 100, 100, 100, 100, 0, 0, 0), "HYDROID", 1, "NAME", "W10")
        TestHost.AddFeature(subbasins, TestHost.Shape(True, 0, 100, 0, 200, 100, 200, 100, 100, 0, 100), "HYDROID", 2, "NAME", "W20")
        Dim outlet = TestHost.AddFeature(rivers, TestHost.Shape(False, 50, 150, 50, 110), "HYDROID", 3, "DRAINID", 2, "FROM_NODE", 1, "TO_NODE", 2)
        ' This upper reach ends at node 1, where reach 3 starts, so it is linked; reach 3's
        ' TO_NODE 2 starts no reach and it carries no NEXTDOWNID.
        TestHost.AddFeature(rivers, TestHost.Shape(False, 50, 190, 50, 150), "HYDROID", 4, "DRAINID", 2, "FROM_NODE", 5, "TO_NODE", 1)
        Using watcher As New DialogWatcher() With {.Answer = Sub(dialog) dialog.DialogResult = DialogResult.OK}
            Dim seen = TestHost.Click(watcher, "HMS", "Check Data")
            Assert.StartsWith("Data problem(s) found.", seen(1))
        End Using
        Dim log = IO.File.ReadAllText(IO.Path.Combine(folder, map.Name, "SkelConstCheck.txt"))
        ' Subbasin 1 has no reach with DRAINID 1, while both reaches drain into subbasin 2.
        Assert.Contains("basin ID: 1 - PROBLEM: no matching river segments.", log)
        Assert.DoesNotContain("basin ID: 2 - PROBLEM: no matching river segments.", log)
        Assert.Contains("river: oid=" & outlet.OID & " - PROBLEM: connectivity missing.", log)
        ' Removing the expected line first proves that no other reach, the upper one included, is
        ' reported as unconnected.
        Assert.DoesNotContain("connectivity missing.", log.Replace("river: oid=" & outlet.OID & " - PROBLEM: connectivity missing.", ""))
        ' The shared document is left unsaved again, as the other tests find it.
        TestHost.App.HostDocument.FilePath = ""
        IO.Directory.Delete(folder, True)
    End Sub

End Class
