''' <summary>
''' A message with an optional help link.
''' </summary>
Public Class LMsg
    Inherits Form
    Private WithEvents lnk As New LinkLabel With {.Dock = DockStyle.Bottom}
    Public Shared Sub Show(ByVal owner As IWin32Window, ByVal text As String, ByVal link As String, ByVal title As String)
        ' Using disposes the dialog once ShowDialog returns, since a closed modal form is not
        ' disposed by itself.
        Using m As New LMsg
            m.Text = title
            m.Controls.Add(New TextBox With {.Text = text, .Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical})
            m.lnk.Text = link
            ' VB treats Nothing as an empty string here, so an empty or Nothing link hides the
            ' link label.
            m.lnk.Visible = link > String.Empty
            m.ShowDialog(owner)
        End Using
    End Sub
    Public Sub New()
        ClientSize = New Size(400, 160)
        StartPosition = FormStartPosition.CenterParent
        Dim ok As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
        Controls.Add(lnk)
        Controls.Add(ok)
        AcceptButton = ok
    End Sub
    ''' <summary>
    ''' A click hands the link text to extd.openDos.
    ''' </summary>
    Private Sub lnk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnk.LinkClicked
        extd.openDos(lnk.Text)
    End Sub
End Class
