Imports DesktopHost
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>The one application of the test run, as the host program has one, and the data tests put in its map.</summary>
Friend NotInheritable Class TestHost

    Public Shared ReadOnly App As New HostApplication()

    ''' <summary>A projected system in meters, the maps' own.</summary>
    Public Const UtmZone15 As String = "PROJCS[""WGS 84 / UTM zone 15N"",GEOGCS[""WGS 84"",DATUM[""WGS_1984"",SPHEROID[""WGS 84"",6378137,298.257223563]],PRIMEM[""Greenwich"",0],UNIT[""degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""latitude_of_origin"",0],PARAMETER[""central_meridian"",-93],PARAMETER[""scale_factor"",0.9996],PARAMETER[""false_easting"",500000],PARAMETER[""false_northing"",0],UNIT[""metre"",1]]"

    ''' <summary>Builds the host window once, as the program does at its start, so that the plug-in reads its configuration.</summary>
    Shared Sub New()
        Using watcher As New DialogWatcher(), host As New MainForm(App)
            StartMessages = watcher.Seen
        End Using
    End Sub

    ''' <summary>The dialogs and messages shown while the host window was built.</summary>
    Public Shared ReadOnly StartMessages As List(Of String)

    ''' <summary>A new focus map with a name of its own, so that no choice saved for another map shows in it.</summary>
    Public Shared Function NewMap() As Map
        Dim map As New Map() With {.Name = "Test" & Guid.NewGuid().ToString("N"), .SpatialReference = CoordinateSystemReference.FromWkt(UtmZone15)}
        App.HostDocument.Add(map)
        App.HostDocument.FocusMap = map
        ' The document is not saved for the new map until a test saves it.
        App.HostDocument.FilePath = ""
        ' Nor does it keep a default raster environment that an earlier test's job made (Current is
        ' the same object twice only while one is kept).
        Do While ESRI.ArcGIS.GeoAnalyst.RasterAnalysis.Current Is ESRI.ArcGIS.GeoAnalyst.RasterAnalysis.Current
            ESRI.ArcGIS.GeoAnalyst.RasterAnalysis.Current.RestoreToPreviousDefaultEnvironment()
        Loop
        Return map
    End Function

    ''' <summary>Adds a feature layer over a new feature class in the map's in-memory workspace, with integer fields.</summary>
    Public Shared Function AddLayer(ByVal map As Map, ByVal name As String, ByVal shape As esriGeometryType, ParamArray fieldNames As String()) As FeatureLayer
        Return AddLayerIn(CType(New ESRI.ArcGIS.DataSourcesGDB.InMemoryWorkspaceFactory().OpenFromFile(map.Name, 0), IFeatureWorkspace), map, name, shape, fieldNames)
    End Function

    ''' <summary>The same, in a workspace of the caller's.</summary>
    Public Shared Function AddLayerIn(ByVal ws As IFeatureWorkspace, ByVal map As Map, ByVal name As String, ByVal shape As esriGeometryType, ParamArray fieldNames As String()) As FeatureLayer
        Dim fields As New Fields()
        fields.AddField(New Field() With {.Name = "Shape", .Type = esriFieldType.esriFieldTypeGeometry, .GeometryDef = New GeometryDef() With {.GeometryType = shape, .SpatialReference = map.SpatialReference}})
        For Each fieldName In fieldNames
            fields.AddField(New Field() With {.Name = fieldName, .Type = esriFieldType.esriFieldTypeInteger})
        Next
        Dim layer As New FeatureLayer() With {.FeatureClass = ws.CreateFeatureClass(name, fields, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")}
        map.AddLayer(layer)
        Return layer
    End Function

    ''' <summary>
    ''' Writes a grid (rows from the top, lower-left corner at 0, 0) as an ASCII grid in a folder of
    ''' the map's and adds it to the map as a raster layer. NaN is NoData.
    ''' </summary>
    Public Shared Function AddGrid(ByVal map As Map, ByVal name As String, ByVal cellSize As Double, ByVal values As Double(,)) As RasterLayer
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), map.Name)
        IO.Directory.CreateDirectory(folder)
        Dim lines As New List(Of String) From {"ncols " & values.GetLength(1), "nrows " & values.GetLength(0), "xllcorner 0", "yllcorner 0", "cellsize " & cellSize, "NODATA_value -9999"}
        For r As Integer = 0 To values.GetLength(0) - 1
            lines.Add(String.Join(" ", Enumerable.Range(0, values.GetLength(1)).Select(Function(c) If(Double.IsNaN(values(r, c)), "-9999", values(r, c).ToString(Globalization.CultureInfo.InvariantCulture)))))
        Next
        Dim path = IO.Path.Combine(folder, name & ".asc")
        IO.File.WriteAllLines(path, lines)
        IO.File.WriteAllText(IO.Path.ChangeExtension(path, ".prj"), UtmZone15)
        Dim layer As New RasterLayer()
        layer.CreateFromFilePath(path)
        map.AddLayer(layer)
        Return layer
    End Function

    ''' <summary>Stores a feature with a shape and field values given as name, value pairs.</summary>
    Public Shared Function AddFeature(ByVal layer As FeatureLayer, ByVal shape As IGeometry, ParamArray values As Object()) As IFeature
        Dim feature = layer.FeatureClass.CreateFeature()
        feature.Shape = shape
        For i As Integer = 0 To values.Length - 1 Step 2
            feature.Value(layer.FeatureClass.FindField(CStr(values(i)))) = values(i + 1)
        Next
        feature.Store()
        Return feature
    End Function

    ''' <summary>A line or a closed ring of points, given as x, y pairs.</summary>
    Public Shared Function Shape(ByVal closed As Boolean, ParamArray xy As Double()) As IGeometry
        Dim geometry As IPointCollection = If(closed, CType(New Polygon(), IPointCollection), New Polyline())
        For i As Integer = 0 To xy.Length - 1 Step 2
            Dim p As New Point()
            p.PutCoords(xy(i), xy(i + 1))
            geometry.AddPoint(p)
        Next
        Return CType(geometry, IGeometry)
    End Function

    ''' <summary>Clicks a menu item of a new host window, the item found by the captions on its path.</summary>
    Public Shared Function Click(ByVal watcher As DialogWatcher, ByVal ParamArray path As String()) As List(Of String)
        Using host As New MainForm(App)
            Dim items As ToolStripItemCollection = host.MenuBar.Items
            Dim item As ToolStripMenuItem = Nothing
            For Each caption In path
                item = items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = caption)
                items = item.DropDownItems
            Next
            item.PerformClick()
        End Using
        Return watcher.Seen
    End Function

End Class
