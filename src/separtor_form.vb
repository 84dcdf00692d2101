''' <summary>Export format: CSV/TXT, field separator and, for projected systems, the EN/NE order.</summary>
Public Class separtor_form
    Inherits Form

    Public showProjectionOrdering As Boolean
    Private ReadOnly fmt As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(100, 12)}
    Private ReadOnly sep As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(100, 42)}
    Private ReadOnly ord As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(100, 72)}
    Private ReadOnly ordLabel As New Label With {.Text = "Order", .Location = New Point(12, 75), .AutoSize = True}

    Public Sub New()
        Text = "Export Format"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(240, 140)
        fmt.Items.AddRange({"CSV", "TXT"})
        sep.Items.AddRange({"Comma", "Space", "Tab", "Semicolon"})
        ord.Items.AddRange({"NE", "EN"})
        fmt.SelectedIndex = 0 : sep.SelectedIndex = 0 : ord.SelectedIndex = 0
        ' There is no Cancel button; Enter closes with OK.
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(100, 105)}
        Controls.AddRange({New Label With {.Text = "Format", .Location = New Point(12, 15), .AutoSize = True}, fmt,
                           New Label With {.Text = "Separator", .Location = New Point(12, 45), .AutoSize = True}, sep, ordLabel, ord, ok})
        AcceptButton = ok
    End Sub

    ''' <summary>
    ''' This runs on every visibility change, so showProjectionOrdering must be set before Show or
    ''' ShowDialog to take effect.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        ord.Visible = showProjectionOrdering
        ordLabel.Visible = showProjectionOrdering
        MyBase.OnVisibleChanged(e)
    End Sub

    ''' <summary>
    ''' The choices are copied into geotg_form's shared fields on every close, whatever the reason,
    ''' so closing with the close box still overwrites them.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        geotg_form.fformat = fmt.Text
        ' The separator is picked by list position (Comma, Space, Tab, Semicolon), so this array
        ' and sep's items must stay in the same order.
        geotg_form.fsep = {",", " ", vbTab, ";"}(sep.SelectedIndex)
        ' The order is stored even when its row is hidden, giving "NE" unless the user changed it.
        geotg_form.projectionOrdering = ord.Text
        MyBase.OnFormClosing(e)
    End Sub
End Class
