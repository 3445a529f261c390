' Stand-in for the host's raster analysis environment (ESRI.ArcGIS.GeoAnalyst): cell size, extent,
' mask, output workspace and spatial reference, and the default environment that operators use.
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.GeoAnalyst

    Public Class RasterAnalysis
        Implements IRasterAnalysisEnvironment

        Private Shared ReadOnly Defaults As New Stack(Of RasterAnalysis)
        Private m_cellSize As Double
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

        ''' <summary>The cell size: a number, or the cell size of a raster.</summary>
        Public Sub SetCellSize(ByVal envType As esriRasterEnvSettingEnum, Optional ByVal cellSizeProvider As Object = Nothing) Implements IRasterAnalysisEnvironment.SetCellSize
            If TypeOf cellSizeProvider Is RasterDataset Then
                m_cellSize = CType(cellSizeProvider, RasterDataset).CellSize
            ElseIf cellSizeProvider IsNot Nothing Then
                m_cellSize = CDbl(cellSizeProvider)
            End If
        End Sub

        Public Sub GetCellSize(ByRef envType As esriRasterEnvSettingEnum, ByRef cellSize As Object) Implements IRasterAnalysisEnvironment.GetCellSize
            envType = esriRasterEnvSettingEnum.esriRasterEnvValue
            cellSize = m_cellSize
        End Sub

        Public ReadOnly Property CellSize() As Double
            Get
                Return m_cellSize
            End Get
        End Property

        ''' <summary>The extent: an envelope or the extent of a dataset.</summary>
        Public Sub SetExtent(ByVal envType As esriRasterEnvSettingEnum, Optional ByVal extentProvider As Object = Nothing, Optional ByVal snapRasterData As Object = Nothing) Implements IRasterAnalysisEnvironment.SetExtent
            If TypeOf extentProvider Is IEnvelope Then
                m_extent = CType(extentProvider, IEnvelope)
            ElseIf TypeOf extentProvider Is IGeoDataset Then
                m_extent = CType(extentProvider, IGeoDataset).Extent
            End If
        End Sub

        Public Sub GetExtent(ByRef envType As esriRasterEnvSettingEnum, ByRef extent As IEnvelope) Implements IRasterAnalysisEnvironment.GetExtent
            envType = esriRasterEnvSettingEnum.esriRasterEnvValue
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
            m_cellSize = 0
            m_extent = Nothing
            Mask = Nothing
            OutWorkspace = Nothing
            OutSpatialReference = Nothing
        End Sub
    End Class

    Public Class RasterAnalysisClass
        Inherits RasterAnalysis
    End Class

End Namespace
