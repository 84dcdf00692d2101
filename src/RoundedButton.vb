' A flat button with rounded corners, an optional icon (ToggledIcon once its workflow step is done) and its text.
Public Class RoundedButton
    Inherits Button

    ''' <summary>
    ''' Icon placement only: Left puts the icon at the left padding with the text to its right, and
    ''' Center puts it in the middle while the text keeps the full padded width, so it can overlap
    ''' the icon.
    ''' </summary>
    Public Enum IconAlignment
        Left
        Center
    End Enum

    Private _iconToggled, _disabledAppearance As Boolean

    Public Property BorderColor As Color = Color.Black
    Public Property BorderRadius As Integer = 5
    Public Property BorderSize As Integer
    Public Property Icon As Image
    Public Property ToggledIcon As Image
    Public Property IconAlign As IconAlignment = IconAlignment.Left

    ''' <summary>
    ''' Setting this repaints at once, so the drawn image switches between Icon and ToggledIcon.
    ''' </summary>
    Public Property IconToggled As Boolean
        Get
            Return _iconToggled
        End Get
        Set(value As Boolean)
            _iconToggled = value
            Invalidate()
        End Set
    End Property

    ' Looks disabled but stays clickable.
    Public Property DisabledAppearance As Boolean
        Get
            Return _disabledAppearance
        End Get
        Set(value As Boolean)
            _disabledAppearance = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        Dim pc As Color = If(Parent Is Nothing, SystemColors.Control, Parent.BackColor)
        ' Clears to the parent's colour so the corners outside the rounded path blend in; a parent
        ' colour with any transparency is replaced by SystemColors.Control.
        g.Clear(If(pc.A = 255, pc, SystemColors.Control))
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' Disabled and DisabledAppearance paint alike (DarkGray fill, Gainsboro text), but only
        ' Enabled = False stops clicks.
        Dim active = Enabled AndAlso Not DisabledAppearance
        ' The path ends at Width-1/Height-1 so the border stays inside the client area, and the
        ' radius is clamped to at least 1, so a 0 or negative BorderRadius still yields a path.
        Using path = BuildRoundedPath(0, 0, Width - 1, Height - 1, Math.Max(1, BorderRadius)), back As New SolidBrush(If(active, BackColor, Color.DarkGray))
            g.FillPath(back, path)
            If BorderSize > 0 Then
                Using pen As New Pen(BorderColor, BorderSize)
                    g.DrawPath(pen, path)
                End Using
            End If
        End Using
        Dim textRect = New Rectangle(Padding.Left, 0, Width - Padding.Horizontal, Height)
        Dim img = If(IconToggled, ToggledIcon, Icon)
        If img IsNot Nothing Then
            ' The icon is a square no larger than the image's height or 3/5 of the button height,
            ' e.g. a 40 px button with a 32 px image gives Min(32, 24) = 24.
            Dim s = Math.Min(img.Height, Height * 3 \ 5)
            Dim x = If(IconAlign = IconAlignment.Center, (Width - s) \ 2, Padding.Left)
            g.DrawImage(img, x, (Height - s) \ 2, s, s)
            If IconAlign = IconAlignment.Left Then textRect = New Rectangle(x + s + 6, 0, Width - x - s - 6 - Padding.Right, Height)
        End If
        ' Horizontal alignment comes from the ContentAlignment name's ending, so TopLeft,
        ' MiddleLeft and BottomLeft all give Left; the vertical part is ignored and text is always
        ' centred vertically.
        Dim flags = TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or
            If(TextAlign.ToString.EndsWith("Left"), TextFormatFlags.Left, If(TextAlign.ToString.EndsWith("Right"), TextFormatFlags.Right, TextFormatFlags.HorizontalCenter))
        TextRenderer.DrawText(g, Text, Font, textRect, If(active, ForeColor, Color.Gainsboro), flags)
    End Sub
End Class
