Partial Class allW
    Inherits System.Windows.Forms.UserControl

    Private Sub InitializeComponent()
        Me.AaaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SuspendLayout()
        '
        'AaaToolStripMenuItem
        '
        Me.AaaToolStripMenuItem.Name = "AaaToolStripMenuItem"
        Me.AaaToolStripMenuItem.Size = New System.Drawing.Size(32, 19)
        '
        'allW
        '
        Me.Name = "allW"
        Me.Size = New System.Drawing.Size(255, 150)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents AaaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
