Public Class Licence
End Class
