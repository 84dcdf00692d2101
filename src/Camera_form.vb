''' <summary>
''' Camera and lever-arm settings. Form1 and geotg_form use its default instance as the settings store.
''' </summary>
Public Class Camera_form
    Inherits Form

    ''' <summary>
    ''' No SelectedIndex is set, so nothing is selected until the user chooses; the default DropDown
    ''' style also accepts typed text.
    ''' </summary>
    Friend ReadOnly cameratype As New ComboBox
    ''' <summary>
    ''' Defaults are kept as text; readers of these boxes must parse them.
    ''' </summary>
    Friend ReadOnly RoverHeight As New TextBox With {.Text = "0.1"}
    Friend ReadOnly groundheight As New TextBox With {.Text = "1"}
    Friend ReadOnly lever_x As New TextBox With {.Text = "0"}
    Friend ReadOnly lever_y As New TextBox With {.Text = "0"}

    Public Sub New()
        Text = "Camera Settings"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Size(340, 165)
        cameratype.Items.AddRange({"DJI Phantom4P RTK", "Other"})
        ' The CType gives every tuple a common (String, Control) type, since the other rows hold
        ' TextBoxes.
        Dim rows = {("Camera type", CType(cameratype, Control)), ("Antenna to camera height (m)", RoverHeight),
                    ("Camera to ground height (m)", groundheight), ("Lever arm X (m)", lever_x), ("Lever arm Y (m)", lever_y)}
        For i = 0 To rows.Length - 1
            Controls.Add(New Label With {.Text = rows(i).Item1, .Location = New Point(12, 15 + i * 30), .AutoSize = True})
            ' Row i sits at y=12+30i with its label 3 px lower; row 4 ends at 132+21=153, inside
            ' the 165 px client height.
            rows(i).Item2.SetBounds(190, 12 + i * 30, 140, 21)
            Controls.Add(rows(i).Item2)
        Next
    End Sub
End Class
