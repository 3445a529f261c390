' Stand-in for the chart control of Steema.TeeChart: a control that holds series of x, y values and
' draws them on two plain axes scaled to the values held. Only the members the profile window uses.
Namespace Steema.TeeChart

    Public Class TChart
        Inherits Control

        Public ReadOnly Property Aspect As New Aspect()
        Public ReadOnly Property Axes As New Axes()
        Public ReadOnly Property Header As New Header()
        Public ReadOnly Property Legend As New Legend()
        Public ReadOnly Property Panel As New Panel()
        Public ReadOnly Property Zoom As New Zoom()
        Public ReadOnly Property Series As SeriesCollection

        ''' <summary>Room around the plot area for the axis labels and titles, in pixels.</summary>
        Private Const MarginLeft As Integer = 70, MarginRight As Integer = 20, MarginTop As Integer = 15, MarginBottom As Integer = 45

        Public Sub New()
            SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
            Series = New SeriesCollection(Me)
        End Sub

        ''' <summary>The rectangle the values are drawn in.</summary>
        Friend Function PlotArea() As Rectangle
            Return New Rectangle(MarginLeft, MarginTop, Math.Max(1, Width - MarginLeft - MarginRight), Math.Max(1, Height - MarginTop - MarginBottom))
        End Function

        ''' <summary>The smallest and largest x and y of all series; a range of nothing is widened by one on each side.</summary>
        Friend Sub Range(ByRef minX As Double, ByRef maxX As Double, ByRef minY As Double, ByRef maxY As Double)
            Dim xs = Series.SelectMany(Function(s) s.XValues).ToList()
            Dim ys = Series.SelectMany(Function(s) s.YValues).Where(Function(v) Not Double.IsNaN(v)).ToList()
            minX = If(xs.Count = 0, 0, xs.Min()) : maxX = If(xs.Count = 0, 1, xs.Max())
            minY = If(ys.Count = 0, 0, ys.Min()) : maxY = If(ys.Count = 0, 1, ys.Max())
            If maxX = minX Then minX -= 1 : maxX += 1
            If maxY = minY Then minY -= 1 : maxY += 1
        End Sub

        Friend Function ScreenX(ByVal x As Double) As Integer
            Dim minX, maxX, minY, maxY As Double
            Range(minX, maxX, minY, maxY)
            Dim area = PlotArea()
            Return area.Left + CInt(Math.Round((x - minX) / (maxX - minX) * area.Width))
        End Function

        Friend Function ScreenY(ByVal y As Double) As Integer
            Dim minX, maxX, minY, maxY As Double
            Range(minX, maxX, minY, maxY)
            Dim area = PlotArea()
            Return area.Bottom - CInt(Math.Round((y - minY) / (maxY - minY) * area.Height))
        End Function

        Friend Function ValueX(ByVal screenX As Integer) As Double
            Dim minX, maxX, minY, maxY As Double
            Range(minX, maxX, minY, maxY)
            Dim area = PlotArea()
            Return minX + (screenX - area.Left) / CDbl(area.Width) * (maxX - minX)
        End Function

        ''' <summary>Draws the axes with their end values and titles, then each series.</summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g = e.Graphics
            Dim minX, maxX, minY, maxY As Double
            Range(minX, maxX, minY, maxY)
            Dim area = PlotArea()
            Using axisPen As New Pen(Color.Black), font As New Font(FontFamily.GenericSansSerif, 8)
                g.DrawLine(axisPen, area.Left, area.Bottom, area.Right, area.Bottom)
                g.DrawLine(axisPen, area.Left, area.Top, area.Left, area.Bottom)
                g.DrawString(minX.ToString("0.##"), font, Brushes.Black, area.Left, area.Bottom + 3)
                g.DrawString(maxX.ToString("0.##"), font, Brushes.Black, area.Right - 40, area.Bottom + 3)
                g.DrawString(minY.ToString("0.##"), font, Brushes.Black, 2, area.Bottom - 12)
                g.DrawString(maxY.ToString("0.##"), font, Brushes.Black, 2, area.Top)
                g.DrawString(Axes.Bottom.Title.Text, font, Brushes.Black, area.Left + area.Width \ 2 - 40, area.Bottom + 20)
                g.DrawString(Axes.Left.Title.Text, font, Brushes.Black, 2, area.Top + area.Height \ 2)
            End Using
            For Each s In Series
                s.Draw(g)
            Next
        End Sub

    End Class

    ''' <summary>The series of a chart, by position in the order they were added.</summary>
    Public Class SeriesCollection
        Inherits List(Of Styles.Series)

        Private ReadOnly m_chart As TChart

        Friend Sub New(ByVal chart As TChart)
            m_chart = chart
        End Sub

        Public Shadows Sub Add(ByVal series As Styles.Series)
            series.Chart = m_chart
            MyBase.Add(series)
        End Sub
    End Class

    Public Class Aspect
        Public Property View3D As Boolean = True
    End Class

    Public Class Axes
        Public ReadOnly Property Bottom As New Axis()
        Public ReadOnly Property Left As New Axis()
    End Class

    Public Class Axis
        Public ReadOnly Property Title As New AxisTitle()
        Public Property Visible As Boolean = True
    End Class

    ''' <summary>A title's text; its caption and its lines are the same text.</summary>
    Public Class AxisTitle
        Public Property Text As String = ""

        Public Property Caption As String
            Get
                Return Text
            End Get
            Set(ByVal value As String)
                Text = value
            End Set
        End Property

        Public Property Lines As String()
            Get
                Return Text.Split(ControlChars.Lf)
            End Get
            Set(ByVal value As String())
                Text = String.Join(ControlChars.Lf, value)
            End Set
        End Property
    End Class

    Public Class Header
        Public Property AdjustFrame As Boolean = True
        Public Property Lines As String()
        Public Property Visible As Boolean = True
    End Class

    Public Class Legend
        Public Property Visible As Boolean = True
    End Class

    Public Class Panel
        Public ReadOnly Property Bevel As New Bevel()
        Public ReadOnly Property Brush As New ChartBrush()
        Public ReadOnly Property Pen As New ChartPen()
        Public Property MarginBottom As Double
        Public Property MarginLeft As Double
    End Class

    Public Class Bevel
        Public Property ColorTwo As Color
        Public Property Inner As Drawing.BevelStyles
        Public Property Outer As Drawing.BevelStyles
    End Class

    Public Class ChartBrush
        Public Property Color As Color = Color.White
        Public ReadOnly Property Gradient As New Gradient()
    End Class

    Public Class Gradient
        Public Property Transparency As Integer
    End Class

    Public Class ChartPen
        Public Property Color As Color = Color.Black
        Public Property Width As Integer = 1
    End Class

    ''' <summary>
    ''' The stub only stores these settings and has no mouse zooming, whereas a TeeChart chart zooms
    ''' on a mouse drag by default.
    ''' </summary>
    Public Class Zoom
        Public Property MinPixels As Integer
        Public ReadOnly Property Pen As New ChartPen()
    End Class

End Namespace

Namespace Steema.TeeChart.Drawing

    Public Enum BevelStyles
        None = 0
        Lowered = 1
        Raised = 2
    End Enum

End Namespace
