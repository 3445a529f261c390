' Stand-in for the host's in-memory relationship classes and table joins (ESRI.ArcGIS.Geodatabase
' memory relationship classes, ESRI.ArcGIS.Carto display relationship classes): rows relate where
' the origin's key equals the destination's key; a joined layer shows a table whose columns are
' named "<table>.<field>" ("<table>:<field>" for a table kept in a folder), one row per row of the layer;
' a bare field name finds the one column so qualified.
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriJoinType
        esriLeftOuterJoin = 0
        esriLeftInnerJoin = 1
    End Enum

    Public Interface IMemoryRelationshipClassFactory
        Function Open(ByVal Name As String, ByVal OriginClass As IObjectClass, ByVal OriginPrimaryKey As String, ByVal DestinationClass As IObjectClass,
                      ByVal OriginForeignKey As String, ByVal ForwardPathLabel As String, ByVal BackwardPathLabel As String, ByVal Cardinality As esriRelCardinality) As IRelationshipClass
    End Interface

    Public Class MemoryRelationshipClassFactory
        Implements IMemoryRelationshipClassFactory

        Public Function Open(ByVal Name As String, ByVal OriginClass As IObjectClass, ByVal OriginPrimaryKey As String, ByVal DestinationClass As IObjectClass,
                             ByVal OriginForeignKey As String, ByVal ForwardPathLabel As String, ByVal BackwardPathLabel As String, ByVal Cardinality As esriRelCardinality) As IRelationshipClass Implements IMemoryRelationshipClassFactory.Open
            Return New MemoryRelationshipClass(CType(OriginClass, Table), OriginPrimaryKey, CType(DestinationClass, Table), OriginForeignKey)
        End Function
    End Class

    Public Class MemoryRelationshipClassFactoryClass
        Inherits MemoryRelationshipClassFactory
    End Class

    ''' <summary>Relates origin rows to destination rows whose key holds the same value.</summary>
    Public Class MemoryRelationshipClass
        Implements IRelationshipClass

        Friend ReadOnly Origin As Table
        Friend ReadOnly OriginKey As String
        Friend ReadOnly Destination As Table
        Friend ReadOnly DestinationKey As String

        Friend Sub New(ByVal origin As Table, ByVal originKey As String, ByVal destination As Table, ByVal destinationKey As String)
            Me.Origin = origin
            Me.OriginKey = originKey
            Me.Destination = destination
            Me.DestinationKey = destinationKey
        End Sub

        Friend Shared Function SameKey(ByVal a As Object, ByVal b As Object) As Boolean
            If a Is Nothing OrElse b Is Nothing OrElse IsDBNull(a) OrElse IsDBNull(b) Then Return False
            If IsNumeric(a) AndAlso IsNumeric(b) Then Return CDbl(a) = CDbl(b)
            Return String.Equals(CStr(a), CStr(b), StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The rows of the other class whose key matches this object's key.</summary>
        Public Function GetObjectsRelatedToObject(ByVal anObject As IObject) As ISet Implements IRelationshipClass.GetObjectsRelatedToObject
            Dim row = CType(anObject, Row)
            Dim fromOrigin = row.Owner.Data Is Origin.Data
            Dim other = If(fromOrigin, Destination, Origin)
            Dim key = row.Data(If(fromOrigin, OriginKey, DestinationKey))
            Dim otherKey = If(fromOrigin, DestinationKey, OriginKey)
            Dim related As New SetClass()
            For Each r As DataRow In other.Matching(Nothing)
                If SameKey(r(otherKey), key) Then related.Add(other.Wrap(r))
            Next
            Return related
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.Carto

    Public Interface IDisplayRelationshipClass
        Sub DisplayRelationshipClass(ByVal relClass As ESRI.ArcGIS.Geodatabase.IRelationshipClass, ByVal JoinType As ESRI.ArcGIS.Geodatabase.esriJoinType)
        ReadOnly Property RelationshipClass() As ESRI.ArcGIS.Geodatabase.IRelationshipClass
    End Interface

    Friend NotInheritable Class JoinedTable

        ''' <summary>
        ''' A table of the layer's rows with the matching row of each joined class beside them (the
        ''' first match; none for an outer join leaves nulls, and drops the row for an inner join).
        ''' </summary>
        Friend Shared Function Build(ByVal layerClass As ESRI.ArcGIS.Geodatabase.Table, ByVal joins As List(Of KeyValuePair(Of ESRI.ArcGIS.Geodatabase.MemoryRelationshipClass, ESRI.ArcGIS.Geodatabase.esriJoinType))) As ESRI.ArcGIS.Geodatabase.ITable
            Dim result As New DataTable("Join")
            Dim parts As New List(Of ESRI.ArcGIS.Geodatabase.Table) From {layerClass}
            For Each link In joins
                parts.Add(If(link.Key.Destination.Data Is layerClass.Data, link.Key.Origin, link.Key.Destination))
            Next
            For p As Integer = 0 To parts.Count - 1
                For Each c As DataColumn In parts(p).Data.Columns
                    Dim f = parts(p).FieldOf(c)
                    ' Only the layer's object ID stays one; shapes are kept as their text.
                    If p > 0 AndAlso f.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID Then f = New ESRI.ArcGIS.Geodatabase.Field() With {.Name = f.Name, .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger}
                    If f.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry Then f = New ESRI.ArcGIS.Geodatabase.Field() With {.Name = f.Name, .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString}
                    ' Fields of a table kept in a folder (a dBASE table) are qualified with a colon, others with a point;
                    ' a folder opened for its grids first holds its tables too.
                    Dim separator = If(parts(p).Owner.Kind = ESRI.ArcGIS.Geodatabase.WorkspaceKind.Shapefiles OrElse parts(p).Owner.Kind = ESRI.ArcGIS.Geodatabase.WorkspaceKind.Rasters, ":", ".")
                    CType(f, ESRI.ArcGIS.Geodatabase.IFieldEdit).Name = CType(parts(p), ESRI.ArcGIS.Geodatabase.IDataset).BrowseName & separator & c.ColumnName
                    ESRI.ArcGIS.Geodatabase.Table.AddColumn(result, f)
                Next
            Next
            For Each baseRow In layerClass.Matching(Nothing)
                Dim values As New List(Of Object)(baseRow.ItemArray)
                Dim keep = True
                For Each link In joins
                    Dim rel = link.Key
                    Dim layerIsDestination = rel.Destination.Data Is layerClass.Data
                    Dim other = If(layerIsDestination, rel.Origin, rel.Destination)
                    Dim key = baseRow(If(layerIsDestination, rel.DestinationKey, rel.OriginKey))
                    Dim otherKey = If(layerIsDestination, rel.OriginKey, rel.DestinationKey)
                    Dim match = other.Matching(Nothing).FirstOrDefault(Function(r) ESRI.ArcGIS.Geodatabase.MemoryRelationshipClass.SameKey(r(otherKey), key))
                    If match Is Nothing AndAlso link.Value = ESRI.ArcGIS.Geodatabase.esriJoinType.esriLeftInnerJoin Then keep = False
                    values.AddRange(If(match Is Nothing, Enumerable.Repeat(Of Object)(DBNull.Value, other.Data.Columns.Count), match.ItemArray))
                Next
                If keep Then result.Rows.Add(values.ToArray())
            Next
            Return New ESRI.ArcGIS.Geodatabase.Table(layerClass.Owner, result)
        End Function
    End Class

End Namespace
