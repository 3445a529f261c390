' Stand-in for the host's page layout object (ESRI.ArcGIS.Carto.PageLayout): the layout view of the
' document, which tells its listeners when another map becomes the focus map.
Namespace ESRI.ArcGIS.Carto

    Public Class PageLayout
        Implements ESRI.ArcGIS.ArcMapUI.IPageLayout, IActiveViewEvents_Event

        Public Event SelectionChanged() Implements IActiveViewEvents_Event.SelectionChanged
        Public Event FocusMapChanged() Implements IActiveViewEvents_Event.FocusMapChanged

        ''' <summary>Called by the document when its focus map changes.</summary>
        Public Sub OnFocusMapChanged()
            RaiseEvent FocusMapChanged()
        End Sub
    End Class

End Namespace
