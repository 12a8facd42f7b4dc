''' <summary>
''' An error the user can act on: its text and a help link, without a trace. Quit (Abort) ends the
''' program.
''' </summary>
Public Class UserErrMsg
    Inherits Form
    Public RichTextBox1 As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True}
    Public WithEvents LinkLabel As New LinkLabel With {.Dock = DockStyle.Bottom}
    Public Label As New Label With {.Dock = DockStyle.Bottom, .Text = "More help:"}
    Public Sub New()
        ClientSize = New Size(460, 260)
        StartPosition = FormStartPosition.CenterParent
        Dim p As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 32, .FlowDirection = FlowDirection.RightToLeft}
        Dim ok As New Button With {.Text = "Continue", .DialogResult = DialogResult.OK}
        p.Controls.Add(ok)
        p.Controls.Add(New Button With {.Text = "Quit", .DialogResult = DialogResult.Abort})
        Controls.Add(RichTextBox1)
        Controls.Add(Label)
        Controls.Add(LinkLabel)
        Controls.Add(p)
        AcceptButton = ok
    End Sub
    Private Sub lnk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LinkLabel.LinkClicked
        extd.openDos(LinkLabel.Text)
    End Sub
End Class
