' Opens the VerityCloud form from the photogrammetry button.
Partial Class Form1
    Private Sub photogrammetry_btn_Click(sender As Object, e As EventArgs) Handles photogrammetry_btn.Click
        VerityCloud.Show()
    End Sub
End Class
