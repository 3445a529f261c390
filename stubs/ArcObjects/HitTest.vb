' Stand-in for the host's hit test of lines, polygons and multipoints (IHitTest): the vertex, or the
' point on a line or boundary, nearest a query point within a search radius.

Namespace ESRI.ArcGIS.Geometry

    Partial Public MustInherit Class PartsGeometry
        Implements IHitTest

        ''' <summary>
        ''' Finds the nearest vertex (esriGeometryPartVertex) or point on the curve (any other part)
        ''' within the radius; it gives that point, its distance, the part and the vertex or segment
        ''' index, and whether the query point lies right of the curve.
        ''' </summary>
        Public Function HitTest(ByVal QueryPoint As IPoint, ByVal searchRadius As Double, ByVal geometryPart As esriGeometryHitPartType, ByVal hitPoint As IPoint, ByRef hitDistance As Double, ByRef hitPartIndex As Integer, ByRef hitSegmentIndex As Integer, ByRef bRightSide As Boolean) As Boolean Implements IHitTest.HitTest
            Dim best As Double = Double.MaxValue
            Dim nearest As Point = Nothing
            For p As Integer = 0 To Parts.Count - 1
                Dim part = Parts(p)
                For i As Integer = 0 To part.Count - 1
                    Dim candidate As Point = part(i)
                    If geometryPart <> esriGeometryHitPartType.esriGeometryPartVertex AndAlso TypeOf Me Is CurveGeometry Then
                        If i = part.Count - 1 Then Exit For
                        Dim a = part(i), b = part(i + 1)
                        Dim d2 = (b.X - a.X) ^ 2 + (b.Y - a.Y) ^ 2
                        Dim t As Double = If(d2 > 0, Math.Max(0, Math.Min(1, ((QueryPoint.X - a.X) * (b.X - a.X) + (QueryPoint.Y - a.Y) * (b.Y - a.Y)) / d2)), 0)
                        candidate = New Point(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y), a.Z + t * (b.Z - a.Z))
                    End If
                    Dim away = Math.Sqrt((candidate.X - QueryPoint.X) ^ 2 + (candidate.Y - QueryPoint.Y) ^ 2)
                    If away <= searchRadius AndAlso away < best Then
                        best = away
                        nearest = candidate
                        hitPartIndex = p
                        hitSegmentIndex = i
                        If part.Count > 1 Then
                            Dim a = part(Math.Min(i, part.Count - 2)), b = part(Math.Min(i, part.Count - 2) + 1)
                            bRightSide = ((b.X - a.X) * (QueryPoint.Y - a.Y) - (b.Y - a.Y) * (QueryPoint.X - a.X)) < 0
                        End If
                    End If
                Next
            Next
            If nearest Is Nothing Then Return False
            hitDistance = best
            hitPoint.PutCoords(nearest.X, nearest.Y)
            hitPoint.Z = nearest.Z
            hitPoint.SpatialReference = SpatialReference
            Return True
        End Function

    End Class

End Namespace
