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

    Public Function to_projected(proj As String, xy() As Double, z() As Double) As Double()
        Return Form1.to_projected(proj, xy, z)
    End Function

    Public Function to_geographic(prj As String, xy() As Double, z() As Double) As Double()
        Return Form1.to_geographic(prj, xy, z)
    End Function
End Class
