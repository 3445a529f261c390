' Implements an ArcMap command that reads the CONTROLLAYERS layer list from the framework's XML
' configuration and passes it to ApConfig.findLayers. OnCreate must run before OnClick, because it
' stores the application hook, builds the HMSConfig that supplies the category, and resolves the
' help topic that OnClick passes on. OnClick finds the ApProgWorkMgr extension, flags every
' configured layer, and reports any error except one whose message is "20000".
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports System

Namespace HECGeoHMS9
<ComClass(LayerSetup.ClassId, LayerSetup.InterfaceId, LayerSetup.EventsId)> _
Public Class LayerSetup : Inherits BaseCommand
#Region "COM GUIDs"
  ' These  GUIDs provide the COM identity for this class 
  ' and its COM interfaces. If you change them, existing 
  ' clients will no longer be able to access the class.
  Public Const ClassId As String = "AFEC9149-4B17-4B93-99C4-9FD4A4D75E98"
  Public Const InterfaceId As String = "68A08342-23BC-49BF-A401-452D1B463484"
  Public Const EventsId As String = "82EA32F5-1362-4705-B48E-2D44E2174777"
#End Region
  Private m_app As IApplication
  Private m_doc As IMxDocument
  Private m_map As IMap
  Private m_activeview As IActiveView
  Private m_hmsConfig As HMSConfig
  Private m_mousecursor As IMouseCursor
  Private m_hmsFunctions As New HMSFunctions
  Private m_helpTopic As String
  Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGen

  Public Overrides Sub OnCreate(ByVal hook As Object)
    m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)
    m_hmsConfig = New HMSConfig(m_app, True, "hms")
    MyBase.m_bitmap = Nothing
    MyBase.m_category = m_hmsConfig.ToolsCategory
    MyBase.m_caption = "Data Management"
    MyBase.m_message = "Data Management Project View"
    ' Prefixing the caption with the category keeps the command name distinct from commands in
    ' other categories.
    MyBase.m_name = MyBase.m_category & "_" & MyBase.m_caption
    MyBase.m_toolTip = MyBase.m_caption
    MyBase.m_helpFile = ApConfig.helpFileName
    If Not ApConfig.apProgMgr Is Nothing Then
      m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, _
         "DataManagementProjectView", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic), "")
    End If
    ' Falls back to the command message when no program manager was available or the configured
    ' topic is empty, so findLayers always gets a non-empty topic.
    m_helpTopic = IIf(m_helpTopic = "", MyBase.m_message, m_helpTopic)
  End Sub

  Public Overrides Sub OnClick()
    Try
      ' The document and focus map are read again on each click, so the map that is active at
      ' click time is used.
      m_doc = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
      m_map = m_doc.FocusMap
      m_activeview = m_map
      m_mousecursor = New MouseCursor
      m_mousecursor.SetCursor(2)
      Dim uid As New ESRI.ArcGIS.esriSystem.UID
      uid.Value = "ApFramework9.ApProgWorkMgr"
      ' The lookup returns Nothing when the extension is not loaded, and that case is handled
      ' next.
      Dim apProgMgr As ApFramework9.ApProgWorkMgr = CType(m_app.FindExtensionByCLSID(uid), ApFramework9.ApProgWorkMgr)
      If apProgMgr Is Nothing Then
        ApConfigBasic.ShowMsg("ApFramework9.ApProgWorkMgr is not loaded.")
        Exit Sub
      End If
      Dim pXMLLayerNode As MSXML2.IXMLDOMNode = Nothing
      ' The XPath selects the ApLayers element whose TagName attribute is CONTROLLAYERS; if there
      ' is no such node, the click does nothing further.
      pXMLLayerNode = apProgMgr.GetFunctionParamNode(ApConfig.configNodeName, _
      "DataManagementProjectView", "ApLayers[@TagName='CONTROLLAYERS']", "")
      If Not (pXMLLayerNode Is Nothing) Then
        Dim pApLayers As ApFramework9.ApLayers
        pApLayers = apProgMgr.GetApLayers(pXMLLayerNode)
        Dim pApLayer As ApFramework9.ApLayer
        For Each pApLayer In pApLayers
          pApLayer.ForInput = True 'true for input, false for output
          pApLayer.AllowNull = True
        Next
        ApConfig.findLayers(pApLayers, MyBase.m_caption, m_helpTopic, 1, ApConfigBasic.getAppPath() & MyBase.m_helpFile, apProgMgr.iProgDebug, , ApConfig.configNodeName("HECGeoHMS.xml"))
        Exit Sub
      End If
    Catch ex As Exception
      ' An exception whose message equals "20000" (case-insensitive) is not shown; every other
      ' exception is shown with the caption as the title.
      If StrComp(ex.Message, CStr(20000), vbTextCompare) <> 0 Then
        MsgBox(ex.Message, MsgBoxStyle.Information, MyBase.m_caption)
      End If
    Finally
    End Try
  End Sub

End Class
End Namespace
