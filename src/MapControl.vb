Imports System.ComponentModel
Imports System.Drawing.Drawing2D
''' <summary>
''' Draws points projected to Web Mercator metres. zoom is pixels per metre, and worldOrigin is the
''' world point at the control centre.
''' </summary>
Public Class MapControl
    Inherits UserControl

    ' Collection of points representing markers
    Private Points As New List(Of MapPoint)
    ' Timer for blinking effect
    Private WithEvents blinkTimer As New Timer()

    ' Zoom and pan parameters
    Private zoom As Double = 1.0
    ''' <summary>
    ''' World point in metres drawn at the control's centre. World Y grows upward while screen Y
    ''' grows downward, so the Y terms are sign-flipped throughout.
    ''' </summary>
    Private worldOrigin As New PointF(0, 0)
    Private isPanning As Boolean = False
    Private lastMousePosition As Point, lastPanPoint As Point
    ' Constants for hit testing and drawing
    Private Const ClickThreshold As Integer = 8 ' Pixels for click detection
    Private Const PointRadius As Integer = 4    ' Drawing radius (8px diameter)

    ' Variables to track mouse position for hit testing
    Private mouseDownPosition As Point
    Private wasDragged As Boolean = False
    Private Const DragThreshold As Integer = 5 ' Pixels to consider as dragging

    ' Popup shown when a marker is clicked
    Private popupPanel As Panel
    Private popupLabel As Label, popupLinkLabel As LinkLabel
    Private popupPointLat As Double, popupPointLon As Double

    ' Fields to store the raw data extents
    Private dataMinLat As Double, dataMaxLat As Double, dataMinLon As Double, dataMaxLon As Double

    ''' <summary>
    ''' Declared without a type, so this holds an Object. That is why painting converts it back with
    ''' CType.
    ''' </summary>
    Private blinkColour = Color.FromArgb(255, 25, 120, 150)

    Public Sub New()
        ' Every pan move and blink tick repaints the whole surface, so buffering avoids flicker.
        DoubleBuffered = True
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer, True)
        BackColor = Color.White
        AddHandler Me.Resize, AddressOf MapControl_Resize
        Try
            ' Check whether we are in design mode first
            Dim designMode As Boolean = (LicenseManager.UsageMode = LicenseUsageMode.Designtime)
            If Me.Site IsNot Nothing AndAlso Me.Site.DesignMode Then
                designMode = True
            End If
            If designMode Then
                ' Add a sample point for the designer
                Points.Add(New MapPoint(0, 0, 0, Color.Blue, 0))
            End If
            blinkTimer.Interval = 500
            ' Runs for the control's lifetime. Ticks only invalidate when some point is blinking.
            blinkTimer.Start()
            ' Initialize the popup panel (styled like a tooltip)
            popupPanel = New Panel()
            popupPanel.Size = New Size(220, 60)  ' Size to fit two lines comfortably
            popupPanel.BackColor = Color.FromArgb(&HFF, 99, 99, 99)
            popupPanel.BorderStyle = BorderStyle.FixedSingle
            popupPanel.Visible = False

            ' Initialize the popup label (brighter white text)
            popupLabel = New Label()
            popupLabel.AutoSize = True
            popupLabel.Location = New Point(5, 5)
            popupLabel.ForeColor = Color.White
            popupPanel.Controls.Add(popupLabel)

            ' Initialize the link label with a clickable link
            popupLinkLabel = New LinkLabel()
            popupLinkLabel.AutoSize = True
            popupLinkLabel.Location = New Point(5, 30)
            popupLinkLabel.Text = "Plot point on Google Maps"
            popupLinkLabel.ForeColor = Color.White
            popupLinkLabel.LinkColor = Color.White
            popupLinkLabel.VisitedLinkColor = Color.White
            popupLinkLabel.ActiveLinkColor = Color.White

            ' Handle the link click: open Google Maps with the coordinates of the point.
            AddHandler popupLinkLabel.LinkClicked, AddressOf popupLinkLabel_LinkClicked
            popupPanel.Controls.Add(popupLinkLabel)

            ' As a child control, the popup is clipped to the map and drawn over it once brought
            ' to front.
            Me.Controls.Add(popupPanel)
        Catch ex As Exception
        End Try
        ' The control must be focusable to receive mouse-wheel zoom.
        SetStyle(ControlStyles.Selectable, True)

    End Sub

    Private Sub MapControl_Resize(sender As Object, e As EventArgs)
        Invalidate() ' Redraw when the control is resized
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' Calculate the world area visible in the control.
        Dim halfWidth = Width / 2 / zoom
        Dim halfHeight = Height / 2 / zoom
        ' The top edge has the larger world Y because world Y points up.
        Dim worldTopLeft As New PointF(worldOrigin.X - CSng(halfWidth), worldOrigin.Y + CSng(halfHeight))
        Dim worldBottomRight As New PointF(worldOrigin.X + CSng(halfWidth), worldOrigin.Y - CSng(halfHeight))

        ' === Draw the grid ===
        Dim gridSpacing As Double = GetGridSpacing(100)
        ' Floors to a multiple of the spacing at or before the visible edge, so grid lines stay
        ' fixed to world positions while panning.
        Dim gridStartX = Math.Floor((worldOrigin.X - halfWidth) / gridSpacing) * gridSpacing
        Dim gridStartY = Math.Floor((worldOrigin.Y - halfHeight) / gridSpacing) * gridSpacing
        Using gridPen As New Pen(Color.LightGray, 1)
            ' Vertical grid lines
            Dim x As Double = gridStartX
            Do While x <= worldOrigin.X + halfWidth
                Dim p1 = WorldToScreen(New PointF(CSng(x), worldTopLeft.Y))
                Dim p2 = WorldToScreen(New PointF(CSng(x), worldBottomRight.Y))
                g.DrawLine(gridPen, p1, p2)
                x += gridSpacing
            Loop
            ' Horizontal grid lines
            Dim y As Double = gridStartY
            Do While y <= worldOrigin.Y + halfHeight
                Dim p1 = WorldToScreen(New PointF(worldTopLeft.X, CSng(y)))
                Dim p2 = WorldToScreen(New PointF(worldBottomRight.X, CSng(y)))
                g.DrawLine(gridPen, p1, p2)
                y += gridSpacing
            Loop
        End Using

        ' === Draw connecting lines between markers ===
        Using connectionPen As New Pen(Color.FromArgb(&HFF, 200, 200, 200), 1)
            If Points.Count > 1 Then
                ' Lines join points in list order, so the order markers were added decides the
                ' drawn track.
                Dim prevPoint As PointF = WorldToScreen(LatLonToMeters(Points(0).Latitude, Points(0).Longitude))
                For i As Integer = 1 To Points.Count - 1
                    Dim currPoint As PointF = WorldToScreen(LatLonToMeters(Points(i).Latitude, Points(i).Longitude))
                    g.DrawLine(connectionPen, prevPoint, currPoint)
                    prevPoint = currPoint
                Next
            End If
        End Using

        ' === Draw the markers ===
        For Each pt In Points
            Dim p = LatLonToMeters(pt.Latitude, pt.Longitude)
            Dim zs = WorldToScreen(p)
            Dim rect As New Rectangle(CInt(zs.X - 4), CInt(zs.Y - 4), 8, 8)
            ' A blinking marker in its hidden phase is not drawn at all. Non-blinking markers
            ' always use their own colour.
            If Not pt.Blinking OrElse pt.BlinkVisible Then
                If pt.Blinking AndAlso pt.BlinkVisible Then
                    Using blinkBrush As New SolidBrush(CType(blinkColour, Color))
                        g.FillEllipse(blinkBrush, rect)
                    End Using
                Else
                    Using brush As New SolidBrush(pt.MarkerColor)
                        g.FillEllipse(brush, rect)
                    End Using
                End If
            End If
        Next

        ' === Draw the scale bar ===
        DrawScaleBar(g, gridSpacing)
    End Sub

    Private Sub popupLinkLabel_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        ' Build the Google Maps URL with the popup's current latitude and longitude
        Dim googleMapsUrl As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "https://maps.google.com/?q={0},{1}", popupPointLat, popupPointLon)

        ' Open the link in the default web browser
        Try
            Process.Start(googleMapsUrl)
        Catch ex As Exception
            MessageBox.Show("Unable to open link: " & ex.Message)
        End Try
    End Sub

    ' ===============================
    '   GRID & COORDINATE METHODS
    ' ===============================
    Private Function GetGridSpacing(targetScreenSpacing As Double) As Double
        ' zoom is pixels per metre, so this is the number of metres spanned by the target pixel
        ' spacing.
        Dim desiredWorldSpacing = targetScreenSpacing / zoom
        ' Picks a "nice" grid step from the 1-2-5 series near 100 screen pixels. For example, at
        ' zoom 0.37 px/m the desired step is 270.27 m, so the exponent is 2, the mantissa is 2.70
        ' and the step is 200 m.
        Dim exponent As Double = Math.Floor(Math.Log10(desiredWorldSpacing))
        Dim basePower As Double = Math.Pow(10, exponent)
        Dim mantissa = desiredWorldSpacing / basePower
        Dim multiplier As Double
        If mantissa < 2 Then
            multiplier = 1
        ElseIf mantissa < 5 Then
            multiplier = 2
        ElseIf mantissa < 10 Then
            multiplier = 5
        Else
            multiplier = 10
        End If
        Return multiplier * basePower
    End Function

    Private Function WorldToScreen(worldPoint As PointF) As PointF
        Dim screenX = CSng((worldPoint.X - worldOrigin.X) * CSng(zoom) + Width / 2)
        ' Subtracted the other way round from X to flip world Y (up) into screen Y (down).
        Dim screenY = CSng((worldOrigin.Y - worldPoint.Y) * CSng(zoom) + Height / 2)
        Return New PointF(screenX, screenY)
    End Function

    Private Function ScreenToWorld(screenPoint As Point) As PointF
        Dim worldX = CSng((screenPoint.X - Width / 2) / CSng(zoom) + worldOrigin.X)
        Dim worldY = CSng(worldOrigin.Y - (screenPoint.Y - Height / 2) / CSng(zoom))
        Return New PointF(worldX, worldY)
    End Function

    ' ===============================
    '   MOUSE EVENTS
    ' ===============================
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then
            isPanning = True
            lastMousePosition = e.Location
            lastPanPoint = e.Location
            wasDragged = False ' Reset dragging flag
            ' Any new press hides an open popup before a pan or click is decided.
            popupPanel.Visible = False  ' hide popup when pan starts
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If isPanning Then
            Dim dx = e.X - lastMousePosition.X
            Dim dy = e.Y - lastMousePosition.Y

            ' Threshold to consider as a drag, not a click
            If Math.Abs(e.X - lastPanPoint.X) > DragThreshold OrElse Math.Abs(e.Y - lastPanPoint.Y) > DragThreshold Then wasDragged = True

            worldOrigin.X -= dx / CSng(zoom)
            ' A pixel delta divided by zoom (pixels per metre) gives metres. Y uses += because
            ' dragging down moves the view toward larger world Y.
            worldOrigin.Y += dy / CSng(zoom)
            lastMousePosition = e.Location
            Invalidate() ' Redraw the control
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button = MouseButtons.Left Then
            isPanning = False
        End If
    End Sub


    ' Show the popup when a marker is clicked
    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)

        ' After a drag the click is not hit-tested, so releasing a pan over a marker never opens
        ' its popup.
        If wasDragged Then
            popupPanel.Visible = False ' Hide popup after a drag
            Return
        End If

        Dim clickPosition = e.Location
        ' Iterate through markers; if one is “hit” show its popup
        For Each mp In Points
            Dim worldP = LatLonToMeters(mp.Latitude, mp.Longitude)
            Dim sp = WorldToScreen(worldP)
            ' Square hit box of ±8 px, wider than the 4 px drawn radius. List order decides
            ' overlaps, because the first match wins via Exit For.
            If Math.Abs(sp.X - clickPosition.X) <= ClickThreshold AndAlso
               Math.Abs(sp.Y - clickPosition.Y) <= ClickThreshold Then
                ' Determine hemisphere characters.
                Dim latHemi = If(mp.Latitude >= 0, "N", "S")
                Dim longHemi = If(mp.Longitude >= 0, "E", "W")
                ' Format latitude & longitude with 6 decimal places, append hemisphere.
                Dim strLat = String.Format("{0:F6}°{1}", Math.Abs(mp.Latitude), latHemi)
                Dim strLon = String.Format("{0:F6}°{1}", Math.Abs(mp.Longitude), longHemi)
                ' Height rounded to 2 decimal places, with units "m" (with 'm' in lowercase).
                Dim strHeight = String.Format("{0:F2}m", mp.Height)
                ' Build the label text in one line.
                popupLabel.Text = String.Format("{0} {1} {2}", strLat, strLon, strHeight)

                ' Store the point's coordinates for the link
                popupPointLat = mp.Latitude
                popupPointLon = mp.Longitude

                ' Position the popup relative to the cursor.
                popupPanel.Location = New Point(e.Location.X + 10, e.Location.Y + 10)
                popupPanel.Visible = True
                popupPanel.BringToFront()
                Exit For
            End If
        Next
    End Sub

    ' ===============================
    '   MOUSE WHEEL ZOOM
    ' ===============================
    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        If e.Delta > 0 Then
            ' Each wheel event scales by 1.1 regardless of Delta size, so three notches in give
            ' 1.331×. Zooming pivots on the control centre, not the cursor.
            zoom *= 1.1
        ElseIf e.Delta < 0 Then
            zoom /= 1.1
        End If
        Invalidate()
    End Sub

    '=========================
    ' BLINKING OF LAST POINT 
    '=========================
    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        ' Stops ticks from invalidating a control whose handle is gone.
        blinkTimer.Stop()
        MyBase.OnHandleDestroyed(e)
    End Sub

    Private Sub blinkTimer_Tick(sender As Object, e As EventArgs) Handles blinkTimer.Tick
        Dim requiresRedraw As Boolean = False
        For Each pt In Points
            If pt.Blinking Then
                pt.BlinkVisible = Not pt.BlinkVisible ' Toggle visibility
                pt.BlinkCounter += 1 ' Increase counter by 1
                requiresRedraw = True
                ' Six toggles at 500 ms is 3 s, or three off/on cycles. The point always ends
                ' visible and stops blinking.
                If pt.BlinkCounter >= 6 Then
                    ' Reset after n toggles
                    pt.Blinking = False
                    pt.BlinkVisible = True
                    pt.BlinkCounter = 0
                End If
            End If
        Next
        If requiresRedraw Then Invalidate()
    End Sub

    Public Sub TriggerBlinkingPoint(index As Integer)
        ' Out-of-range indices are ignored without error.
        If index >= 0 AndAlso index < Points.Count Then
            ' Convert the point's world coordinates to screen coordinates.
            Dim worldPos = LatLonToMeters(Points(index).Latitude, Points(index).Longitude)
            Dim screenPos = WorldToScreen(worldPos)

            ' Check if the screen position is outside the visible area.
            If screenPos.X < 0 OrElse screenPos.X > Me.ClientSize.Width OrElse
               screenPos.Y < 0 OrElse screenPos.Y > Me.ClientSize.Height Then
                ' Center the view on the point by updating the world origin.
                ' Since the worldOrigin is where the center of the control appears,
                ' simply set it to the point's world coordinates.
                worldOrigin = LatLonToMeters(Points(index).Latitude, Points(index).Longitude)
            End If

            ' Set the blinking properties of the point.
            Points(index).Blinking = True
            Points(index).BlinkCounter = 0
            ' Begin with the marker invisible.
            Points(index).BlinkVisible = False

            Invalidate() ' Force a redraw
        End If
    End Sub


    Private Sub DrawScaleBar(g As Graphics, gridSpacing As Double)
        ' Reset any transformation to draw in fixed screen coordinates.
        g.ResetTransform()

        ' Calculate the length of the scale bar based on the grid spacing and zoom.
        ' Here, gridSpacing is assumed to represent meters per grid line.
        Dim scaleBarLength As Single = gridSpacing * zoom 

        ' Define margins for placement.
        Dim leftMargin As Integer = 10
        Dim bottomMargin As Integer = 10
        Dim xStart As Integer = leftMargin
        ' The bar sits 20 px above the bottom edge.
        Dim yPos As Integer = Height - bottomMargin - 10 ' 10 pixels above the bottom

        ' Draw the scale bar line and small vertical end ticks.
        Using pen As New Pen(Color.Black, 2)
            g.DrawLine(pen, xStart, yPos, xStart + scaleBarLength, yPos)
            ' End ticks:
            g.DrawLine(pen, xStart, yPos - 5, xStart, yPos + 5)
            g.DrawLine(pen, xStart + scaleBarLength, yPos - 5, xStart + scaleBarLength, yPos + 5)
        End Using

        ' Determine the label text.
        ' If gridSpacing is less than 1 (i.e. subdivisions), show units in millimeters (or centimeters).
        Dim label As String = FormatDistance(gridSpacing)


        ' Draw the label above the scale bar.
        Using font As New Font("Arial", 9)
            Dim labelSize = g.MeasureString(label, font)
            ' The label sits just above the bar, using its measured height plus 2 px.
            g.DrawString(label, font, Brushes.Black, xStart, yPos - labelSize.Height - 2)
        End Using
    End Sub

    ''' <summary>
    ''' Grid steps are 1, 2 or 5 × 10^n, so 0.005 gives "5 mm", 0.02 gives "2.0 cm", 200 gives
    ''' "200.0 m" and 5000 gives "5.0 km".
    ''' </summary>
    Private Function FormatDistance(distanceInMeters As Double) As String
        Dim result As String
        If distanceInMeters < 1 Then
            Dim centimeters As Double = distanceInMeters * 100
            If centimeters < 1 Then
                Dim millimeters As Double = distanceInMeters * 1000
                result = millimeters.ToString("0") & " mm"
            Else
                result = centimeters.ToString("0.0") & " cm"
            End If
        ElseIf distanceInMeters < 1000 Then
            result = distanceInMeters.ToString("0.0") & " m"
        Else
            Dim kilometers As Double = distanceInMeters / 1000
            result = kilometers.ToString("0.0") & " km"
        End If
        Return result
    End Function

    ''' <summary>
    ''' Converts a latitude/longitude pair (in degrees) into projected Web Mercator coordinates (in meters)
    ''' using the standard Web Mercator projection.
    ''' </summary>
    ''' <param name="lat">Latitude in degrees (-90 to 90)</param>
    ''' <param name="lon">Longitude in degrees (-180 to 180)</param>
    ''' <returns>A PointF with x and y values in meters.</returns>
    Private Function LatLonToMeters(lat As Double, lon As Double) As PointF
        ' Constant for half of the circumference of the Earth in meters:
        ' (Typically used in Web Mercator, uses WGS84 radius: 6378137 m)
        Dim originShift As Double = 20037508.342789244
        ' Calculate the x coordinate
        Dim x As Double = lon * originShift / 180.0
        ' Calculate the y coordinate using the Mercator formula
        Dim y As Double = Math.Log(Math.Tan((90.0 + lat) * Math.PI / 360.0)) * (6378137.0)
        ' Narrowing to Single means that near |x| ≈ 2×10^7 m, neighbouring representable values
        ' are 2 m apart.
        Return New PointF(CSng(x), CSng(y))
    End Function

    ' ===============================
    '   PUBLIC INTERFACE 
    ' ===============================
    Public Sub AddMarkers(markers As List(Of MapPoint))
        ' A null or empty list changes nothing and causes no repaint.
        If markers IsNot Nothing AndAlso markers.Count > 0 Then
            For Each m In markers
                Points.Add(m)
            Next

            ' Now compute the overall data extents from all markers:
            dataMinLat = Points.Min(Function(p) p.Latitude)
            dataMaxLat = Points.Max(Function(p) p.Latitude)
            dataMinLon = Points.Min(Function(p) p.Longitude)
            dataMaxLon = Points.Max(Function(p) p.Longitude)

            Invalidate()
        End If
    End Sub

    Public Sub ClearMakers()
        Points.Clear()
        Invalidate()
    End Sub

    Public Sub RemoveMaker(index As Integer)
        ' Out-of-range indices are ignored without error.
        If index >= 0 AndAlso index < Points.Count Then
            Points.RemoveAt(index)
            Invalidate()
        End If
    End Sub

    '=========================
    ' ZOOM to FIT ALL POINTS 
    '=========================
    Public Sub ZoomToFitPoints()
        ' With no points the current view is kept.
        If Points.Count = 0 Then Exit Sub

        ' Use the converted world coordinates of the points
        Dim minX As Double = Double.MaxValue
        Dim minY As Double = Double.MaxValue
        Dim maxX As Double = Double.MinValue
        Dim maxY As Double = Double.MinValue

        For Each worldP In (From p In Points Select LatLonToMeters(p.Latitude, p.Longitude)).ToList()
            If worldP.X < minX Then minX = worldP.X
            If worldP.X > maxX Then maxX = worldP.X
            If worldP.Y < minY Then minY = worldP.Y
            If worldP.Y > maxY Then maxY = worldP.Y
        Next

        Dim worldWidth As Double = maxX - minX
        Dim worldHeight As Double = maxY - minY

        ' Prevent division by zero
        If worldWidth = 0 Then worldWidth = 1
        If worldHeight = 0 Then worldHeight = 1

        ' Add some margin (in screen pixels) so that points are not right at the control's edge
        Dim margin As Double = 50
        Dim availableWidth = Width - 2 * margin
        Dim availableHeight = Height - 2 * margin

        ' Compute the zoom level so that the extents of the points fill the available area
        Dim zoomX = availableWidth / worldWidth 
        Dim zoomY = availableHeight / worldHeight 

        Dim p_zoom = Math.Min(zoomX, zoomY)
        ' For example, an 800×600 control with extents 2000 m × 1000 m gives zoomX 0.35 and zoomY
        ' 0.5, so zoom = 0.35 × 0.9 = 0.315.
        p_zoom *= 0.9 ' Damping factor of 90%
        ' Set the view origin to the center of the bounding box
        Dim centerX = (minX + maxX) / 2
        Dim centerY = (minY + maxY) / 2

        zoom = p_zoom
        worldOrigin = New PointF(CSng(centerX), CSng(centerY))
        Invalidate()
    End Sub

    ' ===============================
    '  MapPoint DEFINITION
    ' ===============================
    Public Class MapPoint
        Public Property Latitude As Double
        Public Property Longitude As Double
        Public Property Height As Double = 0
        Public Property MarkerColor As Color = Color.Blue
        Public Property Blinking As Boolean = False
        Public Property BlinkVisible As Boolean = True
        Public Property BlinkCounter As Integer = 0
        Public Property GpsTime As Double

        ''' <summary>
        ''' Argument order is latitude, longitude, height, colour, then GpsTime.
        ''' </summary>
        Public Sub New(lat As Double, lon As Double, height As Double, color As Color, GpsTime As Double)
            Me.Latitude = lat
            Me.Longitude = lon
            Me.Height = height
            Me.MarkerColor = color
            Me.GpsTime = GpsTime
        End Sub

        Public Overrides Function ToString() As String
            Return $"Lat: {Latitude}, Lon: {Longitude}, Height: {Height}"
        End Function
    End Class
End Class
