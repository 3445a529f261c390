Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem

Namespace HECGeoHMS9
''' <summary>
''' The GUID literals in this attribute must stay identical to the ClassId, InterfaceId and EventsId
''' constants below, so change both places together.
''' </summary>
<ProgId("ESRI.PRIREFEN.HECGeoHMS9.FillSinks"), ComClass("ecc1a337-0a28-4ca8-b067-3766865e6d69", "a6b87436-6f07-4a35-be61-4fb57244f4e1", "386868f8-887d-4513-9f1b-9001d3c7260b")> _
Public NotInheritable Class FillSinks
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "ecc1a337-0a28-4ca8-b067-3766865e6d69"
    Public Const InterfaceId As String = "a6b87436-6f07-4a35-be61-4fb57244f4e1"
    Public Const EventsId As String = "386868f8-887d-4513-9f1b-9001d3c7260b"
#End Region

    Private m_application As IApplication

#Region "COM Registration Function(s)"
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
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces produce literal braces, e.g.
        ' HKEY_CLASSES_ROOT\CLSID\{ecc1a337-0a28-4ca8-b067-3766865e6d69}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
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
#End Region

    Public Sub New()
        MyBase.New()
        m_category = "HEC-GeoHMS" 'localizable text
        m_caption = "Fill Sinks" 'localizable text 
        m_message = m_caption 'localizable text
        m_toolTip = m_caption 'localizable text
        ' Yields "HEC-GeoHMS_Fill Sinks", so renaming the caption also changes this id.
        m_name = m_category & "_" & m_caption  'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook

            ' Any host other than ArcMap leaves the command disabled. With no hook, m_application
            ' stays Nothing.
            If TypeOf hook Is IMxApplication Then  'desktop application
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Try
            Dim gpuid As New UID
            gpuid.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            'Get the ArcToolbox extension.
            Dim gpExtension As IArcToolboxExtension = _
                CType(m_application.FindExtensionByCLSID(gpuid), _
                IArcToolboxExtension)

            Dim arcToolbox As IArcToolbox = gpExtension.ArcToolbox

            'Get the GP process to execute.
            Dim gpTool As IGPTool
            ' A failed lookup is swallowed so it takes the same path as a Nothing result, and the
            ' user gets the install hint instead of an exception.
            Try
                ' The name is the tool name joined to the toolbox alias archydro, so it resolves
                ' only when that toolbox is loaded.
                gpTool = arcToolbox.GetToolByNameString("FillSinks_archydro")
            Catch ex As Exception
            End Try

            If gpTool Is Nothing Then
                MsgBox("FillSinks tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
                Exit Sub
            End If

            Dim gpControlHelper As IGPToolCommandHelper = New GPToolCommandHelperClass
            gpControlHelper.SetTool(gpTool)
            ' Opens the tool's own dialog with no preset inputs.
            gpControlHelper.Invoke(Nothing)
        Catch ex As Exception
            ' Any other failure is shown with its full text and stack trace.
            MsgBox(ex.ToString)
        End Try
    End Sub
End Class
End Namespace
