' Supplies the ArcMap command "Catchment Polygon Processing", which launches the Arc Hydro
' geoprocessing tool CatchmentPolyProcessing_archydro. Registration functions put the class into
' ArcMap's command category under its CLSID. OnCreate saves the host application and turns the
' command on only for ArcMap. OnClick uses that saved application to find the ArcToolbox
' extension, look up the tool by name and pass it to a command helper. The lookup string is not
' the class name, and a name the toolbox does not know ends in the not-found message.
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
<ComClass(CatchmentPolygonProcessing.ClassId, CatchmentPolygonProcessing.InterfaceId, CatchmentPolygonProcessing.EventsId), _
 ProgId("ESRI.PRIREFEN.QuareVik.CatchmentPolygonProcessing")> _
Public NotInheritable Class CatchmentPolygonProcessing
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces.
    Public Const ClassId As String = "4356a296-98a3-490b-be0a-ad74e7d5b787"
    Public Const InterfaceId As String = "68a82948-1211-4270-8197-52e4c00bd564"
    Public Const EventsId As String = "140129be-fbb6-4cb5-a542-5f42a897118a"
#End Region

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
    ''' <summary>
    ''' The triple braces yield one literal brace on each side of the formatted GUID, giving
    ''' HKEY_CLASSES_ROOT\CLSID\{guid}.
    ''' </summary>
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
    Private m_application As IApplication
#End Region

    ''' <summary>
    ''' The BaseCommand fields set here give ArcMap the command's category, caption, status-bar
    ''' message, tooltip and unique name; the message and the tooltip simply reuse the caption.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_category = "GARNEMEX-GeoHMS"
        m_caption = "Catchment Polygon Processing"
        m_message = m_caption 'localizable text

        m_toolTip = m_caption
        ' Gives "GARNEMEX-GeoHMS_Catchment Polygon Processing".
        m_name = m_category & "_" & m_caption
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook IsNot Nothing Then
            ' Kept for OnClick, which needs it to reach the toolbox extension; a hook of Nothing
            ' leaves it unset.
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
            pToolboxExtension = CType(m_application.FindExtensionByCLSID(pUID), IArcToolboxExtension)
            pToolbox = pToolboxExtension.ArcToolbox
            Try
                ' The inner Try turns a lookup exception into a Nothing tool, so a lookup that
                ' throws and one that returns Nothing both end at the same not-found message.
                pTool = pToolbox.GetToolbyNameString("CatchmentPolyProcessing_archydro")
            Catch anyException As Exception
            End Try
            If pTool Is Nothing Then
                MsgBox("CatchmentPolyProcessing tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
                Return
            End If

            Dim gpHelper As IGPToolCommandHelper = New GPToolCommandHelperClass()
            gpHelper.SetTool(pTool)
            ' Nothing is passed as the argument to Invoke, and nothing after this call depends on
            ' the tool's outcome.
            gpHelper.Invoke(Nothing)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
        End Try
    End Sub
#End Region
End Class
End Namespace
