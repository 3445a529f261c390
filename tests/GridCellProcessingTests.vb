Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Grid Cell Processing on two subbasins of 6 by 3 km (UTM 15, near 0°N 97.5°W) over a 6 by 6 grid
''' of 1 km cells that flows to the middle column and down it: the upper subbasin's outlet is 3 km
''' downstream of the lower's. In the equal-area grid systems the subbasins cover 35.809 km².
''' </summary>
Public Class GridCellProcessingTests
    Implements IDisposable

    ''' <summary>The command needs a saved document; after each test the document is saved where it was before.</summary>
    Private ReadOnly m_documentPath As String = TestHost.App.HostDocument.FilePath

    Public Sub Dispose() Implements IDisposable.Dispose
        TestHost.App.HostDocument.FilePath = m_documentPath
    End Sub

    Friend Class Scene
        Public ReadOnly Map As Map = TestHost.NewMap()
        Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Map.Name)

        Public Sub New()
            IO.Directory.CreateDirectory(Folder)
            TestHost.App.HostDocument.Save(IO.Path.Combine(Folder, "Basin.mxd"))
            Dim directions(5, 5) As Double, lengths(5, 5) As Double
            For r As Integer = 0 To 5
                For c As Integer = 0 To 5
                    directions(r, c) = If(c < 2, 1, If(c = 2, 4, 16))
                    lengths(r, c) = 1000 * (5 - r + Math.Abs(c - 2))
                Next
            Next
            TestHost.AddGrid(Map, "FlowDirGrid", 1000, directions)
            TestHost.AddGrid(Map, "FlowLength", 1000, lengths)
            Dim subbasins = TestHost.AddLayer(Map, "Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID")
            subbasins.FeatureClass.AddField(New Field() With {.Name = "NAME", .Type = esriFieldType.esriFieldTypeString})
            TestHost.AddFeature(subbasins, TestHost.Shape(True, 0, 3000, 0, 6000, 6000, 6000, 6000, 3000, 0, 3000), "HYDROID", 1, "NAME", "W10")
            TestHost.AddFeature(subbasins, TestHost.Shape(True, 0, 0, 0, 3000, 6000, 3000, 6000, 0, 0, 0), "HYDROID", 2, "NAME", "W20")
        End Sub

        ''' <summary>The pieces of one grid cell, their MOD_AREA and FLOWLENGTH, and the total MOD_AREA of all pieces.</summary>
        Public Function Cell(ByVal layerName As String, ByVal x As Integer, ByVal y As Integer, ByRef totalArea As Double) As List(Of Double())
            Dim pieces = CType(Enumerable.Range(0, Map.LayerCount).Select(Function(i) Map.Layer(i)).First(Function(l) l.Name = layerName), IFeatureLayer).FeatureClass
            Dim result As New List(Of Double())
            totalArea = 0
            Dim cursor = pieces.Search(Nothing, False)
            Dim piece = cursor.NextFeature()
            While piece IsNot Nothing
                totalArea += CDbl(piece.Value(pieces.FindField("MOD_AREA")))
                If CInt(piece.Value(pieces.FindField("CELL_X"))) = x AndAlso CInt(piece.Value(pieces.FindField("CELL_Y"))) = y Then
                    result.Add({Math.Round(CDbl(piece.Value(pieces.FindField("MOD_AREA"))), 3), CDbl(piece.Value(pieces.FindField("FLOWLENGTH")))})
                End If
                piece = cursor.NextFeature()
            End While
            Return result.OrderBy(Function(p) p(1)).ToList()
        End Function
    End Class

    ''' <summary>
    ''' HRAP cell (727, -873) holds a piece of each subbasin: in each the mean flow length to its own
    ''' outlet over the grid cells whose centers it holds.
    ''' </summary>
    <Fact>
    Public Sub TheCommandCutsTheSubbasinsIntoHRAPCellsWithAreaAndFlowLength()
        Dim scene As New Scene()
        Dim seen As List(Of String)
        Using watcher As New DialogWatcher() With {.Answer = Sub(dialog)
                                                                 If dialog.Text = "Grid Cell Method" Then CType(dialog.Controls.Find("optHRAP", True)(0), RadioButton).Checked = True
                                                                 CType(dialog.AcceptButton, Button).PerformClick()
                                                             End Sub}
            seen = TestHost.Click(watcher, "Hydrologic Parameters", "Grid Cell Processing")
        End Using
        Assert.Equal({"Grid Cell Method", "Grid Cell Computation", "Grid Cell View", "Grid cell computation is successfully completed!"}, seen)
        Dim total As Double
        Dim pieces = scene.Cell("GridCellIntersect999", 727, -873, total)
        Assert.Equal(35.809, total, 3)
        Assert.Equal({({3.994, 2.0}), ({1.609, 3.5})}, pieces)
    End Sub

    ''' <summary>SHG cell (-96, -1178) of 2 km holds a piece of each subbasin.</summary>
    <Fact>
    Public Sub TheToolCutsTheSubbasinsIntoSHGCellsWithAreaAndFlowLength()
        Dim scene As New Scene()
        Dim fill = AddLatLongTests.Fill("in_subbasin_features", "Subbasin", "in_fdr_rasters", "FlowDirGrid", "in_fl_rasters", "FlowLength", "in_gci_features", scene.Folder & "\Layers.gdb\GridCellIntersect",
                                        "grid_cell_method", "SHG", "shg_gridcell_size", "2000", "spatial_reference", "102039")
        Using watcher As New DialogWatcher() With {.Answer = Sub(dialog) If dialog.Text = "Grid Cell View" Then CType(dialog.AcceptButton, Button).PerformClick() Else fill(dialog)}
            Assert.Contains("Grid cell computation is successfully completed!", TestHost.Click(watcher, "Toolbox", "Hydrologic Parameters", "Grid Cell Processing"))
        End Using
        Dim total As Double
        Dim pieces = scene.Cell("GridCellIntersect", -96, -1178, total)
        Assert.Equal(35.809, total, 3)
        Assert.Equal({({2.039, 1.5}), ({1.961, 3.5})}, pieces)
    End Sub

    ''' <summary>Cancel in the method form: no grid cells, no message.</summary>
    <Fact>
    Public Sub CancellingTheMethodFormMakesNoGridCells()
        Dim scene As New Scene()
        Using watcher As New DialogWatcher()
            Assert.Equal({"Grid Cell Method"}, TestHost.Click(watcher, "Hydrologic Parameters", "Grid Cell Processing"))
        End Using
        Dim maps = TestHost.App.HostDocument.Maps
        Assert.DoesNotContain("GridCell_" & scene.Map.Name, Enumerable.Range(0, maps.Count).Select(Function(i) maps.Item(i).Name))
        Assert.Equal(3, scene.Map.LayerCount)
    End Sub

    ''' <summary>A subbasin without a NAME, the question answered No: no grid cells, no new map.</summary>
    <Fact>
    Public Sub ASubbasinWithoutNameAnsweredNoMakesNoGridCells()
        Dim scene As New Scene()
        Dim subbasins = CType(Enumerable.Range(0, scene.Map.LayerCount).Select(Function(i) scene.Map.Layer(i)).First(Function(l) l.Name = "Subbasin"), IFeatureLayer).FeatureClass
        Dim first = subbasins.GetFeature(1)
        first.Value(subbasins.FindField("NAME")) = DBNull.Value
        first.Store()
        Dim seen As List(Of String)
        Using watcher As New DialogWatcher() With {.Answer = Sub(dialog) CType(dialog.AcceptButton, Button).PerformClick()}
            seen = TestHost.Click(watcher, "Hydrologic Parameters", "Grid Cell Processing")
        End Using
        Assert.Contains(seen, Function(m) m.StartsWith("Null value found for NAME field."))
        Dim maps = TestHost.App.HostDocument.Maps
        Assert.DoesNotContain("GridCell_" & scene.Map.Name, Enumerable.Range(0, maps.Count).Select(Function(i) maps.Item(i).Name))
    End Sub

End Class
