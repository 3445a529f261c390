Imports ESRI.ArcGIS.Geoprocessing

''' <summary>The batch terrain preprocessing on the DEM of <see cref="BatchTests.Basin"/>.</summary>
Public Class TerrainTests

    ''' <summary>The model chosen runs each of its steps in order on the DEM with the threshold typed.</summary>
    <Fact>
    Public Sub TerrainPreprocessingRunsTheStepsOfTheChosenModelInOrder()
        Dim basin As New BatchTests.Basin()
        basin.Save()
        ' The geoprocessor's results build up across tests, so only the entries after this count
        ' belong to this click.
        Dim before = GeoProcessor.Results.Count
        Dim seen As List(Of String)
        ' The dialog gets RawDEM as the DEM, the Terrain Preprocessing model and a threshold of 12
        ' cells.
        Using watcher As New DialogWatcher() With {.Answer = BatchTests.Answer("DEM", "RawDEM", "cboMethods", "Terrain Preprocessing", "txtCells", "12")}
            seen = TestHost.Click(watcher, "Terrain Preprocessing", "Terrain Preprocessing")
        End Using
        Assert.Equal("Terrain preprocessing successfully completed!", seen.Last())
        ' Every step gets the same arguments: the RawDEM path in the map's temporary folder and
        ' the threshold, for example "(…\Test…\RawDEM, 12)".
        Dim arguments = "(" & IO.Path.Combine(IO.Path.GetTempPath(), basin.Map.Name) & "\RawDEM, 12)"
        ' Ten entries are expected: the model itself, then its nine steps, each name followed by
        ' "_archydro".
        Assert.Equal({"TerrainPreprocessing", "FillSinks", "FlowDirection", "FlowAccumulation", "StreamDefinition", "StreamSegmentation",
                      "CatchmentGridDelineation", "CatchmentPolyProcessing", "DrainageLineProcessing", "AdjointCatchment"}.Select(Function(s) s & "_archydro" & arguments),
                     GeoProcessor.Results.Skip(before))
    End Sub

    <Fact>
    Public Sub TerrainPreprocessingCancelledRunsNothing()
        Dim basin As New BatchTests.Basin()
        basin.Save()
        Dim before = GeoProcessor.Results.Count
        ' Cancelling at the model selection form must leave the result count unchanged, so no step
        ' runs.
        Using watcher As New DialogWatcher() With {.Answer = BatchTests.CancelAt("frmTerrainPreProSelection")}
            TestHost.Click(watcher, "Terrain Preprocessing", "Terrain Preprocessing")
        End Using
        Assert.Equal(before, GeoProcessor.Results.Count)
    End Sub

End Class
