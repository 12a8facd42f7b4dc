''' <summary>
''' An information message over the main window.
''' </summary>
Public Class MessageBox2
    Public Shared Sub Show(ByVal text As String)
        MessageBox.Show(Globals.mf, text)
    End Sub
End Class
