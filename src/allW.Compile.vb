Imports System.IO

''' <summary>
''' The IDE's compile and load of the current file, and its tab control.
''' </summary>
Partial Public Class allW
    ''' <summary>
    ''' The editor tabs.
    ''' </summary>
    Public ReadOnly Property tabc As TabControl
        Get
            Return editTabs
        End Get
    End Property

    ''' <summary>
    ''' The IDE starts with one tab: an untitled one, unless a file was opened before.
    ''' </summary>
    Private Sub allW_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If editTabs IsNot Nothing Then selectFile(String.Empty, String.Empty)
    End Sub

    ''' <summary>
    ''' Compiles the current tab's file for the current device through linkG and, by mode, loads
    ''' it (load) or loads and connects (compilerun, debugrun). An untitled or changed text is
    ''' compiled from a temporary copy beside the file, deleted afterwards. dbg marks a debug run
    ''' (the debug panes show once it links), noerr leaves a compile error unshown, eeprom loads
    ''' into EEPROM. A compile error is marked in the editor, a failed link reported.
    ''' </summary>
    Public Sub docompileplus(ByVal mode As compilerC.doS, ByVal dbg As Boolean, ByVal noerr As Boolean, ByVal eeprom As Boolean)
        Dim td As tabdata = mEditor.mdata, fn As String = td.fn
        lastunsaved = String.Empty
        If td.noname OrElse Not td.unchanged Then
            Dim dir As String = If(td.noname, extd.dir, Path.GetDirectoryName(fn))
            If Not Directory.Exists(dir) Then dir = Path.GetTempPath
            lastunsaved = Path.Combine(dir, "~" & Guid.NewGuid.ToString("N").Substring(0, 8) & If(td.noname, d.ext, td.ext))
            File.WriteAllText(lastunsaved, mEditor.code, System.Text.Encoding.GetEncoding(1252))
            ftemplist.Add(lastunsaved)
            fn = lastunsaved
        End If
        ' A debug run with a debuglogic debugger compiles the source with its debug lines.
        If dbg AndAlso TypeOf adb Is debuglogic Then
            Dim ifn As String = Nothing
            If CType(adb, debuglogic).instrument(True, ifn, fn) Then Return
            ftemplist.Add(ifn)
            fn = ifn
        End If
        extd.hasDebug = dbg
        mfiles.noupd = True
        d.fn = fn
        d.ftitle = Path.GetFileNameWithoutExtension(td.fn)
        d.how = If(mode = compilerC.doS.load, compilerC.doS.load, compilerC.doS.connect)
        d.wDBg = dbg
        d.dontShowCompileError = noerr
        d.toEEPROM = eeprom
        Dim res As Integer = ProgressD.run(md, td.nick, 5000, AddressOf linkG.link, String.Empty, Nothing)
        If res = 1 Then
            mpins.newfw()
            ' The debugged program starts running.
            If dbg Then setdbgmode(1) : setrun(True)
            res = 0
        ElseIf d.lresult.Compile.Error > String.Empty Then
            res = If(noerr, 0, 2)
        Else
            With d.lresult
                linkmsg = joinc(New String() {.Compile.msg, .build, .load, .config, If(.Exception Is Nothing, String.Empty, .Exception.Message)}.Where(Function(s) s > String.Empty), " ")
            End With
            res = 1
        End If
        linktofindcompilebug(res)
    End Sub
End Class
