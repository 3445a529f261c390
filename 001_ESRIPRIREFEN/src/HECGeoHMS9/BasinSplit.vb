' An ArcMap command that, when clicked, takes the focus map, checks that the ApFramework9 progress
' manager extension is loaded, settles a help topic, runs doSplitBasin and then redraws the map.
' OnCreate must run first, because it stores the application hook. OnClick then sets the document,
' map, view and progress manager fields that the private helpers read. updateWshNextDownID ties a
' river reach to the subbasin polygon that contains the reach's midpoint and rewrites the
' NEXTDOWNID links of neighbouring subbasins. getHtRivers loads river features into hashtables
' keyed by OID, optionally keeping only those whose midpoint lies inside a polygon. FindLayers
' declares the layers the tool needs and asks the progress manager to resolve them in the current
' map.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.PRIREFEN.HECGeoHMS9
Imports ApFramework9
Imports System.Runtime.InteropServices
Imports System.Data.OleDb

Namespace HECGeoHMS9
    <ComClass(BasinSplit.ClassId, BasinSplit.InterfaceId, BasinSplit.EventsId)> _
    Partial Public Class BasinSplit
        Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

        ''' <summary>
        ''' Set once from the hook in OnCreate; every other map-related field is derived from it
        ''' again on each click.
        ''' </summary>
        Private m_app As IApplication

        ''' <summary>
        ''' The document, map and view are re-read on every click, so they follow whichever map has
        ''' focus at that moment.
        ''' </summary>
        Private m_doc As IMxDocument
        Private m_map As IMap
        Private m_activeview As IActiveView
        ''' <summary>
        ''' Built in OnCreate; it supplies the toolbar category used to form the command name.
        ''' </summary>
        Private m_hmsConfig As HMSConfig
        Private m_mousecursor As IMouseCursor
        Private m_hmsFunctions As New HMSFunctions
        ''' <summary>
        ''' Stays empty until the first click; after that the resolved topic is cached for the life
        ''' of the command.
        ''' </summary>
        Private m_helpTopic As String

        'utils
        Dim m_utilsGen As ApUtilsGen = New ApUtilsGenClass

        ''' <summary>
        ''' These GUIDs feed the ComClass attribute for COM registration, so changing them registers
        ''' the command as a different COM class.
        ''' </summary>
        Public Const ClassId As String = "6FD9F930-E50D-43D4-8666-4B7A20530DD1"
        Public Const InterfaceId As String = "6AA58CE9-2790-43E8-B4AF-403E2B135CA9"
        Public Const EventsId As String = "95131621-3C92-4F3C-A0D6-FB701760CB3C"

        'Progress bar
        Private m_progMgr As ApProgWorkMgr

        ''' <summary>
        ''' Fills the BaseCommand properties; the name joins category and caption with an
        ''' underscore, so category "Tools" would give "Tools_Split Basin at Confluences".
        ''' </summary>
        Public Overrides Sub OnCreate(ByVal hook As Object)
            m_app = hook
            m_hmsConfig = New HMSConfig(m_app, True, "hms")
            m_bitmap = Nothing
            m_category = m_hmsConfig.ToolsCategory
            m_caption = "Split Basin at Confluences"
            m_message = "Split Basin at Confluences"
            m_name = m_category & "_" & m_caption
            m_toolTip = m_caption
            m_helpFile = ApConfig.helpFileName
        End Sub

        Public Overrides Sub OnClick()
            Try
                Dim bResults As Boolean
                m_doc = m_app.Document
                m_map = m_doc.FocusMap
                ' The map object also implements IActiveView, which is what the Refresh after the
                ' split uses.
                m_activeview = m_map

                'Identify application cursor
                m_mousecursor = New MouseCursor
                m_mousecursor.SetCursor(2)

                'make sure progress bar is available
                Dim myUID As New UID
                ' The ProgID string identifies the progress manager extension that FindLayers and
                ' the debug drawing depend on.
                myUID = New UID
                myUID.Value = "ApFramework9.ApProgWorkMgr"
                m_progMgr = m_app.FindExtensionByCLSID(myUID)
                ' Leaves before any work is done, because the helpers dereference m_progMgr
                ' without checking it.
                If m_progMgr Is Nothing Then
                    MsgBox("ApFramework9.ApProgWorkMgr is not loaded.")
                    Exit Sub
                End If

                'help topic
                If m_helpTopic = "" Then
                    ' Reads a BasinSplit help-topic parameter from the configuration node; an
                    ' empty result falls back to the caption, so the topic is never left empty.
                    m_helpTopic = m_progMgr.GetFunctionParam(ApConfig.configNodeName(""), "BasinSplit", m_progMgr.GetResString(ApKeyConstants.apkHelpTopic), "")
                    m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                End If

                'interactive split
                bResults = doSplitBasin()

                ' Redraws so that edits made during the split become visible.
                m_activeview.Refresh()

            Catch ex As Exception
                ' A message equal to the text "20000" is passed over silently; any other exception
                ' message is shown to the user.
                If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            Finally
            End Try
        End Sub

#Region "Private functions"
        ''' <summary>
        ''' The subbasin containing the river's midpoint becomes the river's DRAINID and the
        ''' NEXTDOWNID target of upstream subbasins. Every exception is swallowed, so a failure
        ''' partway through leaves whatever edits were already stored.
        ''' </summary>
        Private Function updateWshNextDownID(ByVal pRiver As IFeature, ByVal pFCRiver As IFeatureClass, ByVal pFCWater As IFeatureClass, Optional ByVal hydroIDFld As String = "HYDROID", Optional ByVal nextDownIDFld As String = "NEXTDOWNID", Optional ByVal bSetThisNextDownID As Boolean = False) As Integer
            Dim iNextDownIDFldIdx As Integer
            Dim pWshFeatCursor As IFeatureCursor = Nothing
            Dim pNdFeatCursor As IFeatureCursor = Nothing

            ' An empty field name falls back to the default, so passing "" behaves the same as
            ' omitting the argument.
            If nextDownIDFld = "" Then nextDownIDFld = "NEXTDOWNID"
            If hydroIDFld = "" Then hydroIDFld = "HYDROID"

            Try
                Dim pLine As IPolyline
                Dim pNdLine As IPolyline
                Dim pPt As IPoint
                Dim pNdPt As IPoint
                Dim pQryFilt As IQueryFilter

                Dim pWshFeat As IFeature
                Dim pNdFeat As IFeature
                Dim pNdWshFeat As IFeature

                Dim pRgbColor As IRgbColor = m_utilsGen.GetRGBColor(0, 0, 255)

                'find river feature with id and next down id
                Dim nDrainID As Integer = m_utilsGen.GetHydroID(pRiver, hydroIDFld)
                Dim nHydroID As Integer
                Dim nNextDownID As Integer
                pLine = pRiver.ShapeCopy

                Dim pPolygon As IPolygon

                'get the key data from this river feature
                'first, get the spatial filter to look for feature with its DRAINID
                'get a point to use as the filter shape
                pPt = New Point
                ' With asRatio True, the distance 0.5 is the reach's midpoint along its length, a
                ' point away from both ends of the reach.
                pLine.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pPt)


                Dim pSpatFilter As ISpatialFilter

                'get a point in the middle of this reach
                pSpatFilter = New SpatialFilter
                pSpatFilter.Geometry = pPt
                pSpatFilter.GeometryField = pFCWater.ShapeFieldName
                ' Within finds the subbasin polygons that contain the midpoint.
                pSpatFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
                'execute the query
                pWshFeatCursor = pFCWater.Search(pSpatFilter, True)

                'should be only 1 for pFeat
                pWshFeat = pWshFeatCursor.NextFeature

                ' If no polygon contains the midpoint, pWshFeat is Nothing and this line throws;
                ' the empty Catch then ends the function with nothing stored.
                pPolygon = pWshFeat.ShapeCopy

                'get hydroid of this polygon for drainid
                nNextDownID = m_utilsGen.GetHydroID(pWshFeat, hydroIDFld)
                ' The containing subbasin's HydroID is written to the river's DRAINID and also
                ' kept as the NEXTDOWNID value for upstream subbasins.
                m_utilsGen.SetValue(pRiver, "DRAINID", nNextDownID)

                'can release the polygon cursor
                pRiver.Store()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWshFeatCursor)


                ' The NEXTDOWNID field is looked up on the subbasin class; if it is missing, both
                ' the upstream pass and the downstream pass are skipped.
                iNextDownIDFldIdx = pWshFeat.Fields.FindField(nextDownIDFld)
                If iNextDownIDFldIdx >= 0 Then
                    'now, look for all features that have drainid of nHydroID, to update their nextdownid value.
                    'nextdownid value for nNextDownID
                    pQryFilt = New QueryFilter
                    ' Selects reaches that drain into this one. For example, if this river's
                    ' HydroID is 12 and its subbasin's HydroID is 40, each reach with
                    ' NEXTDOWNID=12 has its own subbasin's NEXTDOWNID set to 40.
                    pQryFilt.WhereClause = nextDownIDFld & "=" & nDrainID

                    'get the cursor and feature
                    pNdFeatCursor = pFCRiver.Search(pQryFilt, False)
                    pNdFeat = pNdFeatCursor.NextFeature
                    Do Until pNdFeat Is Nothing
                        pNdLine = pNdFeat.ShapeCopy

                        'get the key data from this river feature
                        'first, get the spatial filter to look for feature with its DRAINID
                        'get a point to use as the filter shape
                        pNdPt = New Point
                        pNdLine.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pNdPt)

                        'get a point in the middle of this reach
                        pSpatFilter.Geometry = pNdPt
                        pSpatFilter.GeometryField = pFCWater.ShapeFieldName
                        pSpatFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
                        'execute the query
                        pWshFeatCursor = pFCWater.Search(pSpatFilter, True)

                        pNdWshFeat = pWshFeatCursor.NextFeature
                        Do Until pNdWshFeat Is Nothing
                            ' Every polygon that contains the upstream midpoint is updated, not
                            ' just the first one.
                            m_utilsGen.SetValue(pNdWshFeat, nextDownIDFld, nNextDownID)
                            pNdWshFeat.Store()
                            pNdWshFeat = pWshFeatCursor.NextFeature
                        Loop
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pWshFeatCursor)

                        pNdFeat = pNdFeatCursor.NextFeature
                    Loop
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pNdFeatCursor)
                    pNdFeatCursor = Nothing

                    'now, change the nextdownid of this feature to point to the polygon that contains
                    'the point one feature downstream
                    If bSetThisNextDownID = True Then
                        nHydroID = m_utilsGen.GetValue(pRiver, nextDownIDFld)
                        ' Reuses the same filter with a new clause, so the earlier upstream query
                        ' no longer applies.
                        pQryFilt.WhereClause = hydroIDFld & "=" & nHydroID
                        pNdFeatCursor = pFCRiver.Search(pQryFilt, False)
                        'should be only 1 for pFeat
                        pNdFeat = pNdFeatCursor.NextFeature
                        If Not (pNdFeat Is Nothing) Then
                            pNdLine = pNdFeat.ShapeCopy

                            'get the key data from this river feature
                            'first, get the spatial filter to look for feature with its DRAINID
                            'get a point to use as the filter shape
                            pNdPt = New Point
                            pNdLine.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pNdPt)
                            ' In debug mode, marks the downstream midpoint on the map for
                            ' inspection.
                            If Not m_progMgr.iProgDebug = 0 Then m_utilsGen.AddGraphicPoint(pNdPt, m_map, 6, pRgbColor, 0, "pnt", False, 0, False)


                            pSpatFilter.Geometry = pNdPt
                            pSpatFilter.GeometryField = pFCWater.ShapeFieldName
                            pSpatFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
                            pWshFeatCursor = pFCWater.Search(pSpatFilter, False)
                            pNdWshFeat = pWshFeatCursor.NextFeature
                            'get next down id
                            If Not pNdWshFeat Is Nothing Then
                                nNextDownID = m_utilsGen.GetHydroID(pNdWshFeat, hydroIDFld)
                                m_utilsGen.SetValue(pWshFeat, nextDownIDFld, nNextDownID)
                                pWshFeat.Store()
                                If Not m_progMgr.iProgDebug = 0 Then
                                    m_utilsGen.AddGraphicPolygon(pNdWshFeat.ShapeCopy, m_map, esriSimpleLineStyle.esriSLSSolid, 2, Nothing, esriSimpleFillStyle.esriSFSDiagonalCross, pRgbColor, "poly", False, 0, False)
                                End If
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
            Finally
                ' Releases any cursor still held when the function exits normally or through an
                ' exception.
                If Not pWshFeatCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pWshFeatCursor)
                If Not pNdFeatCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pNdFeatCursor)
                pWshFeatCursor = Nothing
                pNdFeatCursor = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Consumes the cursor and fills htRivers with OID-to-feature entries and htOrders with
        ''' OID-to-minus-one entries. Returns the number of features added, or -1 on any error. Only
        ''' htRivers is cleared, so an OID already present in htOrders makes Add throw and the
        ''' function return -1.
        ''' </summary>
        Private Function getHtRivers(ByVal pFCursor As IFeatureCursor, ByRef htRivers As Hashtable, ByRef htOrders As Hashtable, Optional ByVal pPoly As IPolygon = Nothing) As Integer
            Dim nFeats As Integer = 0
            Try
                Dim pRelOp As IRelationalOperator
                ' The relational operator exists only when a polygon is given; without one, every
                ' feature counts as inside.
                If Not pPoly Is Nothing Then pRelOp = pPoly

                Dim pFeat As IFeature

                htRivers.Clear()
                Dim bContains As Boolean
                'loop to build hashtables of features
                pFeat = pFCursor.NextFeature
                Do Until pFeat Is Nothing
                    bContains = True
                    'check if river feature is in selected polygon
                    If Not pPoly Is Nothing Then
                        Dim pLine As IPolyline
                        Dim pPt As IPoint
                        'get a point in the middle of this reach
                        pLine = pFeat.ShapeCopy
                        pPt = New Point
                        pLine.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pPt)
                        ' Each reach is judged by its midpoint alone, so a reach crossing the
                        ' polygon boundary is kept only if its middle lies inside.
                        If Not pRelOp.Contains(pPt) Then bContains = False
                    End If

                    'add feature to ht if in bounds
                    If bContains Then
                        nFeats = nFeats + 1
                        htRivers.Add(pFeat.OID, pFeat)
                        ' Each kept reach starts with the value -1 in htOrders.
                        htOrders.Add(pFeat.OID, -1)
                    End If

                    pFeat = pFCursor.NextFeature
                Loop

            Catch ex As Exception
                nFeats = -1
            Finally
                'clean up
                If Not pFCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End Try
            Return nFeats
        End Function

#End Region

#Region "Find Layers"
        ''' <summary>
        ''' Declares four required layers and four fields to create if missing, together with
        ''' progressor and help settings, and passes them to the progress manager. On success
        ''' m_aplayers is replaced by the resolved layers and the function returns 0; any failure,
        ''' including a deliberate stop, returns 2 with its message discarded.
        ''' </summary>
        Private Function FindLayers(ByRef m_aplayers As Object) As Integer
            ' Converts any non-zero debug level to 1 for the progressor settings.
            Dim iDebug As Integer = IIf(m_progMgr.iProgDebug = 0, 0, 1)
            FindLayers = 0

            Dim apFld As ApField
            Dim myApFields As ApFields
            Dim myApLayer As ApLayer
            Dim myCol As dCollection
            Dim pRetCol As dCollection

            Dim pErr As ApError
            Dim pSysErr As System.ApplicationException

            Try
                'check for required layers
                m_aplayers = New ApLayers

                'layers need for this funtion
                myApLayer = m_aplayers.Create("FlowDirGrid", True, ApLayerType.apRasterLayer, 0, , , , False)
                m_aplayers.Add(myApLayer, myApLayer.TagName)

                myApLayer = m_aplayers.Create("ProjectPoint", True, ApLayerType.apFeatureLayer, 0, , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
                m_aplayers.Add(myApLayer, myApLayer.TagName)
                myApLayer = m_aplayers.Create("River", True, ApLayerType.apFeatureLayer, 0, , esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
                m_aplayers.Add(myApLayer, myApLayer.TagName)
                myApLayer = m_aplayers.Create("Subbasin", True, ApLayerType.apFeatureLayer, 0, , esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
                m_aplayers.Add(myApLayer, myApLayer.TagName)

                'fields need to create
                ''Subbasin----------------------------------------------------
                myApFields = New ApFields

                'define fields
                apFld = myApFields.Create("HIDORG", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeInteger, "HIDORG", "HIDORG", 8, 0, "HIDORG", 1)
                myApFields.Add(apFld, apFld.TagName)

                apFld = myApFields.Create("HIDNEW", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeInteger, "HIDNEW", "HIDNEW", 8, 0, "HIDNEW", 1)
                myApFields.Add(apFld, apFld.TagName)

                apFld = myApFields.Create("STATUS", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeInteger, "STATUS", "STATUS", 4, 0, "STATUS", 1)
                myApFields.Add(apFld, apFld.TagName)

                apFld = myApFields.Create("DATETIME", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString, "DATETIME", "DATETIME", 24, 0, "DATETIME", 1)
                myApFields.Add(apFld, apFld.TagName)

                myCol = New dCollection

                'progressor
                myCol.Add(m_caption, m_progMgr.GetResString(ApKeyConstants.apkCaption))
                ' Builds the compiled-help path from the application path, help file name, page
                ' and anchor, with spaces replaced by underscores, so the topic "Split Basin"
                ' becomes the anchor "#Split_Basin".
                myCol.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName & _
                            "::/HEC-GeoHMS4.2.htm#" & _
                            Replace(Trim(m_helpTopic), " ", "_"), _
                            m_progMgr.GetResString(ApKeyConstants.apkHelpFile))
                myCol.Add("", m_progMgr.GetResString(ApKeyConstants.apkHelpTopic))
                myCol.Add(iDebug, m_progMgr.GetResString(ApKeyConstants.apkProgDebug))
                myCol.Add(m_map.Name, m_progMgr.GetResString(ApKeyConstants.apkMapName))
                myCol.Add(ApConfig.configNodeName(""), m_progMgr.GetResString(ApKeyConstants.apkConfigNodeName))

                pRetCol = m_progMgr.GetApLayersByCollection(m_aplayers, myCol)

                ' In the returned collection, key "0" holds the resolved layers and key "1" an
                ' ApError when resolution fails.
                m_aplayers = pRetCol.GetValue(CStr(0))

                If m_aplayers Is Nothing Then
                    pErr = pRetCol.GetValue(CStr(1))
                    If Not pErr Is Nothing Then Throw New System.ApplicationException(pErr.Description)

                    'we are here with no error, but we just have to leave ... like the blue light in a good spook movie.
                    Throw New System.ApplicationException("")
                End If
                'success
            Catch ex As Exception
                ' Callers can tell success from failure only by this return value, because no
                ' exception leaves the function.
                FindLayers = 2
            End Try

        End Function

#End Region

    End Class
End Namespace
