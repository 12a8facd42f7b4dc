' Builds and uploads a project described by a list file. parse reads that file into the source
' list and option fields, and publishes a tree of the sources. loadc then calls parse and runs the
' external tools one by one through runc, which shares the fields exe, workingdir and fail. The
' last step of loadc sets binf, which load later hands to the debugger for the upload. Any tool
' failure surfaces as an exception that the public methods catch and turn into the error text of
' the shared result.
Imports System.IO
Imports System.Windows.Forms
Imports vpwidget
Imports vpwidget.globals
Imports vpwidget.compilerC

Public Class cPropGCC
  ''' <summary>
  ''' After parse, the first listed source stays at index 0 and the rest are sorted.
  ''' </summary>
  Public src As New List(Of String)
  ''' <summary>
  ''' Index of the last source, used as the inclusive loop bound.
  ''' </summary>
  Private so As Integer

  Public Function srcn(ByVal i As Integer) As String
    Return Path.GetFileNameWithoutExtension(src(i))
  End Function

  Public Function srcf(ByVal i As Integer) As String
    Return pcmb(odir, src(i))
  End Function


  Private monit As New List(Of String)
  Private monit1act As Boolean
  Private outp, libs, odir, spinf, cflags, lflags, prel, loadprop As String
  Private cfltpa As New List(Of String)
  Private lfltpa As New List(Of String)
  Private voutf As String = ""
  Private cflist As String = ""
  Private voutw As String = ""
  Private lflist As String = ""
  Private dos As New Dictionary(Of String, String)
  Private exe As String
  Private vexe As String

  Public workingdir As String
  Public errl As New List(Of String)
  Public fail As Boolean
  Private binf As String

  ''' <summary>
  ''' Returns the mount argument, or an empty string when none was read, because Nothing never
  ''' compares greater than an empty string.
  ''' </summary>
  Private Function preld() As String
    If prel > String.Empty Then Return prel
    Return String.Empty
  End Function


  ''' <summary>
  ''' Returns an empty string on success, or the first unrecognised line, at which point reading
  ''' stops and nothing is published.
  ''' </summary>
  Public Function parse(ByVal fn As String) As String
    Dim ln, arg, plik, od As String

    odir = Path.GetDirectoryName(fn)
    Dim cstxd As String() = cflist.Split(","c)
    Dim cstxl As String() = lflist.Split(","c)
    For Each ln In File.ReadAllLines(fn)
      Dim m = Text.RegularExpressions.Regex.Match(ln, "")
      If m.Success Then
        plik = m.Groups(1).Value
        monit.Add(plik)
        Dim ms = Text.RegularExpressions.Regex.Match(plik, "")
        If ms.Success Then
          arg = ms.Groups(2).Value
          od = ms.Groups(1).Value
          ' Only mount, loadprop and obj are accepted in this form. Any other keyword fails the
          ' parse.
          If od = "mount" Then
            prel = arg
          ElseIf od = "loadprop" Then
            loadprop = arg
          ElseIf od = "obj" Then
            outp = arg
          Else
            Return "nieznana deklaracja: " & ln
          End If
        Else
          ms = Text.RegularExpressions.Regex.Match(plik, "")
          If ms.Success Then
            arg = ms.Groups(2).Value
            od = ms.Groups(1).Value
            If od = "autoclear" Then monit1act = (arg = "yes")
            If od = "spinfile" Then spinf = arg.Split()(0)
            If od = "libs" Then libs = arg
          ElseIf Array.IndexOf(cstxd, plik) > -1 Then
            Me.cflags &= plik & " "
          ElseIf Array.IndexOf(cstxl, plik) > -1 Then
            Me.lflags &= plik & " "
          Else
            Return "nieznana deklaracja: " & ln
          End If
        End If
      Else
        If ln.StartsWith("") Then
          ' Substring(2) drops the two-character prefix, and what remains becomes an include or
          ' library entry.
          Me.cfltpa.Add(ln.Substring(2).Trim())
        ElseIf ln.StartsWith("ΰ") Then
          Me.lfltpa.Add(ln.Substring(2).Trim())
        Else
          src.Add(ln)
        End If
      End If
    Next
    ' Example: main.c, b.c, a.c becomes main.c, a.c, b.c with so = 2. An empty source list makes
    ' src(0) throw.
    plik = src(0)
    src.RemoveAt(0)
    src.Sort()
    src.Insert(0, plik)
    so = src.Count - 1

    ' The root node is tagged with the project file path, and each child is named with the
    ' source's full path.
    extd.spinObject = New TreeNode("obj=" & System.IO.Path.GetFileNameWithoutExtension(fn))
    extd.spinObject.Tag = fn

    Dim i As Integer
    Dim n As TreeNode

    For i = 0 To so
      n = New TreeNode(src(i))
      n.Name = srcf(i)
      extd.spinObject.Nodes.Add(n)
    Next
    mobjects.upd()
    Return String.Empty
  End Function

  Public Sub failt(ByVal s As String)
    Me.upd("error:" & s)
    fail = True
  End Sub

  Public Sub upd(ByVal s As String)
    If s > "" Then mobjects.updt(s & vbCrLf)
  End Sub

  ''' <summary>
  ''' Runs the current exe with cmd and feeds each trimmed stdout line to the handler. The wait is
  ''' capped at 2 s. fail is reset first so that only errors from this run count.
  ''' </summary>
  Private Sub runc(ByVal cmd As String, ByVal remo As dosHandler)
    Dim p As Process
    Me.upd(String.Format("{0}> {1}", Path.GetFileNameWithoutExtension(Me.exe), cmd))
    d.lresult.logm(cmd)
    fail = False
    p = extd.callDos(dos, Path.GetFileName(Me.exe), Me.workingdir, cmd, AddressOf remo.err)
    d.lresult.Compile.Error = ""
    If p IsNot Nothing Then
      Dim sr As StreamReader
      sr = p.StandardOutput
      While Not sr.EndOfStream
        remo.console(sr.ReadLine().Trim())
      End While
      p.WaitForExit(2000)
      System.Threading.Thread.Sleep(10)
    End If
    If fail Then
      ' The catch blocks recognise this message and leave the already recorded error unchanged.
      Throw New Exception("fixme")
    End If
  End Sub

  ''' <summary>
  ''' Example: {"x","y"} with "-I{0}" gives "-Ix -Iy".
  ''' </summary>
  Private Function joinl(ByVal l As List(Of String), ByVal t As String) As String
    Dim r As New List(Of String)
    For Each s As String In l
      r.Add(String.Format(t, s))
    Next
    Return joinc(r, " ")
  End Function

  Public Function loadc(ByVal dbg As String, ByRef fname As String, _
  ByRef dbgname As String, ByRef cbinary As String) As CompileErr

    Dim i, cso As Integer
    Dim espin As Integer
    Dim l As List(Of String)
    Dim dir As String

    ' A parse error ends the build before any tool runs.
    d.lresult.Compile.Error = parse(fname)
    If d.lresult.Compile.Error > String.Empty Then Return d.lresult.Compile
    mobjects.clr()

    ProgressD.upd("Parametry systemowe...", 10)
    dir = Path.GetDirectoryName(My.Settings.ccompiler)
    Try
      d.lresult.logm("CCompiler:" & My.Settings.ccompiler)
      workingdir = Path.GetDirectoryName(fname)
      ' Every tool process is given the project folder through this environment entry.
      dos("CDPATH") = "CDPATH=" & Me.workingdir
      l = New List(Of String)
      ' cso counts sources that are not .s. Each .spin file goes through two tools, and the
      ' generated .c path is collected in l for the final link.
      For i = 0 To so
        If Not Me.src(i).EndsWith(".s") Then cso += 1
        If Me.src(i).EndsWith(".spin") Then
          espin += 1
          Me.exe = My.Settings.cspin
          runc(String.Format("""{0}{1}"" -c -L ""{2}"" ""{3}""", My.Settings.cspinlib, Me.spinf, Me.srcn(i), Me.src(i)), New spinHandler(Me))
          Me.exe = pcmb(dir, "spin2cpp.exe")
          Me.runc(String.Format("{0}.spin2c -O{1}", Me.srcn(i), Me.spinf), New spinHandler(Me))
          l.Add(String.Format("{0}.spin2c/{1}.c", Me.spinf, Me.srcn(i)))
        End If
      Next
      ' A single non-.s source with no spin files needs one compiler call. Example: main.c, a.s,
      ' b.spin gives cso = 2 and espin = 1, which takes the else branch.
      If cso = 1 And espin = 0 Then
        Me.exe = My.Settings.ccompiler
        i = 0
        runc(String.Format("", Me.spinf, Me.srcn(i), Me.libs, Me.cflags, Me.preld(), Me.src(i), Me.joinl(Me.cfltpa, "-I{0}"), Me.joinl(Me.lfltpa, "-l" & Me.spinf & "{0}"), Me.loadprop, Me.lflags), New compHandler(Me))
      Else
        Me.exe = My.Settings.ccompiler
        i = 1
        While i <= so
          ' Only .s sources from index 1 onward are compiled here, and each output name is added
          ' to l.
          If Not Me.src(i).EndsWith(".s") Then i += 1 : Continue While
          runc(String.Format("-t0x{0}  {1}.s", Me.spinf, Me.srcn(i), Me.libs, Me.cflags, Me.preld(), Me.src(i), Me.joinl(Me.cfltpa, "-I{0}"), Me.joinl(Me.lfltpa, "-l" & Me.spinf & "{0}"), Me.loadprop, Me.lflags), New compHandler(Me))
          l.Add(String.Format("s_Cog{0}{1}", Me.spinf, Me.srcn(i)))
          i += 1
        End While
        i = 0
        runc(String.Format("", Me.spinf, Me.srcn(i), Me.libs, Me.cflags, Me.preld(), Me.src(i), Me.joinl(Me.cfltpa, "-I{0}"), Me.joinl(Me.lfltpa, "-l" & Me.spinf & "{0}"), joinc(l, " "), Me.loadprop, Me.lflags), New compHandler(Me))
      End If
      ' Wraps the produced binary in an ELF object named from the spin folder and the first
      ' source.
      Me.exe = pcmb(dir, "objcopy.exe")
      runc(String.Format("""{0}"" --input-target=binary --output-target=elf32-littlearm  {0}.binary {0}{1}.o ", Me.spinf, Me.srcn(0)), New elfHandler(Me))
    Catch e As Exception
      If e.Message <> "fixme" Then d.lresult.Compile.Error = e.Message
    End Try

    ' binf is set even after a failure, and load uses it.
    Me.binf = pcmb(workingdir, String.Format("{0}{1}.o", Me.spinf, Me.srcn(0)))
    Return d.lresult.Compile
  End Function

  Public Function load() As Boolean
    ProgressD.upd("Wgrywanie kodu...", 10)
    Me.exe = pcmb(Path.GetDirectoryName(My.Settings.ccompiler), "arm-none-eabi-gdb.exe")
    ' The serial port is released for the debugger and opened again whether or not the upload works.
    d.com.Close()
    Try
      ' gdb attaches over the serial port, loads the object, resets the board, detaches and quits.
      runc(String.Format("""{0}"" ""{1}"" -ex ""tar ser:{2}"" -ex ""load {3}"" -ex ""mon reset"" -ex ""detach"" -ex ""quit""", extd.GetShortPath(My.Settings.cloader), outp, d.portd.port, extd.GetShortPath(Me.binf)), New loadHandler(Me))
    Catch e As Exception
      ' The port is reopened before the error is rethrown, so the connection survives a failed
      ' upload.
      If e.Message <> "fixme" Then d.lresult.build = e.Message
      d.com.open(d.portd)
      Throw New Exception(d.lresult.build)
    End Try
    d.com.open(d.portd)
    ' Success is the only path that returns, since any failure throws.
    Return True
  End Function
End Class

''' <summary>
''' Plain holder for five strings, each set directly from the constructor arguments.
''' </summary>
Public Class ctrlList
  Public type As String
  Public name As String
  Public def As String
  Public idx As String
  Public ext As String

  Public Sub New(ByVal t As String, ByVal n As String, ByVal d As String, ByVal i As String, ByVal e As String)
    Me.type = t
    Me.name = n
    Me.def = d
    Me.idx = i
    Me.ext = e
  End Sub

End Class
