Namespace ApHydro

    ''' <summary>
    ''' Geodatabase helpers shared by the geoprocessing functions.
    ''' </summary>
    Public Class GDBHelper

        ''' <summary>The geoprocessing keyword of a field type ("TEXT", "LONG", …); exMessage tells of a type with none.</summary>
        Public Shared Function ReturnFieldTypeString(ByVal fieldType As ESRI.ArcGIS.Geodatabase.esriFieldType, ByRef exMessage As String) As String
            Select Case fieldType
                Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger : Return "SHORT"
                Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger : Return "LONG"
                Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle : Return "FLOAT"
                Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble : Return "DOUBLE"
                Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString : Return "TEXT"
                Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDate : Return "DATE"
            End Select
            exMessage = "The field type " & fieldType.ToString() & " cannot be added by geoprocessing."
            Return ""
        End Function

        ''' <summary>
        ''' Creates a feature class of the given shape type in a geodatabase or folder ("ENABLED" Z or
        ''' M make it Z- or M-aware). An existing class of that name is replaced when bOverwrite is
        ''' set, else returned as it is. Errors come back in exMessage with Nothing.
        ''' </summary>
        Public Shared Function CreateFeatureClassGP(ByVal location As String, ByVal name As String, ByVal shapeType As ESRI.ArcGIS.Geometry.esriGeometryType, ByRef exMessage As String,
                                                    ByVal template As String, ByVal hasZ As String, ByVal hasM As String,
                                                    ByVal spatialReference As ESRI.ArcGIS.Geometry.ISpatialReference, ByVal bOverwrite As Boolean) As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Try
                Dim workspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = ESRI.ArcGIS.Geodatabase.WorkspaceFactoryBase.OpenPath(location)
                Dim existing As Object = CType(workspace, ESRI.ArcGIS.Geodatabase.Workspace).OpenTableOrClass(name)
                If Not existing Is Nothing Then
                    If Not bOverwrite Then Return existing
                    CType(existing, ESRI.ArcGIS.Geodatabase.IDataset).Delete()
                End If
                Dim geometryDef As New ESRI.ArcGIS.Geodatabase.GeometryDef
                geometryDef.GeometryType = shapeType
                geometryDef.SpatialReference = spatialReference
                geometryDef.HasZ = (hasZ = "ENABLED")
                geometryDef.HasM = (hasM = "ENABLED")
                Dim shapeField As New ESRI.ArcGIS.Geodatabase.Field
                shapeField.Name = "Shape"
                shapeField.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry
                shapeField.GeometryDef = geometryDef
                Dim fields As New ESRI.ArcGIS.Geodatabase.Fields
                fields.AddField(shapeField)
                Return workspace.CreateFeatureClass(name, fields, Nothing, Nothing, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, "Shape", "")
            Catch ex As Exception
                exMessage = ex.Message
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
