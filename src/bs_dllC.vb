' Bridges the native tokenizer library and the device's serial port. Each native entry point is
' tried first in tokenizer.dll and, only if that call throws, in tokenizer.so. One TModuleRec
' record is shared: compile fills it, GetWords and printRec read it, and load sends the packets it
' holds, so load needs a successful compile first. reset runs the byte handshake through writeb,
' and traceLines keeps that exchange for failure reports.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports vpwidget

Public Class bs_dllC
    Private Declare Function DllVersion Lib "tokenizer.dll" Alias "Version" () As Integer

    'This interfaces with the .dll

    'This declaration is to see if marshalling tokeninzer.dll is setup correctly
    Private Declare Function TestRecAlignment Lib "tokenizer.dll" (ByRef p0 As TModuleRec) As Boolean

    'This interfaces with the .so
    Private Declare Function TestRecAlignmentSo Lib "tokenizer.so" Alias "TestRecAlignment" (ByRef p0 As TModuleRec) As Boolean
    ''' <summary>
    ''' The record is passed by reference, so compile reads the success flag, error position and
    ''' packets back from rec after the call.
    ''' </summary>
    Private Declare Function CompileSo Lib "tokenizer.so" Alias "Compile" (ByRef p0 As TModuleRec, ByVal p1 As IntPtr, ByVal p2 As Boolean, ByVal p3 As Boolean, ByVal p4 As TSrcTokReference) As Boolean
    Private Declare Function CompileDll Lib "tokenizer.dll" Alias "Compile" (ByRef p0 As TModuleRec, ByVal p1 As IntPtr, ByVal p2 As Boolean, ByVal p3 As Boolean, ByVal p4 As TSrcTokReference) As Boolean
    Private Declare Function GetReservedWords Lib "tokenizer.dll" (ByRef p0 As TModuleRec, ByVal p1 As IntPtr) As Boolean

    ''' <summary>
    ''' Shared record that compile, GetWords, printRec and load all read or write.
    ''' </summary>
    Private rec As New TModuleRec
    ''' <summary>
    ''' Handshake trace written by writeb, cleared at each reset and joined into id when the
    ''' handshake fails.
    ''' </summary>
    Private traceLines As List(Of String) = New List(Of String)

    Public errorcode As String
    Public success As Boolean
    Public debug As Boolean
    ''' <summary>
    ''' Set by compile from ErrorStart: with CRLF line ends, errorrow is a line index counted from 0
    ''' and errorcol is the 1-based column of the error byte.
    ''' </summary>
    Public errorrow As Integer
    Public errorcol As Integer

    ''' <summary>
    ''' Passed by value as the last argument of both compile calls; compile passes it with both
    ''' fields at zero.
    ''' </summary>
    Public Structure TSrcTokReference
        Public SrcStart As UInt16
        Public TokStart As UInt16
    End Structure

    Friend Structure PortInfo
        Public Handle As IntPtr
        Public Name As String
        Public Text As String
        Public Data As IntPtr
        Public Port As System.IO.Ports.SerialPort
        Public Index As Integer
    End Structure

    ''' <summary>
    ''' Field order, types, packing and the fixed array sizes set the unmanaged layout shared with
    ''' the library, so none can change on one side only. PacketBuffer's 2304 bytes hold 128 of the
    ''' 18-byte packets that load sends.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=4)> _
    Public Structure TModuleRec
        Public Succeeded As Byte
        Public ErrorMsg As IntPtr
        Public DebugFlag As Byte
        Public TargetModule As Byte
        Public TargetStart As Int32 'The token location of the chkmod that started the compile.  Used to optimize program regeneration time for any given module
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=7)> _
        Public ProjectFiles As IntPtr()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=7)> _
        Public ProjectFilesStart As IntPtr()
        Public Port As IntPtr
        Public PortStart As Int32
        Public LanguageVersion As Int32
        Public LanguageStart As Int32
        Public SourceSize As Int32
        Public ErrorStart As Int32
        Public ErrorLength As Int32
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2048)> _
        Public EEPROM As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2048)> _
        Public EEPROMFlags As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> _
        Public VarCounts As Byte()
        Public PacketCount As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2304)> _
        Public PacketBuffer As Byte()

    End Structure

    Sub New(ByVal _dev As compilerC)
        dev = _dev
    End Sub
    ''' <summary>
    ''' Sends rec.PacketBuffer to the device as PacketCount packets of 18 bytes, pausing 50 ms after
    ''' each and gathering whatever reply bytes are waiting into so. A positive extd.stresult aborts
    ''' between packets, and any exception ends the load with a message naming the step and the
    ''' port.
    ''' </summary>
    Function load() As Boolean
        Dim idx As Integer
        Dim i As Integer
        Dim b As Byte
        Dim pidx As Integer
        Dim progress As String
        Dim so As Byte()

        ' buffer2Str takes an inclusive last index, so PacketCount * 18 - 1 covers every packet
        ' byte; 3 packets give index 53.
        progress = $"{rec.PacketCount} packets loaded{buffer2Str(rec.PacketBuffer, rec.PacketCount * 18 - 1)}{vbCrLf}"

        With dev
            Try
                so = New Byte(1000) {}
                System.Threading.Thread.Sleep(50)
                ' Stale input is dropped so that so holds only replies to these packets.
                .com._port.discardinbuffer()
                For idx = 0 To rec.PacketCount - 1
                    If vpwidget.globals.extd.stresult > 0 Then
                        vpwidget.globals.d.lresult.logm($"load aborted {idx + 1} of {rec.PacketCount}")
                        Return False
                    End If

                    .com._port.write(rec.PacketBuffer, idx * 18, 18)
                    System.Threading.Thread.Sleep(50)
                    i = .com._port.bytestoread
                    ' pidx advances by each read count, so replies stack up in order in the
                    ' 1001-byte so buffer.
                    .com._port.read(so, pidx, i)
                    pidx = pidx + i
                Next

                progress += "SENT :" & buffer2Str(so, pidx - 1)


                vpwidget.globals.d.lresult.logm(String.Format("SUCCESS!!! - " & b))

                Return True

            Catch ex As Exception
                ' A failure while idx is still 0, at or before the first packet, is reported as
                ' the baud-rate step; later failures name the packet, counting from 1.
                If idx = 0 Then
                    progress = "Setting Baud Rate Failed"
                Else
                    progress = $"SENDING:{idx + 1} of {rec.PacketCount}"
                End If
                vpwidget.globals.d.lresult.logm(progress)
                vpwidget.globals.d.lresult.load = progress & " on " & .com._port.portname
                Return False
            End Try
        End With
    End Function
    Private dev As compilerC
    Function close() As String
        With dev
            If .com._port.isopen Then
                .com._port.close()
            End If
        End With
        Return String.Empty
    End Function
    ''' <summary>
    ''' Wakes the device and checks it with up to four byte exchanges. On success id gets the device
    ''' name and port and a log line is written; on failure id gets the joined trace. Only id is
    ''' assigned.
    ''' </summary>
    Function reset(ByRef port As String, ByRef id As String) As Boolean
        Dim saved_priority As Integer

        With dev

            id = "error"
            saved_priority = Thread.CurrentThread.Priority
            traceLines.Clear()

            .com._port.discardinbuffer()
            Dim p(100) As Byte : For i As Integer = 0 To 90 : p(i) = 0 : Next
            ' One zero byte is sent at 300 baud, then DTR is raised and, after a 50 ms pause, the
            ' port switches to 9600 for the handshake.
            .com._port.baudrate = 300 : .com._port.write(p, 0, 1)

            .com._port.dtrenable = True
            System.Threading.Thread.Sleep(50)
            .com._port.baudrate = 9600

            ' AndAlso stops at the first exchange that fails, so later bytes are not sent; the
            ' last exchange sends 0 and expects 0.
            If writeb(66, &HBE, True) AndAlso writeb(83, &HAD, True) AndAlso writeb(50, &HCE, True) AndAlso writeb(0, 0, False) Then
                id = id & vpwidget.globals.d.name & "," & 1 & " on " & port
                vpwidget.globals.d.lresult.logm("Connected to " & id & " on " & port)
                Return True
            End If

            id = vpwidget.globals.joinc(traceLines, "; ")

            Return False

        End With
    End Function

    ''' <summary>
    ''' Sends the byte a, then polls up to 11 times, 50 ms apart (about 550 ms), for any received
    ''' byte equal to c. Every byte read is traced, and a positive extd.stresult returns False at
    ''' once.
    ''' </summary>
    Function writeb(ByVal a As Byte, ByVal c As Byte, ByVal two As Boolean) As Boolean
        Dim burst(1) As Byte
        Dim inc(100) As Byte
        burst(0) = a
        Dim i As Integer
        Dim rcnt As Int32
        With dev
            .com._port.write(burst, 0, 1)
            traceLines.Add("send " & a)
            Dim s As String = "resp " & a
            For i2 As Integer = 0 To 10
                s = s & " " & i2
                If vpwidget.globals.extd.stresult > 0 Then
                    Return False
                End If

                rcnt = .com._port.bytestoread
                If rcnt > 0 Then
                    .com._port.read(inc, 0, rcnt)
                    For i = 0 To rcnt - 1
                        traceLines.Add("g0 " & inc(i))
                        If inc(i) = c Then
                            Return True
                        End If
                    Next
                End If
                System.Threading.Thread.Sleep(50)
            Next
            traceLines.Add("FAILED")
            Return False
        End With
    End Function
    ''' <summary>
    ''' Copies code into an unmanaged ANSI buffer, checks the record layout and runs the native
    ''' compile on that buffer. On failure it turns rec.ErrorStart and rec.ErrorLength into a row, a
    ''' column, the failing text and nearby source lines in d.lresult.Compile. Returns True only
    ''' when rec.Succeeded is 1.
    ''' </summary>
    Function compile(ByVal code As String) As Boolean
        Dim srcRef As TSrcTokReference
        Dim a As Integer
        Dim rc As Integer
        Dim ptrChar As IntPtr

        Dim lf As Integer
        Try
            ' Allocate the memory and point to it.  We never really do anything with this buffer other the compile around it

            ptrChar = Marshal.StringToHGlobalAnsi(code)
            a = asc(vbCr)
            lf = asc(vblf)


            Try
                ' If both alignment calls throw, compile stops here with a generic error and never
                ' runs the compiler.
                TestRecAlignment(rec)
            Catch e As Exception
                vpwidget.globals.extd.dbg("Error: " & e.Message)
                Try
                    TestRecAlignmentSo(rec)
                Catch e2 As Exception
                    rec.Succeeded = 0
                    vpwidget.globals.d.lresult.Compile.Error = "Compile failed, View *.dyncom file in \.Parallax for more information."

                    Return False
                End Try
            End Try

            ' SourceSize is the character count of code.
            rec.SourceSize = code.Length
            vpwidget.globals.extd.dbg("Starting Compiler:")

            Try
                ' If both compile calls throw, Succeeded is set to 0, so the error path below
                ' runs.
                CompileDll(rec, ptrChar, False, True, srcRef)
            Catch e As Exception
                vpwidget.globals.extd.dbg("Error: " & e.Message)
                Try
                    CompileSo(rec, ptrChar, False, True, srcRef)
                Catch e2 As Exception
                    rec.Succeeded = 0
                    vpwidget.globals.extd.dbg("Error second try: " & e2.Message)
                End Try
            End Try

            success = rec.Succeeded = 1
            debug = rec.DebugFlag = 1

            If success Then
                Marshal.FreeHGlobal(ptrChar)


                Return True
            End If

            With (vpwidget.globals.d.lresult)
                .Compile.Error = Marshal.PtrToStringAnsi(rec.ErrorMsg)
                errorcode = String.Empty
                errorrow = 0
                errorcol = 0
                Dim n As Integer

                ' Every CR and every LF counts as a line break and resets the column. With CRLF
                ' endings each line therefore adds 2 to errorrow.
                For n = 0 To rec.ErrorStart
                    rc = Marshal.ReadByte(ptrChar, n)
                    Select Case rc
                        Case a, lf
                            errorcol = 0
                            errorrow += 1
                        Case Else
                            errorcol += 1
                    End Select
                Next


                ' For "ab\r\ncd\r\nef" with ErrorStart 8, the loop counts 4 breaks and ends at
                ' column 1, so halving gives row 2, the third line counting from 0.
                errorrow = errorrow \ 2

                .Compile.ByteLength = rec.ErrorLength
                .Compile.ByteStart = rec.ErrorStart

                ' Both ends are inclusive, so ErrorLength + 1 bytes are copied: ErrorStart 8 with
                ' ErrorLength 2 takes bytes 8 to 10.
                For n = rec.ErrorStart To rec.ErrorStart + rec.ErrorLength


                    errorcode = errorcode & vpwidget.globals.chr(Marshal.ReadByte(ptrChar, n))

                Next
                .Compile.Error = .Compile.Error & errorcode

                .Compile.line = errorrow

                ' On the last line there is no following line, and l3 stays empty.
                If .Compile.line > 1 Then
                    Dim ln As String()
                    ln = vpwidget.globals.split(code, vbCrLf)

                    .Compile.l1 = ln(.Compile.line - 1)
                    .Compile.l2 = ln(.Compile.line)
                    If .Compile.line + 1 < ln.Length Then .Compile.l3 = ln(.Compile.line + 1)
                End If


            End With

            Marshal.FreeHGlobal(ptrChar)

        Catch e As Exception
            rec.Succeeded = 0
            vpwidget.globals.d.lresult.Compile.Error = "Compile failed, " & e.Message
        End Try
        Return False


    End Function
    ''' <summary>
    ''' Asks the library for its reserved-word table and renders it as text. Runs of nonzero bytes
    ''' are copied as characters, and after each zero byte the next byte indexes the list f. For
    ''' example, bytes 65, 66, 0, 3 give "AB" and then "Words[] = OSCMODE". A byte past the end of
    ''' the list throws, and the method returns the exception message.
    ''' </summary>
    Function GetWords() As String
        Try
            Dim sb As New Text.StringBuilder(5000)
            Dim state As Integer
            Dim i As Integer
            Dim a As Byte
            Dim f As String
            Dim ptrString As IntPtr

            ' rec goes to the library by reference, so these two values reach it.
            rec.TargetModule = 2
            rec.LanguageVersion = 250
            f = "COMMENT,QUOTEDSTRING,CLKFREQ,OSCMODE,BAUD,PROPCFG,BINARYFILE,DEBUG,DEBUG_COREID,DEBUG_DELAY,DEBUG_DISPLAY,DEBUG_LIMIT,DEBUG_PORT,SAMPLING,CHANNEL,TRIGGER,White,Red,Orange,Yellow,Green,Blue,Violet,portPatternIg1Ig2Bit,VarFrequenciesBit,BuildInfoBit,KeepHereToMakeLongerStringsUnnecessary,OBJ_HEADER,CONFIG,CON,DAT,PUB,PRI,UpperStackRegister,LowerStackRegister,VAR,BYTE,WORD,LONG,DJNZ,IF_NC_AND_NZ,IF_NZ_AND_NC,IF_GT,IF_A,IF_00,IF_01,IF_10,IF_11,IF_NC_OR_NZ,IF_NZ_OR_NC,IF_0000,IF_0001,IF_0010,IF_0011,IF_0100,IF_0101,IF_0110,IF_0111,IF_1000,IF_1001,IF_1010,IF_NC_AND_C,IF_NC_AND_Z,IF_C_AND_NC,IF_C_AND_NZ,IF_NZ_AND_C,IF_NZ_AND_Z,IF_Z_AND_NC,IF_Z_AND_NZ,IF_NE,IF_E,IF_NC_OR_C,IF_NC_OR_Z,IF_C_OR_NC,IF_C_OR_NZ,IF_NZ_OR_C,IF_NZ_OR_Z,IF_Z_OR_NC,IF_Z_OR_NZ,IF_NEVER,IF_LE,IF_BE,IF_LT,IF_ALWAYS,ASM,ENDASM,ORGH,ORG,RES,FIT,FILE,ORGF,ORGI,NOP,WRC,MOVS,WRNC,MOVD,WRZ,MOVI,WRNZ,ANDC,ANDZ,ADDR,ADD,SUBR,SUB,ADDX,ADDABS,SUBX,SUMC,SUMNC,SUMZ,SUMNZ,BITH,BITL,BITC,BITNC,BITZ,BITNZ,BITRND,BITNOT,ANDN,MUXC,MUXNC,MUXZ,MUXNZ,ORG,XOR,TEST,CMPNC,SHR,SHL,RCR,RCL,SAR,ROR,REV,RDBYTE,RDWORD,RDLONG,CALL,MUL,FILL,CALLD,MULS,COPY,JMPATH,LOADREGS,JMP,RET,MIN,MAX,DEC,INC,TJZ,TJNZ,TJS,TJNS,TJV,WMLONG,RDLUT,WRLUT,WRBYTE,WRWORD,GETNIB,ROLNIB,ROLBYTE,SETNIB,SETBYTE,CLKSET,COGSTOP,ADDCT1,ADDCT2,ADDCT3,OBJ,HUBSET,LOCKNEW,LOCKRET,LOCKCLR,LOCKSET,COGINIT,LOOKUP,LOOKUP_DOT_Z,LOOKDOWN,LOOKDOWN_DOT_Z,NEXT_CASE_FAST,LOOKDOWN2,LOOKDOWN2_DOT_Z,LOOKUPZ,LOOKUPZ_DOT_Z,MUXQ,WAITCNT,WAITPEQ,COGATN,WAITVID,COGID,POLLPEQ,POLLPNE,POLLNEQ,POLLNNE,DIRH,DIRC,DIRNC,DIRZ,DIRNZ,DIRRND,DIRNOT,OUTH,OUTL,OUTC,OUTNC,OUTZ,OUTNZ,OUTRND,OUTNOT,FLTH,FLTL,FLTC,FLTNC,FLTZ,FLTNZ,FLTRND,FLTNOT,DRVH,DRVL,DRVC,DRVNC,DRVZ,DRVNZ,DRVRND,DRVNOT,SPLITB,MERGEB,SPLITW,MERGEW,SEUSSF,SEUSSR,RGBSQZ,RGBEXP,XORO32,LOTOWORD_DOT_Z,LOTOLONG_DOT_Z,HITOWORD_DOT_Z,HITOLONG_DOT_Z,SKIP,SKIPF,EXECF,GETPTR,REP,SEL,CHR,FLE,CASE,CASE_FAST,OTHER,LOOKUPI,LOOKDOWNI,COG_LOAD,COG_CHKSUM,COG_RUNPRI,COG_RUNSEC,COG_BOOT,COG_BRK,LUT_LOAD,LUT_CHKSUM,LUT_RUNPRI,LUT_RUNSEC,LUT_BOOT,PUSH,BREAK,NEXT,MOVB,MOVBYTS,ADDS,SUBS,MOVH,MOVIFH,CMPS,CMPSX,JATN,JCT1,JCT2,JCT3,JSE1,JSE2,JSE3,JSE4,SERVICE,QDIV,QDIV2,QFRAC,QSQRT,QROTATE,QVECTOR,Rnd,qLog,qExp,HALT,BYE,SETQ,QLOG,QEXP,GETQX,GETQY,DJF,addbits,addpins,andbits,andpins,clkmode,clkfreq,cogid,cogstop,hubset,cnt,ctra,ctrb,dira,dirb,frqa,frqb,ina,inb,outa,outb,phsa,phsb,vcfg,vscl,bldregs,jreg,hreg,pc,calljmp,calljmp2,c0zx,wrzx,aczx,C1XZ,memory,proct,register,procd,procs,ctrreg,ctrpha,tabs,left,right,secst,sects,seccnt,if_nc_and_nz,if_nz_and_nc,if_A,if_NC_OR_NZ,if_NZ_OR_NC,if_NZ_And_NC,if_NC_AND_Z,if_C_AND_NC,if_C_AND_NZ,if_NZ_AND_C,if_NZ_AND_Z,if_Z_AND_NC,if_Z_AND_NZ,srcs,xorbits,xorpins,cvont,adrint,cvonj,cvofj,cvoi,insta,instb,dvint,dvloop,dvbyte,dvmode,cvon,Cntr,cvoa,cvos,fpcvon,fracbit,fracin,cvont0,cvont1,cvont2,fpinta,fptab,fpdac,fpadc,cvofc,fpasli,fpvsmt,dadv,imdg,mdgoffset,imdbc,ab,fppc,fpdst,fpsrc,fpd,fps,k,fpbnd,cvos1,fpiff,deltafs,dpin,dping,dpout,sysint,vsmt,vcmp,amp,TotalTime,oldnum,newnum,cvofa,Continuous,cvofr,Frqr,cogspd,fpsta,asump,vbt,ssmp,cvonz,curval,ssmth,up,down,rnum,rst,iof,smp,babool,ctrdat,rsth,always,never,if_c_and_z,if_c_or_z,clkdiv,databit,nrz,manchester"
            Dim Words As String()
            Words = f.Split(","c)

            ptrString = Marshal.AllocHGlobal(5000)
            GetReservedWords(rec, ptrString)

            ' The scan covers rec.SourceSize + 1 bytes, a length taken from the record rather than
            ' from the 5000-byte buffer.
            For i = 0 To rec.SourceSize
                a = Marshal.ReadByte(ptrString, 0 + i)
                If state = 0 AndAlso a > 0 Then

                    sb.Append(chr(a))
                ElseIf state = 0 Then


                    state = 1
                ElseIf state = 1 Then

                    sb.Append("Words[] = " & Words(a) & vbCrLf)
                    state = 0

                End If

            Next
            Marshal.FreeHGlobal(ptrString)
            Return sb.ToString
        Catch e As Exception
            Return e.Message
        End Try
    End Function

    ''' <summary>
    ''' Formats each field of rec on its own line: pointer fields are read back as ANSI strings and
    ''' the three byte arrays are dumped in hex through buffer2Str. Any exception, such as an array
    ''' that was never filled, returns "error " with its message.
    ''' </summary>
    Function printRec() As String

        Try

            Dim str As String
            Dim x As Int32

            str = "New record:" & Environment.NewLine
            str = str & "   Succeeded:    " & rec.Succeeded.ToString() & Environment.NewLine
            str = str & "   ErrorMsg:     " & Marshal.PtrToStringAnsi(rec.ErrorMsg) & Environment.NewLine
            str = str & "   DebugFlag:    " & rec.DebugFlag.ToString() & Environment.NewLine
            str = str & "   TargetModule: " & rec.TargetModule.ToString() & Environment.NewLine

            str = str & "   TargetStart:  " & rec.TargetStart.ToString() & Environment.NewLine
            For x = 0 To 6
                str = str & "   ProjectFiles[" & x.ToString() & "]:  " & Marshal.PtrToStringAnsi(rec.ProjectFiles(x)) & Environment.NewLine

            Next x
            For x = 0 To 6
                str = str & "   ProjectFilesStart[" & x.ToString() & "]:  " & rec.ProjectFilesStart(x).ToString() & Environment.NewLine

            Next x

            str = str & "   Port:         " & Marshal.PtrToStringAnsi(rec.Port) & Environment.NewLine
            str = str & "   PortStart:    " & rec.PortStart.ToString() & Environment.NewLine
            str = str & "   LangVersion:  " & rec.LanguageVersion.ToString() & Environment.NewLine
            str = str & "   LangStart:    " & rec.LanguageStart.ToString() & Environment.NewLine
            str = str & "   SourceSize:   " & rec.SourceSize.ToString() & Environment.NewLine
            str = str & "   ErrorStart:   " & rec.ErrorStart.ToString() & Environment.NewLine
            str = str & "   ErrorLength:  " & rec.ErrorLength.ToString() & Environment.NewLine


            For x = 0 To 3
                str = str & "   VarCounts[" & x.ToString() & "]:  " & rec.VarCounts(x).ToString() & Environment.NewLine

            Next x
            str = str & "   Packet Count: " & rec.PacketCount.ToString() & Environment.NewLine


            str = str & "           EEPROM:"
            str = str & buffer2Str(rec.EEPROM, 2047)
            str = str & "EEPROMFlags: "
            str = str & buffer2Str(rec.EEPROMFlags, 2047)


            str = str & ControlChars.CrLf & "   PacketBuffer:"
            str = str & buffer2Str(rec.PacketBuffer, 2303)


            Return str
        Catch e As Exception
            Return "error " & e.Message
        End Try
    End Function
    ''' <summary>
    ''' len is the last index, not a count, so len 33 prints 34 bytes and len -1 gives an empty
    ''' string. Each byte is two hex digits and a space. An extra space comes before every 8th byte
    ''' and a line break before every 32nd, index 0 included.
    ''' </summary>
    Function buffer2Str(ByVal c As Byte(), ByVal len As Int32) As String
        Dim str As String
        Dim x As Int32

        str = String.Empty
        For x = 0 To len
            If x Mod 8 = 0 Then
                str = str & " "
            End If

            If x Mod 32 = 0 Then
                str = str & Environment.NewLine
            End If

            str = str & c(x).ToString("X2") & " "

        Next x

        Return str


    End Function

    ''' <summary>
    ''' Runs only the .dll alignment test, with no .so fallback, and returns the dumped record or
    ''' the failure message.
    ''' </summary>
    Function TestRecAlign() As String
        Try


            TestRecAlignment(rec)
            Return printRec()

        Catch e As Exception
            Return "Fail: " & e.Message
        End Try
    End Function

    ''' <summary>
    ''' Library version number as text, or the exception message when the .dll call fails.
    ''' </summary>
    Public ReadOnly Property Version() As String
        Get
            Try
                Return DllVersion().ToString

            Catch e As Exception
                Return e.Message

            End Try
        End Get
    End Property
End Class
