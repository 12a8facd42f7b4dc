Imports vpwidget

''' <summary>
''' The main window: a tool strip, and the Status tab control whose first page shows the status
''' line, followed by the IDE's "commands" tab and one tab per view. Sub Main starts the program.
''' </summary>
Public Class m1
    Inherits Form
    Public tools As New ToolStrip
    Public WithEvents Status As New TabControl With {.Dock = DockStyle.Fill}
    Public sStatus1 As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
    Private WithEvents connectb, disconnectb, pauseb, saveb, openb, infob As ToolStripButton
    Private WithEvents runtimer As New Timer With {.Interval = 1000}

    Public Shared Sub Main()
        Application.EnableVisualStyles()
        Application.Run(start(Environment.GetCommandLineArgs))
    End Sub
    ''' <summary>
    ''' Sets up the shared state, registers the widget types, reads the command line (args(0) is
    ''' the program) and makes the main window.
    ''' </summary>
    Public Shared Function start(ByVal args() As String) As m1
        Globals.init()
        extd.mode = 0
        extd.initfirm(IO.Path.GetDirectoryName(GetType(m1).Assembly.Location), "vplib")
        extd.obj("extra1") = New extra
        Globals.gettypes()
        fileio.parseCommandLine(args)
        Return New m1
    End Function

    Public Sub New()
        Text = "vplib"
        Size = New Size(900, 650)
        Dim st As New ExtData.TPage With {.Text = "Status", .Tag = "Status", .Name = "Status"}
        st.Controls.Add(sStatus1)
        Status.TabPages.Add(st)
        connectb = New ToolStripButton("Connect")
        disconnectb = New ToolStripButton("Disconnect")
        pauseb = New ToolStripButton("Pause")
        saveb = New ToolStripButton("Save data")
        openb = New ToolStripButton("Open data")
        infob = New ToolStripButton("Connection info")
        tools.Items.AddRange(New ToolStripItem() {connectb, disconnectb, pauseb, saveb, openb, infob})
        ' The main menu: the IDE's file commands by the captions allW.doMenu takes, the editor's
        ' searches, and the registration dialog.
        Dim filem As New ToolStripMenuItem("File"), searchm As New ToolStripMenuItem("Search")
        For Each c As String In {"New file", "Open file...", "&Save file", "&Save file as...", "Print...", "New Template from file...", "Close tab", "Exit Code Editing"}
            filem.DropDownItems.Add(c, Nothing, Sub() mdbg?.doMenu(c))
        Next
        searchm.DropDownItems.AddRange(New ToolStripItem() {
            New ToolStripMenuItem("&Find", Nothing, Sub() mEditor.searchFindMenuItem_Click(), Keys.Control Or Keys.F),
            New ToolStripMenuItem("&Incremental Search", Nothing, Sub() mEditor.searchIncrementalSearchMenuItem_Click(), Keys.Control Or Keys.I),
            New ToolStripMenuItem(ag.co(-1827539429), Nothing, Sub() mEditor.searchrevIncrementalSearchMenuItem_Click(), Keys.Control Or Keys.Shift Or Keys.I)})
        MainMenuStrip = New MenuStrip
        MainMenuStrip.Items.AddRange(New ToolStripItem() {filem, searchm, New ToolStripMenuItem("Register", Nothing, Sub() extd.showreg(Text))})
        Controls.Add(Status)
        Controls.Add(tools)
        Controls.Add(MainMenuStrip)
    End Sub

    Private Sub m1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        mf = Me : mfvp = Me : md = Me
        gtabs = Status
        extd.mainform = Me
        vlib = New Widget_Library
        linkG = New linkerc
        nxt = New NKH.MindSqualls.BlockAdapter
        changed = New Dictionary(Of String, Object)
        clientl = New Dictionary(Of String, ddeClientC)
        avisel = New Dictionary(Of String, aviseC)
        globalgfx = CreateGraphics()
        extd.switchdevice(PropellerC.text, "main")
        d.portd = If(My.Settings.port = "AUTO" Or My.Settings.port = extd.autobot.cfg, extd.autobot, If(extd.portlist.find(My.Settings.port), extd.autobot))
        ' Running before the video worker starts: its loop ends when running is off.
        extd.running = True
        extd.obj(obg) = New OpenCVBgnd(extd.allow(0))
        botdata2.init(tools, Nothing)
        botdata2.updateport()
        Globals.getmy(Me)
        ' The command line's file wins over the settings' one that restartclean takes.
        Dim fn As String = startupopt.fn
        Globals.restartclean()
        If fn > String.Empty Then startupopt.fn = fn
    End Sub

    Private Sub m1_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        If Not extd.allow(0) Then
            Using n As New Ng
                n.ShowDialog(Me)
            End Using
        End If
        startoptions()
    End Sub
    ''' <summary>
    ''' The command line's file opens in the editor or runs on the board; a log file or an end
    ''' time starts the run timer.
    ''' </summary>
    Public Sub startoptions()
        If startupopt.edit AndAlso mdbg IsNot Nothing Then mdbg.selectFile(startupopt.fn, String.Empty)
        If startupopt.run Then extd.connectProp()
        If startupopt.logf > String.Empty OrElse startupopt.endsec > Date.MinValue Then runtimer.Start()
    End Sub
    ''' <summary>
    ''' The command line's log file gets the new data every second; at its end time the program
    ''' closes.
    ''' </summary>
    Private Sub runtick(ByVal sender As Object, ByVal e As EventArgs) Handles runtimer.Tick
        If startupopt.endsec > Date.MinValue AndAlso Date.Now >= startupopt.endsec Then runtimer.Stop() : Close() : Return
        If startupopt.logf > String.Empty AndAlso d.connected Then fileio.doSave(startupopt.logf, 1, False)
    End Sub

    ''' <summary>
    ''' Leaving a tab tears its view down; the selected tab's view is built.
    ''' </summary>
    Private Sub tabchange(ByVal sender As Object, ByVal e As EventArgs) Handles Status.SelectedIndexChanged
        Globals.leaveview()
        Dim t As TabPage = Status.SelectedTab
        If t Is Nothing OrElse Status.SelectedIndex = 0 Then Return
        extd.lastview = CStr(t.Tag)
        Globals.newview(t, CStr(t.Tag), t.Name)
    End Sub

    Private Sub m1_Closing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' The IDE asks to save its files first; a cancel there keeps the program open.
        If mdbg IsNot Nothing AndAlso mdbg.dothis(0) <> 0 Then e.Cancel = True : Return
        Globals.leaveview()
        extd.disconnectProp()
        Globals.sendactivate(0)
        Globals.setMy(My.Settings.custom, If(WindowState = FormWindowState.Normal, Size, My.Settings.winsize), If(WindowState = FormWindowState.Normal, Location, My.Settings.winloc), d.portd.cfg, My.Settings.hwfile, startupopt.fn, My.Settings.level, My.Settings.runmode)
        extd.running = False
        extd.enddevices()
    End Sub

    ''' <summary>
    ''' Shows a dialog that reports back by itself (the file chooser), without blocking.
    ''' </summary>
    Public Sub showdialog2(ByVal f As Form)
        f.Show(Me)
    End Sub

    ''' <summary>
    ''' Commands from other programs: exit or quit, newfile (start afresh), openfile3 (open a
    ''' data file), loadprops and saveprops (read and write a configuration file).
    ''' </summary>
    Public Sub poke(ByVal cmd As String, ByVal arg As String)
        If InvokeRequired Then Invoke(Sub() poke(cmd, arg)) : Return
        Select Case cmd
            Case "exit", "quit" : Close()
            Case "newfile" : Globals.restartclean()
            Case "openfile3"
                Select Case IO.Path.GetExtension(arg).ToLower
                    Case ".csv" : fileio.opencsv(arg, ","c)
                    Case ".tsv" : fileio.opencsv(arg, ControlChars.Tab)
                    Case ".mat" : fileio.openmat(arg)
                End Select
            Case "loadprops" : fileio.readcfg(arg)
            Case "saveprops" : fileio.savecfg(arg)
        End Select
    End Sub

    ''' <summary>
    ''' Answers for other programs: the graph window's data, the last result, the first three
    ''' channels' values, the device.
    ''' </summary>
    Public Function request(ByVal item As String) As String
        Select Case item
            Case "data" : Return fileio.getdata()
            Case "exec2" : Return d.rslt
            Case "analog0", "analog1", "analog2"
                Dim n As Integer = vali(item.Substring(6))
                Return If(n < d.dat.numCh, d.dat.ch(n).inbase(False), String.Empty)
            Case "dev" : Return d.name
        End Select
        Return String.Empty
    End Function

    ''' <summary>
    ''' 1000 brings the IDE's "commands" tab to the front.
    ''' </summary>
    Public Function dothis(ByVal x As Integer) As Integer
        If x = 1000 AndAlso Status.TabPages.ContainsKey("commands") Then Status.SelectedTab = Status.TabPages("commands")
        Return 0
    End Function

    Private Sub connect(ByVal sender As Object, ByVal e As EventArgs) Handles connectb.Click
        extd.connectProp()
    End Sub
    Private Sub disconnect(ByVal sender As Object, ByVal e As EventArgs) Handles disconnectb.Click
        extd.disconnectProp()
        updatestatbar("Disconnected")
    End Sub
    Private Sub dopause(ByVal sender As Object, ByVal e As EventArgs) Handles pauseb.Click
        extd.pause()
        pauseb.Checked = extd.paused <> 0
    End Sub
    Private Sub savedata(ByVal sender As Object, ByVal e As EventArgs) Handles saveb.Click
        fileio.doSavedial()
    End Sub
    Private Sub opendata(ByVal sender As Object, ByVal e As EventArgs) Handles openb.Click
        fileio.doOpen()
    End Sub
    Private Sub info(ByVal sender As Object, ByVal e As EventArgs) Handles infob.Click
        Dim c As New ConnectionInfo
        c.Show(Me)
    End Sub
End Class
