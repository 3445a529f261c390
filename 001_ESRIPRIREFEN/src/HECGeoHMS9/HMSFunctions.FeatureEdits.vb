' Feature-editing helpers for the HMS function class: deleting features found by a shape, checking
' that layers are usable, merging a chain of river lines into one feature, copying attributes,
' closing edit sessions, and writing history and NEXTDOWNID links into tables. mergeRivers calls
' doMergeFeature once per river, and doMergeFeature calls copyFeatureAttributes for every merged
' feature. The editing methods open an edit session or operation only when the editor is not
' already editing. In their Finally blocks they close only what they opened and release cursors
' with Marshal.ReleaseComObject. Most failures are caught and turned into sentinel results such as
' -1, -9999 or an empty string, so callers must check return values rather than expect exceptions.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Editor
Imports ESRI.PRIREFEN.HECGeoHMS9.GlobalVariablesModule

Namespace HECGeoHMS9
Partial Public Class HMSFunctions
    Inherits ApFunctions

    ''' <summary>
    ''' Deletes the features of pFC that match the filter and returns how many were deleted.
    ''' Matching uses spRel against pShape, plus sWhere. With bConfirm, each feature needs a Yes in
    ''' a message box. Because sMsg is ByRef, a default message written here is also seen by the
    ''' caller.
    ''' </summary>
    Public Function RemoveFeaturesOnShape(ByVal pShape As ESRI.ArcGIS.Geometry.IGeometry, ByVal pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal pEditor As IEditor, ByVal dSearchDist As Double, ByVal bConfirm As Boolean, ByRef sMsg As String, ByVal sTitle As String, ByVal spRel As esriSpatialRelEnum, ByVal sWhere As String, ByVal IdFieldName As String) As Integer
        Dim response As Integer
        Dim bEditSaved As Boolean = True
        Dim lId As Long
        Dim nRemoved As Integer
        Dim pFeatureCursor As IFeatureCursor
        Dim bOpStarted As Boolean
        Try
            Dim pDataSet As IDataset
            Dim pWS As IFeatureWorkspace
            Dim pFeature As IFeature
            Dim pTopoOp As ITopologicalOperator
            Dim pGeom As IGeometry = pShape
            Dim pSpFilter As ISpatialFilter

            ' Only point and line classes get the search distance. For example, with dSearchDist =
            ' 10 a point shape becomes a 10-unit disc, so nearby lines can match. Polygon classes,
            ' or a distance of 0 or less, use the shape unchanged.
            If pFC.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                If dSearchDist > 0 Then
                    pTopoOp = pShape
                    pGeom = pTopoOp.Buffer(dSearchDist)
                End If
            End If
            pSpFilter = New SpatialFilter
            pSpFilter.SpatialRel = spRel
            pSpFilter.GeometryField = pFC.ShapeFieldName
            pSpFilter.Geometry = pGeom
            pSpFilter.WhereClause = sWhere

            pFeatureCursor = pFC.Search(pSpFilter, False)
            pFeature = pFeatureCursor.NextFeature
            If Not (pFeature Is Nothing) Then
                If bConfirm Then
                    sMsg = IIf(sMsg = "", "Confirm to remove the feature.", sMsg)
                    sTitle = IIf(sTitle = "", "Remove features.", sTitle)
                End If
                ' Start editing
                If Not (pEditor Is Nothing) Then
                    ' An edit session and operation are started only when the editor is idle.
                    ' bOpStarted then tells the Finally block to close them. If editing is already
                    ' on, the deletes join the caller's session and that session is left open.
                    If pEditor.EditState <> esriEditState.esriStateEditing Then
                        pDataSet = pFC
                        pWS = pDataSet.Workspace
                        pEditor.StartEditing(pWS)
                        pEditor.StartOperation()
                        bOpStarted = True
                    End If
                End If
                ' lId is the index of the ID field shown in the prompt, or -1 when no name is
                ' given. FindField also gives -1 for an unknown name, so the ID is simply left
                ' out.
                If Not (IdFieldName = "") Then lId = pFeature.Fields.FindField(IdFieldName) Else lId = -1
                Do Until pFeature Is Nothing
                    If bConfirm Then
                        Dim IDStr As String
                        If lId >= 0 Then IDStr = "" & pFeature.Value(lId) Else IDStr = ""
                        Dim sPrompt As String = sMsg
                        ' With a known ID the prompt becomes, for example, "Confirm to remove the
                        ' feature. [42]".
                        If IDStr <> "" Then sPrompt = sMsg & " [" & IDStr & "]"

                        response = MsgBox(sPrompt, MsgBoxStyle.YesNoCancel, sTitle)
                        ' Yes deletes this feature, No keeps it and moves on, and Cancel stops the
                        ' loop while keeping every delete already done.
                        If response = MsgBoxResult.Yes Then
                            pFeature.Delete()
                            nRemoved = nRemoved + 1
                        ElseIf response = MsgBoxResult.Cancel Then
                            Exit Do
                        End If
                    Else
                        pFeature.Delete()
                        nRemoved = nRemoved + 1
                    End If
                    pFeature = pFeatureCursor.NextFeature
                Loop
            End If
        Catch ex As Exception
            ' On an exception the count so far is returned. The Finally block still runs and stops
            ' editing with save set to False, which discards the edits this method started.
            bEditSaved = False
            Return nRemoved
        Finally
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            ' Save and stop edits while committing open transactions (if any)
            If Not pEditor Is Nothing AndAlso bOpStarted Then
                If pEditor.EditState = esriEditState.esriStateEditing Then
                    pEditor.StopOperation("Stop editing operation.")
                    pEditor.StopEditing(bEditSaved)
                End If
            End If
        End Try
Close_normal:
        Return nRemoved
    End Function

    ''' <summary>
    ''' Returns True only if every entry is usable: it has a valid layer, or it has no layer but
    ''' does have a table. A Nothing collection gives False, and an empty collection gives True.
    ''' </summary>
    Public Function AllLayersOk(ByVal apLayers As ApFramework9.ApLayers) As Boolean
        Dim aplayer As ApFramework9.ApLayer
        AllLayersOk = True
        If apLayers Is Nothing Then
            AllLayersOk = False
            Exit Function
        Else
            For Each aplayer In apLayers
                With aplayer
                    If .pLayer Is Nothing Then
                        If Not .pTable Is Nothing Then
                            ' Table is ok.
                        Else
                            AllLayersOk = False
                            Exit Function
                        End If
                    Else
                        If Not .pLayer.Valid Then
                            AllLayersOk = False
                            Exit Function
                        End If
                    End If
                End With
            Next
        End If
    End Function

    ''' <summary>
    ''' Merges every river feature in htRivers into one line and returns its result from the
    ''' function. The merged line keeps the most downstream river's attributes and HYDROID, but
    ''' takes the most upstream river's FROM_NODE. It then deletes VIP points on the line that are
    ''' not near either end. Finally, river features that end at the new line's start point get the
    ''' downstream HYDROID as their NEXTDOWNID.
    ''' </summary>
    Function mergeRivers(ByVal pHMSConfig As HMSConfig, ByVal htRivers As Hashtable, ByVal pFCRiver As IFeatureClass, ByVal nMaxLoops As Integer, ByVal dTol As Double, ByVal fcVIPs As IFeatureClass, ByVal nDrainID As Integer) As Integer
        Dim bEditorWasOn As Boolean
        Dim pEditor As IEditor
        Dim pFCursor As IFeatureCursor
        Dim pInfluenceFCursor As IFeatureCursor
        Dim bAbort As Boolean = False
        Dim bEditSaved As Boolean
        Dim lFldIndex As Long
        Dim pWS As IWorkspace
        Dim pRiver As IFeature
        Dim pUpRiverFeatE2E As IFeature
        Dim pDownRiverFeatE2E As IFeature
        Dim htUpstreamRivers As Hashtable
        Dim htDownstreamRivers As Hashtable
        Dim de As DictionaryEntry
        Dim UpOBJECTID As Long
        Dim DnOBJECTID As Long
        Dim UpFROM_NODE As Object
        Dim DnHYDROID As Object
        Dim pLine As ICurve
        Dim pDownEndPoint As IPoint
        Dim pUpEndPoint As IPoint
        Dim pArea As IGeometry
        Dim pYlOutlet As ITopologicalOperator
        Dim pTopoRel As IRelationalOperator
        Dim pTopoRel2 As IRelationalOperator
        Dim nCount As Long
        Try
            Dim pFCDataSets As IDataset = pFCRiver
            pWS = pFCDataSets.Workspace
            pEditor = ApConfig.Editor
            bEditorWasOn = False

            bEditSaved = False
            ' On a file-system workspace no session or operation is started, and both flags are
            ' set so the Finally block leaves the editor alone. On other workspaces an operation
            ' is started unless the editor was already on with pending edits.
            If pWS.Type <> esriWorkspaceType.esriFileSystemWorkspace Then
                If (pEditor.EditState = esriEditState.esriStateEditing) Then
                    bEditorWasOn = True
                Else
                    pEditor.StartEditing(pWS)
                End If

                If bEditorWasOn = True AndAlso pEditor.HasEdits Then bEditSaved = True
                If bEditSaved = False Then pEditor.StartOperation()
            Else
                bEditorWasOn = True
                bEditSaved = True
            End If
            '-----------------------------------------------------------------
            Dim pNewRiverTopLevel As IFeature

            ' Find the most upstream and the most downstream river in the Hashtable.
            For Each de In htRivers

                pRiver = de.Value
                htUpstreamRivers = getUpstreamRivers(pRiver, htRivers, 0)
                If htUpstreamRivers.Count = 0 Then
                    pUpRiverFeatE2E = pRiver
                    UpOBJECTID = pUpRiverFeatE2E.OID
                    lFldIndex = pUpRiverFeatE2E.Fields.FindField("FROM_NODE")
                    UpFROM_NODE = pUpRiverFeatE2E.Value(lFldIndex)
                End If
                htDownstreamRivers = GetDownstreamRivers(pRiver, htRivers, 0)
                If htDownstreamRivers.Count = 0 Then
                    pDownRiverFeatE2E = pRiver
                    DnOBJECTID = pDownRiverFeatE2E.OID
                    lFldIndex = pDownRiverFeatE2E.Fields.FindField("HYDROID")
                    DnHYDROID = pDownRiverFeatE2E.Value(lFldIndex)
                End If
            Next
            '============================================
            ' Create the merged river feature.
            pNewRiverTopLevel = pDownRiverFeatE2E
            ' The downstream river is the starting feature and every other river is unioned into
            ' it in Hashtable order. Each doMergeFeature call creates a new feature carrying the
            ' accumulated feature's attributes and deletes both inputs. For example, with rivers
            ' A, B and C (C downstream), C is merged with A into N1, then N1 with B into N2.
            For Each de In htRivers
                pRiver = de.Value
                If pRiver.OID <> DnOBJECTID Then
                    pNewRiverTopLevel = doMergeFeature(pFCRiver, pNewRiverTopLevel, pRiver, Nothing, Nothing)
                End If
            Next

            ' The merged attributes come from the downstream river, so FROM_NODE must be
            ' overwritten with the upstream value saved earlier. HYDROID is reset to the
            ' downstream value.
            If Not (pNewRiverTopLevel Is Nothing) Then
                lFldIndex = pNewRiverTopLevel.Fields.FindField("FROM_NODE")
                If lFldIndex >= 0 Then
                    pNewRiverTopLevel.Value(lFldIndex) = UpFROM_NODE
                    pNewRiverTopLevel.Store()
                End If
                lFldIndex = pNewRiverTopLevel.Fields.FindField("HYDROID")
                If lFldIndex >= 0 Then
                    pNewRiverTopLevel.Value(lFldIndex) = DnHYDROID
                    pNewRiverTopLevel.Store()
                End If
            End If
            '========================================================
            '------------------------------------------
            pLine = pNewRiverTopLevel.ShapeCopy
            pUpEndPoint = New ESRI.ArcGIS.Geometry.Point
            pDownEndPoint = New ESRI.ArcGIS.Geometry.Point
            ' The line's start and end points are the only places where VIP points are kept.
            pLine.QueryFromPoint(pUpEndPoint)
            pLine.QueryToPoint(pDownEndPoint)
            ' Remove VIPS that are NOT River End Points.
            Dim pQfilter As ISpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            Dim lFldType As Integer
            pQfilter.Geometry = pLine
            pQfilter.GeometryField = fcVIPs.ShapeFieldName
            pQfilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pInfluenceFCursor = fcVIPs.Search(pQfilter, False)
            lFldType = pInfluenceFCursor.Fields.FindField("TYPE")
            Dim pInfluenceFeat As IFeature
            pInfluenceFeat = pInfluenceFCursor.NextFeature()
            ' Each VIP point intersecting the line is buffered by dTol and deleted if the buffer
            ' touches neither end. For example, with dTol = 1, a point 5 units from both ends is
            ' deleted, while one 0.5 units from an end is kept. The inner Try lets one bad point
            ' be skipped without ending the loop.
            Do Until pInfluenceFeat Is Nothing
                Try
                    Dim pInfluencePoint As IPoint
                    pInfluencePoint = pInfluenceFeat.ShapeCopy
                    pYlOutlet = pInfluencePoint
                    pArea = pYlOutlet.Buffer(dTol)
                    pTopoRel = pArea
                    If pTopoRel.Disjoint(pUpEndPoint) AndAlso pTopoRel.Disjoint(pDownEndPoint) Then
                        ' this is not the endpoint. Remove it
                        pInfluenceFeat.Delete()
                    End If
                Catch ex As Exception
                End Try
                pInfluenceFeat = pInfluenceFCursor.NextFeature()
            Loop
            '=================================================================
            ' Look for river features that end on this river's start point.
            pTopoRel2 = pLine.FromPoint
            ' pTopoRel2 is the merged line's start point. The query returns rivers touching that
            ' point, and the loop then keeps those whose own end point lies on it, meaning rivers
            ' that flow into the merged line.
            pFCursor = SpatialQuery(pFCRiver, pLine.FromPoint, esriSpatialRelEnum.esriSpatialRelIntersects, nCount)
            Dim pTFeat As IFeature
            pTFeat = pFCursor.NextFeature()
            Do Until pTFeat Is Nothing
                Dim pRivLine As ICurve
                Dim lIdx As Long
                pRivLine = pTFeat.ShapeCopy
                If Not pTopoRel2.Disjoint(pRivLine.ToPoint) Then
                    lIdx = pNewRiverTopLevel.Fields.FindField("NEXTDOWNID")
                    If lIdx >= 0 Then
                        pTFeat.Value(lIdx) = DnHYDROID
                        pTFeat.Store()
                    End If
                End If
                pTFeat = pFCursor.NextFeature()
            Loop
            ' The cursor is released and set to Nothing here, so the check in the Finally block
            ' does not release it a second time.
            If Not (pFCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

            '======================================
        Catch ex As Exception
            ' Any failure marks the run as aborted. If this method started the edit session, that
            ' session is then stopped without saving.
            bAbort = True
        Finally
            If Not IsNothing(pFCursor) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If Not (pEditor Is Nothing) Then
                ' The operation is closed whenever one was started, that is, when bEditSaved is
                ' still False.
                If bEditSaved = False Then pEditor.StopOperation("doMergeRiver")
            End If
            If Not IsNothing(pInfluenceFCursor) Then
                'release a COM object.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pInfluenceFCursor)
                pInfluenceFCursor = Nothing
            End If
            ' Save and stop edits while committing open transactions (if any)
            If Not pEditor Is Nothing Then
                ' The session is stopped only if this method started it. It saves unless an
                ' exception set bAbort.
                If bEditorWasOn = False Then
                    If bAbort = False Then
                        pEditor.StopEditing(True)
                    Else
                        pEditor.StopEditing(False)
                    End If
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' Get field value and convert to integer.
    ''' </summary>
    Public Shared Function getFieldValueInt(ByVal pRow As IRow, ByVal FieldName As String, ByRef lFldIndex As Long) As Integer
        ' Any conversion failure gives -9999, including the empty string returned for a missing
        ' field. CInt uses banker's rounding, so "2.5" becomes 2 and "3.5" becomes 4.
        Try
            getFieldValueInt = CInt(getFieldValue(pRow, FieldName, lFldIndex))
        Catch ex As Exception
            getFieldValueInt = (-9999)
        End Try
    End Function

    Public Function getFieldValueDbl(ByVal pRow As IRow, ByVal FieldName As String, ByRef lFldIndex As Long) As Double
        Try
            ' As with the integer version, -9999.0 marks a missing field or a value that is not
            ' numeric.
            getFieldValueDbl = CDbl(getFieldValue(pRow, FieldName, lFldIndex))
        Catch ex As Exception
            getFieldValueDbl = -9999.0
        End Try
    End Function
    ''' <summary>
    ''' Returns the field's value as a String and reports its index through lFldIndex, which is -1
    ''' when the field is absent. A value that cannot be converted to String, such as a database
    ''' null, raises an error that is caught, so the result is "".
    ''' </summary>
    Public Shared Function getFieldValue(ByVal pFeature As IFeature, ByVal FieldName As String, ByRef lFldIndex As Long) As String
        Try
            lFldIndex = pFeature.Fields.FindField(FieldName)
            If lFldIndex >= 0 Then
                Return pFeature.Value(lFldIndex)
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Unions the geometries of two features into a new feature of pFeatureClass and copies
    ''' attributes from pFeatureOne only. The new feature is created before the Try, so a failure to
    ''' create it reaches the caller. Later failures are swallowed, and the new, possibly incomplete
    ''' feature is still returned.
    ''' </summary>
    Public Function doMergeFeature(ByVal pFeatureClass As IFeatureClass, ByVal pFeatureOne As IFeature, ByVal pFeatureTwo As IFeature, Optional ByVal cFields2Exclude As Collection = Nothing, Optional ByVal cFieldsOnly As Collection = Nothing, Optional ByVal bSaveMergedFeature As Boolean = True) As IFeature
        Dim pNewFeature As IFeature
        Dim pLineOne As ICurve
        Dim pLineTwo As ICurve
        Dim pTopoOp As ITopologicalOperator
        ' Create the features and merge geometries.
        pNewFeature = pFeatureClass.CreateFeature

        Try
            ' bIncludeNull is True, so fields named in cFieldsOnly are copied even when the source
            ' value is null.
            copyFeatureAttributes(pNewFeature, pFeatureOne, cFields2Exclude, cFieldsOnly, True)
            ' Merge Geometry 
            pLineOne = pFeatureOne.ShapeCopy
            pLineTwo = pFeatureTwo.ShapeCopy
            pTopoOp = pLineOne
            pLineOne = pTopoOp.Union(pLineTwo)
            pNewFeature.Shape = pLineOne
            ' When bSaveMergedFeature is False, the inputs survive and the returned feature is not
            ' stored, so the caller must call Store on it.
            If bSaveMergedFeature Then
                pNewFeature.Store()
                pFeatureOne.Delete()
                pFeatureTwo.Delete()
            End If
        Catch ex As Exception
        End Try
        Return pNewFeature
    End Function

    ''' <summary>
    ''' Copies attribute values from pFeatureSource into fields of the same name on pFeatureTarget.
    ''' Fields missing from either side are skipped.
    ''' </summary>
    Public Function copyFeatureAttributes(ByRef pFeatureTarget As IFeature, ByVal pFeatureSource As IFeature, Optional ByVal cFields2Exclude As Collection = Nothing, Optional ByVal cFieldsOnly As Collection = Nothing, Optional ByVal bIncludeNull As Boolean = False) As Integer
        On Error GoTo cleanup
        ' Parameters:
        '   pFeatureTarget - feature to copy to.
        '   pFeatureSource - feature to copy from.
        '   cFields2Exclude - Field name(s) to exclude
        ' Returns:
        '   Number of fields copied
        '   -1  -   Error. (see also Err.Description)
        '  Does not copy:
        '      shape fields
        Dim lFIDSource As Long, lFIDTarget As Long

        Dim nFieldCount As Integer, nLastFeature As Integer, i As Integer
        Dim pFields As IFields
        Dim pField As IField
        Dim nCopied As Integer

        Dim bProceed As Boolean

        Dim sFldName As String, sFldNameUC As String

        Dim sFldValue As String

        ' Null inputs set nLastFeature to 1, so cleanup returns -1 without a message box. Runtime
        ' errors jump to cleanup with nLastFeature still 0 and do show one.
        If pFeatureSource Is Nothing Or pFeatureTarget Is Nothing Then
            nLastFeature = 1
            GoTo cleanup
        End If
        pFields = pFeatureSource.Fields
        nFieldCount = pFields.FieldCount
        nCopied = 0
        If nFieldCount > 0 Then
            ' Loop thru the fields of the feature.
            If Not (cFieldsOnly Is Nothing) Then
                If cFieldsOnly.Count > 0 Then
                    For Each sFldName In cFieldsOnly
                        ' Does this field exists in the source feature.
                        lFIDSource = pFeatureSource.Fields.FindField(sFldName)
                        If lFIDSource >= 0 Then
                            lFIDTarget = pFeatureTarget.Fields.FindField(sFldName)
                            If lFIDTarget >= 0 Then
                                If bIncludeNull = True Then
                                    pFeatureTarget.Value(lFIDTarget) = pFeatureSource.Value(lFIDSource)
                                Else
                                    ' Without bIncludeNull, the value is copied as text and only
                                    ' when it is not empty. Concatenating with "" turns a null
                                    ' into an empty string, so null source values leave the target
                                    ' value as it is.
                                    If ("" & pFeatureSource.Value(lFIDSource)) <> "" Then
                                        pFeatureTarget.Value(lFIDTarget) = "" & pFeatureSource.Value(lFIDSource)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Else
                For i = 0 To nFieldCount - 1
                    pField = pFields.Field(i)
                    sFldNameUC = UCase(pField.Name)
                    bProceed = True
                    ' Geometry, object ID and raster fields cannot be copied as text. The OID
                    ' field and the system area and length fields, for both naming styles, are
                    ' also skipped.
                    If pField.Type = esriFieldType.esriFieldTypeGeometry _
                    Or pField.Type = esriFieldType.esriFieldTypeOID _
                    Or pField.Type = esriFieldType.esriFieldTypeRaster Then
                        ' bytyp object id is not copied.
                        bProceed = False
                    ElseIf sFldNameUC = "SHAPE.AREA" _
                    Or sFldNameUC = "SHAPE.LEN" _
                    Or sFldNameUC = UCase(pFeatureSource.Table.OIDFieldName) _
                    Or sFldNameUC = "SHAPE_AREA" _
                    Or sFldNameUC = "SHAPE_LENGTH" Then
                        bProceed = False
                    End If
                    If Not (cFields2Exclude Is Nothing) Then
                        If bProceed = True Then
                            ' Exclusion names are trimmed and compared in upper case, so "
                            ' shape_area " and "Shape_Area" both match SHAPE_AREA.
                            For Each sFldName In cFields2Exclude
                                If UCase(Trim(sFldName)) = sFldNameUC Then
                                    bProceed = False
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    If bProceed = True Then
                        ' Find the source field in the target file.
                        lFIDTarget = pFeatureTarget.Fields.FindField(sFldNameUC)
                        If lFIDTarget >= 0 Then
                            'copy it as text 
                            sFldValue = "" & pFeatureSource.Value(i)
                            If sFldValue = "" Then
                                'do nothing
                            Else
                                pFeatureTarget.Value(lFIDTarget) = sFldValue
                                nCopied = nCopied + 1
                            End If
                        End If
                    End If
                Next
            End If

        End If
        Return nCopied
' Reached only by GoTo or On Error. The normal path returns nCopied before this label.
cleanup:
        If nLastFeature = 0 Then
            MsgBox("from CopyFeatureAttributes: " & Err().Number & "," & Err().Description)
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Closes the current operation and stops editing, saving only if bSaveEdit is True. It does so
    ''' only when editing is active and bEditorWasOn is False, meaning the caller's method started
    ''' the session. Returns False if either call throws.
    ''' </summary>
    Public Function saveEdit(ByVal pEditor As IEditor, ByVal bEditorWasOn As Boolean, ByVal bSaveEdit As Boolean, ByVal Msg As String) As Boolean
        Dim OK As Boolean = True
        Try
            ' Save and stop edits while committing open transactions (if any)
            If Not pEditor Is Nothing Then
                If pEditor.EditState = esriEditState.esriStateEditing Then
                    If bEditorWasOn = False Then
                        pEditor.StopOperation(Msg)
                        pEditor.StopEditing(bSaveEdit)
                    End If
                End If
            End If
        Catch ex As Exception
            OK = False
        End Try
        saveEdit = OK
    End Function

    ''' <summary>
    ''' True for segment types and for polyline and ring. For example, esriGeometryPolyline gives
    ''' True, while esriGeometryPolygon and esriGeometryPoint give False.
    ''' </summary>
    Public Function isLineType(ByVal shapeType As esriGeometryType) As Boolean
        isLineType = (shapeType = esriGeometryType.esriGeometryBezier3Curve _
                            Or shapeType = esriGeometryType.esriGeometryCircularArc _
                            Or shapeType = esriGeometryType.esriGeometryEllipticArc _
                            Or shapeType = esriGeometryType.esriGeometryLine _
                            Or shapeType = esriGeometryType.esriGeometryPolyline _
                            Or shapeType = esriGeometryType.esriGeometryRing)
    End Function
    ''' <summary>
    ''' For each ID in alIds, deletes the history rows whose HIDNEW equals it and whose STATUS is 1,
    ''' and returns the total deleted. For example, IDs {7, 9} with three matching rows for 7 and
    ''' none for 9 return 3. Any exception returns -1, even if some rows are already gone.
    ''' </summary>
    Public Function removeFromHistory(ByVal alIds As ArrayList, ByVal pTable As ITable) As Integer
        Dim dTime As DateTime = DateTime.Now
        Dim i As Integer
        Dim nCount As Integer
        Try
            Dim lFIDHIDNEW As Long
            Dim lFIDHIDORG As Long
            Dim lFIDSTATUS As Long
            Dim lFIDDATETIME As Long

            Dim pQFilter As IQueryFilter
            Dim pCursor As ICursor
            Dim pRow As IRow
            Dim lCount As Integer
            Dim lBaseId As Integer
            Dim sWhere As String
            lFIDHIDNEW = pTable.FindField("HIDNEW")
            lFIDHIDORG = pTable.FindField("HIDORG")
            lFIDSTATUS = pTable.FindField("STATUS")
            lFIDDATETIME = pTable.FindField("DATETIME")
            pQFilter = New QueryFilter
            lCount = alIds.Count
            nCount = 0
            For i = 0 To lCount - 1
                lBaseId = alIds(i)
                sWhere = "HIDNEW=" & lBaseId & " AND STATUS = 1 "
                pQFilter.WhereClause = sWhere
                pCursor = pTable.Search(pQFilter, False)
                pRow = pCursor.NextRow
                Do Until pRow Is Nothing
                    nCount = nCount + 1
                    pRow.Delete()
                    pRow = pCursor.NextRow
                Loop
                ' Each per-ID cursor is released before the next search opens another.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            Next
        Catch ex As Exception
            nCount = -1
        End Try
        Return nCount
    End Function
    ''' <summary>
    ''' Writes one history row per new ID: HIDNEW is the new ID, HIDORG is the Hashtable key, and
    ''' STATUS is iStatus. Every row gets the same timestamp, taken once at the start. For example,
    ''' {5: [11, 12]} creates the rows (11, 5) and (12, 5) and returns 2.
    ''' </summary>
    Public Shared Function addToHistory(ByVal htIdUpdate As Hashtable, ByVal pTable As ITable, ByVal iStatus As Integer) As Integer
        Dim dTime As DateTime = DateTime.Now
        Dim de As DictionaryEntry
        Dim i As Integer
        Dim nCount As Integer
        Try
            Dim lFIDHIDNEW As Long
            Dim lFIDHIDORG As Long
            Dim lFIDSTATUS As Long
            Dim lFIDDATETIME As Long
            Dim alNewIDs As ArrayList
            Dim lCount As Integer
            Dim lBaseId As Integer
            Dim lNewId As Integer
            Dim prow As IRow

            lFIDHIDNEW = pTable.FindField("HIDNEW")
            lFIDHIDORG = pTable.FindField("HIDORG")
            lFIDSTATUS = pTable.FindField("STATUS")
            lFIDDATETIME = pTable.FindField("DATETIME")
            nCount = 0
            For Each de In htIdUpdate
                lBaseId = de.Key
                ' Each value in the Hashtable must be an ArrayList of new IDs, and each key the
                ' original ID.
                alNewIDs = de.Value
                lCount = alNewIDs.Count
                For i = 0 To lCount - 1
                    nCount = nCount + 1
                    lNewId = alNewIDs(i)
                    prow = pTable.CreateRow
                    prow.Value(lFIDHIDNEW) = lNewId
                    prow.Value(lFIDHIDORG) = lBaseId
                    prow.Value(lFIDSTATUS) = iStatus
                    prow.Value(lFIDDATETIME) = dTime
                    prow.Store()
                Next
            Next
        Catch ex As Exception
            ' On error the count becomes -1, even though rows stored before the failure stay in
            ' the table.
            nCount = -1
        End Try
        Return nCount
    End Function

    ''' <summary>
    ''' Changes every row whose next-down field equals NextDownIDOrg to point to NextDownIDNew, and
    ''' returns how many rows changed. An empty field name means NEXTDOWNID. For example, org 20 and
    ''' new 35 turn every NEXTDOWNID of 20 into 35.
    ''' </summary>
    Public Shared Function updateNextDownID(ByVal pTable As ITable, ByVal NextDownIDOrg As Integer, ByVal NextDownIDNew As Integer, ByVal NextDownIDFldName As String) As Integer
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim nRow As Integer
        If NextDownIDFldName = "" Then NextDownIDFldName = "NEXTDOWNID"
        Try
            Dim lFIDNEXTDOWNID As Long

            Dim pQFilter As IQueryFilter
            Dim sWhere As String
            lFIDNEXTDOWNID = pTable.Fields.FindField(NextDownIDFldName)
            If lFIDNEXTDOWNID > 0 Then
                sWhere = NextDownIDFldName & "=" & NextDownIDOrg
                pQFilter = New QueryFilter
                pQFilter.WhereClause = sWhere
                pCursor = pTable.Search(pQFilter, False)
                pRow = pCursor.NextRow
                Do Until pRow Is Nothing
                    pRow.Value(lFIDNEXTDOWNID) = NextDownIDNew
                    pRow.Store()
                    pRow = pCursor.NextRow
                    nRow = nRow + 1
                Loop
            End If
        Catch ex As Exception
            ' An error returns -1, and the Finally block still releases the cursor before the
            ' method returns.
            Return (-1)
        Finally
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
        Return nRow
    End Function

End Class
End Namespace
