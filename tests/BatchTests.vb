Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ApFramework9

''' <summary>
''' The batch jobs of basin processing on one small basin: a 5 x 8 grid of 10 m cells whose flow runs
''' in from both sides to the middle column and down it, a stream link in each half of that column;
''' an upper and a lower subbasin of four rows each, with a reach down the middle of each.
''' </summary>
Public Class BatchTests

    Friend Class Basin
        Public ReadOnly Map As Map = TestHost.NewMap()
        Public ReadOnly Subbasins As FeatureLayer = TestHost.AddLayer(Map, "Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID", "DRAINID", "HIDORG", "HIDNEW", "STATUS")
        Public ReadOnly Rivers As FeatureLayer = TestHost.AddLayer(Map, "River", esriGeometryType.esriGeometryPolyline, "HYDROID", "DRAINID", "NEXTDOWNID", "FROM_NODE", "TO_NODE")
        Public ReadOnly ProjectPoints As FeatureLayer = TestHost.AddLayer(Map, "ProjectPoint", esriGeometryType.esriGeometryPoint, "TYPE", "ISDONE", "ISINTERACTIVE")

        Public Sub New()
            Dim directions(7, 4) As Double, elevations(7, 4) As Double, accumulations(7, 4) As Double, links(7, 4) As Double
            For r As Integer = 0 To 7
                For c As Integer = 0 To 4
                    directions(r, c) = If(c < 2, 1, If(c = 2, 4, 16))
                    elevations(r, c) = 20 * (8 - r) + 10 * Math.Abs(c - 2)
                    ' Cells upstream: one beside the middle column, four a row plus the middle ones above in it.
                    accumulations(r, c) = If(c = 2, 4 + 5 * r, If(c = 1 OrElse c = 3, 1, 0))
                    links(r, c) = If(c <> 2, Double.NaN, If(r < 4, 1, 2))
                Next
            Next
            TestHost.AddGrid(Map, "RawDEM", 10, elevations)
            TestHost.AddGrid(Map, "FlowDirGrid", 10, directions)
            TestHost.AddGrid(Map, "FlowAccGrid", 10, accumulations)
            TestHost.AddGrid(Map, "StreamLink", 10, links)
            AddText(Subbasins, "DATETIME")
            AddText(ProjectPoints, "NAME", "DESCRIPTION")
            TestHost.AddFeature(Subbasins, TestHost.Shape(True, 0, 40, 0, 80, 50, 80, 50, 40, 0, 40), "HYDROID", 101, "DRAINID", 101)
            TestHost.AddFeature(Subbasins, TestHost.Shape(True, 0, 0, 0, 40, 50, 40, 50, 0, 0, 0), "HYDROID", 102, "DRAINID", 102)
            TestHost.AddFeature(Rivers, TestHost.Shape(False, 25, 75, 25, 35), "HYDROID", 201, "DRAINID", 101, "NEXTDOWNID", 202, "FROM_NODE", 1, "TO_NODE", 2)
            TestHost.AddFeature(Rivers, TestHost.Shape(False, 25, 35, 25, 5), "HYDROID", 202, "DRAINID", 102, "NEXTDOWNID", -1, "FROM_NODE", 2, "TO_NODE", 3)
        End Sub

        ''' <summary>Saves the document in a folder of the map's, as the commands that need a saved one ask.</summary>
        Public Sub Save()
            Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), Map.Name)
            IO.Directory.CreateDirectory(folder)
            TestHost.App.HostDocument.Save(IO.Path.Combine(folder, "Basin.mxd"))
        End Sub

        ''' <summary>Clicks a Basin Processing item, answering its dialogs with <see cref="Answer"/>.</summary>
        Public Function Run(ByVal caption As String, ByVal ParamArray nameValues As String()) As List(Of String)
            Using watcher As New DialogWatcher() With {.Answer = Answer(nameValues)}
                Return TestHost.Click(watcher, "Basin Processing", caption)
            End Using
        End Function
    End Class

    Friend Shared Sub AddText(ByVal layer As FeatureLayer, ByVal ParamArray names As String())
        For Each name In names
            layer.FeatureClass.AddField(New Field() With {.Name = name, .Type = esriFieldType.esriFieldTypeString, .Length = 32})
        Next
    End Sub

    Friend Shared Function At(ByVal x As Double, ByVal y As Double) As Point
        Dim p As New Point()
        p.PutCoords(x, y)
        Return p
    End Function

    ''' <summary>Answers each dialog: fills the controls named, then presses its OK button.</summary>
    Friend Shared Function Answer(ByVal ParamArray nameValues As String()) As Action(Of Form)
        Return Sub(dialog)
                   For i As Integer = 0 To nameValues.Length - 1 Step 2
                       For Each control In dialog.Controls.Find(nameValues(i), True)
                           control.Text = nameValues(i + 1)
                       Next
                   Next
                   Dim ok = If(CType(dialog.AcceptButton, Button), dialog.Controls.Find("btnOK", True).OfType(Of Button)().First())
                   ok.PerformClick()
               End Sub
    End Function

    ''' <summary>Answers each dialog with OK but the form named, whose Cancel it presses.</summary>
    Friend Shared Function CancelAt(ByVal formName As String) As Action(Of Form)
        Dim ok = Answer()
        Return Sub(dialog)
                   If dialog.Name = formName Then CType(dialog.CancelButton, Button).PerformClick() Else ok(dialog)
               End Sub
    End Function

    ''' <summary>The values of a field, feature by feature.</summary>
    Friend Shared Function Values(ByVal layer As FeatureLayer, ByVal field As String) As List(Of Object)
        Dim found As New List(Of Object)
        Dim cursor = layer.FeatureClass.Search(Nothing, False)
        Dim feature = cursor.NextFeature()
        Do While feature IsNot Nothing
            found.Add(feature.Value(layer.FeatureClass.FindField(field)))
            feature = cursor.NextFeature()
        Loop
        Return found
    End Function

    ''' <summary>The reach off the grid's south edge has no elevation at its lower end.</summary>
    <Fact>
    Public Sub RiverSlopeReadsTheDEMAtEachRiversEnds()
        Dim basin As New Basin()
        TestHost.AddFeature(basin.Rivers, TestHost.Shape(False, 25, 5, 25, -15), "HYDROID", 203)
        Using watcher As New DialogWatcher() With {.Answer = AddLatLongTests.Fill("in_dem_raster", "RawDEM", "in_river_features", "River")}
            TestHost.Click(watcher, "Toolbox", "Basin Characteristics", "River Slope")
        End Using
        Assert.Equal({160.0, 80.0, 20.0}, Values(basin.Rivers, "ELEVUP").Select(Function(v) CDbl(v)))
        Assert.Equal({80.0, 20.0, 0.0}, Values(basin.Rivers, "ELEVDS").Select(Function(v) CDbl(v)))
        Assert.Equal({2.0, 2.0, 1.0}, Values(basin.Rivers, "SLP").Select(Function(v) CDbl(v)))
    End Sub

    ''' <summary>With 10 cells, the first cells of the upper and lower links at or above it: rows 2 and 4 of the middle column.</summary>
    <Fact>
    Public Sub IdentifyOutletsKeepsTheSmallestAccumulationOfEachLinkAboveTheThreshold()
        Dim basin As New Basin()
        basin.Run("Identify Outlets", "txtNumberofCells", "10")
        Dim outlets = Enumerable.Range(0, basin.Map.LayerCount).Select(Function(i) basin.Map.Layer(i)).OfType(Of RasterLayer)().First(Function(l) l.Name = "drainagePointRasterSetNull")
        Dim cells = CType(outlets.Raster, ESRI.ArcGIS.DataSourcesRaster.RasterDataset).Values
        Dim found = From r In Enumerable.Range(0, 8) From c In Enumerable.Range(0, 5) Where Not Double.IsNaN(cells(r, c)) Select {r, c, cells(r, c)}
        Assert.Equal({({2.0, 2.0, 14.0}), ({4.0, 2.0, 24.0})}, found.Select(Function(x) x.Select(Function(v) CDbl(v)).ToArray()))
    End Sub

    ''' <summary>
    ''' With 12 cells, the upper reach, a headwater counted from 0, passes them at row 2, so it is split
    ''' there and at row 1 before it; the lower reach gains 10 cells only.
    ''' </summary>
    <Fact>
    Public Sub SubbasinDivideByMaxAreaDividesEverySubbasinLargerThanTheArea()
        Dim basin As New Basin()
        basin.Save()
        Dim seen = basin.Run("Subbasin Divide by Maximum Area", "txtNumberofCells", "12")
        Assert.Equal("Splitting subbasins to limit maximum area successfully completed!", seen.Last())
        Dim shapes = Values(basin.Subbasins, "Shape").Cast(Of IGeometry)().OrderBy(Function(g) -g.Envelope.YMax)
        Assert.Equal({({80.0, 60.0}), ({60.0, 50.0}), ({50.0, 40.0}), ({40.0, 0.0})}, shapes.Select(Function(g) {g.Envelope.YMax, g.Envelope.YMin}))
        ' Each subbasin is drained by one reach.
        Assert.Equal(Values(basin.Subbasins, "HYDROID").Select(Function(v) CInt(v)).OrderBy(Function(v) v), Values(basin.Rivers, "DRAINID").Select(Function(v) CInt(v)).OrderBy(Function(v) v))
    End Sub

    ''' <summary>
    ''' Of the three features selected, the two points are copied into a new BatchPoint layer, named
    ''' after their places among the points as their layer has no names; not snapped, as the question is
    ''' not answered Yes.
    ''' </summary>
    <Fact>
    Public Sub ImportBatchPointsCopiesTheSelectedPoints()
        Dim basin As New Basin()
        basin.Save()
        Dim outlets = TestHost.AddLayer(basin.Map, "Outlets", esriGeometryType.esriGeometryPoint)
        TestHost.AddFeature(outlets, At(25, 55))
        TestHost.AddFeature(outlets, At(25, 15))
        CType(outlets, IFeatureSelection).SelectFeatures(Nothing, esriSelectionResultEnum.esriSelectionResultNew, False)
        CType(basin.Subbasins, IFeatureSelection).SelectFeatures(New QueryFilter() With {.WhereClause = "HYDROID = 101"}, esriSelectionResultEnum.esriSelectionResultNew, False)
        Dim seen = basin.Run("Import Batch Points")
        Assert.Equal("2 feature(s) imported from the 3 feature(s) selected", seen.Last())
        Dim points = Enumerable.Range(0, basin.Map.LayerCount).Select(Function(i) basin.Map.Layer(i)).OfType(Of FeatureLayer)().First(Function(l) l.Name = "BatchPoint")
        Assert.Equal({"BatchPoint1", "BatchPoint2"}, Values(points, "NAME"))
        Assert.Equal({0, 0, 0, 0}, Values(points, "BATCHDONE").Concat(Values(points, "SNAPON")).Select(Function(v) CInt(v)))
    End Sub

    ''' <summary>
    ''' Batch points kept in a geodatabase of their own, as Import Batch Points makes them: the one near the
    ''' upper reach splits it and its subbasin, the one off the basin fails with the reason, the one done is
    ''' passed over.
    ''' </summary>
    <Fact>
    Public Sub DelineateBatchPointsSplitsAtEachPointNotDone()
        Dim basin As New Basin()
        Dim gdb = CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory().OpenFromFile(IO.Path.Combine(IO.Path.GetTempPath(), basin.Map.Name, "Points.gdb"), 0), IFeatureWorkspace)
        Dim points = TestHost.AddLayerIn(gdb, basin.Map, "BatchPoint", esriGeometryType.esriGeometryPoint, "SNAPON", "BATCHDONE")
        AddText(points, "NAME", "DESCRIPT")
        TestHost.AddFeature(points, At(26, 55), "NAME", "Upper", "SNAPON", 1, "BATCHDONE", 0)
        TestHost.AddFeature(points, At(75, 5), "NAME", "Away", "SNAPON", 1, "BATCHDONE", 0)
        TestHost.AddFeature(points, At(25, 15), "NAME", "Done", "SNAPON", 1, "BATCHDONE", 1)
        Dim seen = basin.Run("Delineate Batch Points")
        Assert.StartsWith("1 batch point(s) processed from 3 point(s)", seen.Last())
        Assert.EndsWith("Point: x=75,y=5" & vbCrLf & " is located outside of the study area.", seen.Last())
        Assert.Equal({1, -1, 1}, Values(points, "BATCHDONE").Select(Function(v) CInt(v)))
        Assert.Equal({"Upper"}, Values(basin.ProjectPoints, "NAME"))
        Assert.Equal(3, Values(basin.Subbasins, "HYDROID").Count)
        Assert.Equal(ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing, TestHost.App.Editor.EditState)
    End Sub

    ''' <summary>
    ''' Project Creek as Generate Project leaves it: its area and points in the main map, a map of its own,
    ''' its folder under the raster location of its view with its geodatabase, outside the main one. All
    ''' of it goes; project Other stays.
    ''' </summary>
    <Fact>
    Public Sub RemoveProjectDeletesTheProjectsMapDataAndFeatures()
        Dim main = TestHost.NewMap()
        Dim areas = TestHost.AddLayer(main, "ProjectArea", esriGeometryType.esriGeometryPolygon, "HYDROID", "ISREMOVED")
        AddText(areas, "NAME")
        Dim points = TestHost.AddLayer(main, "ProjectPoint", esriGeometryType.esriGeometryPoint, "PROJECTID")
        TestHost.AddFeature(areas, TestHost.Shape(True, 0, 0, 0, 40, 50, 40, 50, 0, 0, 0), "HYDROID", 7, "NAME", "Creek", "ISREMOVED", 0)
        TestHost.AddFeature(areas, TestHost.Shape(True, 0, 40, 0, 80, 50, 80, 50, 40, 0, 40), "HYDROID", 8, "NAME", "Other", "ISREMOVED", 0)
        For Each id In {7, 7, 8}
            TestHost.AddFeature(points, At(25, 5 * id), "PROJECTID", id)
        Next
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), main.Name) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(folder & "Creek")
        IO.File.WriteAllText(folder & "Creek" & IO.Path.DirectorySeparatorChar & "FlowDirGrid.asc", "")
        Dim project As New Map() With {.Name = "Creek"}
        TestHost.App.HostDocument.Add(project)
        Dim vectors = folder & "Creek" & IO.Path.DirectorySeparatorChar & "Creek.gdb"
        Dim projectData = CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory().OpenFromFile(vectors, 0), IFeatureWorkspace)
        TestHost.AddLayerIn(projectData, project, "Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID")
        ApConfig.apProgMgr.SetRasterLocation(ApConfig.configNodeName, folder, "Creek")
        ApConfig.apProgMgr.SetVectorLocation(ApConfig.configNodeName, vectors, "Creek")
        ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "GenerateProject", "InsideMain", "0", "Creek")
        ESRI.PRIREFEN.HECGeoHMS9.HMSConfig.MainProjectViewName = ApConfig.apProgMgr.GetElementName(main)
        Using watcher As New DialogWatcher() With {.Answer = Answer("cboProjectName", "Creek")}
            Dim seen = TestHost.Click(watcher, "HMS Project Setup", "Remove Project")
            Assert.Equal("Project removed successfully!", seen.Last())
        End Using
        Assert.Null(ApConfig.apProgMgr.pUtils.GetMapByName(TestHost.App.HostDocument, "Creek"))
        Assert.False(IO.Directory.Exists(folder & "Creek"))
        Assert.Null(ApConfig.apProgMgr.pXMLMgr.GetChildNodeByName(ApConfig.apProgMgr.GetMapViewsNode(ApConfig.configNodeName), "Creek", True))
        Assert.Equal({"Other"}, Values(areas, "NAME"))
        Assert.Equal({8}, Values(points, "PROJECTID").Select(Function(v) CInt(v)))
    End Sub

    <Fact>
    Public Sub SubbasinDivideByMaxAreaCancelledDividesNothingAndStopsEditing()
        Dim basin As New Basin()
        basin.Save()
        Using watcher As New DialogWatcher() With {.Answer = CancelAt("frmStreamThreshold")}
            Assert.Equal({"Subbasin Divide by Maximum Area", "Subbasin Divide by Maximum Area"}, TestHost.Click(watcher, "Basin Processing", "Subbasin Divide by Maximum Area"))
        End Using
        Assert.Equal(2, Values(basin.Subbasins, "HYDROID").Count)
        Assert.Equal(ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing, TestHost.App.Editor.EditState)
    End Sub

    <Fact>
    Public Sub IdentifyOutletsCancelledAddsNoGrid()
        Dim basin As New Basin()
        Dim layers = basin.Map.LayerCount
        Using watcher As New DialogWatcher() With {.Answer = CancelAt("frmStreamThreshold")}
            Assert.Equal({"Identify Outlets", "Stream Threshold"}, TestHost.Click(watcher, "Basin Processing", "Identify Outlets"))
        End Using
        Assert.Equal(layers, basin.Map.LayerCount)
    End Sub

    <Fact>
    Public Sub ImportBatchPointsWithoutSelectionSaysSo()
        Dim basin As New Basin()
        basin.Save()
        Assert.Equal("Select at least one point feature and try again!", basin.Run("Import Batch Points").Last())
    End Sub

    <Fact>
    Public Sub ImportBatchPointsWithoutSelectionKeepsTheUsersEdits()
        Dim basin As New Basin()
        basin.Save()
        Dim editor = TestHost.App.Editor
        editor.StartEditing(CType(basin.Subbasins.FeatureClass, IDataset).Workspace)
        Try
            TestHost.AddFeature(basin.Subbasins, TestHost.Shape(True, 0, 0, 0, 10, 10, 10, 10, 0, 0, 0), "STATUS", 7)
            Assert.Equal("Select at least one point feature and try again!", basin.Run("Import Batch Points").Last())
            Assert.Equal(ESRI.ArcGIS.Editor.esriEditState.esriStateEditing, editor.EditState)
        Finally
            editor.StopEditing(True)
        End Try
        Assert.Contains(CObj(7), Values(basin.Subbasins, "STATUS"))
    End Sub

    <Fact>
    Public Sub DelineateBatchPointsCancelledLeavesThePoints()
        Dim basin As New Basin()
        Dim points = TestHost.AddLayer(basin.Map, "BatchPoint", esriGeometryType.esriGeometryPoint, "SNAPON", "BATCHDONE")
        AddText(points, "NAME", "DESCRIPT")
        TestHost.AddFeature(points, At(26, 55), "SNAPON", 1, "BATCHDONE", 0)
        Using watcher As New DialogWatcher()
            Assert.Equal({"Delineate Batch Points"}, TestHost.Click(watcher, "Basin Processing", "Delineate Batch Points"))
        End Using
        Assert.Equal({0}, Values(points, "BATCHDONE").Select(Function(v) CInt(v)))
        Assert.Equal(2, Values(basin.Subbasins, "HYDROID").Count)
    End Sub

    <Fact>
    Public Sub RemoveProjectCancelledRemovesNothing()
        Dim main = TestHost.NewMap()
        Dim areas = TestHost.AddLayer(main, "ProjectArea", esriGeometryType.esriGeometryPolygon, "HYDROID", "ISREMOVED")
        AddText(areas, "NAME")
        TestHost.AddLayer(main, "ProjectPoint", esriGeometryType.esriGeometryPoint, "PROJECTID")
        TestHost.AddFeature(areas, TestHost.Shape(True, 0, 0, 0, 40, 50, 40, 50, 0, 0, 0), "HYDROID", 7, "NAME", "Creek", "ISREMOVED", 0)
        ESRI.PRIREFEN.HECGeoHMS9.HMSConfig.MainProjectViewName = ApConfig.apProgMgr.GetElementName(main)
        Using watcher As New DialogWatcher() With {.Answer = CancelAt("SelectProject")}
            Assert.Equal({"Remove Project", "Browse for projects to remove"}, TestHost.Click(watcher, "HMS Project Setup", "Remove Project"))
        End Using
        Assert.Equal({"Creek"}, Values(areas, "NAME"))
    End Sub

End Class
