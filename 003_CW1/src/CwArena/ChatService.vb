Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Text.Json
Imports Newtonsoft.Json.Linq

Namespace CW1
Partial Public Class ChatService

    ' ═══════════════════════════════════════════════════════════════════════════
    '  ROOM LIFECYCLE - JOIN / QSY
    ' ═══════════════════════════════════════════════════════════════════════════

    Public Async Function JoinChannelAsync(channelName As String) As Task

        If _isLeaving Then Exit Function
        ' A room whose wire topic is the lobby's would share the lobby's channel.
        If ClassChatRoomNames.Topic(channelName) = LobbyTopic Then Throw New ArgumentException("Lobby is reserved.", NameOf(channelName))

        ' Stopped before room state changes and restarted at the end of the join.
        StopRoomAccessPolling()

        Dim currentRoom As String = _currentRoom
        Dim accessResult As JObject = If(ClassChatRoomNames.SameRoom(_pendingAccessRoom, channelName), _pendingAccess, Nothing)
        Dim normalized = ClassChatRoomNames.DisplayName(channelName)
        ' Reuses the spelling of an occupied lobby room that SameRoom matches, so both clients end
        ' up on the same wire name; with no match the display name is used.
        Dim canonical = _lobbyRoster.OccupiedRooms().FirstOrDefault(Function(name) ClassChatRoomNames.SameRoom(name, normalized))
        Dim wireRoomName = $"room:{If(canonical, normalized)}"


        ' Read before teardown: it decides between a hard reset and a short delay, and between a
        ' "switch" and an "online" lobby message.
        Dim wasInChannel As Boolean = (_channel IsNot Nothing)

        _currentRoom = wireRoomName
        _currentUser = StationCallsign
        _roomPublished = False
        _roomRoster.Reset()

        ' 1) Tear down, untrack + unsubscribe
        If _channel IsNot Nothing Then
            ' Teardown errors are swallowed so the join carries on, and _channel is cleared either
            ' way.
            Try
                Await WithTimeout(UntrackPresenceAsync(), 300, "Untrack")
                _channel.Unsubscribe()
                Try
                    _client.Realtime.Remove(_channel)
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try
            _channel = Nothing
        End If

        ' 2) If websocket layer requested reconnect (timeouts), do it here

        If _requiresReconnect Then
            Await HardResetClientAsync()
            ' Cleared only after the reset returns; if the reset throws, the flag stays set for
            ' the next join.
            _requiresReconnect = False
        ElseIf wasInChannel Then
            ' Only reconnect socket AFTER leaving lobby, channel re-creation is required.
            Await HardResetClientAsync()
        Else
            Await Task.Delay(200)
        End If


        Await EnsureLobbyConnectedAsync()

        RaiseEvent OnPresenceChange(New List(Of String)())

        Log($"Joining channel: '{_currentRoom}'")

        PublishRoomAccess(accessResult)

        ' A room counts as protected only when require_key is present and true; otherwise the
        ' topic comes from the room name and the client key is used for auth.
        Dim isProtected As Boolean = Not (accessResult?("require_key") Is Nothing) AndAlso CBool(accessResult("require_key"))

        ' ${is_protected = TRUE) therefor use topic (room_id)...
        _wireRoomTopic = If(isProtected, CStr(accessResult("topic")), ClassChatRoomNames.Topic(_currentRoom))

        ' If protected, _key should be set to the room token returned by Check Room Access
        _client.Realtime.SetAuth(If(isProtected, CStr(accessResult("token")), _key))

        '  If protected, unix seconds room token expiry will be returned by the access RPC
        _roomTokenExpiresAt = If(isProtected, CLng(accessResult("expires_at")), 0L)

        _channel = CreatePresenceChannel(_client, _wireRoomTopic, _presenceTracker, isProtected)

        Try
            ' Subscribe, await SUBSCRIBED state (hard cap, no infinite hang)
            Dim subTask = _channel.Subscribe(10000)
            ' The 5 s cap is shorter than the 10 s passed to Subscribe, so on timeout the
            ' subscription may still complete later; presence is tracked anyway.
            Dim completed = Await Task.WhenAny(subTask, Task.Delay(5000)).ConfigureAwait(False)
            If completed IsNot subTask Then
                Log("Channel join timed out.")
                Await TrackPresenceAsync()
            Else
                ' Observe exceptions after fast timeout so nothing becomes “unobserved”
                Await subTask.ConfigureAwait(False)

                Log("Channel joined (subscribed).")

                '2nd: small settle, then send track
                Await Task.Delay(300)

                ' CRITICAL PATH: untrack old user, re-track as the correct current user and ensure room roster is correct
                Await TrackPresenceAsync()

            End If

            ' A blank previous room is reported as "online" with no origin room.
            If wasInChannel AndAlso Not String.IsNullOrWhiteSpace(currentRoom) Then
                Await SendLobbyStatusAsync("switch", currentRoom, _currentRoom)
            Else
                Await SendLobbyStatusAsync("online", _currentRoom, Nothing)
            End If
        Catch ex As Exception
            ' Errors are only logged, so access polling still restarts below.
            Log($"Channel join error: {ex.Message}")
        End Try

        If Not _roomPublished Then TrackLobbyPresenceAsync()

        ' Start polling for room access token changes and broadcasting resets
        StartRoomAccessPolling()
    End Function

    Public Async Function SendAdminListenOnlyAsync(enabled As Boolean) As Task
        ' Persist first so message history visibility is immediate for this client
        If Await SaveManagedSettingAsync("listen_only", enabled) Then Return

        ' Returns without broadcasting when there is no channel or no user.
        If _channel Is Nothing OrElse String.IsNullOrWhiteSpace(_currentUser) Then Return

        Dim payload As New Dictionary(Of String, Object) From {
            {"user", _currentUser},
            {"enabled", enabled},
            {"ts", DateTime.UtcNow.ToString("o")}
        }

        Dim eventData As New Dictionary(Of String, Object) From {
            {"type", "broadcast"},
            {"event", "admin_listen_only"},
            {"payload", payload}
        }

        Try
            Dim ceType = Type.GetType("Supabase.Realtime.Constants+ChannelEventName, Supabase.Realtime")
            ' Falls back to the numeric value 4 when the enum type cannot be resolved by name.
            Dim ceBroadcast = If(ceType IsNot Nothing, [Enum].Parse(ceType, "Broadcast"), 4)
            ' The outer cap is LogDuplicateWindowMs, not the 10000 passed to Send.
            Await WithTimeout(_channel.Send(CType(ceBroadcast, Supabase.Realtime.Constants.ChannelEventName), "broadcast", eventData, 10000),
                              LogDuplicateWindowMs, "SendAdminListenOnly")
        Catch ex As Exception
            Log($"Send error (AdminListenOnly): {ex.Message}")
        End Try
    End Function

    Public Async Function SendQSYAsync(targetUser As String) As Task
        If _channel Is Nothing Then Return

        ' already sent by send button for text based
        ' voice/broadcaster/receiver QSY is chat presses QSY button.

        Dim eventData = New Dictionary(Of String, Object) From {
                {"type", "broadcast"},
                {"event", "qsy"},
                {"payload", New Dictionary(Of String, Object) From {
                    {"user", _currentUser},
                    {"target", targetUser},
                    {"ts", DateTime.UtcNow.ToString("o")}
        }}}

        Try
            Dim ceType = Type.GetType("Supabase.Realtime.Constants+ChannelEventName, Supabase.Realtime")
            Dim ceBroadcast = If(ceType IsNot Nothing, [Enum].Parse(ceType, "Broadcast"), 4)

            Await WithTimeout(_channel.Send(CType(ceBroadcast, Supabase.Realtime.Constants.ChannelEventName),
                                             "broadcast",
                                             eventData,
                                             10000),
                            1000,
                            "SendQSY")
        Catch ex As Exception
            Log($"Send error (QSY): {ex.Message}")
        End Try
    End Function

End Class
End Namespace
