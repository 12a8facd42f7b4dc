' Drives a running program through the Debugger2 hooks and prepares the source it runs. Run, pause
' and step requests become integer command words written at offsets from extd.dbptr. AtBreakpoint
' polls extd.here and extd.stack to report the stopped line and the call chain. mProcess scans the
' editor text line by line, tracking CON/VAR/OBJ/DAT/PUB/PRI sections, methods (publicList) and
' pause points (pausePoints). It then inserts debug lines either into srcLines, which instrument
' writes to a ".obj." file, or straight into the editor document. getclosest, getfuncNum and
' funcname read those lists, so they reflect the most recent instrument or integratecfg call.
Imports NDde.Client
Imports vpwidget
Imports vpwidget.globals
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.IO
Public Class debuglogic
    Inherits Debugger2

    ''' <summary>
    ''' Section being parsed. firstvar marks the first VAR block, the only one whose definitions
    ''' parseSection records.
    ''' </summary>
    Enum sect
        obj
        var
        pub
        dat
        con
        firstvar
    End Enum
    ''' <summary>
    ''' remstr scan state: plain code, inside a double-quoted string, inside a {...} comment, or
    ''' inside a {{...}} comment.
    ''' </summary>
    Enum comt
        free
        str
        singl
        doubl
    End Enum
    ''' <summary>
    ''' One pause point. row is the srcLines index when parsed, and row2 is row plus the split
    ''' offset; row2 is the number compared with the reported line. ind is the indent width and ret
    ''' marks asm lines. func is the publicList index filled in by mProcess. colon, when above 0, is
    ''' the column just after a label colon.
    ''' </summary>
    Class pauseC
        Public row, row2, func, ind, colon As Integer
        Public ret As Boolean

        Public Sub New(_row As Integer, _ind As Integer, _ret As Boolean, _t As String, _r2 As Integer)
            row = _row
            ind = _ind
            ret = _ret
            row2 = _r2
        End Sub
    End Class

    ''' <summary>
    ''' One PUB/PRI method. st is the line after its header and en its length in lines up to the
    ''' next section header. amt counts the lines inserted before it so far, so st + amt is its
    ''' current position.
    ''' </summary>
    Class pubs
        Public name As String
        Public st As Integer
        Public en As Integer
        Public amt As Integer
        Public Sub New(_n As String, _st As Integer)
            name = _n
            st = _st
        End Sub
    End Class

    ''' <summary>
    ''' Rebuilt on every mProcess run in source order, which lets mProcess assign pause points to
    ''' methods in a single pass.
    ''' </summary>
    Dim pausePoints As New List(Of pauseC)
    Dim varNames As New List(Of String)
    Dim varLengths As New List(Of Integer)
    Dim srcLines As New List(Of String)
    Dim objName As String
    Dim pubPrefix As String
    Dim xinFreq As String
    Dim clkFreq As String
    Dim dispatchLines As New List(Of Integer)
    ''' <summary>
    ''' indents(i) holds i spaces for i from 1 to 179, built by the constructor and read by strrep.
    ''' </summary>
    Dim indents(180) As String
    ''' <summary>
    ''' The first three hold the line index of the first OBJ, VAR and CON header plus one, or -1
    ''' when that header is absent. The addpre(Integer, Integer) overload moves them as lines are
    ''' inserted. lastCmd is the last command word sent.
    ''' </summary>
    Dim objSection, varSection, conSection, lastCmd As Integer
    Dim running As Boolean
    ''' <summary>
    ''' sameHits and lastLine let AtBreakpoint report a repeated stop line only once per 26 polls.
    ''' lastLine is also read by sendData and getfuncNum.
    ''' </summary>
    Dim sameHits As Integer
    Dim lastLine As Integer
    Dim publicList As New List(Of pubs)
    ''' <summary>
    ''' Editor document when mProcess runs with showpub; while it is set, addpre and bue edit it
    ''' instead of srcLines.
    ''' </summary>
    Dim doc As VPEdit.TextEditor.Document.IDocument
    Public Sub New()
        Dim i As Integer
        For i = 1 To 179
            indents(i) = indents(i - 1) & (" ")
        Next
    End Sub

    Public Overrides Function DoSingleUndo() As Boolean
    End Function

    ''' <summary>
    ''' Writes val to the channel found for name, then reloads the whole watch list so wl shows the
    ''' stored value.
    ''' </summary>
    Public Overrides Function DoUpdateVar(name As String, val As String, ByRef wl As DebuggerVars) As Boolean
        extd.sendStrToCh(d.dat.lookup(name, True), val)
        Return GetVars(wl)
    End Function

    ''' <summary>
    ''' Returns False and leaves val unchanged when no channel has that name.
    ''' </summary>
    Public Overrides Function GetVar(name As String, ByRef val As String) As Boolean
        Dim ch As extch
        ch = d.dat.lookup(name, False)
        If ch IsNot Nothing Then
            val = ch.inbase(False)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' cont False pauses and returns True. cont True starts the program only when it is not already
    ''' marked running, so repeated calls send a single run command.
    ''' </summary>
    Public Overrides Function EndWhile(cont As Boolean) As Boolean
        If Not cont Then
            DoPause()
            running = False
            Return True
        Else
            If Not running Then
                DoRun()
                running = True
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the list from scratch, one entry per channel. The address is a backtick followed by
    ''' four hex digits, so addr 255 gives "`00ff".
    ''' </summary>
    Public Overrides Function GetVars(ByRef wl As DebuggerVars) As Boolean
        wl.ll.Clear()
        Dim xdbv As DebuggerVar
        For Each ch As extch In d.dat.ch
            xdbv.val = ch.div(ch.getdbl)
            xdbv.value = ch.inbase(False)
            xdbv.name = ch.name
            xdbv.address = String.Format("`{0:x4}", ch.addr)
            xdbv.hub = ch.addr
            xdbv.length = ch.blength
            wl.ll.Add(xdbv)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Keeps a single breakpoint, but when there are several only the first entry is dropped, so
    ''' two breakpoints leave the second. With debug support and a connection, the remaining one is
    ''' moved to the nearest pause point, which rebuilds the instrumented file. When extd.spinrun is
    ''' set, the breakpoint is then written without resuming.
    ''' </summary>
    Public Overrides Sub SyncBreakPoints(srcIndex As Integer, lineNume As List(Of Integer))
        If lineNume.Count > 1 Then
            lineNume.RemoveAt(0)
        End If
        If lineNume.Count > 0 Then
            Dim br As Integer = lineNume(0)
            If (extd.hasDebug And d.connected) Then
                br = getclosest(br)
            End If
            lineNume(0) = br
        End If
        If extd.spinrun Then
            sendData(0, True, False)
        End If
    End Sub

    Public Overrides Function AtBreakpoint(ByRef line As Integer, ByRef l As List(Of String), ByRef wl As DebuggerVars) As Boolean
        Dim p2 As Integer = extd.here
        If p2 = 0 Then
            Return False
        End If
        If p2 = lastLine And sameHits < 25 Then
            sameHits += 1
            Return False
        End If
        line = p2
        sameHits = 0
        lastLine = line
        Dim i As Integer = 0
        ' Stack slots hold 1-based publicList indices, with 0 for empty. Slot 19's name is listed
        ' first, followed by "Main", then slots 18 down to 0.
        Dim f As Integer = extd.stack(19) - 1
        l.Clear()

        If f > -1 Then
            l.Add(funcname(f))
            l.Add("Main")
        End If


        For i = 18 To 0 Step -1
            f = extd.stack(i)
            ' An empty slot 0 is treated as 1, so the chain always ends with the name of public 0.
            If i = 0 AndAlso f = 0 Then
                f = 1
            End If
            If f <> 0 Then
                f = f - 1
                l.Add(funcname(f))
            End If
        Next
        GetVars(wl)
        Return True
    End Function

    Public Overrides Function DoStop() As Boolean
        extd.disconnectProp()
        Return True
    End Function

    Public Overrides Function DoPause() As Boolean
        Return sendData(3, True)
    End Function

    Public Overrides Function DoRun() As Boolean
        Return sendData(0, True)
    End Function

    ''' <summary>
    ''' The command word is a bit mask of the current function, so function 2 gives 4.
    ''' </summary>
    Public Overrides Function DoSingleStep() As Boolean
        Return sendData(1 << getfuncNum(), True)
    End Function

    ''' <summary>
    ''' -1 sets every bit of the mask.
    ''' </summary>
    Public Overrides Function DoStepInto() As Boolean
        Return sendData(-1, True)
    End Function

    ''' <summary>
    ''' Sets every bit except the current function's, so function 2 gives -5.
    ''' </summary>
    Public Overrides Function DoStepOut() As Boolean
        Return sendData(-1 - (1 << getfuncNum()), True)
    End Function

    ''' <summary>
    ''' Passing doit False only records command 0 and enables the pause button; nothing is written
    ''' to the target.
    ''' </summary>
    Public Overrides Function DoInit(p As String, f As String, lineNume As List(Of Integer)) As Boolean
        SyncBreakPoints(0, lineNume)
        Return sendData(0, False)
    End Function

    ''' <summary>
    ''' Command b goes to dbptr+8 and the first editor breakpoint (or 0) to dbptr+4. With doresume
    ''' False only the breakpoint is written. Errors are swallowed, and the result is always True.
    ''' </summary>
    Private Function sendData(b As Integer, doit As Boolean, Optional doresume As Boolean = True) As Boolean
        Try
            trace("Senddata: " & b)
            running = False
            Dim deb As Integer
            If mEditor.mdata.bkpt.Count = 0 Then
                deb = 0
            Else
                deb = mEditor.mdata.bkpt(0)
            End If
            If Not doresume Then
                extd.send(extd.dbptr + 4, deb, True)
                Return True
            End If
            If doit Then
                ' When resuming from the breakpoint line itself, dbptr+4 is left as it is and
                ' sendcmd(4) replaces the zero written at dbptr.
                If deb > 0 And deb = lastLine Then
                    lastCmd = b
                    deb = 0
                    extd.send(extd.dbptr + 8, b, True)
                    extd.sendcmd(4, True)
                Else
                    trace("Setting next breakpoint: " & deb)
                    ' Only the last write passes True, and the zero at dbptr is written after the
                    ' command and the breakpoint.
                    extd.send(extd.dbptr + 8, b, False)
                    extd.send(extd.dbptr + 4, deb, False)
                    extd.send(extd.dbptr, 0, True)
                End If
            End If
            lastCmd = b
            mdbg.pauseb.Enabled = True
        Catch ex As Exception

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Indent of b spaces, capped at 179.
    ''' </summary>
    Private Function strrep(b As Integer) As String
        Return indents(Math.Min(b, 179))
    End Function

    ''' <summary>
    ''' An out-of-range index gives "func_" plus the number, so 7 with three publics gives "func_7".
    ''' </summary>
    Public Function funcname(n As Integer) As String
        If n >= 0 And n < publicList.Count Then
            Return publicList(n).name
        Else
            Return "func_" & n
        End If
    End Function
    ''' <summary>
    ''' Function index of the pause point whose row2 equals the last reported line. Gives 0 when
    ''' none matches, the same value as the first public.
    ''' </summary>
    Public Function getfuncNum() As Integer
        For Each p As pauseC In pausePoints
            If p.row2 = lastLine Then
                Return p.func
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Parses the editor text with showpub, so the insertions go straight into the editor document,
    ''' then calls firstView. Errors are reported through extd.errmsg, not thrown.
    ''' </summary>
    Public Sub integratecfg()
        Try
            srcLines.Clear()
            srcLines.AddRange(split(mEditor.code, vbCrLf))
            mProcess(False, True)
            firstView()
        Catch ex As Exception
            extd.errmsg(ex, "Error integrating CFG", String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Regenerates the instrumented file to rebuild pausePoints (with the debug lines, which give
    ''' each point its public), then returns the row2 of the first pause point at or after r. Gives
    ''' 0 if instrumenting fails, -1 with no pause points, and the last row2 when r is past them
    ''' all. E.g. row2s 5, 9, 14 and r = 10 give 14.
    ''' </summary>
    Public Function getclosest(r As Integer) As Integer
        Dim fn As String = String.Empty
        Dim p As pauseC
        If instrument(True, fn, String.Empty) Then
            Return 0
        End If
        Dim t As Integer = -1
        For Each p In pausePoints
            t = p.row2
            If t >= r Then
                Exit For
            End If
        Next
        Return t
    End Function

    ''' <summary>
    ''' Returns False on success and True on failure. The source comes from the editor when ofn is
    ''' empty, else from that file. The processed lines are joined with CRLF and written to the name
    ''' addprefix builds, replacing any existing file.
    ''' </summary>
    Public Function instrument(adddebug As Boolean, ByRef fn As String, ofn As String) As Boolean
        Try
            srcLines.Clear()
            If ofn = String.Empty Then
                srcLines.AddRange(split(mEditor.code, vbCrLf))
            Else
                srcLines.AddRange(split(File.ReadAllText(ofn), vbCrLf))
            End If
            mProcess(adddebug, False)
            fn = addprefix(ofn, ".", ".obj.")
            Dim swo As New StreamWriter(File.Open(fn, FileMode.Create, FileAccess.Write))
            swo.Write(joinc(srcLines, vbCrLf))
            swo.Close()
            Return False
        Catch ex As Exception
            extd.errmsg(ex, "Error generating debug source", String.Empty)
            Return True
        End Try

    End Function

    ''' <summary>
    ''' Blanks comments in line and finds the first colon in plain code. Strings end at the line
    ''' end, but brace comments carry over because p2 is kept across lines. The caller appends one
    ''' character the loop never reads, which keeps the line(i + 1) lookahead in range. Each
    ''' character maps to one, so columns keep their place, and a ' in plain code drops the rest of
    ''' the line. E.g. a:=b{c}'d gives "a:=b   " with col 1.
    ''' </summary>
    Private Sub remstr(ByRef line As String, ByRef p2 As Integer, ByRef col As Integer)
        Dim i As Integer
        Dim c As Char
        Dim en As Integer
        Dim ss As New StringBuilder
        If p2 = comt.str Then
            p2 = comt.free
        End If
        en = line.Length - 2
        ss.Length = 0
        col = -1
        For i = 0 To en
            c = line(i)
            ' Only a colon in plain code counts; colons in strings or comments are skipped.
            If c = ":"c Then
                If p2 = comt.free AndAlso col = -1 Then
                    col = i
                End If
            ElseIf c = "'"c AndAlso p2 = comt.free Then
                Exit For
            ElseIf c = Chr(34) Then
                Select Case p2
                    Case comt.free
                        p2 = comt.str
                    Case comt.str
                        p2 = comt.free
                End Select
            ElseIf c = "{"c Then
                If p2 = comt.free Then
                    If line(i + 1) = "{"c Then
                        i += 1
                        p2 = comt.doubl
                        ss.Append("''")
                        Continue For
                    Else
                        p2 = comt.singl
                        ss.Append(" ")
                        Continue For
                    End If
                End If
            ElseIf c = "}"c Then
                If p2 = comt.doubl And line(i + 1) = "}"c Then
                    i += 1
                    p2 = comt.free
                    ss.Append("''")
                    Continue For
                ElseIf p2 = comt.singl Then
                    p2 = comt.free
                    ss.Append(" ")
                    Continue For
                End If
            End If
            Select Case p2
                Case comt.free, comt.str
                    ss.Append(line(i))
                Case Else
                    ss.Append(" "c)
            End Select
        Next
        line = ss.ToString
    End Sub

    ''' <summary>
    ''' Handles a section header word at line j. It closes the current method's length, sets section
    ''' p and records the first OBJ, VAR or CON line. PUB/PRI starts a new method named by the text
    ''' before "(" (" main(x)" gives "main") and sets pubo.
    ''' </summary>
    Private Sub addpre(ma As Match, ByVal j As Integer, ByRef p As Integer, ByRef pub As pubs, ByRef pubo As Boolean, ByRef first As Integer)
        Dim na As Match
        Dim prefix, suffix, w As String
        w = ma.Groups(2).Value.ToLower()
        If w = "obj" Then
            pub.en = j - pub.st
            p = sect.obj
            If objSection = -1 Then
                objSection = j + 1
            End If
        ElseIf w = "var" Then
            pub.en = j - pub.st
            p = sect.var
            If varSection = -1 Then
                varSection = j + 1
                p = sect.firstvar
            End If
        ElseIf w = "con" Then
            pub.en = j - pub.st
            p = sect.con
            If conSection = -1 Then
                conSection = j + 1
            End If
        ElseIf w = "dat" Then
            pub.en = j - pub.st
            p = sect.dat
        ElseIf w = "pub" OrElse w = "pri" Then
            pub.en = j - pub.st
            p = sect.pub
            na = Regex.Match(ma.Groups(3).Value, "^\s*([^\(]*?)\s*\(")
            pub = New pubs(If(na.Success, na.Groups(1).Value, ma.Groups(3).Value), j + 1)
            publicList.Add(pub)
            pubo = True
            Exit Sub
        Else
            Exit Sub
        End If
        ' A header with text after it is split: the header word stays alone on line j and the rest
        ' moves to the next line, which the parse loop reaches next. In document mode, srcLines is
        ' edited directly so it stays in step with the document. first drops by one for each split
        ' and feeds row2.
        If ma.Groups(3).Length > 1 Then
            suffix = ma.Groups(2).Value
            addpre(j + 1, suffix)
            bue(j)
            srcLines(j) = ma.Groups(1).Value & suffix
            prefix = ma.Groups(3).Value
            addpre(j + 1, prefix)
            If doc IsNot Nothing Then
                srcLines.Insert(j + 1, prefix)
            End If
            first = first - 1
        End If
    End Sub

    ''' <summary>
    ''' Reads one cleaned line s for section sec. Only the sect.pub case creates pause points or
    ''' dispatch lines. mProcess ignores the boolean result, which is True for asm and block
    ''' keywords.
    ''' </summary>
    Public Function parseSection(ma As Match, sec As Integer, s As String, ByRef firstinpub As Boolean, colpos As Integer, m As Integer, splt As Integer) As Boolean
        Dim u, v As Match
        Select Case sec
            Case sect.con 'process configs for frequency and crystal frequency
                ' The captured group is everything after the keyword, e.g. " = 5_000_000". XFREQ
                ' replaces XINFREQ when both appear.
                u = Regex.Match(s, "XINFREQ(.+)", RegexOptions.IgnoreCase)
                If u.Success Then
                    xinFreq = u.Groups(1).Value
                End If
                u = Regex.Match(s, "XFREQ(.+)", RegexOptions.IgnoreCase)
                If u.Success Then
                    xinFreq = u.Groups(1).Value
                End If
                u = Regex.Match(s, "CLKFREQ(.+)", RegexOptions.IgnoreCase)
                If u.Success Then
                    clkFreq = u.Groups(1).Value
                End If
                Exit Select
            Case sect.firstvar 'process variable definitions
                u = Regex.Match(s, "\s*VAR(.+)", RegexOptions.IgnoreCase)
                Dim part, t As String
                Dim len As Integer
                If u.Success Then
                    Dim str As String = u.Groups(1).Value
                    ' Each comma part gets length 4, or count times 4 for name[count], and zero
                    ' lengths are not recorded. "VAR a, b[3]" records a with 4 and b with 12.
                    Dim parts() As String = str.Split(","c)
                    For Each part In parts
                        t = part.Trim
                        v = Regex.Match(t, "\s*(.+)\[(.+)\]$")
                        If v.Success Then
                            len = vali(v.Groups(2).Value) * 4
                            t = v.Groups(1).Value
                        Else
                            len = 4
                        End If
                        If len > 0 Then
                            varLengths.Add(len)
                            varNames.Add(t)
                        Else
                            sec = sect.var
                        End If
                    Next
                Else
                    u = Regex.Match(s, "\s*VAR\s*$", RegexOptions.IgnoreCase)
                    If u.Success Then
                        sec = sect.var
                    End If
                End If
                Exit Select
            Case sect.obj 'find object name
                ' Takes the word before a colon; a later match replaces an earlier one.
                u = Regex.Match(s, "\s*(\S+)\s*:", RegexOptions.IgnoreCase)
                If u.Success Then
                    objName = u.Groups(1).Value
                End If
                Exit Select
            Case sect.pub 'process object method and labels
                u = Regex.Match(ma.Groups(2).Value.ToLower, "\s*(\S*)")
                Dim x, prefix As String
                Dim cpuip1 As pauseC
                If u.Success Then
                    x = u.Groups(1).Value
                    Select Case x
                        ' asm lines get a pause point with ret set and skip the label handling;
                        ' block keywords get no pause point.
                        Case "asm"
                            pausePoints.Add(New pauseC(m, ma.Groups(1).Length, True, s, m + splt))
                            Return True
                        Case "repeat", "else", "until", "case"
                            Return True
                    End Select
                End If
                If ma.Groups(2).Length > 0 Then 'label lines, not methods
                    If objName > String.Empty Then
                        ' A call with arguments is a dispatch line; it is checked before the plainer form,
                        ' which matches it too.
                        u = Regex.Match(s, "\s*PUB(.*)" & objName & "\.\S+\(", RegexOptions.IgnoreCase)
                        If u.Success Then
                            dispatchLines.Add(m)
                            Return False
                        End If
                        u = Regex.Match(s, "\s*PUB(.*)" & objName & "\.\S+", RegexOptions.IgnoreCase)
                        If u.Success Then
                            pubPrefix = u.Groups(1).Value
                            Return False
                        End If
                        u = Regex.Match(s, "\s*PUB(.*)" & objName & "\.\S+\(", RegexOptions.IgnoreCase)
                        If u.Success Then
                            Return False
                        End If
                    End If
                    cpuip1 = New pauseC(m, ma.Groups(1).Length, False, s, m + splt)
                    ' A colon followed by "=" (an assignment) leaves the line whole. Otherwise only the
                    ' text after the colon is kept, and colon is recorded unless the line starts
                    ' with "if ". Nothing after the colon means no pause point.
                    If colpos > -1 Then
                        If (colpos + 2 <= s.Length AndAlso CStr(s.Chars(colpos + 1)) = "=") Then
                        Else
                            prefix = s.Substring(0, colpos).ToLower
                            u = Regex.Match(prefix, "\s*if ")
                            If Not u.Success Then
                                cpuip1.colon = colpos + 1
                            End If
                            s = s.Substring(colpos + 1).Trim
                            If s = String.Empty Then
                                Return False
                            End If
                        End If
                    End If
                    ' addpre sets firstinpub on the PUB/PRI header line, so the flag is consumed
                    ' by the header line itself, which gets no pause point.
                    If firstinpub Then
                        firstinpub = False
                    Else
                        pausePoints.Add(cpuip1)
                    End If
                End If
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds every list from srcLines, then inserts debug lines. adddebug adds the per-method
    ''' declaration and report lines, and showpub sends insertions to the editor document. Inserted
    ''' line counts are tracked in pubs.amt and the section indices so that later positions stay
    ''' right.
    ''' </summary>
    Private Sub mProcess(adddebug As Boolean, showpub As Boolean)
        Dim p2 As Integer
        Dim p3 As Integer
        Dim sec, lastline As Integer
        Dim pubo As Boolean
        Dim ma As Match
        Dim u As String
        Dim x As String
        Dim cpuip, mainloc, k, n As Integer
        Dim cpuip1 As pauseC
        Dim xpubs As New pubs("Global", 0)
        Dim s As String
        doc = If(showpub, mEditor.np.Document, Nothing)
        publicList.Clear()
        pausePoints.Clear()
        varNames.Clear()
        varLengths.Clear()
        xinFreq = String.Empty
        clkFreq = String.Empty
        pubPrefix = String.Empty
        objName = String.Empty
        u = String.Empty
        dispatchLines.Clear()
        objSection = -1
        varSection = -1
        conSection = -1

        lastline = 0
        While lastline < srcLines.Count
            Try
                ' The appended "0" is the sentinel remstr expects. p2 carries the comment state
                ' from one line to the next.
                s = srcLines(lastline) & 0
                remstr(s, p2, p3)
                ma = Regex.Match(s, "^(\s*)(\S*)(.*)")
                If ma.Success Then
                    ' addpre may split the line and add one to srcLines; the loop bound is read
                    ' again on each pass.
                    addpre(ma, lastline, sec, xpubs, pubo, mainloc)
                    parseSection(ma, sec, s, pubo, p3, lastline, mainloc)
                End If
            Catch ex As Exception
                Throw New vpex("Error processing line:" & srcLines(lastline) & ":" & ex.Message, "debuglogic")
            End Try
            lastline += 1
        End While
        ' xpubs is the last method begun (or the Global placeholder); it runs to the end of the
        ' file, so its length is closed here.
        If sec = sect.pub Then
            xpubs.en = lastline - xpubs.st
        End If
        Try
            ' u names the current step for the error message.
            u = "Inserting function dispatch code"
            If showpub Then
                ' Dispatch lines are removed last to first so that earlier indices stay valid.
                ' Each removal shifts the indices after it back by one.
                For i = dispatchLines.Count - 1 To 0 Step -1
                    bue(dispatchLines(i))
                    addpre(-1, dispatchLines(i))
                Next
            End If
            u = "Inserting declarations in obj section"
            If publicList.Count = 0 Then
                srcLines.Add("\var")
                publicList.Add(New pubs("", 0))
                addpre(1, 0)
            End If
            u = "Inserting local variables in main function"
            If conSection = -1 Then addpre(0, "") : addpre(1, 0) : conSection = 1   'Create missing con section
            u = "Inserting header info in var section"
            If xinFreq = String.Empty Then
                addpre(conSection, "")
                addpre(1, conSection)
            End If
            If clkFreq = String.Empty Then addpre(conSection, "") : addpre(1, conSection)
            u = "Inserting stack vars and code for debug in var section"
            If varSection = -1 And (pubPrefix = String.Empty Or adddebug) Then
                addpre(0, "")
                addpre(1, 0)

                varSection = 1
            End If
            If pubPrefix = String.Empty Then
                addpre(varSection, "")
                varNames.Insert(0, "end")
                varLengths.Insert(0, 4)
                addpre(1, varSection)
            End If
            If adddebug Then
                u = "Inserting config section from cfg file in var section"
                addpre(varSection, "")
                addpre(1, varSection)
            End If
            u = "Inserting main function in dat section"
            If objSection = -1 Then
                addpre(0, "")
                addpre(1, 0)
                objSection = 1
            End If
            u = "Inserting name of main object"
            If objName = String.Empty Then
                addpre(objSection, "")
                objName = ""
                addpre(1, objSection)
            End If


            u = "Loop through publics and work on code in the var and dat sections"
            ' For each method: its declarations, then debug lines around each of its pause points,
            ' then its exit lines. p2 counts the lines inserted for this method and is added to
            ' every later method's amt at the end.
            For i = 0 To publicList.Count - 1
                k = 1 << i
                Dim xpub As pubs
                xpub = publicList(i)
                p2 = 0
                If adddebug Then
                    p2 += addcpu(i, xpub.st + xpub.amt, xpub.name)
                End If
                If i = 0 Then
                    If adddebug Then
                        p2 += buf(xpub.st + xpub.amt + p2, objName)
                    End If
                    If showpub Then
                        For Each s In split(extd.getcfgtext(), vbCrLf)
                            If s > String.Empty Then
                                addpre(xpub.st + xpub.amt + p2, s)
                                p2 += 1
                            End If
                        Next
                    End If
                    If pubPrefix = String.Empty Then
                        p2 += ad2(xpub.st + xpub.amt + p2, objName, varNames, varLengths, showpub)
                    End If
                End If
                ' Rows below st + en lie in this method. Pause points are in row order and n is
                ' not reset, so each pause point is visited once across all methods.
                mainloc = xpub.st + xpub.en
                If Not adddebug Then
                    Continue For
                End If
                While n < pausePoints.Count
                    cpuip1 = pausePoints(n)
                    If cpuip1.row >= mainloc Then
                        Exit While
                    End If
                    cpuip1.func = i
                    n = n + 1
                    ' Current line of the pause point: its parsed row plus the lines inserted
                    ' before its method and within it.
                    cpuip = cpuip1.row + xpub.amt + p2
                    If cpuip1.colon > 0 Then
                        ' A labelled line keeps its code in place with the label's columns turned
                        ' to spaces, and the label moves to a new line above. E.g. "lbl: x := 1"
                        ' with colon 4 becomes "lbl:" then "     x := 1", and ind becomes 5.
                        s = srcLines(cpuip)
                        x = s.Substring(cpuip1.colon)
                        srcLines(cpuip) = strrep(cpuip1.colon) & x
                        cpuip1.ind = 0
                        While cpuip1.ind < x.Length AndAlso x(cpuip1.ind) = " "c
                            cpuip1.ind += 1
                        End While
                        cpuip1.ind += cpuip1.colon
                        addpre(cpuip, s.Substring(0, cpuip1.colon))
                        p2 = p2 + 1
                    ElseIf cpuip1.ret Then
                        p2 += addout(cpuip, xpub.name, strrep(cpuip1.ind))
                        Continue While
                    End If
                    ' n has already been incremented, so the index passed is 1-based.
                    p2 += addinside(cpuip1.row + xpub.amt + p2, strrep(cpuip1.ind), k, n, cpuip1.row2)
                End While
                If i > 0 Then
                    p2 += addout(xpub.st + xpub.amt + xpub.en + p2, xpub.name, String.Empty)
                End If
                ' Later methods move down by every line inserted for this one.
                For j = i + 1 To publicList.Count - 1
                    Dim xp = publicList(j)
                    xp.amt = xp.amt + p2
                Next
            Next
        Catch ex As Exception
            Throw New vpex("Error in process: " & u & ": " & ex.Message, "debuglogic")
        End Try
    End Sub


    ''' <summary>
    ''' Inserts s as line j, in the editor document when doc is set, else in srcLines.
    ''' </summary>
    Private Sub addpre(j As Integer, s As String)
        If doc Is Nothing Then
            srcLines.Insert(j, s)
        Else
            Dim offset As Integer = doc.GetLineSegment(j).Offset
            doc.Insert(offset, s & vbCrLf)
        End If
    End Sub
    ''' <summary>
    ''' Removes line j; in the document the two extra characters are the CRLF.
    ''' </summary>
    Private Sub bue(j As Integer)
        If doc Is Nothing Then
            srcLines.RemoveAt(j)
        Else
            Dim ls As VPEdit.TextEditor.Document.LineSegment
            ls = doc.GetLineSegment(j)
            doc.Remove(ls.Offset, ls.Length + 2)
        End If
    End Sub
    ''' <summary>
    ''' Inserts one declaration line and returns the count. Public 0 uses suffix 0 plus its name,
    ''' and any other public j uses j + 1, so public 1 gives DbugIP_2.
    ''' </summary>
    Private Function addcpu(j As Integer, m As Integer, r As String) As Integer
        If j = 0 Then
            addpre(m, String.Format("  long   DbugIP_{0}[2] ,{1}", 0, r))
        Else
            addpre(m, String.Format("  long   DbugIP_{0}[2]", j + 1, r))
        End If
        Return 1
    End Function
    ''' <summary>
    ''' Every line goes in at index j, so each lands above the one before it. Without d, vars is
    ''' also rewritten in place, which changes the caller's varNames. A length other than 4 becomes
    ''' name[len] (b with 12 gives "b[12]"), and "end" becomes "_end".
    ''' </summary>
    Private Function ad2(j As Integer, x As String, vars As List(Of String), lens As List(Of Integer), d As Boolean) As Integer
        Dim i, r2 As Integer
        Dim l As Integer
        l = vars.Count - 1
        r2 = 3
        addpre(j, String.Format("  long   {0}_SP[{1}{2}]", x, vars(0), vars(l) & If(lens(l) = 4, String.Empty, "+" & lens(l))))
        addpre(j, String.Format("  long   start_{0}({1})", x, "end"))
        If Not d Then
            For i = 0 To l
                If lens(i) <> 4 Then
                    vars(i) = String.Format("{0}[{1}]", vars(i), lens(i))
                End If
                If vars(i) = "end" Then
                    vars(i) = "_end"
                End If
            Next
            addpre(j, String.Format("  long   ({0}) , {1}", x, joinc(vars, ", ")))
        End If
        Return r2
    End Function

    ''' <summary>
    ''' Both lines go in at j, so getstart ends up above the breakpoint assignment. Returns the
    ''' number of lines added, 1 or 2.
    ''' </summary>
    Private Function buf(j As Integer, obj As String) As Integer
        Dim r As Integer
        If mEditor.mdata.bkpt.Count > 0 Then
            addpre(j, String.Format("DbugIP_0[0] := {0}", mEditor.mdata.bkpt(0)))
            r += 1
        End If
        addpre(j, String.Format("Dbug.getstart({0})", obj))
        r += 1
        Return r
    End Function

    ''' <summary>
    ''' Inserts four lines in order at j to j+3, indented by x. E.g. x of four spaces, mask 4 and
    ''' idx 3 give "    send_3(DbugH_1, 4, NOT getsecond(3))" as the first line.
    ''' </summary>
    Private Function addinside(j As Integer, x As String, mask As Integer, idx As Integer, row As Integer) As Integer
        addpre(j + 0, String.Format("{0}send_{2}(DbugH_1, {1}, NOT getsecond({2}))", x, mask, idx))
        addpre(j + 1, String.Format("{0}Dbug.report_{1}({1},{1}+4)", x, row))
        addpre(j + 2, String.Format("{0}Dbug.report_{1}({1},outputbuf2+{1})", x, row))
        addpre(j + 3, String.Format("{0}Dbug.report_{1}({1},outputbuf2+{1}+4)", x, row))
        Return 4
    End Function
    ''' <summary>
    ''' Both lines go in at j, so the named send ends up above the plain one. Returns 2.
    ''' </summary>
    Private Function addout(j As Integer, x As String, d As String) As Integer
        addpre(j, String.Format("{0}  send_(DbugH_1, 1, NOT getsecond)", d))
        addpre(j, String.Format("{0}  send_{1}(DbugH_1, 1, {1})", d, x))
        Return 2
    End Function

    ''' <summary>
    ''' Adds j to each section index and method position that lies beyond line incr; here j is the
    ''' amount moved, not a line. Methods are compared by st + amt, their current position.
    ''' </summary>
    Private Sub addpre(j As Integer, incr As Integer)
        If objSection > incr Then objSection = objSection + j                   'Move obj index
        If varSection > incr Then varSection = varSection + j                   'Move var index
        If conSection > incr Then conSection = conSection + j                   'Move con index
        For k = 0 To publicList.Count - 1
            If publicList(k).st + publicList(k).amt > incr Then                  'Move pubs
                publicList(k).amt = publicList(k).amt + j
            End If
        Next
    End Sub

    Public Function Connected() As Boolean
        Return d.connected
    End Function
End Class
