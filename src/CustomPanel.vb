Public Class CustomPanel
    Inherits Panel
End Class
