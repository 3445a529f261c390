Namespace HECGeoHMS9
Partial Public Class SubbasinDivideTool

    ''' <summary>Hands the document's active-view and maps changes to this tool's handlers.</summary>
    Private Sub RerouteEvents()
        ' Each delegate is kept in a field so that RemoveHandler can later be given the same
        ' instance. m_doc must already be set before this runs.
        mxDoc_ActiveViewChangedEvt = New ESRI.ArcGIS.ArcMapUI.IDocumentEvents_ActiveViewChangedEventHandler(AddressOf MxDoc_ActiveViewChanged)
        AddHandler CType(m_doc, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).ActiveViewChanged, mxDoc_ActiveViewChangedEvt
        mxDoc_MapsChangeEvt = New ESRI.ArcGIS.ArcMapUI.IDocumentEvents_MapsChangedEventHandler(AddressOf MxDoc_MapsChanged)
        AddHandler CType(m_doc, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).MapsChanged, mxDoc_MapsChangeEvt
    End Sub

End Class
End Namespace
