Option Strict On
Option Explicit On

Namespace HECGeoHMS9
  ''' <summary>
  ''' Menu command of the Hydrologic Parameters menu that opens the Select HMS Processes tool of the
  ''' project's toolbox, like the other tool launchers.
  ''' </summary>
  <ComClass(SelectHMSProcess.ClassId, SelectHMSProcess.InterfaceId, SelectHMSProcess.EventsId)> _
  Public NotInheritable Class SelectHMSProcess
  Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

  ''' <summary>
  ''' These are the COM class, interface and events IDs that the ComClass attribute uses.
  ''' </summary>
  Public Const ClassId As String = "15A00D0E-0D18-4C63-AF70-EB6DE7576B0B"
  Public Const InterfaceId As String = "D0866CF8-A773-48AB-B349-FD0BBC99512E"
  Public Const EventsId As String = "5DFD1A67-59D7-4B89-9B6D-0AAEC6CB4E9A"

  Private m_application As ESRI.ArcGIS.Framework.IApplication

  Public Sub New()
    MyBase.New()
    m_category = HMSConfig.GEOHMSTOOLS_NAME
    m_caption = "Select HMS Processes"
    m_message = m_caption
    m_toolTip = m_caption
    m_name = m_category & "_" & m_caption
  End Sub

  ''' <summary>
  ''' The command is enabled only when the hook is an ArcMap application. A Nothing hook leaves
  ''' m_application unset.
  ''' </summary>
  Public Overrides Sub OnCreate(ByVal hook As Object)
    If Not hook Is Nothing Then
      m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)
      m_enabled = TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication
    End If
  End Sub

  Public Overrides Sub OnClick()
    Try
      Dim toolboxUid As New ESRI.ArcGIS.esriSystem.UID
      ' The ArcToolbox extension is found by its ProgID.
      toolboxUid.Value = "esriGeoprocessingUI.ArcToolboxExtension"
      Dim toolBoxExt As ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension = CType(m_application.FindExtensionByCLSID(toolboxUid), ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension)
      ' The tool is looked up by its name string, and the result is Nothing when the toolbox
      ' holding it has not been added.
      Dim tool As ESRI.ArcGIS.Geoprocessing.IGPTool = toolBoxExt.ArcToolbox.GetToolByNameString("SelectHMSProcesses_geohms")
      If tool Is Nothing Then
        MsgBox("SelectHMSProcesses tool not found. Please add the project's tools to the toolbox and try again!")
        Exit Sub
      End If
      ' The helper opens the tool's dialog, and Invoke(Nothing) gives it no parent window.
      Dim commandHelper As ESRI.ArcGIS.GeoprocessingUI.IGPToolCommandHelper = New ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelper
      commandHelper.SetTool(tool)
      commandHelper.Invoke(Nothing)
    Catch ex As Exception
      ' Any failure, such as a missing toolbox extension, is shown in full with its stack trace.
      MsgBox(ex.ToString)
    End Try
  End Sub
End Class
End Namespace
