''' <summary>Confirms the project and image count before a VerityCloud upload.</summary>
Public Class account_form_desktop
    Inherits Form

    ''' <summary>
    ''' These start empty; they are Friend so other code can set their text, and the form itself
    ''' never sets it.
    ''' </summary>
    Friend prjname_label As New Label With {.Location = New Point(110, 12), .AutoSize = True}
    Friend imgs_no_label As New Label With {.Location = New Point(110, 37), .AutoSize = True}

    ''' <summary>True when the user chose Continue.</summary>
    Public ReadOnly Property Continue_ As Boolean
        Get
            ' Continue or Enter closes with OK. Cancel, Esc or the close box leave a different
            ' result, so this returns False for all of them.
            Return DialogResult = DialogResult.OK
        End Get
    End Property

    Public Sub New()
        Text = "Upload Project"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(260, 100)
        Dim ok As New Button With {.Text = "Continue", .DialogResult = DialogResult.OK, .Location = New Point(92, 65)}
        Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(173, 65)}
        Controls.AddRange({New Label With {.Text = "Project:", .Location = New Point(12, 12), .AutoSize = True}, prjname_label,
                           New Label With {.Text = "Images:", .Location = New Point(12, 37), .AutoSize = True}, imgs_no_label, ok, cancel})
        AcceptButton = ok
        CancelButton = cancel
    End Sub
End Class
