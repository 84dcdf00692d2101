' Image viewer: Origin is the image pixel shown at the top-left corner, ZoomFactor the screen pixels per image pixel.
Public Class ImageControl
    Inherits UserControl
    Public Event PaintOverlay(g As Graphics)
    Public Event Mouse_Double_Click(e As Point)

    Private _image As Image
    Private _origin As Point
    Private _zoom As Double = 1.0R
    ''' <summary>
    ''' The mouse position and Origin recorded at mouse-down; OnMouseMove pans relative to them.
    ''' </summary>
    Private panStart, panOrigin As Point

    Public Property initialimage As Image
    Public Property PanButton As MouseButtons = MouseButtons.Left
    Public Property PanMode As Boolean = True
    Public Property ScrollbarsVisible As Boolean
    Public Property StretchImageToFit As Boolean
    Public Property ZoomOnMouseWheel As Boolean = True

    Public Sub New()
        DoubleBuffered = True
        ResizeRedraw = True
    End Sub

    Public Property Image As Image
        Get
            Return _image
        End Get
        Set(value As Image)
            _image = value
            Invalidate()
        End Set
    End Property

    Public Property Origin As Point
        Get
            Return _origin
        End Get
        Set(value As Point)
            _origin = value
            Invalidate()
        End Set
    End Property

    Public Property ZoomFactor As Double
        Get
            Return _zoom
        End Get
        Set(value As Double)
            _zoom = value
            Invalidate()
        End Set
    End Property

    Public Sub fittoscreen()
        If _image Is Nothing Then Return
        _origin = Point.Empty
        ' Setting ZoomFactor repaints, which also shows the reset Origin. The smaller ratio keeps
        ' the whole image visible: an 800×600 control and a 1600×900 image give min(0.5, 0.667) =
        ' 0.5.
        ZoomFactor = Math.Min(Width / _image.Width, Height / _image.Height)
    End Sub

    Public Sub ZoomIn()
        ' 1.25 and 0.8 are reciprocals, so a ZoomIn followed by a ZoomOut restores the zoom,
        ' though Origin is rounded to whole pixels.
        ZoomAt(New Point(Width \ 2, Height \ 2), 1.25)
    End Sub

    Public Sub ZoomOut()
        ZoomAt(New Point(Width \ 2, Height \ 2), 0.8)
    End Sub

    ' Zooms by factor keeping the image pixel under screen point p in place.
    Private Sub ZoomAt(p As Point, factor As Double)
        Dim ip = ToImage(p)
        _zoom *= factor
        ' Solves ip = origin + p/zoom for the new origin. For example, origin (0,0), zoom 1 and p
        ' (100,100) give ip (100,100); after ×1.25 the origin becomes (100−80, 100−80) = (20,20).
        Origin = New Point(CInt(ip.X - p.X / _zoom), CInt(ip.Y - p.Y / _zoom))
    End Sub

    Private Function ToImage(p As Point) As Point
        ' Maps a screen point to the image pixel under it, rounded to whole pixels like Origin.
        Return New Point(CInt(_origin.X + p.X / _zoom), CInt(_origin.Y + p.Y / _zoom))
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If _image IsNot Nothing Then
            If StretchImageToFit Then
                e.Graphics.DrawImage(_image, ClientRectangle)
            Else
                ' Shifting by −Origin×zoom puts image pixel Origin at the top-left. The overlay
                ' below is raised even when there is no image.
                e.Graphics.DrawImage(_image, New RectangleF(CSng(-_origin.X * _zoom), CSng(-_origin.Y * _zoom), CSng(_image.Width * _zoom), CSng(_image.Height * _zoom)))
            End If
        End If
        RaiseEvent PaintOverlay(e.Graphics)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        panStart = e.Location
        panOrigin = _origin
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If PanMode AndAlso e.Button = PanButton Then
            ' Dragging right by d screen pixels moves Origin left by d/zoom image pixels, so the
            ' image follows the cursor.
            Origin = New Point(CInt(panOrigin.X - (e.X - panStart.X) / _zoom), CInt(panOrigin.Y - (e.Y - panStart.Y) / _zoom))
        End If
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        If ZoomOnMouseWheel Then ZoomAt(e.Location, If(e.Delta > 0, 1.25, 0.8))
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        ' Subscribers receive image-pixel coordinates, not control coordinates.
        RaiseEvent Mouse_Double_Click(ToImage(e.Location))
    End Sub
End Class
