' Sets up an ArcMap command whose click retrieves the CONTROLLAYERS layer list configured under
' DataManagementMainView. It marks each listed layer as a nullable input and passes the list to
' ApConfig.findLayers with the caption and a help link. OnCreate stores the application hook and
' the texts, and OnClick relies on that hook to reach the document and the work-manager extension,
' so OnCreate must run first.
Imports ESRI.PRIREFEN.HECGeoHMS9
Namespace HECGeoHMS9

''' <summary>
''' ComClass registers the command under the class, interface and events identifiers held in the
''' constants below; changing them creates a new COM identity.
''' </summary>
<ComClass(DataMgtTerrainPreprocessing.ClassId, DataMgtTerrainPreprocessing.InterfaceId, DataMgtTerrainPreprocessing.EventsId)> _
Public Class DataMgtTerrainPreprocessing
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    Public Const ClassId As String = "cba59984-fc6a-4140-94ca-fa1c803f3c69"
    Public Const InterfaceId As String = "0b20b61c-a379-4837-9ade-ca70d68a83c5"
    Public Const EventsId As String = "85a6c963-6f40-4ab7-947f-062417165bd5"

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
        m_message = "Data Management Terrain Preprocessing"
        m_name = m_category & "_" & m_caption    'localizable text

        m_toolTip = m_caption

        m_helpFile = ApConfig.helpFileName
        If ApConfig.apProgMgr IsNot Nothing Then
            ' Both this help lookup and the layer lookup in OnClick use the DataManagementMainView
            ' key.
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DataManagementMainView", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic), "")
        End If
        m_helpTopic = IIf(m_helpTopic = "", m_message, m_helpTopic)
        ' The assignment here discards the looked-up value, so the help anchor used on click is
        ' always Data_Management.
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
            ' The extension is found by its ProgID; if it is not loaded, the user is told and the
            ' click returns.
            Dim pProgWorkMgr As ApFramework9.ApProgWorkMgr = m_app.FindExtensionByCLSID(uid)
            If pProgWorkMgr Is Nothing Then
                ApConfigBasic.ShowMsg("ApFramework9.ApProgWorkMgr is not loaded.", MsgBoxStyle.OkOnly, "", False, -1L)
                Exit Sub
            End If

            Dim aNode As MSXML2.IXMLDOMNode
            aNode = pProgWorkMgr.GetFunctionParamNode(ApConfig.configNodeName, "DataManagementMainView", "ApLayers[@TagName='CONTROLLAYERS']", "")
            ' Equivalent to aNode IsNot Nothing: only a found CONTROLLAYERS node leads to the
            ' layer search, and a missing one ends the click silently.
            If aNode Is Nothing = False Then
                Dim aLayer As ApFramework9.ApLayer
                Dim aLayers As ApFramework9.ApLayers
                aLayers = pProgWorkMgr.GetApLayers(aNode, "TagName")
                For Each aLayer In aLayers
                    aLayer.ForInput = True
                    aLayer.AllowNull = True
                Next
                ' The help target joins the app path, the help file, the ::/ page reference and an
                ' anchor from the topic with spaces turned to underscores, so "Data Management"
                ' becomes "#Data_Management".
                ApConfig.findLayers(aLayers, m_caption, "", 1, ApConfigBasic.getAppPath + ApConfig.helpFileName + "::/HEC-GeoHMS4.2.htm#" + Replace(Trim(m_helpTopic), " ", "_"), pProgWorkMgr.iProgDebug, "", ApConfig.configNodeName("HECGeoHMS.xml"))
            End If
        Catch ex As System.Exception
            ' An exception whose message is exactly 20000, compared as text, ends the click
            ' without a prompt; any other message appears in an information box with the caption
            ' as title.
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
