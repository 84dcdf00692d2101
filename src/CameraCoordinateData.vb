Public Class CameraCoordinateData
End Class
