''' <summary>Grid of marked points (name, latitude/northing, longitude/easting, height).</summary>
Public Class Mark_Points
    Inherits Form

    ''' <summary>
    ''' Docked to fill, so the grid resizes with the form.
    ''' </summary>
    Friend DataGridView1 As New DataGridView With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "Mark Points"
        ' Column name and header are the same string, so cells can be indexed by these names.
        For Each c In {"Name", "Latitude", "Longitude", "Height"}
            DataGridView1.Columns.Add(c, c)
        Next
        Controls.Add(DataGridView1)
    End Sub
End Class
