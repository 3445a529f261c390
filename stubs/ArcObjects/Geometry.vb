' Stand-in for the host's ESRI.ArcGIS.Geometry: points, envelopes, polylines, polygons and their
' operators, and spatial references. Geometries hold their coordinates; topological and relational
' operators, buffers, lengths and areas hand on to NetTopologySuite.
Imports ESRI.ArcGIS.esriSystem
Imports Nts = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry

    Public Enum esriGeometryType
        esriGeometryNull = 0
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryPath = 6
        esriGeometryAny = 7
        esriGeometryMultiPatch = 9
        esriGeometryRing = 11
        esriGeometryLine = 13
        esriGeometryCircularArc = 14
        esriGeometryBezier3Curve = 15
        esriGeometryEllipticArc = 16
        esriGeometryBag = 17
    End Enum

    Public Enum esriSegmentExtension
        esriNoExtension = 0
        esriExtendTangentAtFrom = 1
        esriExtendEmbeddedAtFrom = 2
        esriExtendTangentAtTo = 4
        esriExtendEmbeddedAtTo = 8
        esriExtendTangents = 5
        esriExtendEmbedded = 10
    End Enum

    Public Enum esriGeometryHitPartType
        esriGeometryPartNone = 0
        esriGeometryPartVertex = 1
        esriGeometryPartBoundary = 4
        esriGeometryPartMidpoint = 8
        esriGeometryPartEndpoint = 16
        esriGeometryPartCentroid = 32
    End Enum

    Public Enum esriGeometryDimension
        esriGeometry0Dimension = 1
        esriGeometry1Dimension = 2
        esriGeometry2Dimension = 4
        esriGeometry25Dimension = 5
        esriGeometry3Dimension = 6
        esriGeometryNoDimension = -1
    End Enum

    Public Interface IGeometry
        ReadOnly Property GeometryType() As esriGeometryType
        ReadOnly Property IsEmpty() As Boolean
        ReadOnly Property Envelope() As IEnvelope
        Property SpatialReference() As ISpatialReference
        Sub SetEmpty()
        Sub Project(ByVal newReferenceSystem As ISpatialReference)
        Sub QueryEnvelope(ByVal outEnvelope As IEnvelope)
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X() As Double
        Property Y() As Double
        Property Z() As Double
        Property M() As Double
        Sub PutCoords(ByVal X As Double, ByVal Y As Double)
        Sub QueryCoords(ByRef X As Double, ByRef Y As Double)
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        Property XMin() As Double
        Property YMin() As Double
        Property XMax() As Double
        Property YMax() As Double
        ReadOnly Property Width() As Double
        ReadOnly Property Height() As Double
        Sub PutCoords(ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double)
        Sub Union(ByVal inEnvelope As IEnvelope)
        Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean)
    End Interface

    Public Interface ICurve
        Inherits IGeometry
        ReadOnly Property Length() As Double
        Property FromPoint() As IPoint
        Property ToPoint() As IPoint
        ReadOnly Property IsClosed() As Boolean
        Sub QueryFromPoint(ByVal from As IPoint)
        Sub QueryToPoint(ByVal [to] As IPoint)
        Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal distanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint)
        Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef distanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean)
        Sub GetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve)
        Sub ReverseOrientation()
    End Interface

    Public Interface IPolycurve
        Inherits ICurve
    End Interface

    Public Interface IPolyline
        Inherits IPolycurve
    End Interface

    Public Interface IPolygon
        Inherits IPolycurve
        Sub Close()
    End Interface

    Public Interface IPath
        Inherits ICurve
    End Interface

    Public Interface IRing
        Inherits ICurve
    End Interface

    Public Interface ILine
        Inherits ICurve
        Sub PutCoords(ByVal from As IPoint, ByVal [to] As IPoint)
    End Interface

    Public Interface IMultipoint
        Inherits IGeometry
    End Interface

    Public Interface IPointCollection
        ReadOnly Property PointCount() As Integer
        ReadOnly Property Point(ByVal i As Integer) As IPoint
        Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
        Sub UpdatePoint(ByVal i As Integer, ByVal p As IPoint)
        Sub RemovePoints(ByVal index As Integer, ByVal count As Integer)
    End Interface

    Public Interface IGeometryCollection
        ReadOnly Property GeometryCount() As Integer
        ReadOnly Property Geometry(ByVal index As Integer) As IGeometry
        Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    Public Interface IEnumGeometry
        Function [Next]() As IGeometry
        Sub Reset()
        ReadOnly Property Count() As Integer
    End Interface

    Public Interface IGeometryBag
        Inherits IGeometry
    End Interface

    Public Interface ITopologicalOperator
        Function Buffer(ByVal distance As Double) As IGeometry
        Function Union(ByVal other As IGeometry) As IGeometry
        Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry
        Function Difference(ByVal other As IGeometry) As IGeometry
        Function ConvexHull() As IGeometry
        Function Boundary() As IGeometry
        Sub Cut(ByVal cutter As IPolyline, ByRef leftGeom As IGeometry, ByRef rightGeom As IGeometry)
        Sub Simplify()
        ReadOnly Property IsSimple() As Boolean
        Sub ConstructUnion(ByVal geometries As IEnumGeometry)
    End Interface

    Public Interface ITopologicalOperator2
        Inherits ITopologicalOperator
        Property IsKnownSimple() As Boolean
    End Interface

    Public Interface IRelationalOperator
        Function Contains(ByVal other As IGeometry) As Boolean
        Function Within(ByVal other As IGeometry) As Boolean
        Function Disjoint(ByVal other As IGeometry) As Boolean
        Function Touches(ByVal other As IGeometry) As Boolean
        Function Overlaps(ByVal other As IGeometry) As Boolean
        Function Crosses(ByVal other As IGeometry) As Boolean
        Shadows Function Equals(ByVal other As IGeometry) As Boolean
    End Interface

    Public Interface IProximityOperator
        Function ReturnDistance(ByVal other As IGeometry) As Double
        Function ReturnNearestPoint(ByVal p As IPoint, ByVal extension As esriSegmentExtension) As IPoint
    End Interface

    Public Interface IArea
        ReadOnly Property Area() As Double
        ReadOnly Property Centroid() As IPoint
        ReadOnly Property LabelPoint() As IPoint
    End Interface

    Public Interface IZAware
        Property ZAware() As Boolean
    End Interface

    Public Interface IMAware
        Property MAware() As Boolean
    End Interface

    Public Interface IHitTest
        Function HitTest(ByVal QueryPoint As IPoint, ByVal searchRadius As Double, ByVal geometryPart As esriGeometryHitPartType, ByVal hitPoint As IPoint, ByRef hitDistance As Double, ByRef hitPartIndex As Integer, ByRef hitSegmentIndex As Integer, ByRef bRightSide As Boolean) As Boolean
    End Interface

    ''' <summary>Conversions between these geometries and NetTopologySuite's.</summary>
    Friend NotInheritable Class NtsBridge
        Friend Shared ReadOnly Factory As New Nts.GeometryFactory()

        Friend Shared Function ToCoordinate(ByVal p As Point) As Nts.Coordinate
            Return New Nts.CoordinateZ(p.X, p.Y, p.Z)
        End Function

        Friend Shared Function ToNts(ByVal g As IGeometry) As Nts.Geometry
            If g Is Nothing Then Return Factory.CreateGeometryCollection()
            Return CType(g, GeometryBase).ToNtsGeometry()
        End Function

        Friend Shared Function FromNts(ByVal g As Nts.Geometry, ByVal sr As ISpatialReference, ByVal wanted As esriGeometryType) As IGeometry
            Dim result As GeometryBase
            Select Case wanted
                Case esriGeometryType.esriGeometryPoint
                    If g.IsEmpty Then
                        result = New Point()
                    Else
                        Dim c = If(TypeOf g Is Nts.Point, g.Coordinate, g.Centroid.Coordinate)
                        result = New Point(c.X, c.Y, If(Double.IsNaN(c.Z), 0, c.Z))
                    End If
                Case esriGeometryType.esriGeometryMultipoint
                    Dim mp As New Multipoint()
                    For Each c In g.Coordinates
                        mp.Parts(0).Add(New Point(c.X, c.Y, If(Double.IsNaN(c.Z), 0, c.Z)))
                    Next
                    result = mp
                Case esriGeometryType.esriGeometryPolyline
                    Dim pl As New Polyline()
                    For i As Integer = 0 To g.NumGeometries - 1
                        Dim part = g.GetGeometryN(i)
                        If TypeOf part Is Nts.LineString AndAlso Not part.IsEmpty Then pl.Parts.Add(ToPoints(part.Coordinates))
                        If TypeOf part Is Nts.Polygon Then pl.Parts.Add(ToPoints(CType(part, Nts.Polygon).ExteriorRing.Coordinates))
                    Next
                    result = pl
                Case Else
                    Dim pg As New Polygon()
                    For i As Integer = 0 To g.NumGeometries - 1
                        Dim part = TryCast(g.GetGeometryN(i), Nts.Polygon)
                        If part Is Nothing OrElse part.IsEmpty Then Continue For
                        ' Exterior rings run clockwise and holes counterclockwise.
                        pg.Parts.Add(ToPoints(Oriented(part.ExteriorRing.Coordinates, True)))
                        For Each hole In part.InteriorRings
                            pg.Parts.Add(ToPoints(Oriented(hole.Coordinates, False)))
                        Next
                    Next
                    result = pg
            End Select
            result.SpatialReference = sr
            Return result
        End Function

        Private Shared Function Oriented(ByVal coords As Nts.Coordinate(), ByVal clockwise As Boolean) As Nts.Coordinate()
            Dim ccw As Boolean = NetTopologySuite.Algorithm.Orientation.IsCCW(coords)
            If ccw = clockwise Then
                Dim copy = CType(coords.Clone(), Nts.Coordinate())
                System.Array.Reverse(copy)
                Return copy
            End If
            Return coords
        End Function

        Private Shared Function ToPoints(ByVal coords As Nts.Coordinate()) As List(Of Point)
            Return coords.Select(Function(c) New Point(c.X, c.Y, If(Double.IsNaN(c.Z), 0, c.Z))).ToList()
        End Function
    End Class

    ''' <summary>What every geometry shares: its spatial reference, envelope and the operators.</summary>
    Public MustInherit Class GeometryBase
        Implements IGeometry, IClone, ITopologicalOperator2, IRelationalOperator, IProximityOperator, IZAware, IMAware

        Private m_spatialReference As ISpatialReference
        Private m_zAware As Boolean
        Private m_mAware As Boolean
        Private m_knownSimple As Boolean

        Friend MustOverride Function ToNtsGeometry() As Nts.Geometry
        Friend MustOverride Function CopyShape() As GeometryBase
        Public MustOverride ReadOnly Property GeometryType() As esriGeometryType Implements IGeometry.GeometryType
        Public MustOverride ReadOnly Property IsEmpty() As Boolean Implements IGeometry.IsEmpty
        Public MustOverride Sub SetEmpty() Implements IGeometry.SetEmpty
        Friend MustOverride Sub Transform(ByVal f As Func(Of Point, Point))

        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Return m_spatialReference
            End Get
            Set(ByVal value As ISpatialReference)
                m_spatialReference = value
            End Set
        End Property

        Public Overridable ReadOnly Property Envelope() As IEnvelope Implements IGeometry.Envelope
            Get
                Dim env As New Envelope()
                QueryEnvelope(env)
                Return env
            End Get
        End Property

        Public Sub QueryEnvelope(ByVal outEnvelope As IEnvelope) Implements IGeometry.QueryEnvelope
            Dim e = ToNtsGeometry().EnvelopeInternal
            If e.IsNull Then
                outEnvelope.SetEmpty()
            Else
                outEnvelope.PutCoords(e.MinX, e.MinY, e.MaxX, e.MaxY)
            End If
            outEnvelope.SpatialReference = m_spatialReference
        End Sub

        ''' <summary>Moves the coordinates into another reference system.</summary>
        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            If newReferenceSystem Is Nothing Then Return
            If m_spatialReference IsNot Nothing AndAlso Not IsEmpty Then
                Dim source = CType(m_spatialReference, CoordinateSystemReference)
                Dim target = CType(newReferenceSystem, CoordinateSystemReference)
                Transform(Function(p) CoordinateSystemReference.Convert(source, target, p))
            End If
            m_spatialReference = newReferenceSystem
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Dim copy = CopyShape()
            copy.m_spatialReference = m_spatialReference
            copy.m_zAware = m_zAware
            copy.m_mAware = m_mAware
            Return copy
        End Function

        Public Sub Assign(ByVal src As IClone) Implements IClone.Assign
            ' Throws in this stub, unlike ArcObjects, where Assign copies the shape and properties
            ' of the source into this geometry.
            Throw New NotSupportedException("Assign is not used by the plug-in.")
        End Sub

        Public Function IsEqual(ByVal other As IClone) As Boolean Implements IClone.IsEqual
            Return TypeOf other Is GeometryBase AndAlso ToNtsGeometry().EqualsExact(CType(other, GeometryBase).ToNtsGeometry())
        End Function

        Public Function IsIdentical(ByVal other As IClone) As Boolean Implements IClone.IsIdentical
            Return other Is Me
        End Function

        Public Property ZAware() As Boolean Implements IZAware.ZAware
            Get
                Return m_zAware
            End Get
            Set(ByVal value As Boolean)
                m_zAware = value
            End Set
        End Property

        Public Property MAware() As Boolean Implements IMAware.MAware
            Get
                Return m_mAware
            End Get
            Set(ByVal value As Boolean)
                m_mAware = value
            End Set
        End Property

        Private Function Result(ByVal g As Nts.Geometry, ByVal wanted As esriGeometryType) As IGeometry
            Return NtsBridge.FromNts(g, m_spatialReference, wanted)
        End Function

        ''' <summary>The type of a result: the higher dimension of the two, as the host answers.</summary>
        Private Function ResultType(ByVal g As Nts.Geometry) As esriGeometryType
            Select Case g.Dimension
                Case Nts.Dimension.Surface : Return esriGeometryType.esriGeometryPolygon
                Case Nts.Dimension.Curve : Return esriGeometryType.esriGeometryPolyline
                Case Else : Return If(g.NumPoints = 1, esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint)
            End Select
        End Function

        Public Function Buffer(ByVal distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Return Result(ToNtsGeometry().Buffer(distance), esriGeometryType.esriGeometryPolygon)
        End Function

        Public Function Union(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.Union
            Dim u = ToNtsGeometry().Union(NtsBridge.ToNts(other))
            If GeometryType = esriGeometryType.esriGeometryPolyline Then
                ' Paths that meet end to end become one path, as in the host's simple polylines.
                Dim merger As New NetTopologySuite.Operation.Linemerge.LineMerger()
                merger.Add(u)
                u = NtsBridge.Factory.BuildGeometry(merger.GetMergedLineStrings())
            End If
            Return Result(u, If(GeometryType = esriGeometryType.esriGeometryPoint, ResultType(u), GeometryType))
        End Function

        Public Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Dim wanted As esriGeometryType
            Select Case resultDimension
                Case esriGeometryDimension.esriGeometry0Dimension : wanted = esriGeometryType.esriGeometryMultipoint
                Case esriGeometryDimension.esriGeometry1Dimension : wanted = esriGeometryType.esriGeometryPolyline
                Case Else : wanted = esriGeometryType.esriGeometryPolygon
            End Select
            Return Result(ToNtsGeometry().Intersection(NtsBridge.ToNts(other)), wanted)
        End Function

        Public Function Difference(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.Difference
            Return Result(ToNtsGeometry().Difference(NtsBridge.ToNts(other)), GeometryType)
        End Function

        Public Function ConvexHull() As IGeometry Implements ITopologicalOperator.ConvexHull
            Dim hull = ToNtsGeometry().ConvexHull()
            Return Result(hull, ResultType(hull))
        End Function

        Public Function Boundary() As IGeometry Implements ITopologicalOperator.Boundary
            Dim b = ToNtsGeometry().Boundary
            Return Result(b, ResultType(b))
        End Function

        ''' <summary>Splits the geometry by a line into the parts left and right of it.</summary>
        Public Sub Cut(ByVal cutter As IPolyline, ByRef leftGeom As IGeometry, ByRef rightGeom As IGeometry) Implements ITopologicalOperator.Cut
            Dim shape = ToNtsGeometry()
            Dim line = NtsBridge.ToNts(cutter)
            Dim pieces As New List(Of Nts.Geometry)
            If shape.Dimension = Nts.Dimension.Surface Then
                Dim polygonizer As New NetTopologySuite.Operation.Polygonize.Polygonizer()
                polygonizer.Add(shape.Boundary.Union(line))
                For Each piece As Nts.Geometry In polygonizer.GetPolygons()
                    If shape.Contains(piece.InteriorPoint) Then pieces.Add(piece)
                Next
            Else
                Dim split = shape.Difference(line)
                For i As Integer = 0 To split.NumGeometries - 1
                    pieces.Add(split.GetGeometryN(i))
                Next
            End If
            If pieces.Count < 2 Then Throw New InvalidOperationException("The cutter does not split the geometry.")
            Dim lefts As New List(Of Nts.Geometry), rights As New List(Of Nts.Geometry)
            Dim cutterCurve = CType(cutter, ICurve)
            For Each piece In pieces
                Dim inside = piece.InteriorPoint.Coordinate
                Dim near As New Point(), along As Double, from As Double, right As Boolean
                cutterCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, New Point(inside.X, inside.Y), False, near, along, from, right)
                If right Then rights.Add(piece) Else lefts.Add(piece)
            Next
            leftGeom = Result(NtsBridge.Factory.BuildGeometry(lefts).Union(), GeometryType)
            rightGeom = Result(NtsBridge.Factory.BuildGeometry(rights).Union(), GeometryType)
        End Sub

        ''' <summary>Makes the geometry valid: rings closed and oriented, overlaps dissolved.</summary>
        Public Sub Simplify() Implements ITopologicalOperator.Simplify
            Dim g = ToNtsGeometry()
            If GeometryType = esriGeometryType.esriGeometryPolygon Then g = g.Buffer(0)
            If GeometryType = esriGeometryType.esriGeometryPoint OrElse g.IsEmpty AndAlso IsEmpty Then Return
            Dim simple = CType(NtsBridge.FromNts(g, m_spatialReference, GeometryType), GeometryBase)
            CopyFrom(simple)
            m_knownSimple = True
        End Sub

        Friend MustOverride Sub CopyFrom(ByVal other As GeometryBase)

        Public ReadOnly Property IsSimple() As Boolean Implements ITopologicalOperator.IsSimple
            Get
                Return ToNtsGeometry().IsValid
            End Get
        End Property

        Public Property IsKnownSimple() As Boolean Implements ITopologicalOperator2.IsKnownSimple
            Get
                Return m_knownSimple
            End Get
            Set(ByVal value As Boolean)
                m_knownSimple = value
            End Set
        End Property

        Public Sub ConstructUnion(ByVal geometries As IEnumGeometry) Implements ITopologicalOperator.ConstructUnion
            Dim all As New List(Of Nts.Geometry)
            geometries.Reset()
            Dim g As IGeometry = geometries.Next()
            While g IsNot Nothing
                all.Add(NtsBridge.ToNts(g))
                g = geometries.Next()
            End While
            CopyFrom(CType(NtsBridge.FromNts(NetTopologySuite.Operation.Union.UnaryUnionOp.Union(all), m_spatialReference, GeometryType), GeometryBase))
        End Sub

        Public Function Contains(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Return ToNtsGeometry().Contains(NtsBridge.ToNts(other))
        End Function

        Public Function Within(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Within
            Return ToNtsGeometry().Within(NtsBridge.ToNts(other))
        End Function

        Public Function Disjoint(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Return ToNtsGeometry().Disjoint(NtsBridge.ToNts(other))
        End Function

        Public Function Touches(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Touches
            Return ToNtsGeometry().Touches(NtsBridge.ToNts(other))
        End Function

        Public Function Overlaps(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Overlaps
            Return ToNtsGeometry().Overlaps(NtsBridge.ToNts(other))
        End Function

        Public Function Crosses(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Crosses
            Return ToNtsGeometry().Crosses(NtsBridge.ToNts(other))
        End Function

        Public Shadows Function Equals(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Equals
            Return other IsNot Nothing AndAlso ToNtsGeometry().EqualsTopologically(NtsBridge.ToNts(other))
        End Function

        Public Function ReturnDistance(ByVal other As IGeometry) As Double Implements IProximityOperator.ReturnDistance
            Return ToNtsGeometry().Distance(NtsBridge.ToNts(other))
        End Function

        Public Function ReturnNearestPoint(ByVal p As IPoint, ByVal extension As esriSegmentExtension) As IPoint Implements IProximityOperator.ReturnNearestPoint
            ' The extension argument is ignored, so the nearest point always lies on the geometry
            ' itself. ArcObjects instead finds the nearest point on the extended curve when an
            ' extension is asked for.
            Dim nearest = NetTopologySuite.Operation.Distance.DistanceOp.NearestPoints(ToNtsGeometry(), NtsBridge.ToNts(p))(0)
            Return New Point(nearest.X, nearest.Y) With {.SpatialReference = m_spatialReference}
        End Function
    End Class

    Public Class Point
        Inherits GeometryBase
        Implements IPoint

        Private m_x As Double = Double.NaN
        Private m_y As Double = Double.NaN
        ''' <summary>
        ''' A new point has NaN for X, Y and M but 0 for Z in this stub, unlike ArcObjects, where
        ''' the Z of a new point is NaN as well.
        ''' </summary>
        Private m_z As Double
        Private m_m As Double = Double.NaN

        Public Sub New()
        End Sub

        Public Sub New(ByVal x As Double, ByVal y As Double, Optional ByVal z As Double = 0)
            m_x = x
            m_y = y
            m_z = z
        End Sub

        Public Property X() As Double Implements IPoint.X
            Get
                Return m_x
            End Get
            Set(ByVal value As Double)
                m_x = value
            End Set
        End Property

        Public Property Y() As Double Implements IPoint.Y
            Get
                Return m_y
            End Get
            Set(ByVal value As Double)
                m_y = value
            End Set
        End Property

        Public Property Z() As Double Implements IPoint.Z
            Get
                Return m_z
            End Get
            Set(ByVal value As Double)
                m_z = value
            End Set
        End Property

        Public Property M() As Double Implements IPoint.M
            Get
                Return m_m
            End Get
            Set(ByVal value As Double)
                m_m = value
            End Set
        End Property

        Public Sub PutCoords(ByVal X As Double, ByVal Y As Double) Implements IPoint.PutCoords
            m_x = X
            m_y = Y
        End Sub

        Public Sub QueryCoords(ByRef X As Double, ByRef Y As Double) Implements IPoint.QueryCoords
            X = m_x
            Y = m_y
        End Sub

        Public Overrides ReadOnly Property GeometryType() As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty() As Boolean
            Get
                Return Double.IsNaN(m_x) OrElse Double.IsNaN(m_y)
            End Get
        End Property

        Public Overrides Sub SetEmpty()
            m_x = Double.NaN
            m_y = Double.NaN
        End Sub

        Friend Overrides Function ToNtsGeometry() As Nts.Geometry
            If IsEmpty Then Return NtsBridge.Factory.CreatePoint()
            Return NtsBridge.Factory.CreatePoint(NtsBridge.ToCoordinate(Me))
        End Function

        Friend Overrides Function CopyShape() As GeometryBase
            Return New Point(m_x, m_y, m_z) With {.M = m_m}
        End Function

        Friend Overrides Sub CopyFrom(ByVal other As GeometryBase)
            Dim p = CType(other, Point)
            m_x = p.X : m_y = p.Y : m_z = p.Z
        End Sub

        Friend Overrides Sub Transform(ByVal f As Func(Of Point, Point))
            CopyFrom(f(Me))
        End Sub
    End Class

    Public Class PointClass
        Inherits Point
    End Class

    Public Class Envelope
        Inherits GeometryBase
        Implements IEnvelope

        Private m_xMin As Double = Double.NaN, m_yMin As Double = Double.NaN, m_xMax As Double = Double.NaN, m_yMax As Double = Double.NaN

        Public Property XMin() As Double Implements IEnvelope.XMin
            Get
                Return m_xMin
            End Get
            Set(ByVal value As Double)
                m_xMin = value
            End Set
        End Property

        Public Property YMin() As Double Implements IEnvelope.YMin
            Get
                Return m_yMin
            End Get
            Set(ByVal value As Double)
                m_yMin = value
            End Set
        End Property

        Public Property XMax() As Double Implements IEnvelope.XMax
            Get
                Return m_xMax
            End Get
            Set(ByVal value As Double)
                m_xMax = value
            End Set
        End Property

        Public Property YMax() As Double Implements IEnvelope.YMax
            Get
                Return m_yMax
            End Get
            Set(ByVal value As Double)
                m_yMax = value
            End Set
        End Property

        Public ReadOnly Property Width() As Double Implements IEnvelope.Width
            Get
                Return m_xMax - m_xMin
            End Get
        End Property

        Public ReadOnly Property Height() As Double Implements IEnvelope.Height
            Get
                Return m_yMax - m_yMin
            End Get
        End Property

        Public Sub PutCoords(ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double) Implements IEnvelope.PutCoords
            m_xMin = Math.Min(XMin, XMax) : m_xMax = Math.Max(XMin, XMax)
            m_yMin = Math.Min(YMin, YMax) : m_yMax = Math.Max(YMin, YMax)
        End Sub

        Public Sub Union(ByVal inEnvelope As IEnvelope) Implements IEnvelope.Union
            If inEnvelope Is Nothing OrElse inEnvelope.IsEmpty Then Return
            If IsEmpty Then
                PutCoords(inEnvelope.XMin, inEnvelope.YMin, inEnvelope.XMax, inEnvelope.YMax)
            Else
                PutCoords(Math.Min(m_xMin, inEnvelope.XMin), Math.Min(m_yMin, inEnvelope.YMin), Math.Max(m_xMax, inEnvelope.XMax), Math.Max(m_yMax, inEnvelope.YMax))
            End If
        End Sub

        ''' <summary>Grows the envelope about its center, by a ratio or by distances.</summary>
        Public Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean) Implements IEnvelope.Expand
            Dim halfW = If(asRatio, Width * dx / 2, Width / 2 + dx)
            Dim halfH = If(asRatio, Height * dy / 2, Height / 2 + dy)
            Dim cx = (m_xMin + m_xMax) / 2, cy = (m_yMin + m_yMax) / 2
            PutCoords(cx - halfW, cy - halfH, cx + halfW, cy + halfH)
        End Sub

        Public Overrides ReadOnly Property GeometryType() As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty() As Boolean
            Get
                Return Double.IsNaN(m_xMin)
            End Get
        End Property

        Public Overrides Sub SetEmpty()
            m_xMin = Double.NaN : m_yMin = Double.NaN : m_xMax = Double.NaN : m_yMax = Double.NaN
        End Sub

        Friend Overrides Function ToNtsGeometry() As Nts.Geometry
            If IsEmpty Then Return NtsBridge.Factory.CreatePolygon()
            Return NtsBridge.Factory.ToGeometry(New Nts.Envelope(m_xMin, m_xMax, m_yMin, m_yMax))
        End Function

        Friend Overrides Function CopyShape() As GeometryBase
            Dim copy As New Envelope()
            copy.CopyFrom(Me)
            Return copy
        End Function

        Friend Overrides Sub CopyFrom(ByVal other As GeometryBase)
            Dim e = CType(other, Envelope)
            m_xMin = e.m_xMin : m_yMin = e.m_yMin : m_xMax = e.m_xMax : m_yMax = e.m_yMax
        End Sub

        Friend Overrides Sub Transform(ByVal f As Func(Of Point, Point))
            Dim a = f(New Point(m_xMin, m_yMin)), b = f(New Point(m_xMax, m_yMax))
            PutCoords(a.X, a.Y, b.X, b.Y)
        End Sub
    End Class

    Public Class EnvelopeClass
        Inherits Envelope
    End Class

    ''' <summary>A geometry made of parts, each a list of points: multipoints, polylines and polygons.</summary>
    Public MustInherit Class PartsGeometry
        Inherits GeometryBase
        Implements IPointCollection, IGeometryCollection

        Friend ReadOnly Parts As New List(Of List(Of Point))

        Friend Overrides Sub CopyFrom(ByVal other As GeometryBase)
            Parts.Clear()
            For Each part In CType(other, PartsGeometry).Parts
                Parts.Add(part.Select(Function(p) CType(p.CopyShape(), Point)).ToList())
            Next
        End Sub

        Friend Overrides Function CopyShape() As GeometryBase
            Dim copy = CType(Activator.CreateInstance(Me.GetType()), PartsGeometry)
            copy.CopyFrom(Me)
            Return copy
        End Function

        Friend Overrides Sub Transform(ByVal f As Func(Of Point, Point))
            For Each part In Parts
                For i As Integer = 0 To part.Count - 1
                    part(i) = f(part(i))
                Next
            Next
        End Sub

        Friend ReadOnly Property AllPoints() As IEnumerable(Of Point)
            Get
                Return Parts.SelectMany(Function(p) p)
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty() As Boolean
            Get
                Return Not AllPoints.Any()
            End Get
        End Property

        Public Overrides Sub SetEmpty()
            Parts.Clear()
        End Sub

        Public ReadOnly Property PointCount() As Integer Implements IPointCollection.PointCount
            Get
                Return AllPoints.Count()
            End Get
        End Property

        Public ReadOnly Property Point(ByVal i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Dim p = AllPoints.ElementAt(i)
                Return New Point(p.X, p.Y, p.Z) With {.M = p.M, .SpatialReference = SpatialReference}
            End Get
        End Property

        ''' <summary>
        ''' The before and after positions count only within the last part here. ArcObjects counts
        ''' these indices across every point of the collection, so the two agree only for
        ''' single-part geometries.
        ''' </summary>
        Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            If Parts.Count = 0 Then Parts.Add(New List(Of Point))
            Dim p As New Point(inPoint.X, inPoint.Y, inPoint.Z) With {.M = inPoint.M}
            Dim last = Parts(Parts.Count - 1)
            If before IsNot Nothing Then
                last.Insert(CInt(before), p)
            ElseIf after IsNot Nothing Then
                last.Insert(CInt(after) + 1, p)
            Else
                last.Add(p)
            End If
        End Sub

        Public Sub UpdatePoint(ByVal i As Integer, ByVal p As IPoint) Implements IPointCollection.UpdatePoint
            For Each part In Parts
                If i < part.Count Then
                    part(i) = New Point(p.X, p.Y, p.Z) With {.M = p.M}
                    Return
                End If
                i -= part.Count
            Next
        End Sub

        Public Sub RemovePoints(ByVal index As Integer, ByVal count As Integer) Implements IPointCollection.RemovePoints
            For n As Integer = 1 To count
                Dim i = index
                For Each part In Parts
                    If i < part.Count Then
                        part.RemoveAt(i)
                        Exit For
                    End If
                    i -= part.Count
                Next
            Next
        End Sub

        Public ReadOnly Property GeometryCount() As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return Parts.Count
            End Get
        End Property

        ''' <summary>A copy of one part, as a path, ring or point.</summary>
        Public ReadOnly Property Geometry(ByVal index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Dim part As PartsGeometry
                Select Case GeometryType
                    Case esriGeometryType.esriGeometryPolygon : part = New Ring()
                    Case esriGeometryType.esriGeometryMultipoint
                        Return Me.Point(index)
                    Case Else : part = New Path()
                End Select
                part.Parts.Add(Parts(index).Select(Function(p) CType(p.CopyShape(), Point)).ToList())
                part.SpatialReference = SpatialReference
                Return part
            End Get
        End Property

        ''' <summary>
        ''' The before and after arguments are ignored: parts are always appended, and a point
        ''' always goes to the end of the first part. ArcObjects inserts at the given position.
        ''' </summary>
        Public Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            If TypeOf inGeometry Is Point Then
                If Parts.Count = 0 Then Parts.Add(New List(Of Point))
                Parts(0).Add(CType(CType(inGeometry, Point).CopyShape(), Point))
                Return
            End If
            For Each part In CType(inGeometry, PartsGeometry).Parts
                Parts.Add(part.Select(Function(p) CType(p.CopyShape(), Point)).ToList())
            Next
        End Sub
    End Class

    Public Class Multipoint
        Inherits PartsGeometry
        Implements IMultipoint

        Public Sub New()
            Parts.Add(New List(Of Point))
        End Sub

        Public Overrides ReadOnly Property GeometryType() As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryMultipoint
            End Get
        End Property

        Friend Overrides Function ToNtsGeometry() As Nts.Geometry
            Return NtsBridge.Factory.CreateMultiPoint(AllPoints.Select(Function(p) NtsBridge.Factory.CreatePoint(NtsBridge.ToCoordinate(p))).ToArray())
        End Function
    End Class

    Public Class MultipointClass
        Inherits Multipoint
    End Class

    ''' <summary>Paths, rings, lines, polylines and polygons: curves measured along their parts in order.</summary>
    Public MustInherit Class CurveGeometry
        Inherits PartsGeometry
        Implements ICurve

        Private Function Segments() As IEnumerable(Of Tuple(Of Point, Point))
            Return Parts.SelectMany(Function(part) Enumerable.Range(0, Math.Max(0, part.Count - 1)).Select(Function(i) Tuple.Create(part(i), part(i + 1))))
        End Function

        Private Shared Function Dist(ByVal a As Point, ByVal b As Point) As Double
            Return Math.Sqrt((a.X - b.X) ^ 2 + (a.Y - b.Y) ^ 2)
        End Function

        Public ReadOnly Property Length() As Double Implements ICurve.Length
            Get
                Return Segments().Sum(Function(s) Dist(s.Item1, s.Item2))
            End Get
        End Property

        Public Property FromPoint() As IPoint Implements ICurve.FromPoint
            Get
                Dim p As New Point()
                QueryFromPoint(p)
                Return p
            End Get
            Set(ByVal value As IPoint)
                Parts(0)(0) = New Point(value.X, value.Y, value.Z)
            End Set
        End Property

        Public Property ToPoint() As IPoint Implements ICurve.ToPoint
            Get
                Dim p As New Point()
                QueryToPoint(p)
                Return p
            End Get
            Set(ByVal value As IPoint)
                Dim last = Parts(Parts.Count - 1)
                last(last.Count - 1) = New Point(value.X, value.Y, value.Z)
            End Set
        End Property

        Public ReadOnly Property IsClosed() As Boolean Implements ICurve.IsClosed
            Get
                Dim f = FromPoint, t = ToPoint
                Return Not f.IsEmpty AndAlso f.X = t.X AndAlso f.Y = t.Y
            End Get
        End Property

        Private Shared Sub Put(ByVal source As Point, ByVal target As IPoint, ByVal sr As ISpatialReference)
            target.PutCoords(source.X, source.Y)
            target.Z = source.Z
            target.SpatialReference = sr
        End Sub

        Public Sub QueryFromPoint(ByVal from As IPoint) Implements ICurve.QueryFromPoint
            If IsEmpty Then from.SetEmpty() Else Put(AllPoints.First(), from, SpatialReference)
        End Sub

        Public Sub QueryToPoint(ByVal [to] As IPoint) Implements ICurve.QueryToPoint
            If IsEmpty Then [to].SetEmpty() Else Put(AllPoints.Last(), [to], SpatialReference)
        End Sub

        ''' <summary>The point at a distance along the curve (or a ratio of its length).</summary>
        Public Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal distanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint) Implements ICurve.QueryPoint
            Dim target = If(asRatio, distanceAlongCurve * Length, distanceAlongCurve)
            Dim walked As Double = 0
            For Each s In Segments()
                Dim d = Dist(s.Item1, s.Item2)
                If walked + d >= target AndAlso d > 0 Then
                    Dim t = (target - walked) / d
                    If t < 0 Then t = 0
                    Put(New Point(s.Item1.X + t * (s.Item2.X - s.Item1.X), s.Item1.Y + t * (s.Item2.Y - s.Item1.Y), s.Item1.Z + t * (s.Item2.Z - s.Item1.Z)), outPoint, SpatialReference)
                    Return
                End If
                walked += d
            Next
            QueryToPoint(outPoint)
        End Sub

        ''' <summary>The nearest point on the curve, its distance along the curve and from it, and the side.</summary>
        Public Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef distanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean) Implements ICurve.QueryPointAndDistance
            Dim best As Double = Double.MaxValue, walked As Double = 0
            Dim nearest As Point = Nothing
            For Each s In Segments()
                Dim a = s.Item1, b = s.Item2
                Dim d = Dist(a, b)
                Dim t As Double = 0
                If d > 0 Then t = Math.Max(0, Math.Min(1, ((inPoint.X - a.X) * (b.X - a.X) + (inPoint.Y - a.Y) * (b.Y - a.Y)) / (d * d)))
                Dim p As New Point(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y), a.Z + t * (b.Z - a.Z))
                Dim away = Math.Sqrt((p.X - inPoint.X) ^ 2 + (p.Y - inPoint.Y) ^ 2)
                If away < best Then
                    best = away
                    nearest = p
                    distanceAlongCurve = walked + t * d
                    bRightSide = ((b.X - a.X) * (inPoint.Y - a.Y) - (b.Y - a.Y) * (inPoint.X - a.X)) < 0
                End If
                walked += d
            Next
            If nearest Is Nothing Then Return
            distanceFromCurve = best
            If asRatio AndAlso walked > 0 Then distanceAlongCurve /= walked
            Put(nearest, outPoint, SpatialReference)
        End Sub

        ''' <summary>The part of the curve between two distances (or ratios) along it, as a polyline.</summary>
        Public Sub GetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve) Implements ICurve.GetSubcurve
            Dim total = Length
            If asRatio Then fromDistance *= total : toDistance *= total
            Dim result As New Polyline() With {.SpatialReference = SpatialReference}
            Dim pts As New List(Of Point)
            Dim walked As Double = 0
            For Each s In Segments()
                Dim d = Dist(s.Item1, s.Item2)
                Dim a = Math.Max(fromDistance, walked), b = Math.Min(toDistance, walked + d)
                If b >= a AndAlso d > 0 Then
                    Dim ta = (a - walked) / d, tb = (b - walked) / d
                    Dim pa As New Point(s.Item1.X + ta * (s.Item2.X - s.Item1.X), s.Item1.Y + ta * (s.Item2.Y - s.Item1.Y), s.Item1.Z + ta * (s.Item2.Z - s.Item1.Z))
                    Dim pb As New Point(s.Item1.X + tb * (s.Item2.X - s.Item1.X), s.Item1.Y + tb * (s.Item2.Y - s.Item1.Y), s.Item1.Z + tb * (s.Item2.Z - s.Item1.Z))
                    If pts.Count = 0 OrElse Dist(pts(pts.Count - 1), pa) > 0 Then pts.Add(pa)
                    pts.Add(pb)
                End If
                walked += d
            Next
            ' A range that starts or ends on a vertex meets it twice; the repeat is dropped.
            Dim kept = pts.Where(Function(p, i) i = 0 OrElse Dist(pts(i - 1), p) > 0).ToList()
            If kept.Count = 1 AndAlso pts.Count > 1 Then kept.Add(pts(pts.Count - 1))
            If kept.Count > 0 Then result.Parts.Add(kept)
            outSubcurve = result
        End Sub

        Public Sub ReverseOrientation() Implements ICurve.ReverseOrientation
            Parts.Reverse()
            For Each part In Parts
                part.Reverse()
            Next
        End Sub

        Friend Overrides Function ToNtsGeometry() As Nts.Geometry
            Dim lines = Parts.Where(Function(p) p.Count >= 2).Select(Function(p) NtsBridge.Factory.CreateLineString(p.Select(Function(q) NtsBridge.ToCoordinate(q)).ToArray())).ToArray()
            If lines.Length = 1 Then Return lines(0)
            Return NtsBridge.Factory.CreateMultiLineString(lines)
        End Function
    End Class

    Public Class Polyline
        Inherits CurveGeometry
        Implements IPolyline

        Public Overrides ReadOnly Property GeometryType() As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolyline
            End Get
        End Property
    End Class

    Public Class PolylineClass
        Inherits Polyline
    End Class

    Public Class Path
        Inherits CurveGeometry
        Implements IPath

        Public Overrides ReadOnly Property GeometryType() As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPath
            End Get
        End Property
    End Class

    Public Class Line
        Inherits CurveGeometry
        Implements ILine

        Public Sub PutCoords(ByVal from As IPoint, ByVal [to] As IPoint) Implements ILine.PutCoords
            Parts.Clear()
            Parts.Add(New List(Of Point) From {New Point(from.X, from.Y, from.Z), New Point([to].X, [to].Y, [to].Z)})
        End Sub

        Public Overrides ReadOnly Property GeometryType() As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryLine
            End Get
        End Property
    End Class

    Public Class Ring
        Inherits CurveGeometry
        Implements IRing

        Public Overrides ReadOnly Property GeometryType() As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryRing
            End Get
        End Property
    End Class

    Public Class Polygon
        Inherits CurveGeometry
        Implements IPolygon, IArea

        Public Overrides ReadOnly Property GeometryType() As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property

        ''' <summary>Closes every ring by repeating its first point at its end.</summary>
        Public Sub Close() Implements IPolygon.Close
            For Each part In Parts
                If part.Count > 0 AndAlso (part(0).X <> part(part.Count - 1).X OrElse part(0).Y <> part(part.Count - 1).Y) Then
                    part.Add(CType(part(0).CopyShape(), Point))
                End If
            Next
        End Sub

        Friend Overrides Function ToNtsGeometry() As Nts.Geometry
            ' Clockwise rings are shells, counterclockwise rings are holes of the shell before them.
            Dim polygons As New List(Of Nts.Polygon)
            Dim shell As Nts.LinearRing = Nothing
            Dim holes As New List(Of Nts.LinearRing)
            For Each part In Parts.Where(Function(p) p.Count >= 3)
                Dim coords = part.Select(Function(q) NtsBridge.ToCoordinate(q)).ToList()
                If Not coords(0).Equals2D(coords(coords.Count - 1)) Then coords.Add(coords(0).Copy())
                If coords.Count < 4 Then Continue For
                Dim ring = NtsBridge.Factory.CreateLinearRing(coords.ToArray())
                If shell IsNot Nothing AndAlso NetTopologySuite.Algorithm.Orientation.IsCCW(ring.Coordinates) Then
                    holes.Add(ring)
                Else
                    If shell IsNot Nothing Then polygons.Add(NtsBridge.Factory.CreatePolygon(shell, holes.ToArray()))
                    shell = ring
                    holes.Clear()
                End If
            Next
            If shell IsNot Nothing Then polygons.Add(NtsBridge.Factory.CreatePolygon(shell, holes.ToArray()))
            If polygons.Count = 1 Then Return polygons(0)
            Return NtsBridge.Factory.CreateMultiPolygon(polygons.ToArray())
        End Function

        Public ReadOnly Property Area() As Double Implements IArea.Area
            Get
                Return ToNtsGeometry().Area
            End Get
        End Property

        Public ReadOnly Property Centroid() As IPoint Implements IArea.Centroid
            Get
                Return CType(NtsBridge.FromNts(ToNtsGeometry().Centroid, SpatialReference, esriGeometryType.esriGeometryPoint), IPoint)
            End Get
        End Property

        Public ReadOnly Property LabelPoint() As IPoint Implements IArea.LabelPoint
            Get
                Return CType(NtsBridge.FromNts(ToNtsGeometry().InteriorPoint, SpatialReference, esriGeometryType.esriGeometryPoint), IPoint)
            End Get
        End Property
    End Class

    Public Class PolygonClass
        Inherits Polygon
    End Class

    ''' <summary>A collection of geometries of any kind, read with Reset/Next.</summary>
    Public Class GeometryBag
        Implements IGeometryBag, IGeometryCollection, IEnumGeometry

        Private ReadOnly m_items As New List(Of IGeometry)
        Private m_position As Integer
        Private m_spatialReference As ISpatialReference

        Public ReadOnly Property GeometryType() As esriGeometryType Implements IGeometry.GeometryType
            Get
                Return esriGeometryType.esriGeometryBag
            End Get
        End Property

        Public ReadOnly Property IsEmpty() As Boolean Implements IGeometry.IsEmpty
            Get
                Return m_items.Count = 0
            End Get
        End Property

        Public ReadOnly Property Envelope() As IEnvelope Implements IGeometry.Envelope
            Get
                Dim env As New Envelope()
                QueryEnvelope(env)
                Return env
            End Get
        End Property

        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Return m_spatialReference
            End Get
            Set(ByVal value As ISpatialReference)
                m_spatialReference = value
            End Set
        End Property

        Public Sub SetEmpty() Implements IGeometry.SetEmpty
            m_items.Clear()
        End Sub

        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            For Each g In m_items
                g.Project(newReferenceSystem)
            Next
            m_spatialReference = newReferenceSystem
        End Sub

        Public Sub QueryEnvelope(ByVal outEnvelope As IEnvelope) Implements IGeometry.QueryEnvelope
            outEnvelope.SetEmpty()
            For Each g In m_items
                outEnvelope.Union(g.Envelope)
            Next
        End Sub

        Public ReadOnly Property GeometryCount() As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return m_items.Count
            End Get
        End Property

        Public ReadOnly Property Geometry(ByVal index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return m_items(index)
            End Get
        End Property

        ''' <summary>
        ''' The before and after arguments are ignored and every geometry is appended at the end,
        ''' unlike ArcObjects, which inserts it at the given position.
        ''' </summary>
        Public Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            m_items.Add(inGeometry)
        End Sub

        Public Function [Next]() As IGeometry Implements IEnumGeometry.Next
            If m_position >= m_items.Count Then Return Nothing
            m_position += 1
            Return m_items(m_position - 1)
        End Function

        Public Sub Reset() Implements IEnumGeometry.Reset
            m_position = 0
        End Sub

        Public ReadOnly Property Count() As Integer Implements IEnumGeometry.Count
            Get
                Return m_items.Count
            End Get
        End Property
    End Class

    Public Class GeometryBagClass
        Inherits GeometryBag
    End Class

End Namespace
