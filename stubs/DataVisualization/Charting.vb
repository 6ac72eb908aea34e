' Stand-in for the WinForms chart (System.Windows.Forms.DataVisualization.Charting), because Mono's
' is not implemented. Only the members Turbo GPX uses: the objects hold what is set on them, and the
' chart is drawn plainly (background, plot frame and each series as a polyline).
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

Namespace System.Windows.Forms.DataVisualization.Charting

    Public Enum SeriesChartType
        Point
        Line
        Area
    End Enum
    Public Enum ChartValueType
        [Double]
    End Enum
    Public Enum AxisType
        Primary
        Secondary
    End Enum
    Public Enum AxisEnabled
        Auto
        [True]
        [False]
    End Enum
    Public Enum ChartDashStyle
        Solid
        Dash
        Dot
    End Enum
    Public Enum Docking
        Top
    End Enum
    Public Enum IntervalAutoMode
        FixedCount
    End Enum
    Public Enum MarkerStyle
        None
    End Enum

    ''' <summary>An element that charts and collections find by name.</summary>
    Public MustInherit Class ChartNamedElement
        Public Property Name As String = ""
    End Class

    Public Class ChartNamedElementCollection(Of T As ChartNamedElement)
        Inherits Collection(Of T)
        Default Public Overloads ReadOnly Property Item(name As String) As T
            Get
                For Each e As T In Me
                    If e.Name = name Then Return e
                Next
                Throw New ArgumentException("No chart element named '" & name & "'.")
            End Get
        End Property
    End Class

    Public Class ChartAreaCollection
        Inherits ChartNamedElementCollection(Of ChartArea)
    End Class
    Public Class SeriesCollection
        Inherits ChartNamedElementCollection(Of Series)
    End Class
    Public Class LegendCollection
        Inherits ChartNamedElementCollection(Of Legend)
    End Class
    Public Class TitleCollection
        Inherits Collection(Of Title)
    End Class
    Public Class StripLinesCollection
        Inherits Collection(Of StripLine)
    End Class
    Public Class CustomLabelsCollection
        Inherits Collection(Of CustomLabel)
    End Class

    ''' <summary>A rectangle in percent of its parent (control or chart area).</summary>
    Public Class ElementPosition
        Public Property Auto As Boolean = True
        Public Property X As Single
        Public Property Y As Single
        Public Property Width As Single
        Public Property Height As Single

        Public Sub New()
        End Sub

        Public Sub New(x As Single, y As Single, width As Single, height As Single)
            Me.Auto = False
            Me.X = x
            Me.Y = y
            Me.Width = width
            Me.Height = height
        End Sub

        ''' <summary>The pixel rectangle inside parent; the whole parent while Auto.</summary>
        Friend Function ToRectangle(parent As RectangleF) As RectangleF
            If Auto Then Return parent
            Return New RectangleF(parent.X + parent.Width * X / 100.0F, parent.Y + parent.Height * Y / 100.0F,
                                  parent.Width * Width / 100.0F, parent.Height * Height / 100.0F)
        End Function
    End Class

    Public Class LabelStyle
        Public Property Enabled As Boolean = True
        Public Property Format As String = ""
        Public Property Font As Font = Chart.DefaultChartFont
        Public Property ForeColor As Color = Color.Black
        Public Property IsEndLabelVisible As Boolean = True
    End Class

    Public Class Grid
        Public Property Enabled As Boolean = True
        Public Property Interval As Double
        Public Property LineColor As Color = Color.Black
        Public Property LineDashStyle As ChartDashStyle = ChartDashStyle.Solid
    End Class

    Public Class TickMark
        Inherits Grid
        Public Property Size As Single = 1.0F
    End Class

    Public Class StripLine
        Public Property IntervalOffset As Double
        Public Property StripWidth As Double
        Public Property BorderColor As Color = Color.Empty
        Public Property BorderWidth As Integer = 1
        Public Property Text As String = ""
        Public Property TextAlignment As StringAlignment = StringAlignment.Far
        Public Property TextLineAlignment As StringAlignment = StringAlignment.Near
        Public Property Font As Font = Chart.DefaultChartFont
    End Class

    Public Class CustomLabel
        Public Property FromPosition As Double
        Public Property ToPosition As Double
        Public Property Text As String = ""
    End Class

    ''' <summary>An axis; NaN Minimum/Maximum mean "from the data".</summary>
    Public Class Axis
        Public Property Enabled As AxisEnabled = AxisEnabled.Auto
        ''' <summary>
        ''' Stays NaN unless it is set. The library puts the computed bound here after painting or
        ''' RecalculateAxesScale, but this stub never fills it in.
        ''' </summary>
        Public Property Minimum As Double = Double.NaN
        Public Property Maximum As Double = Double.NaN
        Public Property Interval As Double
        Public Property IntervalAutoMode As IntervalAutoMode = IntervalAutoMode.FixedCount
        Public Property IsMarginVisible As Boolean = True
        Public Property IsStartedFromZero As Boolean = True
        Public Property IsLabelAutoFit As Boolean = True
        Public Property Title As String = ""
        Public Property TitleFont As Font = Chart.DefaultChartFont
        Public Property TitleAlignment As StringAlignment = StringAlignment.Center
        Public Property LineColor As Color = Color.Black
        Public Property LineWidth As Integer = 1
        Public Property LabelStyle As New LabelStyle()
        Public Property MajorGrid As New Grid()
        Public Property MinorGrid As New Grid() With {.Enabled = False}
        Public Property MajorTickMark As New TickMark()
        Public Property MinorTickMark As New TickMark() With {.Enabled = False}
        Public ReadOnly Property StripLines As New StripLinesCollection()
        Public ReadOnly Property CustomLabels As New CustomLabelsCollection()

        ''' <summary>The axis range: the set bounds, else the bounds of the values given.</summary>
        Friend Sub GetRange(lo As Double, hi As Double, ByRef min As Double, ByRef max As Double)
            ' Takes the data's own extremes as they are; IsStartedFromZero, IsMarginVisible and
            ' Interval play no part. The library's automatic range takes in zero while
            ' IsStartedFromZero is set, and adds margins.
            min = If(Double.IsNaN(Minimum), lo, Minimum)
            max = If(Double.IsNaN(Maximum), hi, Maximum)
        End Sub
    End Class

    Public Class ChartArea
        Inherits ChartNamedElement
        Public Property AxisX As New Axis()
        Public Property AxisY As New Axis()
        Public Property AxisY2 As New Axis() With {.Enabled = AxisEnabled.False}
        Public Property BackColor As Color = Color.Empty
        Public Property BorderColor As Color = Color.Black
        Public Property BorderWidth As Integer = 1
        Public Property BorderDashStyle As ChartDashStyle = ChartDashStyle.Solid
        Public Property Position As New ElementPosition()
        Public Property InnerPlotPosition As New ElementPosition()

        Public Sub New()
        End Sub

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        ''' <summary>Nothing to do: the stand-in reads the axes when it paints.</summary>
        Public Sub RecalculateAxesScale()
        End Sub
    End Class

    Public Class DataPoint
        Public Property XValue As Double
        Public Property YValues As Double() = {0.0R}
        Public Property IsEmpty As Boolean
        Public Property Label As String = ""
        Public Property ToolTip As String = ""
        Public Property LabelForeColor As Color = Color.Black

        Public Sub SetValueXY(xValue As Double, ParamArray yValue As Double())
            Me.XValue = xValue
            Me.YValues = yValue
        End Sub
    End Class

    Public Class DataPointCollection
        Inherits Collection(Of DataPoint)

        ''' <summary>Adds a point and returns its index.</summary>
        Public Function AddXY(xValue As Double, yValue As Double) As Integer
            Dim p As New DataPoint()
            p.SetValueXY(xValue, yValue)
            Add(p)
            Return Count - 1
        End Function
    End Class

    Public Class SmartLabelStyle
        Public Property Enabled As Boolean = True
    End Class

    Public Class Series
        Inherits ChartNamedElement
        Public Property ChartArea As String = ""
        ''' <summary>
        ''' Line by default here, while the library's series default to Column.
        ''' </summary>
        Public Property ChartType As SeriesChartType = SeriesChartType.Line
        Public Property Color As Color = Color.Empty
        Public Property BorderWidth As Integer = 1
        Public Property Font As Font = Chart.DefaultChartFont
        Public Property XValueType As ChartValueType
        Public Property YValueType As ChartValueType
        Public Property YAxisType As AxisType = AxisType.Primary
        Public Property IsVisibleInLegend As Boolean = True
        Public Property MarkerStyle As MarkerStyle
        Public Property LabelForeColor As Color = Color.Black
        Public ReadOnly Property SmartLabelStyle As New SmartLabelStyle()
        Public ReadOnly Property Points As New DataPointCollection()

        Public Sub New()
        End Sub

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class Legend
        Inherits ChartNamedElement
        ''' <summary>
        ''' Top by default here, while the library docks legends on the right by default.
        ''' </summary>
        Public Property Docking As Docking = Docking.Top

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class Title
        Public Property Text As String
        Public Property Docking As Docking = Docking.Top
        Public Property Alignment As ContentAlignment = ContentAlignment.MiddleCenter
        Public Property ForeColor As Color = Color.Black
        Public Property Font As Font = Chart.DefaultChartFont

        Public Sub New(text As String)
            Me.Text = text
        End Sub
    End Class

    ''' <summary>
    ''' The chart control. It paints its background, each chart area's plot frame and each
    ''' series' non-empty points as a polyline on the series' axes; no labels, grids or legends.
    ''' </summary>
    Public Class Chart
        Inherits Control
        Implements ISupportInitialize

        Friend Shared ReadOnly DefaultChartFont As New Font(FontFamily.GenericSansSerif, 8.0F)

        Public ReadOnly Property ChartAreas As New ChartAreaCollection()
        Public ReadOnly Property Series As New SeriesCollection()
        Public ReadOnly Property Legends As New LegendCollection()
        Public ReadOnly Property Titles As New TitleCollection()

        Public Sub New()
            BackColor = Color.White
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            For i As Integer = 0 To ChartAreas.Count - 1
                Dim area As ChartArea = ChartAreas(i)
                Dim plot As RectangleF = area.InnerPlotPosition.ToRectangle(area.Position.ToRectangle(ClientRectangle))
                If plot.Width <= 1 OrElse plot.Height <= 1 Then Continue For
                If area.BackColor.A > 0 Then
                    Using b As New SolidBrush(area.BackColor)
                        e.Graphics.FillRectangle(b, plot)
                    End Using
                End If
                If area.BorderWidth > 0 Then
                    Using p As New Pen(area.BorderColor, area.BorderWidth)
                        e.Graphics.DrawRectangle(p, plot.X, plot.Y, plot.Width, plot.Height)
                    End Using
                End If
                For Each s As Series In Series
                    If s.ChartArea = area.Name OrElse (s.ChartArea = "" AndAlso i = 0) Then
                        DrawSeries(e.Graphics, s, area, plot)
                    End If
                Next
            Next
        End Sub

        Private Shared Sub DrawSeries(g As Graphics, s As Series, area As ChartArea, plot As RectangleF)
            ' A series whose Color is left Empty is not drawn at all, whereas the library gives it
            ' a palette color.
            If s.Color.A = 0 Then Return
            Dim xs As New List(Of Double)
            Dim ys As New List(Of Double)
            For Each p As DataPoint In s.Points
                If p.IsEmpty OrElse p.YValues.Length = 0 Then Continue For
                xs.Add(p.XValue)
                ys.Add(p.YValues(0))
            Next
            If xs.Count < 2 Then Return
            Dim x0, x1, y0, y1 As Double
            area.AxisX.GetRange(xs.Min(), xs.Max(), x0, x1)
            Dim yAxis As Axis = If(s.YAxisType = AxisType.Secondary, area.AxisY2, area.AxisY)
            yAxis.GetRange(ys.Min(), ys.Max(), y0, y1)
            If Not (x1 > x0) OrElse Not (y1 > y0) Then Return
            Dim pts(xs.Count - 1) As PointF
            For k As Integer = 0 To xs.Count - 1
                pts(k) = New PointF(CSng(plot.X + (xs(k) - x0) / (x1 - x0) * plot.Width),
                                    CSng(plot.Bottom - (ys(k) - y0) / (y1 - y0) * plot.Height))
            Next
            Dim state = g.Save()
            g.SetClip(plot)
            Using pen As New Pen(s.Color, Math.Max(1, s.BorderWidth))
                ' Every series becomes a polyline whatever its ChartType, so Point and Area series
                ' get no markers or fill, as the library would draw them.
                g.DrawLines(pen, pts)
            End Using
            g.Restore(state)
        End Sub
    End Class

End Namespace
