' Defines three ArcMap menus and registers them as COM command bars. MenuTerrainPreprocessing
' derives from BaseMenu and adds its items once, in its constructor. MenuUtility and MenuMetModel
' implement IMenuDef themselves, so the host asks them for each item by position. Registering a
' class adds it to the MxCommandBars category, and unregistering removes it. The two IMenuDef
' classes also create and delete a matching subkey under the current user's ArcCatalog
' PremierToolbars settings key. In each IMenuDef class, ItemCount and the cases in GetItemInfo
' must be kept in step.
Imports System.Runtime.InteropServices

Namespace HECGeoHMS9

''' <summary>
''' Menu of terrain preprocessing commands. The ComClass class ID and ClassId carry the same CLSID and
''' should be kept identical.
''' </summary>
<ComClass(MenuTerrainPreprocessing.ClassId, MenuTerrainPreprocessing.InterfaceId, MenuTerrainPreprocessing.EventsId), ProgId("ESRI.PRIREFEN.HECGeoHMS9.MenuTerrainPreprocessing")> _
Public NotInheritable Class MenuTerrainPreprocessing
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseMenu
    ''' <summary>
    ''' These three GUIDs feed the ComClass attribute above as the class, interface and events IDs
    ''' of the exposed COM type.
    ''' </summary>
    Public Const ClassId As String = "80812a98-4084-4d36-82d2-1344c166074b"
    Public Const InterfaceId As String = "166ca7e8-f9d1-46b8-a5a7-b812164ab4ab"
    Public Const EventsId As String = "42b0c537-0843-478a-b4ea-010ef21ebd50"
#Region "COM Registration Function"
    ''' <summary>
    ''' COM registration calls this with this class's Type, so registerType.GUID is the ClassId
    ''' above.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are escaped braces, so a GUID g gives the text
        ' HKEY_CLASSES_ROOT\CLSID\{g}, the class's own registry key.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' The key is built the same way as in registration, so unregistering removes exactly the
        ' category entry that registration made.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' Items are added by ProgID and appear in call order. Each BeginGroup puts a separator before
    ''' the next item, which gives groups of 1, 3, 4, 4 and 1 commands.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Load the Data Management Menus
        Me.AddItem("ESRI.PRIREFEN.HECGeoHMS9.DataMgtTerrainPreprocessing")
        'Load the Terrain Preprocessing and Basic watershed delineation Menus
        Me.BeginGroup()
        Me.AddItem("ESRI.PRIREFEN.HECGeoHMS9.DEMReconditioning")
        Me.AddItem("ESRI.PRIREFEN.HECGeoHMS9.BuildWalls")
        Me.AddItem("ESRI.PRIREFEN.HECGeoHMS9.FillSinks")
        Me.BeginGroup()
        Me.AddItem("ESRI.PRIREFEN.HECGeoHMS9.FlowDirection")
        Me.AddItem("ESRI.PRIREFEN.HECGeoHMS9.FlowAccumulation")
        Me.AddItem("ESRI.PRIREFEN.HECGeoHMS9.StreamDefinition")
        Me.AddItem("ESRI.PRIREFEN.HECGeoHMS9.StreamSegmentation")
        Me.BeginGroup()
        Me.AddItem("ESRI.PRIREFEN.HECGeoHMS9.CatchmentGridDelineation")
        Me.AddItem("ESRI.PRIREFEN.HECGeoHMS9.CatchmentPolygonProcessing")
        Me.AddItem("ESRI.PRIREFEN.HECGeoHMS9.DrainageLineProcessing")
        Me.AddItem("ESRI.PRIREFEN.HECGeoHMS9.AdjointCatchmentProcessing")
        'The whole preprocessing as one batch run
        Me.BeginGroup()
        Me.AddItem("ESRI.PRIREFEN.HECGeoHMS9.TerrainPreprocessing")
    End Sub

#Region "Overridden Class Methods"

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "Terrain Preprocessing"
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            ' Name identifies the menu to the host, while Caption is the text shown to the user.
            Return "MenuTerrainPreprocessing" 'unique id
        End Get
    End Property

#End Region

End Class

Public Class MenuUtility
    Implements ESRI.ArcGIS.SystemUI.IMenuDef
    Public Const ClassId As String = "C00445E3-B39B-438A-AE11-275B598BFE48"
    Public Const InterfaceId As String = "ADD97E28-D879-49A7-8C94-B99B04B21681"
    Public Const EventsId As String = "C6CD0525-E195-4271-9770-D2846C3D7FAB"

#Region "COM Registration Function"
    ''' <summary>
    ''' With a String parameter, a registration function receives the registry key path of the
    ''' class, not its Type.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        'Register the menu with ArcCatalog and ArcMap
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
        'Register the menu with ArcCatalog Premiere Toolbar
        Dim itemName As String

        Dim keyAeps As String
        ' For HKEY_CLASSES_ROOT\CLSID\{C00445E3-B39B-438A-AE11-275B598BFE48} this gives itemName
        ' {C00445E3-B39B-438A-AE11-275B598BFE48}, the braced CLSID that names the subkey.
        itemName = regKey.Substring(regKey.LastIndexOf("\") + 1)
        keyAeps = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regAeps As Microsoft.Win32.RegistryKey
        ' The key is opened writable under HKEY_CURRENT_USER. OpenSubKey returns Nothing when the
        ' key does not exist, so the check below skips the step and registration still completes.
        regAeps = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyAeps, True)

        If (Not regAeps Is Nothing) Then
            ' CreateSubKey opens the subkey if it already exists, so registering twice leaves one
            ' entry. Close then releases the key handle.
            regAeps.CreateSubKey(itemName)
            regAeps.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Unreg undoes both steps of Reg: first the category entry, then the PremierToolbars
        ' subkey.
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
        'Remove the menu from ArcCatalog Premiere Toolbar
        Dim itemName As String

        Dim keyAeps As String
        itemName = regKey.Substring(regKey.LastIndexOf("\") + 1)
        keyAeps = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regAeps As Microsoft.Win32.RegistryKey
        regAeps = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyAeps, True)
        If (Not regAeps Is Nothing) Then
            ' With False, a missing subkey raises no error, as when the settings key was absent at
            ' registration.
            regAeps.DeleteSubKey(itemName, False)
            regAeps.Close()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' COM creates the menu through this public parameterless constructor. There is no state to set
    ''' up, because every item is answered by GetItemInfo.
    ''' </summary>
    Public Sub New()

    End Sub


#Region "IMenuDef Members"

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Utility"
        End Get
    End Property

    ''' <summary>
    ''' The host calls this for each pos from 0 to ItemCount - 1 and reads the command ProgID and
    ''' the Group flag set here. Group True starts a new group, so GenerateDSSFromASCIIGrid, the
    ''' only item with False, shares a group with GenerateASCIIGrid.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.AssignHydroID"
                itemDef.Group = True
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.GenerateCNGrid"
                itemDef.Group = True
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.FeaturesToRaster"
                itemDef.Group = True
            Case 3
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.GenerateASCIIGrid"
                itemDef.Group = True
            Case 4
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.GenerateDSSFromASCIIGrid"
                itemDef.Group = False
            Case 5
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.GageThiessenPolygon"
                itemDef.Group = True
            Case 6
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.AddLatLong"
                itemDef.Group = True
        End Select

    End Sub

    ''' <summary>
    ''' This must equal the number of Case branches in GetItemInfo. A position with no branch leaves
    ''' itemDef as the host passed it in.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return 7
        End Get
    End Property

    ''' <summary>
    ''' The host uses Name to identify the menu; the user sees Caption.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "Utility"
        End Get
    End Property

#End Region
End Class

Public Class MenuMetModel
    Implements ESRI.ArcGIS.SystemUI.IMenuDef
    Public Const ClassId As String = "1E1FE1E0-D7F7-4FFC-B5D9-2C93844330F6"
    Public Const InterfaceId As String = "AD3D0A57-BF1B-4D65-8112-E2617A5081CA"
    Public Const EventsId As String = "9BB162EE-1B49-411B-985A-33569354EECF"

#Region "COM Registration Function"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        'Register the menu with ArcCatalog and ArcMap
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
        'Register the menu with ArcCatalog Premiere Toolbar
        Dim itemName As String

        Dim keyAeps As String
        itemName = regKey.Substring(regKey.LastIndexOf("\") + 1)
        keyAeps = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regAeps As Microsoft.Win32.RegistryKey
        regAeps = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyAeps, True)

        If (Not regAeps Is Nothing) Then
            regAeps.CreateSubKey(itemName)
            regAeps.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
        'Remove the menu from ArcCatalog Premiere Toolbar
        Dim itemName As String

        Dim keyAeps As String
        itemName = regKey.Substring(regKey.LastIndexOf("\") + 1)
        keyAeps = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regAeps As Microsoft.Win32.RegistryKey
        regAeps = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyAeps, True)
        If (Not regAeps Is Nothing) Then
            regAeps.DeleteSubKey(itemName, False)
            regAeps.Close()
        End If
    End Sub
#End Region

    Public Sub New()

    End Sub


#Region "IMenuDef Members"

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Met Model File"
        End Get
    End Property

    ''' <summary>
    ''' Every item here has Group False, so the three commands form a single group with no
    ''' separators.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.SpecifiedHyetograph"
                itemDef.Group = False
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.GageWeights"
                itemDef.Group = False
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.InverseDistance"
                itemDef.Group = False

        End Select

    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' This matches Cases 0 to 2 in GetItemInfo; a new item needs both a new Case and a
            ' higher count.
            Return 3
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            ' Name differs from the Caption "Met Model File", because the host uses it to identify
            ' the menu rather than to label it.
            Return "Meteorologic Model"
        End Get
    End Property

#End Region
End Class

End Namespace
