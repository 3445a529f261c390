' Stand-in for the host's system geoprocessing tools that the plug-in runs by name, each a small
' real implementation on the host's tables and feature classes. A dataset argument is a layer or
' table object, the name of a map layer, or a path (a geodatabase or folder, then the name).
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geoprocessing

    ''' <summary>
    ''' Registers small implementations of named geoprocessing tools in the geoprocessor's
    ''' dictionary. Each tool reads its arguments from a variant array by position. Dataset turns an
    ''' argument into a table, Target splits an output path into a workspace and a name, and
    ''' CopyRowsInto fills a new table from an old one.
    ''' </summary>
    Friend NotInheritable Class SystemTools

        Friend Shared Sub Register(ByVal tools As Dictionary(Of String, GeoProcessor.Tool))
            tools("Intersect_analysis") = AddressOf Intersect
            tools("DeleteField_management") = Sub(a, r) Dataset(a.Element(0)).DeleteField(Dataset(a.Element(0)).Fields.Field(Dataset(a.Element(0)).FindField(CStr(a.Element(1)))))
            tools("AddField_management") = AddressOf AddField
            ' Any template argument is ignored, so the table gets only the empty field set passed
            ' here, whereas the ArcGIS tool copies a template's fields.
            tools("CreateTable_management") = Sub(a, r) CType(WorkspaceFactoryBase.OpenPath(CStr(a.Element(0))), IFeatureWorkspace).CreateTable(CStr(a.Element(1)), New Fields(), Nothing, Nothing, "")
            tools("CopyRows_management") = AddressOf CopyRows
            tools("CalculateField_management") = AddressOf CalculateField
            tools("FeatureClassToFeatureClass_conversion") = AddressOf CopyFeatures
            tools("SelectLayerByAttribute_management") = AddressOf SelectByAttribute
            tools("AssignHydroID_archydro") = AddressOf AssignHydroID
            tools("FeatureToRaster_conversion") = AddressOf RasterTools.FeatureToRaster
            tools("ExportToXML_archydro") = AddressOf XmlTools.ExportToXML
            tools("TransformXML_archydro") = AddressOf XmlTools.TransformXML
        End Sub

        ''' <summary>The table or feature class an argument names.</summary>
        Friend Shared Function Dataset(ByVal argument As Object) As Table
            If TypeOf argument Is IFeatureLayer Then Return CType(CType(argument, IFeatureLayer).FeatureClass, Table)
            If TypeOf argument Is IStandaloneTable Then Return CType(CType(argument, IStandaloneTable).Table, Table)
            If TypeOf argument Is Table Then Return CType(argument, Table)
            Dim text = CStr(argument).Trim()
            Dim layer = TryCast(New GPUtilities().FindMapLayer(text), IFeatureLayer)
            If layer IsNot Nothing Then Return CType(layer.FeatureClass, Table)
            Dim found = TryCast(New GPUtilities().OpenDatasetFromLocation(text), Table)
            If found Is Nothing Then Throw New ArgumentException("The dataset " & text & " does not exist.")
            Return found
        End Function

        ''' <summary>The workspace and name of a new dataset's path.</summary>
        Private Shared Function Target(ByVal path As String, ByRef name As String) As IFeatureWorkspace
            Dim local = path.Replace("\"c, IO.Path.DirectorySeparatorChar)
            Dim database = System.Text.RegularExpressions.Regex.Match(local, "^.*?\.(gdb|mdb)(?=[\\/]|$)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            name = IO.Path.GetFileNameWithoutExtension(local)
            Return CType(WorkspaceFactoryBase.OpenPath(If(database.Success, database.Value, IO.Path.GetDirectoryName(local))), IFeatureWorkspace)
        End Function

        Private Shared Function FieldTypeOf(ByVal keyword As String) As esriFieldType
            Select Case keyword.ToUpperInvariant()
                Case "SHORT" : Return esriFieldType.esriFieldTypeSmallInteger
                Case "LONG" : Return esriFieldType.esriFieldTypeInteger
                Case "FLOAT" : Return esriFieldType.esriFieldTypeSingle
                Case "DOUBLE" : Return esriFieldType.esriFieldTypeDouble
                Case "DATE" : Return esriFieldType.esriFieldTypeDate
                Case Else : Return esriFieldType.esriFieldTypeString
            End Select
        End Function

        ''' <summary>dataset, name, type, precision, scale, length, alias, nullable, required, domain.</summary>
        Private Shared Sub AddField(ByVal a As IVariantArray, ByVal r As GeoProcessorResult)
            Dim table = Dataset(a.Element(0))
            If table.FindField(CStr(a.Element(1))) >= 0 Then Return
            Dim length = If(a.Count > 5, CInt(Val(a.Element(5))), 0)
            ' Precision, scale, nullable, required and domain are not read, though the ArcGIS tool
            ' applies them.
            table.AddField(New Field() With {.Name = CStr(a.Element(1)), .Type = FieldTypeOf(CStr(a.Element(2))), .Length = If(length > 0, length, 50),
                                             .AliasName = If(a.Count > 6, CStr(a.Element(6)), "")})
        End Sub

        ''' <summary>
        ''' The pieces where the features of two classes overlap, each with FID_&lt;class&gt; naming
        ''' the feature it came from in either class (and, unless ONLY_FID, their other fields).
        ''' </summary>
        Private Shared Sub Intersect(ByVal a As IVariantArray, ByVal r As GeoProcessorResult)
            ' Only the first two inputs are intersected, where ArcGIS takes all listed inputs. Any
            ' option but ONLY_FID, NO_FID included, keeps the FID_ fields and all attributes.
            Dim inputs = CStr(a.Element(0)).Split(";"c).Select(Function(n) Dataset(n)).ToList()
            Dim onlyFid = a.Count > 2 AndAlso CStr(a.Element(2)).Equals("ONLY_FID", StringComparison.OrdinalIgnoreCase)
            Dim first = CType(inputs(0), FeatureClass), second = CType(inputs(1), FeatureClass)
            Dim fields As New Fields()
            fields.AddField(New Field() With {.Name = "Shape", .Type = esriFieldType.esriFieldTypeGeometry,
                                              .GeometryDef = New GeometryDef() With {.GeometryType = first.ShapeType, .SpatialReference = first.SpatialReference}})
            For Each source In {first, second}
                fields.AddField(New Field() With {.Name = "FID_" & source.Name, .Type = esriFieldType.esriFieldTypeInteger})
                If onlyFid Then Continue For
                For i As Integer = 0 To source.Fields.FieldCount - 1
                    Dim f = source.Fields.Field(i)
                    ' A second-class field whose name is already taken is skipped, and its value
                    ' fills the shared field only when the first class left it null, where ArcGIS
                    ' adds it under a suffixed name.
                    If f.Type <> esriFieldType.esriFieldTypeOID AndAlso f.Type <> esriFieldType.esriFieldTypeGeometry AndAlso fields.FindField(f.Name) < 0 Then fields.AddField(CType(CType(f, IClone).Clone(), IField))
                Next
            Next
            Dim name As String = Nothing
            Dim output = Target(CStr(a.Element(1)), name).CreateFeatureClass(name, fields, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
            For Each rowA In first.Matching(Nothing)
                Dim shapeA = NtsBridge.ToNts(first.ShapeOf(rowA))
                For Each rowB In second.Matching(Nothing)
                    Dim piece = shapeA.Intersection(NtsBridge.ToNts(second.ShapeOf(rowB)))
                    If piece.IsEmpty OrElse piece.Dimension < shapeA.Dimension Then Continue For
                    Dim feature = output.CreateFeature()
                    feature.Shape = NtsBridge.FromNts(piece, first.SpatialReference, first.ShapeType)
                    feature.Value(output.FindField("FID_" & first.Name)) = rowA(first.OIDFieldName)
                    feature.Value(output.FindField("FID_" & second.Name)) = rowB(second.OIDFieldName)
                    If Not onlyFid Then
                        For Each pair In {Tuple.Create(first, rowA), Tuple.Create(second, rowB)}
                            For Each c As DataColumn In pair.Item1.Data.Columns
                                Dim index = output.FindField(c.ColumnName)
                                If index >= 0 AndAlso output.Fields.Field(index).Type <> esriFieldType.esriFieldTypeOID AndAlso output.Fields.Field(index).Type <> esriFieldType.esriFieldTypeGeometry AndAlso IsDBNull(feature.Value(index)) Then feature.Value(index) = pair.Item2(c)
                            Next
                        Next
                    End If
                    feature.Store()
                Next
            Next
            r.Value = CStr(a.Element(1))
        End Sub

        ''' <summary>Copies the rows of a table into a new table at a path.</summary>
        Private Shared Sub CopyRows(ByVal a As IVariantArray, ByVal r As GeoProcessorResult)
            Dim source = Dataset(a.Element(0))
            Dim name As String = Nothing
            Dim fields As New Fields()
            For i As Integer = 0 To source.Fields.FieldCount - 1
                If source.Fields.Field(i).Type <> esriFieldType.esriFieldTypeOID Then fields.AddField(source.Fields.Field(i))
            Next
            Dim copy = CType(Target(CStr(a.Element(1)), name).CreateTable(name, fields, Nothing, Nothing, ""), Table)
            CopyRowsInto(source, copy)
        End Sub

        Private Shared Sub CopyRowsInto(ByVal source As Table, ByVal target As Table)
            For Each row In source.Matching(Nothing)
                Dim copy = target.CreateRow()
                For Each c As DataColumn In source.Data.Columns
                    Dim index = target.FindField(c.ColumnName)
                    If index >= 0 AndAlso Not target.Data.Columns(index).AutoIncrement Then CType(copy, Row).Data(index) = row(c)
                Next
                copy.Store()
            Next
        End Sub

        ''' <summary>Copies a feature class, with its fields, to a folder (a shapefile) or a geodatabase: input, output location, output name.</summary>
        Private Shared Sub CopyFeatures(ByVal a As IVariantArray, ByVal r As GeoProcessorResult)
            Dim source = CType(Dataset(a.Element(0)), FeatureClass)
            Dim fields As New Fields()
            For i As Integer = 0 To source.Fields.FieldCount - 1
                Dim f = source.Fields.Field(i)
                If f.Type <> esriFieldType.esriFieldTypeOID AndAlso f.Name <> "Shape_Length" AndAlso f.Name <> "Shape_Area" Then fields.AddField(f)
            Next
            Dim ws = CType(WorkspaceFactoryBase.OpenPath(CStr(a.Element(1))), IFeatureWorkspace)
            Dim copy = CType(ws.CreateFeatureClass(CStr(a.Element(2)), fields, Nothing, Nothing, esriFeatureType.esriFTSimple, source.ShapeFieldName, ""), Table)
            CopyRowsInto(source, copy)
            CType(ws, Workspace).Save()
        End Sub

        ''' <summary>Sets a field of every row to an expression of the row's fields, such as "[Shape_Length] * 3.28".</summary>
        Private Shared Sub CalculateField(ByVal a As IVariantArray, ByVal r As GeoProcessorResult)
            Dim table = Dataset(a.Element(0))
            Dim index = table.FindField(CStr(a.Element(1)))
            Dim evaluator As New DataTable()
            Dim rows = table.Matching(Nothing)
            ' A layer with selected features gives only those.
            Dim selection = If(TypeOf a.Element(0) Is IFeatureSelection, CType(a.Element(0), IFeatureSelection).SelectionSet, Nothing)
            If selection IsNot Nothing AndAlso selection.Count > 0 Then
                Dim ids As New HashSet(Of Integer)
                Dim enumIDs = selection.IDs
                Dim id = enumIDs.Next()
                While id >= 0
                    ids.Add(id)
                    id = enumIDs.Next()
                End While
                rows = rows.Where(Function(row) ids.Contains(CInt(row(table.OIDFieldName)))).ToList()
            End If
            For Each row In rows
                ' Each [field] is replaced by the row's value as invariant text and
                ' DataTable.Compute evaluates the result, so [Shape_Length] * 3.28 with 100 gives
                ' 328. The expression type and code block, which ArcGIS runs as VBScript or
                ' Python, are ignored.
                Dim expression = System.Text.RegularExpressions.Regex.Replace(CStr(a.Element(2)), "\[([^\]]+)\]",
                    Function(m) Convert.ToString(row(m.Groups(1).Value), Globalization.CultureInfo.InvariantCulture))
                row(index) = evaluator.Compute(expression, "")
            Next
            table.Owner.Changed()
        End Sub

        ''' <summary>layer, selection type ("" = new), where clause: selects the layer's features that match.</summary>
        Private Shared Sub SelectByAttribute(ByVal a As IVariantArray, ByVal r As GeoProcessorResult)
            Dim layer = CType(a.Element(0), IFeatureSelection)
            ' The selection type is ignored and a new selection always replaces the old one. The
            ' layer must be passed as an object, though ArcGIS also takes a layer name.
            layer.SelectFeatures(New QueryFilter() With {.WhereClause = If(a.Count > 2, CStr(a.Element(2)), "")}, esriSelectionResultEnum.esriSelectionResultNew, False)
        End Sub

        ''' <summary>Gives every feature of each listed class (";"-separated) the next HydroID of the workspace.</summary>
        Private Shared Sub AssignHydroID(ByVal a As IVariantArray, ByVal r As GeoProcessorResult)
            Dim generator = CType(Microsoft.VisualBasic.Interaction.CreateObject("ApUniqueIDMgr.ApUIDGen"), Object)
            For Each name In CStr(a.Element(0)).Split(";"c).Where(Function(n) n.Trim() <> "")
                Dim table = Dataset(name)
                Dim index = table.FindField("HYDROID")
                If index < 0 Then Continue For
                For Each row In table.Matching(Nothing)
                    row(index) = generator.GetNextID(table.Owner, "HYDROID", 1)
                Next
                table.Owner.Changed()
            Next
        End Sub

    End Class

End Namespace
