' Converts a requested volts-per-division into a supported ADC scaler setting for two scope
' channels, and drives a simulated Propeller board through the runc interface. propscopeadc builds
' a table of allowed per-division factors, and doeeprom loads the scaler maps from a configuration
' string. setvert snaps a request to that table, stores the chosen scaler code, then calls
' adjustDac, and hwadjust later rebuilds channel maps for a hardware config code. propsimc
' connects by compiling and loading an image on the first port that opens. It then sends each
' command through attn5 and paints channel values as gray boxes, dial lines and bars.
Imports vpwidget.vcdll
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports vpwidget
Public Class propscopeadc
    ''' <summary>
    ''' Indexed by channel (0 or 1) and scaler code; only codes 0, 4, 16 and 20 are created in the
    ''' constructor, so any other code leaves a Nothing slot.
    ''' </summary>
    Dim scalers(1, 20) As scalerc
    ''' <summary>
    ''' Maps an allowed per-division factor (volts per division divided by channel gain) to the
    ''' scaler code that produces it.
    ''' </summary>
    Dim adcscaleddic As New Dictionary(Of Double, Integer)
    ''' <summary>
    ''' Last config code applied by hwadjust; setvert sets it to -1 so the next hwadjust rebuilds
    ''' the maps even for an unchanged code.
    ''' </summary>
    Dim curadc As Integer
    ''' <summary>
    ''' Scaler code chosen per channel by setvert and read by adjustDac to pick the scaler map.
    ''' </summary>
    Public curscalercfg(1) As Integer
    ''' <summary>
    ''' Last division value set per channel, copied back onto the frame graph by finishtab.
    ''' </summary>
    Public cntpdiv(1) As Double
    Public Sub New()
        Dim s As String, arr As String()
        ' Splits on whitespace into key=value pairs; a repeated key overwrites the earlier entry.
        For Each s In strtab.getstr(-1827557193).Split()
            arr = s.Split("="c)
            adcscaleddic(vpwidget.globals.val(arr(0))) = vpwidget.globals.vali(arr(1))

        Next
        For ii As Integer = 0 To 1
            scalers(ii, 0) = New scalerc
            scalers(ii, 4) = New scalerc
            scalers(ii, 16) = New scalerc
            scalers(ii, 20) = New scalerc
        Next

    End Sub
    ''' <summary>
    ''' Acts only when more than eight channels exist, because scale writes to channel 8; the tab
    ''' name selects label and value multipliers of 100/100, 100/75 or 1/1.
    ''' </summary>
    Public Sub changetab(ByVal t As String)
        With vpwidget.globals.d.dat

            If .numCh > 8 Then
                Select Case t
                    Case strtab.getstr(-1827553527)
                        scale(100, 100, strtab.getstr(-1827553534), strtab.getstr(-1827553414))
                    Case strtab.getstr(-1827553432)
                        scale(100, 75, strtab.getstr(-1827553438), strtab.getstr(-1827553444))
                    Case Else
                        scale(1, 1, strtab.getstr(-1827553460), strtab.getstr(-1827553468))
                End Select

            End If
        End With

    End Sub
    ''' <summary>
    ''' Needs a frame graph with at least two channels; it restores both division values, then
    ''' re-runs setvert for channel 0 from the stored data entry.
    ''' </summary>
    Public Sub finishtab()
        If vpwidget.globals.extd.framegraph Is Nothing Then Return
        With vpwidget.globals.extd.framegraph
            If .ch Is Nothing Then Return
            If .ch.Count < 2 Then Return
            .ch(0).cntPdiv = cntpdiv(0)
            .ch(1).cntPdiv = cntpdiv(1)
            setvert(0, vpwidget.globals.extd.data(strtab.getstr(-1827553541)).ToString)
        End With

    End Sub
    ''' <summary>
    ''' Multiplies the board gain used for values; mullabel multiplies the gain used for labels.
    ''' </summary>
    Public mulval As Double = 1
    Public mullabel As Double = 1

    Public Sub scale(ByVal _mullabel As Double, ByVal _mulval As Double, ByVal ext As String, ByVal fmt As String)
        With vpwidget.globals.d.dat
            .ch(8).unit = ext
            .ch(8).units = fmt
        End With
        ' The stored division is divided by the old mulval before mulval is replaced, so it
        ' follows the new multiplier: stored 2 with mulval 1 and new 75 becomes 2 / 1 * 75 = 150.
        If mulval <> _mulval Or _mullabel <> mullabel Then
            mullabel = _mullabel
            vpwidget.globals.extd.data(strtab.getstr(-1827553541)) = (vpwidget.globals.val(CStr(vpwidget.globals.extd.data(strtab.getstr(-1827553541)))) / mulval * _mulval).ToString

            mulval = _mulval
        End If
    End Sub
    ''' <summary>
    ''' Gain is pgain1 with channel 8 for varp 0 and pgain2 with channel 9 for varp 1; the request
    ''' is expressed as a factor of that gain and snapped to the table.
    ''' </summary>
    Public Sub setvert(ByVal varp As Integer, ByVal vPerDiv As String)

        Dim cval As Double
        Dim f As Double

        Try
            With vpwidget.globals.extd.framegraph
                If .ch.Count <= varp Then Return
                Dim pg As Double
                If varp = 0 Then
                    pg = eeprom.board().pgain1 * mulval
                    vpwidget.globals.d.dat.ch(8).pgain = pg
                    pg = eeprom.board().pgain1 * mullabel
                    vpwidget.globals.d.dat.ch(8).pgainLabel = pg
                ElseIf varp = 1 Then
                    pg = eeprom.board().pgain2 * mulval
                    vpwidget.globals.d.dat.ch(9).pgain = pg
                    pg = eeprom.board().pgain2 * mullabel
                    vpwidget.globals.d.dat.ch(9).pgainLabel = pg
                End If
                ' Clamps the factor to 0.1..5; for example "1" volt per division with gain 0.5
                ' gives 2.
                cval = Math.Min(Math.Max(0.1, vpwidget.globals.val(vPerDiv) / pg), 5)

                ' If the factor is not an exact key, the first key in enumeration order that
                ' exceeds it is taken.
                If Not adcscaleddic.ContainsKey(cval) Then
                    For Each f In adcscaleddic.Keys
                        If f > cval Then
                            cval = f
                            Exit For
                        End If
                    Next
                    ' When no key exceeds the factor, the loop variable still holds the last
                    ' enumerated key, which is used instead.
                    If Not adcscaleddic.ContainsKey(cval) Then cval = f

                End If
                curscalercfg(varp) = adcscaleddic(cval)
                ' The division actually set can exceed the request: factor 2 snapped to a key of
                ' 2.5 with gain 0.5 gives 1.25.
                Dim newdiv As Double = cval * pg
                vpwidget.globals.extd.data(strtab.getstr(-1827557237) + varp.ToString) = newdiv
                .grmode = 1
                .ch(varp).cntPdiv = newdiv
                .ch(varp).cntmid = 0
                cntpdiv(varp) = newdiv
                Globals.mpscope.delay = 2
                vpwidget.globals.extd.bigr = True
                adjustDac(varp)
                vpwidget.globals.extd.updateFrame()
                ' Forces the next hwadjust call to rebuild channel maps.
                curadc = -1
            End With

        Catch ex As Exception
            ' Any failure, including a lookup of a missing key, is only logged together with the
            ' requested string.
            vpwidget.globals.Tracer(ex.Message + strtab.getstr(-1827557244) + vPerDiv, 1)
        End Try

    End Sub

    ''' <summary>
    ''' An extension with the matching name gets a 256-entry map chosen from the mid value and span
    ''' in channels 3 and 4; every other extension gets a 1024-entry map copied from the current
    ''' scaler and scaled by its gain.
    ''' </summary>
    Public Sub adjustDac(ByVal chi As Integer)
        With vpwidget.globals.extd.framegraph.ch(chi).ext
            Dim ii As Integer
            If .name = strtab.getstr(-1827553976) Then
                .map = New Double(255) {}
                Dim vmid As Double = vpwidget.globals.d.dat.ch(3).editValue
                Dim span As Double = vpwidget.globals.d.dat.ch(4).editValue
                ' The 0..5 window maps index 0..255 onto 0..4.9 times gain; if neither window
                ' fits, the new map stays all zeros.
                If (vmid - span / 2) >= 0 And (vmid + span / 2) <= 5 Then
                    For ii = 0 To 255
                        .map(ii) = ((ii / 255) * 4.9) * .pgain
                    Next
                ElseIf (vmid - span / 2) >= -1.5 And (vmid + span / 2) <= 1.5 Then
                    For ii = 0 To 255
                        ' The ±1.5 window maps index 0 to -1.498 and index 255 to 1.482, each
                        ' times gain.
                        .map(ii) = ((ii / 255) * 2.98 - 1.498) * .pgain
                    Next
                End If


            Else
                ' Relies on doeeprom having initialised the scalers for the code stored in
                ' curscalercfg.
                .newmap = New Double(1023) {}
                For ii = 0 To 1023
                    .newmap(ii) = scalers(chi, curscalercfg(chi)).map(ii) * .pgain
                Next
            End If
        End With
    End Sub

    Public Sub hwadjust(ByVal curcfg As Integer)
        ' Keeps bits 2 to 5 only, so 63 becomes 60; an unchanged code returns at once.
        curcfg = curcfg And 60
        If curadc = curcfg Then Return
        curadc = curcfg
        Dim ii, jj, cfgi As Integer
        Try
            For ii = 0 To 1
                ' Channel 1 uses the code shifted down one bit; ANDing with 20 always yields 0, 4,
                ' 16 or 20, the created scalers. For 36, channel 0 gets 4 and channel 1 gets 18
                ' And 20 = 16.
                cfgi = If(ii = 0, curadc, curadc \ 2) And 20
                With vpwidget.globals.d.dat.ch(ii + 8)
                    If .name <> strtab.getstr(-1827553976) Then
                        .map = New Double(1023) {}
                        For jj = 0 To 1023
                            .map(jj) = scalers(ii, cfgi).map(jj) * .pgain
                        Next
                        ' The range limits come from the first and last map entries.
                        .vmax = .map(1023)
                        .vmin = .map(0)
                    End If
                End With
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The string needs at least 144 characters; characters 128..143 above code 31 form a name
    ''' whose presence sets hasdac.
    ''' </summary>
    Public Sub doeeprom(ByVal s As String)
        Dim ii As Integer
        Dim last As Integer = s.Length - 1
        Dim jj As Integer
        Dim ename As String = String.Empty
        For jj = 128 To 143
            If vpwidget.globals.asc(s(jj)) > 31 Then
                ename &= s(jj)
            End If
        Next
        vpwidget.globals.extd.hasdac = ename > String.Empty
        ' Each character becomes one configuration byte that the scalers read.
        Globals.mpscope.cfg = New Byte(last) {}
        With Globals.mpscope
            For ii = 0 To last
                .cfg(ii) = CByte(vpwidget.globals.asc(s(ii)))
            Next
            ' Channel 1 offsets sit four below channel 0's; code 20 is built from the 16, 4 and 0
            ' scalers, so it must be initialised after them.
            scalers(1, 0).init(0, .cfg, 4.1, 48, 60, 96)
            scalers(1, 16).init(16, .cfg, 4.1, 24, 36, 104)
            scalers(1, 4).init(4, .cfg, 0.88, 72, 84, 104)
            scalers(1, 20).init(20, scalers(1, 16), scalers(1, 4), scalers(1, 0))
            scalers(0, 0).init(0, .cfg, 4.1, 52, 64, 100)
            scalers(0, 16).init(16, .cfg, 4.1, 28, 40, 108)
            scalers(0, 4).init(4, .cfg, 0.88, 76, 88, 108)
            scalers(0, 20).init(20, scalers(0, 16), scalers(0, 4), scalers(0, 0))
        End With
    End Sub

End Class
''' <summary>
''' Runs the simulated board through a PropellerC instance that is created only in connect, so
''' members touching P need connect first.
''' </summary>
Public Class propsimc
    Inherits runc
    Dim P As PropellerC
    Public Sub New()
        type = 2
    End Sub

    ''' <summary>
    ''' Boxes sit 35 pixels apart from x = 150; in dark mode a percentage is inverted to a gray
    ''' level, so 25 gives (100 - 25) * 255 \ 100 = 191.
    ''' </summary>
    Private Sub drawbox(ByVal g As Graphics, ByVal i As Integer, ByVal idx As Integer, ByVal y As Integer, ByVal f As Font, ByVal isdark As Boolean)
        Dim h As Integer = 10
        Dim w As Integer = 30
        Dim dx As Integer = 150 + 35 * idx
        Dim val As Integer = P.dat.ch(i).getint
        Dim cval As Integer = vpwidget.globals.inrange(If(isdark, (100 - val) * 255 \ 100, val), 0, 255)
        Dim sb As New SolidBrush(Color.FromArgb(255, cval, cval, cval))
        g.FillRectangle(sb, dx, y, w, h)
        sb.Dispose()
        g.DrawRectangle(Pens.Blue, dx, y, w, h + 12)
        g.DrawString(val.ToString, f, Brushes.Blue, dx + 5, y + 10)
    End Sub

    ''' <summary>
    ''' Draws one of six dial directions with length proportional to the value clamped to -1..200;
    ''' value 100 at direction 2 ends 10 left of and 17 above the centre.
    ''' </summary>
    Private Sub drawbox(ByVal g As Graphics, ByVal i As Integer, ByVal idx As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal f As Font)
        Dim xa() As Integer = {-50, -50, -20, 20, 50, 50}
        Dim ya() As Integer = {5, -15, -35, -35, -15, 5}
        Dim val As Integer = vpwidget.globals.inrange(P.dat.ch(i).getint, -1, 200)
        g.DrawLine(Pens.Blue, cx, cy, cx + xa(idx) * val \ 200, cy + ya(idx) * val \ 200)
        g.DrawString(val.ToString, f, Brushes.Blue, cx + xa(idx) - 10, cy + ya(idx) - 8)
    End Sub
    ''' <summary>
    ''' The bar width is half the absolute value, capped at 200 pixels.
    ''' </summary>
    Public Sub drawmic(ByVal g As Graphics, ByVal n As Integer, ByVal f As Font, ByVal x As Integer, ByVal y As Integer)
        Dim b As Brush = New HatchBrush(HatchStyle.Horizontal, Color.White, Color.Blue)
        Dim l As Integer = Math.Abs(P.dat.ch(n).getint)
        g.FillRectangle(b, x + 20, y, Math.Min(200, l \ 2), 20)
        b.Dispose()
        g.DrawString(l.ToString, f, Brushes.Blue, x, y)
    End Sub
    Private Sub drawsw(ByVal g As Graphics, ByVal i As Integer, ByVal f As Font, ByVal y As Integer)
        Dim l As Integer = Math.Abs(P.dat.ch(i).getint)
        g.DrawString(l.ToString, f, Brushes.Blue, 150, y)
    End Sub
    ''' <summary>
    ''' The hardware string selects one of three layouts; any exception ends drawing silently.
    ''' </summary>
    Public Overrides Sub paint(ByVal g As Graphics, ByVal f As Font)
        Dim y As Integer = 0
        Try
            Dim tj, ti As Integer
            Dim x As Integer = 6
            Dim dx As Integer = 150
            If P.hw = strtab.getstr(-1827567179) Then
                g.DrawString(strtab.getstr(-1827567201), f, Brushes.Black, x, y)
                For ti = 0 To 2
                    drawbox(g, ti, ti, y, f, True)
                Next
                y += 30
                g.DrawString(strtab.getstr(-1827567230), f, Brushes.Black, x, y)
                For ti = 0 To 1
                    drawbox(g, ti + 3, ti, y, f, True)
                Next
                y += 30
                g.DrawString(strtab.getstr(-1827567114), f, Brushes.Black, x, y)
                drawmic(g, 5, f, 150, y)
                y += 20
                g.DrawString(strtab.getstr(-1827567144), f, Brushes.Black, x, y)
                y += 40
                For ti = 0 To 1
                    ' Dial positions 2 and 3 show channels 6 and 7.
                    drawbox(g, ti + 6, 2 + ti, 230, y, f)
                Next
                g.DrawString(strtab.getstr(-1827567165), f, Brushes.Black, x, y)
                drawsw(g, 12, f, y)
            ElseIf P.hw = strtab.getstr(-1827567311) Then
                ' Gives, for each of the six dial positions, the channel it shows.
                Dim sidx As Integer() = {9, 8, 6, 7, 10, 11}
                g.DrawString(strtab.getstr(-1827567230), f, Brushes.Black, x, y)
                For ti = 0 To 4
                    drawbox(g, ti, ti, y, f, True)

                Next
                y += 30
                g.DrawString(strtab.getstr(-1827567144), f, Brushes.Black, x, y)
                y += 40
                For ti = 0 To 5
                    drawbox(g, sidx(ti), ti, 230, y, f)
                Next
                y += 20
                g.DrawString(strtab.getstr(-1827567114), f, Brushes.Black, x, y)
                drawmic(g, 5, f, 150, y)
                y += 20
                g.DrawString(strtab.getstr(-1827567165), f, Brushes.Black, x, y)
                drawsw(g, 12, f, y)
                y = 20
            ElseIf P.hw = strtab.getstr(-1827564744) Then
                Dim sidx As Integer() = {9, 8, 6, 7, 10, 11}
                g.DrawString(strtab.getstr(-1827567230), f, Brushes.Black, x, y)
                For ti = 0 To 4
                    drawbox(g, ti, ti, y, f, False)
                Next
                y += 30
                g.DrawString(strtab.getstr(-1827567144), f, Brushes.Black, x, y)
                y += 40
                For ti = 0 To 5
                    drawbox(g, sidx(ti), ti, 230, y, f)
                Next
                y += 20
                g.DrawString(strtab.getstr(-1827567114), f, Brushes.Black, x, y)
                drawmic(g, 5, f, 150, y)
                y += 20
                g.DrawString(strtab.getstr(-1827567165), f, Brushes.Black, x, y)
                drawsw(g, 12, f, y)
                y = 20
            End If
        Catch
        End Try
    End Sub
    Public Overrides Function getmsturn(ByVal deg As Integer, ByVal sp As Integer) As Integer

    End Function
    ''' <summary>
    ''' Writes each value to consecutive 4-byte addresses from the channel address; only the last
    ''' write passes True, as attn5 does with its command word.
    ''' </summary>
    Public Overrides Sub sendInts(ByVal s1() As Integer)
        With P
            Dim ch As extch = .dat.lookup(strtab.getstr(-1827566858), False)
            If ch Is Nothing Then Return
            Dim a As Integer = ch.addr
            Dim ti As Integer
            For ti = 0 To s1.Length - 2
                .com.Send(a, s1(ti), False)
                a += 4
            Next
            .com.Send(a, s1(ti), True)
        End With

    End Sub
    ''' <summary>
    ''' Each command is a code plus up to three arguments sent through attn5.
    ''' </summary>
    Public Overrides Sub servo(ByVal id As Integer, ByVal ang As Integer)
        attn5(2, id, ang, 0)
    End Sub
    Public Overrides Function turn(ByVal deg As Integer) As Boolean
        attn5(10, deg, motorcruise, 0)
        Return True
    End Function

    Public Overrides Function moveturn(ByVal mm As Integer, ByVal turn As Integer) As Boolean
        attn5(1, mm, turn, motorcruise)
        Return True
    End Function

    Public Overrides Sub updcruise()
        attn5(11, motorcruise, 0, 0)
    End Sub
    Public Overrides Sub setcolor(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer)
        attn5(7, r, g, b)
    End Sub

    Public Overrides Sub setmotor(ByVal ml As Integer, ByVal mr As Integer)
        attn5(9, ml, mr, 0)
    End Sub

    ''' <summary>
    ''' Codes below 10 read that channel; 10..19 read the channel seven lower, so 10 reads channel
    ''' 3; anything else returns 0.
    ''' </summary>
    Public Overrides Function getval(ByVal pt As Integer, ByVal tp As Integer, ByVal op As Integer) As Integer
        Select Case pt
            Case Is < 10
                Return P.dat.ch(pt).getint
            Case Is < 20
                Return P.dat.ch(pt - 7).getint
        End Select

    End Function

    Public Overrides Sub sound(ByVal freq As Integer, ByVal dur As Integer)
        attn5(8, freq, dur, 0)
    End Sub
    Public Overrides Function isconnected() As Boolean
        Return False

    End Function
    Public Overrides Sub init()

    End Sub
    ''' <summary>
    ''' Builds the board object and tries candidate ports in order, returning on the first one that
    ''' compiles, loads and connects.
    ''' </summary>
    Public Overrides Sub connect(ByVal c As String, ByVal cvar As Dictionary(Of String, String))

        Dim l As String = strtab.getstr(-1827567324)
        Try
            P = New PropellerC
            With P
                .com = vpwidget.globals.extd.getcom(P)
                .hw = vpwidget.globals.d.hw
                ' Creates a shared custom node with a 2,000,000 maximum baud only when none exists
                ' yet.
                If vpwidget.globals.d.custom Is Nothing Then
                    vpwidget.globals.d.custom = New customC.nodeC(strtab.getstr(-1827553180))
                    vpwidget.globals.d.custom.maxbaud = 2000000

                End If
                .custom = vpwidget.globals.d.custom
                l = strtab.getstr(-1827567342)
                .dat = New datac(P)
                Dim peportd As portd = vpwidget.globals.d.portd
                Dim blist As New List(Of portd)
                ' The auto-bot entry tries every listed port, and auto mode tries all with the
                ' chosen port moved first; otherwise only the chosen port is used.
                If peportd Is vpwidget.globals.extd.autobot Then
                    blist.AddRange(vpwidget.globals.extd.portlist.list)
                ElseIf vpwidget.globals.extd.portlist.isautomode Then
                    blist.AddRange(vpwidget.globals.extd.portlist.list)
                    If blist.Contains(peportd) Then blist.Remove(peportd)
                    blist.Insert(0, peportd)
                Else
                    blist.Add(peportd)
                End If
                vpwidget.globals.d.com.Close()
                ' The loop variable is the board's own portd, so each attempt leaves P pointing at
                ' the port tried.
                For Each .portd In blist
                    ' A positive stop result aborts without an exception.
                    If vpwidget.globals.extd.stresult > 0 Then Exit Sub
                    .com.Close()
                    If Not .com.open(.portd) Then
                        Continue For
                    End If
                    Dim ifn As Boolean
                    .doconfig = True
                    .fn = System.IO.Path.GetDirectoryName(c)
                    .fn = Globals.pcmb(.fn, strtab.getstr(-1827564775))
                    vpwidget.globals.extd.ldir.Clear()
                    vpwidget.globals.extd.ldir.Add(System.IO.Path.GetDirectoryName(c) & System.IO.Path.DirectorySeparatorChar)
                    vpwidget.globals.extd.ldir.Add(Globals.pcmb(System.IO.Directory.GetParent(System.IO.Path.GetDirectoryName(c)).ToString, strtab.getstr(-1827542793) & System.IO.Path.DirectorySeparatorChar))

                    l = strtab.getstr(-1827567360)
                    If .compile(ifn) Then
                        l = strtab.getstr(-1827564787)
                        .loadimg(0)
                        l = strtab.getstr(-1827567324)
                        ' A second connect attempt is made only if the first fails.
                        If .com.connect() OrElse .com.connect() Then
                            Globals.linkG.processCfg(P, False)
                            Return
                        End If
                        vpwidget.globals.extd.msg(strtab.getstr(-1827566913), strtab.getstr(-1827542825))

                    Else
                        ' A compile failure ends the whole search rather than moving to the next
                        ' port.
                        Throw New pexception(strtab.getstr(-1827566937) + vpwidget.globals.d.lresult.Compile.Error)

                    End If
                Next
            End With

            ' Reached only when every candidate port failed to open or connect.
            Throw New pexception(strtab.getstr(-1827566961))
        Catch ex As Exception
            Throw ex
        End Try


    End Sub
    ''' <summary>
    ''' Writes the three arguments at offsets 4, 8 and 12 before the command code at the base
    ''' address, and only the final write passes True.
    ''' </summary>
    Private Sub attn5(ByVal b As Integer, ByVal c As Integer, ByVal d As Integer, ByVal e As Integer)
        With P
            Dim ch As extch = .dat.lookup(strtab.getstr(-1827566858), False)
            If ch Is Nothing Then Return
            Dim a As Integer = ch.addr
            .com.Send(a + 4, c, False)
            .com.Send(a + 8, d, False)
            .com.Send(a + 12, e, False)
            .com.Send(a, b, True)
        End With
    End Sub
    Public Overrides Sub close()
        If P Is Nothing Then Return
        With P
            .com.Close()
        End With
    End Sub
End Class
