' Builds elevation profiles for stream polylines and copies feature classes between workspaces.
' Get3DPolylines and Get3DPolylinesIndex sample a DEM raster layer at each vertex of the 2D
' polylines in a Hashtable and put Z-aware copies into a second Hashtable under the same keys.
' GetLengthPoints and GetLengthPointsIndex then take those 3D lines end to end and build a
' length-versus-elevation profile plus the matching XY points. The Index variants read integer
' keys 0 to Count-1 in order, while the others follow the Hashtable's enumeration order.
' CopyFeatureClassWithData2 copies the rows of a feature class into a new, emptied or existing
' target class, can project the shapes, and opens an edit session when the target needs one.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ApUniqueIDMgr
Imports System.IO


Namespace HECGeoHMS9

Partial Public Class HMSFunctions
    Inherits ApFunctions
    ''' <summary>
    ''' Get the length and XY vs LengthZ profiles for every stream line in a river layer.
    ''' </summary>
    ''' <param name="htLines3D">a hashtable with the polylines (as values), keyed by their index.</param>
    ''' <param name="cLZPoints">IpointCollection of the points where both values of length and Z are recorded.</param>
    ''' <param name="cXYPoints">IpointCollection of the points where both values of fromX and fromY are recorded.</param>
    ''' <returns> total number of points of all stream lines (negative on error).</returns>
    Public Shared Function GetLengthPointsIndex(ByVal htLines3D As Hashtable, ByRef cLZPoints As IPointCollection, _
                                           ByRef cXYPoints As IPointCollection) As Integer

        Dim bPosition As Boolean, dPartLengthFromSegSta As Double, dPartLengthFromSegEnd As Double
        Dim clocPoints As IPointCollection, iSegID As Integer
        Dim dTraceLength As Double, lngStart As Long = System.DateTime.Now.Ticks()
        Dim iPartnum, iSegNum, iIndexNum, iTotalPoints As Integer, iReturn As Integer = 0
        Dim docClone As IClone
        Dim locPolyline As IPolyline
        Dim pPoint, pQryPoint As IPoint
        Try

            ' Both outputs are ByRef, so a caller may pass Nothing and get back new Polyline-based
            ' collections; a collection that is passed in is appended to, not cleared.
            If cLZPoints Is Nothing Then cLZPoints = New Polyline
            If cXYPoints Is Nothing Then cXYPoints = New Polyline

            dTraceLength = 0

            ' The lines are read by integer keys 0 to Count-1, so the table must hold exactly
            ' those keys; a missing key gives Nothing, the cast then fails on PointCount, and the
            ' Catch returns a negative count.
            iSegNum = htLines3D.Count
            For iSegID = 0 To iSegNum - 1
                locPolyline = CType(htLines3D.Item(iSegID), IPolyline)
                clocPoints = CType(locPolyline, IPointCollection)

                iPartnum = clocPoints.PointCount
                ' The total counts every vertex, including the empty or NaN-Z vertices that are
                ' skipped below, so it can exceed the number of points added to the outputs.
                iTotalPoints = iTotalPoints + iPartnum

                For iIndexNum = 0 To iPartnum - 1
                    pPoint = clocPoints.Point(iIndexNum)

                    If Not pPoint.IsEmpty Then
                        ' Only vertices that received a numeric Z go into the profile, so the LZ
                        ' and XY collections stay the same length and their points pair up index
                        ' by index.
                        If Not Double.IsNaN(pPoint.Z) Then
                            pQryPoint = New Point
                            ' With asRatio False, dPartLengthFromSegSta receives the distance
                            ' along this line from its start to the vertex; dPartLengthFromSegEnd
                            ' receives the offset from the line, which is not used.
                            locPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pQryPoint, dPartLengthFromSegSta, dPartLengthFromSegEnd, bPosition)
                            ' The profile X is the station along the whole chained trace. For
                            ' example, if the earlier lines total 100 and this vertex lies 30
                            ' along the current line with Z 12, the profile point is (130, 12).
                            pQryPoint.X = dTraceLength + dPartLengthFromSegSta
                            pQryPoint.Y = pPoint.Z
                            cLZPoints.AddPoint(pQryPoint)

                            ' A clone is added, so cXYPoints holds its own point object rather
                            ' than the one read from the line.
                            docClone = CType(pPoint, IClone)
                            cXYPoints.AddPoint(CType(docClone.Clone, IPoint))
                        End If
                    End If
                Next iIndexNum
                ' The full length of this line is added after its vertices are processed, so the
                ' next line's stations start where this one ends.
                dTraceLength = dTraceLength + locPolyline.Length
            Next iSegID
            iReturn = iTotalPoints
        Catch ex As Exception
            write2Log("GetLengthPoints: " & ex.ToString)
            ' A failure returns the negated count of vertices reached so far; if it happens before
            ' any line is counted, the result is 0, the same value an empty input gives.
            iReturn = -iTotalPoints
        Finally
            write2Log("GetLengthPoints: nPoints=" & iTotalPoints, True, lngStart)
        End Try
        Return iReturn
    End Function


    ''' <summary>
    ''' Makes a Z-aware copy of each 2D polyline, with every non-empty vertex given the DEM value
    ''' identified at its XY scaled by zScale, and stores it in htPolyline3D under the same integer
    ''' key. Returns False if any step throws; lines added before the failure stay in the table.
    ''' </summary>
    Public Shared Function Get3DPolylinesIndex(ByVal htPolyline2D As Hashtable, ByVal htPolyline3D As Hashtable, ByVal pProgmgr As ApFramework9.ApProgWorkMgr, _
                                 ByVal pDEMLayer As ESRI.ArcGIS.Carto.IRasterLayer, Optional ByVal zScale As Double = -1.0) As Boolean
        Dim pPolyline As IPolyline
        Dim bstat As Boolean
        Dim lngStart As Long = System.DateTime.Now.Ticks()
        Dim pRaster As IRaster, pPointCollection3D As IPointCollection

        Dim pIdentify As IIdentify, pArray As IArray, pIdentifyObj As IRasterIdentifyObj
        Dim pTempPolyline As IPolyline
        Dim sReturn As String, iFeatureIndex As Integer, nPoints As Integer, iPointIndex As Integer, nFeatures As Integer
        Dim s As String
        Dim nLinePoints As Integer
        Dim pArrayPoints As IPointCollection
        Dim pPoint, pElevPoint As IPoint
        Dim pZAware As IZAware
        Try
            pIdentify = CType(pDEMLayer, IIdentify)

            If htPolyline3D Is Nothing Then Throw New System.ArgumentNullException("htPolyline3D")
            pRaster = pDEMLayer.Raster
            ' A negative zScale, the default, means the factor is read from the raster's dataset;
            ' if that lookup fails the factor is 1, so raster values are used unscaled.
            If zScale < 0 Then
                bstat = ApFunctions.GetDatasetZFactor(CType(pRaster, IGeoDataset), zScale, "")
                If Not bstat Then zScale = 1
            End If

            nPoints = 0
            nFeatures = htPolyline2D.Count

            ' The 2D table must have the integer keys 0 to Count-1, because each line is read by
            ' its index.
            For iFeatureIndex = 0 To nFeatures - 1
                pPolyline = CType(htPolyline2D.Item(iFeatureIndex), IPolyline)
                pTempPolyline = New Polyline
                pPointCollection3D = CType(pTempPolyline, IPointCollection)

                'Set ZS as TRUE
                pZAware = CType(pPointCollection3D, IZAware)
                ' The new line must be Z-aware before points are added, otherwise the Z values of
                ' the added points would not be kept on the polyline.
                pZAware.ZAware = True

                pArrayPoints = CType(pPolyline, IPointCollection)
                nLinePoints = pArrayPoints.PointCount
                nPoints = nPoints + nLinePoints

                s = ""
                For iPointIndex = 0 To nLinePoints - 1
                    pPoint = pArrayPoints.Point(iPointIndex)

                    ' Empty vertices are dropped, so a 3D line can have fewer points than its 2D
                    ' source.
                    If Not pPoint.IsEmpty Then
                        pElevPoint = New Point
                        pZAware = CType(pElevPoint, IZAware)
                        pZAware.ZAware = True
                        pElevPoint.X = pPoint.X
                        pElevPoint.Y = pPoint.Y

                        'get the Z value...
                        pArray = pIdentify.Identify(pPoint)

                        ' Only the first identify result is used, and its MapTip text is taken as
                        ' the cell value.
                        If Not pArray Is Nothing Then
                            pIdentifyObj = CType(pArray.Element(0), IRasterIdentifyObj)
                            If Not pIdentifyObj Is Nothing Then
                                sReturn = pIdentifyObj.MapTip
                                ' A non-numeric MapTip, such as text returned for a cell without
                                ' data, leaves the vertex with no assigned Z, but the vertex is
                                ' still added. For example, a MapTip of "125.5" with zScale 0.3048
                                ' gives Z 38.2524.
                                If IsNumeric(sReturn) Then pElevPoint.Z = CDbl(sReturn) * zScale
                            End If
                        End If
                        pPointCollection3D.AddPoint(pElevPoint)

                    End If

                Next iPointIndex
                ' Hashtable.Add throws on a key already present, so htPolyline3D must not already
                ' hold these keys; the exception is caught and the function returns False.
                htPolyline3D.Add(iFeatureIndex, pTempPolyline)
            Next iFeatureIndex
            Get3DPolylinesIndex = True
        Catch ex As Exception
            write2Log("Get3DPolyLines: " & ex.ToString)
            Get3DPolylinesIndex = False
        Finally
            write2Log("Get3DPolyLines: nPoints=" & nPoints, True, lngStart)

        End Try


    End Function

    ''' <summary>
    ''' Does the same DEM sampling as Get3DPolylinesIndex, but it enumerates the 2D table, so the
    ''' keys can be of any type; each 3D line is stored under its source key.
    ''' </summary>
    Public Shared Function Get3DPolylines(ByVal htPolyline2D As Hashtable, ByVal htPolyline3D As Hashtable, ByVal pProgmgr As ApFramework9.ApProgWorkMgr, _
                                 ByVal pDEMLayer As ESRI.ArcGIS.Carto.IRasterLayer, Optional ByVal zScale As Double = -1.0) As Boolean
        Dim pPolyline As IPolyline, bstat As Boolean
        Dim lngStart As Long = System.DateTime.Now.Ticks()
        Dim pRaster As IRaster, pPointCollection3D As IPointCollection
        Dim pIdentify As IIdentify, pArray As IArray, pIdentifyObj As IRasterIdentifyObj
        Dim pZAware As IZAware, pTempPolyline As IPolyline
        Dim sReturn As String, nPoints As Integer, iPointIndex As Integer, nLinePoints As Integer
        Dim s As String
        Dim pArrayPoints As IPointCollection
        Dim pElevPoint, pPoint As IPoint
        Dim pObjKeyList As Object
        Dim pObjkey As DictionaryEntry
        Try
            pIdentify = CType(pDEMLayer, IIdentify)

            If htPolyline3D Is Nothing Then Throw New System.ArgumentNullException("htPolyline3D")
            pRaster = pDEMLayer.Raster
            If zScale < 0 Then
                bstat = ApFunctions.GetDatasetZFactor(CType(pRaster, IGeoDataset), zScale, "")
                If Not bstat Then zScale = 1
            End If

            nPoints = 0

            ' The Hashtable enumeration order need not follow key order, but the results are
            ' matched to the source lines by key, so the order does not matter here.
            For Each pObjkey In htPolyline2D
                pObjKeyList = pObjkey.Key
                pPolyline = CType(pObjkey.Value, IPolyline)
                pTempPolyline = New Polyline
                pPointCollection3D = CType(pTempPolyline, IPointCollection)

                'Set ZS as TRUE
                pZAware = CType(pPointCollection3D, IZAware)
                pZAware.ZAware = True

                pArrayPoints = CType(pPolyline, IPointCollection)
                nLinePoints = pArrayPoints.PointCount
                nPoints = nPoints + nLinePoints

                s = ""
                For iPointIndex = 0 To nLinePoints - 1
                    pPoint = pArrayPoints.Point(iPointIndex)

                    If Not pPoint.IsEmpty Then
                        pElevPoint = New Point
                        pZAware = CType(pElevPoint, IZAware)
                        pZAware.ZAware = True
                        pElevPoint.X = pPoint.X
                        pElevPoint.Y = pPoint.Y

                        'get the Z value...
                        pArray = pIdentify.Identify(pPoint)
                        If Not pArray Is Nothing Then
                            pIdentifyObj = CType(pArray.Element(0), IRasterIdentifyObj)
                            If Not pIdentifyObj Is Nothing Then
                                sReturn = pIdentifyObj.MapTip
                                If IsNumeric(sReturn) Then pElevPoint.Z = CDbl(sReturn) * zScale
                            End If
                        End If
                        pPointCollection3D.AddPoint(pElevPoint)

                    End If


                Next iPointIndex
                htPolyline3D.Add(pObjkey.Key, pTempPolyline)
            Next pObjkey
            Get3DPolylines = True
        Catch ex As Exception
            write2Log("Get3DPolyLines: " & ex.ToString)
            Get3DPolylines = False
        Finally
            write2Log("Get3DPolyLines: nPoints=" & nPoints, True, lngStart)

        End Try

    End Function


    ''' <summary>
    ''' Builds the same length-versus-Z profile as GetLengthPointsIndex, but takes the lines in the
    ''' Hashtable's enumeration order, so the station offsets build up in that order and not in key
    ''' order.
    ''' </summary>
    Public Shared Function GetLengthPoints(ByVal htLines3D As Hashtable, ByRef cLZPoints As IPointCollection, _
                                           ByRef cXYPoints As IPointCollection) As Integer

        Dim bPosition As Boolean, dPartLengthFromSegSta As Double, dPartLengthFromSegEnd As Double
        Dim clocPoints As IPointCollection, iSegID As DictionaryEntry
        Dim dTraceLength As Double, lngStart As Long = System.DateTime.Now.Ticks()
        Dim iPartnum, iIndexNum, iTotalPoints As Integer, iReturn As Integer = 0
        Dim docClone As IClone
        Dim locPolyline As IPolyline
        Dim pPoint, pQryPoint As IPoint
        Try

            If cLZPoints Is Nothing Then cLZPoints = New Polyline
            If cXYPoints Is Nothing Then cXYPoints = New Polyline

            dTraceLength = 0

            ' Each line's stations start at the sum of the lengths of the lines enumerated before
            ' it, so reordering the table shifts every profile X value after that point.
            For Each iSegID In htLines3D
                locPolyline = CType(iSegID.Value, IPolyline)
                clocPoints = CType(locPolyline, IPointCollection)

                iPartnum = clocPoints.PointCount
                iTotalPoints = iTotalPoints + iPartnum

                For iIndexNum = 0 To iPartnum - 1
                    pPoint = clocPoints.Point(iIndexNum)

                    If Not pPoint.IsEmpty Then
                        'Only points with a numeric Z value are used
                        If Not Double.IsNaN(pPoint.Z) Then
                            pQryPoint = New Point
                            locPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pQryPoint, dPartLengthFromSegSta, dPartLengthFromSegEnd, bPosition)
                            pQryPoint.X = dTraceLength + dPartLengthFromSegSta
                            pQryPoint.Y = pPoint.Z
                            cLZPoints.AddPoint(pQryPoint)

                            docClone = CType(pPoint, IClone)
                            cXYPoints.AddPoint(CType(docClone.Clone, IPoint))
                        End If
                    End If
                Next iIndexNum
                dTraceLength = dTraceLength + locPolyline.Length
            Next iSegID
            ' A success returns the total vertex count, which also counts vertices that were
            ' skipped for being empty or having a NaN Z.
            iReturn = iTotalPoints
        Catch ex As Exception
            write2Log("GetLengthPoints: " & ex.ToString)
            iReturn = -iTotalPoints
        Finally
            write2Log("GetLengthPoints: nPoints=" & iTotalPoints, True, lngStart)
        End Try
        Return iReturn
    End Function

    'Copied & altered from function with same name in ApFunctions to allow projection of
    ' output data.
    Public Function CopyFeatureClassWithData2(ByVal pApp As ESRI.ArcGIS.Framework.IApplication, _
                                             ByVal pSourceFeatureClass As IFeatureClass, _
                                             ByVal TargetDataSetName As String, _
                                             Optional ByVal TargetFeatureClassName As String = "", _
                                             Optional ByVal pTargetWorkSpace As IWorkspace = Nothing, _
                                             Optional ByVal UseExistingLayer As Integer = 0, _
                                             Optional ByVal pExcludedFields As ApFramework9.ApFields = Nothing, _
                                                Optional ByVal bProject As Boolean = False) As Long

        Dim iCnt As Integer, iIndex As Integer, bChkEditState As Boolean, bCurrEditing As Boolean
        Dim iReturn As Integer, lngCopy As Long
        Dim pDataset As IDataset, pGeoDataset As IGeoDataset, pSourceSpatialReference As ISpatialReference
        Dim pFeatureBuffer As IFeature, pGeom As IGeometry, lngHWND As Long
        Dim pSourceFieldmap As ApFramework9.TrnField, aTrnFields() As ApFramework9.TrnField
        Dim pSourceFeatureCursor As IFeatureCursor, pTargetFeatureCursor As IFeatureCursor
        Dim pSourceFields As IFields, pTargetFields As IFields
        Dim pTargetFeature As IFeature, pTargetFeatureClass As IFeatureClass, pSourceTable As ITable
        Dim pGeometricDataset As INetworkCollection, pTargetFeatureDataset As IFeatureDataset
        Dim pMouseCursor As IMouseCursor, pStepProgressor As IStepProgressor, pTargetTable As ITable
        Dim pUID As New ESRI.ArcGIS.esriSystem.UID, pField As IField
        Dim lRowCount As Long, lFeatureCount As Long, iIndex2 As Integer
        Dim pStatusBar As IStatusBar, pEditor As IEditor
        Dim pDEX As New ApFramework9.ApUtilsGen
        ' A failing statement jumps to FinalExit, which reports the error.
        On Error GoTo FinalExit
        ' iReturn 1 marks a deliberate stop (edit-state check, user cancel, or an undeletable
        ' dataset), so FinalExit shows no error box. iReturn 0 at FinalExit means a runtime error.
        iReturn = 0
        If Not pApp Is Nothing Then
            If pDEX.ChkEditState(pApp) = False Then
                iReturn = 1 : GoTo FinalExit
            End If
        End If

        ' With no target name given, the target class takes the source's alias name.
        If TargetFeatureClassName = "" Then TargetFeatureClassName = pSourceFeatureClass.AliasName

        'open the target GeoDataBase workspace
        If pTargetWorkSpace Is Nothing Then
            ' With no target workspace given, the copy goes into the source feature class's own
            ' workspace.
            pDataset = CType(pSourceFeatureClass, IDataset)
            pTargetWorkSpace = pDataset.Workspace
        End If

        If TargetDataSetName = "" Then
            pTargetFeatureDataset = Nothing
        Else
            'to check if the dataset exists. if it doesn't exist, create it.
            pTargetFeatureDataset = CType(pDEX.GetDatasetByName(0, "", "", TargetDataSetName, esriDatasetType.esriDTFeatureDataset, pTargetWorkSpace), IFeatureDataset)
            If pTargetFeatureDataset Is Nothing Then
                pGeoDataset = CType(pSourceFeatureClass, IGeoDataset)
                pSourceSpatialReference = pGeoDataset.SpatialReference
                pTargetFeatureDataset = pDEX.CreateDataset(TargetDataSetName, pTargetWorkSpace, pSourceSpatialReference)
            End If
        End If
        bCurrEditing = False
        If Not pTargetFeatureDataset Is Nothing Then
            pDEX.Try2RegisterAsVersioned(pTargetFeatureDataset, True)
            ' A feature dataset that holds a geometric network can only be changed inside an edit
            ' session, so bCurrEditing forces one below.
            pGeometricDataset = TryCast(pTargetFeatureDataset, INetworkCollection)
            If Not pGeometricDataset Is Nothing Then
                If pGeometricDataset.GeometricNetworkCount > 0 Then
                    bCurrEditing = True
                End If
            End If
        End If
        If Not pApp Is Nothing Then
            ' Edit sessions are handled only when an application is supplied. They are needed for
            ' a remote database workspace or a dataset that holds a network.
            If pTargetWorkSpace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Or bCurrEditing Then
                pUID.Value = "esriEditor.Editor"
                pEditor = CType(pApp.FindExtensionByCLSID(pUID), IEditor)
                ' bChkEditState False records that this method opened the session, so only that
                ' session is stopped and saved at the end; a session the user already had open is
                ' left running.
                If pEditor.EditState = esriEditState.esriStateNotEditing Then
                    pDataset = CType(pTargetFeatureDataset, IDataset)
                    If Not pDataset Is Nothing Then pDEX.Try2RegisterAsVersioned(pDataset, True)
                    pEditor.StartEditing(pTargetWorkSpace)     'start editing on the objects.
                    pEditor.StartOperation()        'start the edit  
                    bChkEditState = False
                Else
                    bChkEditState = True
                End If
            End If
        End If

        If pApp Is Nothing Then
            lngHWND = 0
        Else
            lngHWND = pApp.hWnd
        End If

        'check if the feature class does exist in the target work space.
        pDataset = CType(pDEX.GetDatasetByName(lngHWND, "", TargetDataSetName, TargetFeatureClassName, esriDatasetType.esriDTFeatureClass, pTargetWorkSpace), IDataset)

        If Not pDataset Is Nothing Then
            ' UseExistingLayer 0 asks to delete the existing class and then create a new one; 1
            ' appends to the existing class; 2 empties the class and then appends to it. Any other
            ' value leaves the target unset, so the class is created below as if none existed.
            If UseExistingLayer = 0 Then
                iIndex2 = MsgBox(TargetFeatureClassName & " already exists." & vbCrLf & _
                  "Would you like to remove the layer? ", vbYesNoCancel)
                If iIndex2 = vbNo Or iIndex2 = vbCancel Then
                    If iIndex2 = vbNo Then _
                    MsgBox("Can't overwrite the layer. Operation Cancelled.")
                    iReturn = 1 : GoTo FinalExit
                End If
                If pDataset.CanDelete Then     'this delete target dataset
                    pDataset.Delete()
                Else
                    MsgBox("Cannot delete the dataset: " & TargetFeatureClassName)
                    iReturn = 1 : GoTo FinalExit
                End If
            ElseIf UseExistingLayer = 1 Then
                pTargetFeatureClass = CType(pDataset, IFeatureClass)
            ElseIf UseExistingLayer = 2 Then

                ' DeleteSearchedRows with no filter removes every row but keeps the class and its
                ' schema.
                pTargetTable = CType(pDataset, ITable)
                pTargetTable.DeleteSearchedRows(Nothing)
                pTargetFeatureClass = CType(pDataset, IFeatureClass)
            End If
        End If

        If Not pApp Is Nothing Then
            pStatusBar = pApp.StatusBar
            pStepProgressor = pStatusBar.ProgressBar
            pStepProgressor.Show()

        End If

        pSourceTable = CType(pSourceFeatureClass, ITable)
        lRowCount = pSourceTable.RowCount(Nothing)
        If Not pApp Is Nothing Then
            ' With no rows the progress bar is hidden, but the method still goes on, so an empty
            ' target class can still be created.
            If lRowCount > 0 Then
                ' A count above Integer.MaxValue overflows CInt, and the copy then ends at FinalExit.
                pStepProgressor.MaxRange = CInt(lRowCount)
                pStepProgressor.MinRange = 0
                pStepProgressor.Message = "Copy features."
                pStepProgressor.StepValue = 1
                pStepProgressor.Position = 0
            Else
                MsgBox(pSourceFeatureClass.AliasName & " has no records to copy.")
                pStepProgressor.Hide()
            End If
            pStepProgressor.Message = "Copy " & pSourceFeatureClass.AliasName
        End If

        ' The target class is created only when no existing class was chosen above, either inside
        ' the feature dataset (where the excluded fields apply) or directly in the workspace.
        If pTargetFeatureClass Is Nothing Then
            If Not pTargetFeatureDataset Is Nothing Then
                pTargetFeatureClass = pDEX.CopyFeatureClass2Dataset(pTargetFeatureDataset, pSourceFeatureClass, TargetFeatureClassName, pExcludedFields)
            Else
                pTargetFeatureClass = CType(pDEX.CopyFeatureClass2Workspace(pTargetWorkSpace, pSourceFeatureClass, TargetFeatureClassName), IFeatureClass)
            End If
        End If

        pSourceFeatureCursor = pSourceFeatureClass.Search(Nothing, False)
        pTargetFeatureCursor = pTargetFeatureClass.Search(Nothing, False)

        pSourceFields = pSourceFeatureCursor.Fields
        pTargetFields = pTargetFeatureCursor.Fields

        pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursorClass
        pMouseCursor.SetCursor(2)

        iCnt = 0
        ' Builds a field map by name from each source field index to the target index. For
        ' example, source field 3 "NAME" found at target index 5 maps 3 to 5. lngCopy serves only
        ' as the field loop counter here and is reset before the row loop.
        For lngCopy = 0 To pSourceFields.FieldCount - 1
            pField = pSourceFields.Field(CInt(lngCopy))
            If pField.Type <> esriFieldType.esriFieldTypeBlob And pField.Type <> esriFieldType.esriFieldTypeGeometry Then
                ' Blob and geometry fields and the geometry-derived Shape_Length and Shape_Area
                ' fields are left out of the map, whatever their letter case. The shape is copied
                ' on its own below.
                If UCase(pField.Name) <> "SHAPE_LENGTH" And UCase(pField.Name) <> "SHAPE_AREA" Then
                    pSourceFieldmap = New ApFramework9.TrnField
                    With pSourceFieldmap
                        .FromField = pField.Name
                        .lFromField = CInt(lngCopy)
                        .ToField = pField.Name
                        ' FindField returns -1 when the target has no field with that name; such
                        ' entries stay in the map but are skipped during the copy.
                        .lToField = pTargetFields.FindField(pField.Name)
                    End With
                    ReDim Preserve aTrnFields(iCnt)
                    aTrnFields(iCnt) = pSourceFieldmap
                    iCnt = iCnt + 1
                End If
            End If
        Next

        pFeatureBuffer = pSourceFeatureCursor.NextFeature()

        ' pSourceSpatialReference now holds the target class's spatial reference, and that is the
        ' one the shapes are projected into.
        pGeoDataset = CType(pTargetFeatureClass, IGeoDataset)
        pSourceSpatialReference = pGeoDataset.SpatialReference
        If Not pApp Is Nothing Then
            pStepProgressor.Message = pSourceFields.FieldCount & " fields copied."
        End If

        lngCopy = 0
        pMouseCursor.SetCursor(2)
        Do Until pFeatureBuffer Is Nothing
            ' The counter rises only after the feature is stored, so a row that fails to store
            ' is not counted.

            pTargetFeature = pTargetFeatureClass.CreateFeature
            For iIndex = 0 To iCnt - 1
                pSourceFieldmap = aTrnFields(iIndex)
                If pSourceFieldmap.lToField >= 0 Then
                    pField = pSourceFields.Field(pSourceFieldmap.lFromField)
                    ' Concatenating with "" turns a null source value into an empty string for
                    ' string fields; other types are copied as they are.
                    If pField.Type = esriFieldType.esriFieldTypeString Then
                        pTargetFeature.Value(pSourceFieldmap.lToField) = "" & pFeatureBuffer.Value(pSourceFieldmap.lFromField)
                    Else
                        pTargetFeature.Value(pSourceFieldmap.lToField) = pFeatureBuffer.Value(pSourceFieldmap.lFromField)
                    End If
                End If
            Next

            ' ShapeCopy is projected so the source feature's geometry is not altered; without
            ' bProject the shape goes in as it is, in its source coordinates.
            If (bProject) Then
                pGeom = pFeatureBuffer.ShapeCopy
                pGeom.Project(pSourceSpatialReference)
                pTargetFeature.Shape = pGeom
            Else
                pTargetFeature.Shape = pFeatureBuffer.Shape
            End If

            pTargetFeature.Store()
            lngCopy = lngCopy + 1

            If Not pApp Is Nothing Then
                pStepProgressor.Step()
                pStepProgressor.Message = "Copy " & CStr(lngCopy) & " features"
            End If
            pFeatureBuffer = pSourceFeatureCursor.NextFeature
        Loop
        lFeatureCount = lngCopy

        ' A session opened here is stopped with its edits saved; a session that was already open
        ' before the call is left for the user to finish.
        If Not pEditor Is Nothing Then
            If bChkEditState = False Then
                If pEditor.EditState = esriEditState.esriStateEditing Then
                    pEditor.StopOperation("Copy completed. ")
                    pEditor.StopEditing(True)
                End If
            End If

        End If
        GoTo CleanUp

FinalExit:
        ' On a runtime error the error box is shown, the features stored so far are counted, and a
        ' session opened here is still stopped with its edits saved.
        If iReturn = 0 Then MsgBox("From CopyFeatureClassWithData2  : Err.num=" & Err.Number & ", " & Err.Description)
        lFeatureCount = lngCopy
        If Not pEditor Is Nothing Then
            If bChkEditState = False Then
                If pEditor.EditState = esriEditState.esriStateEditing Then
                    pEditor.StopOperation("Copy stopped due to error. " & Err.Number & ", " & Err.Description)
                    pEditor.StopEditing(True)
                End If
            End If
        End If

' Both the success and failure paths end here. Releasing the cursors' COM references frees them at
' once instead of waiting for garbage collection.
CleanUp:
        If Not pStepProgressor Is Nothing Then pStepProgressor.Hide()
        If Not pMouseCursor Is Nothing Then pMouseCursor.SetCursor(0)
        If Not pTargetFeatureCursor Is Nothing Then
            Marshal.ReleaseComObject(pTargetFeatureCursor)
            pTargetFeatureCursor = Nothing
        End If
        If Not pSourceFeatureCursor Is Nothing Then
            Marshal.ReleaseComObject(pSourceFeatureCursor)
            pSourceFeatureCursor = Nothing
        End If

        ' Returns the number of features stored, which is 0 for the early stops and a partial
        ' count after an error.
        Return lFeatureCount
    End Function


End Class
End Namespace
