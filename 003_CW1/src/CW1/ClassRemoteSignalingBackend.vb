Imports Supabase.Realtime

Namespace CW1
''' <summary>
''' Carries a remote session's signaling on the backend's realtime broadcast: one topic a station
''' channel, one realtime connection for the signaling clients connected to it.
''' </summary>
Public NotInheritable Class ClassRemoteSignalingBackend
    Implements IDisposable

    Private ReadOnly _sync As New Object()
    Private ReadOnly _channels As New Dictionary(Of String, Task(Of RealtimeChannel))(StringComparer.Ordinal)
    Private ReadOnly _receivers As New List(Of ClassRemoteSignalingClient)()
    Private ReadOnly _client As Supabase.Client

    Public Sub New(url As String, key As String)
        _client = New Supabase.Client(url, key, New Supabase.SupabaseOptions With {.AutoConnectRealtime = True})
    End Sub

    ''' <summary>The backend the profile names; Nothing when it names none.</summary>
    Public Shared Function FromProfile() As ClassRemoteSignalingBackend
        Dim profile = ClassBackendProfileProvider.GetEffectiveProfile()
        If String.IsNullOrWhiteSpace(profile?.SupabaseUrl) Then Return Nothing
        Return New ClassRemoteSignalingBackend(profile.SupabaseUrl, profile.SupabaseAnonKey)
    End Function

    ''' <summary>The client posts through this backend and gets what arrives on its channels.</summary>
    Public Sub Connect(client As ClassRemoteSignalingClient)
        client.Publisher = AddressOf PublishAsync
        SyncLock _sync
            If Not _receivers.Contains(client) Then _receivers.Add(client)
        End SyncLock
    End Sub

    Private Async Function PublishAsync(topic As String, json As String) As Task
        Dim channel = Await JoinAsync(topic).ConfigureAwait(False)
        Await channel.Send(Constants.ChannelEventName.Broadcast, "broadcast",
                           New With {.type = "broadcast", .[event] = "signal", .payload = New With {.json = json}}).ConfigureAwait(False)
    End Function

    Private Function JoinAsync(topic As String) As Task(Of RealtimeChannel)
        SyncLock _sync
            Dim pending As Task(Of RealtimeChannel) = Nothing
            If _channels.TryGetValue(topic, pending) AndAlso Not pending.IsFaulted Then Return pending
            Dim channel = _client.Realtime.Channel(topic)
            AddHandler channel.MessageReceived, AddressOf Channel_MessageReceived
            pending = channel.Subscribe()
            _channels(topic) = pending
            Return pending
        End SyncLock
    End Function

    Private Sub Channel_MessageReceived(sender As RealtimeChannel, message As Supabase.Realtime.Socket.SocketResponse)
        If message.Event <> "broadcast" Then Return
        Dim json = message.Payload?("payload")?("json")?.ToString()
        If String.IsNullOrEmpty(json) Then Return
        Dim targets As List(Of ClassRemoteSignalingClient)
        SyncLock _sync
            targets = _receivers.ToList()
        End SyncLock
        For Each c In targets
            c.Receive(json)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim joined As List(Of Task(Of RealtimeChannel))
        SyncLock _sync
            joined = _channels.Values.ToList()
            _channels.Clear()
            _receivers.Clear()
        End SyncLock
        For Each t In joined.Where(Function(j) j.Status = TaskStatus.RanToCompletion)
            t.Result.Unsubscribe()
        Next
        _client.Realtime.Disconnect()
    End Sub
End Class
End Namespace
