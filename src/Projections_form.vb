''' <summary>Tree of the projected coordinate systems (Groups, filled by Form1.InitCoordinateSystems) with a filter box; a double-clicked system becomes CS_form's projected choice.</summary>
Public Class Projections_form
    Inherits Form

    Public ReadOnly Groups As New List(Of ProjectionGroup)
    Friend WithEvents filter_text As New TextBox With {.Dock = DockStyle.Top}
    Friend WithEvents tree As New TreeView With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "Projected Coordinate Systems (double-click to select)"
        ClientSize = New Size(420, 520)
        Controls.Add(tree)
        Controls.Add(filter_text)
    End Sub

    ''' <summary>Shows the groups' systems whose name contains filter (any case); "" shows all.</summary>
    Public Sub RebuildTree(filter As String)
        tree.BeginUpdate()
        tree.Nodes.Clear()
        For Each g In Groups
            Dim items = g.Items.Where(Function(n) n.IndexOf(filter, StringComparison.OrdinalIgnoreCase) >= 0).ToArray()
            If items.Length = 0 Then Continue For
            Dim node = tree.Nodes.Add(g.Name)
            For Each n In items
                node.Nodes.Add(n)
            Next
            If filter <> "" Then node.Expand()
        Next
        tree.EndUpdate()
    End Sub

    Private Sub filter_text_TextChanged(sender As Object, e As EventArgs) Handles filter_text.TextChanged
        RebuildTree(filter_text.Text)
    End Sub

    Private Sub tree_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tree.NodeMouseDoubleClick
        If e.Node.Parent Is Nothing Then Exit Sub
        CS_form.projected_radio.Checked = True
        CS_form.selected_global_proiection.Text = e.Node.Text
        Close()
    End Sub
End Class
