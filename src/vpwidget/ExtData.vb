Imports System.IO
Imports System.Threading

Namespace Global.vpwidget
    ''' <summary>
    ''' The state the program shares between the link, the views and the IDE, and the services the
    ''' program overrides in MExtData.
    ''' </summary>
    Public MustInherit Class ExtData
        ''' <summary>
        ''' A part that takes numbered commands broadcast through obj: 0 abort, 1 pause, 2 reset,
        ''' 3 configuration applied, and the IDE's own numbers.
        ''' </summary>
        Public Interface doer
            Function dothis(ByVal x As Integer, Optional ByVal y As Object = Nothing) As Integer
        End Interface

        ''' <summary>
        ''' A tab of the main window or the IDE.
        ''' </summary>
        Public Class TPage
            Inherits TabPage
        End Class

        ''' <summary>
        ''' One slot of the device's data packet: its bytes as last received, where they live on
        ''' the device, their kind and where the first long lands in the values row.
        ''' </summary>
        Public Class extArray
            Public myd As compilerC
            Public data() As Byte = New Byte() {}
            Public len As Integer
            Public type As Integer
            Public propPtr As Integer
            Public boffset As Integer
            ''' <summary>
            ''' Frame format of a broadcast picture, from the status word of the config.
            ''' </summary>
            Public extra As Integer
            Public Sub New(ByVal c As compilerC)
                myd = c
            End Sub
            ''' <summary>
            ''' Sets the slot from the config and returns the number of data bytes it takes in a
            ''' packet. Slot kinds: 0 text or picture, 1 variables, 2 scope frame, 3 fifo, 4 stack and
            ''' current line; any other kind is raw bytes whose first long joins the values row.
            ''' </summary>
            Public Function init(ByVal offset As Integer, ByVal l As Integer, ByVal t As Integer, ByVal iomode As Integer) As Integer
                len = l
                type = t
                propPtr = offset
                If l <= 0 Then len = 0 : Return 0
                ReDim data(l - 1)
                Select Case t
                    Case 0
                        extd.tv = Me
                    Case 1
                        myd.cfg.varlen = l
                        myd.cfg.varptr = offset
                    Case 2
                        extd.qslen = l
                        extd.qsptr = offset
                    Case 4
                        len = 24
                        extd.dbptr = offset
                End Select
                Return len
            End Function
            ''' <summary>
            ''' Picture pixels packed two to a byte, low nibble first.
            ''' </summary>
            Public Function get4bit(ByVal i As Integer) As Integer
                Dim v As Integer = data(i >> 1)
                Return If((i And 1) = 0, v And 15, v >> 4)
            End Function
            Public Function getbyte(ByVal i As Integer) As Integer
                Return data(i)
            End Function
        End Class

        Public mode As Integer
        Public mode2 As Integer
        Public running As Boolean
        Public mono As Boolean
        Public mac As Boolean
        Public freshinstall As Boolean
        Public weburl As String = "http://localhost/{0}"
        Public appdir, userdir, docsdir, libdir, visdir, plugindir, cfgdir, datadir As String
        Public dir As String = String.Empty
        Public parallaxDir As String = String.Empty
        Public ldir As New List(Of String)
        Public spinDirs() As String = New String() {}
        Public spinObject As TreeNode
        Public compileInfo As String = String.Empty

        Public mainform As vplib.m1
        Public obj As New Dictionary(Of String, doer)
        Public data As New Dictionary(Of String, Object)
        Public picCache As Dictionary(Of String, Image)
        Public devices As New Dictionary(Of String, compilerC)
        Public mapthread As Thread
        Public portlist As portlC
        Public autobot As portd
        Public basetype As Type

        ' views
        Public ctrll As New List(Of wc)
        Public curctrl As wc
        Public hovctrl As wc
        Public hovmode As Integer
        Public curpos As Point
        Public editor As wc
        Public scrr As Rectangle
        Public draw, drawing, bigr, editing, ignorecfg As Boolean
        Public autoscaledelay As Integer
        Public lastview As String = String.Empty
        Public startview As Integer
        Public undoX As xmldocument2
        Public allgraphs As New List(Of vplib.graphV)
        Public framegraph As vplib.graphV
        Public mbrush() As Brush

        ' link and data
        Public cfgcurrent() As String
        Public stresult As Integer
        Public paused As Integer
        Public idem As Boolean
        Public infile As Boolean
        Public propclk As Integer
        Public tv As extArray
        Public qslen, qsptr, fzlen, framects As Integer
        Public qsdata(5783) As Integer
        Public fzdata(255) As Integer
        Public timeFrame, timeFrameTmp, timeSample As Double
        Public samplehz As Double
        Public savealll As Integer
        Public endms As Integer
        Public singleshot, frametriggered As Boolean
        Public triggot As Integer
        Public hasdac As Boolean
        Public allmem(32767) As Byte
        Public newmem As Boolean
        Public terminalIn(4999) As Byte
        Public termIdx As Integer
        Public terminalinput As New List(Of Byte)
        Public termbytes As New List(Of Byte)
        Public ts As Boolean

        ' debugger
        Public hasDebug As Boolean
        Public spinrun As Boolean
        Public dbptr As Integer
        Public here As Integer
        Public stack(19) As Byte

        ''' <summary>
        ''' Debug output: traced and written to the console.
        ''' </summary>
        Public Sub dbg(ByVal s As String)
            Tracer(s, 1)
        End Sub
        ''' <summary>
        ''' Traces an exception. Returns True when it was handled here and needs no dialog: an abort
        ''' of a worker thread.
        ''' </summary>
        Public Function errTrace(ByVal ex As Exception) As Boolean
            If ex Is Nothing Then Return False
            Tracer("exception: " & ex.Message, 1)
            Return TypeOf ex Is ThreadAbortException
        End Function
        ''' <summary>
        ''' Opens a document, folder or web address with the system's handler.
        ''' </summary>
        Public Sub openDos(ByVal s As String)
            Try
                If mono Then
                    Process.Start("xdg-open", """" & s & """")
                Else
                    Process.Start(s)
                End If
            Catch ex As Exception
                msg("Cannot open " & s & ": " & ex.Message)
            End Try
        End Sub
        Public Sub doevent()
            Application.DoEvents()
        End Sub
        Public Function getdir(ByVal fn As String) As String
            If String.IsNullOrEmpty(fn) Then Return dir
            Dim g As String = Path.GetDirectoryName(fn)
            Return If(String.IsNullOrEmpty(g), dir, g)
        End Function
        ''' <summary>
        ''' path written relative to the folder bas, or path itself when it lies outside it.
        ''' </summary>
        Public Function GetRelativePath(ByVal bas As String, ByVal p As String) As String
            Dim b As String = Path.GetFullPath(bas).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim f As String = Path.GetFullPath(p)
            If f.StartsWith(b, StringComparison.OrdinalIgnoreCase) Then Return f.Substring(b.Length)
            Return p
        End Function
        ''' <summary>
        ''' The names as a configuration list value, "(a,b,c)", which cfgC.unparens reads back.
        ''' </summary>
        Public Function list2str(ByVal l As IEnumerable(Of String)) As String
            Return "(" & String.Join(",", l) & ")"
        End Function
        Public Sub setclipboardtxt(ByVal s As String)
            If String.IsNullOrEmpty(s) Then Clipboard.Clear() Else Clipboard.SetText(s)
        End Sub
        ''' <summary>
        ''' Chooses the device that takes source files of extension ext (with or without the dot);
        ''' an extension no device takes keeps the device.
        ''' </summary>
        Public Sub setdevice(ByVal ext As String)
            Dim f As String
            Select Case If(ext, String.Empty).TrimStart("."c).ToLower
                Case "spin", "binary", "c", "vpgdb", "vpprj", "vpcats" : f = vplib.PropellerC.text
                Case "bs2" : f = vplib.bsC.text
                Case "bas" : f = vplib.picaxeC.text
                Case "ino", "pde" : f = vplib.arduinoC.text
                Case "java" : f = vplib.nxtC.text
                Case "aesl" : f = vplib.asebaC.text
                Case "pbas" : f = vplib.propBasic.text
                Case "py" : f = vplib.rpiC.text
                Case Else : Return
            End Select
            switchdevice(f, If(d Is Nothing, Nothing, d.nick))
        End Sub

        ' Services the program supplies in MExtData.
        Public MustOverride Function GetShortPath(ByVal longPath As String) As String
        Public MustOverride Function getcom(ByVal d As compilerC) As ComlinkC
        Public MustOverride Sub finishcfg(ByVal md As compilerC)
        Public MustOverride Sub enddevices()
        Public MustOverride Sub switchdevice(ByVal f As String, Optional ByRef nick As String = Nothing)
        Public MustOverride Function ReadHub(ByVal addr As Integer, ByRef res As Integer) As Boolean
        Public MustOverride Sub showreg(ByVal s As String)
        Public MustOverride Function allow(ByVal b As Integer) As Boolean
        Public MustOverride Sub sendDefaults()
        Public MustOverride Sub sendStrToCh(ByVal c As extch, ByVal str As String)
        Public MustOverride Function send(ByVal cfg As Integer, ByVal val As Double, Optional ByVal flush As Boolean = True) As UInt32
        Public MustOverride Function send(ByVal cfg As Integer, ByVal val As Integer, Optional ByVal flush As Boolean = True) As UInt32
        Public MustOverride Function send(ByVal cfg As Integer, ByVal val As String, Optional ByVal flush As Boolean = True) As String
        Public MustOverride Function send(ByVal cfg As Integer, ByVal b() As Byte, ByVal len As Integer, ByVal terminate As Boolean, Optional ByVal flush As Boolean = True) As UInt32
        Public MustOverride Sub sendcmd(ByVal val As Byte, Optional ByVal flush As Boolean = True)
        Public MustOverride Sub sendterm(ByVal val As Byte, Optional ByVal flush As Boolean = True)
        Public MustOverride Function fromfloat(ByVal i As Integer) As Double
        Public MustOverride Function makeFileShort(ByVal bd As String, ByVal f As String) As String
        Public MustOverride Function makeFileLong(ByVal bd As String, ByVal inp As String) As String
        Public MustOverride Function str2val(ByVal s As String) As Double
        Public MustOverride Sub addUndo()
        Public MustOverride Sub updateFrame()
        Public MustOverride Sub doeeprom(ByVal s As String)
        Public MustOverride Sub reset()
        Public MustOverride Sub msg(ByVal str As String, Optional ByVal r As String = "Error")
        Public MustOverride Sub msgl(ByVal str As String, ByVal link As String, Optional ByVal r As String = "Error")
        Public MustOverride Sub viewtext(ByVal s As String, ByVal t As String)
        Public MustOverride Function errmsg(ByVal ex As Exception, ByVal exp As String, Optional ByVal l As String = "") As Boolean
        Public MustOverride Function callDos(ByVal setd As Dictionary(Of String, String), ByVal app As String, ByVal workingdir As String, ByVal arg As String, ByVal err As DataReceivedEventHandler) As Process
        Public MustOverride Sub firstview2()
        Public MustOverride Function connectProp(Optional ByVal wait As Boolean = False) As Boolean
        Public MustOverride Function pause() As Boolean
        Public MustOverride Function disconnectProp() As Boolean
        Public MustOverride Function fbyte(ByVal n As Integer) As Integer
        Public MustOverride Sub setfbyte(ByVal n As Integer, ByVal v As Integer)
        Public MustOverride Function initfirm(ByVal sdir As String, ByVal ext2 As String) As Boolean
        Public MustOverride Function getcfgtext(Optional fmt As String = "{0}:{1}{2}") As String
        Public MustOverride Sub addrecent(ByVal fn As String)
        Public MustOverride Function niceScale(ByVal r As Double, ByRef off As Integer) As Double
        Public MustOverride Function unsciU(v As String, ch As extch) As Double
        Public MustOverride Function unsci(v As String) As Double
        Public MustOverride Function getmy(ByVal s As String) As Object
        Public MustOverride Function sciString(ByVal v As Double, ByVal fmt As String, Optional ByVal n As Integer = 3) As String
        Public MustOverride Function getunit(ByVal v As Double) As Integer
    End Class
End Namespace
