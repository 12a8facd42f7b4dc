Namespace Global.vpwidget
    ''' <summary>
    ''' The program's error dialog: the report, a help link and the trace of what led to it.
    ''' Quit (Abort) ends the program.
    ''' </summary>
    Public Class ErrMsg
        Inherits Form
        Private trace As New TextBox With {.Dock = DockStyle.Bottom, .Height = 110, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both}
        Private WithEvents lnk As LinkLabel
        Public Sub New()
            Text = "Error"
            ClientSize = New Size(520, 380)
            StartPosition = FormStartPosition.CenterParent
        End Sub
        ''' <summary>
        ''' Shows the report rt with its link label and link, and the trace tr when there is one.
        ''' </summary>
        Public Sub upd(ByVal lab As Label, ByVal llab As LinkLabel, ByVal rt As RichTextBox, ByVal tr As String)
            Dim p As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 32, .FlowDirection = FlowDirection.RightToLeft}
            Dim ok As New Button With {.Text = "Continue", .DialogResult = DialogResult.OK}
            p.Controls.Add(ok)
            p.Controls.Add(New Button With {.Text = "Quit", .DialogResult = DialogResult.Abort})
            rt.Dock = DockStyle.Fill
            rt.ReadOnly = True
            lab.Dock = DockStyle.Bottom
            lab.Text = "More help:"
            llab.Dock = DockStyle.Bottom
            lnk = llab
            trace.Text = tr
            Controls.Add(rt)
            Controls.Add(lab)
            Controls.Add(llab)
            If tr IsNot Nothing Then Controls.Add(trace)
            Controls.Add(p)
            AcceptButton = ok
        End Sub
        Private Sub lnk_Click(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles lnk.LinkClicked
            extd.openDos(lnk.Text)
        End Sub
    End Class
End Namespace
