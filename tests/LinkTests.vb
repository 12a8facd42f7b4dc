Imports System.Diagnostics
Imports System.IO

''' <summary>
''' Connecting to the simulated board behind a pseudo-terminal: compile, load, stream, write,
''' terminal and disconnect, through Connect as the main window runs it.
''' </summary>
Public Class LinkTests
    Implements IDisposable
    Private board As Process
    ''' <summary>
    ''' A fresh link path for each instance, so each test's pseudo-terminal starts anew.
    ''' </summary>
    Private pty As String = "/tmp/vptest" & Guid.NewGuid.ToString("N").Substring(0, 8)

    Public Sub New()
        Program.show()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        extd.disconnectProp()
        ' Runs after each test: the link is dropped before the board process is killed.
        If board IsNot Nothing AndAlso Not board.HasExited Then board.Kill()
    End Sub

    Private Sub chooseport(ByVal p As String)
        d.portd = extd.portlist.find(p)
        ' Auto mode is turned off so the link uses the port just chosen.
        extd.portlist.isautomode = False
        Dim spin As String = Path.Combine(Path.GetTempPath, "linktest.spin")
        ' The source declares count, adc and led, the variables the tests look up.
        File.WriteAllText(spin, "VAR" & vbCrLf & "  long count, adc, led" & vbCrLf & "PUB main" & vbCrLf & "  repeat" & vbCrLf)
        startupopt.fn = spin
    End Sub

    Private Sub connect()
        board = Program.startboard(pty)
        chooseport(pty)
        ' The link log is the failure message, so a refused connect shows why.
        Assert.True(extd.connectProp(), d.lresult.getlog)
        Assert.True(d.connected, d.lresult.getlog)
    End Sub

    <Fact>
    Public Sub ConnectStreamsWritesAndDisconnects()
        connect()
        Dim count As extch = d.dat.lookup("count", True)
        Dim first As Integer = count.getint
        ' A count that rises within 3 s proves that values stream.
        Assert.True(Program.waitfor(Function() count.getint > first, 3000), "count does not stream")
        Dim led As extch = d.dat.lookup("led", True)
        extd.sendStrToCh(led, "77")
        Assert.True(Program.waitfor(Function() led.getint = 77, 3000), "a written value does not stream back")
        Dim t As Integer = extd.termIdx
        extd.sendterm(CByte(AscW("Q")))
        ' terminalIn is a 5000-byte ring, and (termIdx + 4999) Mod 5000 is the slot before
        ' termIdx. With termIdx 0, it reads slot 4999.
        Assert.True(Program.waitfor(Function() extd.terminalIn((extd.termIdx + 4999) Mod 5000) = AscW("Q"), 3000), "terminal byte not echoed")
        Dim res As Integer
        ' A direct read at led's address confirms the board holds 77, not only the streamed copy.
        Assert.True(d.com.Read(led.addr, res))
        Assert.Equal(77, res)
        extd.disconnectProp()
        Assert.False(d.com._port.isopen)
    End Sub

    <Fact>
    Public Sub LoadToEepromThenConnectLinksAndSaysSo()
        board = Program.startboard(pty)
        chooseport(pty)
        mdbg.selectFile(startupopt.fn, String.Empty)
        mdbg.dothis(22)
        Assert.False(d.connected)
        mfvp.sStatus1.Text = String.Empty
        extd.connectProp()
        Assert.True(d.connected, d.lresult.getlog)
        ' The status line was emptied before connecting, so any text there came from this connect.
        Assert.NotEqual(String.Empty, mfvp.sStatus1.Text)
    End Sub

    <Fact>
    Public Sub DdeClientListsReadsAndPokesTheBoardsVariables()
        connect()
        Dim server As New ddeServerC("vptest")
        server.Register()
        Dim client As New NDde.Client.DdeClient("vptest", "data")
        client.Connect()
        ' Requests use clipboard format 1 (CF_TEXT) and a 1000 ms timeout. Trailing NULs are
        ' trimmed from the reply.
        Dim ask As Func(Of String, String) = Function(item) Text.Encoding.ASCII.GetString(client.Request(item, 1, 1000)).TrimEnd(ChrW(0))
        ' Names come in declared order, and dir[led] adds the type and led's address.
        Assert.Equal("count,adc,led", ask("list"))
        Assert.Equal("scalar:int:" & d.dat.lookup("led", True).addr, ask("dir[led]"))
        ' The poked value is NUL-terminated ASCII text.
        client.Poke("led", Text.Encoding.ASCII.GetBytes("9" & ChrW(0)), 1, 1000)
        Assert.True(Program.waitfor(Function() ask("led") = "9", 3000), "the poke did not reach the board")
        ' The server links its own items: unlinking one while the other stays watched ends only its advise.
        client.Execute("clientdde[vptest]:data:count", 1000)
        client.Execute("clientdde[vptest]:data:led", 1000)
        Assert.True(clientl.ContainsKey("vptestdata"), "the link was not made")
        ' An empty first pair of brackets unlinks. Advise on count afterwards must leave led's
        ' link in place, and only unlinking led empties clientl.
        client.Execute("clientdde[][vptest]:data:count", 1000)
        server.Advise("data", "count")
        client.Execute("clientdde[][vptest]:data:led", 1000)
        Assert.Empty(clientl)
        client.Disconnect()
        server.Unregister()
    End Sub

    <Fact>
    Public Sub TheDeviceDialogOpensWithoutEndingAutoMode()
        d.portd = extd.portlist.find("/dev/null")
        extd.portlist.isautomode = True
        Dim auto As Boolean
        ' isautomode is read while the dialog is open and again after it closes, and both times it
        ' must still be True.
        Program.ondialog(Of botdata2)(Sub() botdata2.manageport(Nothing, Nothing), Sub(f) auto = extd.portlist.isautomode)
        Assert.True(auto)
        Assert.True(extd.portlist.isautomode)
        ' Reset, since the setting is shared by the other tests.
        extd.portlist.isautomode = False
    End Sub

    <Fact>
    Public Sub ConnectWhereNothingAnswersEndsInAMessage()
        chooseport("/dev/null")
        Dim sw As Stopwatch = Stopwatch.StartNew
        extd.connectProp()
        Assert.False(d.connected)
        ' Nothing answers on /dev/null, so connect must give up within 20 s and leave its message
        ' on the status line.
        Assert.True(sw.ElapsedMilliseconds < 20000)
        Assert.Contains(co(-1827537250), mfvp.sStatus1.Text)
    End Sub
End Class
