''' <summary>
''' Error dialog: a top label for the message, a read-only scrolling details box filling the rest,
''' and an OK button that Enter also triggers; callers fill both Friend controls.
''' </summary>
Public Class ErrorWithDetailsForm : Inherits Form
    Friend ErrorMessageLabel As New Label With {.Dock = DockStyle.Top, .Height = 60, .Padding = New Padding(8)}
    Friend ErrorDetailsTextBox As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both}

    Public Sub New()
        Text = "Error"
        ClientSize = New Size(560, 360)
        StartPosition = FormStartPosition.CenterParent
        Dim ok As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
        Controls.AddRange({ErrorDetailsTextBox, ok, ErrorMessageLabel})
        AcceptButton = ok
    End Sub
End Class
