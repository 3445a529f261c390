Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.HECGeoHMS9

''' <summary>The spatial queries and joins the jobs rest on, through the project's own helpers.</summary>
Public Class QueryTests

    ''' <summary>
    ''' Builds a point geometry at the given map coordinates, used as a query shape.
    ''' </summary>
    Private Shared Function Point(ByVal x As Double, ByVal y As Double) As IPoint
        Dim p As New ESRI.ArcGIS.Geometry.Point()
        p.PutCoords(x, y)
        Return p
    End Function

    <Fact>
    Public Sub SpatialQueryCountsByRelation()
        Dim subbasins = TestHost.AddLayer(TestHost.NewMap(), "Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID")
        ' Two 100 x 100 squares that share the edge x = 100.
        TestHost.AddFeature(subbasins, TestHost.Shape(True, 0, 0, 0, 100, 100, 100, 100, 0, 0, 0), "HYDROID", 1)
        TestHost.AddFeature(subbasins, TestHost.Shape(True, 100, 0, 100, 100, 200, 100, 200, 0, 100, 0), "HYDROID", 2)
        Dim count As Long
        ' SpatialQuery returns a cursor over the matches and passes back their number through
        ' count.
        Dim within = HMSFunctions.SpatialQuery(subbasins.FeatureClass, Point(50, 50), esriSpatialRelEnum.esriSpatialRelWithin, count)
        Assert.Equal(1L, count)
        Assert.Equal(1, CInt(within.NextFeature().Value(subbasins.FeatureClass.FindField("HYDROID"))))
        ' A buffer of 1 around (100, 50) crosses the shared edge, so both squares intersect it.
        HMSFunctions.SpatialQuery(subbasins.FeatureClass, CType(Point(100, 50), ITopologicalOperator).Buffer(1), esriSpatialRelEnum.esriSpatialRelIntersects, count)
        Assert.Equal(2L, count)
        ' (300, 50) lies beyond both squares, so nothing matches.
        HMSFunctions.SpatialQuery(subbasins.FeatureClass, Point(300, 50), esriSpatialRelEnum.esriSpatialRelIntersects, count)
        Assert.Equal(0L, count)
    End Sub

    <Fact>
    Public Sub JoinsShowQualifiedColumnsAndRelateBothWays()
        Dim map = TestHost.NewMap()
        Dim pieces = TestHost.AddLayer(map, "Pieces", esriGeometryType.esriGeometryPolygon, "KEYTO")
        Dim subbasins = TestHost.AddLayer(map, "Basins", esriGeometryType.esriGeometryPolygon, "HYDROID")
        Dim basin = TestHost.AddFeature(subbasins, TestHost.Shape(True, 0, 0, 0, 10, 10, 10, 10, 0, 0, 0), "HYDROID", 7)
        ' This piece points at the basin through the basin's object ID; the next piece points at
        ' 99, which no basin has.
        Dim piece = TestHost.AddFeature(pieces, TestHost.Shape(True, 0, 0, 0, 5, 5, 5, 5, 0, 0, 0), "KEYTO", basin.OID)
        TestHost.AddFeature(pieces, TestHost.Shape(True, 5, 5, 5, 6, 6, 6, 6, 5, 5, 5), "KEYTO", 99)
        Dim message As String = ""
        ' Joins the basins to the pieces on KEYTO = basin OID; the joined table names each basin
        ' column with the layer name in front, as in "Basins.HYDROID".
        GDBHelper.JoinTableToLayer(pieces, CType(subbasins.FeatureClass, ITable), "KEYTO", subbasins.FeatureClass.OIDFieldName, message)
        Dim joined = pieces.DisplayTable
        Dim rows = joined.Search(Nothing, False)
        Dim first = rows.NextRow()
        Assert.Equal(piece.OID, first.OID)
        Assert.Equal(7, CInt(first.Value(joined.FindField("Basins.HYDROID"))))
        ' The unmatched piece stays in the joined table, with a null HYDROID.
        Assert.True(IsDBNull(rows.NextRow().Value(joined.FindField("Basins.HYDROID"))))
        GDBHelper.RemoveAllJoinsLayer(pieces, message)
        ' Once the joins are removed, the qualified column is gone.
        Assert.Equal(-1, pieces.DisplayTable.FindField("Basins.HYDROID"))
        ' The same key pair is built as an in-memory one-to-one relationship, which is then
        ' followed from the basin to its piece and back.
        Dim relation = GDBHelper.JoinObjectClassesInMemory(pieces.FeatureClass, subbasins.FeatureClass, esriRelCardinality.esriRelCardinalityOneToOne, "KEYTO", subbasins.FeatureClass.OIDFieldName, message)
        Assert.Equal(1, relation.GetObjectsRelatedToObject(basin).Count)
        Assert.Equal(basin.OID, CType(relation.GetObjectsRelatedToObject(piece).Next(), IRow).OID)
        ' None of the helpers put anything in message.
        Assert.Equal("", message)
    End Sub

End Class
