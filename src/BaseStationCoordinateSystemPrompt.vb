' Asks whether an Australian base position from the RINEX header is GDA2020; the answer goes to Base_station_frm.gda20.
Public Class BaseStationCoordinateSystemPrompt : Inherits Form
    Public Latitude, Longitude As Double
    Private ReadOnly question As New Label With {.Dock = DockStyle.Fill, .Padding = New Padding(8)}

    Public Sub New()
        Text = "Base station coordinate system"
        ClientSize = New Size(440, 150)
        StartPosition = FormStartPosition.CenterParent
        Dim gda2020 As New Button With {.Text = "GDA2020", .Dock = DockStyle.Right, .Width = 110, .DialogResult = DialogResult.Yes}
        Dim wgs84 As New Button With {.Text = "WGS84 / ITRF", .Dock = DockStyle.Right, .Width = 110, .DialogResult = DialogResult.No}
        Dim buttons As New Panel With {.Dock = DockStyle.Bottom, .Height = 34}
        buttons.Controls.AddRange({wgs84, gda2020})
        Controls.AddRange({question, buttons})
        AddHandler gda2020.Click, Sub() Base_station_frm.gda20 = True
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        question.Text = $"The base station position ({Latitude:F6}, {Longitude:F6}) is in Australia. Are the RINEX header coordinates in GDA2020?"
        MyBase.OnShown(e)
    End Sub
End Class
