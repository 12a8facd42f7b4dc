' Builds a program by running an external command-line tool chosen by device name under the
' application's compilers folder, and handles a byte-stream data link. picaxeC.compile starts the
' tool and reads its standard output line by line to drive the progress display and decide
' success. Meanwhile gotError collects error-stream lines into lout and parses the error text and
' a source line number into d.lresult.Compile. compile then uses that line number to pull
' surrounding source lines and appends lout to the log. PicC stages two-byte commands in Send and,
' once InitStream opens the port, copies received bytes into a 5000-entry ring buffer in gotr.
Imports System.Text.RegularExpressions
Imports System.IO.File
Imports vpwidget
Imports vp = vpwidget.globals

Public Class picaxeC : Inherits compilerC
  Public Shared text As String = "Tx"
  ''' <summary>
  ''' Error-stream lines of the current run, cleared at the start of each compile; gotError reads
  ''' back earlier entries to find the line number.
  ''' </summary>
  Dim lout As List(Of String) = New List(Of String)
  Dim bas As String
  Public Sub New()
    ext = "bas"
    id = 4
    hidemenu = True
    noconnect = True
    custom = New customC.nodeC("picaxe")
  End Sub
  Public Overrides Function getDocs() As Boolean
  End Function
  Public Overrides Function loadimg(ByVal mode As Integer) As Boolean
    Return True
  End Function
  Public Overrides Function compile(ByRef didcom As Boolean) As Boolean
    Dim exfile As String, arglist As String, device As String, exx As String
    Dim newenv As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Dim compiled As Boolean
    Dim up As Process
    Dim output As System.IO.StreamReader
    lout.Clear()
    ' An earlier-stage result starting with " error" or ending in "postprocess" leaves nothing to
    ' build, so the tool is not run.
    If rslt.ToLower.StartsWith(" error") Or rslt.EndsWith("postprocess") Then
      d.lresult.load = "nothing to compile"
      Return False
    End If
    ' The output path is wrapped in double quotes (Chr(34)) so a filename with spaces stays one
    ' argument.
    arglist = " " & rslt & " -v3 -o" & Chr(34) & fn & Chr(34)
    device = d.custom.device
    exfile = pcmb(extd.appdir, "compilers\bas2\" + device)
    extd.dbg(exfile)
    ' Either the bare path or the path with .exe is accepted.
    If Not Exists(exfile) And Not Exists(exfile + ".exe") Then
      extd.msg("Failed to compile because a compile tool for device " + device + " could Not be found on disk. Tried to find" + vbCrLf + exfile + vbCrLf, 3)
      Return False
    End If
    newenv("_PC_DOSKEY") = "bas2" & extd.getdir(exfile)
    d.lresult.logm(vbCrLf + exfile)
    extd.dbg(arglist)
    ' Clears the previous error before the tool starts, so a clean run reports none.
    With d.lresult.Compile
      .Filename = fn
      .Error = String.Empty
      .line = 0
    End With
    ' Error-stream lines reach gotError. Standard output is read line by line below.
    up = extd.callDos(newenv, exfile, extd.getdir(fn), arglist, AddressOf gotError)
    If up IsNot Nothing Then
      output = up.StandardOutput
      While Not output.EndOfStream
        exx = output.ReadLine.Trim
        d.lresult.logm(exx)
        ProgressD.upd(exx, 0)
        ' With compile-only requested, this line ends the build as a success at once, without
        ' waiting for the tool to exit or for a completion line.
        If exx = "Compiling... with no errors." Then
          ProgressD.upd(exx, 10)
          If d.how = compilerC.doS.compileOnly Then Return True
        ElseIf exx.StartsWith("Compile successful") Then
          ProgressD.upd(exx, 10)
        ElseIf exx.EndsWith("Press any key to continue...") Then
          exx = "Error"
          ProgressD.upd(exx, 10)
          While chrw(output.Read) = vbCr
            ProgressD.upd(exx, 5)
          End While
        ElseIf exx.StartsWith("Completion time") Then
          ProgressD.upd(exx, 20)
          compiled = True
        End If
      End While
      up.WaitForExit()
    End If
    With d.lresult
      If Not compiled AndAlso .Compile.line > 0 Then
        Dim l = ReadAllLines(fn)
        .Compile.l1 = l(.Compile.line - 1)
        .Compile.l2 = l(.Compile.line)
        If .Compile.line + 1 < l.Length Then .Compile.l3 = l(.Compile.line + 1)
      End If
    End With
    For Each i In lout
      d.lresult.logm(i)
    Next
    extd.dbg(d.lresult.getlog)
    Return compiled
  End Function
  Public Sub gotError(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
    If e.Data = String.Empty Then Return
    lout.Add(e.Data)
    ' Captures the message after "Error: ", dropping a trailing full stop and any " at (...)"
    ' suffix: "Error: Bad value at (x)" gives "Bad value".
    Dim mcomp = Regex.Match(e.Data, "Error: (.*?)\.?\s*( at \(.*?\))?$")
    If mcomp.Success Then
      Dim msgtext As String = mcomp.Groups(1).Value
      ' Syntax and unrecognised-command messages go to the load result and set no compile line.
      If msgtext.StartsWith("Syntax") Or msgtext.StartsWith("Unrecognised") Then
        d.lresult.load = msgtext
        Return
      End If
      Dim k As Integer
      With d.lresult.Compile
        .Error = mcomp.Groups(1).Value
        ' k is the index of the line just added, so k - 1 is the line before the error message.
        k = lout.Count - 1
        If k > 0 Then
          ' The line number comes from the line just before the error, and the two lines before
          ' that become the detail text; with four collected lines and k = 3, lout(2) is searched
          ' and detail is lout(0) and lout(1).
          mcomp = Regex.Match(lout(k - 1), "Error in line ([0-9]+) of file")
          If mcomp.Success Then
            .line = vali(mcomp.Groups(1).Value) - 1
            If k > 2 Then .Detail = lout(k - 3) + vbCrLf + lout(k - 2)
          End If
        End If
      End With
    End If
  End Sub
  Public Overrides Function doReset() As Boolean
    Return True
  End Function
End Class

Public Class PicC : Inherits ComlinkC
  Dim msc As Integer
  Dim pending As Boolean
  Public Overrides Function tostr() As String
    Return "Pic"
  End Function
  Public Overrides Function havecfg() As Boolean
    extd.cfgcurrent = Nothing
    Return True
  End Function
  Public Overrides Sub Send(ByVal bp As Integer, ByVal sI As Integer, Optional ByVal doflush As Boolean = False)
    ' 97 is the character code of 'a', so bp 0 gives 'a', 1 gives 'b' and so on; the bytes are
    ' only staged in bout and flagged pending here.
    bout(0) = 97 + bp
    bout(1) = sI
    pending = True
  End Sub

  Public Overrides Sub InitStream()
    extd.ts = True
    ' The stream runs at the lower of the device's maximum baud rate and the port's configured
    ' rate.
    _port.OpenStream(AddressOf gotr, AddressOf doerr, Math.Min(myd.custom.maxbaud, myd.portd.portbaud), b)
    conduitstate = 7
    cfg = split(String.Empty, 9)
  End Sub
  Public Overrides Sub Close()
    If _port IsNot Nothing AndAlso _port.isopen Then
      _port.close()
    End If

  End Sub

  Private Sub gotr(ByRef count As Integer)
    Dim j As Integer
    Try
      For j = 0 To count - 1
        extd.terminalIn(extd.termIdx) = b(j)
        ' Wraps at 5000, so once full the terminal buffer is overwritten from the start.
        extd.termIdx = (extd.termIdx + 1) Mod 5000
      Next
    Catch ex As Exception
    End Try
    ' count is passed ByRef and set back to 0 once the bytes are copied.
    count = 0
  End Sub
End Class
