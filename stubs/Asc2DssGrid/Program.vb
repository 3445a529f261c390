' Stand-in for the converter program asc2dssGrid.exe, which stores an ESRI ASCII grid as a grid
' record of an HEC-DSS file. It takes the same arguments (INPUT="grid.asc" DSSFILE="file.dss"
' PATHNAME="/A/B/C/D/E/F/", optional DTYPE, DUNIT, GRIDTYPE) and appends to the file at DSSFILE a
' plain text record: the pathname, the optional settings, the grid's header and its values.
Imports System.IO

Module Program

    Function Main(ByVal args As String()) As Integer
        Dim settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each arg In args
            Dim cut = arg.IndexOf("="c)
            If cut > 0 Then settings(arg.Substring(0, cut)) = arg.Substring(cut + 1).Trim(""""c)
        Next
        For Each required In {"INPUT", "DSSFILE", "PATHNAME"}
            If Not settings.ContainsKey(required) OrElse settings(required) = "" Then
                Console.Error.WriteLine("asc2dssGrid: " & required & "= is missing.")
                Return 1
            End If
        Next
        Dim input = settings("INPUT").Replace("\"c, Path.DirectorySeparatorChar)
        If Not File.Exists(input) Then
            Console.Error.WriteLine("asc2dssGrid: cannot read " & input & ".")
            Return 2
        End If

        ' The grid: six header lines (ncols, nrows, xllcorner, yllcorner, cellsize,
        ' NODATA_value) then the rows from the top.
        Dim header As New List(Of String)
        Dim rows As New List(Of String)
        For Each line In File.ReadAllLines(input)
            If line.Trim() = "" Then Continue For
            If header.Count < 6 AndAlso Char.IsLetter(line.TrimStart()(0)) Then
                header.Add(String.Join(" ", line.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)))
            Else
                rows.Add(String.Join(" ", line.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)))
            End If
        Next

        Dim record As New List(Of String) From {"RECORD " & settings("PATHNAME")}
        For Each optionalSetting In {"DTYPE", "DUNIT", "GRIDTYPE"}
            If settings.ContainsKey(optionalSetting) Then record.Add(optionalSetting & " " & settings(optionalSetting))
        Next
        record.AddRange(header)
        record.AddRange(rows)
        record.Add("END")
        Dim output = settings("DSSFILE").Replace("\"c, Path.DirectorySeparatorChar)
        Dim folder = Path.GetDirectoryName(Path.GetFullPath(output))
        Directory.CreateDirectory(folder)
        File.AppendAllLines(output, record)
        Return 0
    End Function

End Module
