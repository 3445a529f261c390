' Adds an ArcMap command that writes a background map file for HMS from the focus map. OnClick
' requires a saved document first, then builds the file paths inside the map's raster directory.
' It reads three transform settings from the framework configuration and passes them to
' ExportFromGDBNew. The returned text is shown together with the .map path. A stop is signalled by
' an exception whose message is "20000", which is swallowed.
Option Strict Off
Option Explicit On 

Imports ESRI.PRIREFEN.HECGeoHMS9
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ApFramework9
Imports ApFramework9.vb6Util
Imports HECHMS9
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework

Namespace HECGeoHMS9
<Microsoft.VisualBasic.ComClass("8F4CCEC8-2A82-4465-90DD-5CF7E1982EC5", "C85EABCA-D01A-4245-A25D-1B56DB10092B", "893D03E9-7DE0-4431-BD34-7E867BD8936B")> Public Class BackgroundMap
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "Class Constants"
    Public Const ClassId As String = "8F4CCEC8-2A82-4465-90DD-5CF7E1982EC5"
    Public Const InterfaceId As String = "C85EABCA-D01A-4245-A25D-1B56DB10092B"
    Public Const EventsId As String = "893D03E9-7DE0-4431-BD34-7E867BD8936B"
#End Region

#Region "Class Variables"
    Dim m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView

    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String

#End Region

#Region "New"
    Dim m_utilsGen As New ApFramework9.ApUtilsGen
#End Region

#Region "Member Variables"

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook

        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        Me.m_bitmap = Nothing
        Me.m_category = m_hmsConfig.ToolsCategory
        Me.m_caption = "Background Map File"
        Me.m_message = "Background Map File"
        Me.m_name = Me.m_category & "_" & Me.m_caption 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
        Me.m_toolTip = Me.m_caption
        Me.m_helpFile = ApConfig.helpFileName
        ' apProgMgr is Nothing when the framework is not loaded. The fallback on the next line
        ' then picks the caption, because Nothing compares equal to "".
        If ApConfig.apProgMgr IsNot Nothing Then
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "BackgroundMapFile", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic), "")
        End If
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

        ' Whatever the lookup above produced, the help topic always ends as this fixed string.
        m_helpTopic = "Background Map"

    End Sub

    Public Overrides Sub OnClick()
        Dim lret As Boolean
        Dim tmpFileName As String
        ' A separate HMSFunctions instance from m_hmsFunctions is used for the export.
        Dim exportFunctions As New HMSFunctions


        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            ' When the document is not saved, the thrown "20000" makes the Catch below exit
            ' without any message.
            lret = m_utilsGen.IsDocumentSaved(m_app, "", Me.m_caption, False)
            If lret = False Then
                Dim msg As String = 20000
                Dim apErr As New System.ApplicationException(msg)
                Throw apErr
            End If

            m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursor
            m_mousecursor.SetCursor(2)

            ' OnClick also assumes apProgMgr is loaded; if it is Nothing, these calls throw and
            ' the message is shown.
            Dim mapName As String = ApConfig.apProgMgr.pUtils.GetMapElementName(m_doc, m_map.Name, Nothing)
            Dim dirName As String = ApConfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName, m_map.Name)
            tmpFileName = "GIS2HMSTmpFileMap.xml"
            ' A trailing backslash is added only if it is missing. For example, "C:\proj" with map
            ' name "Basin1" gives C:\proj\Basin1Map.xml and C:\proj\Basin1.map.
            dirName = IIf(Microsoft.VisualBasic.Right(dirName, 1) = "\", dirName, dirName & "\")
            Dim strTmpFile As String = dirName & mapName & "Map.xml"

            Dim strMapFile As String = dirName & mapName & ".map"

            Dim strDomNode As String
            ' Three settings under the "BackgroundMapFile" entry are passed through to the export;
            ' each one is "" when not configured.
            strDomNode = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "BackgroundMapFile", "XMLForXMLDUMP", "")
            Dim strXSLForXMLSMART As String
            strXSLForXMLSMART = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "BackgroundMapFile", "XSLForXMLSMART", "")
            Dim strXSLFN9 As String
            strXSLFN9 = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "BackgroundMapFile", "XSLForASCII", "")

            ' The export's returned text comes first in the box, followed by the .map path,
            ' whatever the result of the export.
            MsgBox(exportFunctions.ExportFromGDBNew(tmpFileName, strTmpFile, strMapFile, strDomNode, strXSLForXMLSMART, strXSLFN9, dirName, m_caption) & vbCrLf & "Map file location=" & strMapFile, MsgBoxStyle.OkOnly, m_caption)
        Catch ex As Exception
            ' A message of exactly "20000" means the user stopped the run, so nothing is shown.
            If StrComp(ex.Message, 20000, vbTextCompare) = 0 Then
                'do nothing
            Else
                MsgBox(ex.Message, vbInformation, m_caption)
            End If
        Finally

        End Try


    End Sub

#End Region


End Class
End Namespace
