Imports System.Diagnostics
Imports System.IO

''' <summary>
''' The Spin debugger (debuglogic): the instrumenter, and a debug session in the IDE tab against the
''' simulated board behind a pseudo-terminal.
''' </summary>
Public Class DebuggerTests
    Implements IDisposable
    Private board As Process
    Private pty As String = "/tmp/vpdbg" & Guid.NewGuid.ToString("N").Substring(0, 8)
    Private fn As String = Path.Combine(Path.GetTempPath, "dbgtest" & Process.GetCurrentProcess.Id & ".vpgdb")
    ' Lines (from 0): main's statements 11, 13, 14, 15; blink's 18, 19, 20.
    Private ReadOnly src As String = joinc({"CON", "  _clkmode = xtal1 + pll16x", "  _xinfreq = 5_000_000", "",
        "VAR", "  long count, adc, led", "", "OBJ", "  Dbug : ""Dbug""", "",
        "PUB main", "  led := 0", "  repeat", "    count := count + 1", "    blink(3)", "    led := led + 1", "",
        "PUB blink(n)", "  adc := n", "  led := 1", "  led := 0", ""}, vbCrLf)

    Public Sub New()
        Program.show()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        extd.disconnectProp()
        If board IsNot Nothing AndAlso Not board.HasExited Then board.Kill()
        File.Delete(fn)
    End Sub

    Private Function srcfile(ByVal text As String) As String
        File.WriteAllText(fn, text)
        Return fn
    End Function

    <Fact>
    Public Sub InstrumenterFindsSectionsAndAddsDebugLines()
        Dim dl As New debuglogic, ifn As String = Nothing
        mEditor.mdata.bkpt.Clear()
        mEditor.mdata.bkpt.Add(19)
        ' A public that hands on to the object is a dispatch line, not the debug object's prefix.
        Assert.False(dl.instrument(True, ifn, srcfile(src & "PUB relay : Dbug.getstart(0)" & vbCrLf)))
        Dim t() As String = File.ReadAllLines(ifn).Select(Function(l) l.Trim).ToArray
        File.Delete(ifn)
        mEditor.mdata.bkpt.Clear()
        Assert.Equal("blink", dl.funcname(1))
        Assert.Contains("long   DbugIP_0[2] , main", t)
        Assert.Contains("long   DbugIP_2[2]", t)
        Assert.Contains("DbugIP_0[0] := 19", t)
        Assert.Contains("long   start_Dbug(end)", t)
        ' Each statement gets four debug lines with its own line and its public's bit; an assignment
        ' stays whole after them.
        For Each p As Integer() In {({11, 1}), ({13, 1}), ({14, 1}), ({15, 1}), ({18, 2}), ({19, 2}), ({20, 2})}
            Dim i As Integer = Array.IndexOf(t, String.Format("Dbug.report_{0}({0},{0}+4)", p(0)))
            Assert.True(i > 0, "no debug lines for line " & p(0))
            Assert.StartsWith("send_", t(i - 1))
            Assert.Contains(", " & p(1) & ", NOT getsecond(", t(i - 1))
            Assert.Equal(src.Split({vbCrLf}, StringSplitOptions.None)(p(0)).Trim, t(i + 3))
        Next
    End Sub

    Private Sub stopsAt(ByVal line As Integer, ByVal ParamArray stack() As String)
        Assert.True(Program.waitfor(Function() mdbg.curPC = line AndAlso Not extd.spinrun, 5000), "not stopped at line " & line & " but " & mdbg.curPC)
        Assert.Equal(stack, stackt.Select(Function(s) s.Trim))
    End Sub

    <Fact>
    Public Sub DebugRunPausesStepsStopsAtBreakpointAndSetsVariables()
        board = Program.startboard(pty)
        mdbg.selectFile(srcfile(src), String.Empty)
        Assert.IsType(Of debuglogic)(adb)
        d.portd = extd.portlist.find(pty)
        extd.portlist.isautomode = False
        mdbg.dorun()
        Assert.True(d.connected AndAlso extd.hasDebug AndAlso extd.spinrun, d.lresult.getlog)

        ' A breakpoint set in the editor while it runs moves to the next statement; then step into,
        ' out and over (over a call once the breakpoint is off).
        mEditor.addIndicator(Editor.indicator.bkpt, 17)
        stopsAt(18, "blink", "main")
        mdbg.stepIntoB_Click(Nothing, Nothing)
        stopsAt(19, "blink", "main")
        mdbg.stepoutB_Click(Nothing, Nothing)
        stopsAt(15, "main")
        mdbg.stepOverB_Click(Nothing, Nothing)
        stopsAt(13, "main")
        mEditor.addIndicator(Editor.indicator.bkpt, 18)
        mdbg.stepOverB_Click(Nothing, Nothing)
        stopsAt(14, "main")
        mdbg.stepOverB_Click(Nothing, Nothing)
        stopsAt(15, "main")

        ' Variables: the watch list, a value set and read back.
        Dim c As Double
        Assert.True(wl.getval("count", c) AndAlso c > 0)
        Assert.True(adb.DoUpdateVar("led", "7", wl))
        Dim v As String = Nothing
        Assert.True(Program.waitfor(Function() adb.GetVar("led", v) AndAlso v = "7", 3000))

        ' Runs until count passes a value, then pauses; then runs on.
        With mdbg.whileV
            .name = "count" : .mode = ">"c : .val = c + 20 : .iswhile = False : .started = True
        End With
        Assert.True(Program.waitfor(Function() Not mdbg.whileV.started AndAlso Not extd.spinrun, 8000))
        Assert.True(wl.getval("count", c) AndAlso c > mdbg.whileV.val)
        ' The pause sends the hub memory: the image at 0 (its clock first), count at its address.
        Dim a As Integer = d.dat.lookup("count", True).addr
        Assert.True(Program.waitfor(Function() BitConverter.ToInt32(extd.allmem, 0) = 80000000 AndAlso BitConverter.ToInt32(extd.allmem, a) = c, 3000))
        mdbg.dorun()
        Assert.True(Program.waitfor(Function() extd.here = 0 AndAlso d.dat.lookup("count", True).getint > c + 10, 3000))
        mdbg.stopB_Click(Nothing, Nothing)
        Assert.False(d.connected)
    End Sub
End Class
