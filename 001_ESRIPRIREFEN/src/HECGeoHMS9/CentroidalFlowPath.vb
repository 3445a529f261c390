' Exposes the GeoHMS tool CentroidalLongestFlowpath_geohms as an ArcMap command captioned
' "Centroidal Longest Flowpath". COM registration adds the class to ArcMap's command category.
' OnCreate records the application and enables the command only under ArcMap. OnClick goes from
' the recorded application to the ArcToolbox extension, asks it for the tool by name, and hands
' the tool to a geoprocessing command helper. If the tool is absent, the user gets a message; any
' other failure is shown as raw exception text.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports System.Windows.Forms
Imports ESRI.ArcGIS.esriSystem


Namespace HECGeoHMS9
''' <summary>
''' The three GUID constants named here fix the COM identity of the class, its interface and its
''' events, so changing them registers the command as a different class.
''' </summary>
<ComClass(CentroidalFlowPath.ClassId, CentroidalFlowPath.InterfaceId, CentroidalFlowPath.EventsId), _
 ProgId("ESRI.PRIREFEN.QuareVik.CentroidalFlowPath")> _
Public NotInheritable Class CentroidalFlowPath
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces.
    Public Const ClassId As String = "9F1D9019-B6A3-455A-96FC-DE8A2D3852C5"
    Public Const InterfaceId As String = "9F3E045F-A909-47E8-B0B3-D686B80E24AB"
    Public Const EventsId As String = "F063280C-22D6-4D12-9697-AA85D7521F34"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration of the assembly; it delegates to the helper that writes the
    ''' category entry for this type.
    ''' </summary>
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
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

#Region "Command implementation"
#Region "Variables"
    ''' <summary>
    ''' Holds the hook from OnCreate; OnClick uses it without a check, so a click before OnCreate
    ''' fails in the outer Catch.
    ''' </summary>
    Private m_application As IApplication
#End Region

    ' A creatable COM class must have a Public Sub New()
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject. 
    Public Sub New()
        MyBase.New()

        m_category = "GARNEMEX-GeoHMS"
        ' The caption, which differs from the class name, becomes the message, the tooltip and
        ' part of the unique name.
        m_caption = "Centroidal Longest Flowpath"
        m_message = m_caption 'localizable text

        m_toolTip = m_caption
        ' Gives "GARNEMEX-GeoHMS_Centroidal Longest Flowpath".
        m_name = m_category & "_" & m_caption
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook IsNot Nothing Then
            ' A hook that is not an IApplication fails this cast before the ArcMap test runs.
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim pToolbox As IArcToolbox
        Dim pTool As IGPTool

        Try
            Dim pToolboxExtension As IArcToolboxExtension
            Dim pUID As UID = New UIDClass()
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            ' The extension is located by ProgID through the UID; if it is not loaded, reading
            ' ArcToolbox below fails into the outer Catch.
            pToolboxExtension = CType(m_application.FindExtensionByCLSID(pUID), IArcToolboxExtension)
            pToolbox = pToolboxExtension.ArcToolbox
            Try
                pTool = pToolbox.GetToolbyNameString("CentroidalLongestFlowpath_geohms")
            Catch anyException As Exception
            End Try
            If pTool Is Nothing Then
                ' Reached when the toolbox has no tool of that name or the lookup threw; Return
                ' skips the helper entirely.
                MsgBox("CentroidalLongestFlowpath tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Return
            End If

            Dim gpHelper As IGPToolCommandHelper = New GPToolCommandHelperClass()
            gpHelper.SetTool(pTool)
            ' The helper is created per click, configured with the found tool, then invoked with
            ' Nothing as its argument.
            gpHelper.Invoke(Nothing)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
        End Try
    End Sub
#End Region

End Class
End Namespace
