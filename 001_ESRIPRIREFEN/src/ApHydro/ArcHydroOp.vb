Namespace ApHydro

    ''' <summary>
    ''' Hydrologic operations on the terrain grids.
    ''' </summary>
    Public Class ArcHydroOp

        ''' <summary>Row and column steps of the D8 flow directions 1 (east) to 128 (north-east).</summary>
        Private Shared ReadOnly Directions As Integer() = {1, 2, 4, 8, 16, 32, 64, 128}
        ''' <summary>
        ''' Each index of RowSteps and ColumnSteps matches the same index of Directions. Rows count
        ''' down from the grid's top edge, so a positive row step goes south. For example, code 2
        ''' (index 1) moves one row down and one column right, which is south-east.
        ''' </summary>
        Private Shared ReadOnly RowSteps As Integer() = {0, 1, 1, 1, 0, -1, -1, -1}
        Private Shared ReadOnly ColumnSteps As Integer() = {1, 1, 0, -1, -1, -1, 0, 1}

        ''' <summary>
        ''' For each drainage area (the selected ones, else all), the longest path along the
        ''' flow-direction grid from a cell of the area to the area's outlet cell, written as a
        ''' LongestFlowPath feature that replaces the area's earlier one: HYDROID a new ID, DRAINID
        ''' the area's HYDROID, LONGESTFL its length and LENGTHDOWN the flow length from the outlet
        ''' on to where the grid's flow ends. Errors come back in exMessage.
        ''' </summary>
        Public Shared Sub ComputeLongestFlowpath(ByVal apLayers As ApFramework9.ApLayers, ByVal debug As Integer, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel,
                                                 ByVal messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String, ByVal extra As Object)
            ' Created before the Try so that the Catch can still close the edit session.
            Dim gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            Try
                Dim flowDirection As ESRI.ArcGIS.Carto.IRasterLayer = apLayers.GetApLayerByTagName("FlowDirGrid").pLayer
                Dim areaLayer As ApFramework9.ApLayer = apLayers.GetApLayerByTagName("DrainageArea")
                Dim areaClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = CType(areaLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
                Dim pathLayer As ApFramework9.ApLayer = apLayers.GetApLayerByTagName("LongestFlowPath")
                Dim pathClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = CType(pathLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
                ' Field indexes are refreshed against the actual classes before they are read.
                ' areaHydroID is then used directly as the column index into each area row.
                areaLayer.Fields.UpdateFieldsIndex(areaClass)
                pathLayer.Fields.UpdateFieldsIndex(pathClass)
                Dim areaHydroID As Integer = areaLayer.Fields.GetApFieldByTagName("HYDROID").index
                Dim drainIDName As String = pathLayer.Fields.GetApFieldByTagName("DRAINID").Name

                ' The grid's directions, cell by cell (0 where there is no data).
                Dim props As ESRI.ArcGIS.DataSourcesRaster.IRasterProps = flowDirection.Raster
                ' Only the X cell size is read. Cells are taken as square, so rows also step by
                ' this size in Y.
                Dim size As Double = props.MeanCellSize.X
                ' The extent's upper-left corner anchors row 0 and column 0 for every cell-center
                ' computation below.
                Dim left As Double = props.Extent.XMin, top As Double = props.Extent.YMax
                ' Holds Height rows by Width columns, read once and shared by every area.
                Dim codes(props.Height - 1, props.Width - 1) As Integer
                For r As Integer = 0 To props.Height - 1
                    For c As Integer = 0 To props.Width - 1
                        Dim noData As String = ""
                        ' Each cell is sampled at its center, and the noData text is not used
                        ' further. Any value that is not one of the eight direction codes later
                        ' stops the flow at that cell.
                        codes(r, c) = CInt(RasterHelper.GetCellValue(CellCenter(left, top, size, r, c), flowDirection, noData))
                    Next
                Next

                Dim idGenerator As ApUniqueIDMgr.IApUIDGen = New ApUniqueIDMgr.ApUIDGen
                Dim workspace As ESRI.ArcGIS.Geodatabase.IWorkspace = CType(pathClass, ESRI.ArcGIS.Geodatabase.IDataset).Workspace
                ' With nothing selected, every area of the class is selected by ID and processed.
                Dim selection As ESRI.ArcGIS.Geodatabase.ISelectionSet = CType(areaLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureSelection).SelectionSet
                If selection.Count = 0 Then selection = areaClass.Select(Nothing, ESRI.ArcGIS.Geodatabase.esriSelectionType.esriSelectionTypeIDSet, ESRI.ArcGIS.Geodatabase.esriSelectionOption.esriSelectionOptionNormal, Nothing)
                Dim areas As ESRI.ArcGIS.Geodatabase.ICursor = Nothing
                selection.Search(Nothing, False, areas)
                ' All path edits below happen inside this session, and it is closed on both the
                ' normal and the error exit.
                gpUtilities.SetupEditSession(pathClass)
                messages.AddMessage("Computing longest flowpath..")
                Dim area As ESRI.ArcGIS.Geodatabase.IFeature = areas.NextRow
                Do While Not area Is Nothing
                    ' Cancellation is checked once per area, before that area's work. The message
                    ' it leaves makes the cleanup call get True.
                    If Not trackcancel Is Nothing AndAlso Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        Exit Do
                    End If
                    Dim drainID As Object = area.Value(areaHydroID)
                    ' The inside mask and the lengths are rebuilt over the whole grid for each
                    ' area, so the cost is rows times columns per area.
                    Dim inside As Boolean(,) = CellsInside(area.ShapeCopy, left, top, size, props.Height, props.Width)
                    Dim length As Double(,) = LengthsToOutlet(codes, inside, size)
                    Dim startRow As Integer = -1, startColumn As Integer = -1
                    For r As Integer = 0 To props.Height - 1
                        For c As Integer = 0 To props.Width - 1
                            ' The start is the inside cell with the greatest length. The strict
                            ' comparison keeps the first such cell in row-major order on ties.
                            If inside(r, c) AndAlso (startRow < 0 OrElse length(r, c) > length(startRow, startColumn)) Then startRow = r : startColumn = c
                        Next
                    Next
                    ' An area is skipped when no cell center lies inside it, when every length is
                    ' 0 (for example, each cell's flow leaves the area at once), or when its
                    ' HYDROID is null.
                    If startRow >= 0 AndAlso length(startRow, startColumn) > 0 AndAlso Not IsDBNull(drainID) Then
                        Dim path As New ESRI.ArcGIS.Geometry.Polyline
                        Dim points As ESRI.ArcGIS.Geometry.IPointCollection = path
                        Dim r As Integer = startRow, c As Integer = startColumn
                        Dim lengthDown As Double = 0
                        Dim steps As Integer = 0
                        Do
                            ' Vertices come only from inside cells, so the polyline follows the
                            ' area's part of the flow.
                            If inside(r, c) Then points.AddPoint(CellCenter(left, top, size, r, c))
                            Dim nextRow As Integer, nextColumn As Integer, stepLength As Double
                            If Not Downstream(codes, r, c, size, nextRow, nextColumn, stepLength) Then Exit Do
                            ' A step counts toward LENGTHDOWN when either end lies outside the
                            ' area. For example, 3 inside steps to the outlet, 1 step out and 2
                            ' more outside steps give 3 counted steps.
                            If Not inside(r, c) OrElse Not inside(nextRow, nextColumn) Then lengthDown += stepLength
                            r = nextRow : c = nextColumn
                            steps += 1
                        Loop While steps <= codes.Length
                        Dim filter As New ESRI.ArcGIS.Geodatabase.QueryFilter
                        ' Val turns the ID into a number, so the clause compares numerically. The
                        ' area's earlier path is removed before the new one is stored.
                        filter.WhereClause = drainIDName & " = " & Val(drainID)
                        CType(pathClass, ESRI.ArcGIS.Geodatabase.ITable).DeleteSearchedRows(filter)
                        Dim feature As ESRI.ArcGIS.Geodatabase.IFeature = pathClass.CreateFeature
                        feature.Shape = path
                        feature.Value(pathClass.FindField(pathLayer.Fields.GetApFieldByTagName("HYDROID").Name)) = idGenerator.GetNextID(workspace, "HYDROID", 1)
                        feature.Value(pathClass.FindField(drainIDName)) = drainID
                        ' For a flow that stays inside until it leaves, this equals the start
                        ' cell's value from LengthsToOutlet. For example, one straight and two
                        ' diagonal steps on 10-unit cells give about 38.28.
                        feature.Value(pathClass.FindField(pathLayer.Fields.GetApFieldByTagName("LONGESTFL").Name)) = path.Length
                        feature.Value(pathClass.FindField(pathLayer.Fields.GetApFieldByTagName("LENGTHDOWN").Name)) = lengthDown
                        feature.Store()
                    End If
                    area = areas.NextRow
                Loop
                ' True only when a message was set, which here means a cancellation.
                gpUtilities.CleanupEditSession(exMessage <> "")
            Catch ex As Exception
                exMessage = ex.Message
                ' Any exception ends the whole run. Its message is kept and the session is closed
                ' with True.
                gpUtilities.CleanupEditSession(True)
            End Try
        End Sub

        Private Shared Function CellCenter(ByVal left As Double, ByVal top As Double, ByVal size As Double, ByVal row As Integer, ByVal column As Integer) As ESRI.ArcGIS.Geometry.IPoint
            Dim center As New ESRI.ArcGIS.Geometry.Point
            ' Centers sit half a cell in from the corner. For example, left 100, top 500, size 10,
            ' row 2, column 3 gives (135, 475).
            center.PutCoords(left + (column + 0.5) * size, top - (row + 0.5) * size)
            Return center
        End Function

        ''' <summary>Which cells have their center inside the area.</summary>
        Private Shared Function CellsInside(ByVal shape As ESRI.ArcGIS.Geometry.IGeometry, ByVal left As Double, ByVal top As Double, ByVal size As Double, ByVal rows As Integer, ByVal columns As Integer) As Boolean(,)
            Dim inside(rows - 1, columns - 1) As Boolean
            Dim relation As ESRI.ArcGIS.Geometry.IRelationalOperator = shape
            For r As Integer = 0 To rows - 1
                For c As Integer = 0 To columns - 1
                    ' A cell cut by the boundary counts only when its center is inside the shape.
                    inside(r, c) = relation.Contains(CellCenter(left, top, size, r, c))
                Next
            Next
            Return inside
        End Function

        ''' <summary>The cell a cell's flow goes to, and the length of that step; False where the flow ends or leaves the grid.</summary>
        Private Shared Function Downstream(ByVal codes As Integer(,), ByVal row As Integer, ByVal column As Integer, ByVal size As Double,
                                           ByRef nextRow As Integer, ByRef nextColumn As Integer, ByRef stepLength As Double) As Boolean
            ' Codes outside the table (0, no data, or a sum such as 3) give -1, so the flow ends
            ' there.
            Dim direction As Integer = Array.IndexOf(Directions, codes(row, column))
            If direction < 0 Then Return False
            nextRow = row + RowSteps(direction)
            nextColumn = column + ColumnSteps(direction)
            ' Diagonal steps are size times the square root of 2, for example 14.142 for 10-unit
            ' cells.
            stepLength = If(RowSteps(direction) <> 0 AndAlso ColumnSteps(direction) <> 0, size * Math.Sqrt(2), size)
            ' nextRow and nextColumn are set even when False is returned, so callers must not use
            ' them then.
            Return nextRow >= 0 AndAlso nextColumn >= 0 AndAlso nextRow <= codes.GetUpperBound(0) AndAlso nextColumn <= codes.GetUpperBound(1)
        End Function

        ''' <summary>For each cell of the area, the flow length to the last cell of the area its flow passes.</summary>
        Private Shared Function LengthsToOutlet(ByVal codes As Integer(,), ByVal inside As Boolean(,), ByVal size As Double) As Double(,)
            ' Cells outside the area stay 0.
            Dim length(codes.GetUpperBound(0), codes.GetUpperBound(1)) As Double
            For r As Integer = 0 To codes.GetUpperBound(0)
                For c As Integer = 0 To codes.GetUpperBound(1)
                    If Not inside(r, c) Then Continue For
                    Dim total As Double = 0, row As Integer = r, column As Integer = c
                    ' At most cell-count plus one steps, so a loop of direction codes inside the
                    ' area yields a large but finite total.
                    For steps As Integer = 0 To codes.Length
                        Dim nextRow As Integer, nextColumn As Integer, stepLength As Double
                        ' OrElse keeps inside from being indexed when Downstream fails, which may
                        ' leave the next cell outside the grid. The last cell reached is the
                        ' area's outlet for this walk.
                        If Not Downstream(codes, row, column, size, nextRow, nextColumn, stepLength) OrElse Not inside(nextRow, nextColumn) Then Exit For
                        total += stepLength
                        row = nextRow : column = nextColumn
                    Next
                    ' For example, with A flowing to B, B to C, and C flowing out of the area, A
                    ' gets AB plus BC, B gets BC, and C gets 0.
                    length(r, c) = total
                Next
            Next
            Return length
        End Function

    End Class

End Namespace
