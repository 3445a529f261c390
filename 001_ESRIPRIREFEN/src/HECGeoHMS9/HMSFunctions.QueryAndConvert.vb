' Part of HMSFunctions that wraps ArcGIS geodatabase, geoprocessing and raster operations: running
' the Dissolve tool through ArcToolbox, getting the selected features of a layer, spatial queries,
' turning a raster into merged polygons, snapping points to raster cells, and reading aggregate
' values from tables. RasterToPolyShape calls RasterToPolyShapes, which calls
' RasterToPolyFeatureClass to build a temporary polygon feature class and deletes it afterwards.
' GetNextNodeID builds on SortValue. The only shared state is the K_MAXLoops limit on output-name
' retries. Failures are mostly swallowed and turned into a fallback return value such as Nothing,
' -1, -9999, nMissing or an error number, so callers must check results rather than expect
' exceptions.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports System.Runtime.InteropServices
Imports System.Math
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Utility
Imports ApFramework9

Namespace HECGeoHMS9
Partial Public Class HMSFunctions
    Inherits ApFunctions

    ''' <summary>
    ''' Bounds the name-retry loop in RasterToPolyFeatureClass; because the test is iter &lt;=
    ''' K_MAXLoops and iter is incremented after the test, the loop body can run up to 51 times.
    ''' </summary>
    Private Const K_MAXLoops As Integer = 50

#Region "The map layers,"


    ''' <summary>
    ''' Dissolves the feature class sInputName in pWSTemp on dissolveField into sdissolveName and
    ''' returns a new layer over the result. It returns Nothing when validation reports an error or
    ''' when any runtime error jumps to ErrHnd, so callers should check both the return value and
    ''' sMsg.
    ''' </summary>
    Public Function DissolveFeaturesGP(ByVal pApp As ESRI.ArcGIS.Framework.IApplication, ByVal sInputName As String, ByVal sdissolveName As String, ByVal pWSTemp As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal dissolveField As String, ByRef sMsg As String) As IFeatureLayer
        ' Any COM or runtime failure below skips straight to the end, so the function returns
        ' Nothing, and sMsg may still be empty if the failure came before a message was written.
        On Error GoTo ErrHnd
        Dim lErrore As Long = 0
        sMsg = ""
        Dim UIDAT As New UID
        UIDAT.Value = "esriGeoprocessingUI.ArcToolboxExtension"
        lErrore = 1
        Dim pArcToolboxEx As IArcToolboxExtension
        pArcToolboxEx = pApp.FindExtensionByCLSID(UIDAT)
        lErrore = 2
        Dim pArcToolbox As IArcToolbox
        pArcToolbox = pArcToolboxEx.ArcToolbox
        lErrore = 3
        Dim pGPTool As IGPTool
        ' The tool is looked up by its toolbox name string; if the extension is not loaded,
        ' pArcToolboxEx is Nothing and the next access raises an error that goes to ErrHnd.
        pGPTool = pArcToolbox.GetToolByNameString("Dissolve_management")
        lErrore = 4
        Dim pGPParameter As IGPParameter
        Dim pGPParameterEdit As IGPParameterEdit
        Dim pGPDataType As IGPDataType
        Dim pParameterArray As IArray
        Dim pGpMessagess As IGPMessages
        Dim pGPMessage As IGPMessage
        pParameterArray = pGPTool.ParameterInfo
        pGPParameter = pParameterArray.Element(0)
        pGPParameterEdit = pGPParameter
        pGPDataType = pGPParameter.DataType
        ' Parameters 0, 1 and 2 of Dissolve are input features, output feature class and dissolve
        ' field; the paths are built as workspace PathName, a backslash, then the dataset name, so
        ' both datasets must live directly in pWSTemp.
        pGPParameterEdit.Value = pGPDataType.CreateValue(pWSTemp.PathName & "\" & sInputName)
        pGPParameter = pParameterArray.Element(1)
        pGPParameterEdit = pGPParameter
        pGPDataType = pGPParameter.DataType
        pGPParameterEdit.Value = pGPDataType.CreateValue(pWSTemp.PathName & "\" & sdissolveName)
        pGPParameter = pParameterArray.Element(2)
        pGPParameterEdit = pGPParameter
        pGPDataType = pGPParameter.DataType
        pGPParameterEdit.Value = pGPDataType.CreateValue(dissolveField)
        lErrore = 5

        ' Validation is checked before execution so a bad field or an existing output is reported
        ' through sMsg without running the tool; only the first message is inspected.
        pGpMessagess = pGPTool.Validate(pParameterArray, True, Nothing)
        pGPMessage = pGpMessagess.GetMessage(0)
        If Not pGPMessage Is Nothing AndAlso pGPMessage.ErrorCode <> 0 Then
            sMsg = "Could not dissolve the Polygon: " & pGPMessage.Description & "."
        Else
            lErrore = 6

            ' Execution errors only set sMsg; the code still goes on to open the output, so a
            ' failed run usually ends in ErrHnd when the dataset cannot be found.
            pGPTool.Execute(pParameterArray, Nothing, Nothing, pGpMessagess)
            lErrore = 7

            pGPMessage = pGpMessagess.GetMessage(0)
            If Not pGPMessage Is Nothing Then
                If pGPMessage.ErrorCode <> 0 Then
                    sMsg = "Could not dissolve the Polygon: " & pGPMessage.Description & "."
                End If
            End If
            lErrore = 8

            Dim pApUtils As New ApUtilsGen
            Dim pDataset As IGeoDataset
            ' The dissolved output is opened by name from the same temporary workspace, which ties
            ' the result to sdissolveName being written there by the tool.
            pDataset = pApUtils.GetDatasetByName(0, "", "", sdissolveName, esriDatasetType.esriDTFeatureClass, pWSTemp)
            Dim pFeatureLayer As IFeatureLayer = New FeatureLayer()
            pFeatureLayer.FeatureClass = pDataset
            pGPTool = Nothing
            Return pFeatureLayer
        End If
' Reached both on errors and when validation failed; either way the function returns its default
' value, Nothing.
ErrHnd:
    End Function

    'Expand the layer
    Public Function ExpandLayer(ByVal layer As ESRI.ArcGIS.Carto.ILayer, ByVal isExpand As Boolean)

        Dim legendInfo As ILegendInfo
        Dim legGroup As ILegendGroup
        ' The layer must implement ILegendInfo or this cast throws, and no error handling is
        ' present; only the first legend group is changed, and its Visible flag is what shows or
        ' hides the layer's legend entries in the table of contents.
        legendInfo = layer
        legGroup = legendInfo.LegendGroup(0)
        legGroup.Visible = isExpand
    End Function

    Public Function GetSelectionFeatureLayer(ByVal pFeatureLayer As IFeatureLayer, ByRef pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor, ByRef lSelCount As Long, Optional ByRef pSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet = Nothing, Optional ByRef selectedAll As Boolean = False) As Long
        '------------------------------------------------------------------------------
        'Procedure   : GetSelectionFeatureLayer
        'Purpose     : Gets the selected features in the feature layer. If there are no
        '            : selected features then it returns all the features in the feature
        '            : layer. If an ISelectionSet is passed by reference, then the
        '            : function returns the selection set.
        '------------------------------------------------------------------------------
        On Error GoTo ErrHnd:
        Dim pFeatureClass As IFeatureClass
        pFeatureClass = pFeatureLayer.FeatureClass
        Dim pTable As ITable
        Dim pFeatureSel As IFeatureSelection
        'Get the current selection
        pFeatureSel = pFeatureLayer
        ' The selection set is taken before the count check so that, when features are selected,
        ' the caller gets the layer's own selection back through pSelectionSet.
        pSelectionSet = pFeatureSel.SelectionSet
        If (pSelectionSet.Count = 0) Then
            Dim pScratchWSF As IScratchWorkspaceFactory
            Dim pWorkspace As IWorkspace
            pScratchWSF = New ScratchWorkspaceFactory
            pWorkspace = pScratchWSF.DefaultScratchWorkspace
            ' With nothing selected, a selection of every feature (a Nothing filter) is built as
            ' an ID set in the default scratch workspace, so the cursor below walks all features
            ' of the class.
            pSelectionSet = pFeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, pWorkspace)
            pSelectionSet.Search(Nothing, False, pFeatureCursor)
            pTable = pFeatureClass
            ' In the select-all path the count comes from the table's RowCount rather than the
            ' selection set; selectedAll is only ever set to True, so a caller that passes True
            ' keeps True on the other path.
            lSelCount = pTable.RowCount(Nothing)
            selectedAll = True
        Else
            pSelectionSet.Search(Nothing, False, pFeatureCursor)
            lSelCount = pSelectionSet.Count
        End If

        ' The return value is 20003 when the class has no features at all, otherwise Err.Number,
        ' which is 0 when every step succeeded.
        If lSelCount = 0 Then
            GetSelectionFeatureLayer = 20003
        Else
            GetSelectionFeatureLayer = Err.Number
        End If
        Exit Function
        'Error handler
ErrHnd:
        ' Errors return their Err.Number, and pFeatureCursor and lSelCount may be left unset.
        GetSelectionFeatureLayer = Err.Number
    End Function
    Public Shared Function SpatialQuery(ByRef featureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByRef geometry As ESRI.ArcGIS.Geometry.IGeometry, ByVal SpatialRelation As ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum) As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        ' Returns a cursor of features that match the spatial criteria
        Dim pSpatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Dim pFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor

        ' Create a new spatial and search by shape
        Try
            pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass()
            With pSpatialFilter
                .Geometry = geometry
                .GeometryField = featureClass.ShapeFieldName
                .SpatialRel = SpatialRelation
            End With
            ' The cursor is non-recycling (False), so each fetched feature stays valid after the
            ' next one is read; any exception returns Nothing instead of throwing.
            pFCursor = featureClass.Search(pSpatialFilter, False)

            Return pFCursor
        Catch ex As Exception
            Return Nothing
        Finally
            pSpatialFilter = Nothing
        End Try
    End Function
    ' @param ESRI.ArcGIS.Geodatabase.IFeatureClass featureClass  --- feature class
    ' @param ESRI.ArcGIS.Geometry.IGeometry geometry --- geometry 
    ' @param ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum SpatialRelation --- spatRelation
    ' @param long featureCount --- count of features
    ' @return ESRI.ArcGIS.Geodatabase.IFeatureCursor
    Public Shared Function SpatialQuery(ByRef featureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByRef geometry As ESRI.ArcGIS.Geometry.IGeometry, ByVal SpatialRelation As ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum, ByRef featureCount As Long) As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        ' Returns a cursor of features that match the spatial criteria

        Dim pSpatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Dim pFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor

        Try
            pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass()
            With pSpatialFilter
                .Geometry = geometry
                .GeometryField = featureClass.ShapeFieldName
                .SpatialRel = SpatialRelation
            End With
            pFCursor = featureClass.Search(pSpatialFilter, False)

            ' The count is a second query with the same filter, separate from the cursor; if an
            ' exception occurs earlier, featureCount keeps the caller's value and Nothing is
            ' returned.
            featureCount = featureClass.FeatureCount(pSpatialFilter)
            Return pFCursor
        Catch ex As Exception
            Return Nothing

        Finally
            pSpatialFilter = Nothing
        End Try
    End Function

#End Region

#Region "Functions for Raster Query routines and othe map/spatial query routines from TR55 applicaiton"
    ''' <summary>
    ''' Converts the raster to a temporary polygon feature class, then builds a Hashtable that maps
    ''' each code value to the union of all polygons carrying that code. The temporary feature class
    ''' is deleted in the Finally block, so only the polygon copies survive.
    ''' </summary>
    Public Shared Function RasterToPolyShapes(ByVal pRasterPoly As IRaster, ByVal pWorkspace As IWorkspace, ByRef sName As String, _
ByVal weeding As Boolean) As System.Collections.Hashtable
        Dim HshResult As System.Collections.Hashtable

        Dim PolyNumber As Long
        Dim pDataset As IDataset
        Dim feat As IFeature
        Dim pPolyFeatClass As IFeatureClass
        Dim pFeatureCursor As IFeatureCursor
        Dim pField As IField

        Dim ThisPoly As IPolygon
        Dim pTopo As ITopologicalOperator
        Dim pFeatureCursorByAttributes As IFeatureCursor
        Dim feat2 As IFeature
        Dim pQueryFilter As IQueryFilter
        Dim sWhereClause As String

        Try
            ' Uses field index 3 when Fields.Field(3) gives an object, otherwise field 0; any
            ' exception in this block sets PolyNumber to -1, which switches to merging every
            ' feature into one polygon under key 0.
            pPolyFeatClass = RasterToPolyFeatureClass(pRasterPoly, pWorkspace, sName, weeding)
            pFeatureCursor = pPolyFeatClass.Search(Nothing, False)
            feat = pFeatureCursor.NextFeature
            ' When the class has no features, PolyNumber keeps its default 0 and feat is Nothing,
            ' so the second block returns an empty Hashtable.
            If Not feat Is Nothing Then
                If feat.Fields.Field(3) Is Nothing Then
                    PolyNumber = 0
                    pField = feat.Fields.Field(PolyNumber)
                Else
                    PolyNumber = 3
                    pField = feat.Fields.Field(PolyNumber)
                End If
            End If
        Catch ex As Exception
            PolyNumber = -1
        End Try

        Try
            HshResult = New System.Collections.Hashtable
            If PolyNumber < 0 Then
                ' In the -1 path, if the failure came before any feature was read, the loop does
                ' not run and key 0 maps to Nothing.
                While Not feat Is Nothing
                    If ThisPoly Is Nothing Then
                        ThisPoly = feat.ShapeCopy
                    Else
                        pTopo = feat.ShapeCopy
                        ThisPoly = pTopo.Union(ThisPoly)
                    End If
                    feat = pFeatureCursor.NextFeature
                End While
                HshResult.Add(0, ThisPoly)
            Else
                While Not feat Is Nothing
                    'if we don't have gathered all the information for this cell, we do it.
                    Dim pszCode As Long
                    pszCode = feat.Value(PolyNumber)

                    'area for pszCode cell;
                    ThisPoly = HshResult(pszCode)
                    If ThisPoly Is Nothing Then
                        ThisPoly = feat.ShapeCopy   're initializing the ThisPoly variable
                        ' The where clause is field name, equals sign, then the numeric code, for
                        ' example a code of 7 gives "Name=7"; the query returns every feature with
                        ' that code, including the current one, which is unioned with its own
                        ' copy.
                        sWhereClause = pField.Name & "=" & pszCode
                        pQueryFilter = New QueryFilter
                        pQueryFilter.WhereClause = sWhereClause
                        ' The previous per-code cursor is released before opening a new one so
                        ' that only one attribute cursor is held on the feature class at a time.
                        If Not pFeatureCursorByAttributes Is Nothing Then
                            Marshal.ReleaseComObject(pFeatureCursorByAttributes)
                            pFeatureCursorByAttributes = Nothing
                        End If
                        pFeatureCursorByAttributes = pPolyFeatClass.Search(pQueryFilter, False)
                        feat2 = pFeatureCursorByAttributes.NextFeature

                        While Not feat2 Is Nothing
                            pTopo = feat2.ShapeCopy
                            ThisPoly = pTopo.Union(ThisPoly)
                            feat2 = pFeatureCursorByAttributes.NextFeature
                        End While
                        HshResult.Add(pszCode, ThisPoly)
                    End If
                    feat = pFeatureCursor.NextFeature
                End While
            End If
        Catch ex As Exception
        Finally
            If Not pQueryFilter Is Nothing Then
                Marshal.ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
            End If
            If Not feat Is Nothing Then
                Marshal.ReleaseComObject(feat)
                feat = Nothing
            End If
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
            End If
            If Not pFeatureCursorByAttributes Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursorByAttributes)
            End If
            pFeatureCursor = Nothing
            ThisPoly = Nothing
            pTopo = Nothing
            pField = Nothing
            feat2 = Nothing
            pFeatureCursorByAttributes = Nothing
            ' The temporary feature class is deleted once its shapes have been copied out; any
            ' failure to delete or release it is ignored.
            pDataset = pPolyFeatClass
            Try
                If pDataset.CanDelete Then
                    pDataset.Delete()
                End If

                Marshal.ReleaseComObject(pPolyFeatClass)
                pPolyFeatClass = Nothing
            Catch ex As Exception
            End Try
        End Try

        Return HshResult
    End Function
    '-------------------------------------------------------------
    ' RasterToPolyShape   - returns Polygon based on values in first attribute column
    '
    ' PolyID returns the value for the attribute column.
    Public Shared Function RasterToPolyShape(ByVal pRasterPoly As IRaster, ByVal pWorkspace As IWorkspace, ByRef sName As String, ByVal weeding As Boolean, ByRef PolyID As Long) As IPolygon
        Dim HshByShape As System.Collections.Hashtable
        Dim HshIt As System.Collections.IDictionaryEnumerator

        Try
            ' Merges every per-code polygon from RasterToPolyShapes into a single polygon by
            ' repeated union.
            HshByShape = RasterToPolyShapes(pRasterPoly, pWorkspace, sName, weeding)
            HshIt = HshByShape.GetEnumerator

            While HshIt.MoveNext()
                ' Hashtable enumeration order is not defined, so with several codes PolyID ends as
                ' whichever key came last; with one code it is that code.
                PolyID = HshIt.Key
                Dim EachPoly As IPolygon = HshIt.Value
                ' An empty Hashtable leaves the result Nothing and PolyID unchanged.
                If RasterToPolyShape Is Nothing Then
                    RasterToPolyShape = EachPoly
                Else
                    Dim pTopo As ITopologicalOperator

                    pTopo = EachPoly
                    RasterToPolyShape = pTopo.Union(RasterToPolyShape)
                End If
            End While

        Catch exc As Exception
            ' Any failure gives PolyID -1 and a Nothing polygon.
            PolyID = -1
            RasterToPolyShape = Nothing

        Finally
            HshIt = Nothing
            HshByShape = Nothing
        End Try
    End Function

    '-------------------------------------------------------------------------------------------------
    '  RasterToPolyFeatureClass --- returns Polygon feature class based pRasterPoly
    Public Shared Function RasterToPolyFeatureClass(ByVal pRasterPoly As IRaster, ByVal pWorkspace As IWorkspace, ByVal sName As String, _
        ByVal weeding As Boolean) As IFeatureClass
        Dim pConversionOp As ESRI.ArcGIS.GeoAnalyst.IConversionOp
        Dim pDataset As IDataset
        Dim more As Boolean
        Dim iter As Integer
        Dim pFwS As IFeatureWorkspace

        ' sName is passed ByVal here, so name changes made during retries are not seen by the
        ' caller.
        pFwS = pWorkspace

        more = True
        iter = 0
        ' Frees the output name before conversion: an existing, deletable class is deleted and the
        ' name is kept; an existing class that cannot be deleted makes the loop append the
        ' iteration number and try again; a name that cannot be opened is taken as free.
        While more And iter <= K_MAXLoops
            iter = iter + 1
            Try
                pDataset = pFwS.OpenFeatureClass(sName)
            Catch ex As Exception
                pDataset = Nothing
            End Try
            If Not pDataset Is Nothing Then
                If pDataset.CanDelete() Then
                    Try
                        pDataset.Delete()
                        more = False
                        pDataset = Nothing
                    Catch ex As Exception
                        ' Suffixes accumulate, for example "poly" becomes "poly1" on the first
                        ' pass and "poly12" on the second.
                        sName = sName & CStr(iter)
                        pDataset = Nothing
                    End Try
                Else
                    sName = sName & CStr(iter)
                End If
            Else
                more = False
            End If
        End While

        Try
            pConversionOp = New ESRI.ArcGIS.GeoAnalyst.RasterConversionOp
            ' weeding is passed through as the conversion's weed option; the new feature class is
            ' written into pWorkspace under the final sName.
            pDataset = pConversionOp.RasterDataToPolygonFeatureData(pRasterPoly, pWorkspace, sName, weeding)
        Catch ex As Exception
        Finally
            If Not pConversionOp Is Nothing Then
                Marshal.ReleaseComObject(pConversionOp)
                pConversionOp = Nothing
            End If
            If Not pFwS Is Nothing Then
                pFwS = Nothing
            End If
        End Try

        ' If the conversion throws, the exception is swallowed and pDataset is returned as it
        ' stands, which is Nothing when the loop ended by deleting the old class or finding the
        ' name free.
        RasterToPolyFeatureClass = pDataset
    End Function

    ''' <summary>
    ''' Maps a point to the center of the raster cell it falls in, measuring columns from the
    ''' extent's XMin and rows upward from its YMin; returns Nothing on any failure.
    ''' </summary>
    Private Function SnapToCellCenter(ByVal pPoint As IPoint, ByVal pRaster As IRaster) As IPoint
        Dim pEnvelope As IEnvelope

        Dim pGeoDataset As IGeoDataset
        Dim CellWidth As Double
        Dim CellHeight As Double
        Dim XOriginal As Double
        Dim YOriginal As Double
        Dim NewX As Double
        Dim NewY As Double
        Dim RowNumber As Long
        Dim ColumnNumber As Long
        Dim pRasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps

        Try
            pGeoDataset = pRaster
            pRasterProps = pRaster
            CellWidth = pRasterProps.MeanCellSize.X
            CellHeight = pRasterProps.MeanCellSize.Y
            pEnvelope = pGeoDataset.Extent
            XOriginal = pEnvelope.XMin
            YOriginal = pEnvelope.YMin
            ' Fix truncates toward zero, so for XMin 100 and cell width 30, X 160 gives column 2
            ' and a center of 175; a point just left of XMin, such as X 90, also gives column 0
            ' and a center of 115.
            ColumnNumber = Fix((pPoint.X - XOriginal) / CellWidth)
            RowNumber = Fix((pPoint.Y - YOriginal) / CellHeight)
            NewX = XOriginal + (ColumnNumber + 0.5) * CellWidth
            NewY = YOriginal + (RowNumber + 0.5) * CellHeight
            SnapToCellCenter = New ESRI.ArcGIS.Geometry.Point
            SnapToCellCenter.X = NewX
            SnapToCellCenter.Y = NewY

        Catch ex As Exception
        Finally
            pGeoDataset = Nothing
            pRasterProps = Nothing
        End Try
    End Function

    'NOT NEEDED IN ARC 9.2
    Public Shared Function GetMeanCellSize(ByVal pRaster As IRaster) As Double
        Dim pRasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps
        Try
            pRasterProps = pRaster
            ' Averages the X and Y cell sizes, for example 30 and 10 give 20; any failure returns
            ' 0.
            GetMeanCellSize = (pRasterProps.MeanCellSize.X + pRasterProps.MeanCellSize.Y) / 2
        Catch ex As Exception
            GetMeanCellSize = 0
        Finally
            pRasterProps = Nothing
        End Try
    End Function


    Public Shared Function GetTableStat(ByVal pTable As ITable, ByVal sFields As String, ByVal nMissing As Integer, ByVal nOpType As Integer, ByVal sWhere As String) As Double
        'returns statistical values ( either average or maximum)as per the GIS data Model

        Dim i As Long
        Dim j As Long
        Dim strFields() As String
        Dim pDataset As IDataset
        Dim pFWSpace As IFeatureWorkspace
        Dim pQdef As IQueryDef
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim sOp As String
        Dim total As Double
        Dim StatValue As Double

        Try
            ' nOpType 1 is MAX, 2 is MIN, 3 is AVG, and any other value falls back to MAX.
            Select Case nOpType
                Case 1
                    sOp = "MAX"
                Case 2
                    sOp = "MIN"
                Case 3
                    sOp = "AVG"
                Case Else 'Default case to accomodate people with older databases
                    sOp = "MAX"
            End Select

            ' Each comma-separated field is wrapped in the aggregate, so "A,B" with AVG becomes
            ' "AVG(A),AVG(B)"; names are not trimmed, so spaces after commas are kept inside the
            ' parentheses.
            strFields = Split(sFields, ",", -1, CompareMethod.Text)
            j = UBound(strFields)
            For i = 0 To j
                If i = 0 Then
                    sFields = sOp & "(" & strFields(i) & ")"
                Else
                    sFields = sFields & "," & sOp & "(" & strFields(i) & ")"
                End If
            Next i

            pDataset = pTable
            pFWSpace = pDataset.Workspace
            ' The aggregate runs as a query definition on the table's own workspace, so the table
            ' must belong to a feature workspace.
            pQdef = pFWSpace.CreateQueryDef
            With pQdef
                .Tables = pDataset.Name
                .SubFields = sFields
                If (sWhere <> "") Then .WhereClause = sWhere
            End With
            pCursor = pQdef.Evaluate()

            'Evaluate Cursor.Next returns 3 items. So, we've got to loop thru the cursor.
            pRow = pCursor.NextRow
            ' For MIN or MAX the per-field aggregates are combined again, giving the smallest or
            ' largest value over all listed fields.
            If sOp = "MIN" Or sOp = "MAX" Then
                For i = 0 To j
                    If i = 0 Then
                        StatValue = pRow.Value(i)
                    Else
                        If sOp = "MIN" Then
                            StatValue = Min(StatValue, pRow.Value(i))
                        Else
                            StatValue = Max(StatValue, pRow.Value(i))
                        End If
                    End If
                Next i
            Else
                ' For AVG the per-field averages are averaged with equal weight, for example
                ' AVG(A)=2 and AVG(B)=4 give 3, regardless of how many rows fed each field.
                For i = 0 To j
                    StatValue = pRow.Value(i)
                    If i = 0 Then
                        total = StatValue
                    Else
                        total = total + StatValue
                    End If
                Next i
                StatValue = total / (j + 1)
            End If
            GetTableStat = StatValue

        Catch ex As Exception
            ' Any failure, such as an empty result row or a null aggregate that cannot convert to
            ' Double, returns nMissing.
            GetTableStat = nMissing
        Finally
            If Not pQdef Is Nothing Then
                Marshal.ReleaseComObject(pQdef)
            End If
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
            End If
            If Not pRow Is Nothing Then
                Marshal.ReleaseComObject(pRow)
            End If
            pQdef = Nothing
            pDataset = Nothing
            pFWSpace = Nothing
            pCursor = Nothing
            pRow = Nothing
        End Try
    End Function

    'Method to Sort a field in gdb table and Return the 1st value after sorting
    Public Shared Function SortValue(ByVal table As ESRI.ArcGIS.Geodatabase.ITable, ByVal fieldName As String, ByVal ascending As Boolean, ByVal queryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter)
        Dim pValueCursor As ICursor

        Try
            Dim pNextRow As ESRI.ArcGIS.Geodatabase.IRow
            Dim pTableSort As ITableSort
            pTableSort = New TableSort

            With pTableSort
                .Fields = fieldName
                .Ascending(fieldName) = ascending
                .QueryFilter = queryFilter
                .Table = table
            End With

            ' Sort must be called before Rows is read; passing Nothing runs it without a progress
            ' indicator.
            pTableSort.Sort(Nothing)

            pValueCursor = pTableSort.Rows

            pNextRow = pValueCursor.NextRow
            Dim fieldIndex As Long
            fieldIndex = table.FindField(fieldName)

            Dim firstValue As Object
            firstValue = pNextRow.Value(fieldIndex)

            If firstValue Is Nothing Then
                firstValue = -9999
            Else
                If Not IsNumeric(firstValue) Then
                    firstValue = -9999
                End If

            End If
            Return firstValue
        Catch
        Finally
            If Not pValueCursor Is Nothing Then
                Marshal.ReleaseComObject(pValueCursor)
                pValueCursor = Nothing
            End If
        End Try
    End Function

    Public Shared Function GetNextNodeID(ByVal pTable As ITable, ByVal FromNodeField As String, ByVal ToNodeField As String, ByVal nMissing As Integer) As Integer
        'Get the next available sequence number for the node table.

        Dim iFromNode As Integer
        Dim iToNode As Integer

        Try
            ' Sorting descending gives the largest value in each field; the result is the greater
            ' of the two plus one, for example from-node 12 and to-node 15 give 16.
            iFromNode = SortValue(pTable, FromNodeField, False, Nothing)
            ' A Nothing from SortValue converts to 0, so a table with no rows yields 1; two -9999
            ' values yield -9998.
            iToNode = SortValue(pTable, ToNodeField, False, Nothing)

            If (iFromNode > iToNode) Then
                Return iFromNode + 1
            Else
                Return iToNode + 1
            End If

        Catch
            ' Reached only when a value cannot be converted to Integer, for example one out of
            ' range, and then returns nMissing plus one.
            Return nMissing + 1
        End Try
    End Function


#End Region

End Class
End Namespace
