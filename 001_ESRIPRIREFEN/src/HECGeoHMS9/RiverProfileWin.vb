' Defines an ArcMap dockable window that shows a profile form and follows the document it lives
' in. OnCreate makes the form, whose handle ChildHWND gives as the window's content and which
' UserData hands back to callers. Then, for an ArcMap hook, it caches the application, document,
' focus map and page layout and hooks their events. On a new or opened document, a change of maps
' or a change of focus map, the handlers compare the cached objects with the current ones, hook
' events on any that changed, and end in OnSelectionChanged.
Option Explicit On
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework

Namespace HECGeoHMS9
<ComClass("3AEF329C-46F1-4252-B480-98D68B151126", "3D379A2B-6D7E-40A7-A418-C9004731B08F", "2D02C30D-6883-4078-A62B-256601D8AF4F")> _
Partial Public Class RiverProfileWin
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef

    '*********************** COM Registration Stuff *******************************
    <ComRegisterFunctionAttribute(), System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Public Overloads Shared Sub OnRegister(ByVal regKey As String)
        ' Adds the class to the ArcMap dockable-window component category so the application can
        ' list it; OnUnRegister takes it out again.
        MxDockableWindows.Register(regKey)
    End Sub
    <ComUnregisterFunctionAttribute(), System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Public Overloads Shared Sub OnUnRegister(ByVal regKey As String)
        MxDockableWindows.Unregister(regKey)
    End Sub
    '******************************************************************************

    Public Sub New()

    End Sub


    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Caption
        Get
            Dim cap As String = "River Profile."
            Return cap
        End Get
    End Property

    Public ReadOnly Property ChildHWND() As Integer Implements ESRI.ArcGIS.Framework.IDockableWindowDef.ChildHWND
        Get
            ' OnCreate must already have run, since this reads the form it makes.
            Dim child As Integer = m_dockWinForm.Handle.ToInt32
            Return child
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Name
        Get
            Dim windowName As String = Nothing
            Return windowName
        End Get
    End Property

    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnCreate
        ' The form is made outside the Try, so ChildHWND and UserData have it even when the hook
        ' is not ArcMap or a cast fails. In those cases no events are hooked.
        m_dockWinForm = New frmProfileWin
        Try
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_app = DirectCast(hook, ESRI.ArcGIS.Framework.IApplication)
                m_mxDoc = DirectCast(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
                m_mxDocument = DirectCast(m_app.Document, ESRI.ArcGIS.ArcMapUI.MxDocument)
                m_map = DirectCast(m_mxDoc.FocusMap, ESRI.ArcGIS.Carto.Map)
                m_pageLayout = DirectCast(m_mxDoc.PageLayout, ESRI.ArcGIS.Carto.PageLayout)
                SetupEvents()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub OnDestroy() Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnDestroy

    End Sub

    Public ReadOnly Property UserData() As Object Implements ESRI.ArcGIS.Framework.IDockableWindowDef.UserData
        Get
            Dim data As Object
            data = m_dockWinForm
            Return data
        End Get
    End Property

    Private Sub OnNewOpenDoc()
        ' Compared by reference because a new or opened document can be another object. Only a
        ' changed object is re-cached and hooked, so an unchanged one does not get a second set of
        ' handlers on every event.
        If Not Object.ReferenceEquals(m_mxDocument, m_app.Document) Then
            m_mxDocument = DirectCast(m_app.Document, ESRI.ArcGIS.ArcMapUI.MxDocument)
            AddHandler DirectCast(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).NewDocument, AddressOf DNewDocE
            AddHandler DirectCast(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).OpenDocument, AddressOf DOpenDocE
            AddHandler DirectCast(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).MapsChanged, AddressOf DMapsChangedE
        End If
        ' The focus map and page layout are checked the same way, since a new document brings its
        ' own.
        If Not Object.ReferenceEquals(m_map, m_mxDoc.FocusMap) Then
            m_map = DirectCast(m_mxDoc.FocusMap, ESRI.ArcGIS.Carto.Map)
            AddHandler DirectCast(m_map, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
        End If
        If Not Object.ReferenceEquals(m_pageLayout, m_mxDoc.PageLayout) Then
            m_pageLayout = DirectCast(m_mxDoc.PageLayout, ESRI.ArcGIS.Carto.PageLayout)
            AddHandler DirectCast(m_pageLayout, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).FocusMapChanged, AddressOf DFocusMapChangedE
        End If
        ' Runs even when nothing changed, so the current map's selection is read again after every
        ' new or opened document.
        OnSelectionChanged()
    End Sub

    Private Sub OnMapsChanged()
        ' A change of maps only touches the focus map; the document and page layout stay as
        ' cached.
        If Not Object.ReferenceEquals(m_map, m_mxDoc.FocusMap) Then
            m_map = DirectCast(m_mxDoc.FocusMap, ESRI.ArcGIS.Carto.Map)
            AddHandler DirectCast(m_map, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
        End If
        OnSelectionChanged()
    End Sub

    Private Sub OnSelectionChanged()

    End Sub

End Class

End Namespace
