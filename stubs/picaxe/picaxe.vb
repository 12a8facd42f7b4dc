' Plain stand-in for the PICAXE compiler (compilers\bas2\<chip>: compiles a PICAXE BASIC program and
' downloads it to the chip), written from picaxeC.compile's call and its reading of the output: it is
' called as <chip> -v3 -o"<file.bas>". It checks the program plainly (each line a label, comment,
' directive, assignment or known command; every goto and gosub label defined) and downloads nothing:
' on success stdout says "Compiling... with no errors." and "Completion time"; on the first fault
' stderr gets the line, "Error in line N of file F" and "Error: <message>".
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions

Module Picaxe
	Private ReadOnly commands() As String = ("let symbol high low toggle pause wait goto gosub return if then else elseif endif end " &
		"for next do loop select case endselect sertxd serout serin debug readadc readadc10 readtemp pwmout servo servopos " &
		"sound tune input output setfreq write read eeprom data peek poke nap sleep stop random count pulsin pulsout " &
		"button lookup lookdown irin irout hserout hserin setint").Split()

	Function Main(args() As String) As Integer
		Dim src As String = args.Where(Function(a) a.StartsWith("-o")).Select(Function(a) a.Substring(2)).LastOrDefault()
		If src Is Nothing OrElse Not File.Exists(src) Then
			Console.Error.WriteLine("Error: Cannot open file " & src)
			Return 1
		End If
		Dim lines() As String = File.ReadAllLines(src)
		Dim code() As String = lines.Select(Function(l) Regex.Replace(l, "[;'].*$", "").Trim()).ToArray()
		Dim labels As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
		For Each c As String In code
			Dim m As Match = Regex.Match(c, "^([a-z_]\w*)\s*:", RegexOptions.IgnoreCase)
			If m.Success Then labels.Add(m.Groups(1).Value)
		Next
		For n As Integer = 0 To lines.Length - 1
			Dim c As String = Regex.Replace(code(n), "^[a-z_]\w*\s*:", "", RegexOptions.IgnoreCase).Trim()
			If c = "" OrElse c.StartsWith("#") Then Continue For
			Dim w As String = Regex.Match(c, "^\w*").Value
			If Not commands.Contains(w.ToLower()) AndAlso Not Regex.IsMatch(c, "^\w+\s*=") Then Return fault(src, lines, n, "Unknown symbol - " & w)
			For Each t As Match In Regex.Matches(c, "\b(?:goto|gosub)\s+(\w+)", RegexOptions.IgnoreCase)
				If Not labels.Contains(t.Groups(1).Value) Then Return fault(src, lines, n, "Label not defined - " & t.Groups(1).Value)
			Next
		Next
		Console.WriteLine("Compiling... with no errors.")
		Console.WriteLine("Completion time = 0.0 seconds")
		Return 0
	End Function

	Private Function fault(src As String, lines() As String, n As Integer, msg As String) As Integer
		Console.Error.WriteLine(lines(n).Trim())
		Console.Error.WriteLine("^")
		Console.Error.WriteLine("Error in line {0} of file {1}", n + 1, Path.GetFileName(src))
		Console.Error.WriteLine("Error: " & msg)
		Return 1
	End Function
End Module
