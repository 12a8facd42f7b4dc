Namespace Global.vpwidget
    ''' <summary>
    ''' A robot the program drives: move, turn, servos, motors, sound, colour and its sensors.
    ''' Each robot kind overrides the commands it has.
    ''' </summary>
    Public Class runC
        Public Enum typen
            none = 0
            nxt = 1
            prop = 2
        End Enum
        Public type As typen
        Public sensors As New List(Of sensorc)
        Public batlevel As Integer
        ''' <summary>
        ''' Cruise speed used by move and turn.
        ''' </summary>
        Public motorcruise As Integer = 50
        Public problem As String = String.Empty
        Public log As New List(Of String)

        Public ReadOnly Property running As Boolean
            Get
                Return extd.running
            End Get
        End Property
        Public Sub logm(ByVal s As String)
            log.Add(s)
            Tracer(s, 0)
        End Sub
        ''' <summary>
        ''' Records what went wrong, and with what, for the runner's caller.
        ''' </summary>
        Public Sub setProblem(ByVal o As Object, ByVal s As String)
            problem = s
            logm(s)
        End Sub

        ' A robot kind without a command reports it as its problem.
        Public Overridable Sub connect(ByVal c As String, ByVal cvar As Dictionary(Of String, String))
            setProblem(c, "this device has no robot runner")
        End Sub
        Public Overridable Sub close()
            sensors.Clear()
        End Sub
        Public Overridable Function isconnected() As Boolean
            Return False
        End Function
        Public Overridable Function getval(ByVal pt As Integer, ByVal tp As Integer, ByVal op As Integer) As Integer
            setProblem(pt, "this robot has no sensor " & pt)
            Return 0
        End Function
        Public Overridable Function getmsturn(ByVal deg As Integer, ByVal sp As Integer) As Integer
            Return 0
        End Function
        Public Overridable Function moveturn(ByVal mm As Integer, ByVal turn As Integer) As Boolean
            setProblem(mm, "this robot cannot move")
            Return False
        End Function
        Public Overridable Function turn(ByVal deg As Integer) As Boolean
            setProblem(deg, "this robot cannot turn")
            Return False
        End Function
        Public Overridable Sub setmotor(ByVal ml As Integer, ByVal mr As Integer)
            setProblem(ml, "this robot has no motors")
        End Sub
        Public Overridable Sub servo(ByVal id As Integer, ByVal ang As Integer)
            setProblem(id, "this robot has no servo " & id)
        End Sub
        Public Overridable Sub sound(ByVal freq As Integer, ByVal dur As Integer)
            setProblem(freq, "this robot has no sound")
        End Sub
        ''' <summary>
        ''' Reads every sensor into its val.
        ''' </summary>
        Public Overridable Sub updatesensors()
            For Each s As sensorc In sensors
                s.val = getval(s.pt, s.tp, s.op).ToString
            Next
        End Sub
        Public Overridable Sub resetsensors()
            sensors.Clear()
        End Sub
        Public Overridable Sub init()
            problem = String.Empty
        End Sub
        ''' <summary>
        ''' The sensor panel: one line per sensor with its value.
        ''' </summary>
        Public Overridable Sub paint(ByVal g As Graphics, ByVal f As Font)
            Dim y As Integer
            For Each s As sensorc In sensors
                g.DrawString(s.name & ": " & s.val, f, Brushes.Black, 6, y)
                y += f.Height
            Next
        End Sub
        ''' <summary>
        ''' Sends longs to the robot's command area; a robot without one ignores them.
        ''' </summary>
        Public Overridable Sub sendInts(ByVal s1() As Integer)
            setProblem(s1, "this robot takes no data")
        End Sub
        Public Overridable Sub updcruise()
            setmotor(motorcruise, motorcruise)
        End Sub
        Public Overridable Sub setcolor(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer)
            setProblem(Nothing, "this robot has no colour light")
        End Sub
    End Class

    ''' <summary>
    ''' A sensor of a robot: its port, type and mode, and the last value read.
    ''' </summary>
    Public Class sensorc
        Public name As String
        Public o As Object
        Public pt, tp, op As Integer
        Public val As String = String.Empty
        Public Sub New(ByVal n As String, ByVal owner As Object)
            name = n
            o = owner
        End Sub
    End Class
End Namespace
