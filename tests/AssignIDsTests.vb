Imports ESRI.ArcGIS.Geometry

Public Class AssignIDsTests

    ''' <summary>Two subbasins, one above the other, each drained by a reach; the upper reach flows into the lower.</summary>
    <Fact>
    Public Sub AssignIDsGivesHydroDrainAndNextDownIDs()
        Dim map = TestHost.NewMap()
        Dim subbasins = TestHost.AddLayer(map, "Subbasin", esriGeometryType.esriGeometryPolygon, "GRIDCODE")
        Dim rivers = TestHost.AddLayer(map, "River", esriGeometryType.esriGeometryPolyline, "GRID_CODE", "FROM_NODE", "TO_NODE")
        ' Shape(True, ...) takes x, y pairs of a closed ring: the lower square spans 0 to 100 on
        ' both axes, and the upper one sits on it from y 100 to 200.
        Dim lower = TestHost.AddFeature(subbasins, TestHost.Shape(True, 0, 0, 0, 100, 100, 100, 100, 0, 0, 0), "GRIDCODE", 1)
        Dim upper = TestHost.AddFeature(subbasins, TestHost.Shape(True, 0, 100, 0, 200, 100, 200, 100, 100, 0, 100), "GRIDCODE", 2)
        ' The upper reach ends at node 2, where the lower reach starts, and each reach lies inside
        ' the subbasin with the same grid code.
        Dim lowerReach = TestHost.AddFeature(rivers, TestHost.Shape(False, 50, 100, 50, 0), "GRID_CODE", 1, "FROM_NODE", 2, "TO_NODE", 1)
        Dim upperReach = TestHost.AddFeature(rivers, TestHost.Shape(False, 50, 190, 50, 100), "GRID_CODE", 2, "FROM_NODE", 3, "TO_NODE", 2)
        ' Setting DialogResult closes the dialog as OK without typing anything, so the run uses
        ' the values the dialog opened with.
        Using watcher As New DialogWatcher() With {.Answer = Sub(dialog) dialog.DialogResult = DialogResult.OK}
            Assert.Equal({"Assign IDs", "IDs are assigned!"}, TestHost.Click(watcher, "Basin Processing", "Assign IDs"))
        End Using
        ' Fetches each feature again by its OID, so the fields are read after the tool has written
        ' them.
        Dim value = Function(layer As ESRI.ArcGIS.Carto.FeatureLayer, feature As ESRI.ArcGIS.Geodatabase.IFeature, field As String) CInt(layer.FeatureClass.GetFeature(feature.OID).Value(layer.FeatureClass.FindField(field)))
        Dim lowerID = value(subbasins, lower, "HYDROID")
        Assert.Equal(lowerID, value(rivers, lowerReach, "DRAINID"))
        Assert.Equal(value(subbasins, upper, "HYDROID"), value(rivers, upperReach, "DRAINID"))
        ' The downstream link: the upper reach's NEXTDOWNID is the lower reach's HydroID, and the
        ' outlet reach gets -1.
        Assert.Equal(value(rivers, lowerReach, "HYDROID"), value(rivers, upperReach, "NEXTDOWNID"))
        Assert.Equal(-1, value(rivers, lowerReach, "NEXTDOWNID"))
        ' All four HydroIDs, two subbasins and two reaches, must differ, so the numbering is
        ' unique across both layers and not only within each one.
        Assert.Equal(4, {lowerID, value(subbasins, upper, "HYDROID"), value(rivers, lowerReach, "HYDROID"), value(rivers, upperReach, "HYDROID")}.Distinct().Count())
    End Sub

    ''' <summary>A layer of three reaches, each with HydroID 0, chosen in Assign HydroID's dialog: new IDs up to the workspace's last.</summary>
    <Fact>
    Public Sub AssignHydroIDNumbersTheChosenLayer()
        ' The layer has only a HYDROID field, and every value is 0, so the tool has to give all
        ' three reaches new numbers.
        Dim rivers = TestHost.AddLayer(TestHost.NewMap(), "River", esriGeometryType.esriGeometryPolyline, "HYDROID")
        For x As Integer = 1 To 3
            TestHost.AddFeature(rivers, TestHost.Shape(False, x, 0, x, 1), "HYDROID", 0)
        Next
        Using watcher As New DialogWatcher() With {.Answer = BatchTests.Answer("in_layers", "River")}
            ' Only the last text seen is checked, because that is where the run's success line is
            ' expected.
            Assert.Contains("Succeeded: AssignHydroID_archydro", TestHost.Click(watcher, "Utility", "Assign HydroID").Last())
        End Using
        ' The workspace's ApUniqueID table holds the last ID handed out, and the LASTID of its
        ' first row is read after the run.
        Dim last = CType(CType(rivers.FeatureClass, ESRI.ArcGIS.Geodatabase.IDataset).Workspace, ESRI.ArcGIS.Geodatabase.IFeatureWorkspace).OpenTable("ApUniqueID").Search(Nothing, False).NextRow()
        Dim lastID = CInt(last.Value(last.Fields.FindField("LASTID")))
        ' The three reaches must hold the three IDs that end at that last one, in any order: a
        ' LASTID of 10 means 8, 9 and 10.
        Assert.Equal({lastID - 2, lastID - 1, lastID}, BatchTests.Values(rivers, "HYDROID").Select(Function(v) CInt(v)).OrderBy(Function(v) v))
    End Sub

End Class
