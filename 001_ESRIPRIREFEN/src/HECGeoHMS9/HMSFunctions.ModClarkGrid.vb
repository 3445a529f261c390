Namespace HECGeoHMS9
Partial Public Class HMSFunctions : Inherits ApFunctions

#Region "ModClark Grid Cells"

    ''' <summary>
    ''' HRAP: a polar stereographic grid on a sphere of 6371.2 km, true at 60°N, its y axis along
    ''' 105°W, with cells of 4.7625 km at 60°N and the north pole at HRAP (401, 1601).
    ''' </summary>
    Private Const HRAP_EARTHRADIUS As Double = 6371200.0
    Private Const HRAP_POLEX As Double = 401.0
    Private Const HRAP_POLEY As Double = 1601.0
    Private Const HRAP_STDLONGITUDE As Double = -105.0

    ''' <summary>
    ''' Builds the cells of the standard hydrologic grid (SHG) over an extent: squares of the
    ''' configured size (GridCellProcess/CellSize) laid from the grid's origin point, in the
    ''' extent's spatial reference. Each cell has CELL_ID (1, 2, ...), CELL_X and CELL_Y (its
    ''' column and row counted from the origin: floor((x - origin x) / size)) and CELL_Area (km²).
    ''' The cells go into a new feature class in place of the grid layer's, which is returned.
    ''' </summary>
    Public Function ModClarkMakeSHGGrid(ByVal originPoint As ESRI.ArcGIS.Geometry.IPoint, ByVal extent As ESRI.ArcGIS.Geometry.IEnvelope, ByVal gridLayer As ApFramework9.ApLayer, ByVal app As ESRI.ArcGIS.Framework.IApplication) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim cellSize As Double = Val(ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GridCellProcess", "CellSize", ""))
        If cellSize <= 0 Then
            Throw New ApplicationException("Please specify the cell size of the Modclark grid in the XML and try again")
        End If
        Dim gridFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = NewGridCellClass(gridLayer, extent.SpatialReference)
        Dim cellID As Integer = 0
        For column As Long = Math.Floor((extent.XMin - originPoint.X) / cellSize) To Math.Ceiling((extent.XMax - originPoint.X) / cellSize) - 1
            For row As Long = Math.Floor((extent.YMin - originPoint.Y) / cellSize) To Math.Ceiling((extent.YMax - originPoint.Y) / cellSize) - 1
                Dim x As Double = originPoint.X + column * cellSize
                Dim y As Double = originPoint.Y + row * cellSize
                cellID = cellID + 1
                AddGridCell(gridFC, gridLayer, extent.SpatialReference, cellID, column, row, _
                            New Double() {x, y, x, y + cellSize, x + cellSize, y + cellSize, x + cellSize, y})
            Next
        Next
        Return gridFC
    End Function

    ''' <summary>
    ''' Builds the HRAP cells over an extent, in the extent's spatial reference: the HRAP columns
    ''' and rows that the extent's corners and edge midpoints fall in, each cell's corners taken from
    ''' HRAP to latitude and longitude and projected. CELL_X and CELL_Y are the HRAP column and row
    ''' (the HRAP coordinates of the cell's lower left corner), CELL_Area its area in km². The cells
    ''' go into a new feature class in place of the grid layer's, which is returned.
    ''' </summary>
    Public Function ModClarkMakeHRAPGrid(ByVal extent As ESRI.ArcGIS.Geometry.IEnvelope, ByVal gridLayer As ApFramework9.ApLayer, ByVal app As ESRI.ArcGIS.Framework.IApplication, ByVal map As ESRI.ArcGIS.Carto.IMap) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pSREnv As New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironment
        Dim latLong As ESRI.ArcGIS.Geometry.ISpatialReference = pSREnv.CreateGeographicCoordinateSystem(ESRI.ArcGIS.Geometry.esriSRGeoCSType.esriSRGeoCS_NAD1983)
        Dim xMin As Double = Double.MaxValue, yMin As Double = Double.MaxValue
        Dim xMax As Double = Double.MinValue, yMax As Double = Double.MinValue
        For Each x As Double In New Double() {extent.XMin, (extent.XMin + extent.XMax) / 2, extent.XMax}
            For Each y As Double In New Double() {extent.YMin, (extent.YMin + extent.YMax) / 2, extent.YMax}
                Dim pPoint As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.Point
                pPoint.PutCoords(x, y)
                pPoint.SpatialReference = extent.SpatialReference
                pPoint.Project(latLong)
                Dim hrapX As Double, hrapY As Double
                LatLongToHRAP(pPoint.Y, pPoint.X, hrapX, hrapY)
                xMin = Math.Min(xMin, hrapX) : xMax = Math.Max(xMax, hrapX)
                yMin = Math.Min(yMin, hrapY) : yMax = Math.Max(yMax, hrapY)
            Next
        Next

        Dim gridFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = NewGridCellClass(gridLayer, extent.SpatialReference)
        Dim cellID As Integer = 0
        For column As Long = Math.Floor(xMin) To Math.Floor(xMax)
            For row As Long = Math.Floor(yMin) To Math.Floor(yMax)
                ' The corners in HRAP, clockwise from the lower left, projected.
                Dim corners As New List(Of Double)
                For Each corner As Double() In New Double()() {New Double() {column, row}, New Double() {column, row + 1}, New Double() {column + 1, row + 1}, New Double() {column + 1, row}}
                    Dim lat As Double, lon As Double
                    HRAPToLatLong(corner(0), corner(1), lat, lon)
                    Dim pPoint As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.Point
                    pPoint.PutCoords(lon, lat)
                    pPoint.SpatialReference = latLong
                    pPoint.Project(extent.SpatialReference)
                    corners.Add(pPoint.X)
                    corners.Add(pPoint.Y)
                Next
                cellID = cellID + 1
                AddGridCell(gridFC, gridLayer, extent.SpatialReference, cellID, column, row, corners.ToArray)
            Next
        Next
        Return gridFC
    End Function

    ''' <summary>HRAP coordinates of a latitude and longitude (degrees, west negative).</summary>
    Private Shared Sub LatLongToHRAP(ByVal lat As Double, ByVal lon As Double, ByRef hrapX As Double, ByRef hrapY As Double)
        Dim toRad As Double = Math.PI / 180
        Dim r As Double = HRAP_EARTHRADIUS / HMSConfig.HRAP_CELLSIZE * Math.Cos(lat * toRad) * (1 + Math.Sin(60 * toRad)) / (1 + Math.Sin(lat * toRad))
        hrapX = HRAP_POLEX + r * Math.Sin((lon - HRAP_STDLONGITUDE) * toRad)
        hrapY = HRAP_POLEY - r * Math.Cos((lon - HRAP_STDLONGITUDE) * toRad)
    End Sub

    ''' <summary>Latitude and longitude (degrees, west negative) of HRAP coordinates.</summary>
    Private Shared Sub HRAPToLatLong(ByVal hrapX As Double, ByVal hrapY As Double, ByRef lat As Double, ByRef lon As Double)
        Dim toDeg As Double = 180 / Math.PI
        Dim dx As Double = hrapX - HRAP_POLEX, dy As Double = hrapY - HRAP_POLEY
        Dim r As Double = Math.Sqrt(dx * dx + dy * dy)
        lon = HRAP_STDLONGITUDE + Math.Atan2(dx, -dy) * toDeg
        lat = 90 - 2 * Math.Atan(r * HMSConfig.HRAP_CELLSIZE / (HRAP_EARTHRADIUS * (1 + Math.Sin(60 / toDeg)))) * toDeg
    End Sub

    ''' <summary>
    ''' A new polygon feature class for grid cells in the spatial reference given, named as the grid
    ''' layer and in the workspace of the feature class the framework gave it (which it replaces),
    ''' with the layer's CELL_ID, CELL_Area, CELL_X and CELL_Y fields.
    ''' </summary>
    Private Function NewGridCellClass(ByVal gridLayer As ApFramework9.ApLayer, ByVal spatialReference As ESRI.ArcGIS.Geometry.ISpatialReference) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pLayer As ESRI.ArcGIS.Carto.IFeatureLayer = gridLayer.pLayer
        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset = pLayer.FeatureClass
        Dim pFWS As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = pDataset.Workspace
        If pDataset.CanDelete Then pDataset.Delete()

        Dim pFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit = New ESRI.ArcGIS.Geodatabase.FieldsClass
        Dim pFieldEdit As ESRI.ArcGIS.Geodatabase.IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass
        pFieldEdit.Name = "OBJECTID"
        pFieldEdit.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID
        pFieldsEdit.AddField(pFieldEdit)
        Dim pGeometryDefEdit As ESRI.ArcGIS.Geodatabase.IGeometryDefEdit = New ESRI.ArcGIS.Geodatabase.GeometryDefClass
        pGeometryDefEdit.GeometryType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
        pGeometryDefEdit.SpatialReference = spatialReference
        pFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass
        pFieldEdit.Name = "Shape"
        pFieldEdit.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry
        pFieldEdit.GeometryDef = pGeometryDefEdit
        pFieldsEdit.AddField(pFieldEdit)
        For Each tag As String In New String() {"CELL_ID", "CELL_Area", "CELL_X", "CELL_Y"}
            pFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass
            pFieldEdit.Name = gridLayer.Fields.GetApFieldByTagName(tag).Name
            pFieldEdit.Type = IIf(tag = "CELL_ID", ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            pFieldsEdit.AddField(pFieldEdit)
        Next
        Return pFWS.CreateFeatureClass(gridLayer.Name, pFieldsEdit, Nothing, Nothing, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, "Shape", "")
    End Function

    ''' <summary>Stores one grid cell: its ring (x, y pairs, closed here) and its ID, column, row and area in km².</summary>
    Private Sub AddGridCell(ByVal gridFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal gridLayer As ApFramework9.ApLayer, ByVal spatialReference As ESRI.ArcGIS.Geometry.ISpatialReference, _
                            ByVal cellID As Integer, ByVal column As Long, ByVal row As Long, ByVal ring() As Double)
        Dim pPolygon As ESRI.ArcGIS.Geometry.IPointCollection = New ESRI.ArcGIS.Geometry.Polygon
        For i As Integer = 0 To ring.Length Step 2
            Dim pPoint As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.Point
            pPoint.PutCoords(ring(i Mod ring.Length), ring((i + 1) Mod ring.Length))
            pPolygon.AddPoint(pPoint)
        Next
        CType(pPolygon, ESRI.ArcGIS.Geometry.IGeometry).SpatialReference = spatialReference
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature = gridFC.CreateFeature
        pFeature.Shape = pPolygon
        pFeature.Value(gridFC.FindField(gridLayer.Fields.GetApFieldByTagName("CELL_ID").Name)) = cellID
        pFeature.Value(gridFC.FindField(gridLayer.Fields.GetApFieldByTagName("CELL_X").Name)) = column
        pFeature.Value(gridFC.FindField(gridLayer.Fields.GetApFieldByTagName("CELL_Y").Name)) = row
        pFeature.Value(gridFC.FindField(gridLayer.Fields.GetApFieldByTagName("CELL_Area").Name)) = CType(pPolygon, ESRI.ArcGIS.Geometry.IArea).Area / 1000000.0
        pFeature.Store()
    End Sub

#End Region

#Region "Intersect Feature Classes"

    ''' <summary>
    ''' The pieces where the features of two polygon layers overlap, in a new feature class of the
    ''' workspace (an earlier one of that name is replaced) in the first layer's spatial reference.
    ''' Each piece keeps the fields of the feature it came from in either layer (the first layer's
    ''' where both have one). Pieces no larger than a square of the xy tolerance, slivers of the
    ''' overlay, are left out.
    ''' </summary>
    Public Function IntersectFeatureClasses(ByVal inputLayer As ESRI.ArcGIS.Carto.IFeatureLayer, ByVal overlayLayer As ESRI.ArcGIS.Carto.IFeatureLayer, ByVal workspace As ESRI.ArcGIS.Geodatabase.IWorkspace, _
                                            ByVal outName As String, ByVal xyTolerance As Double) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pInputFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = inputLayer.FeatureClass
        Dim pOverlayFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = overlayLayer.FeatureClass
        Dim pSR As ESRI.ArcGIS.Geometry.ISpatialReference = CType(pInputFC, ESRI.ArcGIS.Geodatabase.IGeoDataset).SpatialReference
        Dim pFWS As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = workspace
        Dim pOld As ESRI.ArcGIS.Geodatabase.IDataset = OpenFeatureClass(pFWS, outName)
        If pOld IsNot Nothing AndAlso pOld.CanDelete Then pOld.Delete()

        Dim pFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit = New ESRI.ArcGIS.Geodatabase.FieldsClass
        Dim pGeometryDefEdit As ESRI.ArcGIS.Geodatabase.IGeometryDefEdit = New ESRI.ArcGIS.Geodatabase.GeometryDefClass
        pGeometryDefEdit.GeometryType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
        pGeometryDefEdit.SpatialReference = pSR
        Dim pFieldEdit As ESRI.ArcGIS.Geodatabase.IFieldEdit = New ESRI.ArcGIS.Geodatabase.FieldClass
        pFieldEdit.Name = "Shape"
        pFieldEdit.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry
        pFieldEdit.GeometryDef = pGeometryDefEdit
        pFieldsEdit.AddField(pFieldEdit)
        For Each pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass In New ESRI.ArcGIS.Geodatabase.IFeatureClass() {pInputFC, pOverlayFC}
            For i As Integer = 0 To pFC.Fields.FieldCount - 1
                If IsAttributeField(pFC.Fields.Field(i)) AndAlso pFieldsEdit.FindField(pFC.Fields.Field(i).Name) < 0 Then
                    pFieldsEdit.AddField(CType(pFC.Fields.Field(i), ESRI.ArcGIS.esriSystem.IClone).Clone)
                End If
            Next
        Next
        Dim pOutFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = pFWS.CreateFeatureClass(outName, pFieldsEdit, Nothing, Nothing, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, "Shape", "")

        Dim pInputCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = pInputFC.Search(Nothing, False)
        Dim pInputFeature As ESRI.ArcGIS.Geodatabase.IFeature = pInputCursor.NextFeature
        Do Until pInputFeature Is Nothing
            Dim pShape As ESRI.ArcGIS.Geometry.IGeometry = pInputFeature.ShapeCopy
            Dim pFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            pFilter.Geometry = pShape
            pFilter.GeometryField = pOverlayFC.ShapeFieldName
            pFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
            Dim pOverlayCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = pOverlayFC.Search(pFilter, False)
            Dim pOverlayFeature As ESRI.ArcGIS.Geodatabase.IFeature = pOverlayCursor.NextFeature
            Do Until pOverlayFeature Is Nothing
                Dim pOther As ESRI.ArcGIS.Geometry.IGeometry = pOverlayFeature.ShapeCopy
                pOther.Project(pSR)
                Dim pPiece As ESRI.ArcGIS.Geometry.IGeometry = CType(pShape, ESRI.ArcGIS.Geometry.ITopologicalOperator).Intersect(pOther, ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry2Dimension)
                If Not pPiece.IsEmpty AndAlso CType(pPiece, ESRI.ArcGIS.Geometry.IArea).Area > xyTolerance * xyTolerance Then
                    Dim pOutFeature As ESRI.ArcGIS.Geodatabase.IFeature = pOutFC.CreateFeature
                    pOutFeature.Shape = pPiece
                    ' The overlay's values go in first, so that the input's win where both have the field.
                    For Each pFeature As ESRI.ArcGIS.Geodatabase.IFeature In New ESRI.ArcGIS.Geodatabase.IFeature() {pOverlayFeature, pInputFeature}
                        For i As Integer = 0 To pFeature.Fields.FieldCount - 1
                            If IsAttributeField(pFeature.Fields.Field(i)) Then pOutFeature.Value(pOutFC.FindField(pFeature.Fields.Field(i).Name)) = pFeature.Value(i)
                        Next
                    Next
                    pOutFeature.Store()
                End If
                pOverlayFeature = pOverlayCursor.NextFeature
            Loop
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pOverlayCursor)
            pInputFeature = pInputCursor.NextFeature
        Loop
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pInputCursor)
        Return pOutFC
    End Function

    ''' <summary>A field the intersect carries over: not the object ID, the shape or the shape's length and area.</summary>
    Private Shared Function IsAttributeField(ByVal pField As ESRI.ArcGIS.Geodatabase.IField) As Boolean
        Return pField.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID AndAlso pField.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry _
            AndAlso UCase(pField.Name) <> "SHAPE_LENGTH" AndAlso UCase(pField.Name) <> "SHAPE_AREA"
    End Function

#End Region

End Class
End Namespace
