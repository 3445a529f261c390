' Implements an ArcMap command that writes a grid cell file for the map in focus. OnCreate sets
' the command's caption, category and help topic from the HMS and program-manager configuration.
' OnClick stops if the document is not saved, then builds output paths in the map's raster folder.
' It passes them, with three configured transform files, to HMSFunctions.ExportFromGDBNew and
' shows the returned message. Any error is reported in a message box, except the unsaved-document
' abort, which ends silently.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry

Imports System.IO
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.HECGeoHMS9
Imports System.Windows.Forms

Namespace HECGeoHMS9
<ComClass(GridCellFile.ClassId, GridCellFile.InterfaceId, GridCellFile.EventsId)> _
Public Class GridCellFile
	Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' These COM identifiers are tied to the class by the ComClass attribute, so changing them
    ''' changes the class's COM identity.
    ''' </summary>
    Public Const ClassId As String = "A82F3DBB-3A15-44B7-A339-DD74BB8AF38B"
    Public Const InterfaceId As String = "1BBCB630-89CA-4BE4-8341-53EE682D0E21"
    Public Const EventsId As String = "23E4397E-4602-4907-A82D-5D32B7F8D646"

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApFramework9.ApUtilsGen

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Grid Cell File"
        m_message = "Grid Cell File"
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        If ApConfig.apProgMgr IsNot Nothing Then
            ' The help topic is read only when a program manager exists, and an empty result falls
            ' back to the caption on the next line.
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GridCellParameter", ApFramework9.ApKeyConstants.apkHelpTopic, "")
        End If
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

    End Sub

    Public Overrides Sub OnClick()
        Dim _hms As New HMSFunctions

        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = TryCast(m_map, IActiveView)

            Dim isDocSaved As Boolean = m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False)
            If (Not (isDocSaved)) Then
                ' The number becomes the text "20000", and the Catch block matches it to skip the
                ' message box when the document is unsaved.
                Dim errMsg As String = 20000
                Throw New ApplicationException(errMsg)
            End If


            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2) 'hourglass
            Dim srcMapName As String = ApConfig.apProgMgr.pUtils.GetMapElementName(m_doc, m_map.Name, Nothing)
            Dim rasterLoc As String = ApConfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName, m_map.Name)

            Dim tmpFile As String = "GIS2HMSTmpFileMod.xml"
            ' The folder needs a trailing backslash before names are appended: "C:\Data" becomes
            ' "C:\Data\", so a map element "Basin" yields "C:\Data\BasinMod.xml" and
            ' "C:\Data\Basin.mod".
            rasterLoc = IIf(Right(rasterLoc, 1) = "\", rasterLoc, rasterLoc & "\")
            Dim gdbfile1 As String = rasterLoc & srcMapName & "Mod.xml"
            Dim seqinputfile As String = rasterLoc & srcMapName & ".mod"

            Dim modXMLFile As String = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GridCellParameterFile", "XMLForXMLDUMP", "")
            Dim xslXMLFile As String = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GridCellParameterFile", "XSLForXMLSMART", "")
            Dim xslASCIIFile As String = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GridCellParameterFile", "XSLForASCII", "")
            Dim msg As String
            ' The function gets the temporary file name, both output paths, the three configured
            ' transform files and the folder, and returns the text shown to the user.
            msg = _hms.ExportFromGDBNew(tmpFile, gdbfile1, seqinputfile, modXMLFile, xslXMLFile, xslASCIIFile, rasterLoc, m_caption)
            msg = msg & vbCrLf & "Gridcell file location=" & seqinputfile
            MsgBox(msg, , m_caption)

        Catch ex As Exception
            ' Every exception except the unsaved-document marker is shown as information, so
            ' errors never propagate out of OnClick.
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally
        End Try

    End Sub

End Class
End Namespace
