Imports Newtonsoft.Json.Linq
Imports Supabase.Realtime

Namespace CW1
Partial Public Class ChatService

    ' ═══════════════════════════════════════════════════════════════════════════
    '  SESSION - CONNECT / JOIN / LEAVE
    ' ═══════════════════════════════════════════════════════════════════════════

    ''' <summary>The callsign this session uses in the lobby and in rooms.</summary>
    Public Property StationCallsign As String

    Private Const MaxMessageLength As Integer = 500

    ' A lobby track asked for while one is running; it is sent once the running one ends.
    Private _lobbyTrackPending As Boolean

    ''' <summary>Every entry point refuses, before any network work, until the chat rules are accepted.</summary>
    Private Shared Sub RequireRulesAccepted()
        If Not ClassChatSafety.Current.RulesAccepted Then Throw New InvalidOperationException("The chat rules have not been accepted.")
    End Sub

    Public Function ConnectAsync() As Task
        RequireRulesAccepted()
        Return ConnectClientAsync()
    End Function

    Private Async Function ConnectClientAsync() As Task
        If _client Is Nothing Then Throw New InvalidOperationException("No chat server is configured.")
        Await _client.InitializeAsync().ConfigureAwait(False)
    End Function

    Public Function ConnectLobbyAsync(callsign As String) As Task
        RequireRulesAccepted()
        If Not String.IsNullOrWhiteSpace(callsign) Then
            StationCallsign = callsign
            _currentUser = callsign
        End If
        Return EnsureLobbyConnectedAsync()
    End Function

    Public Function JoinRoomAsync(room As String, callsign As String) As Task
        RequireRulesAccepted()
        Return JoinRoomCoreAsync(room, callsign)
    End Function

    Private Async Function JoinRoomCoreAsync(room As String, callsign As String) As Task
        StationCallsign = callsign
        Await PrepareRoomAccessAsync(room, callsign)
        Await JoinChannelAsync(room)
    End Function

    Public Async Function UpdateLobbyUserAsync(callsign As String) As Task
        StationCallsign = callsign
        _currentUser = callsign
        Await TrackLobbyPresenceAsync()
    End Function

    ''' <summary>Leaves the room and returns to the lobby; the lobby session stays.</summary>
    Public Async Function LeaveRoomAsync() As Task
        StopRoomAccessPolling()
        Dim room = _currentRoom
        If _channel IsNot Nothing Then
            Try
                Await WithTimeout(UntrackPresenceAsync(), 300, "Untrack")
                _client.Realtime.Remove(_channel)
            Catch ex As Exception
                Log("Room leave error: " & ex.Message)
            End Try
            _channel = Nothing
        End If
        _presenceTracker = Nothing
        _currentRoom = Nothing
        _roomPublished = False
        _roomRoster.Reset()
        PublishRoomAccess(Nothing)
        If Not String.IsNullOrEmpty(room) Then Await SendLobbyStatusAsync("lobby", room, Nothing)
        Await TrackLobbyPresenceAsync()
    End Function

    ''' <summary>Ends the whole session: the room, the lobby and both connections.</summary>
    Public Async Function LeaveAsync() As Task
        Await LeaveRoomAsync()
        _isLeaving = True
        If _lobbyChannel IsNot Nothing Then
            Try
                If _lobbyPresenceTracker IsNot Nothing Then Await WithTimeout(_lobbyPresenceTracker.Untrack(), 300, "Lobby untrack")
                _lobbyClient.Realtime.Remove(_lobbyChannel)
            Catch ex As Exception
                Log("Lobby leave error: " & ex.Message)
            End Try
            _lobbyChannel = Nothing
        End If
        _lobbyRoster.Reset()
        _client?.Realtime.Disconnect()
        _lobbyClient?.Realtime.Disconnect()
    End Function

    Private Function CreateChatClient() As Supabase.Client
        Return New Supabase.Client(_url, _key, CreateOptions())
    End Function

    ''' <summary>Drops the room connection and opens a fresh one.</summary>
    Private Async Function HardResetClientAsync() As Task
        If _client Is Nothing Then Return
        _client.Realtime.Disconnect()
        _presenceTracker = Nothing
        _client = CreateChatClient()
        Await _client.InitializeAsync().ConfigureAwait(False)
    End Function

    ''' <summary>Joins the lobby channel unless it is joined already, and publishes this session there.</summary>
    Private Async Function EnsureLobbyConnectedAsync() As Task
        If _lobbyClient Is Nothing Then Throw New InvalidOperationException("No chat server is configured.")
        If _lobbyChannel IsNot Nothing AndAlso _lobbyChannel.IsJoined Then Return
        Await _lobbyClient.InitializeAsync().ConfigureAwait(False)
        If _lobbyChannel IsNot Nothing Then _lobbyClient.Realtime.Remove(_lobbyChannel)
        _lobbyRoster.Reset()
        _lobbyChannel = CreatePresenceChannel(_lobbyClient, LobbyTopic, _lobbyPresenceTracker, False)
        Await _lobbyChannel.Subscribe(10000).ConfigureAwait(False)
        Log("Lobby joined.")
        Await TrackLobbyPresenceAsync()
    End Function

    ''' <summary>A channel on the topic whose broadcasts and presence reach this service.</summary>
    Private Function CreatePresenceChannel(client As Supabase.Client, topic As String,
                                           ByRef tracker As RealtimePresence(Of UserPresence),
                                           isProtected As Boolean) As RealtimeChannel
        Dim channel = client.Realtime.Channel(topic)
        tracker = channel.Register(Of UserPresence)(Guid.NewGuid().ToString("N"))
        AddHandler channel.MessageReceived, AddressOf Channel_MessageReceived
        Return channel
    End Function

    Private Sub Channel_MessageReceived(sender As RealtimeChannel, message As Supabase.Realtime.Socket.SocketResponse)
        Dim isLobby = sender Is _lobbyChannel
        If Not isLobby AndAlso sender IsNot _channel Then Return
        Select Case message.Event
            Case "broadcast"
                HandleBroadcast(message.Payload, message.Topic)
            Case "presence_state"
                If isLobby Then HandleLobbyPresenceState(message.Payload) Else HandlePresenceState(message.Payload)
            Case "presence_diff"
                If isLobby Then HandleLobbyPresenceDiff(message.Payload) Else HandlePresenceDiff(message.Payload)
        End Select
    End Sub

    ' ═══════════════════════════════════════════════════════════════════════════
    '  PRESENCE
    ' ═══════════════════════════════════════════════════════════════════════════

    Private Async Function TrackPresenceAsync() As Task
        If _presenceTracker Is Nothing Then Return
        Try
            _roomPublished = Await _presenceTracker.Track(New UserPresence With {.User = _currentUser}).ConfigureAwait(False)
        Catch ex As Exception
            Log("Room track error: " & ex.Message)
        End Try
        If _roomPublished Then Await TrackLobbyPresenceAsync()
    End Function

    ''' <summary>Publishes LobbyPresenceMetadata in the lobby. A request made while one is running
    ''' is folded into one more track with the state of that moment.</summary>
    Private Async Function TrackLobbyPresenceAsync() As Task
        If _lobbyPresenceTracker Is Nothing OrElse String.IsNullOrWhiteSpace(_currentUser) Then Return
        If Not Await _lobbyTrackGate.WaitAsync(0).ConfigureAwait(False) Then
            _lobbyTrackPending = True
            Return
        End If
        Try
            Do
                _lobbyTrackPending = False
                Dim metadata = LobbyPresenceMetadata()
                _lastLobbyLocation = metadata.Room
                Await _lobbyPresenceTracker.Track(metadata).ConfigureAwait(False)
            Loop While _lobbyTrackPending
        Catch ex As Exception
            Log("Lobby track error: " & ex.Message)
        Finally
            _lobbyTrackGate.Release()
        End Try
    End Function

    ''' <summary>What this session shows in the lobby: the room it is in, and the room's owner;
    ''' a private room shows neither.</summary>
    Friend Function LobbyPresenceMetadata() As UserPresence
        Dim room = ClassChatRoomNames.Normalize(_currentRoom)
        Dim state = If(room.Length = 0, "lobby", If(_roomPublished, "room", "connecting"))
        If room.StartsWith("PQ-", StringComparison.OrdinalIgnoreCase) Then Return New UserPresence With {.User = _currentUser, .Room = "", .RoomState = "private"}
        Dim admin = If(room.Length > 0 AndAlso _roomAdmin.Length > 0 AndAlso ClassChatRoomNames.SameRoom(_roomAdminRoom, room), _roomAdmin, Nothing)
        Return New UserPresence With {.User = _currentUser, .Room = room, .RoomState = state, .RoomAdmin = admin}
    End Function

    ''' <summary>The owner this session names for the room while it is in it.</summary>
    Public Sub RememberRoomAdmin(room As String, admin As String)
        _roomAdminRoom = ClassChatRoomNames.Normalize(room)
        _roomAdmin = If(admin, "")
        If IsJoinedRoom(room) Then TrackLobbyPresenceAsync()
    End Sub

    Public Function GetLobbyLocationsSnapshot() As Dictionary(Of String, String)
        Return _lobbyRoster.Locations()
    End Function

    ''' <summary>The owner of each occupied room, as its occupants name it.</summary>
    Public Function GetLobbyRoomAdmins() As Dictionary(Of String, String)
        Dim admins = _lobbyRoster.RoomAdmins()
        Dim own = LobbyPresenceMetadata()
        If Not String.IsNullOrEmpty(own.RoomAdmin) Then admins(own.Room) = own.RoomAdmin
        Return admins
    End Function

    ''' <summary>The public rooms occupied now, this session's own room among them.</summary>
    Friend Function GetLobbyOccupiedRooms() As List(Of String)
        Dim rooms = _lobbyRoster.OccupiedRooms()
        Dim own = LobbyPresenceMetadata()
        If own.RoomState = "room" AndAlso Not rooms.Contains(own.Room, ClassChatRoomNames.Comparer) Then rooms.Add(own.Room)
        Return rooms
    End Function

    ''' <summary>The public room the operator is confirmed in; "" for none.</summary>
    Friend Function GetLobbyConfirmedRoom(user As String) As String
        Return _lobbyRoster.ConfirmedRoom(user)
    End Function

    Private Sub HandlePresenceState(state As JObject)
        _roomRoster.ApplyState(state)
        RaiseEvent OnPresenceChange(_roomRoster.Users())
    End Sub

    Private Sub HandlePresenceDiff(diff As JObject)
        Dim change = _roomRoster.ApplyDiff(diff)
        For Each user In change.Arrived.Where(Function(u) u <> _currentUser)
            RaiseEvent OnMessageReceived(user, "QRV", DateTime.Now)
        Next
        For Each user In change.Departed.Where(Function(u) u <> _currentUser)
            RaiseEvent OnMessageReceived(user, "QSY", DateTime.Now)
        Next
        RaiseEvent OnPresenceChange(_roomRoster.Users())
    End Sub

    Private Sub HandleLobbyPresenceState(state As JObject)
        _lobbyRoster.ApplyState(state)
        RaiseEvent OnLobbyPresenceChange(_lobbyRoster.Users())
    End Sub

    Private Sub HandleLobbyPresenceDiff(diff As JObject)
        _lobbyRoster.ApplyDiff(diff)
        RaiseEvent OnLobbyPresenceChange(_lobbyRoster.Users())
    End Sub

    ' ═══════════════════════════════════════════════════════════════════════════
    '  BROADCASTS
    ' ═══════════════════════════════════════════════════════════════════════════

    ''' <summary>One broadcast {event, payload} on the lobby or the room topic. Nothing of a
    ''' blocked sender reaches the listeners.</summary>
    Private Sub HandleBroadcast(message As JObject, topic As String)
        Dim payload = TryCast(message("payload"), JObject)
        If payload Is Nothing Then Return
        Dim user = If(CStr(payload("user")), CStr(payload("from")))
        If String.IsNullOrWhiteSpace(user) OrElse ClassChatSafety.Current.IsBlocked(user) Then Return
        Dim time = If(payload("ts") Is Nothing, DateTime.UtcNow, CDate(payload("ts")))
        Dim enabled = payload("enabled") IsNot Nothing AndAlso CBool(payload("enabled"))
        If topic = LobbyTopic Then
            Select Case CStr(message("event"))
                Case "message"
                    RaiseEvent OnLobbyMessageReceived(user, CStr(payload("text")), time)
                Case "lobby_status"
                    RaiseEvent OnLobbyStatusReceived(user, CStr(payload("status")), CStr(payload("room")), CStr(payload("target_room")))
                Case "private_qso"
                    If String.Equals(CStr(payload("target")), _currentUser, StringComparison.OrdinalIgnoreCase) Then
                        RaiseEvent OnLobbyPrivateQsoReceived(user, CStr(payload("target")), CStr(payload("room")), CStr(payload("action")))
                    End If
            End Select
            Return
        End If
        Select Case CStr(message("event"))
            Case "message"
                RaiseEvent OnMessageReceived(user, CStr(payload("text")), time)
                RaiseEvent OnMessageWithPlayback(user, CStr(payload("text")), time, TryCast(payload("classroom"), JObject))
            Case "timing"
                Dim timings = If(TryCast(payload("timings"), JArray), New JArray()).OfType(Of JObject)().Select(
                    Function(t) New ClassTiming With {.SequenceNumber = CLng(t("seq")), .TimingType = CInt(t("type")), .TimingMicroSeconds = CLng(t("us"))}).ToList()
                RaiseEvent OnTimingReceived(user, timings, If(payload("seqStart") Is Nothing, 0L, CLng(payload("seqStart"))))
            Case "qsy"
                RaiseEvent OnQsyReceived(user, CStr(payload("target")))
            Case "admin_info"
                RaiseEvent OnAdminInfoReceived(user)
            Case "admin_listen_only"
                RaiseEvent OnAdminListenOnlyReceived(user, enabled)
            Case "admin_cw"
                RaiseEvent OnAdminPlayMessagesAsCwReceived(user, enabled)
            Case "admin_no_message"
                RaiseEvent OnAdminNoMessageOutputReceived(user, enabled)
        End Select
    End Sub

    ''' <summary>Sends a typed message to the room; True once the server confirmed it. The server
    ''' relays a broadcast to the other members only, so the sender's own room gets it from here.</summary>
    Public Async Function TrySendMessageAsync(message As String) As Task(Of Boolean)
        Dim confirmed = Await SendConfirmedMessageAsync(_client, _channel, message, MaxMessageLength)
        If confirmed Then
            RaiseEvent OnMessageReceived(_currentUser, message, DateTime.UtcNow)
            RaiseEvent OnMessageWithPlayback(_currentUser, message, DateTime.UtcNow, ClassroomPlaybackSnapshot())
        End If
        Return confirmed
    End Function

    Public Function SendLobbyMessageAsync(message As String) As Task(Of Boolean)
        Return SendConfirmedMessageAsync(_lobbyClient, _lobbyChannel, message, MaxMessageLength)
    End Function

    ''' <summary>Sends one broadcast {user, ..., ts} on a channel, within the time given.</summary>
    Private Async Function BroadcastAsync(channel As RealtimeChannel, eventName As String,
                                          fields As Dictionary(Of String, Object), name As String) As Task
        If channel Is Nothing OrElse String.IsNullOrWhiteSpace(_currentUser) Then Return
        fields("user") = _currentUser
        fields("ts") = DateTime.UtcNow.ToString("o")
        Dim eventData As New Dictionary(Of String, Object) From {{"type", "broadcast"}, {"event", eventName}, {"payload", fields}}
        Try
            Await WithTimeout(channel.Send(Constants.ChannelEventName.Broadcast, "broadcast", eventData, 10000), 2000, name)
        Catch ex As Exception
            Log($"Send error ({name}): {ex.Message}")
        End Try
    End Function

    Private Function SendLobbyStatusAsync(status As String, room As String, targetRoom As String) As Task
        Return BroadcastAsync(_lobbyChannel, "lobby_status", New Dictionary(Of String, Object) From {
            {"status", status}, {"room", ClassChatRoomNames.Normalize(room)}, {"target_room", ClassChatRoomNames.Normalize(targetRoom)}}, "LobbyStatus")
    End Function

    Public Function SendLobbyChannelCreatedAsync(room As String) As Task
        Return SendLobbyStatusAsync("channel", room, "")
    End Function

    Public Function SendLobbyPrivateQsoAsync(targetUser As String, room As String, action As String) As Task
        Return BroadcastAsync(_lobbyChannel, "private_qso", New Dictionary(Of String, Object) From {
            {"from", _currentUser}, {"target", targetUser}, {"room", room}, {"action", action}}, "PrivateQso")
    End Function

    Public Function SendAdminInfoAsync() As Task
        Return BroadcastAsync(_channel, "admin_info", New Dictionary(Of String, Object), "AdminInfo")
    End Function

    Public Function SendAdminPlayMessagesAsCwAsync(enabled As Boolean) As Task
        Return New AdminCwBroadcaster With {.Chat = Me, .IsEnabled = enabled}.SendAdminCwAsync()
    End Function

    Public Function SendAdminNoMessageOutputAsync(enabled As Boolean) As Task
        Return New AdminNoMessageBroadcaster With {.Chat = Me, .Enabled = enabled}.SendAdminNoMessageAsync()
    End Function

    Partial Friend NotInheritable Class AdminCwBroadcaster
        Public IsEnabled As Boolean
        Public Chat As ChatService
    End Class

    ' ═══════════════════════════════════════════════════════════════════════════
    '  MANAGED ROOMS
    ' ═══════════════════════════════════════════════════════════════════════════

    ''' <summary>In a managed room the admin's setting is stored by the server, which hands it to
    ''' every member: True then, and nothing needs broadcasting. False in any other room.</summary>
    Private Async Function SaveManagedSettingAsync(name As String, value As Object) As Task(Of Boolean)
        Return Await SaveManagedSettingsAsync(New JObject(New JProperty(name, value))).ConfigureAwait(False)
    End Function

    Private Async Function SaveManagedSettingsAsync(settings As JObject) As Task(Of Boolean)
        Dim access = RoomAccess
        If access Is Nothing OrElse Not CBool(access("managed")) OrElse CStr(access("role")) <> "admin" Then Return False
        Try
            Dim saved = Await RoomAuthority.RequestAsync(ClassChatRoomNames.Normalize(_currentRoom), _currentUser, "settings",
                                                         New JObject(New JProperty("settings", settings))).ConfigureAwait(False)
            Await ApplyRoomAccessChangeAsync(saved).ConfigureAwait(False)
            Return True
        Catch ex As Exception
            Log("Room setting not saved: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>Stores the classroom state of a managed room: its playback speeds and the
    ''' listen-only, CW playback and hidden-text switches.</summary>
    Public Async Function SaveClassroomPlaybackAsync(playback As ClassChatPlayback, listenOnly As Boolean,
                                                     playCw As Boolean, hideText As Boolean) As Task
        Dim settings = playback.ToJson()
        settings("listen_only") = listenOnly
        settings("play_cw") = playCw
        settings("hide_text") = hideText
        Await SaveManagedSettingsAsync(settings)
    End Function

    ''' <summary>One poll of the room's access state: applies a newer state and renews the room
    ''' token before it runs out. A poll of an older generation changes nothing.</summary>
    Private Async Function PollRoomAccessAsync(generation As Integer) As Task
        If generation <> _accessGeneration OrElse _isLeaving Then Return
        Dim room = ClassChatRoomNames.Normalize(_currentRoom)
        If room.Length = 0 Then Return
        Dim latest As JObject
        Try
            latest = Await RoomAuthority.RequestAsync(room, _currentUser, "join").ConfigureAwait(False)
        Catch ex As Exception
            Log("Room access poll failed: " & ex.Message)
            Return
        End Try
        If generation <> _accessGeneration Then Return
        Dim epoch = CStr(RoomAccess?("transport_epoch"))
        Await ApplyRoomAccessChangeAsync(latest).ConfigureAwait(False)
        If generation <> _accessGeneration OrElse CStr(latest("transport_epoch")) <> epoch Then Return
        If latest("require_key") IsNot Nothing AndAlso CBool(latest("require_key")) AndAlso
           _roomTokenExpiresAt - DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() < 60000 Then
            _client.Realtime.SetAuth(CStr(latest("token")))
            _roomTokenExpiresAt = CLng(latest("expires_at"))
        End If
    End Function

    ''' <summary>The join frame of a private room carries the room token as its access_token; any
    ''' other frame stays as it is.</summary>
    Friend Shared Function EncodeRoomJoin(frameJson As String, token As String) As String
        Dim frame = JObject.Parse(frameJson)
        Dim isPrivate = frame("payload")?("config")?("private")
        If CStr(frame("event")) <> "phx_join" OrElse isPrivate Is Nothing OrElse Not CBool(isPrivate) Then Return frameJson
        frame("payload")("access_token") = token
        Return frame.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    ' ═══════════════════════════════════════════════════════════════════════════
    '  HELPERS
    ' ═══════════════════════════════════════════════════════════════════════════

    ''' <summary>Awaits the task for at most timeoutMs. A timeout is logged and marks the
    ''' connection for a reset at the next join; a fault of the task is thrown.</summary>
    Private Async Function WithTimeout(work As Task, timeoutMs As Integer, name As String) As Task
        If Await Task.WhenAny(work, Task.Delay(timeoutMs)).ConfigureAwait(False) IsNot work Then
            If LogTimeouts Then Log($"{name} timed out after {timeoutMs} ms.")
            _requiresReconnect = True
            Return
        End If
        Await work.ConfigureAwait(False)
    End Function

    ''' <summary>Raises OnLog, dropping a message repeated within LogDuplicateWindowMs.</summary>
    Private Sub Log(message As String, Optional detail As String = Nothing)
        Dim entry = If(detail Is Nothing, message, message & " " & detail)
        SyncLock _logLock
            Dim last As Date
            If _logDedup.TryGetValue(message, last) AndAlso (Date.UtcNow - last).TotalMilliseconds < LogDuplicateWindowMs Then Return
            _logDedup(message) = Date.UtcNow
        End SyncLock
        RaiseEvent OnLog(entry)
    End Sub

End Class
End Namespace
