Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Public Class ScratchDebug
    <Fact>
    Public Sub Debug()
        Dim project As New ModelExportTests.Project()
        ModelExportTests.Click(AddLatLongTests.Fill(), "HMS", "Prepare Data for Model Export")
        Dim seen = ModelExportTests.Click(AddLatLongTests.Fill(), "HMS", "Basin Model File")
        Console.WriteLine("SEEN: " & String.Join(" | ", seen))
        For Each f In IO.Directory.GetFiles(project.Output)
            Console.WriteLine("FILE " & f)
        Next
        Console.WriteLine(IO.File.ReadAllText(IO.Path.Combine(project.Output, project.Map.Name & ".basin")))
    End Sub
End Class
