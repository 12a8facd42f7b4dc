' Builds an editor-and-debugger window and runs its debug loop. At construction it restores saved
' split sizes, builds a tree of split panels and panes from an XML layout description, and starts
' a background polling thread. Toolbar buttons and the numbered commands in dothis start compiles,
' runs, loads and stepping through adb. Each run or step call that succeeds goes through setrun,
' which records the running flag and hands the button and current-line-marker update to the UI
' thread through sr. The polling thread follows the debugger only while setdbgmode has set
' pausewatch. Every editor tab carries a tabdata in its Tag, and selecting a tab moves the
' previous tab's single control onto it and rebinds the debugger and device.
Imports System.Threading
Imports System.Drawing.Drawing2D
Imports System.IO
Imports Microsoft.Win32
Imports System.Threading.Thread
Imports System.Xml
Imports System.Text.RegularExpressions
Imports vpwidget
Imports vpwidget.globals

Public Class allW
Implements ExtData.doer

    ''' <summary>
    ''' Counter behind noname; it is incremented before formatting, so the first generated name uses
    ''' 1.
    ''' </summary>
    Private dn As Integer
    Public layoutdrag As Boolean
    Public splitroot As mysplit
    Private flagA As Boolean
    Private flagB As Boolean
    ''' <summary>
    ''' While set, the watch loop issues a step-into on every pass in which the device is not
    ''' running. Pause, stop, every step button and setdbgmode(0) clear it.
    ''' </summary>
    Public animate As Boolean
    Public hilite As Integer
    Private flagC As Boolean

    ''' <summary>
    ''' Registers the instance in extd.obj before InitializeComponent runs. Any layout or load
    ''' failure is reported through errmsg rather than thrown, so the watch thread is started either
    ''' way.
    ''' </summary>
    Public Sub New()
        Tracer("editor.init", 0)
        extd.obj("mdbg") = Me
        InitializeComponent()

        Try
            mdbg = Me
            mEditor.register()
            Dim xmldoc As XmlDocument = New XmlDocument()
            ' With no resolver, the XML loader does not fetch external resources that the layout
            ' file refers to.
            xmldoc.XmlResolver = Nothing
            xmldoc.Load(pcmb2(extd.plugindir, "mdbg", "layout.xml"))

            Me.BackColor = Color.White
            mf.SuspendLayout()

            ' Saved split sizes must be in layouts before the tree is built, because each split
            ' reads its percentage from layouts when it is created.
            initlayout(cb.windowsizes)

            ' The root is the first child of the first "split" element. Its descendants get
            ' location keys such as "root-1" and "root-2-1", and those keys index layouts.
            splitroot = initlayout(DirectCast(xmldoc.GetElementsByTagName("split").Item(0).ChildNodes.Item(0), XmlElement), "root")
            Me.Controls.Add(splitroot)

            splitroot.Dock = DockStyle.Fill
            mf.ResumeLayout()
            ' mintp is only assigned when the layout contains an interpreterDB element, so the
            ' refreshes are skipped without one.
            If mintp IsNot Nothing Then
                mintp.upd()
                mfiles.upd()
                mmem.upd()
            End If

        Catch ex As Exception
            extd.errmsg(ex, "initializing IDE", String.Empty)
        End Try

        ' As a background thread it does not keep the process alive after the window closes.
        ' Below-normal priority keeps the 60 ms polling behind UI work.
        watchthread = New System.Threading.Thread(AddressOf Me.watch)
        With watchthread
            .Priority = ThreadPriority.BelowNormal
            .IsBackground = True
            .Start()
        End With
        Tracer("initialize full IDE", 0)
    End Sub

    Friend WithEvents editTabs As TabControl

    ''' <summary>
    ''' Example: the third call with "noname" returns "Noname3 - noname". The counter is never
    ''' reset.
    ''' </summary>
    Public Function noname(ByVal s As String) As String
        dn += 1
        Return String.Format("Noname{0} - {1}", dn, s)
    End Function

    Public WithEvents debugb As System.Windows.Forms.ToolStripButton
    Public WithEvents runb As System.Windows.Forms.ToolStripButton
    Public WithEvents loadb As System.Windows.Forms.ToolStripButton
    Public WithEvents playb As System.Windows.Forms.ToolStripButton
    Public WithEvents pauseb As System.Windows.Forms.ToolStripButton
    Public WithEvents stopb As System.Windows.Forms.ToolStripButton
    Public WithEvents stepintob As System.Windows.Forms.ToolStripButton
    Public WithEvents stepoverb As System.Windows.Forms.ToolStripButton
    Public WithEvents stepoutb As System.Windows.Forms.ToolStripButton
    Public edittoolstrip As ToolStrip

    Public funclab() As String = New String() {"memory", "pins", "watch"}

    Dim watchthread As System.Threading.Thread
    Dim pausewatch As Boolean
    Public curPC As Integer
    Private lastunsaved As String
    Private lastname As String

    ''' <summary>
    ''' Polls until its thread is aborted. All other exceptions are traced, and polling continues on
    ''' the next pass.
    ''' </summary>
    Public Sub watch()
        Dim curmin As Integer
        Dim pval As Double
        Dim cmp As Boolean
        While True
            Try
                System.Threading.Thread.Sleep(60)

                ' Backs up unsaved editor data whenever the wall-clock minute differs from the
                ' last backup, so at most once per minute. curmin starts at 0, so the first backup
                ' happens on the first pass unless the minute is 0.
                If Not mEditor.mdata.unchanged Then
                    If DateTime.Now.Minute <> curmin Then
                        curmin = DateTime.Now.Minute
                        mEditor.backup()
                    End If
                End If
                mtermp.upd()
                ' pausewatch is true only while setdbgmode was last given a positive mode.
                If extd.hasDebug And pausewatch Then
                    ' On disconnect the current-line marker is removed and the state becomes
                    ' stopped. The rest of the pass is skipped until the next sleep.
                    If Not adb.Connected Then
                        If hascurind Then
                            mEditor.rmIndicator()
                            hascurind = False
                        End If
                        setrun(False)
                        Continue While
                    End If
                    ' GetVars fills wl. The watch and pin panes then redraw from it.
                    adb.GetVars(wl)
                    mwatch.upd()
                    mpins.upd()
                    ' The flag is cleared after the redraw, so the memory pane redraws once per
                    ' change rather than on every pass.
                    If extd.newmem Then
                        mmem.upd()
                        extd.newmem = False
                    End If

                    ' One-time synchronisation: parses each "init" config entry, sends defaults,
                    ' then clears dosync and singleshot so this block does not run again until
                    ' dosync is set. A failure disconnects and is reported as a vpcfgex.
                    If dosync AndAlso d.dat.nowintidx > 0 Then
                        Try
                            If d.cfg.hasEntry("init") Then
                                For Each scfg As String In d.cfg.get_cfglist("init")
                                    Dim conf As New editCh
                                    conf.parse(scfg)
                                Next
                            End If
                            extd.sendDefaults()
                            dosync = False
                            extd.singleshot = False

                            If extd.qslen > 0 Then extd.updateFrame()
                        Catch ex As Exception
                            extd.disconnectProp()
                            extd.errmsg(New vpcfgex(ex.Message), String.Empty, String.Empty)
                        End Try
                    End If
                    mprof.upd()


                    ' Evaluates the active while condition. Example: with name "x", mode '>', val
                    ' 10, iswhile True and x = 12, cmp is True and res is True. With iswhile False
                    ' the same values give False. If the name is not found in wl, res stays True.
                    With Me.whileV
                        Dim res As Boolean = True
                        If .started Then
                            If wl.getval(.name, pval) Then
                                Select Case .mode
                                    Case ">"c
                                        cmp = pval > .val
                                    Case "<"c
                                        cmp = pval < .val
                                    Case "="c
                                        cmp = pval = .val
                                End Select
                                res = (cmp = .iswhile)
                            End If
                            ' When EndWhile returns True the condition is finished. Otherwise the
                            ' device is marked running again.
                            If adb.EndWhile(res) Then
                                .started = False
                            Else : setrun(True)
                            End If
                        End If
                    End With

                    ' Animation: each pass in which the device is stopped issues another
                    ' step-into, giving continuous stepping.
                    If animate And Not extd.spinrun Then
                        If adb.DoStepInto() Then
                            setrun(True)
                        End If
                    End If

                    ' AtBreakpoint fills curPC, stackt and wl. Stopping here makes sr place the
                    ' current-line marker at curPC.
                    If adb.AtBreakpoint(curPC, stackt, wl) Then
                        setrun(False)
                    End If
                End If
            Catch ex As System.Threading.ThreadAbortException
                Exit While
            Catch se As Exception
                Tracer("error watching " & se.Message, 1)
            End Try
        End While
    End Sub


    ''' <summary>
    ''' Polls up to l + 1 times, 10 ms apart, and pumps events between checks. With the default 10
    ''' that is 11 checks, about 110 ms. Returns True as soon as the device is no longer running.
    ''' </summary>
    Public Function waitpaused(Optional ByVal l As Integer = 10) As Boolean
        For i = -l To 0
            If Not extd.spinrun Then
                Return True
            End If
            System.Threading.Thread.Sleep(10)
            extd.doevent()
        Next
        Return False
    End Function

    Public Sub setrun(ByVal isrunning As Boolean)

        ' Does nothing when the state is unchanged or extd has no debug support, so repeated calls
        ' from the watch loop do not re-trace or redraw.
        If extd.spinrun = isrunning Or Not extd.hasDebug Then Return

        trace(If(isrunning, "device running", "device waiting"))
        extd.spinrun = isrunning
        mcall.upd()
        ' setrun is called from the watch thread, so button and marker changes are queued onto the
        ' UI thread.
        BeginInvoke(New MethodInvoker(AddressOf sr))
    End Sub

    ''' <summary>
    ''' Pause is enabled only while running, and play and the three step buttons only while stopped.
    ''' When stopped, the current marker is drawn at curPC and hascurind records it so later passes
    ''' know to remove it.
    ''' </summary>
    Private Sub sr()
        pauseb.Enabled = extd.spinrun
        playb.Enabled = Not pauseb.Enabled
        stepintob.Enabled = playb.Enabled
        stepoverb.Enabled = playb.Enabled
        stepoutb.Enabled = playb.Enabled
        If extd.spinrun Then
            If hascurind Then
                mEditor.rmIndicator()
                hascurind = False
            End If
        Else
            mEditor.addIndicator(Editor.indicator.current, curPC, 0)
            hascurind = True
        End If
    End Sub


    ''' <summary>
    ''' Only when instrument returns False does fn name a file; its text then opens in a new unnamed
    ''' tab.
    ''' </summary>
    Public Sub viewInst(ByVal dbg As Boolean)
        Dim fn As String = String.Empty
        If DirectCast(adb, debuglogic).instrument(dbg, fn, String.Empty) Then
            Return
        End If
        Dim tp As New TabPage
        editTabs.TabPages.Add(tp)
        init(String.Empty, tp, noname("noname"), True, File.ReadAllText(fn))
    End Sub

    Public Function open(ByVal fn As String) As Boolean
        Return mEditor.open(fn)
    End Function

    ''' <summary>
    ''' The array order must be play, pause, stop, step into, step over, step out, load, run, debug.
    ''' Assigning the WithEvents fields attaches the Handles clauses below to these buttons.
    ''' </summary>
    Public Sub regButtons(ByVal a() As ToolStripItem)
        playb = CType(a(0), ToolStripButton)
        pauseb = CType(a(1), ToolStripButton)
        stopb = CType(a(2), ToolStripButton)
        stepintob = CType(a(3), ToolStripButton)
        stepoverb = CType(a(4), ToolStripButton)
        stepoutb = CType(a(5), ToolStripButton)
        loadb = a(6)
        runb = a(7)
        debugb = a(8)
    End Sub


    ''' <summary>
    ''' Descends through nested container controls to find the focused leaf control. Enter in a
    ''' single-line text box moves focus to the next control like Tab. A multiline box that accepts
    ''' Return gets False, so the key goes on to normal processing. On an exception the error is
    ''' reported and the default False is returned.
    ''' </summary>
    Protected Overloads Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Try
            Dim ctrl As Control = Me.ActiveControl
            While ctrl IsNot Nothing AndAlso ctrl.[GetType]().IsSubclassOf(GetType(ContainerControl))
                ctrl = DirectCast(ctrl, ContainerControl).ActiveControl
            End While
            If TypeOf ctrl Is TextBox AndAlso keyData = Keys.Enter Then
                Dim tb As TextBox = TryCast(ctrl, TextBox)
                If tb.Multiline AndAlso tb.AcceptsReturn Then
                    Return False
                End If
                Dim f As Form = Me.FindForm()
                f.SelectNextControl(f.ActiveControl, True, True, True, True)
                f.ActiveControl.Focus()
                Return True
            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        Catch ex As Exception
            extd.errmsg(ex, "processing key command", String.Empty)
        End Try

    End Function

    Public Sub doplay2(ByVal sender As Object, ByVal e As EventArgs) Handles debugb.Click, playb.Click
        dorun()
    End Sub
    ''' <summary>
    ''' With no debugger connection, a debug-run compile is started. With a connection, the run
    ''' resumes and only a successful DoRun marks the device running. vpex errors are shown with
    ''' their link.
    ''' </summary>
    Public Sub dorun()

        Tracer("doing dbg run", 0)

        Try
            If d.connected And Not extd.hasDebug Then
                extd.disconnectProp()
            End If
            If Not adb.Connected Then
                mdbg.docompileplus(compilerC.doS.debugrun, True, False, False)
            Else
                If adb.DoRun() Then
                    setrun(True)
                End If
            End If

        Catch ex As vpex
            extd.msgl(ex.Message, ex.link, "running")
        Catch ex As Exception
            extd.msg(ex.Message, "running")
        End Try

    End Sub
    ''' <summary>
    ''' Command 22 is a load compile and command 20 a debug-run compile; see dothis.
    ''' </summary>
    Public Sub doload(ByVal sender As Object, ByVal e As EventArgs) Handles loadb.Click
        dothis(22, Nothing)
    End Sub
    Public Sub dorun(ByVal sender As Object, ByVal e As EventArgs) Handles runb.Click
        dothis(20, Nothing)
    End Sub
    ''' <summary>
    ''' Clearing animate first keeps the watch loop from issuing another step right after the pause.
    ''' </summary>
    Public Sub pauseB_Click(ByVal sender As Object, ByVal e As EventArgs) Handles pauseb.Click
        animate = False
        If adb.DoPause Then
            setrun(True)
        End If
    End Sub

    ''' <summary>
    ''' Stops the debugger, hides the debug panes and resets the buttons through setdbgmode(0), then
    ''' calls rmhl(-1). Any exception is swallowed, so the button never raises.
    ''' </summary>
    Public Sub stopB_Click(ByVal sender As Object, ByVal e As EventArgs) Handles stopb.Click
        Try
            adb.DoStop()
            setrun(False)
            mdbg.setdbgmode(0)
            mEditor.rmhl(-1)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Each manual step clears animate so the watch loop's automatic stepping ends.
    ''' </summary>
    Public Sub stepIntoB_Click(ByVal sender As Object, ByVal e As EventArgs) Handles stepintob.Click
        animate = False
        If adb.DoStepInto Then
            setrun(True)
        End If
    End Sub
    Public Sub stepOverB_Click(ByVal sender As Object, ByVal e As EventArgs) Handles stepoverb.Click
        animate = False
        If adb.DoSingleStep Then
            setrun(True)
        End If
    End Sub

    Public Sub stepoutB_Click(ByVal sender As Object, ByVal e As EventArgs) Handles stepoutb.Click
        animate = False
        If adb.DoStepOut Then
            setrun(True)
        End If
    End Sub
    Public hascurind As Boolean

    ''' <summary>
    ''' Requires the control to sit directly in a TabPage that sits in a TabControl; otherwise the
    ''' DirectCast throws.
    ''' </summary>
    Public Function ismytab() As Boolean
        Dim tp As TabPage = DirectCast(Me.Parent, TabPage)
        Dim ts As TabControl = DirectCast(tp.Parent, TabControl)
        Return ts.SelectedTab Is tp
    End Function

    ''' <summary>
    ''' res 1 reports a link error with linkmsg, and res 2 shows the compile error from d. In every
    ''' case temporary files are removed and res is 1 on return.
    ''' </summary>
    Public Sub linktofindcompilebug(ByRef res As Integer)
        If res = 1 Then
            extd.msgl("Link Error " + linkmsg, String.Empty, "running")
        ElseIf res = 2 Then
            Me.showbug(d.lresult.Compile)
        End If
        cleanup()
        res = 1
    End Sub

    Private ftemplist As New List(Of String)
    Private flagD As Boolean
    Private oldname As String
    Private lastdir As String
    Private linkmsg As String

    ''' <summary>
    ''' Re-enables file-pane updates and deletes each listed temp file that still exists. The list
    ''' itself keeps its entries.
    ''' </summary>
    Public Sub cleanup()
        mfiles.noupd = False
        For Each t As String In ftemplist
            If File.Exists(t) Then
                File.Delete(t)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Command dispatcher. 0 saves the layout string into cb.windowsizes, then closes all tabs and
    ''' returns 0 if every tab closed or 1 if one was kept. The compile cases differ only in the
    ''' docompileplus mode and flags. Other cases return the default 0, and exceptions are
    ''' swallowed.
    ''' </summary>
    Public Function dothis(ByVal x As Integer, Optional ByVal y As Object = Nothing) As Integer Implements ExtData.doer.dothis
        Try
            Select Case x
                Case 0
                    cb.windowsizes = buc()
                    Return If(closeall("*"c), 0, 1)
                Case 16
                    extd.mainform.dothis(1000)
                    docompileplus(compilerC.doS.debugrun, True, False, False)
                Case 4, 5
                    EditorCtx()
                Case 14
                    showbug(CType(y, compilerC.CompileErr))
                Case 19
                    docompileplus(compilerC.doS.compilerun, False, False, False)
                Case 24
                    docompileplus(compilerC.doS.compilerun, False, False, True)
                Case 20
                    docompileplus(compilerC.doS.debugrun, False, False, False)
                Case 21
                    docompileplus(compilerC.doS.debugrun, False, True, False)
                Case 23
                    docompileplus(compilerC.doS.load, False, True, True)
                Case 22
                    docompileplus(compilerC.doS.load, False, False, True)
            End Select
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Returns 1 when the selected tab is unchanged or saving it succeeds, and 0 when the save
    ''' fails.
    ''' </summary>
    Private Function bub() As Integer 'boolean same
        Dim td As tabdata = DirectCast(Me.editTabs.SelectedTab.Tag, tabdata)
        If td.unchanged Then
            Return 1
        End If
        If Not mEditor.save(False) Then
            Return 0
        End If
        td = Nothing

        Return 1
    End Function
    ''' <summary>
    ''' Returns the closeT result for the close items and the save result for "&Save file"; every
    ''' other item returns False. Focus goes back to the editor afterwards.
    ''' </summary>
    Public Function doMenu(ByVal x As String) As Boolean
        Try
            Select Case x
                Case "Close tab (force)"
                    doMenu = closeT(True)
                Case "Exit Code Editing"
                    doMenu = closeT(True)
                Case "Close tab"
                    doMenu = closeT(False)
                Case "New file"
                    newtab(Nothing, String.Empty)
                Case "Open file..."
                    mEditor.open(String.Empty)
                Case "&Save file as..."
                    mEditor.save(True)
                Case "&Save file"
                    doMenu = mEditor.save(False)
                Case "Print..."
                    mEditor.print()
                Case "New Template from file..."
                    mEditor.template()
            End Select
            mEditor.Focus()
        Catch ex As Exception
            extd.errmsg(ex, "when executing file menu " & x, String.Empty)
        End Try

    End Function
    Public oldtab As TabPage

    ''' <summary>
    ''' Cancel in the save prompt, or a save that does not succeed, keeps the tab open and returns
    ''' False. With force set, closing the last tab first opens an empty one so the control never
    ''' ends up without tabs.
    ''' </summary>
    Public Function closeT(ByVal t As Boolean) As Boolean
        Dim selpage As TabPage = editTabs.SelectedTab
        Tracer("closeT", 0)
        Try
            ' A failure while reading tabdata or prompting is only traced, and closing continues.
            Dim td As tabdata = DirectCast(selpage.Tag, tabdata)
            If Not td.unchanged Then
                Select Case MessageBox.Show(Me, String.Format("{0} is changed, do you want to save?", td.nick), "Save file changes", MessageBoxButtons.YesNoCancel)
                    Case System.Windows.Forms.DialogResult.Yes
                        If Not doMenu("&Save file") Then Return False
                    Case System.Windows.Forms.DialogResult.No
                    Case System.Windows.Forms.DialogResult.Cancel
                        Return False
                End Select
            End If
            td = Nothing
        Catch ex As Exception
            Tracer("error1 " + ex.Message, 1)
        End Try

        If editTabs.TabPages.Count = 1 And t Then
            mdbg.newtab(Nothing, String.Empty)
        End If
        Try
            Dim i As Integer = editTabs.TabPages.IndexOf(selpage)
            ' Selects the neighbour before removing the page: closing index 3 selects index 2,
            ' while closing index 0 selects index 1, which becomes index 0 after the removal.
            i = If(i = 0, 1, i - 1)
            editTabs.SelectTab(editTabs.TabPages(i))
            editTabs.TabPages.Remove(selpage)
            Tracer("closeT select", 0)
        Catch ex As Exception
            Tracer("error2 " + ex.Message, 1)
        End Try
        Tracer("closeT done", 0)
        Return True
    End Function

    ''' <summary>
    ''' Compares tabdata.fn exactly and selects the first matching tab.
    ''' </summary>
    Public Function selectname(ByVal n As String) As Boolean
        For Each tp As TabPage In editTabs.TabPages
            If DirectCast(tp.Tag, tabdata).fn = n Then
                editTabs.SelectedTab = tp
                tp.Select()
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' A non-empty file name routes the error to its tab first. A bare name must match the current
    ''' file's name or a tab's fn exactly, otherwise only a message is shown and no marker is
    ''' placed. A full path is opened or selected through selectFile. An empty file name just shows
    ''' the message.
    ''' </summary>
    Public Sub showbug(ByVal ce As compilerC.CompileErr)
        Dim fn As String = ce.Filename
        If fn > String.Empty Then
            ' found unsaved filename
            If fn <> lastunsaved Then
                If Path.GetFileName(fn) = fn Then
                    ' just a name so many files match this
                    If Not fn = Path.GetFileName(mEditor.mdata.fn) And Not selectname(fn) Then
                        extd.msg(ce.[Error] & " unsaved file: " & fn, "Message")
                        Exit Sub
                    End If
                Else
                    If Not fn = mEditor.mdata.fn Then
                        selectFile(fn, mobjects.side())
                    End If
                End If
            End If
            Try
                ' ByteStart is shifted down by one before use as the marker start; an error with
                ' no byte range marks its whole line. A failure to place the marker is ignored so
                ' the message still appears.
                mEditor.addIndicator(Editor.indicator.compile, If(ce.ByteLength = 0, ce.line, ce.ByteStart - 1), ce.ByteLength)
            Catch ex As Exception : End Try
        End If
        ' Shown after the marker is placed, and focus returns to the editor so the marker is
        ' visible.
        extd.msg(ce.[Error], "Message")
        mEditor.Focus()
    End Sub

    Dim dbgmode As Integer
    ''' <summary>
    ''' b is a bit mask matched against each split's enab in chdebugmode. 0 hides the debug panes,
    ''' ends animation, removes the marker and leaves only play enabled. Repeating the current mode
    ''' returns early without relayout.
    ''' </summary>
    Public Sub setdbgmode(ByVal b As Integer)
        If b = dbgmode Then Return
        Tracer("debugmode", 0)
        mf.SuspendLayout()
        dbgmode = b
        ' The watch loop follows the debugger while the debug panes show.
        pausewatch = b > 0
        mdbg.chdebugmode(mdbg.splitroot, b)
        mdbg.splitroot.doResize()
        If b > 0 Then
            stopb.Enabled = True
        Else
            animate = False
            mEditor.rmIndicator()
            stopb.Enabled = False
            stepoutb.Enabled = False
            stepoverb.Enabled = False
            stepintob.Enabled = False
            pauseb.Enabled = False
            playb.Enabled = True
        End If
        mf.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Stops the debugger.
    ''' </summary>
    Public Sub closeTab()
        adb.DoStop()
    End Sub

    ''' <summary>
    ''' An empty name with tabs open does nothing. With no tabs, an empty name opens an unnamed tab
    ''' because File.Exists fails. An already open file is only selected.
    ''' </summary>
    Public Sub selectFile(ByVal fn As String, ByVal side As String)
        If fn = String.Empty And editTabs.TabCount > 0 Then
            Return
        End If

        For Each tp As TabPage In editTabs.TabPages
            If DirectCast(tp.Tag, tabdata).fn = fn Then
                If Not editTabs.SelectedTab Is tp Then
                    editTabs.SelectedTab = tp
                    tp.Select()
                End If
                Return
            End If
        Next
        Me.newtab(fn, side).Select()
    End Sub

    Public Sub enterTab()
        mobjects.upd()
        mEditor.np.Focus()
    End Sub

    ''' <summary>
    ''' Always returns True.
    ''' </summary>
    Public Function licensed() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Serialises layouts as "key=,value," entries joined by Chr(1). Example: key "root-2" with 35
    ''' becomes "root-2=,35,". This is the format the string overload of initlayout parses.
    ''' </summary>
    Private Function buc() As String
        Dim l As New List(Of String)
        For Each e As KeyValuePair(Of String, Integer) In layouts
            l.Add(String.Format("{0}=,{1},", e.Key, e.Value))
        Next
        Return joinc(l, Chr(1))
    End Function

    ''' <summary>
    ''' Later entries with the same key overwrite earlier ones in layouts.
    ''' </summary>
    Private Sub initlayout(ByVal b As String)
        Dim r As Match
        For Each sp In split(b, Chr(1))
            ' Entries that do not match are skipped. The key is the run of word characters and
            ' dashes right before "=,".
            r = Regex.Match(sp, "([\w-]+)=,(\d+),")
            If r.Success Then
                layouts(r.Groups(1).Value) = vali(r.Groups(2).Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A missing or Nothing fn gives an unnamed tab; the name is then kept only as the tooltip. An
    ''' existing file is added to the recent list. ts records whether the control was empty before
    ''' the add, and in that case the selection logic is run directly for the first tab.
    ''' </summary>
    Public Function newtab(ByVal fn As String, ByVal side As String) As vpwidget.ExtData.TPage
        Dim tp As New ExtData.TPage

        tp.ToolTipText = fn

        Dim ts As Boolean = editTabs.TabCount = 0

        If fn Is Nothing OrElse Not File.Exists(fn) Then
            editTabs.TabPages.Add(tp)
            init(side, tp, noname("noname"), True, Nothing)
        Else
            editTabs.TabPages.Add(tp)
            extd.addrecent(fn)
            init(side, tp, fn, False, Nothing)
        End If
        If ts Then editTabSelected(Nothing, Nothing)
        Return tp
    End Function

    ''' <summary>
    ''' A .vpprj file opens the project's first source file and stores the project path in
    ''' tabdata.prj. Any other file stores side there instead. unchanged is reset afterwards so that
    ''' loading does not count as an edit.
    ''' </summary>
    Public Sub init(ByVal side As String, ByVal tp As TabPage, ByVal fn As String, ByVal noname As Boolean, ByVal s As String)
        If Path.GetExtension(fn) = ".vpprj" Then
            Dim prj As New cPropGCC
            prj.parse(fn)
            mEditor.init(tp, prj.srcf(0), False, Nothing)
            CType(tp.Tag, tabdata).prj = fn
            prj = Nothing
        Else
            mEditor.init(tp, fn, noname, s)
            CType(tp.Tag, tabdata).prj = side
        End If
        mEditor.mdata.unchanged = True
        editTabs.SelectedTab = tp
    End Sub
    ''' <summary>
    ''' TabPage.Name holds the last write-time string seen for the file, so the reload prompt
    ''' appears only when that string changes. A reload replaces each tab character with four spaces
    ''' and marks the text unchanged. Exceptions are swallowed.
    ''' </summary>
    Private Sub EditorCtx()
        Try
            Dim tp As TabPage = editTabs.SelectedTab
            Dim fn As String = DirectCast(tp.Tag, tabdata).fn
            If Not File.Exists(fn) Then Return
            Dim fi As New FileInfo(fn)
            Dim t As String = fi.LastWriteTime.ToString
            If t = tp.Name Then Return
            tp.Name = t
            extd.mainform.Activate()
            If MessageBox.Show(Me, "Reload Main File from drive?", "External change to " & tp.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                With mEditor
                    .np.Text = gettext(fn).Replace(vbTab, "    ")
                    .mdata.unchanged = True
                    .Refresh()
                End With
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Set from outside this file and read on every watch pass while started is true.
    ''' </summary>
    Public whileV As New whileC

    ''' <summary>
    ''' name is looked up in wl, val is the threshold and mode is one of '&gt;', '&lt;' or '='.
    ''' iswhile chooses whether EndWhile receives the comparison result itself or its negation.
    ''' </summary>
    Public Class whileC
        Public name As String
        Public val As Double
        Public mode As Char
        Public started As Boolean
        Public iswhile As Boolean
    End Class

    ''' <summary>
    ''' Runs whenever a tab is selected. It moves the previous tab's single control into the new
    ''' tab, switches the editor data, disconnects, and leaves debug mode. For .vpcats and .vpgdb
    ''' files it replaces adb; any other extension keeps the previous one. Breakpoints are then
    ''' synced and the device and directory are set from the file.
    ''' </summary>
    Private Sub editTabSelected(ByVal sender As Object, ByVal e As EventArgs)
        Tracer("editTabSelected", 0)
        Dim tp As TabPage = editTabs.SelectedTab
        If tp Is Nothing Then
            Tracer("editTabSelected null", 0)
            Return
        End If
        Dim tdata As tabdata = DirectCast(tp.Tag, tabdata)
        ' A tab without tabdata gets a fresh one, so the steps below have an object to read.
        If tdata Is Nothing Then tdata = New tabdata

        If Not oldtab Is Nothing AndAlso oldtab.Controls.Count = 1 Then
            Dim c As Control = oldtab.Controls(0)
            c.Parent = tp
            c.Size = tp.Size
        End If
        oldtab = tp

        mEditor.updateMD(tdata)
        mEditor.np.ActiveTextAreaControl.TextArea.TextView.DrawingPosition = New System.Drawing.Rectangle(0, 0, 0, 0)

        extd.disconnectProp()
        setdbgmode(0)

        mfiles.upd()
        If Not File.Exists(tdata.fn) Then
        Else
            mobjects.upd()
        End If

        If mEditor.mdata.ext = ".vpcats" Then
            adb = New CatDll.CatalinaDebuggerForm(extd, d)
        End If
        If mEditor.mdata.ext = ".vpgdb" Then
            adb = New debuglogic
        End If
        adb.SyncBreakPoints(0, mEditor.mdata.bkpt)
        extd.setdevice(tdata.ext)

        If mEditor.mdata.prj.EndsWith(".vpprj") Then
            Dim prj As New cPropGCC
            prj.parse(mEditor.mdata.prj)
            prj = Nothing
        End If
        extd.dir = extd.getdir(mEditor.mdata.fn)
        Tracer("editTabSelected done", 0)
    End Sub

    ''' <summary>
    ''' Walks the split tree recursively and stops at any control that is not a mysplit. A split
    ''' with enab 255 is never changed. Otherwise panel 2 is collapsed when no bit of enab is in m.
    ''' Example: enab 6 with m 2 gives 6 And 2 = 2, so it is shown; with m 1 it gives 0, so it is
    ''' collapsed.
    ''' </summary>
    Public Sub chdebugmode(ByVal c As Control, ByVal m As Integer)
        If c Is Nothing Then Return
        If TypeOf c Is mysplit Then
            Dim s As mysplit = CType(c, mysplit)
            If s.enab < 255 Then
                s.panel2collapsed = ((s.enab And m) = 0)
            End If
            chdebugmode(s.panel1, m)
            chdebugmode(s.panel2, m)
        End If
    End Sub


    ''' <summary>
    ''' Split percentage per location key such as "root-1-2", filled from the saved string and read
    ''' when splits are created.
    ''' </summary>
    Public layouts As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' Builds the control tree recursively from the XML. For a split, attribute i is the enab mask,
    ''' where 0 becomes 255 (always shown) and any other value starts collapsed until chdebugmode
    ''' runs. o="y" sets the orientation and p is the default percentage when layouts has no entry.
    ''' Only the first two child nodes become the panels. Every pane element assigns its global
    ''' field, and filesDB and objectsDB reuse existing instances.
    ''' </summary>
    Private Function initlayout(ByVal s As XmlElement, ByVal loc As String) As Control
        Dim di As DebItem = Nothing
        Me.Cursor = Cursors.[Default]
        Dim lab As String
        Dim f As Font = str2font(cb.font)
        Dim mdbx As Panel
        Dim top, dy As Integer
        Select Case s.Name
            Case "split"
                Dim msr As New mysplit
                msr.loc = loc
                Dim enab As Integer = pvali(s.GetAttribute("i"))
                If enab = 0 Then enab = 255 Else msr.panel2collapsed = True
                msr.enab = enab
                msr.orientation = s.GetAttribute("o") = "y"
                msr.splitper = If(layouts.ContainsKey(loc), layouts(loc), vali(s.GetAttribute("p")))
                msr.panel1 = initlayout(DirectCast(s.ChildNodes.Item(0), XmlElement), loc & "-1")
                msr.panel2 = initlayout(DirectCast(s.ChildNodes.Item(1), XmlElement), loc & "-2")
                msr.Controls.Add(msr.panel1)
                msr.Controls.Add(msr.panel2)
                Return msr
            Case "callDB"
                di = New callP
                mcall = DirectCast(di, callP)
            Case "watchDB"
                di = New watchP
                mwatch = DirectCast(di, watchP)
            Case "pinsDB"
                di = New pinsP
                mpins = DirectCast(di, pinsP)
            Case "profileDB"
                di = New profilerp
                mprof = DirectCast(di, profilerp)
            Case "filesDB"
                di = mfiles
            Case "objectsDB"
                di = mobjects
            Case "interpreterDB"
                di = New interpreterP
                mintp = DirectCast(di, interpreterP)
            Case "terminalDB"
                di = New terminalP(f)
                mtermp = DirectCast(di, terminalP)
            Case "memoryDB"
                di = New MemP
                mmem = DirectCast(di, MemP)
            Case "editorDB"

                editTabs = New TabControl
                editTabs.ShowToolTips = True
                editTabs.Cursor = Cursors.[Default]
                With editTabs
                    Dim mi As MenuItem
                    Dim ctxm As New ContextMenu
                    ' The menu texts must match the cases in doctxtmenu exactly, because the
                    ' handler dispatches on the item text.
                    For Each itemtext As String In "&Save file,Close tab (force),New file,Save all,Close all,Cut,Copy,Paste".Split(CChar(","))
                        mi = New MenuItem
                        mi.Text = itemtext
                        AddHandler mi.Click, AddressOf doctxtmenu
                        ctxm.MenuItems.Add(mi)
                    Next
                    editTabs.ContextMenu = ctxm
                    AddHandler .Selected, AddressOf editTabSelected

                    mdbx = New Panel
                    mdbx.Controls.Add(editTabs)
                    .Padding = New Point(0, 0)
                    .Margin = New Padding(0)
                    ' The -1 offset and the larger size push the tab control's border outside the
                    ' panel; anchoring keeps it that way as the panel resizes.
                    .Location = New Point(-1, -1)
                    .Size = mdbx.Size
                    .Width += 4
                    .Height += 3
                    .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
                End With
                Return mdbx
        End Select

        mdbx = New Panel
        lab = s.GetAttribute("label")
        top = 0
        ' A non-empty label adds a vertical label docked left, and the pane starts at its right
        ' edge.
        If lab > String.Empty Then
            Dim llab As VerticalLabel = New VerticalLabel
            llab.Text = lab
            llab.BackColor = System.Drawing.Color.Beige
            llab.Height -= 8
            llab.Dock = DockStyle.Left
            mdbx.Controls.Add(llab)
            top = llab.Right
        End If

        di.Font = f
        di.Width = mdbx.Width - top
        di.Left = top
        di.Top = dy
        di.Height = mdbx.Height - dy
        di.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
        di.BackColor = Color.White
        ' "y" wraps the pane in an auto-scrolling Scroller. "s" narrows the pane by 20 pixels and
        ' adds a vertical scrollbar with range 0 to 4096 that drives updscroll. Without the
        ' attribute the pane is added directly.
        If s.GetAttribute("scroll") = "y" Then
            Dim sc As New Scroller(di)
            di.Left = 0
            di.Anchor = AnchorStyles.Left Or AnchorStyles.Top
            mdbx.Controls.Add(sc)
            sc.Left = top
            sc.Width = mdbx.Width - top
            sc.Left = top
            sc.Height = mdbx.Height
            sc.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
            sc.AutoScroll = True
        ElseIf s.GetAttribute("scroll") = "s" Then
            di.Width -= 20
            mdbx.Controls.Add(di)
            Dim sc As New Windows.Forms.VScrollBar
            sc.Dock = DockStyle.Right
            AddHandler sc.ValueChanged, AddressOf di.updscroll
            mdbx.Controls.Add(sc)
            sc.Maximum = 4096
        Else
            mdbx.Controls.Add(di)
        End If
        Return mdbx
    End Function

    ''' <summary>
    ''' "Save all" selects each tab in turn because doMenu always acts on the selected tab.
    ''' </summary>
    Public Sub doctxtmenu(ByVal sender As Object, ByVal e As EventArgs)
        Dim name As String = TryCast(sender, MenuItem).Text
        Select Case name
            Case "&Save file"
                doMenu(name)
            Case "Close tab (force)"
                doMenu(name)
            Case "New file"
                doMenu(name)
            Case "Save all"
                For Each tp As TabPage In editTabs.TabPages
                    editTabs.SelectTab(tp)
                    doMenu("&Save file")
                Next
            Case "Close all"
                closeall("+"c)
            Case "Paste"
                mEditor.doop(770)
            Case "Copy"
                mEditor.doop(769)
            Case "Cut"
                mEditor.doop(768)
        End Select

    End Sub

    ''' <summary>
    ''' Iterates over a copy because each successful close removes a page. It stops at the first tab
    ''' whose close is refused and returns False.
    ''' </summary>
    Public Function closeall(ByVal b As Char) As Boolean
        For Each tp As TabPage In editTabs.TabPages.Cast(Of TabPage).ToArray
            editTabs.SelectTab(tp)
            If Not doMenu("Close tab (force)") Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' splitroot is Nothing if a resize arrives before the layout is built or after the layout
    ''' failed to load.
    ''' </summary>
    Private Sub allW_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        If splitroot Is Nothing Then Exit Sub
        splitroot.doResize()
    End Sub
End Class
