' Runs a background worker that drives a native image-processing library. It reads the library's
' list of layout strings, parses each into one parameter array per processing mode, opens a source
' (camera, file, or frames drawn into propF), and initialises the selected mode. It then loops:
' fetch a frame, copy input channel values into the pinned inV array, call cv4vpProcess, and send
' outV to the output channels. The samesrc and samecfg flags end the inner loops so that the mode
' is re-initialised or the source reopened. The shared frame decoders fill a propImage from
' extd.tv in several formats.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports vpwidget

Partial Public Class OpenCVBgnd
    Implements ExtData.doer

    Public loaded As videoGUI
    Public mxbx, mxby As Integer
    ''' <summary>
    ''' Both arrays hold six entries and are pinned for the whole run loop. inV is filled from inch
    ''' in list order and outV is sent on lch in list order, so more than six channels in either
    ''' list raises an index exception in the frame loop.
    ''' </summary>
    Public inV(5), outV(5) As Integer
    Public status As String
    ''' <summary>
    ''' parseLayout appends one list per layout string, including an empty list when a layout has no
    ''' handled entries.
    ''' </summary>
    Public ctrll As New List(Of List(Of ctrlList))
    ''' <summary>
    ''' cfgLayout holds the raw strings read from cv4vpGetCfg; cfg(i) is the parsed parameter array
    ''' for mode i.
    ''' </summary>
    Public cfgLayout(), cfg()() As String
    ''' <summary>
    ''' cvmode indexes cfg and is passed to cv4vpInit; initCv sets cvmax to the last valid mode
    ''' index.
    ''' </summary>
    Public cvmode, cvmax As Integer
    ''' <summary>
    ''' While False the frame loop still processes but sends nothing to lch.
    ''' </summary>
    Public lchs As Boolean
    ''' <summary>
    ''' Clearing samecfg ends the frame loop so initCv runs again on the same source; clearing
    ''' samesrc also ends the source loop so the capture is released and reopened.
    ''' </summary>
    Public samesrc, samecfg As Boolean
    Public propF As New propImage
    Public source As String
    ''' <summary>
    ''' Besides native handles, the loop treats the value 1 as frames drawn by doframe into propF
    ''' and the value 2 as a single process call followed by idling.
    ''' </summary>
    Public capture As IntPtr
    ''' <summary>
    ''' Copy of the native output image header read from arq after each successful init; its width
    ''' is zeroed whenever the mode is disposed.
    ''' </summary>
    Public dp As IplImage
    Public licensed As Boolean

    ''' <summary>
    ''' The Integer results of these calls go to setStatus, which treats zero as success and any
    ''' other value as the address of an ANSI message string.
    ''' </summary>
    Public Declare Ansi Function cv4vpInit Lib "vpopencv.dll" (ByVal mode As Integer, ByVal cfg As IntPtr, _
                                    ByRef cvD As IntPtr, ByRef output As IntPtr, ByVal frame As IntPtr) As Integer
    Public Declare Ansi Function cv4vpProcess Lib "vpopencv.dll" (ByVal cvD As IntPtr, ByVal frame As IntPtr, _
                                     ByVal inPtr As IntPtr, ByVal outptr As IntPtr) As Integer
    Public Declare Ansi Function cv4vpNext Lib "vpopencv.dll" (ByRef frame As IntPtr, ByVal capture As IntPtr) As Integer
    Public Declare Ansi Function cv4vpDispose Lib "vpopencv.dll" (ByVal cvD As IntPtr) As Integer
    Public Declare Ansi Function cv4vpCaptureCamera Lib "vpopencv.dll" (ByRef capture As IntPtr, ByRef frame As IntPtr, ByVal cam As Integer) As Integer
    Public Declare Ansi Function cv4vpCaptureFile Lib "vpopencv.dll" (ByRef capture As IntPtr, ByRef frame As IntPtr, ByVal file As IntPtr) As Integer
    Public Declare Ansi Function cv4vpCaptureRelease Lib "vpopencv.dll" (ByVal capture As IntPtr) As IntPtr
    ''' <summary>
    ''' Returns a pointer to a null-terminated table of string pointers, walked in run.
    ''' </summary>
    Public Declare Ansi Function cv4vpGetCfg Lib "vpopencv.dll" () As IntPtr

    ''' <summary>
    ''' reset runs before the thread starts, so run begins with an empty source and mode 0; as a
    ''' background thread it does not keep the process alive.
    ''' </summary>
    Sub New(ByVal lic As Boolean)
        Tracer(ag.co(-1827580157), 0)
        reset()
        t = New Thread(AddressOf run)
        t.Priority = ThreadPriority.BelowNormal
        t.IsBackground = True
        t.Start()
        licensed = lic
    End Sub
    ''' <summary>
    ''' Command 0 aborts the worker and waits up to 500 ms for it, 1 pauses output, and 2 resets;
    ''' other values do nothing, and Return Nothing yields 0.
    ''' </summary>
    Public Function dothis(ByVal x As Integer, Optional ByVal y As Object = Nothing) As Integer Implements ExtData.doer.dothis
        Select Case x
            Case 0
                t.Abort()
                t.Join(500)
            Case 1
                pause()
            Case 2
                reset()
        End Select
        Return Nothing
    End Function
    Public Sub nodisplay()
    End Sub

    ''' <summary>
    ''' status combines b with the exception message; the two-second sleep runs on the caller's
    ''' thread and slows loops that retry after a failure.
    ''' </summary>
    Private Sub setStatus(ByVal b As String, ByVal c As Exception)
        status = ag.co(-1827580050) & b & ag.co(-1827568234) & c.Message
        Threading.Thread.Sleep(2000)
    End Sub
    ''' <summary>
    ''' A zero code sets the fixed success text that openSource compares status against; a nonzero
    ''' code is converted to a pointer and read as an ANSI message.
    ''' </summary>
    Private Sub setStatus(ByVal b As String, ByVal c As Integer)
        If c = 0 Then
            status = ag.co(-1827580096)
        Else
            status = ag.co(-1827592005) & b & ag.co(-1827568234) & Marshal.PtrToStringAnsi(c)
            Threading.Thread.Sleep(2000)
        End If
    End Sub

    ''' <summary>
    ''' Drops everything up to the first separator, then splits the rest into ";" entries of ","
    ''' fields. Field 0 selects one of four handled kinds, and any other kind is skipped without a
    ''' control entry. Values are keyed by vali of field 3 in a SortedList, so the result is in key
    ''' order, and a repeated key makes Add throw. Example: k(2) = "a b", k(3) = "3 1" adds 3→a and
    ''' 1→b, giving {"b","a"}.
    ''' </summary>
    Private Function parseLayout(ByVal b As String) As String()
        b = b.Substring(b.IndexOf(ag.co(-1827568234)) + 1)
        Dim c As String
        Dim d As New SortedList(Of Integer, String)
        Dim e, f As String()
        Dim g As String
        Dim h As New List(Of ctrlList), j As Integer
        For Each g In b.Split(";")
            Dim k As String() = g.Split(",")
            Select Case k(0)
                Case ag.co(-1827592030)
                    j = 0
                    ' Split with no argument splits on whitespace; the j-th key in field 3 is
                    ' paired with the j-th word in field 2, so fewer words than keys throws.
                    f = k(2).Split()
                    For Each c In k(3).Split()
                        d.Add(vali(c), f(j))
                        j += 1
                    Next
                Case ag.co(-1827592035)
                    ' The prefix added to the value marks it as a string parameter for initCv,
                    ' which pins it and passes its address instead of a number.
                    If k(2)(0) = ag.co(-1827553214) Then
                        d.Add(vali(k(3)), ag.co(-1827565630) & extd.plugindir & k(2))
                    Else
                        d.Add(vali(k(3)), ag.co(-1827565630) & k(2))
                    End If
                Case ag.co(-1827592044)
                    ' Only the first whitespace-separated word of field 2 is kept.
                    d.Add(vali(k(3)), k(2).Split()(0))
                ' This kind adds no parameter value but still gets a control entry below.
                Case ag.co(-1827592049)
                Case Else
                    Continue For
            End Select
            ' A fifth field is optional; without it the control entry gets an empty string.
            If k.Length = 5 Then
                h.Add(New ctrlList(k(0), k(1), k(2), k(3), k(4)))
            Else
                h.Add(New ctrlList(k(0), k(1), k(2), k(3), String.Empty))
            End If

        Next
        ctrll.Add(h)
        ' An empty SortedList gives ReDim e(-1), a zero-length array.
        ReDim e(d.Count - 1)
        d.Values.CopyTo(e, 0)
        Return e
    End Function
    ''' <summary>
    ''' Builds one Integer slot per parameter of cfg(cvmode): plain values go through vali, and
    ''' marked strings become null-terminated ASCII byte arrays whose pinned addresses are stored in
    ''' the slot. The slot array is pinned last, and its address is handed to cv4vpInit. Init is
    ''' tried twice; if arq is still zero, it throws with the latest status. All handles are freed
    ''' once init returns, so the buffers are pinned only for the duration of those calls.
    ''' </summary>
    Private Sub initCv()
        Dim s As String
        Dim aencod As New System.Text.ASCIIEncoding
        cvmax = cfg.Length - 1
        Dim ic As Integer
        Dim ptrs As New List(Of GCHandle)
        Dim cfgptr As GCHandle
        Dim cfgv(cfg(cvmode).Length - 1) As Integer
        For ic = 0 To cfgv.Length - 1
            Dim t As String = cfg(cvmode)(ic)
            If t(0) = ag.co(-1827565630) Then
                ' The trailing chr(0) terminates the string for the native ANSI reader.
                Dim pv As String = t.Substring(1) & chr(0)
                ' When the character after the marker matches the plugin marker, the path is
                ' resolved against extd.plugindir.
                If t(1) = ag.co(-1827553214) Then
                    pv = extd.plugindir & t.Substring(1) & chr(0)
                End If
                ptrs.Add(GCHandle.Alloc(aencod.GetBytes(pv), GCHandleType.Pinned))
                cfgv(ic) = ptrs(ptrs.Count - 1).AddrOfPinnedObject
            Else
                cfgv(ic) = vali(t)
            End If
        Next
        ' Pinned last so that ptrs(ptrs.Count - 1) below always refers to the slot array.
        ptrs.Add(GCHandle.Alloc(cfgv, GCHandleType.Pinned))

        s = ag.co(-1827592058) & cvmode
        Try
            setStatus(s, cv4vpInit(cvmode, ptrs(ptrs.Count - 1).AddrOfPinnedObject, arr, arq, ars))
        Catch ex As Exception
            setStatus(s, ex)
        End Try
        ' A zero output image pointer counts as failure regardless of the returned code, and
        ' triggers one retry.
        If arq = IntPtr.Zero Then
            Try
                setStatus(s, cv4vpInit(cvmode, ptrs(ptrs.Count - 1).AddrOfPinnedObject, arr, arq, ars))
            Catch ex As Exception
                setStatus(s, ex)
            End Try
            If arq = IntPtr.Zero Then
                Throw New Exception(ag.co(-1827591954) & status)
            End If
        End If
        For Each cfgptr In ptrs
            cfgptr.Free()
        Next
    End Sub

    Public Sub pause()
        lchs = False
    End Sub
    ''' <summary>
    ''' Clearing samesrc makes run leave both inner loops, release the capture and reopen; with
    ''' source empty, openSource then falls back to its default.
    ''' </summary>
    Public Sub reset()
        source = String.Empty
        cvmode = 0
        lchs = True
        samesrc = False
        lch.Clear()
        inch.Clear()
    End Sub
    ''' <summary>
    ''' Returns True only when a capture is ready; run calls it repeatedly until then. A source that
    ''' starts with the camera marker opens a camera, the internal-frame marker selects propF, and
    ''' anything else is treated as a file path.
    ''' </summary>
    Private Function openSource() As Boolean
        Try
            If source = String.Empty Then
                source = ag.co(-1827580268)
            End If
            Dim s As String
            Dim imgptr As GCHandle
            If source.StartsWith(ag.co(-1827591990)) Then
                Try
                    Dim an As Integer = 0
                    ' Characters from index 6 onward, when present, give the camera number through
                    ' vali; otherwise camera 0 is used.
                    If source.Length > 6 Then
                        an = vali(source.Substring(6))
                    End If
                    s = ag.co(-1827592135) & source
                    Try
                        setStatus(s, cv4vpCaptureCamera(capture, ars, an))
                    Catch ex As Exception
                        setStatus(s, ex)
                    End Try
                    If capture = 0 Then
                        Throw New Exception(ag.co(-1827592148) & source)
                    Else
                        Return True
                    End If
                Catch ex As Exception
                    ' On any camera failure the capture is released and source cleared, so the
                    ' next attempt uses the default source.
                    Try : cv4vpCaptureRelease(capture) : Catch : End Try
                    source = String.Empty
                    Return False
                End Try
            ElseIf source = ag.co(-1827592184) Then
                ' No native capture is opened here: the marker value 1 tells run to fill propF
                ' with doframe, and ars points at propF's buffer.
                capture = 1
                ars = propF.intptr
                Return True
            End If
            Dim aencod As New System.Text.ASCIIEncoding
            Dim s1 As String = source
            Dim s2 As String = s1
            ' source stays empty unless the file opens, so a failed file falls back to the default
            ' source on the next attempt; s2 keeps the original text for restoring on success.
            source = String.Empty
            ' A leading plugin marker makes the path relative to extd.plugindir.
            If s1(0) = ag.co(-1827553214) Then
                s1 = extd.plugindir & s1
            End If
            If File.Exists(s1) Then
                s1 &= chr(0)
                imgptr = GCHandle.Alloc(aencod.GetBytes(s1), GCHandleType.Pinned)
                s = ag.co(-1827592187) & source
                Try
                    setStatus(s, cv4vpCaptureFile(capture, ars, imgptr.AddrOfPinnedObject))
                Catch ex As Exception
                    setStatus(s, ex)
                End Try
                ' Any status other than the success text, including one set by an exception,
                ' discards the capture handle.
                If status <> ag.co(-1827580096) Then
                    capture = IntPtr.Zero
                End If
                imgptr.Free()
                propF.width = 240
                propF.height = 200
                If capture <> IntPtr.Zero Then
                    source = s2
                    Return True
                End If
            End If
        Catch ex As Exception
            extd.errmsg(ex, ag.co(-1827592081) & source, String.Empty)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sets width to 0 when extd.tv has no data, so consumers see an empty frame. Otherwise it
    ''' dispatches on extd.tv.extra: a value outside 1 to 10 leaves pf unchanged, and exceptions
    ''' from the decoders are swallowed.
    ''' </summary>
    Public Shared Sub doframe(ByVal pf As propImage)
        If extd.tv.len = 0 Then
            pf.width = 0
            Return
        End If
        Try
            Select Case extd.tv.extra
                Case 1, 2
                    doHiFrame(pf)
                Case 3
                    do4LoFrame(pf)
                Case 4, 5, 6
                    doLoFrame(pf)
                Case 7
                    dokyeFrame(pf, True)
                Case 8
                    dokyeFrame(pf, False)
                Case 9
                    doHSVFrame(pf, 4 * 2)
                Case 10
                    doHSVFrame(pf, 6 * 2)
            End Select
        Catch ex As Exception
            ex = ex
        End Try
    End Sub

    Public t As Threading.Thread
    ''' <summary>
    ''' arr is the native context from cv4vpInit, used by process and dispose; ars is the current
    ''' frame pointer; arq is the output image pointer, tested for zero after init.
    ''' </summary>
    Private arr, ars As IntPtr, arq As IntPtr = IntPtr.Zero
    Public lch, inch As New List(Of extch)
    ''' <summary>
    ''' In mono mode only doframe runs, every 60 ms, with no native calls. Otherwise it reads the
    ''' layout table, then repeats: open a source, and for each configuration pass init the mode and
    ''' process frames until a flag clears. Errors are reported and retried until extd.running is
    ''' False or the user chooses to stop.
    ''' </summary>
    Private Sub run()
        Dim rte As Boolean
        Dim s As String
        Dim fLst As New List(Of String)
        samecfg = True
        samesrc = True
        Dim ib As GCHandle = GCHandle.Alloc(inV, GCHandleType.Pinned)
        Dim ob As GCHandle = GCHandle.Alloc(outV, GCHandleType.Pinned)
        Tracer(ag.co(-1827580157), 0)
        If extd.mono Then
            While extd.running
                doframe(propF)
                Thread.Sleep(60)
            End While
            Return
        End If
        Try
            Dim vs As IntPtr = cv4vpGetCfg()
            Dim vs2 As IntPtr = Marshal.PtrToStructure(vs, GetType(IntPtr))
            Dim cnt As Integer = 0
            Do
                vs2 = Marshal.PtrToStructure(vs, GetType(IntPtr))
                If vs2 = 0 Then Exit Do
                s = Marshal.PtrToStringAnsi(vs2)
                fLst.Add(s)
                ' Each table entry is taken as four bytes wide; the pointer is converted to
                ' Integer to step to the next one.
                vs = CInt(vs) + 4
                ' cnt reaches 100 only on the 101st non-null entry, so at most 100 layout strings
                ' are accepted before this throws.
                If cnt = 100 Then Throw New Exception(ag.co(-1827592115))
                cnt += 1
            Loop While cnt <= 100
        Catch ex As Exception
            extd.errmsg(ex, ag.co(-1827559973), String.Empty)
            Exit Sub
        End Try

        cfgLayout = fLst.ToArray
        ReDim cfg(cfgLayout.Length - 1)
        Dim i2 As Integer = 0
        For Each s In cfgLayout
            cfg(i2) = parseLayout(s)
            i2 += 1
        Next
        While extd.running
            Try ' first to set up the camera
                samesrc = True
                Tracer(ag.co(-1827591764) & source, 0)
                ' Retries without limit; each failed native call waits two seconds inside
                ' setStatus, while a missing file returns at once.
                Do
                Loop Until openSource()
                Tracer(ag.co(-1827591791), 0)
                While samesrc
                    Try
                        samecfg = True
                        Tracer(ag.co(-1827591794) & cvmode & ag.co(-1827591683) & source, 0)
                        initCv()
                        If arq <> IntPtr.Zero Then
                            dp = Marshal.PtrToStructure(arq, GetType(IplImage))
                        Else
                            Throw New Exception(ag.co(-1827591703))
                        End If
                        ' With capture 2, processing runs once and then waits in 60 ms steps.
                        ' Clearing either flag sets samesrc to False, so a configuration change in
                        ' this mode also reopens the source.
                        If capture = 2 Then
                            Tracer(String.Format(ag.co(-1827591726), arr, ars, ib.AddrOfPinnedObject, ob.AddrOfPinnedObject), 0)
                            s = ag.co(-1827591909)
                            Try : setStatus(s, cv4vpProcess(arr, ars, ib.AddrOfPinnedObject, ob.AddrOfPinnedObject))
                            Catch ex As Exception : setStatus(s, ex) : End Try

                            GoTo fc
nextim:
                            System.Threading.Thread.Sleep(60)
fc:
                            If Not (samecfg And samesrc) Then
                                samesrc = False
                                Continue While
                            End If
                            GoTo nextim
                        End If
                        ' Per-frame loop: fetch the next frame unless frames come from doframe,
                        ' fill inV, process, optionally send outV, then sleep 60 ms.
                        While samecfg And samesrc
                            If capture <> 1 Then
                                s = ag.co(-1827591936)
                                Try : setStatus(s, cv4vpNext(ars, capture))
                                Catch ex As Exception : setStatus(s, ex) : End Try
                                propF.width = 240 : propF.height = 200
                                propF.hascol = True : propF.hashsv = False
                            Else
                                doframe(propF)
                            End If

                            Dim cnt As Integer = 0
                            ' Iterating a copy keeps changes made to the list during the loop from
                            ' breaking the enumerator.
                            For Each ch As extch In inch.ToArray
                                inV(cnt) = ch.getint
                                cnt += 1
                            Next
                            s = ag.co(-1827591829)
                            Try : setStatus(s, cv4vpProcess(arr, ars, ib.AddrOfPinnedObject, ob.AddrOfPinnedObject))
                            Catch ex As Exception : setStatus(s, ex) : End Try
                            cnt = 0
                            ' Mode 0 mirrors the first input to the first output.
                            If cvmode = 0 Then outV(0) = inV(0)
                            If lchs Then
                                For Each ch As extch In lch.ToArray
                                    extd.send(ch.addr, outV(cnt), True)
                                    cnt += 1
                                Next
                            End If
                            Thread.Sleep(60)
                        End While
                    Catch ex As Exception
                        ' Any failure inside a configuration pass is wrapped in vpex and handled
                        ' by the outer catch, which releases the capture.
                        Throw New vpex(ag.co(-1827591856), ex, ag.co(-1827580292))
                    Finally
                        ' Runs on every exit from the pass, normal or not, so the native context
                        ' is disposed before the next initCv.
                        dp.width = 0
                        cv4vpDispose(arr)
                    End Try
                End While
                cv4vpCaptureRelease(capture)
            Catch ex As Exception
                Try : cv4vpCaptureRelease(capture) : Catch : End Try
                If Not rte Then
                    If extd.running Then
                        ' A True result from errmsg, or a Yes answer, ends the thread; otherwise
                        ' the outer loop tries to open a source again.
                        If extd.errmsg(ex, ag.co(-1827559973), String.Empty) Then GoTo openexit
                        If MessageBox.Show(Globals.mf, ag.co(-1827591501), ag.co(-1827591515), MessageBoxButtons.YesNo) = DialogResult.Yes Then GoTo openexit
                    End If
                End If
                rte = False
            End Try
        End While
' Reached after a stop request or when the outer loop ends with extd.running False; it releases
' both pinned arrays and propF.
openexit:
        ib.Free()
        ob.Free()
        propF.free()
    End Sub

    ''' <summary>
    ''' Maps each 4-bit sample to a byte value; 17 entries, indices 0 to 16.
    ''' </summary>
    Public Shared picv(16) As Byte
    ''' <summary>
    ''' Decodes 240×200 gray: one 4-bit sample per pixel read in order through picv, stored as r and
    ''' as three equal bytes in id. p never resets, so rows follow each other at 240 × 3 = 720
    ''' bytes.
    ''' </summary>
    Public Overloads Shared Sub doHiFrame(ByVal propf As propImage)
        Dim p, j, i, ptr As Integer
        Dim v As Byte
        With propf
            .width = 240 : .height = 200
            .hascol = False : .hashsv = False
            ptr = 0
            j = 0
            Do
                i = 0
                Do
                    v = picv(extd.tv.get4bit(ptr))
                    propf.rowd(j).cold(i).r = v
                    propf.id(p) = v
                    propf.id(p + 1) = v
                    propf.id(p + 2) = v
                    ptr += 1
                    p += 3
                    i += 1
                Loop While i < 240
                j += 1
            Loop While j < 200
        End With
    End Sub
    ''' <summary>
    ''' Decodes 120×100 gray from 12,000 consecutive 4-bit samples; p restarts at j*720 each row, so
    ''' each row fills the first 360 bytes of a 720-byte stride.
    ''' </summary>
    Public Overloads Shared Sub doLoFrame(ByVal propf As propImage)
        Dim p, j, i, ptr As Integer
        Dim v As Byte
        With propf
            .width = 120 : .height = 100
            .hascol = False : .hashsv = False
            ptr = 0
            j = 0
            Do
                p = j * 720
                i = 0
                Do
                    v = picv(extd.tv.get4bit(ptr))
                    propf.rowd(j).cold(i).r = v
                    propf.id(p) = v
                    propf.id(p + 1) = v
                    propf.id(p + 2) = v
                    p += 3
                    ptr += 1
                    i += 1
                Loop While i < 120
                j += 1
            Loop While j < 100
        End With
    End Sub
    ''' <summary>
    ''' Decodes 120 rows of 92 colour pixels. For each row, the chroma bytes start at j*140+46 and
    ''' the 4-bit luma samples at j*280. The first two chroma bytes, minus 90, give the row
    ''' reference (u, v). Writes BGR into id at a 720-byte stride.
    ''' </summary>
    Public Overloads Shared Sub doHSVFrame(ByVal propf As propImage, ByVal bw As Integer)
        Dim i As Integer
        Dim u, v, v1, v2 As Integer
        Dim prevI, prevQ As Integer
        Dim ry, rcb As Integer
        Dim scl As Double
        Dim rowAng, ang As Double
        Dim ptr, ptrc, ptrh, ptri, ptrj, j As Integer
        Dim Z As Byte
        With propf
            .width = 90 : .height = 60 * 2 - 1 : .hascol = True : .hashsv = True
            j = 0
            Do
                ptri = j * 720
                ptrc = j * 4 * 35 + 46
                ptrh = j * 8 * 35 + 0
                u = extd.tv.getbyte(ptrc) - 90
                v = extd.tv.getbyte(ptrc + 1) - 90
                ptrc += 2
                propf.rowd(j).bi = u
                propf.rowd(j).bq = v
                rowAng = Math.Atan2(u, v)
                For i = 0 To 91
                    ptrj = i
                    ' Luma is the 4-bit sample times 8, so 0 to 120.
                    Z = CByte(extd.tv.get4bit(ptrh) * 8)
                    ptr = extd.tv.getbyte(ptrc)
                    ' Even offsets update v2 and odd offsets update v1, each as the wrapped
                    ' difference from the previous byte of the same parity, minus 45. For example,
                    ' 10 after 250 gives (-240 And 255) - 45 = -29. prevI and prevQ are not reset
                    ' between rows.
                    If ptrc Mod 2 = 0 Then
                        v2 = ((ptr - prevQ) And 255) - 45
                        prevQ = ptr
                    Else
                        v1 = ((ptr - prevI) And 255) - 45
                        prevI = ptr
                    End If
                    ptrh += 1
                    ptrc += 1
                    ang = Math.Atan2(v1, v2)
                    propf.rowd(j).cold(ptrj).ci = v1
                    propf.rowd(j).cold(ptrj).cq = v2
                    ' Rotates the pixel chroma by the row reference and doubles it, before
                    ' clamping to ±152 and ±134.
                    ry = (v1 * v - v2 * u) * 2
                    rcb = (-v2 * v - v1 * u) * 2
                    propf.rowd(j).cold(ptrj).i = ry
                    propf.rowd(j).cold(ptrj).q = rcb
                    ry = inrange(ry, -152, 152)
                    rcb = inrange(rcb, -256 * 134 \ (256), 256 * 134 \ 256)
                    ' Chroma is scaled by √Z/32, so Z = 64 gives 0.25, and the maximum Z of 120
                    ' gives about 0.34.
                    scl = Math.Sqrt(Z) / 2 ^ 5
                    ry = CInt(ry * scl)
                    rcb = CInt(rcb * scl)
                    propf.rowd(j).cold(ptrj).l = Z
                    ' pd is the pixel's chroma angle relative to the row reference, in whole
                    ' degrees.
                    propf.rowd(j).cold(ptrj).pd = CInt((ang - rowAng) * 180 / Math.PI)
                    ' These coefficients are those of the standard YIQ-to-RGB conversion, with Z
                    ' as Y, clamped to 0 to 255.
                    propf.rowd(j).cold(ptrj).r = inrange(Z + 0.956 * ry + 0.62 * rcb, 0, 255)
                    propf.rowd(j).cold(ptrj).g = inrange(Z - 0.272 * ry - 0.647 * rcb, 0, 255)
                    propf.rowd(j).cold(ptrj).b = inrange(Z - 1.107 * ry + 1.705 * rcb, 0, 255)
                    propf.id(ptri + 2) = .rowd(j).cold(ptrj).r
                    propf.id(ptri + 1) = .rowd(j).cold(ptrj).g
                    propf.id(ptri) = .rowd(j).cold(ptrj).b
                    ptri += 3
                Next
                j += 1
            Loop While j < 120
        End With
    End Sub
    ''' <summary>
    ''' Performs the same decode as doHSVFrame, with identical offsets and arithmetic.
    ''' </summary>
    Public Overloads Shared Sub doHSVFrame2(ByVal propf As propImage, ByVal bw As Integer)
        Dim i As Integer
        Dim u, v, v1, v2 As Integer
        Dim prevI, prevQ As Integer
        Dim ry, rcb As Integer
        Dim scl As Double
        Dim rowAng, ang As Double
        Dim ptr, ptrc, ptrh, ptri, ptrj, j As Integer
        Dim Z As Byte
        With propf
            .width = 90 : .height = 60 * 2 - 1 : .hascol = True : .hashsv = True
            j = 0
            Do
                ptri = j * 720
                ptrc = j * 4 * 35 + 46
                ptrh = j * 8 * 35
                u = extd.tv.getbyte(ptrc) - 90
                v = extd.tv.getbyte(ptrc + 1) - 90
                ptrc += 2
                propf.rowd(j).bi = u
                propf.rowd(j).bq = v
                rowAng = Math.Atan2(u, v)
                For i = 0 To 91
                    ptrj = i
                    Z = CByte(extd.tv.get4bit(ptrh) * 8)
                    ptr = extd.tv.getbyte(ptrc)
                    If ptrc Mod 2 = 0 Then
                        v2 = ((ptr - prevQ) And 255) - 45
                        prevQ = ptr
                    Else
                        v1 = ((ptr - prevI) And 255) - 45
                        prevI = ptr
                    End If
                    ptrh += 1
                    ptrc += 1
                    ang = Math.Atan2(v1, v2)
                    propf.rowd(j).cold(ptrj).ci = v1
                    propf.rowd(j).cold(ptrj).cq = v2
                    ry = (v1 * v - v2 * u) * 2
                    rcb = (-v2 * v - v1 * u) * 2
                    propf.rowd(j).cold(ptrj).i = ry
                    propf.rowd(j).cold(ptrj).q = rcb
                    ry = inrange(ry, -152, 152)
                    rcb = inrange(rcb, -256 * 134 \ (256), 256 * 134 \ 256)
                    scl = Math.Sqrt(Z) / 2 ^ 5
                    ry = CInt(ry * scl)
                    rcb = CInt(rcb * scl)
                    propf.rowd(j).cold(ptrj).l = Z
                    propf.rowd(j).cold(ptrj).pd = CInt((ang - rowAng) * 180 / Math.PI)
                    propf.rowd(j).cold(ptrj).r = inrange(Z + 0.956 * ry + 0.62 * rcb, 0, 255)
                    propf.rowd(j).cold(ptrj).g = inrange(Z - 0.272 * ry - 0.647 * rcb, 0, 255)
                    propf.rowd(j).cold(ptrj).b = inrange(Z - 1.107 * ry + 1.705 * rcb, 0, 255)
                    propf.id(ptri + 2) = .rowd(j).cold(ptrj).r
                    propf.id(ptri + 1) = .rowd(j).cold(ptrj).g
                    propf.id(ptri) = .rowd(j).cold(ptrj).b
                    ptri += 3
                Next
                j += 1
            Loop While j < 120
        End With
    End Sub
    ''' <summary>
    ''' Decodes 160×120 from one byte per pixel. In colour, bits 7–6, 5–4 and 3–2 give red, green
    ''' and blue levels 0 to 3, each times 85, and bits 1–0 are ignored. For example, 216 gives 255,
    ''' 85, 170. In gray, the byte is used as is.
    ''' </summary>
    Public Overloads Shared Sub dokyeFrame(ByVal propf As propImage, ByVal col As Boolean)
        Dim ptr, p1, j, i, p As Integer
        Dim v As Byte
        With propf
            .width = 160 : .height = 120 : .hascol = col : .hashsv = False
            j = 0
            Do
                ' p1 marks the next row at a 720-byte stride, although each row writes only 160 ×
                ' 3 = 480 bytes.
                p1 = p + 720
                i = 0
                Do
                    v = extd.tv.getbyte(ptr)
                    If col Then
                        .rowd(j).cold(i).r = CByte(v >> 6) * 85
                        .rowd(j).cold(i).g = CByte((v >> 4) And 3) * 85
                        .rowd(j).cold(i).b = CByte((v >> 2) And 3) * 85
                        propf.id(p + 2) = .rowd(j).cold(i).r
                        propf.id(p + 1) = .rowd(j).cold(i).g
                        propf.id(p) = .rowd(j).cold(i).b
                    Else
                        .rowd(j).cold(i).r = v
                        propf.id(p + 2) = v
                        propf.id(p + 1) = v
                        propf.id(p) = v
                    End If
                    p += 3
                    ptr += 1
                    i += 1
                Loop While i < 160
                p = p1
                j += 1
            Loop While j < 120
        End With
    End Sub

End Class
