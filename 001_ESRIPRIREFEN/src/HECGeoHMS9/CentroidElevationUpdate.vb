' Wraps the GeoHMS geoprocessing tool CentroidElevation_geohms as an ArcMap command captioned
' "Centroid Elevation". The class is registered into ArcMap's command category through its CLSID.
' ArcMap then calls OnCreate, which stores the application and enables the command only when the
' host is ArcMap. OnClick follows the stored application to the ArcToolbox extension, fetches the
' tool by name and launches it with a command helper. The tool name carries the _geohms suffix,
' and the not-found message asks for GeoHMS Tools to match.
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
<ComClass(CentroidElevationUpdate.ClassId, CentroidElevationUpdate.InterfaceId, CentroidElevationUpdate.EventsId), _
 ProgId("ESRI.PRIREFEN.QuareVik.CentroidElevationUpdate")> _
Public NotInheritable Class CentroidElevationUpdate
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces.
    Public Const ClassId As String = "435B5165-5E07-494D-A32F-972D67861DAD"
    Public Const InterfaceId As String = "87C9B13C-8D74-419C-8C65-E3452184DC99"
    Public Const EventsId As String = "769F0B8D-385D-4074-91AC-0CB9AAEE78E7"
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
    ''' Set in OnCreate and read in OnClick; the command keeps no other state between calls.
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
        ' The caption, not the class name, feeds the message, the tooltip and the unique name
        ' built below.
        m_caption = "Centroid Elevation"
        m_message = m_caption 'localizable text

        m_toolTip = m_caption
        ' Gives "GARNEMEX-GeoHMS_Centroid Elevation".
        m_name = m_category & "_" & m_caption
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' When hook is Nothing, neither the application nor the enabled flag is set here.
        If hook IsNot Nothing Then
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
                ' A failed lookup leaves pTool as Nothing, because the empty Catch discards the
                ' exception and the check below decides what happens.
                pTool = pToolbox.GetToolbyNameString("CentroidElevation_geohms")
            Catch anyException As Exception
            End Try
            If pTool Is Nothing Then
                MsgBox("CentroidElevation tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Return
            End If

            Dim gpHelper As IGPToolCommandHelper = New GPToolCommandHelperClass()
            gpHelper.SetTool(pTool)
            gpHelper.Invoke(Nothing)
        Catch ex As Exception
            ' Errors from the extension lookup or from the helper land here and are shown in full,
            ' so the user sees the exception type and its stack trace.
            MsgBox(ex.ToString)
        Finally
        End Try
    End Sub
#End Region

End Class
End Namespace
