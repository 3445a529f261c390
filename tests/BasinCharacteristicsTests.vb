Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' The raster tools on one small scene: a 6 x 6 grid of 10 m cells whose flow runs east in the two
''' western columns, west in the three eastern ones and south down the middle column; an upper and a
''' lower subbasin of three rows each, with a reach down the middle of each.
''' </summary>
Public Class BasinCharacteristicsTests

    Friend Class Scene
        Public ReadOnly Map As Map = TestHost.NewMap()
        Public ReadOnly Subbasins As FeatureLayer = TestHost.AddLayer(Map, "Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID")
        Public ReadOnly Rivers As FeatureLayer = TestHost.AddLayer(Map, "River", esriGeometryType.esriGeometryPolyline, "HYDROID", "DRAINID", "NEXTDOWNID")
        ''' <summary>A geodatabase for the tools' new feature classes.</summary>
        Public ReadOnly Gdb As String = IO.Path.Combine(IO.Path.GetTempPath(), Map.Name, "Layers.gdb")

        Public Sub New(Optional ByVal lowerOutletOnNoData As Boolean = False)
            Dim directions(5, 5) As Double, elevations(5, 5) As Double, accumulations(5, 5) As Double
            For r As Integer = 0 To 5
                For c As Integer = 0 To 5
                    directions(r, c) = If(c < 2, 1, If(c = 2, 4, 16))
                    elevations(r, c) = 20 * (6 - r) + 10 * Math.Abs(c - 2)
                    ' Cells upstream: along a row from the side, down the middle column six a row.
                    accumulations(r, c) = If(c < 2, c, If(c = 2, 6 * r + 5, 5 - c))
                Next
            Next
            If lowerOutletOnNoData Then elevations(5, 2) = Double.NaN
            TestHost.AddGrid(Map, "RawDEM", 10, elevations)
            TestHost.AddGrid(Map, "FlowDirGrid", 10, directions)
            TestHost.AddGrid(Map, "FlowAccGrid", 10, accumulations)
            TestHost.AddFeature(Subbasins, TestHost.Shape(True, 0, 30, 0, 60, 60, 60, 60, 30, 0, 30), "HYDROID", 1)
            TestHost.AddFeature(Subbasins, TestHost.Shape(True, 0, 0, 0, 30, 60, 30, 60, 0, 0, 0), "HYDROID", 2)
            TestHost.AddFeature(Rivers, TestHost.Shape(False, 25, 60, 25, 30), "HYDROID", 11, "DRAINID", 1, "NEXTDOWNID", 12)
            TestHost.AddFeature(Rivers, TestHost.Shape(False, 25, 30, 25, 0), "HYDROID", 12, "DRAINID", 2, "NEXTDOWNID", -1)
        End Sub

        ''' <summary>Clicks a menu item and fills the tool dialog it opens.</summary>
        Public Function Run(ByVal menu As String, ByVal caption As String, ByVal ParamArray nameValues As String()) As List(Of String)
            Using watcher As New DialogWatcher() With {.Answer = AddLatLongTests.Fill(nameValues)}
                Return TestHost.Click(watcher, menu, caption)
            End Using
        End Function

        Public Function Layer(ByVal name As String) As FeatureLayer
            Return Enumerable.Range(0, Map.LayerCount).Select(Function(i) Map.Layer(i)).OfType(Of FeatureLayer)().First(Function(l) l.Name = name)
        End Function

        Public Sub RunLongestFlowpath()
            Run("Basin Characteristics", "Longest Flowpath", "in_dem_raster", "RawDEM", "in_flowdir_raster", "FlowDirGrid", "in_subbasin_features", "Subbasin", "out_longestflowpath_features", Gdb & "\LongestFlowPath")
        End Sub

        Public Sub RunCentroid(ByVal method As String)
            Run("Basin Characteristics", "Basin Centroid", "centroid_method", method, "in_subbasin_features", "Subbasin", "out_centroid_features", Gdb & "\Centroid",
                "in_flow_accumulation_raster", "FlowAccGrid", "in_river_features", "River", "in_longestflowpath_features", "LongestFlowPath")
        End Sub
    End Class

    ''' <summary>A field of the feature whose key field has a value.</summary>
    Friend Shared Function Value(ByVal layer As FeatureLayer, ByVal keyField As String, ByVal key As Object, ByVal field As String) As Object
        Dim filter As New ESRI.ArcGIS.Geodatabase.QueryFilter() With {.WhereClause = keyField & " = " & key.ToString()}
        Return layer.FeatureClass.Search(filter, False).NextFeature().Value(layer.FeatureClass.FindField(field))
    End Function

    <Fact>
    Public Sub LongestFlowpathFollowsTheFlowDirectionsToEachOutlet()
        Dim scene As New Scene()
        scene.RunLongestFlowpath()
        Dim paths = scene.Layer("LongestFlowPath")
        ' The upper path runs three cells west and two south to the upper outlet, then on for three cells below it.
        Assert.Equal({50.0, 30.0, 1.4, 80.0, 140.0, 1.6}, {"LONGESTFL", "LENGTHDOWN", "SLP", "ELEV10", "ELEV85", "SLP1085"}.Select(Function(f) CDbl(Value(paths, "DRAINID", 1, f))))
        Assert.Equal({50.0, 0.0, 90.0, 20.0}, {"LONGESTFL", "LENGTHDOWN", "ELEVUP", "ELEVDS"}.Select(Function(f) CDbl(Value(paths, "DRAINID", 2, f))))
    End Sub

    ''' <summary>A path end on NoData gets 0, not the value of the path before it.</summary>
    <Fact>
    Public Sub LongestFlowpathEndOnNoDataKeepsNoValueOfAnotherPath()
        Dim scene As New Scene(lowerOutletOnNoData:=True)
        scene.RunLongestFlowpath()
        Assert.Equal({90.0, 0.0}, {"ELEVUP", "ELEVDS"}.Select(Function(f) CDbl(Value(scene.Layer("LongestFlowPath"), "DRAINID", 2, f))))
    End Sub

    <Fact>
    Public Sub BasinSlopeIsTheMeanSlopeOfEachSubbasin()
        Dim scene As New Scene()
        Dim slopes(5, 5) As Double
        For r As Integer = 0 To 5
            For c As Integer = 0 To 5
                slopes(r, c) = If(r < 3, 4 + c, 20)
            Next
        Next
        TestHost.AddGrid(scene.Map, "Slope", 10, slopes)
        scene.Run("Basin Characteristics", "Basin Slope", "in_slope_raster", "Slope", "in_subbasin_features", "Subbasin")
        Assert.Equal(6.5, CDbl(Value(scene.Subbasins, "HYDROID", 1, "BASINSLOPE")), 6)
        Assert.Equal(20.0, CDbl(Value(scene.Subbasins, "HYDROID", 2, "BASINSLOPE")), 6)
    End Sub

    <Theory>
    <InlineData("Center of gravity", 30, 45, 30, 15)>
    <InlineData("Longest flow path", 30, 55, 30, 25)>
    <InlineData("Fifty percent area", 25, 45, 25, 5)>
    Public Sub BasinCentroidPlacesOnePointPerSubbasin(ByVal method As String, ByVal upperX As Double, ByVal upperY As Double, ByVal lowerX As Double, ByVal lowerY As Double)
        Dim scene As New Scene()
        scene.RunLongestFlowpath()
        scene.RunCentroid(method)
        Dim centroids = scene.Layer("Centroid")
        Dim upper = CType(centroids.FeatureClass.Search(New ESRI.ArcGIS.Geodatabase.QueryFilter() With {.WhereClause = "DRAINID = 1"}, False).NextFeature().Shape, IPoint)
        Dim lower = CType(centroids.FeatureClass.Search(New ESRI.ArcGIS.Geodatabase.QueryFilter() With {.WhereClause = "DRAINID = 2"}, False).NextFeature().Shape, IPoint)
        Assert.Equal({upperX, upperY, lowerX, lowerY}, {upper.X, upper.Y, lower.X, lower.Y})
    End Sub

    ''' <summary>A centroid off the DEM gets 0.</summary>
    <Fact>
    Public Sub CentroidElevationReadsTheDEM()
        Dim scene As New Scene()
        scene.RunLongestFlowpath()
        scene.RunCentroid("Center of gravity")
        Dim centroids = scene.Layer("Centroid")
        Dim outside As New Point()
        outside.PutCoords(75, 35)
        TestHost.AddFeature(centroids, outside, "DRAINID", 3)
        scene.Run("Basin Characteristics", "Centroid Elevation", "in_rawdem_raster", "RawDEM", "in_centroid_features", "Centroid")
        Assert.Equal({110.0, 50.0, 0.0}, {1, 2, 3}.Select(Function(id) CDbl(Value(centroids, "DRAINID", id, "ELEVATION"))))
    End Sub

    <Fact>
    Public Sub CentroidalLongestFlowpathRunsFromTheCentroidsPlaceOnThePath()
        Dim scene As New Scene()
        scene.RunLongestFlowpath()
        scene.RunCentroid("Center of gravity")
        scene.Run("Basin Characteristics", "Centroidal Longest Flowpath", "in_subbasin_features", "Subbasin", "in_centroid_features", "Centroid",
                  "in_longestflowpath_features", "LongestFlowPath", "out_centroidallongestflowpath_raster", scene.Gdb & "\CentroidalLongestFlowPath")
        Dim paths = scene.Layer("CentroidalLongestFlowPath")
        ' The centroid (30, 45) falls on the path at (25, 45), one cell above the outlet.
        Assert.Equal({10.0, 10.0}, {1, 2}.Select(Function(id) CDbl(Value(paths, "DRAINID", id, "CENTROIDALFL"))))
        Assert.IsType(Of Double)(Value(paths, "DRAINID", 1, "CENTROIDALFL"))
    End Sub

End Class
