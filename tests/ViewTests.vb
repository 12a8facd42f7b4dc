Imports System.Reflection

''' <summary>
''' The views: the Main view file loads behind the licence check, draws its widgets from the
''' channels, answers the mouse, writes its settings back and reloads them; broken view files are
''' reported and the program goes on.
''' </summary>
Public Class ViewTests
    Public Sub New()
        Program.show()
        extd.disconnectProp()
    End Sub

    ''' <summary>
    ''' The device's configuration gives the channels count, adc and led, as chd applies it, and
    ''' the ring gets some history.
    ''' </summary>
    Private Shared Sub fill()
        d.cfg.clear(d)
        d.cfg.varlen = 12
        d.cfg.process(d, {"vars:count,adc(max=1023),led"})
        d.dat.initData()
        ' One sample a second: a link tested before may have measured its own rate.
        extd.timeSample = 1
        For i As Integer = 0 To 999
            d.dat.nextrow()
            d.dat.vals(d.dat.nowintidx) = i
            d.dat.vals(d.dat.nowintidx + 1) = CInt(512 + 400 * Math.Sin(i / 20))
            d.dat.vals(d.dat.nowintidx + 2) = 1
        Next
        WidgetBgnd.fromcfg()
        extd.obj("extra1").dothis(3)
    End Sub
    Private Shared Sub pump(ByVal ms As Integer)
        waitfor(Function() False, ms)
    End Sub
    Private Shared Function tabof(ByVal n As String) As TabPage
        Return gtabs.TabPages.Cast(Of TabPage).FirstOrDefault(Function(t) CStr(t.Tag) = n)
    End Function
    Private Shared Sub showview(ByVal n As String)
        gtabs.SelectedIndex = 0
        pump(50)
        gtabs.SelectedTab = tabof(n)
        pump(300)
    End Sub
    Private Shared Function find(Of T As wc)(ByVal w As wc) As T
        If TypeOf w Is T Then Return CType(w, T)
        For Each c As wc In w.gChild
            Dim r As T = find(Of T)(c)
            If r IsNot Nothing Then Return r
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Moves the mouse to p over the view and clicks there, as the user would.
    ''' </summary>
    Private Shared Sub click(ByVal p As Point)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0)
        For Each m As String In {"OnMouseMove", "OnMouseClick"}
            GetType(Control).GetMethod(m, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(gr, {e})
        Next
        pump(100)
    End Sub
    Private Shared Sub userclick(ByVal c As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub MainViewDrawsTheChannelsAndAnswersTheMouse()
        fill()
        showview("Main")
        Assert.NotNull(widgets)
        Dim g As graphV = find(Of graphV)(widgets)
        Assert.Equal(3, g.numch)
        Assert.Same(g, find(Of OverviewV)(widgets).mygraph)
        Assert.Equal(999.0, g.ch(0).max)
        Assert.InRange(g.ch(1).freq, 0.005, 0.01)
        Assert.StartsWith("max 999", g.meas(1))
        Assert.NotNull(find(Of pinstateV)(widgets).mygraph.selch)
        makepic().Save(IO.Path.Combine(IO.Path.GetTempPath, "view_main.png"))

        ' The overview, row 1 (adc): the plot column, the editor column, the name column; the
        ' header row is no channel.
        Dim ov As OverviewV = find(Of OverviewV)(widgets)
        Dim y As Integer = ov.scrR.Y + ov.fontP.Height * 2 + 3
        click(New Point((ov.scrP(1).X + ov.scrP(2).X) \ 2, y))
        Assert.Equal(2, g.numch)
        Assert.Equal(-1, g.lookupint("adc"))
        click(New Point((ov.scrP(2).X + ov.scrP(3).X) \ 2, y))
        Dim ed As editorV = find(Of editorV)(widgets)
        Assert.Equal(1, ed.numch)
        Assert.Same(d.dat.ch(1), ed.ch(0).ext)
        ' With its entry removed the editor takes the channel again.
        ed.rmEdit(0)
        ed.toggle(1)
        Assert.Equal(1, ed.numch)
        click(New Point(ov.scrP(0).X + 5, y))
        Assert.True(chm.Visible)
        Assert.Equal(1, chm.chn)
        chm.Hide()
        click(New Point(ov.scrP(0).X + 5, ov.scrR.Y + 3))
        Assert.False(chm.Visible)

        ' The cursor table shows the time cursors; a click on the plot moves the nearer one.
        Dim cu As CursorsV = find(Of CursorsV)(widgets)
        click(New Point((cu.scrP(1).X + cu.scrP(2).X) \ 2, cu.scrR.Y + cu.fontP.Height + 3))
        Assert.True(g.curshow(0))
        Dim x0 As Integer = g.curx(0) - 20
        click(New Point(x0, g.scrR.Y + 50))
        Assert.Equal(x0, g.curx(0))
        Assert.StartsWith("x1 ", g.curxs(0))
        ' The measurements switch the selected channel.
        Dim st As statsV = find(Of statsV)(widgets)
        Assert.Same(g.ch(0), g.selch)
        click(st.scrP(21) + New Size(2, 2))
        Assert.Same(g.ch(1), g.selch)

        ' The channel editor sends a changed value; the editor's and the view's checkboxes send to
        ' their channels.
        chm.chn = 0
        chm.Show(mf)
        changed.Clear()
        For Each c As Control In chm.Controls(0).Controls
            If TypeOf c Is TextBox AndAlso c.Text = "999" Then c.Text = "5"
        Next
        CType(chm.AcceptButton, Button).PerformClick()
        Assert.Equal("5", changed("count"))
        chm.Close()
        userclick(CType(ed.ch(0).wcl(1), checkboxV).ctrl)
        Assert.Equal("0", changed("adc"))
        userclick(find(Of checkboxV)(widgets).ctrl)
        Assert.Equal("0", changed("led"))

        ' Leaving writes the settings back and the view comes back the same.
        showview("Main")
        Assert.Equal("count,led", d.cfg.cfgstring("graph"))
        Assert.Equal("adc(mode=check)", d.cfg.cfgstring("-1827542877"))
        g = find(Of graphV)(widgets)
        Assert.Equal({"count", "led"}, g.ch.Select(Function(c) c.ext.name).ToArray)
        Assert.Equal("adc", find(Of editorV)(widgets).ch(0).ext.name)

        ' A trigger in the graph's entry holds a rise of adc through 500..520 at the middle.
        d.cfg.cfgstring("graph") = "adc,trigger(mode=normal,source=0,v1=500,v2=520)"
        WidgetBgnd.fromcfg()
        pump(200)
        Assert.Equal("trig'd", g.tr.statstr)
        Assert.InRange(g.ch(0).forx(g.rightx - g.xl \ 2), 520, 560)
        Assert.InRange(g.ch(0).forx(g.rightx - g.xl \ 2 - 1), 480, 519)
        d.cfg.remove("graph")
        d.cfg.remove("-1827542877")
        WidgetBgnd.fromcfg()
        Assert.Equal(3, g.numch)
        ' Leaving with the default channels keeps no entry.
        gtabs.SelectedIndex = 0
        pump(50)
        Assert.False(d.cfg.hasEntry("graph"))
    End Sub

    <Fact>
    Public Sub PropertiesGridEditsTheRowShownAfterASort()
        Using f As New Form, pr As New Properties With {.Dock = DockStyle.Fill}
            pr.types = "a=" & ctypeboolean & ",b=" & ctypeboolean
            pr.cfg = New List(Of String) From {"a=true", "b=true"}
            pr.done()
            f.Controls.Add(pr)
            f.Show()
            ' Sorted by name from the top down, the first row shown is b.
            Dim dg As DataGridView = CType(pr.Controls(0), DataGridView)
            dg.Sort(dg.Columns(0), ComponentModel.ListSortDirection.Descending)
            dg.CurrentCell = dg.Item(1, 0)
            dg.BeginEdit(False)
            Assert.Equal({"a=true", "b=false"}, pr.cfg)
        End Using
    End Sub

    <Fact>
    Public Sub BrokenViewFilesAreReportedAndTheProgramGoesOn()
        Dim bad As String = IO.Path.Combine(extd.visdir, "_Bad.ed"), odd As String = IO.Path.Combine(extd.visdir, "_Odd.ed")
        IO.File.WriteAllText(bad, "<view><graph name=""g"" p=""0,0 10,10""></view>")
        IO.File.WriteAllText(odd, "<view><nosuchwidget /></view>")
        Try
            gtabs.SelectedIndex = 0
            findViews()
            Dim s As String = String.Empty
            ondialog(Of vpwidget.ErrMsg)(Sub() showview("Bad"), Sub(f) s = alltext(f))
            Assert.Contains("'graph' start tag", s)
            Assert.Null(widgets)
            ondialog(Of vpwidget.ErrMsg)(Sub() showview("Odd"), Sub(f) s = alltext(f))
            Assert.Contains("nosuchwidget", s)
            Assert.Null(widgets)
            showview("Main")
            Assert.NotNull(widgets)
            ' The type chooser of the Properties grid lists the registered types.
            Dim t As String = Nothing
            ondialog(Of WidgetDialog)(Sub() t = gettypew("graph"), Sub(f) Assert.Equal("graph", f.type))
            Assert.Equal("graph", t)
        Finally
            IO.File.Delete(bad)
            IO.File.Delete(odd)
            gtabs.SelectedIndex = 0
            findViews()
        End Try
    End Sub
End Class
