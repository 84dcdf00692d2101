' A panel that draws a border of BorderThickness on the chosen BorderSides.
Public Class CustomPanel
    Inherits Panel

    Public Property BorderColor As Color = Color.Black
    Public Property BorderSides As Border3DSide = Border3DSide.All
    Public Property BorderThickness As Integer = 1

    Public Sub New()
        ' Without this, a resize would leave the old border strips inside the panel.
        ResizeRedraw = True
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim t = BorderThickness
        Using b As New SolidBrush(BorderColor)
            ' Each side is a filled strip t pixels wide; adjacent sides overlap at the corners,
            ' and a thickness of 0 draws nothing.
            If BorderSides.HasFlag(Border3DSide.Left) Then e.Graphics.FillRectangle(b, 0, 0, t, Height)
            If BorderSides.HasFlag(Border3DSide.Top) Then e.Graphics.FillRectangle(b, 0, 0, Width, t)
            ' With Width 200 and t 2, the right strip covers x 198 to 199.
            If BorderSides.HasFlag(Border3DSide.Right) Then e.Graphics.FillRectangle(b, Width - t, 0, t, Height)
            If BorderSides.HasFlag(Border3DSide.Bottom) Then e.Graphics.FillRectangle(b, 0, Height - t, Width, t)
        End Using
    End Sub
End Class
