Imports System.Diagnostics
Imports System.IO
Imports System.Reflection

''' <summary>
''' Video: the frame the simulated board broadcasts, decoded by the background processor; the
''' source and mode controls of the parameters panel; the settings saved with the view.
''' </summary>
Public Class VideoTests
    Implements IDisposable
    Private board As Process
    Private pty As String = "/tmp/vpvideo" & Guid.NewGuid.ToString("N").Substring(0, 8)
    Private ov As OpenCVBgnd

    Public Sub New()
        Program.show()
        ov = CType(extd.obj(obg), OpenCVBgnd)
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        extd.disconnectProp()
        If board IsNot Nothing AndAlso Not board.HasExited Then board.Kill()
        ' The board's packet slots go with it.
        If board IsNot Nothing Then
            For Each a As ExtData.extArray In d.dat.array
                a.len = 0
            Next
        End If
        ' The view, the processor and its saved section are reset so no video state reaches the
        ' next test.
        gtabs.SelectedIndex = 0
        ov.reset()
        d.cfg.remove("Analyze Video")
    End Sub

    ''' <summary>
    ''' Raises a control's protected event method, as the user's action would.
    ''' </summary>
    Private Sub raise(ByVal c As Control, ByVal m As String)
        ' The method is looked up on Control, so an override in the control's own class still
        ' runs. m must name a protected method taking one EventArgs, such as OnClick or OnLeave.
        GetType(Control).GetMethod(m, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub
    Private Function find(ByVal c As Control, ByVal n As String) As Control
        ' Searches all nested controls by Name; if none is found, indexing the empty result
        ' throws.
        Return c.Controls.Find(n, True)(0)
    End Function

    <Fact>
    Public Sub BoardFrameIsDecodedIntoTheImage()
        board = Program.startboard(pty)
        Assert.True(File.Exists(pty))
        d.portd = extd.portlist.find(pty)
        extd.portlist.isautomode = False
        startupopt.fn = Path.Combine(Path.GetTempPath, "videotest.spin")
        ' The source sets _tvformat to 7, which comes back as the frame's extra value.
        File.WriteAllText(startupopt.fn, "CON" & vbCrLf & "  _tvformat = 7" & vbCrLf & "VAR" & vbCrLf & "  long count, adc, led" & vbCrLf & "PUB main" & vbCrLf & "  repeat" & vbCrLf)
        extd.connectProp()
        Assert.True(d.connected, d.lresult.getlog)
        ' The board's bars: red at x 10, blue at x 90 (rows 0-59); below them a grey ramp, 85 at x 50.
        Assert.True(Program.waitfor(Function() extd.tv.len = 160 * 120 AndAlso extd.tv.getbyte(10 * 160 + 10) = &HC0, 3000), "no frame from the board")
        Assert.Equal(7, extd.tv.extra)
        Dim pf As New propImage
        OpenCVBgnd.doframe(pf)
        Assert.Equal(160, pf.width)
        ' The decoded image uses 720 bytes per row and 3 per pixel, so pixel (10, 10) starts at
        ' 7230.
        Dim id() As Byte = pf.id, p As Integer = 10 * 720 + 10 * 3
        ' Red comes out as 0, 0, 255 and blue as 255, 0, 0, so the bytes run blue, green, red.
        Assert.Equal(New Byte() {0, 0, 255}, {id(p), id(p + 1), id(p + 2)})
        p = 10 * 720 + 90 * 3
        Assert.Equal(New Byte() {255, 0, 0}, {id(p), id(p + 1), id(p + 2)})
        Dim c As propImage.rowdata.coldata = pf.rowd(100).cold(50)
        Assert.Equal(New Byte() {85, 85, 85}, {c.r, c.g, c.b})
        ' getval takes x then y, while rowd takes the row first; both name the pixel at x 50, y
        ' 100.
        Assert.Equal("RGB : 85 85 85", pf.getval(50, 100))
        pf.free()
        Assert.True(Program.waitfor(Function() d.dat.lookup("count", True).getint > 5, 3000), "the variables do not stream beside the frame")
    End Sub

    <Fact>
    Public Sub SourceButtonsActAndTheSettingsSaveWithTheViewAndLoadBack()
        d.cfg.process(d, {"vars:count,adc,led"})
        gtabs.SelectedTab = gtabs.TabPages.Cast(Of TabPage).First(Function(t) CStr(t.Tag) = "Video")
        Application.DoEvents()
        Dim gui As videoGUI = ov.loaded
        raise(find(gui, "srcPropR"), "OnClick")
        Assert.Equal("Camera", ov.source)
        find(gui, "camT").Text = "12"
        raise(find(gui, "srcWebR"), "OnClick")
        ' The file source is built from camT's text at the moment of the click, so 12 gives
        ' file:12.
        Assert.Equal("file:12", ov.source)
        ov.lch.Add(d.dat.lookup("adc", True))
        ov.lch.Add(d.dat.lookup("led", True))
        Dim f As String = Path.GetTempFileName
        fileio.savecfg(f)
        Assert.Contains("Analyze Video:source=file:12,level_channels()=(adc,led)", File.ReadAllText(f))
        ' As a new connection leaves it: default source, no channels.
        ov.reset()
        fileio.readcfg(f)
        gtabs.SelectedTab = gtabs.TabPages.Cast(Of TabPage).First(Function(t) CStr(t.Tag) = "Video")
        Assert.Equal("file:12", ov.source)
        ' readcfg restores the source, the channel order and camT's text once the Video tab is
        ' shown again.
        Assert.Equal({"adc", "led"}, ov.lch.Select(Function(ch) ch.name))
        Assert.Equal("12", find(ov.loaded, "camT").Text)
        ' Loaded levels rebuild the 4-bit level table: contrast at 0, brightness at 15.
        d.cfg.cfgstring("Analyze Video") = "brightness=200,contrast=10,gamma=1"
        WidgetBgnd.fromcfg()
        Assert.Equal(New Byte() {10, 200}, {OpenCVBgnd.picv(0), OpenCVBgnd.picv(15)})
        ' picv is shared by the class, so another set of levels is loaded afterwards rather than
        ' leaving 10 and 200 in it.
        d.cfg.cfgstring("Analyze Video") = "brightness=235,contrast=0,gamma=.7"
        WidgetBgnd.fromcfg()
        File.Delete(f)
    End Sub

    <Fact>
    Public Sub ModeTabControlsWriteTheirSlots()
        ' A processing mode as the plugin describes it: a bar, three text values, a link, colours.
        ov.cfgLayout = {"Source:", "Color:hue"}
        ' cfg holds one string array per tab. Tab 1's six slots start with hue 10 and a url: link.
        ov.cfg = {New String() {}, New String() {"10", "0", "0", "0", "url:face.xml", "0"}}
        ov.ctrll.Clear()
        ov.ctrll.Add(New List(Of ctrlList))
        ' The fourth field lists the cfg slots each control writes: the bar slot 0, the text boxes
        ' 1 to 3, the link 4, and the colours 0 and 5.
        ov.ctrll.Add(New List(Of ctrlList) From {New ctrlList("bar", "Hue low", "10 0 179", "0", ""), New ctrlList("txt", "Low", "0 0 0", "1 2 3", ""),
                                                 New ctrlList("link", "Cascade", "face.xml", "4", ""), New ctrlList("col", "Colour", "", "0 5", "")})
        Try
            Using fm As New Form, gui As New videoGUI
                fm.Controls.Add(gui)
                ' Shown on a form so the controls have handles before docfg builds a tab per
                ' layout entry.
                fm.Show()
                gui.docfg()
                Dim tabs As TabControl = CType(find(gui, "Tabs"), TabControl)
                Assert.Equal(2, tabs.TabCount)
                tabs.SelectedIndex = 1
                Assert.Equal(1, ov.cvmode)
                Dim page As TabPage = tabs.TabPages(1)
                Dim link As TextBox = page.Controls.OfType(Of TextBox).First(Function(t) CStr(t.Tag) = "1:~4")
                link.Text = "eyes.xml"
                ' The link is written on leaving the box, with a url: prefix, and slot 0 keeps its
                ' 10.
                raise(link, "OnLeave")
                Assert.Equal("url:eyes.xml", ov.cfg(1)(4))
                Assert.Equal("10", ov.cfg(1)(0))
                ' The red preset: hue from 170, and the bar follows.
                raise(page.Controls.OfType(Of PictureBox).First(Function(x) CStr(x.Tag) = "pic:0"), "OnClick")
                Assert.Equal("170", ov.cfg(1)(0))
                Assert.Equal(170, page.Controls.OfType(Of HScrollBar).Single.Value)
                Assert.Equal("url:eyes.xml", ov.cfg(1)(4))
            End Using
        Finally
            ' The processor is shared, so its panel, layout, values and controls are cleared even
            ' when an assert fails.
            ov.loaded = Nothing
            ov.cfgLayout = Nothing
            ov.cfg = Nothing
            ov.ctrll.Clear()
        End Try
    End Sub
End Class
