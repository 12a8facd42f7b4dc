Imports vpwidget

Partial Class interpreterP
    Inherits DebItem

    Friend WithEvents tt As System.Windows.Forms.TextBox

    Private Sub InitializeComponent()
        Me.tt = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'tt
        '
        Me.tt.AcceptsReturn = True
        Me.tt.AcceptsTab = True
        Me.tt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tt.Location = New System.Drawing.Point(0, 0)
        Me.tt.Multiline = True
        Me.tt.Name = co(-1827541656)
        Me.tt.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tt.Size = New System.Drawing.Size(150, 150)
        Me.tt.TabIndex = 0
        Me.tt.WordWrap = False
        '
        'interpreterP
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tt)
        Me.Name = co(-1827541661)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
