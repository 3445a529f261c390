Imports System.Collections.ObjectModel
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geoanalyst

Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.ArcGIS.Utility

Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ApFramework9

Imports System.IO 'Streamreader/Writer/DirectoryInfo/Filestream
Imports System.String
Imports System.Text.StringBuilder
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal

Namespace HECGeoHMS9
Partial Public Class HMSFunctions
    Inherits ESRI.PRIREFEN.ApHydro.ApFunctions

    Private Const K_RIVORG As String = "RIVPROG"
    Private Const K_RIVERDOWN As String = "RIVERDOWN"
    Private Const K_RIVERUP As String = "RIVERUP"
    Private Const K_POINT2RIVER As String = "POINT2RIVER"
    Private Const K_RIVEREXT As String = "RIVEREXT"

    Public Function DeleteElementsByName(ByVal pGraphContainer As IGraphicsContainer, ByVal sName As String)
        'this function will delete elements from the Graphic container with a given name
        Try
            pGraphContainer.Reset()
            Dim pElement As IElement = pGraphContainer.Next
            Do Until pElement Is Nothing
                Dim pElementProps As IElementProperties = pElement
                If UCase(pElementProps.Name) = UCase(sName) Then
                    pGraphContainer.DeleteElement(pElement)
                    ' Restart the enumeration after each delete rather than continue in a changed
                    ' container. The loop ends only after a full pass finds no name that matches,
                    ' ignoring case.
                    pGraphContainer.Reset()
                End If
                pElement = pGraphContainer.Next
            Loop
        Catch ex As Exception
            ' Errors are shown, not rethrown.
            MsgBox(ex.Message, MsgBoxStyle.Information, "DeleteElementsByName")
        End Try
    End Function

    Public Function SetElementName(ByVal pElement As IElement, ByVal sName As String)
        'this function will set the name of an element
        On Error GoTo errHandler

        Dim pElementProps As IElementProperties = pElement
        pElementProps.Name = sName
        Exit Function
errHandler:
        ' Errors are shown, not rethrown, and the element keeps its old name.
        MsgBox("error" + Err.Description)

    End Function

#Region "misc function"
    Public Function StringParser(ByVal strIn As String, _
                                 ByVal strToken As String, _
                                 ByRef strArray() As String) As Integer
        'this function split a string with a given token and return the result in an array of string.
        Dim col = New Collection
        Dim intLenIn As Integer
        Dim intLenStr As Integer

        Dim strWork As String   'strWork is the remaining part of strIn
        Dim nLoc As Integer     'location of first char of strToken in strWork
        Dim i As Integer
        Dim temp As String


        intLenStr = Len(strToken)
        If col.Count > 0 Then
            For i = col.Count To 1
                col.Remove(i)
            Next
        End If

        i = 0

        'Remove strToken at the begining of strIn
        'starToken is first char that is not strToken
        strWork = strIn
        ' Each leading token adds an empty element, so ",a" gives "" and "a". strToken must not be
        ' empty.
        Do While Mid(strWork, 1, intLenStr) = strToken
            i = i + 1
            col.Add("", i)
            strWork = Right(strWork, Len(strWork) - intLenStr)
        Loop

        'Find the first strToken in our remaining strWork
        nLoc = InStr(strWork, strToken)
        Do While nLoc > 0
            'we found a new strToken add the stuff before as element 1 to collection
            i = i + 1
            intLenIn = Len(strIn)
            temp = Mid(strWork, 1, nLoc - 1)
            col.Add(temp, i)
            'remove the item and strToken from strIn
            strWork = Mid(strWork, nLoc + intLenStr, intLenIn - (nLoc + intLenStr - 1))
            'find the next strToken
            nLoc = InStr(strWork, strToken)
        Loop

        'Add the last string to the Collection(it will not have a trailing strToken)
        i += 1
        ' The remainder is always added. An empty input gives one empty element, and a trailing
        ' token gives a final empty one. For example, "a,b,,c" with "," gives "a", "b", "" and
        ' "c".
        col.Add(strWork, i)

        ReDim strArray(i - 1)
        For nLoc = 1 To i
            strArray(nLoc - 1) = col(nLoc)
        Next

        ' The return value equals the element count. strArray is zero-based, indexed from 0 to
        ' count minus 1.
        StringParser = i

        col = Nothing
    End Function


    Public Function ApErrorHandler(ByVal lErrNumber As Long, ByVal sSource As String, Optional ByVal sErrMsg As String = "", Optional ByVal bRaise As Boolean = True) As ApError
        '   DESCRIPTION:    Handles Error Management.  VB Errors will be
        '                   effectively converted into ApErrors
        '*****************************************************************
        ApErrorHandler = New ApError
        With ApErrorHandler
            .Number = lErrNumber
            .Description = sErrMsg
            .Source = sSource
        End With
        'if requested, raise the error from the VB Error Object
        If bRaise Then
            ' vbObjectError offsets the number into the range for object errors. With bRaise True
            ' the raise leaves the function, so the ApError is only returned when bRaise is False.
            Err.Raise(vbObjectError + lErrNumber, sSource, sErrMsg)
        End If
    End Function

    ''' <summary>
    ''' Delineate watershed based on snapped point or pour point of an aggregated watershed
    ''' </summary>
    ''' <param name="app">The running application interface.</param>
    ''' <param name="workspace">A workspace interface.</param>
    ''' <param name="pointGeom">A IGeometry interface. The input is a point, and the output is a point that snapped on the stream.</param>
    ''' <param name="flowDirGeo">A IGeoDataset interface.</param>
    ''' <param name="streamGeo">A IGeoDataset interface.</param>
    ''' <param name="catchmentFC">A IFeatureClass interface.</param>
    ''' <param name="adjCatchmentFC">A IFeatureClass interface.</param>
    ''' <param name="catGridIDFieldName">A string value.</param>
    ''' <param name="adjCatGridIDFieldName">A string value.</param>
    ''' <param name="snapCells">An integer value.</param>
    ''' <returns>The watershed geometry</returns>
    ''' <remarks></remarks>
    Public Function WatershedDelineate(ByVal app As ESRI.ArcGIS.Framework.IApplication, _
                                       ByVal workspace As ESRI.ArcGIS.Geodatabase.IWorkspace, _
                                       ByRef pointGeom As ESRI.ArcGIS.Geometry.IGeometry, _
                                       ByVal flowDirGeo As ESRI.ArcGIS.Geodatabase.IGeoDataset, _
                                       ByVal streamGeo As ESRI.ArcGIS.Geodatabase.IGeoDataset, _
                                       ByVal catchmentFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                       ByVal adjCatchmentFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                       ByVal catGridIDFieldName As String, _
                                       ByVal adjCatGridIDFieldName As String, _
                                       ByVal snapCells As Integer) As IGeometry

        Dim pRasterAnalyzEnv As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
        Dim pDelineator As dCollection
        Dim pFeature As IFeature
        Dim pCursor As IFeatureCursor
        Dim bIsOnCatchment As Boolean
        Dim sErrMsg As String
        Dim pSpatialFilter As ISpatialFilter
        Dim pTmpGeom As IGeometry
        Dim pExtentEnv As IEnvelope
        Dim cellsize As Object
        Dim pGeoProps As IRasterProps
        Dim snapDist As Double

        Try
            ' flowDirGeo must be a raster. Otherwise this returns Nothing and the catchment branch
            ' fails on SetExtent.
            pRasterAnalyzEnv = SetNewDefaultEnvironment(flowDirGeo)

            pSpatialFilter = New SpatialFilter
            With pSpatialFilter
                .Geometry = pointGeom
                .GeometryField = catchmentFC.ShapeFieldName
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End With

            pCursor = catchmentFC.Search(pSpatialFilter, False)

            pFeature = pCursor.NextFeature
            If pFeature Is Nothing Then
                bIsOnCatchment = False
            Else
                bIsOnCatchment = True
            End If

            ' A point inside a pre-delineated catchment limits the analysis extent to that
            ' catchment's envelope and enables snapping. Only the first intersecting catchment is
            ' used.
            If bIsOnCatchment Then
                pGeoProps = CType(flowDirGeo, IRasterProps)
                ' The snap distance is the mean cell size times snapCells. For example, 30 by 30
                ' cells with snapCells 5 give 150 map units.
                cellsize = (pGeoProps.MeanCellSize.X + pGeoProps.MeanCellSize.Y) / 2
                snapDist = cellsize * snapCells
                pExtentEnv = pFeature.Extent.Envelope
                pRasterAnalyzEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pExtentEnv, flowDirGeo)
                pRasterAnalyzEnv.SetAsNewDefaultEnvironment()
                ' pointGeom is passed to a ByRef IPoint parameter, so after the call it holds the
                ' snapped point.
                pDelineator = WshDelineateFromPointAndAggWsh(workspace, flowDirGeo, streamGeo, pointGeom, app, catchmentFC, adjCatchmentFC, catGridIDFieldName, adjCatGridIDFieldName, snapDist)

            Else
                ' Outside any catchment, the full flow direction extent is applied again and no
                ' snap distance is passed.
                pRasterAnalyzEnv = SetNewDefaultEnvironment(flowDirGeo)
                pDelineator = WshDelineateFromPoint(workspace, flowDirGeo, streamGeo, pointGeom, app, 0)
            End If

            If pDelineator Is Nothing Then
                sErrMsg = "Problem delineating watershed!"
                Throw New ApplicationException(sErrMsg)
            End If

            ' Both branches must return the watershed under the key PourWSh.
            pTmpGeom = pDelineator.GetValue("PourWSh")
            If pTmpGeom Is Nothing Then
                sErrMsg = "No delineated watershed returned!"
                Throw New ApplicationException(sErrMsg)
            End If

            WatershedDelineate = pTmpGeom

        Catch ex As Exception
            WatershedDelineate = Nothing
            Throw ex
        Finally
            If pCursor IsNot Nothing Then
                ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            ' Reset the environment in every case, including after an error.
            If pRasterAnalyzEnv IsNot Nothing Then
                pRasterAnalyzEnv.Reset()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Set New Default Environment based on a given Geodataset
    ''' </summary>
    ''' <param name="pGeoGrid">A IGeodataset object.</param>
    ''' <returns>A IRasterAnalysisEnvironment object</returns>
    ''' <remarks></remarks>
    Public Shared Function SetNewDefaultEnvironment(ByVal pGeoGrid As IGeoDataset) As IRasterAnalysisEnvironment
        'this function will set a new spatial environment based on the given input geodataset
        On Error GoTo errHandler

        ' This returns Nothing for any input that is not a raster, and the error handler also
        ' returns Nothing, so callers must check the result.
        If (TypeOf pGeoGrid Is IRaster) = False Then Exit Function

        Dim pRasterAnalysisEnv As IRasterAnalysisEnvironment
        Dim pGeoProps As IRasterProps
        pRasterAnalysisEnv = New RasterAnalysis
        pGeoProps = pGeoGrid

        Dim cellSize As Object
        ' Only the X cell size is used. A zero value leaves the cell size setting at its default.
        cellSize = pGeoProps.MeanCellSize.X
        If cellSize <> 0 Then
            pRasterAnalysisEnv.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, cellSize)
        End If

        Dim pWorkspace As IWorkspace
        pWorkspace = GetTempRasterWorkspace()
        ' When the temp directory cannot be opened, the output workspace is left unchanged.
        If Not pWorkspace Is Nothing Then
            pRasterAnalysisEnv.OutWorkspace = pWorkspace
        End If

        If Not pGeoProps.Extent Is Nothing Then
            pRasterAnalysisEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pGeoProps.Extent)
        End If

        If Not pGeoProps.SpatialReference Is Nothing Then
            pRasterAnalysisEnv.OutSpatialReference = pGeoProps.SpatialReference
        End If

        ' This makes the environment the default for Spatial Analyst operators created afterwards,
        ' so it must run before those operators are built.
        pRasterAnalysisEnv.SetAsNewDefaultEnvironment()
        SetNewDefaultEnvironment = pRasterAnalysisEnv
        Exit Function
errHandler:
        SetNewDefaultEnvironment = Nothing
    End Function
    ''' <summary>
    ''' Returns the workspace of temp directory in local disk.
    ''' </summary>
    ''' <returns>A IRasterWorkspace object.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetTempRasterWorkspace() As IRasterWorkspace
        Dim pWorkspace As IWorkspace
        Dim sTempPath As String
        Dim pRasterWorkspaceFactory As IWorkspaceFactory
        Try
            ' Any failure is swallowed and the function returns Nothing.
            sTempPath = System.IO.Path.GetTempPath

            ' Instantiate a RasterWorkspaceFactor in order to open the workspace at the specified path
            pRasterWorkspaceFactory = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory
            pWorkspace = pRasterWorkspaceFactory.OpenFromFile(sTempPath, 0)
            GetTempRasterWorkspace = pWorkspace

        Catch ex As Exception

        End Try

    End Function

    Public Function WshDelineateFromPointAndAggWsh(ByVal pWS As IWorkspace, ByVal pGeoFlowDir As IGeoDataset, _
                                                    ByVal pGeoStreamGrid As IGeoDataset, _
                                                    ByRef pPoint As IPoint, _
                                                    ByVal pApp As IMxApplication, _
                                                    ByVal pWshFC As IFeatureClass, _
                                                    ByVal pAggWshFC As IFeatureClass, _
                                                   ByVal sWshIDFld As String, _
                                                    ByVal sAggWshIDFld As String, ByVal dSnapDist As Double) As dCollection

        '   DESCRIPTION:    Delineate watershed for selected point based on pre-delineated
        '                   watershed. For pre-delineated watershed, it is easier just to match
        '                   the ID of the delineated watershed to the ID of the pre-delineated
        '                   watershed. But not every delineated watershed has a pre-delineated
        '                   watershed with same ID, then need to match extent and location to
        '                   delineated watershed.
        ' PARAMETERS:       - pWS - workspace
        '                   - pGeoFlowDir - pre-defined flow direction layer
        '                   - pGeoStreamGrid - stream grid the point is snapped to
        '                   - pPoint - selected point geometry
        '                   - pApp - active application
        '                   - pWshFC - pre-defined watershed feature class
        '                   - pAggWshFC - aggregated watershed feature class
        '                   - sWshIDFld - the ID field name for the pre-delineated watershed feature class
        '                   - sAggWshIDFld - the ID field name for the aggregated watershed feature class
        '                   - dSnapDist - snap distance, 0 for no snapping
        '*************************************************************************************

        Dim pReturnWshGeom As IArea
        Dim pAggPointDS As IDataset
        Dim pAggPolyDS As IDataset
        Dim pConversionOp As ESRI.ArcGIS.GeoAnalyst.IConversionOp
        Dim pExtractionOp As IExtractionOp
        Dim pHydrologyOp As IHydrologyOp
        Dim pGeoPourWsh As IGeoDataset
        Dim pAggPointFC As IFeatureClass
        Dim pAggWshPolyFC As IFeatureClass
        Dim pApUtilsGen As ApFramework9.ApUtilsGen
        Dim pDelineateFromPointAndAggWsh As dCollection
        Dim pCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pCursor2 As IFeatureCursor
        Dim pFeature2 As IFeature
        Dim pFeatureCopy2 As IFeature
        Dim pGeo2 As IGeometry

        Dim pQFilter As IQueryFilter
        Dim pTmpGeom As IGeometry
        Dim pPntGeom2 As IGeometry
        Dim pTemValidGeom As IGeometry
        Dim pRelOp As IRelationalOperator

        Dim iSnapOK As Integer

        Dim sngOriginX, sngOriginY, sngUnits, sngNewUnits As Double

        Dim pTempPolySR As ISpatialReference

        Dim pTopoOp As ITopologicalOperator2
        Dim pTempPolyTopoOp As ITopologicalOperator2

        Try

            pExtractionOp = New ESRI.ArcGIS.SpatialAnalyst.RasterExtractionOp

            Dim pReturnPointGeom As IPoint 'will be the pourpoint
            'Snap the point to the stream grid if a snap distance is given
            If dSnapDist = 0 Then
                pReturnPointGeom = pPoint
            Else
                pReturnPointGeom = SnapToGrid(pPoint, pGeoStreamGrid, dSnapDist, pWS, CType(pApp, ESRI.ArcGIS.Framework.IApplication), iSnapOK)
            End If
            ' pPoint is ByRef, so the caller gets the snapped location back.
            pPoint = pReturnPointGeom


            Dim pPntCol As IPointCollection
            pPntCol = New ESRI.ArcGIS.Geometry.Multipoint
            pPntCol.AddPoint(pReturnPointGeom)

            'Now delineate the watershed
            Dim pGeoPtGrid As IGeoDataset

            ' The extracted grid holds values only at the pour point cell and serves as the source
            ' grid for Watershed.
            pGeoPtGrid = pExtractionOp.Points(pGeoFlowDir, pPntCol, True)
            pHydrologyOp = New ESRI.ArcGIS.SpatialAnalyst.RasterHydrologyOp
            pGeoPourWsh = pHydrologyOp.Watershed(pGeoFlowDir, pGeoPtGrid)

            'convert to feature class
            pConversionOp = New ESRI.ArcGIS.GeoAnalyst.RasterConversionOp
            'create watershed polygon feature from the pour watershed
            pApUtilsGen = New ApFramework9.ApUtilsGen

            'save WSH polygon temporarily to the workspace pWS
            pAggPolyDS = pApUtilsGen.GetDatasetByName(False, "", "", "PourWshTemp", esriDatasetType.esriDTFeatureClass, pWS)
            ' Remove any leftover dataset of this name before the conversion writes it. If it
            ' cannot be deleted, the function returns Nothing, which WatershedDelineate reports as
            ' a delineation problem.
            If Not pAggPolyDS Is Nothing Then
                If pAggPolyDS.CanDelete Then
                    pAggPolyDS.Delete()
                Else
                    WshDelineateFromPointAndAggWsh = Nothing
                    Exit Function
                End If
            End If

            pAggPolyDS = pConversionOp.RasterDataToPolygonFeatureData(pGeoPourWsh, pWS, "PourWshTemp", False)
            pAggWshPolyFC = pAggPolyDS

            'create watershed pour point feature from the pour watershed
            'save WSH pour point temporarily to the workspace pWS
            pAggPointDS = pApUtilsGen.GetDatasetByName(False, "", "", "PourPntTemp", esriDatasetType.esriDTFeatureClass, pWS)
            ' The same rule applies to the pour point dataset.
            If Not pAggPointDS Is Nothing Then
                If pAggPointDS.CanDelete Then
                    pAggPointDS.Delete()
                Else
                    WshDelineateFromPointAndAggWsh = Nothing
                    Exit Function
                End If
            End If

            pAggPointDS = pConversionOp.RasterDataToPointFeatureData(pGeoPtGrid, pWS, "PourPntTemp")
            pAggPointFC = pAggPointDS

            pDelineateFromPointAndAggWsh = New dCollection

            'Make sure to include all merging polygon input(when they cross the stream more
            'than once)to form pour watershed
            'Find the aggregated id fields
            Dim intGridCodeFC As Integer
            intGridCodeFC = pAggWshPolyFC.FindField("GRIDCODE")
            Dim intCounter As Long
            Dim lngGridCode As Long
            pCursor2 = pAggWshPolyFC.Search(Nothing, False)
            pFeature2 = pCursor2.NextFeature
            intCounter = 1
            ' All polygons from the conversion are unioned into the first feature's shape. The
            ' shape is only changed in memory and never stored, so the temporary class stays as
            ' converted.
            Do Until pFeature2 Is Nothing
                pGeo2 = pFeature2.ShapeCopy
                If intCounter = 1 Then
                    pPntGeom2 = pGeo2
                    pFeatureCopy2 = pFeature2
                Else
                    pTopoOp = pFeatureCopy2.ShapeCopy
                    pPntGeom2 = pTopoOp.Union(pGeo2)
                End If
                intCounter = intCounter + 1
                pFeatureCopy2.Shape = pPntGeom2
                pFeature2 = pCursor2.NextFeature
            Loop
            If Not pCursor2 Is Nothing Then
                ReleaseComObject(pCursor2)
                pCursor2 = Nothing
            End If

            pQFilter = New QueryFilter
            ' If the conversion produced no polygon, pFeatureCopy2 is Nothing here and the error
            ' path returns Nothing.
            lngGridCode = pFeatureCopy2.Value(intGridCodeFC)
            ' The polygon class is read through GRIDCODE and the point class through GRID_CODE.
            ' Each name belongs to its own conversion output, so they are not interchangeable. The
            ' shared value ties the pour point to its watershed.
            pQFilter.WhereClause = "GRID_CODE = " & lngGridCode & ""
            pCursor = pAggPointFC.Search(pQFilter, False)
            pFeature = pCursor.NextFeature
            If Not pFeature Is Nothing Then
                ' iSnapOK is only set by SnapToGrid. With a snap distance of 0 it stays 0, so the
                ' plain delineated watershed is returned without merging with the pre-delineated
                ' catchments.
                If iSnapOK = 1 Then
                    pRelOp = pFeatureCopy2.ShapeCopy
                    pTemValidGeom = MergePolyFeature(pWshFC, pAggWshFC, pFeatureCopy2, pFeature, sWshIDFld, sAggWshIDFld)
                    If pTemValidGeom Is Nothing Then
                        pTemValidGeom = pFeatureCopy2.ShapeCopy
                    End If
                    ' When the merge adds nothing, the geometry is used as it is and the precision
                    ' change is skipped.
                    If Not pRelOp.Equals(pTemValidGeom) Then
                        pTempPolySR = pTemValidGeom.SpatialReference
                        Call pTempPolySR.GetFalseOriginAndUnits(sngOriginX, sngOriginY, sngUnits)

                        ' Coarsen the spatial reference resolution 250 times, but never below 1,
                        ' so vertices the union left close together can snap during Simplify. For
                        ' example, units of 1,000,000 become 4,000, and units of 100 would give
                        ' 0.4 and are raised to 1.
                        sngNewUnits = sngUnits / 250
                        If sngNewUnits < 1 Then
                            sngNewUnits = 1
                        End If
                        Call pTempPolySR.SetFalseOriginAndUnits(sngOriginX, sngOriginY, sngNewUnits)

                        pTempPolyTopoOp = pTemValidGeom

                        pReturnWshGeom = CType(pTempPolyTopoOp, IArea)
                        ' Clearing IsKnownSimple makes Simplify do the work instead of trusting
                        ' the flag.
                        pTempPolyTopoOp.IsKnownSimple = False

                        pTempPolyTopoOp.Simplify()

                        ' A second pass runs only when the first Simplify did not leave the
                        ' polygon simple.
                        If Not pTempPolyTopoOp.IsKnownSimple Then
                            pTempPolyTopoOp.Simplify()
                        End If
                        ' Restore the original false origin and units so the geometry keeps its
                        ' full precision after simplification.
                        Call pTempPolySR.SetFalseOriginAndUnits(sngOriginX, sngOriginY, sngUnits)
                    Else
                        pTempPolyTopoOp = pTemValidGeom
                    End If

                Else
                    pTemValidGeom = pFeatureCopy2.ShapeCopy
                    pTempPolyTopoOp = pTemValidGeom
                End If
                If Not pTemValidGeom Is Nothing Then
                    pDelineateFromPointAndAggWsh.SetValue(pTempPolyTopoOp, "PourWSh")
                End If
            End If

            pCursor2 = Nothing

            If Not pCursor Is Nothing Then
                ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            ' Every pour point is written to the same key, so PourPnt holds the last one read.
            pCursor = pAggPointFC.Search(Nothing, False)
            pFeature2 = pCursor.NextFeature

            Do Until pFeature2 Is Nothing
                pTmpGeom = pFeature2.ShapeCopy
                pDelineateFromPointAndAggWsh.SetValue(pTmpGeom, "PourPnt")

                pFeature2 = pCursor.NextFeature
            Loop

            WshDelineateFromPointAndAggWsh = pDelineateFromPointAndAggWsh

        Catch ex As Exception
            WshDelineateFromPointAndAggWsh = Nothing
            ' Errors are shown in a message box and not rethrown, so callers see only the Nothing
            ' result.
            MsgBox(ex.ToString, , "WshDelineateFromPointAndAggWsh")
        Finally


            If Not pCursor Is Nothing Then
                ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            If Not pCursor2 Is Nothing Then
                ReleaseComObject(pCursor2)
                pCursor2 = Nothing
            End If

            pDelineateFromPointAndAggWsh = Nothing

            ' Temporary datasets are dropped here. The results above are shape copies taken before
            ' this point.
            If pAggPolyDS IsNot Nothing Then
                If pAggPolyDS.CanDelete = True Then
                    pAggPolyDS.Delete()
                End If
            End If
            If pAggPointDS IsNot Nothing Then
                If pAggPointDS.CanDelete = True Then
                    pAggPointDS.Delete()
                End If
            End If


        End Try

    End Function

    Public Function MergePolyFeature(ByVal pWshFC As IFeatureClass, ByVal pAggWshFC As IFeatureClass, ByVal pFeature As IFeature, ByVal pFeaturePnt As IFeature, ByVal sWshIDFld As String, ByVal sAggWshIDFld As String) As IGeometry
        '   DESCRIPTION:    Function to go to the source watershed layer and
        '                   find the original polygon the pour point falls in.
        '                   Then return the merged geometry if the aggregated layer
        '                   has a polygon with the same ID as that original polygon.
        'PARAMETERS:        - pWshFC - source watershed Feature class
        '                   - pAggWshFC - aggregated watershed Feature class
        '                   - pFeature - polygon feature which has the same boundary as the aggregation watershed
        '                   - pFeaturePnt - pour point feature
        '***********************************************************************
        On Error GoTo errHandler

        Dim lngOriginalID As Long
        Dim pSpatialFilter As ISpatialFilter = New SpatialFilter
        Dim pPourPnt As IPoint = pFeaturePnt.ShapeCopy
        With pSpatialFilter
            .Geometry = pFeaturePnt.ShapeCopy
            .GeometryField = pWshFC.ShapeFieldName
            ' Within needs the pour point inside a source catchment. A point on a boundary finds
            ' none, and the function returns Nothing.
            .SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
        End With
        Dim pCursor3 As IFeatureCursor
        pCursor3 = pWshFC.Search(pSpatialFilter, False)

        Dim pTopoOp As ITopologicalOperator2
        Dim pTmpGeom3 As IGeometry
        Dim pReturnGeom As IGeometry
        Dim pFeature1 As IFeature
        Dim WshIDfld As Integer

        pFeature1 = pCursor3.NextFeature
        ReleaseComObject(pCursor3)
        pCursor3 = Nothing
        If pFeature1 Is Nothing Then
            MergePolyFeature = Nothing
            Exit Function
        Else
            WshIDfld = pWshFC.FindField(sWshIDFld)
            ' A null ID leaves lngOriginalID at 0, so the search below looks for ID 0. Only the
            ' first source catchment found is used.
            If Not IsDBNull(pFeature1.Value(WshIDfld)) Then
                lngOriginalID = pFeature1.Value(WshIDfld)
            End If
        End If

        Dim pQuryFilter As IQueryFilter = New QueryFilter
        ' The ID is written without quotes, so the aggregated ID field must be numeric.
        pQuryFilter.WhereClause = sAggWshIDFld & " = " & lngOriginalID & ""

        Dim AggAWshIDfld As Integer
        pCursor3 = pAggWshFC.Search(pQuryFilter, False)

        Dim pFeature2 As IFeature
        pFeature2 = pCursor3.NextFeature
        ReleaseComObject(pCursor3)
        pCursor3 = Nothing
        AggAWshIDfld = pAggWshFC.FindField(sAggWshIDFld)


        ' When an aggregated catchment matches, its shape is unioned with the delineated polygon.
        ' Without a match, a copy of the delineated polygon is returned.
        If Not pFeature2 Is Nothing Then
            pTmpGeom3 = pFeature.ShapeCopy
            pTopoOp = pFeature2.ShapeCopy
            pReturnGeom = pTopoOp.Union(pTmpGeom3)
            MergePolyFeature = pReturnGeom
        Else
            MergePolyFeature = pFeature.ShapeCopy
        End If

        Exit Function
' Errors are reported in a message box and the function returns Nothing.
errHandler:
        If Not pCursor3 Is Nothing Then
            ReleaseComObject(pCursor3)
            pCursor3 = Nothing
        End If
        MsgBox("error" + Err.Description)

    End Function

#End Region


End Class

End Namespace
