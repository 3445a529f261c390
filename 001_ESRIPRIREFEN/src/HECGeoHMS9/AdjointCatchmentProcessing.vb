' Makes an ArcMap command that finds the Arc Hydro AdjointCatchment geoprocessing tool through the
' ArcToolbox extension and opens it. COM registration puts the class in the MxCommands category so
' ArcMap can list it. OnCreate keeps the host application, which OnClick later uses to reach the
' toolbox. Option Strict Off allows the implicit narrowing casts from Object and from the returned
' extension.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SystemUI

Namespace HECGeoHMS9
''' <summary>
''' The three GUID arguments refer to the constants below, so the COM identity is defined in a
''' single place.
''' </summary>
<ComClass(AdjointCatchmentProcessing.ClassId, AdjointCatchmentProcessing.InterfaceId, AdjointCatchmentProcessing.EventsId)> _
<ProgId("ESRI.PRIREFEN.HECGeoHMS9.AdjointCatchmentProcessing")> _
Public NotInheritable Class AdjointCatchmentProcessing
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' Must stay identical to the ComClass class ID above, because registration builds the registry
    ''' key from the type's GUID.
    ''' </summary>
    Public Const ClassId As String = "3b51322d-0e2f-47c7-81da-0faa11b9156a"
    Public Const InterfaceId As String = "17c6a115-ea9e-4728-bf82-1274f44a9722"
    Public Const EventsId As String = "5534bc07-c132-41a0-bbdc-5042459feeb9"
#End Region

    ''' <summary>
    ''' Set only in OnCreate; if the hook was Nothing it stays Nothing, and OnClick's outer Catch
    ''' reports the resulting exception.
    ''' </summary>
    Private m_application As ESRI.ArcGIS.Framework.IApplication

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces produce literal braces, for example
        ' HKEY_CLASSES_ROOT\CLSID\{3b51322d-0e2f-47c7-81da-0faa11b9156a}, matching how the class
        ' is registered.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        'required for ESRI Control Manager
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        'required for ESRI Control Manager
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region

    ''' <summary>
    ''' These fields belong to BaseCommand; m_name becomes "HEC-GeoHMS_Adjoint Catchment
    ''' Processing".
    ''' </summary>
    Public Sub New()
        m_category = "HEC-GeoHMS"
        m_caption = "Adjoint Catchment Processing"
        m_message = m_caption
        m_toolTip = m_caption
        m_name = m_category & "_" & m_caption
    End Sub

    ''' <summary>
    ''' The command is enabled only when the host implements IMxApplication, which is ArcMap; if
    ''' hook is Nothing, the method returns before m_enabled is set.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then
            Exit Sub
        End If
        m_application = hook

        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If
    End Sub

    Public Overrides Sub OnClick()
        Try
            '/////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
            ' Find the AdjointCatchment tool
            ' look inside of these toolboxes
            Dim gptool As ESRI.ArcGIS.Geoprocessing.IGPTool
            Dim gpCmdHelper As ESRI.ArcGIS.GeoprocessingUI.IGPToolCommandHelper
            Dim arcToolbox As ESRI.ArcGIS.GeoprocessingUI.IArcToolbox
            Dim arcToolboxExtension As ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension
            Dim uid As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass()
            uid.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            ' The extension is found by its ProgID string, and the result is cast implicitly to
            ' IArcToolboxExtension.
            arcToolboxExtension = m_application.FindExtensionByCLSID(uid)
            arcToolbox = arcToolboxExtension.ArcToolbox

            ' See if we can find the tool that we wish to run
            Try
                ' Lookup errors are swallowed, so a missing tool leaves gptool as Nothing and goes
                ' to the check below.
                gptool = CType(arcToolbox.GetToolbyNameString("AdjointCatchment_archydro"), ESRI.ArcGIS.Geoprocessing.IGPTool)
            Catch ex As Exception
                'Not there
            End Try

            If gptool Is Nothing Then
                MsgBox("AdjointCatchment tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
                Exit Sub
            End If

            ' SetTool must come before Invoke because the helper runs whichever tool was set.
            gpCmdHelper = New ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelper
            gpCmdHelper.SetTool(gptool)

            gpCmdHelper.Invoke(Nothing)

            '////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
        Catch ex As Exception
            ' Other failures, such as a toolbox extension that is not loaded, are shown as the
            ' full exception text.
            MsgBox(ex.ToString)
        End Try
    End Sub

End Class
End Namespace
