Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>The hydrologic parameter jobs on the scene of <see cref="BasinCharacteristicsTests"/>.</summary>
Public Class HydroParamsTests

    ''' <summary>Sets a form's controls by name and presses its button; a dialog without them (the layer assignment) is accepted as it comes.</summary>
    Friend Shared Function Press(ByVal button As String, ByVal ParamArray nameValues As String()) As Action(Of Form)
        ' The check for the button comes first, so one answer can cover every dialog a command
        ' shows.
        Return Sub(dialog)
                   If dialog.Controls.Find(button, True).Length = 0 Then
                       dialog.DialogResult = DialogResult.OK
                       Return
                   End If
                   ' nameValues holds pairs, a control name at an even index and its value after
                   ' it. Find searches nested controls too, and indexing its result throws if no
                   ' control has that name.
                   For i As Integer = 0 To nameValues.Length - 1 Step 2
                       Dim control = dialog.Controls.Find(nameValues(i), True)(0)
                       ' A combo box is set by item, so the value must equal one of its items,
                       ' such as a domain description; other controls take the value as text.
                       If TypeOf control Is ComboBox Then CType(control, ComboBox).SelectedItem = nameValues(i + 1) Else control.Text = nameValues(i + 1)
                   Next
                   ' The button is pressed last so that its handler reads the values just set.
                   CType(dialog.Controls.Find(button, True)(0), Button).PerformClick()
               End Sub
    End Function

    <Fact>
    Public Sub SubbasinParametersFromRasterStoreTheMeanOfEachSubbasin()
        Dim scene As New BasinCharacteristicsTests.Scene()
        Dim cn(5, 5) As Double
        For r As Integer = 0 To 5
            For c As Integer = 0 To 5
                ' Rows 0 to 2 hold 60 to 65 across the columns, and rows 3 to 5 hold 80, in 10 m
                ' cells.
                cn(r, c) = If(r < 3, 60 + c, 80)
            Next
        Next
        TestHost.AddGrid(scene.Map, "CNGrid", 10, cn)
        scene.Run("Hydrologic Parameters", "Subbasin Parameters from Raster", "in_subbasin_features", "Subbasin", "in_param_raster_1", "CNGrid")
        ' 62.5 is the mean of 60 to 65, the top half's values, and 80 is the mean of the bottom
        ' half, so HYDROID 1 is expected over the top rows and HYDROID 2 over the bottom.
        Assert.Equal(62.5, CDbl(BasinCharacteristicsTests.Value(scene.Subbasins, "HYDROID", 1, "BASINCN")), 6)
        Assert.Equal(80.0, CDbl(BasinCharacteristicsTests.Value(scene.Subbasins, "HYDROID", 2, "BASINCN")), 6)
    End Sub

    ''' <summary>Only the selected reach takes the dialog's values; the Kinematic shape left at its current value stays.</summary>
    <Fact>
    Public Sub MuskingumCungeWritesTheDialogsValuesToTheSelectedReach()
        Dim scene As New BasinCharacteristicsTests.Scene()
        Dim rivers = scene.Rivers.FeatureClass
        For Each name In {"CHNWIDTH", "CHNSDSLP", "CHNMANN"}
            rivers.AddField(New Field() With {.Name = name, .Type = esriFieldType.esriFieldTypeDouble})
        Next
        ' Both shape fields share a coded domain: the form takes the descriptions, while the field
        ' stores the codes CIRC and TRAP.
        Dim shapes As New CodedValueDomain() With {.Name = "ChannelShape"}
        shapes.AddCode("CIRC", "Circle")
        shapes.AddCode("TRAP", "Trapezoid")
        CType(CType(rivers, IDataset).Workspace, IWorkspaceDomains).AddDomain(shapes)
        For Each name In {"CHNSHAPEMUSK", "CHNSHAPEKINE"}
            rivers.AddField(New Field() With {.Name = name, .Type = esriFieldType.esriFieldTypeString, .Domain = shapes})
        Next
        Dim upper = rivers.Search(New QueryFilter() With {.WhereClause = "HYDROID = 11"}, False).NextFeature()
        ' The Kinematic shape is set before the run so the test can see that it is left alone.
        upper.Value(rivers.FindField("CHNSHAPEKINE")) = "CIRC"
        upper.Store()
        ' Only reach 11 is selected, and reach 12 must keep its empty width.
        CType(scene.Rivers, IFeatureSelection).Add(upper)
        ' The Muskingum shape is chosen by its description, Trapezoid, and expected back as the
        ' code TRAP.
        Using watcher As New DialogWatcher() With {.Answer = Press("btnOK", "txtwidth", "12.5", "txtSlope", "2", "txtN", "0.035", "cboMuskingumShape", "Trapezoid")}
            ' Last picks the completion message, which comes after any dialog titles the watcher
            ' saw first.
            Assert.Equal("Muskingum-Cunge and Kinematic Wave parameter assignment is completed!", TestHost.Click(watcher, "Hydrologic Parameters", "Muskingum-Cunge and Kinematic Wave Parameters").Last())
        End Using
        Assert.Equal({12.5, 2.0, 0.035}, {"CHNWIDTH", "CHNSDSLP", "CHNMANN"}.Select(Function(f) CDbl(BasinCharacteristicsTests.Value(scene.Rivers, "HYDROID", 11, f))))
        Assert.Equal({"TRAP", "CIRC"}, {"CHNSHAPEMUSK", "CHNSHAPEKINE"}.Select(Function(f) BasinCharacteristicsTests.Value(scene.Rivers, "HYDROID", 11, f)))
        Assert.True(IsDBNull(BasinCharacteristicsTests.Value(scene.Rivers, "HYDROID", 12, "CHNWIDTH")))
    End Sub

    ''' <summary>A subbasin of 100 m by 100 m gets its area in square kilometres; the project's header records SI.</summary>
    <Fact>
    Public Sub MapToHMSUnitsConvertsTheAreaAndRecordsTheUnit()
        Dim map = TestHost.NewMap()
        ' Saved in the map's folder, the document has its data in a geodatabase there.
        Dim folder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), map.Name)).FullName
        TestHost.App.HostDocument.Save(IO.Path.Combine(folder, "Basin.mxd"))
        ' The geodatabase is opened at Layers\Layers.gdb in that folder, where the subbasins, the
        ' unit domain and the header table are created.
        Dim gdb = IO.Path.Combine(folder, "Layers", "Layers.gdb")
        Dim ws = CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory().OpenFromFile(gdb, 0), IFeatureWorkspace)
        TestHost.AddGrid(map, "RawDEM", 10, New Double(1, 1) {{1, 1}, {1, 1}})
        Dim subbasins = TestHost.AddLayerIn(ws, map, "Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID")
        subbasins.FeatureClass.AddField(New Field() With {.Name = "Area_HMS", .Type = esriFieldType.esriFieldTypeDouble})
        ' A 100 by 100 square is 10 000 m², which is 0.01 km², the value expected in Area_HMS.
        TestHost.AddFeature(subbasins, TestHost.Shape(True, 0, 0, 0, 100, 100, 100, 100, 0, 0, 0), "HYDROID", 1)
        Dim units As New CodedValueDomain() With {.Name = "HMSUnits"}
        units.AddCode("E", "English")
        units.AddCode("S", "SI")
        CType(ws, IWorkspaceDomains).AddDomain(units)
        Dim fields As New Fields()
        fields.AddField(New Field() With {.Name = "PROJUNIT", .Type = esriFieldType.esriFieldTypeString, .Domain = units})
        ' The header table gets one empty row, whose PROJUNIT the command fills with the code of
        ' the chosen unit.
        Dim header = ws.CreateTable("BasinHeader999", fields, Nothing, Nothing, "")
        header.CreateRow().Store()
        ' The first dialog lacks btnOK and is accepted as it comes. The HMS Units form gets SI in
        ' cboUnits, the domain description whose code is S, and three titles follow: that first
        ' dialog, the units form and the completion message.
        Using watcher As New DialogWatcher() With {.Answer = Press("btnOK", "cboUnits", "SI")}
            Assert.Equal({"Map to HMS Units", "HMS Units", "MapToHMS unit conversion is completed!"}, TestHost.Click(watcher, "HMS", "Map to HMS Units"))
        End Using
        Assert.Equal(0.01, CDbl(BasinCharacteristicsTests.Value(subbasins, "HYDROID", 1, "Area_HMS")), 9)
        Assert.Equal("S", header.Search(Nothing, False).NextRow().Value(header.FindField("PROJUNIT")))
    End Sub

    ''' <summary>The HMS layers take the renderers of the HMS layer files, then of the regular ones.</summary>
    <Fact>
    Public Sub HMSLegendAndRegularLegendApplyTheLayerFiles()
        Dim map = TestHost.NewMap()
        Dim nodes = TestHost.AddLayer(map, "HMSNode", esriGeometryType.esriGeometryPoint, "HYDROID")
        Dim links = TestHost.AddLayer(map, "HMSLink", esriGeometryType.esriGeometryPolyline, "HYDROID")
        ' This is a function, so each call reads the renderers as they are after the latest click.
        Dim labels = Function() {nodes, links}.Select(Function(l) CType(l.Renderer, SimpleRenderer).Label)
        Using watcher As New DialogWatcher() With {.Answer = Sub(dialog) dialog.DialogResult = DialogResult.OK}
            TestHost.Click(watcher, "HMS", "Toggle Legend", "HMS Legend")
            Assert.Equal({"HMS element", "HMS connection"}, labels())
            TestHost.Click(watcher, "HMS", "Toggle Legend", "Regular Legend")
            Assert.Equal({"Node", "Link"}, labels())
            ' Seen holds just the two dialog titles, so neither legend command showed a message
            ' box.
            Assert.Equal({"HMS Legend", "Regular Legend"}, watcher.Seen)
        End Using
        ' After the regular legend, the node symbol is a simple marker of size 4.
        Assert.Equal(4.0, CType(CType(nodes.Renderer, SimpleRenderer).Symbol, ESRI.ArcGIS.Display.SimpleMarkerSymbol).Size)
    End Sub

    ''' <summary>A map with two soil polygons (CN 60 and 80) and a 10 m reference raster, saved in its own folder, which it returns.</summary>
    Private Shared Function SoilsMap() As String
        Dim map = TestHost.NewMap()
        Dim folder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), map.Name)).FullName
        Dim soils = TestHost.AddLayer(map, "Soils", esriGeometryType.esriGeometryPolygon, "CN")
        ' The two 30 by 20 polygons meet at x = 30, with CN 60 to the west and CN 80 to the east.
        TestHost.AddFeature(soils, TestHost.Shape(True, 0, 0, 0, 20, 30, 20, 30, 0, 0, 0), "CN", 60)
        TestHost.AddFeature(soils, TestHost.Shape(True, 30, 0, 30, 20, 60, 20, 60, 0, 30, 0), "CN", 80)
        ' The reference raster has 2 rows by 6 columns of 10 m cells, all zero.
        TestHost.AddGrid(map, "RawDEM", 10, New Double(1, 5) {})
        ' The document is saved after the layers join the map, in the folder that the caller gets
        ' back.
        TestHost.App.HostDocument.Save(IO.Path.Combine(folder, "Basin.mxd"))
        Return folder
    End Function

    ''' <summary>Fills one grid row (a field of Soils into CNGrid) and presses a button of the form.</summary>
    Private Shared Function FeaturesToRasters(ByVal folder As String, ByVal field As String, ByVal button As String) As List(Of String)
        Using watcher As New DialogWatcher() With {.Answer = Sub(dialog)
                                                                  ' One row is added to the form's grid before Press
                                                                  ' fills the reference raster and presses the button,
                                                                  ' so the button's handler sees the row.
                                                                  CType(dialog.Controls.Find("dgrdFeatures", True)(0), DataGridView).Rows.Add("CNGrid", "Soils", field, "CNGrid")
                                                                  Press(button, "txtRefRaster", IO.Path.Combine(folder, "RawDEM.asc"))(dialog)
                                                              End Sub}
            ' Returning inside Using still disposes the watcher, which stops its timer.
            Return TestHost.Click(watcher, "Utility", "Features to Rasters")
        End Using
    End Function

    ''' <summary>A grid row turns the CN of two soil polygons into a grid on the reference raster's 10 m cells, which joins the map.</summary>
    <Fact>
    Public Sub FeaturesToRastersMakesAGridPerRow()
        Dim folder = SoilsMap()
        Assert.Equal({"Features to Raster", "Feature to raster conversion successfully completed!"}, FeaturesToRasters(folder, "CN", "btnOK"))
        Dim grid = IO.File.ReadAllLines(IO.Path.Combine(folder, "Layers", "CNGrid.asc"))
        ' 60 m across in 10 m cells gives six cells per row, split at x = 30 into three 60s and
        ' three 80s; the two rows match the reference raster's.
        Assert.Equal({"60 60 60 80 80 80", "60 60 60 80 80 80"}, grid.Skip(6).Select(Function(l) l.Trim()))
        Dim layer = CType(New ESRI.ArcGIS.Geoprocessing.GPUtilities().FindMapLayer("CNGrid"), RasterLayer)
        ' The layer found in the map by name holds the same twelve values, row by row.
        Assert.Equal({60.0, 60, 60, 80, 80, 80, 60, 60, 60, 80, 80, 80}, CType(layer.Raster, ESRI.ArcGIS.DataSourcesRaster.RasterDataset).Values.Cast(Of Double)())
    End Sub

    <Fact>
    Public Sub FeaturesToRastersCancelledMakesNoGrid()
        Dim folder = SoilsMap()
        ' Cancel leaves only the form's title in Seen and writes no grid file.
        Assert.Equal({"Features to Raster"}, FeaturesToRasters(folder, "CN", "btnCancel"))
        Assert.False(IO.File.Exists(IO.Path.Combine(folder, "Layers", "CNGrid.asc")))
    End Sub

    ''' <summary>A value field the features lack fails the tool, whose messages are shown instead of the success.</summary>
    <Fact>
    Public Sub FeaturesToRastersShowsTheToolsErrors()
        Dim seen = FeaturesToRasters(SoilsMap(), "SOILCN", "btnOK")
        ' There are two entries: the form's title, then, in place of the success message, the
        ' tool's messages, which name the missing field.
        Assert.Equal(2, seen.Count)
        Assert.StartsWith(vbCrLf & "Executing: FeatureToRaster_conversion", seen(1))
        Assert.Contains("SOILCN", seen(1))
    End Sub

    ''' <summary>The project view's Data Management lists the project view's layers (no Catchment) and keeps the choice for the map.</summary>
    <Fact>
    Public Sub LayerSetupKeepsTheProjectViewsLayersForTheMap()
        Dim map = TestHost.NewMap()
        TestHost.AddLayer(map, "Basins", esriGeometryType.esriGeometryPolygon)
        Dim shown As New List(Of String)
        ' There are two runs: the first sets the Subbasin control to Basins and the second leaves
        ' it, so the second shows what the first kept.
        For Each layerName In {"Basins", ""}
            Using watcher As New DialogWatcher() With {.Answer = Sub(dialog)
                                                                      Dim subbasin = dialog.Controls.Find("Subbasin", True)(0)
                                                                      ' Records the Subbasin control's text and how many
                                                                      ' controls are named Catchment.
                                                                      shown.AddRange({subbasin.Text, dialog.Controls.Find("Catchment", True).Length.ToString()})
                                                                      If layerName <> "" Then subbasin.Text = layerName
                                                                      dialog.DialogResult = DialogResult.OK
                                                                  End Sub}, host As New DesktopHost.MainForm(TestHost.App)
                Dim setup = host.MenuBar.Items.OfType(Of ToolStripMenuItem)().First(Function(m) m.Text = "HMS Project Setup")
                ' Last picks the final item with that caption in the menu.
                setup.DropDownItems.OfType(Of ToolStripMenuItem)().Last(Function(i) i.Text = "Data Management").PerformClick()
                Assert.Equal({"Data Management"}, watcher.Seen)
            End Using
        Next
        ' Before any choice the control reads Null, and after the first run it reads Basins;
        ' neither run finds a Catchment control.
        Assert.Equal({"Null", "0", "Basins", "0"}, shown)
    End Sub

    <Fact>
    Public Sub MuskingumCungeCancelledWritesNothing()
        Dim scene As New BasinCharacteristicsTests.Scene()
        scene.Rivers.FeatureClass.AddField(New Field() With {.Name = "CHNWIDTH", .Type = esriFieldType.esriFieldTypeDouble})
        ' Cancel is pressed after the width is typed, so the typed value must not reach reach 11,
        ' whose width stays empty.
        Using watcher As New DialogWatcher() With {.Answer = Press("btnCancel", "txtwidth", "12.5")}
            Assert.Equal(2, TestHost.Click(watcher, "Hydrologic Parameters", "Muskingum-Cunge and Kinematic Wave Parameters").Count)
        End Using
        Assert.True(IsDBNull(BasinCharacteristicsTests.Value(scene.Rivers, "HYDROID", 11, "CHNWIDTH")))
    End Sub

    <Fact>
    Public Sub MapToHMSUnitsWithoutBasinHeaderSaysSo()
        Dim map = TestHost.NewMap()
        Dim folder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), map.Name)).FullName
        TestHost.App.HostDocument.Save(IO.Path.Combine(folder, "Basin.mxd"))
        TestHost.AddGrid(map, "RawDEM", 10, New Double(1, 1) {{1, 1}, {1, 1}})
        TestHost.AddLayer(map, "Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID").FeatureClass.AddField(New Field() With {.Name = "Area_HMS", .Type = esriFieldType.esriFieldTypeDouble})
        ' The first dialog is accepted, and without a BasinHeader table the command stops with its
        ' message instead of converting.
        Using watcher As New DialogWatcher() With {.Answer = Sub(dialog) dialog.DialogResult = DialogResult.OK}
            Assert.Equal({"Map to HMS Units", "BasinHeader table could not be found!"}, TestHost.Click(watcher, "HMS", "Map to HMS Units"))
        End Using
    End Sub

End Class
