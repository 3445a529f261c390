' Splits a river polyline at a point and runs the river-split command, along with helpers for
' ranking river edges, coded-value domains, opening and copying tables, and tracing river features
' by ID links. doRiverSplit reads its inputs from a parameter hashtable and finds the single
' subbasin that holds the user point, plus any river line within a search distance of it. It
' records them back in the hashtable and hands off to doRiverSplitLine or doRiverSplitPoint.
' splitPolyline divides a line by distance along it. RiverRank writes pass numbers into a rank
' field, and TracingViaNextDownID walks linked rivers recursively, filling hashtables owned by the
' caller.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ApUniqueIDMgr
Imports System.Collections
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Windows.Forms
Imports System.Data
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.ApHydro.ApFramework9
Imports ESRI.PRIREFEN.ApHydro.ApHMS9
Imports ESRI.PRIREFEN.ApHydro


Namespace HECGeoHMS9
Partial Public Class HMSFunctions
    Inherits ApFunctions

    '/***************************************************************************************************
    '/ Procedure:    splitPolyline()
    '/
    '/ Description:  Split river line into two polylines
    '/
    '/ Inputs:       Original polyline
    '/
    '/ Returns:      New line upstream (pLineUp) and line downstream (to the end or point)
    '/
    '/ Calls:        ***ArcObjects***: Part of ArcObjects HydrologyModeling Extension
    '/***************************************************************************************************
    Public Shared Function splitPolyline(ByVal pPolyline As ESRI.ArcGIS.Geometry.IPolyline, ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, ByRef pLineUp As ESRI.ArcGIS.Geometry.IPolyline, ByRef pLineDown As ESRI.ArcGIS.Geometry.IPolyline, ByVal bCanSnapOnLine As Boolean) As Boolean
        ''Arguments:
        '''pPolyline(in): River polyline
        '''pPoint(in): stream gage point
        '''bCanSnapOnLine(in): if true, the pPoint location can be snapped on the River Line
        Try
            ' dMeaOnPnt is the split point's distance along the line and dMeaOnLine is each
            ' vertex's. Because asRatio is False, both are in map units, so each vertex can be
            ' placed on one side of the split by comparing the two.
            Dim dMeaOnLine As Double
            Dim dMeaOnPnt As Double
            Dim pNearPoint As ESRI.ArcGIS.Geometry.IPoint
            Dim dDisAlongCurve As Double
            Dim bonRight As Boolean

            'find the user-clicked location  
            Dim pRelOP As ESRI.ArcGIS.Geometry.IRelationalOperator
            pRelOP = pPolyline
            ' A point lying on the line is always projected. A point off the line is projected
            ' only when snapping is allowed; otherwise pNearPoint stays Nothing, the function
            ' returns False, and both output lines are left untouched.
            If pRelOP.Disjoint(pPoint) = True Then
                If bCanSnapOnLine = True Then
                    pNearPoint = New ESRI.ArcGIS.Geometry.PointClass
                    pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pNearPoint, dMeaOnPnt, dDisAlongCurve, bonRight)
                End If
            Else
                pNearPoint = New ESRI.ArcGIS.Geometry.PointClass
                pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pNearPoint, dMeaOnPnt, dDisAlongCurve, bonRight)
            End If

            If pNearPoint Is Nothing = False Then
                Dim pNewLinePointColl As ESRI.ArcGIS.Geometry.IPointCollection
                ' Both outputs are new polylines, so the input polyline is not modified.
                ' pNewLinePointColl first points at pLineUp and is switched to pLineDown at the
                ' split.
                pLineUp = New ESRI.ArcGIS.Geometry.PolylineClass
                pLineDown = New ESRI.ArcGIS.Geometry.PolylineClass
                pNewLinePointColl = pLineUp
                Dim pOldLinePointColl As ESRI.ArcGIS.Geometry.IPointCollection
                pOldLinePointColl = pPolyline
                Dim nCount As Integer = pOldLinePointColl.PointCount - 1
                Dim p2Point As ESRI.ArcGIS.Geometry.IPoint
                Dim pFirstPoint As Boolean = True
                ' Example: vertices at distances 0, 40 and 100 with the point at 60 give pLineUp =
                ' v0, v1, point and pLineDown = point, v2. A point at distance 0 leaves pLineUp
                ' holding only the point, since the first vertex is not below 0.
                For j As Integer = 0 To nCount
                    p2Point = pOldLinePointColl.Point(j)
                    ' Each vertex is projected back onto the same line to get its distance along
                    ' it; the projected point itself is discarded.
                    pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, p2Point, False, New ESRI.ArcGIS.Geometry.PointClass, dMeaOnLine, dDisAlongCurve, bonRight)
                    If (dMeaOnLine < dMeaOnPnt) Then
                        pNewLinePointColl.AddPoint(p2Point)
                    Else
                        ' At the first vertex at or past the split, the input point pPoint closes
                        ' the upstream line and opens the downstream one, so both lines share it
                        ' as an end vertex. The flag stops it from being added again.
                        If pFirstPoint = True Then
                            pNewLinePointColl.AddPoint(pPoint) '(selected point)
                            pNewLinePointColl = pLineDown
                            pNewLinePointColl.AddPoint(pPoint)
                            pFirstPoint = False
                        End If
                        pNewLinePointColl.AddPoint(p2Point)
                    End If
                Next
                Return True
            End If

        Catch ex As Exception
            ' Any ArcObjects error gives False; the outputs may then be partly built.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Ranks river edges in passes. Pass n gives rank n to each edge still at rank 0 that no edge
    ''' of rank 0 or rank n flows into, where an edge flows into another when its stored to-node
    ''' equals the other's from-node. Empty field names fall back to FROMNODE, TONODE and RANK, and
    ''' if any of the three fields is missing nothing is written.
    ''' </summary>
    Private Function RiverRank(ByVal pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal sFNodeFld As String, ByVal sTNodeFld As String, ByVal sRankFld As String) As Integer
        Dim pFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim iFNode As Integer
        Dim iTNode As Integer
        Dim iRank As Integer
        Dim iID As Integer
        Dim pFeat As ESRI.ArcGIS.Geodatabase.IFeature

        Dim bFeature As Boolean
        Dim deDictionary As DictionaryEntry

        If sFNodeFld = "" Then sFNodeFld = "FROMNODE"
        If sTNodeFld = "" Then sTNodeFld = "TONODE"
        If sRankFld = "" Then sRankFld = "RANK"

        Dim htRiverEdges As Hashtable
        Dim htNA As Hashtable
        Dim iFromNodeID As Integer

        Dim pQFilter As IQueryFilter

        Dim nRank As Integer = 0
        Dim nCount As Integer = 0
        ' Caps the number of extra passes. Edges caught in a from/to loop never become free, so
        ' without this cap the outer loop would not end.
        Dim nMax As Integer = 200

        Try
            iFNode = pFC.Fields.FindField(sFNodeFld)
            iTNode = pFC.Fields.FindField(sTNodeFld)
            iRank = pFC.Fields.FindField(sRankFld)
            If (iFNode < 0 Or iTNode < 0 Or iRank < 0) Then
                nRank = -1
                Exit Function
            End If

            pFCursor = pFC.Search(Nothing, False)
            pFeat = pFCursor.NextFeature

            htRiverEdges = New Hashtable
            htNA = New Hashtable

            ' Resets every stored rank to 0 and builds two maps keyed by OID: htRiverEdges holds
            ' the rank assigned so far, and htNA holds the to-node. OIDs are unique, so Add meets
            ' no duplicates.
            While (Not pFeat Is Nothing)
                pFeat.Value(iRank) = 0
                htRiverEdges.Add(pFeat.OID, 0)
                htNA.Add(pFeat.OID, pFeat.Value(iTNode))
                pFeat.Store()
                pFeat = pFCursor.NextFeature
            End While

            pQFilter = New QueryFilter
            ' Each pass reads only the edges not yet ranked, so ranked edges are not revisited.
            pQFilter.WhereClause = sRankFld & "= 0"

            Dim npp As Integer = 0

            ' Example: A runs from node 1 to 2 and B runs from 2 to 3. In pass 1, A is free and
            ' gets rank 1, while B is blocked by A whichever comes first in the cursor. In pass 2,
            ' A's rank 1 no longer counts, so B gets rank 2.
            While True
                nRank = nRank + 1
                pFCursor = pFC.Search(pQFilter, False)
                pFeat = pFCursor.NextFeature

                While (Not pFeat Is Nothing)
                    'if upstream neighbor has been set, then continue incremental
                    iID = pFeat.Value(iFNode)
                    bFeature = False

                    Dim idic As IDictionaryEnumerator
                    ' A fresh enumerator is taken for every feature, and the rank update below
                    ' runs only after the enumeration has ended, so the Hashtable is not changed
                    ' while being enumerated.
                    idic = htRiverEdges.GetEnumerator

                    While idic.MoveNext
                        deDictionary = idic.Current
                        ' A feature gets this pass's rank only if no edge still unranked, or ranked
                        ' in this pass, has a stored TNODE equal to this feature's FNODE, that is,
                        ' no such edge flows into it. htNA holds TNODE values, so iFromNodeID is a
                        ' to-node value.
                        If CInt(deDictionary.Value) = 0 Or CInt(deDictionary.Value) = nRank Then 'select edges with 0 rank or this pass's rank
                            iFromNodeID = htNA.Item(CInt(deDictionary.Key))
                            If iFromNodeID = iID Then
                                bFeature = True
                                Exit While
                            End If
                        End If
                    End While

                    If bFeature = False Then
                        pFeat.Value(iRank) = nRank
                        pFeat.Store()
                        ' The edge keeps this pass's rank, so an edge below it waits for the
                        ' next pass whatever the cursor order.
                        htRiverEdges(pFeat.OID) = nRank
                        npp = npp + 1
                    End If

                    pFeat = pFCursor.NextFeature
                End While

                ' npp counts the edges ranked over all passes; when it equals the number of edges,
                ' every edge has a rank and ranking stops. Otherwise the loop ends after nMax + 1
                ' passes, that is 201.
                If npp = htRiverEdges.Count Then Exit Function
                nCount = nCount + 1

                If nCount > nMax Then Exit Function
            End While

        Catch ex As Exception
            ' Errors are shown in a message box, prefixed with the runtime type name.
            MsgBox(Me.GetType.ToString & ex.ToString)
        Finally
            ' Releasing the COM cursor frees its hold on the feature class without waiting for
            ' garbage collection.
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Entry point of the split command; every input and output travels through htParams. It
    ''' returns False with a message when the point lies in no subbasin, in more than one, or within
    ''' the search distance of more than one river line. Otherwise it returns the result of
    ''' doRiverSplitLine when no river is nearby, or of doRiverSplitPoint when one is.
    ''' </summary>
    Public Shared Function doRiverSplit(ByVal htParams As Hashtable) As Boolean

        Dim pActiveView As IActiveView
        Dim pApLayers As ApFramework9.ApLayers
        Dim pApLayer As ApFramework9.ApLayer
        Dim pRiverLayer As ApFramework9.ApLayer
        Dim pProjectPointLayer As ApFramework9.ApLayer

        Dim pUtils As ApFramework9.ApUtilsGen
        Dim pProgMgr As ApFramework9.ApProgWorkMgr

        Dim pApp As IApplication
        Dim pMap As IMap
        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim sMsg As String
        Dim sName As String
        Dim bIsBatch As Boolean
        Dim pSFeatureCursor As IFeatureCursor
        Try

            'define output
            Dim dDist As Double

            Dim pRiverLine As IFeatureClass
            Dim pWatershed As IFeatureClass

            Dim pRiverLineFeat As IFeature
            Dim pUSWatershedFeat As IFeature

            Dim pUserPoint As IPoint
            Dim pBuffer As IGeometry
            Dim pSFilter As ISpatialFilter
            Dim nRiverCount As Integer

            'Get arguments
            pProgMgr = htParams.Item(HMSConfig.C_APPROGMGR)
            pUtils = pProgMgr.pUtils

            pApp = htParams.Item(HMSConfig.C_APPLICATION)
            pMap = htParams.Item(HMSConfig.C_MAP)
            pActiveView = pMap

            sMsg = htParams.Item(HMSConfig.C_MSG)
            sName = htParams.Item(HMSConfig.C_NAME)
            pApLayers = htParams.Item(pProgMgr.GetResString(ApKeyConstants.apkApLayers))

            ' In batch mode, messages are added to the caller's C_MSG instead of being shown in a dialog.
            bIsBatch = htParams.Item("ISBATCH") 'if activiated within tool, ISBatch=True else False
            ' USERPNT is the point to split at, and SEARCHDIST is the buffer radius, in the units
            ' of the point's coordinates, used to look for a river line.
            pUserPoint = htParams.Item("USERPNT")
            dDist = htParams.Item("SEARCHDIST")

            'search RIVER_LINE using dDist
            pApLayer = pApLayers.GetApLayerByTagName("Subbasin")
            ' The river layer falls back to the Line2Profile layer when no layer is tagged River.
            ' The Subbasin layer supplies the watershed polygons.
            pRiverLayer = pApLayers.GetApLayerByTagName("River")
            '2.35
            If pRiverLayer Is Nothing Then
                pRiverLayer = pApLayers.GetApLayerByTagName("Line2Profile")
            End If

            pProjectPointLayer = pApLayers.GetApLayerByTagName("ProjectPoint")

            'define non-interactive Spatial Filter and Cursor
            pSFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter

            pFeatureLayer = pApLayer.pLayer
            pWatershed = pFeatureLayer.FeatureClass

            pFeatureLayer = pRiverLayer.pLayer
            pRiverLine = pFeatureLayer.FeatureClass

            ' With the point as the query geometry and Within as the relation, the search returns
            ' the subbasin polygons that contain the point.
            pSFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelWithin
            pSFilter.GeometryField = pWatershed.ShapeFieldName
            pSFilter.Geometry = pUserPoint
            pSFeatureCursor = pWatershed.Search(pSFilter, False)

            pUSWatershedFeat = pSFeatureCursor.NextFeature

            If (pUSWatershedFeat Is Nothing = True) Then
                If bIsBatch = True Then
                    ' In batch mode the text is appended to the incoming C_MSG value, so earlier
                    ' text is kept.
                    htParams(HMSConfig.C_MSG) = sMsg & ", Point: x=" & pUserPoint.X & ",y=" & pUserPoint.Y & vbCrLf & " is located outside of the study area."
                Else
                    MsgBox("Point: x=" & pUserPoint.X & ",y=" & pUserPoint.Y & vbCrLf & " is located outside of the study area.")
                End If

                doRiverSplit = False
                Exit Function
            End If

            ' FeatureCount reruns the same filter. More than one containing subbasin stops the
            ' split instead of choosing one.
            nRiverCount = pWatershed.FeatureCount(pSFilter)
            If nRiverCount > 1 Then
                If bIsBatch = True Then
                    htParams(HMSConfig.C_MSG) = sMsg & "Point: x=" & pUserPoint.X & ",y=" & pUserPoint.Y & " intersect with " & nRiverCount & " watersheds"
                Else
                    MsgBox("Point: x=" & pUserPoint.X & ",y=" & pUserPoint.Y & " intersect with " & nRiverCount & " watersheds" & vbCrLf & "Zoom in further for the split.")
                End If

                doRiverSplit = False
                Exit Function

            End If
            Dim pTopoOper As ITopologicalOperator
            pTopoOper = pUserPoint
            ' The buffer turns the point into a search area of radius dDist, so a point near the
            ' river, but not on it, still finds it.
            pBuffer = pTopoOper.Buffer(dDist)

            If pProgMgr.iProgDebug = 1 Then
                pUtils.AddGraphicPolygon(pBuffer, pMap, esriSimpleLineStyle.esriSLSSolid, 2, Nothing, esriSimpleFillStyle.esriSFSDiagonalCross, Nothing, "poly", True, 0, False)
            End If

            ' search RIVER_LINE by userdefined point and
            ' will find the intersect flowline as the new river_line 
            ' then, modify the river point
            Runtime.InteropServices.Marshal.ReleaseComObject(pSFeatureCursor)


            pSFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
            pSFilter.GeometryField = pRiverLine.ShapeFieldName
            pSFilter.Geometry = pBuffer
            pSFeatureCursor = pRiverLine.Search(pSFilter, False)
            pRiverLineFeat = pSFeatureCursor.NextFeature

            ' With no river inside the buffer, the subbasin alone goes to doRiverSplitLine. Add
            ' throws if the hashtable already holds C_WATERSHED, which ends in the Catch and
            ' returns False.
            If pRiverLineFeat Is Nothing Then
                htParams.Add(HMSConfig.C_WATERSHED, pUSWatershedFeat)
                doRiverSplit = doRiverSplitLine(htParams)
                Exit Function

            Else
                'check if River's count
                nRiverCount = pRiverLine.FeatureCount(pSFilter)
                If nRiverCount > 1 Then
                    If bIsBatch = False Then
                        MsgBox("Point: x=" & pUserPoint.X & ",y=" & pUserPoint.Y & " intersect with " & nRiverCount & " river lines" & vbCrLf & "Zoom in further for the split.")
                    Else
                        htParams(HMSConfig.C_MSG) = sMsg & ", Point: x=" & pUserPoint.X & ",y=" & pUserPoint.Y & " intersect with " & nRiverCount & " river lines" & vbCrLf & "Zoom in further for the split."
                    End If

                    doRiverSplit = False
                    Exit Function
                End If

                ' Both found features are handed on to doRiverSplitPoint through htParams. The
                ' same rule about existing keys applies to C_WATERSHED and C_RIVERLINE.
                htParams.Add(HMSConfig.C_WATERSHED, pUSWatershedFeat)
                htParams.Add(HMSConfig.C_RIVERLINE, pRiverLineFeat)

                Dim pRiverCurve As ESRI.ArcGIS.Geometry.ICurve
                ' A copy of the shape is projected, so the stored river geometry is not touched.
                pRiverCurve = pRiverLineFeat.ShapeCopy
                Dim pNearPnt As IPoint
                pNearPnt = New PointClass
                'New Point
                Dim distanceAlong As Double
                Dim distanceFrom As Double
                Dim onRight As Boolean
                ' Only pNearPnt, the nearest point on the river, is used. With asRatio True,
                ' distanceAlong would be a fraction of the length, but it is ignored.
                pRiverCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pUserPoint, True, pNearPnt, distanceAlong, distanceFrom, onRight)
                ' USERPNT is replaced by the snapped point, so the point split works from a
                ' location exactly on the river line.
                htParams.Remove("USERPNT")
                htParams.Add("USERPNT", pNearPnt)
                doRiverSplit = doRiverSplitPoint(htParams)
            End If

        Catch ex As Exception
            If bIsBatch = True Then
                htParams(HMSConfig.C_MSG) = sMsg & ", doRiverSplit: " & ex.ToString
            Else
                MsgBox("doRiverSplit: " & ex.ToString)
            End If
            doRiverSplit = False
        Finally
            If Not pSFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSFeatureCursor)
                pSFeatureCursor = Nothing
            End If
            ' Clearing htParams only drops this local reference. The caller's hashtable, including
            ' any C_MSG text set here, is unaffected.
            htParams = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills the combo box with the domain's descriptive names in code order and selects the first
    ''' entry, after clearing any existing list. The domain needs at least one code for index 0 to
    ''' be selected.
    ''' </summary>
    Public Function PopulateComboBoxFromDomain(ByVal codedValueDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain, ByVal Combo As System.Windows.Forms.ComboBox) As Long
        Dim i As Integer
        Dim Max As Integer
        Max = codedValueDomain.CodeCount - 1

        If Combo.Items.Count > 0 Then
            Combo.Items.Clear()
        End If

        For i = 0 To Max
            Combo.Items.Add(codedValueDomain.Name(i))
        Next
        Combo.SelectedIndex = 0
    End Function

    ''' <summary>
    ''' Looks up a code by its description. The first name equal to DomainName, ignoring case, gives
    ''' the code converted to a string; no match or any error gives an empty string.
    ''' </summary>
    Public Shared Function ReturnCodedValueDomainCode2(ByVal codedValueDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain, ByVal DomainName As String) As String
        '''This procedure will return a coded domains' code
        Dim Max As Integer
        Dim i As Integer
        Dim blnFound As Boolean
        Dim Result As String

        Try
            'Set the local variables for use in the procedure
            Max = codedValueDomain.CodeCount - 1
            For i = 0 To Max
                If (StrComp(DomainName, codedValueDomain.Name(i), CompareMethod.Text) = 0) Then
                    blnFound = True
                    Result = codedValueDomain.Value(i)
                    Exit For
                End If
            Next

            If blnFound = False Then
                Result = ""
            End If


            Return Result
        Catch ex As Exception
            Return ""
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing instead of throwing when the table cannot be opened. CopyTableToWorkspace
    ''' uses that Nothing as its test for a table that does not exist yet.
    ''' </summary>
    Function OpenTable(ByVal featureWorkSpace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByVal TableName As String) As ESRI.ArcGIS.Geodatabase.ITable
        '''' Summary
        ''''    Open Table
        '''' Parameters
        ''''     featureWorkSpace: Feature WorkSpace
        ''''     TableName: Table Name
        '''' Returns
        ''''     ITable
        Try
            Return featureWorkSpace.OpenTable(TableName)
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns the first table dataset, in workspace enumeration order, whose name after the last
    ''' dot starts with TableName. For example, owner.Flow2 is compared as Flow2, so Flow matches
    ''' it. The comparison is case-sensitive, and Nothing is returned when no table matches or
    ''' enumeration fails.
    ''' </summary>
    Public Function OpenTableWithStartName(ByVal pFeatureWorkSpace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByVal TableName As String) As ESRI.ArcGIS.Geodatabase.ITable
        '''' Summary
        ''''    Open Table using a starting name 
        '''' Parameters
        ''''     pFeatureWorkSpace: Feature WorkSpace
        ''''     TableName: Table Name
        '''' Returns
        ''''     ITable
        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pEnumDataset As ESRI.ArcGIS.Geodatabase.IEnumDataset
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim sTable() As String
        Dim nlength As Integer
        Try
            pWorkspace = pFeatureWorkSpace
            pEnumDataset = pWorkspace.Datasets(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTTable)
            pDataset = pEnumDataset.Next
            While Not pDataset Is Nothing
                sTable = pDataset.Name.Split(".")
                nlength = sTable.Length
                If sTable(nlength - 1).StartsWith(TableName) Then
                    Return CType(pDataset, ESRI.ArcGIS.Geodatabase.ITable)
                End If
                pDataset = pEnumDataset.Next
            End While
        Catch ex As Exception
            OpenTableWithStartName = Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as OpenTable: Nothing stands for a feature dataset that could not be opened.
    ''' </summary>
    Function OpenFeatureDataset(ByVal FeatureWorkSpace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByVal DatasetName As String) As ESRI.ArcGIS.Geodatabase.IFeatureDataset
        '''' Summary
        ''''    Open Feature Dataset
        '''' Parameters
        ''''     FeatureWorkSpace: Feature WorkSpace
        ''''     DatasetName: FeatureDataset Name
        '''' Returns
        ''''     IFeatureDataset
        Try
            Return FeatureWorkSpace.OpenFeatureDataset(DatasetName)
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as OpenTable: Nothing stands for a feature class that could not be opened.
    ''' </summary>
    Function OpenFeatureClass(ByVal FeatureWorkSpace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByVal FeatureClassName As String) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        '''' Summary
        ''''    Open FeatureClass
        '''' Parameters
        ''''     pFeatureWorkSpace: Feature WorkSpace
        ''''     FeatureClassName: FeatureClass Name
        '''' Returns
        ''''     IFeatureClass
        Try
            Return FeatureWorkSpace.OpenFeatureClass(FeatureClassName)
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Appends source rows, all of them or only those matching pQF, to the table named TargetName.
    ''' When OpenTable finds no such table, one is created from a clone of the source fields and
    ''' class IDs. Errors are logged and the table is still returned, so a caller may get a partly
    ''' filled table or Nothing.
    ''' </summary>
    Function CopyTableToWorkspace(ByVal pWorkSpace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, _
                                  ByVal pTableSource As ESRI.ArcGIS.Geodatabase.ITable, _
                                   ByVal TargetName As String, Optional ByVal pQF As ESRI.ArcGIS.Geodatabase.IQueryFilter = Nothing) As ESRI.ArcGIS.Geodatabase.ITable
        '''' Summary
        ''''     Copy  a table to a WorkSpace
        '''' Parameters
        ''''     pWorkSpace: Project Geodatabase
        ''''     pTableSource: Source Table
        ''''     TargetName: Target Name
        '''' Returns
        ''''     ITable

        Dim pSrcCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim pSrcRow, pTargetRow As ESRI.ArcGIS.Geodatabase.IRow

        Dim pSrcFields As ESRI.ArcGIS.Geodatabase.IFields

        Dim i, nFCount As Integer
        Dim cloneMgr As ESRI.ArcGIS.esriSystem.IClone
        Dim pTargetTable As ESRI.ArcGIS.Geodatabase.ITable
        Try
            pSrcFields = pTableSource.Fields
            cloneMgr = pSrcFields
            pTargetTable = OpenTable(pWorkSpace, TargetName)
            If pTargetTable Is Nothing Then
                ' Cloning gives the new table its own field set in the source order, which the
                ' position-based copy below relies on.
                pTargetTable = pWorkSpace.CreateTable(TargetName, cloneMgr.Clone, pTableSource.CLSID, pTableSource.EXTCLSID, "")
            End If

            pSrcCursor = pTableSource.Search(pQF, False)

            pSrcRow = pSrcCursor.NextRow
            nFCount = pSrcFields.FieldCount - 1
            While (Not pSrcRow Is Nothing)
                pTargetRow = pTargetTable.CreateRow
                ' Values are copied by field position, so an existing target table must list its
                ' fields in the source order. The field named like the target's OID field is
                ' skipped, since the geodatabase assigns that value.
                For i = 0 To nFCount
                    If (StrComp(pSrcFields.Field(i).Name, pTargetTable.OIDFieldName, CompareMethod.Text) <> 0) Then
                        pTargetRow.Value(i) = pSrcRow.Value(i)
                    End If
                Next
                ' Each row is stored on its own, giving one write per source row.
                pTargetRow.Store()
                pSrcRow = pSrcCursor.NextRow
            End While
        Catch ex As Exception
            ApConfigBasic.write2Log("Copy2TableWorkspace: " & ex.ToString, True, -1, True)
        Finally
            If Not pSrcCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSrcCursor)
                pSrcCursor = Nothing
            End If
        End Try
        Return pTargetTable
    End Function

    ''' <summary>
    ''' Recursively follows ID links from pFeature. Tracing down finds features whose KeyIDFld
    ''' equals pFeature's NextDownIDFld value; tracing up finds those whose NextDownIDFld equals its
    ''' KeyIDFld. Each found feature and its shape go into htFeatures and htRivers2D under the
    ''' shared counter nRiverOrder.
    ''' </summary>
    Public Shared Function TracingViaNextDownID(ByVal pProgMgr As ApFramework9.ApProgWorkMgr, ByVal pFeature As IFeature, ByVal htFeatures As Hashtable, ByVal htRivers2D As Hashtable, ByVal fcRiver As IFeatureClass, ByRef nRiverOrder As Integer, Optional ByVal NextDownIDFld As String = "NEXTDOWNID", Optional ByVal KeyIDFld As String = "HYDROID", Optional ByVal bTracingDown As Boolean = True, Optional ByVal bShowGraphics As Boolean = False) As Boolean
        Dim nNextDownID As Integer
        Dim pFCursor As IFeatureCursor
        Dim pRiverFeature As IFeature
        Dim pQFilter As IQueryFilter

        Dim bIsSucceed As Boolean 'for tracing next down
        Dim sWhere As String

        ' Start time in ticks, passed to the log call on error.
        Dim lStart As Long = DateTime.Now.Ticks

        Try

            'Get NextDownID (FTYPE=bTracingDown)
            If bTracingDown = True Then
                nNextDownID = pProgMgr.pUtils.GetValue(pFeature, NextDownIDFld)
                sWhere = KeyIDFld & "=" & nNextDownID
            Else
                nNextDownID = pProgMgr.pUtils.GetValue(pFeature, KeyIDFld)
                sWhere = NextDownIDFld & "=" & nNextDownID
            End If

            pQFilter = New QueryFilter
            pQFilter.WhereClause = sWhere
            pFCursor = fcRiver.Search(pQFilter, False)
            pRiverFeature = pFCursor.NextFeature

            ' The counter moves once per call, before any feature is added. Example: tracing down
            ' from A with nRiverOrder 0 through B to C stores B at 1 and C at 2. The call for C
            ' finds nothing but still raises the counter to 3.
            nRiverOrder = nRiverOrder + 1
            While Not pRiverFeature Is Nothing
                ' Hashtable.Add throws on a key already present, which ends this call in the Catch
                ' with False.
                htFeatures.Add(nRiverOrder, pRiverFeature)
                htRivers2D.Add(nRiverOrder, pRiverFeature.Shape)
                If bShowGraphics = True Then
                    ' The line drawn is the feature being traced from, not the one just found.
                    pProgMgr.pUtils.AddGraphicLine(pFeature.ShapeCopy, pProgMgr.pMap, 2, Nothing, 0, "tr", False, 0, True)
                End If


                ' Each found feature is traced to its end before the next one from this cursor is
                ' read, so branches are stored depth first. A False from the inner call stops this
                ' level's loop, but this level still returns True.
                bIsSucceed = TracingViaNextDownID(pProgMgr, pRiverFeature, htFeatures, htRivers2D, fcRiver, _
                                                  nRiverOrder, NextDownIDFld, KeyIDFld, bTracingDown, bShowGraphics)
                If bIsSucceed = False Then Exit While

                pRiverFeature = pFCursor.NextFeature
            End While

            TracingViaNextDownID = True
        Catch ex As Exception
            ApConfigBasic.write2Log("TracingViaNextDownID: " & ex.ToString, True, lStart, True)
            TracingViaNextDownID = False
        Finally
            ' Each recursion level holds its own cursor until this release runs.
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try
    End Function
End Class


End Namespace
