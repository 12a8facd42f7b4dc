Imports System.Diagnostics
Imports System.IO

''' <summary>
''' The other devices: chosen by the file's extension, their compilers through the stand-in tools or
''' to the code's own message, the NXT brick, the BS2 and PICAXE links against the test's own bytes,
''' and the robot runner's mailbox on the simulated board.
''' </summary>
Public Class DeviceTests
    Implements IDisposable
    ''' <summary>
    ''' Each test instance gets a folder of its own, deleted with everything in it in Dispose.
    ''' </summary>
    Private dir As String = Path.Combine(Path.GetTempPath, "vpdev" & Guid.NewGuid.ToString("N"))
    Private procs As New List(Of Process)
    Private dev As compilerC, port As portd

    ''' <summary>
    ''' The current device and its port are saved, because tests replace d through setdevice and its
    ''' portd; Dispose puts both back.
    ''' </summary>
    Public Sub New()
        Program.show()
        dev = d : port = d.portd
        extd.portlist.isautomode = False
        extd.stresult = 0
        Directory.CreateDirectory(dir)
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The link is closed before the socat processes are killed.
        d.com.Close()
        For Each p As Process In procs
            If Not p.HasExited Then p.Kill()
        Next
        d = dev
        d.portd = port
        ' The saved device is put back under its nick in the device table, so later lookups by
        ' nick find it again.
        extd.devices(d.nick) = d
        Directory.Delete(dir, True)
    End Sub

    Private Function src(ByVal name As String, ParamArray lines() As String) As String
        Dim fn As String = Path.Combine(dir, name)
        File.WriteAllLines(fn, lines)
        Return fn
    End Function
    ''' <summary>
    ''' Runs socat with args; its error output (the simulated board's log) is collected in log.
    ''' </summary>
    Private Function socat(ByVal args As String, ByVal link As String, Optional ByVal log As List(Of String) = Nothing) As String
        ' UseShellExecute must be False for standard error to be redirected.
        Dim p As Process = Process.Start(New ProcessStartInfo("socat", args) With {.UseShellExecute = False, .RedirectStandardError = True})
        procs.Add(p)
        ' The handler runs on other threads, so each add to log is done under its lock.
        AddHandler p.ErrorDataReceived, Sub(s, e) If log IsNot Nothing AndAlso e.Data IsNot Nothing Then SyncLock log : log.Add(e.Data) : End SyncLock
        p.BeginErrorReadLine()
        ' socat creates the link file only once its end is ready; the caller waits up to 5 s for
        ' it.
        Assert.True(Program.waitfor(Function() File.Exists(link), 5000))
        Return link
    End Function
    ''' <summary>
    ''' A pseudo-terminal pair: the device's link opens the first, the test's stream is the second;
    ''' what the link sends is collected in got.
    ''' </summary>
    Private Function ptypair(ByVal got As List(Of Byte)) As Stream
        ' socat joins two pseudo-terminals; the wait inside socat covers b, and the next line
        ' waits for a.
        Dim a As String = Path.Combine(dir, "a"), b As String = Path.Combine(dir, "b")
        socat(String.Format("pty,raw,echo=0,link={0} pty,raw,echo=0,link={1}", a, b), b)
        Program.waitfor(Function() File.Exists(a), 5000)
        ' The device's port is the a end, so whatever it sends comes out at b.
        d.portd = New portd("pty", a)
        ' A stream of its own for reading: a FileStream is not to be read and written from two threads.
        Dim s As New FileStream(b, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1, False)
        Dim r As New FileStream(b, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1, False)
        ' The reader is a background thread, so it does not keep the test process alive. ReadByte
        ' gives -1 at the end, and an exception when the stream goes away just ends the thread.
        Dim th As New Threading.Thread(Sub()
                                           Try
                                               Dim c As Integer = r.ReadByte
                                               While c >= 0
                                                   SyncLock got : got.Add(CByte(c)) : End SyncLock
                                                   c = r.ReadByte
                                               End While
                                           Catch ex As Exception
                                           End Try
                                       End Sub) With {.IsBackground = True}
        th.Start()
        Return s
    End Function
    Private Sub put(ByVal s As Stream, ByVal t As String)
        Dim b() As Byte = Text.Encoding.ASCII.GetBytes(t)
        ' The flush makes the bytes reach the pseudo-terminal at once.
        s.Write(b, 0, b.Length) : s.Flush()
    End Sub

    <Theory>
    <InlineData("bs2", GetType(bsC), GetType(bs2C))>
    <InlineData("bas", GetType(picaxeC), GetType(PicC))>
    <InlineData("ino", GetType(arduinoC), GetType(ardC))>
    <InlineData("java", GetType(nxtC), GetType(nxtcomc))>
    <InlineData("aesl", GetType(asebaC), GetType(conAsebaC))>
    <InlineData("pbas", GetType(propBasic), GetType(Conduit2C))>
    <InlineData("py", GetType(rpiC), GetType(Conduit2C))>
    <InlineData("spin", GetType(PropellerC), GetType(Conduit2C))>
    Public Sub EachDeviceIsChosenByItsFilesExtension(ByVal ext As String, ByVal dev As Type, ByVal link As Type)
        ' The extension alone picks the device class and its link class, and the link must point
        ' back to that same device.
        extd.setdevice(ext)
        Assert.IsType(dev, d)
        Assert.IsType(link, d.com)
        Assert.Same(d, d.com.myd)
    End Sub

    <Fact>
    Public Sub PicaxeCompilerRunsAndItsErrorIsParsedOnItsLine()
        extd.setdevice("bas")
        Dim didcom As Boolean
        d.fn = src("blink.bas", "main:", "  high 1", "  flash 1", "  goto main")
        d.how = compilerC.doS.connect
        Assert.False(d.compile(didcom))
        With d.lresult.Compile
            Assert.Equal("Unknown symbol - flash", .Error)
            Assert.Equal(2, .line)
            Assert.Equal("  flash 1", .l2)
        End With
        d.lresult.init()
        ' With the faulty line now last, there is no following line, so l3 stays Nothing.
        d.fn = src("blink.bas", "main:", "  high 1", "  flash 1")
        Assert.False(d.compile(didcom))
        Assert.Equal("  flash 1", d.lresult.Compile.l2)
        Assert.Null(d.lresult.Compile.l3)
        d.lresult.init()
        ' Every word is a known command and main is defined, so the compile succeeds with an empty
        ' error.
        d.fn = src("blink.bas", "main:", "  high 1", "  pause 500", "  goto main")
        Assert.True(d.compile(didcom), d.lresult.getlog)
        Assert.Equal(String.Empty, d.lresult.Compile.Error)
    End Sub

    <Fact>
    Public Sub NxtProgramIsBuiltUploadedRunAndItsSensorsRead()
        extd.setdevice("java")
        ' The NXT port points at /dev/null.
        d.portd = New portd("nxt", "/dev/null")
        ' "int x = 3" ends in a value and the next line starts with "}", so the build stops with
        ' "';' expected".
        d.fn = src("Prog.java", "public class Prog {", "  public static void main(String[] a) {", "    int x = 3", "  }", "}")
        d.ftitle = "Prog"
        d.how = compilerC.doS.connect
        ' ProgressD.run gives 0 when the build fails and 1, at the next call, when it succeeds.
        Assert.Equal(0, ProgressD.run(Nothing, "nxt", 1000, AddressOf linkG.link, String.Empty, Nothing))
        Assert.Equal("';' expected", d.lresult.Compile.Error)
        d.fn = src("Prog.java", "public class Prog {", "  public static void main(String[] a) {", "    int x = 3;", "  }", "}")
        Assert.Equal(1, ProgressD.run(Nothing, "nxt", 1000, AddressOf linkG.link, String.Empty, Nothing))
        ' The .nxj is written next to the source.
        Assert.True(File.Exists(Path.Combine(dir, "Prog.nxj")))
        Assert.True(nxt.running)
        Assert.True(Program.waitfor(Function() Text.Encoding.ASCII.GetString(extd.terminalIn).Contains("Prog.nxj"), 3000), "the program's output does not reach the terminal")
        ' The sensors are one setting with a name per line; only TOUCH and ULTRA are expected
        ' back, on ports 1 and 3.
        setETC("nxtsensors", "TOUCH" & vbNewLine & "LIGHT" & vbNewLine & "ULTRA")
        Dim r As runC = d.getrunner
        Try
            r.connect(d.fn, Nothing)
            Assert.Equal({"TOUCH - 1.port", "ULTRA - 3.port"}, r.sensors.Select(Function(s) s.name))
            r.updatesensors()
            ' A sensor counts as read once its value is a non-empty string.
            Assert.True(Program.waitfor(Function() r.sensors.All(Function(s) s.val > String.Empty), 3000), "no sensor read")
            r.sound(440, 200)
            Assert.StartsWith("sound:", r.log.Last)
        Finally
            ' The runner reads while the program runs; the test ends its reader.
            Dim th As Object = GetType(nxtSimC).GetField("th", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(r)
            If th IsNot Nothing Then CType(th, Threading.Thread).Abort()
            ' The sensor setting is removed so later tests do not see it.
            clearEtc("nxtsensors")
            r.close()
        End Try
    End Sub

    <Fact>
    Public Sub Bs2LinkTakesTheConfigSeenTwiceThenSamplesAndAnswersWithQueuedBytes()
        extd.setdevice("bs2")
        Dim got As New List(Of Byte)
        Dim s As Stream = ptypair(got)
        Assert.True(d.com.open(d.portd))
        Dim connected As Boolean
        ' connect waits for the board's config, so it runs on its own thread while the test feeds
        ' bytes.
        Dim th As New Threading.Thread(Sub() connected = d.com.connect())
        th.Start()
        ' The link first sends a single start byte, and the test answers only after it.
        Assert.True(Program.waitfor(Function() got.Count = 1, 2000), "no start byte")
        ' The same config line is sent twice, each behind a byte 1 and ended by LF; the link
        ' accepts it once it has seen it twice.
        put(s, ChrW(1) & "vars:a" & vbLf & ChrW(1) & "vars:a" & vbLf)
        th.Join()
        Assert.True(connected)
        ' Only one copy of the line is kept.
        Assert.Equal({"vars:a"}, d.com.cfg)
        d.cfg.process(d, {"vars:a,b,t"})
        extd.finishcfg(d)
        d.com.iomode = 2
        ' The 7 is queued and goes out as part of the answer to the next sample.
        d.com.Send(4, 7)
        ' A sample is byte 2 and then comma-separated numbers ended by CR.
        put(s, ChrW(2) & "12,34" & vbCr)
        Assert.True(Program.waitfor(Function() got.Count >= 5, 2000), "no answer to the samples")
        ' After the start byte come the four bytes of the answer, which carry the queued 7.
        Assert.Equal(New Byte() {1, 1, 98, 7, 2}, got.Take(5))
        Assert.Equal({12, 34}, d.dat.vals.Skip(d.dat.nowintidx).Take(2))
        ' More fields than the packet's three slots, in the ring's last row: answered all the same.
        d.dat.nowintidx = d.dat.maxInts - 2 * d.dat.intspacket
        ' Eight fields arrive while the index is at the ring's last row; a sixth byte must still
        ' come back, and the first two fields are stored there.
        put(s, "1,2,3,4,5,6,7,8" & vbCr)
        Assert.True(Program.waitfor(Function() got.Count >= 6, 2000), "no answer to the long sample")
        Assert.Equal({1, 2}, d.dat.vals.Skip(d.dat.nowintidx).Take(2))
    End Sub

    <Fact>
    Public Sub Bs2DownloadSendsEachPacketOnceAfterTheHandshake()
        extd.setdevice("bs2")
        Dim got As New List(Of Byte)
        Dim s As Stream = ptypair(got)
        Assert.True(d.com.open(d.portd))
        ' Two packets, as the tokenizer (not on this machine) leaves them in the record.
        Dim rec As New bs_dllC.TModuleRec With {.PacketCount = 2, .PacketBuffer = New Byte(2303) {}}
        ' Only the first 36 bytes of the 2304-byte buffer are filled, with 1 to 36, so each byte
        ' sent can be checked against its place.
        For i As Integer = 0 To 35 : rec.PacketBuffer(i) = CByte(i + 1) : Next
        Dim bs As New bs_dllC(d)
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        ' The record is put into bs_dllC's private rec, and that object into bsC's _btrq, so
        ' loadimg uses them without a tokenizer.
        GetType(bs_dllC).GetField("rec", flags).SetValue(bs, rec)
        GetType(bsC).GetField("_btrq", flags).SetValue(d, bs)
        Dim loaded As Boolean
        ' loadimg waits for the Stamp's answers, so it runs on its own thread.
        Dim th As New Threading.Thread(Sub() loaded = d.loadimg(0))
        th.Start()
        ' The reset's zero byte, then the handshake, each byte answered as the Stamp does.
        Dim answers() As Byte = {&HBE, &HAD, &HCE, 0}
        ' Answer k is written only after k + 2 bytes went out: the reset's zero byte plus the
        ' handshake bytes so far. For k = 3 that is 5.
        For k As Integer = 0 To 3
            Assert.True(Program.waitfor(Function() got.Count >= k + 2, 2000), "no handshake byte " & k)
            s.Write(answers, k, 1) : s.Flush()
        Next
        th.Join()
        Assert.True(loaded, d.lresult.getlog)
        ' 41 bytes in all: the reset byte and four handshake bytes, then the 36 packet bytes.
        Assert.Equal(5L + 36, d.com._port.bytesout)
        Assert.True(Program.waitfor(Function() got.Count >= 41, 2000))
        ' Everything after the first five bytes is 1 to 36 in order, so no packet byte is sent
        ' twice.
        Assert.Equal(Enumerable.Range(1, 36).Select(Function(i) CByte(i)), got.Skip(5))
    End Sub

    <Fact>
    Public Sub NxtProgramInAFolderWithSpacesIsBuilt()
        extd.setdevice("java")
        ' The folder name has a space, so the source path must reach the build tool as one
        ' argument.
        Directory.CreateDirectory(Path.Combine(dir, "my progs"))
        d.fn = src(Path.Combine("my progs", "Prog.java"), "public class Prog {", "  public static void main(String[] a) {", "  }", "}")
        Dim didcom As Boolean
        Assert.True(d.compile(didcom), d.lresult.getlog)
        Assert.True(File.Exists(Path.Combine(dir, "my progs", "Prog.nxj")))
    End Sub

    <Fact>
    Public Sub PicaxeLinkPassesTheChipsBytesToTheTerminal()
        extd.setdevice("bas")
        Dim s As Stream = ptypair(New List(Of Byte))
        Assert.True(d.com.open(d.portd))
        Assert.True(d.com.connect())
        put(s, "hi")
        ' terminalIn is a ring of 5000 with termIdx the next slot, so adding 4998 and 4999 mod
        ' 5000 gives the last two bytes. With termIdx 0 those are slots 4998 and 4999, holding "h"
        ' then "i".
        Assert.True(Program.waitfor(Function() extd.terminalIn((extd.termIdx + 4998) Mod 5000) = AscW("h") AndAlso extd.terminalIn((extd.termIdx + 4999) Mod 5000) = AscW("i"), 2000))
    End Sub

    <Fact>
    Public Sub ConduitLinkFindsTheConfigAfterNoiseAndStreamsOnAfterAMemoryDump()
        extd.setdevice("spin")
        Dim s As Stream = ptypair(New List(Of Byte))
        Assert.True(d.com.open(d.portd))
        Dim connected As Boolean
        Dim th As New Threading.Thread(Sub() connected = d.com.connect())
        th.Start()
        ' Noise longer than the receive buffer, then the config (state 7, propclk, six empty
        ' strings, no slots) twice, each behind its 5A A5 head.
        Dim cfg As New List(Of Byte)({&H5A, &HA5, 7, 0, 0, 0, 0, 0, 0, 0, 0, &HB4, &HC4, 4})
        cfg.AddRange(New Byte(43) {})
        ' 42000 bytes of 1 come before any config head, so the link has to search past them.
        Dim noise(41999) As Byte
        For i As Integer = 0 To noise.Length - 1 : noise(i) = 1 : Next
        s.Write(noise, 0, noise.Length)
        For i As Integer = 0 To 2 : s.Write(cfg.ToArray, 0, cfg.Count) : Next
        s.Flush()
        th.Join()
        Assert.True(connected, d.lresult.getlog)
        d.cfg.process(d, {"vars:a"})
        extd.finishcfg(d)
        ' newmem is cleared so the wait below sees only this dump.
        extd.paused = 0 : extd.newmem = False
        d.com.iomode = 2
        ' A packet that asks for the memory dump; the hub holds the board's own last packet, which
        ' carries terminal byte X. After the dump comes a packet with terminal byte Y.
        Dim pk() As Byte = {&H5B, &H1A, &HA5, AscW("X")}
        Dim dump As New List(Of Byte)({&H5B, &H1A, &HAC, 0})
        For blk As Integer = 0 To 31
            ' The board's packet is placed at offset 100 of the second block; all other bytes are
            ' zero.
            Dim m(1024) As Byte
            If blk = 1 Then pk.CopyTo(m, 100)
            dump.AddRange(m)
        Next
        s.Write(dump.ToArray, 0, dump.Count) : s.Flush()
        Assert.True(Program.waitfor(Function() extd.newmem, 3000), "no memory dump")
        ' termIdx is taken before the Y packet, and after it must have moved on by just one, to (t
        ' + 1) mod 5000.
        Dim t As Integer = extd.termIdx
        pk(3) = AscW("Y")
        s.Write(pk, 0, 4) : s.Flush()
        Assert.True(Program.waitfor(Function() extd.terminalIn((extd.termIdx + 4999) Mod 5000) = AscW("Y"), 3000), "no terminal byte after the dump")
        Assert.Equal((t + 1) Mod 5000, extd.termIdx)
    End Sub

    <Fact>
    Public Sub RobotCommandsReachTheBoardsMailbox()
        Dim log As New List(Of String)
        ' SimBoard's path is built from the app folder up to the repository's stubs.
        Dim exe As String = Path.GetFullPath(Path.Combine(extd.appdir, "../../../../stubs/SimBoard/bin/Debug/net48/SimBoard.exe"))
        ' socat joins a pseudo-terminal to SimBoard run under mono, and the board's error output
        ' goes into log.
        Dim pty As String = socat(String.Format("pty,raw,echo=0,link={0} EXEC:""mono {1}""", Path.Combine(dir, "board"), exe), Path.Combine(dir, "board"), log)
        d.portd = extd.portlist.find(pty)
        ' A second source is written under a name from the string table, declaring cmd and a1 to
        ' a3 after the three longs.
        src(strtab.getstr(-1827564775), "VAR", "  long count, adc, led, cmd, a1, a2, a3", "PUB main", "  repeat")
        Dim r As runC = New PropellerC().getrunner
        r.connect(src("robot.spin", "PUB main"), Nothing)
        r.servo(1, 90)
        r.setmotor(50, -50)
        r.sound(440, 200)
        ' has looks for a log line ending in the given text; ToArray reads a copy of the list as
        ' it is at that moment.
        Dim has As Func(Of String, Boolean) = Function(t) log.ToArray.Any(Function(l) l.EndsWith(t))
        ' Each command shows as "robot", its name, its arguments and a trailing 0. On failure the
        ' whole log is the message.
        Assert.True(Program.waitfor(Function() has("robot servo 1, 90, 0") AndAlso has("robot motors 50, -50, 0") AndAlso has("robot sound 440, 200, 0"), 3000), String.Join(vbLf, log))
        r.close()
    End Sub

    <Fact>
    Public Sub WhatThisMachineCannotRunEndsInTheCodesOwnMessage()
        Dim didcom As Boolean
        extd.setdevice("bs2")
        d.fn = src("x.bs2", "' {$STAMP BS2}", "DEBUG ""hi""")
        ' The BS2 build stops with its fixed message pointing at the .dyncom file.
        Assert.False(d.compile(didcom))
        Assert.Equal("Compile failed, View *.dyncom file in \.Parallax for more information.", d.lresult.Compile.Error)
        extd.setdevice("ino")
        d.fn = src("x.ino", "void setup() {}", "void loop() {}")
        Assert.False(d.compile(didcom))
        Assert.Equal("Compiler not ready.", d.lresult.Compile.msg)
        ' Once a compile string is set, the build gets past "not ready" and fails with a different
        ' message.
        CType(d, arduinoC).compilestr = "-Os "
        Assert.False(d.compile(didcom))
        Assert.StartsWith("Sorry, the arduino compiler", d.lresult.Compile.msg)
    End Sub

    ''' <summary>
    ''' The Arduino build where this machine lets it run: without the avr tools each step only logs the
    ''' command it would run (its .dbg file), built twice from the same setup.
    ''' </summary>
    <Fact>
    Public Sub ArduinoBuildGivesEachToolItsFlagsAndObjectsEachTime()
        extd.setdevice("ino")
        Dim ard As arduinoC = CType(d, arduinoC), didcom As Boolean
        Dim libd As String = Path.Combine(dir, "Servo")
        Directory.CreateDirectory(libd)
        ' The Servo library holds only empty files; only the commands that use them are checked.
        File.WriteAllText(Path.Combine(libd, "Servo.cpp"), "")
        File.WriteAllText(Path.Combine(libd, "Servo.h"), "")
        ard.custom = New customC.nodeC("arduino")
        ard.custom.dict("mcu") = "atmega328p" : ard.custom.dict("cpuhz") = "16000000"
        d.fn = src("sketch.cpp", "#include <Servo.h>", "void setup() {}", "void loop() {}")
        ' setupcompile gets the sketch as a source and the library header as an include.
        ard.setupcompile(dir, New List(Of String) From {d.fn}, New List(Of String) From {Path.Combine(libd, "Servo.h")})
        d.how = compilerC.doS.Compile
        Dim logs As New List(Of String)
        ' With mono off, each step writes the command it would run to its .dbg file. Finally
        ' restores the setting even when compile throws.
        extd.mono = False
        Try
            For i As Integer = 1 To 2
                ard.compile(didcom)
                For Each n As String In {"cpperr.dbg", "linkerr.dbg", "copyerr.dbg"}
                    ' Only the first line of each .dbg file is kept: three per build, six in all.
                    logs.Add(File.ReadAllLines(Path.Combine(dir, n))(0))
                Next
            Next
        Finally
            extd.mono = True
        End Try
        ' The compile command carries no #include text. The link command outputs obj.out from the
        ' sketch's object and the library's object, and the copy command runs avr-objcopy to Intel
        ' hex.
        Assert.DoesNotContain("#include", logs(0))
        Assert.Contains("-o ""obj.out"" " & d.fn & ".o", logs(1))
        Assert.Contains(Path.Combine("Servo", "Servo.cpp.o"), logs(1))
        Assert.StartsWith("> avr-objcopy -O ihex", logs(2))
        ' The second build's three commands equal the first's, so nothing carried over from the
        ' first build changed them.
        Assert.Equal(logs.Take(3), logs.Skip(3))
    End Sub

    <Fact>
    Public Sub PropellerCProjectStopsAtItsParseErrorAndAFailedUploadKeepsThePort()
        ' A Propeller of its own, so the program's own one keeps no C build.
        extd.setdevice("ino") : extd.setdevice("c")
        Dim didcom As Boolean
        d.fn = src("main.c", "int main() {", "  return 0;", "}")
        ' The parser rejects the first line, and its message with that line is the compile error.
        Assert.False(d.compile(didcom))
        Assert.Equal("nieznana deklaracja: int main() {", d.lresult.Compile.Error)
        ' The pseudo-terminal pair gives the device a port to open.
        ptypair(New List(Of Byte))
        Assert.True(d.com.open(d.portd))
        Assert.ThrowsAny(Of Exception)(Function() New cPropGCC().load())
        ' After the failed upload the port must still be open.
        Assert.True(d.com._port.isopen, "the port closed for the upload is not opened again")
    End Sub
End Class
