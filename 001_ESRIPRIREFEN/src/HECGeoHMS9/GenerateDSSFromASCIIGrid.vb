' Registers an ArcMap command whose click starts a geoprocessing tool taken from ArcToolbox, so
' the DSS work happens inside that tool and not here. The shared registration functions put the
' class into the ArcMap commands category under its CLSID key. OnCreate saves the application and
' enables the command only in ArcMap. OnClick needs that saved object to find the ArcToolbox
' extension, then fetches the tool by name and runs it through a command helper, and reports any
' error in a message box.
#Region "Imports"
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB

Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports System.Drawing
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.GeoprocessingUI
#End Region

#Region "Custom Command Class"
Namespace HECGeoHMS9
<ComClass(GenerateDSSFromASCIIGrid.ClassId, GenerateDSSFromASCIIGrid.InterfaceId, GenerateDSSFromASCIIGrid.EventsId), _
 ProgId("ESRI.PRIREFEN.HECGeoHMS9.GenerateDSSFromASCIIGrid")> _
Public NotInheritable Class GenerateDSSFromASCIIGrid

    Inherits BaseCommand

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The braces are doubled for String.Format, so the result holds the GUID in literal
        ' braces, for example HKEY_CLASSES_ROOT\CLSID\{e1492553-dcea-448c-b036-67918b881af8}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

#Region "COM GUIDs"
    Public Const ClassId As String = "e1492553-dcea-448c-b036-67918b881af8"
    Public Const InterfaceId As String = "0de7972d-c86b-4a4b-b35d-835695e681fe"
    Public Const EventsId As String = "d0c91973-8fc0-4fc1-a164-55c825ef026b"
#End Region

    Private m_application As IApplication

    Public Sub New()
        MyBase.m_category = "HEC-GeoHMS" 'localizable text 
        MyBase.m_caption = "Generate DSS from ASCII Grid" 'localizable text 
        MyBase.m_message = MyBase.m_caption
        MyBase.m_toolTip = MyBase.m_caption
        ' Here the name becomes "HEC-GeoHMS_Generate DSS from ASCII Grid".
        MyBase.m_name = MyBase.m_category & "_" & MyBase.m_caption


    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' Casting before the type test means a hook that is not an IApplication throws here. A
            ' non-ArcMap IApplication is stored, but the command stays disabled.
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()


        Try

            Dim pGPTool As IGPTool

            Dim pID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass
            pID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            ' The extension is located by the UID above. If it is not present, the cast gives
            ' Nothing and the following property read throws into the outer Catch.
            Dim pArcToolboxExt As IArcToolboxExtension = CType(m_application.FindExtensionByCLSID(pID), IArcToolboxExtension)

            Dim pToolBox As IArcToolbox = pArcToolboxExt.ArcToolbox

            ' Exceptions from the lookup are ignored, so they fall into the Nothing check below,
            ' which shows one message whether the tool is missing or the lookup failed.
            Try
                pGPTool = pToolBox.GetToolbyNameString("GenerateDSSFromASCIIGrid_geohms")
            Catch ex As Exception

            End Try

            If pGPTool Is Nothing Then
                MsgBox("GenerateDSSFromASCIIGrid tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Exit Sub
            End If

            Dim pGPToolCmdHelper As IGPToolCommandHelper = New GPToolCommandHelperClass()
            ' The order matters: Invoke runs the tool that SetTool just gave the helper.
            pGPToolCmdHelper.SetTool(pGPTool)
            pGPToolCmdHelper.Invoke(Nothing)


        Catch ex As Exception
            ' Any other failure in this handler is shown as the exception's full text.
            MsgBox(ex.ToString)
        End Try

    End Sub

End Class
End Namespace
#End Region
