Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>The utility tools that make grids and polygons, and Add Coordinates, on the scene of <see cref="BasinCharacteristicsTests"/>.</summary>
Public Class GridToolsTests

    ''' <summary>
    ''' Builds a point shape from its two coordinates for the gage and node layers.
    ''' </summary>
    Private Shared Function At(ByVal x As Double, ByVal y As Double) As Point
        Dim p As New Point()
        p.PutCoords(x, y)
        Return p
    End Function

    <Fact>
    Public Sub GenerateCNGridWeighsTheLookupBySoilGroupAndBurnsTheGrid()
        Dim scene As New BasinCharacteristicsTests.Scene()
        Dim soils = TestHost.AddLayer(scene.Map, "SoilLUPoly", esriGeometryType.esriGeometryPolygon, "LANDUSE", "PCTA", "PCTB", "PCTC", "PCTD")
        ' Two 30 by 60 polygons lie side by side: the west one is land use 1, half soil group A
        ' and half B, and the east one is land use 2, all group D.
        TestHost.AddFeature(soils, TestHost.Shape(True, 0, 0, 0, 60, 30, 60, 30, 0, 0, 0), "LANDUSE", 1, "PCTA", 50, "PCTB", 50, "PCTC", 0, "PCTD", 0)
        TestHost.AddFeature(soils, TestHost.Shape(True, 30, 0, 30, 60, 60, 60, 60, 0, 30, 0), "LANDUSE", 2, "PCTA", 0, "PCTB", 0, "PCTC", 0, "PCTD", 100)
        Dim columns = {"LUVALUE", "A", "B", "C", "D"}
        Dim fields As New Fields()
        For Each name In columns
            fields.AddField(New Field() With {.Name = name, .Type = esriFieldType.esriFieldTypeInteger})
        Next
        ' The lookup lives in an in-memory workspace named after the map and joins the map as a
        ' standalone table, where the tool finds it by the name CNLookUp.
        Dim lookup = CType(New ESRI.ArcGIS.DataSourcesGDB.InMemoryWorkspaceFactory().OpenFromFile(scene.Map.Name, 0), IFeatureWorkspace).CreateTable("CNLookUp", fields, Nothing, Nothing, "")
        For Each values In {({1, 60, 70, 80, 90}), ({2, 70, 75, 80, 85})}
            Dim row = lookup.CreateRow()
            For i As Integer = 0 To 4
                row.Value(lookup.FindField(columns(i))) = values(i)
            Next
            row.Store()
        Next
        CType(scene.Map, IStandaloneTableCollection).AddStandaloneTable(New StandaloneTable() With {.Table = lookup})
        Dim folder = IO.Path.GetDirectoryName(scene.Gdb)
        scene.Run("Utility", "Generate CN Grid", "in_hydrodem_rasters", "RawDEM", "in_soilLUpoly_features", "SoilLUPoly", "in_cnlookup_table", "CNLookUp", "out_cn_raster", folder & "\CNGrid")
        ' Weighted by soil group, land use 1 gets 0.5 × 60 + 0.5 × 70 = 65, which is stored in the
        ' polygon's CN field; land use 2 gets 1.0 × 85 = 85.
        Assert.Equal(65.0, CDbl(BasinCharacteristicsTests.Value(soils, "LANDUSE", 1, "CN")))
        Dim grid = IO.File.ReadAllLines(IO.Path.Combine(folder, "CNGrid.asc"))
        ' Index 6 is the first data row after the six header lines of the ASCII grid: its western
        ' cells carry 65 and its eastern cells 85.
        Assert.Equal("65 65 65 85 85 85", grid(6).Trim())
    End Sub

    <Fact>
    Public Sub GageThiessenPolygonGivesEachGageTheAreaNearestIt()
        Dim scene As New BasinCharacteristicsTests.Scene()
        Dim gages = TestHost.AddLayer(scene.Map, "GagePoint", esriGeometryType.esriGeometryPoint, "HYDROID", "NAME", "LATDMS", "LONGDMS")
        TestHost.AddFeature(gages, At(15, 30), "HYDROID", 101, "NAME", 7)
        TestHost.AddFeature(gages, At(45, 30), "HYDROID", 102, "NAME", 8)
        ' The gages sit at (15, 30) and (45, 30), so the line between their areas is x = 30.
        scene.Run("Utility", "Gage Thiessen Polygon", "in_rawdem_raster", "RawDEM", "in_gagepoint_features", "GagePoint", "out_gagepoly_features", scene.Gdb & "\GagePoly")
        Dim polygons = scene.Layer("GagePoly")
        Dim west = polygons.FeatureClass.Search(New QueryFilter() With {.WhereClause = "FEATUREID = 101"}, False).NextFeature()
        ' The west polygon, found through its gage's HYDROID stored in FEATUREID, ends at x = 30,
        ' and its area of 1800 is 30 wide times 60 high.
        Assert.Equal(1800.0, CType(west.Shape, IArea).Area, 6)
        Assert.Equal(30.0, west.Shape.Envelope.XMax, 6)
    End Sub

    ''' <summary>Cell (3, 5) holds two pieces, 10 over three quarters and 20 over one; cell (4, 6) one piece; the others none.</summary>
    <Fact>
    Public Sub GenerateASCIIGridWritesTheAreaWeightedValueOfEachCell()
        ' The document that other tests saved is set aside, so that the raster location is the unsaved default.
        TestHost.App.HostDocument.FilePath = ""
        Dim map = TestHost.NewMap()
        Dim folder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), map.Name)).FullName
        TestHost.App.HostDocument.Save(IO.Path.Combine(folder, "Grid.mxd"))
        Dim cells = TestHost.AddLayer(map, "GridCellIntersect", esriGeometryType.esriGeometryPolygon, "CELL_X", "CELL_Y", "CELL_Area", "FLOWLENGTH")
        ' Cell (3, 5) is cut at x = 1500 into 1500 and 500 of its 2000 m width, so its
        ' area-weighted value is 0.75 × 10 + 0.25 × 20 = 12.5.
        TestHost.AddFeature(cells, TestHost.Shape(True, 0, 0, 0, 2000, 1500, 2000, 1500, 0, 0, 0), "CELL_X", 3, "CELL_Y", 5, "FLOWLENGTH", 10)
        TestHost.AddFeature(cells, TestHost.Shape(True, 1500, 0, 1500, 2000, 2000, 2000, 2000, 0, 1500, 0), "CELL_X", 3, "CELL_Y", 5, "FLOWLENGTH", 20)
        TestHost.AddFeature(cells, TestHost.Shape(True, 2000, 2000, 2000, 4000, 4000, 4000, 4000, 2000, 2000, 2000), "CELL_X", 4, "CELL_Y", 6, "FLOWLENGTH", 7)
        ' Only the parameter tag and the intersect layer are filled; the output location is left
        ' to the tool.
        Using watcher As New DialogWatcher() With {.Answer = AddLatLongTests.Fill("in_parameter_tag", "FLOWLENGTH", "in_gridcellintersect_features", "GridCellIntersect")}
            TestHost.Click(watcher, "Utility", "Generate ASCII Grid")
        End Using
        ' Unset, the raster location is a Layers folder beside the document.
        Dim grid = IO.File.ReadAllLines(IO.Path.Combine(folder, "Layers", map.Name & "FlowLength.asc"))
        ' The lower-left corner of 6000, 10000 is cell (3, 5) at 2000 m per cell. The top row is
        ' CELL_Y 6, where only cell (4, 6) has a value, 7. The bottom row is CELL_Y 5, with 12.5
        ' in cell (3, 5). Empty cells are -9999.
        Assert.Equal({"xllcorner     6000", "yllcorner     10000", "-9999 7", "12.5 -9999"}, {grid(2), grid(3), grid(6).Trim(), grid(7).Trim()})
    End Sub

    ''' <summary>The second node lies off the DEM and gets 0, not the first node's elevation.</summary>
    <Fact>
    Public Sub AddCoordinatesStoresNodeElevationsAndLinkEnds()
        Dim scene As New BasinCharacteristicsTests.Scene()
        Dim nodes = TestHost.AddLayer(scene.Map, "HMSNode", esriGeometryType.esriGeometryPoint, "HYDROID")
        Dim links = TestHost.AddLayer(scene.Map, "HMSLink", esriGeometryType.esriGeometryPolyline, "HYDROID")
        TestHost.AddFeature(nodes, At(25, 35), "HYDROID", 1)
        TestHost.AddFeature(nodes, At(75, 35), "HYDROID", 2)
        TestHost.AddFeature(links, TestHost.Shape(False, 25, 55, 25, 35), "HYDROID", 3)
        ' Setting DialogResult accepts the Add Coordinates form as it comes; the completion
        ' message box is closed by the watcher rather than answered.
        Using watcher As New DialogWatcher() With {.Answer = Sub(dialog) dialog.DialogResult = DialogResult.OK}
            Assert.Equal({"Add Coordinates", "Add coordinates is completed!"}, TestHost.Click(watcher, "HMS", "Add Coordinates"))
        End Using
        Assert.Equal({80.0, 25.0, 35.0}, {"ELEVATION", "CANVASX", "CANVASY"}.Select(Function(f) CDbl(BasinCharacteristicsTests.Value(nodes, "HYDROID", 1, f))))
        Assert.Equal(0.0, CDbl(BasinCharacteristicsTests.Value(nodes, "HYDROID", 2, "ELEVATION")))
        ' The link runs from (25, 55) to (25, 35): its start goes to the FROM canvas fields, and
        ' its end, which is node 1's point, goes to the plain ones.
        Assert.Equal({25.0, 55.0, 25.0, 35.0}, {"FROMCANVASX", "FROMCANVASY", "CANVASX", "CANVASY"}.Select(Function(f) CDbl(BasinCharacteristicsTests.Value(links, "HYDROID", 3, f))))
    End Sub

End Class
