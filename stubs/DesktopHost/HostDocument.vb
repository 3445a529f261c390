' Part of the host stand-in: the map document. It holds one map (the focus map), the path it is
' saved under, and the command bars through which code finds commands by ID.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem

Public Class HostDocument
    Implements IDocument, IMxDocument, MxDocument, IMaps, IDocumentEvents_Event

    Private ReadOnly m_maps As New List(Of IMap)
    Private m_focusMap As IMap
    Private ReadOnly m_pageLayout As New PageLayout()

    ''' <summary>The file the document is saved in, or "" while it has never been saved.</summary>
    Public Property FilePath() As String = ""
    Public Property Title() As String = "Untitled" Implements IDocument.Title
    Public Property SearchTolerance() As Double = 1 Implements IMxDocument.SearchTolerance
    Public Property CommandBars() As ICommandBars Implements IDocument.CommandBars

    Public Event NewDocument As IDocumentEvents_NewDocumentEventHandler Implements IDocumentEvents_Event.NewDocument
    Public Event OpenDocument As IDocumentEvents_OpenDocumentEventHandler Implements IDocumentEvents_Event.OpenDocument
    Public Event MapsChanged As IDocumentEvents_MapsChangedEventHandler Implements IDocumentEvents_Event.MapsChanged
    Public Event ActiveViewChanged As IDocumentEvents_ActiveViewChangedEventHandler Implements IDocumentEvents_Event.ActiveViewChanged

    Public Sub New()
        Add(New Map())
    End Sub

    Public Property FocusMap() As IMap Implements IMxDocument.FocusMap
        Get
            Return m_focusMap
        End Get
        Set(ByVal value As IMap)
            m_focusMap = value
            m_pageLayout.OnFocusMapChanged()
            RaiseEvent ActiveViewChanged()
        End Set
    End Property

    Public Property ActiveView() As IActiveView Implements IMxDocument.ActiveView
        Get
            Return CType(m_focusMap, IActiveView)
        End Get
        Set(ByVal value As IActiveView)
            FocusMap = CType(value, IMap)
        End Set
    End Property

    Public ReadOnly Property Maps() As IMaps Implements IMxDocument.Maps
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property PageLayout() As IPageLayout Implements IMxDocument.PageLayout
        Get
            Return m_pageLayout
        End Get
    End Property

    Public Sub UpdateContents() Implements IMxDocument.UpdateContents
    End Sub

    Public ReadOnly Property Count() As Integer Implements IMaps.Count
        Get
            Return m_maps.Count
        End Get
    End Property

    Public ReadOnly Property Item(ByVal index As Integer) As IMap Implements IMaps.Item
        Get
            Return m_maps(index)
        End Get
    End Property

    Public Sub Add(ByVal map As IMap) Implements IMaps.Add
        m_maps.Add(map)
        If m_focusMap Is Nothing Then m_focusMap = map
        RaiseEvent MapsChanged()
    End Sub

    Public Sub Remove(ByVal map As IMap) Implements IMaps.Remove
        m_maps.Remove(map)
        If m_focusMap Is map Then m_focusMap = If(m_maps.Count > 0, m_maps(0), Nothing)
        RaiseEvent MapsChanged()
    End Sub

    ''' <summary>
    ''' Adds data named on the command line to the focus map: a shapefile or a feature class inside
    ''' a geodatabase (path.gdb/Name) as a feature layer, every feature class of a geodatabase, or an
    ''' ASCII grid as a raster layer.
    ''' </summary>
    Public Sub AddData(ByVal path As String)
        Dim extension As String = IO.Path.GetExtension(path).ToLowerInvariant()
        If extension = ".asc" Then
            Dim raster As New RasterLayer()
            raster.CreateFromFilePath(path)
            m_focusMap.AddLayer(raster)
        ElseIf extension = ".gdb" OrElse extension = ".mdb" Then
            Dim datasets = ESRI.ArcGIS.Geodatabase.WorkspaceFactoryBase.OpenPath(path).Datasets(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureClass)
            Dim dataset = datasets.Next()
            Do While dataset IsNot Nothing
                m_focusMap.AddLayer(New FeatureLayer() With {.FeatureClass = CType(dataset, ESRI.ArcGIS.Geodatabase.IFeatureClass)})
                dataset = datasets.Next()
            Loop
        Else
            Dim folder As String = IO.Path.GetDirectoryName(path)
            Dim workspace = CType(ESRI.ArcGIS.Geodatabase.WorkspaceFactoryBase.OpenPath(folder), ESRI.ArcGIS.Geodatabase.IFeatureWorkspace)
            m_focusMap.AddLayer(New FeatureLayer() With {.FeatureClass = workspace.OpenFeatureClass(IO.Path.GetFileNameWithoutExtension(path))})
        End If
    End Sub

    ''' <summary>Writes the document: the data source of each layer of the focus map, one per line.</summary>
    Public Sub Save(ByVal path As String)
        Dim sources As New List(Of String)
        For i As Integer = 0 To m_focusMap.LayerCount - 1
            Dim dataset = TryCast(m_focusMap.Layer(i), ESRI.ArcGIS.Geodatabase.IDataset)
            sources.Add(m_focusMap.Layer(i).Name & vbTab & If(dataset Is Nothing OrElse dataset.Workspace Is Nothing, "", dataset.Workspace.PathName))
        Next
        IO.File.WriteAllLines(path, sources)
        FilePath = path
        Title = IO.Path.GetFileName(path)
    End Sub

End Class
