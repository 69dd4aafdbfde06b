' Persists two admin room toggles and broadcasts each change over the realtime channel. It also
' binds a room id to its service for periodic access polling, and declares the handler signatures
' for chat, lobby, admin and timing events. Both broadcasters follow the same sequence: save the
' setting, check that a channel and user exist, build a nested payload, then send it with a
' timeout and log any failure.
Imports Newtonsoft.Json.Linq

Namespace CW1
    Partial Public Class ChatService

        ''' <summary>
        ''' Saves the admin CW-playback setting and broadcasts it to the room.
        ''' </summary>
        Partial Friend NotInheritable Class AdminCwBroadcaster

            Friend Async Function SendAdminCwAsync() As Task
                ' The setting is saved before anything else. A True result from the save, a
                ' missing channel, or a blank current user ends the method without broadcasting.
                ' Exceptions from the save sit outside the Try, so they reach the caller.
                If Await Chat.SaveManagedSettingAsync("play_cw", IsEnabled) OrElse Chat._channel Is Nothing OrElse String.IsNullOrWhiteSpace(Chat._currentUser) Then Return
                ' The payload records the sender, the new state and a UTC timestamp in round-trip
                ' ("o") ISO 8601 form.
                Dim payload = New Dictionary(Of String, Object) From {
                    {"user", Chat._currentUser},
                    {"enabled", IsEnabled},
                    {"ts", DateTime.UtcNow.ToString("o")}
                }
                ' Receivers tell the two admin toggles apart by the event name "admin_cw" in this
                ' envelope.
                Dim message = New Dictionary(Of String, Object) From {
                    {"type", "broadcast"},
                    {"event", "admin_cw"},
                    {"payload", payload}
                }
                Try
                    Dim eventType As Type = Type.GetType("Supabase.Realtime.Constants+ChannelEventName, Supabase.Realtime")
                    ' The enum type is looked up by name at run time. If it cannot be found, the
                    ' integer 4 is used instead, and either way the value is converted through
                    ' CInt to ChannelEventName.
                    Dim eventName As Object = If(eventType IsNot Nothing, [Enum].Parse(eventType, "Broadcast"), 4)
                    ' The Send call gets its own 10000 argument, and WithTimeout also bounds it
                    ' with LogDuplicateWindowMs, labelled "SendAdminCw" for diagnostics.
                    Await Chat.WithTimeout(Chat._channel.Send(CType(CInt(eventName), Supabase.Realtime.Constants.ChannelEventName), "broadcast", message, 10000), LogDuplicateWindowMs, "SendAdminCw")
                Catch ex As Exception
                    ' Send and timeout failures are only logged and never rethrown, so the caller
                    ' cannot tell a failed broadcast from a successful one.
                    Chat.Log("Send error (AdminCw): " & ex.Message)
                End Try
            End Function

        End Class

        ''' <summary>
        ''' Saves the admin mute/no-message setting and broadcasts it to the room.
        ''' </summary>
        Friend NotInheritable Class AdminNoMessageBroadcaster
            ''' <summary>
            ''' Enabled and Chat must both be set before SendAdminNoMessageAsync runs, because the
            ''' method reads them without null checks.
            ''' </summary>
            Public Enabled As Boolean
            Public Chat As ChatService

            Friend Async Function SendAdminNoMessageAsync() As Task
                ' The same flow as the CW broadcaster, but the setting is saved under "hide_text"
                ' and sent as event "admin_no_message".
                If Await Chat.SaveManagedSettingAsync("hide_text", Enabled) OrElse Chat._channel Is Nothing OrElse String.IsNullOrWhiteSpace(Chat._currentUser) Then Return
                Dim payload = New Dictionary(Of String, Object) From {
                    {"user", Chat._currentUser},
                    {"enabled", Enabled},
                    {"ts", DateTime.UtcNow.ToString("o")}
                }
                Dim message = New Dictionary(Of String, Object) From {
                    {"type", "broadcast"},
                    {"event", "admin_no_message"},
                    {"payload", payload}
                }
                Try
                    Dim eventType As Type = Type.GetType("Supabase.Realtime.Constants+ChannelEventName, Supabase.Realtime")
                    Dim eventName As Object = If(eventType IsNot Nothing, [Enum].Parse(eventType, "Broadcast"), 4)
                    Await Chat.WithTimeout(Chat._channel.Send(CType(CInt(eventName), Supabase.Realtime.Constants.ChannelEventName), "broadcast", message, 10000), LogDuplicateWindowMs, "SendAdminNoMessage")
                Catch ex As Exception
                    Chat.Log("Send error (AdminNoMessage): " & ex.Message)
                End Try
            End Function

        End Class

        ''' <summary>
        ''' Pairs a room id with its owning service so that a callback taking a single Object can
        ''' poll one room.
        ''' </summary>
        Friend NotInheritable Class RoomAccessPollState
            Public RoomId As Integer
            Public Owner As ChatService

            ''' <summary>
            ''' The state argument is ignored, and RoomId comes from this instance instead.
            ''' </summary>
            Friend Async Sub OnPollTick(unused As Object)
                Await Owner.PollRoomAccessAsync(RoomId)
            End Sub

        End Class

        Public Delegate Sub OnAdminInfoReceivedEventHandler(adminUser As String)
        Public Delegate Sub OnAdminListenOnlyReceivedEventHandler(adminUser As String, enabled As Boolean)
        Public Delegate Sub OnAdminNoMessageOutputReceivedEventHandler(adminUser As String, enabled As Boolean)
        Public Delegate Sub OnAdminPlayMessagesAsCwReceivedEventHandler(adminUser As String, enabled As Boolean)
        Public Delegate Sub OnLobbyMessageReceivedEventHandler(user As String, text As String, timestamp As DateTime)
        Public Delegate Sub OnLobbyPresenceChangeEventHandler(users As List(Of String))
        Public Delegate Sub OnLobbyPrivateQsoReceivedEventHandler(fromUser As String, targetUser As String, room As String, action As String)
        Public Delegate Sub OnLobbyStatusReceivedEventHandler(user As String, status As String, room As String, targetRoom As String)
        Public Delegate Sub OnLogEventHandler(msg As String)
        Public Delegate Sub OnMessageReceivedEventHandler(user As String, text As String, timestamp As DateTime)
        ''' <summary>
        ''' Like OnMessageReceived, but also carries a classroom JObject for playback.
        ''' </summary>
        Public Delegate Sub OnMessageWithPlaybackEventHandler(user As String, text As String, timestamp As DateTime, classroom As JObject)
        Public Delegate Sub OnPresenceChangeEventHandler(users As List(Of String))
        Public Delegate Sub OnQsyReceivedEventHandler(user As String, targetRoom As String)
        Public Delegate Sub OnRoomAccessChangedEventHandler(state As JObject)
        ''' <summary>
        ''' sequenceStart is a Long that travels with the timing list.
        ''' </summary>
        Public Delegate Sub OnTimingReceivedEventHandler(user As String, timings As List(Of ClassTiming), sequenceStart As Long)

    End Class
End Namespace
