' geotg_form's "IMU data overlap with PPK data" panel: its chart draws the photos' PPK time span over the IMU file's time span.
Public Class ImuOverlapPanel
    Inherits Panel

    Private imuStart, imuEnd As Double

    ' The time span (seconds of week) of the imported IMU records.
    Public Sub SetMaxTime(min As Double, max As Double)
        imuStart = min
        imuEnd = max
    End Sub

    Public Sub Button1_Click(sender As Object, e As EventArgs)
        Dim tsg = DirectCast(FindForm(), geotg_form).tsg
        Dim chart = Controls.OfType(Of DataVisualization.Charting.Chart)().First()
        chart.ChartAreas(0).AxisY.Minimum = -1
        chart.ChartAreas(0).AxisY.Maximum = 2
        For Each s In chart.Series
            s.Points.Clear()
        Next
        chart.Series(0).Points.AddXY(tsg(0), 1)
        chart.Series(0).Points.AddXY(tsg(tsg.Count - 1), 1)
        chart.Series(1).Points.AddXY(imuStart, 0)
        chart.Series(1).Points.AddXY(imuEnd, 0)
        Visible = True
    End Sub
End Class
