' Connects the application to the selected device: it picks the device's compiler and
' communication link, sends values to the device through that link, formats numbers with
' scale-letter suffixes, shows messages and error dialogs, and prepares folders and settings at
' startup. switchdevice replaces the shared field d and then calls getcom to attach a link, so
' send, sendDefaults, updateFrame and ReadHub all work on whichever device was selected last. The
' string, float and byte-array forms of send break their data into 32-bit words written to
' consecutive addresses. initfirm fills the directory fields (appdir, userdir, libdir and the
' others) that later lookups read.
Imports System.Xml
Imports System.Drawing
Imports System.Windows.Forms
Imports vpwidget
Imports vpwidget.globals

''' <summary>
''' The constructor builds tv from whatever d holds once the base constructor has run; every other
''' member works through the shared d and its com link.
''' </summary>
Public Class MExtData
    Inherits ExtData

    ''' <summary>
    ''' Same parameters as msgl, so msgl can queue a call to itself on the UI thread through
    ''' BeginInvoke.
    ''' </summary>
    Delegate Sub Invoker(ByVal str As String, ByVal link As String, ByVal r As String)
    ''' <summary>
    ''' Win32 call used in two passes: with no buffer and size 0 it returns the buffer length
    ''' needed, and the second call fills a buffer of that size.
    ''' </summary>
    Private Declare Auto Function GetShortPathName Lib "kernel32" (ByVal longPath As String, ByVal shortPath As System.Text.StringBuilder, ByVal bufferSize As Integer) As Integer
    ''' <summary>
    ''' Adds a folder to the DLL search path for native loads; setdll passes the plugin folder.
    ''' </summary>
    Declare Auto Function SetDllDirectory Lib "kernel32.dll" (lpFileName As String) As Boolean
    Public Sub New()
        MyBase.New()
        tv = New extArray(d)
    End Sub

    ''' <summary>
    ''' The first call only measures, the StringBuilder is given that capacity, and the second call
    ''' writes the short form into it.
    ''' </summary>
    Public Overrides Function GetShortPath(ByVal longPath As String) As String
        Dim length As Integer = GetShortPathName(longPath, Nothing, 0)
        Dim shortPath As New System.Text.StringBuilder(length)
        GetShortPathName(longPath, shortPath, shortPath.Capacity)
        Return shortPath.ToString()
    End Function

    ''' <summary>
    ''' Chooses the link class from the compiler's id; id 2 also depends on extd.mode, and any id
    ''' not listed gets Conduit2C. The link is stored in d.com and also returned.
    ''' </summary>
    Public Overrides Function getcom(ByVal d As compilerC) As ComlinkC
        With d
            Select Case .id
                Case 2
                    If extd.mode = 0 Then
                        .com = New bs2C
                    Else
                        .com = New bs2for12BC
                    End If
                Case 4
                    .com = New PicC
                Case 16
                    .com = New nxtcomc
                Case 256
                    .com = New conAsebaC
                Case 8
                    .com = New ardC
                Case Else
                    .com = New Conduit2C
            End Select
            ' Back-reference so the link can reach the compiler that owns it.
            .com.myd = d
            Return .com
        End With
    End Function

    ''' <summary>
    ''' In mode 0 it first makes sure the config has a startview entry, using the user default, and
    ''' prefers the last used view when keepstartview is on. Mode 1 uses the config entry as it is,
    ''' and other modes leave startview alone. Data is initialised before the link.
    ''' </summary>
    Public Overrides Sub finishcfg(ByVal md As compilerC)
        If extd.mode = 0 Then
            If Not d.cfg.hasEntry("startview") Then d.cfg.cfgstring("startview") = My.Settings.firstview
            Dim sv As String = d.cfg.cfgstring("startview")
            ' A VB string comparison with "> String.Empty" is true only for a non-empty string;
            ' Nothing counts as empty here.
            If My.Settings.keepstartview AndAlso extd.lastview > String.Empty Then sv = extd.lastview
            extd.startview = Globals.findtab(sv)
        ElseIf extd.mode = 1 Then
            extd.startview = Globals.findtab(d.cfg.cfgstring("startview"))
        End If
        md.dat.initData()
        md.com.initdata()
    End Sub

    Public Overrides Sub enddevices()
        ' Stops the map thread that switchdevice starts.
        If Not mapthread Is Nothing Then mapthread.Abort()
    End Sub

    ''' <summary>
    ''' Returns at once when the same device name and nick are already active. Otherwise it closes
    ''' the old link, builds a new compiler from the display text f, and gives it fresh data and a
    ''' new link.
    ''' </summary>
    Public Overrides Sub switchdevice(ByVal f As String, Optional ByRef nick As String = Nothing)
        If Not d Is Nothing Then
            If d.name = f And d.nick = nick Then Exit Sub
        End If
        Dim swapping As Boolean
        If Not d Is Nothing Then
            swapping = True
            d.com.Close()
        End If
        Dim md As compilerC
        Select Case f
            Case bsC.text : md = New bsC
            Case asebaC.text : md = New asebaC
            Case arduinoC.text : md = New arduinoC
            Case rpiC.text : md = New rpiC
            Case robotcC.text : md = New robotcC
            Case propBasic.text : md = New propBasic

            Case picaxeC.text : md = New picaxeC
            Case nxtC.text : md = New nxtC
            ' An unknown name falls back to PropellerC, and f is rewritten so md.name matches the
            ' class actually created.
            Case Else : md = New PropellerC : f = PropellerC.text
        End Select
        md.name = f
        If swapping Then
            ' When one device replaces another, the port settings carry over to the new one.
            md.portd = d.portd
        End If
        d = md
        d.nick = nick
        ' The map thread starts only when the nick is not "0" and no thread exists yet. The field
        ' is never cleared in this class, so later switches do not start a second thread.
        If nick <> "0" And mapthread Is Nothing Then
            mapthread = New Threading.Thread(AddressOf compilerC.mapc.domaps)
            mapthread.Start()
        End If
        ' dat must exist before getcom, because the link is attached to the same compiler object
        ' and later reads its data.
        d.dat = New datac(d)
        getcom(d)
        ' Registers the device by nick; a repeated nick replaces the earlier entry.
        devices(d.nick) = d
    End Sub

    Public Overrides Function ReadHub(ByVal addr As Integer, ByRef res As Integer) As Boolean
        Return d.com.Read(addr, res)
    End Function


    Public Overrides Sub showreg(ByVal s As String)
        Using r As New Reg(s)
            r.ShowDialog(md)
        End Using
    End Sub

    Public Overrides Function allow(ByVal b As Integer) As Boolean
        ' Tests bit b of permi. For example, b = 3 tests mask 8, so permi = 10 (binary 1010) gives
        ' True. VB masks an Integer shift count to 0–31, so b = 32 tests the same bit as b = 0.
        Return (permi And (1 << b)) <> 0
    End Function


    ''' <summary>
    ''' Handles each channel according to setVal. With 1, the scaled default is written once and
    ''' setVal is cleared. With 2, the current edit value is written again on every call. With 0,
    ''' editValue is only refreshed from the channel. The numeric send returns its input or 0 on
    ''' failure, so a failed write leaves editValue at div(0).
    ''' </summary>
    Public Overrides Sub sendDefaults()
        For Each ch As extch In d.dat.ch
            With ch
                Select Case .setVal
                    Case 1
                        .editValue = .div(send(ch.addr, .mul(.defaultValue)))
                        ' Clearing the flag makes the default go out only on the first call.
                        .setVal = 0
                    Case 2
                        .editValue = .div(send(ch.addr, .mul(.editValue)))
                    Case 0
                        .editValue = .div(ch.getdbl)
                End Select
            End With
        Next
    End Sub

    ''' <summary>
    ''' A NaN limit leaves that side open. For example, with maxv 100 and minv NaN, 150 becomes 100
    ''' and -5 stays -5.
    ''' </summary>
    Private Function clampValue(ByVal b As extch, ByVal c As Double) As Double
        If Not Double.IsNaN(b.maxv) AndAlso c > b.maxv Then Return b.maxv
        If Not Double.IsNaN(b.minv) AndAlso c < b.minv Then Return b.minv
        Return c
    End Function

    ''' <summary>
    ''' An array member writes to its array's propPtr rather than to its own addr. The text is
    ''' recorded in changed before anything is sent, even for types 2 and 3, which then send
    ''' nothing.
    ''' </summary>
    Public Overrides Sub sendStrToCh(ByVal c As extch, ByVal str As String)
        Dim pp As Integer
        If c.arrayC = -1 Then
            pp = c.addr
        Else
            pp = d.dat.array(c.arrayC).propPtr
        End If
        changed(c.name) = str
        ' base -1 sends the raw text, -2 sends the clamped, scaled value as the bit pattern of a
        ' 32-bit float, and any other base sends a clamped numeric value.
        If c.base = -1 Then
            send(pp, str)
        ElseIf c.base = -2 Then
            Dim ff As Single = c.mul(clampValue(c, str2val(str)))
            Dim b() As Byte = BitConverter.GetBytes(ff)
            ' With len 4 and terminate False, the byte overload loops only for i = 0, so exactly
            ' one word goes to pp.
            send(pp, b, 4, False)
        Else
            Dim val As Double = clampValue(c, str2val(str))
            Select Case c.type
                Case 2, 3
                    Exit Sub
                Case 1
                    ' Only type 1 keeps the clamped, unscaled value as its edit value.
                    c.editValue = val
            End Select
            send(pp, c.mul(val))
        End If
    End Sub


    ''' <summary>
    ''' Any exception inside the Try, whether from the link or from converting val to the UInt32
    ''' result, returns 0 instead of propagating.
    ''' </summary>
    Public Overrides Function send(ByVal cfg As Integer, ByVal val As Double, Optional ByVal flush As Boolean = True) As UInt32
        Try
            d.com.Send(cfg, val, flush)
            Return val
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Overrides Sub sendcmd(ByVal val As Byte, Optional ByVal flush As Boolean = True)
        d.com.Sendcmd(val, flush)
    End Sub

    Public Overrides Sub sendterm(ByVal val As Byte, Optional ByVal flush As Boolean = True)
        d.com.Sendterm(val, flush)
    End Sub

    Public Overrides Function send(ByVal cfg As Integer, ByVal val As Integer, Optional ByVal flush As Boolean = True) As UInt32
        Try
            d.com.Send(cfg, val, flush)
            Return val
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The text is converted to ASCII bytes, so characters outside ASCII become '?'. It is then
    ''' sent with len = Length-1 and terminate True, which makes the last word zero-padded.
    ''' </summary>
    Public Overrides Function [send](ByVal cfg As Integer, ByVal val As String, Optional ByVal flush As Boolean = True) As String
        Try
            Dim b() As Byte
            Dim encoding As New System.Text.ASCIIEncoding()
            b = encoding.GetBytes(val)
            send(cfg, b, b.Length - 1, True)
            Return val
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' Whole words go from b(i) to b(i+3) at cfg+i while i &lt;= len-3. With terminate, bytes
    ''' t..len go into a zeroed buffer and are sent as one more word. For "ABCDE" (len 4), "ABCD"
    ''' goes to cfg and "E" with three zero bytes goes to cfg+4. For "ABCD" (len 3), an all-zero
    ''' word goes to cfg+4, and an empty string sends one zero word at cfg. The result is always 0.
    ''' </summary>
    Public Overrides Function send(ByVal cfg As Integer, ByVal b() As Byte, ByVal len As Integer, ByVal terminate As Boolean, Optional ByVal flush As Boolean = True) As UInt32
        Try
            ' bb(4) has indexes 0 to 4, but only the first four are read; the tail copy fills at
            ' most three of them, so at least one zero byte follows the text.
            Dim bb(4) As Byte
            Dim val As Integer
            Dim i As Integer
            For i = 0 To len - 3 Step 4
                val = BitConverter.ToInt32(b, i)
                d.com.Send(cfg + i, val, flush)
            Next
            Dim t As Integer = i
            If terminate Then
                For i = t To len
                    bb(i - t) = b(i)
                Next
                val = BitConverter.ToInt32(bb, 0)
                d.com.Send(cfg + t, val, flush)
            End If
            Return 0
        Catch ex As Exception
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' Reads the same 32 bits as an IEEE single; for example, the integer 1065353216 gives 1.0.
    ''' </summary>
    Public Overrides Function fromfloat(ByVal i As Integer) As Double
        Dim b() As Byte = BitConverter.GetBytes(i)
        Return BitConverter.ToSingle(b, 0)
    End Function

    ''' <summary>
    ''' Removes the base folder as a case-insensitive text prefix, so "C:\App" and "c:\app\x.cfg"
    ''' give "\x.cfg". A path that does not match is returned unchanged.
    ''' </summary>
    Public Overrides Function makeFileShort(ByVal bd As String, ByVal f As String) As String
        If f.StartsWith(bd, StringComparison.CurrentCultureIgnoreCase) Then
            Return f.Substring(bd.Length)
        End If
        Return f
    End Function

    ''' <summary>
    ''' Nothing or "" becomes "/", which turns into the base folder itself. A path that does not
    ''' start with "/" is returned as it is, and "/docs/a.txt" is joined under bd as "docs/a.txt".
    ''' </summary>
    Public Overrides Function makeFileLong(ByVal bd As String, ByVal inp As String) As String
        If inp = Nothing Then inp = "/"
        If inp(0) <> "/" Then Return inp ' it is already long
        inp = inp.Substring(1)
        Return IO.Path.Combine(bd, inp)
    End Function


    ''' <summary>
    ''' "on" and "off" in any case give 1 and 0. A leading "&amp;" reads hex ("&amp;FF" is 255) and
    ''' "%" reads binary ("%101" is 5); anything else goes to unsci. On any exception, including
    ''' s(0) on an empty string, the error is traced and the function ends without a Return, so it
    ''' yields 0.
    ''' </summary>
    Public Overrides Function str2val(ByVal s As String) As Double
        Dim stlw As String = s.ToLower()
        Try
            If stlw = "on" Then
                Return 1
            ElseIf stlw = "off" Then
                Return 0
            End If

            If s(0) = "&"c Then
                Return Convert.ToUInt32(s.Substring(1), 16)
            End If

            If s(0) = "%"c Then
                Return Convert.ToUInt32(s.Substring(1), 2)
            End If

            Return unsci(s)
        Catch ex As Exception
            extd.errTrace(ex)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the undo snapshot with the current widget tree serialised into a new XML document.
    ''' </summary>
    Public Overrides Sub addUndo()
        undoX = New xmldocument2
        undoX.AppendChild(widgets.toXML(undoX))
    End Sub

    ''' <summary>
    ''' Does nothing when disconnected or when qslen is 0, and an open scope handles the update
    ''' itself. Otherwise it writes the trigger block at fixed offsets from qsptr, and only the
    ''' final command passes flush True.
    ''' </summary>
    Public Overrides Sub updateFrame()
        If Not d.connected Then
            Exit Sub
        End If
        If (qslen = 0) Then Exit Sub

        If (mpscope IsNot Nothing) Then
            mpscope.doupdateframe()
            Exit Sub
        End If

        ' With no frame graph, only the mask word is zeroed before the command is issued.
        If framegraph Is Nothing Then
            d.com.Send(extd.qsptr, 0, False)
            d.com.Sendcmd(3, True)
            Exit Sub
        End If
        With framegraph
            ' An active trigger writes v1 at +4, v2 at +8, the mask at +0 and 1 at +16; an
            ' inactive one zeroes the mask and +16.
            If .tr.isactive() Then
                d.com.Send(extd.qsptr + 4, .tr.v1, False)
                d.com.Send(extd.qsptr + 8, .tr.v2, False)
                d.com.Send(extd.qsptr, .tr.mask, False)
                d.com.Send(extd.qsptr + 16, 1, False)
            Else
                d.com.Send(extd.qsptr, 0, False)
                d.com.Send(extd.qsptr + 16, 0, False)
            End If
            ' Must run before the +20 write, because it recomputes extd.framects, which is sent
            ' next.
            updateFrameHz(framegraph.timeScreen)
            d.com.Send(extd.qsptr + 20, extd.framects, False)
            d.com.Sendcmd(3, True)
        End With
    End Sub

    Private Sub sleepShort()
        System.Threading.Thread.Sleep(10)
    End Sub

    Public Overrides Sub doeeprom(ByVal s As String)
        mpscope.psadc.doeeprom(s)
    End Sub

    ''' <summary>
    ''' A zero timeScreen becomes 0.1, and because it is ByRef the caller's value changes too. hz =
    ''' 180/timeScreen and framects = propclk/hz; small counts are then snapped to the fixed steps
    ''' below and hz is recomputed. For example, with propclk 80,000,000, qslen 1464 and timeScreen
    ''' 0.000005, hz is 36,000,000, framects comes to about 2 (below 4), so framects becomes 0 and
    ''' hz becomes 20,000,000.
    ''' </summary>
    Public Sub updateFrameHz(ByRef timeScreen As Double)
        If timeScreen = 0 Then timeScreen = 0.1
        Dim hz As Long = 180 / timeScreen
        extd.framects = extd.propclk / hz
        Select Case extd.qslen
            Case 1464
                If extd.framects < 4 Then
                    extd.framects = 0
                    hz = extd.propclk \ 4
                ElseIf extd.framects < 17 Then
                    extd.framects = 1
                    hz = extd.propclk \ 16
                End If
            Case 5784
                Select Case extd.framects
                    Case Is <= 1
                        extd.framects = 0
                        hz = extd.propclk
                    Case Is <= 2
                        extd.framects = 2
                        hz = extd.propclk \ 2
                    Case Is <= 4
                        extd.framects = 4
                        hz = extd.propclk \ 4
                End Select
            Case Else
                ' Any qslen other than the two handled values stops here with an exception.
                Throw New Exception("error 77")
        End Select
        ' Only modes other than 0 copy the result into timeFrame straight away.
        extd.timeFrameTmp = d.cfg.framesamples / hz
        If extd.mode <> 0 Then extd.timeFrame = extd.timeFrameTmp
    End Sub

    ''' <summary>
    ''' Without a snapshot there is nothing to restore. Otherwise widgets is cleared and the
    ''' background reloads the widget tree from extd.undoX before the configuration is applied
    ''' again.
    ''' </summary>
    Public Overrides Sub reset()
        If undoX Is Nothing Then Exit Sub
        Dim page As Integer = gtabs.TabIndex
        widgets = Nothing
        CType(gr, WidgetBgnd).loadwidget(extd.undoX)
        WidgetBgnd.fromcfg()
    End Sub

    Public Overrides Sub msg(ByVal str As String, Optional ByVal r As String = "Error")
        msgl(str, String.Empty, r)
    End Sub
    ''' <summary>
    ''' When called from a worker thread, it queues itself on the form's thread with BeginInvoke and
    ''' returns without waiting. On the UI thread, it shows the modal message with inmsg set for the
    ''' duration and then traces the text.
    ''' </summary>
    Public Overrides Sub msgl(ByVal str As String, ByVal link As String, Optional ByVal r As String = "Error")
        If mf.InvokeRequired Then
            mf.BeginInvoke(New Invoker(AddressOf msgl), str, link, r)
        Else
            inmsg = True
            LMsg.Show(mf, str, link, r)
            inmsg = False
            Tracer(str, 0)
        End If
    End Sub


    Public Overrides Sub viewtext(ByVal s As String, ByVal t As String)
        Using vt As New Global.vplib.viewText()
            vt.Text = t
            vt.TextBox1.Text = s
            ' Puts the caret at the end so the newest text is in view.
            vt.TextBox1.SelectionStart = s.Length
            vt.ShowDialog(mf)
        End Using
    End Sub

    ''' <summary>
    ''' Returns False when not running. It disconnects first and ignores any failure there. If
    ''' errTrace reports the error as handled, it returns True without a dialog. inerr blocks nested
    ''' dialogs, so an error raised while one is open returns False. The TypeOf checks run in order
    ''' and the first match decides the layout.
    ''' </summary>
    Public Overrides Function errmsg(ByVal ex As Exception, ByVal exp As String, Optional ByVal l As String = "") As Boolean
        If Not extd.running Then Return False
        Dim showMsgBox As Boolean = True
        Dim rt As New RichTextBox
        Dim lab As New Label
        Dim llab As New LinkLabel
        Try
            disconnectProp()
        Catch ex2 As Exception
        End Try
        If ex Is Nothing Then
            ex = New Exception(String.Empty)
        ElseIf TypeOf ex Is vpex Then
            ' A vpex carries its own link, which replaces the l argument.
            l = CType(ex, vpex).link
        End If
        ' Ignoring this result would show a dialog for errors that errTrace already dealt with.
        If extd.errTrace(ex) Then
            inerr = False
            Return True
        End If
        If inerr Then Return False
        inerr = True
        inmsg = True

        Dim ln As Integer
        ' A link turns on the label pair and is built from weburl with "set" placed before the
        ' key.
        If l > String.Empty Then
            l = String.Format(extd.weburl, "set" + l)
            llab.Text = l
            lab.Visible = True
            llab.Visible = True
        Else
            lab.Visible = False
            llab.Visible = False
        End If
        rt.Text = exp + vbCrLf
        Dim tr As String = getTrace()
        ln = exp.Length
        Dim err As String
        Dim st As Integer
        Dim errline As Integer
        Dim sl As Integer
        Dim sr As Integer
        Dim cs As Integer
        Dim cl As Integer

        Try
            If TypeOf ex Is xmlEx Then
                With CType(ex, xmlEx)
                    err = "XML error"
                    st = rt.TextLength
                    ' getxmlfromline sets errline through ByRef. A positive pos marks 10
                    ' characters in red, counted from the start of the XML block.
                    rt.Text += getxmlfromline(.line, st, errline)
                    If .pos > 0 Then
                        sr = .pos + st
                        sl = 10
                    End If

                End With
            ElseIf TypeOf ex Is vpcfgex Then
                ' Configuration and plain vpex errors use the simpler UserErrMsg dialog, and
                ' rt.Text is replaced rather than appended to.
                showMsgBox = False
                With CType(ex, vpcfgex)
                    err = "Configuration error"
                    rt.Text = ex.Message
                    rt.Text += vbCrLf + vbCrLf + "Full filename:" + vbCrLf

                End With
            ElseIf TypeOf ex Is wdgtex
                With CType(ex, wdgtex)
                    err = "Widget error"
                    If Not .wdgt Is Nothing Then
                        rt.Text += $"Widget {.wdgt.name}, {.wdgt.type}{vbCrLf}"
                        st = rt.TextLength
                        rt.Text += .wdgt.getxml(st, errline) + vbCrLf
                    End If

                    If .wdgt IsNot Nothing AndAlso d.cfg.hasEntry(.wdgt.name) Then
                        rt.Text += vbCrLf + "Widget Configuration data:" + vbCrLf
                        Dim txt As String
                        txt = .wdgt.name + ":" + d.cfg.cfgstring(.wdgt.name) + vbCrLf
                        ' cs and cl record where the configuration line sits so it can be shown
                        ' smaller and indented later.
                        cs = rt.TextLength
                        cl = txt.Length
                        rt.Text += txt + vbCrLf + vbCrLf
                    End If
                End With
            ElseIf TypeOf ex Is vpex
                showMsgBox = False
                With CType(ex, vpex)
                    err = "vp error"
                    rt.Text = ex.Message
                End With
            Else
                err = "vp error"
                rt.Text += ex.Message + vbCrLf
            End If
            If Not ex.InnerException Is Nothing Then
                rt.Text += vbCrLf + "inner exception:"
                ' After this loop, ex is the innermost exception, so the stack trace below is the
                ' innermost one.
                While (Not ex.InnerException Is Nothing)
                    ex = ex.InnerException
                    rt.Text += vbCrLf + " ." + ex.Message
                End While
            End If
            Console.Out.WriteLine(rt.Text)
            tr += vbCrLf + "Exception:" + ex.StackTrace
            Console.Out.WriteLine(ex.StackTrace)
            If Not ex.InnerException Is Nothing Then
                tr += " --- Inner exception:" + ex.InnerException.StackTrace
            End If
            extd.dbg(tr)

            ' Bolds the first exp.Length characters, the headline written first.
            rt.Select(0, ln)
            Dim fontb As New Drawing.Font("Helvetica", 12, FontStyle.Bold)
            rt.SelectionFont = fontb
            If cl > 0 Then
                rt.Select(cs, cl)
                Dim font2 As New Drawing.Font("Helvetica", 8)
                rt.SelectionFont = font2
                rt.SelectionIndent = 30
                ' Selecting the character after the block and setting its indent to 0 keeps the
                ' indent from spreading to later text.
                rt.Select(cs + cl + 1, 1)
                rt.SelectionIndent = 0
            End If
            If errline > 0 Then
                rt.Select(st, errline)
                Dim font2 As New Drawing.Font("Helvetica", 8)
                rt.SelectionFont = font2
                rt.SelectionIndent = 30
                rt.Select(st + errline + 1, 1)
                rt.SelectionIndent = 0
            End If
            If sl > 0 Then
                rt.Select(sr, sl)
                rt.SelectionColor = Color.Red
            End If
            rt.DeselectAll()

            Dim b As Boolean
            If showMsgBox Then
                Using em As New vpwidget.ErrMsg
                    em.upd(lab, llab, rt, tr)
                    em.ShowDialog(mf)
                    b = em.DialogResult = DialogResult.Abort
                End Using
            Else
                Using em As New UserErrMsg
                    em.Text = err
                    em.RichTextBox1.Text = rt.Text
                    em.LinkLabel.Text = l
                    em.LinkLabel.Visible = l > String.Empty
                    em.Label.Visible = l > String.Empty
                    em.ShowDialog(mf)
                    b = em.DialogResult = DialogResult.Abort
                End Using
            End If
            ' Choosing Abort in either dialog closes the main form.
            If b Then mf.Close()
        Catch ex2 As Exception
            ' Any failure while building or showing the dialog is reported as a plain message
            ' instead.
            msg("error showing error " + ex.Message + vbCrLf + ex2.Message)
        End Try
        ' The flags are reset on every path that reaches here, so the next error can open a
        ' dialog.
        inerr = False
        inmsg = False
    End Function


    ''' <summary>
    ''' Each entry is expanded against %VAR% references and set in this process's environment, which
    ''' the child inherits. Standard error goes to the err handler through asynchronous reads.
    ''' Standard output is redirected but not read here, so the caller has to drain it. A failed
    ''' start shows a message and returns Nothing.
    ''' </summary>
    Public Overrides Function callDos(ByVal setd As Generic.Dictionary(Of String, String), ByVal app As String, ByVal workingdir As String, ByVal arg As String, ByVal err As DataReceivedEventHandler) As Diagnostics.Process
        Dim myProcess As New Diagnostics.Process()
        Dim v As String
        Dim vn As String
        For Each v In setd.Keys
            vn = Environment.ExpandEnvironmentVariables(setd(v))
            Environment.SetEnvironmentVariable(v, vn)
        Next
        With myProcess.StartInfo
            .FileName = app
            ' Reading EnvironmentVariables copies the current process environment, which already
            ' includes the values set above.
            Dim temp As String = .EnvironmentVariables("TEMP")
            .UseShellExecute = False
            .WorkingDirectory = workingdir
            .CreateNoWindow = True

            .RedirectStandardError = True
            AddHandler myProcess.ErrorDataReceived, err
            .RedirectStandardOutput = True
            .Arguments = arg
            Try
                myProcess.Start()
            Catch ex As Exception
                extd.msg("Error executing " + .FileName + ": " + ex.Message)
                Return Nothing
            End Try
        End With
        myProcess.BeginErrorReadLine()
        Return myProcess
    End Function


    Public Overrides Sub firstview2()
        ' A tab tagged "1" skips the first-view setup.
        If CStr(gtabs.SelectedTab.Tag) = "1" Then Exit Sub
        firstView()
    End Sub

    Public Overrides Function connectProp(Optional ByVal wait As Boolean = False) As Boolean
        d.how = 1
        ' Runs doLink under a progress dialog with the 5000 limit and sleepShort between tries;
        ' success means the runner returned 1.
        Return ProgressD.run(md, "Connecting the Propeller", 5000, AddressOf doLink, String.Empty, AddressOf sleepShort) = 1
    End Function

    ''' <summary>
    ''' The previous result is cleared and the file to run is taken before each link attempt.
    ''' </summary>
    Private Function doLink() As Boolean
        d.rslt = String.Empty
        d.fn = startupopt.fn
        Return linkG.link()
    End Function

    Public Overrides Function pause() As Boolean
        Return linkG.pause()
    End Function

    Public Overrides Function disconnectProp() As Boolean
        Return linkG.disconnect()
    End Function


    ''' <summary>
    ''' Treats fzdata as packed bytes, four per word with the lowest byte first. For example, n = 6
    ''' reads bits 16–23 of fzdata(1).
    ''' </summary>
    Public Overrides Function fbyte(ByVal n As Integer) As Integer
        Dim i As Integer = n >> 2
        Select Case n And 3
            Case 0
                Return fzdata(i) And 255
            Case 1
                Return (fzdata(i) >> 8) And 255
            Case 2
                Return (fzdata(i) >> 16) And 255
            Case 3
                Return (fzdata(i) >> 24) And 255
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Same mapping as fbyte, through BitConverter's machine byte order; the word is split into
    ''' bytes, one byte is replaced, and the word is rebuilt.
    ''' </summary>
    Public Overrides Sub setfbyte(ByVal n As Integer, ByVal v As Integer)
        Dim b(4) As Byte
        Dim i As Integer = Math.Floor(n / 4.0)
        b = BitConverter.GetBytes(fzdata(i))
        b(n And 3) = v
        fzdata(i) = BitConverter.ToInt32(b, 0)
    End Sub

    ''' <summary>
    ''' The destination is created even when the source does not exist. Folders are copied
    ''' recursively and existing files are overwritten.
    ''' </summary>
    Public Sub copydir(ByVal src As String, ByVal dst As String)
        If Not dst.EndsWith(IO.Path.DirectorySeparatorChar) Then
            dst += IO.Path.DirectorySeparatorChar
        End If
        If Not IO.Directory.Exists(dst) Then
            IO.Directory.CreateDirectory(dst)
        End If
        If Not IO.Directory.Exists(src) Then Exit Sub
        For Each f As String In IO.Directory.GetFileSystemEntries(src)
            If IO.Directory.Exists(f) Then
                copydir(f, dst + IO.Path.GetFileName(f))

            Else
                IO.File.Copy(f, dst + IO.Path.GetFileName(f), True)

            End If
        Next

    End Sub

    Overrides Function initfirm(ByVal sdir As String, ByVal ext2 As String) As Boolean

        ' One brush is made for each color except the last.
        ReDim mbrush(mcolors.Length - 2)
        Dim c As Integer
        For c = 0 To mcolors.Length - 2
            mbrush(c) = New SolidBrush(mcolors(c))
        Next
        appdir = sdir
        userdir = pcmb(My.Computer.FileSystem.SpecialDirectories.MyDocuments, ext2)
        docsdir = pcmb(appdir, "docs")
        ' Startup stops when the system clock reads earlier than a fixed date.
        If DateTime.Now < #08/02/2014# Then
            Throw New Exception("Clock is set before last build-date!")
        End If
        libdir = pcmb(appdir, "libs")
        visdir = pcmb(appdir, "vis")
        plugindir = pcmb(appdir, "plugins")
        cfgdir = pcmb(appdir, "configs")

        Dim b As Boolean
        Try
            b = My.Settings.iupgraded
        Catch ex As System.Configuration.ConfigurationException

            ' When the settings file cannot be read, its path is taken from the inner exception or
            ' from its message. The file is then deleted, a new instance is started, and this one
            ' is killed.
            If Not ex.InnerException Is Nothing AndAlso TypeOf ex.InnerException Is System.Configuration.ConfigurationException Then
                Dim en As System.Configuration.ConfigurationException = CType(ex.InnerException, System.Configuration.ConfigurationException)
                Dim s As String = en.Filename
                Dim m1 As System.Text.RegularExpressions.Match

                If s = String.Empty Then
                    m1 = System.Text.RegularExpressions.Regex.Match(ex.InnerException.Message, "Configuration file:(.*)")
                    If m1.Success Then
                        s = m1.Groups(1).Value
                    End If
                End If
                If s > String.Empty Then
                    IO.File.Delete(s)
                    Application.Restart()
                    Process.GetCurrentProcess.Kill()
                End If
            End If
        End Try

        ' On first run the previous settings are upgraded and the flag is saved so this happens
        ' only once.
        If Not b Then
            My.Settings.Upgrade()
            My.Settings.iupgraded = True
            My.Settings.Save()
            extd.freshinstall = True
        End If
        If mono Then
            userdir = appdir
            docsdir = appdir
        Else
            setdll()
            ' In mode 0, the docs are copied into the user folder on a fresh install or when the
            ' checked subfolder is missing.
            If extd.mode = 0 AndAlso (extd.freshinstall Or Not IO.Directory.Exists(pcmb(userdir, "<unreadable>"))) Then
                copydir(pcmb(appdir, "docs"), userdir)
            End If
            If extd.mode = 2 Then
                Dim d As String = pcmb(userdir, ".arduinoIDE")
                If IO.Directory.Exists(d) Then
                    Dim f As String = pcmb2(d, ".arduinoIDE", "preferences.txt")
                    If IO.File.Exists(f) Then
                        Dim lines() As String = IO.File.ReadAllLines(f)
                        ' A preferences file whose first line is "#IDE" means the folder is
                        ' already set up, so the copying below is skipped.
                        If lines(0) = "#IDE" Then
                            GoTo lab
                        End If
                    End If
                End If
                copydir(pcmb2(appdir, ".arduinoIDE", "config"), d)
                copydir(pcmb2(appdir, ".arduinoIDE", "Arduino15"), pcmb(userdir, "Arduino15"))
            End If
        End If
lab:
        extd.dbg("setting userdir:" + userdir)
        ' A saved folder setting takes priority over userdir.
        dir = If(My.Settings.dir = String.Empty, userdir, My.Settings.dir)

        If extd.mode <> 1 Then parallaxDir = findprop()
    End Function

    ''' <summary>
    ''' Tries three roots in order and takes the first match; if none matches, the plugins folder
    ''' with a trailing separator is returned.
    ''' </summary>
    Public Function findprop() As String
        Dim fn As String = pcmb(extd.appdir, "plugins") + IO.Path.DirectorySeparatorChar
        If findprop2(IO.Path.DirectorySeparatorChar, fn) Then Return fn
        If findprop2("<unreadable>", fn) Then Return fn
        If findprop2("<unreadable>", fn) Then Return fn

        Return fn
    End Function

    ''' <summary>
    ''' Scans the top-level folders of r for the fixed chains of folder prefixes. fn changes only on
    ''' success, and errors are logged and give False.
    ''' </summary>
    Public Function findprop2(ByVal r As String, ByRef fn As String) As Boolean
        Dim ditop As IO.DirectoryInfo
        Try
            ditop = New IO.DirectoryInfo(r)
            For Each di In ditop.GetDirectories
                If di.Name.StartsWith("P2") Then
                    For Each di2 In di.GetDirectories
                        If di2.Name.StartsWith("Tools") Then
                            For Each di3 In di2.GetDirectories()
                                If di3.Name.StartsWith("BSTC Tunnel") Then
                                    fn = di3.FullName + IO.Path.DirectorySeparatorChar
                                    Return True
                                End If
                            Next
                        End If
                    Next
                End If
                If di.Name.StartsWith("Propeller") Then
                    For Each di2 In di.GetDirectories
                        If di2.Name.StartsWith("Parallax") Then
                            Dim xx() As IO.DirectoryInfo
                            xx = di2.GetDirectories()

                            ' Sorting in descending name order means that of folders named "X 2"
                            ' and "X 1", "X 2" is tried first.
                            Array.Sort(xx, Function(a As IO.DirectoryInfo, b As IO.DirectoryInfo) String.Compare(b.Name, a.Name))
                            For Each di3 In xx
                                If di3.Name.StartsWith("Propeller Tool") Then
                                    For Each di4 In di3.GetDirectories()
                                        If di4.Name.StartsWith("Tools", StringComparison.CurrentCultureIgnoreCase) Then
                                            fn = di4.FullName + IO.Path.DirectorySeparatorChar
                                            Return True
                                        End If
                                    Next
                                    ' A matching tool folder without a Tools subfolder is returned
                                    ' itself.
                                    fn = di3.FullName + IO.Path.DirectorySeparatorChar
                                    Return True
                                End If
                            Next
                        End If
                    Next
                End If
            Next

        Catch ex As Exception
            extd.dbg("error in findProp:" + ex.Message)
        End Try
        Return False
    End Function

    Public Sub setdll()
        Try
            ' If the call fails, the user is told, and every plugin DLL is copied next to the
            ' application, overwriting existing files; copy errors are ignored.
            SetDllDirectory(extd.plugindir)
        Catch
            msg("x64 problem -- this can be ignored,trying to solve it", "")
            Tracer("using global methods on x86 to solve error", 1)
            Try
                Dim ditop As New IO.DirectoryInfo(extd.plugindir + IO.Path.DirectorySeparatorChar)
                Dim fs() As IO.FileInfo = ditop.GetFiles("*.dll")
                For Each f1 In fs
                    Dim f As String = f1.FullName
                    Dim t As String = appdir + f.Substring(f.LastIndexOf(IO.Path.DirectorySeparatorChar))
                    IO.File.Copy(f, t, True)
                Next
            Catch ex As Exception
            End Try
        End Try
    End Sub

    Public Overrides Function getcfgtext(Optional fmt As String = "{0}:{1}{2}") As String
        ' Widgets are passed only when a widget background exists.
        Return d.cfg.getcfgtext(d, gtabs.SelectedTab.Text, If(gr Is Nothing, Nothing, widgets), fmt)
    End Function

    ''' <summary>
    ''' Keeps the most recent file first with no duplicates and at most 10 entries; for example,
    ''' adding b to [a,b,c] gives [b,a,c]. The current folder is saved as well.
    ''' </summary>
    Public Overrides Sub addrecent(ByVal fn As String)
        Dim recent As New List(Of String)
        recent.AddRange(split(My.Settings.recent, "<unreadable>"))
        Dim i As Integer = recent.IndexOf(fn)
        If i > -1 Then
            recent.RemoveAt(i)
        End If
        recent.Insert(0, fn)
        If recent.Count > 10 Then recent.RemoveAt(10)
        My.Settings.recent = joinc(recent, "<unreadable>")
        My.Settings.dir = dir
        My.Settings.Save()
    End Sub


    ''' <summary>
    ''' Rounds r up to 1, 2 or 5 times a power of ten, and off records which step was used (0, 1 or
    ''' 2). For example, 37 has factor 10 and lies between 20 and 50, so it becomes 50 with off 2;
    ''' 100 stays 100 with off 0. Zero gives 1.
    ''' </summary>
    Public Overrides Function niceScale(ByVal r As Double, ByRef off As Integer) As Double
        If r = 0 Then
            off = 0
            Return 1
        End If
        Dim rr As Double = Math.Log10(r)
        Dim factor As Double = 10 ^ Math.Floor(rr)
        If r > 5 * factor Then
            r = 10 * factor
            off = 0
        ElseIf r > 2 * factor Then
            r = 5 * factor
            off = 2
        ElseIf r > factor Then
            r = 2 * factor
            off = 1
        Else
            r = factor
            off = 0
        End If
        Return r
    End Function

    Public Overrides Function unsciU(v As String, ch As extch) As Double
        Return ch.mul(unsci(v))
    End Function

    Public Overrides Function unsci(v As String) As Double
        ' Both a literal degree sign and its HTML entity are removed before parsing.
        v = v.Replace("°", "&deg;").Replace("&deg;", "")
        ' The sentinel strings map to fixed numbers.
        If v = "N/a" Then Return 0
        If v = "untested" Then Return 99999
        ' Only the first letter counts. A letter at index t of sciStr scales by 10^(3t-9), so
        ' index 3 leaves the value unchanged and index 4 multiplies by 1000; a letter not in
        ' sciStr is ignored.
        For i As Integer = 0 To v.Length - 1
            Dim c As Char = v(i)
            If Char.IsLetter(c) Then
                Dim t As Integer = 0
                For t = 0 To sciStr.Length - 1
                    If sciStr(t) = c Then
                        Return pval(v) * (10 ^ ((t * 3) - 9))
                    End If
                Next
                Return pval(v)

            End If
        Next
        Return pval(v)
    End Function

    Public Overrides Function getmy(ByVal s As String) As Object
        Select Case s
            Case "recent" : Return My.Settings.recent
            Case "baudrate" : Return My.Settings.baud
        End Select
        ' Unknown keys give an empty string.
        Return ""
    End Function

    ''' <summary>
    ''' NaN and anything smaller in size than 1e-9, including 0, give "N/a", and above 1e12 give
    ''' "untested". Otherwise f = floor(floor(log10|v|)/3), and the value is divided by 10^(3f) with
    ''' suffix sciStr(f+3). For example, 4700 gives 4.7 with sciStr(4) and 0.15 gives 150 with
    ''' sciStr(2). Any exception gives "N/a".
    ''' </summary>
    Public Overrides Function sciString(ByVal v As Double, ByVal fmt As String, Optional ByVal n As Integer = 3) As String
        Try
            Dim f As Integer
            Dim av As Double = Math.Abs(v)
            If Double.IsNaN(v) Or av < 0.000000001 Then Return "N/a"
            If av > 1000000000000 Then Return "untested"
            ' Values from 0.2 up to 1 are printed without a suffix instead of being scaled by the
            ' f = -1 step.
            If av < 1 And av >= 0.2 Then Return String.Format(fmt, CDec(v), String.Empty)

            f = Math.Floor(Math.Floor(Math.Log10(av)) / 3)
            Dim fff As Double = v / (10 ^ (3 * f))
            Return String.Format(fmt, CDec(fff), sciStr(f + 3))

        Catch ex As Exception

        End Try
        Return "N/a"
    End Function

    ''' <summary>
    ''' Matches the sciStr index that sciString uses for positive values; zero and negative values
    ''' give 0.
    ''' </summary>
    Public Overrides Function getunit(ByVal v As Double) As Integer
        Select Case v
            Case < 0.000001 : Return 0
            Case < 0.001 : Return 1
            Case < 1 : Return 2
            Case < 1000 : Return 3
            Case < 1000000 : Return 4
            Case < 1000000000 : Return 5
            Case Else : Return 6
        End Select
    End Function

End Class
