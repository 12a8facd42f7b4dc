Imports System.Threading

Namespace Global.vpwidget
    ''' <summary>
    ''' One device kind: how its source is compiled and loaded, its link, its configuration and
    ''' its data. Each device class overrides what it can do; the others answer that it cannot.
    ''' </summary>
    Public Class compilerC
        ''' <summary>
        ''' What a link attempt is asked to do. connect is 1 (MExtData.connectProp sets it so).
        ''' </summary>
        Public Enum doS
            generinfo = 0
            connect = 1
            load = 2
            press = 3
            getversion = 4
            img2file = 5
            img2string = 6
            getdocs = 7
            compileOnly = 8
            debugrun = 9
            compilerun = 10
            debugC = 11
            img = 12
            Compile = compileOnly
        End Enum

        ''' <summary>
        ''' A compile error: the file, its message, the line (0-based) with the lines around it,
        ''' and the byte range to mark.
        ''' </summary>
        Public Class CompileErr
            Public Filename As String = String.Empty
            Public [Error] As String = String.Empty
            Public msg As String = String.Empty
            Public Detail As String = String.Empty
            Public line As Integer
            Public l1, l2, l3 As String
            Public ByteStart, ByteLength As Integer
        End Class

        ''' <summary>
        ''' A pattern of a tool's output that a compiler parses.
        ''' </summary>
        Public Class compileParseItem
        End Class

        ''' <summary>
        ''' The outcome and log of the last compile, load and connect.
        ''' </summary>
        Public Class resultC
            Public Compile As New CompileErr
            Public Exception As Exception
            Public build As String = String.Empty
            Public load As String = String.Empty
            Public config As String = String.Empty
            Public logstr As String = String.Empty
            Public dbgfile As String = String.Empty
            Public found, auto, noswitchview As Boolean
            Public cfgb As Integer
            ''' <summary>
            ''' 1 when a configuration arrived and is to be applied, 0 when none came, -1 when it
            ''' cannot be applied.
            ''' </summary>
            Public connectid As Integer
            Private log As New Text.StringBuilder
            Public Sub init()
                Compile = New CompileErr
                Exception = Nothing
                build = String.Empty : load = String.Empty : config = String.Empty : logstr = String.Empty
                found = False : cfgb = 0 : connectid = 0
                SyncLock log
                    log.Clear()
                End SyncLock
            End Sub
            Public Sub logm(ByVal s As String)
                SyncLock log
                    If log.Length > 100000 Then log.Remove(0, 50000)
                    log.AppendLine(s)
                End SyncLock
                Tracer(s, 0)
            End Sub
            Public Function getlog() As String
                SyncLock log
                    Return log.ToString
                End SyncLock
            End Function
        End Class

        ''' <summary>
        ''' The background mapping of present ports, started once by switchdevice.
        ''' </summary>
        Public Class mapc
            ''' <summary>
            ''' Marks each listed port present or not, once a second, until the thread is ended.
            ''' </summary>
            Public Shared Sub domaps()
                Try
                    While True
                        If extd IsNot Nothing AndAlso extd.portlist IsNot Nothing Then extd.portlist.mark()
                        Thread.Sleep(1000)
                    End While
                Catch ex As ThreadAbortException
                End Try
            End Sub
        End Class

        Public id As Integer
        Public name As String = String.Empty
        Public nick As String
        Public ext As String = String.Empty
        Public fn As String = String.Empty
        Public rslt As String = String.Empty
        Public cbinary As String = String.Empty
        Public ftitle As String = String.Empty
        Public hw As String = String.Empty
        Public whenshown, livedit, initvar As String
        Public doconfig, hidemenu, noconnect As Boolean
        ''' <summary>
        ''' A device connects after loading unless its kind says otherwise.
        ''' </summary>
        Public canconnect As Boolean = True
        Public haslivevalues, livevalues As Boolean
        Public connected As Boolean
        Public toEEPROM, dostop, noVP, wDBg, dontShowCompileError As Boolean
        Public actualbaud As Integer
        Public how As doS
        Public com As ComlinkC
        Public portd As portd
        Public custom As customC.nodeC
        Public cfg As New cfgC(Me)
        Public dat As datac
        Public lresult As New resultC

        ''' <summary>
        ''' The status line after a connect: device, port and rate.
        ''' </summary>
        Public Function connectstr() As String
            Return String.Format("{0} connected on {1} at {2} baud", name, If(portd Is Nothing, "?", portd.name), actualbaud)
        End Function

        Public Overridable Function compile(ByRef didcom As Boolean) As Boolean
            lresult.Compile.Error = name & " has no compiler"
            Return False
        End Function
        Public Overridable Function loadimg(ByVal mode As Integer) As Boolean
            lresult.load = name & " cannot load an image"
            Return False
        End Function
        Public Overridable Function doReset() As Boolean
            Return True
        End Function
        Public Overridable Function getDocs() As Boolean
            Return False
        End Function
        Public Overridable Function getrunner() As runC
            Return Nothing
        End Function
        ''' <summary>
        ''' Address of control variable n on the device.
        ''' </summary>
        Public Overridable Function controlvaraddr(ByVal n As Integer) As Integer
            Return cfg.varptr + cfg.varlen + n * 4
        End Function
        Public Overridable Function stopbot() As Boolean
            Return False
        End Function
        Public Overridable Function rmcompile() As Boolean
            If cbinary > String.Empty AndAlso IO.File.Exists(cbinary) Then IO.File.Delete(cbinary)
            Return True
        End Function
        Public Overridable Function img2string() As Boolean
            Return False
        End Function
        Public Overridable Function img2file() As Boolean
            Return False
        End Function
    End Class
End Namespace
