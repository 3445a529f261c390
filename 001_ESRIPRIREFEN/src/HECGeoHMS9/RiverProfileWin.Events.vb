Namespace HECGeoHMS9
Partial Public Class RiverProfileWin

    Private m_dockWinForm As frmProfileWin
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_mxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_mxDocument As ESRI.ArcGIS.ArcMapUI.MxDocument
    Private m_map As ESRI.ArcGIS.Carto.Map
    Private m_pageLayout As ESRI.ArcGIS.Carto.PageLayout

    ''' <summary>
    ''' Hooks the document's new, open and maps-changed events, the focus map's selection changes
    ''' and the page layout's focus-map changes, for the objects OnCreate cached.
    ''' </summary>
    Private Sub SetupEvents()
        AddHandler DirectCast(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).NewDocument, AddressOf DNewDocE
        AddHandler DirectCast(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).OpenDocument, AddressOf DOpenDocE
        AddHandler DirectCast(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).MapsChanged, AddressOf DMapsChangedE
        AddHandler DirectCast(m_map, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
        AddHandler DirectCast(m_pageLayout, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).FocusMapChanged, AddressOf DFocusMapChangedE
    End Sub

    Private Sub DNewDocE()
        OnNewOpenDoc()
    End Sub

    Private Sub DOpenDocE()
        OnNewOpenDoc()
    End Sub

    Private Sub DMapsChangedE()
        OnMapsChanged()
    End Sub

    Private Sub DSelChangedE()
        OnSelectionChanged()
    End Sub

    ''' <summary>Another data frame became the focus map: its selection changes are hooked as after a change of maps.</summary>
    Private Sub DFocusMapChangedE()
        OnMapsChanged()
    End Sub

End Class
End Namespace
