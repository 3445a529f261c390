Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Xml.Linq

''' <summary>
''' The TR-55 jobs on one subbasin 200 m by 30 m whose ground falls 1 m every 10 m eastward, a
''' longest flow path along its middle from x = 5 to x = 195 and a river from x = 105 on.
''' </summary>
Public Class TR55Tests

    Private ReadOnly m_map As Map = TestHost.NewMap()
    Private ReadOnly m_paths As FeatureLayer = TestHost.AddLayer(m_map, "LongestFlowpath", esriGeometryType.esriGeometryPolyline, "DRAINID")

    Public Sub New()
        Dim dem(2, 19) As Double
        For r As Integer = 0 To 2
            For c As Integer = 0 To 19
                dem(r, c) = 100 - c
            Next
        Next
        TestHost.AddGrid(m_map, "RawDEM", 10, dem)
        TestHost.AddFeature(TestHost.AddLayer(m_map, "Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID"), TestHost.Shape(True, 0, 0, 0, 30, 200, 30, 200, 0, 0, 0), "HYDROID", 1)
        TestHost.AddFeature(TestHost.AddLayer(m_map, "River", esriGeometryType.esriGeometryPolyline, "HYDROID", "DRAINID"), TestHost.Shape(False, 105, 15, 200, 15), "HYDROID", 11, "DRAINID", 1)
        TestHost.AddFeature(m_paths, TestHost.Shape(False, 5, 15, 195, 15), "DRAINID", 1)
        ' Saved in the map's folder, the document keeps the new layers and workbooks there.
        TestHost.App.HostDocument.Save(IO.Path.Combine(IO.Path.GetTempPath(), m_map.Name, "TR55.mxd"))
    End Sub

    Private Shared Function Click(ByVal caption As String) As List(Of String)
        Using watcher As New DialogWatcher() With {.Answer = Sub(dialog) dialog.DialogResult = DialogResult.OK}
            Return TestHost.Click(watcher, "Hydrologic Parameters", caption)
        End Using
    End Function

    Private Function Layer(ByVal name As String) As FeatureLayer
        Return Enumerable.Range(0, m_map.LayerCount).Select(Function(i) m_map.Layer(i)).OfType(Of FeatureLayer)().First(Function(l) l.Name = name)
    End Function

    ''' <summary>AA lies 30.48 m (100 ft) down the flow path, BB where the flow path meets the river.</summary>
    <Fact>
    Public Sub FlowPathSegmentsPlaceTheBreakPoints()
        Assert.Equal({"TR55 Flow Path Segments Computation", "TR55 flow path segments computation is completed!"}, Click("TR55 Flow Path Segments"))
        Dim points = Layer("FlowBreakPoints999")
        Dim aa = CType(points.FeatureClass.Search(New QueryFilter() With {.WhereClause = "NAME = 'AA' AND DRAINID = 1"}, False).NextFeature().Shape, IPoint)
        Dim bb = CType(points.FeatureClass.Search(New QueryFilter() With {.WhereClause = "NAME = 'BB' AND DRAINID = 1"}, False).NextFeature().Shape, IPoint)
        Assert.Equal({35.48, 15.0, 105.0, 15.0}, {Math.Round(aa.X, 6), aa.Y, bb.X, bb.Y})
    End Sub

    ''' <summary>Elevations 100 at the start, 97 at AA, 90 at BB and 81 at the end.</summary>
    <Fact>
    Public Sub FlowPathParametersGiveEachSegmentsLengthAndSlope()
        Click("TR55 Flow Path Segments")
        Assert.Equal({"TR55 Flow Segment Parameters Computation", "TR55 flow segment parameters computation is completed!"}, Click("TR55 Flow Path Parameters"))
        Dim values = {"SHLENGTHFT", "SHSLPFPF", "CONSHLENGTHFT", "CONSHSLPFPF", "CHLENGTHFT", "CHSLPFPF"}.Select(Function(f) Math.Round(CDbl(BasinCharacteristicsTests.Value(m_paths, "DRAINID", 1, f)), 4))
        Assert.Equal({100.0, Math.Round(3 / 30.48, 4), Math.Round(69.52 / 0.3048, 4), Math.Round(7 / 69.52, 4), Math.Round(90 / 0.3048, 4), 0.1}, values)
    End Sub

    ''' <summary>The values go into the subbasin's column of a copy of the workbook template.</summary>
    <Fact>
    Public Sub ExportWritesTheSegmentsIntoTheWorkbook()
        Click("TR55 Flow Path Segments")
        Click("TR55 Flow Path Parameters")
        Assert.Equal({"TR55 Exporting Tt Parameters to Excel"}, Click("TR55 Export to Excel"))
        Dim ss As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"
        Dim sheet = XDocument.Load(IO.Path.Combine(IO.Path.GetTempPath(), m_map.Name, "XLSFiles", "Tc1.xls")).Root.Elements(ss + "Worksheet").Single(Function(w) CStr(w.Attribute(ss + "Name")) = "Tc")
        Dim column2 = sheet.Descendants(ss + "Cell").Where(Function(c) CStr(c.Attribute(ss + "Index")) = "2").ToDictionary(Function(c) CInt(c.Parent.Attribute(ss + "Index")), Function(c) CStr(c))
        Assert.Equal({"Subbasin", "1", "1", "100.00", "0.10", "228.08", "0.10", "295.28", "0.10"}, {1, 4, 6, 7, 8, 9, 10, 11, 12}.Select(Function(r) column2(r)))
    End Sub

    ''' <summary>Without a river, BB goes to the end of the flow path and the user is told.</summary>
    <Fact>
    Public Sub FlowPathSegmentsWithoutRiverPutBBAtThePathsEnd()
        Layer("River").FeatureClass.GetFeature(1).Delete()
        Dim seen = Click("TR55 Flow Path Segments")
        Assert.Contains("A river is not found for the subbasin with DRAINID = 1.", seen(1))
        Dim bb = CType(Layer("FlowBreakPoints999").FeatureClass.Search(New QueryFilter() With {.WhereClause = "NAME = 'BB'"}, False).NextFeature().Shape, IPoint)
        Assert.Equal({195.0, 15.0}, {bb.X, bb.Y})
    End Sub

    ''' <summary>A subbasin whose flow path is gone is skipped with a message.</summary>
    <Fact>
    Public Sub FlowPathParametersWithoutFlowPathSkipTheSubbasin()
        Click("TR55 Flow Path Segments")
        m_paths.FeatureClass.GetFeature(1).Delete()
        Assert.Equal({"TR55 Flow Segment Parameters Computation", "No flow path found for the selected drainage area: 1,Skipping..!", "TR55 flow segment parameters computation is completed!"}, Click("TR55 Flow Path Parameters"))
    End Sub

End Class
