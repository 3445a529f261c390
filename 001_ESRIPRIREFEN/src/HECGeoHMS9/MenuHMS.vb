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
            key.DeleteSubKey(name, False)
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
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.MenuBackgroundMap"
                itemDef.Group = False
            Case 8
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.LumpedBasinModel"
                itemDef.Group = False
            Case 9
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.DistributedBasinModel"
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
            key.DeleteSubKey(name, False)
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
            key.DeleteSubKey(name, False)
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
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.LayerSetup"
                itemDef.Group = False
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.StartNewProject"
                itemDef.Group = True
            Case 3
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.HMSGenerateProject"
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
            key.DeleteSubKey(name, False)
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
