Imports System.Globalization

Namespace Global.vpwidget
    ''' <summary>
    ''' One channel of the device: a long of its variable block (or an array slot) with its name,
    ''' unit, scaling, limits and how its value is shown.
    ''' </summary>
    Public Class extch
        Public Enum typeE
            int = 0
            float = 1
            text = 2
            array = 3
        End Enum
        Public name As String = String.Empty
        Public unit As String = String.Empty
        Public units As String = String.Empty
        Public type As Integer
        ''' <summary>
        ''' Display base: 10, 2 or 16; -1 text, -2 float, -3 fixed.
        ''' </summary>
        Public base As Integer = 10
        ''' <summary>
        ''' Index of the long in the variable block, or of the array slot's long after it.
        ''' </summary>
        Public boffset As Integer
        Public arrayC As Integer = -1
        Public addr As Integer
        Public blength As Integer = 4
        Public maxv As Double = Double.NaN
        Public minv As Double = Double.NaN
        Public vmax As Double = Double.NaN
        Public vmin As Double = Double.NaN
        ''' <summary>
        ''' Device units per shown unit: a shown value is the device value divided by scale.
        ''' </summary>
        Public scale As Double = 1
        Public pgain As Double = 1
        Public pgainLabel As Double = 1
        Public map() As Double
        Public newmap() As Double
        Public acdcMode As Integer
        Public isframe As Boolean
        Public setVal As Integer
        Public defaultValue As Double
        Public editValue As Double
        Public ecfgs As String = String.Empty
        Public dat As datac

        Public Sub New(ByVal owner As datac, ByVal n As String)
            dat = owner
            name = n
            ' The value editor's row for the channel starts as the bare name.
            ecfgs = n
        End Sub

        ''' <summary>
        ''' The raw long of the current sample.
        ''' </summary>
        Public Function getint() As Integer
            Dim i As Integer = dat.nowintidx + rowindex()
            If dat.vals Is Nothing OrElse i >= dat.vals.Length Then Return 0
            Return dat.vals(i)
        End Function
        ''' <summary>
        ''' Index of this channel's long inside a values row.
        ''' </summary>
        Public Function rowindex() As Integer
            If arrayC = -1 Then Return boffset
            Return dat.myd.cfg.varlen \ 4 + dat.array(arrayC).boffset
        End Function
        ''' <summary>
        ''' A raw long read as this channel's type: floats are the long's bits.
        ''' </summary>
        Public Function decode(ByVal v As Integer) As Double
            If base = -2 OrElse type = typeE.float Then Return BitConverter.ToSingle(BitConverter.GetBytes(v), 0)
            Return v
        End Function
        Public Function getdbl() As Double
            Return decode(getint())
        End Function
        ''' <summary>
        ''' Device value to shown value, through the map when the channel has one.
        ''' </summary>
        Public Function div(ByVal v As Double) As Double
            If map IsNot Nothing AndAlso map.Length > 0 Then
                Dim i As Integer = CInt(inrange(v, 0, map.Length - 1))
                Return map(i)
            End If
            Return v / scale
        End Function
        ''' <summary>
        ''' Shown value to device value.
        ''' </summary>
        Public Function mul(ByVal v As Double) As Double
            Return v * scale
        End Function
        ''' <summary>
        ''' The current value as text in the channel's base, with its prefix when asked.
        ''' </summary>
        Public Function inbase(ByVal prefix As Boolean) As String
            Dim v As Integer = getint()
            Select Case base
                Case 2
                    Return If(prefix, "%", String.Empty) & Convert.ToString(v, 2)
                Case 16
                    Return If(prefix, "$", String.Empty) & Convert.ToString(v, 16).ToUpper
                Case -1
                    Return textvalue()
                Case Else
                    Return div(decode(v)).ToString(CultureInfo.InvariantCulture)
            End Select
        End Function
        ''' <summary>
        ''' The channel's array bytes up to the first zero, for text channels.
        ''' </summary>
        Public Function textvalue() As String
            If arrayC = -1 Then Return getint().ToString
            Dim b() As Byte = dat.array(arrayC).data
            Dim n As Integer = Array.IndexOf(b, CByte(0))
            Return Text.Encoding.ASCII.GetString(b, 0, If(n < 0, b.Length, n))
        End Function
        ''' <summary>
        ''' A value with its unit, for labels.
        ''' </summary>
        Public Function tostr(ByVal v As Double) As String
            If base <> 10 AndAlso base <> -2 Then Return inbase(True)
            Return extd.sciString(div(v), "{0:0.###}{1}") & unit
        End Function
    End Class
End Namespace
