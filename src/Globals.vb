' Holds the application-wide shared state and the helpers that every form reaches through this one
' module. User settings live in My.Settings: the flat "etc" list stores alternating key and value
' entries, "flags" is one split string, and named setters save as they go. Startup runs init to
' build the shared ExtData, then gettypes to find the widget base type and built-in widgets, then
' restartclean. restartclean calls findViews, which calls doDlls to register plugin widgets and
' then adds one tab per "_*.ed" view file. Switching views pairs leaveview, which saves and tears
' down the current widget background, with newview, which builds the next one.
Imports System.Threading
Imports Microsoft.Win32
Imports NKH.MindSqualls
Imports System.Net
Imports System.Text
Imports System.Windows.Forms
Imports vpwidget

Public Module Globals
    ''' <summary>
    ''' Shared fonts, set elsewhere and read by drawing code across the program; bfonth, bfonth2 and
    ''' bcfonth hold their matching heights.
    ''' </summary>
    Public bfont, bfonts, bcfont, bifont, bbifont, biufont As Font, bufont As Font
    Public bbfont As Drawing.Font, headerf As Drawing.Font
    Public bfonth As Integer, simaddr As String
    Public bfonth2, bcfonth As Integer
    Public linkG As linkerc
    Public grfile As String
    ''' <summary>
    ''' Startup options for a run; doSettings fills fn from the saved spin file name, and the other
    ''' members are filled elsewhere.
    ''' </summary>
    Public Structure startupc
        Public logf As String
        Public run As Boolean
        Public edit As Boolean
        Public rate As Integer
        Public endsec As DateTime
        Public fn As String
    End Structure

    Public nxt As NKH.MindSqualls.BlockAdapter

    Public prevent As List(Of String)

    Public startupopt As startupc

    Public gtabs As TabControl
    Public ddeserver As ddeServerC
    Public clientl As Dictionary(Of String, ddeClientC)
    Public avisel As Dictionary(Of String, aviseC)
    Public tabmargin As Size
    Public sdetail As String
    Public chm As ChEdit
    Public mpscope As propscope
    Public changed As Dictionary(Of String, Object)
    Public globalgfx As Drawing.Graphics
    Public stmsg As String
    ''' <summary>
    ''' The Windows message that turns painting of a window off (wParam 0) or back on (wParam 1)
    ''' when sent through SendMessage below.
    ''' </summary>
    Public Const WM_SETREDRAW As Integer = &HB
    Public clkz, clkz2 As Integer

    ''' <summary>
    ''' Status panel control that doDlls creates in mode 0 and docks inside the "commands" status
    ''' tab.
    ''' </summary>
    Private aev As allW

    ''' <summary>
    ''' Win32 SendMessage declared with an Int32 lParam, enough for messages such as WM_SETREDRAW
    ''' that pass no pointer.
    ''' </summary>
    Public Declare Auto Function SendMessage Lib "user32.DLL" _
    (ByVal hwnd As IntPtr, ByVal wmsg As Integer, _
     ByVal wParam As Integer, ByVal lparam As Int32) As IntPtr

    ''' <summary>
    ''' The type last examined by doDlls while scanning a plugin assembly; it is kept at module
    ''' level, so it outlives the scan.
    ''' </summary>
    Public stype As Type

    ''' <summary>
    ''' One Object argument and no result, so setBigR and switchTo can be marshalled through
    ''' Control.Invoke with this delegate.
    ''' </summary>
    Delegate Sub doUIThread(ByVal x As Object)
    Public gr As UserControl, widgets As vpwidget.wc, vlib As Widget_Library
    Public grlastgraphed As Date
    Public tracestats As Boolean
    Public redL, greenL, mylogo As Image
    ''' <summary>
    ''' inmsg is True while a modal font, widget or file dialog from this module is open.
    ''' </summary>
    Public inmsg As Boolean, inerr As Boolean, doevent As Boolean

    ''' <summary>
    ''' In auto mode the identify call always gets the simulated robot name "SimBot", whatever port
    ''' the descriptor holds.
    ''' </summary>
    Function nxtident(ByVal dd As vpwidget.portd) As String
        Return nxt.identify(If(vpwidget.globals.extd.portlist.isautomode, "SimBot", dd.port))
    End Function
    ''' <summary>
    ''' My.Settings.etc is read as pairs: even index is the key, the next index its value. Keys are
    ''' compared in lower case, so getETC("Speed") matches a stored "speed". With the list
    ''' ["a","1","b","2"], getETC("B") checks index 0, then index 2, and returns "2". A key that is
    ''' missing gives String.Empty, so a stored empty value and an absent key look the same.
    ''' </summary>
    Function getETC(ByVal key As String) As String
        Dim i As Int32
        key = key.ToLower
        With My.Settings.etc
            While i < .Count
                If .Item(i) = key Then Return .Item(i + 1)
                i += 2
            End While
        End With
        Return String.Empty
    End Function
    ''' <summary>
    ''' Removes every pair whose key starts with the lower-cased prefix, not only exact matches. The
    ''' change is not saved here; it is kept only when a later call to My.Settings.Save runs.
    ''' </summary>
    Sub clearEtc(ByVal key As String)
        ShowList()
        Dim i As Int32, dels As New List(Of Int32)
        key = key.ToLower
        With My.Settings.etc
            While i < .Count
                If .Item(i).StartsWith(key) Then dels.Add(i)
                i += 2
            End While
            ' Indices are removed from highest to lowest so that the indices still to be removed
            ' keep pointing at their keys. With ["ab","1","x","2","ac","3"] and prefix "a", dels
            ' is [0,4], reversed to [4,0].
            dels.Reverse()
            For Each x In dels
                ' The first RemoveAt drops the key, and the value then slides into the same index,
                ' so the second RemoveAt drops the value.
                .RemoveAt(x)
                .RemoveAt(x)
            Next
        End With
        ShowList()
    End Sub
    ''' <summary>
    ''' Joins all keys with commas into a local string and returns nothing.
    ''' </summary>
    Private Sub ShowList()
        Dim i As Int32, s As String = String.Empty
        With My.Settings.etc
            While i < .Count
                s += .Item(i) + ","
                i += 2
            End While
        End With
    End Sub
    Public mf As Form
    Public md As Control
    Public dialogC As Control
    Public statusM As Integer
    Public shapeO As Integer
    Public stream As StreamC
    Public vList As List(Of String)
    Public vFList As List(Of String)
    Public vfs As FullScreen
    Public mode As Integer
    ''' <summary>
    ''' Updates the value of an existing key, or appends a new key and value pair at the end; it
    ''' saves only when something was written.
    ''' </summary>
    Sub setETC(ByVal key As String, ByVal value As String, Optional replace As Boolean = False)
        Dim i As Int32
        key = key.ToLower
        With My.Settings.etc
            While i < .Count
                If .Item(i) = key Then
                    ' If the stored value is already equal, or replace is True, the entry stays as
                    ' it is and nothing is saved.
                    If .Item(i + 1) = value Or replace Then Return
                    .Item(i + 1) = value
                    My.Settings.Save()
                    Return
                End If
                i += 2
            End While
            .Add(key)
            .Add(value)
            My.Settings.Save()
        End With
    End Sub
    ''' <summary>
    ''' Same key and value pairing as setETC, but on any given collection, with the key taken as
    ''' passed (no lower-casing) and no save.
    ''' </summary>
    Sub setMy(ByVal list As Specialized.StringCollection, ByVal key As String, ByVal value As String)
        Dim i As Int32
        While i < list.Count
            If list.Item(i) = key Then
                list.Item(i + 1) = value
                Return
            End If
            i += 2
        End While
        list.Add(key)
        list.Add(value)
    End Sub
    Public wasConnected As Boolean
    Public mfvp As m1
    Public permi As Integer
    Public manresiz As Boolean
    Public redrawThread As Thread
    ''' <summary>
    ''' Split with no arguments breaks the flags string on white space, so f must match one word
    ''' exactly.
    ''' </summary>
    Function getflag(ByVal f As String) As Boolean
        Return System.Array.IndexOf(My.Settings.flags.Split, f) > -1
    End Function
    ''' <summary>
    ''' Drops every copy of f, then adds it once at the end when v is True, so repeated calls never
    ''' leave duplicates.
    ''' </summary>
    Sub setflag(ByVal f As String, ByVal v As Boolean)
        Dim den As New List(Of String)
        For Each n In My.Settings.flags.Split
            If n <> f Then den.Add(n)
        Next
        If v Then den.Add(f)
        My.Settings.flags = vpwidget.globals.joinc(den, Constants.cSpace)
    End Sub
    ''' <summary>
    ''' Only the scale key is stored; any other name changes nothing but still triggers a save.
    ''' </summary>
    Sub savemy(ByVal nm As String, ByVal vl As String)
        Select Case nm
            Case Constants.cScale
                My.Settings.scale = vl
            Case Else
        End Select
        My.Settings.Save()
    End Sub
    ''' <summary>
    ''' Maps a setting name constant to its value as text. An unknown name, and any failure while
    ''' reading a setting, both end up as the same "My.&lt;name&gt; not defined." exception.
    ''' </summary>
    Function getstr(ByVal f As String) As String
        Try
            Select Case f
                Case Constants.cCustom
                    Return My.Settings.custom
                Case Constants.cScale
                    Return My.Settings.scale
                Case Constants.cLevel
                    Return My.Settings.level.ToString
                Case Constants.cPort
                    Return My.Settings.port
                Case Constants.cHW
                    Return My.Settings.hwfile
                Case Constants.cRunMode
                    Return My.Settings.runmode.ToString
                Case Constants.spinFname
                    Return My.Settings.spinFname
                Case Constants.cFirm
                    Return My.Settings.firmdir
                Case Constants.cXbee
                    Return My.Settings.xbeeports
                Case Constants.cBt
                    Return My.Settings.btports
                Case Constants.cRemote
                    Return My.Settings.remote
                Case Else
                    Throw New System.Exception("X")
            End Select
        Catch ex As Exception
            Throw New Exception("My." + f + " not defined.")
        End Try
    End Function
    ''' <summary>
    ''' Only level, port, hardware file and run mode are written; level and run mode are parsed to
    ''' integers with vali. Other names are ignored, but the settings are saved anyway.
    ''' </summary>
    Sub setMy(ByVal cc As String, ByVal s As String)
        Select Case cc
            Case Constants.cLevel
                My.Settings.level = vpwidget.globals.vali(s)
            Case Constants.cPort
                My.Settings.port = s
            Case Constants.cHW
                My.Settings.hwfile = s
            Case Constants.cRunMode
                My.Settings.runmode = vpwidget.globals.vali(s)
            Case Else
        End Select
        My.Settings.Save()
    End Sub
    ''' <summary>
    ''' Stores the whole session at once: window size and place, port, hardware file, level, run
    ''' mode and the current directory. Both spinFname and firmdir receive d.
    ''' </summary>
    Sub setMy(ByVal cc As String, ByVal s As Size, ByVal l As Drawing.Point, ByVal p As String, ByVal h As String, ByVal d As String, ByVal lev As Integer, ByVal rm As Integer)
        My.Settings.custom = cc
        My.Settings.winloc = l
        My.Settings.winsize = s
        My.Settings.port = p
        My.Settings.spinFname = d
        My.Settings.firmdir = d
        My.Settings.hwfile = h
        My.Settings.level = lev
        My.Settings.runmode = rm
        My.Settings.dir = vpwidget.globals.extd.dir
        My.Settings.Save()
    End Sub
    ''' <summary>
    ''' A saved size under 200 pixels in width or height is taken as no usable saved size, and the
    ''' window is maximized instead. For example, 150x600 maximizes, while 800x600 restores that
    ''' size and the saved location.
    ''' </summary>
    Sub getmy(ByVal m As System.Windows.Forms.Form)
        Dim s As Size = My.Settings.winsize
        If s.Width < 200 Or My.Settings.winsize.Height < 200 Then
            m.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Else
            m.Size = My.Settings.winsize
            m.Location = My.Settings.winloc
        End If
    End Sub
    ''' <summary>
    ''' For an existing file, returns the same folder with s1 put in front of the name, so
    ''' "C:\x\a.txt" with "bk_" becomes "C:\x\bk_a.txt". Otherwise it returns a new name in the temp
    ''' folder built from s1, a new GUID and the extension e.
    ''' </summary>
    Function addprefix(ByVal s As String, ByVal s1 As String, ByVal e As String) As String
        If System.IO.File.Exists(s) Then
            Return pcmb(System.IO.Path.GetDirectoryName(s), s1 + System.IO.Path.GetFileName(s))
        End If
        Return pcmb(System.IO.Path.GetTempPath, s1 + System.Guid.NewGuid.ToString + e)
    End Function
    Function pcmb(ByVal s As String, ByVal s1 As String) As String
        Return System.IO.Path.Combine(s, s1)
    End Function
    ''' <summary>
    ''' Mode 2 keeps the current tab; any other mode selects the first tab.
    ''' </summary>
    Sub firstView()
        If vpwidget.globals.extd.mode <> 2 Then switchTo(0)
    End Sub
    ''' <summary>
    ''' A settings value that vali cannot parse is traced and replaced by a delay of 1.
    ''' </summary>
    Sub doSettings()
        Try
            vpwidget.globals.extd.autoscaledelay = vpwidget.globals.vali(My.Settings.autoL)
        Catch
            vpwidget.globals.Tracer(My.Settings.autoL, 1)
            vpwidget.globals.extd.autoscaledelay = 1
        End Try
        startupopt.fn = My.Settings.spinFname
    End Sub
    ''' <summary>
    ''' Writes only when the main form in use is the m1 window, since only that window has the
    ''' status strip. An empty message is shown as "ready".
    ''' </summary>
    Sub updatestatbar(ByVal s As String)
        If mfvp Is mf Then
            If mfvp Is Nothing Then Return
            With mfvp
                If s = String.Empty Then s = "ready"
                .sStatus1.Text = s
                .Status.Refresh()
            End With
        End If
    End Sub
    ''' <summary>
    ''' Resets the program to a fresh state in order: clears the control list, reloads the widget
    ''' library in mode 0, reapplies settings, drops the current config, and disposes the widget
    ''' background. It then disconnects properties and, below mode 2, rebuilds the view tabs and
    ''' plugin menu. Any error is traced and never passed to the caller.
    ''' </summary>
    Sub restartclean()
        vpwidget.globals.Tracer("entering restartclean", 0)
        Try
            vpwidget.globals.extd.ctrll.Clear()
            vpwidget.globals.Tracer("after ctrll.clear", 0)
            If vpwidget.globals.extd.mode = 0 Then vlib.initlib()
            vpwidget.globals.Tracer("after initlib", 0)
            doSettings()
            vpwidget.globals.extd.cfgcurrent = Nothing
            vpwidget.globals.d.cfg.clear(Nothing)
            mf.Visible = True
            ' The background must be gone before findViews rebuilds the tabs it was parented to.
            If gr IsNot Nothing Then gr.Dispose() : gr = Nothing
            If gtabs IsNot Nothing Then
                If gtabs.SelectedIndex > -1 Then firstView()
            End If
            vpwidget.globals.Tracer("starting findviews", 0)
            vpwidget.globals.extd.disconnectProp()
            If vpwidget.globals.extd.mode < 2 Then
                findViews()
                Plugins.addmenu()
                vpwidget.globals.Tracer("returned from findviews", 0)
                updatestatbar("Ready...")
            End If
        Catch ex As Exception
            vpwidget.globals.Tracer("error in restartclean -- " + ex.Message, 1)
        End Try
        vpwidget.globals.Tracer("exiting restartclean", 0)
    End Sub
    ''' <summary>
    ''' Invoke runs setBigR on the thread that owns gr and waits for it to finish; nothing happens
    ''' when no view is open.
    ''' </summary>
    Sub dobigr()
        If gr IsNot Nothing Then gr.Invoke(New doUIThread(AddressOf setBigR), 0)
    End Sub
    Sub setBigR(ByVal x As Object)
        vpwidget.globals.extd.bigr = True
    End Sub
    ''' <summary>
    ''' Builds the shared ExtData and returns it to the caller. Mono is detected by looking up the
    ''' Mono.Runtime type. On Unix, macOS is assumed only when all four system folders exist. Any
    ''' exception is written to the console and the ExtData built so far is still returned, so later
    ''' steps may find members unset.
    ''' </summary>
    Function init() As vpwidget.ExtData
        Try
            Console.WriteLine("vplib init ent")
            vpwidget.globals.traceit = 1
            vpwidget.globals.extd = New MExtData
            Dim ty As Type = Type.GetType("Mono.Runtime")
            vpwidget.globals.extd.mono = ty IsNot Nothing
            If Environment.OSVersion.Platform = PlatformID.Unix Then
                vpwidget.globals.extd.mac = IO.Directory.Exists("/Library") And IO.Directory.Exists("/Volumes") And IO.Directory.Exists("/System") And IO.Directory.Exists("/Applications")
            End If
            Console.WriteLine("vplib init after mono")
            vpwidget.globals.extd.autobot = New vpwidget.portd("SimBot", "SimBot")

            vpwidget.globals.extd.portlist = New vpwidget.portlC(My.Settings.portcfg)
            Console.WriteLine("vplib init after mac")
            stream = New StreamC
            vpwidget.globals.extd.picCache = New Dictionary(Of String, System.Drawing.Image)
            ' The DDE server is registered only when not running on Mono.
            If Not vpwidget.globals.extd.mono Then
                ddeserver = New ddeServerC("pellezo")
                ddeserver.Register()
            End If
            ' Seeds the shared data table with default mouse position, loop and volume values that
            ' other code reads.
            vpwidget.globals.extd.data.Item("mx") = 0
            vpwidget.globals.extd.data.Item("my") = 0
            vpwidget.globals.extd.data.Item("loop") = 1
            vpwidget.globals.extd.data.Item("vol") = 1
            Trigger.extval = 0
        Catch ex As Exception
            Console.Out.WriteLine("exc in vplib init " + ex.Message)
        End Try
        Return vpwidget.globals.extd
    End Function
    ''' <summary>
    ''' Sends the file at path what to URL where with HTTP PUT and decodes the server reply as
    ''' ASCII.
    ''' </summary>
    Function uploadPut(ByVal what As String, ByVal where As String) As String
        Dim client As New System.Net.WebClient
        Dim myencoding As New System.Text.ASCIIEncoding()
        Dim rep As Byte() = client.UploadFile(where, "PUT", what)
        Return myencoding.GetString(rep)
    End Function
    ''' <summary>
    ''' Builds an application/x-www-form-urlencoded body from the dictionary and POSTs it. Only the
    ''' values are URL-encoded, not the keys; {"a":"x y","b":"1"} becomes "a=x+y&amp;b=1".
    ''' </summary>
    Function upload(ByVal what As Dictionary(Of String, String), ByVal where As String) As String
        Dim client As New System.Net.WebClient()
        Dim sb As New StringBuilder()
        client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
        For Each i In what.Keys
            If sb.Length > 0 Then sb.Append("&")
            sb.Append(String.Format("{0}={1}", i, System.Web.HttpUtility.UrlEncode(what(i))))
        Next i
        Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(sb.ToString())
        Dim rep As Byte() = client.UploadData(where, "POST", data)
        Return System.Text.Encoding.ASCII.GetString(rep)
    End Function
    ''' <summary>
    ''' Starts with the application version and registered email, then adds the buffered trace
    ''' lines.
    ''' </summary>
    Function getTrace() As String
        Dim sb As New StringBuilder
        sb.AppendFormat("My.Version is {0}, Email {1}", My.Application.Info.Version, My.Settings.emailReg)
        If vpwidget.globals.traceWrap Then
            ' traceStr is used as a ring. After a wrap, the older part from traceIdx to 100 is
            ' written first and then 0 up to traceIdx, so output runs oldest first. The buffer must
            ' hold at least 101 entries. Reading the trace resets it.
            For j As Integer = vpwidget.globals.traceIdx To 100
                sb.AppendLine(vpwidget.globals.traceStr(j))
            Next
        End If
        For j As Integer = 0 To vpwidget.globals.traceIdx - 1
            sb.AppendLine(vpwidget.globals.traceStr(j))
        Next
        vpwidget.globals.traceWrap = False
        vpwidget.globals.traceIdx = 0
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Returns the chosen color on OK, and the starting color on cancel or close.
    ''' </summary>
    Function getcolor(ByVal inc As Color) As Color
        Using cd As New System.Windows.Forms.ColorDialog()
            cd.Color = inc
            Dim ans As System.Windows.Forms.DialogResult = cd.ShowDialog()
            If ans = System.Windows.Forms.DialogResult.OK Then
                Return cd.Color
            End If
        End Using
        Return inc
    End Function
    ''' <summary>
    ''' lCompression is passed as the JPEG Quality encoder parameter, so it sets quality and not a
    ''' ratio.
    ''' </summary>
    Sub SaveJPG(ByVal image As Image, ByVal szFileName As String, ByVal lCompression As Long)
        Dim oCompression As New Imaging.EncoderParameters(1)
        oCompression.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Quality, lCompression)
        Dim oEncoderInfo As Imaging.ImageCodecInfo = getCodec(Constants.jpgmime)
        image.Save(szFileName, oEncoderInfo, oCompression)
    End Sub
    ''' <summary>
    ''' inmsg marks the time the modal dialog is open; it is cleared as soon as the dialog returns,
    ''' whatever the result.
    ''' </summary>
    Function getfont(ByVal inf As Font) As Font
        inmsg = True
        Using fd As New System.Windows.Forms.FontDialog()
            fd.Font = inf
            Dim ans As System.Windows.Forms.DialogResult = fd.ShowDialog(mf)
            inmsg = False
            If ans = System.Windows.Forms.DialogResult.OK Then
                Return fd.Font
            Else
                Return inf
            End If
        End Using
    End Function
    ''' <summary>
    ''' Splits a path into folder and file name through the ByRef arguments. An existing folder
    ''' gives that folder and an empty file name. Otherwise the split is at the last separator, so
    ''' "a/b/c.ed" on Unix gives "a/b" and "c.ed". Text with no separator, including Nothing
    ''' (treated as empty), puts the file in the views folder.
    ''' </summary>
    Sub setdirfile(ByRef dir As String, ByRef file As String, ByVal inp As String)
        If inp Is Nothing Then inp = String.Empty
        If System.IO.Directory.Exists(inp) Then dir = inp : file = String.Empty : Return
        Dim lenf As Integer = inp.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
        If lenf > -1 Then
            dir = inp.Substring(0, lenf)
            file = inp.Substring(lenf + 1)
        Else
            dir = vpwidget.globals.extd.visdir
            file = inp
        End If
    End Sub
    ''' <summary>
    ''' Opens the file picker in the last used folder. The result is used only if that file exists,
    ''' and its folder then becomes the new default folder; otherwise the result is String.Empty.
    ''' </summary>
    Function getFile(ByVal f As String, Optional ByVal shorten As Boolean = True) As String
        Dim g As String = getFile(vpwidget.globals.extd.dir, String.Empty, f, shorten)
        If IO.File.Exists(g) = False Then Return String.Empty
        vpwidget.globals.extd.dir = System.IO.Path.GetDirectoryName(g)
        Return g
    End Function
    ''' <summary>
    ''' The picker is shown by the main form's showdialog2, and this method then pumps Windows
    ''' messages until the dialog sets done. Control only returns once the user has finished, even
    ''' if showdialog2 itself returns at once.
    ''' </summary>
    Function getFile(ByVal bd As String, ByVal inp As String, ByVal f As String, Optional ByVal shorten As Boolean = True) As String
        Using nf As New hfile()
            setdirfile(nf.mdir, nf.filename, vpwidget.globals.extd.makeFileLong(bd, inp))
            nf.filter = f
            vpwidget.globals.extd.mainform.showdialog2(nf)
            nf.loaded = True
            While nf.done = False
                Application.DoEvents()
            End While
            Return nf.fname
        End Using
    End Function
    ''' <summary>
    ''' An empty result means the user chose nothing; any other name moves the default folder to
    ''' where it was saved. Unlike getFile, the file is not required to exist.
    ''' </summary>
    Function savefile(ByVal ofn As String, ByVal f As String, Optional ByVal shorten As Boolean = True) As String
        Dim g As String = savefile(vpwidget.globals.extd.dir, ofn, f, shorten)
        If g = String.Empty Then Return String.Empty
        vpwidget.globals.extd.dir = IO.Path.GetDirectoryName(g)
        Return g
    End Function
    Function savefile(ByVal bd As String, ByVal inp As String, ByVal f As String, Optional ByVal shorten As Boolean = True) As String
        inmsg = True
        Using nf As New hfile()
            setdirfile(nf.mdir, nf.filename, vpwidget.globals.extd.makeFileLong(bd, inp))
            nf.filter = f
            nf.Text = "Save File As..."
            vpwidget.globals.extd.mainform.showdialog2(nf)
            nf.loaded = True
            While nf.done = False
                Application.DoEvents()
            End While
            Return nf.fname
        End Using
    End Function
    ''' <summary>
    ''' Opens the widget type picker as a modal dialog on the main form and returns the chosen type
    ''' on OK, or the given type otherwise.
    ''' </summary>
    Function gettypew(ByVal inc As String) As String
        inmsg = True
        Using nf As New WidgetDialog()
            nf.type = inc
            Dim ans As System.Windows.Forms.DialogResult = nf.ShowDialog(mf)
            inmsg = False
            If ans = System.Windows.Forms.DialogResult.OK Then
                Return nf.type
            End If
        End Using
        Return inc
    End Function
    ''' <summary>
    ''' Compares each tab's lower-cased Tag with m as given, so m must already be lower case. A name
    ''' that is not found returns 0, which is the same as the first tab.
    ''' </summary>
    Function findtab(ByVal m As String) As Integer
        Dim i As Integer
        For Each t As TabPage In gtabs.TabPages
            If CStr(t.Tag).ToLower = m Then Return i
            i += 1
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Calls every registered doer with the same argument.
    ''' </summary>
    Sub sendactivate(ByVal x As Object)
        For Each v As vpwidget.ExtData.doer In vpwidget.globals.extd.obj.Values
            v.dothis(x, Nothing)
        Next
    End Sub
    ''' <summary>
    ''' Takes Object so it fits doUIThread; xo must convert to an Integer tab index.
    ''' </summary>
    Sub switchTo(ByVal xo As Object)
        Dim x As Integer = xo
        vpwidget.globals.Tracer("switch folder to " + CStr(x), 0)
        gtabs.SelectTab(x)
    End Sub
    ''' <summary>
    ''' Rebuilds the view tabs. Every tab except the first is removed, from the last down so that
    ''' the indices still to be removed stay valid. Plugins are then loaded and one tab is added for
    ''' each "_*.ed" file in the views folder, plus each "_*.py" file under Mono. Nothing happens
    ''' unless allow(0) is True.
    ''' </summary>
    Sub findViews()
        Dim d As New IO.DirectoryInfo(vpwidget.globals.extd.visdir)
        If Not vpwidget.globals.extd.allow(0) Then Return
        vpwidget.globals.Tracer("starting addviews " + CStr(gtabs.TabCount), 0)
        Dim allf As IO.FileInfo()
        For i As Integer = gtabs.TabCount - 1 To 1 Step -1
            gtabs.TabPages.RemoveAt(i)
        Next
        doDlls()
        Try
            vList = New List(Of String)
            vFList = New List(Of String)
            If vpwidget.globals.extd.mono Then
                allf = d.GetFiles("_*.py")
                For Each f In allf
                    addTab(f.FullName)
                    vpwidget.globals.Tracer(f.Name, 0)
                Next
            End If
            allf = d.GetFiles("_*.ed")
            For Each f In allf
                addTab(f.FullName)
                vpwidget.globals.Tracer(f.Name, 0)
            Next
        Catch ex As Exception
            vpwidget.globals.extd.errmsg(ex, "addview", "")
        End Try
        vpwidget.globals.Tracer("finishing addviews ", 0)
    End Sub
    ''' <summary>
    ''' Asks the drawing code to stop, then waits up to 11 rounds of 10 ms, pumping events, until
    ''' drawing reports it has finished. After about 110 ms it returns whether or not drawing has
    ''' stopped.
    ''' </summary>
    Sub setDrawFalse()
        vpwidget.globals.extd.draw = False
        For i As Int32 = 0 To 10
            If Not vpwidget.globals.extd.drawing Then Exit For
            Thread.Sleep(10)
            vpwidget.globals.extd.doevent()
        Next
    End Sub
    ''' <summary>
    ''' Tears down the current view. Drawing is stopped first so nothing paints while the widgets
    ''' are being removed.
    ''' </summary>
    Sub leaveview()
        vpwidget.globals.Tracer("start leaveview", 0)
        vpwidget.globals.extd.ctrll.Clear()
        vpwidget.globals.extd.curctrl = Nothing
        setDrawFalse()

        vpwidget.globals.extd.bigr = True

        Try
            If widgets IsNot Nothing Then
                ' The widget layout is written back to the config unless ignorecfg is set. That
                ' flag is one-shot: it skips one save and is then cleared.
                If Not vpwidget.globals.extd.ignorecfg Then widgets._tocfg(String.Empty)
                vpwidget.globals.extd.ignorecfg = False
                widgets._del()
            End If
            ' The background timer is stopped before disposal so that no tick runs on a disposed
            ' control.
            If gr IsNot Nothing Then CType(gr, WidgetBgnd).Timer1.Stop() : gr.Dispose() : gr = Nothing
        Catch ex2 As Exception
            vpwidget.globals.extd.errmsg(ex2, ex2.Message, "")
        End Try
        vpwidget.globals.Tracer("end leaveview", 0)
    End Sub
    ''' <summary>
    ''' Builds a view from file fname inside par and returns False if setup fails. The "commands"
    ''' type has no widget page, so it only turns drawing on. Otherwise the order matters: the
    ''' background is created and parented and init loads fname, the config is then applied, the
    ''' library view is updated, and only then is drawing allowed and focus given to the widgets.
    ''' </summary>
    Function newview(ByVal par As Control, ByVal type As String, ByVal fname As String) As Boolean
        vpwidget.globals.Tracer("starting newview " + type, 0)
        If type = "commands" Then vpwidget.globals.extd.draw = True : Return True
        Try
            gr = New WidgetBgnd
            par.Controls.Clear()
            gr.Parent = par
            WidgetBgnd.init(fname)
        Catch ex2 As Exception
            vpwidget.globals.extd.errmsg(ex2, "exc in page init", "")
            Return False
        End Try
        Try
            WidgetBgnd.fromcfg()
            vlib.updateView()
            vpwidget.globals.extd.draw = True
            vpwidget.globals.Tracer("after draw true", 0)
            WidgetBgnd.dofocus(widgets)
        Catch ex2 As Exception
            vpwidget.globals.extd.errmsg(ex2, "exc in addvlib", "")
            Return False
        End Try
        vpwidget.globals.Tracer("finishing newview ", 0)
        Return True
    End Function
    ''' <summary>
    ''' Resize handler for view tabs; it resizes the widget background to the selected tab, and does
    ''' nothing before init or while no view is open.
    ''' </summary>
    Sub TabPage_Resize(ByVal sender As Object, ByVal e As System.EventArgs)
        If vpwidget.globals.extd Is Nothing Then Return
        If gr Is Nothing Then Return
        Try
            WidgetBgnd.resizeP(gtabs.SelectedTab.Size, True)
        Catch ex As Exception
            vpwidget.globals.extd.errmsg(ex, "resizing view in resized page", "")
        End Try
    End Sub
    ''' <summary>
    ''' Turns a view file name into a tab title by dropping the extension and the first character
    ''' (the leading underscore of the "_*" pattern), so "_Main.ed" gives "Main". "Boot" never gets
    ''' a tab. A tab whose Tag equals the title is reused with its controls cleared; otherwise a new
    ''' tab is made with that title and the resize handler attached.
    ''' </summary>
    Sub addTab(ByVal f As String)
        Try
            With gtabs
                Dim mt As TabPage = Nothing, s As String
                s = IO.Path.GetFileNameWithoutExtension(f)
                s = s.Substring(1)
                If s = "Boot" Then Return
                ' The loop does not stop at a match, so when several tabs share the title the last
                ' one is used.
                For i As Integer = 0 To .TabCount - 1
                    If .TabPages.Item(i).Tag.ToString = s Then
                        mt = .TabPages.Item(i)
                        mt.Controls.Clear()
                        vpwidget.globals.Tracer("addTab controls cleared for " + s, 0)
                    End If
                Next

                If mt Is Nothing Then
                    Dim z As New vpwidget.ExtData.TPage
                    gtabs.Controls.Add(z)
                    mt = z
                    mt.Tag = s
                    mt.Text = s
                    mt.Name = f
                    AddHandler mt.Resize, AddressOf TabPage_Resize
                    mt.ToolTipText = s
                End If
            End With
        Catch ex As Exception
            vpwidget.globals.extd.errTrace(ex)
        End Try
    End Sub
    ''' <summary>
    ''' When some types fail to load, it returns the partial array from the exception, which holds
    ''' Nothing for each type that failed. Callers must allow for those entries.
    ''' </summary>
    Function GetTypesHack(ByVal objAssembly As System.Reflection.Assembly) As System.Type()
        Dim tyia() As Type = Nothing
        Try
            tyia = objAssembly.GetTypes()
        Catch ex As Reflection.ReflectionTypeLoadException
            tyia = ex.Types
        End Try
        Return tyia
    End Function
    ''' <summary>
    ''' Registers plugin widgets. In mode 0 it first adds the "commands" status tab to the m1 status
    ''' tabs, holding the docked status panel. Then each "vp*.dll" and "*.py" file in the plugin
    ''' folder, except the one whose name equals loader1Name(), is loaded as an assembly. Every type
    ''' derived from the widget base type is created once so that its type key can be read, and it
    ''' is registered in widgetl under that key.
    ''' </summary>
    Sub doDlls()
        vpwidget.globals.Tracer("enter doDlls ", 0)

        Dim allf As List(Of IO.FileInfo), mf1 As IO.FileInfo
        Try
            If vpwidget.globals.extd.mode = 0 Then

                Dim neat As New vpwidget.ExtData.TPage

                aev = New allW
                Dim cmds As New vpwidget.ExtData.TPage
                With cmds
                    .Tag = "commands"
                    .Text = "commands"
                    .Name = "commands"
                End With
                cmds.Controls.Add(New TextBox)
                neat.Controls.Add(aev)
                aev.Dock = DockStyle.Fill
                neat.Controls.Add(New TextBox)
                vpwidget.globals.Tracer("before alw add", 0)
                mfvp.Status.TabPages.Add(neat)
                vpwidget.globals.Tracer("after statustabs add", 0)

                With neat
                    .Tag = "commands"
                    .Text = "commands"
                    .Name = "commands"
                    AddHandler .Resize, AddressOf TabPage_Resize
                    .ToolTipText = "Status Panel for Visualization System"
                End With
            End If
        Catch ex2 As Exception
            vpwidget.globals.extd.errmsg(ex2, "exc in status init", "")
        End Try
        Dim d As New IO.DirectoryInfo(vpwidget.globals.extd.plugindir)
        allf = New List(Of IO.FileInfo)
        ' If the plugin folder cannot be listed, no plugins are loaded.
        Try
            allf.AddRange(d.GetFiles("vp*.dll"))
            allf.AddRange(d.GetFiles("*.py"))
        Catch
            Return
        End Try

        For Each mf1 In allf
            vpwidget.globals.Tracer("dll name is " + mf1.Name, 0)
            If mf1.Name.ToLower = loader1Name() Then
            Else
                Try
                    ' The assembly is loaded from a byte array read from the file, not from its
                    ' path.
                    Dim data1 As Byte() = IO.File.ReadAllBytes(mf1.FullName)

                    Dim aa As System.Reflection.Assembly = System.Reflection.Assembly.Load(data1)

                    Dim types() As System.Type = GetTypesHack(aa)

                    For i As Integer = 0 To types.Length - 1
                        Try
                            stype = types(i)

                            ' basetype must already be set by gettypes. A Nothing entry from
                            ' GetTypesHack throws here and is only traced, so the other types in
                            ' that file still load.
                            If stype.IsSubclassOf(vpwidget.globals.extd.basetype) = True Then

                                vpwidget.globals.Tracer("added " + stype.ToString, 0)
                                Dim mwc As wc = Activator.CreateInstance(stype)
                                ' A later plugin with the same type key replaces an earlier one.
                                vpwidget.globals.widgetl(mwc.type) = stype
                                vpwidget.globals.Tracer(String.Format("widgetl: {0} file {1}", mwc.type, mf1.Name), 0)

                            End If
                        Catch ex2 As Exception
                            vpwidget.globals.Tracer("exc in assembly loop " + CStr(i) + ex2.Message, 0)
                        End Try
                    Next
                Catch ex2 As Exception
                    vpwidget.globals.extd.errTrace(ex2)
                End Try
            End If

        Next
        vpwidget.globals.Tracer("leave doDlls ", 0)
    End Sub
    ''' <summary>
    ''' Finds the widget base type in the running assembly and registers its built-in widgets. The
    ''' base type is found by walking the BaseType chain of each type until a class named "BaseW"
    ''' appears, and it is then reused for all later types. Each subclass is created once to read
    ''' its type key for widgetl, and a subclass that cannot be created is traced and left out.
    ''' </summary>
    Sub gettypes()
        vpwidget.globals.Tracer("enter gettypes ", 0)
        Dim curAssembly As System.Reflection.Assembly
        Try
            curAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        Catch ex2 As Exception
            vpwidget.globals.extd.errmsg(ex2, "error in gettypes, might be photoshop", "")
            Return
        End Try
        Dim types() As System.Type

        Try
            types = curAssembly.GetTypes()
        Catch rte As System.Reflection.ReflectionTypeLoadException
            vpwidget.globals.Tracer("types exc", 0)
            types = rte.Types()
        End Try
        Try
            vpwidget.globals.extd.basetype = Nothing
            For Each x1 As Type In types
                If x1 Is Nothing Then Continue For
                Try

                    If vpwidget.globals.extd.basetype Is Nothing Then
                        Dim t2 As System.Type = x1.BaseType
                        While True
                            ' A chain that ends with no "BaseW" moves on to the next type, because
                            ' Continue For leaves the While loop.
                            If t2 Is Nothing Then Continue For
                            If t2.Name = "BaseW" Then
                                vpwidget.globals.extd.basetype = t2
                                Exit While
                            End If
                            t2 = t2.BaseType
                        End While
                    End If

                    If x1.IsSubclassOf(vpwidget.globals.extd.basetype) Then
                        Dim mwc As wc
                        Try
                            mwc = Activator.CreateInstance(x1)
                            vpwidget.globals.widgetl(mwc.type) = x1
                        Catch ex As Exception
                            vpwidget.globals.Tracer("0reject " + x1.Name + " " + ex.Message + If(ex.InnerException IsNot Nothing, ex.InnerException.StackTrace, ex.StackTrace), 0)
                        End Try
                    End If
                    ' The graphV type is registered under graphic2().type on each pass of the
                    ' loop, which always gives the same entry.
                    Dim gg1 As New graphV
                    vpwidget.globals.widgetl(graphic2().type) = gg1.GetType
                Catch ex2 As Exception

                End Try
            Next
        Catch ex22 As Exception
            vpwidget.globals.extd.errmsg(ex22, "gettypes", "")
        End Try
        vpwidget.globals.Tracer("leave gettypes ", 0)

    End Sub

    ''' <summary>
    ''' Draws every control on the selected tab into a bitmap 6 pixels larger in each direction,
    ''' with each control moved 3 pixels right and down. Three nested 1-pixel frames are then drawn
    ''' in the margin: WhiteSmoke outside, LightGray, then Black. For a 100x50 client area the
    ''' bitmap is 106x56, and the outer frame spans pixels 0 to 105 across.
    ''' </summary>
    Function makepic() As Bitmap
        Dim gg As Graphics
        Dim cc As Control, h2 As Integer, w2 As Integer, mb As Bitmap
        Dim mtp As TabPage, s As Size = gtabs.SelectedTab.ClientSize

        mtp = gtabs.SelectedTab
        w2 = s.Width
        h2 = s.Height
        mb = New Bitmap(w2 + 6, h2 + 6)
        gg = Graphics.FromImage(mb)
        For Each cc In mtp.Controls
            cc.DrawToBitmap(mb, New Rectangle(cc.Left + 3, cc.Top + 3, cc.Width, cc.Height))
        Next
        gg.DrawRectangle(Pens.WhiteSmoke, 0, 0, w2 + 5, h2 + 5)
        gg.DrawRectangle(Pens.LightGray, 1, 1, w2 + 3, h2 + 3)
        gg.DrawRectangle(Pens.Black, 2, 2, w2 + 1, h2 + 1)
        Return mb
    End Function
    ''' <summary>
    ''' The page name is put into the web URL format string, and the result is opened through
    ''' openDos.
    ''' </summary>
    Public Sub getURL(ByVal p As String)
        vpwidget.globals.extd.openDos(String.Format(vpwidget.globals.extd.weburl, p))
    End Sub
    ''' <summary>
    ''' Looks up the installed image encoder whose MIME type equals b.
    ''' </summary>
    Private Function getCodec(ByVal b As String) As Imaging.ImageCodecInfo
        Dim codecInfo() As Imaging.ImageCodecInfo = Imaging.ImageCodecInfo.GetImageEncoders
        Dim i As Integer
        For i = 0 To codecInfo.Length
            If codecInfo(i).MimeType = b Then Return codecInfo(i)
        Next i
        Return Nothing
    End Function

    ''' <summary>
    ''' Formats num according to the base of channel di: base 2 and 16 are grouped by spacer and
    ''' given a prefix, 10, -2 and -3 use numeric format strings, -1 shows nothing, and any other
    ''' base gets a fixed text. If formatting throws, Convert.ToString with that base is tried, and
    ''' an empty string is returned if that fails too.
    ''' </summary>
    Function prettyNum2(ByVal di As Integer, ByVal num As Integer) As String
        Dim v As vpwidget.extch = vpwidget.globals.d.dat.ch(di)
        Try
            Select Case v.base
                Case 2
                    Return s04 + spacer(Convert.ToString(num, 2))
                Case 10, -2
                    Return num.ToString(s24)
                Case -3
                    Return num.ToString(s25)
                Case 16
                    Return s01 + spacer(Convert.ToString(num, 16).ToUpper)
                Case -1
                    Return String.Empty
                Case Else
                    Return s02
            End Select
        Catch ex As Exception
            Try
                Return System.Convert.ToString(num, v.base)
            Catch e1 As Exception
            End Try
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Splits digits into groups of four counted from the right, joined by s28. Text under 5
    ''' characters is returned as is. For "1011001" (length 7): b = 3 and n = 1, so "101" is written
    ''' first and n becomes 2; the loop then adds s28 and "1001". For length 8, b is 0, so the first
    ''' four characters are written and b is set to 4.
    ''' </summary>
    Function spacer(ByVal s As String) As String
        Dim sb As New System.Text.StringBuilder(String.Empty), i, b, n As Integer
        n = s.Length
        If n < 5 Then Return s
        b = n Mod 4
        n = n \ 4
        If b > 0 Then
            sb.Append(s.Substring(0, b))
            n += 1
        Else
            sb.Append(s.Substring(0, 4))
            b = 4
        End If
        For i = 0 To n - 2
            sb.Append(s28)
            sb.Append(s.Substring(b + i * 4, 4))
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The number is whatever vpwidget.globals.val reads from the whole lower-cased text. A final
    ''' k, m or g then multiplies it by a thousand, a million or a billion. Because of the
    ''' lower-casing, both "M" and "m" mean million. An empty or all-space input makes the Chars
    ''' index -1, which throws.
    ''' </summary>
    Function getSciVal(ByVal s As String) As Double
        Dim v As Double
        s = s.Trim.ToLower
        v = vpwidget.globals.val(s)
        Select Case s.Chars(s.Length - 1)
            Case "k"c
                v = v * 1000
            Case "m"c
                v = v * 1000000
            Case "g"c
                v = v * 1000000000
        End Select
        Return v
    End Function
    ''' <summary>
    ''' Replaces characters that would break a file name with underscores; Nothing or an empty name
    ''' becomes "graph".
    ''' </summary>
    Function GetSafeFileName(ByVal Filename As String) As String
        If Filename Is Nothing OrElse Filename = String.Empty Then Return "graph"
        Dim cc As Char = CChar("_")
        Filename = Filename.Replace(":", cc)
        Filename = Filename.Replace("/", cc)
        Filename = Filename.Replace("\", cc)
        Filename = Filename.Replace(".", cc)
        Filename = Filename.Replace(",", cc)
        ' CRLF is replaced before the single CR and LF, so each line break becomes one underscore
        ' rather than two.
        Filename = Filename.Replace(vbCrLf, cc)
        Filename = Filename.Replace(vbCr, cc)
        Filename = Filename.Replace(vbLf, cc)
        Filename = Filename.Replace(" ", cc)
        Return Filename
    End Function
End Module
