' Adds an ArcMap command that writes a basin model file for the focus map. OnCreate sets the
' command's captions and help topic from HMSConfig and the program manager's settings, and it must
' run first because it stores the application hook that OnClick reads. OnClick needs the map
' document to be saved. It builds the output paths in the map's raster folder, reads three
' transform settings and passes them all to HMSFunctions.ExportFromGDBNew. It then shows the
' returned text together with the basin file path.
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports Microsoft.VisualBasic
Imports ApFramework9
Imports ApHydro

Namespace HECGeoHMS9
<ComClass(LumpedBasinModel.ClassId, LumpedBasinModel.InterfaceId, LumpedBasinModel.EventsId)> _
Public Class LumpedBasinModel
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "52649940-9F77-486D-9C73-FBFD09B2B741"
    Public Const InterfaceId As String = "042C3055-2704-4E75-95E7-3B83A0F14CA3"
    Public Const EventsId As String = "A89E05CE-48B6-4862-BF16-03FCF908F90A"
#End Region

#Region "Class Constants"
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass

#End Region

#Region "Methods"


    Public Sub New()

    End Sub
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' The hook is kept as the IApplication, and OnClick later gets the document and focus map
        ' from it.
        m_app = hook
        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Basin Model File"
        m_message = "Basin Model File"
        ' The command name joins the category and the caption, for example "Category_Basin Model
        ' File".
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName

        If ApConfig.apProgMgr IsNot Nothing Then
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "LumpedBasinModel", ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic))
        End If
        ' In VB, Nothing = "" is True, so the caption becomes the help topic both when apProgMgr
        ' is Nothing and when the setting comes back empty.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

    End Sub
    Public Overrides Sub OnClick()

        Dim mapElementName As String
        Dim rasterLocation As String
        Dim pInstanceName As String

        Dim xmlFile, xmlDump, basinFile, xmlXSL, xmlXSLAscci As String


        Dim hmsFunct As New HMSFunctions
        Try

            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            ' An unsaved document ends the command here through the save message, which the Catch
            ' block then recognises.
            If Not m_utilsGen.IsDocumentSaved(m_app, , Me.m_caption) Then
                Throw New ApplicationException(ApMessages.MSG_SAVE_DOCUMENT)
            End If

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)


            'get basin element name
            mapElementName = ApConfig.apProgMgr.pUtils.GetMapElementName(m_doc, m_map.Name)

            'Get the map's rasterdefault location
            rasterLocation = ApConfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName, m_map.Name)

            pInstanceName = "GIS2HMSTmpFileBasin.xml"


            ' A trailing backslash is added only if it is missing, so a folder "D:\proj" and a map
            ' element "Sub1" give "D:\proj\Sub1.basin" and "D:\proj\Sub1Basin.xml".
            rasterLocation = IIf(Strings.Right(rasterLocation, 1) = "\", rasterLocation, rasterLocation & "\")


            xmlFile = rasterLocation & mapElementName & "Basin.xml"
            basinFile = rasterLocation & mapElementName & ".basin"

            ' All three settings are read from the "LumpedBasinModel" entry under the same config
            ' node that the help topic uses.
            xmlDump = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "LumpedBasinModel", "XMLForXMLDUMP")
            xmlXSL = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "LumpedBasinModel", "XSLForXMLSMART")
            xmlXSLAscci = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "LumpedBasinModel", "XSLForASCII")


            MsgBox(hmsFunct.ExportFromGDBNew(pInstanceName, xmlFile, basinFile, xmlDump, xmlXSL, xmlXSLAscci, rasterLocation, m_caption) & vbNewLine & "Basin file location=" & basinFile, , m_caption)
        Catch ex As Exception

            ' The match is case-insensitive, and only errors other than the save message are shown
            ' to the user.
            If StrComp(ex.Message, ApMessages.MSG_SAVE_DOCUMENT, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If

        Finally


        End Try
    End Sub

#End Region
End Class
End Namespace
