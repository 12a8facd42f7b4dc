' Serial link that collects incoming bytes in the buffer b, learns a comma-separated configuration
' line, then parses comma-separated data lines into myd.dat.vals. InitStream opens the port with
' ti as the receive handler and sends a first byte. havecfg then polls for about a second until ti
' has accepted a config line. Outside iomode 1, a batch holding a CR-terminated line makes ti
' answer the device, first sending any two-byte command that Send queued. The di flag and the _sCF
' and _tmr fields carry this state from one receive call to the next.
Imports System.IO.Ports
Imports System.Threading.Thread
Imports System.Text


Imports vpwidget

Public Class bs2C
    Inherits ComlinkC

    Private clnt As Integer
    Private di As Boolean
    ''' <summary>
    ''' Last config line seen; a line goes into cfg only if it equals this, so the device must send
    ''' the same line twice in a row.
    ''' </summary>
    Private _sCF As String
    Private _tmr As Int32
    Public Overrides Function tostr() As String
        Return "bs2C"
    End Function

    Public Overrides Function havecfg() As Boolean

        Dim a As Int32
        Dim tot As Int32

        tot = 500

        _sCF = String.Empty

        ' tot \ 150 is 3, so the loop makes 4 passes of 250 ms each, about one second, and stops
        ' early on a positive extd.stresult.
        For a = 0 To tot \ 150
            Threading.Thread.Sleep(250)
            If extd.stresult > 0 Then
                Return False
            End If

            If cfg IsNot Nothing Then Return True
        Next
        Tracer("Port not CF and Terminal enabled", 0)
        Return False
    End Function


    ''' <summary>
    ''' Only queues the command: bp = 8 stores 97 + 2 = 99 in the first byte and sI in the second,
    ''' and ti sends both after the next CR-terminated line.
    ''' </summary>
    Public Overrides Sub Send(ByVal bp As Int32, ByVal sI As Int32, Optional ByVal doflush As Boolean = False)

        bout(0) = CByte(97 + bp \ 4)
        bout(1) = sI

        di = True

    End Sub

    Public Overrides Sub Close()
        If _port IsNot Nothing Then _port.close()

        d.connected = False
    End Sub
    Protected Sub FlushIn()
        Try
            myd.com._port.discardinbuffer()
        Catch e As Exception

        End Try

    End Sub
    Public Overrides Sub InitStream()
        extd.ts = True
        _port.OpenStream(New portc.iod(AddressOf Me.ti), New portc.iod(AddressOf Me.doerr), 38400, b)
        ' Clearing cfg makes ti parse config lines again and makes havecfg wait for a fresh one.
        cfg = Nothing
        ti()
    End Sub

    Private Sub ti()
        Dim byt(1) As Byte
        byt(0) = 1
        _port.write(byt, 0, 1)
    End Sub
    ''' <summary>
    ''' c is the number of valid bytes in b; on return it is the length of any unfinished trailing
    ''' line, which has been moved to the front of b for the next call.
    ''' </summary>
    Private Sub ti(ByRef c As Int32)
        Dim i As Int32
        Dim cf As System.Text.UTF8Encoding
        Dim a As Boolean
        Dim p0 As Int32
        Dim s As String
        Dim si As Int32

        Dim byt() As Byte
        ' While extd.paused keeps the same nonzero value between calls, the device gets byte 2 and
        ' all buffered input is dropped.
        If iomode <> 1 AndAlso extd.paused <> 0 AndAlso extd.paused = _tmr Then
            ReDim byt(2)
            byt(0) = 2
            _port.write(byt, 0, 1)
            c = 0
            Return
        End If
        _tmr = extd.paused
        Try
            For i = 0 To c - 1


                Select Case b(i)
                    Case 0, 1, 2

                        p0 = i + 1
                    Case 10
                        If cfg Is Nothing Then
                            cf = New System.Text.UTF8Encoding
                            s = cf.GetString(b, p0, i - p0)

                            d.lresult.cfgb += (i - p0)
                            With myd.cfg
                                ' Each config line, whether accepted or not, resets the sampling
                                ' state and empties the eight data arrays.
                                .varptr = 0
                                extd.propclk = 1
                                .wirePacketLen = 8
                                conduitstate = 7

                                .varlen = -1
                                extd.samplehz = 1
                                extd.timeSample = 1
                                extd.qslen = 0
                                extd.tv.len = 0
                                For si = 0 To 7
                                    d.dat.array(si).len = 0
                                Next

                                ' s is compared before _sCF is overwritten, so the first copy of a
                                ' line only primes _sCF.
                                If s = _sCF Then cfg = split(s, ",")
                                _sCF = s

                                extd.cfgcurrent = Nothing
                            End With

                        End If
                        p0 = i + 1
                    Case 13
                        If d.dat.intspacket > 0 Then
                            Dim toks As String()
                            Dim cu As New UTF8Encoding
                            s = cu.GetString(b, p0, i - p0)

                            updateidx()


                            packetn += 1

                            toks = s.Split(",")

                            ' Fields past the packet's slots are dropped.
                            For si = 0 To Math.Min(toks.Length, d.dat.intspacket) - 1
                                myd.dat.vals(myd.dat.nowintidx + si) = vali(toks(si))
                            Next
                            ' The packet's last slot is always overwritten with extd.endms: with
                            ' intspacket 3 and the line "5,6,7" the slots get 5, 6 and then endms
                            ' instead of 7.
                            myd.dat.vals(myd.dat.nowintidx + d.dat.intspacket - 1) = extd.endms
                        End If
                        p0 = i + 1

                        a = True
                End Select

            Next
            With (_port)
                ' In iomode 1 the device is prompted with byte 1 after every call; otherwise the
                ' reply, with the queued command 50 ms apart, goes out only when a CR was seen.
                If iomode = 1 Then
                    ti()
                ElseIf a Then

                    If di Then

                        .write(bout, 0, 1)

                        System.Threading.Thread.Sleep(50)

                        .write(bout, 1, 1)
                        di = False
                    End If
                    Dim p(2) As Byte
                    p(0) = 2
                    .write(p, 0, 1)
                End If

            End With
            If (p0 > c) Then p0 = c
            ' With c = 10 and the last terminator at index 6, p0 is 7, so 3 bytes move to the
            ' front and c becomes 3. If an exception is thrown, c keeps its value.
            Buffer.BlockCopy(b, p0, b, 0, c - p0)

            c -= p0
        Catch e As Exception

        End Try


    End Sub


End Class
