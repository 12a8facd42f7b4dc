''' <summary>
''' The plot: draws its channels (one graphCh each) from the ring of samples, one sample a pixel
''' with the newest at the right, on a grid of 10 by 8 divisions, with time and value cursors,
''' measurements and a trigger. The view's other widgets read it through mygraph. Its channels
''' are kept in the configuration entry of its name, "name" or "name(width=2)" each, and the
''' trigger as a "trigger(...)" item; without an entry it shows the first channels.
''' </summary>
Public Class graphV
    Inherits vpwidget.wc
    Public ch As New List(Of graphCh)
    Public selch As graphCh
    Public selchn As Integer
    Public tr As New Trigger
    ''' <summary>
    ''' 0 fits each channel's scale to its data; 1 keeps the scales set from outside.
    ''' </summary>
    Public grmode As Integer
    ''' <summary>
    ''' The window: screen x from leftx to rightx, xl points, timePixel seconds a point.
    ''' </summary>
    Public leftx, rightx, xl As Integer
    Public timePixel, timeScreen As Double
    Public timeStr As String = String.Empty
    ''' <summary>
    ''' Cursors shown: 0 the two time cursors (screen x in curx), 1 the two value cursors (screen
    ''' y in cury), read on the selected channel.
    ''' </summary>
    Public curshow(1) As Boolean
    Public curx(1), cury(1) As Integer
    Public curxs() As String = {"", "", "", ""}
    Public curys() As String = {"", "", ""}
    ''' <summary>
    ''' Measurements of the first channel (0-6) and the second (7-13): min, max, avg, p-p, rms,
    ''' freq, period.
    ''' </summary>
    Public meas() As String = Enumerable.Repeat(String.Empty, 14).ToArray
    Private anchor, rows As Integer

    Public Sub New()
        MyBase.New("graph", "graph", String.Empty, True, False)
    End Sub
    Public ReadOnly Property numch As Integer
        Get
            Return ch.Count
        End Get
    End Property
    Public Function lookupint(ByVal s As String) As Integer
        Return ch.FindIndex(Function(c) c.ext.name = s)
    End Function
    ''' <summary>
    ''' Adds channel c of the device to the plot with pen width w, or removes it.
    ''' </summary>
    Public Sub toggle(ByVal c As Integer, ByVal w As Integer)
        Dim i As Integer = ch.FindIndex(Function(x) x.ext Is d.dat.ch(c))
        If i > -1 Then ch.RemoveAt(i) Else ch.Add(New graphCh(Me, d.dat.ch(c), w))
        fixsel()
    End Sub
    Private Sub fixsel()
        If Not ch.Contains(selch) Then selch = If(ch.Count > 0, ch(0), Nothing)
        selchn = ch.IndexOf(selch)
    End Sub
    ''' <summary>
    ''' Refits every channel's scale on the next drawing.
    ''' </summary>
    Public Sub autoinit()
        For Each c As graphCh In ch
            c.cntPdiv = 0
        Next
    End Sub
    ''' <summary>
    ''' Ring row shown at screen x.
    ''' </summary>
    Public Function rowat(ByVal x As Integer) As Integer
        Dim r As Integer = (anchor - (rightx - x)) Mod rows
        Return If(r < 0, r + rows, r)
    End Function
    ''' <summary>
    ''' Sets the window from the widget's place and the sample time, and the row at its right:
    ''' the newest, or the one the trigger finds.
    ''' </summary>
    Public Sub initLoop()
        leftx = scrR.X + 1
        rightx = scrR.Right - 2
        xl = Math.Max(2, rightx - leftx + 1)
        timePixel = If(extd.timeSample > 0, extd.timeSample, 1)
        timeScreen = timePixel * xl
        timeStr = extd.sciString(timeScreen / 10, "{0:0.##}{1}") & "s/div"
        rows = Math.Max(1, d.dat.maxInts \ d.dat.intspacket)
        Dim now As Integer = d.dat.nowintidx \ d.dat.intspacket
        If Not tr.isactive OrElse tr.source >= ch.Count Then
            anchor = now
            tr.statstr = String.Empty
            Return
        End If
        If tr.runMode = trigMode.single AndAlso tr.fired Then Return
        ' Going back from half a screen ago: the first row at v2 or above after the last one at v1
        ' or below.
        Dim o As Integer = ch(tr.source).ext.rowindex, c As Integer = -1
        For k As Integer = xl \ 2 To rows - xl
            Dim v As Integer = d.dat.vals(((now - k + rows) Mod rows) * d.dat.intspacket + o) And tr.mask
            If v >= tr.v2 Then
                c = k
            ElseIf v <= tr.v1 AndAlso c > -1 Then
                anchor = (now - c + xl \ 2 + rows) Mod rows
                tr.fired = True
                tr.statstr = "trig'd"
                Return
            End If
        Next
        tr.statstr = "waiting"
    End Sub

    Public Overrides Sub _Paint(ByVal tgfx As Graphics)
        Dim f As Integer = fontP.Height
        Dim mid As Integer = scrR.Y + scrR.Height \ 2
        Dim dh As Double = scrR.Height / 8
        tgfx.DrawRectangle(Pens.Gray, scrR)
        For i As Integer = 1 To 9
            tgfx.DrawLine(Pens.LightGray, scrR.X + scrR.Width * i \ 10, scrR.Y, scrR.X + scrR.Width * i \ 10, scrR.Bottom)
            If i < 8 Then tgfx.DrawLine(Pens.LightGray, scrR.X, scrR.Y + CInt(dh * i), scrR.Right, scrR.Y + CInt(dh * i))
        Next
        If d Is Nothing OrElse scrR.Width < 4 Then Return
        initLoop()
        For i As Integer = 0 To ch.Count - 1
            With ch(i)
                .measure()
                If .cntPdiv <= 0 OrElse (grmode = 0 AndAlso (.max > .cntmid + 4 * .cntPdiv OrElse .min < .cntmid - 4 * .cntPdiv)) Then .autoscale()
                Dim pts(xl - 1) As Point
                For x As Integer = 0 To xl - 1
                    pts(x) = New Point(leftx + x, CInt(inrange(mid - (.v(x) - .cntmid) / .cntPdiv * dh, scrR.Y, scrR.Bottom)))
                Next
                Using p As New Pen(mcolors(i Mod mcolors.Length), .width)
                    tgfx.DrawLines(p, pts)
                End Using
                drawst(tgfx, .ext.name & " " & extd.sciString(.cntPdiv, "{0:0.##}{1}") & .ext.unit & "/div", New Point(scrR.X + 4, scrR.Y + 2 + i * f), i)
                If i < 2 Then
                    Dim m() As Double = {.min, .max, .avg, .max - .min, .rms, .freq, 1 / .freq}
                    Dim n() As String = {"min ", "max ", "avg ", "p-p ", "rms ", "freq ", "period "}
                    For k As Integer = 0 To 6
                        meas(i * 7 + k) = n(k) & extd.sciString(m(k), "{0:0.###}{1}") & If(k < 5, .ext.unit, If(k = 5, "Hz", "s"))
                    Next
                End If
            End With
        Next
        drawst(tgfx, timeStr & " " & tr.statstr, New Point(scrR.X + 4, scrR.Bottom - f - 2))
        For k As Integer = 0 To 1
            If curx(k) < leftx OrElse curx(k) > rightx Then curx(k) = leftx + xl * (k + 1) \ 3
            If cury(k) < scrR.Y OrElse cury(k) > scrR.Bottom Then cury(k) = scrR.Y + scrR.Height * (k + 1) \ 3
            If curshow(0) Then tgfx.DrawLine(Pens.DarkGray, curx(k), scrR.Y, curx(k), scrR.Bottom)
            If curshow(1) Then tgfx.DrawLine(Pens.DarkGray, scrR.X, cury(k), scrR.Right, cury(k))
        Next
        Dim t0 As Double = (curx(0) - leftx) * timePixel, t1 As Double = (curx(1) - leftx) * timePixel
        curxs = {"x1 " & sci(t0) & "s", "x2 " & sci(t1) & "s", "dx " & sci(t1 - t0) & "s", "1/dx " & sci(1 / (t1 - t0)) & "Hz"}
        If selch IsNot Nothing Then
            Dim y0 As Double = yval(cury(0)), y1 As Double = yval(cury(1))
            curys = {"y1 " & sci(y0) & selch.ext.unit, "y2 " & sci(y1) & selch.ext.unit, "dy " & sci(y1 - y0) & selch.ext.unit}
        End If
        MyBase._Paint(tgfx)
    End Sub
    Private Function sci(ByVal v As Double) As String
        Return extd.sciString(v, "{0:0.###}{1}")
    End Function
    ''' <summary>
    ''' The selected channel's shown value at screen y.
    ''' </summary>
    Private Function yval(ByVal y As Integer) As Double
        Return selch.cntmid + (scrR.Y + scrR.Height \ 2 - y) / (scrR.Height / 8) * selch.cntPdiv
    End Function

    Public Overrides Function _doMove(ByVal p As Point) As vpwidget.moveres
        Dim r As vpwidget.moveres = MyBase._doMove(p)
        If r Is Nothing AndAlso scrR.Contains(p) Then r = New vpwidget.moveres(Cursors.Cross, Me, 1)
        Return r
    End Function
    ''' <summary>
    ''' A click moves the nearer of the shown cursors to the mouse.
    ''' </summary>
    Public Overrides Sub _doclick(ByVal p As Point)
        If curshow(0) Then curx(If(Math.Abs(p.X - curx(0)) <= Math.Abs(p.X - curx(1)), 0, 1)) = p.X
        If curshow(1) Then cury(If(Math.Abs(p.Y - cury(0)) <= Math.Abs(p.Y - cury(1)), 0, 1)) = p.Y
    End Sub
    ''' <summary>
    ''' The selected channel's value under the mouse.
    ''' </summary>
    Public Overrides Function gettooltip(ByVal x As Integer, ByVal y As Integer) As String
        If selch Is Nothing OrElse x < leftx OrElse x > rightx Then Return name
        Return selch.ext.name & " " & sci(selch.forx(x)) & selch.ext.unit
    End Function

    ''' <summary>
    ''' The channels a graph shows without a saved entry: the first ones, one for each colour.
    ''' </summary>
    Private Function defaults() As List(Of String)
        Return d.dat.ch.Take(Math.Min(d.dat.numCh, mcolors.Length)).Select(Function(c) c.name).ToList
    End Function
    Public Overrides Sub _frcfg(ByVal s As Dictionary(Of String, String))
        ch.Clear()
        tr = New Trigger
        For Each it As String In If(d.cfg.hasEntry(name), d.cfg.get_cfglist(name), defaults())
            Dim n As String = Nothing
            Dim det As Dictionary(Of String, String) = d.cfg.parsenamedetail(it, n)
            If n = "trigger" Then
                tr.fromcfg(det)
            ElseIf d.dat.lookupInt(n) > -1 Then
                ch.Add(New graphCh(Me, d.dat.lookup(n, False), If(det.ContainsKey("width"), vali(det("width")), 1)))
            End If
        Next
        fixsel()
        MyBase._frcfg(s)
    End Sub
    ''' <summary>
    ''' Writes the channels and the trigger; when they are the defaults the entry is removed.
    ''' </summary>
    Public Overrides Function _tocfg(ByVal n As String) As String
        Dim l As List(Of String) = ch.Select(Function(c) c.ext.name & If(c.width > 1, "(width=" & c.width & ")", String.Empty)).ToList
        If tr.isactive Then l.Add(tr.ToString)
        If l.SequenceEqual(defaults()) Then d.cfg.remove(name) Else d.cfg.set_cfglist(name, l)
        Return MyBase._tocfg(n)
    End Function
    Public Overrides Sub _del()
        extd.allgraphs.Remove(Me)
        If extd.framegraph Is Me Then extd.framegraph = Nothing
        MyBase._del()
    End Sub
End Class
