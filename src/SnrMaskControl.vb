' Draws and edits an elevation-to-SNR threshold mask as a bar chart. It keeps one dictionary for
' each of the L1, L2 and L5 bands and shows the one picked by a row of painted tabs. OnPaint lays
' out the tabs, a link checkbox, grid, axes, bars and labels, and it records the tab and checkbox
' rectangles that the mouse handlers hit-test against. Mouse drags, SetSnrValue, LoadValues and
' the string setters store rounded values and then adjust the profile so SNR never rises with
' elevation. While the link flag is on, an edit to one band is copied to the other two, and
' SnrValuesChanged reports each change.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Partial Public Class SnrMaskControl
    Inherits UserControl

    ''' <summary>
    ''' Selects a dictionary for the public getters and setters, names the tab on screen, and is
    ''' passed to FrequencyBandEventArgs when a tab click changes the band.
    ''' </summary>
    Public Enum FrequencyBand
        L1
        L2
        L5
    End Enum

    ' SNR values for each elevation angle (set by user)
    Private _snrValuesL1 As Dictionary(Of Integer, Double) = New Dictionary(Of Integer, Double) From {
        {0, 30}, {5, 30}, {10, 30}, {15, 30},
        {20, 30}, {25, 30}, {30, 30}, {35, 30}, {40, 30}
    }
    ''' <summary>
    ''' All three bands start with the same nine keys, 0 to 40 in steps of 5, each at 30. Every
    ''' writer in this class either updates existing keys or copies keys between bands, so the three
    ''' key sets stay the same unless a caller changes one through the SnrValues properties.
    ''' </summary>
    Private _snrValuesL2 As Dictionary(Of Integer, Double) = New Dictionary(Of Integer, Double) From {
        {0, 30}, {5, 30}, {10, 30}, {15, 30},
        {20, 30}, {25, 30}, {30, 30}, {35, 30}, {40, 30}
    }
    Private _snrValuesL5 As Dictionary(Of Integer, Double) = New Dictionary(Of Integer, Double) From {
        {0, 30}, {5, 30}, {10, 30}, {15, 30},
        {20, 30}, {25, 30}, {30, 30}, {35, 30}, {40, 30}
    }

    ' Configuration
    Private _minSnr As Double = 0
    ''' <summary>
    ''' Bounds of the Y axis in dB-Hz. GetYPosition maps MinSnr to the chart bottom and MaxSnr to
    ''' its top. Drags, SetSnrValue, LoadValues and SetSnrValuesFromString clamp into this range.
    ''' </summary>
    Private _maxSnr As Double = 45
    Private _elevationInterval As Integer = 5
    ''' <summary>
    ''' Only affects X label text: the bar whose elevation is at or above this value gets a trailing
    ''' plus, e.g. "40+".
    ''' </summary>
    Private _maxElevation As Integer = 40
    ''' <summary>
    ''' Elevation key of the bar being dragged, or -1 when no drag is active. OnMouseDown sets it,
    ''' OnMouseMove keeps updating while it is set, OnMouseUp clears it, and DrawBars uses it to
    ''' pick the darker fill.
    ''' </summary>
    Private _draggingElevation As Integer = -1

    ' Chart area (optimized for small/medium vertical space)
    Private _chartPadding As New Padding(50, 35, 30, 40)
    ''' <summary>
    ''' DrawBars, DrawLabels and GetElevationAtPoint all rebuild the same horizontal layout from
    ''' these two values, so changing one moves drawing and hit testing together.
    ''' </summary>
    Private _barWidth As Integer = 30
    Private _barSpacing As Integer = 10

    ' Active tab
    Private _activeTab As FrequencyBand = FrequencyBand.L1
    ''' <summary>
    ''' Starts True, which is consistent because the three default profiles are equal. While True,
    ''' any write to one band's profile is copied into the other two.
    ''' </summary>
    Private _linkL1L2L5 As Boolean = True ' Use same mask (all frequencies share settings)
    Private _tabHeight As Integer = 28

    ' Checkbox area
    Private _checkboxRect As Rectangle
    ''' <summary>
    ''' DrawTabs and DrawLinkCheckbox record these on every paint. Before the first paint they are
    ''' empty, and Contains returns False for every point.
    ''' </summary>
    Private _l1TabRect As Rectangle
    Private _l2TabRect As Rectangle
    Private _l5TabRect As Rectangle

    ' Events
    Public Event SnrValuesChanged As EventHandler
    ''' <summary>
    ''' ElevationSnrChanged comes only from a mouse drag and carries the dragged elevation and its
    ''' new value. SnrValuesChanged is raised for drags, checkbox toggles, SetSnrValue,
    ''' ResetToDefault, LoadValues and each successful SetSnrValuesFromString.
    ''' </summary>
    Public Event ElevationSnrChanged As EventHandler(Of ElevationSnrEventArgs)
    ''' <summary>
    ''' Raised only when a tab click changes the band. Setting ActiveTab in code repaints without
    ''' raising it.
    ''' </summary>
    Public Event ActiveTabChanged As EventHandler(Of FrequencyBandEventArgs)

    ' Properties
    <Category("SNR Settings")>
    <Description("When enabled, L1, L2, and L5 use the same SNR values")>
    Public Property LinkL1L2L5 As Boolean
        Get
            Return _linkL1L2L5
        End Get
        Set(value As Boolean)
            _linkL1L2L5 = value
            ' Turning the link on makes L1 the source and overwrites L2 and L5 with it. Turning it
            ' off leaves all three profiles as they are. No event is raised here, unlike the
            ' checkbox click in OnMouseDown.
            If _linkL1L2L5 Then
                ' Sync L2 and L5 to L1 values
                SyncL2ToL1()
                SyncL5ToL1()
            End If
            Invalidate()
        End Set
    End Property

    <Browsable(False)>
    Public Property ActiveTab As FrequencyBand
        Get
            Return _activeTab
        End Get
        Set(value As FrequencyBand)
            ' ActiveSnrValues treats any value other than L1 and L2 as L5.
            _activeTab = value
            Invalidate()
        End Set
    End Property

    <Category("SNR Settings")>
    <Description("Minimum SNR threshold value")>
    Public Property MinSnr As Double
        Get
            Return _minSnr
        End Get
        Set(value As Double)
            ' Changing the range does not re-clamp stored values. It rescales the drawing and
            ' bounds later writes, so a stored value above a lowered MaxSnr is drawn above the
            ' chart top.
            _minSnr = value
            Invalidate()
        End Set
    End Property

    <Category("SNR Settings")>
    <Description("Maximum SNR threshold value")>
    Public Property MaxSnr As Double
        Get
            Return _maxSnr
        End Get
        Set(value As Double)
            _maxSnr = value
            Invalidate()
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property SnrValuesL1 As Dictionary(Of Integer, Double)
        Get
            ' Returns the live dictionary, not a copy. A caller writing to it bypasses the
            ' rounding, clamping, elevation ordering rule, link copying and events that the
            ' methods below apply.
            Return _snrValuesL1
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property SnrValuesL2 As Dictionary(Of Integer, Double)
        Get
            Return _snrValuesL2
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property SnrValuesL5 As Dictionary(Of Integer, Double)
        Get
            Return _snrValuesL5
        End Get
    End Property

    ' Get active SNR values based on current tab
    <Browsable(False)>
    Private ReadOnly Property ActiveSnrValues As Dictionary(Of Integer, Double)
        Get
            ' Drawing, hit testing and dragging all resolve their dictionary through this, so they
            ' always act on the band whose tab is shown.
            If _activeTab = FrequencyBand.L1 Then
                Return _snrValuesL1
            ElseIf _activeTab = FrequencyBand.L2 Then
                Return _snrValuesL2
            Else
                Return _snrValuesL5
            End If
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        ' UserPaint, AllPaintingInWmPaint and OptimizedDoubleBuffer let OnPaint draw everything
        ' into a back buffer. ResizeRedraw repaints on each size change, so the chart area, which
        ' is derived from Width and Height, is recomputed.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or
                ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        ' With the padding, this minimum leaves a chart area of at least 320 by 225 pixels.
        MinimumSize = New Size(400, 300)
        BackColor = Color.White
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit

        ' Drawing runs back to front. Tabs and checkbox come first, and they also store their hit
        ' rectangles. Grid lines are drawn before the bars so the bars cover them, and labels come
        ' last.
        g.Clear(BackColor)

        ' Draw tabs at top
        DrawTabs(g)

        ' Draw checkbox for L1/L2/L5 link after tabs
        DrawLinkCheckbox(g)

        ' Same rectangle as GetChartArea. At the 400x300 minimum it spans X 50..370 and Y 35..260,
        ' just below the tab strip that ends at y = 30.
        Dim chartArea As New Rectangle(_chartPadding.Left, _chartPadding.Top,
                                       Width - _chartPadding.Left - _chartPadding.Right,
                                       Height - _chartPadding.Top - _chartPadding.Bottom)

        ' Draw grid
        DrawGrid(g, chartArea)

        ' Draw axes
        DrawAxes(g, chartArea)

        ' Draw bars for each elevation
        DrawBars(g, chartArea)

        ' Draw labels
        DrawLabels(g, chartArea)
    End Sub

    Private Sub DrawTabs(g As Graphics)
        ' Three 50x25 tabs sit side by side from the chart's left padding, at x = 50, 100 and 150,
        ' with bottoms at y = 30. Their rectangles are kept because OnMouseDown and OnMouseMove
        ' hit-test them.
        Dim tabWidth As Integer = 50
        Dim tabHeight As Integer = 25
        Dim tabY As Integer = 5
        Dim leftMargin As Integer = _chartPadding.Left

        ' L1 Tab
        _l1TabRect = New Rectangle(leftMargin, tabY, tabWidth, tabHeight)
        Dim l1Selected As Boolean = (_activeTab = FrequencyBand.L1)

        ' Draw L1 tab background with rounded corners
        Dim l1Path As New GraphicsPath()
        Dim radius As Integer = 4
        ' AddArc treats radius as the width and height of the ellipse's bounding box, so the
        ' corners are 2-pixel rounds. The arcs start at 180 and 270 degrees for the top-left and
        ' top-right, and the bottom line plus CloseFigure gives square bottom corners.
        l1Path.AddArc(_l1TabRect.Left, _l1TabRect.Top, radius, radius, 180, 90)
        l1Path.AddArc(_l1TabRect.Right - radius, _l1TabRect.Top, radius, radius, 270, 90)
        l1Path.AddLine(_l1TabRect.Right, _l1TabRect.Bottom, _l1TabRect.Left, _l1TabRect.Bottom)
        l1Path.CloseFigure()

        ' Fill tab
        Using tabBrush As New SolidBrush(If(l1Selected, Color.White, Color.FromArgb(220, 220, 220)))
            g.FillPath(tabBrush, l1Path)
        End Using

        ' Draw tab border (no border on bottom when selected to merge with content)
        Using borderPen As New Pen(Color.FromArgb(150, 150, 150), 1)
            ' A selected tab is outlined without its bottom edge, and the content line at the end
            ' of this method leaves a gap under it, so the tab looks joined to the area below. The
            ' straight edges start radius/2 = 2 pixels in, where the arcs end.
            If l1Selected Then
                ' Draw top and sides only
                g.DrawArc(borderPen, _l1TabRect.Left, _l1TabRect.Top, radius, radius, 180, 90)
                g.DrawLine(borderPen, CSng(_l1TabRect.Left + radius / 2), _l1TabRect.Top, CSng(_l1TabRect.Right - radius / 2), _l1TabRect.Top)
                g.DrawArc(borderPen, _l1TabRect.Right - radius, _l1TabRect.Top, radius, radius, 270, 90)
                g.DrawLine(borderPen, _l1TabRect.Left, CSng(_l1TabRect.Top + radius / 2), _l1TabRect.Left, _l1TabRect.Bottom)
                g.DrawLine(borderPen, _l1TabRect.Right, CSng(_l1TabRect.Top + radius / 2), _l1TabRect.Right, _l1TabRect.Bottom)
            Else
                g.DrawPath(borderPen, l1Path)
            End If
        End Using
        l1Path.Dispose()

        ' L1 Text
        Using font As New Font("Segoe UI", 9, FontStyle.Bold)
            ' Text is orange when selected and grey otherwise. It is centred by measuring the
            ' string and splitting the spare width and height in half.
            Using textBrush As New SolidBrush(If(l1Selected, Color.FromArgb(243, 122, 47), Color.FromArgb(100, 100, 100)))
                Dim text As String = "L1"
                Dim textSize As SizeF = g.MeasureString(text, font)
                g.DrawString(text, font, textBrush, _l1TabRect.X + (_l1TabRect.Width - textSize.Width) / 2, _l1TabRect.Y + (_l1TabRect.Height - textSize.Height) / 2)
            End Using
        End Using

        ' L2 Tab
        _l2TabRect = New Rectangle(leftMargin + tabWidth, tabY, tabWidth, tabHeight)
        ' The L2 and L5 blocks repeat the L1 steps, shifted by one and two tab widths, so a change
        ' to the tab look has to be made in all three blocks.
        Dim l2Selected As Boolean = (_activeTab = FrequencyBand.L2)

        Dim l2Path As New GraphicsPath()
        l2Path.AddArc(_l2TabRect.Left, _l2TabRect.Top, radius, radius, 180, 90)
        l2Path.AddArc(_l2TabRect.Right - radius, _l2TabRect.Top, radius, radius, 270, 90)
        l2Path.AddLine(_l2TabRect.Right, _l2TabRect.Bottom, _l2TabRect.Left, _l2TabRect.Bottom)
        l2Path.CloseFigure()

        Using tabBrush As New SolidBrush(If(l2Selected, Color.White, Color.FromArgb(220, 220, 220)))
            g.FillPath(tabBrush, l2Path)
        End Using

        Using borderPen As New Pen(Color.FromArgb(150, 150, 150), 1)
            If l2Selected Then
                g.DrawArc(borderPen, _l2TabRect.Left, _l2TabRect.Top, radius, radius, 180, 90)
                g.DrawLine(borderPen, CSng(_l2TabRect.Left + radius / 2), _l2TabRect.Top, CSng(_l2TabRect.Right - radius / 2), _l2TabRect.Top)
                g.DrawArc(borderPen, _l2TabRect.Right - radius, _l2TabRect.Top, radius, radius, 270, 90)
                g.DrawLine(borderPen, _l2TabRect.Left, CSng(_l2TabRect.Top + radius / 2), _l2TabRect.Left, _l2TabRect.Bottom)
                g.DrawLine(borderPen, _l2TabRect.Right, CSng(_l2TabRect.Top + radius / 2), _l2TabRect.Right, _l2TabRect.Bottom)
            Else
                g.DrawPath(borderPen, l2Path)
            End If
        End Using
        l2Path.Dispose()

        Using font As New Font("Segoe UI", 9, FontStyle.Bold)
            Using textBrush As New SolidBrush(If(l2Selected, Color.FromArgb(243, 122, 47), Color.FromArgb(100, 100, 100)))
                Dim text As String = "L2"
                Dim textSize As SizeF = g.MeasureString(text, font)
                g.DrawString(text, font, textBrush, _l2TabRect.X + (_l2TabRect.Width - textSize.Width) / 2, _l2TabRect.Y + (_l2TabRect.Height - textSize.Height) / 2)
            End Using
        End Using

        ' L5 Tab
        _l5TabRect = New Rectangle(leftMargin + tabWidth * 2, tabY, tabWidth, tabHeight)
        Dim l5Selected As Boolean = (_activeTab = FrequencyBand.L5)

        Dim l5Path As New GraphicsPath()
        l5Path.AddArc(_l5TabRect.Left, _l5TabRect.Top, radius, radius, 180, 90)
        l5Path.AddArc(_l5TabRect.Right - radius, _l5TabRect.Top, radius, radius, 270, 90)
        l5Path.AddLine(_l5TabRect.Right, _l5TabRect.Bottom, _l5TabRect.Left, _l5TabRect.Bottom)
        l5Path.CloseFigure()

        Using tabBrush As New SolidBrush(If(l5Selected, Color.White, Color.FromArgb(220, 220, 220)))
            g.FillPath(tabBrush, l5Path)
        End Using

        Using borderPen As New Pen(Color.FromArgb(150, 150, 150), 1)
            If l5Selected Then
                g.DrawArc(borderPen, _l5TabRect.Left, _l5TabRect.Top, radius, radius, 180, 90)
                g.DrawLine(borderPen, CSng(_l5TabRect.Left + radius / 2), _l5TabRect.Top, CSng(_l5TabRect.Right - radius / 2), _l5TabRect.Top)
                g.DrawArc(borderPen, _l5TabRect.Right - radius, _l5TabRect.Top, radius, radius, 270, 90)
                g.DrawLine(borderPen, _l5TabRect.Left, CSng(_l5TabRect.Top + radius / 2), _l5TabRect.Left, _l5TabRect.Bottom)
                g.DrawLine(borderPen, _l5TabRect.Right, CSng(_l5TabRect.Top + radius / 2), _l5TabRect.Right, _l5TabRect.Bottom)
            Else
                g.DrawPath(borderPen, l5Path)
            End If
        End Using
        l5Path.Dispose()

        Using font As New Font("Segoe UI", 9, FontStyle.Bold)
            Using textBrush As New SolidBrush(If(l5Selected, Color.FromArgb(243, 122, 47), Color.FromArgb(100, 100, 100)))
                Dim text As String = "L5"
                Dim textSize As SizeF = g.MeasureString(text, font)
                g.DrawString(text, font, textBrush, _l5TabRect.X + (_l5TabRect.Width - textSize.Width) / 2, _l5TabRect.Y + (_l5TabRect.Height - textSize.Height) / 2)
            End Using
        End Using

        ' Draw content area border on the left and right sides up to the selected tab
        Using contentPen As New Pen(Color.FromArgb(150, 150, 150), 1)
            ' Draws one horizontal line at y = 30 from x = 0 to the selected tab's left edge, and
            ' another from its right edge to Width. With L2 selected that is 0..100 and
            ' 150..Width.
            If l1Selected Then
                ' Draw from left edge to start of L1 tab
                g.DrawLine(contentPen, 0, _l1TabRect.Bottom, _l1TabRect.Left, _l1TabRect.Bottom)
                ' Draw from end of L1 tab to right edge
                g.DrawLine(contentPen, _l1TabRect.Right, _l1TabRect.Bottom, Width, _l1TabRect.Bottom)
            ElseIf l2Selected Then
                ' Draw from left edge to start of L2 tab
                g.DrawLine(contentPen, 0, _l2TabRect.Bottom, _l2TabRect.Left, _l2TabRect.Bottom)
                ' Draw from end of L2 tab to right edge
                g.DrawLine(contentPen, _l2TabRect.Right, _l2TabRect.Bottom, Width, _l2TabRect.Bottom)
            ElseIf l5Selected Then
                ' Draw from left edge to start of L5 tab
                g.DrawLine(contentPen, 0, _l5TabRect.Bottom, _l5TabRect.Left, _l5TabRect.Bottom)
                ' Draw from end of L5 tab to right edge
                g.DrawLine(contentPen, _l5TabRect.Right, _l5TabRect.Bottom, Width, _l5TabRect.Bottom)
            End If
        End Using
    End Sub

    Private Sub DrawLinkCheckbox(g As Graphics)
        Dim checkboxSize As Integer = 14
        ' A 14-pixel box at x = 210, just past the last tab which ends at 200. Its y of 11 puts
        ' its middle level with the middle of the 25-pixel tabs.
        Dim checkboxX As Integer = _chartPadding.Left + 160
        Dim checkboxY As Integer = 11
        _checkboxRect = New Rectangle(checkboxX, checkboxY, checkboxSize, checkboxSize)

        ' Draw checkbox background
        Using brush As New SolidBrush(Color.White)
            g.FillRectangle(brush, _checkboxRect)
        End Using

        ' Draw checkbox border
        Using pen As New Pen(Color.FromArgb(120, 120, 120), 1)
            g.DrawRectangle(pen, _checkboxRect)
        End Using

        ' Draw checkmark if checked
        If _linkL1L2L5 Then
            Using pen As New Pen(Color.FromArgb(243, 122, 47), 2)
                ' The tick is two 2-pixel strokes. Relative to the box's top-left they run from
                ' (3,7) to (6,10), then up to (11,3).
                g.DrawLine(pen, _checkboxRect.Left + 3, _checkboxRect.Top + 7, _checkboxRect.Left + 6, _checkboxRect.Bottom - 4)
                g.DrawLine(pen, _checkboxRect.Left + 6, _checkboxRect.Bottom - 4, _checkboxRect.Right - 3, _checkboxRect.Top + 3)
            End Using
        End If

        ' Draw label text
        Using font As New Font("Segoe UI", 8)
            Using brush As New SolidBrush(Color.FromArgb(80, 80, 80))
                g.DrawString("Use Same Mask for L1/L2/L5", font, brush, checkboxX + checkboxSize + 5, checkboxY)
            End Using
        End Using
    End Sub

    Private Sub DrawGrid(g As Graphics, chartArea As Rectangle)
        Using gridPen As New Pen(Color.FromArgb(220, 220, 220), 1)
            gridPen.DashStyle = DashStyle.Dot
            ' With the default range 0..45 and step 10, lines fall at 0, 10, 20, 30 and 40; the
            ' next step would be 50, so 45 gets no line. DrawLabels runs the same loop, so its
            ' numbers line up with these lines.
            For snr As Double = _minSnr To _maxSnr Step 10
                Dim y As Integer = GetYPosition(snr, chartArea)
                g.DrawLine(gridPen, chartArea.Left, y, chartArea.Right, y)
            Next
        End Using
    End Sub

    Private Sub DrawAxes(g As Graphics, chartArea As Rectangle)
        Using axisPen As New Pen(Color.FromArgb(100, 100, 100), 2)
            g.DrawLine(axisPen, chartArea.Left, chartArea.Top, chartArea.Left, chartArea.Bottom)
            g.DrawLine(axisPen, chartArea.Left, chartArea.Bottom, chartArea.Right, chartArea.Bottom)
        End Using

        ' Y-axis label
        Using labelFont As New Font("Segoe UI", 9, FontStyle.Bold)
            Using labelBrush As New SolidBrush(Color.FromArgb(80, 80, 80))
                Dim yLabel As String = "SNR Threshold (dB-Hz)"
                ' Moves the origin to x = 10 at the chart's vertical middle and rotates -90
                ' degrees, so the text reads bottom to top. Drawing at minus half its width
                ' centres it on that middle. ResetTransform returns to the identity matrix so
                ' everything drawn afterwards is unrotated.
                g.TranslateTransform(10, CSng(chartArea.Top + chartArea.Height / 2))
                g.RotateTransform(-90)
                Dim labelSize As SizeF = g.MeasureString(yLabel, labelFont)
                g.DrawString(yLabel, labelFont, labelBrush, -labelSize.Width / 2, 0)
                g.ResetTransform()
            End Using
        End Using

        ' X-axis label (under the X-axis numbers)
        Using labelFont As New Font("Segoe UI", 9, FontStyle.Bold)
            Using labelBrush As New SolidBrush(Color.FromArgb(80, 80, 80))
                Dim xLabel As String = "Elevation Angle (degrees)"
                Dim labelSize As SizeF = g.MeasureString(xLabel, labelFont)
                ' Sits 18 pixels below the axis, under the elevation numbers that DrawLabels draws
                ' at Bottom + 2.
                g.DrawString(xLabel, labelFont, labelBrush, chartArea.Left + (chartArea.Width - labelSize.Width) / 2, chartArea.Bottom + 18)
            End Using
        End Using

    End Sub

    Private Sub DrawBars(g As Graphics, chartArea As Rectangle)
        ' Use active SNR values based on selected tab
        Dim snrValues = ActiveSnrValues
        ' Dictionary enumeration order is not defined by key, so the keys are sorted; bar i is
        ' always the i-th smallest elevation.
        Dim elevations = snrValues.Keys.OrderBy(Function(k) k).ToList()

        ' Calculate total bar width and positioning in BOTTOM-LEFT corner
        Dim totalBarWidth As Integer = elevations.Count * _barWidth + (elevations.Count - 1) * _barSpacing

        ' Position bars starting from left edge with small margin
        Dim startX As Integer = chartArea.Left + 10

        ' Center the bars if they fit, but never start left of the margin
        Dim clusterStartX As Double = chartArea.Left + (chartArea.Width - totalBarWidth) / 2
        ' The bar group is centred in the chart but never starts left of Left + 10. Example at
        ' Width 600: chart width 520, group width 9*30 + 8*10 = 350, centred start 50 +
        ' (520-350)/2 = 135, margin start 60. Bars begin at 135, and bar i is at 135 + 40*i.
        ' DrawLabels and GetElevationAtPoint repeat this arithmetic and must stay in step with it.
        Dim barStartX As Double = Math.Max(startX, clusterStartX)

        For i As Integer = 0 To elevations.Count - 1
            Dim elevation = elevations(i)
            Dim snrValue = snrValues(elevation)
            Dim x As Integer = CInt(barStartX + i * (_barWidth + _barSpacing))
            Dim yTop As Integer = GetYPosition(snrValue, chartArea)
            ' A value at MinSnr still shows as a 1-pixel bar on the axis. At 30 dB-Hz in a
            ' 225-pixel chart, the top is 260 - 150 = 110 and the height is 150.
            Dim barHeight As Integer = Math.Max(1, chartArea.Bottom - yTop) ' Ensure minimum height of 1

            Dim barRect As New Rectangle(x, yTop, _barWidth, barHeight)

            ' Draw bar with gradient - highlight when dragging
            Dim barColor As Color
            ' The dragged bar is drawn darker. OnMouseUp clears _draggingElevation and repaints,
            ' which removes the highlight.
            If _draggingElevation = elevation Then
                barColor = Color.FromArgb(242, 111, 29) ' Darker orange when dragging
            Else
                barColor = Color.FromArgb(243, 122, 47) ' Normal orange
            End If

            If barHeight > 1 Then
                ' The gradient runs top to bottom from the bar colour to one 20 lower in each of
                ' R, G and B, e.g. 243,122,47 to 223,102,27. Every channel of both bar colours is
                ' above 20, so the results stay in 0..255.
                Using gradBrush As New LinearGradientBrush(barRect, barColor,
                                                           Color.FromArgb(barColor.A, barColor.R - 20, barColor.G - 20, barColor.B - 20),
                                                           LinearGradientMode.Vertical)
                    g.FillRectangle(gradBrush, barRect)
                End Using
            Else
                ' For very small bars, just use solid color
                Using solidBrush As New SolidBrush(barColor)
                    g.FillRectangle(solidBrush, barRect)
                End Using
            End If

            ' Draw bar border
            Using borderPen As New Pen(Color.FromArgb(243, 122, 47), 2)
                g.DrawRectangle(borderPen, barRect)
            End Using

            ' Draw SNR value on top of bar if there's enough space
            If barHeight > 20 Then
                ' The number appears only on bars taller than 20 pixels. In a 225-pixel chart with
                ' range 0..45, that means values above about 4 dB-Hz. CInt rounds halves to even.
                Using font As New Font("Segoe UI", 8, FontStyle.Bold)
                    Using textBrush As New SolidBrush(Color.White)
                        Dim text As String = CInt(snrValue).ToString()
                        Dim textSize As SizeF = g.MeasureString(text, font)
                        Dim textX As Single = x + (_barWidth - textSize.Width) / 2
                        Dim textY As Integer = yTop + 5 ' Place at top of bar with small padding

                        ' Draw text on a dark background for better visibility
                        Dim textBgRect As New RectangleF(textX - 2, textY, textSize.Width + 4, textSize.Height)
                        ' A translucent dark box 2 pixels wider than the text on each side keeps
                        ' the white digits readable over the orange gradient.
                        Using bgBrush As New SolidBrush(Color.FromArgb(180, 40, 40, 40))
                            g.FillRectangle(bgBrush, textBgRect)
                        End Using

                        g.DrawString(text, font, textBrush, textX, textY)
                    End Using
                End Using
            End If
        Next
    End Sub

    Private Sub DrawLabels(g As Graphics, chartArea As Rectangle)
        Using labelFont As New Font("Segoe UI", 8)
            Using labelBrush As New SolidBrush(Color.FromArgb(80, 80, 80))
                ' Y-axis labels
                For snr As Double = _minSnr To _maxSnr Step 10
                    Dim y As Integer = GetYPosition(snr, chartArea)
                    ' F0 prints the grid value without decimals. Each label ends 5 pixels left of
                    ' the Y axis and is centred vertically on its grid line.
                    Dim labelText As String = snr.ToString("F0")
                    Dim labelSize As SizeF = g.MeasureString(labelText, labelFont)
                    g.DrawString(labelText, labelFont, labelBrush, chartArea.Left - labelSize.Width - 5, y - labelSize.Height / 2)
                Next

                ' X-axis labels (elevation angles) - must match DrawBars layout
                Dim snrValues = ActiveSnrValues
                Dim elevations = snrValues.Keys.OrderBy(Function(k) k).ToList()
                ' Rebuilds the bar layout from DrawBars, so each elevation label sits centred
                ' under its bar.
                Dim totalBarWidth As Integer = elevations.Count * _barWidth + (elevations.Count - 1) * _barSpacing
                Dim startX As Integer = chartArea.Left + 10
                Dim clusterStartX As Double = chartArea.Left + (chartArea.Width - totalBarWidth) / 2
                Dim barStartX As Double = Math.Max(startX, clusterStartX)

                ' Draw labels under the bars
                For i As Integer = 0 To elevations.Count - 1
                    Dim elevation = elevations(i)
                    Dim x As Integer = CInt(barStartX + i * (_barWidth + _barSpacing))

                    ' Format label: show "40+" for elevation >= _maxElevation
                    Dim labelText As String
                    ' With the default limit, only the 40 key gets the plus; 0 through 35 print as
                    ' plain numbers.
                    If elevation >= _maxElevation Then
                        labelText = $"{elevation}+"
                    Else
                        labelText = elevation.ToString()
                    End If

                    Dim labelSize As SizeF = g.MeasureString(labelText, labelFont)
                    g.DrawString(labelText, labelFont, labelBrush, x + (_barWidth - labelSize.Width) / 2, chartArea.Bottom + 2)
                Next
            End Using
        End Using
    End Sub

    Private Function GetYPosition(snrValue As Double, chartArea As Rectangle) As Integer
        ' Linear map from value to pixel row, with Y growing downward. With range 0..45 and chart
        ' rows 35..260 (height 225): 30 gives ratio 0.667, i.e. 150 pixels, i.e. row 110. MinSnr
        ' maps to row 260 and MaxSnr to row 35.
        Dim ratio As Double = (snrValue - _minSnr) / (_maxSnr - _minSnr)
        Return chartArea.Bottom - CInt(ratio * chartArea.Height)
    End Function

    Private Function GetSnrFromY(y As Integer, chartArea As Rectangle) As Double
        ' Inverse of GetYPosition, clamped so that dragging past the chart pins the value at
        ' MinSnr or MaxSnr. Row 110 gives (260-110)/225 = 0.667, times 45 = 30. Row 300 gives a
        ' negative ratio and clamps to 0.
        Dim ratio As Double = CDbl(chartArea.Bottom - y) / chartArea.Height
        Dim snr As Double = _minSnr + ratio * (_maxSnr - _minSnr)
        Return Math.Max(_minSnr, Math.Min(_maxSnr, snr))
    End Function

    ''' <summary>
    ''' Tests only the X coordinate, so any point in a bar's column selects that bar, and both edges
    ''' count. Points in the 10-pixel gaps return -1. OnMouseDown checks the tabs and checkbox
    ''' before calling this.
    ''' </summary>
    Private Function GetElevationAtPoint(x As Integer, chartArea As Rectangle) As Integer
        ' Returns elevation if point is on a bar, -1 otherwise
        ' Use active SNR values based on selected tab
        Dim snrValues = ActiveSnrValues
        Dim elevations = snrValues.Keys.OrderBy(Function(k) k).ToList()
        Dim totalBarWidth As Integer = elevations.Count * _barWidth + (elevations.Count - 1) * _barSpacing

        ' Position bars starting from left edge with small margin (same as DrawBars)
        Dim startX As Integer = chartArea.Left + 10
        Dim clusterStartX As Double = chartArea.Left + (chartArea.Width - totalBarWidth) / 2
        Dim barStartX As Double = Math.Max(startX, clusterStartX)

        For i As Integer = 0 To elevations.Count - 1
            Dim barX As Integer = CInt(barStartX + i * (_barWidth + _barSpacing))
            If x >= barX AndAlso x <= barX + _barWidth Then
                Return elevations(i)
            End If
        Next

        Return -1
    End Function

    Private Function GetChartArea() As Rectangle
        ' Mouse handlers call this to get the same rectangle OnPaint uses, so hit tests and value
        ' conversion follow the current size.
        Return New Rectangle(_chartPadding.Left, _chartPadding.Top,
                           Width - _chartPadding.Left - _chartPadding.Right,
                           Height - _chartPadding.Top - _chartPadding.Bottom)
    End Function

    Private Sub SyncL2ToL1()
        ' Copy all L1 values to L2
        For Each kvp In _snrValuesL1
            ' Indexer assignment adds or overwrites, so L2 ends up with every L1 key at L1's
            ' value.
            _snrValuesL2(kvp.Key) = kvp.Value
        Next
    End Sub

    Private Sub SyncL5ToL1()
        ' Copy all L1 values to L5
        For Each kvp In _snrValuesL1
            _snrValuesL5(kvp.Key) = kvp.Value
        Next
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)

        ' Only the left button acts. Targets are tested in the order checkbox, tabs, bars, and
        ' each hit returns, so the first match wins.
        If e.Button = MouseButtons.Left Then
            ' Check if click was on checkbox
            If _checkboxRect.Contains(e.Location) Then
                ' Toggle checkbox
                _linkL1L2L5 = Not _linkL1L2L5
                ' Same rule as the LinkL1L2L5 setter: switching the link on copies L1 into L2 and
                ' L5. SnrValuesChanged is raised on both toggles, even when no value changed.
                If _linkL1L2L5 Then
                    SyncL2ToL1()
                    SyncL5ToL1()
                End If
                Invalidate()
                RaiseEvent SnrValuesChanged(Me, EventArgs.Empty)
                Return
            End If

            ' Check if click was on L1 tab
            If _l1TabRect.Contains(e.Location) Then
                ' Clicking the tab that is already shown returns without repainting or raising
                ' ActiveTabChanged.
                If _activeTab <> FrequencyBand.L1 Then
                    _activeTab = FrequencyBand.L1
                    Invalidate()
                    RaiseEvent ActiveTabChanged(Me, New FrequencyBandEventArgs(FrequencyBand.L1))
                End If
                Return
            End If

            ' Check if click was on L2 tab
            If _l2TabRect.Contains(e.Location) Then
                If _activeTab <> FrequencyBand.L2 Then
                    _activeTab = FrequencyBand.L2
                    Invalidate()
                    RaiseEvent ActiveTabChanged(Me, New FrequencyBandEventArgs(FrequencyBand.L2))
                End If
                Return
            End If

            ' Check if click was on L5 tab
            If _l5TabRect.Contains(e.Location) Then
                If _activeTab <> FrequencyBand.L5 Then
                    _activeTab = FrequencyBand.L5
                    Invalidate()
                    RaiseEvent ActiveTabChanged(Me, New FrequencyBandEventArgs(FrequencyBand.L5))
                End If
                Return
            End If

            Dim chartArea = GetChartArea()
            Dim elevation = GetElevationAtPoint(e.X, chartArea)
            ' A press on a bar starts a drag and applies the pressed row at once, so a single
            ' click sets the bar to the clicked height.
            If elevation >= 0 Then
                _draggingElevation = elevation
                UpdateSnrValue(e.Y, chartArea)
                Cursor = Cursors.SizeNS
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        Dim chartArea = GetChartArea()

        ' During a drag only Y matters. The pointer can leave the bar's column and the value keeps
        ' following it, clamped by GetSnrFromY.
        If _draggingElevation >= 0 Then
            UpdateSnrValue(e.Y, chartArea)
        Else
            ' Check if hovering over interactive elements
            If _checkboxRect.Contains(e.Location) OrElse
               _l1TabRect.Contains(e.Location) OrElse
               _l2TabRect.Contains(e.Location) OrElse
               _l5TabRect.Contains(e.Location) Then
                ' Hand cursor over the tabs and checkbox, vertical resize cursor over a bar
                ' column, default cursor elsewhere. The checks run in the same order as in
                ' OnMouseDown.
                Cursor = Cursors.Hand
            Else
                ' Check if hovering over a bar
                Dim elevation = GetElevationAtPoint(e.X, chartArea)
                Cursor = If(elevation >= 0, Cursors.SizeNS, Cursors.Default)
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)

        ' Only a left-button release ends the drag; releasing any other button leaves the drag
        ' running.
        If e.Button = MouseButtons.Left AndAlso _draggingElevation >= 0 Then
            _draggingElevation = -1
            Cursor = Cursors.Default
            Invalidate() ' Redraw to remove drag highlight
        End If
    End Sub

    Private Sub UpdateSnrValue(y As Integer, chartArea As Rectangle)
        If _draggingElevation >= 0 Then
            ' The row becomes a clamped value, which is then rounded to a whole number. Math.Round
            ' with no mode rounds halves to even, so 30.5 becomes 30 and 31.5 becomes 32.
            Dim newSnr As Double = GetSnrFromY(y, chartArea)
            ' Snap to integer values for cleaner UI
            newSnr = Math.Round(newSnr, 0)
            ' Use active SNR values based on selected tab
            Dim snrValues = ActiveSnrValues
            ' The key exists because _draggingElevation came from the active band's keys, and all
            ' bands share one key set. Both values are whole numbers, so the 1 threshold skips
            ' mouse moves that stay on the same value, with no repaint or events.
            Dim oldSnr As Double = snrValues(_draggingElevation)

            ' Only update if value actually changed
            If Math.Abs(newSnr - oldSnr) >= 1 Then
                snrValues(_draggingElevation) = newSnr

                ' Get all elevations (keys) in order
                Dim elevations = snrValues.Keys.OrderBy(Function(k) k).ToList()
                ' Raising a bar lifts lower elevations that sit below the new value, and lowering
                ' it pulls down higher elevations that sit above it. Example from all 30: dragging
                ' 20 to 25 sets 20 through 40 to 25. Then dragging 10 to 35 lifts 0 and 5 to 35,
                ' leaving 0..10 at 35, 15 at 30 and 20..40 at 25.
                Dim draggedIdx As Integer = elevations.IndexOf(_draggingElevation)

                ' Constraint: ensure monotonically continuous decrease from 0 to max
                ' Going up must not increase
                If newSnr > oldSnr Then
                    ' Moving up - cap all lower elevations to not go below newSnr
                    For i As Integer = draggedIdx - 1 To 0 Step -1
                        Dim lowerElev As Integer = elevations(i)
                        If snrValues(lowerElev) < newSnr Then
                            snrValues(lowerElev) = newSnr
                        End If
                    Next
                Else
                    ' Moving down - cap all higher elevations to not go above newSnr
                    For i As Integer = draggedIdx + 1 To elevations.Count - 1
                        Dim higherElev As Integer = elevations(i)
                        If snrValues(higherElev) > newSnr Then
                            snrValues(higherElev) = newSnr
                        End If
                    Next
                End If

                ' If L1/L2/L5 link is enabled, sync all frequency bands
                If _linkL1L2L5 Then
                    ' The band just edited is the source, and its whole profile is copied into the
                    ' other two, so all three stay equal whichever tab the drag happened on.
                    If _activeTab = FrequencyBand.L1 Then
                        For Each kvp In _snrValuesL1
                            _snrValuesL2(kvp.Key) = kvp.Value
                            _snrValuesL5(kvp.Key) = kvp.Value
                        Next
                    ElseIf _activeTab = FrequencyBand.L2 Then
                        For Each kvp In _snrValuesL2
                            _snrValuesL1(kvp.Key) = kvp.Value
                            _snrValuesL5(kvp.Key) = kvp.Value
                        Next
                    Else
                        For Each kvp In _snrValuesL5
                            _snrValuesL1(kvp.Key) = kvp.Value
                            _snrValuesL2(kvp.Key) = kvp.Value
                        Next
                    End If
                End If

                Invalidate()
                ' Only the dragged bar is reported here. Bars moved by the constraint are covered
                ' only by the general SnrValuesChanged.
                RaiseEvent ElevationSnrChanged(Me, New ElevationSnrEventArgs(_draggingElevation, newSnr))
                RaiseEvent SnrValuesChanged(Me, EventArgs.Empty)
            End If
        End If
    End Sub

    Public Sub SetSnrValue(elevation As Integer, snrValue As Double, Optional band As FrequencyBand = FrequencyBand.L1)
        ' Determine which dictionary to update
        Dim snrValues As Dictionary(Of Integer, Double)
        ' band defaults to L1, not to the tab on screen. Any value other than L1 and L2 selects
        ' L5.
        If band = FrequencyBand.L1 Then
            snrValues = _snrValuesL1
        ElseIf band = FrequencyBand.L2 Then
            snrValues = _snrValuesL2
        Else
            snrValues = _snrValuesL5
        End If

        ' An unknown elevation is ignored, with no repaint or event. Otherwise the value is
        ' rounded and clamped to MinSnr..MaxSnr before it is stored.
        If snrValues.ContainsKey(elevation) Then
            ' Snap to integer values for cleaner UI
            snrValue = Math.Max(_minSnr, Math.Min(_maxSnr, Math.Round(snrValue, 0)))
            Dim oldSnr As Double = snrValues(elevation)
            snrValues(elevation) = Math.Max(_minSnr, Math.Min(_maxSnr, snrValue))

            ' Applies the same constraint as UpdateSnrValue, but without the change threshold.
            ' When the value is unchanged, the else branch only caps higher elevations at it,
            ' which a valid profile already satisfies.
            Dim elevations = snrValues.Keys.OrderBy(Function(k) k).ToList()
            Dim draggedIdx As Integer = elevations.IndexOf(elevation)

            ' Constraint: ensure monotonically continuous decrease from 0 to max
            ' Going up must not increase
            If snrValue > oldSnr Then
                ' Moving up - cap all lower elevations to not go below snrValue
                For i As Integer = draggedIdx - 1 To 0 Step -1
                    Dim lowerElev As Integer = elevations(i)
                    If snrValues(lowerElev) < snrValue Then
                        snrValues(lowerElev) = snrValue
                    End If
                Next
            Else
                ' Moving down - cap all higher elevations to not go above snrValue
                For i As Integer = draggedIdx + 1 To elevations.Count - 1
                    Dim higherElev As Integer = elevations(i)
                    If snrValues(higherElev) > snrValue Then
                        snrValues(higherElev) = snrValue
                    End If
                Next
            End If

            ' If L1/L2/L5 link is enabled, sync values to other bands
            If _linkL1L2L5 Then
                ' Copying follows the band that was written, not the active tab. Calling with band
                ' L5 while linked overwrites L1 and L2 with L5's profile.
                If band = FrequencyBand.L1 Then
                    For Each kvp In _snrValuesL1
                        _snrValuesL2(kvp.Key) = kvp.Value
                        _snrValuesL5(kvp.Key) = kvp.Value
                    Next
                ElseIf band = FrequencyBand.L2 Then
                    For Each kvp In _snrValuesL2
                        _snrValuesL1(kvp.Key) = kvp.Value
                        _snrValuesL5(kvp.Key) = kvp.Value
                    Next
                Else
                    For Each kvp In _snrValuesL5
                        _snrValuesL1(kvp.Key) = kvp.Value
                        _snrValuesL2(kvp.Key) = kvp.Value
                    Next
                End If
            End If

            Invalidate()
            RaiseEvent SnrValuesChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Public Function GetSnrValue(elevation As Integer, Optional band As FrequencyBand = FrequencyBand.L1) As Double
        ' Determine which dictionary to use
        Dim snrValues As Dictionary(Of Integer, Double)
        If band = FrequencyBand.L1 Then
            snrValues = _snrValuesL1
        ElseIf band = FrequencyBand.L2 Then
            snrValues = _snrValuesL2
        Else
            snrValues = _snrValuesL5
        End If

        If snrValues.ContainsKey(elevation) Then
            ' An unknown elevation returns 0, the same as a stored value of 0, so the result alone
            ' cannot tell the two apart.
            Return snrValues(elevation)
        End If
        Return 0
    End Function

    Public Sub ResetToDefault(Optional defaultSnr As Double = 30.0, Optional band As FrequencyBand = FrequencyBand.L1)
        ' Determine which dictionary to reset
        Dim snrValues As Dictionary(Of Integer, Double)
        ' band picks the dictionary and defaults to L1. defaultSnr is stored at every elevation as
        ' given, with no rounding or clamping.
        If band = FrequencyBand.L1 Then
            snrValues = _snrValuesL1
        ElseIf band = FrequencyBand.L2 Then
            snrValues = _snrValuesL2
        Else
            snrValues = _snrValuesL5
        End If

        ' Iterates a copied key list, so the loop does not enumerate the dictionary it is writing
        ' to.
        For Each elevation In snrValues.Keys.ToList()
            snrValues(elevation) = defaultSnr
        Next

        ' If L1/L2/L5 link is enabled, sync all frequency bands
        If _linkL1L2L5 Then
            ' When linked, the reset band is copied to L1, then L1 to L2 and L5.
            For Each elevation In snrValues.Keys.ToList()
                _snrValuesL1(elevation) = snrValues(elevation)
            Next
            SyncL2ToL1()
            SyncL5ToL1()
        End If

        Invalidate()
        RaiseEvent SnrValuesChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub LoadValues(values As Dictionary(Of Integer, Double), Optional band As FrequencyBand = FrequencyBand.L1)
        ' Determine which dictionary to load to
        Dim snrValues As Dictionary(Of Integer, Double)
        If band = FrequencyBand.L1 Then
            snrValues = _snrValuesL1
        ElseIf band = FrequencyBand.L2 Then
            snrValues = _snrValuesL2
        Else
            snrValues = _snrValuesL5
        End If

        ' Only keys the band already has are written. Extra keys in values are ignored, and
        ' missing keys keep their old values. Each value is rounded and clamped as in SetSnrValue.
        For Each kvp In values
            If snrValues.ContainsKey(kvp.Key) Then
                ' Snap to integer values for cleaner UI
                Dim roundedValue As Double = Math.Round(kvp.Value, 0)
                snrValues(kvp.Key) = Math.Max(_minSnr, Math.Min(_maxSnr, roundedValue))
            End If
        Next

        ' Ensure monotonically decreasing profile after loading values
        Dim elevations = snrValues.Keys.OrderBy(Function(k) k).ToList()
        ' A forward pass caps every later elevation at each earlier one, so the result never rises
        ' with elevation. Unlike a drag, the lower elevations always win: loading 30, 35, 20 for
        ' 0, 5, 10 gives 30, 30, 20.
        For i As Integer = 0 To elevations.Count - 2
            Dim elevation = elevations(i)
            Dim currentSnr = snrValues(elevation)

            ' Check all subsequent elevations
            For j As Integer = i + 1 To elevations.Count - 1
                Dim followingElevation = elevations(j)
                If snrValues(followingElevation) > currentSnr Then
                    snrValues(followingElevation) = currentSnr
                End If
            Next
        Next

        ' If L1/L2/L5 link is enabled, sync all frequency bands
        If _linkL1L2L5 Then
            ' As in ResetToDefault, the loaded band is copied to L1, then L1 to L2 and L5.
            For Each elevation In snrValues.Keys.ToList()
                _snrValuesL1(elevation) = snrValues(elevation)
            Next
            SyncL2ToL1()
            SyncL5ToL1()
        End If

        Invalidate()
        RaiseEvent SnrValuesChanged(Me, EventArgs.Empty)
    End Sub

    Public Function GetSnrValuesAsString(Optional band As FrequencyBand = FrequencyBand.L1) As String
        ' Determine which dictionary to use
        Dim snrValues As Dictionary(Of Integer, Double)
        If band = FrequencyBand.L1 Then
            snrValues = _snrValuesL1
        ElseIf band = FrequencyBand.L2 Then
            snrValues = _snrValuesL2
        Else
            snrValues = _snrValuesL5
        End If

        ' Writes values in ascending elevation order without keys, e.g.
        ' "30,30,30,30,30,30,30,30,30" for the defaults. SetSnrValuesFromString relies on the same
        ' order to map them back.
        Dim values As New List(Of String)
        For Each kvp In snrValues.OrderBy(Function(x) x.Key)
            values.Add(CInt(kvp.Value).ToString())
        Next
        Return String.Join(",", values)
    End Function

    Public Function SetSnrValuesFromString(valuesString As String, Optional band As FrequencyBand = FrequencyBand.L1) As Boolean
        ' Returns False instead of throwing for blank input, a wrong entry count or an entry
        ' TryParse rejects. Double.TryParse without a provider uses the current culture's number
        ' format.
        If String.IsNullOrWhiteSpace(valuesString) Then
            Return False
        End If

        Try
            Dim values As String() = valuesString.Split(","c)

            ' Determine which dictionary to use
            Dim snrValues As Dictionary(Of Integer, Double)
            If band = FrequencyBand.L1 Then
                snrValues = _snrValuesL1
            ElseIf band = FrequencyBand.L2 Then
                snrValues = _snrValuesL2
            Else
                snrValues = _snrValuesL5
            End If

            Dim elevations = snrValues.Keys.OrderBy(Function(k) k).ToList()

            ' Requires exactly one entry per elevation; entries map by position to the sorted
            ' keys.
            If values.Length <> elevations.Count Then
                Return False
            End If

            ' Parse all values into a temporary dictionary first
            Dim tempValues As New Dictionary(Of Integer, Double)
            ' Parses everything into tempValues before touching the band, so a bad entry partway
            ' through returns False with the band unchanged.
            For i As Integer = 0 To values.Length - 1
                Dim snrValue As Double
                If Not Double.TryParse(values(i).Trim(), snrValue) Then
                    Return False
                End If
                ' Snap to integer values for cleaner UI
                snrValue = Math.Round(snrValue, 0)
                snrValue = Math.Max(_minSnr, Math.Min(_maxSnr, snrValue))
                tempValues(elevations(i)) = snrValue
            Next

            ' Apply all values to the selected dictionary
            For Each kvp In tempValues
                snrValues(kvp.Key) = kvp.Value
            Next

            ' Ensure monotonically decreasing profile
            For i As Integer = 0 To elevations.Count - 2
                ' Same forward capping pass as LoadValues. This method does not copy into the
                ' other bands, even when linked; SetSnrValuesFromStrings sets the link flag
                ' afterwards from the loaded data.
                Dim elevation = elevations(i)
                Dim currentSnr = snrValues(elevation)

                ' Check all subsequent elevations
                For j As Integer = i + 1 To elevations.Count - 1
                    Dim followingElevation = elevations(j)
                    If snrValues(followingElevation) > currentSnr Then
                        snrValues(followingElevation) = currentSnr
                    End If
                Next
            Next

            Invalidate()
            RaiseEvent SnrValuesChanged(Me, EventArgs.Empty)

            Return True
        Catch ex As Exception
            ' Any exception inside the Try becomes a False result.
            Return False
        End Try
    End Function

    Public Function SetSnrValuesFromStrings(l1ValuesString As String, l2ValuesString As String, Optional l5ValuesString As String = Nothing) As Boolean
        ' If L5 values not provided, use L1 values (backward compatibility)
        If String.IsNullOrWhiteSpace(l5ValuesString) Then
            ' Blank or missing L5 text reuses the L1 string, so L5 loads the same profile as L1.
            l5ValuesString = l1ValuesString
        End If

        ' All three loads run even if an earlier one fails. Each load that succeeds stays applied
        ' and raises its own SnrValuesChanged. The link flag is recomputed only when all three
        ' succeed.
        Dim success1 = SetSnrValuesFromString(l1ValuesString, FrequencyBand.L1)
        Dim success2 = SetSnrValuesFromString(l2ValuesString, FrequencyBand.L2)
        Dim success3 = SetSnrValuesFromString(l5ValuesString, FrequencyBand.L5)

        If success1 AndAlso success2 AndAlso success3 Then
            ' Check if values are identical to enable link automatically
            Dim l1L2Equal = True
            ' All bands share the same keys, so each L1 key has a value in L2 and L5. Loaded
            ' values are whole numbers, so exact comparison decides equality.
            For Each kvp In _snrValuesL1
                If _snrValuesL2(kvp.Key) <> kvp.Value Then
                    l1L2Equal = False
                    Exit For
                End If
            Next

            Dim l1L5Equal = True
            For Each kvp In _snrValuesL1
                If _snrValuesL5(kvp.Key) <> kvp.Value Then
                    l1L5Equal = False
                    Exit For
                End If
            Next

            ' If all values are identical, enable link
            If l1L2Equal AndAlso l1L5Equal Then
                ' Sets the field directly rather than the LinkL1L2L5 property, so nothing is
                ' copied. When True the bands are already equal; when False each keeps its own
                ' loaded profile.
                _linkL1L2L5 = True
            Else
                _linkL1L2L5 = False
            End If

            ' Only repaints here, because the three SetSnrValuesFromString calls already raised
            ' SnrValuesChanged.
            Invalidate()
            Return True
        End If
        Return False
    End Function

End Class
