' Sends an Intel HEX (.eep) or raw binary image to the board through its bootloader. doup takes or
' asks for a file and runs doUp2 under a progress dialog, and the outcome is left in msg. getchunk
' packs HEX records into a 256-byte page, and getpage hands length, base and check value to the
' board and waits for its answer. All state is kept in shared fields between calls.
Imports vpwidget, vpwidget.globals, System.Windows.Forms
Public Class arrayupload
    Shared array() As Byte, rdata As Byte()
    Shared address, rectype, chunksum, tot, extadd, chunklen, pageno, linecount, total As Integer
    Public Shared f, msg As String
    ''' <summary>
    ''' "7" gives 7; "B" and "b" give 11.
    ''' </summary>
    Private Shared Function c2h(ByVal a As Byte) As Integer
        Select Case a
            Case Is < 59
                Return a - Asc("0"c)
            Case Is < 71
                Return a - Asc("A"c) + 10
            Case Is < 103
                Return a - Asc("a"c) + 10
        End Select
    End Function
    ''' <summary>
    ''' Collects consecutive records that fit a 256-byte window at extadd, which is the first
    ''' record's address with its low byte cleared. It returns True at an end-of-file record. At a
    ''' record outside the window it returns False without consuming it, so the next call starts
    ''' there. chunklen is the highest offset written.
    ''' </summary>
    Shared Function getchunk() As Boolean
        chunklen = 0
        chunksum = 0
        Do
            If rdata(linecount) <> asc(":") Then
                Throw New Exception("Hex parse-systax: " & linecount)
            End If
            ' Layout: length at offsets 1-2, address 3-6, type digit 8, data from 9, then the
            ' checksum.
            rectype = c2h(rdata(linecount + 8))
            If rectype = 1 Then Return True
            Dim hl As Integer = (c2h(rdata(linecount + 1)) << 4) + c2h(rdata(linecount + 2))
            Dim ad As Integer = (c2h(rdata(linecount + 3)) << 12) + (c2h(rdata(linecount + 4)) << 8) + (c2h(rdata(linecount + 5)) << 4) + c2h(rdata(linecount + 6))
            If chunklen = 0 Then
                extadd = (ad >> 8) << 8
                For j As Integer = 0 To &HFF
                    array(j) = 0
                Next
            End If
            If hl > &HFF Then
                Throw New Exception("Line too big at: " & linecount)
            End If
            Dim joffset As Integer = ad - extadd
            ' A 16-byte record at 1F0 hex fits a window at 100 hex, ending exactly at 200 hex.
            If ad < extadd Or (ad + hl - &H100) > extadd Then Return False
            tot = 0
            For j As Integer = 0 To hl - 1
                array(joffset + j) = (c2h(rdata(linecount + 2 * j + 9)) << 4) + c2h(rdata(linecount + 2 * j + 10))
                tot += array(joffset + j)
            Next
            chunksum += tot

            tot += (ad >> 8) + (ad And 255) + hl
            ' Two's complement of the low byte: a sum of 2E0 hex needs 20 hex.
            tot = (&H100 - (tot And 255)) And 255
            Dim ch As Integer = (c2h(rdata(linecount + 9 + hl * 2)) << 4) + c2h(rdata(linecount + 10 + hl * 2))
            If tot <> ch Then
                Throw New Exception("check-sum in hex file line: " & linecount)
            End If
            chunklen = Math.Max(chunklen, joffset + hl)
            ' Skips 11 header and checksum characters plus a two-character line ending, which
            ' every record must have.
            linecount += (hl * 2 + 13)
        Loop
    End Function
    ''' <summary>
    ''' Writes the check value and extadd below address, and waits about a second for extadd to be
    ''' echoed. It then writes chunklen and polls for the result. -1 accepts and resets the retry
    ''' count, and below -2 throws. Anything else waits 100 ms and returns False, and the 22nd
    ''' consecutive failure throws.
    ''' </summary>
    Private Shared Function getpage(ByVal bytesReturned As Integer) As Boolean
        extd.send(address - 12, bytesReturned, False)
        extd.send(address - 8, extadd, True)
        If extd.stresult > 0 Then
            Throw New Exception("Cant write to board....")
        End If
        Dim tries As Integer
        For tries = 0 To 100
            Threading.Thread.Sleep(10)
            If d.dat.ch(d.dat.ch.Count - 2).getint() = extadd Then Exit For
        Next
        ' A completed For loop leaves tries at 101.
        If tries > 100 Then
            Throw New Exception("cant write block to target.")
        End If
        extd.send(address - 4, chunklen, True)

        Dim d1rw As Integer = 1 'target boot loator return codes always to -1 - so start with something else.
        For i As Integer = 0 To 100
            Threading.Thread.Sleep(10)
            If d.dat.ch(d.dat.ch.Count - 2).getint() = -1 Then
                d1rw = d.dat.ch(d.dat.ch.Count - 1).getint()
            End If
            If d1rw <= 0 Then Exit For
        Next

        If d1rw < -2 Then
            Throw New Exception("bootload failure from target: " & d1rw)
        End If
        If d1rw = -1 Then
            pageno = 0
            Return True
        Else
            If pageno > 20 Then
                Throw New Exception("bootload failure too many retries near " & linecount)
            End If
            System.Threading.Thread.Sleep(100)
            pageno += 1
            Return False
        End If
    End Function
    Public Shared Sub doup()
        Using dlg As New OpenFileDialog()
            dlg.Filter = "hex files|*.eep"
            If dlg.ShowDialog(mf) <> DialogResult.OK Then Exit Sub
            extd.msg(doup(dlg.FileName), "response")
        End Using
    End Sub
    ''' <summary>
    ''' The outcome is left in msg and returned.
    ''' </summary>
    Public Shared Function doup(ByVal fn As String) As String
        f = fn
        ProgressD.run(Md, "loading files", 500000, AddressOf doUp2, Nothing, Nothing)
        Return msg
    End Function
    ''' <summary>
    ''' Every path returns True. A refused page is resent. After the last page, a handshake with
    ''' base and length 0 passes the sum of all data bytes; if it is refused, the whole file is sent
    ''' again.
    ''' </summary>
    Public Shared Function doUp2() As Boolean
        address = d.cfg.varptr + d.cfg.varlen
        rdata = System.IO.File.ReadAllBytes(f)
        Dim length As Integer, done As Boolean
        Dim maxlen As Integer = 512
        extd.send(address - 8, -1, False)
        extd.send(address - 4, -1, True)


        ReDim array(maxlen)

        length = rdata.Length

        Dim d2 As Double
        If d.dat.ch.Count < 2 OrElse d.dat.ch(d.dat.ch.Count - 1).name <> "bootc" Then
            msg = "no bootc" : Return True
        End If
        Try
            If f.ToLower().EndsWith(".eep") Then
                pageno = 0
                Do While d.connected
                    linecount = 0
                    total = 0
                    Do Until done
                        done = getchunk()
                        If linecount > d2 * length Then
                            ProgressD.upd(String.Empty, 10)
                            d2 += 0.1
                        End If
                        total += chunksum
                        If chunklen > 0 Then
                            Do While d.connected
                                extd.send(address, array, &H100, False, True)
                                ' Sum 1000, length 256 and base 100 hex give 1512.
                                If getpage(chunksum + chunklen + extadd) Then Exit Do
                            Loop
                        End If
                    Loop
                    extadd = 0
                    chunklen = 0
                    done = False

                    If getpage(total) Then
                        msg = "Completed Flash Write"
                        Return True
                    End If

                Loop
            Else
                'normal bin file
                Do While d.connected
                    linecount = 0
                    total = 0
                    Do While linecount < length

                        chunklen = Math.Min(maxlen, (length - linecount))

                        tot = 0
                        For i As Integer = 0 To chunklen - 1
                            array(i) = rdata(linecount + i)
                            tot += array(i)
                        Next
                        extd.send(address, array, chunklen, True, True)
                        ' On refusal linecount stays, so the same block is resent.
                        If getpage(tot + extadd + chunklen) Then
                            total += tot
                            linecount += maxlen
                        End If
                    Loop
                    extadd = 0
                    chunklen = 0
                    If getpage(total) Then
                        msg = "Completed Flash Write"
                        Return True
                    End If
                Loop

            End If
        Catch ex As Exception
            msg = "faultxx: " & ex.Message
            Return True
        End Try
        msg = "error board disconnected"
        Return True
    End Function
End Class
