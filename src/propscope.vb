''' <summary>
''' The scope of the propscope program (mode 1): takes the frames of the board's scope slot,
''' keeps the board's EEPROM bytes and its ADC calibration (psadc), and asks for the next frame.
''' </summary>
Public Class propscope
    Public psadc As New propscopeadc
    ''' <summary>
    ''' Frames still to skip before one is taken (set after a range change).
    ''' </summary>
    Public delay As Integer
    Public cfg As Byte() = New Byte() {}
    Public frames As Integer
    Public lastclk As Integer
    ''' <summary>
    ''' Copies the samples of the scope block at pos (after its 44-byte header) into qsdata.
    ''' </summary>
    Public Sub getframe(ByVal pos As Integer, ByVal b() As Byte, ByVal clk As Integer)
        Buffer.BlockCopy(b, pos + 44, extd.qsdata, 0, Math.Min(extd.qslen - 44, extd.qsdata.Length * 4))
        lastclk = clk
        frames += 1
        extd.frametriggered = True
    End Sub
    ''' <summary>
    ''' Sends the ADC range bits of both channels (channel 1's shifted up by one, as hwadjust reads
    ''' them back) to the scope block, then asks for a frame.
    ''' </summary>
    Public Sub doupdateframe()
        d.com.Send(extd.qsptr + 12, psadc.curscalercfg(0) Or (psadc.curscalercfg(1) << 1), False)
        extd.singleshot = False
        d.com.Sendcmd(3, True)
    End Sub
    ''' <summary>
    ''' Sets both channels' volts/div from the values kept in extd.data.
    ''' </summary>
    Public Sub initverts()
        For ch As Integer = 0 To 1
            Dim k As String = strtab.getstr(-1827557237) & ch.ToString
            If extd.data.ContainsKey(k) Then psadc.setvert(ch, CStr(extd.data(k)))
        Next
    End Sub
    Public ReadOnly Property stat As String
        Get
            Return String.Format("{0}scope frames {1}, adc {2} {3}", vbCrLf, frames, psadc.curscalercfg(0), psadc.curscalercfg(1))
        End Get
    End Property
End Class
