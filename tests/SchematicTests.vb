Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' HMS Schematic on an upper subbasin whose head river ends at a confluence and a lower one whose
''' river runs from there to the project outlet.
''' </summary>
Public Class SchematicTests

    Private Shared Function Project(ByVal lowerCentroid As Boolean) As Map
        Dim map = TestHost.NewMap()
        ' The new node and link classes go into a geodatabase of the map's own.
        ApFramework9.ApConfig.apProgMgr.SetVectorLocation(ApFramework9.ApConfig.configNodeName, IO.Path.Combine(IO.Path.GetTempPath(), map.Name, "Layers.gdb"), map.Name)
        Dim subbasins = TestHost.AddLayer(map, "Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID")
        Dim rivers = TestHost.AddLayer(map, "River", esriGeometryType.esriGeometryPolyline, "HYDROID", "DRAINID", "NEXTDOWNID", "FROM_NODE", "TO_NODE")
        Dim centroids = TestHost.AddLayer(map, "Centroid", esriGeometryType.esriGeometryPoint, "DRAINID")
        Dim points = TestHost.AddLayer(map, "ProjectPoint", esriGeometryType.esriGeometryPoint, "HYDROID", "TYPE")
        TestHost.AddFeature(subbasins, TestHost.Shape(True, 0, 30, 0, 60, 60, 60, 60, 30, 0, 30), "HYDROID", 1)
        TestHost.AddFeature(subbasins, TestHost.Shape(True, 0, 0, 0, 30, 60, 30, 60, 0, 0, 0), "HYDROID", 2)
        TestHost.AddFeature(rivers, TestHost.Shape(False, 25, 60, 25, 30), "HYDROID", 11, "DRAINID", 1, "NEXTDOWNID", 12, "FROM_NODE", 1, "TO_NODE", 2)
        TestHost.AddFeature(rivers, TestHost.Shape(False, 25, 30, 25, 0), "HYDROID", 12, "DRAINID", 2, "NEXTDOWNID", -1, "FROM_NODE", 2, "TO_NODE", 3)
        TestHost.AddFeature(centroids, At(30, 45), "DRAINID", 1)
        If lowerCentroid Then TestHost.AddFeature(centroids, At(30, 15), "DRAINID", 2)
        TestHost.AddFeature(points, At(25, 0), "HYDROID", 31, "TYPE", 0)
        Return map
    End Function

    Private Shared Function At(ByVal x As Double, ByVal y As Double) As Point
        Dim p As New Point()
        p.PutCoords(x, y)
        Return p
    End Function

    Private Shared Function Click() As List(Of String)
        Using watcher As New DialogWatcher() With {.Answer = Sub(dialog) dialog.DialogResult = DialogResult.OK}
            Return TestHost.Click(watcher, "HMS", "HMS Schematic")
        End Using
    End Function

    ''' <summary>The given fields of every feature of the map's layer whose name starts so.</summary>
    Private Shared Function Rows(ByVal map As Map, ByVal prefix As String, ByVal ParamArray fields As String()) As List(Of Object())
        Dim fc = Enumerable.Range(0, map.LayerCount).Select(Function(i) map.Layer(i)).OfType(Of FeatureLayer)().First(Function(l) l.Name.StartsWith(prefix)).FeatureClass
        Dim result As New List(Of Object())
        Dim cursor = fc.Search(Nothing, False)
        Dim feature = cursor.NextFeature()
        Do While feature IsNot Nothing
            result.Add(fields.Select(Function(f) feature.Value(fc.FindField(f))).ToArray())
            feature = cursor.NextFeature()
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Basin nodes at the centroids link to the junction at the confluence and to the sink at the
    ''' outlet point; the lower river is the reach between them, the head river none.
    ''' </summary>
    <Fact>
    Public Sub SchematicLinksSubbasinsToTheirOutletsAndTheReachBetween()
        Dim map = Project(True)
        Assert.Equal("HMS Schematic is created.", Click().Last())
        Dim nodes = Rows(map, "HMSNode", "HYDROID", "SRCTYPE", "FEATUREID", "SCHEMAROLE")
        Dim kind = nodes.ToDictionary(Function(n) CInt(n(0)), Function(n) CStr(n(1) & n(2)))
        Assert.Equal({"Subbasin1:1", "Subbasin2:1", "Junction-1:2", "Sink31:2"}.OrderBy(Function(s) s), nodes.Select(Function(n) CStr(n(1) & n(2) & ":" & n(3))).OrderBy(Function(s) s))
        Dim links = Rows(map, "HMSLink", "LINKTYPE", "FEATUREID", "FROMNODEID", "TONODEID")
        Assert.Equal({"1:1 Subbasin1>Junction-1", "1:2 Subbasin2>Sink31", "2:12 Junction-1>Sink31"}.OrderBy(Function(s) s),
                     links.Select(Function(l) CStr(l(0) & ":" & l(1) & " " & kind(CInt(l(2))) & ">" & kind(CInt(l(3))))).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub SchematicStopsAtASubbasinWithoutCentroid()
        Dim map = Project(False)
        Assert.Equal("HMS Schematic: Subbasin 2 has no centroid (no Centroid with DRAINID=2).", Click().Last())
        Assert.Empty(Rows(map, "HMSNode", "HYDROID"))
    End Sub

End Class
