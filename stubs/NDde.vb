' Plain stand-in for the NDde library (Windows DDE), written from the program's calls; no real DDE.
' Servers and clients meet only inside this process: a registered DdeServer is found by its
' service name, and a DdeClient's calls go straight to that server's handlers.
Imports System.ComponentModel
Imports System.Text
Imports System.Threading

Namespace NDde

    ''' <summary>
    ''' Runs the work handed to a server one call at a time, on the calling thread.
    ''' </summary>
    Public Class DdeContext
        Implements ISynchronizeInvoke

        Private ReadOnly gate As New Object

        ''' <summary>
        ''' This is always False in this stub, so every call runs on the caller's thread. The
        ''' library's DdeContext reports True when called from a thread other than its own.
        ''' </summary>
        Public ReadOnly Property InvokeRequired As Boolean Implements ISynchronizeInvoke.InvokeRequired
            Get
                Return False
            End Get
        End Property

        Public Function Invoke(method As [Delegate], args() As Object) As Object Implements ISynchronizeInvoke.Invoke
            SyncLock gate
                Return method.DynamicInvoke(args)
            End SyncLock
        End Function

        ''' <summary>
        ''' The call runs at once, before this returns, and its result or exception is stored;
        ''' EndInvoke then returns it or rethrows it. The library runs the call on the context's own
        ''' thread.
        ''' </summary>
        Public Function BeginInvoke(method As [Delegate], args() As Object) As IAsyncResult Implements ISynchronizeInvoke.BeginInvoke
            Dim r As New DoneResult
            Try
                r.value = Invoke(method, args)
            Catch ex As Exception
                r.failure = ex
            End Try
            Return r
        End Function

        Public Function EndInvoke(result As IAsyncResult) As Object Implements ISynchronizeInvoke.EndInvoke
            Dim r As DoneResult = DirectCast(result, DoneResult)
            If r.failure IsNot Nothing Then Throw r.failure
            Return r.value
        End Function

        Private Class DoneResult
            Implements IAsyncResult
            Public value As Object
            Public failure As Exception
            Private ReadOnly done As New ManualResetEvent(True)

            Public ReadOnly Property IsCompleted As Boolean Implements IAsyncResult.IsCompleted
                Get
                    Return True
                End Get
            End Property
            Public ReadOnly Property AsyncWaitHandle As WaitHandle Implements IAsyncResult.AsyncWaitHandle
                Get
                    Return done
                End Get
            End Property
            Public ReadOnly Property AsyncState As Object Implements IAsyncResult.AsyncState
                Get
                    Return value
                End Get
            End Property
            Public ReadOnly Property CompletedSynchronously As Boolean Implements IAsyncResult.CompletedSynchronously
                Get
                    Return True
                End Get
            End Property
        End Class
    End Class

    ''' <summary>
    ''' The services registered in this process, by lower-cased service name.
    ''' </summary>
    Friend Module DdeRegistry
        Friend ReadOnly servers As New Dictionary(Of String, Server.DdeServer)
        Private lastHandle As Integer = &H1000

        Friend Function find(service As String) As Server.DdeServer
            SyncLock servers
                Dim s As Server.DdeServer = Nothing
                If service IsNot Nothing AndAlso servers.TryGetValue(service.ToLowerInvariant(), s) Then Return s
                Return Nothing
            End SyncLock
        End Function

        Friend Function newHandle() As IntPtr
            Return New IntPtr(Interlocked.Increment(lastHandle))
        End Function

        ''' <summary>Text of DDE data: the bytes up to the first zero, read as ASCII.</summary>
        Friend Function toText(data As Byte()) As String
            If data Is Nothing Then Return String.Empty
            Dim n As Integer = Array.IndexOf(data, CByte(0))
            If n < 0 Then n = data.Length
            Return Encoding.ASCII.GetString(data, 0, n)
        End Function
    End Module
End Namespace

Namespace NDde.Server

    ''' <summary>One client's link to a topic of a server.</summary>
    Public Class DdeConversation
        Private ReadOnly _service, _topic As String
        Private ReadOnly _handle As IntPtr
        Friend ReadOnly client As Client.DdeClient
        ''' <summary>Items with a running advise loop, and the format each was started with.</summary>
        Friend ReadOnly loops As New Dictionary(Of String, Integer)

        Friend Sub New(service As String, topic As String, owner As Client.DdeClient)
            _service = service
            _topic = topic
            client = owner
            _handle = NDde.DdeRegistry.newHandle()
        End Sub

        Public ReadOnly Property Service As String
            Get
                Return _service
            End Get
        End Property
        Public ReadOnly Property Topic As String
            Get
                Return _topic
            End Get
        End Property
        Public ReadOnly Property Handle As IntPtr
            Get
                Return _handle
            End Get
        End Property
    End Class

    Public Class DdeServer
        Private ReadOnly _service As String
        Private ReadOnly _context As New NDde.DdeContext
        Private registered As Boolean
        Private ReadOnly conversations As New List(Of DdeConversation)

        Public Structure ExecuteResult
            Friend done As Boolean
            Public Shared ReadOnly Property Processed As ExecuteResult
                Get
                    Return New ExecuteResult With {.done = True}
                End Get
            End Property
        End Structure

        Public Structure PokeResult
            Friend done As Boolean
            Public Shared ReadOnly Property Processed As PokeResult
                Get
                    Return New PokeResult With {.done = True}
                End Get
            End Property
        End Structure

        Public Structure RequestResult
            Friend data As Byte()
            Public Sub New(data As Byte())
                Me.data = If(data, New Byte() {})
            End Sub
            Public Shared ReadOnly Property NotProcessed As RequestResult
                Get
                    Return New RequestResult With {.data = Nothing}
                End Get
            End Property
        End Structure

        Public Sub New(service As String)
            If String.IsNullOrEmpty(service) Then Throw New ArgumentException("A service name is required.", "service")
            _service = service
        End Sub

        Public ReadOnly Property Context As NDde.DdeContext
            Get
                Return _context
            End Get
        End Property

        ''' <summary>Makes the service visible to clients in this process.</summary>
        Public Overridable Sub Register()
            ' Register fails only when another server object in this process holds the name,
            ' ignoring case. It then throws InvalidOperationException, where the library throws
            ' DdeException.
            SyncLock NDde.DdeRegistry.servers
                Dim key As String = _service.ToLowerInvariant()
                Dim other As DdeServer = Nothing
                If NDde.DdeRegistry.servers.TryGetValue(key, other) AndAlso other IsNot Me Then
                    Throw New InvalidOperationException("The service " & _service & " is already registered.")
                End If
                NDde.DdeRegistry.servers(key) = Me
                registered = True
            End SyncLock
        End Sub

        ''' <summary>Withdraws the service and ends every conversation with it.</summary>
        Public Overridable Sub Unregister()
            SyncLock NDde.DdeRegistry.servers
                If NDde.DdeRegistry.servers.ContainsKey(_service.ToLowerInvariant()) Then NDde.DdeRegistry.servers.Remove(_service.ToLowerInvariant())
                registered = False
            End SyncLock
            For Each c As DdeConversation In snapshot()
                endConversation(c)
                c.client.serverClosed()
            Next
        End Sub

        ''' <summary>Sends the current data of an item to every client with an advise loop on it.</summary>
        Public Sub Advise(topic As String, item As String)
            For Each c As DdeConversation In snapshot()
                If String.Equals(c.Topic, topic, StringComparison.OrdinalIgnoreCase) Then
                    Dim format As Integer
                    Dim started As Boolean
                    SyncLock c.loops
                        started = c.loops.TryGetValue(item, format)
                    End SyncLock
                    If started Then
                        Dim data As Byte() = OnAdvise(topic, item, format)
                        If data IsNot Nothing Then c.client.deliver(item, data)
                    End If
                End If
            Next
        End Sub

        Protected Overridable Function OnBeforeConnect(topic As String) As Boolean
            Return True
        End Function
        Protected Overridable Sub OnAfterConnect(conversation As DdeConversation)
        End Sub
        Protected Overridable Sub OnDisconnect(conversation As DdeConversation)
        End Sub
        Protected Overridable Function OnStartAdvise(conversation As DdeConversation, item As String, format As Integer) As Boolean
            Return False
        End Function
        Protected Overridable Sub OnStopAdvise(conversation As DdeConversation, item As String)
        End Sub
        Protected Overridable Function OnExecute(conversation As DdeConversation, command As String) As ExecuteResult
            Return New ExecuteResult
        End Function
        Protected Overridable Function OnPoke(conversation As DdeConversation, item As String, data As Byte(), format As Integer) As PokeResult
            Return New PokeResult
        End Function
        Protected Overridable Function OnRequest(conversation As DdeConversation, item As String, format As Integer) As RequestResult
            Return RequestResult.NotProcessed
        End Function
        Protected Overridable Function OnAdvise(topic As String, item As String, format As Integer) As Byte()
            Return Nothing
        End Function

        ' The calls below are how a DdeClient of this process reaches the server.

        Private Function snapshot() As List(Of DdeConversation)
            SyncLock conversations
                Return New List(Of DdeConversation)(conversations)
            End SyncLock
        End Function

        Friend Function connect(topic As String, client As Client.DdeClient) As DdeConversation
            If Not registered Then Return Nothing
            If Not OnBeforeConnect(topic) Then Return Nothing
            Dim c As New DdeConversation(_service, topic, client)
            SyncLock conversations
                conversations.Add(c)
            End SyncLock
            OnAfterConnect(c)
            Return c
        End Function

        Friend Sub endConversation(c As DdeConversation)
            SyncLock conversations
                If Not conversations.Remove(c) Then Return
            End SyncLock
            Dim items As List(Of String)
            SyncLock c.loops
                items = New List(Of String)(c.loops.Keys)
                c.loops.Clear()
            End SyncLock
            For Each item As String In items
                OnStopAdvise(c, item)
            Next
            OnDisconnect(c)
        End Sub

        Friend Function startAdvise(c As DdeConversation, item As String, format As Integer) As Boolean
            If Not OnStartAdvise(c, item, format) Then Return False
            SyncLock c.loops
                c.loops(item) = format
            End SyncLock
            Return True
        End Function

        Friend Sub stopAdvise(c As DdeConversation, item As String)
            SyncLock c.loops
                If Not c.loops.Remove(item) Then Return
            End SyncLock
            OnStopAdvise(c, item)
        End Sub

        Friend Function execute(c As DdeConversation, command As String) As Boolean
            Return OnExecute(c, command).done
        End Function

        Friend Function poke(c As DdeConversation, item As String, data As Byte(), format As Integer) As Boolean
            Return OnPoke(c, item, data, format).done
        End Function

        Friend Function request(c As DdeConversation, item As String, format As Integer) As Byte()
            Return OnRequest(c, item, format).data
        End Function
    End Class
End Namespace

Namespace NDde.Client

    ''' <summary>
    ''' Only Item and Text are given here, while the library's advise arguments also carry Data and
    ''' Format.
    ''' </summary>
    Public Class DdeAdviseEventArgs
        Inherits EventArgs
        Private ReadOnly _item As String
        Private ReadOnly _data As Byte()

        Friend Sub New(item As String, data As Byte())
            _item = item
            _data = data
        End Sub

        Public ReadOnly Property Item As String
            Get
                Return _item
            End Get
        End Property
        Public ReadOnly Property Text As String
            Get
                Return NDde.DdeRegistry.toText(_data)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' This carries nothing in this stub, while the library's arguments tell whether the server
    ''' ended the conversation and whether the client was disposed.
    ''' </summary>
    Public Class DdeDisconnectedEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' Every timeout argument is ignored in this stub. A refused or unprocessed call throws
    ''' InvalidOperationException, where the library throws DdeException.
    ''' </summary>
    Public Class DdeClient
        Private ReadOnly _service, _topic As String
        Private server As NDde.Server.DdeServer
        Private conversation As NDde.Server.DdeConversation

        Public Event Advise As EventHandler(Of DdeAdviseEventArgs)
        Public Event Disconnected As EventHandler(Of DdeDisconnectedEventArgs)

        Public Sub New(service As String, topic As String)
            _service = service
            _topic = topic
        End Sub

        Public ReadOnly Property Service As String
            Get
                Return _service
            End Get
        End Property
        Public ReadOnly Property Topic As String
            Get
                Return _topic
            End Get
        End Property

        ''' <summary>Opens a conversation with the server registered here under the service name.</summary>
        Public Sub Connect()
            If conversation IsNot Nothing Then Throw New InvalidOperationException("The client is already connected.")
            Dim s As NDde.Server.DdeServer = NDde.DdeRegistry.find(_service)
            Dim c As NDde.Server.DdeConversation = If(s Is Nothing, Nothing, s.connect(_topic, Me))
            If c Is Nothing Then Throw New InvalidOperationException("The client failed to connect to " & _service & "|" & _topic & ".")
            server = s
            conversation = c
        End Sub

        Public Sub Disconnect()
            Dim s As NDde.Server.DdeServer = server
            Dim c As NDde.Server.DdeConversation = conversation
            If c Is Nothing Then Throw New InvalidOperationException("The client is not connected.")
            server = Nothing
            conversation = Nothing
            s.endConversation(c)
        End Sub

        ''' <summary>
        ''' hot is ignored here: each advise hands the item's data to the Advise event. In the
        ''' library a warm link (hot False) delivers no data, and the client must request it.
        ''' </summary>
        Public Sub StartAdvise(item As String, format As Integer, hot As Boolean, timeout As Integer)
            If Not server.startAdvise(live(), item, format) Then
                Throw New InvalidOperationException("The server refused the advise loop for " & item & ".")
            End If
        End Sub

        Public Sub StopAdvise(item As String, timeout As Integer)
            server.stopAdvise(live(), item)
        End Sub

        ''' <summary>Sends a command to the server's OnExecute.</summary>
        Public Sub Execute(command As String, timeout As Integer)
            If Not server.execute(live(), command) Then Throw New InvalidOperationException("The server did not process " & command & ".")
        End Sub

        ''' <summary>Sends data to the server's OnPoke.</summary>
        Public Sub Poke(item As String, data As Byte(), format As Integer, timeout As Integer)
            If Not server.poke(live(), item, data, format) Then Throw New InvalidOperationException("The server did not process the poke of " & item & ".")
        End Sub

        ''' <summary>Asks the server's OnRequest for the data of an item.</summary>
        Public Function Request(item As String, format As Integer, timeout As Integer) As Byte()
            Dim data As Byte() = server.request(live(), item, format)
            If data Is Nothing Then Throw New InvalidOperationException("The server did not process the request of " & item & ".")
            Return data
        End Function

        Private Function live() As NDde.Server.DdeConversation
            Dim c As NDde.Server.DdeConversation = conversation
            If c Is Nothing Then Throw New InvalidOperationException("The client is not connected.")
            Return c
        End Function

        ''' <summary>
        ''' Advise is raised on the thread that called the server's Advise, not through a context as
        ''' in the library.
        ''' </summary>
        Friend Sub deliver(item As String, data As Byte())
            RaiseEvent Advise(Me, New DdeAdviseEventArgs(item, data))
        End Sub

        Friend Sub serverClosed()
            server = Nothing
            conversation = Nothing
            RaiseEvent Disconnected(Me, New DdeDisconnectedEventArgs)
        End Sub
    End Class
End Namespace
