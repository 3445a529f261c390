' An ArcMap command button in the HEC-GeoHMS category that, when clicked, finds the Arc Hydro flow
' direction geoprocessing tool in ArcToolbox and runs it through a tool command helper. COM
' registration adds the class to the ArcMap commands category. The framework calls OnCreate first,
' which stores the application hook that OnClick later uses to reach the ArcToolbox extension.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Geometry


Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Display

Namespace HECGeoHMS9
<ComClass(FlowDirection.ClassId, FlowDirection.InterfaceId, FlowDirection.EventsId), _
 ProgId("ESRI.PRIREFEN.HECGeoHMS9.FlowDirection")> _
Public NotInheritable Class FlowDirection
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' ClassId is the CLSID the COM registration functions place in the registry and use in the
    ''' category key.
    ''' </summary>
    Public Const ClassId As String = "f1be1519-b1be-40f4-ad0a-49946423a6f0"
    Public Const InterfaceId As String = "a31dcedf-11b0-4d46-9256-c93fdd8d695d"
    Public Const EventsId As String = "b4ba983e-8339-4424-9eaf-e67b942e6891"
#End Region

#Region "Class Members"
    ''' <summary>
    ''' Set by OnCreate and read by OnClick to find the ArcToolbox extension.
    ''' </summary>
    Private m_application As IApplication
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComVisibleAttribute(False), ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are format escapes, so the key becomes
        ' HKEY_CLASSES_ROOT\CLSID\{guid}, with the GUID taken from the ComClass attribute.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Sub New()
        MyBase.New()
        MyBase.m_category = "HEC-GeoHMS"  'localizable string
        MyBase.m_caption = "Flow Direction"  'localizable string
        MyBase.m_message = MyBase.m_caption  'localizable text
        MyBase.m_toolTip = MyBase.m_caption  'localizable text
        ' With the values above, the command name becomes "HEC-GeoHMS_Flow Direction".
        MyBase.m_name = MyBase.m_category & "_" & MyBase.m_caption
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then
            Return
        End If

        ' The hook is stored before the ArcMap check, so it is kept even when the command ends up
        ' disabled.
        m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            MyBase.m_enabled = True
        Else
            MyBase.m_enabled = False
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim myTool As ESRI.ArcGIS.Geoprocessing.IGPTool = Nothing
        Try
            Dim gpToolHelper As IGPToolCommandHelper

            Dim geoprocessingExt As IArcToolboxExtension
            Dim arcToolbox As IArcToolbox

            Dim uid As UID
            uid = New UID
            ' The extension is looked up by this ProgID string, not by a GUID.
            uid.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            geoprocessingExt = CType(m_application.FindExtensionByCLSID(uid), IArcToolboxExtension)
            arcToolbox = geoprocessingExt.ArcToolbox
            ' This inner Try swallows lookup errors, so a missing tool leaves myTool as Nothing
            ' and the user gets the friendly message instead of the outer handler's full exception
            ' text.
            Try
                myTool = arcToolbox.GetToolbyNameString("Flowdirection_archydro")
            Catch ex As Exception
            End Try
            If myTool Is Nothing Then
                MsgBox("Flowdirection tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
                Exit Sub
            End If

            gpToolHelper = New GPToolCommandHelper
            gpToolHelper.SetTool(myTool)
            ' The tool is run with no parent window.
            gpToolHelper.Invoke(Nothing)
        Catch ex As Exception
            ' Any other failure, such as the ArcToolbox extension not being loaded, shows the
            ' complete exception text.
            MsgBox(ex.ToString)
            Exit Sub
        End Try


    End Sub

End Class
End Namespace
