Public Class Helper
    ''' <summary>
    ''' Inverse of ConvertUtcMicrosecondsToGpsSeconds with the same fixed 18 s. Week 0 and 18 s
    ''' give 1980-01-06 00:00:00 UTC.
    ''' </summary>
    Public Shared Function GpsToUtc(gpsWeek As Integer, gpsSeconds As Double) As DateTime
        Dim gpsEpochUtc As DateTime = New DateTime(1980, 1, 6, 0, 0, 0, DateTimeKind.Utc)
        ' Integer arithmetic, so weeks above 3550 overflow.
        Dim secondsFromGpsEpoch As Double = (gpsWeek * 7 * 86400) + gpsSeconds
        Dim currentUtc As DateTime = gpsEpochUtc.AddSeconds(secondsFromGpsEpoch)

        ' Get the current leap second offset
        Dim leapSeconds As Integer = 18 ' At the time of writing, the leap second offset is 18 seconds. This changes periodically

        ' Subtract the leap second offset
        Dim gpsTime As DateTime = currentUtc.AddSeconds(-leapSeconds)

        Return gpsTime
    End Function

End Class
