Imports Newtonsoft.Json.Linq
Imports Supabase
Imports Supabase.Realtime

Namespace CW1
Partial Public Class ChatService

    ' Lazy: signed-out and authority-disabled (spawned) instances never
    ' construct the room authority.
    Private _roomAuthority As ClassChatRoomAccess
    Public ReadOnly Property RoomAuthority As ClassChatRoomAccess
        Get
            ' _url is set by InitializeBackend in both constructors, so the authority is built
            ' with the final, trimmed URL.
            If _roomAuthority Is Nothing Then _roomAuthority = New ClassChatRoomAccess(_url)
            Return _roomAuthority
        End Get
    End Property

    ' Spawned clients establish no authority.
    Private _authorityEnabled As Boolean = True

    ' Authorised private access for the next join, collected by the lobby.
    Private _pendingAccess As JObject
    Private _pendingAccessRoom As String
    Private _pendingAccessUser As String
    ' Topic of the current wire subscription and the room token's expiry.
    Private _wireRoomTopic As String
    Private _roomTokenExpiresAt As Long

    ' The active room's access state: tier, manager status, room token and
    ' settings.
    Private _roomAccess As JObject
    Public Property RoomAccess As JObject
        Get
            Return _roomAccess
        End Get
        Private Set(value As JObject)
            _roomAccess = value
        End Set
    End Property

    ' Prompts for the access share key and returns a successful preflight
    ' response, or Nothing to cancel. Owned by the UI layer.
    Public Property RoomKeyPrompt As Func(Of String, String, Task(Of JObject))

    ' Raised whenever the active room's access state is published.
    ' UI listeners bind to this rather than re-deriving access themselves.
    Public Event OnRoomAccessChanged As OnRoomAccessChangedEventHandler

    ' Applies a collected access state to the active room: publishes it to
    ' RoomAccess for sender UI and to OnRoomAccessChanged for listeners.
    Private Sub PublishRoomAccess(state As JObject)
        ' RoomAccess is assigned before the event is raised, so handlers that read RoomAccess see
        ' the new state.
        RoomAccess = state
        RaiseEvent OnRoomAccessChanged(state)
    End Sub

    ' Room access polling.
    Private _accessTimer As Threading.Timer
    Private _accessPollBusy As Integer
    ' Poll generation. Bumping this logically cancels the timer and all
    ' callbacks already in flight. Timer.Dispose cannot cancel a callback that
    ' has already been dispatched.
    Private _accessGeneration As Integer
    ' Polls the room's access state every 5 seconds while the room is managed.
    Private Sub StartRoomAccessPolling()
        ' Any previous timer is dropped before the managed check, so switching to an unmanaged
        ' room leaves no timer running.
        _accessTimer?.Dispose()
        _accessTimer = Nothing
        ' Polling starts only when the access state is present and "managed" is true.
        If RoomAccess Is Nothing OrElse Not CBool(RoomAccess("managed")) Then Return
        ' Each start captures a new generation, so polls from an earlier timer see a newer value
        ' and treat themselves as stale.
        Dim generation = Threading.Interlocked.Increment(_accessGeneration)
        _accessTimer = New Threading.Timer(
        Sub()
            ' If the previous poll is still running, this tick is skipped rather than queued, so
            ' polls never overlap and a slow poll just delays the next one.
            If Threading.Interlocked.CompareExchange(_accessPollBusy, 1, 0) = 1 Then Return
            ' The busy flag is released inside the dispatched poll itself.
            Threading.ThreadPool.QueueUserWorkItem(Async Sub(ignored)
                                                       Try
                                                           Await PollRoomAccessAsync(generation)
                                                       Finally
                                                           ' Runs even when the poll throws; without it the
                                                           ' busy flag would stay set and every later tick
                                                           ' would return early, silently stopping polling.
                                                           Threading.Interlocked.Exchange(_accessPollBusy, 0)
                                                       End Try
                                                   End Sub)
        End Sub, Nothing, 5000, 5000)
    End Sub

    ' Bumps the generation before disposing the timer so callbacks already in
    ' flight observe logical cancellation and return without mutating state.
    Private Sub StopRoomAccessPolling()
        Threading.Interlocked.Increment(_accessGeneration)
        _accessTimer?.Dispose()
        _accessTimer = Nothing
    End Sub

    ' Classroom playback settings of a room admin in listen-only mode; Nothing otherwise.
    Private Function ClassroomPlaybackSnapshot() As JObject
        ' OrElse short-circuits, so settings are only read once the role is "admin".
        If RoomAccess Is Nothing OrElse CStr(RoomAccess("role")) <> "admin" OrElse
           Not CBool(RoomAccess("settings")("listen_only")) Then Return Nothing
        Return ClassChatPlayback.FromSettings(TryCast(RoomAccess("settings"), JObject)).ToJson()
    End Function

    Private _client As Supabase.Client
    Private _channel As RealtimeChannel
    Private _presenceTracker As RealtimePresence(Of UserPresence)
    Private _lobbyClient As Supabase.Client
    Private _lobbyChannel As RealtimeChannel
    Private _lobbyPresenceTracker As RealtimePresence(Of UserPresence)
    Private ReadOnly LobbyTopic As String = "room:lobby"
    Private _url As String = ""
    Private _key As String = ""

    Public Event OnMessageReceived As OnMessageReceivedEventHandler
    ''' <summary>As OnMessageReceived, plus an optional playback profile
    ''' supplied by a classroom room admin. The profile is null for ordinary
    ''' senders.</summary>
    Public Event OnMessageWithPlayback As OnMessageWithPlaybackEventHandler
    Public Event OnLobbyMessageReceived As OnLobbyMessageReceivedEventHandler
    Public Event OnPresenceChange As OnPresenceChangeEventHandler
    Public Event OnLobbyPresenceChange As OnLobbyPresenceChangeEventHandler
    Public Event OnQsyReceived As OnQsyReceivedEventHandler
    Public Event OnLobbyStatusReceived As OnLobbyStatusReceivedEventHandler

    ''' <summary>A room admin identity broadcast, relayed verbatim for the
    ''' lobby UI.</summary>
    Public Event OnAdminInfoReceived As OnAdminInfoReceivedEventHandler

    ''' <summary>A room admin's listen-only broadcast, relayed verbatim for the
    ''' lobby UI. The classroom playback of the active room is owned by
    ''' <see cref="RoomAccess"/>, not by this relay event.</summary>
    Public Event OnAdminListenOnlyReceived As OnAdminListenOnlyReceivedEventHandler

    ''' <summary>A room admin permitting room members to play received room
    ''' messages as CW, relayed verbatim for the lobby UI.</summary>
    Public Event OnAdminPlayMessagesAsCwReceived As OnAdminPlayMessagesAsCwReceivedEventHandler

    ''' <summary>A room admin's no-message-output state broadcast, relayed verbatim.</summary>
    Public Event OnAdminNoMessageOutputReceived As OnAdminNoMessageOutputReceivedEventHandler

    ''' <summary>A private mode QSO broadcast naming the partner the
    ''' broadcaster now shares a QSO with. Distinct from
    ''' <see cref="OnLobbyStatusReceived"/>, which a nonprivate location
    ''' broadcast uses.</summary>
    Public Event OnLobbyPrivateQsoReceived As OnLobbyPrivateQsoReceivedEventHandler
    Public Event OnTimingReceived As OnTimingReceivedEventHandler

    ''' <summary>Diagnostic trace. The optional detail is JSON placed verbatim
    ''' in the log entry - pass Nothing when there is none.</summary>
    Public Event OnLog As OnLogEventHandler

    ' Trace logging switches.
    Private Const LogTimingPackets As Boolean = False
    Private Const LogTimeouts As Boolean = False
    Private Const LogConnectionEvents As Boolean = True

    ' Emitter-side debounce: identical (category, message) pairs repeated
    ' within this window are dropped at the source.
    Private Const LogDuplicateWindowMs As Integer = 1500
    ''' <summary>
    ''' Ordinal keys make the duplicate check case-sensitive, so messages that differ only by case
    ''' are both logged.
    ''' </summary>
    Private ReadOnly _logDedup As New Dictionary(Of String, Date)(StringComparer.Ordinal)
    Private ReadOnly _logLock As New Object

    Private _currentUser As String
    Private _currentRoom As String

    Private _roomAdminRoom As String = ""
    Private _roomAdmin As String = ""

    ' Set on a transient disconnect so the last room is rejoined.
    Private _requiresReconnect As Boolean = False

    ' Each scope owns its roster and lifecycle.
    Private ReadOnly _roomRoster As New ChatPresenceRoster
    Private ReadOnly _lobbyRoster As New ChatPresenceRoster
    Private _roomPublished As Boolean
    Private _isLeaving As Boolean
    ' Only one lobby presence-track request pends at a time; intermediate ones
    ' coalesce into a single deferred retrack carrying the latest state.
    Private ReadOnly _lobbyTrackGate As New Threading.SemaphoreSlim(1, 1)
    Private ReadOnly _lobbyTrackTimes As New Queue(Of Long)

    Private _lastLobbyLocation As String

    Friend Function IsJoinedRoom(room As String) As Boolean
        Dim topic = If(room, "")
        ' Names are normalised to the topic form, so "abc" and "room:abc" match; Nothing or ""
        ' becomes "room:".
        If Not topic.StartsWith("room:", StringComparison.Ordinal) Then topic = "room:" & topic
        ' A room being left reports as not joined even while its channel is still assigned.
        Return Not _isLeaving AndAlso _roomPublished AndAlso _channel IsNot Nothing AndAlso
            ClassChatRoomNames.SameRoom(_currentRoom, topic)
    End Function

    Private Function CreateOptions() As SupabaseOptions
        Return New SupabaseOptions With {.AutoRefreshToken = True, .AutoConnectRealtime = True}
    End Function

    Public Sub New()
        Dim profile = ClassBackendProfileProvider.GetEffectiveProfile()
        InitializeBackend(profile?.SupabaseUrl, profile?.SupabaseAnonKey)
    End Sub

    Friend Sub New(backendUrl As String, anonKey As String, lobbyTopicName As String)
        ' Spawned instances never construct the room authority; an invalid topic throws before any
        ' backend client exists.
        _authorityEnabled = False
        If String.IsNullOrWhiteSpace(lobbyTopicName) OrElse
                Not lobbyTopicName.StartsWith("room:", StringComparison.Ordinal) Then
            Throw New ArgumentException("A room topic is required.", NameOf(lobbyTopicName))
        End If
        ' A ReadOnly field may be reassigned here, replacing the "room:lobby" default for this
        ' instance.
        LobbyTopic = lobbyTopicName
        InitializeBackend(backendUrl, anonKey)
    End Sub

    Private Sub InitializeBackend(backendUrl As String, anonKey As String)
        _url = If(backendUrl, "").Trim()
        _key = If(anonKey, "").Trim()
        ' With a blank URL or key no clients are created and _client and _lobbyClient stay
        ' Nothing.
        If String.IsNullOrWhiteSpace(_url) OrElse String.IsNullOrWhiteSpace(_key) Then Return
        ' The room and the lobby each get their own client, so each scope's realtime connection
        ' has its own lifecycle.
        _client = CreateChatClient()
        _lobbyClient = CreateChatClient()
    End Sub

End Class
End Namespace
