Imports vpwidget, vpwidget.globals
Imports blackcat
Imports System.ComponentModel
Imports System.IO
Imports System.Web.HttpUtility
Imports System.Text
Imports VPEdit.TextEditor
Imports VPEdit.TextEditor.Document
Imports VPEdit.TextEditor.Actions
Partial Public Class Editor
    ''' <summary>
    ''' The editor control that most members work on. The constructor creates it, and it stays
    ''' Nothing if that creation throws.
    ''' </summary>
    Public np As TextEditorControl
    ''' <summary>
    ''' The text that code returns and savefile writes while txtIsDbgorSrc is positive. While that
    ''' is true, the editor's own text is ignored for saving.
    ''' </summary>
    Public codebk As String = String.Empty
    ''' <summary>
    ''' Chooses the source for code. Zero or a negative value means the live editor text, and any
    ''' positive value means codebk.
    ''' </summary>
    Public txtIsDbgorSrc As Integer = 0
    ''' <summary>
    ''' Both component setups run before the editor is built. editorToolStrip must already exist,
    ''' because the editor's top is placed against its Bottom.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        InitializeComponent2()
        ' Add any initialization after the InitializeComponent() call.
        saveenc.Visible = False
        ' A failure is reported through extd.errmsg and the constructor still returns. np and
        ' findre can then be Nothing for the rest of the object's life.
        Try

            ' The editor fills the control below the tool strip and stays anchored on all sides.
            ' findre is created in the same Try, so if editor creation fails it stays Nothing.
            np = New TextEditorControl
            With np
                ' The control starts one pixel below the tool strip's bottom edge and one pixel
                ' left of the form's edge.
                .Location = New Point(-1, editorToolStrip.Bottom + 1)
                ' The height is the form height minus the control's own top, so the bottom edge
                ' meets the form's bottom; the anchors below keep it that way on resize.
                .Size = New Size(Me.Width, Me.Height - .Top)
                .ConvertTabsToSpaces = True
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
                .Parent = Me
                findre = New FindAndReplaceForm
                ' The handler is attached only here, to the control, so it keeps firing for every
                ' document that changeDoc or init swaps in later.
                AddHandler .TextChanged, AddressOf np_TextChanged
            End With
        Catch ex As Exception
            extd.errmsg(ex, "editor class initial", String.Empty)
        End Try
    End Sub
    ''' <summary>
    ''' The find-and-replace form shared by every search method here. It is created inside the
    ''' constructor's Try.
    ''' </summary>
    Dim findre As FindAndReplaceForm
    Private upPanel As System.Windows.Forms.StatusBarPanel
    Private StatusBar1 As System.Windows.Forms.StatusBar
    Private infopan As System.Windows.Forms.StatusBarPanel
    Private OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    ''' <summary>
    ''' The gate read by np_TextChanged. It starts True, so edits mark the tab as changed.
    ''' </summary>
    Public testchanged As Boolean = True
    ''' <summary>
    ''' The data of the tab currently shown. updateMD replaces it whole, and every save, print and
    ''' breakpoint method reads from whatever it holds at that moment.
    ''' </summary>
    Public mdata As New tabdata
    ''' <summary>
    ''' The text area of the shown view. It is Nothing until the first updateMD, and rmhl,
    ''' syncBreakPoints, addIndicator and np_TextChanged all use it.
    ''' </summary>
    Private activeArea As TextArea
    Private saveDialog As System.Windows.Forms.SaveFileDialog
    Private dirpan As System.Windows.Forms.StatusBarPanel
    Private filepan As System.Windows.Forms.StatusBarPanel
    Private OutPutMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private outputBox As System.Windows.Forms.TextBox
    Private propbx As System.Windows.Forms.PropertyGrid
    Private TabPanel As System.Windows.Forms.Panel
    Private searchMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private fileMenuItem As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Maps op codes to editor actions: 768 cut, 769 copy, 770 paste, 772 undo and 773 redo. Other
    ''' values do nothing, and cut and copy run only when something is selected.
    ''' </summary>
    Public Sub doop(ByVal op As Integer)
        ' The codes are plain integers matched exactly. A caller passing 771 or any other number
        ' gets no action and no error.
        Select Case op
            Case 769
                ' cansel reads the selection of mEditor.np, not this instance's np. doop therefore
                ' acts on mEditor whichever Editor object receives the call.
                If cansel() Then mEditor.DoEditAction(New Actions.Copy)
            Case 768
                If cansel() Then mEditor.DoEditAction(New Actions.Cut())
            Case 772
                ' Undo, paste and redo have no selection guard. DoEditAction returns without
                ' acting if mEditor's control is Nothing.
                mEditor.DoEditAction(New Actions.Undo())
            Case 770
                mEditor.DoEditAction(New Actions.Paste())
            Case 773
                mEditor.DoEditAction(New Actions.Redo)
        End Select
    End Sub
    Private Function cansel() As Boolean
        Return mEditor.np.ActiveTextAreaControl.TextArea.SelectionManager.HasSomethingSelected
    End Function

    ''' <summary>
    ''' The preview puts the file name in the header and the print date in the footer, and the
    ''' dialog is disposed on close.
    ''' </summary>
    Public Sub print()
        Using pd As New PrintPreviewDialog
            ' Only the file name part of mdata.fn is used. For an untitled tab, that is the name
            ' string init stored in fn.
            np.hdr = String.Format("vpe - {0}", IO.Path.GetFileName(mdata.fn))
            np.bot = String.Format("Print Date: {0}  Page {1}", Date.Now.ToString(ag.co(-1827538636)), ag.co(-1827538644))
            ' The preview shows the control's PrintDocument, so it reflects the current document
            ' text, header and footer.
            pd.Document = np.PrintDocument
            ' The dialog is modal and owned by mf, so print returns only after the preview closes.
            pd.ShowDialog(mf)
        End Using
    End Sub
    ''' <summary>
    ''' Hands the run, load, debug, play, pause, stop and step buttons, and the tool strip itself,
    ''' to mdbg.
    ''' </summary>
    Public Sub register()
        ' All nine buttons go over in one array, in this order.
        With mdbg
            .regButtons(New ToolStripItem() {playB, pauseB, stop2B, stepIntoB, stepOverB, stepOutB, loadB, runB, debugB})
        End With
        ' The strip is handed over after the buttons, as a separate field on mdbg.
        mdbg.edittoolstrip = Me.editorToolStrip
    End Sub

    ''' <summary>
    ''' The event's Offset goes in as i with length 0. addIndicator therefore takes its line-number
    ''' branch, and the bkpt case toggles that same number in mdata.bkpt.
    ''' </summary>
    Private Sub breakpointhit(ByVal sender As Object, ByVal e As DocumentEventArgs)
        addIndicator(Editor.indicator.bkpt, e.Offset, 0)
    End Sub

    ''' <summary>
    ''' Only a tab that is unchanged and has testchanged set is flipped to changed. Turning
    ''' testchanged off lets text be replaced without marking the tab.
    ''' </summary>
    Private Sub np_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Once unchanged is False, this does nothing more. Only init, template and save set it
        ' back to True.
        If mdata.unchanged And testchanged Then
            mdata.unchanged = False
        End If
        ' Any edit drops all markers, but the arrow reset and repaint run only when Clear returns
        ' True.
        If np.Document.MarkerStrategy.Clear() Then
            np.Document.arrowy = -1
            activeArea.Refresh()
        End If
    End Sub
    Public Sub rmhl(ByVal ili As Integer)
        np.Document.MarkerStrategy.Clear()
        np.Document.arrowy = -1
        ' -1 clears the marks without scrolling; any other value is a line that gets centred in
        ' view.
        If ili > -1 Then
            ' This runs before the Nothing check below, so centring a line needs activeArea to be
            ' set already.
            activeArea.MotherTextAreaControl.CenterViewOn(ili, 2)
        End If
        If activeArea IsNot Nothing Then activeArea.Refresh()
    End Sub

    ''' <summary>
    ''' Converts a document offset to a line and column location. It is used to restore selections
    ''' and to place the caret.
    ''' </summary>
    Public Function offtoloc(ByVal i As Integer) As TextLocation
        Return np.Document.OffsetToPosition(i)
    End Function

    ''' <summary>
    ''' Saves the outgoing tab's scroll top and its selection or caret into the current mdata, then
    ''' swaps in md's document and restores md's saved view. The capture has to run before
    ''' changeDoc, while the old document is still shown.
    ''' </summary>
    Public Sub updateMD(ByVal md As tabdata)
        ' Any exception here is swallowed silently. A failure partway leaves in place whatever
        ' steps had already run.
        Try
            With np.ActiveTextAreaControl
                ' The vertical scroll position saved here is what SetVScroll gets back when this
                ' tab is shown again.
                mdata.pos = .TextArea.VirtualTop.Y

                If .SelectionManager.HasSomethingSelected Then
                    ' Only the first selection in the collection is recorded. Any further
                    ' selections are lost on a tab switch.
                    mdata.selstart = .SelectionManager.SelectionCollection.Item(0).Offset
                    ' selend holds a length, not an end offset, and the restore adds it to
                    ' selstart. A selection at offset 40 with length 5 comes back as 40 to 45.
                    mdata.selend = .SelectionManager.SelectionCollection.Item(0).Length
                Else
                    mdata.selstart = .Caret.Offset
                    ' A zero length marks "caret only", and the restore then places just the caret
                    ' at selstart.
                    mdata.selend = 0
                End If
            End With

            ' The document swap happens only after the outgoing tab's view has been captured
            ' above.
            np.changeDoc(md.sedoc)
            With np.ActiveTextAreaControl
                mdata = md
                md.unchanged = mdata.unchanged
                ' The old document's selection is dropped before md's saved selection or caret is
                ' applied.
                .SelectionManager.ClearSelection()
                If md.selend = 0 Then
                    .Caret.Position = offtoloc(md.selstart)
                Else
                    ' For example, selstart 40 and selend 5 select from offtoloc(40) to
                    ' offtoloc(45).
                    .SelectionManager.SetSelection(offtoloc(md.selstart), offtoloc(md.selstart + md.selend))
                End If
                ' activeArea is first assigned here. Any init therefore sets it through this call
                ' before the marker and refresh methods can use it.
                activeArea = .TextArea
                ' Restores the scroll top saved in pos, after the caret or selection has been
                ' placed.
                activeArea.MotherTextAreaControl.SetVScroll(md.pos)
            End With
            ' Brings the bookmark buttons in line with the newly shown document.
            updateprop()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The next and previous bookmark buttons are enabled only while the document holds at least
    ''' one bookmark.
    ''' </summary>
    Private Sub bug()
        ' The count comes from np's current document, so the result depends on which tab is shown.
        Dim bmb As Boolean = (np.Document.BookmarkManager.Marks.Count > 0)
        nextB.Enabled = bmb
        prevB.Enabled = bmb
    End Sub
    ''' <summary>
    ''' Called after a document swap, a load or a save, so the bookmark buttons follow the shown
    ''' document.
    ''' </summary>
    Public Sub updateprop()
        bug()
        mdata.unchanged = mdata.unchanged
    End Sub

    Private Sub onFileDropped(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim filenames() As String
        Dim filename As String
        ' Each dropped path is opened in turn.
        filenames = CType(e.Data.GetData(DataFormats.FileDrop), String())
        For Each filename In filenames
            mdbg.open(filename)
        Next
    End Sub
    ''' <summary>
    ''' Sets up a new tab: a fresh document in a tabdata, with the control sized to fill tp. Text is
    ''' loaded from fn unless noname is set, and an untitled tab takes s when it is not Nothing.
    ''' </summary>
    Public Sub init(ByVal tp As TabPage, ByVal fn As String, ByVal noname As Boolean, ByVal s As String)
        Dim md As New tabdata
        md = New tabdata
        With md
            ' Each tab gets its own document from the factory, so text, markers and bookmarks are
            ' kept per tab.
            .sedoc = (New DocumentFactory).CreateDocument
            .mtab = tp
            ' nick and ext come from fn even for an untitled tab. template passes the name it got
            ' from mdbg.noname there.
            .nick = Path.GetFileName(fn)
            .ext = Path.GetExtension(fn)
        End With
        ' This has to come before the field assignments below. It saves the outgoing view into the
        ' old mdata and only then makes md current.
        updateMD(md)
        ' The device choice follows the new tab's extension, taken from fn.
        extd.setdevice(md.ext)
        Dim cx, cy As Integer
        Try
            cy = 0
            cx = 0
            ' cx and cy are zero, so the editor fills the whole tab page.
            Me.Width = tp.Width - cx
            Me.Left = cx
            Me.Top = cy
            Me.Height = tp.Height - cy
            Me.Anchor = CType(((AnchorStyles.Top Or AnchorStyles.Left) _
                        Or AnchorStyles.Right) Or AnchorStyles.Bottom, AnchorStyles)
            Me.BackColor = System.Drawing.Color.White
            Me.Parent = tp
            ' updateMD has already made md the current mdata, so these fields land on the new
            ' tab's data.
            With mdata
                .noname = noname
                .fn = fn
            End With
            With np
                ' The control gets the new tab's document again, with FileName set right after so
                ' that highlighting can be picked from its extension.
                .Document = mdata.sedoc
                .FileName = fn
                ' Highlighting comes from the file name's extension. save repeats this for the
                ' name it writes to.
                .Document.HighlightingStrategy = HighlightingStrategyFactory.CreateHighlightingStrategyForFile(.FileName)
                .TextEditorProperties.ShowVerticalRuler = False
                ' The indent size is read from cb().tabs each time a tab is set up.
                .TextEditorProperties.IndentationSize = cb().tabs
                If mdata.noname = False Then
                    ' Tabs are replaced and NUL characters are dropped before the text reaches the
                    ' editor.
                    .Text = a.gettext(mdata.fn).Replace(vbTab, ag.co(-1827542152)).Replace(Convert.ToChar(0), String.Empty)
                    ' The FileInfo is used only for the last write time recorded just below.
                    Dim fi As New IO.FileInfo(mdata.fn)
                    ' The tab page's Name carries the file's last write time as text. save
                    ' refreshes it through Me.Parent, which init sets to this tab page.
                    tp.Name = fi.LastWriteTime.ToString
                Else
                    ' With s Nothing, the untitled tab stays empty and tp.Name is left unchanged.
                    If s IsNot Nothing Then
                        .Text = s.Replace(vbTab, ag.co(-1827542152))
                        tp.Name = String.Empty
                    End If
                End If

                ' -1 means no current-line arrow; rmhl and np_TextChanged reset it to the same
                ' value.
                .Document.arrowy = -1
                .IsIconBarVisible = True

                ' Both handlers are attached to the new document. Documents from earlier init
                ' calls keep their own handlers.
                AddHandler .Document.BreakpointToggled, AddressOf breakpointhit
                AddHandler .Document.FileDropped, AddressOf onFileDropped
            End With
            ' Setting Text above raises TextChanged, which marks the tab changed. This resets it
            ' so a freshly loaded file starts out unchanged.
            mdata.unchanged = True
            ' The tab page's Tag holds this tab's data, so the page carries it from here on.
            tp.Tag = mdata
            ' The font is parsed by str2font from cb().font and applied after the text is loaded.
            np.Font = str2font(cb().font)
            updateprop()
        Catch ex As Exception
            ' The error is reported, and the tab may be left partly set up. For example, text may
            ' be loaded while unchanged has not been reset.
            extd.errmsg(ex, "initial error", String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' t is cast to TextMarkerType, the marker goes to the front of the list, and the whole control
    ''' repaints.
    ''' </summary>
    Public Sub hlline(ByVal o As Integer, ByVal l As Integer, ByVal t As Integer, ByVal c As Color)
        ' For example, hlline(120, 15, 3, Color.Red) marks 15 characters starting at offset 120
        ' with marker type 3.
        Dim m As New TextMarker(o, l, CType(t, TextMarkerType), c)
        np.Document.MarkerStrategy.InsertMarker(0, m)
        np.Refresh()
    End Sub


    ''' <summary>
    ''' These values are what addIndicator's t is matched against: bkpt 0, compile 1 and current 2.
    ''' </summary>
    Public Enum indicator
        bkpt = 0
        compile = 1
        current = 2
    End Enum

    ''' <summary>
    ''' With l = 0, i is a line number and the whole line is marked. A line outside the document
    ''' falls back to one character near the end of the text, on the last line. With l nonzero, i is
    ''' an offset and l a length, and the line is derived from the offset.
    ''' </summary>
    Public Sub addIndicator(ByVal t As Integer, ByVal i As Integer, Optional ByVal l As Integer = 0)
        ' j is the line the view centres on, while diroff and dirlen give the marked span.
        Dim j, diroff, dirlen As Integer
        If l = 0 Then
            ' Or evaluates both tests. With a 10-line document and i of 12, j becomes 9, dirlen is
            ' 1 and diroff is TextLength minus 2.
            If i > np.Document.TotalNumberOfLines - 1 Or i < 0 Then
                diroff = np.Document.TextLength - 2
                dirlen = 1
                j = np.Document.TotalNumberOfLines - 1
            Else
                ' An in-range line marks exactly that line segment's offset and length, and j is i
                ' itself.
                With np.Document.GetLineSegment(i)
                    diroff = .Offset
                    dirlen = .Length
                    j = i
                End With
            End If
        Else
            ' For example, i = 200 and l = 8 mark offsets 200 to 208. j is the line that holds
            ' offset 200.
            diroff = i
            dirlen = l
            j = offtoloc(diroff).Y
        End If
        ' t follows the indicator enum. 1 is the compile mark in red with the caret moved there, 0
        ' is a breakpoint toggle, and anything else is the current-line mark in yellow.
        Select Case t
            Case indicator.compile
                ' rmhl runs first, so the old marks go and line j is centred before the new mark
                ' is added.
                rmhl(j)
                Try
                    ' A failure to place the caret is ignored. The red mark is still added.
                    activeArea.Caret.Position = offtoloc(diroff)
                Catch ex As Exception
                End Try
                hlline(diroff, dirlen, 3, Color.Red)
            Case indicator.bkpt
                ' The breakpoint list toggles the raw i, not the derived line j, so it keeps
                ' whatever the caller passed.
                If mdata.bkpt.Contains(i) Then
                    mdata.bkpt.Remove(i)
                Else
                    mdata.bkpt.Add(i)
                End If
                ' The updated list goes to adb with a first argument of 0. The document's copy is
                ' then rebuilt from the same list.
                adb.SyncBreakPoints(0, mdata.bkpt)
                syncBreakPoints()
            Case Else
                rmhl(j)
                np.Document.arrowy = j * activeArea.TextView.FontHeight
                ' Type 1 in yellow. The previous current-line mark has already been cleared by
                ' rmhl.
                hlline(diroff, dirlen, 1, Color.Yellow)
        End Select

    End Sub

    ''' <summary>
    ''' Replaces the document's breakpoint list with mdata.bkpt and repaints.
    ''' </summary>
    Public Sub syncBreakPoints()
        ' The document's list is cleared and refilled from an array copy of mdata.bkpt. Later
        ' changes to mdata.bkpt show only after another sync.
        np.Document.breakpoints.Clear()
        np.Document.breakpoints.AddRange(mdata.bkpt.ToArray)
        activeArea.Refresh()
    End Sub

    ''' <summary>
    ''' Passes -1 to rmhl, so the marks and arrow go without any scrolling.
    ''' </summary>
    Public Sub rmIndicator()
        rmhl(-1)
    End Sub

    ''' <summary>
    ''' Handles clicks on the Editor itself. The menu is shown relative to mEditor at the click's
    ''' location.
    ''' </summary>
    Private Sub np_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        If e.Button = Windows.Forms.MouseButtons.Right Then
            ContextMenuStrip1.Show(mEditor, e.Location)
        End If
    End Sub
    ''' <summary>
    ''' savefile writes exactly what this returns. Switching txtIsDbgorSrc therefore changes what a
    ''' save puts on disk.
    ''' </summary>
    Public ReadOnly Property code As String
        Get
            ' While txtIsDbgorSrc is positive, code returns the stored codebk instead of the
            ' editor text, and savefile writes that same value.
            If txtIsDbgorSrc > 0 Then
                Return codebk

            Else
                ' Reads mEditor.np, not this instance's np.
                Return mEditor.np.Text
            End If
        End Get
    End Property

    ''' <summary>
    ''' Each of these menu handlers only passes a command string to mdbg.doMenu. The command itself
    ''' is handled there.
    ''' </summary>
    Private Sub NewToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NewToolStripMenuItem.Click
        mdbg.doMenu(ag.co(-1827542693))

    End Sub


    Private Sub SaveToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveToolStripMenuItem.Click
        mdbg.doMenu(ag.co(-1827542340))

    End Sub

    Private Sub CloseToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CloseToolStripMenuItem.Click
        mdbg.doMenu(ag.co(-1827542779))
    End Sub

    ''' <summary>
    ''' Key handling is passed straight to the base class, with nothing intercepted here.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function


    ''' <summary>
    ''' Loads a .bas or .vbs file into an untitled tab holding its text, so a later save asks for a
    ''' new name. Cancelling returns False.
    ''' </summary>
    Public Function template() As Boolean
        ' The Using declares a local with the same name, which hides the OpenFileDialog1 field
        ' inside this block.
        Using OpenFileDialog1 As New OpenFileDialog
            OpenFileDialog1.Filter = "(*.bas)|*.bas|(*.vbs)|*.vbs"
            OpenFileDialog1.InitialDirectory = extd.appdir
            ' Cancelling returns before any tab is created or any recent entry is recorded.
            If OpenFileDialog1.ShowDialog(Me) <> DialogResult.OK Then Return False
            Dim nt As New ExtData.TPage
            ' An empty string is passed to the recent list, not the template's path.
            extd.addrecent("")
            ' The tab page is added before init runs, because init sizes the editor against it and
            ' parents the editor to it.
            mdbg.tabc.TabPages.Add(nt)
            Dim fn As String = OpenFileDialog1.FileName
            ' ReadAllText picks the encoding from a byte order mark if present, and otherwise
            ' reads UTF-8.
            Dim txt As String = File.ReadAllText(fn)
            ' The name comes from mdbg.noname with the lower-cased base name, so Demo.bas gives
            ' "demo". noname True makes init use txt instead of reading a file.
            init(nt, mdbg.noname(Path.GetFileNameWithoutExtension(fn).ToLower), True, txt)
            ' The project is cleared and unchanged is set again after init, so the new tab starts
            ' with no project and counts as unchanged.
            mdata.prj = String.Empty
            mdata.unchanged = True
            mdbg.tabc.SelectedTab = nt
        End Using
        Return True
    End Function
    ''' <summary>
    ''' An empty or missing path opens the dialog. A given path must have an extension found in the
    ''' whitespace-split list, or the call returns False. Only the path's extension is lower-cased
    ''' for that check.
    ''' </summary>
    Public Function open(ByVal fn As String) As Boolean
        ' OrElse skips File.Exists when fn is empty. A path that does not exist also leads to the
        ' dialog.
        If fn = String.Empty OrElse Not File.Exists(fn) Then
            Using OpenFileDialog1 As New OpenFileDialog
                OpenFileDialog1.Filter = "(*.vbs, *.vba, *.xml, *.jsd, *.bat, *.vpy, *.c, *.cs, *.java, *.lua, *.py, *.rb, *.txt, *.log, *.htm, *.html, *.cfg, *.ini)|*.vbs;*.vba;*.xml;*.jsd;*.bat;*.vpy;*.c;*.cs;*.java;*.lua;*.py;*.rb;*.txt;*.log;*.htm;*.html;*.cfg;*.ini"
                OpenFileDialog1.InitialDirectory = extd.dir
                If OpenFileDialog1.ShowDialog(Me) <> DialogResult.OK Then Return False
                fn = OpenFileDialog1.FileName
            End Using
        Else
            ' For example, Main.VBS gives ".vbs", which is then looked up in the list. Split with
            ' no arguments splits on whitespace.
            Dim ext As String = Path.GetExtension(fn).ToLower
            ' A path picked through the dialog skips this check and relies on the dialog's filter
            ' instead.
            If Array.IndexOf(ag.co(-1827538046).Split(), ext) = -1 Then Return False
        End If
        ' The recent list and the current directory are updated before the file is opened.
        extd.addrecent(fn)
        extd.dir = extd.getdir(fn)
        ' The file list moves to the opened file's folder and is refreshed.
        mfiles.newDir(Path.GetDirectoryName(fn))
        mfiles.upd()
        mdbg.enterTab()
        ' Loading happens in mdbg: enterTab runs first, then selectFile with the path and an empty
        ' second argument.
        mdbg.selectFile(fn, String.Empty)
        Return True
    End Function

    ''' <summary>
    ''' Builds the save dialog filter with the current tab's type first, then the other types in
    ''' list order, then a catch-all.
    ''' </summary>
    Public Function getfilter() As String
        Dim ss As String = ".sql,.htm,.html,.xml,.bat,.vbs,.vpy,.vba,.vb,.cpp,.c,.cs,.drc,.cbl,.lua,.sb,.js,.zzlo,.pro,.log,.mv,.tac,.dts,.0,.z,.bdy,.cty,.ldt,.c1,.bsq,.used,.equ,.xdt,.ms,.int,.txt,.mdt,.sdd,.mak,.mdb,.rck,.gdb,.unl,.vp"
        Dim lss() As String = ss.Split(",")
        Dim sc As String = "SQL files,Hypertext,XML files,Batch files,VBScript files,VPIDE Native Script files,VBScript files,VBA files,Visual Basic files,C++ files,C files,C# files,DRC files,CBL files,Lua files,SB files,Jscript files,zzlo files,Prolog files,Log files,mv files,tac files,dts files,z files,z files,bdy files,cty files,ldt files,c1 files,bsq files,used files,equ files,xdt files,ms files,int files,txt files,mdt files,sdd files,makefiles,mdb files,rck files,gdb files,unl files,vp files"
        Dim lsc() As String = sc.Split(",")
        Dim o As New List(Of String)
        ' The match is exact and case-sensitive. ".lua" is found at index 14 and gives "Lua
        ' files|*.lua" first, while an unknown or upper-case extension gives -1 and so index 0.
        Dim n As Integer = Math.Max(0, Array.IndexOf(lss, mdata.ext))
        o.Add(lsc(n) & "|*" & lss(n))
        ' Every other entry follows in list order. The one already placed first is skipped, so it
        ' does not appear twice.
        For i As Integer = 0 To lsc.Length - 1
            If i <> n Then o.Add(lsc(i) & "|*" & lss(i))
        Next
        ' The catch-all pattern is always last.
        o.Add("VP files|*.*")
        ' The parts are joined with "|", for example "Lua files|*.lua|SQL files|*.sql|...".
        Return joinc(o, "|")
    End Function
    ''' <summary>
    ''' Backs up only named tabs whose file exists, writing the editor text beside it with a .bak
    ''' extension, so scripts\a.vbs goes to scripts\a.bak.
    ''' </summary>
    Public Sub backup()
        Dim fn As String = mdata.fn
        If mdata.noname Then Return
        If Not File.Exists(fn) Then Return
        savefile(Path.ChangeExtension(fn, "bak"))
    End Sub
    Public Function save(ByVal saveas As Boolean) As Boolean
        ' fn keeps the tab's current path unless a dialog below picks a new one.
        Dim fn As String = mdata.fn
        ' An untitled tab always goes through the dialog, even for a plain save. Cancelling
        ' returns False and leaves mdata untouched.
        If saveas Or mdata.noname Then
            Using SaveFileDialog1 As New SaveFileDialog
                ' The filter puts the current type first, which makes it the dialog's default
                ' choice.
                SaveFileDialog1.Filter = getfilter()
                SaveFileDialog1.InitialDirectory = extd.dir
                Try
                    If SaveFileDialog1.ShowDialog(Me) <> DialogResult.OK Then
                        Return False
                    End If
                    fn = SaveFileDialog1.FileName
                Catch
                    ' If showing the dialog fails, a second plain dialog is tried before giving up
                    ' with a message.
                    Try
                        ' The fallback dialog has no filter, is owned by mf and is not disposed
                        ' here.
                        Dim dlg As New SaveFileDialog
                        If dlg.ShowDialog(mf) <> DialogResult.OK Then
                            Return False
                        End If
                        fn = dlg.FileName
                    Catch ex As Exception
                        extd.msg("error while saving file.", "save")
                        Return False
                    End Try
                End Try
            End Using
        End If
        ' The recent list and directory are updated before the write, so they change even if the
        ' save then fails.
        extd.addrecent(fn)
        extd.dir = extd.getdir(fn)
        ' Highlighting is chosen again from the new name, since save as may change the extension.
        np.Document.HighlightingStrategy = HighlightingStrategyFactory.CreateHighlightingStrategyForFile(fn)
        Try
            ' With moveOld set, the existing file is first renamed to .bak, replacing any older
            ' .bak. Failures there are swallowed so the save itself still goes ahead.
            If cb().moveOld And File.Exists(fn) Then
                Try
                    Dim bfn As String = Path.ChangeExtension(fn, "bak")
                    If File.Exists(bfn) Then
                        File.Delete(bfn)
                    End If
                    File.Move(fn, bfn)
                Catch ex As Exception
                End Try
            End If
            ' The text written comes from code, so it may be codebk and not the editor text.
            savefile(fn)
            Dim fi As New FileInfo(fn)
            ' Me.Parent is the tab page init set, so its Name gets the fresh write time, as in
            ' init.
            Me.Parent.Name = fi.LastWriteTime.ToString
            With mdata
                .noname = False
                .fn = fn
                .nick = Path.GetFileName(fn)
                .ext = Path.GetExtension(fn)
                ' These fields change only after the write succeeded, so a failed save keeps the
                ' old name and the changed state.
                .unchanged = True
            End With
            ' The file list moves to the saved file's folder, which may be a new one after save
            ' as.
            mfiles.newDir(Path.GetDirectoryName(fn))
            mfiles.upd()
            updateprop()
            Return True
        Catch ex As Exception

            ' After the message the function falls through and returns False.
            extd.msg(ex.Message, "Save than")
        End Try
    End Function
    ''' <summary>
    ''' Overwrites fn completely, since the second StreamWriter argument turns appending off.
    ''' </summary>
    Private Sub savefile(ByVal fn As String)
        Dim ext As String = Path.GetExtension(fn).ToLower
        Dim sw As StreamWriter
        ' .vp files are written as UTF-16, and every other extension uses code page 1252, where
        ' characters outside that page are written as '?'. The extension is lower-cased first, so
        ' ".VP" counts too.
        If ext = ".vp" Then
            sw = New StreamWriter(fn, False, System.Text.Encoding.Unicode)
        Else
            sw = New StreamWriter(fn, False, System.Text.Encoding.GetEncoding(1252))
        End If
        ' Close flushes and releases the file. If Write throws, the writer is not closed here.
        sw.Write(code)
        sw.Close()
    End Sub

    ''' <summary>
    ''' Always writes the same file, $$bu.txt in extd.dir. FileMode.Create empties any earlier
    ''' content.
    ''' </summary>
    Private Function buh(ByVal s As String) As String
        ' The name is appended with no separator, so extd.dir has to end with one.
        Dim fn As String = extd.dir & "$$bu.txt"
        Dim ofs As FileStream = File.Open(fn, FileMode.Create, FileAccess.Write)
        ' Bare LFs become CRLF, and text that already has CRLF ends up with CR CR LF. The text is
        ' then written as UTF-8 with no byte order mark, and the file name is returned.
        s = s.Replace(vbLf, vbCrLf)
        Dim utf As New System.Text.UTF8Encoding
        Dim buffer() As Byte = utf.GetBytes(s)
        ofs.Write(buffer, 0, buffer.Length)
        ofs.Close()
        Return fn
    End Function

    ''' <summary>
    ''' The find form opens owned by mf for this editor's control. It does nothing if np is Nothing.
    ''' </summary>
    Public Sub searchFindMenuItem_Click()
        Dim tac As TextEditorControl = np
        If tac Is Nothing Then Return
        findre.ShowFor(mf, tac, True)
    End Sub

    ''' <summary>
    ''' Forward and reverse incremental search differ only in the second argument to FindNext.
    ''' </summary>
    Public Sub searchIncrementalSearchMenuItem_Click()
        ' The search text is findre.LookFor, put through String.Format. The first argument True is
        ' shared with the reverse search.
        findre.FindNext(True, False, String.Format(ag.co(-1827537825), findre.LookFor))
    End Sub


    Public Sub searchrevIncrementalSearchMenuItem_Click()
        findre.FindNext(True, True, String.Format(ag.co(-1827537825), findre.LookFor))
    End Sub

    ''' <summary>
    ''' The text shows in the status bar's last panel, which springs to fill the remaining width.
    ''' </summary>
    Public Sub SetStatusMessage(ByVal [text] As String)
        infopan.Text = [text]
    End Sub


    Public Sub WriteLine(ByVal [text] As String)
    End Sub

    ''' <summary>
    ''' These menu item fields are created and labelled in InitializeComponent2. Most are declared
    ''' WithEvents so that handlers can attach to them.
    ''' </summary>
    Public WithEvents windowMenuItem As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents outliningMenuItem As System.Windows.Forms.ToolStripMenuItem
    Public toolsMacrosMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents fileOpenMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents fileNewMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents fileSaveMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents fileExitMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents filePrintMenuItem As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents editMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editRedoMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editNextBookmarkMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editClearBookmarksMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editDeleteMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editCopyMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editPasteMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editUndoMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editCutMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editToggleBookmarkMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editPreviousBookmarkMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editMakeUppercaseMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editMakeLowercaseMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editIndentMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editOutdentMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editCommentSelectionMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editUncommentSelectionMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editDeleteHorizontalWhitespaceMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editMarkLineModificationsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private editBookmarksMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editHighlightCurrentLineMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editEnableBookmarkMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editInsertCodeSnippetMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editShowColumnGuideMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editInsertFileAsTextMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editCutAndAppendMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editCopyAndAppendMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editTrimTrailingWhitespaceMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private editAdvancedMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editDuplicateLineMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editToggleCaseMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents languageSimpleAddonMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editCapitalizeMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editDeleteLineMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editTransposeLinesMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editTransposeWordsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editTransposeCharactersMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editDeleteBlankLinesMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editConvertTabsToSpacesMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editConvertSpacesToTabsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editTabifySelectedLinesMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents editUntabifySelectedLinesMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents searchFindMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents searchGoToLineMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents searchIncrementalSearchMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents searchReverseIncrementalSearchMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents toolsHighlightingStyleEditorMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents windowSplitHorizontallyMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents windowSplitVerticallyMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents windowSplitFourWayMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents windowNoSplitsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents outliningToggleAllOutliningMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents outliningStopOutliningMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents outliningHideSelectionMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents outliningToggleOutliningExpansionMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents outliningStopHidingCurrentMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents outliningStartAutomaticOutliningMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents toolsMacrosRunMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents toolsMacrosRecordMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents toolsMacrosPauseMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents toolsMacrosCancelMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Created in InitializeComponent2 along with the splitters below.
    ''' </summary>
    Private toolBarSeparatorButton As System.Windows.Forms.ToolBarButton
    Private WithEvents toolsSpellCheckMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private SplitterBottom As System.Windows.Forms.Splitter
    Private SplitterRight As System.Windows.Forms.Splitter
    Private Sub InitializeComponent2()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(mform))

        Me.fileOpenMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.fileMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.fileNewMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.fileSaveMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.filePrintMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.fileExitMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.upPanel = New System.Windows.Forms.StatusBarPanel()
        Me.StatusBar1 = New System.Windows.Forms.StatusBar()
        Me.dirpan = New System.Windows.Forms.StatusBarPanel()
        Me.filepan = New System.Windows.Forms.StatusBarPanel()
        Me.infopan = New System.Windows.Forms.StatusBarPanel()
        Me.editRedoMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editNextBookmarkMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.editClearBookmarksMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editDeleteMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editCopyMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editPasteMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editUndoMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editCutMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editCutAndAppendMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editCopyAndAppendMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editMarkLineModificationsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editHighlightCurrentLineMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editShowColumnGuideMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editAdvancedMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editIndentMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editOutdentMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editConvertTabsToSpacesMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editConvertSpacesToTabsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editTabifySelectedLinesMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editUntabifySelectedLinesMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editCommentSelectionMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editUncommentSelectionMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editMakeUppercaseMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editMakeLowercaseMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editToggleCaseMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editCapitalizeMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editDeleteHorizontalWhitespaceMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editTrimTrailingWhitespaceMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editDeleteLineMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editDuplicateLineMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editDeleteBlankLinesMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editTransposeLinesMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editTransposeWordsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editTransposeCharactersMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editBookmarksMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editToggleBookmarkMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editEnableBookmarkMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editPreviousBookmarkMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editInsertFileAsTextMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.editInsertCodeSnippetMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.outliningMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.outliningHideSelectionMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.outliningToggleOutliningExpansionMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.outliningToggleAllOutliningMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.outliningStopOutliningMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.outliningStopHidingCurrentMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.outliningStartAutomaticOutliningMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.searchMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.searchFindMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.searchIncrementalSearchMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.searchReverseIncrementalSearchMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.searchGoToLineMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolsHighlightingStyleEditorMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolsSpellCheckMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolsMacrosMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolsMacrosRunMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolsMacrosRecordMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolsMacrosPauseMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolsMacrosCancelMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.windowMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.windowSplitHorizontallyMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.windowSplitVerticallyMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.windowSplitFourWayMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.windowNoSplitsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.saveDialog = New System.Windows.Forms.SaveFileDialog()
        Me.TabPanel = New System.Windows.Forms.Panel()
        Me.SplitterRight = New System.Windows.Forms.Splitter()
        Me.outputBox = New System.Windows.Forms.TextBox()
        Me.propbx = New System.Windows.Forms.PropertyGrid()
        Me.SplitterBottom = New System.Windows.Forms.Splitter()
        Me.toolBarSeparatorButton = New System.Windows.Forms.ToolBarButton()
        CType(Me.upPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dirpan, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.filepan, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.infopan, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'fileOpenMenuItem
        '
        Me.fileOpenMenuItem.ImageIndex = 1
        Me.fileOpenMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.fileOpenMenuItem.Text = "&Open..."
        '
        'fileMenuItem
        '
        Me.fileMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.fileNewMenuItem, Me.fileOpenMenuItem, Me.fileSaveMenuItem, New System.Windows.Forms.ToolStripSeparator(), Me.filePrintMenuItem, New System.Windows.Forms.ToolStripSeparator(), Me.fileExitMenuItem})
        Me.fileMenuItem.Text = ag.co(-1827540295)
        '
        'fileNewMenuItem
        '
        Me.fileNewMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.fileNewMenuItem.Text = "&New"
        '
        'fileSaveMenuItem
        '
        Me.fileSaveMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.fileSaveMenuItem.Text = "&Save"
        '
        'filePrintMenuItem
        '
        Me.filePrintMenuItem.Text = "&Print"
        '
        'fileExitMenuItem
        '
        Me.fileExitMenuItem.Text = "E&xit"
        '
        'upPanel
        '
        Me.upPanel.Width = 150
        '
        'StatusBar1
        '
        Me.StatusBar1.Location = New System.Drawing.Point(0, 516)
        Me.StatusBar1.Name = "StatusBar1"
        Me.StatusBar1.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.upPanel, Me.dirpan, Me.filepan, Me.infopan})
        Me.StatusBar1.ShowPanels = True
        Me.StatusBar1.Size = New System.Drawing.Size(800, 21)
        Me.StatusBar1.TabIndex = 3
        '
        'dirpan
        '
        Me.dirpan.Width = 150
        '
        'filepan
        '
        Me.filepan.Width = 250
        '
        'infopan
        '
        Me.infopan.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Spring
        Me.infopan.Text = "For Professionals by Professionals"
        Me.infopan.Width = 158
        '
        'editRedoMenuItem
        '
        Me.editRedoMenuItem.Enabled = False
        Me.editRedoMenuItem.ImageIndex = 10
        Me.editRedoMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Y), System.Windows.Forms.Keys)
        Me.editRedoMenuItem.Text = "&Redo"
        '
        'editNextBookmarkMenuItem
        '
        Me.editNextBookmarkMenuItem.ImageIndex = 20
        Me.editNextBookmarkMenuItem.Text = "&Next Bookmark"
        '
        'editClearBookmarksMenuItem
        '
        Me.editClearBookmarksMenuItem.ImageIndex = 21
        Me.editClearBookmarksMenuItem.Text = "C&lear All Bookmarks"
        '
        'editDeleteMenuItem
        '
        Me.editDeleteMenuItem.ImageIndex = 8
        Me.editDeleteMenuItem.Text = ag.co(-1827540440)
        '
        'editCopyMenuItem
        '
        Me.editCopyMenuItem.ImageIndex = 6
        Me.editCopyMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.editCopyMenuItem.Text = "&Copy"
        '
        'editPasteMenuItem
        '
        Me.editPasteMenuItem.ImageIndex = 7
        Me.editPasteMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.V), System.Windows.Forms.Keys)
        Me.editPasteMenuItem.Text = "&Paste"
        '
        'editMenuItem
        '
        Me.editMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.searchFindMenuItem, Me.searchIncrementalSearchMenuItem, Me.searchReverseIncrementalSearchMenuItem})
        Me.editMenuItem.Text = "&Edit"
        '
        'editUndoMenuItem
        '
        Me.editUndoMenuItem.Enabled = False
        Me.editUndoMenuItem.ImageIndex = 9
        Me.editUndoMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Z), System.Windows.Forms.Keys)
        Me.editUndoMenuItem.Text = "&Undo"
        '
        'editCutMenuItem
        '
        Me.editCutMenuItem.ImageIndex = 5
        Me.editCutMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X), System.Windows.Forms.Keys)
        Me.editCutMenuItem.Text = ag.co(-1827540375)
        '
        'editCutAndAppendMenuItem
        '
        Me.editCutAndAppendMenuItem.Text = ag.co(-1827540382)
        '
        'editCopyAndAppendMenuItem
        '
        Me.editCopyAndAppendMenuItem.Text = ag.co(-1827540395)
        '
        'editMarkLineModificationsMenuItem
        '
        Me.editMarkLineModificationsMenuItem.Checked = True
        Me.editMarkLineModificationsMenuItem.CheckOnClick = True
        Me.editMarkLineModificationsMenuItem.Text = ag.co(-1827540409)
        '
        'editHighlightCurrentLineMenuItem
        '
        Me.editHighlightCurrentLineMenuItem.Text = ag.co(-1827540059)
        '
        'editShowColumnGuideMenuItem
        '
        Me.editShowColumnGuideMenuItem.Text = ag.co(-1827540096)
        '
        'editAdvancedMenuItem
        '
        Me.editAdvancedMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.editIndentMenuItem, Me.editOutdentMenuItem, New System.Windows.Forms.ToolStripSeparator(), Me.editConvertTabsToSpacesMenuItem, Me.editConvertSpacesToTabsMenuItem, Me.editTabifySelectedLinesMenuItem, Me.editUntabifySelectedLinesMenuItem, New System.Windows.Forms.ToolStripSeparator(), Me.editMakeUppercaseMenuItem, Me.editMakeLowercaseMenuItem, Me.editToggleCaseMenuItem, Me.editCapitalizeMenuItem, New System.Windows.Forms.ToolStripSeparator(), Me.editDeleteHorizontalWhitespaceMenuItem, Me.editTrimTrailingWhitespaceMenuItem, Me.editDeleteLineMenuItem, Me.editDuplicateLineMenuItem, Me.editDeleteBlankLinesMenuItem, New System.Windows.Forms.ToolStripSeparator(), Me.editTransposeLinesMenuItem, Me.editTransposeWordsMenuItem, Me.editTransposeCharactersMenuItem})
        Me.editAdvancedMenuItem.Text = ag.co(-1827539987)
        '
        'editIndentMenuItem
        '
        Me.editIndentMenuItem.ImageIndex = 14
        Me.editIndentMenuItem.Text = ag.co(-1827540006)
        '
        'editOutdentMenuItem
        '
        Me.editOutdentMenuItem.ImageIndex = 13
        Me.editOutdentMenuItem.Text = ag.co(-1827540023)
        '
        'editConvertTabsToSpacesMenuItem
        '
        Me.editConvertTabsToSpacesMenuItem.Text = ag.co(-1827540025)
        '
        'editConvertSpacesToTabsMenuItem
        '
        Me.editConvertSpacesToTabsMenuItem.Text = ag.co(-1827540190)
        '
        'editTabifySelectedLinesMenuItem
        '
        Me.editTabifySelectedLinesMenuItem.Text = ag.co(-1827540223)
        '
        'editUntabifySelectedLinesMenuItem
        '
        Me.editUntabifySelectedLinesMenuItem.Text = ag.co(-1827540115)
        '
        'editCommentSelectionMenuItem
        '
        Me.editCommentSelectionMenuItem.ImageIndex = 15
        Me.editCommentSelectionMenuItem.Text = ag.co(-1827540149)
        '
        'editUncommentSelectionMenuItem
        '
        Me.editUncommentSelectionMenuItem.ImageIndex = 16
        Me.editUncommentSelectionMenuItem.Text = ag.co(-1827539789)
        '
        'editMakeUppercaseMenuItem
        '
        Me.editMakeUppercaseMenuItem.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
                    Or System.Windows.Forms.Keys.U), System.Windows.Forms.Keys)
        Me.editMakeUppercaseMenuItem.Text = ag.co(-1827539811)
        '
        'editMakeLowercaseMenuItem
        '
        Me.editMakeLowercaseMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.U), System.Windows.Forms.Keys)
        Me.editMakeLowercaseMenuItem.Text = ag.co(-1827539840)
        '
        'editToggleCaseMenuItem
        '
        Me.editToggleCaseMenuItem.Text = ag.co(-1827539721)
        '
        'editCapitalizeMenuItem
        '
        Me.editCapitalizeMenuItem.Text = ag.co(-1827539751)
        '
        'editDeleteHorizontalWhitespaceMenuItem
        '
        Me.editDeleteHorizontalWhitespaceMenuItem.Text = "Clea&n Up Horizontal Whitespace"
        '
        'editTrimTrailingWhitespaceMenuItem
        '
        Me.editTrimTrailingWhitespaceMenuItem.Text = "Automatically Trim Trailing Whitespace"
        '
        'editDeleteLineMenuItem
        '
        Me.editDeleteLineMenuItem.Text = ag.co(-1827539958)
        '
        'editDuplicateLineMenuItem
        '
        Me.editDuplicateLineMenuItem.Text = ag.co(-1827539844)
        '
        'editDeleteBlankLinesMenuItem
        '
        Me.editDeleteBlankLinesMenuItem.Text = ag.co(-1827539869)
        '
        'editTransposeLinesMenuItem
        '
        Me.editTransposeLinesMenuItem.Text = ag.co(-1827539894)
        '
        'editTransposeWordsMenuItem
        '
        Me.editTransposeWordsMenuItem.Text = ag.co(-1827539536)
        '
        'editTransposeCharactersMenuItem
        '
        Me.editTransposeCharactersMenuItem.Text = ag.co(-1827539546)
        '
        'editBookmarksMenuItem
        '
        Me.editBookmarksMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripMenuItem() {Me.editToggleBookmarkMenuItem, Me.editEnableBookmarkMenuItem, Me.editPreviousBookmarkMenuItem, Me.editNextBookmarkMenuItem, Me.editClearBookmarksMenuItem})
        Me.editBookmarksMenuItem.Text = ag.co(-1827539581)
        '
        'editToggleBookmarkMenuItem
        '
        Me.editToggleBookmarkMenuItem.ImageIndex = 17
        Me.editToggleBookmarkMenuItem.Text = ag.co(-1827539469)
        '
        'editEnableBookmarkMenuItem
        '
        Me.editEnableBookmarkMenuItem.ImageIndex = 18
        Me.editEnableBookmarkMenuItem.Text = ag.co(-1827539495)
        '
        'editPreviousBookmarkMenuItem
        '
        Me.editPreviousBookmarkMenuItem.ImageIndex = 19
        Me.editPreviousBookmarkMenuItem.Text = "Pre&vious Bookmark"
        '
        'editInsertFileAsTextMenuItem
        '
        Me.editInsertFileAsTextMenuItem.Text = ag.co(-1827539657)
        '
        'editInsertCodeSnippetMenuItem
        '
        Me.editInsertCodeSnippetMenuItem.Text = ag.co(-1827539694)
        '
        'outliningMenuItem
        '
        Me.outliningMenuItem.Text = ag.co(-1827539588)
        '
        'outliningHideSelectionMenuItem
        '
        Me.outliningHideSelectionMenuItem.Text = "&Hide Selection"
        '
        'outliningToggleOutliningExpansionMenuItem
        '
        Me.outliningToggleOutliningExpansionMenuItem.Text = "Toggle &Outlining Expansion"
        '
        'outliningToggleAllOutliningMenuItem
        '
        Me.outliningToggleAllOutliningMenuItem.Text = "&Toggle All Outlining"
        Me.outliningToggleAllOutliningMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.T), System.Windows.Forms.Keys)
        '
        'outliningStopOutliningMenuItem
        '
        Me.outliningStopOutliningMenuItem.Text = "&Stop Outlining"
        '
        'outliningStopHidingCurrentMenuItem
        '
        Me.outliningStopHidingCurrentMenuItem.Text = "Stop &Hiding Current"
        '
        'outliningStartAutomaticOutliningMenuItem
        '
        Me.outliningStartAutomaticOutliningMenuItem.Text = "Start Automatic &Outlining"
        '
        'searchFindMenuItem
        '
        Me.searchFindMenuItem.ImageIndex = 11
        Me.searchFindMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.searchFindMenuItem.Text = "&Find"
        '
        'searchIncrementalSearchMenuItem
        '
        Me.searchIncrementalSearchMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.I), System.Windows.Forms.Keys)
        Me.searchIncrementalSearchMenuItem.Text = "&Incremental Search"
        '
        'searchReverseIncrementalSearchMenuItem
        '
        Me.searchReverseIncrementalSearchMenuItem.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
                    Or System.Windows.Forms.Keys.I), System.Windows.Forms.Keys)
        Me.searchReverseIncrementalSearchMenuItem.Text = ag.co(-1827539429)
        '
        'searchGoToLineMenuItem
        '
        Me.searchGoToLineMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.G), System.Windows.Forms.Keys)
        Me.searchGoToLineMenuItem.Text = "&Go To Line"
        '
        'toolsHighlightingStyleEditorMenuItem
        '
        Me.toolsHighlightingStyleEditorMenuItem.Text = "Highlighting Style Edito&r"
        '
        'toolsSpellCheckMenuItem
        '
        Me.toolsSpellCheckMenuItem.ImageIndex = 12
        Me.toolsSpellCheckMenuItem.Text = "Spell Chec&k..."
        '
        'toolsMacrosMenuItem
        '
        Me.toolsMacrosMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripMenuItem() {Me.toolsMacrosRunMenuItem, Me.toolsMacrosRecordMenuItem, Me.toolsMacrosPauseMenuItem, Me.toolsMacrosCancelMenuItem})
        Me.toolsMacrosMenuItem.Text = "&Macros"
        '
        'toolsMacrosRunMenuItem
        '
        Me.toolsMacrosRunMenuItem.Enabled = False
        Me.toolsMacrosRunMenuItem.ImageIndex = 22
        Me.toolsMacrosRunMenuItem.Text = "&Run"
        '
        'toolsMacrosRecordMenuItem
        '
        Me.toolsMacrosRecordMenuItem.ImageIndex = 23
        Me.toolsMacrosRecordMenuItem.Text = "&Record"
        '
        'toolsMacrosPauseMenuItem
        '
        Me.toolsMacrosPauseMenuItem.Enabled = False
        Me.toolsMacrosPauseMenuItem.ImageIndex = 25
        Me.toolsMacrosPauseMenuItem.Text = "P&ause"
        '
        'toolsMacrosCancelMenuItem
        '
        Me.toolsMacrosCancelMenuItem.Enabled = False
        Me.toolsMacrosCancelMenuItem.ImageIndex = 26
        Me.toolsMacrosCancelMenuItem.Text = "&Cancel"
        '
        'windowMenuItem
        '
        Me.windowMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripMenuItem() {Me.windowSplitHorizontallyMenuItem, Me.windowSplitVerticallyMenuItem, Me.windowSplitFourWayMenuItem, Me.windowNoSplitsMenuItem})
        Me.windowMenuItem.Text = "&Window"
        '
        'windowSplitHorizontallyMenuItem
        '
        Me.windowSplitHorizontallyMenuItem.Checked = True
        Me.windowSplitHorizontallyMenuItem.Text = ag.co(-1827539005)
        '
        'windowSplitVerticallyMenuItem
        '
        Me.windowSplitVerticallyMenuItem.Checked = True
        Me.windowSplitVerticallyMenuItem.Text = ag.co(-1827539155)
        '
        'windowSplitFourWayMenuItem
        '
        Me.windowSplitFourWayMenuItem.Checked = True
        Me.windowSplitFourWayMenuItem.Text = ag.co(-1827539179)
        '
        'windowNoSplitsMenuItem
        '
        Me.windowNoSplitsMenuItem.Checked = True
        Me.windowNoSplitsMenuItem.Checked = True
        Me.windowNoSplitsMenuItem.Text = ag.co(-1827539077)
        CType(Me.upPanel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dirpan, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.filepan, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.infopan, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPanel.ResumeLayout(False)
        Me.ResumeLayout(False)


    End Sub

    ''' <summary>
    ''' Passes False, so the dialog appears only when the tab is untitled.
    ''' </summary>
    Private Sub saveb_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles saveb.Click
        save(False)
    End Sub

    ''' <summary>
    ''' Runs one editor action as a single update, under a lock on the document. EndUpdate sits in
    ''' Finally so a throwing action cannot leave the control stuck in update mode.
    ''' </summary>
    Public Sub DoEditAction(ByVal action As IEditAction)
        ' The control is read once into ctl, and the call does nothing when it or the action is
        ' Nothing.
        Dim ctl As TextEditorControl = np
        If ctl IsNot Nothing AndAlso action IsNot Nothing Then
            Dim area As TextArea = ctl.ActiveTextAreaControl.TextArea
            ' Repainting is held back until EndUpdate, so the whole action shows as one change.
            ctl.BeginUpdate()
            Try
                ' The lock is on the document object, so other code locking the same document
                ' waits until the action and the selection step finish.
                SyncLock ctl.Document
                    action.Execute(area)
                    ' After the action, a leftover selection is cleared only in normal selection
                    ' mode with AutoClearSelection on.
                    If area.SelectionManager.HasSomethingSelected AndAlso area.AutoClearSelection AndAlso area.Document.TextEditorProperties.DocumentSelectionMode = DocumentSelectionMode.Normal Then
                        area.SelectionManager.ClearSelection()
                    End If
                End SyncLock
            Finally
                ctl.EndUpdate()
                ' The caret's position is refreshed after the update ends, so it reflects the
                ' action's result.
                area.Caret.UpdateCaretPosition()
            End Try
        End If
    End Sub

    Private Sub toggleB_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles toggleB.Click
        ' The toggle goes through DoEditAction, so it runs locked and as one update.
        DoEditAction(New Actions.ToggleBookmark())
        ' Re-checks after toggling so the navigation buttons follow the bookmark count.
        bug()
    End Sub

    Private Sub prevB_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles prevB.Click
        ' The predicate returns True for every bookmark, so any bookmark can be the target. The
        ' next-bookmark handler below does the same.
        DoEditAction(New Actions.GotoPrevBookmark(Function(bm As Bookmark) True))
    End Sub

    Private Sub nextB_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles nextB.Click
        DoEditAction(New Actions.GotoNextBookmark(Function(bm As Bookmark) True))
    End Sub

    Private Sub close1b_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles close1b.Click
        ' Passes True to mdbg.closeT. The closing itself is handled there.
        mdbg.closeT(True)
    End Sub
End Class
