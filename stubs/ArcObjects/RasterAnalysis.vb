' Stand-in for the host's raster analysis environment (ESRI.ArcGIS.GeoAnalyst): cell size, extent
' (snapped to the cells of a raster), mask, output workspace and spatial reference, and the default
' environment that operators fall back on. Also the one helper that turns any raster input (a grid,
' raster layer or band, a feature class descriptor, feature class or layer, a number) into a grid on
' the cells an operator writes.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.GeoAnalyst

    Public Class RasterAnalysis
        Implements IRasterAnalysisEnvironment

        Private Shared ReadOnly Defaults As New Stack(Of RasterAnalysis)
        ' A setting type of 0 means "not set here": the default environment's applies.
        Private m_cellSizeType As esriRasterEnvSettingEnum
        Private m_cellSize As Double
        Private m_extentType As esriRasterEnvSettingEnum
        Private m_extent As IEnvelope

        Public Property Mask() As IGeoDataset Implements IRasterAnalysisEnvironment.Mask
        Public Property OutSpatialReference() As ISpatialReference Implements IRasterAnalysisEnvironment.OutSpatialReference
        Public Property OutWorkspace() As IWorkspace Implements IRasterAnalysisEnvironment.OutWorkspace

        ''' <summary>The environment operators use when they are not given one: the last made default.</summary>
        Public Shared ReadOnly Property Current() As RasterAnalysis
            Get
                Return If(Defaults.Count = 0, New RasterAnalysis(), Defaults.Peek())
            End Get
        End Property

        ''' <summary>The default environment, where it is another one than this.</summary>
        Private ReadOnly Property Fallback() As RasterAnalysis
            Get
                Dim d = Current
                Return If(d Is Me, New RasterAnalysis(), d)
            End Get
        End Property

        ''' <summary>The cell size: a number, the cell size of a raster, or (no value) the largest or smallest of the inputs'.</summary>
        Public Sub SetCellSize(ByVal envType As esriRasterEnvSettingEnum, Optional ByVal cellSizeProvider As Object = Nothing) Implements IRasterAnalysisEnvironment.SetCellSize
            m_cellSizeType = envType
            m_cellSize = 0
            If cellSizeProvider Is Nothing Then Return
            Dim grid = RasterOf(cellSizeProvider)
            If grid IsNot Nothing Then
                m_cellSize = grid.CellSize
            ElseIf TypeOf cellSizeProvider Is IRasterProps Then
                m_cellSize = CType(cellSizeProvider, IRasterProps).MeanCellSize.X
            Else
                m_cellSize = CDbl(cellSizeProvider)
            End If
        End Sub

        Public Sub GetCellSize(ByRef envType As esriRasterEnvSettingEnum, ByRef cellSize As Object) Implements IRasterAnalysisEnvironment.GetCellSize
            envType = If(m_cellSizeType = 0, esriRasterEnvSettingEnum.esriRasterEnvMaxOf, m_cellSizeType)
            cellSize = m_cellSize
        End Sub

        Public ReadOnly Property CellSize() As Double
            Get
                Return m_cellSize
            End Get
        End Property

        ''' <summary>
        ''' The extent: an envelope or the extent of a dataset, grown outward onto the cell lines of the
        ''' snap raster when one is given; or (no value) the intersection or union of the inputs'.
        ''' </summary>
        Public Sub SetExtent(ByVal envType As esriRasterEnvSettingEnum, Optional ByVal extentProvider As Object = Nothing, Optional ByVal snapRasterData As Object = Nothing) Implements IRasterAnalysisEnvironment.SetExtent
            m_extentType = envType
            m_extent = Nothing
            Dim env As IEnvelope = Nothing
            If TypeOf extentProvider Is IEnvelope Then
                env = CType(extentProvider, IEnvelope)
            ElseIf TypeOf extentProvider Is IGeoDataset Then
                env = CType(extentProvider, IGeoDataset).Extent
            End If
            If env Is Nothing OrElse env.IsEmpty Then Return
            Dim xMin = env.XMin, yMin = env.YMin, xMax = env.XMax, yMax = env.YMax
            Dim snap = RasterOf(snapRasterData)
            If snap IsNot Nothing Then
                Dim s = snap.CellSize, x0 = snap.XLowerLeft, y0 = snap.YLowerLeft
                xMin = x0 + Math.Floor((xMin - x0) / s + 0.000001) * s
                yMin = y0 + Math.Floor((yMin - y0) / s + 0.000001) * s
                xMax = x0 + Math.Ceiling((xMax - x0) / s - 0.000001) * s
                yMax = y0 + Math.Ceiling((yMax - y0) / s - 0.000001) * s
            End If
            m_extent = New Envelope() With {.SpatialReference = env.SpatialReference}
            m_extent.PutCoords(xMin, yMin, xMax, yMax)
        End Sub

        Public Sub GetExtent(ByRef envType As esriRasterEnvSettingEnum, ByRef extent As IEnvelope) Implements IRasterAnalysisEnvironment.GetExtent
            envType = If(m_extentType = 0, esriRasterEnvSettingEnum.esriRasterEnvIntersectionOf, m_extentType)
            extent = m_extent
        End Sub

        Public ReadOnly Property Extent() As IEnvelope
            Get
                Return m_extent
            End Get
        End Property

        Public Sub SetAsNewDefaultEnvironment() Implements IRasterAnalysisEnvironment.SetAsNewDefaultEnvironment
            Defaults.Push(Me)
        End Sub

        Public Sub RestoreToPreviousDefaultEnvironment() Implements IRasterAnalysisEnvironment.RestoreToPreviousDefaultEnvironment
            If Defaults.Count > 0 Then Defaults.Pop()
        End Sub

        Public Sub Reset() Implements IRasterAnalysisEnvironment.Reset
            m_cellSizeType = 0
            m_cellSize = 0
            m_extentType = 0
            m_extent = Nothing
            Mask = Nothing
            OutWorkspace = Nothing
            OutSpatialReference = Nothing
        End Sub

        ''' <summary>The mask of this environment, else of the default one.</summary>
        Friend ReadOnly Property EffectiveMask() As IGeoDataset
            Get
                Return If(Mask, Fallback.Mask)
            End Get
        End Property

        Friend ReadOnly Property EffectiveWorkspace() As IWorkspace
            Get
                Return If(OutWorkspace, Fallback.OutWorkspace)
            End Get
        End Property

        ''' <summary>
        ''' The cells an operation writes: the extent and cell size of this environment, else of the
        ''' default one, else taken from the inputs (by default the intersection of the rasters'
        ''' extents and the largest of their cell sizes; features alone give their extent and a
        ''' 250th of its smaller side).
        ''' </summary>
        Friend Function Frame(ByVal inputs As IEnumerable(Of Object)) As RasterDataset
            Dim grids = inputs.Select(Function(i) RasterOf(i)).Where(Function(g) g IsNot Nothing).ToList()
            Dim features = inputs.Select(Function(i) FeaturesOf(i)).Where(Function(f) f IsNot Nothing).ToList()
            Dim sizeEnv = If(m_cellSizeType <> 0, Me, Fallback)
            Dim extentEnv = If(m_extentType <> 0, Me, Fallback)
            Dim ext = extentEnv.m_extent
            If ext Is Nothing Then
                Dim extents = If(grids.Count > 0, grids.Select(Function(g) g.Extent), features.Select(Function(f) f.Extent)).Where(Function(e) Not e.IsEmpty).ToList()
                If extents.Count = 0 Then Throw New InvalidOperationException("The analysis environment has no extent and the inputs give none.")
                ext = New Envelope()
                ext.PutCoords(extents(0).XMin, extents(0).YMin, extents(0).XMax, extents(0).YMax)
                For Each e In extents.Skip(1)
                    If extentEnv.m_extentType = esriRasterEnvSettingEnum.esriRasterEnvUnionOf Then
                        ext.Union(e)
                    Else
                        ext.PutCoords(Math.Max(ext.XMin, e.XMin), Math.Max(ext.YMin, e.YMin), Math.Min(ext.XMax, e.XMax), Math.Min(ext.YMax, e.YMax))
                    End If
                Next
                If ext.XMax <= ext.XMin OrElse ext.YMax <= ext.YMin Then Throw New InvalidOperationException("The extents of the inputs do not overlap.")
            End If
            Dim size = sizeEnv.m_cellSize
            If size <= 0 Then
                If grids.Count > 0 Then
                    size = If(sizeEnv.m_cellSizeType = esriRasterEnvSettingEnum.esriRasterEnvMinOf, grids.Min(Function(g) g.CellSize), grids.Max(Function(g) g.CellSize))
                Else
                    size = Math.Min(ext.Width, ext.Height) / 250
                End If
            End If
            If Not size > 0 Then Throw New InvalidOperationException("The analysis environment has no cell size and the inputs give none.")
            Dim columns = Math.Max(1, CInt(Math.Ceiling(ext.Width / size - 0.000001)))
            Dim rows = Math.Max(1, CInt(Math.Ceiling(ext.Height / size - 0.000001)))
            Dim sr = If(If(OutSpatialReference, Fallback.OutSpatialReference), If(grids.Select(Function(g) g.SpatialReference).FirstOrDefault(Function(s) s IsNot Nothing), features.Select(Function(f) f.SpatialReference).FirstOrDefault()))
            Return New RasterDataset(columns, rows, ext.XMin, ext.YMax - rows * size, size, sr).Blank()
        End Function

        ''' <summary>Sets NoData wherever the mask (of this environment, else the default's) has none.</summary>
        Friend Function Masked(ByVal grid As RasterDataset) As RasterDataset
            If EffectiveMask Is Nothing Then Return grid
            Dim m = GridOf(EffectiveMask, grid)
            For r As Integer = 0 To grid.Rows - 1
                For c As Integer = 0 To grid.Columns - 1
                    If Double.IsNaN(m.Values(r, c)) Then grid.Values(r, c) = Double.NaN
                Next
            Next
            Return grid
        End Function

        ''' <summary>The grid behind a raster input (a grid, raster layer, band or grid path); Nothing for other inputs.</summary>
        Friend Shared Function RasterOf(ByVal input As Object) As RasterDataset
            If TypeOf input Is RasterDataset Then Return CType(input, RasterDataset)
            If TypeOf input Is IRasterLayer Then Return TryCast(CType(input, IRasterLayer).Raster, RasterDataset)
            If TypeOf input Is IRasterBand Then Return TryCast(CType(input, IRasterBand).RasterDataset, RasterDataset)
            If TypeOf input Is String Then
                Dim path = CStr(input).Replace("\"c, IO.Path.DirectorySeparatorChar)
                If IO.File.Exists(path) OrElse IO.File.Exists(path & ".asc") Then Return RasterDataset.Open(path)
            End If
            Return Nothing
        End Function

        ''' <summary>The features behind a feature input (a descriptor, a feature class or layer, burned by object ID); Nothing for other inputs.</summary>
        Friend Shared Function FeaturesOf(ByVal input As Object) As FeatureClassDescriptor
            If TypeOf input Is FeatureClassDescriptor Then Return CType(input, FeatureClassDescriptor)
            Dim fc = If(TypeOf input Is IFeatureLayer, CType(input, IFeatureLayer).FeatureClass, TryCast(input, IFeatureClass))
            If fc Is Nothing Then Return Nothing
            Dim descriptor As New FeatureClassDescriptor()
            descriptor.Create(fc, Nothing, fc.OIDFieldName)
            Return descriptor
        End Function

        ''' <summary>
        ''' Any raster input as a grid on the given cells: a raster is read at the cell centers,
        ''' features are burned with their field's values, a number fills every cell.
        ''' </summary>
        Friend Shared Function GridOf(ByVal input As Object, ByVal frame As RasterDataset) As RasterDataset
            Dim source = RasterOf(input)
            Dim result = frame.Blank()
            If source IsNot Nothing Then
                If source.SameCells(frame) Then Return source
                Dim row, column As Integer
                For r As Integer = 0 To frame.Rows - 1
                    For c As Integer = 0 To frame.Columns - 1
                        source.CellOf(frame.CenterX(c), frame.CenterY(r), row, column)
                        If row >= 0 Then result.Values(r, c) = source.Values(row, column)
                    Next
                Next
                Return result
            End If
            Dim features = FeaturesOf(input)
            If features IsNot Nothing Then
                features.Burn(result)
                Return result
            End If
            If input IsNot Nothing AndAlso Not TypeOf input Is String AndAlso IsNumeric(input) Then
                For r As Integer = 0 To frame.Rows - 1
                    For c As Integer = 0 To frame.Columns - 1
                        result.Values(r, c) = CDbl(input)
                    Next
                Next
                Return result
            End If
            Throw New ArgumentException("The input " & If(input Is Nothing, "(none)", TypeName(input)) & " is not raster data.")
        End Function
    End Class

    Public Class RasterAnalysisClass
        Inherits RasterAnalysis
    End Class

End Namespace
