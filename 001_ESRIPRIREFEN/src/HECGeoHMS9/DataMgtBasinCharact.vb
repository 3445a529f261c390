' Adds an ArcMap command that opens the framework's layer selection dialog for the basin
' characteristics control layers. OnClick finds the framework extension by its ProgID and reads
' the layer list from the configuration node for this function. It marks every listed layer as an
' input that may be left empty, then passes the list to findLayers together with a help link built
' from the help topic. If the configuration node is missing, nothing is shown.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ApFramework9

Namespace HECGeoHMS9

<ComClass(DataMgtBasinCharact.ClassId, DataMgtBasinCharact.InterfaceId, DataMgtBasinCharact.EventsId)> _
Public Class DataMgtBasinCharact
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class
    ' and its COM interfaces. If you change them, existing
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "1F840283-4695-4907-AEA5-8F944A225866"
    Public Const InterfaceId As String = "CDF19D3D-C95D-4C68-BD16-3D28FEE7E7C8"
    Public Const EventsId As String = "D9F39FEC-22A5-4999-9164-0BFDE5755E29"
#End Region
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView

    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApFramework9.ApUtilsGen
    Public Overrides Sub OnCreate(ByVal hook As Object)

        m_app = hook
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory 'arc objects
        m_caption = "Data Management"
        m_message = "Data Management Basin Characteristics"

        m_name = m_category & "_" & m_caption 'localizable text
        m_toolTip = m_caption 'localizable text
        m_helpFile = ApConfig.helpFileName
        If Not ApConfig.apProgMgr Is Nothing Then
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, _
                        "DataManagementBasinCharacteristics", ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic), "")
        End If
        ' The configured or fallback topic is replaced by the fixed text on the next line, so the
        ' help link always uses that text.
        m_helpTopic = IIf(m_helpTopic = "", m_message, m_helpTopic)
        m_helpTopic = "Data Management"

    End Sub

    Public Overrides Sub OnClick()

        '---------------------------------------------------------------------------
        ' Displays the output dialog form.
        '---------------------------------------------------------------------------
        Dim uid As New UIDClass
        Dim layColl As ApLayers, lay As ApLayer
        Dim nod As MSXML2.IXMLDOMNode
        Dim pApExt As ApFramework9.ApProgWorkMgr

        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            uid = New UIDClass
            With uid
                .Value = "ApFramework9.ApProgWorkMgr"
            End With
            ' Looks up the extension by the ProgID stored in the UID. A missing extension stops
            ' the command with a message.
            pApExt = m_app.FindExtensionByCLSID(uid)
            If pApExt Is Nothing Then
                ApConfigBasic.ShowMsg("ApFramework9.ApProgWorkMgr is not loaded.", MsgBoxStyle.OkOnly, "", False, -1)
                Exit Sub
            End If
            ' Selects the ApLayers node whose TagName is CONTROLLAYERS under this function's
            ' configuration.
            nod = pApExt.GetFunctionParamNode(ApConfig.configNodeName, "DataManagementBasinCharacteristics", "ApLayers[@TagName='CONTROLLAYERS']", "")

            If Not nod Is Nothing Then
                layColl = pApExt.GetApLayers(nod, "TagName")

                ' Every layer is flagged as an input that may stay unassigned, so the dialog
                ' accepts empty choices.
                For Each lay In layColl
                    lay.ForInput = True
                    lay.AllowNull = True
                Next
                ' Builds the help anchor by replacing spaces with underscores, so Data Management
                ' becomes Data_Management.
                ApConfig.findLayers(layColl, m_caption, "", 1, ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), pApExt.iProgDebug, "", ApConfig.configNodeName("HECGeoHMS.xml"))
            End If


        Catch exc As Exception
            ' The sentinel message 20000 is never displayed; any other error is shown with the
            ' command caption.
            If StrComp(exc.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                MsgBox(exc.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally

        End Try

    End Sub

End Class
End Namespace
