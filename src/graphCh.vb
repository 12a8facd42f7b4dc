''' <summary>
''' One channel of a graph: the channel, its pen width, its scale (cntPdiv shown units a division,
''' cntmid at the middle) and what the graph's window shows of it.
''' </summary>
Public Class graphCh
    Public g As graphV
    Public ext As extch
    Public width As Integer
    Public cntPdiv, cntmid As Double
    Public min, max, avg, rms, freq As Double
    ''' <summary>
    ''' The shown values of the window, one for each x from the graph's leftx.
    ''' </summary>
    Public v() As Double = New Double() {}

    Public Sub New(ByVal gr As graphV, ByVal e As extch, ByVal w As Integer)
        g = gr
        ext = e
        width = Math.Max(1, w)
    End Sub
    ''' <summary>
    ''' The shown value at screen x of the graph's window (set by initLoop); a frame channel reads
    ''' the device's last frame.
    ''' </summary>
    Public Function forx(ByVal x As Integer) As Double
        If ext.isframe Then Return ext.div(ext.decode(extd.qsdata(Math.Min(Math.Max(0, x - g.leftx), extd.qsdata.Length - 1))))
        Return ext.div(ext.decode(d.dat.vals(g.rowat(x) * d.dat.intspacket + ext.rowindex)))
    End Function
    ''' <summary>
    ''' Reads the window and measures it: min, max, average, rms and the frequency of the rises
    ''' through the average.
    ''' </summary>
    Public Sub measure()
        ReDim v(g.xl - 1)
        Dim s, s2 As Double
        Dim n, f, l As Integer
        For i As Integer = 0 To g.xl - 1
            v(i) = forx(g.leftx + i)
            s += v(i)
            s2 += v(i) * v(i)
        Next
        min = v.Min
        max = v.Max
        avg = s / v.Length
        rms = Math.Sqrt(s2 / v.Length)
        For i As Integer = 1 To v.Length - 1
            If v(i - 1) < avg AndAlso v(i) >= avg Then
                If n = 0 Then f = i
                l = i
                n += 1
            End If
        Next
        freq = If(n > 1, (n - 1) / ((l - f) * g.timePixel), Double.NaN)
    End Sub
    ''' <summary>
    ''' Fits the scale to the channel's limits, or to its data where it has none.
    ''' </summary>
    Public Sub autoscale()
        Dim lo As Double = If(Double.IsNaN(ext.minv), min, ext.minv)
        Dim hi As Double = If(Double.IsNaN(ext.maxv), max, ext.maxv)
        Dim off As Integer
        cntPdiv = extd.niceScale((hi - lo) / 6, off)
        cntmid = (hi + lo) / 2
    End Sub
End Class
