' Loads and saves the program's data and configuration. It reads the startup arguments, runs the
' open and save dialogs, and reads or writes CSV, TSV, MAT, JPG and PNG files. Dialog choices go
' to doSave or to the open dispatcher, which picks a reader or writer from the extension or from
' the exact file name. A CSV/TSV file holds the config text, a '--- data' marker line, a names
' row, a units row and then one row per sample; readCfgFile splits off the config part and leaves
' the reader at the first header row. Several readers and writers share the global d.dat sample
' buffer and the graph state in extd.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports vpwidget
Imports vpwidget.globals

Public Class fileio
    ''' <summary>
    ''' Row counter for the single-row CSV appends that savecsv makes when doall is 2. It is shared
    ''' and not reset in this class, so numbering carries on across saves.
    ''' </summary>
    Public Shared samplen As Integer
    ''' <summary>
    ''' Reads arguments from index 1 on, so index 0 is skipped. Options are matched in lowercase,
    ''' but file names keep the case they were given. -x: and -l: take their value from the next
    ''' argument. -r: and -t: carry their number after the colon, so "-t:30" sets endsec to 30
    ''' seconds from now.
    ''' </summary>
    Shared Sub parseCommandLine(ByVal sall As String())
        Dim ln As Integer = sall.Length
        Dim i As Integer
        Dim t As String
        ' The index is bumped inside the loop for -x: and -l:, so their value argument is not
        ' parsed again as an option.
        For i = 1 To ln - 1
            t = sall(i).ToLower
            If t.StartsWith("-x:") Then
                i += 1
                startupopt.run = True
                startupopt.fn = sall(i)
            ElseIf t.StartsWith("-l:") Then
                i += 1
                startupopt.logf = sall(i)
            ElseIf t.StartsWith("-r:") Then
                startupopt.rate = vali(t.Substring(3))
            ElseIf t.StartsWith("-t:") Then
                startupopt.endsec = Date.Now().AddSeconds(vali(t.Substring(3)))
            ElseIf t.EndsWith(".dll") Then
                ' A .dll argument is loaded as a plugin, and any failure is swallowed, so a bad
                ' DLL leaves startup unchanged.
                Try : Plugins.addNewComp(sall(i)) : Catch ex As Exception : End Try
            Else
                ' Any other argument is taken as a file to open in edit mode; when there are
                ' several, the last one wins.
                startupopt.fn = sall(i)
                startupopt.edit = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' When doall is above 0, JPG and PNG are left out of the filter, since the image writers
    ''' ignore the data mode. The chosen name goes to doSave as a new file.
    ''' </summary>
    Shared Sub doSavedial(Optional ByVal doall As Integer = 0)
        Using sf As New SaveFileDialog
            If (doall > 0) Then
                sf.Filter = "data files (*.csv,*.tsv,*.mat)|*.csv;*.tsv;*.mat"
            Else
                sf.Filter = "data files (*.jpg,*.csv,*.png,*.tsv,*.mat)|*.jpg;*.csv;*.png;*.tsv;*.mat"
            End If
            ' inmsg stays True while the modal dialog is up and is cleared after the Using block,
            ' whether or not a file was chosen.
            inmsg = True
            sf.InitialDirectory = extd.datadir
            If sf.ShowDialog(mf) = DialogResult.OK Then
                doSave(sf.FileName, doall, True)
            End If
        End Using
        inmsg = False
    End Sub

    ''' <summary>
    ''' Dispatches on the lowercased extension. allMode is used only by the CSV/TSV and MAT writers,
    ''' and newfile only by the CSV/TSV writer. An exception from a writer is reported through
    ''' Tracer with the file name.
    ''' </summary>
    Shared Sub doSave(ByVal f As String, ByVal allMode As Integer, ByVal newfile As Boolean)
        Try
            mf.Cursor = Cursors.WaitCursor
            Select Case Path.GetExtension(f).ToLower()
                Case ".jpg"
                    ' JPG is written at quality 100 from the picture that makepic builds. PNG
                    ' passes the same kind of picture to the image's own Save with only the file
                    ' name.
                    SaveJPG(makepic(), f, 100)
                Case ".csv"
                    savecsv(f, ","c, allMode, newfile)
                Case ".png"
                    makepic().Save(f)
                Case ".tsv"
                    savecsv(f, vbtab, allMode, newfile)
                Case ".mat"
                    savemat(f, allMode)
                Case Else
                    Tracer("unknown file format " & f, 0)
            End Select
            mf.Cursor = Cursors.Arrow
            Tracer(f, 0)
        Catch
            Tracer("error saving to file " & f, 0)
        End Try
    End Sub

    Shared Sub doOpen(Optional ByVal doall As Boolean = False)
        Using sf As New OpenFileDialog
            sf.Filter = "data files (data.csv, data.tsv, data.mat)|data.csv;data.tsv;data.mat"
            sf.InitialDirectory = extd.datadir
            inmsg = True
            If sf.ShowDialog(mf) = DialogResult.OK Then
                Dim fn As String
                fn = sf.FileName
                Dim x As String = Path.GetFileName(fn).ToLower()
                Try
                    mf.Cursor = Cursors.WaitCursor
                    ' Files are chosen by their whole lowercased name, so only data.csv, data.tsv
                    ' or data.mat are loaded, which matches the dialog filter.
                    Select Case x
                        Case "data.csv"
                            opencsv(sf.FileName, ","c)
                        Case "data.tsv"
                            opencsv(sf.FileName, vbtab)
                        Case "data.mat"
                            openmat(sf.FileName)
                        Case Else
                            Tracer("unknown file format " & sf.FileName, 0)
                    End Select
                    mf.Cursor = Cursors.Arrow
                    Tracer(sf.FileName, 0)
                Catch
                    Tracer("error opening file " & sf.FileName, 0)
                End Try
            End If
            inmsg = False
        End Using
    End Sub

    'Read associated cfg file
    Shared Sub processcfg(ByVal s As String())
        ' The order matters: firstView runs first, then the config lines are parsed into d, then
        ' finishcfg completes the setup, and only then is the start view shown. Only vpex errors
        ' are caught here and shown with their link.
        Try
            firstView()
            d.cfg.process(d, s)
            extd.finishcfg(d)
            switchTo(extd.startview)
        Catch ex As vpwidget.globals.vpex
            extd.errmsg(ex, "error in config file", ex.link)
        End Try
    End Sub
    ''' <summary>
    ''' The reader is disposed right after readCfgFile returns. If reading raised a vpex, processcfg
    ''' is skipped.
    ''' </summary>
    Shared Sub readcfg(ByVal f As String)
        Dim s As StreamReader = Nothing
        Dim ss() As String
        Try
            s = New StreamReader(f)
            ss = readCfgFile(s, False)
            s.Dispose()
        Catch ex As vpwidget.globals.vpex
            If s IsNot Nothing Then s.Dispose()
            extd.errmsg(ex, "error reading cfg file " & f, ex.link)
            Exit Sub
        End Try
        processcfg(ss)
    End Sub
    ''' <summary>
    ''' Writes the whole text from getcfgtext. On a vpex, the writer is closed before the error is
    ''' shown.
    ''' </summary>
    Shared Sub savecfg(ByVal f As String)
        Dim s As StreamWriter = Nothing
        Try
            s = New StreamWriter(f)
            s.Write(extd.getcfgtext(""))
            s.Close()
        Catch ex As vpwidget.globals.vpex
            Try : s.Close() : Catch exx As Exception : End Try
            If s IsNot Nothing Then s.Dispose()
            extd.errmsg(ex, "error saving cfg file " & f, ex.link)
            Exit Sub
        End Try
    End Sub

    'reads cfgfile until data section, and returns string array with all lines
    Shared Function readCfgFile(ByRef r As StreamReader, ByVal csv As Boolean) As String()
        ' Removes tabs from every line and stops at the first line starting with '--- data' in any
        ' case. That marker is consumed but not returned, so the reader passed in is left at the
        ' first header row of the data section. With no marker, every line is returned and the
        ' reader ends at end of stream.
        Dim l As New List(Of String)
        Dim ss As String
        While Not r.EndOfStream
            ss = r.ReadLine.Replace(vbTab, String.Empty)
            If ss.ToLower().StartsWith("--- data") Then Exit While
            l.Add(ss)
        End While
        Return l.ToArray()
    End Function


    ''' <summary>
    ''' Skips the config section, then adds column chselect of each later row, parsed with val, to
    ''' listS. This includes the names and units rows that follow the marker.
    ''' </summary>
    Shared Sub opencsvgen(ByVal filename As String, ByVal spacer As Char, ByVal chselect As Integer, ByRef listS As List(Of Double))
        Dim r As StreamReader = Nothing
        r = New StreamReader(filename)

        readCfgFile(r, True)

        Dim ss, sss() As String

        While Not r.EndOfStream
            ss = r.ReadLine()
            sss = ss.Split(spacer)
            listS.Add(val(sss(chselect)))

        End While
        r.Dispose()
    End Sub

    ''' <summary>
    ''' Writes a fixed 'sample,ch1' header and exactly 600 rows of index and byte value, so b must
    ''' hold at least 600 bytes.
    ''' </summary>
    Shared Sub savecsvgen(ByVal filename As String, ByVal sp As Char, ByVal b As Byte())
        Dim w As StreamWriter = Nothing
        w = New StreamWriter(filename)
        w.WriteLine("sample,ch1")
        With extd
            For i As Integer = 0 To 600 - 1
                w.WriteLine("{0}{1}{2}", i, sp, b(i))
            Next
        End With
        w.Close()
    End Sub

    ''' <summary>
    ''' Resets the session and sets wirePacketLen to 8 before the config is processed, then reads
    ''' values row by row. Type 0 channels are packed one after another into d.dat.vals, type 2
    ''' channels go to extd.qsdata, and other types are skipped.
    ''' </summary>
    Shared Sub opencsv(ByVal filename As String, ByVal sp As Char)
        Dim r As StreamReader = Nothing
        Dim ss As String
        Dim v As Integer
        Dim vv As Integer
        Dim i, j As Integer
        Dim isTSV As Boolean = sp = vbTab
        Try
            firstView()
            restartclean()
            r = New StreamReader(filename)
            d.cfg.wirePacketLen = 8
            d.cfg.process(d, readCfgFile(r, isTSV))
            extd.finishcfg(d)
            ' Skips the names row and the units row that savecsv writes after the marker.
            r.ReadLine()
            r.ReadLine() : j = 0
            While Not r.EndOfStream
                ss = r.ReadLine()
                Dim sss() As String
                sss = ss.Split(sp)
                For i = 0 To d.dat.numCh - 1
                    ' CSV rows start with the sample number and the time, TSV rows with the time,
                    ' so channel i is read from column i+2 or i+1. On a short row v keeps the
                    ' previous value.
                    Dim col As Integer = i + If(isTSV, 1, 2)
                    If sss.Length > col Then v = d.dat.ch(i).mul(val(sss(col)))
                    Select Case d.dat.ch(i).type
                        Case 0
                            d.dat.vals(vv) = v : vv += 1
                        Case 2
                            extd.qsdata(j) = v : j += 1
                    End Select
                Next
            End While
            ' Points nowintidx at the first value of the last row. With 3 channels, all of type 0,
            ' and 100 rows, vv ends at 300 and nowintidx is 297.
            d.dat.nowintidx = vv - d.dat.numCh
            r.Dispose()
            extd.infile = True
        Catch ex As Exception
            If r IsNot Nothing Then
                r.Dispose()
            End If
            extd.errmsg(ex, "error reading file " & filename, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the first graph in one of four layouts. Mode 1 dumps 1024 decoded points from qsdata,
    ''' doall 2 appends one live row, doall 1 exports the sample buffer written since the last such
    ''' save, and otherwise the visible graph window is written. A new or missing file gets the
    ''' config text (in mode 0), the marker, a names row and a units row; an existing file is
    ''' appended to without headers. TSV leaves out the sample-number column.
    ''' </summary>
    Shared Sub savecsv(ByVal fileName As String, ByVal sp As Char, ByVal doall As Integer, ByVal newfile As Boolean)
        Dim v As graphV
        Dim dt As Double
        Dim cs As New List(Of String)
        Dim w As StreamWriter = Nothing
        Dim timec As String
        Dim timemul As Double
        Dim c As graphCh
        Dim i As Integer
        If extd.allgraphs.Count = 0 Then
            extd.msg("no graph to save", "save")
            Return
        End If
        Try
            timec = String.Empty
            If Not File.Exists(fileName) Then newfile = True
            If newfile Then
                w = New StreamWriter(fileName)
                If extd.mode = 0 Then w.Write(extd.getcfgtext(""))
                w.WriteLine("--- data")
                If sp <> vbTab Then
                    cs.Add("Sample #")
                End If
                cs.Add("Time")
            Else
                w = New StreamWriter(fileName, True)
            End If
            If timemul < 0 Then timemul = 1
            dt = 0
            ' timemul is the time step per row. It is the first graph's timePixel, or in mode 1
            ' timeFrame spread over 1023 steps, since the timeScreen terms cancel.
            timemul = extd.allgraphs(0).timePixel
            v = extd.allgraphs(0)
            If extd.mode = 1 Then
                timemul = ((v.timeScreen / 1023) * extd.timeFrame) / v.timeScreen
            End If

            ' Picks a unit for the step and scales the step into it. For example, 0.0005 s is
            ' below 0.001, so the unit is microseconds and each row adds 500. A step of 1000 s or
            ' more gives 0 and an empty unit.
            Select Case timemul
                Case Is < 0.000001 : timec = "nanoseconds" : timemul = timemul * 1000000000
                Case Is < 0.001 : timec = "microseconds" : timemul = timemul * 1000000
                Case Is < 1 : timec = "milliseconds" : timemul = timemul * 1000
                Case Is < 1000 : timec = "seconds" : timemul = timemul * 1
                Case Else : timemul = 0
            End Select


            ' In mode 0, a rate given with -r: replaces the step, but the unit label chosen above
            ' stays.
            If extd.mode = 0 And startupopt.rate > 0 Then timemul = startupopt.rate
            If newfile Then
                For i = 0 To v.numch - 1
                    cs.Add(v.ch(i).ext.name)
                Next
                w.WriteLine(joinc(cs, sp))
                cs.Clear()
                If sp <> vbTab Then cs.Add("(unitless)")
                cs.Add(timec)
                For i = 0 To v.numch - 1
                    cs.Add(v.ch(i).ext.unit)
                Next
                w.WriteLine(joinc(cs, sp))
                cs.Clear()
            End If


            If extd.mode = 1 Then
                For i = 0 To 1023

                    If sp <> vbTab Then cs.Add(String.Format("{0}", i))
                    ' Time is rounded to a whole number with CInt, while channel values keep three
                    ' decimals through CInt(1000 * x) / 1000.
                    cs.Add(CInt(dt).ToString)
                    For Each c In v.ch
                        cs.Add(String.Format("{0}", CInt(1000 * c.ext.div(c.ext.decode(extd.qsdata(i)))) / 1000))
                    Next
                    dt += timemul

                    w.WriteLine(joinc(cs, sp))
                    cs.Clear()
                Next
            ElseIf doall = 2 Then
                ' Appends one row stamped with wall-clock time and the current value of each
                ' channel. In CSV the row is numbered from the shared samplen counter.
                If sp <> vbTab Then
                    cs.Add(String.Format("{0}", samplen))
                    samplen += 1
                End If
                cs.Add(String.Format("time: {0}", Date.Now()))
                For Each c In v.ch
                    cs.Add(String.Format("{0}", CInt(1000 * c.ext.div(c.ext.getdbl())) / 1000))
                Next
                w.WriteLine(joinc(cs, sp))
                cs.Clear()
            ElseIf doall = 1 Then
                ' Exports the ring buffer from savealll, where the last such save stopped, up to
                ' nowintidx, and stores nowintidx for the next call. Example: savealll 1000,
                ' nowintidx 200, maxInts 4000 and intspacket 8 wrap to an end of 4200, giving 400
                ' packets. With sampleI 2, that is 200 rows, each advancing 16 values.
                Dim spr As Integer = activeControl().sampleI
                Dim inc As Integer = spr * d.dat.intspacket
                Dim ns As Integer 'start
                Dim nz As Integer 'end
                Dim nzl As Integer 'size
                ns = extd.savealll : nz = d.dat.nowintidx : extd.savealll = nz
                If ns > nz Then nz += d.dat.maxInts
                nzl = (nz - ns) \ d.dat.intspacket
                For i = 0 To nzl - 1 Step spr
                    If sp <> vbTab Then w.Write("{0}{1}", i, sp)
                    w.Write("{0}", CInt(dt))
                    ' Frame channels are written raw, and the others go through the channel's div.
                    For j As Integer = 0 To v.numch - 1
                        If v.ch(j).ext.isframe Then
                            w.Write("{0}{1}", sp, d.dat.vals(ns + j))
                        Else
                            w.Write("{0}{1}", sp, v.ch(j).ext.div(d.dat.vals(ns + j)))
                        End If
                    Next
                    w.WriteLine()
                    ns += inc
                    dt += timemul
                    ' Wraps the read index back to the start of the ring buffer once it reaches
                    ' maxInts.
                    If ns >= d.dat.maxInts Then ns = 0
                Next
            Else
                ' Writes each x from leftx to rightx after initLoop has set them, and the sample
                ' column counts from 0 at leftx.
                v.initLoop()
                For i = v.leftx To v.rightx
                    If sp <> vbTab Then cs.Add(String.Format("{0}", i - v.leftx))
                    cs.Add(CInt(dt).ToString)
                    For Each c In v.ch
                        If c.ext.isframe Then
                            cs.Add(String.Format("{0}", CInt(c.forx(i))))
                        ElseIf c.ext.arrayC > -1 Then
                            ' Array channels read element i - leftx, clamped to the last of len \
                            ' 4 elements, so a window wider than the array repeats its final
                            ' value.
                            cs.Add(String.Format("{0}", d.dat.array(c.ext.arrayC).data(Math.Min(i - v.leftx, (d.dat.array(c.ext.arrayC).len \ 4) - 1))))
                        Else
                            cs.Add(String.Format("{0}", c.forx(i)))
                        End If
                    Next
                    dt += timemul
                    w.WriteLine(joinc(cs, sp))
                    cs.Clear()
                Next
            End If
            v = Nothing
            w.Close()
        Catch ex As Exception
            ' On failure, the writer is closed (ignoring errors from Close) and disposed before
            ' the error is shown.
            Try : w.Close() : Catch exx As Exception : End Try
            If w IsNot Nothing Then w.Dispose()
            extd.errmsg(ex, "error writing file " & fileName, String.Empty)
        End Try
    End Sub
    ''' <summary>
    ''' Builds tab-separated text of the first graph's visible window. Each line holds a 0-based
    ''' index, then each channel value rounded to three decimals, with 0 in place of any value whose
    ''' lookup throws. Every field, including the last one on a line, is followed by a tab.
    ''' </summary>
    Shared Function getdata() As String
        Dim sb As New StringBuilder
        Dim c As graphCh
        Dim v As graphV = extd.allgraphs(0) : v.initLoop()
        Dim sep As String = vbTab
        For i As Integer = v.leftx To v.rightx
            sb.AppendFormat("{0}" & sep, i - v.leftx)
            For Each c In v.ch
                Try
                    sb.AppendFormat("{0}" & sep, CInt(c.forx(i) * 1000) / 1000)
                Catch ex As Exception
                    sb.AppendFormat("{0}" & sep, 0)
                End Try
            Next
            sb.AppendLine()
        Next
        v = Nothing
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Type codes stored as the first header integer of each MAT block; matread chooses the value
    ''' size from them.
    ''' </summary>
    Public Enum matfmt
        mdouble = 0
        msingle = 10
        minteger = 20
    End Enum
    ''' <summary>
    ''' Checks a block header before its name and data are read. It needs one column, flag 0, and a
    ''' name length (terminator included) from 1 to 999 that fits in the rest of the stream. It also
    ''' needs a non-negative count whose data, at 4 bytes per value, fits after the name. CLng keeps
    ''' count * 4 from overflowing Integer.
    ''' </summary>
    Private Shared Function matHeaderOk(ByVal hdr As Integer(), ByVal s As Stream) As Boolean
        Dim left As Long = s.Length - s.Position
        Return hdr(2) = 1 AndAlso hdr(3) = 0 AndAlso hdr(4) >= 1 AndAlso hdr(4) < 1000 AndAlso
            hdr(1) >= 0 AndAlso hdr(4) <= left AndAlso CLng(hdr(1)) * 4 <= left - hdr(4)
    End Function
    ''' <summary>
    ''' Writes a block header as five Int32 values (format, count, 1, 0, name length with
    ''' terminator), then the name and a zero byte. For ASCII names, BinaryWriter writes one byte
    ''' per char, so the stored length matches the bytes that follow.
    ''' </summary>
    Private Shared Sub abk(ByVal b As BinaryWriter, ByVal n As String, ByVal len As Integer, ByVal fmt As Integer)
        b.Write(fmt)
        b.Write(len) ' number samples
        b.Write(CType(1, Integer)) 'always 1   (not rows of floats/singles)
        b.Write(CType(0, Integer)) 'always 0
        b.Write(n.Length + 1)
        b.Write(n.ToCharArray())
        b.Write(CType(0, Byte)) 'string terminator 
    End Sub
    ''' <summary>
    ''' Reads one value in the size that the format code gives. Any other code throws, and openmat
    ''' reports that as a read error.
    ''' </summary>
    Shared Function matread(ByVal r As BinaryReader, ByVal fmt As Integer) As Double
        Select Case fmt
            Case matfmt.mdouble : Return r.ReadDouble()
            Case matfmt.msingle : Return r.ReadSingle()
            Case matfmt.minteger : Return r.ReadInt32()
        End Select
        Throw New Exception("unknown mat data version")
    End Function
    ''' <summary>
    ''' Reads the file in two passes over the same stream. The first pass checks each header, reads
    ''' the three scalar blocks by name, and registers every other block as a channel in file order,
    ''' skipping its data. The second pass rewinds and copies single-format channel data into the
    ''' interleaved buffer, using the same order for channel indexes.
    ''' </summary>
    Shared Sub openmat(ByVal fileName As String)
        Dim w As BinaryReader = Nothing
        Dim hdr(4) As Integer
        Dim i As Integer
        Dim b() As Byte
        Dim j As Integer
        Dim p As Integer
        Dim sn As Double
        Dim st As Double
        Dim lt As Double
        Try
            w = New BinaryReader(New FileStream(fileName, FileMode.Open, FileAccess.Read))
            d.dat.numCh = 0

            While w.BaseStream.Position < w.BaseStream.Length
                ' b has 21 bytes, but only the first 20 are read and copied into hdr, filling its
                ' five integers.
                ReDim b(20)
                If w.Read(b, 0, 20) < 20 Then Throw New Exception("error reading mat")
                Buffer.BlockCopy(b, 0, hdr, 0, 20)
                If Not matHeaderOk(hdr, w.BaseStream) Then
                    Throw New Exception("error reading mat")
                End If
                ReDim b(hdr(4) - 1)
                w.Read(b, 0, hdr(4))
                ' The name is hdr(4) - 1 characters, dropping the terminator byte, and each byte
                ' becomes one char.
                Dim tn(hdr(4) - 2) As Char
                For i = 0 To hdr(4) - 2 : tn(i) = chrw(b(i)) : Next
                Dim namestr As String = New String(tn)
                ReDim b(4)
                Select Case namestr
                    Case "elapsedtime" : lt = matread(w, hdr(0))
                    Case "samples_sec" : sn = matread(w, hdr(0))
                    Case "samples_tick" : st = matread(w, hdr(0))
                    Case Else
                        'fill in ary
                        w.BaseStream.Seek(hdr(1) * 4, SeekOrigin.Current)
                        d.dat.ch(d.dat.numCh).name = namestr
                        d.dat.numCh += 1
                End Select
            End While
            w.BaseStream.Seek(0, SeekOrigin.Begin)

            i = 0
            While w.BaseStream.Position < w.BaseStream.Length
                ReDim b(20)
                If w.Read(b, 0, 20) < 20 Then Throw New Exception("error reading mat")
                Buffer.BlockCopy(b, 0, hdr, 0, 20)
                If Not matHeaderOk(hdr, w.BaseStream) Then
                    Throw New Exception("error reading mat")
                End If
                ReDim b(hdr(4) - 1)
                w.Read(b, 0, hdr(4))
                Dim tn(hdr(4) - 2) As Char
                For j = 0 To hdr(4) - 2 : tn(j) = chrw(b(j)) : Next
                Dim namestr As String = New String(tn)
                ReDim b(8)
                Select Case namestr
                    Case "elapsedtime" : matread(w, hdr(0))
                    Case "samples_sec" : matread(w, hdr(0))
                    Case "samples_tick" : matread(w, hdr(0))
                    Case Else
                        p = i
                        Select Case hdr(0)
                            Case matfmt.msingle
                                'fill in data
                                For j = 1 To hdr(1)
                                    ' Channel i, sample k lands at i + k * intspacket. The factor 1000
                                    ' undoes the division done in savemat.
                                    d.dat.vals(p) = w.ReadSingle() * 1000
                                    p += d.dat.intspacket
                                Next
                        End Select
                        ' Sets nowintidx to the first value of the last packet. For example, 500
                        ' samples with intspacket 8 give 3992, which savemat turns back into 500
                        ' samples.
                        d.dat.nowintidx = (hdr(1) - 1) * d.dat.intspacket
                        i += 1
                End Select
            End While

            w.Close()
        Catch ex As Exception
            If w IsNot Nothing Then
                w.Close()
            End If
            extd.errmsg(ex, "error reading file " & fileName, String.Empty)
        End Try
    End Sub
    ''' <summary>
    ''' Creates or overwrites the file and writes three single-value blocks (elapsedtime,
    ''' samples_sec, samples_tick) before the channel blocks, all in single format.
    ''' </summary>
    Shared Sub savemat(ByVal fileName As String, ByVal doall As Integer)
        Dim w As BinaryWriter = Nothing
        Dim i As Integer
        Dim len As Integer
        Dim dv As Double
        Dim j As Integer
        Dim c As Integer
        Try
            w = New BinaryWriter(New FileStream(fileName, FileMode.Create))
            If doall = 1 Then
                dv = 0
                abk(w, "elapsedtime", 1, matfmt.msingle)
                w.Write(CType(dv, Single))
                dv = extd.timeSample
                abk(w, "samples_sec", 1, matfmt.msingle)
                w.Write(CType(dv, Single))
                ' samples_tick holds timeSample multiplied by the buffer index nowintidx.
                dv = extd.timeSample * d.dat.nowintidx
                abk(w, "samples_tick", 1, matfmt.msingle)
                w.Write(CType(dv, Single))
                With d.dat
                    ' The count includes the packet at nowintidx: nowintidx 3992 with intspacket 8
                    ' gives 3992 \ 8 + 1 = 500 values per channel.
                    len = .nowintidx \ .intspacket + 1
                    For i = 0 To .numCh - 1
                        abk(w, .ch(i).name, len, matfmt.msingle)
                        j = i
                        For c = 1 To len
                            ' Reads the interleaved buffer for channel i (indexes i, i + intspacket,
                            ' and so on) and scales it down by 1000 for the file.
                            dv = d.dat.vals(j) / 1000
                            w.Write(CType(dv, Single))
                            j += .intspacket
                        Next
                    Next
                End With
            Else
                Dim v As graphV = extd.allgraphs(0)
                v.initLoop()
                ' Saves the visible graph window: xl points per channel, with the step taken from
                ' timePixel, as device values scaled down by 1000 like the full save.
                len = v.xl
                dv = 0
                abk(w, "elapsedtime", 1, matfmt.msingle)
                w.Write(CType(dv, Single))
                dv = v.timePixel
                abk(w, "samples_sec", 1, matfmt.msingle)
                w.Write(CType(dv, Single))
                dv = v.timePixel * len
                abk(w, "samples_tick", 1, matfmt.msingle)
                w.Write(CType(dv, Single))
                For i = 0 To v.numch - 1
                    abk(w, v.ch(i).ext.name, len, matfmt.msingle)
                    For j = 1 To len
                        ' Points start at leftx, the left edge of the window, and pass through the
                        ' channel's mul before the division.
                        w.Write(CType(v.ch(i).ext.mul(v.ch(i).forx(v.leftx + j - 1)) / 1000, Single))
                    Next
                Next
                v = Nothing
            End If
            w.Close()
        Catch ex As Exception
            If w IsNot Nothing Then
                w.Close()
            End If
            extd.errmsg(ex, "error writing file " & fileName, String.Empty)
        End Try
    End Sub


End Class
