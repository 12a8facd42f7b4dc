' Plain stand-in for the NKH.MindSqualls library (a LEGO NXT brick over USB or Bluetooth), written
' from the program's calls; no real brick: the brick's memory, motors and sensors are kept in memory.
Imports System.IO

Namespace NKH.MindSqualls

    Public Class BlockAdapter

        ''' <summary>One motor, servo or tone order, as the program fills it in.</summary>
        Public Class doS
            Public setmotor As Boolean
            Public power As Integer
            Public tacholimit As Integer
            Public servo As Boolean
            Public freq As Integer
            Public duration As Integer
            Public tone As Boolean
        End Class

        Private ReadOnly gate As New Object
        Private ReadOnly memory As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
        Private port As String
        Private connected As Boolean
        Private program As String
        Private output As String = String.Empty
        Private motorPower, motorTacho, servoAngle, toneFreq, toneDuration As Integer
        Private travelled As Long

        ''' <summary>The name of the brick on a port, or an empty string when there is no port.</summary>
        Public Function identify(port As String) As String
            If String.IsNullOrEmpty(port) Then Return String.Empty
            SyncLock gate
                Me.port = port
            End SyncLock
            If port = "SimBot" Then Return "NXT SimBot"
            Return "NXT on " & port
        End Function

        ''' <summary>Copies a program file into the brick's memory and starts it when asked.</summary>
        Public Function upload(file As String, name As String, run As Boolean) As String
            If Not IO.File.Exists(file) Then Return "Upload failed: " & file & " not found"
            Dim data As Byte() = IO.File.ReadAllBytes(file)
            SyncLock gate
                memory(name) = data
                If run Then
                    program = name
                    output = name & vbLf
                End If
            End SyncLock
            Return "Uploaded " & name & " (" & data.Length & " bytes)" & If(run, ", running", String.Empty)
        End Function

        Public Function [stop]() As String
            SyncLock gate
                If program Is Nothing Then Return "No program running"
                Dim name As String = program
                program = Nothing
                output = String.Empty
                motorPower = 0
                Return "Stopped " & name
            End SyncLock
        End Function

        Public ReadOnly Property running As Boolean
            Get
                SyncLock gate
                    Return program IsNot Nothing
                End SyncLock
            End Get
        End Property

        ''' <summary>Text the running program printed since the last call; each text is given once.</summary>
        Public Function rx() As String
            SyncLock gate
                If program Is Nothing Then Return String.Empty
                Dim s As String = output
                output = String.Empty
                Return s
            End SyncLock
        End Function

        ''' <summary>
        ''' A sensor reading on port pt for sensor type tp and mode op, worked out from the motor,
        ''' servo and tone orders given so far.
        ''' </summary>
        Public Function read(pt As Integer, tp As Integer, op As Integer) As Integer
            SyncLock gate
                If Not connected Then Throw New InvalidOperationException("The NXT is not connected.")
                Select Case tp
                    Case 0 : Return 0
                    Case 1 : Return If(travelled >= 100 * (pt + 1), 1, 0)
                    Case 2 : Return CInt((30 + 10 * pt + travelled \ 4) Mod 100)
                    Case 3 : Return CInt((17 * op + 40 * pt + travelled) Mod 1024)
                    Case 4 : Return CInt(255 - (travelled \ 2) Mod 256) + op
                    Case 5 : Return If(op = 3, motorTacho, CInt(travelled Mod 360) + 90 * op)
                    Case 6 : Return (servoAngle + 90 * pt + 360) Mod 360
                    Case 7 : Return 10 * motorPower + op
                    Case 8 : Return If(toneFreq > 0, Math.Min(100, toneFreq \ 20), 5 + pt) + op
                    Case Else : Return 100 * pt + 10 * tp + op
                End Select
            End SyncLock
        End Function

        ''' <summary>Battery level in millivolts: 8200 when fresh, less for every motor turn.</summary>
        Public ReadOnly Property batt As Integer
            Get
                SyncLock gate
                    Return CInt(Math.Max(6000, 8200 - travelled \ 50))
                End SyncLock
            End Get
        End Property

        Public Function initC() As String
            SyncLock gate
                connected = True
                Return "NXT connected" & If(port Is Nothing, String.Empty, " on " & port)
            End SyncLock
        End Function

        Public Function closeC() As String
            SyncLock gate
                If Not connected Then Return "NXT was not connected"
                connected = False
                motorPower = 0
                Return "NXT connection closed"
            End SyncLock
        End Function

        Public ReadOnly Property isconnected As Boolean
            Get
                SyncLock gate
                    Return connected
                End SyncLock
            End Get
        End Property

        ''' <summary>Records a motor, servo or tone order and says what the brick did.</summary>
        Public Function drive(ds As doS, kind As String) As String
            SyncLock gate
                If Not connected Then Throw New InvalidOperationException("The NXT is not connected.")
                If ds.tone Then
                    toneFreq = ds.freq
                    toneDuration = ds.duration
                    Return String.Format("{0}: tone {1} Hz for {2} ms", kind, toneFreq, toneDuration)
                End If
                If Not (ds.setmotor Or ds.servo) Then Return kind & ": nothing to do"
                Dim turn As Integer = Math.Abs(ds.tacholimit)
                Dim dir As Integer = Math.Sign(ds.power)
                motorPower = ds.power
                motorTacho += dir * turn
                travelled += turn
                If ds.servo Then
                    servoAngle = (servoAngle + dir * turn) Mod 360
                    Return String.Format("{0}: servo at {1} degrees, power {2}", kind, servoAngle, motorPower)
                End If
                Return String.Format("{0}: power {1}, tacho limit {2}, tacho count {3}", kind, motorPower, ds.tacholimit, motorTacho)
            End SyncLock
        End Function
    End Class
End Namespace
