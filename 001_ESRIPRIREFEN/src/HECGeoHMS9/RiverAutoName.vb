Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.GeoprocessingUI

Namespace HECGeoHMS9
  <ComClass(RiverAutoName.ClassId, RiverAutoName.InterfaceId, RiverAutoName.EventsId)> _
  <ProgId("ESRI.PRIREFEN.HECGeoHMS9.RiverAutoName")> _
  Public NotInheritable Class RiverAutoName
  Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "Class Constants"
  Public Const ClassId As String = "48AFD309-7BF3-4F73-9903-101346D5732B"
  Public Const InterfaceId As String = "304C612A-61D2-4402-A1CB-1BB825949AAA"
  Public Const EventsId As String = "CF35FF50-B1D0-4B07-89C0-9173A72C0874"
#End Region

#Region "COM Registration Function(s)"
  <ComRegisterFunction(), ComVisible(False)> _
  Public Shared Sub RegisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryRegistration(registerType)

    'Add any COM registration code after the ArcGISCategoryRegistration() call
  End Sub

  <ComUnregisterFunction(), ComVisible(False)> _
  Public Shared Sub UnregisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryUnregistration(registerType)

    'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
  End Sub

  Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
    ' The tripled braces emit literal braces around the GUID, giving
    ' HKEY_CLASSES_ROOT\CLSID\{48AFD309-7BF3-4F73-9903-101346D5732B}.
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    ' Registers the class in the ArcMap commands category so the command can be placed on
    ' toolbars.
    MxCommands.Register(regKey)
  End Sub

  Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    MxCommands.Unregister(regKey)
  End Sub
#End Region

  Private m_application As IApplication

  ''' <summary>
  ''' A class constructor for creating instance with its own variables
  ''' These variables should be unchangeable/fixed
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub New()
    MyBase.New()
    'Base class values are used for MxCommand
    m_category = "HEC-GeoHMS" 'localizable text
    m_caption = "River Auto Name"    'localizable text
    m_message = m_caption       'localizable text
    m_toolTip = m_caption       'localizable text
    ' The name must stay unique and unlocalized, because it identifies the command independently
    ' of the caption text.
    m_name = m_category & "_" & m_caption  'unique id, non-localizable 
  End Sub

  ''' <summary>
  ''' Occurs when this command is created
  ''' </summary>
  ''' <param name="hook">Instance of the application</param>
  ''' <remarks></remarks>
  Public Overrides Sub OnCreate(ByVal hook As Object)
    If Not hook Is Nothing Then
      ' Option Strict is on, so a hook that is not an IApplication makes this cast throw.
      m_application = CType(hook, IApplication)

      'Disable if it is not ArcMap
      If TypeOf hook Is IMxApplication Then
        m_enabled = True
      Else
        m_enabled = False
      End If
    End If
  End Sub

  ''' <summary>
  ''' Occurs when this command is clicked
  ''' </summary>
  ''' <remarks></remarks>
  Public Overrides Sub OnClick()
    Dim toolName As String = ""

    Try
      Dim toolboxUid As New UID
      toolboxUid.Value = "esriGeoprocessingUI.ArcToolboxExtension"
      Dim toolBoxExt As IArcToolboxExtension = CType(m_application.FindExtensionByCLSID(toolboxUid), IArcToolboxExtension)
      Dim toolBox As IArcToolbox = toolBoxExt.ArcToolbox
      Dim tool As IGPTool = Nothing
      ' Lookup errors are swallowed so that a missing tool falls through to the single not-found
      ' message below.
      Try
        tool = toolBox.GetToolbyNameString("RiverAutoName_geohms")
      Catch ex As Exception
      End Try

      If tool Is Nothing Then
        MsgBox("RiverAutoName tool not found. Please add GeoHMS Tools to the toolbox and try again!")
        Exit Sub
      End If
      Dim commandHelper As IGPToolCommandHelper = New GPToolCommandHelper
      commandHelper.SetTool(tool)
      ' Opens the tool's geoprocessing dialog. Nothing is passed in place of a parent window.
      commandHelper.Invoke(Nothing)
    Catch ex As Exception
      MsgBox(ex.ToString)
    End Try
  End Sub
End Class
End Namespace
