' Runs a small debugger command line inside the text box tt. Pressing Enter takes the text between
' the last prompt mark at the start of a line and the caret, runs it against adb and mdbg, and
' inserts the reply plus a fresh prompt at the caret. lastcmd2 keeps the previous command so that
' an empty line repeats it. dowhile fills the shared mdbg.whileV record for the w and u commands.
Imports vpwidget

Public Class interpreterP

    Dim lastcmd As Integer
    ''' <summary>
    ''' Last command run; an empty entry reuses it.
    ''' </summary>
    Dim lastcmd2 As String = String.Empty

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Overrides Sub upd()
        ' Seeds an empty box with the prompt mark so the first Enter can find where a command
        ' starts.
        If tt IsNot Nothing AndAlso tt.Text = String.Empty Then tt.Text = co(-1827541648)
    End Sub

    Private Sub tin(ByVal b As Object, ByVal c As System.Windows.Forms.KeyPressEventArgs) Handles tt.KeyPress
        If c.KeyChar = vbCr Then
            Dim s As String
            Try
                Dim eoc As String = co(-1827541676) & vbCrLF & co(-1827541364)
                ' i is the caret position; si walks left from the character just before it,
                ' looking for the prompt.
                Dim i As Integer = tt.SelectionStart, si As Integer = i - 1, t As Integer, w As Integer

                While (si >= 0)
                    If tt.Text(si) <> co(-1827541648) Then
                        si -= 1 : Continue While
                    ElseIf si > 0 AndAlso tt.Text(si - 1) <> vblf Then
                        si -= 1
                    Else
                        ' Example: with the mark at index 4 and the caret at 7, s is the two
                        ' characters at indexes 5 and 6.
                        s = tt.Text.Substring(si + 1, i - si - 1)
                        If s = String.Empty Then s = lastcmd2
                        lastcmd2 = s

                        ' Animation is turned off before every command; only the a command turns
                        ' it back on.
                        mdbg.animate = False
                        If s.StartsWith(co(-1827541300)) Then
                            Dim se As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(s, _
                                                                                               co(-1827541306))
                            eoc = co(-1827541460)
                            If se.Success Then
                                Dim vn As String, vval As String
                                vn = se.Groups(1).Value
                                vval = se.Groups(2).Value
                                eoc = co(-1827541384)
                                ' eoc starts as the reply for a failed pattern match and becomes
                                ' the match reply on success. It is replaced by the formatted
                                ' value-and-name reply only when DoUpdateVar succeeds.
                                If adb.DoUpdateVar(vn, vval, wl) Then eoc = String.Format(co(-1827541416), vval, vn)
                            End If

                        ElseIf s.StartsWith(co(-1827541438)) Then
                            Dim sm, n2 As String
                            n2 = String.Empty
                            sm = s.Substring(6)
                            ' The variable name is whatever follows the first six characters;
                            ' GetVar fills n2 with its value.
                            If adb.GetVar(sm, n2) Then eoc = String.Format(co(-1827541058), sm, n2) Else eoc = co(-1827541088) & sm

                        ElseIf s > String.Empty Then

                            Select Case s(0)
                                Case "b"c
                                    If Not adb.DoSingleUndo Then Exit Select
                                    eoc = co(-1827541106)

                                Case "s"c
                                    t = 1
                                    ' Repeat count is the number after s, at least 1, so both "s"
                                    ' and "s0" take a single step.
                                    If s.Length > 1 Then t = Math.Max(1, vali(s.Substring(1)))
                                    If t = 1 Then eoc = co(-1827541003) Else eoc = String.Format(co(-1827541029), t)
                                    For u As Integer = 1 To t
                                        ' Each step first calls waitpaused(20); if that fails,
                                        ' stepping stops and its own reply is shown.
                                        If Not mdbg.waitpaused(20) Then eoc = co(-1827541054) : Exit Select
                                        If adb.DoStepInto Then mdbg.setrun(True)
                                    Next

                                Case "r"c
                                    mdbg.dorun()
                                    eoc = co(-1827541248)
                                Case "p"c
                                    adb.DoPause()
                                    eoc = co(-1827541134)
                                Case "a"c
                                    mdbg.animate = True
                                    eoc = co(-1827541150)
                                Case "w"c
                                    eoc = dowhile(s)
                                Case "u"c
                                    eoc = dowhile(s)

                                Case "g"c
                                    ' t is declared inside the handler and starts at 0 on each
                                    ' Enter, so a bare g reads with t = 0.
                                    If s.Length > 1 Then t = CInt(co(-1827541162) & s.Substring(1))
                                    d.com.Read(t, w)
                                    eoc = String.Format(co(-1827541183), t, w)
                                Case Else
                            End Select
                        End If
                        tt.Text = tt.Text.Insert(i, vbCrLF & eoc & vbCrLF & co(-1827541648))
                        ' The prompt mark is a single character, since it is compared with a Char
                        ' above. So 5 counts two CRLF pairs plus the mark and places the caret
                        ' after the new prompt.
                        tt.SelectionStart = i + eoc.Length + 5
                        tt.ScrollToCaret()
                        ' Handled stops the box from adding its own line break.
                        c.Handled = True
                        tt.Focus()
                        Exit While
                    End If
                End While
            Catch ex As Exception
                extd.msg(ex.Message, co(-1827542825))
            End Try
        End If

    End Sub

    ''' <summary>
    ''' iswhile follows the first character even when the pattern fails, but name, mode, val and
    ''' started change only on a match.
    ''' </summary>
    Public Function dowhile(ByVal s As String) As String
        Dim res As String = String.Empty
        Dim se As System.Text.RegularExpressions.Match, wv As allW.whileC = mdbg.whileV
        If s > String.Empty Then
            If s(0) = co(-1827544906) Then
                se = System.Text.RegularExpressions.Regex.Match(s, co(-1827544914))
                wv.iswhile = True
                res &= co(-1827544940)
            Else
                se = System.Text.RegularExpressions.Regex.Match(s, co(-1827544957))
                wv.iswhile = False
                res &= co(-1827544855)
            End If
            If se.Success Then
                wv.name = se.Groups(1).Value
                ' mode keeps only the first character of the second group.
                wv.mode = se.Groups(2).Value(0)
                wv.val = val(se.Groups(3).Value)
                res &= String.Format(co(-1827544860), wv.name, wv.mode, wv.val)
                wv.started = True
            End If
        End If
        ' This clears only the local reference; the settings stay in mdbg.whileV.
        wv = Nothing
        Return res
    End Function
End Class
