' Delineates the watershed draining to a point and prepares stream layers for HEC-GeoHMS.
' WshDelineateFromPoint first calls SnapToGrid, which moves the pour point onto the nearest
' stream-grid cell. It then runs the Spatial Analyst Watershed tool on the flow-direction raster
' and returns the watershed polygon and pour point in a dCollection. Any temporary feature classes
' it writes into the given workspace are removed again before it returns. CleanUpStreamFeatures
' keeps only the longest stream line for each grid code. CallPopulateHydroIDGridID gets a block of
' unique IDs and hands them to PopulateHydroIDGridID, which writes them into the HYDROID field
' inside one edit operation.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.system
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.IO
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports Microsoft.VisualBasic
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geoprocessing
Imports ApFramework9
Imports ESRI.PRIREFEN.HECGeoHMS9.GeoHMSCommonFunctions

Namespace HECGeoHMS9
Partial Public Class HMSFunctions
    Inherits ApFunctions
    ''' <summary>
    ''' Returns a dCollection holding the unioned watershed polygon under "PourWsh" and the pour
    ''' point geometry under "PourPnt", or Nothing on error. Because pPoint is ByRef, the caller's
    ''' point is replaced by the snapped point.
    ''' </summary>
    Public Function WshDelineateFromPoint(ByVal pWS As IWorkspace, ByVal pGeoFlowDir As IGeoDataset, ByVal pGeoStreamGrid As IGeoDataset, ByRef pPoint As IPoint, ByVal pApp As IMxApplication, ByVal dSnapDist As Double) As dCollection
        ' WshDelineateFromPoint Function
        ' 
        ' Description: This function takes a point a uses the Watershed function to delineate
        '					the watershed upstream from that point.  Pour point is snapped to grid.
        '					If the point is not within the snap distance of any stream cell,
        '					the input point is used.
        '
        ' Parameters:
        '			pWS			-  Workspace to be used as a temporary workspace
        '						   Need to make sure the workspace is ok
        '			pGeoFlowDir	-  GeoDataset showing the Direction of flow (used to delineate)
        '			pGeoStreamGrid - 	GeoDataset of the stream grid (used to snap
        '									to nearest point on stream)
        '			pPoint		-  Point to snap to grid

        ' Initialize Variables
        Dim pExtractionOp As IExtractionOp = New RasterExtractionOp
        Dim pConversionOp As IConversionOp
        Dim pPourGrid As ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory
        Dim pHydrOp As IHydrologyOp
        Dim pDS As IDataset
        Dim pRefEnv As IEnvelope
        Dim pSnapPoint As IPoint
        Dim pFC As IFeatureClass
        Dim pRSGC As IGeoDataset
        Dim pPSGC As IGeoDataset
        Dim pFeatCur As IFeatureCursor
        Dim iOnRiver As Integer
        Dim CleanupRivers As Boolean
        Dim pFeat As IFeature
        Dim pUnionPoly As IGeometry
        Dim pGeoFeat As IGeometry
        Dim pNewUnionPolygon As IGeometry
        Dim pWshPoly As IGeoDataset
        Dim pPourPntGeo As IGeometry
        Dim pGeoDS As IGeoDataset
        Dim pPntPtr As IGeometry
        Dim pPolyPtr As IGeometry
        Dim lCount As Long
        Dim pTemp As IDataset
        Dim pTempPnt As IDataset
        Dim pCollec As dCollection
        Dim pPointCollec As dCollection
        Dim pTopo As ITopologicalOperator
        Dim pQueryFeatureCursor As IFeatureCursor
        Dim pQueryFCls As IFeatureClass
        Dim pQueryfeat As IFeature
        Dim pApUtils As New ApUtilsGen

        Const c_sMODULE As String = "WshDelineateFromPoint"

        'Initialize variables
        Dim i As Long
        Dim dPreviousDistance As Double
        Dim dRefDistance As Double
        Dim pCurrentPoint As IPoint

        On Error GoTo line_error

        ' The literal 0 is passed for SnapToGrid's ByRef on-river flag, so that flag is discarded
        ' here. When no stream cell lies within dSnapDist, SnapToGrid returns the input point
        ' unchanged.
        pSnapPoint = SnapToGrid(pPoint, pGeoStreamGrid, dSnapDist, pWS, pApp, 0)
        pPoint = pSnapPoint


        ' The extraction operator takes a geometry, so the single snapped point is wrapped in a
        ' multipoint.
        Dim pMultiPoint As IMultipoint
        pMultiPoint = New Multipoint

        Dim pPointColl As IPointCollection
        pPointColl = pMultiPoint
        Dim origin As IPoint
        origin = pSnapPoint
        pPointColl.AddPoint(origin)

        ' Builds a raster that keeps flow-direction values only at the snapped cell; Watershed
        ' then uses it as the pour-point raster.
        pPSGC = pExtractionOp.Points(pGeoFlowDir, pMultiPoint, True)

        pHydrOp = New RasterHydrologyOp
        ' Every cell whose flow path reaches the pour cell is assigned to the watershed in the
        ' output raster.
        pWshPoly = pHydrOp.Watershed(pGeoFlowDir, pPSGC)
        pConversionOp = New RasterConversionOp
        ' RasterDataToPolygonFeatureData writes to the fixed name PourWshTemp, so an existing
        ' class of that name is removed first. If it cannot be deleted, the function exits at
        ' once, returns Nothing and skips the cleanup block.
        pTemp = pApUtils.GetDatasetByName(0, "", "", "PourWshTemp", esriDatasetType.esriDTFeatureClass, pWS)
        If Not pTemp Is Nothing Then
            If pTemp.CanDelete Then
                pTemp.Delete()
            Else
                Exit Function
            End If
        End If

        ' The watershed raster can come back as several polygons, so the loop below merges them
        ' into one.
        pTemp = pConversionOp.RasterDataToPolygonFeatureData(pWshPoly, pWS, "PourWshTemp", False)

        ' Get the feature class of the watershed polygons
        pQueryFCls = pTemp

        ' Initialize the Feature Cursor
        pQueryFeatureCursor = pQueryFCls.Search(Nothing, False)

        ' i marks the first feature, which seeds the union. For polygons A, B, C the running union
        ' is A, then A∪B, then (A∪B)∪C.
        i = 1
        pFeat = pQueryFeatureCursor.NextFeature
        While Not pFeat Is Nothing
            If Not pFeat Is Nothing Then
                ' Get next feature
                pGeoFeat = pFeat.ShapeCopy
                If i = 1 Then
                    pNewUnionPolygon = pGeoFeat
                    pUnionPoly = pNewUnionPolygon
                Else
                    pTopo = pNewUnionPolygon
                    pUnionPoly = pTopo.Union(pGeoFeat)
                    pNewUnionPolygon = pUnionPoly
                End If
            End If
            i = i + 1
            ' The running union is kept on the feature last read, so after the loop pQueryfeat
            ' carries the whole watershed. Store is never called, so the row in PourWshTemp is not
            ' rewritten.
            pFeat.Shape = pUnionPoly
            pQueryfeat = pFeat
            pFeat = pQueryFeatureCursor.NextFeature
        End While
        pCollec = New dCollection
        ' ShapeCopy gives the collection its own geometry, which stays usable after PourWshTemp is
        ' deleted at exit.
        pPolyPtr = pQueryfeat.ShapeCopy
        pCollec.SetValue(pPolyPtr, "PourWsh")

        'Create the Pour Point
        pTempPnt = pApUtils.GetDatasetByName(0, "", "", "PourPntTemp", esriDatasetType.esriDTFeatureClass, pWS)
        If Not pTempPnt Is Nothing Then
            If pTempPnt.CanDelete Then
                pTempPnt.Delete()
            Else
                Exit Function
            End If
        End If

        ' Converts the one-cell pour raster into point features so its location can be returned as
        ' a geometry.
        pTempPnt = pConversionOp.RasterDataToPointFeatureData(pPSGC, pWS, "PourPntTemp")
        ' Get the feature class of the pour points
        pQueryFCls = pTempPnt

        ' Initialize the Feature Cursor
        pFeatCur = pQueryFCls.Search(Nothing, False)

        pPointCollec = New dCollection

        pFeat = pFeatCur.NextFeature
        ' Every point read is passed to SetValue under the same "PourPnt" key.
        While Not pFeat Is Nothing
            pPntPtr = pFeat.ShapeCopy
            pCollec.SetValue(pPntPtr, "PourPnt")
            pFeat = pFeatCur.NextFeature
        End While

        WshDelineateFromPoint = pCollec
        GoTo line_exit

line_error:
        ' The error path shows the error number and text, then falls through into line_exit, so
        ' cursors are released and temp classes deleted on failure as well.
        WshDelineateFromPoint = Nothing
        MsgBox(Err.Number & " " & Err.Description, , "WshDelineateFromPoint")

line_exit:
        If Not pFeatCur Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
        End If
        pFeatCur = Nothing
        If Not pQueryFeatureCursor Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFeatureCursor)
        End If
        pQueryFeatureCursor = Nothing

        ' Clearing the local reference leaves the returned collection intact, because the function
        ' result already holds it.
        pCollec = Nothing
        pFeat = Nothing
        pPntPtr = Nothing
        pPolyPtr = Nothing

        ' Both temporary feature classes are deleted here, so only the in-memory geometries
        ' outlive the call.
        If Not pTemp Is Nothing Then
            If pTemp.CanDelete Then pTemp.Delete()
        End If
        If Not pTempPnt Is Nothing Then
            If pTempPnt.CanDelete Then pTempPnt.Delete()
        End If

    End Function


    ''' <summary>
    ''' Turns every cell of the grid into a point feature, scans them all, and keeps the one closest
    ''' to the input point. iOnRiver becomes 1 when a cell is used and 0 when the input point is
    ''' returned.
    ''' </summary>
    Public Function SnapToGrid(ByVal pInputPoint As IPoint, ByVal pGridGeo As IGeoDataset, ByVal dSnapDistance As Double, ByVal pWS As IWorkspace, ByVal pApp As IApplication, ByRef iOnRiver As Integer) As IPoint
        ' SnapToGrid Function
        '
        ' Description:  Snap to grid snaps a point to the closest point of grid.  If there is
        '				no record in the grid within the specified search radius of the input
        '				point, the input point is returned.
        '
        ' Parameters:
        '			pInputPoint 	- input point
        '			pGridGeo    	- grid dataset
        '			dSnapDistance	- distance, in map units, that the grid is searched for a record
        '			pWS 			- workspace for the temporary point feature class
        '			pApp 			- application
        '			iOnRiver		- 1 or 0 based on whether the point is found on the
        '							river or not

        '	Initialize variables


        Dim pConversionOp As IConversionOp
        Dim pRasterAnalysisEnv As IRasterAnalysisEnvironment
        Dim dDistance As Double
        Dim dMinDistance As Double
        Dim pFeat As IFeature
        Dim pFeatCur As IFeatureCursor
        Dim pSnapPoint As IPoint
        Dim pPointGeo As IPoint
        Dim pPoint As IPoint
        Dim pFeatPoint As IPoint
        Dim pFeatCls As IFeatureClass
        Dim pGeoDS As IGeoDataset
        Dim pProvGeom As IGeometry
        Dim pProxOp As IProximityOperator

        Dim pTemp As IDataset
        Dim pApUtils As New ApUtilsGen
        Const c_sMODULE As String = "SnapToGrid"

        ' Set error conditions
        On Error GoTo line_error

        ' Convert Grid To point
        pConversionOp = New RasterConversionOp
        pRasterAnalysisEnv = pConversionOp
        ' StrPt is a fixed scratch name. If an old copy cannot be deleted, the input point is
        ' returned and iOnRiver is left unchanged.
        pTemp = pApUtils.GetDatasetByName(0, "", "", "StrPt", esriDatasetType.esriDTFeatureClass, pWS)
        If Not pTemp Is Nothing Then
            If pTemp.CanDelete Then
                pTemp.Delete()
            Else
                SnapToGrid = pInputPoint
                Exit Function
            End If
        End If
        ' Produces one point feature for each converted grid cell. The nearest-cell search below
        ' is therefore linear in the number of stream cells.
        pGeoDS = pConversionOp.RasterDataToPointFeatureData(pGridGeo, pWS, "StrPt")

        pSnapPoint = New Point
        ' Starting the minimum at the snap distance means a cell qualifies only when it is
        ' strictly closer. With dSnapDistance 100 and cells at 100, 80 and 60, the cell at 100 is
        ' rejected and the cell at 60 wins.
        dMinDistance = dSnapDistance
        ' Distances are measured from the input point through its IProximityOperator interface.
        pProxOp = pInputPoint

        ' Process each point and find minimum distance
        pFeatCls = pGeoDS
        Dim pQFilter As IQueryFilter
        pFeatCur = pFeatCls.Search(Nothing, False)
        pGeoDS = Nothing

        pFeat = pFeatCur.NextFeature
        ' pPoint is one scratch point reused for every candidate. Only the winner's ShapeCopy is
        ' kept.
        pPoint = New Point
        While Not (pFeat Is Nothing)

            ' Get next feature
            If Not pFeat.Shape.IsEmpty Then
                pFeatPoint = pFeat.ShapeCopy
                pPoint.X = pFeatPoint.X
                pPoint.Y = pFeatPoint.Y
                dDistance = pProxOp.ReturnDistance(pPoint)
                If dDistance < dSnapDistance Then
                    If dDistance < dMinDistance Then
                        dMinDistance = dDistance
                        pPointGeo = pFeat.ShapeCopy
                    End If
                End If
            End If

            ' Get next feature
            pFeat = pFeatCur.NextFeature
        End While

        ' No cell was strictly within the snap distance, so the original point is returned.
        If pPointGeo Is Nothing Then
            pPointGeo = pInputPoint
            iOnRiver = 0
        Else
            iOnRiver = 1
        End If

        ' Return point and cleanup
        SnapToGrid = pPointGeo
        pFeat = Nothing
        pPointGeo = Nothing
        If Not pFeatCur Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
        End If
        pFeatCur = Nothing
        pGeoDS = Nothing
        ' The StrPt class is deleted once the scan is done, so repeated calls do not accumulate
        ' data in pWS.
        pTemp = pFeatCls
        If pTemp.CanDelete() Then pTemp.Delete()
        pFeatCls = Nothing
        Exit Function

line_error:
        ' On error the scratch class is removed if it was already created, and the input point is
        ' returned unchanged.
        If Not (pFeatCls Is Nothing) Then
            pTemp = pFeatCls
            If pTemp.CanDelete Then pTemp.Delete()
        End If
        SnapToGrid = pInputPoint
    End Function

    ''' <summary>
    ''' Builds a polygon graphic element whose fill symbol carries the given line symbol as its
    ''' outline. After an error it shows a message and returns Nothing.
    ''' </summary>
    Public Function CreatePolygonElement(ByVal ppolygon As IGeometry, ByVal lOutLineStyle As esriSimpleLineStyle, ByVal lOutLineWidth As Double, ByVal pColorOutLine As IRgbColor, ByVal lFillStyle As esriSimpleFillStyle, ByVal pColorFill As IRgbColor) As IPolygonElement
        ' CreatePolygonElement Function
        '
        ' Description:  Provides a standard procedure to build an Polygon Element object with the
        '				correct symbology
        '
        ' Parameters:
        '			ppolygon: The shape of the element
        '			lOutLineStyle: Line style (e.g., esriSLSNull)
        '			lOutLineWidth: Line width (e.g., 6)
        '			pColorOutLine: Line Color
        '			lFillStyle: Fill style (e.g., esriSFSNull)
        '			pColorFill: Fill Color
        '
        'Initialize variables
        Dim pPolygonElement As IPolygonElement
        Dim pElement As IElement
        Dim pFillShapeElement As IFillShapeElement
        Dim pFillsymbol As ISimpleFillSymbol
        Dim pOutLineSymbol As ISimpleLineSymbol


        'Set error conditions
        On Error GoTo line_error

        pOutLineSymbol = New SimpleLineSymbol
        With pOutLineSymbol
            .Width = lOutLineWidth
            .Style = lOutLineStyle
            .Color = pColorOutLine
        End With

        pFillsymbol = New SimpleFillSymbol
        With pFillsymbol
            .Style = lFillStyle
            .Color = pColorFill
            ' The outline is part of the fill symbol, so the element needs only one symbol.
            .Outline = pOutLineSymbol
        End With

        pPolygonElement = New PolygonElement
        pFillShapeElement = pPolygonElement
        ' PolygonElement exposes its symbol through IFillShapeElement and its shape through
        ' IElement. Both casts refer to the same object.
        pFillShapeElement.Symbol = pFillsymbol

        pElement = pPolygonElement
        pElement.Geometry = ppolygon

        CreatePolygonElement = pPolygonElement

        pPolygonElement = Nothing
        pElement = Nothing
        pOutLineSymbol = Nothing
        pFillsymbol = Nothing
        Exit Function

line_error:
        MsgBox("Failed in calling CreatePolygonElement:" & Err.Description)

    End Function

    ''' <summary>
    ''' For each grid code, keeps the longest line and deletes the others. Returns 20003 when the
    ''' field is missing. After a cancel it returns the number from the ApErrorHandler result when
    ''' there is one, and Err.Number otherwise. A normal pass returns Err.Number, which is 0 when no
    ''' error was raised.
    ''' </summary>
    Public Function CleanUpStreamFeatures(ByVal pApp As IApplication, ByVal pEditor As IEditor, ByVal oLayer As ApLayer, ByVal pFeatureClass As IFeatureClass, ByVal sGridCode As String) As Long
        ' CleanUpStreamFeatures
        '
        ' Description:  This function removes duplicate lines with the same grid code value
        ' from the stream feature layer
        '
        ' Parameters:
        '   pFeatureClass   -   Stream feature class
        '   sGridCode       -   Name of the grid code field
        ' Initialize Variables
        Dim pFeatLayerDS As IDataset
        Dim pFeat As IFeature
        Dim pFeatCur As IFeatureCursor
        Dim pFeatCur2 As IFeatureCursor
        Dim pFeat2 As IFeature
        Dim pFeat3 As IFeature
        Dim pTestFeature As IFeature
        Dim pCurve As ICurve
        Dim dLength As Double
        Dim lCount As Long
        Dim lReturn As Long
        Dim lLastSnapObjects As Long
        Dim lNewSnapObjects As Long
        Dim lOrigPt As Long
        Dim lPtr As Long
        Dim pMultiPoint As IMultipoint
        Dim pPointColl As IPointCollection
        Dim pNewPoint As IPoint
        Dim pNewPointArray As IArray
        Dim origin As IPoint
        Dim sRowPkPoints As String
        Dim pPoints As IFeatureClass
        Dim pFeatLay2 As IFeatureLayer
        Dim lLongestLine As Long
        Dim pMouseCursor As IMouseCursor
        Dim pTable As ITable
        Dim lHydroID As Long
        Dim pQFilter As IQueryFilter
        Dim pWS As IWorkspace
        Dim pStepProg As IStepProgressor
        Dim lProgCnt As Long
        Dim pStatBar As IStatusBar
        Dim pApUtils As ApUtilsGen
        Dim eFeat As IFeature
        Dim pLineFeatCls As IFeatureClass
        Dim lRowCount As Long
        Dim sError As String
        Dim lOldID As Long
        Dim pCTrack As ITrackCancel
        Const c_sMODULE As String = "CleanUpStreamFeatures"
        Dim lRetVal As Long

        On Error GoTo line_error
        pFeatLayerDS = pFeatureClass
        pWS = pFeatLayerDS.Workspace

        pStatBar = pApp.StatusBar
        pStepProg = pStatBar.ProgressBar
        pStepProg.Show()

        pTable = pFeatureClass
        lRowCount = pTable.RowCount(Nothing)
        ' The progress range is set only when there are rows; an empty class leaves the bar at its
        ' defaults.
        If lRowCount > 0 Then
            pStepProg.MaxRange = lRowCount
            pStepProg.MinRange = 0
            pStepProg.StepValue = 1
            pStepProg.Position = 0
        End If
        pStepProg.Message = "Cleaning stream features"

        pMouseCursor = New MouseCursor
        pMouseCursor.SetCursor(2)

        pApp.StatusBar.Message(0) = "Cleaning stream features .."

        ' Find the grid code field
        lPtr = pFeatureClass.FindField(sGridCode)
        ' Leaves before any feature is touched, so no edit state needs undoing.
        If lPtr < 0 Then
            MsgBox(sGridCode & " could not be found", , "Cleaning stream features")
            pStepProg.Hide()
            Return 20003
        End If

        ' search for duplicate lines and delete them
        pFeatCur = pFeatureClass.Search(Nothing, False)
        pFeat = pFeatCur.NextFeature
        lCount = 0
        pCTrack = New CancelTracker

        Do Until pFeat Is Nothing
            If Not pCTrack.Continue Then
                lRetVal = 20000
                sError = "Operation cancelled by the user!"
                GoTo line_Log
            End If
            ' The grid code is read into a Long, so the field must be numeric. The where clause
            ' compares it without quotes.
            lOrigPt = pFeat.Value(lPtr)


            pQFilter = New QueryFilter

            ' For grid code 5 the clause reads "<field> = 5" and selects every line sharing that
            ' code, including the current one.
            pQFilter.WhereClause = sGridCode & " = " & CStr(lOrigPt)
            pFeatCur2 = pFeatureClass.Search(pQFilter, False)
            pFeat2 = pFeatCur2.NextFeature
            ' pFeat3 holds the longest line found so far. The first match is the starting
            ' candidate.
            pFeat3 = pFeat2
            pCurve = pFeat2.ShapeCopy
            dLength = pCurve.Length

            lCount = 0
            Do While Not pFeat2 Is Nothing
                ' For matches of length 10, 30 and 20: the 10 is the first candidate, the 30 is
                ' longer so the 10 is deleted, and the 20 is shorter so it is deleted. Only the 30
                ' remains.
                If Not lCount = 0 Then
                    pCurve = pFeat2.ShapeCopy
                    ' With equal lengths the test fails, so the earlier line is kept and the later
                    ' one deleted.
                    If pCurve.Length > dLength Then
                        dLength = pCurve.Length
                        pFeat3.Delete()
                        pFeat3 = pFeat2
                    Else
                        pFeat2.Delete()
                    End If
                End If
                lCount = lCount + 1
                pFeat2 = pFeatCur2.NextFeature
            Loop
            pFeat = pFeatCur.NextFeature
            pStepProg.Step()
            lProgCnt = lProgCnt + 1
            pStepProg.Message = "Cleaning stream features " & CStr(lProgCnt) & ".. Hit Esc to Cancel"
        Loop

        lReturn = Err.Number

        pStepProg.Hide()
        Return lReturn

' A cancel logs code 20000 through ApErrorHandler, then continues into the shared error block.
line_Log:
        Dim pError As ApError
        pError = ApErrorHandler(lRetVal, c_sMODULE, sError, True)
        GoTo line_error

line_error:
        ' The logged error number takes priority over Err.Number, so a cancel reports 20000.
        If Not pError Is Nothing Then
            lReturn = pError.Number
        Else
            lReturn = Err.Number
        End If


        If Not pStepProg Is Nothing Then pStepProg.Hide()
        ' Edits are stopped without saving, but only when the editor is actually in an editing
        ' session.
        If pEditor.EditState = esriEditState.esriStateEditing Then
            pEditor.StopOperation("CleanUpStream")
            pEditor.StopEditing(False)
        End If
        Return lReturn
    End Function

    ''' <summary>
    ''' Reserves one unique ID per feature of the layer and passes them to PopulateHydroIDGridID.
    ''' Returns that call's result, or Err.Number if an error is raised here.
    ''' </summary>
    Public Function CallPopulateHydroIDGridID(ByRef pApp As IApplication, ByRef oApLayer As ApLayer, ByVal sGridCode As String) As Long
        Dim lReturn As Long
        Dim pConfig As HMSConfig
        Dim pEditor As IEditor
        Dim pID As ESRI.ArcGIS.esriSystem.UID
        Dim pUIDMgr As ApUniqueIDMgrExt.UniqueIDMgr
        Dim lCount As Long
        Dim pFeatureClass As IFeatureClass
        Dim pFeatLayer As IFeatureLayer
        Dim pTable As ITable
        Dim pIDServer As ApUniqueIDMgr.IApUIDGen
        Dim pHydroID() As Double
        Dim lEditCount As Long

        On Error GoTo line_error

        pConfig = New HMSConfig(pApp, True, "hms")
        pEditor = ApConfig.Editor

        pID = New ESRI.ArcGIS.esriSystem.UID
        pID.Value = "ApUniqueIDMgrExt.UniqueIDMgr"

        ' When the ID manager is loaded as an editor extension, its events are disabled for the
        ' run and re-enabled on both the success and the error paths.
        pUIDMgr = pEditor.FindExtension(pID)
        If Not pUIDMgr Is Nothing Then
            pUIDMgr.DisableEvent(True)
        Else
            ' Falls back to a COM instance created from its ProgID. DisableEvent is not called on
            ' that instance.
            pUIDMgr = CreateObject("ApUniqueIDMgrExt.UniqueIDMgr")
        End If
        pEditor = Nothing

        ' Get feature count for geodataset
        pFeatLayer = oApLayer.pLayer
        pFeatureClass = pFeatLayer.FeatureClass

        pTable = pFeatureClass
        ' RowCount(Nothing) counts every row, so one ID is requested per feature in the class.
        lCount = pTable.RowCount(Nothing)

        If Not pUIDMgr Is Nothing Then
            ReDim pHydroID(1)
            ' Uses the manager's own ID server, and creates a standalone generator if it has none.
            pIDServer = pUIDMgr.UniqueIDServer
            If pIDServer Is Nothing Then
                pIDServer = CreateObject("ApUniqueIDMgr.ApUIDGen")
            End If
            ' Requests lCount IDs for the layer name and the HYDROID field into pHydroID.
            ' PopulateHydroIDGridID then reads that array from index 0 up to lCount minus 1.
            pIDServer.GetUniqueIDs(oApLayer.Name, pFeatureClass, CInt(lCount), pHydroID, "HYDROID", "", "")
        End If

        ' Whatever PopulateHydroIDGridID returns is passed straight back: 0 on success, or an
        ' error code.
        lEditCount = PopulateHydroIDGridID(pApp, oApLayer, sGridCode, pHydroID, lCount)

        lReturn = lEditCount

        If Not pUIDMgr Is Nothing Then
            pUIDMgr.DisableEvent(False)
        End If
        Erase pHydroID
        pUIDMgr = Nothing
        pFeatureClass = Nothing
        pTable = Nothing
        pFeatLayer = Nothing

        CallPopulateHydroIDGridID = lReturn
        Exit Function

line_error:
        lReturn = Err.Number

        If Not pUIDMgr Is Nothing Then
            pUIDMgr.DisableEvent(False)
        End If

        CallPopulateHydroIDGridID = lReturn

    End Function

    ''' <summary>
    ''' Writes dArray(i) into HYDROID of the i-th feature in search-cursor order, inside one edit
    ''' session and operation. Edits are saved only when the whole pass finishes. A cancel or an
    ''' exception stops editing without saving.
    ''' </summary>
    Public Function PopulateHydroIDGridID(ByRef pApp As IApplication, ByRef oLayer As ApLayer, ByVal sGridCode As String, ByRef dArray() As Double, ByVal lCount As Long) As Long

        Dim pEditor As IEditor
        Dim lReturn As Long
        Dim lErrCode As Long
        Dim pFeatureLayer As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim pFeature As IFeature
        Dim pFeatureCursor As IFeatureCursor
        Dim lHydroID As Integer
        Dim lGridID As Integer
        Dim pConfigure As HMSConfig
        Dim lEditCount As Long
        Dim pApUtils As New ApUtilsGen
        Dim pFeatureDS As IDataset
        Dim pMouseCursor As IMouseCursor
        Dim pWs As IWorkspace
        Dim pApError As ApError
        Dim sError As String
        Dim pStepProg As IStepProgressor
        Dim pStatBar As IStatusBar
        Dim bContinue As Boolean
        Dim pCTrack As ITrackCancel
        Dim lType As Integer
        Dim bEditStarted As Boolean = False
        Const c_sMODULE As String = "PopulateHydroIDGridID"


        pConfigure = New HMSConfig(pApp, True, "hms")

        Try
            pEditor = ApConfig.Editor
            pFeatureLayer = oLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            pFeatureDS = pFeatureClass
            pWs = pFeatureDS.Workspace
            pStatBar = pApp.StatusBar
            pStepProg = pStatBar.ProgressBar
            pStepProg.Show()

            ' Get feature count for geodataset
            If lCount > 0 Then
                pStepProg.MaxRange = lCount
                pStepProg.MinRange = 0
                pStepProg.StepValue = 1
                pStepProg.Position = 0
            End If
            pStepProg.Message = "Assigning HydroID for  " & pFeatureClass.AliasName

            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)

            pApp.StatusBar.Message(0) = "Assigning HydroID .."

            '      Find the field of HYDROID
            lHydroID = pFeatureClass.FindField("HYDROID")
            ' Jumping out of the Try block runs Finally first. No edit session has been started
            ' here yet, so none is stopped.
            If lHydroID < 0 Then
                lErrCode = 20002
                sError = "HYDROID could not be found"
                lType = 2
                GoTo LogError
            End If

            pApUtils.Try2RegisterAsVersioned(pFeatureDS, True)
            pEditor.StartEditing(pWs)
            bEditStarted = True
            pEditor.StartOperation()
            pFeatureCursor = pFeatureClass.Search(Nothing, False)
            pFeature = pFeatureCursor.NextFeature
            ' From here lCount indexes dArray: the first feature gets dArray(0), the second
            ' dArray(1), and so on.
            lCount = 0
            pCTrack = New CancelTracker
            Do While Not pFeature Is Nothing
                ' Jumping to LogError leaves the Try, so Finally runs first. bContinue is still
                ' False there, so StopEditing(False) discards every HYDROID already written.
                If Not pCTrack.Continue Then
                    lErrCode = 20000
                    sError = "Operation cancelled by the user!"
                    GoTo LogError
                End If
                ' dArray must hold at least as many entries as the cursor returns features. An
                ' index past its end throws, and the Catch block then ensures no edits are saved.
                pFeature.Value(lHydroID) = dArray(lCount)
                pFeature.Store()
                pFeature = pFeatureCursor.NextFeature

                pStepProg.Step()
                lCount = lCount + 1
                pStepProg.Message = "Assigning HydroID " & lCount & ".. Hit Esc to Cancel"
            Loop

            ' bContinue becomes True only after every feature is written, so Finally saves the
            ' edits.
            lType = 0
            bContinue = True
            pStepProg.Hide()

        Catch ex As Exception
            ' Marks the run as failed, so Finally discards the edits. The error code comes from
            ' Err.Number.
            bContinue = False
            lReturn = Err.Number
        Finally
            ' dArray is ByRef, so Erase also clears the caller's array.
            Erase dArray
            pFeatureLayer = Nothing
            pFeatureClass = Nothing
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
            End If
            pFeatureCursor = Nothing
            ' bEditStarted keeps Finally from stopping an edit session this method did not start,
            ' such as when the HYDROID field is missing.
            If bEditStarted AndAlso pEditor.EditState = esriEditState.esriStateEditing Then
                pEditor.StopOperation("HydroIDGridID")
                pEditor.StopEditing(bContinue)
            End If
        End Try
        ' The success path and the caught-exception path both skip the logging block.
        GoTo line_exit

LogError:
        pApError = ApErrorHandler(lErrCode, c_sMODULE, sError, True)
        GoTo line_error

' Reached only through LogError, after Finally has run. The edit-state check below therefore finds
' editing already stopped whenever this method had started it.
line_error:
        If Not pApError Is Nothing Then
            lReturn = pApError.Number
        Else
            lReturn = Err.Number
        End If
        If Not pStepProg Is Nothing Then
            pStepProg.Hide()
        End If
        If Not pEditor Is Nothing Then
            If bEditStarted AndAlso pEditor.EditState = esriEditState.esriStateEditing Then
                pEditor.StopOperation("HydroIDGridID")
                pEditor.StopEditing(False)
            End If
        End If

        pFeatureLayer = Nothing
        pFeatureClass = Nothing
        If Not pFeatureCursor Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
        End If
        pFeatureCursor = Nothing
line_exit:

        ' On success lReturn is never assigned, so 0 is returned.
        PopulateHydroIDGridID = lReturn

    End Function

End Class
End Namespace
