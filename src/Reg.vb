''' <summary>
''' The registration dialog: it takes a code for the named product and accepts none.
''' </summary>
Public Class Reg
    Inherits Form
    Private code As New TextBox With {.Dock = DockStyle.Top}
    Private answer As New Label With {.Dock = DockStyle.Fill}
    Private WithEvents okb As New Button With {.Text = "Register", .Dock = DockStyle.Bottom}
    Public Sub New(ByVal s As String)
        Text = "Register " & s
        ClientSize = New Size(340, 110)
        StartPosition = FormStartPosition.CenterParent
        ' The Fill label goes in first so it gets only the space left over; the caption, added
        ' after the code box, docks above it.
        Controls.Add(answer)
        Controls.Add(code)
        Controls.Add(New Label With {.Text = "Registration code:", .Dock = DockStyle.Top})
        Controls.Add(okb)
    End Sub
    Private Sub register(ByVal sender As Object, ByVal e As EventArgs) Handles okb.Click
        ' Every code gets the same not-valid answer; nothing is checked or kept.
        answer.Text = "The code " & code.Text & " is not valid."
    End Sub
End Class
