''' <summary>Tree of geoid models (geoid_list, filled by Form1.InitGeoids); a double-clicked model becomes CS_form's height reference.</summary>
Public Class geoid_form
    Inherits Form

    Friend WithEvents geoid_list As New TreeView With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "Height Reference (double-click to select)"
        ClientSize = New Size(360, 420)
        Controls.Add(geoid_list)
    End Sub

    Private Sub geoid_list_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles geoid_list.NodeMouseDoubleClick
        ' Top node 0 is the ellipsoid; other top nodes are regions holding the models.
        If e.Node.Parent Is Nothing AndAlso e.Node.Index <> 0 Then Exit Sub
        CS_form.datum_text.Text = If(e.Node.Parent Is Nothing, "Ellipsoid", e.Node.Text)
        Close()
    End Sub
End Class
