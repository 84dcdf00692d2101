''' <summary>
''' Plain holder of event counts by solution kind plus rate and quality figures; nothing here checks
''' that the counts sum to TotalEvents.
''' </summary>
Public Class PosFileStats
    Public Property TotalEvents As Integer
    Public Property FixedEvents As Integer
    Public Property FloatEvents As Integer
    Public Property OtherEvents As Integer
    Public Property FixedRatePercent As Double
    Public Property AverageSatelliteCount As Double
    Public Property MeanEventSd As Double
End Class
