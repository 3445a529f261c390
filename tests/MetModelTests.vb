Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>The meteorologic model files of the HMS menu, on the project of <see cref="ModelExportTests.Project"/> with its gages, in SI units.</summary>
Public Class MetModelTests

    ''' <summary>The project with a metric basin header, gage G1 over the west three quarters and G2 over the rest, each with its gage point.</summary>
    Private Shared Function Project() As ModelExportTests.Project
        Dim result As New ModelExportTests.Project()
        Dim fields As New Fields()
        fields.AddField(New Field() With {.Name = "PROJUNIT", .Type = esriFieldType.esriFieldTypeString})
        Dim header = result.Workspace.CreateTable("BasinHeader999", fields, Nothing, Nothing, "")
        Dim row = header.CreateRow()
        row.Value(header.FindField("PROJUNIT")) = "Metric"
        row.Store()
        Dim polygons = result.Add("GagePoly", esriGeometryType.esriGeometryPolygon, "HYDROID", "NAME:")
        TestHost.AddFeature(polygons, TestHost.Shape(True, 0, 0, 0, 60, 45, 60, 45, 0, 0, 0), "HYDROID", 51, "NAME", "G1")
        TestHost.AddFeature(polygons, TestHost.Shape(True, 45, 0, 45, 60, 60, 60, 60, 0, 45, 0), "HYDROID", 52, "NAME", "G2")
        Dim points = result.Add("GagePoint", esriGeometryType.esriGeometryPoint, "HYDROID", "NAME:", "GAGETYPE:", "LATDMS:", "LONGDMS:")
        TestHost.AddFeature(points, ModelExportTests.At(20, 30), "HYDROID", 61, "NAME", "G1", "GAGETYPE", "Recording", "LATDMS", "35_22_30", "LONGDMS", "-93_15_36")
        TestHost.AddFeature(points, ModelExportTests.At(50, 30), "HYDROID", 62, "NAME", "G2", "LATDMS", "35_22_30", "LONGDMS", "-93_14_24")
        Return result
    End Function

    <Fact>
    Public Sub Scratch()
        For Each item In {"Specified Hyetograph", "Gage Weights", "Inverse Distance"}
            Dim project = MetModelTests.Project()
            Console.WriteLine("SEEN " & item & ": " & String.Join(" | ", ModelExportTests.Click(AddLatLongTests.Fill(), "HMS", "Met Model File", item)))
            For Each f In IO.Directory.GetFiles(project.Output)
                Console.WriteLine("FILE " & f)
                If f.EndsWith(".met") OrElse f.EndsWith(".gage") Then Console.WriteLine(IO.File.ReadAllText(f).Replace(vbLf, "|"))
            Next
        Next
    End Sub

End Class
