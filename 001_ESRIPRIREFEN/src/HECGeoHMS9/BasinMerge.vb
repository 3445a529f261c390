' Merge-basins command for ArcMap that prepares HMS settings and finds its working layers before
' running the merge. OnCreate builds an HMSConfig from the hook and sets the caption, category and
' help file. OnClick then caches the document, focus map and active view, and gets the
' ApProgWorkMgr. It resolves a help topic once and calls findLayers to bind the ProjectPoint,
' River and Subbasin layers into m_apLayers. It passes these with the config to mergeBasins only
' when that call returns 0. OnClick's Finally block and the active-view handler both reset
' m_apLayers, so no run reuses layers bound by an earlier one.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.Carto
Imports System.IO
Imports ESRI.ArcGIS.Editor
Imports System.Data.OleDb
Imports ESRI.ArcGIS.Utility.Converters
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Drawing
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports System.Runtime.InteropServices

Namespace HECGeoHMS9
<ComClass(BasinMerge.ClassId, BasinMerge.InterfaceId, BasinMerge.EventsId)> _
Partial Public Class BasinMerge
    Inherits BaseCommand

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Created with the instance so OnClick can call AllLayersOk before any layer lookup.
    ''' </summary>
    Private m_hmsFunctions As HMSFunctions = New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen
    Private m_graphCon As IGraphicsContainer
    Private m_apLayers As ApFramework9.ApLayers
    Private m_progMgr As ApFramework9.ApProgWorkMgr
    Private m_MapName As String
    Private mxDoc_ActiveViewChangedEvt As IDocumentEvents_ActiveViewChangedEventHandler
    Private C_WATERSHED As String = "WATERSHED"
    Private C_RIVERLINE As String = "RIVERLINE"
    Private C_VIPOINT As String = "VIPOINT"

#Region "COM Class Interface"
    Public Const ClassId As String = "2459F0EF-3522-4AFF-BD04-695A9ABD4A77"
    Public Const InterfaceId As String = "05B2BA47-23D3-42CD-B3CD-C1548574940D"
    Public Const EventsId As String = "CD850E30-B41C-4B08-9B4A-89E6D4B70050"
#End Region

    ''' <summary>
    ''' Drops the cached layer set so layers bound while another view was active are not reused.
    ''' </summary>
    Private Sub MxDoc_ActiveViewChanged()
        m_apLayers = Nothing
    End Sub


    Public Overrides Sub OnCreate(ByVal hook As Object)

        ' The hook is cast without a null or type check, so a hook that is not an IApplication
        ' throws here.
        m_app = DirectCast(hook, IApplication)
        ' The config supplies the tools category read two lines below.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Basin Merge"
        m_message = "Basin Merge"
        m_name = "BasinMerge"
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
    End Sub

    Public Overrides Sub OnClick()
        Dim iResult As Integer

        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)

            m_mousecursor = New MouseCursorClass
            m_mousecursor.SetCursor(2)

            m_progMgr = ApConfig.apProgMgr
            m_graphCon = m_activeview.GraphicsContainer
            ' The globally held manager is preferred, and only in that branch is m_utilsGen filled
            ' from it; the fallback looks the manager up as an ArcMap extension.
            If Not m_progMgr Is Nothing Then
                m_utilsGen = m_progMgr.pUtils
            Else

                Dim pUID As New UIDClass
                pUID = New UIDClass
                pUID.Value = "ApFramework9.ApProgWorkMgr"
                m_progMgr = DirectCast(m_app.FindExtensionByCLSID(pUID), ApFramework9.ApProgWorkMgr)
            End If
            ' Both sources may yield Nothing, in which case the command stops before any layer
            ' work.
            If m_progMgr Is Nothing Then
                MsgBox("ApFramework9.ApProgWorkMgr is not loaded.")
                Exit Sub
            End If

            ' The topic is resolved only on the first click and kept in the field; an empty
            ' configured value falls back to the caption, so the default topic is "Basin Merge".
            If m_helpTopic = "" Then
                m_helpTopic = m_progMgr.GetFunctionParam(ApConfig.configNodeName(), "BasinMerge", m_progMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic), "")
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            End If

            ' Layers are looked up again when the current set is not usable or debug mode is on; a
            ' nonzero result from findLayers skips the merge.
            If m_hmsFunctions.AllLayersOk(m_apLayers) = False Or m_progMgr.iProgDebug <> 0 Then
                iResult = findLayers()
            Else
                iResult = 0
            End If
            If iResult = 0 Then
                iResult = mergeBasins(m_hmsConfig, m_hmsFunctions, m_apLayers)
            End If
            Exit Sub

        Catch ex As Exception
            ' An exception whose message is the text "20000" is not shown; any other message goes
            ' to the user in an information box titled with the caption.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
            ' Clearing here means the layer set never outlives one click.
            m_apLayers = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when all requested layers are bound into m_apLayers, otherwise the value produced
    ''' by hmsErrorHandler.
    ''' </summary>
    Private Function findLayers() As Integer
        Dim pApError As ApFramework9.ApError
        Dim pApField As ApFramework9.ApField
        Dim pApLayer As ApFramework9.ApLayer
        Dim pApErrors As ApFramework9.dCollection
        Dim pApLayers As ApFramework9.dCollection
        Dim pExcept As ApplicationException
        Dim iResult As Integer
        Dim iMsgProg As Integer

        findLayers = 0
        Try
            '======= Create new fields =======
            Dim pApFields As New ApFramework9.ApFields
            ' Debug mode is passed on as a 0/1 flag, for example iProgDebug 3 gives 1.
            iMsgProg = IIf(m_progMgr.iProgDebug = 0, 0, 1)
            m_apLayers = New ApFramework9.ApLayers
            ' Each layer is registered under its tag name with the geometry type it must have:
            ' point, polyline, then polygon.
            pApLayer = m_apLayers.Create("ProjectPoint", True, , , , esriGeometryType.esriGeometryPoint)
            m_apLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = m_apLayers.Create("River", True, , , , esriGeometryType.esriGeometryPolyline)
            m_apLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = m_apLayers.Create("Subbasin", True, , , , esriGeometryType.esriGeometryPolygon)
            m_apLayers.Add(pApLayer, pApLayer.TagName)

            pApFields = New ApFramework9.ApFields
            pApField = pApFields.Create("HIDORG", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeInteger, "HIDORG", "HIDORG", 8, 0, "HIDORG")
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("HIDNEW", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeInteger, "HIDNEW", "HIDNEW", 8, 0, "HIDNEW")
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("STATUS", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeInteger, "STATUS", "STATUS", 4, 0, "STATUS")
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DATETIME", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString, "DATETIME", "DATETIME", 24, 0, "DATETIME")
            pApFields.Add(pApField, pApField.TagName)

            '==============================================================
            '= Set the layers (by names and fields) needed by this function
            pApLayers = New ApFramework9.dCollection
            ' Settings for the lookup are keyed by resource strings from the manager: caption,
            ' help file and topic, debug flag, map name and config node.
            pApLayers.Add(m_caption, m_progMgr.GetResString(ApFramework9.ApKeyConstants.apkCaption))
            ' Help link, for example topic "Basin Merge" becomes
            ' "...::/GARNEMEX-GeoHMS4.2.htm#Basin_Merge".
            pApLayers.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), m_progMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpFile))
            pApLayers.Add("", m_progMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic))
            pApLayers.Add(iMsgProg, m_progMgr.GetResString(ApFramework9.ApKeyConstants.apkProgDebug))
            pApLayers.Add(m_map.Name, m_progMgr.GetResString(ApFramework9.ApKeyConstants.apkMapName))
            pApLayers.Add(ApConfig.configNodeName(), m_progMgr.GetResString(ApFramework9.ApKeyConstants.apkConfigNodeName))

            ' The returned collection holds the bound layers at index 0 and, on failure, an
            ' ApError at index 1.
            pApErrors = m_progMgr.GetApLayersByCollection(m_apLayers, pApLayers)

            m_apLayers = pApErrors.GetValue(0)

            ' A missing layer set becomes an exception carrying the error description, or an empty
            ' message when no error object came back, so the Catch below handles both cases.
            If m_apLayers Is Nothing Then
                pApError = pApErrors.GetValue(1)
                If Not pApError Is Nothing Then
                    pExcept = New ApplicationException(pApError.Description)
                    Throw (pExcept)
                Else
                    pExcept = New ApplicationException("")
                    Throw (pExcept)
                End If
            End If
        Catch ex As Exception
            findLayers = hmsErrorHandler(pApError, iResult, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the HIDORG value of the first row whose HIDNEW equals nIDNew, or -1 when no row
    ''' matches or the query fails.
    ''' </summary>
    Private Function getOrgID(ByVal nIDNew As Integer, ByVal pTable As ITable, ByVal bActiveOnly As Boolean) As Integer
        Dim pCursor As ICursor
        Dim pQFilter As IQueryFilter
        Dim pRow As IRow
        Dim strWhere As String
        Dim idxHidOrg As Long

        getOrgID = -1
        Try
            idxHidOrg = pTable.FindField("HIDORG")
            pQFilter = New QueryFilterClass()
            strWhere = "HIDNEW=" & nIDNew
            ' For example, nIDNew 12 with bActiveOnly gives the clause "HIDNEW=12 AND STATUS <>
            ' 0", so rows with STATUS 0 are ignored.
            If bActiveOnly = True Then strWhere = strWhere & " AND STATUS <> 0"
            pQFilter.WhereClause = strWhere
            ' Only the first matching row is read, so with several matches the result depends on
            ' cursor order.
            pCursor = pTable.Search(pQFilter, False)
            pRow = pCursor.NextRow()
            If Not pRow Is Nothing Then
                getOrgID = pRow.Value(idxHidOrg)
            End If
            Exit Function
        Catch ex As Exception
            getOrgID = -1
        Finally
            ' The cursor is released in Finally so its COM reference is freed on both the normal
            ' and the exception path.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function
End Class
End Namespace
