Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' The basin and river editing jobs on a 6 x 6 grid of 10 m cells: flow runs east in the two western
''' columns and south down the middle one; in the three eastern columns it runs south down to the
''' fourth row, then west along it and the rows below. Reach 201 comes down the middle to the
''' confluence at (25, 25), reach 202 comes along the fourth row to it, and reach 203 leaves it south.
''' </summary>
Public Class BasinEditTests

    Friend Class Scene
        Public ReadOnly Map As Map = TestHost.NewMap()
        Public ReadOnly Subbasins As FeatureLayer = TestHost.AddLayer(Map, "Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID", "DRAINID", "NEXTDOWNID")
        Public ReadOnly Rivers As FeatureLayer = TestHost.AddLayer(Map, "River", esriGeometryType.esriGeometryPolyline, "HYDROID", "DRAINID", "NEXTDOWNID", "FROM_NODE", "TO_NODE")
        Public ReadOnly Points As FeatureLayer = TestHost.AddLayer(Map, "ProjectPoint", esriGeometryType.esriGeometryPoint, "TYPE", "ISDONE", "ISINTERACTIVE")

        ''' <summary>One subbasin over the whole grid, or three: one for each reach.</summary>
        Public Sub New(ByVal bSplit As Boolean)
            Dim directions(5, 5) As Double
            For r As Integer = 0 To 5
                For c As Integer = 0 To 5
                    directions(r, c) = If(c < 2, 1, If(c = 2 OrElse r < 3, 4, 16))
                Next
            Next
            TestHost.AddGrid(Map, "FlowDirGrid", 10, directions)
            TestHost.AddGrid(Map, "StreamLink", 10, directions)
            Points.FeatureClass.AddField(New Field() With {.Name = "NAME", .Type = esriFieldType.esriFieldTypeString})
            Points.FeatureClass.AddField(New Field() With {.Name = "DESCRIPTION", .Type = esriFieldType.esriFieldTypeString})
            If bSplit Then
                TestHost.AddFeature(Subbasins, TestHost.Shape(True, 0, 0, 0, 60, 60, 60, 60, 0, 0, 0), "HYDROID", 103, "NEXTDOWNID", -1)
            Else
                TestHost.AddFeature(Subbasins, TestHost.Shape(True, 0, 30, 0, 60, 30, 60, 30, 30, 0, 30), "HYDROID", 101, "NEXTDOWNID", 103)
                TestHost.AddFeature(Subbasins, TestHost.Shape(True, 30, 20, 30, 60, 60, 60, 60, 20, 30, 20), "HYDROID", 102, "NEXTDOWNID", 103)
                TestHost.AddFeature(Subbasins, TestHost.Shape(True, 0, 0, 0, 30, 30, 30, 30, 20, 60, 20, 60, 0, 0, 0), "HYDROID", 103, "NEXTDOWNID", -1)
            End If
            TestHost.AddFeature(Rivers, TestHost.Shape(False, 25, 60, 25, 25), "HYDROID", 201, "DRAINID", If(bSplit, 103, 101), "NEXTDOWNID", 203, "FROM_NODE", 1, "TO_NODE", 3)
            TestHost.AddFeature(Rivers, TestHost.Shape(False, 60, 25, 25, 25), "HYDROID", 202, "DRAINID", If(bSplit, 103, 102), "NEXTDOWNID", 203, "FROM_NODE", 2, "TO_NODE", 3)
            TestHost.AddFeature(Rivers, TestHost.Shape(False, 25, 25, 25, 0), "HYDROID", 203, "DRAINID", 103, "NEXTDOWNID", -1, "FROM_NODE", 3, "TO_NODE", 4)
        End Sub

        ''' <summary>Selects the subbasins with these HydroIDs.</summary>
        Public Sub SelectBasins(ByVal ParamArray ids As Integer())
            For Each f In Features(Subbasins).Where(Function(b) ids.Contains(CInt(b.Value(b.Fields.FindField("HYDROID")))))
                Subbasins.Add(f)
            Next
        End Sub

        ''' <summary>Clicks a menu item, pressing OK in the layer dialog.</summary>
        Public Function Run(ByVal menu As String, ByVal caption As String) As List(Of String)
            Using watcher As New DialogWatcher() With {.Answer = Sub(dialog) dialog.DialogResult = DialogResult.OK}
                Return TestHost.Click(watcher, menu, caption)
            End Using
        End Function
    End Class

    Friend Shared Function Features(ByVal layer As FeatureLayer) As List(Of IFeature)
        Dim list As New List(Of IFeature)
        Dim cursor = layer.FeatureClass.Search(Nothing, False)
        Dim f = cursor.NextFeature()
        Do While f IsNot Nothing
            list.Add(f)
            f = cursor.NextFeature()
        Loop
        Return list
    End Function

    ''' <summary>Each feature as "HYDROID field=value ..." for the fields asked, then its area or length, in text order.</summary>
    Friend Shared Function Describe(ByVal layer As FeatureLayer, ByVal ParamArray fields As String()) As String()
        Return Features(layer).Select(Function(f) String.Join(" ", {"" & f.Value(f.Fields.FindField("HYDROID"))}.Concat(
            fields.Select(Function(n) n & "=" & f.Value(f.Fields.FindField(n)))).Concat(
            If(TypeOf f.Shape Is IArea, {"area=" & CType(f.Shape, IArea).Area}, If(TypeOf f.Shape Is ICurve, {"length=" & CType(f.Shape, ICurve).Length}, {"shape=" & If(f.Shape Is Nothing, "none", f.Shape.GeometryType.ToString())}))))).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub BasinMergeKeepsTheOutletsID()
        Dim scene As New Scene(False)
        scene.SelectBasins(101, 103)
        Assert.Equal({"Basin Merge"}, scene.Run("Basin Processing", "Basin Merge"))
        Assert.Equal({"102 NEXTDOWNID=103 area=1200", "103 NEXTDOWNID=-1 area=2400"}, Describe(scene.Subbasins, "NEXTDOWNID"))
        Assert.Equal({"201 DRAINID=103 length=35", "202 DRAINID=102 length=35", "203 DRAINID=103 length=25"}, Describe(scene.Rivers, "DRAINID"))
    End Sub

    <Fact>
    Public Sub SplitBasinAtConfluences()
        Dim scene As New Scene(True)
        scene.SelectBasins(103)
        Assert.Equal({"Split Basin at Confluences", "2 subbasin(s) added at confluences."}, scene.Run("Basin Processing", "Split Basin at Confluences"))
        ' The new subbasins take the next IDs of the ID manager and drain into the one left at the outlet.
        Assert.Equal({"1 NEXTDOWNID=103 area=1200", "103 NEXTDOWNID=-1 area=1500", "2 NEXTDOWNID=103 area=900"}, Describe(scene.Subbasins, "NEXTDOWNID"))
        Assert.Equal({"201 DRAINID=2 length=35", "202 DRAINID=1 length=35", "203 DRAINID=103 length=25"}, Describe(scene.Rivers, "DRAINID"))
    End Sub

    ''' <summary>Clicks the tool on the tool strip of a new host window, then the map at a point, answering the dialogs.</summary>
    Friend Shared Function ClickTool(ByVal scene As Scene, ByVal caption As String, ByVal x As Double, ByVal y As Double) As List(Of String)
        scene.Map.Extent = CType(TestHost.Shape(True, 0, 0, 0, 60, 60, 60, 60, 0, 0, 0), IGeometry).Envelope
        Dim px, py As Integer
        Dim p As New ESRI.ArcGIS.Geometry.Point()
        p.PutCoords(x, y)
        scene.Map.ScreenDisplay.DisplayTransformation.FromMapPoint(p, px, py)
        Using watcher As New DialogWatcher() With {.Answer = Sub(dialog) If dialog.Text = "Project Points" Then CType(dialog.Controls.Find("btnOK", True)(0), Button).PerformClick() Else dialog.DialogResult = DialogResult.OK},
              host As New DesktopHost.MainForm(TestHost.App)
            host.ToolBar.Items.OfType(Of ToolStripButton)().First(Function(i) i.Text = caption).PerformClick()
            GetType(Control).GetMethod("OnMouseUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(host.MapPanel, {New MouseEventArgs(MouseButtons.Left, 1, px, py, 0)})
            Return watcher.Seen
        End Using
    End Function

    <Fact>
    Public Sub RiverSplitToolSplitsTheReachAtTheClick()
        Dim scene As New Scene(False)
        Assert.Equal({"River Split", "Project Points"}, ClickTool(scene, "River Split", 26, 14))
        ' The click snaps to the cell center (25, 15): the cells above it become a new subbasin (2), the rest of 103 gets the next ID (1).
        Assert.Equal({"1 DRAINID=1 area=600", "101 DRAINID= area=900", "102 DRAINID= area=1200", "2 DRAINID=2 area=900"}, Describe(scene.Subbasins, "DRAINID"))
        Assert.Equal({"201 NEXTDOWNID=3 DRAINID=101 length=35", "202 NEXTDOWNID=3 DRAINID=102 length=35", "203 NEXTDOWNID=-1 DRAINID=1 length=15", "3 NEXTDOWNID=203 DRAINID=2 length=10"}, Describe(scene.Rivers, "NEXTDOWNID", "DRAINID"))
        Dim junction = CType(Features(scene.Points).Single().Shape, IPoint)
        Assert.Equal({25.0, 15.0}, {junction.X, junction.Y})
    End Sub

    <Fact>
    Public Sub RiverMergeJoinsTheSelectedReaches()
        Dim scene As New Scene(False)
        Dim p As New ESRI.ArcGIS.Geometry.Point()
        p.PutCoords(25, 25)
        TestHost.AddFeature(scene.Points, p, "NAME", "Junction")
        p = New ESRI.ArcGIS.Geometry.Point()
        p.PutCoords(25, 0)
        TestHost.AddFeature(scene.Points, p, "NAME", "Outlet")
        For Each f In Features(scene.Rivers).Where(Function(r) CInt(r.Value(r.Fields.FindField("HYDROID"))) <> 202)
            scene.Rivers.Add(f)
        Next
        Assert.Equal({"River Merge"}, scene.Run("Basin Processing", "River Merge"))
        ' One reach from the upper end to the outlet keeps the lower reach's HydroID; the point between them goes.
        Assert.Equal({"202 NEXTDOWNID=203 FROM_NODE=2 TO_NODE=3 length=35", "203 NEXTDOWNID=-1 FROM_NODE=1 TO_NODE=4 length=60"}, Describe(scene.Rivers, "NEXTDOWNID", "FROM_NODE", "TO_NODE"))
        Assert.Equal("Outlet", Features(scene.Points).Single().Value(scene.Points.FeatureClass.FindField("NAME")))
    End Sub

    <Fact>
    Public Sub ErrorPaths()
        Dim scene As New Scene(False)
        Dim log As New List(Of String)
        log.AddRange(scene.Run("Basin Processing", "Basin Merge"))
        log.AddRange(scene.Run("Basin Processing", "Split Basin at Confluences"))
        log.AddRange(scene.Run("Basin Processing", "River Merge"))
        scene.SelectBasins(101)
        log.AddRange(scene.Run("Basin Processing", "Split Basin at Confluences"))
        TestHost.AddFeature(scene.Subbasins, TestHost.Shape(True, 100, 0, 100, 10, 110, 10, 110, 0, 100, 0), "HYDROID", 104, "NEXTDOWNID", -1)
        scene.SelectBasins(101, 104)
        log.AddRange(scene.Run("Basin Processing", "Basin Merge"))
        log.AddRange(ClickTool(scene, "River Split", 5, 45))
        Assert.Equal({"Basin Merge", "Select at least two adjacent subbasins to merge.", "Split Basin at Confluences", "Select the subbasins to split at their confluences.",
                      "River Merge", "Select at least two connected river segments to merge.", "Split Basin at Confluences", "No confluence found in the selected subbasins.",
                      "Basin Merge", "The selected subbasins are not adjacent.", "River Split", "Point: x=5,y=45 is not near a river line." & vbCrLf & "Zoom in further or move the point onto a river."}, log)
        Assert.Equal(4, Features(scene.Subbasins).Count)
    End Sub

End Class
