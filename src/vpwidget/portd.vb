Namespace Global.vpwidget
    ''' <summary>
    ''' A device port as the user knows it: a name, the port path, its rate and options, and
    ''' whether it is present now.
    ''' </summary>
    Public Class portd
        Public name As String
        Public port As String
        Public description As String = String.Empty
        Public portbaud As Integer = 115200
        Public auto As Boolean
        ''' <summary>
        ''' "delay,PIN" of a Bluetooth link, or empty.
        ''' </summary>
        Public bluetooth As String = String.Empty
        Public present As Boolean

        Public Sub New(ByVal n As String, ByVal p As String)
            name = n
            port = p
        End Sub
        ''' <summary>
        ''' The setting that names this port.
        ''' </summary>
        Public ReadOnly Property cfg As String
            Get
                Return port
            End Get
        End Property
        ''' <summary>
        ''' One line of the port list setting: port, name, rate, Bluetooth, auto, description.
        ''' </summary>
        Public Function totext() As String
            Return String.Join(vbTab, port, name, portbaud.ToString, bluetooth, If(auto, "1", "0"), description)
        End Function
        Public Shared Function fromtext(ByVal s As String) As portd
            Dim f() As String = s.Split(ControlChars.Tab)
            If f(0).Trim = String.Empty Then Return Nothing
            Dim p As New portd(If(f.Length > 1 AndAlso f(1) > String.Empty, f(1), f(0)), f(0))
            If f.Length > 2 AndAlso vali(f(2)) > 0 Then p.portbaud = vali(f(2))
            If f.Length > 3 Then p.bluetooth = f(3)
            If f.Length > 4 Then p.auto = f(4) = "1"
            If f.Length > 5 Then p.description = f(5)
            Return p
        End Function
    End Class
End Namespace
