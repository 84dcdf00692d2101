''' <summary>
''' Property-only record with no behaviour: an Id, GPS seconds, latitude, longitude, ellipsoid
''' height, accuracy, deviation, trigger interval and local trigger time as text.
''' </summary>
Public Class CameraCoordinateData
    Public Property Id As Integer
    Public Property GpsTimeInSeconds As Double
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property EllipsoidHeightMeters As Double
    Public Property AccuracyMeters As Double
    Public Property StandardDeviation As Double
    Public Property TriggerInterval As Double
    Public Property LocalTriggerTime As String
End Class
