' Stand-in for the host's raster operators (ESRI.ArcGIS.GeoAnalyst and ESRI.ArcGIS.SpatialAnalyst):
' each operator class keeps its own analysis environment (falling back on the default one) and does
' the plain computation on in-memory grids: local map algebra, zonal statistics, D8 watersheds and
' flow lengths (1 E, 2 SE, 4 S, 8 SW, 16 W, 32 NW, 64 N, 128 NE), Euclidean distance and allocation,
' extraction by points, and conversion between features and grids.
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Nts = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.GeoAnalyst

    Public Class RasterOperator
        Inherits RasterAnalysis

        ''' <summary>A cell-by-cell function of the inputs (Nothing stands for an all-NoData input) on the output cells, masked.</summary>
        Protected Function Local(ByVal f As Func(Of Double(), Double), ByVal ParamArray inputs() As Object) As RasterDataset
            inputs = inputs.Select(Function(i) If(i Is Nothing OrElse TypeOf i Is Reflection.Missing OrElse TypeOf i Is DBNull, Nothing, i)).ToArray()
            Dim result = Frame(inputs.Where(Function(i) i IsNot Nothing))
            Dim grids = inputs.Select(Function(i) If(i Is Nothing, Nothing, GridOf(i, result))).ToArray()
            Dim v(grids.Length - 1) As Double
            For r As Integer = 0 To result.Rows - 1
                For c As Integer = 0 To result.Columns - 1
                    For k As Integer = 0 To grids.Length - 1
                        v(k) = If(grids(k) Is Nothing, Double.NaN, grids(k).Values(r, c))
                    Next
                    result.Values(r, c) = f(v)
                Next
            Next
            Return Masked(result)
        End Function

        ''' <summary>A raster input as it is, or features burned on the environment's cells.</summary>
        Friend Function NativeGrid(ByVal input As Object) As RasterDataset
            Return If(RasterOf(input), GridOf(input, Frame({input})))
        End Function

        ''' <summary>The cell steps of the D8 codes, or False for a cell that does not flow to a neighbour inside the grid.</summary>
        Friend Shared Function FlowsTo(ByVal fdr As RasterDataset, ByVal r As Integer, ByVal c As Integer, ByRef nr As Integer, ByRef nc As Integer) As Boolean
            Dim code = fdr.Values(r, c)
            If Double.IsNaN(code) Then Return False
            Dim i = System.Array.IndexOf(D8Codes, CInt(code))
            If i < 0 Then Return False
            nr = r + D8Rows(i) : nc = c + D8Columns(i)
            Return nr >= 0 AndAlso nr < fdr.Rows AndAlso nc >= 0 AndAlso nc < fdr.Columns AndAlso Not Double.IsNaN(fdr.Values(nr, nc))
        End Function

        Private Shared ReadOnly D8Codes As Integer() = {1, 2, 4, 8, 16, 32, 64, 128}
        Private Shared ReadOnly D8Rows As Integer() = {0, 1, 1, 1, 0, -1, -1, -1}
        Private Shared ReadOnly D8Columns As Integer() = {1, 1, 0, -1, -1, -1, 0, 1}

        ''' <summary>
        ''' A new feature class of cell shapes in a workspace (in memory when none is given), each
        ''' with a running ID and its value; the rows are written out once at the end.
        ''' </summary>
        Friend Shared Function CellFeatures(ByVal workspace As IWorkspace, ByVal name As String, ByVal shapeType As esriGeometryType, ByVal sr As ISpatialReference,
                                            ByVal idField As String, ByVal valueField As String, ByVal valueType As esriFieldType, ByVal items As IEnumerable(Of Tuple(Of IGeometry, Double))) As FeatureClass
            If workspace Is Nothing Then workspace = New ESRI.ArcGIS.DataSourcesGDB.InMemoryWorkspaceFactory().OpenFromFile("RasterCells", 0)
            Dim fields As New Fields()
            fields.AddField(New Field() With {.Name = "Shape", .Type = esriFieldType.esriFieldTypeGeometry, .GeometryDef = New GeometryDef() With {.GeometryType = shapeType, .SpatialReference = sr}})
            fields.AddField(New Field() With {.Name = idField, .Type = esriFieldType.esriFieldTypeInteger})
            fields.AddField(New Field() With {.Name = valueField, .Type = valueType})
            Dim fc = CType(CType(workspace, IFeatureWorkspace).CreateFeatureClass(name, fields, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", ""), FeatureClass)
            Dim id = 0
            For Each item In items
                id += 1
                Dim feature = CType(fc.CreateRow(), Row)
                feature.Shape = item.Item1
                feature.Value(fc.FindField(idField)) = id
                feature.Value(fc.FindField(valueField)) = If(valueType = esriFieldType.esriFieldTypeInteger, CObj(CInt(Math.Truncate(item.Item2))), item.Item2)
                fc.Data.Rows.Add(feature.Data)
            Next
            fc.Owner.Changed()
            Return fc
        End Function

        ''' <summary>One point at the center of each cell with data.</summary>
        Friend Shared Function CellPoints(ByVal grid As RasterDataset) As IEnumerable(Of Tuple(Of IGeometry, Double))
            Dim result As New List(Of Tuple(Of IGeometry, Double))
            For r As Integer = 0 To grid.Rows - 1
                For c As Integer = 0 To grid.Columns - 1
                    If Not Double.IsNaN(grid.Values(r, c)) Then result.Add(Tuple.Create(Of IGeometry, Double)(New Point(grid.CenterX(c), grid.CenterY(r)) With {.SpatialReference = grid.SpatialReference}, grid.Values(r, c)))
                Next
            Next
            Return result
        End Function

        ''' <summary>One polygon per region of edge-connected cells of equal (integer) value, following the cell edges.</summary>
        Friend Shared Function CellPolygons(ByVal grid As RasterDataset) As IEnumerable(Of Tuple(Of IGeometry, Double))
            Dim result As New List(Of Tuple(Of IGeometry, Double))
            Dim seen(grid.Rows - 1, grid.Columns - 1) As Boolean
            Dim key = Function(r As Integer, c As Integer) Math.Truncate(grid.Values(r, c))
            For r0 As Integer = 0 To grid.Rows - 1
                For c0 As Integer = 0 To grid.Columns - 1
                    If seen(r0, c0) OrElse Double.IsNaN(grid.Values(r0, c0)) Then Continue For
                    Dim value = key(r0, c0)
                    Dim cells As New List(Of Tuple(Of Integer, Integer))
                    Dim todo As New Stack(Of Tuple(Of Integer, Integer))
                    todo.Push(Tuple.Create(r0, c0))
                    seen(r0, c0) = True
                    While todo.Count > 0
                        Dim cell = todo.Pop()
                        cells.Add(cell)
                        For Each d In {Tuple.Create(0, 1), Tuple.Create(1, 0), Tuple.Create(0, -1), Tuple.Create(-1, 0)}
                            Dim nr = cell.Item1 + d.Item1, nc = cell.Item2 + d.Item2
                            If nr < 0 OrElse nr >= grid.Rows OrElse nc < 0 OrElse nc >= grid.Columns OrElse seen(nr, nc) OrElse Double.IsNaN(grid.Values(nr, nc)) OrElse key(nr, nc) <> value Then Continue For
                            seen(nr, nc) = True
                            todo.Push(Tuple.Create(nr, nc))
                        Next
                    End While
                    ' Runs of cells along each row become boxes; their union is the region.
                    Dim boxes As New List(Of Nts.Geometry)
                    For Each rowCells In cells.GroupBy(Function(x) x.Item1)
                        Dim cols = rowCells.Select(Function(x) x.Item2).OrderBy(Function(x) x).ToList()
                        Dim start = 0
                        For i As Integer = 1 To cols.Count
                            If i = cols.Count OrElse cols(i) <> cols(i - 1) + 1 Then
                                Dim top = grid.YLowerLeft + (grid.Rows - rowCells.Key) * grid.CellSize
                                boxes.Add(NtsBridge.Factory.ToGeometry(New Nts.Envelope(grid.XLowerLeft + cols(start) * grid.CellSize, grid.XLowerLeft + (cols(i - 1) + 1) * grid.CellSize, top - grid.CellSize, top)))
                                start = i
                            End If
                        Next
                    Next
                    Dim shape = NetTopologySuite.Operation.Union.UnaryUnionOp.Union(boxes)
                    result.Add(Tuple.Create(NtsBridge.FromNts(shape, grid.SpatialReference, esriGeometryType.esriGeometryPolygon), value))
                Next
            Next
            Return result
        End Function
    End Class

    ''' <summary>Features to burn into a grid: a feature class (or a selection of it), a filter, and the field whose values are burned.</summary>
    Public Class FeatureClassDescriptor
        Implements IFeatureClassDescriptor, IGeoDataset

        Private m_class As FeatureClass
        Private m_filter As IQueryFilter
        Private m_ids As HashSet(Of Integer)
        Private m_field As String

        Public Sub Create(ByVal FeatureClass As IFeatureClass, ByVal QueryFilter As IQueryFilter, ByVal fieldName As String) Implements IFeatureClassDescriptor.Create
            m_class = CType(FeatureClass, FeatureClass)
            m_filter = QueryFilter
            m_ids = Nothing
            m_field = If(String.IsNullOrEmpty(fieldName), m_class.OIDFieldName, fieldName)
            If m_class.FindField(m_field) < 0 Then Throw New ArgumentException("The field " & m_field & " is not in " & m_class.Name & ".")
        End Sub

        Public Sub CreateFromSelectionSet(ByVal selectionSet As ISelectionSet, ByVal QueryFilter As IQueryFilter, ByVal fieldName As String) Implements IFeatureClassDescriptor.CreateFromSelectionSet
            Create(CType(selectionSet.Target, IFeatureClass), QueryFilter, fieldName)
            m_ids = New HashSet(Of Integer)
            Dim ids = selectionSet.IDs
            Dim id = ids.Next()
            While id >= 0
                m_ids.Add(id)
                id = ids.Next()
            End While
        End Sub

        ''' <summary>The shapes of the described features with the values they burn (features whose value is null or not a number burn nothing).</summary>
        Friend Function Items() As IEnumerable(Of Tuple(Of IGeometry, Double))
            Dim oid = m_class.OIDFieldName
            Dim result As New List(Of Tuple(Of IGeometry, Double))
            For Each row In m_class.Matching(m_filter)
                If m_ids IsNot Nothing AndAlso Not m_ids.Contains(CInt(row(oid))) Then Continue For
                Dim shape = m_class.ShapeOf(row)
                Dim value As Double
                If shape Is Nothing OrElse IsDBNull(row(m_field)) OrElse Not Double.TryParse(Convert.ToString(row(m_field), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then Continue For
                result.Add(Tuple.Create(shape, value))
            Next
            Return result
        End Function

        ''' <summary>Burns the features into a grid: a polygon fills the cells whose centers it holds, a line the cells it passes through, a point its cell.</summary>
        Friend Sub Burn(ByVal grid As RasterDataset)
            Dim size = grid.CellSize, top = grid.YLowerLeft + grid.Rows * size
            For Each item In Items()
                ' Features in another coordinate system are projected into the grid's on the fly.
                Dim g = item.Item1
                g.Project(grid.SpatialReference)
                Dim shape = NtsBridge.ToNts(g)
                For n As Integer = 0 To shape.NumGeometries - 1
                    Dim part = shape.GetGeometryN(n)
                    If part.Dimension = Nts.Dimension.Surface Then
                        Dim locator As New NetTopologySuite.Algorithm.Locate.IndexedPointInAreaLocator(part)
                        Dim env = part.EnvelopeInternal
                        For r = Math.Max(0, CInt(Math.Floor((top - env.MaxY) / size))) To Math.Min(grid.Rows - 1, CInt(Math.Floor((top - env.MinY) / size)))
                            For c = Math.Max(0, CInt(Math.Floor((env.MinX - grid.XLowerLeft) / size))) To Math.Min(grid.Columns - 1, CInt(Math.Floor((env.MaxX - grid.XLowerLeft) / size)))
                                If locator.Locate(New Nts.Coordinate(grid.CenterX(c), grid.CenterY(r))) <> Nts.Location.Exterior Then grid.Values(r, c) = item.Item2
                            Next
                        Next
                    Else
                        Dim coords = part.Coordinates
                        Dim samples As New List(Of Nts.Coordinate)(coords)
                        For i As Integer = 1 To If(part.Dimension = Nts.Dimension.Curve, coords.Length - 1, 0)
                            Dim steps = CInt(Math.Ceiling(coords(i - 1).Distance(coords(i)) / (size / 4)))
                            For k As Integer = 1 To steps - 1
                                samples.Add(New Nts.Coordinate(coords(i - 1).X + (coords(i).X - coords(i - 1).X) * k / steps, coords(i - 1).Y + (coords(i).Y - coords(i - 1).Y) * k / steps))
                            Next
                        Next
                        Dim row, column As Integer
                        For Each p In samples
                            grid.CellOf(p.X, p.Y, row, column)
                            If row >= 0 Then grid.Values(row, column) = item.Item2
                        Next
                    End If
                Next
            Next
        End Sub

        Public ReadOnly Property Extent() As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim env As New Envelope() With {.SpatialReference = SpatialReference}
                For Each item In Items()
                    env.Union(item.Item1.Envelope)
                Next
                Return env
            End Get
        End Property

        Public ReadOnly Property SpatialReference() As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return m_class.SpatialReference
            End Get
        End Property
    End Class

    Public Class FeatureClassDescriptorClass
        Inherits FeatureClassDescriptor
    End Class

    Public Class RasterConversionOp
        Inherits RasterOperator
        Implements IConversionOp

        ''' <summary>One polygon per connected region of equal value, with ID and GRIDCODE.</summary>
        Public Function RasterDataToPolygonFeatureData(ByVal geoDataset As IGeoDataset, ByVal outWorkspace As IWorkspace, ByVal outName As String, ByVal doWeed As Boolean) As IGeoDataset Implements IConversionOp.RasterDataToPolygonFeatureData
            ' doWeed is ignored, so the polygon edges always follow the cell edges. In ArcObjects
            ' that happens only when weeding is off.
            Dim grid = NativeGrid(geoDataset)
            Return CellFeatures(If(outWorkspace, EffectiveWorkspace), outName, esriGeometryType.esriGeometryPolygon, grid.SpatialReference, "ID", "GRIDCODE", esriFieldType.esriFieldTypeInteger, CellPolygons(grid))
        End Function

        ''' <summary>One point at the center of each cell with data, with POINTID and GRID_CODE.</summary>
        Public Function RasterDataToPointFeatureData(ByVal geoDataset As IGeoDataset, ByVal outWorkspace As IWorkspace, ByVal outName As String) As IGeoDataset Implements IConversionOp.RasterDataToPointFeatureData
            Dim grid = NativeGrid(geoDataset)
            Return CellFeatures(If(outWorkspace, EffectiveWorkspace), outName, esriGeometryType.esriGeometryPoint, grid.SpatialReference, "POINTID", "GRID_CODE", esriFieldType.esriFieldTypeDouble, CellPoints(grid))
        End Function

        ''' <summary>Writes a raster (or features burned on the environment's cells) as a grid of this name in the workspace's folder.</summary>
        Public Function ToRasterDataset(ByVal geoDataset As IGeoDataset, ByVal rasterFormat As String, ByVal outWorkspace As IWorkspace, ByVal outName As String) As IRasterDataset Implements IConversionOp.ToRasterDataset
            ' rasterFormat is ignored, so the output is always an ASCII grid, an .asc file with
            ' its .prj. ArcObjects writes the format that is named, such as GRID or TIFF.
            Dim grid = NativeGrid(geoDataset).Copy()
            Dim ws = If(outWorkspace, EffectiveWorkspace)
            Dim folder = If(ws Is Nothing, IO.Path.GetTempPath(), ws.PathName.Replace("\"c, IO.Path.DirectorySeparatorChar))
            IO.Directory.CreateDirectory(folder)
            grid.Save(IO.Path.Combine(folder, outName))
            Return grid
        End Function
    End Class

    Public Class RasterConversionOpClass
        Inherits RasterConversionOp
    End Class

    ''' <summary>Conversions on a given analysis environment.</summary>
    Public Class RasterConvertHelper
        Implements IRasterConvertHelper

        ''' <summary>Features (or a raster) as a grid on the environment's cells.</summary>
        Public Function ToRaster1(ByVal geoDataset As IGeoDataset, ByVal rasterFormat As String, ByVal environment As IRasterAnalysisEnvironment) As IGeoDataset Implements IRasterConvertHelper.ToRaster1
            ' rasterFormat is ignored, and the result is always a copy in memory, unlike
            ' ArcObjects, which uses the format given.
            Dim env = If(TryCast(environment, RasterAnalysis), RasterAnalysis.Current)
            Return RasterAnalysis.GridOf(geoDataset, env.Frame({geoDataset})).Copy()
        End Function

        ''' <summary>The cells with data as a feature class in memory: points at their centers, or polygons of the regions of equal value.</summary>
        Public Function ToShapefile(ByVal geoDataset As IGeoDataset, ByVal geometryType As esriGeometryType, ByVal environment As IRasterAnalysisEnvironment) As IFeatureClass Implements IRasterConvertHelper.ToShapefile
            Dim env = If(TryCast(environment, RasterAnalysis), RasterAnalysis.Current)
            Dim grid = If(RasterAnalysis.RasterOf(geoDataset), RasterAnalysis.GridOf(geoDataset, env.Frame({geoDataset})))
            Dim name = "RasterShapes" & Threading.Interlocked.Increment(s_count)
            If geometryType = esriGeometryType.esriGeometryPoint Then Return RasterOperator.CellFeatures(Nothing, name, geometryType, grid.SpatialReference, "POINTID", "GRID_CODE", esriFieldType.esriFieldTypeDouble, RasterOperator.CellPoints(grid))
            Return RasterOperator.CellFeatures(Nothing, name, esriGeometryType.esriGeometryPolygon, grid.SpatialReference, "ID", "GRIDCODE", esriFieldType.esriFieldTypeInteger, RasterOperator.CellPolygons(grid))
        End Function

        Private Shared s_count As Integer
    End Class

    Public Class RasterMakerOp
        Inherits RasterOperator
        Implements IRasterMakerOp

        ''' <summary>A grid of one value over the environment's extent and cell size (truncated to a whole number when isInteger).</summary>
        Public Function MakeConstant(ByVal constantValue As Double, ByVal isInteger As Boolean) As IGeoDataset Implements IRasterMakerOp.MakeConstant
            Dim value = If(isInteger, Math.Truncate(constantValue), constantValue)
            Return Local(Function(v) value)
        End Function
    End Class

    Public Class RasterMakerOpClass
        Inherits RasterMakerOp
    End Class

End Namespace

Namespace ESRI.ArcGIS.SpatialAnalyst

    Public Class RasterHydrologyOp
        Inherits ESRI.ArcGIS.GeoAnalyst.RasterOperator
        Implements IHydrologyOp

        ''' <summary>Each cell takes the value of the source cell its D8 flow path reaches first; NoData where it reaches none.</summary>
        Public Function Watershed(ByVal directionRaster As IGeoDataset, ByVal sourceRaster As IGeoDataset) As IGeoDataset Implements IHydrologyOp.Watershed
            Dim result = Frame({directionRaster, sourceRaster})
            Dim fdr = GridOf(directionRaster, result), sources = GridOf(sourceRaster, result)
            Dim state(result.Rows - 1, result.Columns - 1) As Byte ' 0 open, 1 on the path being followed, 2 done
            For r0 As Integer = 0 To result.Rows - 1
                For c0 As Integer = 0 To result.Columns - 1
                    Dim path As New List(Of Tuple(Of Integer, Integer))
                    Dim r = r0, c = c0, nr, nc As Integer, value = Double.NaN
                    Do
                        If state(r, c) = 2 Then value = result.Values(r, c) : Exit Do
                        If state(r, c) = 1 Then Exit Do
                        If Not Double.IsNaN(sources.Values(r, c)) Then value = sources.Values(r, c)
                        path.Add(Tuple.Create(r, c))
                        state(r, c) = 1
                        If Not Double.IsNaN(value) OrElse Not FlowsTo(fdr, r, c, nr, nc) Then Exit Do
                        r = nr : c = nc
                    Loop
                    For Each cell In path
                        result.Values(cell.Item1, cell.Item2) = value
                        state(cell.Item1, cell.Item2) = 2
                    Next
                Next
            Next
            Return Masked(result)
        End Function

        ''' <summary>
        ''' The length of each cell's D8 flow path: downstream to where it leaves the grid, or
        ''' upstream to the farthest cell draining to it; a diagonal step is the cell size times
        ''' the square root of 2, each step weighted by the weight of the cell it leaves.
        ''' </summary>
        Public Function FlowLength(ByVal directionRaster As IGeoDataset, ByVal downstream As Boolean, Optional ByVal weightRaster As Object = Nothing) As IGeoDataset Implements IHydrologyOp.FlowLength
            If TypeOf weightRaster Is Reflection.Missing OrElse TypeOf weightRaster Is DBNull Then weightRaster = Nothing
            Dim result = Frame(If(weightRaster Is Nothing, {CObj(directionRaster)}, {directionRaster, weightRaster}))
            Dim fdr = GridOf(directionRaster, result)
            Dim weight = If(weightRaster Is Nothing, Nothing, GridOf(weightRaster, result))
            Dim stepOf = Function(r As Integer, c As Integer, nr As Integer, nc As Integer) result.CellSize * If(r <> nr AndAlso c <> nc, Math.Sqrt(2), 1) * If(weight Is Nothing, 1, weight.Values(r, c))
            Dim nextRow, nextColumn As Integer
            If downstream Then
                Dim done(result.Rows - 1, result.Columns - 1) As Boolean
                For r0 As Integer = 0 To result.Rows - 1
                    For c0 As Integer = 0 To result.Columns - 1
                        If Double.IsNaN(fdr.Values(r0, c0)) Then Continue For
                        Dim path As New List(Of Tuple(Of Integer, Integer))
                        Dim onPath As New HashSet(Of Integer)
                        Dim r = r0, c = c0, length = 0.0
                        Do
                            path.Add(Tuple.Create(r, c))
                            If done(r, c) Then length = result.Values(r, c) : Exit Do
                            If Not onPath.Add(r * result.Columns + c) OrElse Not FlowsTo(fdr, r, c, nextRow, nextColumn) Then Exit Do
                            r = nextRow : c = nextColumn
                        Loop
                        ' Back up the path (which may end on a cell already known), adding each step to the length below it.
                        For i As Integer = path.Count - 1 To 0 Step -1
                            Dim cell = path(i)
                            If done(cell.Item1, cell.Item2) Then Continue For
                            If i < path.Count - 1 Then length += stepOf(cell.Item1, cell.Item2, path(i + 1).Item1, path(i + 1).Item2)
                            result.Values(cell.Item1, cell.Item2) = length
                            done(cell.Item1, cell.Item2) = True
                        Next
                    Next
                Next
            Else
                ' Cells without inflow start at 0; a cell is final once all cells draining to it are.
                Dim inflow(result.Rows - 1, result.Columns - 1) As Integer
                For r As Integer = 0 To result.Rows - 1
                    For c As Integer = 0 To result.Columns - 1
                        If FlowsTo(fdr, r, c, nextRow, nextColumn) Then inflow(nextRow, nextColumn) += 1
                    Next
                Next
                Dim ready As New Queue(Of Tuple(Of Integer, Integer))
                For r As Integer = 0 To result.Rows - 1
                    For c As Integer = 0 To result.Columns - 1
                        If Not Double.IsNaN(fdr.Values(r, c)) AndAlso inflow(r, c) = 0 Then result.Values(r, c) = 0 : ready.Enqueue(Tuple.Create(r, c))
                    Next
                Next
                While ready.Count > 0
                    Dim cell = ready.Dequeue()
                    If Not FlowsTo(fdr, cell.Item1, cell.Item2, nextRow, nextColumn) Then Continue While
                    Dim length = result.Values(cell.Item1, cell.Item2) + stepOf(cell.Item1, cell.Item2, nextRow, nextColumn)
                    If Double.IsNaN(result.Values(nextRow, nextColumn)) OrElse length > result.Values(nextRow, nextColumn) Then result.Values(nextRow, nextColumn) = length
                    inflow(nextRow, nextColumn) -= 1
                    If inflow(nextRow, nextColumn) = 0 Then ready.Enqueue(Tuple.Create(nextRow, nextColumn))
                End While
                ' Cells on a loop never become final.
                For r As Integer = 0 To result.Rows - 1
                    For c As Integer = 0 To result.Columns - 1
                        If inflow(r, c) > 0 Then result.Values(r, c) = Double.NaN
                    Next
                Next
            End If
            Return Masked(result)
        End Function
    End Class

    Public Class RasterHydrologyOpClass
        Inherits RasterHydrologyOp
    End Class

    Public Class RasterZonalOp
        Inherits ESRI.ArcGIS.GeoAnalyst.RasterOperator
        Implements IZonalOp

        ''' <summary>The value cells of each zone; a zone with a NoData value cell is marked when NoData is not ignored.</summary>
        Private Function ZoneValues(ByVal zoneDataset As IGeoDataset, ByVal valueRaster As IGeoDataset, ByVal ignoreNoData As Boolean, ByRef zoneGrid As RasterDataset) As Dictionary(Of Double, List(Of Double))
            zoneGrid = Frame({zoneDataset, valueRaster})
            Dim values = GridOf(valueRaster, zoneGrid)
            zoneGrid = GridOf(zoneDataset, zoneGrid)
            Dim result As New Dictionary(Of Double, List(Of Double))
            Dim spoiled As New HashSet(Of Double)
            For r As Integer = 0 To zoneGrid.Rows - 1
                For c As Integer = 0 To zoneGrid.Columns - 1
                    Dim zone = zoneGrid.Values(r, c)
                    If Double.IsNaN(zone) Then Continue For
                    If Not result.ContainsKey(zone) Then result(zone) = New List(Of Double)
                    If Double.IsNaN(values.Values(r, c)) Then
                        spoiled.Add(zone)
                    Else
                        result(zone).Add(values.Values(r, c))
                    End If
                Next
            Next
            If Not ignoreNoData Then
                For Each zone In spoiled
                    result(zone).Clear()
                Next
            End If
            Return result
        End Function

        Private Shared Function Statistic(ByVal values As List(Of Double), ByVal kind As ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisStatisticsEnum) As Double
            If values.Count = 0 Then Return Double.NaN
            Dim counts = values.GroupBy(Function(v) v).OrderBy(Function(g) g.Key).ToList()
            Select Case kind
                Case ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMean : Return values.Average()
                Case ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMajority : Return counts.First(Function(g) g.Count() = counts.Max(Function(x) x.Count())).Key
                Case ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMinority : Return counts.First(Function(g) g.Count() = counts.Min(Function(x) x.Count())).Key
                Case ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum : Return values.Max()
                Case ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMinimum : Return values.Min()
                Case ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMedian : Return values.OrderBy(Function(v) v).ElementAt((values.Count - 1) \ 2)
                Case ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsRange : Return values.Max() - values.Min()
                Case ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsStd
                    Dim mean = values.Average()
                    Return Math.Sqrt(values.Sum(Function(v) (v - mean) * (v - mean)) / values.Count)
                Case ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsSum : Return values.Sum()
                Case ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsVariety : Return counts.Count
                Case Else : Throw New ArgumentException("Unknown zonal statistic " & CInt(kind) & ".")
            End Select
        End Function

        ''' <summary>Each zone cell takes the statistic of the value cells of its zone.</summary>
        Public Function ZonalStatistics(ByVal zoneDataset As IGeoDataset, ByVal valueRaster As IGeoDataset, ByVal statisticsType As ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisStatisticsEnum, Optional ByVal ignoreNoData As Boolean = True) As IGeoDataset Implements IZonalOp.ZonalStatistics
            Dim zoneGrid As RasterDataset = Nothing
            Dim stats = ZoneValues(zoneDataset, valueRaster, ignoreNoData, zoneGrid).ToDictionary(Function(z) z.Key, Function(z) Statistic(z.Value, statisticsType))
            Dim result = zoneGrid.Blank()
            For r As Integer = 0 To result.Rows - 1
                For c As Integer = 0 To result.Columns - 1
                    If Not Double.IsNaN(zoneGrid.Values(r, c)) Then result.Values(r, c) = stats(zoneGrid.Values(r, c))
                Next
            Next
            Return Masked(result)
        End Function

        ''' <summary>A table in memory with one row per zone that has value cells: VALUE, COUNT, AREA, MIN, MAX, RANGE, MEAN, STD, SUM.</summary>
        Public Function ZonalStatisticsAsTable(ByVal zoneDataset As IGeoDataset, ByVal valueRaster As IGeoDataset, Optional ByVal ignoreNoData As Boolean = True) As ITable Implements IZonalOp.ZonalStatisticsAsTable
            Dim zoneGrid As RasterDataset = Nothing
            Dim zones = ZoneValues(zoneDataset, valueRaster, ignoreNoData, zoneGrid)
            Dim fields As New Fields()
            fields.AddField(New Field() With {.Name = "VALUE", .Type = esriFieldType.esriFieldTypeInteger})
            fields.AddField(New Field() With {.Name = "COUNT", .Type = esriFieldType.esriFieldTypeInteger})
            Dim columns = {"AREA", "MIN", "MAX", "RANGE", "MEAN", "STD", "SUM"}
            For Each name In columns
                fields.AddField(New Field() With {.Name = name, .Type = esriFieldType.esriFieldTypeDouble})
            Next
            ' The table is kept in a folder, as the host writes it into the analysis workspace.
            Dim ws = CType(New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory().OpenFromFile(IO.Path.Combine(IO.Path.GetTempPath(), "RasterZonal"), 0), IFeatureWorkspace)
            Dim table = ws.CreateTable("ZonalStats" & Threading.Interlocked.Increment(s_count), fields, Nothing, Nothing, "")
            For Each zone In zones.Where(Function(z) z.Value.Count > 0).OrderBy(Function(z) z.Key)
                Dim row = table.CreateRow()
                Dim cells = zone.Value
                Dim values = {cells.Count * zoneGrid.CellSize * zoneGrid.CellSize, cells.Min(), cells.Max(), cells.Max() - cells.Min(), cells.Average(),
                              Statistic(cells, ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsStd), cells.Sum()}
                row.Value(table.FindField("VALUE")) = CInt(zone.Key)
                row.Value(table.FindField("COUNT")) = cells.Count
                For i As Integer = 0 To columns.Length - 1
                    row.Value(table.FindField(columns(i))) = values(i)
                Next
                row.Store()
            Next
            Return table
        End Function

        Private Shared s_count As Integer
    End Class

    Public Class RasterZonalOpClass
        Inherits RasterZonalOp
    End Class

    ''' <summary>Cell-by-cell arithmetic and comparisons; NoData in either input gives NoData, a comparison gives 1 or 0.</summary>
    Public Class RasterMathOps
        Inherits ESRI.ArcGIS.GeoAnalyst.RasterOperator
        Implements IMathOp, ILogicalOp

        Public Function Minus(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements IMathOp.Minus
            Return Local(Function(v) v(0) - v(1), geoDataset1, geoDataset2)
        End Function

        Private Function Compare(ByVal a As IGeoDataset, ByVal b As IGeoDataset, ByVal test As Func(Of Double, Double, Boolean)) As IGeoDataset
            Return Local(Function(v) If(Double.IsNaN(v(0)) OrElse Double.IsNaN(v(1)), Double.NaN, If(test(v(0), v(1)), 1.0, 0.0)), a, b)
        End Function

        Public Function GreaterThan(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements ILogicalOp.GreaterThan
            Return Compare(geoDataset1, geoDataset2, Function(a, b) a > b)
        End Function

        Public Function LessThanEqual(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements ILogicalOp.LessThanEqual
            Return Compare(geoDataset1, geoDataset2, Function(a, b) a <= b)
        End Function

        Public Function NotEqual(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements ILogicalOp.NotEqual
            Return Compare(geoDataset1, geoDataset2, Function(a, b) a <> b)
        End Function
    End Class

    Public Class RasterMathOpsClass
        Inherits RasterMathOps
    End Class

    Public Class RasterExtractionOp
        Inherits ESRI.ArcGIS.GeoAnalyst.RasterOperator
        Implements IExtractionOp

        ''' <summary>Keeps the cells under the points (selectInside) or all other cells; the rest are NoData.</summary>
        Public Function Points(ByVal inRaster As IGeoDataset, ByVal inPoints As IPointCollection, ByVal selectInside As Boolean) As IGeoDataset Implements IExtractionOp.Points
            Dim result = Frame({inRaster})
            Dim source = GridOf(inRaster, result)
            Dim hit(result.Rows - 1, result.Columns - 1) As Boolean
            Dim row, column As Integer
            For i As Integer = 0 To inPoints.PointCount - 1
                result.CellOf(inPoints.Point(i).X, inPoints.Point(i).Y, row, column)
                If row >= 0 Then hit(row, column) = True
            Next
            For r As Integer = 0 To result.Rows - 1
                For c As Integer = 0 To result.Columns - 1
                    If hit(r, c) = selectInside Then result.Values(r, c) = source.Values(r, c)
                Next
            Next
            Return Masked(result)
        End Function
    End Class

    Public Class RasterExtractionOpClass
        Inherits RasterExtractionOp
    End Class

    Public Class RasterDistanceOp
        Inherits ESRI.ArcGIS.GeoAnalyst.RasterOperator
        Implements IDistanceOp

        ''' <summary>
        ''' From each cell center to the nearest source cell center (a cell with data): the distance,
        ''' the direction toward the source (degrees clockwise from north, 0 on a source) and the
        ''' source's value (or that of valueRaster there), as bands in that order of those asked
        ''' for; NoData beyond maxDistance.
        ''' </summary>
        Public Function EucDistanceFull(ByVal sourceData As IGeoDataset, ByVal createDistance As Boolean, ByVal createDirection As Boolean, ByVal createAllocation As Boolean, Optional ByVal valueRaster As Object = Nothing, Optional ByVal maxDistance As Object = Nothing) As IGeoDataset Implements IDistanceOp.EucDistanceFull
            If Not (createDistance OrElse createDirection OrElse createAllocation) Then Throw New ArgumentException("EucDistanceFull: no output asked for.")
            Dim frame = Me.Frame({sourceData})
            Dim sources = GridOf(sourceData, frame)
            Dim values = If(valueRaster Is Nothing OrElse TypeOf valueRaster Is Reflection.Missing OrElse TypeOf valueRaster Is DBNull, sources, GridOf(valueRaster, frame))
            Dim limit = If(maxDistance IsNot Nothing AndAlso Not TypeOf maxDistance Is String AndAlso IsNumeric(maxDistance) AndAlso CDbl(maxDistance) > 0, CDbl(maxDistance), Double.PositiveInfinity)
            Dim cells As New List(Of Tuple(Of Integer, Integer))
            For r As Integer = 0 To frame.Rows - 1
                For c As Integer = 0 To frame.Columns - 1
                    If Not Double.IsNaN(sources.Values(r, c)) Then cells.Add(Tuple.Create(r, c))
                Next
            Next
            Dim distance = frame.Blank(), direction = frame.Blank(), allocation = frame.Blank()
            For r As Integer = 0 To frame.Rows - 1
                For c As Integer = 0 To frame.Columns - 1
                    Dim best As Tuple(Of Integer, Integer) = Nothing, bestDistance = Double.PositiveInfinity
                    For Each s In cells
                        Dim d = frame.CellSize * Math.Sqrt((s.Item1 - r) * (s.Item1 - r) + (s.Item2 - c) * (s.Item2 - c))
                        If d < bestDistance Then best = s : bestDistance = d
                    Next
                    If best Is Nothing OrElse bestDistance > limit Then Continue For
                    distance.Values(r, c) = bestDistance
                    Dim azimuth = Math.Atan2(best.Item2 - c, r - best.Item1) * 180 / Math.PI
                    direction.Values(r, c) = If(bestDistance = 0, 0, If(azimuth <= 0, azimuth + 360, azimuth))
                    allocation.Values(r, c) = values.Values(best.Item1, best.Item2)
                Next
            Next
            Dim bands = {Tuple.Create(createDistance, distance), Tuple.Create(createDirection, direction), Tuple.Create(createAllocation, allocation)}.Where(Function(b) b.Item1).Select(Function(b) Masked(b.Item2)).ToList()
            bands(0).MoreBands.AddRange(bands.Skip(1))
            Return bands(0)
        End Function

        ''' <summary>
        ''' From each source (the points of a point collection, or the cells with data of a raster
        ''' input) the path along the D8 directions of the back-link raster, through the cell
        ''' centers until it leaves the grid: one polyline per source.
        ''' </summary>
        Public Function CostPathAsPolyline(ByVal sourceData As Object, ByVal distanceRaster As IGeoDataset, ByVal backlinkRaster As IGeoDataset) As IGeoDataset Implements IDistanceOp.CostPathAsPolyline
            ' The back-link codes are read as the D8 flow codes 1, 2, 4, 8, 16, 32, 64 and 128.
            ' ArcObjects cost back-link rasters instead use 0 for a source and 1 to 8 for the
            ' eight neighbours, clockwise from east. In this stub, 1 and 2 lead to the same
            ' neighbours as in ArcObjects. A cell coded 3, 5, 6 or 7 ends the path. Code 4 leads
            ' south instead of south-west, and code 8 leads south-west instead of north-east.
            Dim links = NativeGrid(backlinkRaster)
            Dim starts As New List(Of Tuple(Of Integer, Integer))
            Dim row, column As Integer
            If TypeOf sourceData Is IPointCollection Then
                Dim points = CType(sourceData, IPointCollection)
                For i As Integer = 0 To points.PointCount - 1
                    links.CellOf(points.Point(i).X, points.Point(i).Y, row, column)
                    If row >= 0 Then starts.Add(Tuple.Create(row, column))
                Next
            ElseIf TypeOf sourceData Is IPoint Then
                links.CellOf(CType(sourceData, IPoint).X, CType(sourceData, IPoint).Y, row, column)
                If row >= 0 Then starts.Add(Tuple.Create(row, column))
            Else
                Dim sources = GridOf(sourceData, links)
                For r As Integer = 0 To links.Rows - 1
                    For c As Integer = 0 To links.Columns - 1
                        If Not Double.IsNaN(sources.Values(r, c)) Then starts.Add(Tuple.Create(r, c))
                    Next
                Next
            End If
            Dim result As New RasterPathBag() With {.SpatialReference = links.SpatialReference}
            For Each start In starts
                Dim line As New Polyline() With {.SpatialReference = links.SpatialReference}
                Dim visited As New HashSet(Of Integer)
                Dim r = start.Item1, c = start.Item2
                Do
                    line.AddPoint(New Point(links.CenterX(c), links.CenterY(r)))
                    If Not visited.Add(r * links.Columns + c) OrElse Not FlowsTo(links, r, c, row, column) Then Exit Do
                    r = row : c = column
                Loop
                If line.PointCount > 1 Then result.AddGeometry(line)
            Next
            Return result
        End Function
    End Class

    Public Class RasterDistanceOpClass
        Inherits RasterDistanceOp
    End Class

    ''' <summary>The paths a distance operator traces: a bag of polylines that is also a dataset.</summary>
    Public Class RasterPathBag
        Inherits GeometryBag
        Implements IGeoDataset

        Private ReadOnly Property DatasetExtent() As IEnvelope Implements IGeoDataset.Extent
            Get
                Return Envelope
            End Get
        End Property

        Private ReadOnly Property DatasetSpatialReference() As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return SpatialReference
            End Get
        End Property
    End Class

    Public Class RasterConditionalOp
        Inherits ESRI.ArcGIS.GeoAnalyst.RasterOperator
        Implements IConditionalOp

        ''' <summary>Where the condition is not 0 the true raster's value, where it is 0 the false raster's (NoData without one); NoData where the condition has none.</summary>
        Public Function Con(ByVal conditionalRaster As IRaster, ByVal trueRaster As IGeoDataset, Optional ByVal falseRaster As Object = Nothing) As IGeoDataset Implements IConditionalOp.Con
            Return Local(Function(v) If(Double.IsNaN(v(0)), Double.NaN, If(v(0) <> 0, v(1), v(2))), conditionalRaster, trueRaster, falseRaster)
        End Function

        ''' <summary>NoData where the condition is not 0 (or has no data), elsewhere the false raster's value.</summary>
        Public Function SetNull(ByVal conditionalRaster As IGeoDataset, ByVal falseRaster As IGeoDataset) As IGeoDataset Implements IConditionalOp.SetNull
            Return Local(Function(v) If(Double.IsNaN(v(0)) OrElse v(0) <> 0, Double.NaN, v(1)), conditionalRaster, falseRaster)
        End Function
    End Class

    Public Class RasterConditionalOpClass
        Inherits RasterConditionalOp
    End Class

End Namespace
