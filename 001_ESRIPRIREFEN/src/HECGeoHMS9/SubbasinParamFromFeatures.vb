' Provides an ArcMap toolbar command that opens the "SubbasinParametersFromFeatures_geohms"
' geoprocessing tool. The COM registration functions list the class under the ArcMap command
' category. The constructor sets the captions, and OnCreate stores the application hook and
' enables the command only inside ArcMap. OnClick uses that stored application to find the
' ArcToolbox extension, look up the tool by name and run it through a GPToolCommandHelper, so
' OnCreate must have run before a click.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI


Namespace HECGeoHMS9
<ComVisible(True), ComClass(SubbasinParamFromFeatures.ClassId, SubbasinParamFromFeatures.InterfaceId, SubbasinParamFromFeatures.EventsId), _
 ProgId("ESRI.PRIREFEN.HECGeoHMS9.SubbasinParamFromFeatures")> _
Public NotInheritable Class SubbasinParamFromFeatures
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "6afc1fe3-a17f-431d-8f48-804ccbe5e1fe"
    Public Const InterfaceId As String = "10274794-6994-499a-ad8d-1c64d2dca5ae"
    Public Const EventsId As String = "c532cba0-4967-409b-a424-7402f1e49522"
#End Region
    ''' <summary>
    ''' Set only in OnCreate; OnClick reads it to reach the ArcToolbox extension.
    ''' </summary>
    Private m_application As IApplication

    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces produce literal braces, so the type's GUID ends up wrapped once, as
        ' in "CLSID\{guid}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
    Public Sub New()
        MyBase.m_category = "HEC-GeoHMS"
        MyBase.m_caption = "Subbasin Parameters from Features"
        MyBase.m_message = MyBase.m_caption
        MyBase.m_toolTip = MyBase.m_caption
        ' For example, "HEC-GeoHMS_Subbasin Parameters from Features".
        MyBase.m_name = MyBase.m_category & "_" & MyBase.m_caption

    End Sub
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' The hook is kept even when the command ends up disabled below.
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
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            Dim pArcToolboxExtension As ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension
            ' The UID's ProgID string identifies the extension to look up.
            pArcToolboxExtension = m_application.FindExtensionByCLSID(pUID)
            Dim pArcToolbox As ESRI.ArcGIS.GeoprocessingUI.IArcToolbox
            pArcToolbox = pArcToolboxExtension.ArcToolbox

            'Get a handle on the IGPTool
            Try
                ' A failed lookup is swallowed here so that it falls through to the Nothing check
                ' and shows the short message, not the outer handler's full exception text.
                lTool = pArcToolbox.GetToolbyNameString("SubbasinParametersFromFeatures_geohms")
            Catch ex As Exception

            End Try
            If lTool Is Nothing Then
                MsgBox("SubbasinParametersFromFeatures tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Exit Sub
            End If

            'Setup a GP ToolCommandHelper and specify the IGPTool
            Dim lGPToolComHelperSubbasins As ESRI.ArcGIS.GeoprocessingUI.IGPToolCommandHelper = New ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelper
            ' SetTool must come before Invoke, so the helper knows which tool to run.
            lGPToolComHelperSubbasins.SetTool(lTool)

            'GP commands can be invoked by using the tool command helper as follows:
            lGPToolComHelperSubbasins.Invoke(Nothing)
        Catch ex As Exception
            ' Any other failure, such as a missing extension making the ArcToolbox access fail, is
            ' shown as the full exception text instead of propagating into ArcMap.
            MsgBox(ex.ToString())
        End Try

    End Sub


End Class
End Namespace
