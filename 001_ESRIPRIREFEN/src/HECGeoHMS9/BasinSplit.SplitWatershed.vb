Namespace HECGeoHMS9
    Partial Public Class BasinSplit

        ''' <summary>
        ''' Splits each selected subbasin at the confluences of the river reaches whose midpoints lie
        ''' in it, so that every reach drains a subbasin of its own. The reach at the outlet keeps the
        ''' original subbasin, with its HydroID, the others get new subbasins; updateWshNextDownID then
        ''' gives each reach its DrainID and each subbasin its NextDownID. Returns True when a subbasin
        ''' was split.
        ''' </summary>
        Private Function doSplitBasin() As Boolean
            Dim apLayers As Object = Nothing
            Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
            Dim bDone As Boolean = False
            Dim nNew As Integer = 0
            Dim sMsg As String = ""

            If FindLayers(apLayers) <> 0 Then Return False
            Dim subbasinLayer As ESRI.ArcGIS.Carto.IFeatureLayer = apLayers.GetApLayerByTagName("Subbasin").pLayer
            Dim riverLayer As ESRI.ArcGIS.Carto.IFeatureLayer = apLayers.GetApLayerByTagName("River").pLayer
            Dim pFlowDirLayer As ApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            Dim pFCWater As ESRI.ArcGIS.Geodatabase.IFeatureClass = subbasinLayer.FeatureClass
            Dim pFCRiver As ESRI.ArcGIS.Geodatabase.IFeatureClass = riverLayer.FeatureClass

            Dim pSelection As ESRI.ArcGIS.Geodatabase.ISelectionSet = CType(subbasinLayer, ESRI.ArcGIS.Carto.IFeatureSelection).SelectionSet
            If pSelection.Count = 0 Then
                MsgBox("Select the subbasins to split at their confluences.", MsgBoxStyle.Information, m_caption)
                Return False
            End If
            Dim lWatersheds As New List(Of ESRI.ArcGIS.Geodatabase.IFeature)
            Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing
            pSelection.Search(Nothing, False, pCursor)
            Dim pRow As ESRI.ArcGIS.Geodatabase.IRow = pCursor.NextRow
            Do While Not pRow Is Nothing
                lWatersheds.Add(pRow)
                pRow = pCursor.NextRow
            Loop

            Try
                pWorkspace = CType(pFCWater, ESRI.ArcGIS.Geodatabase.IDataset).Workspace
                ApConfig.startEditor(pWorkspace, Nothing)
                For Each pWshFeat In lWatersheds
                    nNew = nNew + splitWatershed(pWshFeat, pFCWater, pFCRiver, CType(pFlowDirLayer.pLayer, ESRI.ArcGIS.Carto.IRasterLayer).Raster, pFlowDirLayer.TargetLocation & pFlowDirLayer.TargetDatasets)
                Next
                bDone = True
            Finally
                ApConfig.stopEditor(pWorkspace, bDone, sMsg)
            End Try

            CType(subbasinLayer, ESRI.ArcGIS.Carto.IFeatureSelection).Clear()
            If nNew = 0 Then
                MsgBox("No confluence found in the selected subbasins.", MsgBoxStyle.Information, m_caption)
            Else
                MsgBox(nNew & " subbasin(s) added at confluences.", MsgBoxStyle.Information, m_caption)
            End If
            Return nNew > 0
        End Function

        ''' <summary>
        ''' Splits one subbasin at the confluences of its reaches and returns the number of subbasins
        ''' added. A reach drains the cells that flow to its last cell above its lower end, within the
        ''' subbasin, less what its upstream reaches drain; the reach at the outlet drains the rest.
        ''' </summary>
        Private Function splitWatershed(ByVal pWshFeat As ESRI.ArcGIS.Geodatabase.IFeature, ByVal pFCWater As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal pFCRiver As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal pFlowDir As ESRI.ArcGIS.Geodatabase.IRaster, ByVal strFlowDirPath As String) As Integer
            Dim htRivers As New Hashtable
            Dim htOrders As New Hashtable
            Dim de As DictionaryEntry
            Dim deUp As DictionaryEntry
            Dim nNew As Integer = 0
            Dim pPoly As ESRI.ArcGIS.Geometry.IPolygon = pWshFeat.ShapeCopy

            Dim pSpatFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            pSpatFilter.Geometry = pPoly
            pSpatFilter.GeometryField = pFCRiver.ShapeFieldName
            pSpatFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
            ' One reach has no confluence to split at.
            If getHtRivers(pFCRiver.Search(pSpatFilter, False), htRivers, htOrders, pPoly) < 2 Then Return 0

            ' Order 0 is the reach at the outlet, with no other reach below it; each order up the
            ' confluences adds one. A reach not joined to the outlet keeps -1 and is left alone.
            For Each de In htRivers
                If m_hmsFunctions.GetDownstreamRivers(de.Value, htRivers, 0).Count = 0 Then
                    htOrders(de.Key) = 0
                    Exit For
                End If
            Next
            Dim nOrder As Integer = 0
            Dim bMore As Boolean = True
            Do While bMore
                bMore = False
                For Each de In htRivers
                    If htOrders(de.Key) = nOrder Then
                        For Each deUp In m_hmsFunctions.getUpstreamRivers(CType(de.Value, ESRI.ArcGIS.Geodatabase.IFeature), htRivers, 0)
                            If htOrders(deUp.Key) = -1 Then
                                htOrders(deUp.Key) = nOrder + 1
                                bMore = True
                            End If
                        Next
                    End If
                Next
                nOrder = nOrder + 1
            Loop

            ' The area draining to each upstream reach, on the flow directions inside the subbasin.
            Dim sErr As String = ""
            Dim pClipped As ESRI.ArcGIS.Geodatabase.IGeoDataset = HMSFunctions.ExtractByPolygonConOp(pFlowDir, pPoly, strFlowDirPath, sErr)
            If pClipped Is Nothing Then Throw New ApplicationException("Failed to extract the flow direction grid. " & sErr)
            Dim dCellSize As Double = HMSFunctions.GetMeanCellSize(pFlowDir)
            Dim bCreated As Boolean
            Dim pTempWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = m_progMgr.pUtils.Try2OpenOrCreateFileGDB(System.IO.Path.GetTempPath, "AHTemp.gdb", m_app.hWnd, bCreated, Nothing, True)
            Dim pExtractOp As ESRI.ArcGIS.SpatialAnalyst.IExtractionOp = New ESRI.ArcGIS.SpatialAnalyst.RasterExtractionOpClass
            Dim pHydOp As ESRI.ArcGIS.SpatialAnalyst.IHydrologyOp = New ESRI.ArcGIS.SpatialAnalyst.RasterHydrologyOpClass
            Dim htSheds As New Hashtable
            For Each de In htRivers
                If htOrders(de.Key) > 0 Then
                    Dim pLine As ESRI.ArcGIS.Geometry.IPolyline = CType(de.Value, ESRI.ArcGIS.Geodatabase.IFeature).ShapeCopy
                    ' One cell above the lower end lies in the reach's own last cell, straight or
                    ' diagonal; the confluence cell below it also takes the other reaches' water.
                    Dim pPt As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.Point
                    pLine.QueryPoint(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, Math.Max(pLine.Length - dCellSize, 0), False, pPt)
                    Dim pPts As ESRI.ArcGIS.Geometry.IPointCollection = New ESRI.ArcGIS.Geometry.MultipointClass
                    pPts.AddPoint(pPt)
                    Dim pShed As ESRI.ArcGIS.Geodatabase.IGeoDataset = pHydOp.Watershed(pClipped, pExtractOp.Points(pFlowDir, pPts, True))
                    Dim lPolyID As Long
                    htSheds.Add(de.Key, HMSFunctions.RasterToPolyShape(pShed, pTempWorkspace, "xxply", False, lPolyID))
                End If
            Next

            ' Each reach keeps what its upstream reaches do not drain.
            For Each de In htRivers
                Dim nThisOrder As Integer = htOrders(de.Key)
                If nThisOrder >= 0 Then
                    Dim pLocal As ESRI.ArcGIS.Geometry.IGeometry = IIf(nThisOrder = 0, pPoly, htSheds(de.Key))
                    For Each deUp In m_hmsFunctions.getUpstreamRivers(CType(de.Value, ESRI.ArcGIS.Geodatabase.IFeature), htRivers, 0)
                        If htOrders(deUp.Key) = nThisOrder + 1 AndAlso Not htSheds(deUp.Key) Is Nothing Then
                            pLocal = CType(pLocal, ESRI.ArcGIS.Geometry.ITopologicalOperator).Difference(htSheds(deUp.Key))
                        End If
                    Next
                    If nThisOrder = 0 Then
                        pWshFeat.Shape = pLocal
                        pWshFeat.Store()
                    Else
                        ' A subbasin made in the edit session gets its HydroID from the ID manager.
                        Dim pNewFeat As ESRI.ArcGIS.Geodatabase.IFeature = pFCWater.CreateFeature
                        pNewFeat.Shape = pLocal
                        pNewFeat.Store()
                        nNew = nNew + 1
                    End If
                End If
            Next
            m_progMgr.pUtils.try2RemoveTempFeatureClasses(pTempWorkspace, "xxply", "")

            For Each de In htRivers
                If htOrders(de.Key) >= 0 Then updateWshNextDownID(de.Value, pFCRiver, pFCWater)
            Next
            Return nNew
        End Function

    End Class
End Namespace
