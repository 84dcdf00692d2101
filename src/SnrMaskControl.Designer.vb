Partial Class SnrMaskControl

    Private Sub InitializeComponent()
        SuspendLayout()
        '
        'SnrMaskControl
        '
        Name = "SnrMaskControl"
        Size = New Size(600, 400)
        ResumeLayout(False)
    End Sub

End Class
