' Part of the host stand-in: what the map panel shows. The focus map's display takes the panel's
' size and shows the full extent of the map's layers until something sets another extent; the panel
' draws the outlines of the features of each layer, the frame of each grid and the map's graphics,
' and draws again when the map says it changed. So a pixel of the panel is a place of the map.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry

Public NotInheritable Class MapPanelView

    Private ReadOnly m_panel As Panel
    Private ReadOnly m_app As HostApplication
    Private m_map As Map

    Public Sub New(ByVal panel As Panel, ByVal app As HostApplication)
        m_panel = panel
        m_app = app
        AddHandler panel.Paint, AddressOf Draw
        AddHandler panel.Resize, Sub() panel.Invalidate()
    End Sub

    ''' <summary>The focus map, its display sized to the panel and showing its full extent unless it shows another.</summary>
    Private Function Sync() As Map
        Dim map = CType(m_app.HostDocument.FocusMap, Map)
        If map IsNot m_map Then
            If m_map IsNot Nothing Then RemoveHandler m_map.Refreshed, AddressOf m_panel.Invalidate
            m_map = map
            AddHandler map.Refreshed, AddressOf m_panel.Invalidate
        End If
        Dim transformation = CType(map.ScreenDisplay.DisplayTransformation, DisplayTransformation)
        transformation.DeviceWidth = m_panel.ClientSize.Width
        transformation.DeviceHeight = m_panel.ClientSize.Height
        If map.Extent.IsEmpty AndAlso Not map.FullExtent.IsEmpty Then map.Extent = map.FullExtent
        Return map
    End Function

    Private Sub Draw(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim map = Sync()
        Dim transformation = map.ScreenDisplay.DisplayTransformation
        For i As Integer = map.LayerCount - 1 To 0 Step -1
            Dim featureLayer = TryCast(map.Layer(i), IFeatureLayer)
            If featureLayer IsNot Nothing AndAlso featureLayer.FeatureClass IsNot Nothing Then
                Dim cursor = featureLayer.FeatureClass.Search(Nothing, False)
                Dim feature = cursor.NextFeature()
                Do While feature IsNot Nothing
                    DrawShape(e.Graphics, Drawing.Pens.Black, feature.Shape, transformation)
                    feature = cursor.NextFeature()
                Loop
            ElseIf TypeOf map.Layer(i) Is ESRI.ArcGIS.Geodatabase.IGeoDataset Then
                DrawShape(e.Graphics, Drawing.Pens.Gray, CType(map.Layer(i), ESRI.ArcGIS.Geodatabase.IGeoDataset).Extent, transformation)
            End If
        Next
        For Each element In map.Elements
            DrawShape(e.Graphics, Drawing.Pens.Red, element.Geometry, transformation)
        Next
    End Sub

    ''' <summary>A point as a small cross, an envelope as its frame, a line or ring along its vertices.</summary>
    Private Shared Sub DrawShape(ByVal g As Drawing.Graphics, ByVal pen As Drawing.Pen, ByVal shape As IGeometry, ByVal transformation As ESRI.ArcGIS.Display.IDisplayTransformation)
        If shape Is Nothing OrElse shape.IsEmpty Then Return
        Dim pixel = Function(p As IPoint)
                        Dim x, y As Integer
                        transformation.FromMapPoint(p, x, y)
                        Return New Drawing.Point(x, y)
                    End Function
        If TypeOf shape Is IPoint Then
            Dim c = pixel(CType(shape, IPoint))
            g.DrawLine(pen, c.X - 4, c.Y, c.X + 4, c.Y)
            g.DrawLine(pen, c.X, c.Y - 4, c.X, c.Y + 4)
        ElseIf TypeOf shape Is IEnvelope Then
            Dim env = CType(shape, IEnvelope)
            Dim corners = {pixel(New Point(env.XMin, env.YMax)), pixel(New Point(env.XMax, env.YMin))}
            g.DrawRectangle(pen, corners(0).X, corners(0).Y, corners(1).X - corners(0).X, corners(1).Y - corners(0).Y)
        ElseIf TypeOf shape Is IGeometryCollection Then
            Dim parts = CType(shape, IGeometryCollection)
            For i As Integer = 0 To parts.GeometryCount - 1
                Dim points = TryCast(parts.Geometry(i), IPointCollection)
                If points Is Nothing Then DrawShape(g, pen, parts.Geometry(i), transformation)
                If points IsNot Nothing AndAlso points.PointCount > 1 Then g.DrawLines(pen, Enumerable.Range(0, points.PointCount).Select(Function(k) pixel(points.Point(k))).ToArray())
            Next
        End If
    End Sub

End Class
