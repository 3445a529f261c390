' Maintains drainage topology attributes for hydrologic feature classes inside ArcMap edit
' sessions, and adds two geometry helpers. PopulateDrainID copies each watershed's HYDROID into
' DRAINID, both on the watershed and on the drainage line that shares its grid code.
' GenerateFNodeTNodeWk numbers line endpoints by snapping them to a growing set of node points.
' FindNextDownstreamIDSameFCWk links each line to the line that starts where it ends, using
' from/to node values. The editing routines share one pattern: validate fields, open an operation
' on the ApConfig editor, loop a cursor with progress, then save; failures jump to FuncExit, which
' reports the error and falls into ErrHnd to clean up and discard edits.
#Region "Imports"

Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.HECGeoHMS9

Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9

Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Soap

#End Region

Namespace HECGeoHMS9
Partial Public Class HMSFunctions
	Inherits ApFunctions

#Region "Public Methods"
	#Region "Sub, Utility"
	''' <summary>
	''' Returns Err.Number when the loop completes. Otherwise it returns the number of the ApError
	''' built at FuncExit, or the trapped runtime error number. Both layers are passed ByRef but are
	''' only read.
	''' </summary>
	Function PopulateDrainID(ByRef pApp As IApplication, ByRef oWshLayer As ApLayer, ByRef oDrainageLineLayer As ApLayer) As Long
		Const sSUBNAME As String = "PopulateDrainID"
		Dim sMsg As String

		On Error GoTo ErrHnd

		Dim oErr As ApError

		Dim nFcGridCodeIndex As Integer
		Dim nFcDrainIDIndex As Integer
		Dim nFcHydroIDIndex As Integer
		Dim nDLDrainIDIndex As Integer
		Dim nDLGridCodeIndex As Integer
        Dim lFeatureCount As Long
        Dim lShpCount As Long

        Dim oCursor As MouseCursor
        Dim pDataSet As IDataset
		Dim pFeatClass As IFeatureClass
		Dim pFeature As IFeature
		Dim pRiverBasinFeatClass As IFeatureClass
        Dim pEdit As IEditor
		Dim pRivFeatureCursor As IFeatureCursor
		Dim pFeatCursor As IFeatureCursor
		Dim pStepProg As IStepProgressor
        Dim pQueryFilter As IQueryFilter
        Dim pStatusBar As IStatusBar
        Dim pRowCount As ITable
        Dim pTrackCancel As ITrackCancel
        Dim pWS As IWorkspace
        Dim bEditStarted As Boolean = False

        Dim pDLayer As IFeatureLayer
        Dim pFLayer As IFeatureLayer
        pFLayer = oWshLayer.pLayer 'The watershed layer
        pFeatClass = pFLayer.FeatureClass
        pDLayer = oDrainageLineLayer.pLayer 'The drainageLine layer
        pRiverBasinFeatClass = pDLayer.FeatureClass

        ' The ITable view of the watershed class gives the unfiltered row count, which sets the
        ' progress range.
        pRowCount = pFeatClass
        lFeatureCount = pRowCount.RowCount(Nothing)

        Dim pUtils As New ApUtilsGen
        Dim pHMSConfig As New HMSConfig(pApp, True, "hms")
        pEdit = ApConfig.Editor

        pDataSet = pRiverBasinFeatClass
        pWS = pDataSet.Workspace

        pStatusBar = pApp.StatusBar
        pStepProg = pStatusBar.ProgressBar
        pStepProg.Show()
        ' An empty class leaves the progressor range unset; the loop then finds no rows and saves
        ' an empty operation.
        If lFeatureCount > 0 Then
            pStepProg.MaxRange = lFeatureCount
            pStepProg.MinRange = 0
            pStepProg.StepValue = 1
            pStepProg.Position = 0
        End If

        pStepProg.Message = "Assigning DrainID for  " & oWshLayer.Name & " and " & oDrainageLineLayer.Name

        oCursor = New MouseCursor
        oCursor.SetCursor(2)
        pApp.StatusBar.Message(0) = "Assigning DrainID for  " & oWshLayer.Name & " and " & oDrainageLineLayer.Name

        ' Every required field is checked before editing starts, so a missing one aborts with
        ' 20002 and no edit session is opened. The watershed class uses GRIDCODE while the
        ' drainage line class uses GRID_CODE.
        nFcDrainIDIndex = pFeatClass.FindField("DRAINID")
        If nFcDrainIDIndex < 0 Then
            lShpCount = 20002
            sMsg = "DrainID could not be found"
            GoTo FuncExit
        End If
        nDLDrainIDIndex = pRiverBasinFeatClass.FindField("DRAINID")
        If nDLDrainIDIndex < 0 Then
            lShpCount = 20002
            sMsg = "DrainID could not be found"
            GoTo FuncExit
        End If
        nFcGridCodeIndex = pFeatClass.FindField("GRIDCODE")
        If nFcGridCodeIndex < 0 Then
            lShpCount = 20002
            sMsg = "GridID could not be found"
            GoTo FuncExit
        End If
        nDLGridCodeIndex = pRiverBasinFeatClass.FindField("GRID_CODE")
        If nDLGridCodeIndex < 0 Then
            lShpCount = 20002
            sMsg = "GridID could not be found"
            GoTo FuncExit
        End If
        nFcHydroIDIndex = pFeatClass.FindField("HYDROID")
        If nFcHydroIDIndex < 0 Then
            lShpCount = 20002
            sMsg = "HYDROID could not be found"
            GoTo FuncExit
		End If
        ' Try2RegisterAsVersioned is called on the drainage line dataset before its workspace is
        ' opened for editing. Watershed changes are stored in the same session, and bEditStarted
        ' tells the error path whether there is anything to roll back.
        pUtils.Try2RegisterAsVersioned(pDataSet, True)
		pEdit.StartEditing(pWS)
		bEditStarted = True
		pEdit.StartOperation()
        'Loop through the watershed features, find the drain_id from the gridcode from the matching grid_code value in the drn_id feature class.
        pRivFeatureCursor = pFeatClass.Search(Nothing, False)
        Dim pDFeature As IFeature
        pFeature = pRivFeatureCursor.NextFeature
        ' The row count variable is reused from here on as the running counter shown in the
        ' progress message.
        lFeatureCount = 0
        pTrackCancel = New CancelTracker
        Do Until pFeature Is Nothing

            ' Cancellation is checked once per feature. A cancel aborts with 20000, and the error
            ' path discards every change so far, since nothing is saved until StopEditing(True).
            If Not pTrackCancel.Continue Then
                lShpCount = 20000
                sMsg = "Operation cancelled by the user!"
                GoTo FuncExit
            End If

            ' Copy the existing hydroid to the drainID
            pFeature.Value(nFcDrainIDIndex) = pFeature.Value(nFcHydroIDIndex)
            pFeature.Store()
            'Find the grid code
            Dim vGridCode As Object
            vGridCode = pFeature.Value(nFcGridCodeIndex)
            ' A null GRIDCODE cannot form the where clause, so the whole run is aborted and rolled
            ' back instead of skipping that watershed.
            If IsDBNull(vGridCode) Then
                lShpCount = 20003
                sMsg = "Null value found for GRIDCODE"
                GoTo FuncExit
            End If

            pQueryFilter = New QueryFilter
            ' The clause is built by concatenation, so a GRIDCODE of 17 gives GRID_CODE = 17. The
            ' value is unquoted, which expects a numeric field.
            pQueryFilter.WhereClause = "GRID_CODE = " & vGridCode

            pFeatCursor = pRiverBasinFeatClass.Search(pQueryFilter, False)
            pDFeature = pFeatCursor.NextFeature

            ' Only the first matching drainage line is updated; other lines with the same grid
            ' code keep their old DRAINID. A watershed with no match still keeps the DRAINID it
            ' was given above.
            If Not pDFeature Is Nothing Then
                pDFeature.Value(nDLDrainIDIndex) = pFeature.Value(nFcHydroIDIndex)
                pDFeature.Store()
            End If

            ' The per-feature search cursor is released on every pass, so one cursor is open per
            ' iteration rather than one per feature.
            If Not pFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            pFeature = pRivFeatureCursor.NextFeature

            pStepProg.Step()

            lFeatureCount = lFeatureCount + 1
            pStepProg.Message = "Assigning DrainID " & CStr(lFeatureCount) & ".. Hit Esc to Cancel"
        Loop
        pFeatClass = Nothing
        pRiverBasinFeatClass = Nothing
        If Not pRivFeatureCursor Is Nothing Then Marshal.ReleaseComObject(pRivFeatureCursor)
        pRivFeatureCursor = Nothing
        If Not pFeatCursor Is Nothing Then Marshal.ReleaseComObject(pFeatCursor)
        pFeatCursor = Nothing
        ' Edits for both classes are committed only here, as one operation named DrainID.
        pEdit.StopOperation("DrainID")
        pEdit.StopEditing(True)
        PopulateDrainID = Err.Number
        pStepProg.Hide()

        Exit Function
' Reached by GoTo for missing fields, null grid codes and cancellation. It reports through
' ApErrorHandler and then falls through into ErrHnd for cleanup.
FuncExit:
        oErr = ApErrorHandler(lShpCount, sSUBNAME, sMsg, True)
' Also the target of On Error. On that path oErr is still Nothing, so the runtime Err.Number is
' returned instead.
ErrHnd:
        If Not oErr Is Nothing Then
            PopulateDrainID = oErr.Number
        Else
            PopulateDrainID = Err.Number
        End If
        If Not pStepProg Is Nothing Then
            pStepProg.Hide()
        End If
        If Not pRivFeatureCursor Is Nothing Then
            Marshal.ReleaseComObject(pRivFeatureCursor)
            pRivFeatureCursor = Nothing
        End If
        ' Edits are rolled back only if this routine started the session and it is still open.
        ' Failures before StartEditing therefore leave the editor untouched.
        If bEditStarted AndAlso pEdit.EditState = esriEditState.esriStateEditing Then
            pEdit.StopOperation("DrainID")
            pEdit.StopEditing(False)
        End If
    End Function

    ''' <summary>
    ''' Returns Err.Number after a full pass, or the error number from ApErrorHandler. sTitle only
    ''' captions the debug listing.
    ''' </summary>
    Function GenerateFNodeTNodeWk(ByVal pApp As IApplication, ByVal cApLayers As ApLayers, ByVal sTitle As String) As Integer
        Dim sSUBNAME As String = "GenerateFNodeTNodeWk"
        On Error GoTo ErrHnd
        Dim oError As ApError
        Dim sMsg As String
        '.....................................................................End
        Dim lError As Long
        Dim i As Integer
        Dim pProgWorkMgr As ApProgWorkMgr

        Dim pHMSConfig As New HMSConfig(pApp, True, "hms")
        Dim pApLayer As ApLayer
        '.....................................UI/UX
        Dim pMouseCursor As IMouseCursor
        Dim pWS As IWorkspace
        Dim pDS As IDataset
        Dim pEdit As IEditor
        '..................................Geometry
        Dim pGeometry As IGeometry
        Dim pPointCollection As IPointCollection
        '....................................Points
        Dim pPoint As IPoint
        Dim pPoint0 As IPoint
        Dim pPoint_1 As IPoint
        '.....................................Layers
        Dim pApLayer_Line As ApLayer
        Dim pFLayer As IFeatureLayer
        '....................................Fields
        Dim pTextField As ApField
        Dim pNumberField As ApField
        '.............................FeatureClasses
        Dim pLineFeatClass As IFeatureClass
        '....................................Tables
        Dim pTable As ITable
        '..................................Features
        Dim pFeature As IFeature
        Dim pCursor As IFeatureCursor
        Dim lFeatureCount As Long
        '...............................StatusBar
        Dim pStepProg As IStepProgressor
        Dim pStatBar As IStatusBar


        'Added for 6.1
        Dim i_fromNodeFldIndx As Integer
        Dim i_toNodeFldIndx As Integer
        Dim lFromNode As Long
        Dim lToNode As Long
        Dim lVertexCount As Long
        Dim lNodeCount As Long
        Dim bEditStarted As Boolean = False
        '...........................................................Code
        '01.First check the framework
        pProgWorkMgr = ApConfig.apProgMgr
        pEdit = ApConfig.Editor
        pMouseCursor = New MouseCursor
        ' pProgWorkMgr is dereferenced below to read the debug flag, so its absence stops the run
        ' with 20003.
        If pProgWorkMgr Is Nothing Then
            sMsg = "Could not find the framework,Operation cancelled!"
            lError = 20003
            GoTo FuncExit
        End If
        '02.Test the Layers Collections
        If cApLayers Is Nothing Then
            lError = 20003
            sMsg = "Problem with the input layers,Operation cancelled!"
            GoTo FuncExit
        ElseIf cApLayers.Count = 0 Then
            lError = 20003
            sMsg = "Problem with input layers,Operation cancelled!"
            GoTo FuncExit
        End If

        ' With debugging on, the tag and description of every input layer are shown in one message
        ' box before any work starts.
        If pProgWorkMgr.iProgDebug > 0 Then
            For Each pApLayer In cApLayers
                i = i + 1
                sMsg = sMsg & "Layer" & i & "=" & pApLayer.TagName & vbCrLf
                sMsg = sMsg & pApLayer.toString("  ") & vbCrLf
            Next
            MsgBox(sMsg, MsgBoxStyle.OkOnly, sTitle)
        End If
        ' Prefers the layer tagged Line, and otherwise falls back to Item(1) of the collection.
        pApLayer_Line = cApLayers.GetApLayerByTagName("Line")
        If pApLayer_Line Is Nothing Then pApLayer_Line = cApLayers.Item(1)
        pFLayer = pApLayer_Line.pLayer
        pLineFeatClass = pFLayer.FeatureClass

        ' pTextField and pNumberField hold the from-node and to-node field definitions. Their Name
        ' values are then looked up in the class, so both the tagged definitions and the physical
        ' fields must exist.
        pTextField = pApLayer_Line.Fields.GetApFieldByTagName("FROMNODE")
        pNumberField = pApLayer_Line.Fields.GetApFieldByTagName("TONODE")
        '..
        If pTextField Is Nothing Or pNumberField Is Nothing Then
            lError = 20002
            sMsg = "Problem with the field definition,Operation cancelled!"
            GoTo FuncExit
        End If

        i_fromNodeFldIndx = pLineFeatClass.FindField(pTextField.Name)
        i_toNodeFldIndx = pLineFeatClass.FindField(pNumberField.Name)
        If i_fromNodeFldIndx < 0 Or i_toNodeFldIndx < 0 Then
            lError = 20002
            sMsg = "Problem with the field definition,Operation cancelled!"
            GoTo FuncExit
        End If

        '08.Start editing
        pDS = pLineFeatClass
        pWS = pDS.Workspace
        pEdit.StartEditing(pWS)
        bEditStarted = True
        pEdit.StartOperation()

        'SIR 10647
        '09.Generate FROMNODE and TONODE values
        pCursor = pLineFeatClass.Search(Nothing, False)
        pFeature = pCursor.NextFeature
        pMouseCursor.SetCursor(2)
        pApp.StatusBar.Message(0) = "Generating fromNode and toNode fields .."
        ' pPtColl is the node table: a multipoint whose point at index i is node i + 1. It grows
        ' as new endpoints are seen, so node ids depend on cursor order.
        Dim pMPt As IMultipoint
        Dim pPtColl As IPointCollection
        pMPt = New Multipoint
        pPtColl = pMPt
        pStatBar = pApp.StatusBar
        pStepProg = pStatBar.ProgressBar
        pStepProg.Show()
        pTable = pLineFeatClass
        lFeatureCount = pTable.RowCount(Nothing)
        If lFeatureCount > 0 Then
            pStepProg.MaxRange = lFeatureCount
            pStepProg.MinRange = 0
            pStepProg.Message = "Generating FromNode and TNode."
            pStepProg.StepValue = 1
            pStepProg.Position = 0
        End If
        pStepProg.Message = "Generating FromNode and TNode for  " & pLineFeatClass.AliasName
        lVertexCount = 1
        Do While Not pFeature Is Nothing
            lVertexCount = lVertexCount + 1
            pGeometry = pFeature.Shape
            pPointCollection = pGeometry
            lNodeCount = pPointCollection.PointCount

            ' Geometries with fewer than two vertices are skipped and keep their existing node
            ' values.
            If lNodeCount >= 2 Then
                pPoint0 = pPointCollection.Point(0)
                pPoint_1 = pPointCollection.Point(lNodeCount - 1)
                lNodeCount = pPtColl.PointCount
                ' The first usable line seeds the table with its two ends as nodes 1 and 2,
                ' without testing whether the ends coincide.
                If lNodeCount = 0 Then
                    pPtColl.AddPoint(pPoint0)
                    lFromNode = 1
                    pPtColl.AddPoint(pPoint_1)
                    lToNode = 2
                Else
                    ' Zero means not yet matched. Stored nodes are tested in index order, so the
                    ' lowest matching node id wins, and the scan stops once both ends are matched.
                    lFromNode = 0
                    lToNode = 0
                    For i = 0 To lNodeCount - 1
                        pPoint = pPtColl.Point(i)

                        Dim pBuffer As IPolygon
                        Dim pTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator
                        Dim pRelOp As IRelationalOperator
                        pTopoOp = pPoint
                        ' The 0.1 map-unit buffer around a stored node is the snap tolerance: an
                        ' endpoint inside it reuses that node's id. Example: with stored nodes A
                        ' and B, a line starting within 0.1 of B gets from node 2.
                        pBuffer = pTopoOp.Buffer(0.1)

                        pRelOp = pBuffer
                        'Check for FromNode
                        If lFromNode = 0 Then
                            If pRelOp.Contains(pPoint0) Then
                                lFromNode = i + 1
                            End If
                        End If

                        If lToNode = 0 Then
                            If pRelOp.Contains(pPoint_1) Then
                                lToNode = i + 1
                            End If
                        End If

                        'Now that we have found both node ids, break the loop
                        If lFromNode <> 0 And lToNode <> 0 Then Exit For

                    Next i
                    ' Unmatched ends are appended and take the new point count as their id. With
                    ' two stored nodes, an unmatched from end becomes 3 and an unmatched to end
                    ' after it becomes 4. The to end was only compared with nodes that existed
                    ' before this pass.
                    If lFromNode = 0 Then
                        pPtColl.AddPoint(pPoint0)
                        lFromNode = pPtColl.PointCount
                    End If
                    If lToNode = 0 Then
                        pPtColl.AddPoint(pPoint_1)
                        lToNode = pPtColl.PointCount
                    End If
                End If

                ' Values are written through the indices resolved from the tagged field names.
                pFeature.Value(i_fromNodeFldIndx) = lFromNode
                pFeature.Value(i_toNodeFldIndx) = lToNode
                pFeature.Store()
            End If
            pFeature = pCursor.NextFeature
            pStepProg.Step()
            pStepProg.Message = "Generating FromNode and ToNode " & CStr(lVertexCount)
        Loop

        '10.Stop editing
        pEdit.StopOperation("FNODE/TNODE")
        pEdit.StopEditing(True)

        GenerateFNodeTNodeWk = Err.Number
        pStepProg.Hide()

        ' The main cursor is released here on success; ErrHnd releases it on the failure paths.
        Marshal.ReleaseComObject(pCursor)
        Exit Function
' Field and framework failures land here, are reported through ApErrorHandler, and then fall
' through to the shared cleanup.
FuncExit:
        oError = ApErrorHandler(lError, sSUBNAME, sMsg, True)
ErrHnd:
        If Not oError Is Nothing Then
            GenerateFNodeTNodeWk = oError.Number
        Else
            GenerateFNodeTNodeWk = Err.Number
        End If
        If Not pStepProg Is Nothing Then
            pStepProg.Hide()
        End If
        If Not pCursor Is Nothing Then
            Marshal.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        If bEditStarted AndAlso pEdit.EditState = esriEditState.esriStateEditing Then
            pEdit.StopOperation("FNODE/TNODE")
            pEdit.StopEditing(False)
        End If
    End Function

    ''' <summary>
    ''' Returns Err.Number on success or the reported error number. It works within one feature
    ''' class and uses that class's own HydroID as the downstream target.
    ''' </summary>
    Function FindNextDownstreamIDSameFCWk(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, _
                                          ByRef oRivlayer As ApLayer, ByVal sTitle As String) As Integer
        Const sSUBNAME As String = "FindNextDownstreamIDSameFCWk"
        Dim sMsg As String

        On Error GoTo ErrHnd

        Dim nFcNextDownIndex As Integer
        Dim nFcHydroIDIndex As Integer
        Dim nFcFromNodeIndex As Integer
        Dim nFcToNodeIndex As Integer
        Dim lTotalRowCount As Long
        Dim lError As Long
        Dim pProgWorkMgr As ApProgWorkMgr

        Dim bIsNull As Boolean, bIsNull1 As Boolean
        Dim oCursor As MouseCursor
        Dim oHcfg As HMSConfig
        Dim pHydroIDField As ApField
        Dim pNextDownHydroIDField As ApField

        oCursor = New MouseCursor
        oHcfg = New HMSConfig(pApp, True, "hms")
        Dim pDataSet As IDataset
        Dim pEdit As IEditor
        Dim pRivFeatureCursor As IFeatureCursor
        Dim pFeatCursor As IFeatureCursor
        Dim pQueryFilter As IQueryFilter
        Dim pRivFeature As IFeature
        Dim pRivFeatureClass As IFeatureClass
        Dim pFLayer As IFeatureLayer
        Dim pDFeature As IFeature
        Dim pStatusBar As IStatusBar
        Dim pStepProg As IStepProgressor
        Dim pRowCount As ITable
        Dim pTrackCancel As ITrackCancel
        Dim bEditStarted As Boolean = False

        Dim pUtils As New ApUtilsGen

        pProgWorkMgr = ApConfig.apProgMgr
        pEdit = ApConfig.Editor

        pFLayer = oRivlayer.pLayer
        pRivFeatureClass = pFLayer.FeatureClass

        ' HydroID and NextDownID are resolved through tagged field definitions, while the node
        ' fields are looked up by the fixed names FROM_NODE and TO_NODE.
        pHydroIDField = oRivlayer.Fields.GetApFieldByTagName("HYDROID")
        pNextDownHydroIDField = oRivlayer.Fields.GetApFieldByTagName("NEXTDOWNID")

        If pHydroIDField Is Nothing Or pNextDownHydroIDField Is Nothing Then
            lError = 20002
            sMsg = "Problem with the field definition,Operation cancelled!"
            GoTo FuncExit
        End If
        nFcFromNodeIndex = pRivFeatureClass.FindField("FROM_NODE")
        nFcToNodeIndex = pRivFeatureClass.FindField("TO_NODE")
        nFcHydroIDIndex = pRivFeatureClass.FindField(pHydroIDField.Name)
        nFcNextDownIndex = pRivFeatureClass.FindField(pNextDownHydroIDField.Name)
        ' All four indices must resolve before the edit session starts, so a missing field aborts
        ' with 20002 and makes no edits.
        If nFcFromNodeIndex < 0 Or nFcToNodeIndex < 0 Or nFcHydroIDIndex < 0 Or nFcNextDownIndex < 0 Then
            lError = 20002
            sMsg = "Problem with the field definition,Operation cancelled!"
            GoTo FuncExit
        End If

        pStatusBar = pApp.StatusBar
        pStepProg = pStatusBar.ProgressBar
        pStepProg.Show()

        pRowCount = pRivFeatureClass
        lTotalRowCount = pRowCount.RowCount(Nothing)
        If lTotalRowCount > 0 Then
            pStepProg.MaxRange = lTotalRowCount
            pStepProg.MinRange = 0
            pStepProg.Message = "Finding next down."
            pStepProg.StepValue = 1
            pStepProg.Position = 0
        End If
        pStepProg.Message = "Finding next downstream for  " & pRivFeatureClass.AliasName

        pDataSet = pRivFeatureClass
        Dim pWS As IWorkspace
        pWS = pDataSet.Workspace

        pEdit.StartEditing(pWS)
        bEditStarted = True
        pEdit.StartOperation()
        pRivFeatureCursor = pRivFeatureClass.Search(Nothing, False)
        pRivFeature = pRivFeatureCursor.NextFeature
        oCursor.SetCursor(2)
        pApp.StatusBar.Message(0) = "Finding the next downstream .."
        ' After sizing the progressor, the row total is reused as the per-feature progress
        ' counter.
        lTotalRowCount = 0
        pTrackCancel = New CancelTracker
        Do While Not pRivFeature Is Nothing
            If Not pTrackCancel.Continue Then
                lError = 20000
                sMsg = "Operation cancelled by the user!"
                GoTo FuncExit
            End If
            lTotalRowCount = lTotalRowCount + 1
            Dim vHydroID_FROM As Object
            Dim vHydroID_TO As Object
            vHydroID_FROM = pRivFeature.Value(nFcFromNodeIndex)
            vHydroID_TO = pRivFeature.Value(nFcToNodeIndex)
            bIsNull = IsDBNull(vHydroID_FROM)
            bIsNull1 = IsDBNull(vHydroID_TO)
            ' A null value in either node field aborts and rolls back the whole run, rather than
            ' leaving that one line unlinked.
            If bIsNull Or bIsNull1 Then
                lError = 20002
                sMsg = "Null value found,Operation cancelled!"
                GoTo FuncExit
            End If

            'Find the line feature whose from node is the to node of the current one and use its HydroID
            'as the next down id, otherwise set it to -1.
            pQueryFilter = New QueryFilter
            ' Looks for a line whose FROM_NODE equals this line's TO_NODE. Example: a line with
            ' TO_NODE 12, followed by a line with FROM_NODE 12 and HYDROID 8, gets NEXTDOWNID 8.
            pQueryFilter.WhereClause = "FROM_NODE = " & vHydroID_TO & ""

            pFeatCursor = pRivFeatureClass.Search(pQueryFilter, False)
            pDFeature = pFeatCursor.NextFeature
            ' Only the first match is used, so when several lines start at one node, the choice
            ' follows search order. A line with no successor, such as an outlet, gets -1.
            If Not pDFeature Is Nothing Then
                pRivFeature.Value(nFcNextDownIndex) = pDFeature.Value(nFcHydroIDIndex)
                pRivFeature.Store()
            Else
                pRivFeature.Value(nFcNextDownIndex) = -1
                pRivFeature.Store()
            End If

            ' The per-line query cursor is released before the next feature is fetched.
            If Not pFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If


            pRivFeature = pRivFeatureCursor.NextFeature

            pStepProg.Step()
            pStepProg.Message = "Finding downstream " & CStr(lTotalRowCount) & ".. Hit Esc to Cancel"
        Loop

        ' Changes are saved as one NEXTDOWN operation, only after every line has been processed.
        pEdit.StopOperation("NEXTDOWN")
        pEdit.StopEditing(True)
        FindNextDownstreamIDSameFCWk = Err.Number
        pStepProg.Hide()

        If Not pRivFeatureCursor Is Nothing Then
            Marshal.ReleaseComObject(pRivFeatureCursor)
            pRivFeatureCursor = Nothing
        End If
        If Not pFeatCursor Is Nothing Then
            Marshal.ReleaseComObject(pFeatCursor)
            pFeatCursor = Nothing
        End If
        Exit Function
' Same reporting and fall-through cleanup as the other routines; oErr stays Nothing when entry is
' through On Error.
FuncExit:
        Dim oErr As ApError
        oErr = ApErrorHandler(lError, sSUBNAME, sMsg, True)
ErrHnd:
        If Not oErr Is Nothing Then
            FindNextDownstreamIDSameFCWk = oErr.Number
        Else
            FindNextDownstreamIDSameFCWk = Err.Number
        End If

        If Not pStepProg Is Nothing Then
            pStepProg.Hide()
        End If
        If Not pRivFeatureCursor Is Nothing Then
            Marshal.ReleaseComObject(pRivFeatureCursor)
            pRivFeatureCursor = Nothing
        End If
        If bEditStarted AndAlso pEdit.EditState = esriEditState.esriStateEditing Then
            pEdit.StopOperation("FNODE/TNODE")
            pEdit.StopEditing(False)
        End If
    End Function

    ''' <summary>
    ''' Simplifies inGeom first at a coarsened coordinate precision and then at the original one. On
    ''' any failure it returns the input geometry itself.
    ''' </summary>
    Public Shared Function SimplifyGeometry(ByVal inGeom As IGeometry, ByVal nFactor As Double) As IGeometry
        Dim pSimplifiedGeom As IGeometry
        Dim pArea As IArea
        Dim dFalseX As Double, dUnits As Double, dNewUnits As Double, dFalseY As Double
        Dim pSpatialRef As ISpatialReference

        Try
            ' Negative factors fall back to 100, while zero skips the precision change and only
            ' simplifies.
            If nFactor < 0 Then
                nFactor = 100
            End If
            If nFactor <> 0 Then
                ' The change is made on the geometry's own spatial reference object, so it has to
                ' be put back after the first pass.
                pSpatialRef = inGeom.SpatialReference
                pSpatialRef.GetFalseOriginAndUnits(dFalseX, dFalseY, dUnits)
                ' Dividing the XY units by the factor coarsens the coordinate grid. With units
                ' 1000 and factor 100, the units become 10, so vertices snap to 0.1 instead of
                ' 0.001 map units during the first Simplify.
                dNewUnits = dUnits / nFactor
                pSpatialRef.SetFalseOriginAndUnits(dFalseX, dFalseY, dNewUnits)
            End If
            Dim pTopoOp As ITopologicalOperator2 = inGeom
            pArea = TryCast(pTopoOp, IArea)
            ' IsKnownSimple is reset before each Simplify so the geometry is not treated as
            ' already simple.
            pTopoOp.IsKnownSimple = False
            pTopoOp.Simplify()
            If nFactor <> 0 Then
                ' The original precision is restored before the two further passes, which
                ' re-simplify on the original grid.
                pSpatialRef.SetFalseOriginAndUnits(dFalseX, dFalseY, dUnits)
            End If
            pTopoOp.IsKnownSimple = False
            pTopoOp.Simplify()
            pTopoOp.IsKnownSimple = False
            pTopoOp.Simplify()
            pSimplifiedGeom = pTopoOp
            SimplifyGeometry = pSimplifiedGeom
        Catch ex As Exception
            ' dNewUnits is non-zero only once the precision change has been computed, so the
            ' spatial reference is restored only in that case before the unchanged input is
            ' returned.
            If dNewUnits <> 0 Then
                pSpatialRef.SetFalseOriginAndUnits(dFalseX, dFalseY, dUnits)
            End If
            SimplifyGeometry = inGeom
        End Try
    End Function

    ''' <summary>
    ''' The default factor of 100 divides the units by 100 for the first pass.
    ''' </summary>
    Public Shared Function SimplifyGeometry(ByVal inGeom As IGeometry) As IGeometry
        Return SimplifyGeometry(inGeom, 100)
    End Function

    ''' <summary>
    ''' Dissolves the layer's features on dissolveField into a new class named sOutputName at pWS's
    ''' path. It returns a new layer over the result, or Nothing on failure.
    ''' </summary>
    Public Shared Function DissolveFeatures(ByVal pLayer As IFeatureLayer, ByVal pWS As IWorkspace, ByVal dissolveField As String, ByVal SummaryFields As String, ByVal sOutputName As String) As IFeatureLayer
        On Error GoTo ErrHnd
        Dim pBGP As IBasicGeoprocessor
        Dim pOutDSName As IDatasetName
        Dim pOutFCName As IFeatureClassName
        Dim pFeatClass As IFeatureClass
        ' The layer is read through ITable as the geoprocessor input; a layer that does not expose
        ' ITable returns Nothing.
        Dim pTable As ITable = pLayer
        pFeatClass = pLayer.FeatureClass
        If pTable Is Nothing Then
            Return Nothing
        End If

        pOutFCName = New FeatureClassName
        Dim pOutWSName As IWorkspaceName
        Dim pOutFC As IFeatureClass
        Dim pOutTable As ITable
        ' The output keeps the input's shape field name and geometry type.
        With pOutFCName
            .FeatureType = esriFeatureType.esriFTSimple
            .ShapeFieldName = pFeatClass.ShapeFieldName
            .ShapeType = pFeatClass.ShapeType
        End With

        pOutWSName = New WorkspaceName
        ' The factory ProgID is chosen from pWS's workspace type (local database, file system or
        ' remote database). Any other type leaves it unset.
        If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriLocalDatabaseWorkspace Then
            pOutWSName.WorkspaceFactoryProgID = "esriDataSourcesGDB.AccessWorkspaceFactory"
        End If
        If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriFileSystemWorkspace Then
            pOutWSName.WorkspaceFactoryProgID = "esriDataSourcesFile.ShapefileWorkspaceFactory"
        End If
        If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
            pOutWSName.WorkspaceFactoryProgID = "esriDataSourcesGDB.SdeWorkspaceFactory"
        End If
        pOutWSName.PathName = pWS.PathName

        pOutDSName = pOutFCName
        pOutDSName.Name = sOutputName
        pOutDSName.WorkspaceName = pOutWSName

        pBGP = New BasicGeoprocessor
        ' False means all features are dissolved, not just a selection. SummaryFields is passed
        ' through unchanged.
        pOutTable = pBGP.Dissolve(pTable, False, dissolveField, SummaryFields, pOutDSName)
        pOutFC = pOutTable
        ' If the result is not a feature class, the function shows a message and exits, returning
        ' Nothing.
        If pOutFC Is Nothing Then
            MsgBox("IFeatureClass QI Failed", MsgBoxStyle.OkOnly)
            Exit Function
        End If

        DissolveFeatures = New FeatureLayer
        DissolveFeatures.FeatureClass = pOutFC
        DissolveFeatures.Name = pOutFC.AliasName
        Exit Function
' Any runtime error is shown with its description and yields Nothing.
ErrHnd:
        MsgBox("error" & Err.Description, MsgBoxStyle.OkOnly)
        Return Nothing
    End Function

#End Region

#End Region

End Class

End Namespace
