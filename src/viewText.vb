' Dialog that shows text in TextBox1. Two handlers close it with an OK or Cancel DialogResult.
' Button1 copies the text to the clipboard through extd.setclipboardtxt without closing the
' dialog.
Imports vpwidget
Public Class viewText

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        extd.setclipboardtxt(TextBox1.Text)
    End Sub

    Private Sub viewText_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub
End Class
