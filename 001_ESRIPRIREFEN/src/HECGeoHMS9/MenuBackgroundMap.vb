Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Namespace HECGeoHMS9
''' <summary>
''' Menu definition listing the background map and shapefile export commands, registered in the
''' MxCommandBars category.
''' </summary>
Public Class MenuBackgroundMap
    Implements IMenuDef

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' These IDs identify the COM class, and changing them orphans existing registrations.
    ''' </summary>
    Public Const ClassId As String = "eaca5cc5-ee84-49fb-814c-868771f9ffd0"
    Public Const InterfaceId As String = "61b33c45-334d-49a0-8e79-19374f52daf4"
    Public Const EventsId As String = "9bbf3678-3723-4f0e-971e-75e1475c462e"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        'Register the class with the "~MxCommandBars" category
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        'Add the PremierToolbars subkey to the menu class key which AC will
        'check in order to add the menu to the Window-Toolbars menu
        Dim keyName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        ' keyName is the last segment of the COM key, the class's CLSID. The PremierToolbars
        ' subkey is added only when that parent key already exists under the current user.
        Dim keyStr As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim pToolBarKey As RegistryKey = Registry.CurrentUser.OpenSubKey(keyStr, True)
        If Not pToolBarKey Is Nothing Then
            pToolBarKey.CreateSubKey(keyName)
            pToolBarKey.Close()
        End If
    End Sub
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        'Unregister the class from the "~MxCommandBars" category
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

        'Delete the PremierToolbars subkey from the menu class key which AC will
        'use to check if this menu should be added to a Window-Toolbars menu
        Dim keyName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim keyStr As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim pToolBarKey As RegistryKey = Registry.CurrentUser.OpenSubKey(keyStr, True)
        If Not pToolBarKey Is Nothing Then
            ' Removes the same subkey Reg created. Nothing happens when the parent key is absent.
            pToolBarKey.DeleteSubKey(keyName, False)
            pToolBarKey.Close()
        End If
    End Sub

#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Background Map"
        End Get
    End Property


    ''' <summary>
    ''' pos runs from 0 to ItemCount - 1, and other positions leave itemDef unset. Group False means
    ''' no separator before the item.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.BackgroundMap"
                itemDef.Group = False
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9.ExportShapeFiles"
                itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Must match the number of cases in GetItemInfo.
            Return 2
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "Background Map"
        End Get
    End Property

End Class
End Namespace
