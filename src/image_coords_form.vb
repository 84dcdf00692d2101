''' <summary>Units of imported image and GCP coordinates for VerityCloud, plus its coordinate conversions (Form1's).</summary>
Public Class image_coords_form
    Inherits Form

    Friend WithEvents feet_img_check As New CheckBox With {.Text = "Image heights in feet", .Location = New Point(12, 12), .AutoSize = True}
    Friend WithEvents feet_gcp_check As New CheckBox With {.Text = "GCP coordinates in feet", .Location = New Point(12, 40), .AutoSize = True}
    Friend WithEvents ok_button As New Button With {.Text = "OK", .Location = New Point(150, 72), .DialogResult = DialogResult.OK}

    Public ReadOnly Property feet_img As Boolean
        Get
            Return feet_img_check.Checked
        End Get
    End Property

    Public ReadOnly Property feet_gcp As Boolean
        Get
            Return feet_gcp_check.Checked
        End Get
    End Property

    Public Sub New()
        Text = "Coordinate Units"
        ClientSize = New Size(240, 110)
        Controls.AddRange({feet_img_check, feet_gcp_check, ok_button})
        AcceptButton = ok_button
    End Sub

    ' OK then asks for the coordinate file (ID or image name, lat, long, elevation a line) and fills VerityCloud's GCP grid or its photos' coordinates.
    Private Sub ok_button_Click(sender As Object, e As EventArgs) Handles ok_button.Click
        ' VerityCloud here is that form's default instance, so these are the grids that get
        ' filled.
        Dim v = VerityCloud, d As New OpenFileDialog With {.Filter = "Coordinate files (*.csv;*.txt)|*.csv;*.txt|All files (*.*)|*.*"}
        If d.ShowDialog() <> DialogResult.OK Then Return
        ' When gcp_coords is set, the GCP grid is replaced rather than appended to; image rows are
        ' changed in place.
        If v.gcp_coords Then v.GCP_GridView.Rows.Clear()
        ' Fields may be split by commas, tabs or spaces, and runs of separators count as one.
        ' Lines with fewer than four fields, or with a non-numeric second field such as a header,
        ' are skipped; "IMG_01.JPG, -33.8, 151.2, 45" gives four fields.
        For Each f In IO.File.ReadAllLines(d.FileName).Select(Function(l) l.Split(New Char() {","c, CChar(vbTab), " "c}, StringSplitOptions.RemoveEmptyEntries)).Where(Function(x) x.Length >= 4 AndAlso IsNumeric(x(1)))
            If v.gcp_coords Then v.GCP_GridView.Rows.Add(f(0), f(1), f(2), f(3))
            For Each r As DataGridViewRow In v.ImageGridView.Rows
                ' An image row matches when its first cell equals the line's first field. Its
                ' second cell is kept and the next three take lat, long and elevation; each line
                ' is compared with every row.
                If v.img_coords AndAlso r.Cells(0).Value = f(0) Then r.SetValues(f(0), r.Cells(1).Value, f(1), f(2), f(3))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Both methods hand their arguments straight to Form1's conversion of the same name.
    ''' </summary>
    Public Function to_projected(proj As String, xy() As Double, z() As Double) As Double()
        Return Form1.to_projected(proj, xy, z)
    End Function

    Public Function to_geographic(prj As String, xy() As Double, z() As Double) As Double()
        Return Form1.to_geographic(prj, xy, z)
    End Function
End Class
