''' <summary>
''' The program's own dialogs and main menu: errors with their trace, the IDE's file commands, the trial and the registration.
''' </summary>
Public Class DialogTests
    ''' <summary>
    ''' xUnit makes a new instance for each test; Program.show returns at once when the window is
    ''' already visible.
    ''' </summary>
    Public Sub New()
        Program.show()
    End Sub

    <Fact>
    Public Sub AnErrorInAJobShowsTheErrorDialogWithItsTrace()
        Tracer("opening a data file", 0)
        Dim shown As String = Nothing
        ' The missing file raises the modal error dialog. ondialog passes it to the lambda, which
        ' collects the dialog's nested text, and then closes it so opencsv can return.
        Program.ondialog(Of vpwidget.ErrMsg)(Sub() fileio.opencsv("/nonexistent/data.csv", ","c), Sub(f) shown = Program.alltext(f))
        Assert.Contains("error reading file /nonexistent/data.csv", shown)
        Assert.Contains("opening a data file", shown)
    End Sub

    ''' <summary>
    ''' The main menu's item with caption c, at the top or in a menu.
    ''' </summary>
    Private Function menu(ByVal c As String) As ToolStripMenuItem
        Dim top = Program.main.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)
        ' Searches the top level first, then one level of drop-downs. A caption in a deeper
        ' submenu is not found, and First then throws.
        Return top.Concat(top.SelectMany(Function(m) m.DropDownItems.OfType(Of ToolStripMenuItem))).First(Function(i) i.Text = c)
    End Function

    <Fact>
    Public Sub FileMenuSendsItsCaptionsToTheIde()
        menu("New file").PerformClick()
        ' The count is taken after one click, so the asserts measure the second click alone. No
        ' dialog is answered here, so closing an unchanged new tab must ask nothing.
        Dim n As Integer = mdbg.tabc.TabCount
        menu("New file").PerformClick()
        Assert.Equal(n + 1, mdbg.tabc.TabCount)
        menu("Close tab").PerformClick()
        Assert.Equal(n, mdbg.tabc.TabCount)
    End Sub

    ''' <summary>
    ''' Runs act, which shows a file dialog, and picks the file fn in it.
    ''' </summary>
    Private Shared Sub pick(ByVal act As Action, ByVal fn As String)
        Program.whileshown(act, Function(f)
                                    If f.GetType.Name <> "DialogForm" Then Return False
                                    ' The first combo box that is still empty takes the file name,
                                    ' and Open is clicked. Returning True ends the polling.
                                    f.Controls.OfType(Of ComboBox).First(Function(c) c.Text = String.Empty).Text = fn
                                    f.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
                                    Return True
                                End Function)
    End Sub

    ''' <summary>
    ''' Runs act; each dialog it shows is answered with the first of the buttons b it has.
    ''' </summary>
    Private Shared Sub answer(ByVal act As Action, ByVal ParamArray b() As String)
        Program.whileshown(act, Function(f)
                                    ' Captions are compared without the & accelerator marker. The
                                    ' button taken is the first in the form's control order whose
                                    ' caption is in b, not the first in b's order.
                                    Dim k As Button = f.Controls.OfType(Of Button).FirstOrDefault(Function(x) b.Contains(x.Text.Replace("&", String.Empty)))
                                    ' Returning False keeps the timer polling, so each dialog that
                                    ' act shows in turn gets a click, such as a save prompt and
                                    ' then its error.
                                    If f IsNot Program.main AndAlso k IsNot Nothing Then k.PerformClick()
                                    Return False
                                End Function)
    End Sub

    <Fact>
    Public Sub OpenAndTemplateTellThatTheyOpenedAFile()
        Dim fn As String = IO.Path.Combine(IO.Path.GetTempPath, "dlgtest" & Guid.NewGuid.ToString("N").Substring(0, 8) & ".txt")
        Dim bas As String = IO.Path.ChangeExtension(fn, ".bas")
        IO.File.WriteAllText(fn, "some text")
        IO.File.WriteAllText(bas, "10 PRINT 1")
        Try
            Dim r As Boolean
            pick(Sub() r = mdbg.open(String.Empty), fn)
            Assert.True(r)
            Assert.Equal(fn, mEditor.mdata.fn)
            ' The save dialog offers the file's own type first.
            Assert.Equal("*.txt", mEditor.getfilter.Split("|"c)(1))
            ' Index 1 of the filter split above is the first pattern, because filter strings
            ' alternate descriptions and patterns. template loads the picked file's text as code.
            pick(Sub() r = mEditor.template(), bas)
            Assert.True(r)
            Assert.Equal("10 PRINT 1", mEditor.code)
            menu("Close tab").PerformClick()
            mdbg.selectFile(fn, String.Empty)
            menu("Close tab").PerformClick()
            ' A changed file whose save fails stays open.
            Dim dir As String = IO.Path.ChangeExtension(fn, Nothing)
            ' This folder exists only for the copy, so deleting it below makes saving the changed
            ' copy fail.
            IO.Directory.CreateDirectory(dir)
            IO.File.Copy(fn, IO.Path.Combine(dir, "a.txt"))
            mdbg.selectFile(IO.Path.Combine(dir, "a.txt"), String.Empty)
            Dim tp As TabPage = mdbg.tabc.SelectedTab
            mEditor.np.Text = "changed"
            IO.Directory.Delete(dir, True)
            ' Yes tries to save, the save fails, and OK dismisses the error, so the tab stays
            ' open.
            answer(Sub() menu("Close tab").PerformClick(), "Yes", "OK")
            Assert.True(mdbg.tabc.TabPages.Contains(tp))
            answer(Sub() menu("Close tab").PerformClick(), "No")
            Assert.False(mdbg.tabc.TabPages.Contains(tp))
        Finally
            IO.File.Delete(fn)
            IO.File.Delete(bas)
        End Try
    End Sub

    <Fact>
    Public Sub TabMenuClosesTabsAndACompileErrorSelectsItsTab()
        menu("New file").PerformClick()
        Dim tp As TabPage = mdbg.tabc.SelectedTab, n As String = mEditor.mdata.fn
        menu("New file").PerformClick()
        Dim ce As New compilerC.CompileErr With {.Filename = n, .[Error] = "no such name", .line = 0}
        ' The error names the first new file, so after its message the selection has moved back to
        ' that file's tab.
        Program.ondialog(Of LMsg)(Sub() mdbg.dothis(14, ce), Sub(f) Assert.Contains("no such name", Program.alltext(f)))
        Assert.Same(tp, mdbg.tabc.SelectedTab)

        ' The tab control's own context menu runs the same commands. Close all leaves a single
        ' tab.
        Dim ctx As Menu.MenuItemCollection = mdbg.tabc.ContextMenu.MenuItems
        Dim c As Integer = mdbg.tabc.TabCount
        ctx.Cast(Of MenuItem).First(Function(m) m.Text = "Close tab (force)").PerformClick()
        Assert.Equal(c - 1, mdbg.tabc.TabCount)
        ctx.Cast(Of MenuItem).First(Function(m) m.Text = "New file").PerformClick()
        Assert.Equal(c, mdbg.tabc.TabCount)
        ctx.Cast(Of MenuItem).First(Function(m) m.Text = "Close all").PerformClick()
        Assert.Equal(1, mdbg.tabc.TabCount)
        ' With one tab left, a direct call to closeall also reports success.
        Assert.True(mdbg.closeall("+"c))
    End Sub

    <Fact>
    Public Sub TrialAndRegistrationRefuse()
        Using n As New Ng
            ' The trial form is only constructed, not shown. Its text must hold a line beginning
            ' with 0.
            Assert.Contains(vbLf & "0", Program.alltext(n))
        End Using
        Dim answer As String = Nothing
        Program.ondialog(Of Reg)(Sub() menu("Register").PerformClick(),
                                 Sub(r)
                                     Dim code As TextBox = r.Controls.OfType(Of TextBox).First
                                     code.Text = "1234-5678"
                                     r.Controls.OfType(Of Button).First.PerformClick()
                                     ' The text is read after the click while the form is still
                                     ' open, so the refusal shows inside the registration form
                                     ' itself.
                                     answer = Program.alltext(r)
                                 End Sub)
        Assert.Contains("is not valid", answer)
    End Sub
End Class
