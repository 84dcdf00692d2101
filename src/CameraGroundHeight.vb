''' <summary>Asks for the camera-to-ground height used by the ground target export.</summary>
Public Class CameraGroundHeight
    Inherits Form

    ''' <summary>
    ''' Starts with geotg_form.g_h as text, read once when the instance is built, so later changes
    ''' to g_h appear only in a new instance.
    ''' </summary>
    Friend CameraToGroundHeightTextBox As New TextBox With {.Location = New Point(12, 32), .Width = 200, .Text = CStr(geotg_form.g_h)}

    Public Sub New()
        Text = "Camera to Ground Height"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(224, 96)
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(137, 62)}
        Controls.AddRange({New Label With {.Text = "Camera to ground height (m or ft):", .Location = New Point(12, 10), .AutoSize = True}, CameraToGroundHeightTextBox, ok})
        ' Enter or OK closes with DialogResult.OK; there is no cancel button, so closing the
        ' window returns Cancel.
        AcceptButton = ok
    End Sub
End Class
