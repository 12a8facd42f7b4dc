Imports System.Threading

Namespace Global.vpwidget
    ''' <summary>
    ''' The link to a device over its port: opening, waiting for the device's configuration,
    ''' and the frames each device kind overrides.
    ''' </summary>
    Public Class ComlinkC
        Public myd As compilerC
        Public _port As portc
        ''' <summary>
        ''' Receive buffer, big enough for a memory dump of 32 blocks of 1025 bytes.
        ''' </summary>
        Public b(40000) As Byte
        ''' <summary>
        ''' Frames queued for the device, big enough for a whole image.
        ''' </summary>
        Public bout(70000) As Byte
        ''' <summary>
        ''' The configuration lines the device sent, Nothing until they arrive.
        ''' </summary>
        Public cfg() As String
        Public conduitstate As Integer
        ''' <summary>
        ''' What received bytes are taken as: 0 dropped, 1 configuration, 2 data, 5 memory dump,
        ''' 6 load synchronisation.
        ''' </summary>
        Public iomode As Integer
        Public bytesRcv, decodeN, decodeMax, packetMax, packetn As Integer
        Public newV As Integer
        Public hasV As Boolean
        Public mempos, memp As Integer
        Public topen As Boolean
        Public errors As Integer
        Private statT As Integer = Environment.TickCount
        Private statN As Integer
        Private rateT As Integer = Environment.TickCount
        Private rateN As Integer

        ' The terminal ring and run flag are the program's own.
        Public Property terminalIn As Byte()
            Get
                Return extd.terminalIn
            End Get
            Set(ByVal value As Byte())
                extd.terminalIn = value
            End Set
        End Property
        Public Property termIdx As Integer
            Get
                Return extd.termIdx
            End Get
            Set(ByVal value As Integer)
                extd.termIdx = value
            End Set
        End Property
        Public ReadOnly Property running As Boolean
            Get
                Return extd.running
            End Get
        End Property

        Public Overridable Function tostr() As String
            Return "link"
        End Function
        ''' <summary>
        ''' Opens the port of p at its rate; a port that cannot be opened gives False.
        ''' </summary>
        Public Function open(ByVal p As portd) As Boolean
            Close()
            Try
                _port = New portc(p.port, p.portbaud)
                Return True
            Catch ex As Exception
                myd.lresult.logm("cannot open " & p.port & ": " & ex.Message)
                _port = Nothing
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Starts the stream and waits for the device's configuration. On success the program
        ''' applies it and switches the stream to data.
        ''' </summary>
        Public Function connect() As Boolean
            If _port Is Nothing OrElse Not _port.isopen Then Return False
            cfg = Nothing
            iomode = 1
            InitStream()
            If Not havecfg() Then
                myd.lresult.connectid = 0
                Return False
            End If
            myd.lresult.connectid = 1
            myd.connected = True
            Return True
        End Function
        ''' <summary>
        ''' Waits up to 3 s for the configuration, polling every 50 ms; an abort ends it.
        ''' </summary>
        Public Overridable Function havecfg() As Boolean
            For i As Integer = 0 To 60
                If cfg IsNot Nothing Then Return True
                If extd.stresult > 0 Then Return False
                Thread.Sleep(50)
            Next
            myd.lresult.config = "no configuration from " & myd.portd.name
            Return cfg IsNot Nothing
        End Function
        ''' <summary>
        ''' Resets the counters of the data stream.
        ''' </summary>
        Public Sub initdata()
            bytesRcv = 0 : decodeN = 0 : decodeMax = 0 : packetMax = 0 : packetn = 0
            statT = Environment.TickCount : statN = 0 : rateT = statT : rateN = 0
        End Sub
        ''' <summary>
        ''' Drops received bytes that no handler has taken yet.
        ''' </summary>
        Public Sub Flush()
            If _port IsNot Nothing Then _port.discardinbuffer()
        End Sub
        ''' <summary>
        ''' Stops taking data before the link is closed.
        ''' </summary>
        Public Sub pause()
            iomode = 0
        End Sub
        ''' <summary>
        ''' The stream's counters as text; reset asks to count afresh from now.
        ''' </summary>
        Public Function getIOStats(ByVal reset As Boolean) As String
            Dim ms As Integer = Math.Max(1, Environment.TickCount - statT)
            Dim s As String = String.Format("{0}: {1} bytes, {2} packets ({3:0.0}/s), longest {4}, errors {5}", tostr(), bytesRcv, decodeN, (decodeN - statN) * 1000.0 / ms, decodeMax, errors)
            If reset Then statT = Environment.TickCount : statN = decodeN
            Return s
        End Function
        ' The frames each link kind has; a link without one of them ignores it.
        Public Overridable Sub Send(ByVal bp As Integer, ByVal sI As Integer, Optional ByVal doflush As Boolean = False)
        End Sub
        Public Overridable Sub Sendcmd(ByVal sI As Byte, Optional ByVal doflush As Boolean = False)
        End Sub
        Public Overridable Sub Sendterm(ByVal sI As Byte, Optional ByVal doflush As Boolean = False)
        End Sub
        Public Overridable Function doload(ByVal bi() As Byte, ByVal dest As Integer) As Boolean
            Return False
        End Function
        Public Overridable Function Read(ByVal addr As Integer, ByRef res As Integer) As Boolean
            Return False
        End Function
        Public Overridable Sub InitStream()
        End Sub
        Public Overridable Sub Close()
            myd.connected = False
            If _port IsNot Nothing Then _port.close()
        End Sub

        ''' <summary>
        ''' Starts the next sample row. Each second of a stream that counts its packets (decodeN)
        ''' sets the sample time from the packets of that second; a longer gap (a pause) sets none.
        ''' </summary>
        Protected Sub updateidx()
            myd.dat.nextrow()
            Dim ms As Integer = Environment.TickCount - rateT
            If ms < 1000 Then Return
            If ms < 2000 And decodeN > rateN Then extd.timeSample = ms / 1000.0 / (decodeN - rateN)
            rateT += ms : rateN = decodeN
        End Sub
        ''' <summary>
        ''' Copies the variable block from the buffer into the sample row.
        ''' </summary>
        Protected Sub readvars(ByRef pos As Integer)
            copy(pos, myd.dat.vals, myd.dat.nowintidx * 4, myd.cfg.varlen)
            pos += myd.cfg.varlen
        End Sub
        ''' <summary>
        ''' Copies n bytes of the receive buffer from src into dst at byte offset off.
        ''' </summary>
        Protected Sub copy(ByVal src As Integer, ByVal dst As Array, ByVal off As Integer, ByVal n As Integer)
            If n <= 0 Then Return
            Buffer.BlockCopy(b, src, dst, off, n)
        End Sub
        ''' <summary>
        ''' The port failed: the link is marked down and the bytes are dropped.
        ''' </summary>
        Protected Sub doerr(ByRef count As Integer)
            errors += 1
            myd.connected = False
            count = 0
        End Sub
    End Class
End Namespace
