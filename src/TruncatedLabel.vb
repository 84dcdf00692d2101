' A one-line label that shortens a long path in the middle (C:\Users\...\file.obs) so its file name stays visible.
Public Class TruncatedLabel
    Inherits Label

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim r = New Rectangle(Padding.Left, Padding.Top, Width - Padding.Horizontal, Height - Padding.Vertical)
        Dim t = Text
        Dim keep = t.Length
        Do While keep > 0 AndAlso TextRenderer.MeasureText(t, Font).Width > r.Width
            keep -= 1
            t = Text.Substring(0, keep \ 2) & "..." & Text.Substring(Text.Length - (keep - keep \ 2))
        Loop
        TextRenderer.DrawText(e.Graphics, t, Font, r, ForeColor, TextFormatFlags.SingleLine Or TextFormatFlags.Left)
    End Sub
End Class
