' Builds a sketch with the AVR toolchain, uploads it with avrdude, and writes debug flags to the
' running board. setupcompile must run first, because compile refuses to start while compilestr is
' empty. compile copies filestr and adds one object per #include in the sketch. It then compiles
' each entry, links, converts to Intel HEX, sizes the result and maps symbols into _dbgptr and
' controlbase, and uploads unless only a build was asked for. Nested doscmd subclasses turn tool
' output into lresult fields, sizes, symbol lines and upload progress.
Imports vpwidget, vpwidget.globals, System.Text.RegularExpressions, System.IO
Partial Public Class arduinoC
    Inherits vpwidget.compilerC
    Public Shared text As String = "The arduino compiler includes these projects:" & vbCrLf & "avr-binutils, avr-gcc, avr-libc, avrdude." & vbCrLf & "which are copyright (c) 1988-2006 Free Software Foundation, Inc. " _
        & "These projects are licensed free of charge under the GNU General Public License." & vbCrLf & "Please see gnu.org respectively the licensing page of the projects for more" & vbCrLf & "information." _
        & vbCrLf & vbCrLf & "The avr-gcc compiler includes avr-libc copyright (c) 1999-2007 Joerg Wunsch and others, see the homepage for more information." _
        & vbCrLf & "avr-libc source is licensed under a modified BSD license - see he homepage for details."

    ''' <summary>
    ''' Addresses of the ".a" symbols, in the order mapsymbols meets them in the symbols dictionary;
    ''' controlvaraddr reads them by position.
    ''' </summary>
    Public controlbase As New List(Of Integer)
    ''' <summary>
    ''' Tool output lines from one compile, passed to every tool run. On failure compile copies them
    ''' into the result log, and the upload checks read the last two entries.
    ''' </summary>
    Public errl As New List(Of String)
    ''' <summary>
    ''' Three addresses (indexes 0 to 2), set by mapsymbols from ".a" symbols whose index is 1 to 3;
    ''' the breakpoint, pause and step methods write values to them.
    ''' </summary>
    Public _dbgptr(2) As Integer

    ''' <summary>
    ''' Set by setupcompile. linkstr keeps a {0} placeholder, because the doubled braces survive the
    ''' first Format; the link step fills it with the space-joined object list.
    ''' </summary>
    Public compilestr, linkstr As String
    Public cfgs() As String
    ''' <summary>
    ''' Base sources from setupcompile. compile works on a copy, so objects added for a sketch's
    ''' includes never pile up here across builds.
    ''' </summary>
    Public filestr As New List(Of compileeC)

    Public ofs As String
    Sub New()
        ext = ".a"
        id = 8
        haslivevalues = True
        livedit = ".a"
        initvar = "__dbgparm"
    End Sub

    ''' <summary>
    ''' Queues each file with the given extra options. The object name joins folder and file name
    ''' and appends ".o", and folder becomes md, so compile creates that subfolder first.
    ''' </summary>
    Private Sub addsources(ByVal files As System.IO.FileInfo(), ByVal folder As String, ByVal options As String)
        For Each fi In files
            filestr.Add(New compileeC(fi.FullName, options, pcmb(folder, fi.Name) & ".o", folder))
        Next
    End Sub

    ''' <summary>
    ''' Returns the path of obj.lst under the user folder, deleting any old copy first. l3 sources
    ''' are built with no extra options into path &amp; ".o". The folder of each optional l4 file is
    ''' scanned as a library. Failures go into the build result rather than being thrown. With mcu
    ''' "atmega328p" and cpuhz "16000000", compilestr ends in "-mmcu=atmega328p -DF_CPU=16000000 ".
    ''' </summary>
    Function setupcompile(ByVal l2l As String, ByVal l3 As List(Of String), Optional ByVal l4 As List(Of String) = Nothing) As String
        Dim dir As String = pcmb2(extd.userdir, "arduino", "compile")
        Dim obj As String = pcmb(dir, "obj.lst")
        Try
            If File.Exists(obj) Then
                File.Delete(obj)
            End If
        Catch ex As Exception
            d.lresult.build = "failed to delete obj file: " & dir
        End Try
        Try
            compilestr = String.Format("-g -Os -w -Wall -fdata-sections -I{0} -mmcu={1} -DF_CPU={2} ", l2l, custom.getdict("mcu", True),
                                       custom.getdict("cpuhz", True))
            linkstr = String.Format("-Os -Wl,--gc-sections -mmcu={0} -o ""obj.out"" {{0}}", custom.getdict("mcu", True))
            ' compile adds to a copy of filestr, so this is where the list is reset.
            filestr.Clear()
            For Each s In l3
                filestr.Add(New compileeC(s, String.Empty, s & ".o", String.Empty))
            Next
            If l4 IsNot Nothing Then
                For Each s In l4
                    Dim m As String = Path.GetDirectoryName(s)
                    Dim util As String = pcmb(m, "utility")
                    Dim addi As String = If(Directory.Exists(util), " -I""" & util & """", String.Empty)
                    Dim di As New DirectoryInfo(m)
                    Dim ns As String = di.Name
                    addsources(di.GetFiles("*.c"), ns, addi)
                    addsources(di.GetFiles("*.cpp"), ns, addi)
                    If addi > String.Empty Then
                        ns = pcmb(ns, "utility")
                        di = New DirectoryInfo(util)
                        addsources(di.GetFiles("*.c"), ns, addi)
                        addsources(di.GetFiles("*.cpp"), ns, addi)
                    End If
                Next
            End If
        Catch ex As Exception
            lresult.build = "Failed get src files: " & ex.Message
        End Try
        Return obj
    End Function
    Overrides Function getrunner() As runC
        Return New ardsimc
    End Function
    ''' <summary>
    ''' Arms breakpoint id only while debugging is on.
    ''' </summary>
    Sub setbkpt(ByVal id As Integer)
        If debugg Then
            extd.send(_dbgptr(0), id, True)
        End If
    End Sub
    Sub startdbg()
        extd.paused = 0
    End Sub
    ''' <summary>
    ''' Toggles extd.paused between 0 and 1. Pausing writes 1 to _dbgptr(1). Resuming clears
    ''' _dbgptr(1) and the breakpoint, then writes _dbgptr(2) with 50 ms gaps. It re-arms id only if
    ''' paused is still 0 after the waits.
    ''' </summary>
    Sub pause(ByVal id As Integer)
        extd.paused = If(extd.paused, 0, 1)
        If extd.paused > 0 Then
            extd.send(_dbgptr(1), 1, True)
        Else
            extd.send(_dbgptr(1), 0, True)
            extd.send(_dbgptr(0), 0, True)
            Threading.Thread.Sleep(50)
            extd.send(_dbgptr(2), 0, True)
            Threading.Thread.Sleep(50)
            If extd.paused = 0 Then extd.send(_dbgptr(0), id, True)
        End If
    End Sub
    ''' <summary>
    ''' While running, this only sets _dbgptr(1). From a pause it runs the same sequence as
    ''' resuming, but leaves _dbgptr(1) at 1 instead of 0.
    ''' </summary>
    Sub singlestep(ByVal id As Integer)
        If extd.paused = 0 Then
            extd.send(_dbgptr(1), 1, True)
        Else
            extd.paused = 0
            extd.send(_dbgptr(1), 1, True)
            extd.send(_dbgptr(0), 0, True)
            Threading.Thread.Sleep(50)
            extd.send(_dbgptr(2), 0, True)
            Threading.Thread.Sleep(50)
            If extd.paused = 0 Then extd.send(_dbgptr(0), id, True)
        End If
    End Sub
    Sub clearbkpt()
        extd.send(_dbgptr(0), 0, True)
    End Sub
    Overrides Function doReset() As Boolean
        Return True
    End Function
    Overrides Function getDocs() As Boolean

    End Function
    Overrides Function loadimg(ByVal mode As Integer) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns 0 when n is past the end of controlbase.
    ''' </summary>
    Overrides Function controlvaraddr(ByVal n As Integer) As Integer
        If n < controlbase.Count Then Return controlbase(n)
        Return 0
    End Function

    ''' <summary>
    ''' One build step: file is the source, comp holds extra options, obj is the output, and md is a
    ''' subfolder of the compile folder to create first (empty for none).
    ''' </summary>
    Class compileeC
        Public file, comp, obj, md As String
        Sub New(ByVal f As String, ByVal c As String, ByVal o As String, ByVal m As String)
            file = f : comp = c : obj = o : md = m
        End Sub
    End Class
    ''' <summary>
    ''' Returns True for a finished build-only run, or when avrdude reports flash written. Every
    ''' other path logs errl into lresult, sets extd.stresult to 2 and returns False.
    ''' </summary>
    Overrides Function compile(ByRef didcom As Boolean) As Boolean
        With lresult
            Dim errr As New CompileErr, cp As New List(Of compileParseItem)
            Dim ml As New List(Of String), hd As New Dictionary(Of String, String)
            Dim arrayfn As String = Nothing
            If compilestr = String.Empty Then .Compile.msg = "Compiler not ready." : Return False
            If extd.mono Then
                .Compile.msg = "Sorry, the arduino compiler, tools and upload tools do not run" _
                & " on linux or Mac at present. Please use Windows" _
                & " or Virtualbox"
                Return False
            End If

            ' Tools run in the sketch's folder, so obj.out, obj.hex and the *.o files land there.
            Dim dir As String = Path.GetDirectoryName(fn)
            Try
                Dim cmpdir As String = dir

                ofs = pcmb(cmpdir, "obj.lst")
                If File.Exists(ofs) Then File.Delete(ofs)

                errl.Clear()
                ' This compile's flags and sources: the includes below add to these, not to the setup.
                Dim cflags As String = compilestr, fl As New List(Of compileeC)(filestr)
                hd("arduino_h") = "-Iarduino_h -Iarduino_srcdir "
                ' A header whose lower-cased name is in a1 or a2 is skipped by its pass; Continue
                ' For also skips the rest of that line.
                Dim a1() As String = "servo_h,wire_h,eeprom_h".Split(",")
                Dim a2() As String = "hardwareserial_h,softwareserial_h".Split(",")
                For Each line As String In IO.File.ReadAllLines(fn)
                    ' Any include is treated as a library under compile_libraries. An entry whose
                    ' source is that folder's name.o is queued, and the folder goes first on this
                    ' compile's include path. line changes only in memory, and the second pattern
                    ' is then tested against the rewritten text.
                    Dim m As Match = Regex.Match(line, "^\s*#include\s*?[<""](?'file'.+?)[>""]\s*?$")
                    If m.Success Then
                        Dim s As String = m.Groups(1).Value
                        If Array.IndexOf(a1, s.ToLower()) > -1 Then Continue For
                        Dim nn As String = pcmb2(extd.userdir, "arduino", "compile_libraries")
                        Dim comp As String = pcmb(nn, m.Groups(1).Value)
                        line = String.Format("#include ""{0}""", comp)
                        Dim obj As String = pcmb(comp, String.Format("{0}.o", s))
                        fl.Add(New compileeC(obj, "", obj & ".o", ""))
                        ' Each match puts the library's folder on this compile's include path.
                        cflags = String.Format("-I""{0}"" ", comp) & cflags
                    End If
                    ' After a rewrite above, the capture is the whole library path minus the
                    ' trailing _h. That path plus ".o" is queued, and the path itself goes on the
                    ' include path.
                    m = Regex.Match(line, "^\s*#include\s*?[<""](.+?)_h[>""]\s*?$")
                    If m.Success Then
                        Dim s As String = m.Groups(1).Value
                        If Array.IndexOf(a2, s.ToLower()) > -1 Then Continue For
                        Dim nn As String = s
                        line = String.Format("#include ""{0}""", nn)
                        Dim obj As String = String.Format("{0}.o", s)
                        fl.Add(New compileeC(obj, "", obj & ".o", ""))
                        cflags = String.Format("-I""{0}"" ", nn) & cflags
                    End If

                Next

                ProgressD.upd("loading files", 1)
                Dim gcc As New GccCmd
                For Each c In fl
                    Dim fd As String = Nothing
                    ' Library objects go into a subfolder of the compile folder, created before
                    ' the compiler writes there.
                    If c.md > String.Empty Then
                        fd = pcmb(cmpdir, c.md)
                        If IO.Directory.Exists(fd) = False Then IO.Directory.CreateDirectory(fd)
                    End If
                    ' Every object path built in this file ends in .o, so the "-c source -o
                    ' object" prefix is always added, followed by the entry's own options and
                    ' cflags.
                    gcc.run("avr-g++ -c " & c.obj, errl, pcmb(cmpdir, "cpperr.dbg"), String.Format(If(c.obj.EndsWith(".c"), String.Empty, "-c {0} -o {1} ") & c.comp & cflags, """" & c.file & """", """" & c.obj & """"), dir, hd)
                    ml.Add(c.obj)
                Next

                'link.
                gcc.run("avr-gcc " & "l", errl, pcmb(cmpdir, "linkerr.dbg"), String.Format(linkstr, joinc(ml, " ")), dir, hd)

                'objcopy - gets an hex file.
                gcc.run("avr-objcopy " & "objcopy", errl, pcmb(cmpdir, "copyerr.dbg"), "-O ihex -R .eeprom obj.out obj.hex", dir, hd)
                ' avr-size runs twice: SizeCmd reads the totals shown in the progress line, and
                ' SizeListCmd keeps the per-object lines mapsymbols logs.
                Dim sizer As New SizeCmd() With {.doerr = False}
                sizer.run("avr-size " & "-mcmu=atmega328p -A=obj.hex", errl, (pcmb(cmpdir, "asize.dbg")), "-A", dir, hd)

                Dim sizes As New SizeListCmd() With {.doerr = False}
                sizes.run("avr-size " & "-mcmu=atmega328p *.o", errl, (pcmb(cmpdir, "size.dbg")), "", dir, hd)
                ' The two-argument call refills _dbgptr and controlbase, which the debug methods
                ' and controlvaraddr read.
                SymbolTable.mapsymbols(Me)
                SymbolTable.mapsymbols(Me, sizes.lines)

                Dim upload As New UploadCmd
                If d.how = doS.Compile Then
                    Return True
                End If
                ProgressD.upd("length: " & sizer.flashsize & " data: " & sizer.ramsize, 1)
                lresult.load = "uploading to " & portd.name
                ' The uploadcmd setting is a format string whose {0} becomes the port name.
                upload.run("avrdude -CC:\users\devuser\arduino\hardware\tools\avr\etc\avrdude.conf ", errl, pcmb(cmpdir, "upload.dbg"),
                       String.Format(custom.getdict("uploadcmd", True), portd.name),
                       dir, hd)

                ' errl needs at least two lines here, or the index throws and the generic handler
                ' reports it. A bootloader-only message ends the attempt as a failure.
                If errl(errl.Count - 2).Contains("only download bootloader with") Then
                    Exit Try
                End If

                ' Success is recognised only from avrdude's last error-stream line, which
                ' UploadCmd appends to errl.
                If errl(errl.Count - 1).EndsWith("bytes of flash written") Then
                    Return True
                End If

                lresult.load = String.Empty
            Catch ex As Exception
                ' A message starting "compile:" means a tool run failed. If no status was recorded
                ' yet, the text from the eighth character on is shown, so "compile: x" becomes ":
                ' x".
                If ex.Message.StartsWith("compile:") Then
                    If lresult.build = String.Empty And lresult.load = String.Empty And .Compile.Error = String.Empty Then
                        .Compile.Error = "Something odd in compile process: " & ex.Message.Substring(7)
                    ElseIf .Compile.Error > String.Empty Then
                        If .Compile.line > 1 Then
                            Dim nl As Integer = .Compile.line - 1
                            Dim comp As String = pcmb(dir, If(.Compile.Filename = String.Empty, "sketch.cpp", .Compile.Filename))
                            If File.Exists(comp) Then
                                Dim f() As String = File.ReadAllLines(comp)
                                .Compile.l1 = f(nl - 1)
                                .Compile.l2 = f(nl)
                                .Compile.l3 = If(nl + 1 < f.Length, f(nl + 1), String.Empty)
                            End If
                        End If
                    End If
                Else
                    .Compile.Error = "something wrong in compiler: " & ex.Message
                End If

            End Try
            ' Failure tail, reached by Exit Try, an unrecognised upload result or any caught
            ' exception.
            For Each s As String In errl.ToArray()
                .logm(s)
            Next
            .logstr = joinc(errl, vbCrLf)
            extd.stresult = 2
            Return False
        End With
    End Function

    Partial Private NotInheritable Class SymbolTable
        ''' <summary>
        ''' Hex addresses above 4000 hex lose 4000 hex: "4010" gives 16, while "4000" stays 16384.
        ''' ToString gives name, decimal address and index for the mapped log lines.
        ''' </summary>
        Public NotInheritable Class Symbol
            Public addr As Integer
            Public index As Integer
            Public name As String
            Public section As String
            Public kind As Char
            Private Shared ramstart As Integer = Integer.Parse("4000", Globalization.NumberStyles.HexNumber)
            Sub New(ByVal hexaddr As String, ByVal idx As String, ByVal symname As String, ByVal sect As String)
                section = sect
                addr = Integer.Parse(hexaddr, Globalization.NumberStyles.HexNumber)
                If addr > ramstart Then addr -= ramstart
                index = vali(idx)
                name = symname
            End Sub
            Overrides Function ToString() As String
                Return String.Format("{0} {1} {2}", name, addr, index)
            End Function
        End Class
        Public Shared symbols As New Dictionary(Of String, Symbol)
        ''' <summary>
        ''' Only ".a" symbols are used. Their index is 1-based into _dbgptr, so it must be 1 to 3.
        ''' controlbase is cleared and refilled here. Each symbol, in address order, takes
        ''' the next entry from lines (which is mutated) and logs it with every "0000" replaced.
        ''' </summary>
        Public Shared Sub mapsymbols(ByVal owner As arduinoC, ByVal lines As List(Of String))
            ' controlbase and _dbgptr follow dictionary order, while the log follows ascending
            ' address. lines needs one entry per ".a" symbol. "x 0000" with symbol foo at 16,
            ' index 2, becomes "x foo 16 2".
            Dim sorted As New List(Of KeyValuePair(Of Integer, Symbol))
            owner.controlbase.Clear()
            For Each entry In symbols
                If entry.Value.section = ".a" Then
                    owner._dbgptr(entry.Value.index - 1) = entry.Value.addr
                    owner.controlbase.Add((entry.Value.addr))
                    sorted.Add(New KeyValuePair(Of Integer, Symbol)(entry.Value.addr, entry.Value))
                End If
            Next

            sorted.Sort(Function(ByVal x As KeyValuePair(Of Integer, Symbol), ByVal y As KeyValuePair(Of Integer, Symbol)) x.Key.CompareTo(y.Key))

            Dim line As String
            For Each item In sorted
                line = lines(0)
                lines.RemoveAt(0)
                owner.errl.Add(line.Replace("0000", item.Value.ToString()))
            Next
        End Sub
    End Class
    ''' <summary>
    ''' Each error line is logged with a prefix, but patterns are tried only while Compile.line is
    ''' 0, so the first located error is kept. An include-chain line sets Error without a line
    ''' number, so later lines can replace it. An unmatched line returns early unless it is the
    ''' collect2 exit message. Every line that gets past the patterns sets extd.stresult to 5.
    ''' </summary>
    Private NotInheritable Class GccCmd
        Inherits doscmd
        Overrides Sub errout(ByVal rs As String)
            errl.Add("avr_sp-gcc: " & rs)
            Dim m As Match
            With d.lresult
                If .Compile.line = 0 Then
                    m = Regex.Match(rs, "In file included from (.+?:\d+?):")
                    If m.Success Then
                        .Compile.Error = m.Groups(1).Value
                    Else
                        m = Regex.Match(rs, "(.+?):(\d+?):\s*?:\s(.+?)$")
                        If m.Success Then
                            comp(m)
                        Else
                            m = Regex.Match(rs, "(.+?):(\d+?):\s*?error: (.+?)$")
                            If m.Success Then
                                comp(m)
                            Else
                                m = Regex.Match(rs, "Undefined symbols:")
                                If m.Success Then
                                    .Compile.Error = "no such functions - see log - " & m.Groups(1).Value
                                    .Compile.line = 0
                                Else
                                    m = Regex.Match(rs, "(.+?): In function ""(.+?)"":")
                                    If m.Success Then
                                        .Compile.Error = "missing functions - see log - " & m.Groups(3).Value
                                        .Compile.Filename = m.Groups(1).Value
                                        .Compile.line = 0
                                    Else
                                        m = Regex.Match(rs, "(.+?): In function ""(.+?)"":")
                                        If m.Success Then
                                            .Compile.Error = "duplicated functions - see log - " & m.Groups(2).Value
                                        Else
                                            If Not rs.StartsWith("collect2.exe: ld returned") Then Exit Sub
                                            .Compile.Error = rs
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End With
            extd.stresult = 5
        End Sub
    End Class
    Private NotInheritable Class SizeListCmd
        Inherits doscmd
        Public lines As New List(Of String)
        Overrides Sub stdout(ByVal b As String)
            lines.Add(b)
        End Sub
    End Class
    ''' <summary>
    ''' The first stdout line only sets flashsize to "failure". Each later line is matched as a
    ''' memory summary, with flash as text plus data and RAM as data plus bss. Text 1000, Data 20
    ''' and Bss 200 give 1020 and 220.
    ''' </summary>
    Private NotInheritable Class SizeCmd
        Inherits doscmd
        Public flashsize, ramsize As String
        Dim started As Boolean
        Overrides Sub stdout(ByVal line As String)
            If flashsize = String.Empty Then
                flashsize = "failure"
            Else
                Dim m As Match = Regex.Match(line, "^Atmega328 memory use:\s+Text:\s*(\d+?) bytes \(\d+% Full\)\s+Data: (\d+?) bytes \(\d+% Full\)\s+Bss: (\d+?) bytes \(\d+% Full\)")
                Dim text As Integer = vali(m.Groups(1).Value)
                Dim data As Integer = vali(m.Groups(2).Value)
                Dim bss As Integer = vali(m.Groups(3).Value)
                ramsize = (data + bss).ToString()
                flashsize = (text + data).ToString()
            End If
        End Sub

    End Class
    ''' <summary>
    ''' Logs avrdude's error lines for compile's success checks. Once a line starting "avrdude:
    ''' verifying ..." ends with a carriage return, each following # advances progress by 2.
    ''' </summary>
    Private NotInheritable Class UploadCmd
        Inherits doscmd
        Dim verifying As Boolean
        Overrides Function errout(ByVal ch As Char) As Boolean
            Select Case ch
                Case vbCr
                    Dim lastline As String = sb.ToString().Trim()
                    If lastline.StartsWith("avrdude: verifying ...") Then verifying = True
                Case "#"c
                    If verifying Then
                        ProgressD.upd(Nothing, 2)
                    End If
            End Select
            Return False
        End Function
        Overrides Sub errout(ByVal ls As String)
            errl.Add(ls)
        End Sub
    End Class
End Class
