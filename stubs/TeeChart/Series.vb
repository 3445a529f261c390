' Stand-in for the series styles of Steema.TeeChart: a series holds x, y values; points draw as
' small circles, a fast line as plain segments. Only the members the profile window uses.
Namespace Steema.TeeChart.Styles

    Public Enum MarksStyles
        Value = 0
        XY = 1
    End Enum

    Public Enum PointerStyles
        Rectangle = 0
        Circle = 1
    End Enum

    Public MustInherit Class Series
        Public ReadOnly XValues As New List(Of Double)
        Public ReadOnly YValues As New List(Of Double)
        Public Property Title As String = ""
        Public ReadOnly Property Marks As New SeriesMarks()
        Friend Chart As TChart

        ''' <summary>Pixels from a point or line within which a position counts as on it.</summary>
        Protected Const Tolerance As Integer = 3

        ''' <summary>Appends a value pair; answers its index.</summary>
        Public Function Add(ByVal x As Double, ByVal y As Double) As Integer
            XValues.Add(x)
            YValues.Add(y)
            If Chart IsNot Nothing Then Chart.Invalidate()
            Return XValues.Count - 1
        End Function

        Public Sub Clear()
            XValues.Clear()
            YValues.Clear()
            If Chart IsNot Nothing Then Chart.Invalidate()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return XValues.Count
            End Get
        End Property

        ''' <summary>The screen x of the value at an index.</summary>
        Public Function CalcXPos(ByVal index As Integer) As Integer
            Return Chart.ScreenX(XValues(index))
        End Function

        ''' <summary>The screen y of the value at an index.</summary>
        Public Function CalcYPos(ByVal index As Integer) As Integer
            Return Chart.ScreenY(YValues(index))
        End Function

        ''' <summary>The x value at a screen x.</summary>
        Public Function XScreenToValue(ByVal screenX As Integer) As Double
            Return Chart.ValueX(screenX)
        End Function

        ''' <summary>The index of the value under a screen position, or -1.</summary>
        Public MustOverride Function Clicked(ByVal p As System.Drawing.Point) As Integer

        Friend MustOverride Sub Draw(ByVal g As Graphics)
    End Class

    Public Class SeriesMarks
        Public Property Style As MarksStyles
    End Class

    Public Class SeriesPointer
        Public ReadOnly Property Brush As New ChartBrush()
        Public Property Draw3D As Boolean = True
        Public Property HorizSize As Integer = 4
        Public Property VertSize As Integer = 4
        Public Property Style As PointerStyles
    End Class

    Public Class Points
        Inherits Series

        Public ReadOnly Property Pointer As New SeriesPointer()

        ''' <summary>The first point whose circle, widened by the tolerance, holds the position.</summary>
        Public Overrides Function Clicked(ByVal p As System.Drawing.Point) As Integer
            If Chart Is Nothing Then Return -1
            For i As Integer = 0 To Count - 1
                If Double.IsNaN(YValues(i)) Then Continue For
                If Math.Abs(CalcXPos(i) - p.X) <= Pointer.HorizSize + Tolerance AndAlso Math.Abs(CalcYPos(i) - p.Y) <= Pointer.VertSize + Tolerance Then Return i
            Next
            Return -1
        End Function

        Friend Overrides Sub Draw(ByVal g As Graphics)
            Using brush As New SolidBrush(Color.FromArgb(255, Pointer.Brush.Color))
                For i As Integer = 0 To Count - 1
                    If Double.IsNaN(YValues(i)) Then Continue For
                    g.FillEllipse(brush, CalcXPos(i) - Pointer.HorizSize, CalcYPos(i) - Pointer.VertSize, 2 * Pointer.HorizSize, 2 * Pointer.VertSize)
                Next
            End Using
        End Sub
    End Class

    Public Class FastLine
        Inherits Series

        Public ReadOnly Property LinePen As New ChartPen()

        ''' <summary>The index of the first segment that passes within the tolerance of the position: the index of its start.</summary>
        Public Overrides Function Clicked(ByVal p As System.Drawing.Point) As Integer
            If Chart Is Nothing Then Return -1
            For i As Integer = 0 To Count - 2
                If Double.IsNaN(YValues(i)) OrElse Double.IsNaN(YValues(i + 1)) Then Continue For
                If DistanceToSegment(p, New System.Drawing.Point(CalcXPos(i), CalcYPos(i)), New System.Drawing.Point(CalcXPos(i + 1), CalcYPos(i + 1))) <= Tolerance Then Return i
            Next
            Return -1
        End Function

        Private Shared Function DistanceToSegment(ByVal p As System.Drawing.Point, ByVal a As System.Drawing.Point, ByVal b As System.Drawing.Point) As Double
            Dim dx As Double = b.X - a.X, dy As Double = b.Y - a.Y
            Dim t As Double = If(dx = 0 AndAlso dy = 0, 0, Math.Max(0, Math.Min(1, ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / (dx * dx + dy * dy))))
            Return Math.Sqrt((p.X - a.X - t * dx) ^ 2 + (p.Y - a.Y - t * dy) ^ 2)
        End Function

        Friend Overrides Sub Draw(ByVal g As Graphics)
            Using pen As New Pen(LinePen.Color, LinePen.Width)
                For i As Integer = 0 To Count - 2
                    If Double.IsNaN(YValues(i)) OrElse Double.IsNaN(YValues(i + 1)) Then Continue For
                    g.DrawLine(pen, CalcXPos(i), CalcYPos(i), CalcXPos(i + 1), CalcYPos(i + 1))
                Next
            End Using
        End Sub
    End Class

End Namespace
