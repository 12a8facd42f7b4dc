''' <summary>
''' Volts for each of the 1024 codes of a scope ADC channel in one range setting (cfgv, the range
''' bits 0, 4, 16 or 20), from the calibration longs the board keeps in its EEPROM.
''' </summary>
Public Class scalerc
    Public map(1023) As Double
    Public cfgv As Integer
    ''' <summary>
    ''' The code that reads 0 V, and the volts of one code step.
    ''' </summary>
    Public zero As Double = 512
    Public k As Double
    ''' <summary>
    ''' cfg is the EEPROM; the long at a is the code read at 0 V, at b the code read at the
    ''' reference, at c the reference in mV. Blank calibration (equal codes or no reference) keeps the
    ''' nominal range: vref volts over half the codes.
    ''' </summary>
    Public Sub init(ByVal cv As Integer, ByVal cfg() As Byte, ByVal vref As Double, ByVal a As Integer, ByVal b As Integer, ByVal c As Integer)
        cfgv = cv
        zero = 512 : k = vref / 512
        Dim z As Integer = BitConverter.ToInt32(cfg, a), t As Integer = BitConverter.ToInt32(cfg, b), mv As Integer = BitConverter.ToInt32(cfg, c)
        If t <> z AndAlso mv > 0 Then zero = z : k = mv / 1000 / (t - z)
        fill()
    End Sub
    ''' <summary>
    ''' Both range bits together: the zero shifts as s16 shifts it from s0, the step scales as both do.
    ''' </summary>
    Public Sub init(ByVal cv As Integer, ByVal s16 As scalerc, ByVal s4 As scalerc, ByVal s0 As scalerc)
        cfgv = cv
        zero = s4.zero + s16.zero - s0.zero
        k = s4.k * s16.k / s0.k
        fill()
    End Sub
    Private Sub fill()
        For i As Integer = 0 To 1023
            map(i) = (i - zero) * k
        Next
    End Sub
End Class
