Partial Public Class Form1
    ''' <summary>
    ''' Shortest and longest distance from a base position to the flight's camera events (the first
    ''' event position when no event has one), in miles when isUS, else kilometres.
    ''' </summary>
    Public Function GetDistanceRange(lat As Double, lon As Double) As Tuple(Of Double, Double)
        Dim points = marks_offset.Cast(Of Object()).Select(Function(m) {CDbl(m(3)), CDbl(m(4))}).Where(Function(p) p(0) <> 0 OrElse p(1) <> 0).ToList()
        If points.Count = 0 Then points.Add({djI_lat, dji_long})
        Dim rad = Math.PI / 180
        Dim distances = points.Select(Function(p) 2 * 6371.0088 * Math.Asin(Math.Sqrt(Math.Sin((p(0) - lat) * rad / 2) ^ 2 +
            Math.Cos(lat * rad) * Math.Cos(p(0) * rad) * Math.Sin((p(1) - lon) * rad / 2) ^ 2)) / If(isUS, 1.609344, 1)).ToList()
        Return Tuple.Create(distances.Min(), distances.Max())
    End Function

    ''' <summary>
    ''' Reads the rover observation file's window (epoch times, GPS time as rnx2rtkp takes them),
    ''' interval and leap seconds, and shows the mission time and its warnings. False, with nothing changed, when the times can't be read.
    ''' </summary>
    Public Function ProcessRinexFile(path As String) As Boolean
        Dim info = New Rinex().Read(path).RinexInfo
        If info Is Nothing OrElse info.FirstEpoch = DateTime.MinValue Then
            MessageBox.Show("The observation times could not be read from the drone log file.", "Drone log")
            Return False
        End If
        t_start = info.FirstEpoch
        t_end = info.LastEpoch
        obsInterval = info.Interval
        leap_sec = info.LeapSeconds
        ' The rover's header position places the flight for the online bases (SmartNet: lon, lat, h; Japan VRS: ECEF).
        If info.PositionXYZ.HasValue Then
            rover_ecef = New ArrayList From {info.PositionXYZ.Value.X, info.PositionXYZ.Value.Y, info.PositionXYZ.Value.Z}
            rover_cords = from_ecef(info.PositionXYZ.Value.X, info.PositionXYZ.Value.Y, info.PositionXYZ.Value.Z)
        End If
        time_label_gps.Text = t_start.ToLocalTime().ToString("yyyy.M.d HH:mm") & " to " & t_end.ToLocalTime().ToString("yyyy.M.d HH:mm")
        MissionDurationWarningLabel.Visible = (t_end - t_start).TotalSeconds < 900
        ObsIntervalWarningLabel.Text = $"Warning: Observation interval of {obsInterval} sec > 1 sec recommendation"
        ObsIntervalWarningLabel.Visible = obsInterval > 1
        Return True
    End Function
End Class
