Namespace HECGeoHMS9
Partial Public Class HMSFunctions : Inherits ApFunctions

    ''' <summary>
    ''' The split asked for by doRiverSplit when no river line lies within the search distance of
    ''' the point: without a river to split there is nothing to split at, so the user is told (in
    ''' batch mode the reason is added to C_MSG) and False is returned.
    ''' </summary>
    Public Shared Function doRiverSplitLine(ByVal htParams As Hashtable) As Boolean
        Dim pUserPoint As ESRI.ArcGIS.Geometry.IPoint = htParams.Item("USERPNT")
        Dim sReason As String = "Point: x=" & pUserPoint.X & ",y=" & pUserPoint.Y & " is not near a river line."
        If htParams.Item("ISBATCH") = True Then
            htParams.Item(HMSConfig.C_MSG) = htParams.Item(HMSConfig.C_MSG) & ", " & sReason
        Else
            MsgBox(sReason & vbCrLf & "Zoom in further or move the point onto a river.")
        End If
        Return False
    End Function

End Class
End Namespace
