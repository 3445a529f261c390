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

        ''' <summary>Adds a field ("SHORT", "LONG", "FLOAT", "DOUBLE", "TEXT" or "DATE") to the table or feature class at a path.</summary>
        Public Shared Sub AddFieldToObjectClass(ByVal classPath As String, ByVal fieldName As String, ByVal fieldType As String, ByRef exMessage As String)
            Try
                Dim objectClass As ESRI.ArcGIS.Geodatabase.IClass = New ESRI.ArcGIS.Geoprocessing.GPUtilities().OpenDatasetFromLocation(classPath)
                If objectClass.FindField(fieldName) >= 0 Then Exit Sub
                Dim field As New ESRI.ArcGIS.Geodatabase.Field
                field.Name = fieldName
                For Each candidate As ESRI.ArcGIS.Geodatabase.esriFieldType In [Enum].GetValues(GetType(ESRI.ArcGIS.Geodatabase.esriFieldType))
                    If ReturnFieldTypeString(candidate, "") = fieldType Then field.Type = candidate
                Next
                objectClass.AddField(field)
            Catch ex As Exception
                exMessage = ex.Message
            End Try
        End Sub

        ''' <summary>Joins a table to a layer: each feature gets the first row of the table whose key equals its own.</summary>
        Public Shared Sub JoinTableToLayer(ByVal layer As ESRI.ArcGIS.Carto.IFeatureLayer, ByVal table As ESRI.ArcGIS.Geodatabase.ITable, ByVal layerKey As String, ByVal tableKey As String, ByRef exMessage As String)
            Try
                Dim relationship As ESRI.ArcGIS.Geodatabase.IRelationshipClass = JoinObjectClassesInMemory(table, layer.FeatureClass, ESRI.ArcGIS.Geodatabase.esriRelCardinality.esriRelCardinalityOneToOne, tableKey, layerKey, exMessage)
                CType(layer, ESRI.ArcGIS.Carto.IDisplayRelationshipClass).DisplayRelationshipClass(relationship, ESRI.ArcGIS.Geodatabase.esriJoinType.esriLeftOuterJoin)
            Catch ex As Exception
                exMessage = ex.Message
            End Try
        End Sub

        ''' <summary>Removes every join from a layer.</summary>
        Public Shared Sub RemoveAllJoinsLayer(ByVal layer As ESRI.ArcGIS.Carto.IFeatureLayer, ByRef exMessage As String)
            Try
                CType(layer, ESRI.ArcGIS.Carto.IDisplayRelationshipClass).DisplayRelationshipClass(Nothing, ESRI.ArcGIS.Geodatabase.esriJoinType.esriLeftOuterJoin)
            Catch ex As Exception
                exMessage = ex.Message
            End Try
        End Sub

        ''' <summary>A relationship in memory: origin and destination objects relate where their keys hold the same value.</summary>
        Public Shared Function JoinObjectClassesInMemory(ByVal origin As ESRI.ArcGIS.Geodatabase.IObjectClass, ByVal destination As ESRI.ArcGIS.Geodatabase.IObjectClass, ByVal cardinality As ESRI.ArcGIS.Geodatabase.esriRelCardinality,
                                                         ByVal originKey As String, ByVal destinationKey As String, ByRef exMessage As String) As ESRI.ArcGIS.Geodatabase.IRelationshipClass
            Try
                Dim factory As ESRI.ArcGIS.Geodatabase.IMemoryRelationshipClassFactory = New ESRI.ArcGIS.Geodatabase.MemoryRelationshipClassFactory
                Return factory.Open("Join", origin, originKey, destination, destinationKey, "forward", "backward", cardinality)
            Catch ex As Exception
                exMessage = ex.Message
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Copies the features of one class into another: the shape and every field of the same
        ''' name. Unless bAppend is set, the target's features are deleted first.
        ''' </summary>
        Public Shared Sub ExportFeatureClass(ByVal source As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal target As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal bAppend As Boolean, ByRef exMessage As String)
            Try
                If Not bAppend Then CType(target, ESRI.ArcGIS.Geodatabase.ITable).DeleteSearchedRows(Nothing)
                Dim cursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = source.Search(Nothing, False)
                Dim feature As ESRI.ArcGIS.Geodatabase.IFeature = cursor.NextFeature
                Do While Not feature Is Nothing
                    Dim copy As ESRI.ArcGIS.Geodatabase.IFeature = target.CreateFeature
                    copy.Shape = feature.ShapeCopy
                    For i As Integer = 0 To source.Fields.FieldCount - 1
                        Dim field As ESRI.ArcGIS.Geodatabase.IField = source.Fields.Field(i)
                        Dim targetIndex As Integer = target.FindField(field.Name)
                        If targetIndex >= 0 AndAlso field.Editable AndAlso field.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID AndAlso field.Type <> ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry Then
                            copy.Value(targetIndex) = feature.Value(i)
                        End If
                    Next
                    copy.Store()
                    feature = cursor.NextFeature
                Loop
            Catch ex As Exception
                exMessage = ex.Message
            End Try
        End Sub

        ''' <summary>The meters in one unit of a dataset's projected coordinate system; 1 with exMessage set when it has none.</summary>
        Public Shared Function ReturnMetersPerLinearUnit(ByVal geoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset, ByRef exMessage As String) As Double
            Dim projected As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem = TryCast(geoDataset.SpatialReference, ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem)
            If projected Is Nothing Then
                exMessage = "The dataset has no projected coordinate system."
                Return 1
            End If
            Return projected.CoordinateUnit.MetersPerUnit
        End Function

        ''' <summary>
        ''' The meters in one unit of a dataset's Z values: its Z unit, else its linear unit (a
        ''' warning says so in the messages); 1 with exMessage set when it has no projected system.
        ''' </summary>
        Public Shared Function ReturnZUnitFactorGP(ByVal geoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset, ByVal messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String) As Double
            Dim projected As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem = TryCast(geoDataset.SpatialReference, ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem)
            If projected Is Nothing Then
                exMessage = "The dataset has no projected coordinate system."
                Return 1
            End If
            If Not projected.ZCoordinateUnit Is Nothing Then Return projected.ZCoordinateUnit.MetersPerUnit
            If Not messages Is Nothing Then messages.AddWarning("The dataset has no Z unit; its linear unit is used instead.")
            Return projected.CoordinateUnit.MetersPerUnit
        End Function

    End Class

End Namespace
