' Defines the HEC-GeoHMS toolbar as a COM class for ArcGIS. On COM registration it adds itself to
' the MxCommandBars category and creates a subkey named after its class key under the current
' user's ArcCatalog PremierToolbars settings; unregistration undoes both. At run time the host
' reads ItemCount and then calls GetItemInfo once for each position, getting back the ProgID of
' the command or menu to place there.
Option Explicit On

Imports System
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ADF.CATIDs

Namespace HECGeoHMS9
''' <summary>
''' The constants below are the same identities passed to ComClass, so the attribute and the
''' registration keys always agree.
''' </summary>
<ComClass(ToolbarGeoHMS.CLASSID, ToolbarGeoHMS.INTERFACEID, ToolbarGeoHMS.EVENTSID)> _
Public Class ToolbarGeoHMS
    Implements IToolBarDef

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const CLASSID As String = "D3C7FE6A-5C87-4DD2-B034-294EA69A1777"
    Public Const INTERFACEID As String = "BF03CE60-508A-47DE-91CC-947F681C2CB0"
    Public Const EVENTSID As String = "1DF60762-573C-4F2B-A982-8D6B3FF90206"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)
        ' Keeps only the last segment of the registry key. A key ending in "\CLSID\{X}" gives
        ' "{X}", which becomes the subkey name.
        Dim toolreg As String = regKey.Substring(regKey.LastIndexOf("\") + 1)

        Dim toolkey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' OpenSubKey is opened writable. It returns Nothing when the settings key is missing, and
        ' then the subkey is simply not created.
        Dim SubKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(toolkey, True)
        If Not SubKey Is Nothing Then
            ' CreateSubKey opens an existing subkey instead of failing, so registering twice is
            ' harmless.
            SubKey.CreateSubKey(toolreg)
            SubKey.Close()
        End If

    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Mirrors Reg: the category entry is removed first, then the same subkey name is derived
        ' and deleted.
        MxCommandBars.Unregister(regKey)
        Dim toolreg As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim toolkey As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim SubKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(toolkey, True)
        If Not SubKey Is Nothing Then
            ' The subkey may not exist, e.g. when registration skipped it because the parent key
            ' was missing, so a missing subkey is not treated as an error.
            SubKey.DeleteSubKey(toolreg, False)
            SubKey.Close()
        End If

    End Sub

#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Maps a zero-based position to an item ProgID. Group = False puts no separator before the
    ''' item, and a position with no matching Case returns without setting itemDef.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Int32, ByVal itemDef As IItemDef) Implements IToolBarDef.GetItemInfo

        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.MenuTerrainPreprocessing"
                itemDef.Group = False

            Case 1
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.MenuHMSProjectSetup"
                itemDef.Group = False

            Case 2
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.MenuBasinProcessing"
                itemDef.Group = False

            Case 3
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.MenuBasinCharacteristics"
                itemDef.Group = False

            Case 4
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.MenuHydrologicParam"
                itemDef.Group = False
            Case 5
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.MenuHMS"
                itemDef.Group = False
            Case 6
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.MenuUtility"
                itemDef.Group = False

            Case 7
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.AddProjectPoints"
                itemDef.Group = False
            Case 8
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.IdentifyContributingArea"
                itemDef.Group = False
            Case 9
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.SubbasinDivideTool"
                itemDef.Group = False

            Case 10
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.RiverProfileTool"
                itemDef.Group = False


            Case 11
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.LongestFpInteractive"
                itemDef.Group = False
            Case 14
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.RiverSplitTool"
                itemDef.Group = False
            Case 15
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.HMSElementList"
                itemDef.Group = False
            Case 16
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.AddHMSElements"
                itemDef.Group = False


            Case 17
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.Help"
                itemDef.Group = False
        End Select
    End Sub

    ''' <summary>
    ''' The host asks GetItemInfo for positions 0 through 17.
    ''' </summary>
    Public ReadOnly Property Itemcount() As Int32 Implements IToolBarDef.ItemCount
        Get
            Itemcount = 18
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements IToolBarDef.Caption
        Get

            Caption = "HEC-GeoHMS"
        End Get
    End Property

    ''' <summary>
    ''' Returns the same text as Caption.
    ''' </summary>
    Public ReadOnly Property name() As String Implements IToolBarDef.name
        Get
            name = "HEC-GeoHMS"
        End Get
    End Property

End Class
End Namespace
