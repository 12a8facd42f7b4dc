' Paints three display widgets built on wc and drives the connect and load sequence for the shared
' compiler object d. horizontalbarV fills a bar in proportion to a value, imageV draws a cached
' picture file, and labelV prints fixed text or a channel's name or value. In linkerc, the public
' entry points set d.how and call link, which resets state, installs loadres as the progress
' callback and runs dolink. dolink compiles and tries ports. loadres later checks the result, runs
' processCfg, and either keeps the new port or restores the old one, then clears the shared flags.
Imports System.Windows.Forms
Imports System.Drawing
Imports vpwidget

Public Class horizontalbarV
    Inherits wc
    Public Sub New()
        MyBase.New(co(-1827592650), co(-1827591300), co(-1827579505), False, False)
    End Sub
    Overrides Sub _PaintF(ByVal tgfx As Graphics)
        Dim v As Integer, r As Single
        ' The value's position within minV..maxV is clamped to 0..1 and scaled to the widget
        ' width. With min 0, max 200 and v 50 the bar fills a quarter; v 300 fills it all, and v
        ' -10 draws nothing.
        v = getFunc.Invoke(vvarp, 1)
        r = (v - minV) / (maxV - minV)
        r = Math.Max(Math.Min(r, 1.0F), 0.0F) * (scrP(1).X - scrP(0).X)
        tgfx.FillRectangle(br, scrP(0).X, scrP(0).Y, r, scrP(1).Y - scrP(0).Y)
    End Sub
End Class

Public Class imageV
    Inherits wc
    Public Sub New()
        MyBase.New(co(-1827590516), co(-1827593200), String.Empty, True, False)
    End Sub
    Private img As Image
    ''' <summary>
    ''' The picture is the file the name gives, in the view folder; without a size it takes the
    ''' picture's.
    ''' </summary>
    Public Overrides Sub _fromXML(ByVal elem As xmlelement2)
        MyBase._fromXML(elem)
        Dim f As String = IO.Path.Combine(extd.visdir, name)
        ' Pictures are cached by full path in extd.picCache, so widgets naming the same file load
        ' it from disk once and share the Image.
        If Not extd.picCache.TryGetValue(f, img) Then img = Image.FromFile(f) : extd.picCache(f) = img
        If relR.Size.IsEmpty Then relR.Size = img.Size
    End Sub
    Public Overrides Sub _Paint(ByVal tgfx As Graphics)
        tgfx.DrawImage(img, scrR)
        ' Base painting runs after the picture, so it lands on top of it.
        MyBase._Paint(tgfx)
    End Sub
End Class

Public Class labelV
    Inherits wc
    Public Sub New()
        MyBase.New(co(-1827541592), co(-1827579501), co(-1827579505), False, False)
    End Sub

    Public Overrides Sub _fromXML(ByVal elem As xmlelement2)
        MyBase._fromXML(elem)
        ' An explicit size wins. Otherwise the label is sized to the raw name text in fontr, even
        ' when that name is a channel reference.
        If Not relR.Size.IsEmpty Then Return
        Dim siz As SizeF = globalgfx.MeasureString(name, fontr)
        relR.Width = CInt(siz.Width)
        relR.Height = CInt(siz.Height)
    End Sub

    Public Overrides Sub _Paint(ByVal tgfx As Graphics)
        If name Is Nothing Then Return
        If name = String.Empty Then Return
        If name(0) = co(-1827550713) Then
            ' A doubled marker escapes it: the text is drawn with the first marker removed.
            If name.Length > 1 AndAlso name(1) = co(-1827550713) Then
                tgfx.DrawString(name.Substring(1), fontP, br, scrR.X, scrR.Y, align)
                Return
            End If
            Dim m As System.Text.RegularExpressions.Match, chn As Integer
            Dim tex As String
            m = System.Text.RegularExpressions.Regex.Match(name, co(-1827592772))
            ' A marked name that the pattern does not match throws an error that names the label
            ' text.
            If Not m.Success Then Throw New Exception(co(-1827592786) & name)
            chn = vali(m.Groups(1).Value)
            ' Channel numbers at or past numCh draw nothing, so a view can name channels that the
            ' current configuration lacks.
            If chn >= d.dat.numCh Then Return
            Dim ch As extch = d.dat.ch(chn)
            Dim prop As String

            prop = m.Groups(2).Value
            If prop = co(-1827592822) Then
                tex = ch.name
                If ch.unit > String.Empty Then tex &= String.Format(co(-1827592710), ch.unit)
            ElseIf prop = co(-1827592714) Then
                tex = ch.tostr(ch.getdbl)
            Else
                ' Any other property text is drawn literally without its first character; an empty
                ' property draws nothing.
                tex = If(prop > String.Empty, prop.Substring(1), String.Empty)
            End If

            tgfx.DrawString(tex, fontP, br, scrR.X, scrR.Y, align)
        Else
            tgfx.DrawString(name, fontP, br, scrR.X, scrR.Y, align)
        End If
    End Sub
End Class

Public Class linkerc
    ''' <summary>
    ''' Holds the value noswitchview had before link cleared it; it is passed to processCfg once a
    ''' result comes in.
    ''' </summary>
    Private savednoswitch As Boolean
    ''' <summary>
    ''' Port in use when link began. It is restored on failure because the port loop leaves d.portd
    ''' at the last port it tried.
    ''' </summary>
    Private startport As portd
    Private info1 As String
    Private info2 As String
    Private info3 As String
    Private failmsg As String
    Private howtext As String()

    Public Sub New()
        ' Status-bar labels, indexed by d.how.
        howtext = co(-1827570709).Split(","c)
    End Sub

    Public Function loadprop() As Boolean
        d.how = compilerC.doS.connect
        Return link()
    End Function

    Public Function getversion() As Boolean
        d.how = compilerC.doS.getversion
        Return link()
    End Function

    Public Sub gotversion(ByRef res As Integer)
        If res = 1 AndAlso Not d.lresult.auto Then MessageBox2.Show(co(-1827570942) & d.rslt)
    End Sub

    Public Function disconnect() As Boolean
        Try
            d.com.pause()
            d.com.Close()
            Return True
        Catch ex As Exception
            ' Failures while closing are ignored; disconnect reports True either way.
            Return True
        End Try
    End Function

    Public Function pause() As Boolean
        Try
            ' Toggles the flag: any nonzero value becomes 0, and 0 becomes 1.
            extd.paused = If(extd.paused <> 0, 0, 1)
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    Public Function link() As Boolean
        startport = d.portd
        extd.draw = False
        With d
            .lresult.init()
            extd.stresult = 0
            .livevalues = False
            .actualbaud = 0
            .com.Close()
        End With
        With d.lresult
            savednoswitch = .noswitchview
            .noswitchview = False
        End With
        ' loadres runs when the progress dialog reports a result; it switches drawing back on,
        ' which is turned off above.
        ProgressD.st.ongoodui = AddressOf loadres
        failmsg = co(-1827537250)
        Return dolink()
    End Function

    Private Sub loadres(ByRef res As Integer)
        Select Case d.how
            Case compilerC.doS.generinfo
            Case compilerC.doS.press, compilerC.doS.connect
                ' For press and connect, a good result whose configuration fails to process is
                ' turned into result 2.
                If res = 1 AndAlso Not processCfg(d, savednoswitch) Then res = 2
        End Select
        If res = 1 Then
            If (extd.idem Or extd.mode <> 2) And d.portd IsNot startport Then PortManager.updateport()
            ' ElementAtOrDefault yields Nothing for a d.how past the label list. An unlisted
            ' action therefore shows just the separator and name instead of throwing.
            updatestatbar(If(howtext.ElementAtOrDefault(d.how) = co(-1827550075), d.connectstr(), howtext.ElementAtOrDefault(d.how) & co(-1827545058) & d.name))
        Else
            d.portd = startport
            updatestatbar(co(-1827570837) & failmsg)
        End If
        extd.draw = True
        ' These one-shot flags are cleared whatever the result.
        d.toEEPROM = False
        d.noVP = False
        d.wDBg = False
        d.dontShowCompileError = False
    End Sub

    ''' <summary>
    ''' Applies a configuration in order: process it, finish it, rebuild the background and scope
    ''' vertices when gr exists, record the current configuration, then notify every doer with code
    ''' 3. Any failure stores a message or exception in lresult and returns False.
    ''' </summary>
    Private Function chd(ByVal b As compilerC, ByVal c As String()) As Boolean
        Try
            b.cfg.process(b, c)
            extd.finishcfg(b)
            If gr IsNot Nothing Then
                Try
                    If extd.mode <> 2 Then WidgetBgnd.fromcfg()
                    If extd.mode = 1 Then mpscope.initverts()
                Catch ex As vpex
                    b.lresult.Exception = ex
                    Return False
                Catch ex As Exception
                    b.lresult.config = co(-1827570854) & ex.Message
                    Return False
                End Try
            End If
            extd.cfgcurrent = b.com.cfg
            ' Inside this loop, d is the doer, not the shared compiler object.
            For Each d As ExtData.doer In extd.obj.Values
                d.dothis(3, Nothing)
            Next
        Catch ex As Exception
            b.lresult.config = co(-1827570854) & ex.Message
            Return False
        End Try
        Return True
    End Function

    Public Function processCfg(ByVal md As compilerC, ByVal noswitch As Boolean) As Boolean
        Try
            md.lresult.config = co(-1827570508) : md.lresult.logm(co(-1827570438))
            If md.lresult.connectid = -1 Then Return False
            If md.noconnect Then
            Else
                md.livevalues = md.haslivevalues
                ' The baud rate is the lower of the device limit and the port's rate: 115200 and
                ' 57600 give 57600.
                md.actualbaud = Math.Min(md.custom.maxbaud, md.portd.portbaud)
                ' connectid 1 clears all array data, notifies doers with code 2 and applies the
                ' configuration before the command is sent below.
                If md.lresult.connectid = 1 Then
                    For Each d As ExtData.extArray In md.dat.array
                        Try
                            If d.data IsNot Nothing Then Array.Clear(d.data, 0, d.data.Length)
                        Catch
                        End Try
                    Next
                    For Each dd As ExtData.doer In extd.obj.Values
                        dd.dothis(2, Nothing)
                    Next
                    If extd.mode = 0 Then extd.firstview2()
                    If Not chd(md, md.com.cfg) Then Return False

                End If
                md.com.Sendcmd(2, True)

            End If

            md.com.iomode = 2

            Tracer(String.Format(co(-1827570462), md.dat.intspacket, md.cfg.wirePacketLen), 0)
            ' Clears qslen \ 4 entries, so a qslen of 400 clears 100.
            Array.Clear(extd.qsdata, 0, extd.qslen \ 4)
            tracestats = True : dosync = True
            md.com.initdata() : md.com.Flush()
            If Not noswitch Then
                Tracer(co(-1827570491), 0)

                If extd.mode = 1 OrElse (extd.mode = 0 AndAlso gtabs.SelectedIndex = 0) Then
                    ' Here ignorecfg is held True only while switching views. With noswitch set,
                    ' it is set and left True.
                    extd.ignorecfg = True : switchTo(extd.startview) : extd.ignorecfg = False
                End If

                If md.lresult.Exception Is Nothing Then
                    For Each g As graphV In extd.allgraphs : g.autoinit() : Next
                    Tracer(co(-1827570646), 0)
                Else
                    switchTo(0)
                    ' A recorded exception sends the view back to 0 and sets stresult to 2, which
                    ' any port search in link treats as a stop.
                    extd.stresult = 2
                End If
            Else
                If extd.mode = 1 OrElse (extd.mode = 0 AndAlso gtabs.SelectedIndex = 0) Then extd.ignorecfg = True
            End If
            md.lresult.config = String.Empty
            Return True
        Catch ex As Exception
            md.lresult.config = co(-1827570669) & md.portd.name & co(-1827570573) & ex.Message
            extd.stresult = 2
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Tries ports until one opens and passes the requested steps. It makes at most two passes: the
    ''' first over the current list, the second after refreshing it; at ii 2 it gives up.
    ''' </summary>
    Private Function link(ByVal doresetandimage As Boolean, ByVal doimage As Boolean, ByVal doconnect As Boolean) As Boolean
        Dim ii As Integer, startp As portd = d.portd, trypl As New List(Of portd)
        extd.paused = 0
        If d.name = co(-1827562371) Then
            ' And evaluates both sides, so connect runs even when loadimg fails.
            Return d.loadimg(0) And d.com.connect
        End If
nextpass:
        Select Case ii
            Case 1
                extd.portlist.refresh(cb.portcfg)
            Case 2
                Return False
            Case Else
        End Select
        ii += 1
        If startp Is extd.autobot Then
            If extd.mode = 1 Then
                ' The loop variable is d.portd itself, so the loop changes the current port. In
                ' mode 1, ports with a matching description are queued first and then appear again
                ' in the full list.
                For Each d.portd In extd.portlist.list
                    If d.portd.description.StartsWith(co(-1827547539)) Then trypl.Add(d.portd)
                Next
            End If
            trypl.AddRange(extd.portlist.list)
        Else
            If extd.portlist.isautomode Then
                ' In auto mode the starting port goes first, followed by every other listed port.
                trypl.AddRange(extd.portlist.list) : If trypl.Contains(startp) Then trypl.Remove(startp)
                trypl.Insert(0, startp)
            Else
                trypl.Add(startp)
            End If
        End If
        For Each d.portd In trypl
            ' trypl is never cleared, so the second pass retries the first pass's ports before the
            ' refreshed ones. Any stresult above 0 stops the search.
            If extd.stresult > 0 Then Return False
            Try
                d.com.Close()
                If d.portd.bluetooth > String.Empty Then
                    If Not d.com.open(d.portd) Then Continue For
                    d.com.InitStream()
                    ' The image and connect steps are each tried twice before moving to the next
                    ' port. Bluetooth ports skip the reset and are left open on success.
                    If doimage AndAlso (Not d.loadimg(1) AndAlso Not d.loadimg(1)) Then Continue For
                    If doconnect AndAlso d.canconnect AndAlso Not d.toEEPROM AndAlso (Not d.com.connect AndAlso Not d.com.connect()) Then Continue For
                    Return True
                End If
                If Not d.com.open(d.portd) Then Continue For
                If doresetandimage AndAlso Not d.doReset Then Continue For
                If doimage AndAlso (Not d.loadimg(0) AndAlso Not d.loadimg(0)) Then Continue For
                If doconnect Then
                    If d.canconnect AndAlso Not d.toEEPROM AndAlso Not d.com.connect AndAlso Not d.com.connect() Then Continue For
                Else
                    ' Without connect, the port is closed once the earlier steps pass.
                    d.com.Close()
                End If

                Return True
            Catch ex As Exception
                d.lresult.build = ex.Message
                ' An exception ends the whole search, not just the attempt on this port.
                Return False
            End Try
        Next
        GoTo nextpass
    End Function

    Private Function dolink() As Boolean
        Dim unable As Boolean, res As Boolean
        Try
            ' getversion resets without image or connect, and press connects without compiling;
            ' every other action compiles first.
            If d.how = compilerC.doS.getversion Then
                res = link(True, False, False)
            ElseIf d.how = compilerC.doS.press Then
                res = link(False, False, True)
            Else
                ' Stopping returns at once, before compile runs, so rmcompile is skipped.
                If d.dostop AndAlso d.stopbot Then Return True
                If d.compile(unable) Then
                    Select Case d.how
                        Case compilerC.doS.generinfo : res = True
                        Case compilerC.doS.img2file : res = d.img2file
                        Case compilerC.doS.img2string : res = d.img2string
                        Case compilerC.doS.getdocs : res = d.getDocs
                        Case compilerC.doS.load : res = link(False, True, False)
                        Case compilerC.doS.connect
                            res = link(False, True, True)
                        Case Else
                    End Select
                End If
            End If
        Catch ex As Exception
            d.lresult.Exception = ex
        End Try
        ' rmcompile runs whenever compile set unable, even if the action itself failed.
        If unable Then d.rmcompile()
        Return res
    End Function


End Class
