''' <summary>
''' The program's own dialogs and main menu: errors with their trace, the IDE's file commands, the trial and the registration.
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

    ''' <summary>
    ''' The main menu's item with caption c, at the top or in a menu.
    ''' </summary>
    Private Function menu(ByVal c As String) As ToolStripMenuItem
        Dim top = Program.main.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)
        Return top.Concat(top.SelectMany(Function(m) m.DropDownItems.OfType(Of ToolStripMenuItem))).First(Function(i) i.Text = c)
    End Function

    <Fact>
    Public Sub FileMenuSendsItsCaptionsToTheIde()
        menu("New file").PerformClick()
        Dim n As Integer = mdbg.tabc.TabCount
        menu("New file").PerformClick()
        Assert.Equal(n + 1, mdbg.tabc.TabCount)
        menu("Close tab").PerformClick()
        Assert.Equal(n, mdbg.tabc.TabCount)
    End Sub

    <Fact>
    Public Sub TrialAndRegistrationRefuse()
        Using n As New Ng
            Assert.Contains(vbLf & "0", Program.alltext(n))
        End Using
        Dim answer As String = Nothing
        Program.ondialog(Of Reg)(Sub() menu("Register").PerformClick(),
                                 Sub(r)
                                     Dim code As TextBox = r.Controls.OfType(Of TextBox).First
                                     code.Text = "1234-5678"
                                     r.Controls.OfType(Of Button).First.PerformClick()
                                     answer = Program.alltext(r)
                                 End Sub)
        Assert.Contains("is not valid", answer)
    End Sub
End Class
