' Stand-in for the host's hit test of a geometry (ESRI.ArcGIS.Geometry.IHitTest): the vertex of a
' line, ring or multipoint nearest to a point within a search radius.
Namespace ESRI.ArcGIS.Geometry

    Partial Public MustInherit Class PartsGeometry
        Implements IHitTest

        ''' <summary>
        ''' Finds the nearest vertex within the radius (the only part type asked for); the hit point
        ''' takes its coordinates, the part and vertex index and the distance are handed back.
        ''' </summary>
        Public Function HitTest(ByVal QueryPoint As IPoint, ByVal searchRadius As Double, ByVal geometryPart As esriGeometryHitPartType, ByVal hitPoint As IPoint, ByRef hitDistance As Double, ByRef hitPartIndex As Integer, ByRef hitSegmentIndex As Integer, ByRef bRightSide As Boolean) As Boolean Implements IHitTest.HitTest
            If geometryPart <> esriGeometryHitPartType.esriGeometryPartVertex Then Return False
            Dim found As Boolean = False
            For partIndex As Integer = 0 To Parts.Count - 1
                For vertexIndex As Integer = 0 To Parts(partIndex).Count - 1
                    Dim v = Parts(partIndex)(vertexIndex)
                    Dim distance = Math.Sqrt((v.X - QueryPoint.X) ^ 2 + (v.Y - QueryPoint.Y) ^ 2)
                    If distance <= searchRadius AndAlso (Not found OrElse distance < hitDistance) Then
                        found = True
                        hitDistance = distance
                        hitPartIndex = partIndex
                        hitSegmentIndex = vertexIndex
                        hitPoint.PutCoords(v.X, v.Y)
                    End If
                Next
            Next
            Return found
        End Function
    End Class

End Namespace
