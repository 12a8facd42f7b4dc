Imports System.IO
Imports System.IO.Ports
Imports System.Threading

Namespace Global.vpwidget
    ''' <summary>
    ''' A serial port. A reader thread collects what arrives: read and readbyte take it from the
    ''' queue, and after OpenStream it is handed on to the link's receive handler instead.
    ''' </summary>
    Public Class portc
        ''' <summary>
        ''' A receive handler: count is the number of bytes in the buffer on entry and the number
        ''' kept at its start on return.
        ''' </summary>
        Public Delegate Sub iod(ByRef count As Integer)

        Public portname As String
        Private sp As SerialPort
        Private s As Stream
        Private q As New Queue(Of Byte)
        Private reader As Thread
        Private rx, errh As iod
        Private buf() As Byte
        Private kept As Integer
        Private _baud As Integer
        Private _dtr As Boolean
        Private ioerr As Boolean
        Public bytesout, bytesin As Long

        Public Sub New(ByVal name As String, ByVal baud As Integer)
            portname = name
            _baud = If(baud > 0, baud, 115200)
            Try
                sp = New SerialPort(name, _baud, Parity.None, 8, StopBits.One)
                sp.Open()
                s = sp.BaseStream
            Catch ex As Exception
                ' A pseudo-terminal cannot be opened as a serial port: its path is read and written
                ' as a plain stream.
                sp = Nothing
                If Not File.Exists(name) Then Throw
                s = New FileStream(name, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1, False)
            End Try
            reader = New Thread(AddressOf readloop) With {.IsBackground = True, .Name = "port " & name}
            reader.Start()
        End Sub

        Private Sub readloop()
            Dim tmp(4095) As Byte
            Try
                While s IsNot Nothing
                    Dim n As Integer = s.Read(tmp, 0, tmp.Length)
                    If n <= 0 Then Thread.Sleep(5) : Continue While
                    bytesin += n
                    SyncLock q
                        For i As Integer = 0 To n - 1
                            q.Enqueue(tmp(i))
                        Next
                    End SyncLock
                    If rx IsNot Nothing Then deliver()
                End While
            Catch ex As Exception
                If s IsNot Nothing Then
                    ioerr = True
                    Tracer("port " & portname & ": " & ex.Message, 1)
                    Dim c As Integer = 0
                    If errh IsNot Nothing Then errh(c)
                End If
            End Try
        End Sub
        ''' <summary>
        ''' Moves queued bytes after those the handler kept and lets it decode them.
        ''' </summary>
        Private Sub deliver()
            SyncLock Me
                SyncLock q
                    While q.Count > 0 AndAlso kept < buf.Length
                        buf(kept) = q.Dequeue
                        kept += 1
                    End While
                End SyncLock
                Dim c As Integer = kept
                rx(c)
                kept = Math.Max(0, Math.Min(c, buf.Length))
            End SyncLock
        End Sub

        ''' <summary>
        ''' Sets the rate and from now on hands every received byte to rx through buffer b.
        ''' </summary>
        Public Sub OpenStream(ByVal rxh As iod, ByVal errhandler As iod, ByVal baud As Integer, ByVal b() As Byte)
            baudrate = baud
            SyncLock Me
                buf = b
                kept = 0
                errh = errhandler
                rx = rxh
            End SyncLock
            If q.Count > 0 Then deliver()
        End Sub
        Public Property baudrate As Integer
            Get
                Return _baud
            End Get
            Set(ByVal value As Integer)
                If value <= 0 Then Return
                _baud = value
                If sp IsNot Nothing AndAlso sp.IsOpen Then sp.BaudRate = value
            End Set
        End Property
        Public Property dtrenable As Boolean
            Get
                Return _dtr
            End Get
            Set(ByVal value As Boolean)
                _dtr = value
                If sp IsNot Nothing AndAlso sp.IsOpen Then sp.DtrEnable = value
            End Set
        End Property
        Public Function isopen() As Boolean
            Return s IsNot Nothing AndAlso Not ioerr
        End Function
        Public Function bytestoread() As Integer
            SyncLock q
                Return q.Count
            End SyncLock
        End Function
        Public Sub discardinbuffer()
            SyncLock q
                q.Clear()
            End SyncLock
        End Sub
        ''' <summary>
        ''' Takes up to n queued bytes into b at off and returns how many it took.
        ''' </summary>
        Public Function read(ByVal b() As Byte, ByVal off As Integer, ByVal n As Integer) As Integer
            Dim i As Integer
            SyncLock q
                While i < n AndAlso q.Count > 0
                    b(off + i) = q.Dequeue
                    i += 1
                End While
            End SyncLock
            Return i
        End Function
        ''' <summary>
        ''' The next received byte, or -1 when none waits.
        ''' </summary>
        Public Function readbyte() As Integer
            SyncLock q
                If q.Count = 0 Then Return -1
                Return q.Dequeue
            End SyncLock
        End Function
        Public Sub write(ByVal b() As Byte, ByVal off As Integer, ByVal n As Integer)
            If n <= 0 Then Return
            s.Write(b, off, n)
            s.Flush()
            bytesout += n
        End Sub
        ''' <summary>
        ''' Writes the first len bytes of b and empties the queue by setting len to 0.
        ''' </summary>
        Public Sub flush(ByVal b() As Byte, ByRef len As Integer)
            If len > 0 AndAlso isopen() Then write(b, 0, len)
            len = 0
        End Sub
        Public Sub close()
            Dim st As Stream = s
            s = Nothing
            rx = Nothing
            Try
                If sp IsNot Nothing Then sp.Close() Else If st IsNot Nothing Then st.Close()
            Catch ex As Exception
            End Try
        End Sub
    End Class
End Namespace
