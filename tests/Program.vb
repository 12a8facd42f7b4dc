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
End Module
