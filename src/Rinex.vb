Public Class Rinex
End Class
