Public Class GeoidInfo
End Class
