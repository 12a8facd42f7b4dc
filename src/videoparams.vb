' Shows a video frame from a shared background processor kept in extd.obj("background") and
' overlays analysis results on it. videoParamsV hosts a videoGUI control and configures whichever
' GUI the background has loaded. videoV reads and writes brightness, contrast, gamma, mode, source
' and channel lists through _frcfg and _tocfg, and rebuilds entries 0 to 15 of OpenCVBgnd.picv in
' dogamma. Each paint copies the processor's frame bytes into a locked bitmap and scales it into
' the rectangle between scrP(0) and scrP(1), then decodes the packed tracking result into a trail
' and a box. With more than two layout points it also draws pixel readouts and row and column
' profiles at the mouse or at a pinned point.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports vpwidget
Public Class videoParamsV
    Inherits winctrlV
    Public myVideoGUI As videoGUI
    Public Sub New()
        MyBase.New("Video Parameters", "Video", "video")
    End Sub
    ''' <summary>
    ''' Builds the child videoGUI after the base settings load. If a background processor exists, it
    ''' reconfigures the GUI that processor already has loaded, or the new one when none is loaded.
    ''' Any exception here is caught and not rethrown.
    ''' </summary>
    Public Overrides Sub _fromXML(ByVal elem As vpwidget.xmlelement2)
        Dim ve As videoGUI
        Dim ov As OpenCVBgnd
        Try
            MyBase._fromXML(elem)
            myVideoGUI = New videoGUI
            Me.addControl(myVideoGUI)
            If extd.obj.ContainsKey("background") Then
                ov = CType(extd.obj("background"), OpenCVBgnd)
                ve = ov.loaded
                If ve Is Nothing Then ve = myVideoGUI
                ve.docfg()
            End If
        Catch ex As Exception
            ex = ex
        End Try

    End Sub
    ''' <summary>
    ''' Disposes the child GUI and clears the background's loaded reference, so a later
    ''' videoV._frcfg does not reconfigure it. myVideoGUI must already have been created by
    ''' _fromXML.
    ''' </summary>
    Public Overrides Sub _del()
        MyBase._del()
        myVideoGUI.Dispose()
        If extd.obj.ContainsKey("background") Then
            Dim ov As OpenCVBgnd = CType(extd.obj("background"), OpenCVBgnd)
            ov.loaded = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Refreshes the hosted videoGUI on every frame paint and draws nothing itself.
    ''' </summary>
    Public Overrides Sub _PaintF(ByVal tgfx As System.Drawing.Graphics)
        myVideoGUI.upd()
    End Sub
End Class
Public Class videoV
    Inherits wc
    ''' <summary>
    ''' These are the names accepted by the "mode" config key. The ordinal is stored in
    ''' OpenCVBgnd.cvmode, and _tocfg writes it back by name.
    ''' </summary>
    Public Enum videoe
        source
        edge
        face
        color
        circle
    End Enum
    ''' <summary>
    ''' When True, the readout position stays at curtip instead of following the mouse. Clicks
    ''' outside the check circles toggle it.
    ''' </summary>
    Private tipix As Boolean
    Private curtip As Point
    Private imdh As System.Runtime.InteropServices.GCHandle
    Private imdh2 As System.Runtime.InteropServices.GCHandle
    ''' <summary>
    ''' Image pixel under curtip, filled by togetxy during paint.
    ''' </summary>
    Private tiX, tiy As Integer
    ''' <summary>
    ''' Count of valid points in pts, the tracking trail in screen coordinates. The trail restarts
    ''' once the count passes 200, which keeps writes within pts(0) to pts(200).
    ''' </summary>
    Private lnpts As Integer
    Private pts(200) As Point
    Private circpts(15) As Point
    Private udbrt As Boolean = False
    ''' <summary>
    ''' Brightness, contrast and gamma that dogamma turns into the level table. Their defaults come
    ''' from vpwidget.globals.
    ''' </summary>
    Private det, dec, dgamma As Double
    ''' <summary>
    ''' chk1 and chk2 hold the Select and Track check-circle states that _Paintimg draws.
    ''' </summary>
    Private brw, chk1, chk2 As Boolean

    ''' <summary>
    ''' Starts from the global defaults and builds the level table at once, so painting has values
    ''' before any config is read.
    ''' </summary>
    Public Sub New()
        MyBase.New("Analyze Video", "Video", "video", False, False)
        det = vpwidget.globals.val(ae.cb.brightness)
        dec = vpwidget.globals.val(ae.cb.contrast)
        dgamma = vpwidget.globals.val(ae.cb.gamma)
        Me.dogamma()
    End Sub
    ''' <summary>
    ''' Stops the background's display and releases pinned GCHandles. Nothing is released when no
    ''' background processor is registered.
    ''' </summary>
    Public Overrides Sub _del()
        If extd.obj.ContainsKey("background") Then
            Dim ovc As OpenCVBgnd = CType(extd.obj("background"), OpenCVBgnd)
            ovc.nodisplay()
            Try
                If imdh.IsAllocated Then imdh.Free()
                If imdh2.IsAllocated Then imdh2.Free()
            Catch ex As Exception
                Tracer("problem freeing memory handles of video", 0)
            End Try
        End If
    End Sub
    Public Overrides Sub _fromXML(ByVal elem As vpwidget.xmlelement2)
        MyBase._fromXML(elem)
    End Sub

    ''' <summary>
    ''' Applies a config section key by key. Both channel lists are cleared first, so only the
    ''' channels named in this section remain, each resolved through d.dat.lookup. Unknown keys are
    ''' ignored. After the loop the level table is rebuilt and any loaded GUI is reconfigured, so
    ''' new values take effect in one pass. A background processor must be registered.
    ''' </summary>
    Public Overrides Sub _frcfg(ByVal s As System.Collections.Generic.Dictionary(Of String, String))
        Dim scf As String
        Dim jv As Integer
        Dim s1 As String
        Dim ov As OpenCVBgnd = CType(extd.obj("background"), OpenCVBgnd)
        ov.lch.Clear()
        ov.inch.Clear()
        For Each a As Collections.Generic.KeyValuePair(Of String, String) In s
            Select Case a.Key
                Case "brightness"
                    det = vpwidget.globals.val(a.Value)
                Case "contrast"
                    dec = vpwidget.globals.val(a.Value)
                Case "gamma"
                    dgamma = vpwidget.globals.val(a.Value)
                Case "mode"
                    ' Enum.Parse throws for a name not in videoe. A parsed value outside 0 to
                    ' ov.cvmax falls back to 0. A changed mode clears samecfg.
                    jv = CInt([Enum].Parse(GetType(videoV.videoe), a.Value.ToLower))
                    If jv < 0 Or jv > ov.cvmax Then jv = 0
                    If jv <> ov.cvmode Then ov.samecfg = False
                    ov.cvmode = jv
                Case "source"
                    scf = a.Value
                    ' Only a different source clears samesrc, so reapplying the same config leaves
                    ' the current source alone.
                    If scf <> ov.source Then
                        ov.source = scf
                        ov.samesrc = False
                    End If
                Case "level_channels()"
                    For Each s1 In d.cfg.unparens(a.Value)
                        ov.lch.Add(d.dat.lookup(s1, True))
                    Next
                Case "image_channels()"
                    For Each s1 In d.cfg.unparens(a.Value)
                        ov.inch.Add(d.dat.lookup(s1, True))
                    Next
            End Select
        Next
        Me.dogamma()
        If ov.loaded IsNot Nothing Then
            ov.loaded.docfg()
        End If
        ov = Nothing
    End Sub
    ''' <summary>
    ''' Fills entries 0 to 15 of OpenCVBgnd.picv with a curve that runs from contrast at index 0 to
    ''' brightness at index 15, shaped by gamma. Example: dec 0, det 255, gamma 1 and ii 5 give 0 +
    ''' 255*(5/15) = 85. Every result must fit 0 to 255, or CByte throws.
    ''' </summary>
    Public Sub dogamma()
        Dim y As Integer
        For ii As Integer = 0 To 15
            y = CInt(dec + (det - dec) * Math.Pow(ii / 15, dgamma))
            If extd.obj.ContainsKey("background") Then
                OpenCVBgnd.picv(ii) = CByte(y)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Writes only values that differ from the defaults, using the keys _frcfg reads, so a round
    ''' trip restores the state. Mode is saved by its videoe name, and an empty or "Live" source is
    ''' omitted. An empty result removes the section instead of storing it. The name argument is
    ''' overwritten and the return is always Nothing.
    ''' </summary>
    Public Overrides Function _tocfg(ByVal name As String) As String
        Dim vch As extch
        If Not extd.obj.ContainsKey("background") Then Return Nothing
        Dim ov As OpenCVBgnd = CType(extd.obj("background"), OpenCVBgnd)
        name = "Analyze Video"
        Dim cd As New Dictionary(Of String, String)
        If det <> vpwidget.globals.val(ae.cb.brightness) Then cd("brightness") = det.ToString
        If dec <> vpwidget.globals.val(ae.cb.contrast) Then cd("contrast") = dec.ToString
        If dgamma <> vpwidget.globals.val(ae.cb.gamma) Then cd("gamma") = dgamma.ToString
        If ov.cvmode <> 0 Then cd("mode") = CType(ov.cvmode, videoV.videoe).ToString
        If (ov.source <> String.Empty) AndAlso (ov.source <> "Live") Then cd("source") = ov.source
        Dim aa As New List(Of String)
        aa.Clear()
        For Each vch In ov.lch
            aa.Add(vch.name)
        Next
        If aa.Count > 0 Then cd("level_channels()") = extd.list2str(aa)
        ' image_channels() ...
        aa.Clear()
        For Each vch In ov.inch
            aa.Add(vch.name)
        Next
        If aa.Count > 0 Then cd("image_channels()") = extd.list2str(aa)

        If cd.Count = 0 Then
            d.cfg.remove(name)
        Else
            d.cfg.set_cfglist(name, cd.Select(Function(kv) kv.Key & "=" & kv.Value).ToList)
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Maps a screen point inside the scrP(0) to scrP(1) rectangle to image pixel coordinates and
    ''' returns False outside it. The right and bottom edges count as inside, so the Min clamp keeps
    ''' them in range. Example: a rectangle from 100 to 420 with an image width of 320 and cx 420
    ''' gives 320*320\320 = 320, clamped to 319.
    ''' </summary>
    Private Function togetxy(ByVal tiDimX As Integer, ByVal tiDimY As Integer, ByVal cx As Integer, ByVal cy As Integer, ByRef tx As Integer, ByRef ty As Integer) As Boolean
        If cx < Me.scrP(0).X OrElse cx > (Me.scrP(1).X) OrElse cy < Me.scrP(0).Y OrElse cy > (Me.scrP(1).Y) Then Return False
        tx = Math.Min(tiDimX - 1, (cx - Me.scrP(0).X) * tiDimX \ (Me.scrP(1).X - Me.scrP(0).X))
        ty = Math.Min(tiDimY - 1, (cy - Me.scrP(0).Y) * tiDimY \ (Me.scrP(1).Y - Me.scrP(0).Y))
        Return True
    End Function
    ''' <summary>
    ''' Claims the pointer with the default cursor when it is over the control and the base class
    ''' did not handle it.
    ''' </summary>
    Public Overrides Function _doMove(ByVal p As System.Drawing.Point) As vpwidget.moveres
        Dim ff As moveres = MyBase._doMove(p)
        If ff IsNot Nothing Then Return ff
        If Not Me.scrR.Contains(p) Then Return Nothing
        Return New moveres(Cursors.Default, Me, 1)
    End Function
    ''' <summary>
    ''' Clicks are ignored unless there are more than three layout points. A click that
    ''' CheckCircle.hit does not report on either circle toggles pinning of the readout point.
    ''' </summary>
    Public Overrides Sub _doclick(ByVal p As System.Drawing.Point)
        If MyBase.npts <= 3 Then Exit Sub
        If CheckCircle.hit(scrP(10).X, scrP(10).Y, 12, p, chk2) Then Exit Sub
        If CheckCircle.hit(scrP(11).X, scrP(11).Y, 12, p, chk1) Then Exit Sub
        tipix = Not tipix
    End Sub
    ''' <summary>
    ''' With more than two layout points, _PaintImgF draws the readout instead, so no tooltip is
    ''' returned.
    ''' </summary>
    Public Overrides Function gettooltip(ByVal x As Integer, ByVal y As Integer) As String
        If MyBase.npts > 2 Then Return String.Empty
        Dim tx, ty As Integer
        If extd.obj.ContainsKey("background") Then
            Dim ov As OpenCVBgnd = CType(extd.obj("background"), OpenCVBgnd)
            If Me.togetxy(ov.propF.width, ov.propF.height, x, y, tx, ty) Then
                Return String.Format(" x{0} y{1} v{2} ", tx, ty, ov.propF.getval(tx, ty))
            End If
            ov = Nothing
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Skips drawing when extd.bigr and extd.editing are set and this control is in extd.ctrll.
    ''' Otherwise it draws the two profile baselines and the Track and Select check circles.
    ''' </summary>
    Public Overrides Sub _Paintimg(ByVal gfx As System.Drawing.Graphics)
        If extd.bigr AndAlso extd.editing AndAlso extd.ctrll.Contains(Me) Then Exit Sub
        If MyBase.npts > 2 Then ' draw border...
            gfx.DrawLine(Pens.Black, Me.scrP(2).X, Me.scrP(3).Y + 1, Me.scrP(3).X, Me.scrP(3).Y + 1)
            gfx.DrawLine(Pens.Black, Me.scrP(2).X, Me.scrP(5).Y + 1, Me.scrP(3).X, Me.scrP(5).Y + 1)
            CheckCircle.drawct(gfx, chk2, Brushes.Yellow, scrP(10).X, scrP(10).Y, 12, "Track", fontP)
            CheckCircle.drawct(gfx, chk1, Brushes.Red, scrP(11).X, scrP(11).Y, 12, "Select", fontP)
        End If
    End Sub
    ''' <summary>
    ''' Draws the frame, then the tracking overlay and readouts. Failures in the first part are
    ''' rethrown as a vpex tagged "Drawing imagedata". The second part rethrows vpex unchanged and
    ''' wraps other exceptions as "Analyzing p_img".
    ''' </summary>
    Public Overrides Sub _PaintImgF(ByVal gfx As System.Drawing.Graphics)
        Try
            If Not extd.obj.ContainsKey("background") Then Exit Sub
            Dim ov As OpenCVBgnd = CType(extd.obj("background"), OpenCVBgnd)
            Dim sr As New Rectangle(scrP(0).X, scrP(0).Y, scrP(1).X - scrP(0).X, scrP(1).Y - scrP(0).Y)
            If ov.propF.width = 0 Then
                gfx.DrawString("Error: zero size image", Me.fontP, Brushes.Red, Me.scrP(0).X, Me.scrP(0).Y)
                Exit Sub
            End If
            Dim ir As New Rectangle(0, 0, ov.propF.width, ov.propF.height)
            ' There are two copy paths. When dp.width is 240, the unmanaged imagedata is copied
            ' with Marshal.Copy; otherwise, in mono mode, the managed id array is copied. Copy
            ' errors are swallowed, and Finally unlocks the bitmap either way. If neither case
            ' applies, no frame is drawn.
            If ov.dp.width = 240 Then
                Try
                    ov.propF.bm_bytes.LockBitmap()
                    Marshal.Copy(ov.dp.imagedata, ov.propF.bm_bytes.ImageBytes, 0, 144000)
                Catch
                Finally
                    ov.propF.bm_bytes.UnlockBitmap()
                End Try
                gfx.DrawImage(ov.propF.bm, sr, ir, GraphicsUnit.Pixel)
            ElseIf extd.mono Then
                Try
                    ov.propF.bm_bytes.LockBitmap()
                    Array.Copy(ov.propF.id, ov.propF.bm_bytes.ImageBytes, 144000)
                Catch
                Finally
                    ov.propF.bm_bytes.UnlockBitmap()
                End Try
                gfx.DrawImage(ov.propF.bm, sr, ir, GraphicsUnit.Pixel)
            End If
            ov = Nothing
        Catch ex As Exception
            Throw New vpex("Drawing imagedata", ex, "video")
        End Try
        Dim dTx(), dTy(), iI2() As Point, ii As Integer
        Dim kk As Integer = 0, cj As Integer = 0
        Try
            Dim ov As OpenCVBgnd = CType(extd.obj("background"), OpenCVBgnd)
            ' outV(0) packs the tracker result from the low bits up: 10 bits of x, 10 bits of y, 6
            ' bits of x radius and 6 bits of y radius. Positions are on a 1024 scale and radii on
            ' a 64 scale.
            Dim bv As Integer = ov.outV(0)
            Dim iv1 As Integer = bv And 1023 : bv >>= 10
            Dim iv2 As Integer = bv And 1023 : bv >>= 10
            Dim rad1 As Integer = bv And 63 : bv >>= 6
            Dim rad2 As Integer = bv And 63 : bv >>= 6
            If MyBase.npts > 2 Then gfx.DrawString(String.Format("cx{0} cy{1} rx{2} ry{3}", iv1, iv2, rad1, rad2), Me.fontP, Me.br, Me.scrP(9))

            kk = rad1
            ' Scales into screen space. Example: iv1 512 with scrP(0).X 100 and scrP(1).X 500
            ' gives 100 + 400*512\1024 = 300.
            iv1 = scrP(0).X + ((scrP(1).X - scrP(0).X) * iv1 \ 1024)
            iv2 = scrP(0).Y + ((scrP(1).Y - scrP(0).Y) * iv2 \ 1024)
            rad1 = (scrP(1).X - scrP(0).X) * rad1 \ 64
            rad2 = (scrP(1).Y - scrP(0).Y) * rad2 \ 64
            If chk2 Then
                ' A point is appended only after the centre moves more than 5 pixels in Manhattan
                ' distance, and the trail restarts when full. Turning Track off clears it.
                If lnpts > 200 Then
                    lnpts = 0
                ElseIf lnpts = 0 OrElse (Math.Abs(pts(lnpts - 1).X - iv1) + Math.Abs(pts(lnpts - 1).Y - iv2)) > 5 Then
                    pts(lnpts).X = iv1 : pts(lnpts).Y = iv2 : lnpts += 1
                End If
                For ii = 0 To lnpts - 2
                    gfx.DrawLine(Pens.Yellow, pts(ii), pts(ii + 1))
                Next
            Else
                lnpts = 0
            End If
            If chk1 Then
                ' The box is at least 2 pixels wide and high, so a zero radius stays visible.
                gfx.DrawRectangle(Pens.Red, iv1 - rad1, iv2 - rad2, Math.Max(2, rad1 * 2), Math.Max(2, rad2 * 2))
            End If
            If MyBase.npts <= 2 Then Exit Sub
            Dim ovn As OpenCVBgnd = CType(extd.obj("background"), OpenCVBgnd)
            ' The readout point follows the mouse while hovering unless tipix pins it, in which
            ' case the last curtip is kept.
            If extd.hovctrl Is Me Or tipix Then
                If extd.hovctrl Is Me And (Not tipix) Then Me.curtip = extd.curpos
                If Me.togetxy(ovn.propF.width, ovn.propF.height, Me.curtip.X, Me.curtip.Y, Me.tiX, Me.tiy) Then
                    Dim ttp As New Point(scrP(11).X, scrP(11).Y + fontP.Height)
                    Try
                        ' hashsv selects a detailed dump of row and column fields for the pixel;
                        ' otherwise the text from getval is shown. Errors here are ignored, so the
                        ' profiles still draw.
                        If ovn.propF.hashsv Then
                            Dim pf As propImage = ovn.propF
                            Dim ry As Integer = tiy
                            Dim bi As Integer = pf.rowd(ry).bi, bq As Integer = pf.rowd(ry).bq
                            Dim cx As Integer = tiX
                            gfx.DrawString(String.Format("bi{0} bq{1} ci{2} cq{3}", bi, bq, pf.rowd(ry).cold(cx).ci, pf.rowd(ry).cold(cx).cq), Me.fontP, Me.br, ttp)
                            ttp.Y += fontP.Height
                            gfx.DrawString(String.Format("r{0} g{1} b{2}", pf.rowd(ry).cold(cx).r, pf.rowd(ry).cold(cx).g, pf.rowd(ry).cold(cx).b), Me.fontP, Me.br, ttp)
                            ttp.Y += fontP.Height
                            gfx.DrawString(String.Format("l{0} i{1} q{2} a{3}", pf.rowd(ry).cold(cx).l, pf.rowd(ry).cold(cx).i, pf.rowd(ry).cold(cx).q, pf.rowd(ry).cold(cx).pd), Me.fontP, Me.br, ttp)
                        Else
                            gfx.DrawString(ovn.propF.getval(Me.tiX, Me.tiy), Me.fontP, Me.br, ttp)
                        End If
                    Catch ex As Exception

                    End Try

                    ' cj is the plot width in pixels. Each plot column ii samples image column
                    ' ii*(width-1)\cj of row tiy and plots value\8 above baseline scrP(5).Y. It
                    ' then samples image rows of column tiX above scrP(3).Y. Example: r 200 plots
                    ' 25 pixels up. Colour images get red, green and blue lines, while others plot
                    ' only r in blue.
                    cj = scrP(3).X - scrP(2).X
                    ReDim dTy(cj), iI2(cj), dTx(cj)
                    gfx.DrawString("row " & tiy, Me.fontP, Me.br, scrP(4))
                    gfx.DrawString("column " & tiX, Me.fontP, Me.br, scrP(2))
                    If ovn.propF.hascol Then
                        For ii = 0 To cj
                            kk = CInt(ii * (ovn.propF.width - 1)) \ cj
                            dTy(ii).Y = scrP(5).Y - (ovn.propF.rowd(tiy).cold(kk).r \ 8) : dTy(ii).X = scrP(2).X + ii
                            iI2(ii).Y = scrP(5).Y - (ovn.propF.rowd(tiy).cold(kk).g \ 8) : iI2(ii).X = scrP(2).X + ii
                            dTx(ii).Y = scrP(5).Y - (ovn.propF.rowd(tiy).cold(kk).b \ 8) : dTx(ii).X = scrP(2).X + ii
                        Next
                        gfx.DrawLines(Pens.Red, dTy)
                        gfx.DrawLines(Pens.Green, iI2)
                        gfx.DrawLines(Pens.Blue, dTx)
                        For ii = 0 To cj
                            kk = CInt(ii * (ovn.propF.height - 1)) \ cj
                            dTy(ii).Y = scrP(3).Y - (ovn.propF.rowd(kk).cold(tiX).r \ 8)
                            iI2(ii).Y = scrP(3).Y - (ovn.propF.rowd(kk).cold(tiX).g \ 8)
                            dTx(ii).Y = scrP(3).Y - (ovn.propF.rowd(kk).cold(tiX).b \ 8)
                        Next
                        gfx.DrawLines(Pens.Red, dTy)
                        gfx.DrawLines(Pens.Green, iI2)
                        gfx.DrawLines(Pens.Blue, dTx)
                    Else
                        For ii = 0 To cj
                            kk = CInt(ii * (ovn.propF.width - 1)) \ cj
                            dTy(ii).Y = scrP(5).Y - (ovn.propF.rowd(tiy).cold(kk).r \ 8) : dTy(ii).X = scrP(2).X + ii
                        Next
                        gfx.DrawLines(Pens.Blue, dTy)
                        For ii = 0 To cj
                            kk = CInt(ii * (ovn.propF.height - 1)) \ cj
                            dTy(ii).Y = scrP(3).Y - (ovn.propF.rowd(kk).cold(tiX).r \ 8)
                        Next
                        gfx.DrawLines(Pens.Blue, dTy)
                    End If

                    ' A dotted crosshair through curtip spans the image rectangle.
                    Dim pn As New Pen(Color.White)
                    pn.DashStyle = Drawing2D.DashStyle.Dot
                    gfx.DrawLine(pn, Me.curtip.X, Me.scrP(0).Y, Me.curtip.X, Me.scrP(1).Y)
                    gfx.DrawLine(pn, Me.scrP(0).X, Me.curtip.Y, Me.scrP(1).X, Me.curtip.Y)
                    gfx.DrawString(String.Format("x{0} y{1}", tiX, tiy), Me.fontP, Me.br, Me.scrP(8))
                    pn.Dispose()
                End If
            End If
            ovn = Nothing
            ov = Nothing
        Catch ex As vpex
            Throw ex
        Catch ex As Exception
            Throw New vpex("Analyzing p_img", ex, "video")
        End Try
    End Sub
End Class
