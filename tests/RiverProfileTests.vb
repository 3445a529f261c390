Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' The River Profile tool on one subbasin of 6 x 6 cells of 10 m whose flow runs to the middle
''' column and down it; one reach runs down that column through the cell centers.
''' </summary>
Public Class RiverProfileTests

    Private Class Scene
        Public ReadOnly Map As Map = TestHost.NewMap()
        Public ReadOnly Subbasins As FeatureLayer = TestHost.AddLayer(Map, "Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID", "DRAINID")
        Public ReadOnly Rivers As FeatureLayer = TestHost.AddLayer(Map, "River", esriGeometryType.esriGeometryPolyline, "HYDROID", "DRAINID", "FROM_NODE", "TO_NODE", "NEXTDOWNID")
        Public ReadOnly Points As FeatureLayer = TestHost.AddLayer(Map, "ProjectPoint", esriGeometryType.esriGeometryPoint, "TYPE", "ISDONE", "ISINTERACTIVE")

        Public Sub New()
            Dim directions(5, 5) As Double, elevations(5, 5) As Double, links(5, 5) As Double
            For r As Integer = 0 To 5
                For c As Integer = 0 To 5
                    directions(r, c) = If(c < 2, 1, If(c = 2, 4, 16))
                    elevations(r, c) = 20 * (6 - r) + 10 * Math.Abs(c - 2)
                    links(r, c) = If(c = 2, 1, Double.NaN)
                Next
            Next
            TestHost.AddGrid(Map, "HydroDEM", 10, elevations)
            TestHost.AddGrid(Map, "FlowDirGrid", 10, directions)
            TestHost.AddGrid(Map, "StreamLink", 10, links)
            Points.FeatureClass.AddField(New Field() With {.Name = "NAME", .Type = esriFieldType.esriFieldTypeString, .Length = 20})
            TestHost.AddFeature(Subbasins, TestHost.Shape(True, 0, 0, 0, 60, 60, 60, 60, 0, 0, 0), "HYDROID", 1, "DRAINID", 1)
            TestHost.AddFeature(Rivers, TestHost.Shape(False, 25, 55, 25, 45, 25, 35, 25, 25, 25, 15, 25, 5), "HYDROID", 11, "DRAINID", 1, "FROM_NODE", 1, "TO_NODE", 2, "NEXTDOWNID", -1)
        End Sub
    End Class

    ''' <summary>
    ''' Saves the document, picks the tool on the tool strip, assigns the layers in its layer dialog
    ''' (the river as Line2Profile) and clicks the map at a point, as the host hands on a click.
    ''' </summary>
    Private Shared Function ClickMap(ByVal map As Map, ByVal x As Double, ByVal y As Double, ByVal ParamArray choices As String()) As List(Of String)
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), map.Name)
        IO.Directory.CreateDirectory(folder)
        TestHost.App.HostDocument.Save(IO.Path.Combine(folder, "Profile.mxd"))
        Dim extent As New Envelope()
        extent.PutCoords(0, 0, 60, 60)
        map.Extent = extent
        Using watcher As New DialogWatcher() With {.Answer = AddLatLongTests.Fill({"Line2Profile", "River"}.Concat(choices).ToArray())}, host As New DesktopHost.MainForm(TestHost.App)
            Dim button = host.ToolBar.Items.OfType(Of ToolStripButton)().First(Function(b) b.Text = "River Profile")
            button.PerformClick()
            Dim px, py As Integer
            map.ScreenDisplay.DisplayTransformation.FromMapPoint(New Point(x, y), px, py)
            CType(button.Tag, ESRI.ArcGIS.SystemUI.ITool).OnMouseUp(1, 0, px, py)
            Return watcher.Seen
        End Using
    End Function

    ''' <summary>The chart of the profile window.</summary>
    Private Shared Function Chart() As Steema.TeeChart.TChart
        Dim window = TestHost.App.GetDockableWindow(New UID() With {.Value = "{3AEF329C-46F1-4252-B480-98D68B151126}"})
        Return CType(window.UserData, Form).Controls.Find("TChart1", True)(0)
    End Function

    <Fact>
    Public Sub ProfileChartsTheDEMAlongTheClickedRiver()
        Dim scene As New Scene()
        ClickMap(scene.Map, 25.5, 30)
        Dim line = Chart().Series(1)
        Assert.Equal({0.0, 10.0, 20.0, 30.0, 40.0, 50.0}, line.XValues)
        Assert.Equal({120.0, 100.0, 80.0, 60.0, 40.0, 20.0}, line.YValues)
    End Sub

    ''' <summary>A right click on the fourth point of the chart splits the reach and its subbasin at (25, 25).</summary>
    <Fact>
    Public Sub SplitFromTheChartSplitsTheRiverAndItsSubbasin()
        Dim scene As New Scene()
        ClickMap(scene.Map, 25, 30)
        Dim points = Chart().Series(0)
        Using watcher As New DialogWatcher() With {.Answer = AddLatLongTests.Fill("txtPointName", "Split1")}
            ' The chart's own mouse-up, as a click on it raises it.
            GetType(Control).GetMethod("OnMouseUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Chart(), {New MouseEventArgs(MouseButtons.Right, 1, points.CalcXPos(3), points.CalcYPos(3), 0)})
            Assert.Equal({"Split the river at the specified point ? ", "Project Points"}, watcher.Seen)
        End Using
        Assert.Equal("x=25.0000, y=25.0000 Distance=30.00 Elevation=60.00 Slope=2.000, Slope(p)=2.000 ( n=6, r=0.000)", TestHost.App.StatusBar.Message(0))
        ' The upper part drains the new upper subbasin (HydroID 2) into the lower part, which keeps the reach's HydroID.
        Assert.Equal({2, 1, 3}, {"DRAINID", "FROM_NODE", "TO_NODE"}.Select(Function(f) CInt(BasinCharacteristicsTests.Value(scene.Rivers, "NEXTDOWNID", 11, f))))
        Assert.Equal({1, 3, 20}, {"DRAINID", "FROM_NODE", "Shape_Length"}.Select(Function(f) CInt(BasinCharacteristicsTests.Value(scene.Rivers, "HYDROID", 11, f))))
        Assert.Equal({2400.0, 1200.0}, {2, 1}.Select(Function(id) CDbl(BasinCharacteristicsTests.Value(scene.Subbasins, "DRAINID", id, "Shape_Area"))))
        Assert.Equal("Split1", BasinCharacteristicsTests.Value(scene.Points, "TYPE", 2, "NAME"))
    End Sub

    <Fact>
    Public Sub ClickOffTheRiverLeavesTheProfileAsItWas()
        Dim scene As New Scene()
        Dim before = Chart().Series(1).YValues.ToArray()
        Assert.Equal({"River Profile"}, ClickMap(scene.Map, 55, 30))
        Assert.Equal(before, Chart().Series(1).YValues)
        Assert.Equal(0, CType(scene.Rivers, IFeatureSelection).SelectionSet.Count)
    End Sub

    ''' <summary>The rivers of the basin scene have no FROM_NODE and TO_NODE, which the tool requires.</summary>
    <Fact>
    Public Sub RiverWithoutNodeFieldsIsNotProfiled()
        Dim scene As New BasinCharacteristicsTests.Scene()
        Assert.Equal({"River Profile", "River Profile", "Layers (River, DEM) needed for river profiling are not properly setup."}, ClickMap(scene.Map, 25, 45, "HydroDEM", "RawDEM"))
    End Sub

End Class
