Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>The meteorologic model files of the HMS menu, on the project of <see cref="ModelExportTests.Project"/> with its gages, in SI units.</summary>
Public Class MetModelTests

    ''' <summary>The project with a metric basin header, gage G1 over the south three quarters and G2 over the rest, each with its gage point.</summary>
    Private Shared Function Project() As ModelExportTests.Project
        ' Starts from the shared project, which saves the document and fills the subbasins,
        ' rivers, centroids and schematic. It then adds the header table and the gage layers that
        ' the met jobs read.
        Dim result As New ModelExportTests.Project()
        Dim fields As New Fields()
        fields.AddField(New Field() With {.Name = "PROJUNIT", .Type = esriFieldType.esriFieldTypeString})
        ' The header table has only a PROJUNIT text field, and its single row holds "Metric". The
        ' gage file checks below expect "Unit System: Metric" and "Units: MM".
        Dim header = result.Workspace.CreateTable("BasinHeader999", fields, Nothing, Nothing, "")
        Dim row = header.CreateRow()
        row.Value(header.FindField("PROJUNIT")) = "Metric"
        row.Store()
        ' "NAME:" becomes a 50-character text field and HYDROID an integer, following the field
        ' rules of the project's Add.
        Dim polygons = result.Add("GagePoly", esriGeometryType.esriGeometryPolygon, "HYDROID", "NAME:")
        ' G1 spans y 0 to 45 and G2 spans y 45 to 60, both over x 0 to 60. W1 lies at y 30 to 60,
        ' so it is split in half between them; W2 lies at y 0 to 30, wholly inside G1.
        TestHost.AddFeature(polygons, TestHost.Shape(True, 0, 0, 0, 45, 60, 45, 60, 0, 0, 0), "HYDROID", 51, "NAME", "G1")
        TestHost.AddFeature(polygons, TestHost.Shape(True, 0, 45, 0, 60, 60, 60, 60, 45, 0, 45), "HYDROID", 52, "NAME", "G2")
        Dim points = result.Add("GagePoint", esriGeometryType.esriGeometryPoint, "HYDROID", "NAME:", "GAGETYPE:", "LATDMS:", "LONGDMS:")
        ' Only G1's point has a GAGETYPE. The DMS strings resolve as 35 + 22/60 + 30/3600 = 35.375
        ' and -(93 + 15/60 + 36/3600) = -93.26. G2's -93_14_24 gives -93.24, the degrees the
        ' Inverse Distance test expects.
        TestHost.AddFeature(points, ModelExportTests.At(30, 20), "HYDROID", 61, "NAME", "G1", "GAGETYPE", "Recording", "LATDMS", "35_22_30", "LONGDMS", "-93_15_36")
        TestHost.AddFeature(points, ModelExportTests.At(30, 50), "HYDROID", 62, "NAME", "G2", "LATDMS", "35_22_30", "LONGDMS", "-93_14_24")
        Return result
    End Function

    ''' <summary>Clicks an item of the Met Model File menu, pressing OK in the file dialog; the last message, then the .met and .gage files written.</summary>
    Private Shared Function Run(ByVal item As String) As String()
        ' The project must exist before the click, because its constructor saves the document the
        ' menu job needs. Both files are read from the output folder under the map's name, and
        ' ReadAllText throws if either was not written.
        Dim project = MetModelTests.Project()
        Dim seen = ModelExportTests.Click(AddLatLongTests.Fill(), "HMS", "Met Model File", item)
        Return {seen.Last(), project.Text(project.Map.Name & ".met"), project.Text(project.Map.Name & ".gage")}
    End Function

    <Fact>
    Public Sub SpecifiedHyetographGivesEachSubbasinItsGageAndStormDepth()
        Dim result = Run("Specified Hyetograph")
        Assert.StartsWith("Following met and gage files are successfully created!", result(0))
        ' W1's gage G1 and storm depth 50 come from its PRECIPGAGE and TOTSTORMPRECIP fields. W2
        ' has neither field set, and for it the expected gage name is "Precip Gage 2" with no
        ' depth line.
        Assert.Contains("Subbasin: W1" & vbLf & "   Gage: G1" & vbLf & "   Total Storm Precipitation: 50" & vbLf & "End:", result(1))
        Assert.Contains("Subbasin: W2" & vbLf & "   Gage: Precip Gage 2" & vbLf & "End:", result(1))
        Assert.Contains("Gage: G1" & vbLf & "     Unit System: Metric" & vbLf & "     Units: MM", result(2))
        Assert.Contains("Gage: Precip Gage 2", result(2))
    End Sub

    <Fact>
    Public Sub GageWeightsGivesEachSubbasinTheShareOfEachGagePolygon()
        Dim result = Run("Gage Weights")
        Assert.StartsWith("Following met and gage files are successfully created!", result(0))
        ' W1 (y 30 to 60) overlaps G1 over 30 to 45 and G2 over 45 to 60: 15 of 30 m each, so 0.5
        ' and 0.5. W2 (y 0 to 30) lies entirely in G1, giving a weight of 1 and no G2 entry.
        Assert.Contains("Subbasin: W1" & vbLf & "   Gage: G1" & vbLf & "   Volume Weight: 0.5" & vbLf & "   Temporal Distribution Weight: " & vbLf &
                        "   Gage: G2" & vbLf & "   Volume Weight: 0.5" & vbLf & "   Temporal Distribution Weight: " & vbLf & "End:" & vbLf &
                        "Subbasin: W2" & vbLf & "   Gage: G1" & vbLf & "   Volume Weight: 1" & vbLf & "   Temporal Distribution Weight: " & vbLf & "End:", result(1))
        Assert.Contains("     Version: 3.4.0" & vbLf, result(2))
        Assert.Contains("Gage: G2" & vbLf & "     Unit System: Metric", result(2))
    End Sub

    ''' <summary>The gages at their own latitude and longitude, each subbasin at its centroid's.</summary>
    <Fact>
    Public Sub InverseDistanceGivesTheGagesAndSubbasinNodesInDegrees()
        Dim result = Run("Inverse Distance")
        Assert.StartsWith("Following met and gage files are successfully created!", result(0))
        ' W1's centroid carries 35_30_0 and -93_15_0, which give 35.5 and -93.25. W2's 35_15_0
        ' gives 35.25.
        Assert.Contains("Subbasin: W1" & vbLf & "Node: W1" & vbLf & "Node Latitude Degrees: 35.5" & vbLf & "Node Longitude Degrees: -93.25" & vbLf & "Node Weight: 1.0" & vbLf & "End:", result(1))
        Assert.Contains("Subbasin: W2" & vbLf & "Node: W2" & vbLf & "Node Latitude Degrees: 35.25", result(1))
        Assert.Contains("Gage: G1" & vbLf & "   Type: Recording" & vbLf & "End:", result(1))
        Assert.Contains("     Latitude Degrees: 35.375" & vbLf & "     Longitude Degrees: -93.26" & vbLf, result(2))
        Assert.Contains("     Longitude Degrees: -93.24" & vbLf, result(2))
    End Sub

    <Fact>
    Public Sub CancelInTheMetFileDialogWritesNothing()
        Dim project = MetModelTests.Project()
        ' Only the dialog titled "Met File" is cancelled through its btnCancel; every other dialog
        ' gets the usual fill. The watcher then sees just the menu item's dialog and that one, and
        ' no .met file reaches the output folder.
        Dim seen = ModelExportTests.Click(Sub(dialog) If dialog.Text = "Met File" Then dialog.Controls.Find("btnCancel", True).OfType(Of Button)().First().PerformClick() Else AddLatLongTests.Fill()(dialog), "HMS", "Met Model File", "Inverse Distance")
        Assert.Equal({"Inverse Distance", "Met File"}, seen)
        Assert.False(IO.File.Exists(IO.Path.Combine(project.Output, project.Map.Name & ".met")))
    End Sub

End Class
