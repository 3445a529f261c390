' Stand-in for the host's raster datasets: ESRI ASCII grid files (.asc, with a .prj beside them for
' the coordinate system), held in memory as arrays while in use. NoData is -9999 in files. An
' operator's result is a grid in memory; further outputs of one call are further bands.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.DataSourcesRaster

    ''' <summary>A grid of cells; one band.</summary>
    Public Class RasterDataset
        Implements IRaster, IRasterDataset, IGeoDataset, IRasterProps, IRasterBandCollection, IRasterBand, IRasterStatistics, IDataset

        Public Const NoData As Double = -9999

        Public ReadOnly Columns As Integer
        Public ReadOnly Rows As Integer
        Public ReadOnly XLowerLeft As Double
        Public ReadOnly YLowerLeft As Double
        Public ReadOnly CellSize As Double
        ''' <summary>Cell values by row (0 = top) and column; Double.NaN is NoData.</summary>
        Public ReadOnly Values As Double(,)
        Private m_path As String
        Private m_spatialReference As ISpatialReference

        Public Sub New(ByVal columns As Integer, ByVal rows As Integer, ByVal xLowerLeft As Double, ByVal yLowerLeft As Double, ByVal cellSize As Double, ByVal spatialReference As ISpatialReference)
            Me.Columns = columns
            Me.Rows = rows
            Me.XLowerLeft = xLowerLeft
            Me.YLowerLeft = yLowerLeft
            Me.CellSize = cellSize
            m_spatialReference = spatialReference
            Values = New Double(rows - 1, columns - 1) {}
        End Sub

        ''' <summary>Reads an ASCII grid file.</summary>
        Public Shared Function Open(ByVal path As String) As RasterDataset
            path = path.Replace("\"c, IO.Path.DirectorySeparatorChar)
            If Not IO.File.Exists(path) AndAlso IO.File.Exists(path & ".asc") Then path &= ".asc"
            Dim header As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
            Dim numbers As New List(Of Double)
            For Each line In IO.File.ReadLines(path)
                Dim parts = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length = 0 Then Continue For
                If Char.IsLetter(parts(0)(0)) Then
                    header(parts(0)) = Double.Parse(parts(1), Globalization.CultureInfo.InvariantCulture)
                Else
                    numbers.AddRange(parts.Select(Function(p) Double.Parse(p, Globalization.CultureInfo.InvariantCulture)))
                End If
            Next
            Dim size = header("cellsize")
            Dim xll = If(header.ContainsKey("xllcorner"), header("xllcorner"), header("xllcenter") - size / 2)
            Dim yll = If(header.ContainsKey("yllcorner"), header("yllcorner"), header("yllcenter") - size / 2)
            Dim noValue = If(header.ContainsKey("nodata_value"), header("nodata_value"), NoData)
            Dim prj = IO.Path.ChangeExtension(path, ".prj")
            Dim grid As New RasterDataset(CInt(header("ncols")), CInt(header("nrows")), xll, yll, size, CoordinateSystemReference.FromWkt(If(IO.File.Exists(prj), IO.File.ReadAllText(prj), "")))
            For r As Integer = 0 To grid.Rows - 1
                For c As Integer = 0 To grid.Columns - 1
                    Dim v = numbers(r * grid.Columns + c)
                    grid.Values(r, c) = If(v = noValue, Double.NaN, v)
                Next
            Next
            grid.m_path = path
            Return grid
        End Function

        ''' <summary>Writes the grid as an ASCII grid file (and its .prj), and remembers the path.</summary>
        Public Sub Save(ByVal path As String)
            path = path.Replace("\"c, IO.Path.DirectorySeparatorChar)
            If IO.Path.GetExtension(path) = "" Then path &= ".asc"
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Using w As New IO.StreamWriter(path)
                w.WriteLine("ncols " & Columns)
                w.WriteLine("nrows " & Rows)
                w.WriteLine("xllcorner " & XLowerLeft.ToString(inv))
                w.WriteLine("yllcorner " & YLowerLeft.ToString(inv))
                w.WriteLine("cellsize " & CellSize.ToString(inv))
                w.WriteLine("NODATA_value " & NoData.ToString(inv))
                For r As Integer = 0 To Rows - 1
                    Dim row = r
                    w.WriteLine(String.Join(" ", Enumerable.Range(0, Columns).Select(Function(c) If(Double.IsNaN(Values(row, c)), NoData, Values(row, c)).ToString(inv))))
                Next
            End Using
            Dim sr = TryCast(m_spatialReference, CoordinateSystemReference)
            If sr IsNot Nothing AndAlso sr.Wkt <> "" Then IO.File.WriteAllText(IO.Path.ChangeExtension(path, ".prj"), sr.Wkt)
            m_path = path
        End Sub

        Public ReadOnly Property Path() As String
            Get
                Return m_path
            End Get
        End Property

        ''' <summary>The bands after the first (an operator's further outputs, e.g. an allocation).</summary>
        Friend ReadOnly MoreBands As New List(Of RasterDataset)

        ''' <summary>A grid on the same cells, all NoData.</summary>
        Friend Function Blank() As RasterDataset
            Dim grid As New RasterDataset(Columns, Rows, XLowerLeft, YLowerLeft, CellSize, m_spatialReference)
            For r As Integer = 0 To Rows - 1
                For c As Integer = 0 To Columns - 1
                    grid.Values(r, c) = Double.NaN
                Next
            Next
            Return grid
        End Function

        ''' <summary>A copy of the cells and their values, not tied to a file.</summary>
        Friend Function Copy() As RasterDataset
            Dim grid = Blank()
            System.Array.Copy(Values, grid.Values, Values.Length)
            Return grid
        End Function

        Friend Function SameCells(ByVal other As RasterDataset) As Boolean
            Return other.Columns = Columns AndAlso other.Rows = Rows AndAlso Math.Abs(other.CellSize - CellSize) < CellSize * 0.000001 AndAlso
                Math.Abs(other.XLowerLeft - XLowerLeft) < CellSize * 0.000001 AndAlso Math.Abs(other.YLowerLeft - YLowerLeft) < CellSize * 0.000001
        End Function

        ''' <summary>The map coordinates of a cell's center.</summary>
        Friend Function CenterX(ByVal column As Integer) As Double
            Return XLowerLeft + (column + 0.5) * CellSize
        End Function

        Friend Function CenterY(ByVal row As Integer) As Double
            Return YLowerLeft + (Rows - row - 0.5) * CellSize
        End Function

        ''' <summary>The row and column of the cell holding a map point, or -1s outside the grid.</summary>
        Public Sub CellOf(ByVal x As Double, ByVal y As Double, ByRef row As Integer, ByRef column As Integer)
            column = CInt(Math.Floor((x - XLowerLeft) / CellSize))
            row = CInt(Math.Floor((YLowerLeft + Rows * CellSize - y) / CellSize))
            If column < 0 OrElse column >= Columns OrElse row < 0 OrElse row >= Rows Then row = -1 : column = -1
        End Sub

        Public ReadOnly Property Extent() As IEnvelope Implements IGeoDataset.Extent, IRasterProps.Extent
            Get
                Dim env As New Envelope() With {.SpatialReference = m_spatialReference}
                env.PutCoords(XLowerLeft, YLowerLeft, XLowerLeft + Columns * CellSize, YLowerLeft + Rows * CellSize)
                Return env
            End Get
        End Property

        Public ReadOnly Property SpatialReference() As ISpatialReference Implements IGeoDataset.SpatialReference, IRasterProps.SpatialReference
            Get
                Return m_spatialReference
            End Get
        End Property

        Public ReadOnly Property MeanCellSize() As IPoint Implements IRasterProps.MeanCellSize
            Get
                Return New Point(CellSize, CellSize)
            End Get
        End Property

        Public ReadOnly Property Width() As Integer Implements IRasterProps.Width
            Get
                Return Columns
            End Get
        End Property

        Public ReadOnly Property Height() As Integer Implements IRasterProps.Height
            Get
                Return Rows
            End Get
        End Property

        Public ReadOnly Property NoDataValue() As Object Implements IRasterProps.NoDataValue
            Get
                Return NoData
            End Get
        End Property

        ''' <summary>
        ''' Returns this same dataset object, whereas ArcObjects creates a separate Raster object
        ''' from the dataset. Anything done through the returned IRaster therefore acts on this grid
        ''' itself.
        ''' </summary>
        Public Function CreateDefaultRaster() As IRaster Implements IRasterDataset.CreateDefaultRaster
            Return Me
        End Function

        Public ReadOnly Property Count() As Integer Implements IRasterBandCollection.Count
            Get
                Return 1 + MoreBands.Count
            End Get
        End Property

        Public ReadOnly Property Item(ByVal index As Integer) As IRasterBand Implements IRasterBandCollection.Item
            Get
                Return If(index = 0, Me, MoreBands(index - 1))
            End Get
        End Property

        ''' <summary>
        ''' Each band returns itself here, so a band taken from MoreBands gives a one-band grid. In
        ''' ArcObjects, a band's RasterDataset is the dataset that holds all of its bands.
        ''' </summary>
        Public ReadOnly Property RasterDataset() As IRasterDataset Implements IRasterBand.RasterDataset
            Get
                Return Me
            End Get
        End Property

        Public Function Statistics() As IRasterStatistics Implements IRasterBand.Statistics
            Return Me
        End Function

        Private Function DataCells() As IEnumerable(Of Double)
            Return Values.Cast(Of Double)().Where(Function(v) Not Double.IsNaN(v))
        End Function

        Public ReadOnly Property Maximum() As Double Implements IRasterStatistics.Maximum
            Get
                Return DataCells().DefaultIfEmpty(0).Max()
            End Get
        End Property

        Public ReadOnly Property Minimum() As Double Implements IRasterStatistics.Minimum
            Get
                Return DataCells().DefaultIfEmpty(0).Min()
            End Get
        End Property

        Public ReadOnly Property Mean() As Double Implements IRasterStatistics.Mean
            Get
                Return DataCells().DefaultIfEmpty(0).Average()
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements IDataset.Name
            Get
                Return If(m_path Is Nothing, "", IO.Path.GetFileNameWithoutExtension(m_path))
            End Get
        End Property

        Public ReadOnly Property BrowseName() As String Implements IDataset.BrowseName
            Get
                Return Name
            End Get
        End Property

        Public ReadOnly Property Workspace() As IWorkspace Implements IDataset.Workspace
            Get
                If m_path Is Nothing Then Return Nothing
                Return New RasterWorkspaceFactory().OpenFromFile(IO.Path.GetDirectoryName(m_path), 0)
            End Get
        End Property

        Public ReadOnly Property DatasetType() As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTRasterDataset
            End Get
        End Property

        ''' <summary>
        ''' This stub always gives Nothing, whereas in ArcObjects FullName gives the dataset's name
        ''' object.
        ''' </summary>
        Public ReadOnly Property FullName() As IName Implements IDataset.FullName
            Get
                Return Nothing
            End Get
        End Property

        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return m_path IsNot Nothing
        End Function

        Public Sub Delete() Implements IDataset.Delete
            For Each ext In {".asc", ".prj"}
                Dim f = IO.Path.ChangeExtension(m_path, ext)
                If IO.File.Exists(f) Then IO.File.Delete(f)
            Next
        End Sub
    End Class

    Public Class RasterWorkspaceFactory
        Inherits WorkspaceFactoryBase

        Protected Overrides ReadOnly Property Kind() As WorkspaceKind
            Get
                Return WorkspaceKind.Rasters
            End Get
        End Property

        Public Overrides ReadOnly Property WorkspaceType() As esriWorkspaceType
            Get
                Return esriWorkspaceType.esriFileSystemWorkspace
            End Get
        End Property
    End Class

    Public Class RasterWorkspaceFactoryClass
        Inherits RasterWorkspaceFactory
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geodatabase

    Partial Public Class Workspace
        Implements ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace

        Public Function OpenRasterDataset(ByVal Name As String) As IRasterDataset Implements ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace.OpenRasterDataset
            Return ESRI.ArcGIS.DataSourcesRaster.RasterDataset.Open(IO.Path.Combine(PathName, Name))
        End Function
    End Class

End Namespace
