' Plain stand-in for the Homespun Spin compiler (Propeller), written from the program's call; it checks
' the source plainly and writes a small image and listing, it does not really compile Spin.
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Homespun

	Public Class Blah
		Private dirs As New List(Of String), seen As New List(Of String)
		Private objs As New List(Of String)
		Private settings As New Dictionary(Of String, String)
		Private body As New StringBuilder
		Private varBytes As Integer, pstart As Integer = -1
		' Where the check is: file, its lines and the line index, for the error text.
		Private cf As String, cl() As String = {}, cn As Integer

		Private Function bad(col As Integer, msg As String) As Exception
			Return New InvalidDataException(String.Format("{0}({1},{2}) Error : {3}", Path.GetFileName(cf), cn + 1, col + 1, msg) &
				vbCrLf & If(cn < cl.Length, cl(cn), ""))
		End Function

		' Compiles args(0); returns "" on success, else the first error.
		Public Shared Function comp(args() As String) As String
			Dim b As New Blah, output As String = Nothing, listing As Boolean
			For i As Integer = 1 To args.Length - 1
				If args(i) = "-e" Then listing = True
				If args(i) = "-I" AndAlso i + 1 < args.Length Then
					i += 1
					If args(i).EndsWith(".binary", StringComparison.OrdinalIgnoreCase) Then output = args(i) Else b.dirs.Add(args(i))
				End If
			Next
			Dim src As String = args(0)
			If output Is Nothing Then output = Path.ChangeExtension(src, ".binary")
			Try
				b.cf = src
				If Not File.Exists(src) Then Throw b.bad(0, "Cannot open source file")
				b.check(Path.GetFullPath(src), True)
				b.write(src, output, listing)
			Catch ex As InvalidDataException
				Return ex.Message
			End Try
			Return ""
		End Function

		Private Sub check(file As String, top As Boolean)
			seen.Add(file)
			Dim lines() As String = IO.File.ReadAllLines(file)
			Dim block As String = "CON", depth, pubs As Integer
			For n As Integer = 0 To lines.Length - 1
				cf = file : cl = lines : cn = n
				Dim code As String = scan(lines(n), depth)
				If code.Trim() = "" Then Continue For
				Dim m As Match = Regex.Match(code, "^[A-Za-z_]\w*")
				Dim t As String = code
				If m.Success AndAlso "CON VAR OBJ PUB PRI DAT".Split().Contains(m.Value.ToUpper()) Then
					block = m.Value.ToUpper()
					t = code.Substring(3)
					If block = "PUB" Or block = "PRI" Then
						If Not Regex.IsMatch(t, "^\s+[A-Za-z_]") Then Throw bad(3, "Expected a method name")
						If block = "PUB" Then pubs += 1
						If top AndAlso pubs = 1 AndAlso pstart < 0 Then pstart = body.Length
					End If
				ElseIf Regex.IsMatch(code, "^\s+(pub|pri|con|var|obj|dat)(\s+[a-z_]|\s*$)", RegexOptions.IgnoreCase) Then
					Throw bad(code.IndexOf(code.Trim()), "Block keyword must start in column 1")
				End If
				body.Append(code.Trim()).Append(vbCr)
				Dim col As Integer = code.Length - t.TrimStart().Length
				If t.Trim() = "" Then Continue For
				Select Case block
					Case "CON"
						For Each c As Match In Regex.Matches(t, "(_clkfreq|_xinfreq|_clkmode)\s*=\s*([^,]+)", RegexOptions.IgnoreCase)
							If top Then settings(c.Groups(1).Value.ToLower()) = c.Groups(2).Value.Trim().ToLower()
						Next
					Case "VAR"
						Dim v As Match = Regex.Match(t, "^\s*(byte|word|long)\b(.*)$", RegexOptions.IgnoreCase)
						If Not v.Success Then Throw bad(col, "Expected BYTE, WORD or LONG")
						Dim size As Integer = Array.IndexOf({"byte", "word", "", "long"}, v.Groups(1).Value.ToLower()) + 1
						For Each item As String In v.Groups(2).Value.Split(","c)
							Dim cnt As Match = Regex.Match(item, "\[\s*(\d+)\s*\]")
							varBytes += size * If(cnt.Success, CInt(cnt.Groups(1).Value), 1)
						Next
					Case "OBJ"
						Dim o As Match = Regex.Match(t, "^\s*[A-Za-z_]\w*\s*(\[[^\]]*\])?\s*:\s*""([^""]+)""\s*$")
						If Not o.Success Then Throw bad(col, "Expected an object: name : ""file""")
						Dim name As String = o.Groups(2).Value
						If Path.GetExtension(name) = "" Then name &= ".spin"
						Dim child As String = {Path.GetDirectoryName(file)}.Concat(dirs).Select(Function(d) Path.GetFullPath(Path.Combine(d, name))).FirstOrDefault(Function(f) IO.File.Exists(f))
						If child Is Nothing Then Throw bad(code.Length - t.Length + o.Groups(2).Index - 1, "Cannot find object file " & name)
						If top Then objs.Add(name)
						If Not seen.Contains(child) Then check(child, False)
				End Select
			Next
			cf = file : cl = lines : cn = 0
			If pubs = 0 Then Throw bad(0, "No PUB routines found")
		End Sub

		' The code of line n without comments; checks its strings and brackets.
		Private Function scan(line As String, ByRef depth As Integer) As String
			Dim code As New StringBuilder, open As New Stack(Of Integer)
			Dim i As Integer = 0
			While i < line.Length
				Dim c As Char = line(i)
				If depth > 0 Or c = "{"c Then
					depth += If(c = "{"c, 1, If(c = "}"c, -1, 0))
					c = " "c
				ElseIf c = "'"c Then
					Exit While
				ElseIf c = """"c Then
					Dim j As Integer = line.IndexOf(""""c, i + 1)
					If j < 0 Then Throw bad(i, "Unterminated string")
					code.Append(line, i, j - i)
					i = j
				ElseIf c = "("c Or c = "["c Then
					open.Push(i)
				ElseIf (c = ")"c Or c = "]"c) AndAlso (open.Count = 0 OrElse line(open.Pop()) <> If(c = ")"c, "("c, "["c)) Then
					Throw bad(i, "Unbalanced '" & c & "'")
				End If
				code.Append(c)
				i += 1
			End While
			If open.Count > 0 Then Throw bad(open.Peek(), "Missing '" & If(line(open.Peek()) = "("c, ")", "]") & "'")
			Return code.ToString()
		End Function

		Private Function number(key As String) As Long
			Dim v As Long = -1
			If settings.ContainsKey(key) Then Long.TryParse(settings(key).Replace("_", ""), v)
			Return v
		End Function

		Private Sub write(src As String, output As String, listing As Boolean)
			Dim clk As Long = 12000000, xin As Long = number("_xinfreq")
			Dim cm As String = If(settings.ContainsKey("_clkmode"), settings("_clkmode"), "")
			Dim k As Integer = Array.IndexOf({"rcslow", "xinput", "xtal1", "xtal2", "xtal3"}, Regex.Match(cm, "rcslow|xinput|xtal\d").Value)
			Dim pll As Match = Regex.Match(cm, "pll(1|2|4|8|16)x")
			Dim mul As Integer = If(pll.Success, CInt(pll.Groups(1).Value), 1)
			' Clock mode bits: PLL enable $40, oscillator $20 plus gain, then the clock select.
			Dim mode As Integer = If(k > 0, &H18 + 8 * k, k + 1)
			If pll.Success Then mode = mode Or &H40 Or (3 + CInt(Math.Log(mul, 2))) Else If k > 0 Then mode = mode Or 2
			If k > 0 AndAlso xin > 0 Then clk = xin * mul
			If number("_clkfreq") > 0 Then clk = number("_clkfreq")
			' The image: a 16-byte header, then the code text of every object, padded to longs.
			Dim code() As Byte = Encoding.ASCII.GetBytes(body.ToString())
			Dim vbase As Integer = 16 + ((code.Length + 3) And Not 3)
			Dim dbase As Integer = vbase + ((varBytes + 3) And Not 3) + 8
			cf = src : cl = {} : cn = 0
			If dbase + 4 > 32768 Then Throw bad(0, "Program too large by " & (dbase - 32764) & " bytes")
			Dim img(vbase - 1) As Byte
			code.CopyTo(img, 16)
			BitConverter.GetBytes(CUInt(clk And &HFFFFFFFFL)).CopyTo(img, 0)
			img(4) = CByte(mode)
			Dim hw() As Integer = {16, vbase, dbase, 16 + Math.Max(0, pstart), dbase + 4}
			Dim ls As New List(Of String) From {"Homespun stand-in listing of " & Path.GetFileName(src),
				String.Format("Image {0} bytes, clock {1} Hz, mode ${2:X2}", img.Length, clk, mode)}
			For h As Integer = 0 To 4
				BitConverter.GetBytes(CUShort(hw(h))).CopyTo(img, 6 + 2 * h)
				ls.Add(String.Format("{0} ${1:X4}", {"pbase", "vbase", "dbase", "pcurr", "dcurr"}(h), hw(h)))
			Next
			' The checksum byte makes the bytes of this image alone sum to 0 mod 256. A real Spin
			' compiler's checksum also counts the two $FFF9FFFF stack longs just below dbase, and
			' those longs are not in this image.
			img(5) = CByte((256 - img.Sum(Function(x) CInt(x)) Mod 256) Mod 256)
			File.WriteAllBytes(output, img)
			For Each o As String In objs
				ls.AddRange({Path.GetFileNameWithoutExtension(o) & " OBJ", "  " & o, ""})
			Next
			If listing Then File.WriteAllLines(output & ".listing", ls)
		End Sub
	End Class
End Namespace
