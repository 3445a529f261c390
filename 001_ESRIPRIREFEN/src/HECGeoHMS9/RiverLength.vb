' Adds an ArcMap command that opens the geoprocessing tool named RiverLength_geohms from
' ArcToolbox. The registration functions add the class to the ArcMap commands category under its
' CLSID key. OnCreate keeps the application hook and enables the command only inside ArcMap.
' OnClick finds the ArcToolbox extension, looks the tool up by name and invokes it through a
' GPToolCommandHelper, reporting any failure in a message box.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.esriSystem

Namespace HECGeoHMS9
''' <summary>
''' COM-visible command; the ComClass class ID must match ClassId so the registration key built from
''' registerType.GUID points at this class.
''' </summary>
<ComClass("21212218-B1A4-4584-B56F-5F3FC7B9C783", "4206A770-A596-4F52-BB53-13B70719D5EB", "CE96DF62-46D8-436A-9D43-B83EC4FC4839"), _
ProgId("ESRI.PRIREFEN.HECGeoHMS9.RiverLength")> _
Public NotInheritable Class RiverLength
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    Public Const ClassId As String = "21212218-B1A4-4584-B56F-5F3FC7B9C783"
    Public Const InterfaceId As String = "4206A770-A596-4F52-BB53-13B70719D5EB"
    Public Const EventsId As String = "CE96DF62-46D8-436A-9D43-B83EC4FC4839"

#Region "ArcGIS Component Category Registration"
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

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces produce literal braces, so a GUID of 21212218-B1A4-... yields
        ' HKEY_CLASSES_ROOT\CLSID\{21212218-B1A4-...}, which is the same key Unregister later
        ' removes.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region

    Private m_application As IApplication

    Public Sub New()
        MyBase.New()
        m_category = "HEC-GeoHMS"
        m_caption = "River Length"
        m_message = m_caption
        m_toolTip = m_caption
        ' The command name becomes "HEC-GeoHMS_River Length".
        m_name = m_category & "_" & m_caption
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' A missing hook leaves m_application unset, and the enabled state is not changed here.
        If hook Is Nothing Then
            Return
        End If

        ' The cast runs before the ArcMap check, so a hook that is not an IApplication throws here
        ' rather than just disabling the command.
        m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim simpletool As IGPTool
        Try
            Dim gpHelper As IGPToolCommandHelper
            Dim arcToolbox As IArcToolbox
            Dim tbExt As IArcToolboxExtension
            Dim extID As UID = New UIDClass()
            extID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            ' The ArcToolbox extension is found by its ProgID and must be loaded, because its
            ' ArcToolbox property is read straight away.
            tbExt = CType(m_application.FindExtensionByCLSID(extID), IArcToolboxExtension)
            arcToolbox = tbExt.ArcToolbox

            ' A failed lookup is swallowed so that it falls through to the same not-found message
            ' as a lookup that returns Nothing.
            Try
                simpletool = arcToolbox.GetToolbyNameString("RiverLength_geohms")
            Catch ex As Exception

            End Try
            If simpletool Is Nothing Then
                MsgBox("RiverLength tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Return
            End If

            gpHelper = New GPToolCommandHelper
            ' SetTool must come before Invoke so that the helper has a tool to run.
            gpHelper.SetTool(simpletool)
            gpHelper.Invoke(Nothing)
        Catch ex As Exception
            ' ex.ToString shows the exception type and stack trace as well as the message.
            MsgBox(ex.ToString)
        End Try
    End Sub
End Class
End Namespace
