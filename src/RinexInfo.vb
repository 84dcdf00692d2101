Public Class RinexInfo
End Class
