' Splits subbasins so that no stretch of river gathers more than a given number of
' flow-accumulation cells. Each chosen subbasin's HYDROID value finds the river reaches whose
' DRAINID matches it. Each reach is then sampled on the flow-accumulation grid once per cell along
' its length. Points where the cells gained since the last split pass the limit are collected into
' a hashtable. Only after every reach has been scanned is doRiverSplit called, once per point.
' Messages from the cell-size lookup and from failed splits are joined and returned, and an
' exception returns its text instead.
Imports ESRI.PRIREFEN.ApHydro
Imports System.Collections
Imports ESRI.PRIREFEN.HECGeoHMS9.HMSConfig
Imports ESRI.PRIREFEN.HECGeoHMS9.HMSConst
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ApFramework9

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst

Namespace HECGeoHMS9
Partial Public Class HMSFunctions : Inherits ApFunctions
    Public Shared Function SubbasinDivideByMaxCells(ByVal apLayers As ApLayers, ByVal app As IApplication, ByVal maxFlowAccCells As Long, ByVal hmsConfig As HMSConfig, ByVal title As String) As String
        Dim pFLayer, pRiverFLayer As IFeatureLayer
        Dim pFeatureClass, pSubbasinFeatureClass As IFeatureClass
        Dim pFeatureSel As IFeatureSelection
        Dim pFeature, pRiverFeature As IFeature
        Dim pApLayer, pRiverLayer, pSubbasinLayer As ApLayer
        Dim pField, pSubbasinField As ApField

        Dim pActiveView As IActiveView
        Dim pInputGeoDS As IGeoDataset
        Dim pNextPnt, pPoint, sPoint As IPoint
        Dim pBFlowAccIdentify As IIdentify
        Dim inRasterLayer As IRasterLayer
        Dim pCurve, nCurve As ICurve
        Dim pBIRasterIdentifyObj As IRasterIdentifyObj
        Dim flowAccValue, bFlowAccValue As Double
        Dim cellSize, curveEnd As Double
        Dim sMessage As String
        Dim nextFlowAcc As Double
        Dim fPointCount As Integer, tPointCount As Long
        Dim pMxDocument As IMxDocument
        Dim pMap As IMap
        Dim vDrainID As Object
        Dim pMouseCursor As IMouseCursor
        Dim bIsSelection As Boolean
        Dim pStatusBar As IStatusBar
        Dim nPos As Double
        Dim pFeatureCursor As IFeatureCursor
        Dim pGFeatureCursor As IFeatureCursor
        Dim nCount As Long
        Try
            pSubbasinLayer = apLayers.GetApLayerByTagName("Subbasin")
            pFLayer = pSubbasinLayer.pLayer
            pSubbasinFeatureClass = pFLayer.FeatureClass
            pSubbasinLayer.Fields.UpdateFieldsIndex(pSubbasinFeatureClass)
            pSubbasinField = pSubbasinLayer.Fields.GetApFieldByTagName("HYDROID")

            pRiverLayer = apLayers.GetApLayerByTagName("River")
            pRiverFLayer = pRiverLayer.pLayer
            pFeatureClass = pRiverFLayer.FeatureClass
            pRiverLayer.Fields.UpdateFieldsIndex(pFeatureClass)
            pField = pRiverLayer.Fields.GetApFieldByTagName("DRAINID")

            pApLayer = apLayers.GetApLayerByTagName("FlowAccGrid")
            inRasterLayer = pApLayer.pLayer
            pInputGeoDS = CType(inRasterLayer.Raster, IGeoDataset)
            pBFlowAccIdentify = CType(inRasterLayer, IIdentify)

            pFeatureSel = CType(pFLayer, IFeatureSelection)
            Dim selectionSet As ISelectionSet
            selectionSet = pFeatureSel.SelectionSet
            Dim selectedCount As Long
            selectedCount = selectionSet.Count
            ' With no subbasins selected, every subbasin in the feature class is processed.
            If selectedCount = 0 Then
                selectionSet = pSubbasinFeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)

                bIsSelection = True
            End If
            cellSize = RasterHelper.GetMeanCellSize(pInputGeoDS, sMessage)

            pStatusBar = app.StatusBar
            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
            selectionSet.Search(Nothing, False, pFeatureCursor)
            pFeature = pFeatureCursor.NextFeature
            pMxDocument = app.Document
            pMap = pMxDocument.FocusMap
            pActiveView = pMap
            Dim queryFilter As IQueryFilter
            Dim helper As New HMSFunctions
            Dim featureValues As IArray

            Dim searchP As New Hashtable
            While Not pFeature Is Nothing
                vDrainID = pFeature.Value(pSubbasinField.index)
                If Not IsDBNull(vDrainID) Then
                    queryFilter = New QueryFilter
                    queryFilter.WhereClause = pField.Name & " = " & vDrainID

                    pGFeatureCursor = pFeatureClass.Search(queryFilter, False)
                    pRiverFeature = pGFeatureCursor.NextFeature
                    While Not pRiverFeature Is Nothing
                        pCurve = pRiverFeature.ShapeCopy
                        ' Reaches no longer than one cell are skipped, because the walk below
                        ' keeps one cell clear at each end.
                        If pCurve.Length > cellSize Then
                            Dim isExceed As Boolean = False
                            ' bFlowAccValue starts as the accumulation at the reach's first point
                            ' and is the base from which each later sample's gain is measured.
                            featureValues = pBFlowAccIdentify.Identify(pCurve.FromPoint)
                            If Not featureValues Is Nothing Then
                                pBIRasterIdentifyObj = featureValues.Element(0)
                                If pBIRasterIdentifyObj.MapTip <> "NoData" Then
                                    bFlowAccValue = pBIRasterIdentifyObj.MapTip
                                End If
                            End If
                            ' flowAccValue is read one cell before the reach's end, and the walk
                            ' stops at that same distance, so the outlet cell itself is never
                            ' sampled.
                            curveEnd = pCurve.Length - cellSize
                            pCurve.GetSubcurve(0, curveEnd, False, nCurve)
                            featureValues = pBFlowAccIdentify.Identify(nCurve.ToPoint)
                            If Not featureValues Is Nothing Then
                                pBIRasterIdentifyObj = featureValues.Element(0)
                                If pBIRasterIdentifyObj.MapTip <> "NoData" Then
                                    flowAccValue = pBIRasterIdentifyObj.MapTip
                                End If
                            End If
                            nCurve = Nothing
                            SpatialQuery(pFeatureClass, pCurve.FromPoint, esriSpatialRelEnum.esriSpatialRelIntersects, tPointCount)
                            ' When SpatialQuery counts exactly one river feature at the reach's
                            ' start, the base becomes 0 and the reach is always walked, so samples
                            ' are measured against zero rather than against the start point's
                            ' value.
                            If tPointCount = 1 Then
                                isExceed = True
                                bFlowAccValue = 0
                            ElseIf flowAccValue - bFlowAccValue > maxFlowAccCells Then
                                isExceed = True
                            End If
                            If isExceed Then
                                ' Samples run every cellSize from one cell past the start up to,
                                ' but not including, curveEnd. For example, a 100 m reach with 10
                                ' m cells has curveEnd 90 and is sampled at 10, 20 … 80 m.
                                nPos = cellSize
                                While nPos < curveEnd
                                    pCurve.GetSubcurve(nPos, nPos + cellSize, False, nCurve)
                                    featureValues = pBFlowAccIdentify.Identify(nCurve.FromPoint)
                                    If Not featureValues Is Nothing Then
                                        pBIRasterIdentifyObj = featureValues.Element(0)
                                        If pBIRasterIdentifyObj.MapTip <> "NoData" Then
                                            nextFlowAcc = pBIRasterIdentifyObj.MapTip
                                        End If
                                    End If
                                    pNextPnt = nCurve.FromPoint

                                    ' Only samples below the value near the reach's end count, and
                                    ' each split resets the base to that sample's value, so each
                                    ' new point marks one more limit's worth of cells.
                                    If nextFlowAcc < flowAccValue Then
                                        If nextFlowAcc - bFlowAccValue > maxFlowAccCells Then
                                            fPointCount += 1
                                            searchP.Add("SplitPointByArea" & fPointCount, pNextPnt)
                                            ' For example, with a limit of 1000, a base of 200 and
                                            ' a sample of 1250, the gain is 1050 and the ratio
                                            ' 1.05 passes 1.01, so the previous sample one cell
                                            ' upstream is also added. A sample of 1205 gives
                                            ' 1.005, which adds only the current point.
                                            If (nextFlowAcc - bFlowAccValue) / maxFlowAccCells > 1.01 Then
                                                If Not sPoint Is Nothing Then
                                                    fPointCount += 1
                                                    searchP.Add("SplitPointByArea" & fPointCount, sPoint)
                                                End If
                                            End If
                                            bFlowAccValue = nextFlowAcc
                                        End If
                                    End If
                                    ' sPoint holds the previous sample for the overshoot case
                                    ' above. It is cleared when a reach ends, so a point never
                                    ' carries over into another reach.
                                    sPoint = Nothing
                                    sPoint = pNextPnt
                                    pNextPnt = Nothing
                                    nPos = nPos + cellSize
                                    nCurve = Nothing
                                End While

                            End If

                        End If
                        pCurve = Nothing
                        sPoint = Nothing
                        pRiverFeature = pGFeatureCursor.NextFeature
                    End While
                    ' The cursor is released for each subbasin and set to Nothing, so the Finally
                    ' block does not release it a second time.
                    If Not pGFeatureCursor Is Nothing Then
                        Marshal.ReleaseComObject(pGFeatureCursor)
                        pGFeatureCursor = Nothing
                    End If
                End If
                pFeature = pFeatureCursor.NextFeature
            End While

            Dim sKey As String
            Dim hashT As Hashtable
            ' All points are gathered before any split, so no split runs while the subbasin and
            ' river cursors are still reading features. Hashtable keys come back in no set order,
            ' so the splits do not follow the order in which points were found.
            For Each sKey In searchP.Keys
                nCount += 1
                pPoint = searchP(sKey)
                hashT = New Hashtable
                hashT.Add(C_APPROGMGR, ApConfig.apProgMgr)
                hashT.Add(C_APPLICATION, app)
                hashT.Add(C_MAP, pMap)
                hashT.Add(C_HMSCONFIG, hmsConfig)
                hashT.Add(C_MSG, title)
                hashT.Add(C_NAME, sKey)
                hashT.Add(C_DESC, sKey)
                hashT.Add(ApConfig.apProgMgr.GetResString(ApKeyConstants.apkApLayers), apLayers)

                hashT.Add("ISBATCH", True)
                ' Batch mode. The point lies on its reach; half a cell around it finds that reach alone.
                hashT.Add("USERPNT", pPoint)
                hashT.Add("SEARCHDIST", cellSize / 2)
                pStatusBar.Message(0) = "Splitting subbasin to limit maximum area - " & nCount
                pMouseCursor.SetCursor(2)
                ' On failure, the text that doRiverSplit leaves under C_MSG in the parameter table
                ' is appended to the returned message.
                If doRiverSplit(hashT) = False Then
                    sMessage = sMessage & vbCrLf & hashT.Item(C_MSG)
                End If
                hashT = Nothing
            Next
            Return sMessage
        Catch ex As Exception
            Return ex.ToString
        Finally
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pGFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pGFeatureCursor)
                pGFeatureCursor = Nothing
            End If
        End Try
    End Function
End Class
End Namespace
