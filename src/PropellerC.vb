' Builds a binary image and downloads it to a chip over a serial port. compile has three routes:
' it passes a ready .binary file through, hands a .c file to cPropGCC, or runs the Homespun
' compiler on anything else and parses its error text or listing. In every case it leaves the
' image path in cbinary, which loadimg, img2string, img2file and rmcompile then use. loadimg
' encodes the image with wrLong and resets the chip with doReset. It then streams the bytes in
' paced chunks and finishes with one or more handshake calls.
Imports System.IO
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Imports vpwidget


Public Class PropellerC 
	Inherits compilerC
	Private strDocs As String
	''' <summary>
	''' Set by compile for .c sources; loadimg uses it once and then clears it, so the next load
	''' takes the serial path.
	''' </summary>
	Private gcc as cPropGCC
	''' <summary>
	''' Sum of every byte emitted by wrLong, reset at the start of each encoded load.
	''' </summary>
	Private cksum As Integer
	Public Shared text as string = ""
	Public Sub New()
		whenshown = ""
		ext = ""
		livedit = ext
		id = 1
		doconfig = True
		haslivevalues = True
		initvar = ""
	End Sub
	''' <summary>
	''' Control variables follow the variable block at 4 bytes each; e.g. varptr 100, varlen 20, n 2
	''' gives 128.
	''' </summary>
	Public Overrides Function controlvaraddr(ByVal n As Integer) As Integer
		return cfg.varptr + cfg.varlen + (n * 4)
	End Function
	Public Overrides Function getrunner() As runC
		Return New propsimc
	End Function
	Public Overrides Function loadimg(ByVal md As Integer) As Boolean
		If gcc IsNot Nothing Then
			gcc.load()
			gcc = Nothing
			Return True
		End If
		d.lresult.logm("in PropellerC.loadimg")
		' Mode 1 sends the file bytes unencoded through d.com.doload.
		If md = 1 Then
			Dim byt() As Byte = File.ReadAllBytes(cbinary)
			Return d.com.doload(byt, 0)
		End If
		rslt = String.Empty
		Dim b(33000) As Byte	'work buffer for image
		Dim barr(330000) As Byte 'this is already a bytes string for transmission
		Dim sz As Integer
		Try
			If Not File.Exists(cbinary) Then
				d.lresult.build = "can not load file: " & cbinary
				Return False
			End If
			Dim fs As New FileStream(cbinary, FileMode.Open, FileAccess.Read)
			sz = fs.Read(b, 0, CInt(fs.Length))
			fs.Close()
		Catch ex As Exception
			Return False
		End Try
		Dim barx As Integer
		cksum = 0
		' The first encoded long is 3 when d.toEEPROM is set, otherwise 1; the second is the image
		' length in longs, e.g. 100 bytes gives 25.
		wrLong(If(d.toEEPROM ,(If(extd.mode = 2, 3 , 3)) ,1), barr, barx)
		wrLong(CUInt(sz / 4), barr, barx)
		Dim i As Integer
		' Each 4 bytes of the image become one long of 11 encoded bytes.
		For i = 0 To sz - 1 Step 4
			Dim dw As UInt32 = BitConverter.ToUInt32(b, i)
			wrLong(dw, barr, barx)
		Next
		' barx is not advanced past this final byte, which is why nb is barx + 1.
		barr(barx) = 249
		' doReset writes the chip version into rslt; restoring the saved value keeps that text out
		' of this method's result.
		Dim sv As String = rslt
		If Not doReset() Then Return False
		rslt = sv
		d.lresult.logm("load image length=" & sz & " len=" & barx)
		Dim chunk As Integer = 500
		Dim pos As Integer = 0
		Dim nb As Integer = barx + 1
		Dim sw As Stopwatch = New Stopwatch
		sw.Start()
		Dim tim As Integer
		' Progress is measured against a total four times larger when writing to EEPROM.
		Dim barl As Integer =If(d.toEEPROM ,barx * 4, barx)
		While True
			' Each 500-byte chunk is paced to about 45 ms, with the sleep clamped to 1..55 ms; a
			' 10 ms write sleeps 35 ms, and a 50 ms write sleeps 1 ms.
			If nb > chunk Then
				ProgressD.upd("Load Progress", ((-pos) * 100) \ barl)
				If extd.stresult > 0 Then Return False
				Dim ms As Integer = CInt(sw.ElapsedMilliseconds)
				com._port.write(barr, pos, chunk)
				pos += chunk
				nb -= chunk
				tim = CInt(sw.ElapsedMilliseconds)
				Dim ela As Integer = tim - ms
				Dim sleep As Integer = Math.Max(1, Math.Min(55, 45 - ela))
				d.lresult.logm(String.Format("time for write={0}ms sleep={1}ms", ela, sleep))
				System.Threading.Thread.Sleep(sleep)
			Else
				com._port.write(barr, pos, nb)
				Exit While
			End If
		End While
		d.lresult.logm("done load : checksum=" & barx & " to be syncd with learn loader")
		' Input received during the download is dropped so handshake only sees bytes that arrive
		' afterwards.
		com._port.discardinbuffer()
		Dim ok As Boolean
		' A RAM load needs one handshake stage; an EEPROM load needs three in order, and it stops
		' at the first failure.
		If Not d.toEEPROM Then
			ok = handshake(50, "last stage in the load process")
		Else
			If Not handshake(1001, "sync EEProm programmer loader to the IDE") Then Return False
			If Not handshake(1001, "Variable Header Loaded") Then Return False
			ok = handshake(1001, "last stage in the load process")
		End If
		Return ok
	End Function
	''' <summary>
	''' Polls up to b+1 times at 25 ms intervals, reading every waiting byte and returning True on
	''' the first 254 or 255. After each poll without a match it writes one 249 byte. Returns False
	''' if extd.stresult goes positive or the polls run out. A failed write is only logged.
	''' </summary>
	Private Function handshake(ByVal b As Integer, ByVal c As String) As Boolean
		Dim got As Integer
		Dim c1 As Integer
		Dim eot() As Byte = New Byte(1) {}
		eot(0) = 249
		ProgressD.upd(c, 1)
		d.lresult.logm("start with low pws")
		Dim i As Integer
		For i = 0 To b
			ProgressD.upd(Nothing, 1)
			Thread.Sleep(25)
			If extd.stresult > 0 Then Return False
			Dim nb As Integer = com._port.bytestoread
			If nb > 0 Then
				c1 += nb
				For j As Integer = 0 To nb - 1
					got = com._port.readbyte()
					If got = 254 Or got = 255 Then
						d.lresult.logm("got 254 or 255 count =" & got & " i=" & i & " c1=" & c1)
						Return True
					End If
					d.lresult.logm("read=" & got & " i=" & i & " c1=" & c1)
				Next
			End If
			d.lresult.logm("send ack")
			Try
				com._port.write(eot, 0, 1)
			Catch ex As Exception
				d.lresult.logm("send ack" & ex.Message)
			End Try
			d.lresult.logm("after send ack")
		Next
		d.lresult.logm("didnt find handshake i=" & i & " c1=" & c1)
		Return False
	End Function
	''' <summary>
	''' Packs 32 bits into 11 bytes. Ten bytes each carry 3 bits at positions 0, 3 and 6 over
	''' &amp;H92, and the last carries 2 bits at positions 0 and 3 over &amp;HF2. For example, d=5
	''' gives &amp;HD3, then nine &amp;H92 bytes, then &amp;HF2. The parameter d hides the class
	''' member d here.
	''' </summary>
	Private Sub wrLong(ByVal d As UInt32, ByVal b() As Byte, ByRef sp As Integer)
		Dim i As Integer = 0
		Dim c As Byte
		While i <= 9
			c = &H92 Or (d And &H1) Or ((d And &H2) << 2) Or ((d And &H4) << 4)
			b(sp) = c
			cksum += c
			sp += 1
			d = d >> 3
			i += 1
		End While
		c = &HF2 Or (d And &H1) Or ((d And &H2) << 2)
		b(sp) = c
		cksum += c
		sp += 1
	End Sub
	Public Overrides Function doReset() As Boolean
		If com Is Nothing Then Throw New Exception("com is nothing")
		If com._port Is Nothing Then Throw New Exception("com.port is nothing")
		If Not com._port.isopen Then Throw New Exception("com port isnt open")
		rslt = String.Empty
		' Pulses DTR, then builds 500 bits from an 8-bit shift register seeded with 80. The first
		' 250 bits are sent, each ORed with &HFE, framed by &HF9 bytes to 509 bytes in all. The
		' reply's first 250 bytes must equal the next 250 bits.
		Dim lfsr As Byte = 80
		Dim b(500) As Byte
		Dim i As Integer, c1 As Byte
		Dim out(509) As Byte
		d.lresult.logm("performing reset")
		com._port.dtrenable = True
		System.Threading.Thread.Sleep(15)
		com._port.dtrenable = False
		System.Threading.Thread.Sleep(90)
		For i = 0 To 499
			Dim bit1 As Byte = (lfsr) And &H1
			b(i) = bit1
			' The new low bit is the XOR of bits 7, 5, 4 and 1.
			lfsr = ((lfsr << 1) And &HFE) Or ((lfsr >> 7) Xor (lfsr >> 5) Xor (lfsr >> 4) Xor (lfsr >> 1)) And &H1
		Next
		out(0) = &HF9
		For i = 0 To 250
			out(i + 1) = b(i) Or &HFE
		Next
		For i = 250 To 508
			out(i + 1) = &HF9
		Next
		com._port.discardinbuffer()
		If Not com._port.isopen Then Return False
		d.lresult.logm("write the sync")
		com._port.write(out, 0, 509)
		i = 0
		' Waits for 250 echo bytes plus 8 version bytes, giving up after six 60 ms sleeps or an
		' abort.
		While com._port.bytestoread < 258
			System.Threading.Thread.Sleep(60)
			i += 1
			If extd.stresult > 0 Or i > 5 Then Return False
		End While
		d.lresult.logm("read the sync back")
		com._port.read(out, 0, 258)
		For i = 0 To 249
			If (b(i + 250) Or &HFE) <> out(i) Then Return False
		Next
		Dim chipver As Integer
		' Version bits arrive least significant first, and an &HFF byte means 1; if only the first
		' of the eight is &HFF, chipver ends as 1.
		For i = 0 To 7
			chipver = chipver >> 1
			c1 = out(i + 250)
			If c1 = &HFF Then chipver = chipver Or &H80
		Next
		rslt = rslt & d.name & " version " & chipver & " found on " & d.portd.name
		d.lresult.logm(rslt)
		d.lresult.found = True
		Return True
	End Function
	Public Overrides Function getDocs() As Boolean
		rslt = strDocs
		Return True
	End Function
	''' <summary>
	''' Returns the first existing file in search order, or Nothing.
	''' </summary>
	Private Function isaFileh(ByVal paths As List(Of String), ByVal s As String) As String
		For Each si As String In paths
			Dim fname As String = Globals.pcmb(si, s)
			If File.Exists(fname) Then Return fname
		Next
		Return Nothing
	End Function
	Public Overrides Function compile(ByRef didcom As Boolean) As Boolean
		Dim txtresult As String
		Dim i As Integer, ds As String
		If fn.EndsWith(".binary") Then
			cbinary = fn
			Return True
		End If 'just prepare already compiled binary
		Dim filename As String = Path.GetFileName(fn)
		If fn.EndsWith(".c") Then
			gcc = New cPropGCC
			d.lresult.Compile = gcc.loadc(rslt, fn, d.lresult.dbgfile, cbinary)
			Return d.lresult.Compile.Error = String.Empty
		End If
		' The search list is rebuilt unless mode is 2; its first entry becomes the working
		' directory during compilation, and isaFileh searches in this order.
		If extd.mode <> 2 Then
			With extd.ldir
				.Clear()
				For i = 0 To extd.spinDirs.Length - 1
					ds = extd.spinDirs(i)
					If Directory.Exists(ds) Then
						.Add(ds)
					End If
				Next
				.Add(Globals.pcmb(extd.appdir, "bin") & Path.DirectorySeparatorChar)
				.Add(extd.dir & Path.DirectorySeparatorChar)
				.Add(extd.getdir(fn) & Path.DirectorySeparatorChar)
				.Add(extd.parallaxDir)
			End With
		End If
		' A fresh temporary name per compile keeps old output from being mistaken for new; the
		' listing sits beside it with .listing appended.
		cbinary = Path.GetTempPath & Guid.NewGuid.ToString & ".binary"
		Dim efl As String = cbinary & ".listing"
		Try
			If File.Exists(cbinary) Then File.Delete(cbinary)
			If File.Exists(efl) Then File.Delete(efl)
		Catch ex As Exception
		End Try
		Dim args As New List(Of String)
		args.Add(fn)
		args.AddRange(split("-I", " "))
		args.Add(cbinary)
		For Each s As String In extd.ldir
			args.Add("-I")
			args.Add(s)
		Next
		args.Add("-e")
		' The working directory is changed only for the compiler call and is then put back.
		Dim dir As String = Directory.GetCurrentDirectory()
		Directory.SetCurrentDirectory(extd.ldir(0))
		Tracer("compiling-", 0)
		Tracer("cbinary " & cbinary, 0)
		txtresult = Homespun.Blah.comp(args.ToArray)
		Tracer("compile result-" & txtresult, 0)
		Directory.SetCurrentDirectory(dir)
		d.lresult.Compile.Error = txtresult
		' Any compiler text counts as an error; groups 1 to 5 give file, line, column, length and
		' message.
		If txtresult > String.Empty Then
			Dim m As Match = Regex.Match(txtresult.Replace(vbCr, String.Empty), "")
			If m.Success Then
				With d.lresult
					ds = m.Groups(1).Value
					ds = isaFileh(extd.ldir, ds)
					If ds IsNot Nothing Then
						Dim bytx As Integer
						Dim liner As Integer = vali(m.Groups(2).Value)
						Dim linec As Integer = vali(m.Groups(3).Value)
						Dim linel As Integer = vali(m.Groups(4).Value)
						' A zero length still highlights 5 characters.
						linel = If(linel = 0, 5, linel)
						Dim lns() As String = File.ReadAllLines(ds)
						.Compile.Filename = ds
						For i = 0 To liner - 2
							bytx += lns(i).Length + 2
						Next
						bytx += linec
						.Compile.ByteStart = bytx
						.Compile.ByteLength = linel
						.Compile.line = liner - 1
						.Compile.Error = m.Groups(5).Value
						' Detail is every line after the first, or the whole text when it is a
						' single line.
						Dim detailSp() As String = split(txtresult, vbCrLf)
						If detailSp.Length > 1 Then
							For linel = 1 To detailSp.Length - 1
								.Compile.Detail &= detailSp(linel) & vbCrLf
							Next
						Else
							.Compile.Detail = txtresult
						End If
						' Gives the lines before, at and after the zero-based error line, leaving
						' blanks at file edges.
						.Compile.l1 = If(.Compile.line > 0 , lns(.Compile.line - 1), String.Empty)
						.Compile.l2 = lns(.Compile.line)
						.Compile.l3 = If(.Compile.line < lns.Length - 1 , lns(.Compile.line + 1), String.Empty)
					End If
				End With
			End If
		Else
			extd.spinObject = New TreeNode() 'is for the spin children
			Dim ln() As String = File.ReadAllLines(efl)
			Tracer("listing lines=" & ln.Length, 0)
			Dim listStart As Integer = 32767
			Dim x As Integer
			If ln.Length > 5 Then 'at least should have some code
				Dim m As Match
				Dim mstart, mstack, ssize As Integer
				For x = 3 To 5
					m = Regex.Match(ln(x), "")
					Select Case x
						Case 3 : mstart = currproc(m)
						Case 4 : mstack = currproc(m)
						Case 5 : ssize = currproc(m)
					End Select
				Next
				Tracer("got sizes", 0)
				extd.compileInfo = String.Format("Code ={0} bytes, Free in Cog = {1} bytes, Soft Stack = {2} bytes{3}", (mstack - mstart) \ 4, ((ssize - mstack) \ 4) - 2, ((listStart - ssize) \ 4) + 3, vbCrLf)
			Else
				extd.compileInfo = "compile error if some was expected object listing wasnt output for some reason."
			End If
			'find OBJ's in the listing
			For x = x To ln.Length - 2
				If ln(x).EndsWith("OBJ") Then
					Dim fn As String = ln(x + 1).Substring(2).Trim()
					x += 2
					Dim chd As New TreeNode(fn)
					chd.Name = isaFileh(extd.ldir, fn)
					extd.spinObject.Nodes.Add(chd) 'have a file now
				End If
			Next
		End If
		Tracer("cbinary image name : " & cbinary & (If(File.Exists(cbinary), " exists", " DOES NOT EXIST")), 0)
		didcom = True
		If File.Exists(efl) Then File.Delete(efl) 'cleanup
		If extd.mode = 0 Then
			a.mobjects.clr()
			a.mobjects.updt(extd.compileInfo & vbCrLf)
		End If
		' In debugC mode the result counts as success even after a compile error.
		If d.how = doS.debugC Then Return True
		Return d.lresult.Compile.Error = String.Empty
	End Function

	''' <summary>
	''' Group 1 is the low byte and group 2 the high byte, both in hex; "10" and "02" give 528.
	''' Returns 0 when there is no match or parsing fails.
	''' </summary>
	Private Function currproc(ByVal m As Match) As Integer
		Try
			If Not m.Success Then Return 0
			Dim x As UInt32 = Convert.ToUInt32(m.Groups(1).Value, 16)
			Dim y As UInt32 = Convert.ToUInt32(m.Groups(2).Value, 16)
			Return CInt((y << 8) + x)
		Catch
		End Try
		Return 0
	End Function
	Public Overrides Function rmcompile() As Boolean
		If File.Exists(cbinary) Then File.Delete(cbinary)
	End Function
	Public Overrides Function img2string() As Boolean
		Dim b() As Byte
		Dim fs As New FileStream(cbinary, FileMode.Open, FileAccess.Read)
		ReDim b(fs.Length - 1)
		fs.Read(b, 0, fs.Length)
		fs.Close()
		' The whole image is returned in rslt as Base64.
		rslt = Convert.ToBase64String(b)
		Return True
	End Function
	Public Overrides Function img2file() As Boolean
		' Moves the image to the path in rslt, so cbinary no longer points at a file.
		File.Move(cbinary, rslt)
		Return True
	End Function

End Class
