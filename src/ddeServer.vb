Imports NDde.Server
Imports NDde.Client
Imports vpwidget, vpwidget.globals
Imports System.Text.RegularExpressions
Imports vplib.Globals
Imports System.Windows.Forms

''' <summary>
''' Wraps one DDE client conversation to a remote server and topic; varl maps each remote item being
''' watched to the local variable names that receive its updates.
''' </summary>
Public Class ddeClientC
    Public varl As New Dictionary(Of String, List(Of String))
    Public c As DdeClient
    ''' <summary>
    ''' Disconnect and advise events go to the owning ddeServerC, which finds this wrapper again in
    ''' clientl by service plus topic.
    ''' </summary>
    Public Sub New(server As String, topic As String, m As ddeServerC)
        c = New DdeClient(server, topic)
        AddHandler c.Disconnected, AddressOf m.OnDisconnected
        AddHandler c.Advise, AddressOf m.OnAdviseClient
        c.Connect()
    End Sub
    'key is full item being watched by poker
    'vars lists the pokees localvar
    Public Function start(item As String, v As String) As Boolean
        ' Only the first local variable for an item opens the advise loop (format 1, hot link, 60
        ' s timeout); later ones just join the list, so one remote update feeds them all.
        If Not varl.ContainsKey(item) Then
            varl(item) = New List(Of String)
            c.StartAdvise(item, 1, True, 60000)
        End If
        varl(item).Add(v)
    End Function

    Public Function unlink(item As String, v As String, m As ddeServerC) As Boolean
        ' An item that is not watched throws here; the caller catches and logs it.
        Dim vl As List(Of String) = varl(item)
        If vl IsNot Nothing AndAlso vl.Contains(v) Then vl.Remove(v)
        If vl.Count = 0 Then varl.Remove(item) : c.StopAdvise(item, 60000)
        ' True means no watched items remain and the conversation is closed, telling the caller to
        ' drop this wrapper from clientl.
        If varl.Count > 0 Then Return False
        RemoveHandler c.Disconnected, AddressOf m.OnDisconnected
        RemoveHandler c.Advise, AddressOf m.OnAdviseClient
        c.Disconnect()
        Return True
    End Function
End Class

Partial Public Class ddeServerC
    Inherits DdeServer
    ''' <summary>
    ''' Each Elapsed tick runs rollAdvise, which calls Advise for the avisel entries whose
    ''' conditions are met.
    ''' </summary>
    WithEvents theTimer As Timers.Timer
    Public Sub New(ByVal service As String)
        MyBase.New(service)
        theTimer = New Timers.Timer
        Dim t As New Threading.Thread(AddressOf doadvise)
        t.Start()
    End Sub

    Public Sub doadvise()
        Try
            While extd.running
                System.Threading.Thread.Sleep(500)
            End While
        Catch ex As Exception

        End Try
    End Sub

    Public Sub Newtim(ByVal service As String)
        theTimer.Interval = 100
        ' Using the server's DDE context as synchronizing object makes Elapsed run through that
        ' context rather than on a pool thread.
        theTimer.SynchronizingObject = Me.Context
    End Sub

    Private Sub rollAdvise(source As Object, e As Timers.ElapsedEventArgs) Handles theTimer.Elapsed
        ' The timer is disabled for the whole pass so a slow pass cannot overlap the next tick.
        theTimer.Enabled = False
        Try
            For Each avise As aviseC In avisel.Values
                ' Modes above 1 fire on a crossing: mode 2 when the trigger channel rises past
                ' trigV, mode 3 when it falls below; with trigV 5, old 4 and new 6 mode 2 advises,
                ' and the next tick with old 6 and new 7 does not.
                If avise.mode > 1 Then
                    Dim newv As Double = avise.trigCh.getdbl
                    If (avise.mode = 2 AndAlso avise.oldv <= avise.trigV AndAlso newv > avise.trigV) OrElse
                        (avise.mode = 3 AndAlso avise.oldv >= avise.trigV AndAlso newv < avise.trigV) Then
                        Advise(avise.topic, avise.item)
                    End If
                    ' oldv is updated every tick, crossing or not, so each crossing is reported
                    ' once.
                    avise.oldv = newv
                Else
                    Advise(avise.topic, avise.item)
                End If
            Next
        Catch ex As Exception

        End Try
        ' An exception ends the pass early but the timer still restarts; bt(1) gives the period,
        ' never below 10 ms.
        theTimer.Interval = Math.Max(10, vali(bt(1)))
        theTimer.Enabled = True
    End Sub

    Protected Overrides Function OnStartAdvise(conversation As DdeConversation, item As String, format As Integer) As Boolean
        ' Only formats found in bu are accepted; entries are keyed by topic plus item, and an
        ' existing key keeps its first entry.
        If Array.IndexOf(bu, format) > -1 Then
            Dim a As New aviseC
            If a.init(conversation.Topic, item) Is Nothing Then
                If Not avisel.ContainsKey(conversation.Topic + item) Then avisel.Add(conversation.Topic + item, a)
            End If
            ' True is returned even when init reports an error, in which case nothing is stored in
            ' avisel.
            Return True
        End If
        Return False
    End Function

    Protected Overrides Sub OnStopAdvise(conversation As DdeConversation, item As String)
        Console.WriteLine("StopAdvise:".PadRight(16) + "service: " + conversation.Service + ", topic: " + conversation.Topic + ", hWnd: " + conversation.Handle.ToString() + ", item=" + item + ", format=")
        Try
            avisel.Remove(conversation.Topic + item)
        Catch ex As Exception
            Tracer("Error removing advise item " + item, 0)
        End Try
    End Sub

    Private Sub OnAdviseClient(item As String, text As String, indicated As Boolean)
        ' Accepts both forms built by OnExecute, with or without a leading "[]":
        ' "clientdde[srv]:top:x" gives server "srv", topic "top", remote item "x", and the client
        ' is cached under "srvtop".
        Dim o As Match = Regex.Match(text, "clientdde(?:\[\])?\[(.*?)\]:(.*?):(.*)")
        If Not o.Success Then
            Tracer("Error parsing clientDDE " + text, 0)
            Return
        End If
        Dim sever As String = o.Groups(1).Value
        Dim topic As String = o.Groups(2).Value
        Dim ditem As String = o.Groups(3).Value
        Try
            'key is server+topic
            Dim dc As ddeClientC = Nothing
            If clientl.ContainsKey(sever + topic) Then dc = clientl(sever + topic)
            ' indicated removes the local variable from the remote item's watch list; otherwise a
            ' client is created on first use and the variable is added.
            If indicated Then
                'unregister poker
                If dc IsNot Nothing Then
                    If dc.unlink(ditem, item, Me) Then clientl.Remove(sever + topic)
                End If
            Else
                If dc Is Nothing Then
                    dc = New ddeClientC(sever, topic, Me)
                    clientl(sever + topic) = dc
                End If
                dc.start(ditem, item)
            End If
        Catch ex As Exception
            Tracer(ex.Message, 0)
        End Try
    End Sub
    Public Sub OnAdviseClient(sender As Object, args As DdeAdviseEventArgs)
        Console.WriteLine("OnAdviseClient:" + args.Text)
        Dim c As DdeClient = DirectCast(sender, DdeClient)
        Dim dc As ddeClientC = clientl.Item(c.Service + c.Topic)
        ' Every local variable watching the item gets the value; a failing one is logged and the
        ' rest still run.
        For Each localvar As String In dc.varl(args.Item)
            Try
                ' The target is varptr plus boffset times 4, so boffset 3 gives varptr + 12.
                extd.send(d.cfg.varptr + (d.dat.lookup(localvar, True).boffset << 2), val(args.Text), True)
            Catch
                Tracer("Error advising clientddesString:" + args.Text, 0)
                Continue For
            End Try
        Next
    End Sub
    Public Sub OnDisconnected(sender As Object, args As DdeDisconnectedEventArgs)
    End Sub
    Public Function connectprop(i As Object) As Boolean
        extd.connectProp(CBool(i))
    End Function
    Protected Overrides Function OnExecute(conversation As DdeConversation, command As String) As ExecuteResult
        Console.WriteLine("Execute:".PadRight(16) + "service: " + conversation.Service + ", topic: " + conversation.Topic + ", hWnd: " + conversation.Handle.ToString() + ", command=" + command + ", format=")
        Select Case command
            Case "connect" : mf.Invoke(New doUIThread(AddressOf connectprop), True) : command = command
            Case "disconnect" : extd.disconnectProp()
            Case "clearclientdde"
                For Each c As ddeClientC In clientl.Values
                    c.c.Disconnect()
                Next
                clientl.Clear()
            Case "clearavise" : avisel.Clear()
            Case "exit", "newfile", "quit" 'quit from Most recently used files
                extd.mainform.poke(command, String.Empty)
            Case Else 'normal push keys
                ' Each prefix is eight characters, so Substring(8) passes the rest as argument:
                ' "loadpropa.cfg" gives "a.cfg".
                If command.StartsWith("openfile") Then extd.mainform.poke("openfile3", command.Substring(8))
                If command.StartsWith("loadprop") Then extd.mainform.poke("loadprops", command.Substring(8))
                If command.StartsWith("saveprop") Then extd.mainform.poke("saveprops", command.Substring(8))
                Dim o As Match = Regex.Match(command, "macro\[(.*?)\]")
                If o.Success Then
                    mf.Invoke(New doUIThread(AddressOf loadprop), o.Groups(1).Value)
                Else
                    ' This pattern needs a colon right after the first closing bracket, so
                    ' "clientdde[][srv]:t:x" fails it and reaches the second pattern, which
                    ' unregisters.
                    o = Regex.Match(command, "clientdde\[([^\]]*)\]:(.*?):(.*)")
                    If o.Success Then
                        ' The local variable name and the remote item are the same text here, both
                        ' taken from after the second colon.
                        OnAdviseClient(o.Groups(3).Value, command, False)
                    Else
                        o = Regex.Match(command, "clientdde\[\]\[(.*?)\]:(.*?):(.*)")
                        'register pokee
                        If o.Success Then OnAdviseClient(o.Groups(3).Value, command, True) Else Tracer("Unknown command :" + command, 0)
                    End If
                End If
        End Select
        ' Every command, known or not, reports Processed.
        Return ExecuteResult.Processed
    End Function

    Protected Overrides Function OnPoke(conversation As DdeConversation, item As String, data As Byte(), format As Integer) As PokeResult
        Dim result As PokeResult = New PokeResult()
        Select Case format
            Case 1
                Try
                    ' A trailing zero byte is dropped and a nonzero last byte kept: "ab" plus NUL
                    ' and plain "ab" both give "ab"; empty data throws and is logged.
                    Dim size As Integer = data.Length - 1
                    If data(size) > 0 Then size += 1
                    Dim s As String = System.Text.Encoding.ASCII.GetString(data, 0, size)
                    Select Case item
                        Case "terminalinput" 'write from server to terminalinput .ie sent to vmod display and terminal[2] will see data
                            ' The raw bytes, including any trailing zero, go into a 5000-byte ring
                            ' whose index wraps back to 0.
                            For Each b As Byte In data
                                extd.terminalIn(extd.termIdx) = b
                                extd.termIdx = (extd.termIdx + 1) Mod 5000
                            Next
                        Case Else
                            If item(0) = "q" Then 'change query frequency
                                ' Items starting with q store the text in bt at the item's
                                ' position in bs; the tiny interval makes the timer fire at once,
                                ' and rollAdvise then resets the period from bt(1).
                                bt(bs.IndexOf(item)) = s
                                theTimer.Interval = 0.1
                                theTimer.Start()
                            Else
                                extd.sendStrToCh(d.dat.lookup(item, True), s) 'supports terminal[2]
                            End If
                    End Select
                Catch ex As Exception
                    Tracer(ex.Message, 0)
                End Try
                ' Any text poke reports Processed, even after an error; other formats return a new
                ' PokeResult.
                result = PokeResult.Processed
        End Select
        Return result
    End Function

    Public Function createRes(ByVal s As String) As DdeServer.RequestResult
        ' A zero byte is appended so the reply is NUL-terminated; an empty string yields a single
        ' zero byte.
        Return New DdeServer.RequestResult(System.Text.Encoding.ASCII.GetBytes(s + System.Convert.ToChar(0)))
    End Function
    Protected Overrides Function OnRequest(conversation As DdeConversation, item As String, format As Integer) As DdeServer.RequestResult
        Dim result As DdeServer.RequestResult = DdeServer.RequestResult.NotProcessed
        Try
            If Array.IndexOf(bu, format) > -1 Then
                Select Case item
                    Case "list" 'list all channels allocated'
                        Dim chids As New List(Of String)
                        For Each ch As extch In d.dat.ch
                            chids.Add(ch.name)
                        Next
                        result = createRes(joinc(chids, bt(0)))
                    Case "data", "exec2", "analog1", "analog0", "analog2", "dev" 'these use form list
                        result = createRes(extd.mainform.request(item))
                    Case "proctime" 'return the processing time of the loop
                        result = createRes(CStr(extd.propclk))
                    Case "terminalinput" 'ie sent from terminal[2] to terminalinput nget
                        ' Pending terminal bytes are returned NUL-terminated and then cleared, so
                        ' each byte is read once.
                        If extd.terminalinput.Count = 0 Then Return createRes(String.Empty)
                        extd.terminalinput.Add(0)
                        result = New DdeServer.RequestResult(extd.terminalinput.ToArray())
                        extd.terminalinput.Clear()
                    Case Else
                        Dim m As Match = Regex.Match(item, "dir\[(.*?)\]")
                        If m.Success Then
                            Dim localvar As String = m.Groups(1).Value
                            Dim ech As extch = d.dat.lookup(localvar, True)
                            ' dir[name] replies "array:type:propPtr:len\4" for array members and
                            ' "scalar:typeName:addr" otherwise.
                            If ech.arrayC > -1 Then
                                'arrayoff is offset into variables of array contanier
                                With d.dat.array(ech.arrayC)
                                    result = createRes(String.Format("array:{0}:{1}:{2}", .type, .propPtr, .len \ 4))
                                End With
                            Else
                                result = createRes(String.Format("scalar:{0}:{1}", System.Enum.GetName(GetType(extch.typeE), ech.type), ech.addr))
                            End If
                        Else 'avise response
                            Dim avise As New aviseC
                            Dim err As String = avise.init(conversation.Topic, item)
                            If err IsNot Nothing Then
                                result = createRes(err)
                            Else
                                ' Items with a trigger channel give no immediate value and stay
                                ' NotProcessed; their values arrive only through advise.
                                If avise.trigCh Is Nothing Then result = New DdeServer.RequestResult(avise.result(format))
                            End If
                        End If
                End Select
            End If
        Catch ex As Exception
            ' Any failure, such as an unknown variable, is answered with an error text instead of
            ' an exception.
            Return createRes("Bad data item=" + item)
        End Try
        Return result
    End Function
    Protected Overrides Function OnAdvise(topic As String, item As String, format As Integer) As Byte()
        ' Returns the current value of the entry OnStartAdvise stored under topic plus item.
        Return If(Array.IndexOf(bu, format) > -1, avisel(topic + item).result(format), Nothing)
    End Function
    Public Overrides Sub Register()
        MyBase.Register()
        ' The timer runs only while the service is registered, so advise passes happen only on a
        ' registered server.
        theTimer.Start()
    End Sub
    Public Overrides Sub Unregister()
        theTimer.Stop()
        MyBase.Unregister()
    End Sub
    Protected Overrides Function OnBeforeConnect(topic As String) As Boolean
        ' Every topic is accepted.
        Return True
    End Function
    Protected Overrides Sub OnAfterConnect(conversation As DdeConversation)
    End Sub
    Protected Overrides Sub OnDisconnect(conversation As DdeConversation)
    End Sub
End Class
