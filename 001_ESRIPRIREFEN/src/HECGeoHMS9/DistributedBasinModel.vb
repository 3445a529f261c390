' Exports the focus map's basin data to an HEC-HMS basin file when the ArcMap command is clicked.
' OnCreate must run first, because it stores the application hook and sets the caption used as the
' title of OnClick's message boxes. OnClick stops unless the document has been saved. It then
' builds output paths in the map's raster folder, reads three transform settings for this command
' from the configuration, and passes them all to HMSFunctions.ExportFromGDBNew. The text that call
' returns is shown together with the basin file path, and errors are reported in message boxes
' rather than raised to ArcMap.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9 '.ApProgWorkMgr, ApUtilsGen
Imports ApUniqueIDMgr

Namespace HECGeoHMS9
<ComClass(DistributedBasinModel.ClassId, DistributedBasinModel.InterfaceId, DistributedBasinModel.EventsId)> _
Public Class DistributedBasinModel
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "9DC09373-0E15-418F-8A94-433383E6D857"
    Public Const InterfaceId As String = "F91DB424-2857-4077-BAA2-92633A17D125"
    Public Const EventsId As String = "8228A83C-01A8-4149-9711-BA4E14769C1C"
#End Region

#Region "Class Member Variables"
    ''' <summary>
    ''' Set in OnCreate; OnClick reloads the document, focus map and active view from it on every
    ''' click rather than caching them at creation.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String

    Private m_utilsGen As ApUtilsGen = New ApUtilsGen
#End Region

#Region "Class Constructor"
    Public Sub New()
    End Sub

#End Region

#Region "Overridden Class Methods"
    Public Overrides Sub OnClick()
        Dim myHMSFunctions As New HMSFunctions
        Dim strErrorMsg As String
        Dim hasProject As Boolean
        Dim sTempFileName As String
        Dim sFolder As String
        Dim sSubbasinFCBasin As String
        Dim sOutputBasin As String
        Dim pMapName As String
        Dim sXMLBasinSmart As String
        Dim sXSLBasinHMS As String
        Dim sXSLForASCII As String

        Try
            m_doc = CType(m_app.Document, IMxDocument)
            ' the focus MAP. This gets modified as you drill down into elements
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)

            ' An unsaved document ends the export: the code 20000 is thrown as the message text so
            ' the Catch block can recognise it and show no message box of its own.
            hasProject = m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False)
            If Not hasProject Then
                strErrorMsg = CStr(20000)
                Throw New ApplicationException(strErrorMsg)
            End If

            ' set cursor
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2) ' Wait Cursor 

            pMapName = ApConfig.apProgMgr.pUtils.GetMapElementName(m_doc, m_map.Name)

            sFolder = ApConfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName, m_map.Name)
            sTempFileName = "GIS2HMSTmpFileBasin.xml"
            ' Ensures exactly one trailing backslash before file names are appended, so C:\hms
            ' becomes C:\hms\ while C:\hms\ is left unchanged.
            sFolder = IIf(Right(sFolder, 1) = "\", sFolder, sFolder & "\")

            ' For a map element named Sub1 in C:\hms\ this gives C:\hms\Sub1Basin.xml and
            ' C:\hms\Sub1.basin, while the temporary file name is passed without a folder.
            sSubbasinFCBasin = sFolder & pMapName & "Basin.xml"
            sOutputBasin = sFolder & pMapName & ".basin"

            ' All three settings are looked up under the DistributedBasinModel key of the
            ' configuration node, so that key must match this command's entry.
            sXMLBasinSmart = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DistributedBasinModel", "XMLForXMLDUMP")
            sXSLBasinHMS = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DistributedBasinModel", "XSLForXMLSMART")
            sXSLForASCII = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DistributedBasinModel", "XSLForASCII")

            MsgBox(myHMSFunctions.ExportFromGDBNew(sTempFileName, sSubbasinFCBasin, sOutputBasin, sXMLBasinSmart, sXSLBasinHMS, sXSLForASCII, _
                                              sFolder, m_caption) & vbCrLf & "Basin file location=" _
                       & sOutputBasin, MsgBoxStyle.OkOnly, m_caption)
        Catch ex As Exception
            ' Any other error is shown once as an information box; the 20000 case stays silent
            ' here.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Distributed Basin Model"
        m_message = "Distributed Basin Model"
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        ' With no program manager, m_helpTopic stays Nothing, which VB compares as equal to an
        ' empty string, so the caption becomes the help topic.
        If ApConfig.apProgMgr IsNot Nothing Then
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DistributedBasinModel", ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic))
        End If
        ' if help topic is not supplied, use caption
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub ' OnCreate()

#End Region

End Class
End Namespace
