' Stand-in for the host's ESRI.ArcGIS.ArcMapUI: the map application and its document. The document
' object itself is made by the host program (stubs/DesktopHost).
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework

Namespace ESRI.ArcGIS.ArcMapUI

    Public Interface IMxApplication
        ReadOnly Property Display() As IAppDisplay
    End Interface

    Public Interface IAppDisplay
        ReadOnly Property FocusScreen() As ESRI.ArcGIS.Display.IScreenDisplay
    End Interface

    Public Interface IMxDocument
        Property FocusMap() As IMap
        Property ActiveView() As IActiveView
        ReadOnly Property Maps() As IMaps
        ReadOnly Property PageLayout() As IPageLayout
        Property SearchTolerance() As Double
        Sub UpdateContents()
    End Interface

    ''' <summary>The map document object, with its document and map-document contracts.</summary>
    Public Interface MxDocument
        Inherits IMxDocument, IDocument
    End Interface

    Public Interface IMaps
        ReadOnly Property Count() As Integer
        ReadOnly Property Item(ByVal index As Integer) As IMap
        Sub Add(ByVal map As IMap)
        Sub Remove(ByVal map As IMap)
    End Interface

    ''' <summary>
    ''' Has no members in this stub, unlike the ArcObjects page layout, which has members for its
    ''' page and for zooming.
    ''' </summary>
    Public Interface IPageLayout
    End Interface

    Public Interface ITableWindow
        Inherits IDataWindow
        ReadOnly Property TableControl() As ITableControl
    End Interface

    Public Interface ITableView
        Property Table() As ESRI.ArcGIS.Geodatabase.ITable
    End Interface

    Public Interface ITableControl
        Sub RemoveAndReloadCache()
        Sub EditChanged()
        Sub Redraw()
    End Interface

    ''' <summary>A view of a table's rows; the host shows no table grid, so reloading and redrawing do nothing.</summary>
    Public Class TableView
        Implements ITableView, ITableControl

        Public Property Table() As ESRI.ArcGIS.Geodatabase.ITable Implements ITableView.Table

        Public Sub RemoveAndReloadCache() Implements ITableControl.RemoveAndReloadCache
        End Sub

        Public Sub EditChanged() Implements ITableControl.EditChanged
        End Sub

        Public Sub Redraw() Implements ITableControl.Redraw
        End Sub
    End Class

    Public Interface IDocumentEvents_Event
        Event NewDocument As IDocumentEvents_NewDocumentEventHandler
        Event OpenDocument As IDocumentEvents_OpenDocumentEventHandler
        Event MapsChanged As IDocumentEvents_MapsChangedEventHandler
        Event ActiveViewChanged As IDocumentEvents_ActiveViewChangedEventHandler
    End Interface

    Public Delegate Sub IDocumentEvents_NewDocumentEventHandler()
    Public Delegate Sub IDocumentEvents_OpenDocumentEventHandler()
    Public Delegate Sub IDocumentEvents_MapsChangedEventHandler()
    Public Delegate Sub IDocumentEvents_ActiveViewChangedEventHandler()

End Namespace
