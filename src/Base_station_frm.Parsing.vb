Partial Public Class Base_station_frm
    ''' <summary>
    ''' Worker of ParseObservationFiles: reads every observation file among files for the base
    ''' window and the smallest observation interval. The first readable header is kept in
    ''' firstObsRinexInfo (nav is set then) and its antenna height (ANTENNA: DELTA H) handed back
    ''' for the base height box.
    ''' </summary>
    Private Sub ParseObservationFilesHelper(files As String(), params As BaseStationParseParams, ByRef antennaHeight As Double)
        firstObsRinexInfo = Nothing
        For Each file In files
            Dim info = params.rinex.Read(file, base_only:=1).RinexInfo
            If info Is Nothing OrElse info.FirstEpoch = DateTime.MinValue Then Continue For
            If firstObsRinexInfo Is Nothing Then
                firstObsRinexInfo = info
                antennaHeight = info.AntennaHeight
                params.nav = True
            End If
            If info.FirstEpoch < params.start Then params.start = info.FirstEpoch
            If info.LastEpoch > params.end Then params.end = info.LastEpoch
            If info.Interval > 0 Then params.minimumObservationInterval = Math.Min(params.minimumObservationInterval, info.Interval)
        Next
    End Sub

    ''' <summary>Antenna type and phase-centre height above the reference point from the first base header.</summary>
    Private Sub find_apc()
        ant_type.Text = If(String.IsNullOrEmpty(firstObsRinexInfo?.AntennaType), "Unknown", firstObsRinexInfo.AntennaType)
        apc_text.Text = If(firstObsRinexInfo?.PhaseCenterUp, 0).ToString()
    End Sub

    ''' <summary>Time overlap chart on Form1: the rover (PPK) window above the base window.</summary>
    Private Sub draw_graph(start As DateTime, [end] As DateTime)
        Dim graph = Form1.DataOverlapGraph
        For Each s In graph.Series
            s.Points.Clear()
        Next
        graph.Series(0).Points.AddXY(Form1.t_start.ToOADate(), 2)
        graph.Series(0).Points.AddXY(Form1.t_end.ToOADate(), 2)
        graph.Series(1).Points.AddXY(start.ToOADate(), 1)
        graph.Series(1).Points.AddXY([end].ToOADate(), 1)
        graph.ChartAreas(0).AxisY.Minimum = 0
        graph.ChartAreas(0).AxisY.Maximum = 3
        graph.Invalidate()
        Form1.TimeOverlapGraphPanel.Visible = True
    End Sub
End Class
