' Plain stand-in for a Propeller board running the program's streaming firmware, written from the
' program's protocol code: the ROM loader side of PropellerC.doReset/loadimg and the board side of the
' Conduit2 link in conduit2C.vb. It talks raw bytes on stdin/stdout (run it behind a pseudo-terminal:
' socat pty,raw,echo=0,link=/tmp/vpsim EXEC:"mono stubs/SimBoard/bin/Debug/net48/SimBoard.exe") and
' logs to stderr. It keeps the image it is given in its hub memory but does not run the Spin code: its
' variables count up, follow a slow wave, or change only when the host writes them. A debugged
' program that stops sends its hub memory.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Threading

''' <summary>
''' One slot of the data packet (conduit2C.parseConfig and bud): its type (1 variable block, 4 debugger
''' stack and line, 0 text or picture), its length and its hub address. The packet carries the slot's
''' bytes; a slot that sends something other than hub memory overrides Data.
''' </summary>
Public Class Slot
	Public type, len, addr As Integer
	Public Sub New(t As Integer, l As Integer, a As Integer)
		type = t : len = l : addr = a
	End Sub
	Public Overridable Function Data(hub() As Byte) As Byte()
		Dim r(len - 1) As Byte
		Buffer.BlockCopy(hub, addr, r, 0, len)
		Return r
	End Function
End Class

Module SimBoard
	Private Class ResetEx : Inherits Exception : End Class

	Private Const version As Integer = 1
	Private Const propclk As Integer = 80000000
	' The variable block's longs as the host's channels (cfgC "vars"); count and adc change by
	' themselves, led only when written. adc stays below $5B00: behind a read reply its second byte
	' is where findPacket looks for a packet end.
	Private Const vars As String = "count,adc(unit=mV,min=0,max=3300),led"
	Private Const nvars As Integer = 3
	' The six configuration strings of the config frame; lines split at CR.
	Private ReadOnly cfglines() As String = {"vars:" & vars, "startview:main", "", "", "", ""}
	' Status word of the config frame (a video slot's frame format).
	Private status As Integer

	Private ReadOnly q As New Queue(Of Byte)
	Private resetPending, eof As Boolean
	Private ReadOnly pattern(249) As Byte, reply(257) As Byte
	Private ReadOnly outp As Stream = Console.OpenStandardOutput()
	Private ReadOnly ob As New MemoryStream
	Private ReadOnly hub(32767) As Byte
	Private img(), eeprom(), cfgframe() As Byte
	Private ReadOnly slots As New List(Of Slot)
	Private ReadOnly termOut As New Queue(Of Byte)
	Private ReadOnly fr As New List(Of Byte)
	Private varptr, t0 As Integer
	Private streaming As Boolean

	Sub Main()
		' The host's LFSR (PropellerC.doReset): it sends bits 0-249 and expects 250-499 back.
		Dim lfsr As Byte = 80, bits(499) As Byte
		For i As Integer = 0 To 499
			bits(i) = lfsr And 1
			lfsr = ((lfsr << 1) And &HFE) Or ((lfsr >> 7) Xor (lfsr >> 5) Xor (lfsr >> 4) Xor (lfsr >> 1)) And &H1
		Next
		For i As Integer = 0 To 249
			pattern(i) = bits(i) Or &HFE
			reply(i) = bits(i + 250) Or &HFE
		Next
		For i As Integer = 0 To 7
			reply(250 + i) = If(((version >> i) And 1) = 1, &HFF, &HFE)
		Next
		Dim rd As New Thread(AddressOf readloop) With {.IsBackground = True}
		rd.Start()
		log("on; waiting for a reset handshake")
		Dim state As Integer = 0
		Do
			Try
				Select Case state
					Case 0 : state = idle()
					Case 1 : state = handshake()
					Case 2 : state = loader()
					Case Else : state = firmware()
				End Select
			Catch ex As ResetEx
				state = 1
			End Try
		Loop
	End Sub

	Private Sub log(s As String)
		Console.Error.WriteLine("simboard: " & s)
	End Sub

	' Reads stdin into the queue. A pty carries no DTR, so a reset is seen by its bytes: 0xF9 and the
	' 250 pattern bytes, at any time; the queue is then cleared and the running state broken off.
	Private Sub readloop()
		Dim inp As Stream = Console.OpenStandardInput(), buf(4095) As Byte, m As Integer
		Try
			Do
				Dim n As Integer = inp.Read(buf, 0, buf.Length)
				If n <= 0 Then Exit Do
				SyncLock q
					For i As Integer = 0 To n - 1
						Dim c As Byte = buf(i)
						If m > 0 AndAlso c = pattern(m - 1) Then
							m += 1
							If m = 251 Then m = 0 : resetPending = True : q.Clear() : Continue For
						Else
							m = If(c = &HF9, 1, 0)
						End If
						q.Enqueue(c)
					Next
					Monitor.PulseAll(q)
				End SyncLock
			Loop
		Catch ex As IOException
		End Try
		SyncLock q
			eof = True
			Monitor.PulseAll(q)
		End SyncLock
	End Sub

	' The next byte from the host, or -1 after ms milliseconds (ms < 0 waits for ever). Pending output
	' goes out before it waits. At the end of the input the board goes off.
	Private Function getb(Optional ms As Integer = -1) As Integer
		Dim t As Integer = Environment.TickCount
		Do
			SyncLock q
				If resetPending Then resetPending = False : Throw New ResetEx
				If q.Count > 0 Then Return q.Dequeue()
				If eof Then log("input closed; off") : Environment.Exit(0)
			End SyncLock
			flushOut()
			SyncLock q
				If q.Count = 0 AndAlso Not resetPending AndAlso Not eof Then
					Dim left As Integer = If(ms < 0, Timeout.Infinite, ms - (Environment.TickCount - t))
					If ms >= 0 AndAlso left <= 0 Then Return -1
					Monitor.Wait(q, left)
				End If
			End SyncLock
		Loop
	End Function

	Private Sub flushOut()
		If ob.Length = 0 Then Return
		Try
			outp.Write(ob.GetBuffer(), 0, CInt(ob.Length))
			outp.Flush()
		Catch ex As IOException
			log("output closed; off") : Environment.Exit(0)
		End Try
		ob.SetLength(0)
	End Sub

	Private Sub put(ParamArray b() As Byte)
		ob.Write(b, 0, b.Length)
	End Sub

	' Halted (no program, or after a failed load): only a reset does something.
	Private Function idle() As Integer
		Do
			getb()
		Loop
		Return 0
	End Function

	' After the reset pattern come 258 0xF9 bytes, each clocking out one reply byte: the LFSR's next
	' 250 bits, then the version, least significant bit first (0xFF = 1).
	Private Function handshake() As Integer
		ob.SetLength(0)
		For i As Integer = 0 To 257
			If getb(500) <> &HF9 Then log("reset handshake broken off at byte " & i) : Return 0
			ob.WriteByte(reply(i))
		Next
		flushOut()
		log("reset handshake answered, version " & version)
		Return 2
	End Function

	' One long as PropellerC.wrLong sends it: ten bytes of three bits (bits 0, 3, 6 over 0x92) and a
	' last byte of two over 0xF2. -1 when nothing came in ms, -2 for a byte of another form.
	Private Function rxLong(ms As Integer) As Long
		Dim v As Long
		For i As Integer = 0 To 10
			Dim c As Integer = getb(ms)
			If c < 0 Then Return -1
			If (c And If(i = 10, &HF6, &HB6)) <> If(i = 10, &HF2, &H92) Then Return -2
			Dim b As Long = (c And 1) Or ((c >> 2) And 2) Or If(i = 10, 0, (c >> 4) And 4)
			v = v Or (b << (3 * i))
		Next
		Return v
	End Function

	' The ROM loader after the handshake: a command long (1 load to RAM and run, 3 also program the
	' EEPROM), the image length in longs, the image longs and 0xF9. Each 0xF9 the host then polls with
	' is answered 0xFE (checksum good) or 0xFF: once for RAM, three times (checksum, programmed,
	' verified) for EEPROM. Without a command the chip boots from its EEPROM.
	Private Function loader() As Integer
		Dim cmd As Long = rxLong(2000)
		If cmd = -1 Then
			log("no load command: boots " & If(eeprom Is Nothing, "nothing, the EEPROM is empty", "the EEPROM image"))
			img = eeprom
			Return If(img Is Nothing, 0, 3)
		End If
		Dim n As Long = rxLong(1000)
		If (cmd <> 1 AndAlso cmd <> 3) OrElse n < 4 OrElse n > 8192 Then
			log("bad load start: command " & cmd & ", length " & n)
			Return 0
		End If
		Dim im(CInt(n) * 4 - 1) As Byte
		For i As Integer = 0 To CInt(n) - 1
			Dim v As Long = rxLong(1000)
			If v < 0 Then log("image broken off at long " & i) : Return 0
			BitConverter.GetBytes(CUInt(v)).CopyTo(im, i * 4)
		Next
		' The 0xF9 right after the image is not answered: the host drops what comes in meanwhile
		' and polls afresh.
		If getb(1000) <> &HF9 Then log("no 0xF9 after the image") : Return 0
		Dim sum As Integer
		For Each x As Byte In im
			sum += x
		Next
		' Byte sum 0 is the stand-in compiler's checksum; a Spin image with its two stack longs
		' ($FFF9FFFF, sum $EC) makes $14.
		Dim ok As Boolean = (sum And 255) = 0 OrElse ((sum + &HEC) And 255) = &H14
		For k As Integer = 1 To If(cmd = 3, 3, 1)
			If getb(30000) <> &HF9 Then log("no poll for acknowledge " & k) : Return 0
			put(If(ok, &HFE, &HFF))
			flushOut()
		Next
		log(String.Format("image loaded to {0}: {1} bytes, checksum {2}", If(cmd = 3, "RAM and EEPROM", "RAM"), im.Length, If(ok, "good", "bad")))
		If Not ok Then Return 0
		If cmd = 3 Then eeprom = im
		img = im
		Return 3
	End Function

	' The Conduit2 firmware running img: config frames every 50 ms until command 2, then a data
	' packet every 20 ms; the host's frames are taken in between.
	Private Function firmware() As Integer
		Array.Clear(hub, 0, hub.Length)
		Buffer.BlockCopy(img, 0, hub, 0, Math.Min(img.Length, hub.Length))
		' The variable block is the Spin program's VAR area at vbase (header word 8), zero at start.
		varptr = BitConverter.ToUInt16(img, 8)
		If varptr < 16 OrElse varptr + 4 * nvars > hub.Length Then varptr = &H100
		slots.Clear()
		slots.Add(New Slot(1, 4 * nvars, varptr))
		addVideo()
		addRobot()
		addDebugger()
		cfgframe = config()
		streaming = False : termOut.Clear() : fr.Clear()
		t0 = Environment.TickCount
		log(String.Format("firmware runs: clock {0}, variables {1} at ${2:X4}; config frames until command 2", BitConverter.ToInt32(img, 0), vars, varptr))
		Dim nextT As Integer = t0
		Do
			Dim wait As Integer = nextT - Environment.TickCount
			If wait <= 0 Then
				If streaming Then
					If Not dbgStep() Then stepVars()
					packet()
				Else
					put(cfgframe)
				End If
				flushOut()
				nextT = Environment.TickCount + If(streaming, 20, 50)
			Else
				Dim c As Integer = getb(wait)
				If c >= 0 AndAlso frame(c) Then Return conduitLoad()
			End If
		Loop
		Return 0
	End Function

	Private Function hubLong(a As Integer) As Integer
		Return BitConverter.ToInt32(hub, a)
	End Function
	Private Sub setHub(a As Integer, v As Integer)
		BitConverter.GetBytes(v).CopyTo(hub, a)
	End Sub

	' What the program does between packets: count counts packets, adc follows a 10 s wave in mV.
	Private Sub stepVars()
		setHub(varptr, hubLong(varptr) + 1)
		setHub(varptr + 4, CInt(1650 + 1650 * Math.Sin((Environment.TickCount - t0) * 2 * Math.PI / 10000)))
	End Sub

	' The config frame (conduit2C.parseConfig): 5A A5, int32 state (7, slot types in 3-bit fields
	' from bit 8), int32 status, int32 clock, six strings {int16 length, cp1252 text}, eight slots
	' {int16 length, int16 hub address}.
	Private Function config() As Byte()
		Dim f As New MemoryStream, w As New BinaryWriter(f)
		Dim st As Integer = 7
		For i As Integer = 0 To Math.Min(slots.Count, 4) - 1
			st = st Or (slots(i).type << (8 + 3 * i))
		Next
		w.Write(New Byte() {&H5A, &HA5})
		w.Write(st) : w.Write(status) : w.Write(propclk)
		For Each l As String In cfglines
			Dim t() As Byte = Encoding.GetEncoding(1252).GetBytes(l)
			w.Write(CShort(t.Length)) : w.Write(t)
		Next
		For i As Integer = 0 To 7
			w.Write(CShort(If(i < slots.Count, slots(i).len, 0)))
			w.Write(CShort(If(i < slots.Count, slots(i).addr, 0)))
		Next
		Dim r() As Byte = f.ToArray()
		' The host takes the next 5A A5 as the end of the config.
		For i As Integer = 2 To r.Length - 2
			If r(i) = &H5A AndAlso r(i + 1) = &HA5 Then log("config frame holds 5A A5 at " & i & "; the host will cut it there")
		Next
		Return r
	End Function

	' A data packet (conduit2C.findPacket and bud): 5B 1A, the slots' bytes in order (a 1A after
	' every 1024 of them), then A5 and one terminal byte when there is one.
	Private Sub packet()
		put(&H5B, &H1A)
		Dim n As Integer
		For Each s As Slot In slots
			For Each x As Byte In s.Data(hub)
				ob.WriteByte(x)
				n += 1
				If n Mod 1024 = 0 Then ob.WriteByte(&H1A)
			Next
		Next
		If dbgDump Then
			' A stop of the debugger sends the hub memory after the packet that reports it
			' (conduit2C.bud and onReceive's iomode 5): AC and a byte the host skips, then 32 blocks
			' of 1024 bytes, each followed by one byte. A terminal byte waits for the next packet.
			dbgDump = False
			put(&HAC, 0)
			For i As Integer = 0 To 31
				ob.Write(hub, i * 1024, 1024)
				ob.WriteByte(0)
			Next
		ElseIf termOut.Count > 0 Then
			put(&HA5, termOut.Dequeue())
		End If
	End Sub

	Private Function headOk() As Boolean
		For i As Integer = 0 To Math.Min(fr.Count, 3) - 1
			If fr(i) <> If(i = 2, &HAA, 0) Then Return False
		Next
		Return True
	End Function

	' Takes one byte of the host's frames (conduit2C Sendcmd, Sendterm, Send, Read), all starting
	' 00 00 AA: command cc 14; terminal 0A 01 00 ch 14; write 0B aL aH v0-v3 14; read 0C aL aH.
	' True when command 1 asks for load mode.
	Private Function frame(c As Integer) As Boolean
		fr.Add(CByte(c))
		While fr.Count > 0 AndAlso Not headOk()
			fr.RemoveAt(0)
		End While
		If fr.Count < 4 Then Return False
		Dim need As Integer = If(fr(3) = 10, 8, If(fr(3) = 11, 11, If(fr(3) = 12, 6, 5)))
		If fr.Count < need Then Return False
		Dim f() As Byte = fr.ToArray()
		fr.Clear()
		If f(3) <> 12 AndAlso f(need - 1) <> &H14 Then log("frame without its 14 end: " & BitConverter.ToString(f)) : Return False
		Dim addr As Integer = If(need < 6, 0, f(4) Or (CInt(f(5)) << 8))
		Select Case f(3)
			Case 11
				If addr > hub.Length - 4 Then log(String.Format("write to ${0:X4} is outside the hub", addr)) : Return False
				Buffer.BlockCopy(f, 6, hub, addr, 4)
				log(String.Format("write ${0:X4} = {1}", addr, hubLong(addr)))
				robotWrite(addr)
				If addr = dbgMail Then dbgGo()
			Case 12
				If Not streaming OrElse addr > hub.Length - 4 Then log(String.Format("read ${0:X4} not answered", addr)) : Return False
				' The reply is followed at once by a packet, whose head ends it for the host.
				put(&H5B, &H1A)
				ob.Write(hub, addr, 4)
				put(0)
				packet()
				flushOut()
				log(String.Format("read ${0:X4} = {1}", addr, hubLong(addr)))
			Case 10
				termOut.Enqueue(f(6))
				log("terminal byte " & f(6) & ", echoed")
			Case 1
				log("command 1: halt, load mode")
				put(&H2A)
				flushOut()
				Return True
			Case 2
				If Not streaming Then log("command 2: streaming")
				streaming = True
			Case 3
				log("command 3: scope frame request; this board has no scope")
			Case 4
				onContinue()
			Case Else
				log("unknown command " & f(3))
		End Select
		Return False
	End Function

	' Command 4 continues a program stopped at a breakpoint (debuglogic).
	Private Sub onContinue()
		log("command 4: continue")
		dbgGo()
	End Sub

	' Waits for the bytes s in a row.
	Private Sub seek(ParamArray s() As Byte)
		Dim m As Integer
		While m < s.Length
			Dim c As Integer = getb()
			m = If(c = s(m), m + 1, If(c = s(0), 1, 0))
		End While
	End Sub

	' Load mode after command 1 (conduit2C.doload; $2A already sent): 23 A5 5A, the size (low byte
	' first) and the image, answered $2A; then 23 21 restarts the firmware with that image.
	Private Function conduitLoad() As Integer
		seek(&H23, &HA5, &H5A)
		Dim lo As Integer = getb(1000), hi As Integer = getb(1000)
		Dim size As Integer = lo Or (hi << 8)
		If lo < 0 OrElse hi < 0 OrElse size < 16 OrElse size > hub.Length Then log("bad image size " & size) : Return 0
		Dim im(size - 1) As Byte
		For i As Integer = 0 To size - 1
			Dim c As Integer = getb(1000)
			If c < 0 Then log("image broken off at byte " & i) : Return 0
			im(i) = CByte(c)
		Next
		put(&H2A)
		flushOut()
		seek(&H23, &H21)
		log("image of " & size & " bytes taken; restart")
		img = im
		Return 3
	End Function

	' Video: a program whose source (the image carries it) sets the constant _tvformat to 7 or 8 gets
	' a frame broadcast after the variables, in a type 0 slot, its format in the config's status word.
	Private Sub addVideo()
		status = 0
		Dim m As RegularExpressions.Match = RegularExpressions.Regex.Match(Encoding.GetEncoding(1252).GetString(img), "\b_tvformat\s*=\s*(\d+)", RegularExpressions.RegexOptions.IgnoreCase)
		If Not m.Success Then Return
		Dim f As Integer = CInt(m.Groups(1).Value)
		If f <> 7 AndAlso f <> 8 Then log("_tvformat " & f & ": this board sends frames of format 7 or 8 only") : Return
		status = f
		slots.Add(New FrameSlot(f, hub.Length - 160 * 120))
		log("video: frames of format " & f & " (160 x 120) follow the variables")
	End Sub

	' Robot mailbox (propsimc in vpscope.vb): a program whose VAR area holds four longs more than the
	' variables runs as a robot. The first is the mailbox, a variable named as propsimc looks it up
	' (strtab key -1827566858); the robot commands write their three arguments to the longs after it,
	' then the command. The board takes a command as it is written: it logs it and clears the mailbox.
	Private Const mailbox As String = "-1827566858"
	Private ReadOnly robotcmds() As String = {"", "move", "servo", "", "", "", "", "colour", "sound", "motors", "turn", "cruise"}
	Private robot As Boolean

	Private Sub addRobot()
		robot = BitConverter.ToUInt16(img, 10) - 8 - varptr >= 4 * (nvars + 4)
		cfglines(0) = "vars:" & vars & If(robot, "," & mailbox, "")
		If robot Then slots(0) = New Slot(1, 4 * (nvars + 1), varptr) : log("robot: mailbox at $" & (varptr + 4 * nvars).ToString("X4"))
	End Sub

	Private Sub robotWrite(addr As Integer)
		Dim c As Integer = hubLong(addr)
		If Not robot OrElse addr <> varptr + 4 * nvars OrElse c = 0 Then Return
		log(String.Format("robot {0} {1}, {2}, {3}", If(c > 0 AndAlso c < robotcmds.Length AndAlso robotcmds(c) > "", robotcmds(c), "command " & c), hubLong(addr + 4), hubLong(addr + 8), hubLong(addr + 12)))
		setHub(addr, 0)
	End Sub

	' Debugger (debuglogic): a program compiled with the instrumenter's debug lines runs here one
	' statement a packet. Its methods are the PUB and PRI lines followed by a "long DbugIP_" line; a
	' statement where it can stop comes after a "send_n(DbugH_1, ...)" line and three
	' "Dbug.report_row(...)" lines, row being its line in the editor. A statement that names one of
	' the methods enters it, the end of a method returns, and the end of the first method goes back
	' to its first repeat. A stack slot (type 4) sends the methods in progress (index + 1 a byte,
	' outermost first) and the line where the program stands, 0 while it runs. Its address is the
	' mailbox the host writes: +4 the breakpoint line, +8 the command (0 run, else stop at the next
	' statement of a method whose bit 1 << index is set); a write to +0, or command 4, hands the
	' command to a stopped program.
	Private Class DbgPoint
		Public row, calls As Integer
		Public text As String
	End Class
	Private Class DbgSlot : Inherits Slot
		Public Sub New(a As Integer)
			MyBase.New(4, 24, a)
		End Sub
		Public Overrides Function Data(hub() As Byte) As Byte()
			Dim r(23) As Byte
			For i As Integer = 0 To Math.Min(dbgStack.Count, 20) - 1
				r(i) = CByte(dbgStack(i)(0) + 1)
			Next
			If dbgStopped Then BitConverter.GetBytes(dbgAt().row).CopyTo(r, 20)
			Return r
		End Function
	End Class
	Private ReadOnly dbgPoints As New List(Of List(Of DbgPoint)), dbgLoop As New List(Of Integer)
	' The methods in progress, each {method, its next statement}.
	Private ReadOnly dbgStack As New List(Of Integer())
	Private dbgMail As Integer, dbgStopped, dbgDump As Boolean

	Private Sub addDebugger()
		dbgPoints.Clear() : dbgLoop.Clear() : dbgStack.Clear() : dbgStopped = False : dbgDump = False
		Dim names As New List(Of String), bk As Integer, cur As Integer = -1
		Dim ln() As String = Encoding.GetEncoding(1252).GetString(img, 16, Math.Max(0, Math.Min(varptr, img.Length) - 16)).Split(ChrW(13))
		For i As Integer = 0 To ln.Length - 1
			Dim m As RegularExpressions.Match = RegularExpressions.Regex.Match(ln(i), "^(PUB|PRI|CON|VAR|OBJ|DAT)\b\s*(\w*)", RegularExpressions.RegexOptions.IgnoreCase)
			If m.Success Then
				cur = -1
				If m.Groups(1).Value.ToUpper.StartsWith("P") AndAlso i + 1 < ln.Length AndAlso ln(i + 1).Contains("DbugIP_") Then
					names.Add(m.Groups(2).Value) : dbgPoints.Add(New List(Of DbgPoint)) : dbgLoop.Add(-1) : cur = names.Count - 1
				End If
			ElseIf cur >= 0 AndAlso ln(i).StartsWith("send_") AndAlso ln(i).Contains("(DbugH_1,") AndAlso i + 4 < ln.Length Then
				m = RegularExpressions.Regex.Match(ln(i + 1), "^Dbug\.report_(\d+)\(")
				If m.Success Then dbgPoints(cur).Add(New DbgPoint With {.row = CInt(m.Groups(1).Value), .text = ln(i + 4), .calls = -1}) : i += 3
			ElseIf cur >= 0 AndAlso dbgLoop(cur) < 0 AndAlso RegularExpressions.Regex.IsMatch(ln(i), "^repeat\b", RegularExpressions.RegexOptions.IgnoreCase) Then
				dbgLoop(cur) = dbgPoints(cur).Count
			Else
				m = RegularExpressions.Regex.Match(ln(i), "^DbugIP_\d+\[0\]\s*:=\s*(\d+)")
				If m.Success Then bk = CInt(m.Groups(1).Value)
			End If
		Next
		If dbgPoints.Count = 0 OrElse dbgPoints(0).Count = 0 Then dbgPoints.Clear() : Return
		For Each f As List(Of DbgPoint) In dbgPoints
			For Each p As DbgPoint In f
				For j As Integer = 0 To names.Count - 1
					If dbgPoints(j).Count > 0 AndAlso RegularExpressions.Regex.IsMatch(p.text, "(?<![\w.])" & names(j) & "\b", RegularExpressions.RegexOptions.IgnoreCase) Then p.calls = j : Exit For
				Next
			Next
		Next
		' The mailbox lies after the variables, where the Spin stack would start (dbase).
		dbgMail = Math.Min(BitConverter.ToUInt16(img, 10), hub.Length - 12) And Not 3
		setHub(dbgMail + 4, bk)
		dbgStack.Add({0, 0})
		slots.Add(New DbgSlot(dbgMail))
		log(String.Format("debugger: methods {0}, mailbox at ${1:X4}, breakpoint line {2}", String.Join(", ", names), dbgMail, bk))
		dbgCheck()
	End Sub

	Private Function dbgAt() As DbgPoint
		Dim t() As Integer = dbgStack(dbgStack.Count - 1)
		Return dbgPoints(t(0))(t(1))
	End Function

	' The program stops before its next statement when the command has the method's bit or the
	' statement is on the breakpoint line.
	Private Sub dbgCheck()
		Dim f As Integer = dbgStack(dbgStack.Count - 1)(0), cmd As Integer = hubLong(dbgMail + 8), bk As Integer = hubLong(dbgMail + 4)
		dbgStopped = (f < 31 AndAlso ((cmd >> f) And 1) = 1) OrElse (bk <> 0 AndAlso bk = dbgAt().row)
		If dbgStopped Then log(String.Format("debugger: stopped at line {0}, method {1}, depth {2}", dbgAt().row, f, dbgStack.Count)) : dbgDump = True
	End Sub

	' Runs one statement unless the program is stopped; True while it stands (its variables then
	' stay as they are). No debugged program: False.
	Private Function dbgStep() As Boolean
		If dbgPoints.Count = 0 Then Return False
		If dbgStopped Then Return True
		Dim p As DbgPoint = dbgAt()
		dbgStack(dbgStack.Count - 1)(1) += 1
		If p.calls >= 0 AndAlso dbgStack.Count < 20 Then dbgStack.Add({p.calls, 0})
		Do
			Dim t() As Integer = dbgStack(dbgStack.Count - 1)
			If t(1) < dbgPoints(t(0)).Count Then Exit Do
			If dbgStack.Count = 1 Then t(1) = If(dbgLoop(0) < 0 OrElse dbgLoop(0) >= dbgPoints(0).Count, 0, dbgLoop(0)) : Exit Do
			dbgStack.RemoveAt(dbgStack.Count - 1)
		Loop
		dbgCheck()
		Return False
	End Function

	' The host hands over the command: a stopped program goes on with its statement.
	Private Sub dbgGo()
		If dbgPoints.Count = 0 Then Return
		log(String.Format("debugger: go, command {0}, breakpoint line {1}", hubLong(dbgMail + 8), hubLong(dbgMail + 4)))
		dbgStopped = False
	End Sub
End Module

''' <summary>
''' The board's camera frame as OpenCVBgnd.dokyeFrame reads it: 160 x 120, one byte a pixel, in
''' format 7 bits 7-6 red, 5-4 green, 3-2 blue, in format 8 a grey level. The picture: eight colour
''' bars over a grey ramp, and a white square crossing them once every 4 s.
''' </summary>
Public Class FrameSlot
	Inherits Slot
	Private ReadOnly fmt As Integer
	' The bars as red, green, blue pairs (rrggbb): red, yellow, green, aqua, blue, purple, white, black.
	Private Shared ReadOnly bars() As Integer = {&H30, &H3C, &HC, &HF, &H3, &H22, &H3F, 0}
	Public Sub New(f As Integer, a As Integer)
		MyBase.New(0, 160 * 120, a)
		fmt = f
	End Sub
	Public Overrides Function Data(hub() As Byte) As Byte()
		Dim r(len - 1) As Byte, sx As Integer = ((Environment.TickCount And Integer.MaxValue) \ 25) Mod 160
		For y As Integer = 0 To 119
			For x As Integer = 0 To 159
				Dim c As Integer = If(y < 60, bars(x \ 20), (x \ 40) * &H15)
				If x >= sx AndAlso x < sx + 16 AndAlso y >= 52 AndAlso y < 68 Then c = &H3F
				If fmt = 7 Then
					r(y * 160 + x) = CByte(c << 2)
				Else
					r(y * 160 + x) = CByte((77 * (c >> 4) + 150 * ((c >> 2) And 3) + 29 * (c And 3)) * 85 \ 256)
				End If
			Next
		Next
		Return r
	End Function
End Class
