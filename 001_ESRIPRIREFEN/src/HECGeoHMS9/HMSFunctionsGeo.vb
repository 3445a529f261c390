' Builds a raster mask from a single geometry and uses it to clip a raster. ConvertGeometryToGrid
' writes the geometry as the only feature of a temporary shapefile made by CreateShapefile. It
' converts that shapefile to a GRID in the temp raster workspace and then deletes the shapefile.
' ExtractByPolygonConOp narrows the default raster analysis extent to the geometry's envelope and
' builds that grid. It then keeps the input raster's values only where the grid has data, and
' restores the previous environment afterwards.
Imports System.IO
Imports ESRI.PRIREFEN.ApHydro

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Utility

Imports System.Windows.Forms
Imports ESRI.PRIREFEN.HECGeoHMS9.HMSConfig
Namespace HECGeoHMS9
Partial Public Class HMSFunctions : Inherits ApFunctions
    '''<summary>
    '''Convert input geometry to a temporary grid raster
    '''</summary>
    Public Shared Function ConvertGeometryToGrid(ByVal path As String, ByVal geometry As ESRI.ArcGIS.Geometry.IGeometry, ByRef exMessage As String) As ESRI.ArcGIS.Geodatabase.IRaster
        ' Declared outside Try so that the Catch block can delete a shapefile left behind by a
        ' later failure.
        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset = Nothing
        Dim tempFileName As String = ""
        Try
            Dim pWorkspace, pTempWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
            Dim pFeatureClassDesc As IFeatureClassDescriptor
            Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
            ' GetTempFileName creates a zero-byte file in the temp folder. Only its base name is
            ' used, as a unique shapefile name inside path; the file is deleted at the end.
            tempFileName = IO.Path.GetTempFileName
            Dim shapeFilePath As String = IO.Path.GetFileNameWithoutExtension(tempFileName)
            pFeatureClass = CreateShapefile(path, shapeFilePath, geometry)
            pDataset = pFeatureClass
            pWorkspace = pDataset.Workspace

            pTempWorkspace = GetTempRasterWorkspace()

            pFeature = pFeatureClass.CreateFeature
            pFeature.Shape = geometry

            ' The feature's ID of 1 becomes the value of every cell it covers, because the
            ' descriptor below reads cell values from that field.
            Dim fieldID As Long = pFeatureClass.FindField("ID")
            pFeature.Value(fieldID) = 1
            pFeature.Store()

            pFeatureClassDesc = New ESRI.ArcGIS.GeoAnalyst.FeatureClassDescriptorClass
            pFeatureClassDesc.Create(pFeatureClass, Nothing, "ID")

            Dim pConversionOp As IConversionOp
            pConversionOp = New RasterConversionOp
            Dim pRasterDs As IRasterDataset
            ' A fresh temp name is used for the output grid, which stays in the temp raster
            ' workspace. Its temp file stays too, so the grid's name is not handed out again.
            shapeFilePath = IO.Path.GetFileNameWithoutExtension(IO.Path.GetTempFileName)
            pRasterDs = pConversionOp.ToRasterDataset(pFeatureClassDesc, "GRID", pTempWorkspace, shapeFilePath)
            Dim pGeoDs As IGeoDataset = pRasterDs.CreateDefaultRaster

            ' The shapefile is only input to the conversion, so it is deleted once the grid
            ' exists.
            If pDataset.CanDelete Then pDataset.Delete()
            Return pGeoDs
        Catch ex As Exception
            ' The function then returns Nothing. The shapefile, if it was created, is removed, and
            ' any failure of that delete is ignored so exMessage keeps the first error.
            exMessage = ex.ToString
            Try
                If pDataset IsNot Nothing AndAlso pDataset.CanDelete Then pDataset.Delete()
            Catch
            End Try
        Finally
            If tempFileName <> "" Then IO.File.Delete(tempFileName)
        End Try
    End Function

    ''' <summary>
    ''' Creates an empty feature class named shapeName in the shapefile folder path. Its only
    ''' defined field, SHAPE, takes its geometry type and spatial reference from geometry. Any error
    ''' is swallowed and Nothing is returned, so ConvertGeometryToGrid then fails on the null
    ''' feature class and reports that exception instead.
    ''' </summary>
    Public Shared Function CreateShapefile(ByVal path As String, ByVal shapeName As String, ByVal geometry As ESRI.ArcGIS.Geometry.IGeometry) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Try
            Dim pWorkspaceFactory As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory
            pWorkspaceFactory = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory
            Dim pFeatureWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
            pFeatureWorkspace = pWorkspaceFactory.OpenFromFile(path, 0)
            Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
            Dim pFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit
            pFields = New ESRI.ArcGIS.Geodatabase.FieldsClass
            pFieldsEdit = pFields
            Dim pField As ESRI.ArcGIS.Geodatabase.IField
            Dim pFieldEdit As ESRI.ArcGIS.Geodatabase.IFieldEdit
            pField = New ESRI.ArcGIS.Geodatabase.FieldClass
            pFieldEdit = pField
            pFieldEdit.Name = "SHAPE"
            pFieldEdit.Type = esriFieldType.esriFieldTypeGeometry
            Dim pGeometryDef As ESRI.ArcGIS.Geodatabase.IGeometryDef
            Dim pGeometryDefEdit As ESRI.ArcGIS.Geodatabase.IGeometryDefEdit
            pGeometryDef = New ESRI.ArcGIS.Geodatabase.GeometryDefClass
            pGeometryDefEdit = pGeometryDef
            With pGeometryDefEdit
                .GeometryType = geometry.GeometryType
                .SpatialReference = geometry.SpatialReference
            End With
            pFieldEdit.GeometryDef = pGeometryDef

            pFieldsEdit.AddField(pField)

            Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
            pFC = pFeatureWorkspace.CreateFeatureClass(shapeName, pFields, Nothing, Nothing, esriFeatureType.esriFTSimple, "SHAPE", "")
            Return pFC
        Catch ex As Exception
        End Try

    End Function
    Public Shared Function ExtractByPolygonConOp(ByVal inGeo As IGeoDataset, ByVal inGeometry As IGeometry, ByVal shapePath As String, ByRef exMessage As String) As IGeoDataset
        Dim pEnv As IRasterAnalysisEnvironment
        Try
            ' Making this environment the default lets operators created afterwards, including the
            ' conversion inside ConvertGeometryToGrid, work within the geometry's envelope.
            pEnv = SetNewDefaultEnvironment(inGeo)
            pEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, inGeometry.Envelope, inGeo)
            pEnv.SetAsNewDefaultEnvironment()

            Dim pCondOp As IConditionalOp
            pCondOp = New RasterConditionalOp
            Dim pSRaster As ESRI.ArcGIS.Geodatabase.IRaster
            Dim pInGeo As IGeoDataset

            pSRaster = ConvertGeometryToGrid(shapePath, inGeometry, exMessage)
            ' Any non-empty exMessage counts as failure, so callers must pass it in empty.
            If exMessage <> "" Then
                Return Nothing
            End If
            ' Con with no false raster keeps inGeo's value where the mask cell is non-zero, which
            ' is the 1 written from the feature's ID, and gives NoData elsewhere. This clips the
            ' raster to the geometry.
            pInGeo = pCondOp.Con(pSRaster, inGeo)
            Return pInGeo
        Catch ex As Exception
            exMessage = ex.ToString
        Finally
            ' Runs on every path, including the early return of Nothing, so the narrowed extent
            ' never stays the default.
            pEnv.RestoreToPreviousDefaultEnvironment()
        End Try

    End Function
End Class
End Namespace
