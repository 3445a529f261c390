Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Windows.Forms

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI

Namespace HECGeoHMS9
''' <summary>
''' Toolbar command that opens the longest flow path toolbox tool, or asks the user to add the
''' toolbox when the tool cannot be found.
''' </summary>
<ProgId("ESRI.PRIREFEN.HECGeoHMS9.LongestFlowPath")> _
<ComClass(LongestFlowPath.ClassId, LongestFlowPath.InterfaceId, _
LongestFlowPath.EventsId)> _
Public NotInheritable Class LongestFlowPath : Inherits BaseCommand

#Region "COM GUIDs"
  ' These  GUIDs provide the COM identity for this class
  ' and its COM interfaces. If you change them, existing
  ' clients will no longer be able to access the class.
  Public Const ClassId As String = "6FF0A871-7F14-4A52-8954-1A26B1C740BF"
  Public Const InterfaceId As String = "CCEA13F5-41DA-40BC-9259-A50C33065D63"
  Public Const EventsId As String = "D8E746B1-0BF4-4B07-9AAB-81C14D7E3F73"
#End Region

  'local variables of member objects
  Private m_application As IApplication
#Region "COM Registration Function(s)"
  <ComRegisterFunction()> _
  <ComVisible(False)> _
  Public Shared Sub RegisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryRegistration(registerType)
  End Sub

  <ComUnregisterFunction()> _
  <ComVisible(False)> _
  Public Shared Sub UnregisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryUnregistration(registerType)
  End Sub

#Region "ArcGIS Component Category Registrar generated code"
  Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
    ' Braces are doubled to escape them in the format string, giving e.g.
    ' "HKEY_CLASSES_ROOT\CLSID\{6ff0a871-7f14-4a52-8954-1a26b1c740bf}".
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    ' Listing the class under the ArcMap commands category is what lets ArcMap offer it as a
    ' command.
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
    'category(24 max length),caption,message and toolTip
    m_category = "HEC-GeoHMS"
    m_caption = "Longest Flowpath"
    m_message = m_caption
    m_toolTip = m_caption

    m_name = m_category & "_" & m_caption   'we can sure the member value of name is unique with using category as prefix
  End Sub
#Region "Overridden Class Methods"
  'Occurs when this command is created
  Public Overrides Sub OnCreate(ByVal hook As Object)
    If hook Is Nothing Then
      Return
    End If

    m_application = CType(hook, IApplication)

    'Disable if it is not ArcMap
    If TypeOf hook Is IMxApplication Then
      m_enabled = True
    Else
      m_enabled = False
    End If
  End Sub

  Public Overrides Sub OnClick()
    Try
      Dim cmdToolbox As IArcToolboxExtension
      Dim uidToolbox As UID = New UIDClass
      uidToolbox.Value = "esriGeoprocessingUI.ArcToolboxExtension"
      ' If the toolbox extension is not loaded this is Nothing and the next line throws, which the
      ' outer handler reports.
      cmdToolbox = m_application.FindExtensionByCLSID(uidToolbox)

      Dim myToolbox As IArcToolbox = cmdToolbox.ArcToolbox
      Dim selectedTool As IGPTool
      ' A failed lookup is swallowed so it ends in the "not found" message below rather than an
      ' error dialog.
      Try
        selectedTool = myToolbox.GetToolbyNameString("LongestFlowpath_geohms")
      Catch ex As Exception

      End Try

      If selectedTool Is Nothing Then
        MsgBox("LongestFlowpath tool not found. Please add GeoHMS Tools to the toolbox and try again!")
      Else

        Dim m_CmdHelper As IGPToolCommandHelper
        m_CmdHelper = New GPToolCommandHelperClass
        m_CmdHelper.SetTool(selectedTool)
        m_CmdHelper.Invoke(Nothing)
      End If
    Catch ex As Exception
      ' The full exception text, stack trace included, is shown.
      MsgBox(ex.ToString())
    End Try
  End Sub
#End Region

End Class
End Namespace
