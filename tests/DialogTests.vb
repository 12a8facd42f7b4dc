''' <summary>
''' The program's own dialogs: errors with their trace, the trial and the registration.
''' </summary>
Public Class DialogTests
    Public Sub New()
        Program.show()
    End Sub

    <Fact>
    Public Sub AnErrorInAJobShowsTheErrorDialogWithItsTrace()
        Tracer("opening a data file", 0)
        Dim shown As String = Nothing
        Program.ondialog(Of vpwidget.ErrMsg)(Sub() fileio.opencsv("/nonexistent/data.csv", ","c), Sub(f) shown = Program.alltext(f))
        Assert.Contains("error reading file /nonexistent/data.csv", shown)
        Assert.Contains("opening a data file", shown)
    End Sub

    <Fact>
    Public Sub TrialAndRegistrationRefuse()
        Using n As New Ng
            Assert.Contains(vbLf & "0", Program.alltext(n))
        End Using
        Dim answer As String = Nothing
        Program.ondialog(Of Reg)(Sub() extd.showreg("vplib"),
                                 Sub(r)
                                     Dim code As TextBox = r.Controls.OfType(Of TextBox).First
                                     code.Text = "1234-5678"
                                     r.Controls.OfType(Of Button).First.PerformClick()
                                     answer = Program.alltext(r)
                                 End Sub)
        Assert.Contains("is not valid", answer)
    End Sub
End Class
