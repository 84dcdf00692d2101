Public Class Datum
End Class
