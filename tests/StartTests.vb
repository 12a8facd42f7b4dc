''' <summary>
''' The program's start: Sub Main's sequence and the main window's load.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub StartBuildsWindowAndBehindTheLicenceTheViewTabs()
        ' Program.show does nothing when another test has already shown the window, so this checks
        ' the state left by that first start.
        Program.show()
        Assert.Equal(0, extd.mode)
        Assert.EndsWith("vis", extd.visdir)
        Assert.Same(Program.main, mf)
        Assert.Same(Program.main.Status, gtabs)
        Assert.IsType(Of PropellerC)(d)
        Assert.IsType(Of Conduit2C)(d.com)
        Assert.IsType(Of extra)(extd.obj("extra1"))
        Assert.True(widgetl.ContainsKey("overview"))
        Dim names As List(Of String) = gtabs.TabPages.Cast(Of TabPage).Select(Function(t) t.Text).ToList
        ' Only the first three tabs are fixed: Status, commands, then Main. Other view tabs may
        ' follow.
        Assert.Equal({"Status", "commands", "Main"}, names.Take(3))
    End Sub
End Class
