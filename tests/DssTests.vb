''' <summary>Generate DSS from ASCII Grid: the tool hands a grid file to the converter program in the host's folder.</summary>
Public Class DssTests

    ''' <summary>The record the converter appends to a DSS file, waited for since the tool does not wait for the converter.</summary>
    Private Shared Function Record(ByVal dssFile As String) As String()
        ' Polls every 100 ms for up to 30 seconds until the file exists and its text holds END;
        ' past the deadline the file is read as it stands, so a converter that never finishes
        ' fails the assertions instead of hanging the test.
        Dim deadline = DateTime.Now.AddSeconds(30)
        While Not (IO.File.Exists(dssFile) AndAlso IO.File.ReadAllText(dssFile).Contains("END")) AndAlso DateTime.Now < deadline
            Threading.Thread.Sleep(100)
        End While
        Return IO.File.ReadAllLines(dssFile)
    End Function

    <Fact>
    Public Sub GenerateDSSStoresTheGridUnderItsPathname()
        Dim map = TestHost.NewMap()
        Dim grid = TestHost.AddGrid(map, "Precip", 2000, New Double(,) {{1.5, 2}, {Double.NaN, 4}})
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), map.Name)
        Dim dssFile = IO.Path.Combine(folder, "Storm.dss")
        ' The answer fills the tool's form with name and value pairs: Precip.asc in the map's temp
        ' folder, the DSS file, and pathname parts A, B, D, E and F. Part C is not given, and the
        ' record line expects the grid's name, upper-cased, there.
        Using watcher As New DialogWatcher() With {.Answer = AddLatLongTests.Fill("in_asciiGrid_file", IO.Path.Combine(folder, "Precip.asc"), "output_dss_file", dssFile,
                                                                                   "in_dsspartA", "SHG", "in_dsspartB", "BASIN", "in_dsspartD", "01JAN2000:0000", "in_dsspartE", "01JAN2000:0100", "in_dsspartF", "GAGE")}
            TestHost.Click(watcher, "Utility", "Generate DSS from ASCII Grid")
        End Using
        Dim lines = Record(dssFile)
        Assert.Equal({"RECORD /SHG/BASIN/PRECIP/01JAN2000:0000/01JAN2000:0100/GAGE/", "DTYPE PER-CUM", "DUNIT MM", "GRIDTYPE SHG", "ncols 2", "nrows 2"}, lines.Take(6))
        ' The NaN cell of the grid comes out as -9999 in the second row, and the last line is the
        ' END that Record waits for.
        Assert.Equal({"1.5 2", "-9999 4", "END"}, lines.Skip(lines.Length - 3))
    End Sub

    <Fact>
    Public Sub GenerateDSSReportsAConverterThatCannotStart()
        Dim map = TestHost.NewMap()
        TestHost.AddGrid(map, "Precip", 2000, New Double(,) {{1}})
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), map.Name)
        Dim converter = ApFramework9.ApConfig.appPath & "asc2dssGrid.exe"
        ' Moving the converter aside makes starting it fail; Finally moves it back even when an
        ' assertion throws, so later tests still find it.
        IO.File.Move(converter, converter & ".away")
        Try
            Using watcher As New DialogWatcher() With {.Answer = AddLatLongTests.Fill("in_asciiGrid_file", IO.Path.Combine(folder, "Precip.asc"), "output_dss_file", IO.Path.Combine(folder, "Storm.dss"))}
                Dim seen = TestHost.Click(watcher, "Utility", "Generate DSS from ASCII Grid")
                Assert.Contains(seen, Function(m) m.StartsWith("System.ComponentModel.Win32Exception"))
            End Using
        Finally
            IO.File.Move(converter & ".away", converter)
        End Try
        ' With the converter unable to start, no DSS file is written.
        Assert.False(IO.File.Exists(IO.Path.Combine(folder, "Storm.dss")))
    End Sub

End Class
