Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI



Namespace HECGeoHMS9
''' <summary>
''' Registration builds the registry key from ClassId, so changing it means the command is
''' registered under a different key. These ids must stay distinct from the features command's ids.
''' </summary>
<ComVisible(True), ComClass(SubbasinParamFromRaster.ClassId, SubbasinParamFromRaster.InterfaceId, SubbasinParamFromRaster.EventsId), ProgId("ESRI.PRIREFEN.HECGeoHMS9.SubbasinParamFromRaster")> _
Public NotInheritable Class SubbasinParamFromRaster
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "1ef1e1ed-4329-4762-9136-d89f0520db7b"
    Public Const InterfaceId As String = "15094840-7e1e-4a61-8c39-6a396a4413e0"
    Public Const EventsId As String = "65e0f1ba-a91d-414d-9adb-98085eb3ffec"
#End Region
    Private m_application As IApplication

    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal braces, giving e.g.
        ' "HKEY_CLASSES_ROOT\CLSID\{1ef1e1ed-4329-4762-9136-d89f0520db7b}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Listing the class in the ArcMap commands category is what lets ArcMap offer it as a
        ' toolbar command.
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
    Public Sub New()
        MyBase.m_category = "HEC-GeoHMS"
        MyBase.m_caption = "Subbasin Parameters from Raster"
        MyBase.m_message = MyBase.m_caption
        MyBase.m_toolTip = MyBase.m_caption
        ' Gives "HEC-GeoHMS_Subbasin Parameters from Raster", which differs from the features
        ' command's name only by caption.
        MyBase.m_name = MyBase.m_category & "_" & MyBase.m_caption

    End Sub
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' OnClick finds the toolbox through this reference; without a hook it stays Nothing.
            m_application = hook

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim lTool As IGPTool
        Try
            Dim pUID As ESRI.ArcGIS.esriSystem.UID
            pUID = New ESRI.ArcGIS.esriSystem.UID
            ' ProgID of the ArcToolbox extension, which owns the toolbox that the tool is looked
            ' up in.
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            Dim pArcToolboxExtension As ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension
            pArcToolboxExtension = m_application.FindExtensionByCLSID(pUID)
            Dim pArcToolbox As ESRI.ArcGIS.GeoprocessingUI.IArcToolbox
            pArcToolbox = pArcToolboxExtension.ArcToolbox

            'Get a handle on the IGPTool
            Try
                ' The name is the tool name followed by the "_geohms" toolbox alias. Lookup errors
                ' are swallowed so a missing tool reaches the message below rather than the
                ' generic error dialog.
                lTool = pArcToolbox.GetToolbyNameString("SubbasinParametersFromRaster_geohms")
            Catch ex As Exception

            End Try
            If lTool Is Nothing Then
                MsgBox("SubbasinParametersFromRaster tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Exit Sub
            End If

            'Setup a GP ToolCommandHelper and specify the IGPTool
            Dim lGPToolComHelperSubbasins As ESRI.ArcGIS.GeoprocessingUI.IGPToolCommandHelper = New ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelper
            ' The tool must be set before Invoke, which then opens the tool's dialog.
            lGPToolComHelperSubbasins.SetTool(lTool)

            'GP commands can be invoked by using the tool command helper as follows:
            lGPToolComHelperSubbasins.Invoke(Nothing)
        Catch ex As Exception
            ' Any other failure, such as no ArcToolbox extension being found, is shown here as the
            ' full exception text.
            MsgBox(ex.ToString())
        End Try

    End Sub


End Class
End Namespace
