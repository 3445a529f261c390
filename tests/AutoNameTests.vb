Imports ESRI.ArcGIS.Geometry

''' <summary>The naming and measuring tools that run on vector data alone, each from its dialog.</summary>
Public Class AutoNameTests

    ''' <summary>
    ''' Opens the tool from a menu item, fills its dialog by parameter name, and returns the texts
    ''' the watcher saw.
    ''' </summary>
    Private Shared Function Run(ByVal menu As String, ByVal caption As String, ByVal ParamArray nameValues As String()) As List(Of String)
        Using watcher As New DialogWatcher() With {.Answer = AddLatLongTests.Fill(nameValues)}
            Return TestHost.Click(watcher, menu, caption)
        End Using
    End Function

    Private Shared Function Value(ByVal layer As ESRI.ArcGIS.Carto.FeatureLayer, ByVal oid As Integer, ByVal field As String) As Object
        Return layer.FeatureClass.GetFeature(oid).Value(layer.FeatureClass.FindField(field))
    End Function

    <Fact>
    Public Sub RiverAutoNameNamesReachesFromHydroID()
        Dim rivers = TestHost.AddLayer(TestHost.NewMap(), "Reaches", esriGeometryType.esriGeometryPolyline, "HYDROID")
        Dim reach = TestHost.AddFeature(rivers, TestHost.Shape(False, 0, 0, 30, 40), "HYDROID", 27)
        Run("Hydrologic Parameters", "River Auto Name", "in_river_features", "Reaches")
        ' The name is R followed by the HydroID and a trailing 0: 27 gives R270.
        Assert.Equal("R270", Value(rivers, reach.OID, "NAME"))
    End Sub

    <Fact>
    Public Sub BasinAutoNameNamesSubbasinsFromHydroID()
        Dim basins = TestHost.AddLayer(TestHost.NewMap(), "Basins", esriGeometryType.esriGeometryPolygon, "HYDROID")
        Dim basin = TestHost.AddFeature(basins, TestHost.Shape(True, 0, 0, 0, 10, 10, 10, 10, 0, 0, 0), "HYDROID", 57)
        Run("Hydrologic Parameters", "Basin Auto Name", "in_subbasin_features", "Basins")
        ' Subbasins take W in place of R: 57 gives W570.
        Assert.Equal("W570", Value(basins, basin.OID, "NAME"))
    End Sub

    <Fact>
    Public Sub RiverLengthStoresEachReachLength()
        Dim rivers = TestHost.AddLayer(TestHost.NewMap(), "Reaches", esriGeometryType.esriGeometryPolyline, "HYDROID")
        ' There are two segments, from 0,0 to 30,40 (50 long) and from 30,40 to 30,100 (60 long),
        ' so the reach is 110 long.
        Dim reach = TestHost.AddFeature(rivers, TestHost.Shape(False, 0, 0, 30, 40, 30, 100), "HYDROID", 1)
        Run("Basin Characteristics", "River Length", "in_river_features", "Reaches")
        Assert.Equal(110.0, CDbl(Value(rivers, reach.OID, "RIVLEN")), 6)
        ' The new field has the configuration's type, not the text the tool asks for.
        Assert.IsType(Of Double)(Value(rivers, reach.OID, "RIVLEN"))
    End Sub

    <Fact>
    Public Sub RequiredParameterLeftEmptyShowsTheToolsMessage()
        TestHost.NewMap()
        ' An empty layer name leaves a required parameter blank, so pressing OK shows the tool's
        ' message instead of running it, and that message is the second text seen.
        Dim seen = Run("Hydrologic Parameters", "River Auto Name", "in_river_features", "")
        Assert.Contains("value is required", seen(1))
    End Sub

    <Fact>
    Public Sub LauncherOpensTheToolDialogPrefilledFromTheConfiguration()
        TestHost.AddLayer(TestHost.NewMap(), "River", esriGeometryType.esriGeometryPolyline, "HYDROID")
        Dim shown As String = Nothing
        Using watcher As New DialogWatcher() With {.Answer = Sub(dialog)
                                                                   ' Reads the value the dialog opened with, then
                                                                   ' cancels, so the tool never runs and the dialog's
                                                                   ' title is the only text seen.
                                                                   shown = dialog.Controls.Find("in_river_features", True)(0).Text
                                                                   dialog.DialogResult = DialogResult.Cancel
                                                               End Sub}
            Assert.Equal({"RiverAutoName"}, TestHost.Click(watcher, "Hydrologic Parameters", "River Auto Name"))
        End Using
        ' The prefilled input is the name of the map's one river layer.
        Assert.Equal("River", shown)
    End Sub

End Class
