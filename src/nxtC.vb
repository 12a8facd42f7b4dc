' Drives a LEGO NXT brick. nxtC runs d2c.bat in appdir to compile the source file, collects its
' stderr-style lines through gotError into d.lresult.Compile, and loadimg uploads the resulting
' .nxj file, so compile must run before loadimg to set binFn. nxtcomc's havecfg starts a thread
' that polls nxt.rx and copies received characters into the shared terminalIn ring buffer until
' topen clears or the brick stops running. nxtSimC is the runner: a worker thread refreshes sensor
' values on request, and motor, servo and sound calls become BlockAdapter.doS requests passed to
' nxt.drive.
Imports System
Imports System.IO
Imports System.Diagnostics
Imports vpwidget
Imports vpwidget.globals
Imports System.Text.RegularExpressions
Imports System.Threading.Thread
Imports NKH.MindSqualls


Public Class nxtC
    Inherits compilerC
    Public Shared text As String = "Lego LeJOS Mindstorm NXT"
    ''' <summary>
    ''' Path of the compiled .nxj file, set by compile and read by loadimg; it stays unset until
    ''' compile has run.
    ''' </summary>
    Dim binFn As String
    ''' <summary>
    ''' Lines received by gotError during one compile; cleared before the process starts and logged
    ''' after its output is read.
    ''' </summary>
    Private xerror As New List(Of String)
    Sub New()
        ext = ".nxj"
        id = 16
        custom = New customC.nodeC("nxt")
    End Sub

    Public Overrides Function getrunner() As runC
        Return New nxtSimC
    End Function

    Public Overrides Function getDocs() As Boolean

    End Function

    ''' <summary>
    ''' Fails with pexception when nxtident finds no device on d.portd. Otherwise it uploads binFn
    ''' under the name ftitle &amp; ".nxj", passing Not toEEPROM, and shows upload's returned text
    ''' as progress.
    ''' </summary>
    Public Overrides Function loadimg(mode As Integer) As Boolean
        ProgressD.upd("Check if NXT is connected", 10)
        Dim dev As String = nxtident(d.portd)
        If dev = Nothing Then Throw New pexception("NXT is not connected.")
        d.lresult.logm("Found at device: " & dev)
        ProgressD.upd("Download program to NXT", 10)
        d.lresult.found = True

        ProgressD.upd(nxt.upload(binFn, ftitle & ".nxj", Not toEEPROM), 10)

        Return True
    End Function

    ''' <summary>
    ''' Uses the same device check as loadimg, then shows the text returned by nxt.stop as progress.
    ''' </summary>
    Public Overrides Function stopbot() As Boolean
        ProgressD.upd("Check if NXT is connected", 10)
        Dim dev As String = nxtident(d.portd)
        If dev = Nothing Then Throw New pexception("NXT is not connected.")
        d.lresult.logm("Found at device: " & dev)
        ProgressD.upd("Stop execution", 10)
        d.lresult.found = True

        ProgressD.upd(nxt.stop(), 10)

        Return True
    End Function

    ''' <summary>
    ''' Returns False when the compiler output reported an error or d2c.bat is missing, and
    ''' True at once when dostop is set.
    ''' </summary>
    Public Overrides Function compile(ByRef didcom As Boolean) As Boolean
        If dostop Then Return True
        Dim bin, s As String
        Dim p As Process
        Dim error1 As Boolean
        Dim cvar As New Dictionary(Of String, String)
        ProgressD.upd("Compiling file", 10)
        Dim dir As String = IO.Path.GetDirectoryName(fn)
        ' Takes the source's base name with the .nxj extension in the source directory, so
        ' robot.java yields robot.nxj beside it.
        binFn = pcmb(dir, Path.GetFileNameWithoutExtension(fn) & ".nxj")
        ' Both paths are relative to appdir, which is also the directory passed to callDos. Chr(34)
        ' quotes them, so a path with spaces stays one argument.
        Dim args As String = "-build-path=" & Chr(34) & extd.GetRelativePath(appdir, binFn) & Chr(34) & " -sourcepath=" & Chr(34) & extd.GetRelativePath(appdir, fn) & Chr(34) & " -quiet"

        bin = pcmb(appdir, "d2c.bat")
        ' Without the batch file nothing is run and compile returns False after the message box.
        If Not File.Exists(bin) Then
            extd.msg("Please install the text" _
            & " editor 'notepad++' in the directory '" & bin & "'" & vbNewLine _
            & "The executable binary 'rscript.exe' must exists.", "Fatal error")
            Return False
        End If
        Dim edir As String = appdir
        ' cvar holds environment overrides for callDos; here PATH gets appdir appended.
        cvar("PATH") = "%PATH%;" & edir
        d.lresult.logm("Start to compile and execute " & bin)
        d.lresult.Compile.Filename = fn
        ' Cleared before the process starts, because gotError fills Error, line and xerror while
        ' it runs.
        d.lresult.Compile.[Error] = String.Empty
        d.lresult.Compile.line = 0
        xerror.Clear()
        ' gotError is the line handler for the process. If callDos returns Nothing, no output is
        ' read and error1 stays False, so compile reports success.
        p = extd.callDos(cvar, bin, edir, args, AddressOf gotError)
        If p IsNot Nothing Then
            Dim cout As StreamReader = p.StandardOutput
            Do
                If cout.EndOfStream Then Exit Do
                s = cout.ReadLine.Trim
                d.lresult.logm(s)

                ' Only this exact stdout line marks the compile as failed.
                If s = "Error while compiling occured." Then
                    s = "There are errors in translation."
                    error1 = True
                End If
            Loop
            ' Waits for exit only after stdout is drained, so the loop above has consumed every
            ' line.
            p.WaitForExit()
        End If
        For Each s In xerror
            d.lresult.logm(s)
        Next
        With d.lresult
            If (Not error1) AndAlso .Compile.[Error] > String.Empty AndAlso .Compile.line > 0 Then
                Dim s2 = File.ReadAllLines(fn)
                If .Compile.line >= 2 Then .Compile.l1 = s2(.Compile.line - 2)
                If .Compile.line <= s2.Length Then .Compile.l2 = s2(.Compile.line - 1)
                If .Compile.line < s2.Length Then .Compile.l3 = s2(.Compile.line)
            End If
        End With
        Return Not error1
    End Function
    ''' <summary>
    ''' Ignores empty lines and stores every other line in xerror with a prefix. While no line
    ''' number is known, a line containing "error:" overwrites Error with the text after it.
    ''' Otherwise a "name:number:" line such as "Robot.java:12: x" sets line to 12. Once line is
    ''' nonzero, later lines only reach xerror.
    ''' </summary>
    Sub gotError(sender As Object, e As DataReceivedEventArgs)
        If e.Data = String.Empty Then Exit Sub
        xerror.Add("Error from nxjc " & e.Data)
        If d.lresult.Compile.line = 0 Then
            Dim m = Regex.Match(e.Data, "error:\s*(.+)$")
            If m.Success Then
                d.lresult.Compile.[Error] = m.Groups(1).Value
            Else
                m = Regex.Match(e.Data, "(.+):(\d+)\:")
                If m.Success Then
                    d.lresult.Compile.line = vali(m.Groups(2).Value)
                End If
            End If
        End If
    End Sub
    Public Overrides Function doReset() As Boolean
        Return True
    End Function
End Class

Public Class nxtcomc
    Inherits vpwidget.ComlinkC
    Dim lastset As Integer
    Dim use16 As Boolean
    Public Overrides Function tostr() As String
        Return "NXT"
    End Function

    ''' <summary>
    ''' Only clears topen; the reader thread notices at its next loop check and ends.
    ''' </summary>
    Public Overrides Sub Close()
        topen = False

    End Sub

    Public Overrides Function havecfg() As Boolean
        ' Must be set before the thread starts, or terminalIn2's loop would exit at once.
        topen = True
        Dim terminalThread As New System.Threading.Thread(AddressOf terminalIn2)
        terminalThread.Start()
        cfg = String.Empty.Split
        Return True
    End Function

    Public Overrides Sub Send(ByVal bp As Integer, ByVal sI As Integer, Optional ByVal doflush As Boolean = False)

    End Sub

    Public Overrides Sub InitStream()

    End Sub

    ''' <summary>
    ''' Polls nxt.rx every 50 ms while running and topen hold. Each empty read raises count, and
    ''' after more than 20 empty polls in a row it checks nxt.running and stops if the brick is no
    ''' longer running. Characters up to the first NUL go into terminalIn at termIdx, which wraps at
    ''' 5000, so 4999 is followed by 0. Exceptions are swallowed so polling continues.
    ''' </summary>
    Private Sub terminalIn2()
        Dim value, i, count As Integer


        While running And topen
            Sleep(50)
            Try
                If count > 20 Then
                    Dim test = nxt.running
                    If test = False Then
                        topen = False
                        Exit While
                    End If
                End If

                Dim s As String
                s = nxt.rx

                ' VB string comparison treats Nothing as empty, so a Nothing from rx does not
                ' throw here.
                If s Is Nothing Or s = String.Empty Then
                    count += 1 : Continue While
                End If
                count = 0
                For i = 0 To s.Length - 1
                    value = asc(s(i))
                    If value = 0 Then Exit For
                    terminalIn(termIdx) = value
                    termIdx = (termIdx + 1) Mod 5000
                Next
                Console.Out.WriteLine("From Terminal: " & s)
            Catch ex As Exception
            End Try
        End While


    End Sub

End Class
Public Class nxtSimC
    Inherits runC

    Dim th As System.Threading.Thread
    ''' <summary>
    ''' Request flag: upd skips passes while it is True, updatesensors sets it False to ask for one
    ''' pass, and upd sets it back. Starting True means nothing is read before the first
    ''' updatesensors call.
    ''' </summary>
    Dim firsttime As Boolean = True
    Private Sub upd()

        While running
            Sleep(50)
            If firsttime Then Continue While
            firsttime = True
            Dim v As sensorc
            Dim v2 As New List(Of sensorc)
            ' Iterates a copy, so resetsensors clearing sensors meanwhile does not break the loop.
            ' A sensor whose read throws keeps its previous val.
            v2.AddRange(sensors)
            For Each v In v2
                Try
                    v.val = nxt.read(v.pt, v.tp, v.op).ToString
                Catch ex As Exception
                    ex = ex
                End Try
            Next
            batlevel = nxt.batt
        End While
    End Sub
    Sub New()
        type = typen.nxt
    End Sub
    Public Overrides Sub updatesensors()
        ' The worker thread is created once; later calls only request another pass.
        If th Is Nothing Then
            th = New Threading.Thread(AddressOf upd)
            th.Start()
        End If
        firsttime = False
    End Sub

    Public Overrides Function getmsturn(deg As Integer, sp As Integer) As Integer
        ' Scales degrees by ten and ignores sp, so 90 gives 900.
        Return deg * 10
    End Function

    Public Overrides Sub close()
        If nxt Is Nothing Then Exit Sub
        logm(nxt.closeC)
    End Sub
    Public Overrides Function isconnected() As Boolean
        If nxt Is Nothing OrElse Not nxt.isconnected Then Return False
        Return True
    End Function

    Public Overrides Function getval(ByVal pt As Integer, ByVal tp As Integer _
        , ByVal op As Integer) As Integer

        ' A failed read is reported through setProblem and returns 0, the default of v.
        If Not nxt.isconnected Then Throw New pexception("NXT is not connected.")
        Dim v As Integer
        Try
            v = nxt.read(pt, tp, op)
        Catch ex As Exception
            setProblem(Nothing, "NXt send " & ex.Message)
        End Try
        Return v
    End Function

    Public Overrides Function moveturn(ByVal mm As Integer, ByVal turn As Integer) As Boolean

    End Function
    Public Overrides Function turn(ByVal deg As Integer) As Boolean

    End Function
    Public Overrides Sub setmotor(ByVal ml As Integer, ByVal mr As Integer)
        If Not nxt.isconnected Then Throw New pexception("NXT is not connected.")
        Dim ds As New BlockAdapter.doS
        ds.setmotor = True
        ' Integer division truncates toward zero, so ml 75 gives power 7 and mr -35 gives
        ' tacholimit -3.
        ds.power = ml \ 10
        ds.tacholimit = mr \ 10
        logm(nxt.drive(ds, "motor"))
    End Sub
    Public Overrides Sub servo(id As Integer, ang As Integer)
        If Not nxt.isconnected Then Throw New pexception("NXT is not connected.")
        Dim ds As New BlockAdapter.doS
        ' The sign picks the power direction and tacholimit gets the magnitude, so ang -45 gives
        ' power -10 and tacholimit 45. An ang of 0 sets neither.
        If ang > 0 Then
            ds.power = 10
            ds.tacholimit = ang
        ElseIf ang < 0 Then
            ds.power = -10
            ds.tacholimit = -ang
        End If
        ds.servo = True
        logm(nxt.drive(ds, "servo"))
    End Sub
    Public Overrides Sub sound(ByVal freq As Integer, ByVal dur As Integer)
        If Not nxt.isconnected Then Throw New pexception("NXT is not connected.")
        Dim ds As New BlockAdapter.doS
        ds.freq = freq
        ds.duration = dur
        ds.tone = True
        logm(nxt.drive(ds, "sound"))
    End Sub


    Public Overrides Sub connect(ByVal c As String, ByVal cvar As Generic.Dictionary(Of String, String))
        Dim p As String
        p = nxtident(d.portd)

        ' Same device check as nxtC.loadimg; after initC it rebuilds the sensor list.
        If p = Nothing Then Throw New pexception("NXT is not connected.")
        logm("Found at device: " & p)
        logm(nxt.initC)
        resetsensors()

    End Sub
    ''' <summary>
    ''' Reads one line per port from the "nxtsensors" setting. port starts at -1, so the first line
    ''' gets pt 0 and the label "- 1.port". A LIGHT line is not added but still uses up its port
    ''' number. Names not listed keep whatever tp and op sensorc's constructor leaves. Example:
    ''' lines TOUCH, LIGHT, ULTRA give TOUCH at pt 0 (tp 1) and ULTRA at pt 2 (tp 4, op 0).
    ''' </summary>
    Public Overrides Sub resetsensors()
        Dim lines, l As String
        Dim port As Integer = -1
        lines = getETC("nxtsensors")
        sensors.Clear()
        For Each l In split(lines, vbNewLine)

            port += 1

            Dim s As New sensorc(l & " - " & CStr(port + 1) & ".port", Nothing)

            Select Case l

                Case "LIGHT" : Continue For
                Case "NONE" : s.tp = 0
                Case "BMP0" : s.tp = 3 : s.op = 5
                Case "BMP1" : s.tp = 3 : s.op = 3
                Case "BMP2" : s.tp = 3 : s.op = 2
                Case "BMP4" : s.tp = 3 : s.op = 1
                Case "REF" : s.tp = 2 'TYPE_REFLECTION
                Case "SOUND" : s.tp = 8 : s.op = 1 'TYPE_SOUND_DB, MODE_PCTFULLSCALE
                Case "TOUCH" : s.tp = 1
                Case "ROTLEFT" : s.tp = 5 : s.op = 0 'TYPE_ROTATION, MODE_DEGREES
                Case "ROTMID" : s.tp = 5 : s.op = 1
                Case "ROTRIGHT" : s.tp = 5 : s.op = 2
                Case "ROTREL" : s.tp = 5 : s.op = 3
                Case "ULTRA" : s.tp = 4 : s.op = 0
                Case "ULTRA1" : s.tp = 4 : s.op = 1
                Case "ULTRA2" : s.tp = 4 : s.op = 2
                Case "COMPASS" : s.tp = 6
                Case "NXGACCEL" : s.tp = 7

            End Select
            s.pt = port
            sensors.Add(s)
        Next
    End Sub

End Class
