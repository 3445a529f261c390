Option Explicit On
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework


Namespace HECGeoHMS9
''' <summary>
''' The three GUIDs are the class, interface and events IDs that COM registration records for this
''' menu, so changing one makes the host see a different menu.
''' </summary>
<ComClass("A48AEE81-94D7-4786-9BE2-085C4670B1B4", "BB64026D-04F3-4381-99C7-784A594A0C7B", "F359A742-65D2-456A-94F4-1A01F0F24D90")> _
Public Class MenuHMS
    Implements IMenuDef

    '
    '  Explicit ArcCatalog-only button implementations. Need to cause
    '  these buttons to appear on the toolbar in ArcCatalog, by default.
    '
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Adds the class to the ArcMap command bars component category so the host can find the
        ' menu.
        MxCommandBars.Register(regKey)
        ' to add the toolbar to the list of ArcCatalog toolbars to be 
        ' "docked" by default, we add it to the AddIn-only list found in
        ' the registry in HKEY_CURRENT_USER. In most case the toolbar
        ' should be tied to an AddIn, to avoid having it loaded all the 
        ' time for all users, but this is not a restriction, simply a 
        ' recommendation. Note there is also a System PremierToolbar list,
        ' (located in HKEY_LOCAL_MACHINE), but is to be treated as read-only.
        ' The ArcGIS installation adds or removes keys to follow which
        ' standard buttons are installed and enabled.
        Dim name As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        ' name is the last segment of regKey, the class's registry path, e.g.
        ' "HKEY_CLASSES_ROOT\CLSID\{A48AEE81-...}" gives "{A48AEE81-...}". With no backslash,
        ' LastIndexOf returns -1 and the whole string is used.
        Const addInListKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' The key is opened writable (True) because a subkey is added, and HKEY_CURRENT_USER makes
        ' the default docking apply to the registering user only.
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(addInListKey, True)
        ' OpenSubKey returns Nothing when the list key does not exist, and then no entry is
        ' written rather than the key being created.
        If Not (key Is Nothing) Then
            key.CreateSubKey(name)
            key.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)

        ' if ArcCatalog then remove this toolbar from the list of those
        ' available in the ArcCatalog "ToolbarMenu" to be docked by default.
        Dim name As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const addInListKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(addInListKey, True)
        If Not (key Is Nothing) Then
            ' DeleteSubKey throws if the entry is absent, for example when Reg found no list key
            ' and wrote nothing. MxCommandBars.Unregister has already run by then, so only this
            ' per-user entry is affected.
            key.DeleteSubKey(name)
            key.Close()
        End If
    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "HMS"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        ' The host asks for each position from 0 to ItemCount - 1, and a position with no Case
        ' leaves itemDef as it was passed in.
        Select Case pos
            Case 0
                ' Each ID is the ProgID of a command or menu class, formed as namespace plus class
                ' name, so renaming a class or the namespace drops that item from the menu.
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.DataMgtHMS"
                ' Group = True starts a new group, so a separator is drawn above this item.
                itemDef.Group = True
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.MapToHMSUnits"
                itemDef.Group = True
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.HMSCheckData"
                itemDef.Group = True
            Case 3
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.HMSSchematicTopo"
                itemDef.Group = False
            Case 4
                ' This entry nests the MenuHMSLegend class below as a submenu, because its ID
                ' matches that class's ProgID.
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.MenuHMSLegend"
                itemDef.Group = False
            Case 5
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.AddCoordinates"
                itemDef.Group = True
            Case 6
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.PrepareDataForModelExport"
                itemDef.Group = True
            Case 7
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.ExportShapeFiles"
                itemDef.Group = False
            Case 8
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.LumpedBasinModel"
                itemDef.Group = False
            Case 10
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.GridCellFile"
                itemDef.Group = False
            Case 11
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.MenuMetModel"
                itemDef.Group = True
            Case 12
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.CreateHMSProject"
                itemDef.Group = False
            Case 13
                'we may add this tool somewhere else.
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.ImportBasinFile"
                itemDef.Group = True

        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Keep this in step with the Case positions above, since the host requests exactly
            ' this many items.
            Return 14
        End Get
    End Property

    ''' <summary>
    ''' Name is the identifier the host uses for the menu, separate from the Caption shown to users.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "HMS"
        End Get
    End Property
End Class
<ComClass("4B28946E-EC20-45F1-8AE7-B1D5C688B2E3", "75E8EDEE-F6F7-4922-91C2-7C3ABA2FC108", "864D4474-4FC5-4492-BC39-9B71C7C94F6D")> _
Public Class MenuHMSLegend
    Implements IMenuDef

    '
    '  Explicit ArcCatalog-only button implementations. Need to cause
    '  these buttons to appear on the toolbar in ArcCatalog, by default.
    '
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Same per-user default-docking registration as MenuHMS.Reg, and all four copies follow
        ' the same key layout.
        MxCommandBars.Register(regKey)
        ' to add the toolbar to the list of ArcCatalog toolbars to be 
        ' "docked" by default, we add it to the AddIn-only list found in
        ' the registry in HKEY_CURRENT_USER. In most case the toolbar
        ' should be tied to an AddIn, to avoid having it loaded all the 
        ' time for all users, but this is not a restriction, simply a 
        ' recommendation. Note there is also a System PremierToolbar list,
        ' (located in HKEY_LOCAL_MACHINE), but is to be treated as read-only.
        ' The ArcGIS installation adds or removes keys to follow which
        ' standard buttons are installed and enabled.
        Dim name As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const addInListKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(addInListKey, True)
        If Not (key Is Nothing) Then
            key.CreateSubKey(name)
            key.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)

        ' if ArcCatalog then remove this toolbar from the list of those
        ' available in the ArcCatalog "ToolbarMenu" to be docked by default.
        Dim name As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const addInListKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(addInListKey, True)
        If Not (key Is Nothing) Then
            key.DeleteSubKey(name)
            key.Close()
        End If
    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Toggle Legend"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.HMSLegend"
                itemDef.Group = False
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.HMSLegendRegular"
                itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "MenuHMSLegend"
        End Get
    End Property
End Class
End Namespace


Namespace HECGeoHMS9
<ComClass("1F4719B8-4B20-48B6-847E-BF3C89C2C3AE", "DD86F9BF-5E20-46E3-8B53-80136E6BA963", "AE73CB95-224F-42D5-9AF6-274339113F0D")> _
Public Class MenuHMSProjectSetup
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

    '
    '  Explicit ArcCatalog-only button implementations. Need to cause
    '  these buttons to appear on the toolbar in ArcCatalog, by default.
    '
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Same per-user default-docking registration as MenuHMS.Reg.
        MxCommandBars.Register(regKey)
        ' to add the toolbar to the list of ArcCatalog toolbars to be 
        ' "docked" by default, we add it to the AddIn-only list found in
        ' the registry in HKEY_CURRENT_USER. In most case the toolbar
        ' should be tied to an AddIn, to avoid having it loaded all the 
        ' time for all users, but this is not a restriction, simply a 
        ' recommendation. Note there is also a System PremierToolbar list,
        ' (located in HKEY_LOCAL_MACHINE), but is to be treated as read-only.
        ' The ArcGIS installation adds or removes keys to follow which
        ' standard buttons are installed and enabled.
        Dim name As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const addInListKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(addInListKey, True)
        If Not (key Is Nothing) Then
            key.CreateSubKey(name)
            key.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)

        ' if ArcCatalog then remove this toolbar from the list of those
        ' available in the ArcCatalog "ToolbarMenu" to be docked by default.
        Dim name As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const addInListKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(addInListKey, True)
        If Not (key Is Nothing) Then
            key.DeleteSubKey(name)
            key.Close()
        End If
    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "HMS Project Setup"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.DataMgtTerrainPreprocessing"
                itemDef.Group = True
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.StartNewProject"
                itemDef.Group = True
            Case 3
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.GenerateProject"
                itemDef.Group = False
            Case 4
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.RemoveProject"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return 5
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "HMSProjectSetup"
        End Get
    End Property
End Class


<ComClass("AB7206DD-8718-477E-B66B-1CC53EA6B9C0", "B02EBFC2-BD1A-466D-AB5D-D26EF8E437FD", "B030AC4D-7BE7-4CED-8012-034F92DE0A40")> _
Public Class MenuHydrologicParam
    Implements IMenuDef

    '
    '  Explicit ArcCatalog-only button implementations. Need to cause
    '  these buttons to appear on the toolbar in ArcCatalog, by default.
    '
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Same per-user default-docking registration as MenuHMS.Reg.
        MxCommandBars.Register(regKey)
        ' to add the toolbar to the list of ArcCatalog toolbars to be 
        ' "docked" by default, we add it to the AddIn-only list found in
        ' the registry in HKEY_CURRENT_USER. In most case the toolbar
        ' should be tied to an AddIn, to avoid having it loaded all the 
        ' time for all users, but this is not a restriction, simply a 
        ' recommendation. Note there is also a System PremierToolbar list,
        ' (located in HKEY_LOCAL_MACHINE), but is to be treated as read-only.
        ' The ArcGIS installation adds or removes keys to follow which
        ' standard buttons are installed and enabled.
        Dim name As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const addInListKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(addInListKey, True)
        If Not (key Is Nothing) Then
            key.CreateSubKey(name)
            key.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)

        ' if ArcCatalog then remove this toolbar from the list of those
        ' available in the ArcCatalog "ToolbarMenu" to be docked by default.
        Dim name As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const addInListKey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(addInListKey, True)
        If Not (key Is Nothing) Then
            key.DeleteSubKey(name)
            key.Close()
        End If
    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Hydrologic Parameters"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.DataMgtHydroParams"
                itemDef.Group = True
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.SelectHMSProcess"
                itemDef.Group = True
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.RiverAutoName"
                itemDef.Group = True
            Case 3
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.BasinAutoName"
                itemDef.Group = False
            Case 4
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.GridCellProcessing2"
                itemDef.Group = True
            Case 5
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.SubbasinParamFromRaster"
                itemDef.Group = True
            Case 6
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.SubbasinParamFromFeatures"
                itemDef.Group = False
            Case 7
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.MuskingumCunge"
                itemDef.Group = True
            Case 8
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.TR55Segments"
                itemDef.Group = False
            Case 9
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.TR55SegmentsParam"
                itemDef.Group = False
            Case 10
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.TR55ExportTt"
                itemDef.Group = False
            Case 11
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.CNLagMethod"
                itemDef.Group = True
        End Select
     End Sub
 
    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return 12
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "Hydrologic Parameters"
        End Get
    End Property
End Class
End Namespace

Namespace HECGeoHMS9
<ComClass("3AEF329C-46F1-4252-B480-98D68B151126", "3D379A2B-6D7E-40A7-A418-C9004731B08F", "2D02C30D-6883-4078-A62B-256601D8AF4F")> _
Partial Public Class RiverProfileWin
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef

    '*********************** COM Registration Stuff *******************************
    <ComRegisterFunctionAttribute(), System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Public Overloads Shared Sub OnRegister(ByVal regKey As String)
        ' Adds the class to the ArcMap dockable windows component category so the host can create
        ' this window.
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
            ' Reading Handle creates the form's window if it does not exist yet, and depends on
            ' OnCreate having set m_dockWinForm.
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
        ' The form is created before the Try, so ChildHWND and UserData have a form even when the
        ' hook is not ArcMap or the wiring below fails.
        m_dockWinForm = New frmProfileWin
        ' Any failure in the casts or SetupEvents is swallowed, so the window still shows but
        ' keeps only the fields set before the failure.
        Try
            ' Only an ArcMap application hook wires up document tracking. In other hosts the
            ' fields stay Nothing and no events are hooked.
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_app = DirectCast(hook, ESRI.ArcGIS.Framework.IApplication)
                m_mxDoc = DirectCast(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
                ' The same document is held twice: as the IMxDocument interface for FocusMap and
                ' PageLayout, and as the MxDocument class whose event interface the handlers
                ' attach to.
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
            ' Hands the form to callers of IDockableWindow.UserData so commands can reach the
            ' profile form.
            data = m_dockWinForm
            Return data
        End Get
    End Property

    Private Sub OnNewOpenDoc()
        ' Handlers are added only when the object has changed, so repeated new or open events on
        ' the same document do not attach the same handler twice.
        If Not Object.ReferenceEquals(m_mxDocument, m_app.Document) Then
            m_mxDocument = DirectCast(m_app.Document, ESRI.ArcGIS.ArcMapUI.MxDocument)
            AddHandler DirectCast(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).NewDocument, AddressOf DNewDocE
            AddHandler DirectCast(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).OpenDocument, AddressOf DOpenDocE
            AddHandler DirectCast(m_mxDocument, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).MapsChanged, AddressOf DMapsChangedE
        End If
        ' A new document brings a new focus map, and its SelectionChanged must be hooked for the
        ' profile to follow the selection.
        If Not Object.ReferenceEquals(m_map, m_mxDoc.FocusMap) Then
            m_map = DirectCast(m_mxDoc.FocusMap, ESRI.ArcGIS.Carto.Map)
            AddHandler DirectCast(m_map, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).SelectionChanged, AddressOf DSelChangedE
        End If
        ' The page layout raises FocusMapChanged when the active data frame changes, so it is
        ' hooked once per layout object.
        If Not Object.ReferenceEquals(m_pageLayout, m_mxDoc.PageLayout) Then
            m_pageLayout = DirectCast(m_mxDoc.PageLayout, ESRI.ArcGIS.Carto.PageLayout)
            AddHandler DirectCast(m_pageLayout, ESRI.ArcGIS.Carto.IActiveViewEvents_Event).FocusMapChanged, AddressOf DFocusMapChangedE
        End If
        ' This runs last so the refresh sees the document, map and layout whose events were just
        ' hooked.
        OnSelectionChanged()
    End Sub

    Private Sub OnMapsChanged()
        ' Adding or removing maps can change the focus map, and SelectionChanged is hooked only
        ' when it does.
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
