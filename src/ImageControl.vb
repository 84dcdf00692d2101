Public Class ImageControl
    Inherits UserControl
    Public Event PaintOverlay(g As Graphics)
    Public Event Mouse_Double_Click(e As Point)
End Class
