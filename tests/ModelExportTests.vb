Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>The model export jobs of the HMS menu, each on a saved project of its own.</summary>
Public Class ModelExportTests

    ''' <summary>
    ''' An upper subbasin W1 whose head river ends at a confluence and a lower one W2 whose river
    ''' R12 runs from there to the project's outlet point, with their centroids, longest flow paths,
    ''' methods and parameters, in the geodatabase beside the saved document; then the HMS
    ''' schematic and its coordinates, made through the menu.
    ''' </summary>
    Friend Class Project
        ''' <summary>
        ''' Field initializers run in declaration order, so Map must stay above Folder, which names
        ''' the temporary directory after the map. Each new map thus gives the project a folder of
        ''' its own. CreateDirectory also returns an existing folder without failing.
        ''' </summary>
        Public ReadOnly Map As Map = TestHost.NewMap()
        Public ReadOnly Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Map.Name)).FullName
        ''' <summary>The map's raster location, where the files are written.</summary>
        Public ReadOnly Output As String = IO.Path.Combine(Folder, "Layers")
        ''' <summary>
        ''' Workspace and Subbasins are assigned only in the constructor.
        ''' </summary>
        Public ReadOnly Workspace As IFeatureWorkspace
        Public ReadOnly Subbasins As FeatureLayer

        Public Sub New()
            ' The document is saved into Folder before anything else, because the menu jobs
            ' require a saved document. The file geodatabase at Output\Layers.gdb is opened, not
            ' created, so it must already exist at this point.
            TestHost.App.HostDocument.Save(IO.Path.Combine(Folder, "Basin.mxd"))
            Workspace = CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory().OpenFromFile(IO.Path.Combine(Output, "Layers.gdb"), 0), IFeatureWorkspace)
            ' The project's geodatabase holds the install workspace's domains, as a new project does.
            ESRI.PRIREFEN.ApHydro.ApFunctions.CopyAllDomains(Install(), Workspace)
            ' Plain names become integer fields. "X:" becomes text, "X:D" a double, and "X:Name"
            ' text bound to the domain of that name.
            Subbasins = Add("Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID", "NAME:", "LOSSMET:LossMethod", "TRANSMET:TransformMethod", "BASEMET:BaseflowMethod", "Area_HMS:D", "BASINCN:D", "BASINLAG:D", "TC:D", "PRECIPGAGE:", "TOTSTORMPRECIP:D")
            ' W1 covers x 0 to 60, y 30 to 60, and W2 covers y 0 to 30 below it. W1 has SCS loss
            ' and transform with CN 75 and lag 0.5, which the basin file test expects as "Lag:
            ' 30". W2 has Initial+Constant and Clark with TC 2 and no baseflow method.
            TestHost.AddFeature(Subbasins, TestHost.Shape(True, 0, 30, 0, 60, 60, 60, 60, 30, 0, 30), "HYDROID", 1, "NAME", "W1", "LOSSMET", "SCS", "TRANSMET", "SCS", "BASEMET", "Recession", "Area_HMS", 1.5, "BASINCN", 75.0, "BASINLAG", 0.5, "PRECIPGAGE", "G1", "TOTSTORMPRECIP", 50.0)
            TestHost.AddFeature(Subbasins, TestHost.Shape(True, 0, 0, 0, 30, 60, 30, 60, 0, 0, 0), "HYDROID", 2, "NAME", "W2", "LOSSMET", "Initial+Constant", "TRANSMET", "Clark", "Area_HMS", 0.75, "TC", 2.0)
            Dim rivers = Add("River", esriGeometryType.esriGeometryPolyline, "HYDROID", "DRAINID", "NEXTDOWNID", "FROM_NODE", "TO_NODE", "NAME:", "ROUTEMET:RouteMethod", "RIVLEN:D", "SLP:D", "CHNWIDTH:D", "CHNSDSLP:D", "CHNMANN:D", "CHNSHAPEMUSK:")
            ' R11 runs from (25, 60) down to (25, 30), node 1 to node 2. R12 continues from there
            ' to (25, 0), node 2 to node 3, with NEXTDOWNID -1. Node 2, shared by both, is where
            ' the basin file places its junction, and only R12 carries routing parameters.
            TestHost.AddFeature(rivers, TestHost.Shape(False, 25, 60, 25, 30), "HYDROID", 11, "DRAINID", 1, "NEXTDOWNID", 12, "FROM_NODE", 1, "TO_NODE", 2, "NAME", "R11")
            TestHost.AddFeature(rivers, TestHost.Shape(False, 25, 30, 25, 0), "HYDROID", 12, "DRAINID", 2, "NEXTDOWNID", -1, "FROM_NODE", 2, "TO_NODE", 3, "NAME", "R12",
                                "ROUTEMET", "Muskingum Cunge", "RIVLEN", 30.0, "SLP", 0.01, "CHNWIDTH", 5.0, "CHNSDSLP", 1.0, "CHNMANN", 0.035, "CHNSHAPEMUSK", "Trapezoid")
            Dim centroids = Add("Centroid", esriGeometryType.esriGeometryPoint, "HYDROID", "DRAINID", "LATDMS:", "LONGDMS:")
            ' The centroids at (30, 45) and (30, 15) are the canvas positions the basin file gives
            ' W1 and W2.
            TestHost.AddFeature(centroids, At(30, 45), "HYDROID", 21, "DRAINID", 1, "LATDMS", "35_30_0", "LONGDMS", "-93_15_0")
            TestHost.AddFeature(centroids, At(30, 15), "HYDROID", 22, "DRAINID", 2, "LATDMS", "35_15_0", "LONGDMS", "-93_15_0")
            Dim paths = Add("LongestFlowPath", esriGeometryType.esriGeometryPolyline, "HYDROID", "DRAINID")
            TestHost.AddFeature(paths, TestHost.Shape(False, 5, 55, 25, 30), "HYDROID", 41, "DRAINID", 1)
            TestHost.AddFeature(paths, TestHost.Shape(False, 55, 25, 25, 0), "HYDROID", 42, "DRAINID", 2)
            Dim points = Add("ProjectPoint", esriGeometryType.esriGeometryPoint, "HYDROID", "TYPE", "NAME:")
            ' The outlet at (25, 0) with TYPE 0 is the sink that R12 and W2 drain to in the basin
            ' file.
            TestHost.AddFeature(points, At(25, 0), "HYDROID", 31, "TYPE", 0, "NAME", "Outlet1")
            TestHost.AddGrid(Map, "RawDEM", 10, New Double(5, 5) {})
            ' None of the layers above starts with "HMSNode", so NodeName depends on this
            ' schematic step having run. Add Coordinates follows it, and the dialogs of both are
            ' answered with the standard fill.
            Click(AddLatLongTests.Fill(), "HMS", "HMS Schematic")
            Click(AddLatLongTests.Fill(), "HMS", "Add Coordinates")
        End Sub

        ''' <summary>A layer of the project's geodatabase; a field is an integer, "NAME:" text of 50 characters, "NAME:D" a double, "NAME:Domain" text with that domain.</summary>
        Public Function Add(ByVal name As String, ByVal shape As esriGeometryType, ByVal ParamArray fields As String()) As FeatureLayer
            ' Names with a colon are removed before the layer is made, so the layer is created
            ' with only the plain integer fields. Splitting "NAME:" gives {"NAME", ""}, which
            ' yields text with no domain, and "X:D" yields a double. The domain is looked up only
            ' when the part after the colon is longer than one character.
            Dim layer = TestHost.AddLayerIn(Workspace, Map, name, shape, fields.Where(Function(f) Not f.Contains(":")).ToArray())
            For Each f In fields.Where(Function(s) s.Contains(":")).Select(Function(s) s.Split(":"c))
                layer.FeatureClass.AddField(New Field() With {.Name = f(0), .Length = 50, .Type = If(f(1) = "D", esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeString),
                                                              .Domain = If(f(1).Length > 1, CType(Workspace, IWorkspaceDomains).DomainByName(f(1)), Nothing)})
            Next
            Return layer
        End Function

        ''' <summary>The text of a file the jobs wrote.</summary>
        Public Function Text(ByVal name As String) As String
            ' Names are resolved under Output, so "HMS/..." reads from the HMS folder the project
            ' job creates there.
            Return IO.File.ReadAllText(IO.Path.Combine(Output, name))
        End Function

        ''' <summary>The name of the schematic node of a type.</summary>
        Public Function NodeName(ByVal type As String) As String
            ' Takes the first feature layer whose name starts with "HMSNode", and First throws
            ' when the schematic was not made. The type is wrapped in quotes to form a string
            ' literal in the lookup's condition.
            Dim nodes = Enumerable.Range(0, Map.LayerCount).Select(Function(i) Map.Layer(i)).OfType(Of FeatureLayer)().First(Function(l) l.Name.StartsWith("HMSNode"))
            Return CStr(BasinCharacteristicsTests.Value(nodes, "SRCTYPE", "'" & type & "'", "NAME"))
        End Function
    End Class

    Friend Shared Function Install() As IWorkspaceDomains
        ' The install schema's domains are the ones each project geodatabase receives in the
        ' constructor.
        Return CType(New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory().OpenFromFile(ApGisUtility.ApConfigBasic.getAppPath() & "GeoHMSSchema.mdb", 0), IWorkspaceDomains)
    End Function

    Friend Shared Function At(ByVal x As Double, ByVal y As Double) As Point
        Dim p As New Point()
        p.PutCoords(x, y)
        Return p
    End Function

    ''' <summary>Clicks a menu item, answering each dialog, and returns the messages shown.</summary>
    Friend Shared Function Click(ByVal answer As Action(Of Form), ByVal ParamArray path As String()) As List(Of String)
        ' The Return inside Using still disposes the watcher once TestHost.Click has finished.
        Using watcher As New DialogWatcher() With {.Answer = answer}
            Return TestHost.Click(watcher, path)
        End Using
    End Function

    ''' <summary>The rows of a map table: FEATUREID, then the fields given.</summary>
    Private Shared Function Rows(ByVal map As Map, ByVal table As String, ByVal ParamArray fields As String()) As String()
        ' First throws when no standalone table has that name. An empty result therefore means the
        ' table exists but holds no rows.
        Dim tables = CType(map, IStandaloneTableCollection)
        Dim found = Enumerable.Range(0, tables.StandaloneTableCount).Select(Function(i) tables.StandaloneTable(i)).First(Function(t) t.Name = table).Table
        Dim result As New List(Of String)
        Dim cursor = found.Search(Nothing, False)
        Dim row = cursor.NextRow()
        Do While row IsNot Nothing
            ' Each row becomes FEATUREID and then the given fields, joined by spaces in the
            ' invariant culture. For example, R12 yields "12 30 0.01 5 Trapezoid": FEATUREID 12,
            ' ReachLen 30, EnergySlp 0.01, ChnWidth 5, ChnShape.
            result.Add(String.Join(" ", {"FEATUREID"}.Concat(fields).Select(Function(f) Convert.ToString(row.Value(found.FindField(f)), Globalization.CultureInfo.InvariantCulture))))
            row = cursor.NextRow()
        Loop
        Return result.ToArray()
    End Function

    <Fact>
    Public Sub PrepareDataGivesEachSubbasinAndReachARowInTheTablesOfItsMethods()
        Dim project As New Project()
        Assert.Equal("Data preparation for model export is completed!", Click(AddLatLongTests.Fill(), "HMS", "Prepare Data for Model Export").Last())
        ' W1 (HydroID 1) uses SCS, and W2 (HydroID 2) uses Initial+Constant and Clark. Each
        ' subbasin gets one row in the table of each method it names, keyed by its HydroID, and
        ' only W1 names a baseflow method. Only R12 names a route method, so Route_Lag stays
        ' empty.
        Assert.Equal({"1 75"}, Rows(project.Map, "LossRate_SCS", "BasinCN"))
        Assert.Equal({"1 0.5"}, Rows(project.Map, "Transform_SCS", "BasinLag"))
        Assert.Equal({"2"}, Rows(project.Map, "LossRate_InitialConstant"))
        Assert.Equal({"2 2"}, Rows(project.Map, "Transform_Clark", "Tc"))
        Assert.Equal({"1"}, Rows(project.Map, "Baseflow_Recession"))
        Assert.Equal({"12 30 0.01 5 Trapezoid"}, Rows(project.Map, "Route_MuskingumCunge", "ReachLen", "EnergySlp", "ChnWidth", "ChnShape"))
        Assert.Empty(Rows(project.Map, "Route_Lag"))
    End Sub

    <Fact>
    Public Sub PrepareDataStopsAtASubbasinWithoutHydroID()
        Dim project As New Project()
        ' W3 is added without a HYDROID. The LossRate_SCS table then stays empty, not even W1's
        ' row appears, so the check happens before any row is written.
        TestHost.AddFeature(project.Subbasins, TestHost.Shape(True, 60, 0, 60, 30, 90, 30, 90, 0, 60, 0), "NAME", "W3", "LOSSMET", "SCS")
        Dim seen = Click(AddLatLongTests.Fill(), "HMS", "Prepare Data for Model Export")
        Assert.Contains("Null HydroID found for Subbasin layer!", seen)
        Assert.Empty(Rows(project.Map, "LossRate_SCS"))
    End Sub

    <Fact>
    Public Sub BackgroundShapeFileWritesTheSubbasinsAndRiversAsShapefiles()
        Dim project As New Project()
        ' The raster folder holds the project's grid.
        IO.File.Copy(IO.Path.Combine(project.Folder, "RawDEM.asc"), IO.Path.Combine(project.Output, "RawDEM.asc"))
        Assert.Equal("Subbasin and River shape files successfully created!", Click(AddLatLongTests.Fill(), "HMS", "Background Map", "Background Shape File").Last())
        ' Each feature is reduced to its NAME and envelope. "Env[0 : 60, 30 : 60]" is x 0 to 60
        ' and y 30 to 60, which is W1's square.
        Dim read = Function(name As String) NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(IO.Path.Combine(project.Output, name & ".shp")).Select(Function(f) f.Attributes("NAME") & " " & f.Geometry.EnvelopeInternal.ToString()).ToArray()
        Assert.Equal({"W1 Env[0 : 60, 30 : 60]", "W2 Env[0 : 60, 0 : 30]"}, read("Subbasin"))
        Assert.Equal({"R11 Env[25 : 25, 30 : 60]", "R12 Env[25 : 25, 0 : 30]"}, read("River"))
    End Sub

    <Fact>
    Public Sub BackgroundMapFileListsTheSubbasinOutlinesAndTheRiverLines()
        Dim project As New Project()
        Assert.StartsWith("GIS data exported successfully", Click(AddLatLongTests.Fill(), "HMS", "Background Map", "Background Map File").Last())
        ' Each subbasin ring is a closed segment of five vertices, its first point repeated last.
        ' Each river line is an open segment of its two end points, in layer order.
        Assert.Equal(String.Join(vbLf, "MapGeo: MapShapes", "", "MapSegment: closed", "     0, 30", "     0, 60", "     60, 60", "     60, 30", "     0, 30",
                                 "MapSegment: closed", "     0, 0", "     0, 30", "     60, 30", "     60, 0", "     0, 0",
                                 "MapSegment: open", "     25, 60", "     25, 30", "MapSegment: open", "     25, 30", "     25, 0", "End:", ""), project.Text(project.Map.Name & ".map"))
    End Sub

    ''' <summary>Each element with its canvas position, the element downstream, its methods and the parameters Prepare Data put in their tables.</summary>
    <Fact>
    Public Sub BasinModelFileHoldsEveryElementAndItsConnection()
        Dim project As New Project()
        Click(AddLatLongTests.Fill(), "HMS", "Prepare Data for Model Export")
        Assert.StartsWith("GIS data exported successfully", Click(AddLatLongTests.Fill(), "HMS", "Basin Model File").Last())
        Dim junction = project.NodeName("Junction")
        ' The expected text includes W1's lag of 0.5 written as 30 and its downstream set to the
        ' junction at (25, 30). It lists R12 as the only reach, running from (25, 30) to the sink
        ' Outlet1. W1 and W2 take their canvas positions from the centroids.
        Assert.Equal(String.Join(vbLf, "Basin: " & project.Map.Name, "     Description: Basin model of the map " & project.Map.Name, "     Unit System: English", "End:", "",
            "Subbasin: W1", "     Canvas X: 30", "     Canvas Y: 45", "     Area: 1.5", "     LossRate: SCS", "     Curve Number: 75", "     Transform: SCS", "     Lag: 30",
            "     Baseflow: Recession", "     Downstream: " & junction, "End:", "",
            "Subbasin: W2", "     Canvas X: 30", "     Canvas Y: 15", "     Area: 0.75", "     LossRate: Initial+Constant", "     Transform: Clark", "     Time of Concentration: 2",
            "     Downstream: Outlet1", "End:", "",
            "Reach: R12", "     Canvas X: 25", "     Canvas Y: 0", "     From Canvas X: 25", "     From Canvas Y: 30", "     Route: Muskingum Cunge", "     Channel: Trapezoid",
            "     Length: 30", "     Energy Slope: 0.01", "     Side Slope: 1", "     Mannings n: 0.035", "     Width: 5", "     Downstream: Outlet1", "End:", "",
            "Junction: " & junction, "     Canvas X: 25", "     Canvas Y: 30", "     Downstream: R12", "End:", "",
            "Sink: Outlet1", "     Canvas X: 25", "     Canvas Y: 0", "End:", "", ""), project.Text(project.Map.Name & ".basin"))
    End Sub

    ''' <summary>The unit that Map to HMS Units records in the project's BasinHeader (not in the map) is the basin file's.</summary>
    <Fact>
    Public Sub BasinModelFileTakesTheUnitSystemOfMapToHMSUnits()
        Dim project As New Project()
        Dim fields As New Fields()
        ' The header holds one empty row, whose PROJUNIT is bound to the HMSUnits domain. The unit
        ' dialog fills that row rather than anything in the map.
        fields.AddField(New Field() With {.Name = "PROJUNIT", .Type = esriFieldType.esriFieldTypeString, .Domain = CType(project.Workspace, IWorkspaceDomains).DomainByName("HMSUnits")})
        project.Workspace.CreateTable("BasinHeader", fields, Nothing, Nothing, "").CreateRow().Store()
        ' "SI:Metric" splits into the choice made in cboUnits and the unit system expected in the
        ' file. Each pass rewrites the basin file, so the English pass also shows the value can
        ' change back.
        For Each unit In {"SI:Metric", "English:English"}.Select(Function(u) u.Split(":"c))
            Click(HydroParamsTests.Press("btnOK", "cboUnits", unit(0)), "HMS", "Map to HMS Units")
            Click(AddLatLongTests.Fill(), "HMS", "Basin Model File")
            Assert.Contains("     Unit System: " & unit(1) & vbLf, project.Text(project.Map.Name & ".basin"))
        Next
    End Sub

    ''' <summary>The pieces of the subbasins in the cells of a grid, as Grid Cell Processing leaves them.</summary>
    Private Shared Sub AddGridCells(ByVal project As Project)
        ' W1 is split into two cells and W2 fills one. The grid cell file writes each cell as
        ' CELL_X, CELL_Y, FLOWLENGTH, MOD_AREA, for example "633 359 0.04 0.0009" for W1's west
        ' half.
        Dim cells = project.Add("GridCellIntersect", esriGeometryType.esriGeometryPolygon, "NAME:", "CELL_X:D", "CELL_Y:D", "MOD_AREA:D", "FLOWLENGTH:D")
        TestHost.AddFeature(cells, TestHost.Shape(True, 0, 30, 0, 60, 30, 60, 30, 30, 0, 30), "NAME", "W1", "CELL_X", 633.0, "CELL_Y", 359.0, "MOD_AREA", 0.0009, "FLOWLENGTH", 0.04)
        TestHost.AddFeature(cells, TestHost.Shape(True, 30, 30, 30, 60, 60, 60, 60, 30, 30, 30), "NAME", "W1", "CELL_X", 634.0, "CELL_Y", 359.0, "MOD_AREA", 0.0009, "FLOWLENGTH", 0.02)
        TestHost.AddFeature(cells, TestHost.Shape(True, 0, 0, 0, 30, 60, 30, 60, 0, 0, 0), "NAME", "W2", "CELL_X", 633.0, "CELL_Y", 358.0, "MOD_AREA", 0.0018, "FLOWLENGTH", 0.01)
    End Sub

    ''' <summary>The basin model's elements and connections, with the grid cell file written beside it.</summary>
    <Fact>
    Public Sub DistributedBasinModelFileNamesTheGridCellFile()
        Dim project As New Project()
        AddGridCells(project)
        Assert.StartsWith("GIS data exported successfully", Click(AddLatLongTests.Fill(), "HMS", "Distributed Basin Model").Last())
        Dim basin = project.Text(project.Map.Name & ".basin")
        Assert.Contains("     Unit System: English" & vbLf & "     Grid Cell File: " & project.Map.Name & ".mod" & vbLf & "End:", basin)
        Dim junction = project.NodeName("Junction")
        ' The text is split on "End:" and the first block, the basin header, is skipped. Each
        ' remaining block is reduced to its first line and the value after "     Downstream: " (5
        ' spaces + 12 characters = 17). The sink has no such line, so FirstOrDefault gives Nothing
        ' and its entry ends in ">".
        Dim connections = From block In basin.Split({"End:"}, StringSplitOptions.RemoveEmptyEntries).Skip(1) Where block.Trim() <> ""
                          Let lines = block.Trim().Split(CChar(vbLf)) Select lines(0) & ">" & lines.Where(Function(l) l.StartsWith("     Downstream: ")).Select(Function(l) l.Substring(17)).FirstOrDefault()
        Assert.Equal({"Subbasin: W1>" & junction, "Subbasin: W2>Outlet1", "Reach: R12>Outlet1", "Junction: " & junction & ">R12", "Sink: Outlet1>"}, connections)
    End Sub

    <Fact>
    Public Sub GridCellFileListsTheCellsOfEachSubbasin()
        Dim project As New Project()
        AddGridCells(project)
        Assert.StartsWith("GIS data exported successfully", Click(AddLatLongTests.Fill(), "HMS", "Grid Cell File").Last())
        Assert.Equal(String.Join(vbLf, "Parameter Order: Xcoord Ycoord TravelLength Area", "End:", "", "Subbasin: W1", "     Grid Cell: 633 359 0.04 0.0009", "     Grid Cell: 634 359 0.02 0.0009", "End:", "",
                                 "Subbasin: W2", "     Grid Cell: 633 358 0.01 0.0018", "End:", "", ""), project.Text(project.Map.Name & ".mod"))
    End Sub

    ''' <summary>The project files name the run, met and basin models; the model files and the background map beside them are copied into the HMS folder.</summary>
    <Fact>
    Public Sub CreateHMSProjectWritesTheProjectRunAndControlFilesAndCopiesTheModelFiles()
        Dim project As New Project()
        Click(AddLatLongTests.Fill(), "HMS", "Prepare Data for Model Export")
        Click(AddLatLongTests.Fill(), "HMS", "Basin Model File")
        Click(AddLatLongTests.Fill(), "HMS", "Background Map", "Background Map File")
        Click(AddLatLongTests.Fill(), "HMS", "Met Model File", "Specified Hyetograph")
        ' The fill names the run Run1 and picks an interval of 15. These become the control file's
        ' name Run1_control and its "Time Interval: 15".
        Dim seen = Click(AddLatLongTests.Fill("txtRunName", "Run1", "cboInterval", "15"), "HMS", "Create HEC-HMS Project")
        Dim name = project.Map.Name
        Assert.StartsWith("--- HMS project file copy report ---", seen.Last())
        Assert.Contains("Precipitation: " & name & vbLf & "     FileName: " & name & ".met", project.Text("HMS/" & name & ".hms"))
        Assert.Contains("Basin: " & name & vbLf & "     FileName: " & name & ".basin", project.Text("HMS/" & name & ".hms"))
        Assert.Contains("Control: Run1_control" & vbLf & "     FileName: Run1_control.control", project.Text("HMS/" & name & ".hms"))
        Assert.Equal(String.Join(vbLf, "Run: Run1", "      Default Description: Yes", "      Basin: " & name, "      Precip: " & name, "      Control: Run1_control", "End:", ""), project.Text("HMS/" & name & ".run"))
        Assert.Contains("     Time Interval: 15" & vbLf & "End:", project.Text("HMS/Run1_control.control"))
        ' Each model file must be copied unchanged from the output folder into the HMS folder.
        For Each copied In {".basin", ".met", ".gage", ".map"}
            Assert.Equal(project.Text(name & copied), project.Text("HMS/" & name & copied))
        Next
    End Sub

    ''' <summary>Created again over the same run, the project file still names its control.</summary>
    <Fact>
    Public Sub CreateHMSProjectAgainKeepsTheControlEntry()
        Dim project As New Project()
        Click(AddLatLongTests.Fill(), "HMS", "Prepare Data for Model Export")
        Click(AddLatLongTests.Fill(), "HMS", "Basin Model File")
        Click(AddLatLongTests.Fill(), "HMS", "Met Model File", "Specified Hyetograph")
        Click(AddLatLongTests.Fill("txtRunName", "Run1", "cboInterval", "15"), "HMS", "Create HEC-HMS Project")
        ' The second run over the same run name must still succeed and leave the control entry in
        ' the project file.
        Assert.StartsWith("--- HMS project file copy report ---", Click(AddLatLongTests.Fill("txtRunName", "Run1", "cboInterval", "15"), "HMS", "Create HEC-HMS Project").Last())
        Assert.Contains("Control: Run1_control" & vbLf & "     FileName: Run1_control.control", project.Text("HMS/" & project.Map.Name & ".hms"))
    End Sub

    <Fact>
    Public Sub CreateHMSProjectCancelledWritesNothing()
        Dim project As New Project()
        ' The first dialog is cancelled, so not even the HMS folder is created under the output
        ' folder.
        Click(Sub(dialog) dialog.CancelButton.PerformClick(), "HMS", "Create HEC-HMS Project")
        Assert.False(IO.Directory.Exists(IO.Path.Combine(project.Output, "HMS")))
    End Sub

    <Fact>
    Public Sub ModelFilesAskForASavedDocument()
        ' A fresh map with an empty file path leaves the document unsaved. The save request must
        ' then be the only message, with no job dialog before it.
        TestHost.NewMap()
        TestHost.App.HostDocument.FilePath = ""
        Assert.Equal({ApFramework9.ApMessages.MSG_SAVE_DOCUMENT}, Click(AddLatLongTests.Fill(), "HMS", "Basin Model File"))
    End Sub

End Class
