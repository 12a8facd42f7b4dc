''' <summary>
''' Starts the program once for the tests, the way Sub Main does.
''' </summary>
Public Module Program
    Public main As m1

    Public Sub init()
        If main IsNot Nothing Then Return
        main = m1.start({"vplib.exe"})
    End Sub
    ''' <summary>
    ''' Shows the main window behind the licence check (the test's own setting of permi), which
    ''' builds the view tabs and the commands tab.
    ''' </summary>
    Public Sub show()
        init()
        If main.Visible Then Return
        vplib.Globals.permi = 1
        main.Show()
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Lets the program run until cond holds or ms have passed; tells whether it held.
    ''' </summary>
    Public Function waitfor(ByVal cond As Func(Of Boolean), ByVal ms As Integer) As Boolean
        Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew
        While Not cond()
            If sw.ElapsedMilliseconds > ms Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return True
    End Function
    ''' <summary>
    ''' Starts the simulated board behind the pseudo-terminal pty and waits for its link.
    ''' </summary>
    Public Function startboard(ByVal pty As String) As Diagnostics.Process
        Dim exe As String = IO.Path.GetFullPath(IO.Path.Combine(extd.appdir, "../../../../stubs/SimBoard/bin/Debug/net48/SimBoard.exe"))
        Dim p As Diagnostics.Process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("socat", String.Format("pty,raw,echo=0,link={0} EXEC:""mono {1}""", pty, exe)) With {.UseShellExecute = False})
        waitfor(Function() IO.File.Exists(pty), 5000)
        Return p
    End Function
    ''' <summary>
    ''' Runs act while every 50 ms each visible form is offered to look, until look tells it is done.
    ''' </summary>
    Public Sub whileshown(ByVal act As Action, ByVal look As Func(Of Form, Boolean))
        Dim tim As New Timer With {.Interval = 50}
        AddHandler tim.Tick, Sub()
                                 tim.Stop()
                                 For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
                                     If f.Visible AndAlso look(f) Then Return
                                 Next
                                 tim.Start()
                             End Sub
        tim.Start()
        act()
        tim.Stop()
    End Sub
    ''' <summary>
    ''' Runs act, which opens a modal dialog of type T; once it shows, look gets it and it is closed.
    ''' </summary>
    Public Sub ondialog(Of T As Form)(ByVal act As Action, ByVal look As Action(Of T))
        whileshown(act, Function(f)
                            If Not TypeOf f Is T Then Return False
                            look(CType(f, T))
                            f.Close()
                            Return True
                        End Function)
    End Sub
    ''' <summary>
    ''' The text of a control and all it holds.
    ''' </summary>
    Public Function alltext(ByVal c As Control) As String
        Dim s As String = c.Text
        For Each k As Control In c.Controls
            s &= vbLf & alltext(k)
        Next
        Return s
    End Function
End Module
