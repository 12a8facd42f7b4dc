Imports System.Text.RegularExpressions

Namespace Global.vpwidget
    ''' <summary>
    ''' Runs a tool and hands its output to the parsers of the class that derives from this one:
    ''' standard output line by line to stdout, error output character by character to
    ''' errout(Char) and line by line to errout(String). Everything is also written to a log file.
    ''' </summary>
    Public Class doscmd
        Public errl As List(Of String)
        Public sb As New Text.StringBuilder
        ''' <summary>
        ''' When set, any error output fails the step.
        ''' </summary>
        Public doerr As Boolean = True
        Public exitcode As Integer
        Private logw As IO.StreamWriter

        ''' <summary>
        ''' label names the tool first (its first word) and then what the step does; args are the
        ''' tool's arguments, dir its folder and env the variables set for it.
        ''' </summary>
        Public Function run(ByVal label As String, ByVal errlist As List(Of String), ByVal logfile As String, ByVal args As String, ByVal dir As String, ByVal env As Dictionary(Of String, String)) As Boolean
            errl = errlist
            Dim tool As String = label.Trim.Split(" "c)(0)
            Dim p As New Process
            With p.StartInfo
                .FileName = tool
                .Arguments = args
                .WorkingDirectory = dir
                .UseShellExecute = False
                .CreateNoWindow = True
                .RedirectStandardOutput = True
                .RedirectStandardError = True
                If env IsNot Nothing Then
                    For Each kv In env
                        .EnvironmentVariables(kv.Key) = kv.Value
                    Next
                End If
            End With
            Try
                If logfile > String.Empty Then logw = New IO.StreamWriter(logfile, False)
                log("> " & tool & " " & args)
                p.Start()
            Catch ex As Exception
                log(ex.Message)
                errl.Add(label & ": " & ex.Message)
                If logw IsNot Nothing Then logw.Close()
                d.lresult.Compile.Error = "cannot run " & tool & ": " & ex.Message
                Return False
            End Try
            Dim et As New Threading.Thread(Sub() readerr(p.StandardError)) With {.IsBackground = True}
            et.Start()
            Dim l As String = p.StandardOutput.ReadLine
            While l IsNot Nothing
                log(l)
                stdout(l)
                l = p.StandardOutput.ReadLine
            End While
            et.Join()
            p.WaitForExit()
            exitcode = p.ExitCode
            log("exit " & exitcode)
            If logw IsNot Nothing Then logw.Close() : logw = Nothing
            Return exitcode = 0
        End Function
        Private Sub readerr(ByVal r As IO.StreamReader)
            Dim c As Integer = r.Read
            While c >= 0
                Dim ch As Char = ChrW(c)
                If Not errout(ch) Then
                    If ch = vbLf Then
                        Dim line As String = sb.ToString.TrimEnd(ControlChars.Cr)
                        sb.Clear()
                        log(line)
                        errout(line)
                    Else
                        sb.Append(ch)
                    End If
                End If
                c = r.Read
            End While
            If sb.Length > 0 Then errout(sb.ToString) : sb.Clear()
        End Sub
        Private Sub log(ByVal s As String)
            If logw IsNot Nothing Then SyncLock logw : logw.WriteLine(s) : End SyncLock
        End Sub

        Public Overridable Sub stdout(ByVal line As String)
        End Sub
        ''' <summary>
        ''' Sees each error character first; True means it was taken and is not kept for the line.
        ''' </summary>
        Public Overridable Function errout(ByVal ch As Char) As Boolean
            Return False
        End Function
        ''' <summary>
        ''' An error line: kept in the error list, and it fails the step when doerr is set.
        ''' </summary>
        Public Overridable Sub errout(ByVal line As String)
            errl.Add(line)
            If doerr Then extd.stresult = 5
        End Sub
        ''' <summary>
        ''' Fills the compile error from a match of file (1), line (2, 1-based) and message (3).
        ''' </summary>
        Protected Sub comp(ByVal m As Match)
            With d.lresult.Compile
                .Filename = m.Groups(1).Value
                .line = vali(m.Groups(2).Value) - 1
                .Error = m.Groups(3).Value
            End With
        End Sub
    End Class

    ''' <summary>
    ''' Takes a tool's output for obj, which shows it through its upd.
    ''' </summary>
    Public Class dosHandler
        Public obj As Object
        Public Sub New(ByVal o As Object)
            obj = o
        End Sub
        Public Overridable Sub err(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
            If e.Data IsNot Nothing Then upd(e.Data)
        End Sub
        Public Overridable Sub console(ByVal s As String)
            upd(s)
        End Sub
        Public Overridable Sub upd(ByVal s As String)
            If s Is Nothing Then Return
            obj.upd(s)
        End Sub
    End Class
End Namespace
