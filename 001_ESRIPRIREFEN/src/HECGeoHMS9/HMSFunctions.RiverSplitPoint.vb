' Splits a river reach and its subbasin at a user point within an edit session, all driven by the
' htParams hashtable. The point is snapped to the selected river line, the flow-direction grid is
' clipped to the subbasin, and the Spatial Analyst Watershed tool traces the cells that drain to
' that point. The traced area becomes a polygon through a temporary file geodatabase. After the
' user names the point (skipped in batch mode), the subbasin is cut into the upstream watershed
' and the remainder, and the river feature is split at the point. The HydroID, DrainID, node and
' next-down attributes of both halves are then rewritten and a junction project point is added.
' The Boolean result reports success, and any error text goes back to the caller in htParams under
' the message key.
#Region "Imports"
Imports System.IO
Imports Microsoft.Win32
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydroTableUtils
Imports Microsoft.VisualBasic.FileIO

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.Editor

Imports ApFramework9

Imports ESRI.PRIREFEN.ApHydro
#End Region


Namespace HECGeoHMS9
Partial Public Class HMSFunctions
   Inherits ApFunctions


#Region "Split River with Point"

   'purpose: divide the reach by a point, a junction project point is added automatically
   'steps:
   '1. snap the clicked point to the selected river line
   '2. delineate the watershed upstream of the snapped point from the flow direction grid
   '3. cut the selected subbasin into the upstream watershed and the remaining part
   '4. split the river at the point and update the drainage ids, nodes and next down ids of both parts
   '5. add the junction project point
   Public Shared Function doRiverSplitPoint(ByRef htParams As Hashtable) As Boolean
      ' bSuccess starts as False, so every early jump to CleanUp and the path with no editor both
      ' return False unless the final edit step completes.
      Dim bSuccess As Boolean
      Dim bHit As Boolean
      Dim app As ESRI.ArcGIS.Framework.IApplication
      Dim map As ESRI.ArcGIS.Carto.IMap
      Dim activeView As ESRI.ArcGIS.Carto.IActiveView
      Dim clickPoint As ESRI.ArcGIS.Geometry.IPoint
      Dim snappedRiverPoint As ESRI.ArcGIS.Geometry.IPoint
      Dim pFromPoint As ESRI.ArcGIS.Geometry.IPoint
      Dim inputPointName As String
      Dim inputPointDesc As String
      Dim inputWatershedFeature As ESRI.ArcGIS.Geodatabase.IFeature
      Dim inputRiverFeature As ESRI.ArcGIS.Geodatabase.IFeature
      Dim searchDist As Double
      Dim inputPoly As ESRI.ArcGIS.Geometry.IPolygon
      Dim inputLine As ESRI.ArcGIS.Geometry.IPolyline

      Dim pDrainageline As ApLayer
      Dim pSubbasin As ApLayer
      Dim pProjectPoint As ApLayer
      Dim pApLayer As ApLayer

      Dim pField1, pField2, pField3, pField4, pField5, pField6, pField7 As ApField
      Dim pElemTypeField As ApField

      Dim pSubbasinFClass, pDrainageLineFClass, pProjectPointFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
      Dim extentEnvelope As ESRI.ArcGIS.Geometry.IEnvelope

      Dim outdistAlong As Double
      Dim outPartIndex As Long
      Dim outSegmentIndex As Long
      Dim outRightSide As Boolean

      Dim pointIDSelSubbasin As Integer
      Dim selSubbasinID As Integer
      Dim selRiverID As Integer

      Dim fromnode As Integer
      Dim tonode As Integer
      Dim pElementType As String
      Dim elemTypeFieldIndex As Integer

      Dim firstSubbasinID As Integer
      Dim secondSubbasinID As Integer
      Dim originalSubbasinID As Integer
      Dim newSubbasinID As Integer
      Dim newNodeID As Integer
      Dim preReachID As Integer
      Dim nexReachID As Integer
      Dim nextDownIDOfSelectedDrainageline As Integer

      Dim graphicPolygon As ESRI.ArcGIS.Geometry.IPolygon
      Dim inputWatershedGeometry As ESRI.ArcGIS.Geometry.IPolygon

      Dim beRaster As ESRI.ArcGIS.Geodatabase.IRaster
      Dim rasterSource As ESRI.ArcGIS.Geodatabase.IRaster
      Dim newRiverPonitRaster As ESRI.ArcGIS.Geodatabase.IRaster
      Dim outputRaster As ESRI.ArcGIS.Geodatabase.IRaster
      Dim outPutGrid As ESRI.ArcGIS.Geodatabase.IRaster
      Dim pRasterLayer As ESRI.ArcGIS.Carto.IRasterLayer
      Dim strFlowDirPath As String
      Dim strExtractError As String

      Dim extractOp As ESRI.ArcGIS.SpatialAnalyst.IExtractionOp
      Dim hydOp As ESRI.ArcGIS.SpatialAnalyst.IHydrologyOp
      Dim snappedRiverPointM As ESRI.ArcGIS.Geometry.IPointCollection

      Dim pRasterAnalysisEnv As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
      Dim pColor As ESRI.ArcGIS.Display.IColor

      Dim pRiverRasterDS As ESRI.ArcGIS.Geodatabase.IDataset
      Dim pInFeatWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
      Dim pTempWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
      Dim tempstring As String
      Dim bSuccessOpen As Boolean
      Dim poly2rasterID As Integer

      Dim pAFs As ApFunctionService
      Dim pApplication As ESRI.ArcGIS.Framework.IApplication
      Dim pcMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
      Dim pLayers As ApLayers
      Dim strMsgTmp As String
      Dim bIsBatchMode As Boolean
      Dim pProgressMgr As ApProgWorkMgr
      Dim pUtilsGen As ApUtilsGen
      Dim frmProjPnts As frmProjectPoints
      Dim bProjPntsCanceled As Boolean

      Dim allSubIDArray As ArrayList
      Dim allRiverIDArray As ArrayList
      Dim listPointFeatures As List(Of ESRI.ArcGIS.Geodatabase.IFeature)

      Dim pUID As ESRI.ArcGIS.esriSystem.UID
      Dim pUniqueIDMgr As ApUniqueIDMgrExt.UniqueIDMgr
      Dim pNewSubbasinFeature As ESRI.ArcGIS.Geodatabase.IFeature
      Dim hydroIDStatus As Long

      Dim pFeatureEdit As ESRI.ArcGIS.Geodatabase.IFeatureEdit
      Dim pSplitSet As ESRI.ArcGIS.esriSystem.ISet
      Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
      Dim splitFeaturesHash As Hashtable
      Dim tmpTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator
      Dim tmpRelOp As ESRI.ArcGIS.Geometry.IRelationalOperator
      Dim tmpHitTest As ESRI.ArcGIS.Geometry.IHitTest
      Dim pBufferGeometry As ESRI.ArcGIS.Geometry.IGeometry
      Dim pCodedDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain

      Try
         ' Every input comes from the caller's hashtable, so the keys read here must be filled
         ' before the call; the watershed and river values must be features, because their Shape
         ' is read at once.
         pProgressMgr = htParams(HMSConfig.C_APPROGMGR)
         pUtilsGen = pProgressMgr.pUtils
         pLayers = htParams(pProgressMgr.GetResString(ApKeyConstants.apkApLayers))
         pApplication = htParams(HMSConfig.C_APPLICATION)
         map = htParams(HMSConfig.C_MAP)
         activeView = map
         pcMxDoc = pApplication.Document
         strMsgTmp = CStr(htParams(HMSConfig.C_MSG))
         inputPointName = CStr(htParams(HMSConfig.C_NAME))
         inputPointDesc = CStr(htParams(HMSConfig.C_DESC))
         inputWatershedFeature = htParams(HMSConfig.C_WATERSHED)
         inputRiverFeature = htParams(HMSConfig.C_RIVERLINE)
         inputPoly = inputWatershedFeature.Shape
         inputLine = inputRiverFeature.Shape
         pLayers = htParams(pProgressMgr.GetResString(ApKeyConstants.apkApLayers))
         ' CBool of a missing "ISBATCH" entry gives False, so the run is interactive unless the
         ' caller says otherwise.
         bIsBatchMode = CBool(htParams("ISBATCH"))
         clickPoint = htParams("USERPNT") 'this is a clicked point or a projected point
         searchDist = CDbl(htParams("SEARCHDIST"))

         pSubbasin = pLayers.GetApLayerByTagName("Subbasin")
         ' A layer tagged "Line2Profile" stands in for the drainage-line layer when no "River"
         ' layer is registered.
         pDrainageline = pLayers.GetApLayerByTagName("River")
         If pDrainageline Is Nothing Then
            pDrainageline = pLayers.GetApLayerByTagName("Line2Profile")
         End If

         pProjectPoint = pLayers.GetApLayerByTagName("ProjectPoint")
         pSubbasinFClass = CType(pSubbasin.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
         pDrainageLineFClass = CType(pDrainageline.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
         pProjectPointFClass = CType(pProjectPoint.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
         ' The field indexes are refreshed against the current feature classes, so the
         ' ApField.index values used with Value() below match the live schema.
         pSubbasin.Fields.UpdateFieldsIndex(pSubbasinFClass)
         pDrainageline.Fields.UpdateFieldsIndex(pDrainageLineFClass)
         pProjectPoint.Fields.UpdateFieldsIndex(pProjectPointFClass)


         ' Each attribute is read in its own Try, so a missing field or a null value yields the
         ' -9999 sentinel instead of stopping the split; later steps test for -9999 before they
         ' use these values.
         Try
            pField1 = pSubbasin.Fields.GetApFieldByTagName("HYDROID")
            selSubbasinID = CInt(inputWatershedFeature.Value(pField1.index))
         Catch ex As Exception
            selSubbasinID = -9999
         End Try

         Try
            pField1 = pDrainageline.Fields.GetApFieldByTagName("HYDROID")
            selRiverID = CInt(inputRiverFeature.Value(pField1.index))
         Catch ex As Exception
            selRiverID = -9999
         End Try
         Try
            pField1 = pDrainageline.Fields.GetApFieldByTagName("DRAINID")
            pointIDSelSubbasin = CInt(inputRiverFeature.Value(pField1.index))
         Catch ex As Exception
            pointIDSelSubbasin = -9999
         End Try
         Try
            ' Node fields are looked up first by tag and then by literal name, so layers without
            ' the tag mapping still work.
            pField1 = pDrainageline.Fields.GetApFieldByTagName("FROM_NODE")
            If pField1 Is Nothing Then
               pField1 = pDrainageline.Fields.GetApFieldByName("FROM_NODE")
            End If
            fromnode = CInt(inputRiverFeature.Value(pField1.index))
         Catch ex As Exception
            fromnode = -9999
         End Try
         Try
            pField1 = pDrainageline.Fields.GetApFieldByTagName("TO_NODE")
            If pField1 Is Nothing Then
               pField1 = pDrainageline.Fields.GetApFieldByName("TO_NODE")
            End If
            tonode = CInt(inputRiverFeature.Value(pField1.index))
         Catch ex As Exception
            tonode = -9999
         End Try

         Try
            pField1 = pDrainageline.Fields.GetApFieldByTagName("NEXTDOWNID")
            nextDownIDOfSelectedDrainageline = CInt(inputRiverFeature.Value(pField1.index))
         Catch ex As Exception
            nextDownIDOfSelectedDrainageline = -9999
         End Try
         ' firstSubbasinID keeps the original river HydroID; it is later passed to
         ' updateNextDownID after the river has been split.
         firstSubbasinID = selRiverID
         secondSubbasinID = selSubbasinID
         allRiverIDArray = New ArrayList
         allSubIDArray = New ArrayList

         pApLayer = pLayers.GetApLayerByTagName("FlowDirGrid")
         ' The flow-direction dataset path is built from the layer's target location and dataset
         ' name, then passed to ExtractByPolygonConOp along with the raster itself.
         strFlowDirPath = pApLayer.TargetLocation & pApLayer.TargetDatasets
         pRasterLayer = pApLayer.pLayer
         rasterSource = pRasterLayer.Raster
         pApLayer = pLayers.GetApLayerByTagName("StreamLink")
         pRasterLayer = pApLayer.pLayer
         beRaster = pRasterLayer.Raster

         'find out the nearest polyline
         tmpHitTest = inputLine
         ' HitTest with esriGeometryPartVertex only reports a vertex of the river within
         ' searchDist; when none is found, the clicked point is used as it is.
         snappedRiverPoint = New ESRI.ArcGIS.Geometry.PointClass
         bHit = tmpHitTest.HitTest(clickPoint, searchDist, ESRI.ArcGIS.Geometry.esriGeometryHitPartType.esriGeometryPartVertex, snappedRiverPoint, outdistAlong, outPartIndex, outSegmentIndex, outRightSide)
         If Not bHit Then
            snappedRiverPoint = clickPoint
         End If

         '2. extract flow direction grid and separate the streams to flow direction
         'do not move following code
         pRasterAnalysisEnv = pProgressMgr.pUtils.SetAnalysisEnvironment(rasterSource, inputPoly.Envelope)

         ' In debug mode, the analysis extent is drawn on the map so the clip area can be checked
         ' by eye.
         If pProgressMgr.iProgDebug > 0 Then
            pRasterAnalysisEnv.GetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, extentEnvelope)
            pProgressMgr.pUtils.DrawExtent(extentEnvelope, map, True, "ExtentRect", True)
         End If
         pProgressMgr.pUtils.Zoom2Geometry(inputPoly, map, 0.1, 0, True, 0)
         ' The extraction operator takes a multipoint, so the single snapped point is wrapped into
         ' one.
         snappedRiverPointM = New ESRI.ArcGIS.Geometry.MultipointClass
         snappedRiverPointM.AddPoint(snappedRiverPoint)
         extractOp = New ESRI.ArcGIS.SpatialAnalyst.RasterExtractionOpClass

         'generate new flow dir grid by clipping with the watershed geom first
         outputRaster = ExtractByPolygonConOp(rasterSource, inputPoly, strFlowDirPath, strExtractError)
         ' A non-empty error string from the clip aborts the run. Jumping to CleanUp leaves the
         ' Try, so the Finally block still runs and writes the extended message back into
         ' htParams.
         If strExtractError <> "" Then
            strMsgTmp = strMsgTmp & " " & strExtractError
            bSuccess = False
            GoTo CleanUp
         End If

         ' Points builds a raster that holds values only at the point's cell, and this raster is
         ' the pour point for Watershed. If it fails at the snapped location, the raw clicked
         ' point is tried once; a second failure falls to the outer Catch.
         Try
            newRiverPonitRaster = extractOp.Points(rasterSource, snappedRiverPointM, True)
         Catch ex As Exception
            snappedRiverPoint = clickPoint
            snappedRiverPointM = New ESRI.ArcGIS.Geometry.MultipointClass
            snappedRiverPointM.AddPoint(snappedRiverPoint)
            newRiverPonitRaster = extractOp.Points(rasterSource, snappedRiverPointM, True)
         End Try

         If outputRaster Is Nothing Or newRiverPonitRaster Is Nothing Then
            MsgBox("Failed to extract FlowDirection/SourcePoint Grid.")
         End If

         ' The point is moved to the centre of its grid cell, so the marker graphic, the river
         ' split and the new project point all sit on the cell that Watershed uses.
         snappedRiverPoint = pProgressMgr.pUtils.SnapToCellCenter(snappedRiverPoint, rasterSource)
         If pProgressMgr.iProgDebug > 0 Then
            pUtilsGen.AddRasterLayer(pProgressMgr.pApp, outputRaster, "FDIRCUT", True, True)
            pUtilsGen.AddRasterLayer(pProgressMgr.pApp, newRiverPonitRaster, "SRC", True, True)
         End If
         ' The blue marker is named "CPnt" so that the Finally block can find and remove it by
         ' name.
         pColor = pUtilsGen.GetRGBColor(0, 0, 255)
         pUtilsGen.AddGraphicPoint(snappedRiverPoint, map, 6, pColor, 0, "CPnt", True, 0, False)

         'do not move this code
         pRasterAnalysisEnv = pProgressMgr.pUtils.SetAnalysisEnvironment(outputRaster, inputPoly.Envelope)


         hydOp = New ESRI.ArcGIS.SpatialAnalyst.RasterHydrologyOpClass

         ' The result grid marks every cell of the clipped flow-direction grid that drains to the
         ' pour-point cell, i.e. the area upstream of the split point.
         outPutGrid = hydOp.Watershed(outputRaster, newRiverPonitRaster)

         If pProgressMgr.iProgDebug Then
            pUtilsGen.AddRasterLayer(pApplication, outPutGrid, Nothing, True, True)
         End If
         ' The subbasin feature class is cast to a dataset only to reach its workspace; without a
         ' workspace the split cannot be stored, so the run stops.
         pRiverRasterDS = pSubbasinFClass
         pInFeatWorkspace = pRiverRasterDS.Workspace
         If pInFeatWorkspace Is Nothing Then
            bSuccess = False
            GoTo CleanUp
         End If

         tempstring = System.IO.Path.GetTempPath
         ' Polygon conversion needs a scratch workspace, so a file geodatabase named AHTemp.gdb is
         ' opened or created in the user's temp folder. Its "xxply" feature classes are removed in
         ' Finally.
         pTempWorkspace = pProgressMgr.pUtils.Try2OpenOrCreateFileGDB(tempstring, "AHTemp.gdb", CType(pProgressMgr.pApp, ESRI.ArcGIS.Framework.IApplication).hWnd, bSuccessOpen, Nothing, True)

         ' A Nothing result means the watershed grid produced no polygon, so no split geometry
         ' exists and the run fails with a message.
         graphicPolygon = RasterToPolyShape(outPutGrid, pTempWorkspace, "xxply", False, poly2rasterID)
         If graphicPolygon Is Nothing Then
            strMsgTmp = strMsgTmp & " Error occured while converting the watershed grid into polygon!"
            bSuccess = False
            GoTo CleanUp
         End If


         pColor = pUtilsGen.GetRGBColor(255, 0, 0)
         ' The upstream watershed is shown as a red cross-hatched graphic named "UpWsh" while the
         ' user confirms the point. The refresh below makes it visible before the dialog opens.
         pUtilsGen.AddGraphicPolygon(graphicPolygon, map, esriSimpleLineStyle.esriSLSSolid, 2, pColor, esriSimpleFillStyle.esriSFSDiagonalCross, pColor, "UpWsh", True, 0, False)

         activeView.Refresh()

         '-------------------------------------------
         Dim pOIDSortAscending As Boolean
         Dim maxPointID As Integer
         pOIDSortAscending = False
         ' The project points are sorted by object ID in descending order, and the value returned
         ' here plus one builds the default name; if the value is 41, the form offers
         ' "UserPoint42".
         maxPointID = CInt(SortValue(pProjectPointFClass, pProjectPointFClass.OIDFieldName, pOIDSortAscending, Nothing))
         maxPointID = maxPointID + 1

         '-------------------------------------------

         If Not bIsBatchMode Then
            ' Only one project-point form is kept in the shared HMSProjectPointsForms slot, so a
            ' form left open from an earlier call is closed before a new one takes its place.
            If Not HMSProjectPointsForms.projectPointsForm Is Nothing Then
               HMSProjectPointsForms.projectPointsForm.Close()
            End If
            frmProjPnts = New frmProjectPoints
            HMSProjectPointsForms.projectPointsForm = frmProjPnts
            HMSProjectPointsForms.projectPointsForm.setNameDesc("UserPoint" & maxPointID, "UserPoint" & maxPointID)


            ' ShowDialog is modal, so the edits below wait for the user. A cleared form reference
            ' counts as failure, while Cancel sets bProjPntsCanceled, which keeps the preview
            ' graphics on the map.
            HMSProjectPointsForms.projectPointsForm.ShowDialog()
            If HMSProjectPointsForms.projectPointsForm Is Nothing Then
               bSuccess = False
               GoTo CleanUp
            Else
               If Not HMSProjectPointsForms.projectPointsForm.bOk Then
                  bProjPntsCanceled = True
                  GoTo CleanUp
               Else
                  inputPointName = Trim(HMSProjectPointsForms.projectPointsForm.txtPointName.Text)
                  inputPointDesc = Trim(HMSProjectPointsForms.projectPointsForm.txtDescription.Text)
                  HMSProjectPointsForms.projectPointsForm.Close()
                  ' A blank name after trimming stops the split, because the project point needs a
                  ' name.
                  If inputPointName = "" Then
                     bSuccess = False
                     GoTo CleanUp
                  End If
               End If
            End If
         End If

         '-------------------------------------------

         inputPoly = SimplifyGeometry(inputPoly)
         tmpTopoOp = inputPoly

         inputWatershedGeometry = SimplifyGeometry(graphicPolygon)
         inputWatershedGeometry = tmpTopoOp.Difference(graphicPolygon)
         inputWatershedGeometry = SimplifyGeometry(inputWatershedGeometry)

         '3. update the split subbasin and add the upstream subbasin

         pInFeatWorkspace = CType(CType(pSubbasinFClass, IDataset).Workspace, IFeatureWorkspace)

         '-------------------------------------------

         If Not ApConfig.Editor Is Nothing Then

            listPointFeatures = New List(Of ESRI.ArcGIS.Geodatabase.IFeature)

            'get a new subbasin id from the unique id manager
            pUID = New ESRI.ArcGIS.esriSystem.UIDClass
            pUID.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            pUniqueIDMgr = ApConfig.Editor.FindExtension(pUID)
            If Not pUniqueIDMgr Is Nothing Then
               selSubbasinID = CInt(pUniqueIDMgr.UniqueIDServer.GetUniqueID(pSubbasinFClass.AliasName, pSubbasinFClass, 1, "", ""))
            End If

            'a. the original subbasin keeps the remaining part
            inputWatershedFeature.Shape = inputWatershedGeometry
            pField3 = pSubbasin.Fields.GetApFieldByTagName("DRAINID")
            pField4 = pSubbasin.Fields.GetApFieldByTagName("HYDROID")
            inputWatershedFeature.Value(pField4.index) = selSubbasinID
            originalSubbasinID = selSubbasinID
            inputWatershedFeature.Value(pField3.index) = originalSubbasinID
            inputWatershedFeature.Store()
            listPointFeatures.Add(inputWatershedFeature)

            'b. the upstream watershed becomes a new subbasin
            pNewSubbasinFeature = pSubbasinFClass.CreateFeature()
            graphicPolygon = SimplifyGeometry(graphicPolygon)
            pNewSubbasinFeature.Shape = graphicPolygon
            pNewSubbasinFeature.Store()
            listPointFeatures.Add(pNewSubbasinFeature)
            newSubbasinID = CInt(pNewSubbasinFeature.Value(pField4.index))
            pNewSubbasinFeature.Value(pField3.index) = newSubbasinID
            pNewSubbasinFeature.Store()
            Try
               allSubIDArray.Add(getFieldValueInt(pNewSubbasinFeature, "HYDROID", hydroIDStatus))
               allSubIDArray.Add(selSubbasinID)
            Catch ex As Exception
            End Try

            '4. split the river at the point
            pFeatureEdit = inputRiverFeature
            pSplitSet = pFeatureEdit.Split(snappedRiverPoint)
            pFeature = pSplitSet.Next()
            pField1 = pDrainageline.Fields.GetApFieldByTagName("DRAINID")
            pField2 = pDrainageline.Fields.GetApFieldByTagName("FROM_NODE")
            pField3 = pDrainageline.Fields.GetApFieldByTagName("TO_NODE")
            pField5 = pDrainageline.Fields.GetApFieldByTagName("NEXTDOWNID")
            pField6 = pDrainageline.Fields.GetApFieldByTagName("HYDROID")
            If pField2 Is Nothing Then
               pField2 = pDrainageline.Fields.GetApFieldByName("FROM_NODE")
            End If
            If pField3 Is Nothing Then
               pField3 = pDrainageline.Fields.GetApFieldByName("TO_NODE")
            End If
            ' GetNextNodeID works from the from-node and to-node fields to give the ID of the
            ' junction node created at the split point.
            newNodeID = GetNextNodeID(pDrainageLineFClass, pField2.Name, pField3.Name, -9999)

            tmpTopoOp = snappedRiverPoint
            ' A buffer of the map's search tolerance around the split point decides which half
            ' begins at that point, since the split vertex may not equal the snapped point
            ' exactly.
            pBufferGeometry = tmpTopoOp.Buffer(pcMxDoc.SearchTolerance)
            splitFeaturesHash = New Hashtable
            tmpRelOp = pBufferGeometry

            'the part that starts at the split point is the downstream part (1), the other one is upstream (0)
            Do While Not pFeature Is Nothing
               inputLine = pFeature.Shape
               pFromPoint = New ESRI.ArcGIS.Geometry.PointClass
               inputLine.QueryFromPoint(pFromPoint)
               If tmpRelOp.Contains(pFromPoint) Then
                  Try
                     splitFeaturesHash.Add(1, pFeature)
                     If selRiverID <> -9999 Then
                        pFeature.Value(pField6.index) = selRiverID
                        pFeature.Store()
                     End If
                     nexReachID = CInt(pFeature.Value(pField6.index))
                  Catch ex As Exception
                     If Not splitFeaturesHash.ContainsKey(0) Then
                        splitFeaturesHash.Add(0, pFeature)
                        preReachID = CInt(pFeature.Value(pField6.index))
                     End If
                  End Try
               Else
                  Try
                     splitFeaturesHash.Add(0, pFeature)
                     preReachID = CInt(pFeature.Value(pField6.index))
                  Catch ex As Exception
                     If Not splitFeaturesHash.ContainsKey(1) Then
                        splitFeaturesHash.Add(1, pFeature)
                        If selRiverID <> -9999 Then
                           pFeature.Value(pField6.index) = selRiverID
                           pFeature.Store()
                        End If
                        nexReachID = CInt(pFeature.Value(pField6.index))
                     End If
                  End Try
               End If
               pFeature = pSplitSet.Next()
            Loop

            ' With from node 5, to node 9 and new node 12, the upstream half becomes 5→12 and
            ' drains into the new subbasin, and the downstream half becomes 12→9, keeping the
            ' original subbasin and the old next-down reach. The upstream half's NEXTDOWNID is
            ' -9999 for now.
            pFeature = splitFeaturesHash(0)
            pFeature.Value(pField1.index) = newSubbasinID
            pFeature.Value(pField5.index) = -9999
            pFeature.Value(pField2.index) = fromnode
            pFeature.Value(pField3.index) = newNodeID
            allRiverIDArray.Add(pFeature.Value(pField6.index))
            pFeature.Store()
            pFeature = splitFeaturesHash(1)
            pFeature.Value(pField1.index) = originalSubbasinID
            pFeature.Value(pField3.index) = tonode
            pFeature.Value(pField2.index) = newNodeID
            pFeature.Value(pField5.index) = nextDownIDOfSelectedDrainageline
            allRiverIDArray.Add(pFeature.Value(pField6.index))
            pFeature.Store()
            ' The original river HydroID and the upstream half's HydroID go to updateNextDownID,
            ' and this is skipped when the original HydroID could not be read.
            If firstSubbasinID <> -9999 Then
               updateNextDownID(pDrainageLineFClass, firstSubbasinID, preReachID, "NEXTDOWNID")
            End If
            ' The upstream half is pointed at the downstream half only after updateNextDownID.
            ' Because this is the last Store on that feature, this value is the one left saved.
            pFeature = splitFeaturesHash(0)
            pFeature.Value(pField5.index) = nexReachID
            pFeature.Store()
            ' The split set is a COM object and is released here, not left for garbage collection.
            Marshal.ReleaseComObject(pSplitSet)
            pSplitSet = Nothing

            '5. add the junction project point
            pElemTypeField = pProjectPoint.Fields.GetApFieldByTagName("HYELEMTYPE")
            Try
               ' The junction code is looked up in the element-type field's coded-value domain; an
               ' index of 0 or a missing field or domain leaves pElementType unset, and any error
               ' here is ignored.
               elemTypeFieldIndex = pProjectPointFClass.FindField(pElemTypeField.Name)
               If elemTypeFieldIndex > 0 Then
                  pCodedDomain = pProjectPointFClass.Fields.Field(elemTypeFieldIndex).Domain
                  If Not pCodedDomain Is Nothing Then
                     pElementType = ReturnCodedValueDomainCode2(pCodedDomain, HMSConfig.C_JUNCTION)
                  End If
               End If
            Catch ex As Exception
            End Try
            pFeature = pProjectPointFClass.CreateFeature()
            pField1 = pProjectPoint.Fields.GetApFieldByTagName("TYPE")
            pField3 = pProjectPoint.Fields.GetApFieldByTagName("NAME")
            pField5 = pProjectPoint.Fields.GetApFieldByTagName("ISDONE")
            pField6 = pProjectPoint.Fields.GetApFieldByTagName("ISINTERACTIVE")
            pField7 = pProjectPoint.Fields.GetApFieldByTagName("DESCRIPTION")
            ' The type and the interactive flag record how the point was made: MidPoint and 1 for
            ' an interactive run, BatchPoint and 0 for batch mode. ISDONE is set to 1.
            pFeature.Value(pField1.index) = IIf(Not bIsBatchMode, HMSConfig.HMSPointType.MidPoint, HMSConfig.HMSPointType.BatchPoint)
            pFeature.Value(pField3.index) = inputPointName
            pFeature.Value(pField5.index) = 1
            pFeature.Value(pField6.index) = IIf(bIsBatchMode, 0, 1)
            If Not pField7 Is Nothing AndAlso pField7.index >= 0 Then
               pFeature.Value(pField7.index) = inputPointDesc
            End If
            ' An unset string equals "" in Visual Basic, so the element-type field is written only
            ' when a junction code was found.
            If pElementType <> "" Then
               pFeature.Value(elemTypeFieldIndex) = pElementType
            End If
            pFeature.Shape = snappedRiverPoint
            pFeature.Store()
            ' The two subbasin features collected above are passed with the drainage-line class to
            ' UpdateDrainIDField, the last step before success is reported.
            HMSConfig.UpdateDrainIDField(pDrainageLineFClass, listPointFeatures)
            bSuccess = True
         End If
         hydOp = Nothing
      Catch ex As Exception
         bSuccess = False
         ' Interactive runs replace the message with the exception text, while batch runs add it
         ' to the existing message.
         If Not bIsBatchMode Then
            strMsgTmp = "doRiverSplitPoint, " & ex.ToString
         Else
            strMsgTmp = strMsgTmp & ", doRiverSplitPoint, " & ex.ToString
         End If
      Finally
         ' Resetting the raster analysis environment undoes the extent and cell settings made for
         ' the clip and for Watershed.
         If Not pRasterAnalysisEnv Is Nothing Then
            pRasterAnalysisEnv.Reset()
         End If
         ' Remove and then Add replaces the message entry, because Hashtable.Add throws on a key
         ' that already exists.
         htParams.Remove(HMSConfig.C_MSG)
         htParams.Add(HMSConfig.C_MSG, strMsgTmp)
         ' The layer wrappers, feature classes and features used in the edit are released through
         ' Marshal.ReleaseComObject, and each release is guarded against Nothing.
         If Not pSubbasin Is Nothing Then
            Marshal.ReleaseComObject(pSubbasin)
         End If
         If Not pDrainageline Is Nothing Then
            Marshal.ReleaseComObject(pDrainageline)
         End If
         If Not pFeature Is Nothing Then
            Marshal.ReleaseComObject(pFeature)
         End If
         If Not pDrainageLineFClass Is Nothing Then
            Marshal.ReleaseComObject(pDrainageLineFClass)
         End If
         If Not pSubbasinFClass Is Nothing Then
            Marshal.ReleaseComObject(pSubbasinFClass)
         End If
         If Not inputRiverFeature Is Nothing Then
            Marshal.ReleaseComObject(inputRiverFeature)
         End If
         If Not inputWatershedFeature Is Nothing Then
            Marshal.ReleaseComObject(inputWatershedFeature)
         End If
         If Not pFeatureEdit Is Nothing Then
            Marshal.ReleaseComObject(pFeatureEdit)
         End If
         If Not listPointFeatures Is Nothing Then
            listPointFeatures.Clear()
            listPointFeatures = Nothing
         End If
         pFeatureEdit = Nothing
         pSubbasin = Nothing
         pDrainageline = Nothing
         pProjectPoint = Nothing
         pApLayer = Nothing
         pLayers = Nothing
         pSubbasinFClass = Nothing
         pDrainageLineFClass = Nothing
         pProjectPointFClass = Nothing
         rasterSource = Nothing
         beRaster = Nothing
         clickPoint = Nothing
         inputPoly = Nothing
         inputLine = Nothing
         inputWatershedFeature = Nothing
         inputRiverFeature = Nothing
         graphicPolygon = Nothing
         extractOp = Nothing
         ' Only the temporary "xxply" feature classes made by RasterToPolyShape are deleted; the
         ' AHTemp.gdb workspace itself remains.
         If Not pTempWorkspace Is Nothing Then
            pProgressMgr.pUtils.try2RemoveTempFeatureClasses(CType(pTempWorkspace, ESRI.ArcGIS.Geodatabase.IFeatureWorkspace), "xxply", "")
         End If
         pInFeatWorkspace = Nothing
         ' The shared form is closed and cleared only when the user did not confirm it.
         If Not HMSProjectPointsForms.projectPointsForm Is Nothing AndAlso Not HMSProjectPointsForms.projectPointsForm.bOk Then
            HMSProjectPointsForms.projectPointsForm.Close()
            HMSProjectPointsForms.projectPointsForm = Nothing
         End If
         ' The preview graphics are removed by name, except after Cancel, which leaves them on the
         ' map.
         If Not bProjPntsCanceled Then
            pProgressMgr.pUtils.RemoveElementsByName(map, "UpWsh")
            pProgressMgr.pUtils.RemoveElementsByName(map, "CPnt")
         End If
         activeView.Refresh()
      End Try
CleanUp:
      Return bSuccess
   End Function
#End Region


End Class 'end HMSFunctions
End Namespace 'end namespace
