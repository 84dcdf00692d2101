' Stand-in for System.Windows.Forms.DataVisualization (Mono ships it unimplemented: ChartAreas.Add and BeginInit throw): the members PhotoPPK uses, FastLine series drawn plainly.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace System.Windows.Forms.DataVisualization.Charting
    Public Enum SeriesChartType
        FastLine = 6
    End Enum

    Public Class ElementStyle
        Public Property Enabled As Boolean = True
    End Class

    Public Class Axis
        Public Property LineWidth As Integer = 1
        Public Property LabelStyle As New ElementStyle
        Public Property MajorGrid As New ElementStyle
        Public Property MinorGrid As New ElementStyle
        Public Property MajorTickMark As New ElementStyle
        Public Property Minimum As Double = Double.NaN
        Public Property Maximum As Double = Double.NaN
    End Class

    Public Class ChartArea
        Public Property Name As String = ""
        Public Property BackColor As Color
        Public Property BorderWidth As Integer = 1
        Public Property AxisX As New Axis
        Public Property AxisY As New Axis
    End Class

    Public Class DataPoint
        Public Property XValue As Double
        Public Property YValue As Double
    End Class

    Public Class DataPointCollection
        Inherits Collection(Of DataPoint)
        ''' <summary>
        ''' A Sub in this stub; the real AddXY returns the index of the added point.
        ''' </summary>
        Public Sub AddXY(x As Object, y As Object)
            Add(New DataPoint With {.XValue = Convert.ToDouble(x), .YValue = Convert.ToDouble(y)})
        End Sub
    End Class

    Public Class Series
        Public Property Name As String = ""
        Public Property ChartArea As String = ""
        Public Property ChartType As SeriesChartType = SeriesChartType.FastLine
        Public Property Color As Color = Color.Blue
        Public Property BorderWidth As Integer = 1
        Public ReadOnly Property Points As New DataPointCollection
    End Class

    Public Class Chart
        Inherits Control
        Implements ISupportInitialize

        Public Property BorderlineColor As Color
        Public ReadOnly Property ChartAreas As New Collection(Of ChartArea)
        Public ReadOnly Property Series As New Collection(Of Series)

        Public Sub New()
            SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ' Each series is a polyline scaled to the axis range (the points' range where Minimum/Maximum are not set).
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' Every series is scaled by the axes of ChartAreas(0), whatever its ChartArea name,
            ' and only the lines are drawn; the real Chart lays out each area separately and also
            ' draws axes, labels, grid lines and tick marks.
            MyBase.OnPaint(e)
            Dim pts = Series.SelectMany(Function(s) s.Points).ToList()
            If pts.Count = 0 OrElse ChartAreas.Count = 0 Then Return
            Dim a = ChartAreas(0)
            Dim x0 = If(Double.IsNaN(a.AxisX.Minimum), pts.Min(Function(p) p.XValue), a.AxisX.Minimum)
            Dim x1 = If(Double.IsNaN(a.AxisX.Maximum), pts.Max(Function(p) p.XValue), a.AxisX.Maximum)
            Dim y0 = If(Double.IsNaN(a.AxisY.Minimum), pts.Min(Function(p) p.YValue), a.AxisY.Minimum)
            Dim y1 = If(Double.IsNaN(a.AxisY.Maximum), pts.Max(Function(p) p.YValue), a.AxisY.Maximum)
            If x1 = x0 Then x1 = x0 + 1
            If y1 = y0 Then y1 = y0 + 1
            For Each s In Series.Where(Function(q) q.Points.Count > 1)
                Using pen As New Pen(s.Color, s.BorderWidth)
                    e.Graphics.DrawLines(pen, s.Points.Select(Function(p) New PointF(CSng((p.XValue - x0) / (x1 - x0) * (Width - 1)), CSng((y1 - p.YValue) / (y1 - y0) * (Height - 1)))).ToArray())
                End Using
            Next
        End Sub
    End Class
End Namespace
