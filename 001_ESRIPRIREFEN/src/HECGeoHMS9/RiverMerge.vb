' Implements an ArcMap command that merges river features using HEC-GeoHMS project layers.
' OnCreate stores the application and document and takes captions and the help file from HMSConfig
' and ApConfig. OnClick checks that the ApFramework9 progress manager is loaded and resolves the
' help topic once. It then calls FindLayers to rebuild the ProjectPoint, River and Subbasin layer
' set when the cached set fails AllLayersOk or debugging is on. mergeRivers runs only when
' FindLayers returns 0. The cache m_apLayers is cleared after every click and whenever the active
' view changes, so each run looks the layers up again.
Imports System

Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Imports ESRI.PRIREFEN.HECGeoHMS9

Namespace HECGeoHMS9

<ComClass("08657D59-786A-42FA-8228-4FF5B4A4A297", "BF312077-3F7B-488C-9191-47FC762656CD", "8F3E19FB-7176-458B-96F1-B159781C1151")> _
Partial Public Class RiverMerge
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    Public Const ClassId As String = "08657D59-786A-42FA-8228-4FF5B4A4A297"
    Public Const InterfaceId As String = "BF312077-3F7B-488C-9191-47FC762656CD"
    Public Const EventsId As String = "8F3E19FB-7176-458B-96F1-B159781C1151"

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Created with the instance and shared by OnClick's layer check and the merge call.
    ''' </summary>
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String

    Private m_utilsGen As ApFramework9.ApUtilsGen
    Private m_apLayers As ApFramework9.ApLayers
    Private m_progMgr As ApFramework9.ApProgWorkMgr


    'Our member variables
    Private m_MapName As String

    'MxDocument 
    Private mxDoc_ActiveViewChangedEvt As ESRI.ArcGIS.ArcMapUI.IDocumentEvents_ActiveViewChangedEventHandler
    ''' <summary>
    ''' Dropping the cached layers when the active view changes keeps a later run from using layers
    ''' from a different map.
    ''' </summary>
    Private Sub MxDoc_ActiveViewChanged()
        m_apLayers = Nothing
    End Sub


#Region "files"
    Private C_WATERSHED As String = "WATERSHED"
    Private C_RIVERLINE As String = "RIVERLINE"
    Private C_VIPOINT As String = "VIPOINT"

#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' The hook must be an IApplication that has a document, because both are used immediately.
        m_app = CType(hook, IApplication)
        m_doc = CType(m_app.Document, IMxDocument)
        RerouteEvents()

        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        ' m_utilsGen stays Nothing when the progress manager was not yet loaded at creation time.
        If Not ApConfig.apProgMgr Is Nothing Then m_utilsGen = ApConfig.apProgMgr.pUtils

        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "River Merge"
        m_message = "River Merge"
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
    End Sub
    Public Overrides Sub OnClick()
        Try
            ' The document and focus map are read again on every click, because the focused map
            ' can differ from the one present at OnCreate.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' The progress manager is taken from ApConfig on demand, so a manager loaded after
            ' OnCreate is still found on a later click.
            If (m_progMgr Is Nothing) Then m_progMgr = ApConfig.apProgMgr

            If (m_progMgr Is Nothing) Then
                MsgBox("ApFramework9.ApProgWorkMgr is not loaded.")
                Exit Sub
            End If

            ' The topic is looked up only once per instance. An empty configured value falls back
            ' to the caption, "River Merge".
            If (m_helpTopic = "") Then
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam( _
                                                ApConfig.configNodeName, _
                                                Me.GetType.Name, _
                                                ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic), _
                                                "")
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            End If

            Dim err As Integer
            ' Or does not short-circuit, so both sides are evaluated. Any nonzero iProgDebug
            ' forces a fresh FindLayers even when the cached layers pass the check.
            If (Not (m_hmsFunctions.AllLayersOk(m_apLayers)) Or _
                     m_progMgr.iProgDebug <> 0) Then
                err = FindLayers()
            Else
                err = 0
            End If

            ' Any nonzero err skips the merge (FindLayers returns 2 on failure), and nothing
            ' further is reported here.
            If (err = 0) Then mergeRivers(m_hmsConfig, m_hmsFunctions, m_apLayers)

        Catch ex As Exception
            ' An exception whose message equals the text "20000", compared case-insensitively, is
            ' not shown. Every other message appears in an information box titled with the
            ' caption.
            If (StrComp(ex.Message, 20000, CompareMethod.Text) <> 0) Then _
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)

        Finally
            ' Clearing the cache here means the next click starts with m_apLayers set to Nothing.
            m_apLayers = Nothing
        End Try
        Exit Sub
    End Sub
    ''' <summary>
    ''' Builds a fresh ApLayers request, resolves it against the map through the progress manager
    ''' and leaves the result in m_apLayers. Returns 0 on success and 2 when any step throws,
    ''' including when no layers come back.
    ''' </summary>
    Private Function FindLayers() As Integer
        Dim fProject As ApFramework9.ApLayer
        Dim fFields As ApFramework9.ApFields, fField As ApFramework9.ApField
        Dim fResults As ApFramework9.dCollection
        Dim lResults As ApFramework9.dCollection

        FindLayers = 0
        Try
            m_apLayers = New ApFramework9.ApLayers

            ' Each request names a tag and the expected geometry: ProjectPoint as points, River as
            ' polylines and Subbasin as polygons. Each is added under its own TagName.
            fProject = m_apLayers.Create("ProjectPoint", True, , , , esriGeometryType.esriGeometryPoint, , False)
            m_apLayers.Add(fProject, fProject.TagName)
            fProject = m_apLayers.Create("River", True, , , , esriGeometryType.esriGeometryPolyline, , False)
            m_apLayers.Add(fProject, fProject.TagName)
            fProject = m_apLayers.Create("Subbasin", True, , , , esriGeometryType.esriGeometryPolygon, , False)
            m_apLayers.Add(fProject, fProject.TagName)

            fFields = New ApFramework9.ApFields
            fField = fFields.Create("HIDORG", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeInteger, "HIDORG", "HIDORG", 8, 0, "HIDORG")
            fFields.Add(fField, fField.TagName)
            fField = fFields.Create("HIDNEW", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeInteger, "HIDNEW", "HIDNEW", 8, 0, "HIDNEW")
            fFields.Add(fField, fField.TagName)
            fField = fFields.Create("STATUS", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeInteger, "STATUS", "STATUS", 4, 0, "STATUS")
            fFields.Add(fField, fField.TagName)
            fField = fFields.Create("DATETIME", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString, "DATETIME", "DATETIME", 24, 0, "DATETIME")
            fFields.Add(fField, fField.TagName)

            '   load up the dCollection object for the tool
            fResults = New ApFramework9.dCollection
            ' The collection passes the caption, help path, help topic, debug flag, map name and
            ' config node to the lookup. Each value is keyed by the manager's resource string for
            ' that setting.
            fResults.Add(m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkCaption))
            ' Spaces in the topic become underscores in the page anchor, so a topic of "River
            ' Merge" gives "#River_Merge" after the help file and page name.
            fResults.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & _
                         Replace(Trim(m_helpTopic), " ", "_"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpFile))
            fResults.Add("", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic))
            fResults.Add(0, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkProgDebug))
            fResults.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkMapName))
            fResults.Add(ApConfig.configNodeName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkConfigNodeName))

            '   check to see if there are any errors, if yes, output them and stop.
            lResults = ApConfig.apProgMgr.GetApLayersByCollection(m_apLayers, fResults)

            ' The lookup returns the resolved layers at index 0. When those are Nothing, an
            ' ApError is at index 1.
            m_apLayers = lResults.GetValue(0)
            If (m_apLayers Is Nothing) Then
                Dim err As ApFramework9.ApError
                err = lResults.GetValue(1)
                If Not (err Is Nothing) Then
                    ' This exception is caught below, so the caller receives only the return code
                    ' 2 and not the error description.
                    Throw New ApplicationException(err.Description)
                Else
                    Throw New ApplicationException("")
                End If
            End If

        Catch ex As Exception
            FindLayers = 2
        End Try
        Exit Function
    End Function

End Class

End Namespace
