''' <summary>
''' The rules the jobs rest on: the settings store, the trace ring, numbers with units and the
''' device configuration.
''' </summary>
Public Class CoreTests
    ''' <summary>
    ''' Runs before every test, since xUnit builds a new instance of the class for each one.
    ''' </summary>
    Public Sub New()
        Program.init()
    End Sub

    <Fact>
    Public Sub SettingsStoreKeepsPairsAndRemovesByPrefix()
        ' The store is cleared with an empty prefix first, so the checks below do not depend on
        ' pairs left by earlier tests.
        clearEtc(String.Empty)
        setETC("NxtSensors", "TOUCH")
        ' The two keys differ only in case, and the read of "NXTSENSORS" expects LIGHT, so the
        ' second set replaces the first rather than adding a pair.
        setETC("nxtsensors", "LIGHT")
        setETC("nxtport", "2")
        setETC("port", "COM3")
        Assert.Equal("LIGHT", getETC("NXTSENSORS"))
        ' The prefix "nxt" removes both nxt keys whatever their case, while "port" is kept. A
        ' removed key then reads as the empty string.
        clearEtc("nxt")
        Assert.Equal(String.Empty, getETC("nxtport"))
        Assert.Equal(String.Empty, getETC("nxtsensors"))
        Assert.Equal("COM3", getETC("port"))
        ' Setting "fast" twice must not need two clears: the single setflag False below turns it
        ' off, and "slow" stays set.
        setflag("fast", True) : setflag("fast", True) : setflag("slow", True)
        Assert.True(getflag("fast"))
        setflag("fast", False)
        Assert.False(getflag("fast"))
        Assert.True(getflag("slow"))
    End Sub

    <Fact>
    Public Sub TraceRingGivesEachEntryOnceOldestFirst()
        ' Reading the trace once first takes out what earlier code left, because each entry is
        ' given out only once.
        getTrace()
        For i As Integer = 1 To 150
            Tracer("t" & i, 0)
        Next
        ' Both CRLF and LF are accepted as line ends.
        Dim lines() As String = getTrace().Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
        ' Only lines ending in t and a number count, whatever text comes before them after a
        ' space.
        Dim ts As List(Of String) = lines.Where(Function(l) Text.RegularExpressions.Regex.IsMatch(l, "(^|\s)t\d+$")).ToList
        ' 150 entries go in and 101 come back: the ring keeps the newest 101, so 150 - 101 + 1
        ' gives t50 first and t150 last.
        Assert.Equal(101, ts.Count)
        Assert.EndsWith("t50", ts(0))
        Assert.Equal("t150", ts(100))
        Assert.Equal(ts.Count, ts.Distinct.Count)
    End Sub

    <Fact>
    Public Sub NumbersWithUnitPrefixesReadBack()
        ' 0.0047 is 4.7 times 10^-3, so the prefix is m; the format puts the number then the
        ' prefix, and zero gives "N/a".
        Assert.Equal("4.7m", extd.sciString(0.0047, "{0}{1}"))
        Assert.Equal("N/a", extd.sciString(0, "{0}{1}"))
        ' unsci reverses this: "4.7m" gives 0.0047 and "2.2k" gives 2200, compared to 9 and 6
        ' decimal places.
        Assert.Equal(0.0047, extd.unsci("4.7m"), 9)
        Assert.Equal(2200.0, extd.unsci("2.2k"), 6)
        ' A leading & reads hex and % reads binary, so &FF is 255 and %101 is 5; "On" reads as 1.
        Assert.Equal(255.0, extd.str2val("&FF"))
        Assert.Equal(5.0, extd.str2val("%101"))
        Assert.Equal(1.0, extd.str2val("On"))
        ' The digits are grouped in fours counted from the right, so "101101" splits into "10" and
        ' "1101".
        Assert.Equal("10" & s28 & "1101", spacer("101101"))
        Dim off As Integer
        ' 2.5 is scaled to 5 with off set to 2, and 1.5 to 2.
        Assert.Equal(5.0, extd.niceScale(2.5, off), 9)
        Assert.Equal(2, off)
        Assert.Equal(2.0, extd.niceScale(1.5, off), 9)
    End Sub

    <Fact>
    Public Sub ConfigurationDefinesChannelsAndWritesBack()
        Dim dev As New PropellerC
        dev.dat = New datac(dev)
        ' Variables are laid out from this address: count takes 256, so volts, the second, is
        ' expected at 260, four bytes on.
        dev.cfg.varptr = 256
        dev.cfg.process(dev, {"vars:count,volts(unit=V,scale=1000,min=0,max=5),flags(base=2)", "startview:main"})
        Assert.Equal(3, dev.dat.numCh)
        With dev.dat.lookup("VOLTS", True)
            Assert.Equal(260, .addr)
            Assert.Equal("V", .unit)
            ' With scale=1000, div turns the raw 2500 into 2500 / 1000 = 2.5.
            Assert.Equal(2.5, .div(2500))
            Assert.Equal(5.0, .maxv)
        End With
        ' An unknown name gives -1 from lookupInt, but lookup with True throws.
        Assert.Equal(-1, dev.dat.lookupInt("nope"))
        Assert.Throws(Of vpwidget.globals.vpex)(Function() dev.dat.lookup("nope", True))
        Dim again As New PropellerC
        again.dat = New datac(again)
        ' The text getcfgtext writes, split at CRLF, is read into a fresh device, which must get
        ' back the third channel with its base.
        again.cfg.process(again, dev.cfg.getcfgtext(dev, String.Empty, Nothing, String.Empty).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries))
        Assert.Equal("flags", again.dat.ch(2).name)
        Assert.Equal(2, again.dat.ch(2).base)
        ' A line with no key is rejected with vpcfgex.
        Assert.Throws(Of vpcfgex)(Sub() again.cfg.process(again, {"no key here"}))
    End Sub

    <Fact>
    Public Sub UploadPostsEachFieldAsItsOwnPair()
        ' Port 0 lets the system pick a free port, read back from LocalEndpoint when the URL is
        ' built.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim body As String = Nothing
        ' The one-shot server reads headers up to the blank line, then exactly Content-Length
        ' characters of body.
        Dim srv As Threading.Tasks.Task = Threading.Tasks.Task.Run(
            Sub()
                Using c As Net.Sockets.TcpClient = l.AcceptTcpClient(), s As IO.Stream = c.GetStream()
                    Dim r As New IO.StreamReader(s, Text.Encoding.ASCII)
                    Dim n As Integer, h As String = r.ReadLine()
                    While h <> String.Empty
                        ' 15 is the length of "content-length:"; CInt accepts the space that
                        ' follows it.
                        If h.ToLower.StartsWith("content-length:") Then n = CInt(h.Substring(15))
                        h = r.ReadLine()
                    End While
                    ' b(n - 1) gives n characters, one for each byte of the body.
                    Dim b(n - 1) As Char
                    r.ReadBlock(b, 0, n)
                    body = New String(b)
                    ' The length and Connection: close let the client end its read after "ok".
                    Dim ok() As Byte = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 2" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & "ok")
                    s.Write(ok, 0, ok.Length)
                End Using
            End Sub)
        Dim reply As String = upload(New Dictionary(Of String, String) From {{"name", "a b"}, {"code", "12"}}, "http://127.0.0.1:" & CType(l.LocalEndpoint, Net.IPEndPoint).Port & "/")
        ' Waiting for the server makes sure body is set before it is checked.
        srv.Wait(5000)
        l.Stop()
        Assert.Equal("ok", reply)
        ' The pairs are form-encoded in the dictionary's order: the space becomes +, and the pairs
        ' are joined with &.
        Assert.Equal("name=a+b&code=12", body)
    End Sub
End Class
