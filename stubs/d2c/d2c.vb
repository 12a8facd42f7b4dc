' Plain stand-in for leJOS NXJ's d2c.bat (compiles a Java program for the LEGO NXT and links it into a
' .nxj file), written from nxtC.compile's call and its reading of the output:
' d2c -build-path=<file.nxj> -sourcepath=<file.java> -quiet. It checks the source plainly (braces
' balance, a statement ends in ";") and does not really compile Java: on success the .nxj holds a
' header line and the source; on the first fault stderr gets a javac message and stdout
' "Error while compiling occured.".
Imports System
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions

Module D2c
	Function Main(args() As String) As Integer
		Dim src As String = Nothing, nxj As String = Nothing
		For Each a As String In args
			If a.StartsWith("-sourcepath=") Then src = a.Substring(12)
			If a.StartsWith("-build-path=") Then nxj = a.Substring(12)
		Next
		If src Is Nothing OrElse nxj Is Nothing OrElse Not File.Exists(src) Then
			Console.Error.WriteLine("javac: error: file not found: " & src)
			Console.WriteLine("Error while compiling occured.")
			Return 1
		End If
		Dim lines() As String = File.ReadAllLines(src), depth As Integer
		For n As Integer = 0 To lines.Length - 1
			' The code of the line, without strings and comments.
			Dim l As String = Regex.Replace(Regex.Replace(lines(n), """(\\.|[^""])*""", """"""), "//.*$", "").Trim()
			depth += l.Split("{"c).Length - l.Split("}"c).Length
			If depth < 0 Then Return fault(src, lines, n, "class, interface, or enum expected")
			' A line that ends in a name or value needs a ";", unless the next line goes on with it.
			Dim nx As String = lines.Skip(n + 1).Select(Function(x) x.Trim()).FirstOrDefault(Function(x) x <> "")
			If Regex.IsMatch(l, "[\w""\]]$") AndAlso Not Regex.IsMatch(l, "\b(else|do|try|finally)$") AndAlso
				Not Regex.IsMatch(If(nx, ""), "^[{.+\-*/&|?:=]") Then Return fault(src, lines, n, "';' expected")
		Next
		If depth > 0 Then Return fault(src, lines, lines.Length - 1, "reached end of file while parsing")
		File.WriteAllText(nxj, "leJOS NXJ stand-in program " & Path.GetFileNameWithoutExtension(src) & vbLf & String.Join(vbLf, lines))
		Return 0
	End Function

	' A javac error at line n (the caret after the line's code), then d2c's own line.
	Private Function fault(src As String, lines() As String, n As Integer, msg As String) As Integer
		Console.Error.WriteLine("{0}:{1}: error: {2}", src, n + 1, msg)
		Console.Error.WriteLine(lines(n))
		Console.Error.WriteLine(New String(" "c, lines(n).TrimEnd().Length) & "^")
		Console.Error.WriteLine("1 error")
		Console.WriteLine("Error while compiling occured.")
		Return 1
	End Function
End Module
