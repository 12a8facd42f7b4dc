' Runs a serial link to a target board: incoming bytes land in the shared buffer b and are decoded
' according to iomode, and outgoing command frames are queued in bout. onReceive is the port
' callback. In mode 1, processPoll looks for the 90,165 signature and hands the configuration
' block to parseConfig, which sets up the variable slots and the wire packet length. In mode 2,
' findPacket and bud use those to split the stream into packets and copy each slot's data by type.
' Bytes after a packet carry terminal characters or switch to mode 5, which collects a 32768-byte
' memory dump. doload and Read block in short sleeps until onReceive sets syncByte or findPacket
' sets hasV.
Imports System.Threading ' to sleep the program
Imports vpwidget

Public Class Conduit2C: Inherits ComlinkC
    ''' <summary>
    ''' Last frame clock seen by the scope readers; a change marks a new scope frame and resets
    ''' sameClkCount and frozenCount.
    ''' </summary>
    Dim lastClk As Integer
    Dim frozenCount As Integer
    Dim missedFrames As Integer
    Dim sameClkCount As Integer
    Dim pollCount As Integer
    ''' <summary>
    ''' Set once processPoll has found and stripped a 90,165 signature; cleared again after
    ''' parseConfig runs.
    ''' </summary>
    Dim inPayload As Boolean
    Dim headerCount As Integer
    ''' <summary>
    ''' Write position in bout; each send method appends its frame here, so several frames can be
    ''' queued and sent by one flush.
    ''' </summary>
    Dim outLen As Integer
    ''' <summary>
    ''' Number of bytes the configuration block used, from start to the end of the slot table.
    ''' </summary>
    Dim configLen As Integer
    Dim badWireCount As Integer
    Dim firstRun As Boolean = True
    ''' <summary>
    ''' decodeStream decodes one more batch whenever this differs from extd.paused.
    ''' </summary>
    Dim lastPaused As Integer 'previous paused state. 
    ''' <summary>
    ''' Last byte received in mode 6; doload waits for it to become 42.
    ''' </summary>
    Dim syncByte As Integer
    Public Overrides Function tostr() As String
        Return "conduit2"
    End Function
    ''' <summary>
    ''' Reads a 12-byte header (state word, status, propclk), six strings and an eight-entry slot
    ''' table, then sets up the variable slots. Returns False only for a rejected state or a bad
    ''' string length; a caught exception still returns True. Setting cfg at the end stops
    ''' processPoll from parsing again.
    ''' </summary>
    Private Function parseConfig(start As Integer, endPos As Integer) As Boolean
        Dim varCount, extraCount, offset, pos As Integer
        Dim lines As New List(Of String)
        Dim s As String
        Dim t As String
        Dim r As String
        Try
            Dim strLen, status, stateInfo, ioState, varType, varLen, packetLen, u, v As Integer

            stateInfo = BitConverter.ToInt32(b, pos)
            conduitstate = stateInfo And &HFF
            ' ORing with 1 accepts states 6 to 9 only: 6 Or 1 = 7 passes, while 5 Or 1 = 5 is
            ' rejected.
            If (conduitstate Or 1) <> 7 AndAlso (conduitstate Or 1) <> 9 Then
                vpwidget.globals.d.lresult.config = "not conduit state"
                Return False
            End If
            varCount = (stateInfo >> 8) And &HFF 'contains # of 4 variables packets
            ' extraCount is bits 16-23 of the same state word.
            extraCount = (stateInfo >> 16) And &HFF
            ' These lengths are cleared before the new configuration is read.
            extd.tv.len = 0
            myd.cfg.varlen = 0
            extd.qslen = 0
            extd.fzlen = 0
            status = BitConverter.ToInt32(b, pos + 4)
            extd.propclk = BitConverter.ToInt32(b, pos + 8)
            t = String.Format("fall: status={0} state={1} propclk={2}", status, conduitstate, extd.propclk, start, endPos)
            ' Appends the first 11 bytes from start to the trace line.
            For u = 0 To 10
                t = t & " " & b(start + u).ToString  'conduit dead signature
            Next
            trace(t)
            pos += 12

            t = vbCr & String.Format("runtime poll, stateinfo:{0} iomode:{1}", stateInfo, ioState)

            ' Each string is a 16-bit length followed by that many bytes, decoded as Windows-1252.
            ' A length of 5 advances pos by 7; lengths outside 0..1000 reject the block.
            For v = 0 To 5 '6 serial strings
                strLen = BitConverter.ToInt16(b, pos)
                If strLen < 0 Or strLen > 1000 Then Return False

                s = System.Text.Encoding.GetEncoding(1252).GetString(b, pos + 2, strLen)
                ' In mode 1 the first string is kept as one line; every other string is split on
                ' carriage returns into separate lines.
                If extd.mode = 1 AndAlso lines.Count = 0 Then
                    lines.Add(s)
                Else
                    For Each r In split(s, vbCr)
                        lines.Add(r)
                    Next
                End If
                t &= s  'acumulate complete packet
                pos += strLen + 2
            Next
            packetLen = 0 'wireline packet length
            ' The table has eight 4-byte entries, so pos advances 32 bytes. Only the first four
            ' entries are read, as a length and an offset (two Int16 values).
            For v = 0 To 7
                If v < 4 Then
                    ' Each slot type is a 3-bit field starting at bit 8; slot 2, for example, uses
                    ' bits 14-16.
                    varType = (stateInfo >> (v * 3 + 8)) And &H7
                    varLen = BitConverter.ToInt16(b, pos)
                    offset = BitConverter.ToInt16(b, pos + 2)
                    ' The sum of what init returns becomes wirePacketLen, which findPacket uses to
                    ' size each packet.
                    packetLen += myd.dat.array(v).init(offset, varLen, varType, ioState)
                    t &= vbCr & String.Format(" {0} off:{1} len:{2} type:{3}", v, offset, varLen, varType)
                    If varType = 0 Then extd.tv.extra = status
                End If
                pos += 4
            Next
            configLen = pos - start
            myd.cfg.wirePacketLen = packetLen
            cfg = lines.ToArray
        Catch ex As Exception
            ex = ex
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Mode 1 handler. count is ByRef: the value it is left with is the number of bytes kept at the
    ''' start of b for the next call.
    ''' </summary>
    Private Sub processPoll(ByRef count As Integer)
        Dim i, h As Integer
        Dim t As String
        Try
            vpwidget.globals.d.lresult.logm("protocol err: got " & count & " bytes ")
            bytesRcv += count
            If Not inPayload Then
                'we are looking for a payload
                If count < 2 Then Return
                Tracer("Avail:" & count, 0)
                Dim q, r As New System.Text.StringBuilder
                ' Scans for the 90,165 pair. q and r collect the printable characters and a
                ' decimal dump of the scanned bytes.
                For h = 0 To count - 2
                    If b(h) >= asc("0"c) And b(h) <= asc("z"c) Then q.Append(chr(b(h)))
                    r.Append(b(h).ToString & " ")
                    If b(h) = 90 AndAlso b(h + 1) = 165 Then ' till 5a payload signature
                        Tracer("payload head at " & h, 0)
                        inPayload = True
                        Exit For
                    End If
                Next
                t = q.ToString
                t = r.ToString
                ' With no signature, the loop ends at h = count-1. Only that last byte is kept,
                ' since it may be the 90 of a pair split across reads.
                If Not inPayload Then 'that means discard bytes and wait for next event
                    b(0) = b(h)
                    count = 1
                    Return
                End If
                headerCount += 1
                ' Moves the bytes after the signature to the front. A signature at h=3 in 10 bytes
                ' leaves count at 5.
                For i = 0 To count - 2 - h
                    b(i) = b(h + 2 + i) 'discard bytes up to break sig
                Next
                count -= h + 2 ' remove up to 5a a5
            End If
            ' Configuration is handled only once more than 20 bytes are buffered. A further 90,165
            ' is searched, and parseConfig runs only while cfg is Nothing.
            If count > 20 Then
                If b(0) = 90 And b(1) = 165 Then
                    'test and get rid of 5aa5
                    For i = 0 To count - 2
                        b(i) = b(i + 2) ' discard header sig
                    Next
                    count -= 2
                End If
                For h = 0 To count - 1
                    If b(h) = 90 AndAlso b(h + 1) = 165 AndAlso cfg Is Nothing Then
                        Tracer("conduit, new head at " & h & " length:" & count, 0)
                        parseConfig(h, count)
                        inPayload = False : pollCount = 10 ' poll till new config 
                        Return
                    End If
                Next h
                ' With no header found, a bad wire is counted and count is left unchanged, so the
                ' bytes stay buffered.
                Tracer("bad wire, no header signature found next=" & h, 0)
                badWireCount += 1
            End If

        Catch ex As Exception ' not enough data for wirepacketlength
        End Try
    End Sub
    ''' <summary>
    ''' Scans from pos for a 91,26 header. Returns True when less than a whole packet remains before
    ''' endPos, leaving pos where scanning stopped. Returns False with pos on the 26 byte when a
    ''' packet is ready. extra is set to one skip byte per full 1024 bytes of payload.
    ''' </summary>
    Private Function findPacket(ByRef pos As Integer, endPos As Integer, ByRef extra As Integer) As Boolean
        Dim i, dst, src, dataLen As Integer
        ' For example, wirePacketLen 2500 gives extra 2, dataLen 2502 and totalLen 2505;
        ' wirePacketLen 100 gives extra 0 and totalLen 103.
        extra = myd.cfg.wirePacketLen \ 1024
        dataLen = (myd.cfg.wirePacketLen + extra) 'len of varlist without checksum
        Dim totalLen As Integer = dataLen + 3 'len of total packet until next head could be
        Do
            If pos + totalLen >= endPos Then Return True
            If b(pos) = 91 AndAlso b(pos + 1) = 26 Then
                pos += 1
                ' Long packets carry a 26 byte after each 1024-byte block; the blocks are shifted
                ' down in place over those separators.
                If myd.cfg.wirePacketLen >= 1024 Then
                    src = pos + 1026
                    dst = pos + 1025
                    Do While b(src - 1) = 26
                        i = pos + dataLen - src
                        If i > 1024 Then
                            Buffer.BlockCopy(b, src, b, dst, 1024)
                            src += 1025
                            dst += 1024
                        ElseIf i > 0 Then
                            Buffer.BlockCopy(b, src, b, dst, i + 1)
                            src += i
                            Return False
                        Else
                            Return False
                        End If
                    Loop
                Else
                    ' A short packet is accepted when the byte after its payload is a trailer or
                    ' the next header. With wirePacketLen 100 and the header at p, byte p+102 is
                    ' checked.
                    If isPacketEnd(pos + myd.cfg.wirePacketLen + 1, endPos) Then Return False
                    ' Otherwise looks inside the packet span for a read reply (91,26, four value
                    ' bytes, 91,26). It sets newV and hasV for Read and resumes scanning after the
                    ' reply.
                    For i = pos - 1 To pos + myd.cfg.wirePacketLen - 8
                        If b(i) = 91 AndAlso b(i + 1) = 26 AndAlso b(i + 7) = 91 AndAlso b(i + 8) = 26 Then
                            newV = BitConverter.ToInt32(b, i + 2)
                            hasV = True
                            pos = i + 6
                            Exit For
                        End If
                    Next
                End If
            Else
                pos += 1
            End If
        Loop
    End Function
    ''' <summary>
    ''' True for 172 (memory dump), 165 (terminal character) or 91 (next header); positions past
    ''' endPos never count as an end.
    ''' </summary>
    Private Function isPacketEnd(pos As Integer, endPos As Integer) As Boolean
        If pos > endPos Then Return False
        Select Case b(pos)
            Case 172, 165, 91
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Decodes packets one after another and returns the index of the first byte not consumed,
    ''' which decodeStream uses to roll the leftover bytes. A caught exception returns 0, so nothing
    ''' is consumed.
    ''' </summary>
    Private Function bud(start As Integer, endPos As Integer) As Integer
        Dim extra As Integer = 0
        Try
            Dim idx, packetStart As Integer, ch As Byte
            Do
                If findPacket(start, endPos, extra) Then Return start

                packetStart = start
                ' Skips the 26 byte so start points at the first slot byte.
                start += 1
                updateidx()
                decodeN += 1
                ' Slots are decoded in order 0 to 7, each consuming bytes according to its type; a
                ' zero-length slot takes none.
                For idx = 0 To 7
                    With myd.dat.array(idx)
                        If .len <> 0 Then
                            Select Case .type
                                Case 0, 3 'text or Fifo
                                    copy(start, .Data, 0, .len)
                                    start += .len
                                Case 1 'spin style expandable vars
                                    readvars(start)
                                Case 2 'streamer
                                    If extd.mode = 1 Then readScope1(start, idx) Else readScope(start, idx)
                                Case 4
                                    readStack(start)
                                Case Else ' all other regular and debug vars into vars
                                    copy(start, .Data, 0, .len)
                                    ' The first 4 bytes of the slot also go into the vals row at
                                    ' byte nowintidx*4 + varlen + boffset*4; for example 10, 64
                                    ' and 3 give 40+64+12 = 116.
                                    copy(start, myd.dat.vals, (myd.dat.nowintidx * 4) + myd.cfg.varlen + (.boffset * 4), 4)

                                    start += .len
                            End Select
                        End If
                    End With
                Next idx
                'if protocol messes up we dont know about it. The whole conspt fails to resync!
                start += extra
                ' 165 carries one terminal character, which is echoed to the console and stored in
                ' a 5000-entry ring at termIdx.
                If b(start) = 165 Then
                    ch = b(start + 1)
                    Console.Write(chr(ch))
                    extd.terminalIn(extd.termIdx) = ch
                    extd.termIdx = (extd.termIdx + 1) Mod 5000
                    start += 2
                ElseIf b(start) = 172 Then ' to execute {cmd
                    mempos = 0 : memp = 0
                    iomode = 5
                    Return start + 2
                End If
                ' Tracks the longest decoded packet, trailer included.
                decodeMax = Math.Max(decodeMax, start - packetStart)
            Loop
        Catch ex As Exception
            ex = ex
        End Try

    End Function

    ''' <summary>
    ''' Reads a 24-byte record: 20 stack bytes and a 4-byte here address. addr advances 24 even when
    ''' an exception is caught.
    ''' </summary>
    Private Sub readStack(ByRef addr As Integer) ' inside a bud loop
        'this should set in all platforms the status of read mem etc.
        'stack(20) + here(4b) + all vars
        Dim hereAddr As Integer
        Try

            Buffer.BlockCopy(b, addr, extd.stack, 0, 20) ' read the stack! 20 bytes
            hereAddr = BitConverter.ToInt32(b, addr + 20)
            extd.here = hereAddr
            Dim n As Integer

            ' Finds the first zero entry from index 1; the entry before it is taken as the
            ' function. For 3,7,0 this gives n=2 and func=7; with no zero, func is stack(19).
            For n = 1 To 19
                If extd.stack(n) = 0 Then Exit For
            Next
            Dim func As Integer = extd.stack(n - 1)
            ' While spinrun is set, each sample adds 256 to that function's profile count.
            If extd.spinrun Then myd.cfg.functprofile(func) += 256
        Catch ex As Exception
            Tracer(ex.Message, 0)
        End Try
        addr += 24
    End Sub
    ''' <summary>
    ''' Mode 1 scope reader. It works only when qslen &gt; 0: the clock is at pos+32, and the 4
    ''' bytes at pos+40 go into the slot's value.
    ''' </summary>
    Private Sub readScope1(ByRef pos As Integer, idx As Integer)
        '5A A5 Var CL 3. 0x20}<var> trig <Var> <Data>}
        Const GUARDBAND = 32
        Const VARBAND = 36
        Const DATBAND = 40


        If extd.qslen > 0 Then 'uses scope header
            Dim clk As Integer = BitConverter.ToInt32(b, GUARDBAND + pos)
            If clk <> lastClk Then
                'new frame data did not get collected
                lastClk = clk
                sameClkCount = 0
                frozenCount = 0
                ' delay counts frames skipped before capture. In framesynq mode singleshot is set,
                ' so later frames are skipped while it stays set.
                If mpscope.delay > 0 Then
                    mpscope.delay -= 1
                ElseIf Not extd.singleshot Then
                    If extd.framegraph.tr.runMode = trigMode.framesynq Then extd.singleshot = True
                    mpscope.getframe(pos, b, clk)
                    ' The byte just past the scope record is passed to hwadjust.
                    Dim datum As Integer = b(pos + extd.qslen)
                    mpscope.psadc.hwadjust(datum) ' not the same trigger as the vars! Frozen 
                    extd.triggot = Environment.TickCount
                End If
            ElseIf sameClkCount > 10 Then
                'haven't seen a new trace, must have frozen
                frozenCount += 1
                sameClkCount = 0
            End If
            copy(pos + DATBAND, myd.dat.vals, myd.dat.nowintidx * 4 + myd.cfg.varlen + (myd.dat.array(idx).boffset * 4), 4)
            pos += extd.qslen
        End If
    End Sub
    ''' <summary>
    ''' The clock is read at pos+36. A new clock copies qslen-40 bytes from pos+44 into qsdata and
    ''' the value from pos+40; a repeated clock copies the value from pos+32. pos advances by qslen
    ''' in every case.
    ''' </summary>
    Private Sub readScope(ByRef pos As Integer, idx As Integer) ' vpe can be sending mix of always on vars and vars in scope
        Const GUARDBAND = 36
        Const VARBAND = 40
        Const DATBAND = 40
        If extd.qslen > 0 Then 'uses scope header
            Dim clk As Integer = BitConverter.ToInt32(b, GUARDBAND + pos)
            If clk <> lastClk Then
                'new frame data did not get collected
                lastClk = clk
                ' Here triggot counts new frames, whereas readScope1 stores a tick count in it.
                extd.triggot += 1
                sameClkCount = 0
                frozenCount = 0
                copy(pos + VARBAND + 4, extd.qsdata, 0, extd.qslen - DATBAND) 'saves the data in the qdata
                'copies the trigger waveform to the always on vars variable
                copy(pos + DATBAND, myd.dat.vals, myd.dat.nowintidx * 4 + myd.cfg.varlen + (myd.dat.array(idx).boffset * 4), 4)
                ' In framesynq mode with frametriggered set, the link is disconnected after the
                ' first new frame.
                If extd.frametriggered AndAlso extd.framegraph IsNot Nothing AndAlso extd.framegraph.tr.runMode = trigMode.framesynq Then extd.disconnectProp()
            Else
                ' unmodified, printing the same clk in a loop. target frozen.
                copy(pos + 32, myd.dat.vals, myd.dat.nowintidx * 4 + myd.cfg.varlen + (myd.dat.array(idx).boffset * 4), 4)
            End If
        ElseIf sameClkCount > 10 Then 'it means many values did go through out the scope
            'most likely the target lost trigger and waveform is frozen
            frozenCount += 1
            sameClkCount = 0
        End If
        pos += extd.qslen
    End Sub
    ''' <summary>
    ''' Mode 2 handler. It decodes from index 0 while unpaused, and once more when the pause state
    ''' changes; otherwise the input is dropped.
    ''' </summary>
    Private Sub decodeStream(ByRef count As Integer)
        Dim used As Integer, start As Integer
        Try
            If extd.paused = 0 OrElse extd.paused <> lastPaused Then
                If extd.paused <> lastPaused Then lastPaused = extd.paused

                ' we receive spinhead(here,varpts) + variables. posibly with checksum
                used = Math.Min(bud(start, count), count)
                packetMax = Math.Max(packetMax, count)
                packetn += 1
                ' For example, with count 300 and bud returning 250, the last 50 bytes move to the
                ' front and count becomes 50.
                Array.ConstrainedCopy(b, used, b, start, count - used) 'outstanding rx data is rolled over to the buffer start
                bytesRcv += used
                count -= used 'save the outstanding rx data for next time
            Else
                count = 0 'if the instrument is paused we flush the input buffer. Once paused Everything is discarded
            End If
        Catch ex As Exception : ex = ex
        End Try
    End Sub
    ''' <summary>
    ''' Receives count bytes in b. On return, count holds the bytes to keep at the front of b;
    ''' exceptions go to errTrace.
    ''' </summary>
    Private Sub onReceive(ByRef count As Integer) 'entry point for serial port
        Dim dummy As Integer
        Try
            Select Case iomode
                Case 6
                    'synqing the parameters
                    syncByte = b(count - 1)
                    Tracer("up to:" & count & " sequence# " & syncByte, 0)
                    count = 0

                Case 0 'wait state
                    count = 0
                    Tracer("dump", 0)
                Case 1 'default run state
                    processPoll(count)
                Case 2
                    decodeStream(count)
                Case 5 ' read memory from the board
                    Tracer("io5", 0)

                    ' The dump comes as 32 blocks of 1024 bytes, each followed by one skipped
                    ' byte. mempos and memp persist, so a dump can span several reads; a block is
                    ' copied only when more than 1024 bytes lie beyond memp.
                    For blk As Integer = mempos To 31
                        If count - memp > 1024 Then
                            Buffer.BlockCopy(b, memp, extd.allmem, mempos * 1024, 1024)
                            memp += 1025
                            mempos += 1
                        End If
                    Next
                    ' All 32768 bytes are in. Streaming resumes with the bytes after the dump, and
                    ' newmem tells the reader.
                    If mempos = 32 Then
                        Array.ConstrainedCopy(b, memp, b, 0, count - memp) : count -= memp
                        iomode = 2 'resume data collection. We should somehow check if there are many events filling the mem
                        extd.newmem = True
                    End If
                Case 4
                    Tracer("io4", 0)
                    dummy = dummy
                Case Else : Throw New Exception("conduit2 unknown mode " & iomode)
            End Select
        Catch ex As Exception
            extd.errTrace(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues an 8-byte frame (0, 0, 170, 10, 1, 0, char, 20) at outLen. It is sent only when
    ''' doflush is set; the character is also recorded in terminalinput.
    ''' </summary>
    Public Overrides Sub Sendterm(sI As Byte, Optional doflush As Boolean = False)
        bout(outLen) = 0
        bout(outLen + 1) = 0
        bout(outLen + 2) = 170
        bout(outLen + 3) = 10 'prompt, 0, 1 = static buffer offset
        bout(outLen + 4) = 1
        bout(outLen + 5) = 0
        bout(outLen + 6) = sI
        bout(outLen + 7) = 20
        outLen += 8
#If CONFIG = "vperf" Then
        ' With ts set, characters are held in termbytes and not recorded. Afterwards, the value
        ' recorded in terminalinput is the oldest queued character.
        If extd.ts Then
            extd.termbytes.Add(sI) : Return
        ElseIf extd.termbytes.Count > 0 Then
            extd.termbytes.Add(sI)
            sI = extd.termbytes(0) : extd.termbytes.RemoveAt(0)

        End If
#End If
        If doflush Then myd.com._port.flush(bout, outLen)
        extd.terminalinput.Add(sI)
    End Sub
    ''' <summary>
    ''' Queues a 5-byte frame (0, 0, 170, command, 20).
    ''' </summary>
    Public Overrides Sub Sendcmd(sI As Byte, Optional doflush As Boolean = False)
        bout(outLen) = 0
        bout(outLen + 1) = 0
        bout(outLen + 2) = 170
        bout(outLen + 3) = sI
        bout(outLen + 4) = 20
        outLen += 5
        If doflush Then _port.flush(bout, outLen)
    End Sub
    Private Sub putByte(c As Byte)
        bout(outLen) = c
        outLen += 1
    End Sub
    ''' <summary>
    ''' Blocking upload. Mode 6 makes onReceive keep only the last byte. It waits up to 50×20 ms for
    ''' 42 after command 1, then sends '#', 165, 90, the size low byte first and the image. It then
    ''' waits up to 200×20 ms for 42 and finishes with mode 0 and "#!". A nonzero stresult also ends
    ''' each wait.
    ''' </summary>
    Public Overrides Function doload(bi() As Byte, dest As Integer) As Boolean

        Tracer("start load", 0)
        iomode = 6 'skip any rx processing until the target answers
        Const maxsynqa As Integer = 10 'should work at first
        Const max1 As Integer = 50
        Const max2 As Integer = 200
        Dim size As Integer, i As Integer, tries As Integer
        Tracer("request iomode=6", 0)
        syncByte = 0
        Sendcmd(1, True) 'request to target halt and transfer mode iostate=6.
        tries = 0
        Do
            Thread.Sleep(20)
            tries += 1
        Loop While Not (syncByte = 42) And extd.stresult = 0 And tries < max1
        If tries = max1 Then
            Tracer("failed to get iostate 6", 1)
            myd.lresult.load = " No target PING response."
            Return False
        End If
        Tracer("got iomode=" & tries, 0)

        size = bi.Length

        putByte(35) '#
        putByte(165) '0xa5
        putByte(90) '0x5a
        putByte(CByte(size And 255))
        putByte(CByte(size >> 8))
        For i = 0 To size - 1
            putByte(bi(i))
        Next
        myd.com._port.flush(bout, outLen)
        ' Cleared so the second wait needs a fresh 42.
        syncByte = 0
        tries = 0
        Do While Not (syncByte = 42) And extd.stresult = 0 And tries < max2
            Thread.Sleep(20)
            tries += 1
        Loop
        If tries = max2 Then
            myd.lresult.load = " Failed to receive sychronization byte. "
            Return False
        End If
        Tracer("final count:" & tries, 0)
        iomode = 0 ' do io only in idle periods  . dump io and don't do symbol application
        putByte(35) '#
        putByte(33) '!
        myd.com._port.flush(bout, outLen)
        Tracer("sync state:" & syncByte, 0)
        Return True
    End Function
    ''' <summary>
    ''' Sends a 6-byte frame (0, 0, 170, 12 and the low two address bytes), then waits 3×10 ms for
    ''' findPacket to set hasV, for up to three attempts. hasV is cleared before each send so an
    ''' earlier reply is not taken.
    ''' </summary>
    Public Overrides Function Read(addr As Integer, ByRef res As Integer) As Boolean
        Dim addrBytes(4) As Byte ',w 5aa5 0C addrlow addrhigh 00 00 00 0d
        addrBytes = BitConverter.GetBytes(addr)
        For try1 As Integer = 0 To 2
            bout(outLen) = 0
            bout(outLen + 1) = 0
            bout(outLen + 2) = 170
            bout(outLen + 3) = 12
            bout(outLen + 4) = addrBytes(0)
            bout(outLen + 5) = addrBytes(1)
            outLen += 6
            hasV = False : newV = -1
            myd.com._port.flush(bout, outLen)
            For try2 As Integer = 0 To 2
                If hasV Then
                    trace(String.Format("got value:{0} from r:{1} try:{2} wait:{3}", newV, addr, try1, try2))
                    res = newV
                    Return True
                End If
                Thread.Sleep(10)
            Next
        Next
        trace("no 0d back?" & addr)
        Return False

    End Function
    ''' <summary>
    ''' Queues an 11-byte frame: 0, 0, 170, 11, two address bytes, four value bytes low first, and
    ''' 20. A value of 300 gives 44, 1, 0, 0.
    ''' </summary>
    Public Overrides Sub Send(bp As Integer, sI As Integer, Optional doflush As Boolean = False)
        Dim addrBytes(4) As Byte, valBytes(4) As Byte

        valBytes = BitConverter.GetBytes(sI)
        addrBytes = BitConverter.GetBytes(bp)
        bout(outLen) = 0
        bout(outLen + 1) = 0
        bout(outLen + 2) = 170
        bout(outLen + 3) = 11
        bout(outLen + 4) = addrBytes(0)
        bout(outLen + 5) = addrBytes(1)
        bout(outLen + 6) = valBytes(0)
        bout(outLen + 7) = valBytes(1)
        bout(outLen + 8) = valBytes(2)
        bout(outLen + 9) = valBytes(3)
        bout(outLen + 10) = 20

        outLen += 11
        If doflush Then myd.com._port.flush(bout, outLen)
    End Sub
    ''' <summary>
    ''' The baud rate is the lesser of custom maxbaud (2,000,000 by default) and the port baud. The
    ''' first 10001 bytes of b are cleared, and b is passed as the receive buffer together with
    ''' onReceive and doerr.
    ''' </summary>
    Public Overrides Sub InitStream()
        If myd.custom Is Nothing Then
            myd.custom = New customC.nodeC("conduit2smp")
            myd.custom.maxbaud = 2000000
        End If

        extd.ts = False
        inPayload = False
        ' Frames queued while no port was open (a value edited before Connect) belong to no link.
        outLen = 0
        For cnt As Integer = 0 To 10000
            b(cnt) = 0
        Next
        myd.com._port.OpenStream(New portc.iod(AddressOf onReceive), New portc.iod(AddressOf doerr), Math.Min(myd.custom.maxbaud, myd.portd.portbaud), b)

    End Sub

    ''' <summary>
    ''' connected is cleared first. In mode 1 with channels, 0 is written to variable pno at varptr
    ''' + boffset*4 and flushed before the port closes; errors are ignored.
    ''' </summary>
    Public Overrides Sub [Close]()
        myd.connected = False
        Try
            If extd.mode = 1 AndAlso myd.dat.ch.Count > 0 Then
                extd.send(myd.cfg.varptr + (myd.dat.lookup("pno", True).boffset << 2), 0, True) ' change the endpoint. 
            End If
            If _port IsNot Nothing Then _port.close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same signature as parseConfig.
    ''' </summary>
    Protected Delegate Function doFunc(pStart As Integer, pend As Integer) As Boolean

End Class
