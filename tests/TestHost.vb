Imports DesktopHost
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>The one application of the test run, as the host program has one, and the data tests put in its map.</summary>
Friend NotInheritable Class TestHost

    Public Shared ReadOnly App As New HostApplication()

    ''' <summary>Builds the host window once, as the program does at its start, so that the plug-in reads its configuration.</summary>
    Shared Sub New()
        Using New MainForm(App)
        End Using
    End Sub

    ''' <summary>A new focus map with a name of its own, so that no choice saved for another map shows in it.</summary>
    Public Shared Function NewMap() As Map
        Dim map As New Map() With {.Name = "Test" & Guid.NewGuid().ToString("N")}
        App.HostDocument.Add(map)
        App.HostDocument.FocusMap = map
        Return map
    End Function

    ''' <summary>Adds a feature layer over a new feature class in an in-memory workspace, with integer fields.</summary>
    Public Shared Function AddLayer(ByVal map As Map, ByVal name As String, ByVal shape As esriGeometryType, ParamArray fieldNames As String()) As FeatureLayer
        Dim ws = CType(New ESRI.ArcGIS.DataSourcesGDB.InMemoryWorkspaceFactory().OpenFromFile(Guid.NewGuid().ToString("N"), 0), IFeatureWorkspace)
        Dim fields As New Fields()
        fields.AddField(New Field() With {.Name = "Shape", .Type = esriFieldType.esriFieldTypeGeometry, .GeometryDef = New GeometryDef() With {.GeometryType = shape}})
        For Each fieldName In fieldNames
            fields.AddField(New Field() With {.Name = fieldName, .Type = esriFieldType.esriFieldTypeInteger})
        Next
        Dim layer As New FeatureLayer() With {.FeatureClass = ws.CreateFeatureClass(name, fields, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")}
        map.AddLayer(layer)
        Return layer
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
