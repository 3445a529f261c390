' Implements an ArcMap command that, on click, fetches the CONTROLLAYERS layer list configured for
' DataManagementBasinProcessing. It flags each layer as a nullable input and passes the list to
' ApConfig.findLayers with the caption and a help link. OnCreate stores the application hook that
' OnClick uses, so the framework must call OnCreate first. The work-manager extension supplies
' both the configuration node and the layer list.
Imports ESRI.PRIREFEN.HECGeoHMS9
Namespace HECGeoHMS9

''' <summary>
''' These three constants fix the COM class, interface and events identifiers; changing one gives
''' the command a new COM identity.
''' </summary>
<ComClass(DataMgtBasinProcessing.ClassId, DataMgtBasinProcessing.InterfaceId, DataMgtBasinProcessing.EventsId)> _
Public Class DataMgtBasinProcessing
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    Public Const ClassId As String = "CADAB72D-9B26-4690-8715-8153C01F793A"
    Public Const InterfaceId As String = "AB6C62C6-2992-4A15-A7C1-CA6A566B06DC"
    Public Const EventsId As String = "E2EDAF4A-4BAB-42B6-9BF2-B869F940FD18"

    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Data Management"
        m_message = "Data Management Basin Processing"
        m_name = m_category & "_" & m_caption    'localizable text

        m_toolTip = m_caption

        m_helpFile = ApConfig.helpFileName
        If ApConfig.apProgMgr IsNot Nothing Then
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DataManagementBasinProcessing", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic), "")
        End If
        m_helpTopic = IIf(m_helpTopic = "", m_message, m_helpTopic)
        ' Overwrites the looked-up topic, so the help anchor built in OnClick is always
        ' Data_Management.
        m_helpTopic = "Data Management"
    End Sub
    Public Overrides Sub OnClick()
        Dim uid As New ESRI.ArcGIS.esriSystem.UIDClass
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            '* CURSOR
            m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursorClass
            m_mousecursor.SetCursor(2)

            uid = New ESRI.ArcGIS.esriSystem.UIDClass
            uid.Value = "ApFramework9.ApProgWorkMgr"
            ' A Nothing result means the extension is not loaded, and the click then stops after
            ' the message.
            Dim pProgWorkMgr As ApFramework9.ApProgWorkMgr = m_app.FindExtensionByCLSID(uid)
            If pProgWorkMgr Is Nothing Then
                ApConfigBasic.ShowMsg("ApFramework9.ApProgWorkMgr is not loaded.", MsgBoxStyle.OkOnly, "", False, -1L)
                Exit Sub
            End If

            Dim aNode As MSXML2.IXMLDOMNode
            aNode = pProgWorkMgr.GetFunctionParamNode(ApConfig.configNodeName, "DataManagementBasinProcessing", "ApLayers[@TagName='CONTROLLAYERS']", "")
            ' Parsed as (aNode Is Nothing) = False, so the block runs only when the node exists;
            ' otherwise the click ends quietly.
            If aNode Is Nothing = False Then
                Dim aLayer As ApFramework9.ApLayer
                Dim aLayers As ApFramework9.ApLayers
                aLayers = pProgWorkMgr.GetApLayers(aNode, "TagName")
                For Each aLayer In aLayers
                    aLayer.ForInput = True
                    aLayer.AllowNull = True
                Next
                ' The help argument joins the app path, the help file name, a ::/ page reference
                ' and an anchor made from the trimmed topic with spaces turned to underscores, so
                ' "Data Management" becomes "#Data_Management".
                ApConfig.findLayers(aLayers, m_caption, "", 1, ApConfigBasic.getAppPath + ApConfig.helpFileName + "::/HEC-GeoHMS4.2.htm#" + Replace(Trim(m_helpTopic), " ", "_"), pProgWorkMgr.iProgDebug, "", ApConfig.configNodeName("HECGeoHMS.xml"))
            End If
        Catch ex As System.Exception
            ' An exception whose message is exactly 20000, compared case-insensitively, ends the
            ' click silently; any other is shown in an information box titled with the caption.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) = 0 Then
                Exit Sub
            Else
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try
    End Sub

End Class
End Namespace
