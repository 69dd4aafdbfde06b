Imports Supabase.Realtime

Namespace CW1
''' <summary>
''' Carries the remote sessions' signaling on the backend's realtime broadcast: one topic a
''' station channel. What one process posts reaches the other clients of the topic, those of this
''' process included.
''' </summary>
Public NotInheritable Class ClassRemoteSignalingBackend
    Private Shared ReadOnly _sync As New Object()
    Private Shared ReadOnly _channels As New Dictionary(Of String, Task(Of RealtimeChannel))(StringComparer.Ordinal)
    Private Shared _client As Supabase.Client

    Private Sub New()
    End Sub

    ''' <summary>Points the signaling clients at the profile's backend; False when the profile names none.</summary>
    Public Shared Function Attach() As Boolean
        SyncLock _sync
            If _client IsNot Nothing Then Return True
            Dim profile = ClassBackendProfileProvider.GetEffectiveProfile()
            If String.IsNullOrWhiteSpace(profile?.SupabaseUrl) Then Return False
            _client = New Supabase.Client(profile.SupabaseUrl, profile.SupabaseAnonKey, New Supabase.SupabaseOptions With {.AutoConnectRealtime = True})
        End SyncLock
        ClassRemoteSignalingClient.Backend = AddressOf PublishAsync
        Return True
    End Function

    Private Shared Async Function PublishAsync(topic As String, json As String) As Task
        Dim channel = Await JoinAsync(topic).ConfigureAwait(False)
        ClassRemoteSignalingClient.Deliver(topic, json)
        Await channel.Send(Constants.ChannelEventName.Broadcast, "broadcast",
                           New With {.type = "broadcast", .[event] = "signal", .payload = New With {.json = json}}).ConfigureAwait(False)
    End Function

    Private Shared Function JoinAsync(topic As String) As Task(Of RealtimeChannel)
        SyncLock _sync
            Dim pending As Task(Of RealtimeChannel) = Nothing
            If _channels.TryGetValue(topic, pending) AndAlso Not pending.IsFaulted Then Return pending
            Dim channel = _client.Realtime.Channel(topic)
            AddHandler channel.MessageReceived,
                Sub(sender, message)
                    If message.Event <> "broadcast" Then Return
                    Dim json = message.Payload?("payload")?("json")?.ToString()
                    If Not String.IsNullOrEmpty(json) Then ClassRemoteSignalingClient.Deliver(sender.Topic, json)
                End Sub
            pending = channel.Subscribe()
            _channels(topic) = pending
            Return pending
        End SyncLock
    End Function
End Class
End Namespace
