' Stand-in for the host's file formats: shapefiles read into and written from the table stand-in
' with NetTopologySuite.IO.Esri.Shapefile.
Imports System.Data
Imports ESRI.ArcGIS.Geometry
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf
Imports NetTopologySuite.IO.Esri.Shapefiles.Writers

Namespace ESRI.ArcGIS.Geodatabase

    Friend NotInheritable Class ShapefileStore

        Private Shared Function GeometryTypeOf(ByVal t As ShapeType) As esriGeometryType
            Select Case t
                Case ShapeType.Point, ShapeType.PointM, ShapeType.PointZM : Return esriGeometryType.esriGeometryPoint
                Case ShapeType.MultiPoint, ShapeType.MultiPointM, ShapeType.MultiPointZM : Return esriGeometryType.esriGeometryMultipoint
                Case ShapeType.PolyLine, ShapeType.PolyLineM, ShapeType.PolyLineZM : Return esriGeometryType.esriGeometryPolyline
                Case Else : Return esriGeometryType.esriGeometryPolygon
            End Select
        End Function

        ''' <summary>Reads a shapefile into a new table of the workspace.</summary>
        Friend Shared Sub Read(ByVal ws As Workspace, ByVal shpPath As String)
            Dim name = IO.Path.GetFileNameWithoutExtension(shpPath)
            Using reader = Shapefile.OpenRead(shpPath)
                Dim fields As New Fields()
                Dim geometryType = GeometryTypeOf(reader.ShapeType)
                Dim hasZ = reader.ShapeType = ShapeType.PointZM OrElse reader.ShapeType = ShapeType.PolyLineZM OrElse reader.ShapeType = ShapeType.PolygonZM OrElse reader.ShapeType = ShapeType.MultiPointZM
                Dim prj = IO.Path.ChangeExtension(shpPath, ".prj")
                Dim sr = CoordinateSystemReference.FromWkt(If(IO.File.Exists(prj), IO.File.ReadAllText(prj), ""))
                fields.AddField(New Field() With {.Name = "FID", .Type = esriFieldType.esriFieldTypeOID})
                fields.AddField(New Field() With {.Name = "Shape", .Type = esriFieldType.esriFieldTypeGeometry, .GeometryDef = New GeometryDef() With {.GeometryType = geometryType, .SpatialReference = sr, .HasZ = hasZ}})
                For i As Integer = 0 To reader.Fields.Count - 1
                    Dim f = reader.Fields(i)
                    Dim t As esriFieldType
                    Select Case f.FieldType
                        Case DbfType.Numeric : t = If(f.NumericScale = 0, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble)
                        Case DbfType.Float : t = esriFieldType.esriFieldTypeDouble
                        Case DbfType.Date : t = esriFieldType.esriFieldTypeDate
                        Case Else : t = esriFieldType.esriFieldTypeString
                    End Select
                    fields.AddField(New Field() With {.Name = f.Name, .Type = t, .Length = f.Length})
                Next
                Dim fc = CType(ws.CreateFeatureClassInMemory(name, fields, "Shape"), FeatureClass)
                While reader.Read()
                    Dim r = fc.Data.NewRow()
                    r("Shape") = If(reader.Geometry Is Nothing OrElse reader.Geometry.IsEmpty, CObj(DBNull.Value), New NetTopologySuite.IO.WKTWriter(3).Write(reader.Geometry))
                    For i As Integer = 0 To reader.Fields.Count - 1
                        Dim v = reader.Fields(i).Value
                        r(reader.Fields(i).Name) = If(v Is Nothing, DBNull.Value, Convert.ChangeType(v, fc.Data.Columns(reader.Fields(i).Name).DataType))
                    Next
                    fc.Data.Rows.Add(r)
                End While
            End Using
        End Sub

        ''' <summary>Writes a feature class out as a shapefile with its .prj.</summary>
        Friend Shared Sub Write(ByVal fc As FeatureClass, ByVal shpPath As String)
            Dim type As ShapeType
            ' Z is kept only for point and polyline classes. Multipoint and polygon classes are
            ' always written 2D whatever HasZ says, and M is never written, whereas ArcGIS writes
            ' a Z shapefile for any class with Z.
            Select Case fc.ShapeType
                Case esriGeometryType.esriGeometryPoint : type = If(fc.HasZ, ShapeType.PointZM, ShapeType.Point)
                Case esriGeometryType.esriGeometryMultipoint : type = ShapeType.MultiPoint
                Case esriGeometryType.esriGeometryPolyline : type = If(fc.HasZ, ShapeType.PolyLineZM, ShapeType.PolyLine)
                Case Else : type = ShapeType.Polygon
            End Select
            Dim options As New ShapefileWriterOptions(type)
            Dim columns As New List(Of DataColumn)
            For Each c As DataColumn In fc.Data.Columns
                Dim t = Table.FieldTypeOf(c)
                If t = esriFieldType.esriFieldTypeOID OrElse t = esriFieldType.esriFieldTypeGeometry Then Continue For
                Dim dbfName = If(c.ColumnName.Length > 10, c.ColumnName.Substring(0, 10), c.ColumnName)
                Select Case t
                    Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger : options.AddNumericInt32Field(dbfName)
                    Case esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble : options.AddNumericDoubleField(dbfName)
                    Case esriFieldType.esriFieldTypeDate : options.AddDateField(dbfName)
                    Case Else : options.AddCharacterField(dbfName, Math.Min(254, Math.Max(1, CInt(Val(c.ExtendedProperties("Length"))))))
                End Select
                columns.Add(c)
            Next
            Dim sr = TryCast(fc.SpatialReference, CoordinateSystemReference)
            If sr IsNot Nothing AndAlso sr.Wkt <> "" Then options.Projection = sr.Wkt
            Using writer = Shapefile.OpenWrite(shpPath.Replace("\"c, IO.Path.DirectorySeparatorChar), options)
                For Each r As DataRow In fc.Data.Rows
                    Dim g = fc.ShapeOf(r)
                    writer.Geometry = If(g Is Nothing, Nothing, NtsBridge.ToNts(g))
                    For i As Integer = 0 To columns.Count - 1
                        writer.Fields(i).Value = If(r(columns(i)) Is DBNull.Value, Nothing, r(columns(i)))
                    Next
                    writer.Write()
                Next
            End Using
        End Sub

    End Class

End Namespace
