' Stand-in for the realtime part of the Supabase client library (Supabase.Realtime), which no
' registry serves here: channels, presence, broadcast and the socket with its Push and message
' events, the members the chat calls only. The socket is a loopback TCP connection to the
' backend stand-in of stubs/backend, one JSON message {topic, event, payload, ref} a line.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Supabase.Realtime

    Public Class Constants
        Public Enum ChannelEventName
            Insert = 0
            Update = 1
            Delete = 2
            All = 3
            Broadcast = 4
            Presence = 5
        End Enum
    End Class

    ''' <summary>The realtime side of a client: one socket and its channels.</summary>
    Public Class RealtimeClient
        Private ReadOnly _channels As New List(Of RealtimeChannel)
        Private ReadOnly _socket As Supabase.Realtime.Socket.RealtimeSocket
        Friend AccessToken As String

        Public ReadOnly Property Socket As Interfaces.IRealtimeSocket
            Get
                Return _socket
            End Get
        End Property

        Public Sub New(url As String, key As String)
            AccessToken = key
            _socket = New Supabase.Realtime.Socket.RealtimeSocket(url, key)
            _socket.AddMessageReceivedHandler(AddressOf Route)
        End Sub

        Public Function ConnectAsync() As Task
            Return _socket.ConnectAsync()
        End Function

        Public Sub Disconnect()
            _socket.Disconnect()
            SyncLock _channels
                For Each joinedChannel In _channels
                    joinedChannel.MarkLeft()
                Next
            End SyncLock
        End Sub

        ''' <summary>The token sent with later joins, and to the channels already joined.</summary>
        Public Sub SetAuth(token As String)
            AccessToken = token
            For Each joinedChannel In Joined()
                _socket.Push(New Supabase.Realtime.Socket.SocketRequest With {
                    .Topic = joinedChannel.Topic, .Event = "access_token",
                    .Payload = New Dictionary(Of String, Object) From {{"access_token", token}}, .Ref = _socket.MakeMsgRef()})
            Next
        End Sub

        Public Function Channel(topic As String) As RealtimeChannel
            Dim created As New RealtimeChannel(Me, topic)
            SyncLock _channels
                _channels.Add(created)
            End SyncLock
            Return created
        End Function

        Public Sub Remove(channel As RealtimeChannel)
            channel.Unsubscribe()
            SyncLock _channels
                _channels.Remove(channel)
            End SyncLock
        End Sub

        Friend ReadOnly Property RealtimeSocket As Supabase.Realtime.Socket.RealtimeSocket
            Get
                Return _socket
            End Get
        End Property

        Private Function Joined() As List(Of RealtimeChannel)
            SyncLock _channels
                Return _channels.Where(Function(c) c.IsJoined).ToList()
            End SyncLock
        End Function

        Private Sub Route(sender As Interfaces.IRealtimeSocket, message As Supabase.Realtime.Socket.SocketResponse)
            If message.Event = "phx_reply" Then Return
            Dim targets As List(Of RealtimeChannel)
            SyncLock _channels
                targets = _channels.Where(Function(c) c.Topic = message.Topic).ToList()
            End SyncLock
            For Each target In targets
                target.Dispatch(message)
            Next
        End Sub
    End Class

    ''' <summary>One topic on the socket: join, leave, broadcast and presence.</summary>
    Public Class RealtimeChannel
        Private ReadOnly _client As RealtimeClient
        Private _joined As Boolean
        Friend PresenceKey As String = ""

        ''' <summary>Every broadcast, presence_state and presence_diff that reaches the topic.</summary>
        Public Event MessageReceived(sender As RealtimeChannel, message As Supabase.Realtime.Socket.SocketResponse)

        Public ReadOnly Property Topic As String

        Public ReadOnly Property IsJoined As Boolean
            Get
                Return _joined AndAlso _client.Socket.IsConnected
            End Get
        End Property

        Friend Sub New(client As RealtimeClient, topic As String)
            _client = client
            Me.Topic = topic
        End Sub

        Public Async Function Subscribe(Optional timeoutMs As Integer = 10000) As Task(Of RealtimeChannel)
            Await _client.ConnectAsync().ConfigureAwait(False)
            Dim payload As New Dictionary(Of String, Object) From {
                {"config", New Dictionary(Of String, Object) From {{"presence", New Dictionary(Of String, Object) From {{"key", PresenceKey}}}}},
                {"access_token", _client.AccessToken}}
            Dim reply = Await _client.RealtimeSocket.PushAndWaitAsync(Topic, "phx_join", payload, timeoutMs).ConfigureAwait(False)
            If reply Is Nothing Then Throw New Exceptions.RealtimeException("Join timed out: " & Topic)
            If CStr(reply.Payload("status")) <> "ok" Then
                Throw New Exceptions.RealtimeException(If(CStr(reply.Payload("response")?("reason")), "Join refused: " & Topic))
            End If
            _joined = True
            Return Me
        End Function

        Public Sub Unsubscribe()
            If Not _joined Then Return
            _joined = False
            Try
                _client.Socket.Push(New Supabase.Realtime.Socket.SocketRequest With {
                    .Topic = Topic, .Event = "phx_leave", .Payload = New Dictionary(Of String, Object), .Ref = _client.Socket.MakeMsgRef()})
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>Sends a broadcast ({type, event, payload}) and waits for the server's reply.</summary>
        Public Async Function Send(eventName As Constants.ChannelEventName, type As String, payload As Object,
                                   Optional timeoutMs As Integer = 10000) As Task(Of Boolean)
            If Not IsJoined Then Return False
            Dim reply = Await _client.RealtimeSocket.PushAndWaitAsync(Topic, eventName.ToString().ToLowerInvariant(), payload, timeoutMs).ConfigureAwait(False)
            Return reply IsNot Nothing AndAlso CStr(reply.Payload("status")) = "ok"
        End Function

        ''' <summary>Presence under the given key; the key is sent with the join.</summary>
        Public Function Register(Of T)(presenceKey As String) As RealtimePresence(Of T)
            Me.PresenceKey = If(presenceKey, "")
            Return New RealtimePresence(Of T)(Me)
        End Function

        Friend Function PushPresenceAsync(action As String, state As Object) As Task(Of Supabase.Realtime.Socket.SocketResponse)
            Dim payload As New Dictionary(Of String, Object) From {{"type", "presence"}, {"event", action}, {"payload", state}}
            Return _client.RealtimeSocket.PushAndWaitAsync(Topic, "presence", payload, 5000)
        End Function

        Friend Sub MarkLeft()
            _joined = False
        End Sub

        Friend Sub Dispatch(message As Supabase.Realtime.Socket.SocketResponse)
            RaiseEvent MessageReceived(Me, message)
        End Sub
    End Class

    ''' <summary>This client's presence on one channel.</summary>
    Public Class RealtimePresence(Of T)
        Private ReadOnly _channel As RealtimeChannel

        Friend Sub New(channel As RealtimeChannel)
            _channel = channel
        End Sub

        Public Async Function Track(state As T) As Task(Of Boolean)
            If Not _channel.IsJoined Then Return False
            Dim reply = Await _channel.PushPresenceAsync("track", state).ConfigureAwait(False)
            Return reply IsNot Nothing AndAlso CStr(reply.Payload("status")) = "ok"
        End Function

        Public Async Function Untrack() As Task(Of Boolean)
            If Not _channel.IsJoined Then Return False
            Dim reply = Await _channel.PushPresenceAsync("untrack", Nothing).ConfigureAwait(False)
            Return reply IsNot Nothing AndAlso CStr(reply.Payload("status")) = "ok"
        End Function
    End Class

End Namespace

Namespace Supabase.Realtime.Interfaces

    Public Interface IRealtimeSocket
        Delegate Sub MessageEventHandler(sender As IRealtimeSocket, message As Supabase.Realtime.Socket.SocketResponse)
        ReadOnly Property IsConnected As Boolean
        Function MakeMsgRef() As String
        Sub Push(request As Supabase.Realtime.Socket.SocketRequest)
        Sub AddMessageReceivedHandler(handler As MessageEventHandler)
        Sub RemoveMessageReceivedHandler(handler As MessageEventHandler)
    End Interface

End Namespace

Namespace Supabase.Realtime.Exceptions

    Public Class RealtimeException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace

Namespace Supabase.Realtime.Socket

    Public Class SocketRequest
        Public Property Topic As String
        Public Property [Event] As String
        Public Property Type As String
        Public Property Payload As Object
        Public Property Ref As String
    End Class

    Public Class SocketResponse
        Public Property Topic As String
        Public Property [Event] As String
        Public Property Payload As JObject
        Public Property Ref As String
    End Class

    ''' <summary>The loopback connection to the backend stand-in.</summary>
    Public Class RealtimeSocket
        Implements Interfaces.IRealtimeSocket

        Private ReadOnly _host As String
        Private ReadOnly _port As Integer
        Private ReadOnly _key As String
        Private ReadOnly _handlers As New List(Of Interfaces.IRealtimeSocket.MessageEventHandler)
        Private ReadOnly _writeLock As New Object
        Private ReadOnly _connectGate As New SemaphoreSlim(1, 1)
        Private _tcp As TcpClient
        Private _writer As StreamWriter
        Private _ref As Integer

        Public Sub New(url As String, key As String)
            Dim address As New Uri(url)
            _host = address.Host
            _port = address.Port
            _key = key
        End Sub

        Public ReadOnly Property IsConnected As Boolean Implements Interfaces.IRealtimeSocket.IsConnected
            Get
                Dim tcp = _tcp
                Return tcp IsNot Nothing AndAlso tcp.Connected
            End Get
        End Property

        Public Async Function ConnectAsync() As Task
            Await _connectGate.WaitAsync().ConfigureAwait(False)
            Try
                If IsConnected Then Return
                Dim tcp As New TcpClient()
                Await tcp.ConnectAsync(_host, _port).ConfigureAwait(False)
                Dim stream = tcp.GetStream()
                Dim writer As New StreamWriter(stream, New UTF8Encoding(False)) With {.AutoFlush = True, .NewLine = vbLf}
                writer.WriteLine("REALTIME " & _key)
                SyncLock _writeLock
                    _writer = writer
                    _tcp = tcp
                End SyncLock
                Dim reader As New StreamReader(stream, Encoding.UTF8)
                Dim loopThread As New Thread(Sub() ReadLoop(tcp, reader)) With {.IsBackground = True}
                loopThread.Start()
            Finally
                _connectGate.Release()
            End Try
        End Function

        Public Sub Disconnect()
            SyncLock _writeLock
                _tcp?.Close()
                _tcp = Nothing
            End SyncLock
        End Sub

        Private Sub ReadLoop(tcp As TcpClient, reader As StreamReader)
            Try
                Do
                    Dim line = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    Dim data = JObject.Parse(line)
                    Dim message As New SocketResponse With {
                        .Topic = CStr(data("topic")), .Event = CStr(data("event")),
                        .Payload = If(TryCast(data("payload"), JObject), New JObject()), .Ref = CStr(data("ref"))}
                    Dim snapshot As Interfaces.IRealtimeSocket.MessageEventHandler()
                    SyncLock _handlers
                        snapshot = _handlers.ToArray()
                    End SyncLock
                    For Each handler In snapshot
                        Try
                            handler(Me, message)
                        Catch ex As Exception
                            Trace.WriteLine("Realtime handler error: " & ex.Message)
                        End Try
                    Next
                Loop
            Catch ex As Exception
            End Try
            SyncLock _writeLock
                tcp.Close()
                If _tcp Is tcp Then _tcp = Nothing
            End SyncLock
        End Sub

        Public Function MakeMsgRef() As String Implements Interfaces.IRealtimeSocket.MakeMsgRef
            Return Interlocked.Increment(_ref).ToString()
        End Function

        Public Sub Push(request As SocketRequest) Implements Interfaces.IRealtimeSocket.Push
            Dim line = JsonConvert.SerializeObject(New Dictionary(Of String, Object) From {
                {"topic", request.Topic}, {"event", request.Event}, {"payload", request.Payload}, {"ref", request.Ref}})
            SyncLock _writeLock
                If _writer Is Nothing OrElse Not IsConnected Then Throw New Exceptions.RealtimeException("Socket not connected.")
                _writer.WriteLine(line)
            End SyncLock
        End Sub

        Public Sub AddMessageReceivedHandler(handler As Interfaces.IRealtimeSocket.MessageEventHandler) Implements Interfaces.IRealtimeSocket.AddMessageReceivedHandler
            SyncLock _handlers
                _handlers.Add(handler)
            End SyncLock
        End Sub

        Public Sub RemoveMessageReceivedHandler(handler As Interfaces.IRealtimeSocket.MessageEventHandler) Implements Interfaces.IRealtimeSocket.RemoveMessageReceivedHandler
            SyncLock _handlers
                _handlers.Remove(handler)
            End SyncLock
        End Sub

        ''' <summary>Pushes one message and waits for the server's phx_reply to it; Nothing on timeout.</summary>
        Friend Async Function PushAndWaitAsync(topic As String, eventName As String, payload As Object, timeoutMs As Integer) As Task(Of SocketResponse)
            Dim reference = MakeMsgRef()
            Dim reply As New TaskCompletionSource(Of SocketResponse)(TaskCreationOptions.RunContinuationsAsynchronously)
            Dim handler As Interfaces.IRealtimeSocket.MessageEventHandler =
                Sub(sender, message)
                    If message.Event = "phx_reply" AndAlso message.Ref = reference AndAlso message.Topic = topic Then reply.TrySetResult(message)
                End Sub
            AddMessageReceivedHandler(handler)
            Try
                Push(New SocketRequest With {.Topic = topic, .Event = eventName, .Payload = payload, .Ref = reference})
                If Await Task.WhenAny(reply.Task, Task.Delay(timeoutMs)).ConfigureAwait(False) IsNot reply.Task Then Return Nothing
                Return reply.Task.Result
            Finally
                RemoveMessageReceivedHandler(handler)
            End Try
        End Function
    End Class

End Namespace
