''' <summary>
''' The scope board as its EEPROM (Globals.mpscope.cfg) describes it: its name (bytes 128-143) and
''' the input gain of each channel (longs at 112 and 116, in thousandths; blank means 1).
''' </summary>
Public Class eeprom
    Public name As String = String.Empty
    Public pgain1 As Double = 1
    Public pgain2 As Double = 1
    Public Shared Function board() As eeprom
        Dim e As New eeprom
        Dim b() As Byte = Globals.mpscope.cfg
        If b.Length < 144 Then Return e
        e.name = Text.Encoding.ASCII.GetString(b, 128, 16).TrimEnd(ControlChars.NullChar, ChrW(255))
        e.pgain1 = gain(b, 112)
        e.pgain2 = gain(b, 116)
        Return e
    End Function
    Private Shared Function gain(ByVal b() As Byte, ByVal o As Integer) As Double
        Dim v As Integer = BitConverter.ToInt32(b, o)
        Return If(v > 0, v / 1000, 1)
    End Function
End Class
