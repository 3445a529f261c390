' Stand-in for the host's hit test of lines (ESRI.ArcGIS.Geometry.IHitTest): the vertex, or the
' point on the line, nearest to a query point within a search radius.
Namespace ESRI.ArcGIS.Geometry

    Partial Public Class CurveGeometry
        Implements IHitTest

        ''' <summary>
        ''' For a vertex: the nearest vertex within the radius, with its part and its index in the part
        ''' as the segment index. For the boundary: the nearest point on the curve within the radius.
        ''' The side tells whether the query point lies right of the curve. False when nothing is that near.
        ''' </summary>
        Public Function HitTest(ByVal QueryPoint As IPoint, ByVal searchRadius As Double, ByVal geometryPart As esriGeometryHitPartType, ByVal hitPoint As IPoint, ByRef hitDistance As Double, ByRef hitPartIndex As Integer, ByRef hitSegmentIndex As Integer, ByRef bRightSide As Boolean) As Boolean Implements IHitTest.HitTest
            Dim along, away As Double
            Dim nearest As New Point()
            QueryPointAndDistance(esriSegmentExtension.esriNoExtension, QueryPoint, False, nearest, along, away, bRightSide)
            Select Case geometryPart
                Case esriGeometryHitPartType.esriGeometryPartVertex
                    Dim best As Double = Double.MaxValue
                    For partIndex As Integer = 0 To Parts.Count - 1
                        For i As Integer = 0 To Parts(partIndex).Count - 1
                            Dim v = Parts(partIndex)(i)
                            Dim d = Math.Sqrt((v.X - QueryPoint.X) ^ 2 + (v.Y - QueryPoint.Y) ^ 2)
                            If d <= searchRadius AndAlso d < best Then
                                best = d
                                hitPoint.PutCoords(v.X, v.Y)
                                hitPoint.Z = v.Z
                                hitPartIndex = partIndex
                                hitSegmentIndex = i
                            End If
                        Next
                    Next
                    If best = Double.MaxValue Then Return False
                    hitDistance = best
                    Return True
                Case esriGeometryHitPartType.esriGeometryPartBoundary
                    If IsEmpty OrElse away > searchRadius Then Return False
                    hitPoint.PutCoords(nearest.X, nearest.Y)
                    hitDistance = away
                    Return True
            End Select
            Return False
        End Function

    End Class

End Namespace
