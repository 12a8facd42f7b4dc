Imports System.IO.Ports

Namespace Global.vpwidget
    ''' <summary>
    ''' The known ports, from the port list setting and the system's serial ports, and which of
    ''' them are present.
    ''' </summary>
    Public Class portlC
        Public d As New Dictionary(Of String, portd)
        Public list As New List(Of portd)
        ''' <summary>
        ''' Set when the link may try every present port.
        ''' </summary>
        Public isautomode As Boolean = True

        Public Sub New(ByVal cfg As String)
            refresh(cfg)
        End Sub
        ''' <summary>
        ''' Reads the setting's ports (one a line), adds the system's serial ports and lists those
        ''' present. A known port keeps its object, so a chosen port stays the same.
        ''' </summary>
        Public Sub refresh(ByVal cfg As String)
            For Each l As String In split(If(cfg, String.Empty).Replace(vbCr, String.Empty), vbLf)
                Dim p As portd = portd.fromtext(l)
                If p Is Nothing Then Continue For
                If d.ContainsKey(p.port) Then
                    With d(p.port)
                        .name = p.name : .portbaud = p.portbaud : .bluetooth = p.bluetooth : .auto = p.auto : .description = p.description
                    End With
                Else
                    d(p.port) = p
                End If
            Next
            For Each n As String In SerialPort.GetPortNames
                If Not d.ContainsKey(n) Then d(n) = New portd(n, n)
            Next
            mark()
        End Sub
        ''' <summary>
        ''' Marks each known port present when the system has it, and lists those. It runs on the
        ''' port mapping thread too, so it reads a copy of the ports the program may be adding to.
        ''' </summary>
        Public Sub mark()
            Dim sys As New List(Of String)(SerialPort.GetPortNames)
            Dim l As New List(Of portd)
            For Each p As portd In d.Values.ToArray
                p.present = sys.Contains(p.port) OrElse (p.port.StartsWith("/") AndAlso IO.File.Exists(p.port))
                If p.present Then l.Add(p)
            Next
            list = l
        End Sub
        ''' <summary>
        ''' The port named by a setting, added when unknown; Nothing for an empty name.
        ''' </summary>
        Public Function find(ByVal port As String) As portd
            If String.IsNullOrEmpty(port) Then Return Nothing
            If Not d.ContainsKey(port) Then d(port) = New portd(port, port) : mark()
            Return d(port)
        End Function
        ''' <summary>
        ''' The port list setting.
        ''' </summary>
        Public ReadOnly Property text As String
            Get
                Dim l As New List(Of String)
                For Each p As portd In d.Values
                    l.Add(p.totext)
                Next
                Return joinc(l, vbLf)
            End Get
        End Property
    End Class
End Namespace
