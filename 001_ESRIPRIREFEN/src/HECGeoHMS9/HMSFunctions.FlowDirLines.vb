' Flow paths are traced over a flow-direction raster and related to river polylines.
' LineExtInFlowDir and LineExtInFlowDir2 both run a cost-path trace through the raster; the first
' reflects a point taken along the path into a short two-point line, and the second picks the best
' candidate path passing near a point and cuts it there. Line2River finds the river that a path
' reaches first and truncates the path at that crossing, calling GetIntersectPoints to test path
' vertices against a river line or its buffer. idCellValue reads a single raster value through an
' identify query. The shared htparams hashtable supplies the progress manager, utilities, map and
' config, and debug levels above 1 draw intermediate geometry on the map.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.Xml
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display

Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.HECGeoHMS9.HMSConfig

Namespace HECGeoHMS9
Partial Public Class HMSFunctions
    Inherits ApFunctions


    ''' <summary>
    ''' Add a line in the specified direction
    ''' </summary>
    ''' <returns>Return the linestring</returns>
    Private Shared Function LineExtInFlowDir(ByVal pPoint As IPoint, ByVal dExtentDistance As Double, _
        ByVal pRasterFDir As IRaster, ByVal pEnv As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment, _
        ByVal pLineCost As IPolyline, ByVal htparams As Hashtable) As IPolyline

        ' The hashtable must hold the progress manager and the map, or the casts and the pUtils
        ' access fail before any geometry work.
        Dim pProgMgr As ApFramework9.ApProgWorkMgr = CType(htparams(C_APPROGMGR), ApFramework9.ApProgWorkMgr)
        Dim pUtil As ApFramework9.ApUtilsGen = pProgMgr.pUtils
        Dim pMap As IMap = CType(htparams(C_MAP), IMap)

        Dim dLineDist As Double = dExtentDistance
        Dim dCellX As Double
        Dim dCellY As Double
        Dim dX As Double = pPoint.X
        Dim dY As Double = pPoint.Y


        Dim pGeomColl As IGeometryCollection
        Dim pPointColl As IPointCollection

        Dim pDistOp As ESRI.ArcGIS.SpatialAnalyst.IDistanceOp
        Dim pPointStart As IPoint
        Dim pPointEnd As IPoint

        Dim pLine As IPolyline

        ' A caller can pass an existing path to skip the trace; otherwise one path is traced from
        ' the single input point.
        If pLineCost Is Nothing Then
            pPointColl = New ESRI.ArcGIS.Geometry.Multipoint
            pPointColl.AddPoint(pPoint)
            pDistOp = New ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOp
            ' The flow-direction raster is passed as both the distance and the backlink input, and
            ' only the first returned polyline is used.
            pGeomColl = pDistOp.CostPathAsPolyline(pPointColl, pRasterFDir, pRasterFDir)
            If pGeomColl.GeometryCount > 0 Then
                pLineCost = CType(pGeomColl.Geometry(0), IPolyline)
            End If
        End If

        ' If no path was supplied or traced, pLine is never assigned and the function returns
        ' Nothing.
        If Not pLineCost Is Nothing Then
            If pProgMgr.iProgDebug > 1 Then
                pUtil.AddGraphicLine(pLineCost, pMap)
            End If

            pPointStart = New ESRI.ArcGIS.Geometry.Point
            ' This takes the point lying dExtentDistance along the path, measured as an absolute
            ' distance rather than a ratio because the flag is False.
            pLineCost.QueryPoint(0, dLineDist, False, pPointStart)

            ' The offset runs from that path point to the input point, so the new end point is the
            ' path point reflected through the input point. For example, input (100,100) and path
            ' point (90,100) give an offset of (10,0) and an end point of (110,100).
            dCellX = pPoint.X - pPointStart.X
            dCellY = pPoint.Y - pPointStart.Y

            pPointEnd = New ESRI.ArcGIS.Geometry.Point
            pPointEnd.X = pPoint.X + dCellX
            pPointEnd.Y = pPoint.Y + dCellY

            pLine = New Polyline
            pPointColl = pLine
            ' Vertex order is end point first and then the input point, so the resulting line runs
            ' toward the input point.
            pPointColl.AddPoint(pPointEnd)
            pPointColl.AddPoint(pPoint)
        End If


        Return pLine

    End Function

    ''' <summary>
    ''' Add a line in the specified direction
    ''' </summary>
    ''' <returns>Return the linestring</returns>
    Private Shared Function LineExtInFlowDir2(ByVal pPoint As IPoint, ByVal dCellSize As Double, _
        ByVal pRasterFDir As IRaster, ByVal pEnv As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment, _
        ByVal arPoints As ArrayList, ByVal pRLayerFacc As IRasterLayer, ByVal htparams As Hashtable) As IPolyline

        Dim dFacc As Double

        Dim dHeight As Double = -9999

        Dim pGeomColl As IGeometryCollection
        Dim pPointColl As IPointCollection

        Dim pDistOp As ESRI.ArcGIS.SpatialAnalyst.IDistanceOp
        Dim pPoint1 As IPoint
        Dim pPoint2 As IPoint

        Dim pLine As IPolyline

        Dim pRGBCol As IRgbColor
        Dim pGeom As IGeometry
        Dim bDebug As Boolean

        Dim pRelOp As IRelationalOperator
        Dim pTopOp As ITopologicalOperator
        Dim pLineMax As IPolyline


        Try

            ' A half-cell buffer around the point acts as the hit zone: a candidate path counts
            ' only if it touches this disk.
            pTopOp = CType(pPoint, ITopologicalOperator)
            pGeom = pTopOp.Buffer(dCellSize / 2)
            pRelOp = CType(pGeom, IRelationalOperator)


            pDistOp = New ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOp
            ' Debug drawing is on only when bit value 2 is set in the configured debug level,
            ' whatever the other bits hold.
            bDebug = ((ApConfig.ProgDebug(ApConfig.configNodeName("HECGeoHMS.xml")) And 2) = 2)

            ' Each entry in arPoints is treated as a trace origin, and one cost path is computed
            ' per candidate point.
            For Each pPoint2 In arPoints
                pPointColl = New ESRI.ArcGIS.Geometry.Multipoint
                pPointColl.AddPoint(pPoint2)
                pGeomColl = pDistOp.CostPathAsPolyline(pPointColl, pRasterFDir, pRasterFDir)
                If pGeomColl.GeometryCount > 0 Then
                    Try
                        pLine = CType(pGeomColl.Geometry(0), IPolyline)
                    Catch ex As Exception
                    End Try

                    If Not pLine Is Nothing Then

                        If bDebug Then
                            ApConfig.apProgMgr.pUtils.AddGraphicLine(pLine, ApConfig.apProgMgr.pMap)
                        End If

                        ' Paths that miss the buffered point are ignored, so pLineMax stays
                        ' Nothing when no candidate reaches it.
                        If Not pRelOp.Disjoint(CType(pLine, IGeometry)) Then
                            If pLineMax Is Nothing Then
                                pLineMax = pLine
                                ' Without a flow-accumulation layer there is no ranking, so the
                                ' first path that reaches the point is taken and the loop ends.
                                If pRLayerFacc Is Nothing Then
                                    Exit For
                                End If
                                ' The ranking value is sampled at the candidate's origin point,
                                ' not at the target point. dHeight starts at -9999 as the running
                                ' maximum.
                                dHeight = HMSConfig.GetRasterValue(pRLayerFacc, pPoint2)

                            Else
                                dFacc = HMSConfig.GetRasterValue(pRLayerFacc, pPoint2)

                                ' Strict greater-than means that on equal values the earlier
                                ' candidate in arPoints is kept.
                                If dFacc > dHeight Then
                                    pLineMax = pLine
                                    dHeight = dFacc
                                End If
                            End If
                        End If

                    End If

                End If

            Next

            If Not pLineMax Is Nothing Then
                Dim dExtentDistance As Double
                Dim dDist As Double
                Dim bRight As Boolean
                Dim plinestr As IPolyline
                Dim pptstart As IPoint

                pptstart = New ESRI.ArcGIS.Geometry.Point
                ' This finds how far along the chosen path the input point projects, writing that
                ' distance into dExtentDistance.
                pLineMax.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pptstart, dExtentDistance, dDist, bRight)

                plinestr = New Polyline

                ' The part of the path from its start up to the projected point is kept, so the
                ' returned line ends at the input point.
                pLineMax.GetSubcurve(0, dExtentDistance, False, plinestr)

                If Not plinestr Is Nothing Then
                    If bDebug Then
                        pRGBCol = ApConfig.apProgMgr.pUtils.GetRGBColor(0, 255, 0)
                        ApConfig.apProgMgr.pUtils.AddGraphicLine(plinestr, ApConfig.apProgMgr.pMap, 2, pRGBCol)
                    End If

                    Return plinestr
                End If
            End If


        Catch ex As Exception
            ' Any failure is logged, and the function falls through to return Nothing, the same as
            ' when no path qualified.
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            pLine = Nothing
        End Try

        ' This is reached when no path touched the point or the subcurve could not be built.
        Return Nothing

    End Function

    Public Function idCellValue(ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, ByVal pRLayer As IRasterLayer, _
        ByVal pRaster As IRaster) As Double

        Dim dHeight As Double = -9999
        Dim pArray As IArray
        Dim pRastLyrID As ESRI.ArcGIS.Carto.IIdentify
        Dim pRastObjID As ESRI.ArcGIS.Carto.IRasterIdentifyObj

        Try
            ' When no layer is given, a temporary raster layer is built from pRaster so the
            ' identify interface can be used.
            If pRLayer Is Nothing Then
                pRLayer = New ESRI.ArcGIS.Carto.RasterLayer
                pRLayer.CreateFromRaster(pRaster)
            End If

            If Not pRLayer Is Nothing Then
                pRastLyrID = pRLayer
            End If


            ' Identify at the point returns an array of hits, and only the first element is read.
            pArray = pRastLyrID.Identify(pPoint)
            If Not pArray Is Nothing Then
                pRastObjID = pArray.Element(0)
                Dim sa As String
                sa = pRastObjID.MapTip
                ' The value comes from the map-tip text, so a non-numeric tip such as a NoData
                ' label leaves the -9999 default in place.
                If IsNumeric(sa) Then
                    dHeight = CDbl(sa)
                End If
            End If


        Catch ex As Exception
            ' Errors, including an empty identify result, also yield -9999, so callers cannot tell
            ' failure apart from a missing value.
            dHeight = -9999
        End Try

        Return dHeight

    End Function

    Private Shared Function Line2River(ByVal htRivers As Hashtable, ByVal pLineCost As IPolyline, _
        ByRef pPointIntersect As IPoint, ByRef pFeatureRiver As IFeature, ByVal htParams As Hashtable, Optional ByVal dBufDist As Double = -1) As ESRI.ArcGIS.Geometry.IPolyline

        ' Working on a clone keeps pLineCost unchanged when the function returns it untouched.
        Dim pClone As IClone = CType(pLineCost, IClone)
        Dim polyOutNew As IPolyline = CType(pClone.Clone, IPolyline)


        Dim pPointColl As IPointCollection
        Dim pPointCollNew As IPointCollection
        Dim pPoint As IPoint
        Dim pPointEndLine As IPoint

        Dim dDist As Double
        Dim dHeight As Double

        Dim i As Integer
        Dim iniPoint As Integer
        Dim pPoint2 As IPoint

        Dim dcellvalue As Double


        Dim pRiverEn As IEnumerator
        Dim pRiverEnt As DictionaryEntry
        Dim pFeatureRiver2 As IFeature
        Dim pPline As IPolyline

        Dim pGeometry As IGeometry
        Dim pTopOp As ITopologicalOperator = CType(polyOutNew, ITopologicalOperator)
        Dim pDisjointq As IRelationalOperator = CType(polyOutNew, IRelationalOperator)
        Dim dX, dx0, dy, dy0 As Double
        Dim arPoints As ArrayList
        Dim dminlength As Double = Double.MaxValue
        Dim blimitingPointSet As Boolean = False
        Dim pFeatureLimit As IFeature

        Dim pRasterLayer As ILayer
        Dim pSTLayer As ILayer
        Dim pFeatClass As IFeatureClass
        Dim pQour As IQueryFilter
        Dim pTableSort As ESRI.ArcGIS.Geodatabase.ITableSort
        Dim pFSor As ESRI.ArcGIS.Geodatabase.IFeatureSort
        Dim bflip As Boolean
        Dim pFeatCur As IFeatureCursor
        Dim pFeat As IFeature

        Dim pPolygon As IPolygon
        Dim pPointBuf As IPoint
        Dim pTopOpBuf As ITopologicalOperator
        Dim pGeometryBuf As IGeometry
        Dim bFound As Boolean
        Dim dDistancemin As Double
        Dim pMultipoint As IPointCollection
        Dim dLenMin As Double

        Dim pProgMgr As ApFramework9.ApProgWorkMgr = CType(htParams(C_APPROGMGR), ApFramework9.ApProgWorkMgr)
        Dim pUtil As ApFramework9.ApUtilsGen = pProgMgr.pUtils


        Dim bFlag As Boolean
        bFlag = False
        ' The first pass tests each river feature against the path itself, with no buffer.
        pRiverEn = htRivers.GetEnumerator

        Do While pRiverEn.MoveNext
            pRiverEnt = CType(pRiverEn.Current, DictionaryEntry)
            pFeatureRiver2 = CType(pRiverEnt.Value, IFeature)
            pPline = CType(pFeatureRiver2.Shape, IPolyline)
            If Not pDisjointq.Disjoint(pPline) Then
                ' Only the first path vertex touching this river is returned, because bOnlyOne is
                ' True.
                pPointColl = GetIntersectPoints(polyOutNew, pPline, True, htParams, dBufDist)
                If pPointColl.PointCount > 0 Then
                    pPointEndLine = New ESRI.ArcGIS.Geometry.Point
                    pPoint = pPointColl.Point(0)

                    ' Get the distance along the point onto the line.
                    polyOutNew.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, _
                        pPoint, _
                        False, _
                        pPointEndLine, _
                        dDist, dHeight, bflip)

                    ' The river whose crossing lies earliest along the path wins, and
                    ' pFeatureRiver and pPointIntersect are set only on an improvement. If no
                    ' river qualifies, these ByRef arguments keep their incoming values.
                    If dDist < dminlength Then
                        pFeatureRiver = pFeatureRiver2
                        pPointIntersect = pPoint
                        dminlength = dDist
                    End If

                End If

            End If
        Loop

        ' A finite minimum means a crossing was found, so the path is rebuilt and cut at that
        ' crossing.
        If dminlength < Double.MaxValue Then

            polyOutNew = New ESRI.ArcGIS.Geometry.Polyline
            pPointCollNew = CType(polyOutNew, IPointCollection)
            pPointColl = CType(pLineCost, IPointCollection)

            For i = 0 To pPointColl.PointCount - 1
                pPoint = pPointColl.Point(i)

                ' Get the distance along the point onto the line.
                pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, _
                    pPoint, _
                    False, _
                    Nothing, _
                    dDist, dHeight, bflip)

                ' Only vertices lying before the crossing distance are kept. For example, with
                ' vertices at 0, 100, 200 and 300 along the line and a crossing at 250, the
                ' vertices at 0, 100 and 200 are kept, and then the crossing point is appended.
                If dDist < dminlength Then
                    pPointCollNew.AddPoint(pPoint)
                End If
            Next
            pPointCollNew.AddPoint(pPointIntersect)

        ElseIf dBufDist > 0 Then
            ' The fallback runs only with a positive buffer distance: rivers that come near the
            ' path, but do not touch it, become candidates.
            pGeometry = pTopOp.Buffer(dBufDist)
            pDisjointq = CType(pGeometry, IRelationalOperator)
            pRiverEn = htRivers.GetEnumerator

            Do While pRiverEn.MoveNext
                pRiverEnt = CType(pRiverEn.Current, DictionaryEntry)
                pFeatureRiver2 = CType(pRiverEnt.Value, IFeature)
                pPline = CType(pFeatureRiver2.Shape, IPolyline)
                If Not pDisjointq.Disjoint(pPline) Then
                    ' Passing dBufDist lets GetIntersectPoints match vertices within the buffer of
                    ' the river line too.
                    pPointColl = GetIntersectPoints(polyOutNew, pPline, True, htParams, dBufDist)
                    If pPointColl.PointCount > 0 Then
                        pPointEndLine = New ESRI.ArcGIS.Geometry.Point
                        pPoint = pPointColl.Point(0)

                        ' Get the distance along the point onto the line.
                        polyOutNew.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, _
                            pPoint, _
                            False, _
                            pPointEndLine, _
                            dDist, dHeight, bflip)

                        If dDist < dminlength Then
                            pFeatureRiver = pFeatureRiver2
                            pPointIntersect = pPoint
                            dminlength = dDist
                        End If

                    End If

                End If
            Loop

            ' This is the same truncation as the direct case, applied to the crossing found
            ' through buffering.
            If dminlength < Double.MaxValue Then

                polyOutNew = New ESRI.ArcGIS.Geometry.Polyline
                pPointCollNew = CType(polyOutNew, IPointCollection)
                pPointColl = CType(pLineCost, IPointCollection)

                For i = 0 To pPointColl.PointCount - 1
                    pPoint = pPointColl.Point(i)

                    ' Get the distance along the point onto the line.
                    pLineCost.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, _
                        pPoint, _
                        False, _
                        Nothing, _
                        dDist, dHeight, bflip)

                    If dDist < dminlength Then
                        pPointCollNew.AddPoint(pPoint)
                    End If
                Next
                pPointCollNew.AddPoint(pPointIntersect)

            End If


        End If

        ' With no crossing in either pass, the unmodified clone of the input path is returned.
        Return polyOutNew

    End Function

    ''' <summary>
    ''' Get the intersection points of two polyline
    ''' </summary>
    Private Shared Function GetIntersectPoints(ByVal pPolyLine1 As IPolyline, ByVal pPolyLine2 As IPolyline, _
        ByVal bOnlyOne As Boolean, ByVal htParams As Hashtable, Optional ByVal dBufDist As Double = -1) As IPointCollection


        Dim pProgMgr As ApFramework9.ApProgWorkMgr = CType(htParams(C_APPROGMGR), ApFramework9.ApProgWorkMgr)
        Dim pConfig As HMSConfig = CType(htParams(C_HMSCONFIG), HMSConfig)
        Dim pUtil As ApFramework9.ApUtilsGen = pProgMgr.pUtils
        Dim pApp As ESRI.ArcGIS.Framework.IApplication = CType(htParams(C_APPLICATION), ESRI.ArcGIS.Framework.IApplication)
        Dim pMap As ESRI.ArcGIS.Carto.IMap = CType(htParams(C_MAP), ESRI.ArcGIS.Carto.IMap)

        Dim rgbCol As ESRI.ArcGIS.Display.IColor
        ' The blue color is prepared for any nonzero debug level, but it is only used when the
        ' level exceeds 1.
        If pProgMgr.iProgDebug Then
            rgbCol = pUtil.GetRGBColor(0, 0, 255)
        End If

        Dim puint As ESRI.ArcGIS.Geometry.IGeometry
        Dim ptnew As ESRI.ArcGIS.Geometry.IPoint
        Dim pPointColl1 As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pPointCollOut As ESRI.ArcGIS.Geometry.IPointCollection
        Dim i As Integer
        Dim icountpts As Integer
        Dim pRelOp As IRelationalOperator
        Dim pRelOp2 As IRelationalOperator
        Dim pPointColl2 As IPointCollection
        Dim pPlineBuf As IPolyline
        Dim pTopOp As ITopologicalOperator
        Dim pTopOp2 As ITopologicalOperator
        Dim bFound As Boolean
        Dim pGeometryBufLine As IGeometry
        Dim pGeometryBuf As IGeometry
        Dim pRelB0 As IRelationalOperator
        Dim pTopOpInter As ITopologicalOperator
        Dim ptmulti As IPointCollection

        ' The result is always a multipoint, possibly empty, so callers can read PointCount
        ' without a null check.
        pPointCollOut = New ESRI.ArcGIS.Geometry.Multipoint

        Try

            pRelOp = CType(pPolyLine2, IRelationalOperator)
            pPointColl1 = CType(pPolyLine1, IPointCollection)

            icountpts = pPointColl1.PointCount

            ' Only the vertices of the first polyline are tested, in order, so a crossing between
            ' vertices is not detected here.
            For i = 0 To (icountpts - 1)
                ptnew = pPointColl1.Point(i)
                If Not pRelOp.Disjoint(ptnew) Then

                    If pProgMgr.iProgDebug > 1 Then
                        pUtil.AddGraphicPoint(ptnew, pMap, 6)
                    End If

                    pPointCollOut.AddPoint(ptnew)
                    ' With bOnlyOne set, the first touching vertex along the line is the only
                    ' point returned.
                    If bOnlyOne Then Exit For
                Else
                    If pProgMgr.iProgDebug > 1 Then
                        pUtil.AddGraphicPoint(ptnew, pMap, 6, rgbCol)
                    End If
                End If
            Next

            ' The buffer retry happens only when the exact test found nothing and a positive
            ' buffer distance was given.
            If pPointCollOut.PointCount = 0 AndAlso dBufDist > 0 Then
                'Let's try with a buffer 
                pTopOp = CType(pPolyLine2, ITopologicalOperator)
                ' The second polyline is buffered, not the first, so vertices of the first line
                ' within dBufDist of it now count as hits.
                pGeometryBuf = pTopOp.Buffer(dBufDist)
                pRelOp = CType(pGeometryBuf, IRelationalOperator)
                For i = 0 To (icountpts - 1)
                    ptnew = pPointColl1.Point(i)
                    If Not pRelOp.Disjoint(ptnew) Then
                        If pProgMgr.iProgDebug > 1 Then
                            pUtil.AddGraphicPoint(ptnew, pMap, 6)
                        End If
                        pPointCollOut.AddPoint(ptnew)
                        If bOnlyOne Then Exit For
                    Else
                        If pProgMgr.iProgDebug > 1 Then
                            pUtil.AddGraphicPoint(ptnew, pMap, 6, rgbCol)
                        End If
                    End If
                Next

            End If


        Catch ex As Exception


        End Try

        ' Exceptions are swallowed, so a failure part-way through returns whatever points had been
        ' collected up to that point.
        Return pPointCollOut

    End Function

End Class
End Namespace
