Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Checks that each menu's Data Management dialog remembers, per map, the layer chosen for a row. A
''' first visit sets the layer, and a second, cancelled visit only reads what the rows show. Choose
''' builds the dialog handler, and AllCombos finds the combo boxes at any depth of nesting.
''' </summary>
Public Class DataManagementTests

    ''' <summary>Chooses a layer for one row of the layer-assignment dialog and presses OK, keeping what each row showed.</summary>
    Private Shared Function Choose(ByVal shown As Dictionary(Of String, String), ByVal tag As String, ByVal layerName As String) As Action(Of Form)
        Return Sub(dialog)
                   For Each box In AllCombos(dialog)
                       shown(box.Name) = box.Text
                   Next
                   ' An empty tag picks nothing and the dialog is cancelled, so the second visit
                   ' records the rows unchanged.
                   If tag <> "" Then AllCombos(dialog).First(Function(b) b.Name = tag).Text = layerName
                   dialog.DialogResult = If(tag = "", DialogResult.Cancel, DialogResult.OK)
               End Sub
    End Function

    Private Shared Function AllCombos(ByVal parent As Control) As IEnumerable(Of ComboBox)
        ' Direct combo boxes plus, by recursion, those inside every child control.
        Return parent.Controls.OfType(Of ComboBox)().Concat(parent.Controls.Cast(Of Control)().SelectMany(Function(c) AllCombos(c)))
    End Function

    <Theory>
    <InlineData("Terrain Preprocessing", "Catchment", "AdjointCatchment")>
    <InlineData("Basin Processing", "Subbasin", "BatchPoint")>
    <InlineData("Basin Characteristics", "Subbasin", "CentroidalLongestFlowPath")>
    <InlineData("Hydrologic Parameters", "Subbasin", "GridCellIntersect")>
    <InlineData("HMS", "Subbasin", "GagePoly")>
    Public Sub DataManagementKeepsTheChoiceForTheMap(ByVal menu As String, ByVal polygonTag As String, ByVal stageTag As String)
        Dim map = TestHost.NewMap()
        TestHost.AddLayer(map, "Basins", esriGeometryType.esriGeometryPolygon)
        Dim first As New Dictionary(Of String, String), second As New Dictionary(Of String, String)
        Using watcher As New DialogWatcher() With {.Answer = Choose(first, polygonTag, "Basins")}
            Assert.Equal({"Data Management"}, TestHost.Click(watcher, menu, "Data Management"))
        End Using
        Using watcher As New DialogWatcher() With {.Answer = Choose(second, "", "")}
            TestHost.Click(watcher, menu, "Data Management")
        End Using
        ' The first visit's rows hold the menu's own stage layer. The polygon row shows Null
        ' before a choice, then Basins on the next visit.
        Assert.Contains(stageTag, first.Keys)
        Assert.Equal("Null", first(polygonTag))
        Assert.Equal("Basins", second(polygonTag))
    End Sub

    <Fact>
    Public Sub CancelShowsNoErrorBox()
        TestHost.NewMap()
        Using watcher As New DialogWatcher() With {.Answer = Sub(dialog) dialog.DialogResult = DialogResult.Cancel}
            Assert.Equal({"Data Management"}, TestHost.Click(watcher, "HMS", "Data Management"))
        End Using
    End Sub

End Class
