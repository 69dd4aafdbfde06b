Imports System.Net
Imports System.Text
Imports System.Threading
Imports Concentus.Enums
Imports Concentus.Structs
Imports Newtonsoft.Json.Linq
Imports SIPSorcery.Net

Namespace CW1
''' <summary>
''' The state, handshake helpers, data channels and audio of a remote session: the host side
''' accepts one operator (ConnReq / ConnAccept / ConnAck over <see cref="ClassRemoteSignalingClient"/>),
''' then one peer connection carries the CAT, rig-proxy, DL2CC, scope, heartbeat and log
''' channels and the Opus audio both ways.
''' </summary>
Partial Public Class ClassRemoteWebRtcSession
    Implements IAuxDevCommandSink

    Public Event SessionStateChanged As SessionStateChangedEventHandler
    Public Event SignalingStatusChanged As SignalingStatusChangedEventHandler
    Public Event PeerJoined As PeerJoinedEventHandler
    Public Event PeerLeft As PeerLeftEventHandler
    Public Event ClientSessionAccepted As ClientSessionAcceptedEventHandler
    Public Event SessionTakeoverApplied As SessionTakeoverAppliedEventHandler
    Public Event PeerConnectionEstablishFailed As PeerConnectionEstablishFailedEventHandler
    Public Event PeerConnectionStatusChanged As PeerConnectionStatusChangedEventHandler
    Public Event IceStateChanged As IceStateChangedEventHandler
    Public Event RouteStatusChanged As RouteStatusChangedEventHandler
    Public Event RemoteAudioModeStatusChanged As RemoteAudioModeStatusChangedEventHandler
    Public Event HostNoResponseDetected As HostNoResponseDetectedEventHandler
    Public Event DiagnosticLogged As DiagnosticLoggedEventHandler
    Public Event IceServersPrepared As IceServersPreparedEventHandler
    Public Event AuxDevMessageReceived As AuxDevMessageReceivedEventHandler
    Public Event OutboundAudioTapped As OutboundAudioTappedEventHandler

    Private Const RelayHoldOffMs As Integer = 1500
    Private Const ConnReqThrottleMs As Integer = 5000
    Private Const LogBundleStallTimeoutMs As Integer = 30000
    Private Const LogBundleMaxQueuedBytes As ULong = 256UL * 1024UL
    Private Const BootstrapRefreshTtlFraction As Double = 0.8
    Private Const HandshakeFirstRetryDelayMs As Integer = 5000
    Private Const HandshakeSecondRetryDelayMs As Integer = 10000
    Private Const HandshakeRoundRemainderMs As Integer = 15000
    Private Const HostPresenceRefreshSettleMs As Integer = 2000
    Private Const CatDataChannelLabel As String = "cat"
    Private Const RigProxyDataChannelLabel As String = "rigproxy"
    Private Const DL2CCDataChannelLabel As String = "dl2cc"
    Private Const ScopeSweepChannelLabel As String = "scopesweep"
    Private Const HeartbeatDataChannelLabel As String = "heartbeat"
    Private Const LogsDataChannelLabel As String = "logs"
    Private Const OpusSampleRate As Integer = 48000
    Private Const OpusFrameSamples As Integer = 960

    Private ReadOnly _signaling As New ClassRemoteSignalingClient()
    Private ReadOnly _signalingGate As New SemaphoreSlim(1, 1)
    Private _peerConnection As RTCPeerConnection
    Private ReadOnly _localIsHost As Boolean
    Private ReadOnly _localPeerId As String = Guid.NewGuid().ToString("N")
    Private ReadOnly _localClientInstanceId As String = Guid.NewGuid().ToString("N")
    Private ReadOnly _localCallsign As String
    Private ReadOnly _localNote As String
    Private _activePeerId As String = ""
    Private _remotePeerId As String = ""
    Private _sessionToken As String = ""
    Private _activeClientInstanceId As String = ""
    Private _activeLane As String = ""
    Private _guestChannelName As String = ""
    Private ReadOnly _knownPeers As New List(Of String)()
    Private ReadOnly _peerCallsigns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _peerNotes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _peerRoles As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _pendingIceCandidates As New List(Of KeyValuePair(Of String, RTCIceCandidateInit))()
    Private ReadOnly _trickledCandidatesLock As New Object()
    Private ReadOnly _trickledLocalCandidates As New List(Of String)()
    Private ReadOnly _trickledRemoteCandidates As New List(Of String)()

    Private _isOneToOneEstablished As Boolean
    Private _isDisconnecting As Boolean
    Private _isNegotiating As Boolean
    Private _isSignalingConnected As Boolean
    Private _isPeerRecoveryInProgress As Boolean
    Private _isRigChannelNegotiationInProgress As Boolean
    Private _peerGrantedReceiveOnly As Boolean
    Private _localRelayCandidateSeen As Boolean
    Private _remoteRelayCandidateSeen As Boolean
    Private _heartbeatPeerAlive As Boolean
    Private _isCurrentRouteRelay As Boolean
    Private _unrequestedLogsFrameReported As Boolean
    Private _relayTlsOnly As Boolean

    Private _negotiationStartedUtc As DateTime = DateTime.MinValue
    Private _lastRemoteBeaconUtc As DateTime = DateTime.MinValue
    Private _lastConnReqSentUtc As DateTime = DateTime.MinValue
    Private _beaconSilenceHeldSinceUtc As DateTime = DateTime.MinValue
    Private _lastInboundOfferUtc As DateTime = DateTime.MinValue
    Private _lastHeartbeatRxUtc As DateTime = DateTime.MinValue
    Private _lastHeartbeatMessageUtc As DateTime = DateTime.MinValue
    Private _bootstrapProfileFetchedUtc As DateTime = DateTime.MinValue
    Private _lastBootstrapRefreshAttemptUtc As DateTime = DateTime.MinValue
    Private _turnCredentialsGeneratedUtc As DateTime = DateTime.MinValue
    Private _lastOpusSendDiagUtc As DateTime = DateTime.MinValue

    Private _outgoingSeq As Integer
    Private _beaconGeneration As Integer
    Private _consecutiveConnectFailures As Integer
    Private _healthCheckGeneration As Integer
    Private _healthCheckConsecutiveFailures As Integer
    Private _healthCheckAudioStallCount As Integer
    Private _hostPresenceRefreshGeneration As Integer
    Private _bootstrapRefreshInProgress As Integer
    Private _logBundleSlotBusy As Integer
    Private _turnCredentialTtlSeconds As Integer
    Private _receivedAudioFrameCount As Long
    Private _healthCheckAudioFrameSnapshot As Long

    Private ReadOnly _opusEncodeLock As New Object()
    Private _opusEncoder As OpusEncoder
    Private _opusDecoder As OpusDecoder
    Private _opusSendFailStreak As Integer
    Private _opusEncodeEmptyStreak As Integer
    Private _opusSendFailTotal As Integer
    Private _opusEncodeEmptyTotal As Integer
    ''' <summary>Runs while audio flows on the current connection.</summary>
    Private ReadOnly _audioSession As New Stopwatch()
    Private _audioLossStats As ClassRemoteAudioLossStats

    Private _backendProfile As ClassBackendProfileProvider.ClassBackendProfile
    Private _iceServers As New List(Of RTCIceServer)()
    Private _discoveredCandidateTask As Task(Of RTCIceCandidate)
    Private _discoveryCts As CancellationTokenSource
    Private _lastRemoteSdpApplyResult As String = ""
    Private _remoteAudioMode As String = ""
    Private _remoteOpusPresetId As String = ""

    Private _catDataChannel As RTCDataChannel
    Private _rigProxyDataChannel As RTCDataChannel
    Private _dl2ccDataChannel As RTCDataChannel
    Private _scopeSweepDataChannel As RTCDataChannel
    Private _heartbeatDataChannel As RTCDataChannel
    Private _logsDataChannel As RTCDataChannel
    Private ReadOnly _pendingRigPayloads As New Queue(Of Byte())()
    Private ReadOnly _pendingRigPayloadsSync As New Object()
    Private _logsReassembler As New ClassLogBundleReassembler()

    ''' <summary>Presence on the station's presence channels: set with <see cref="AttachPresence"/>.</summary>
    Private _presencePublisher As ClassRemoteSignalingClient
    Private _guestPresencePublisher As ClassRemoteSignalingClient
    Private _presenceChannelName As String = ""
    Private _guestPresenceChannelName As String = ""
    Private _presenceRole As String = ""

    Private _connReqTimeoutCts As CancellationTokenSource
    Private _connAckCts As CancellationTokenSource
    Private _pendingConnAckNonce As String = ""
    Private _freshOfferCts As CancellationTokenSource
    Private _hostLock As IO.FileStream

    Public Sub New(localIsHost As Boolean, localCallsign As String, localNote As String)
        _localIsHost = localIsHost
        _localCallsign = If(localCallsign, "")
        _localNote = If(localNote, "")
        AddHandler _signaling.JoinReceived, AddressOf Signaling_JoinReceived
        AddHandler _signaling.LeaveReceived, AddressOf Signaling_LeaveReceived
        AddHandler _signaling.BeaconReceived, AddressOf Signaling_BeaconReceived
        AddHandler _signaling.ConnReqReceived, AddressOf Signaling_ConnReqReceived
        AddHandler _signaling.ConnAcceptReceived, AddressOf Signaling_ConnAcceptReceived
        AddHandler _signaling.ConnAckReceived, AddressOf Signaling_ConnAckReceived
        AddHandler _signaling.ConnRejectReceived, AddressOf Signaling_ConnRejectReceived
        AddHandler _signaling.ConnRenegReceived, AddressOf Signaling_ConnRenegReceived
        AddHandler _signaling.OfferReceived, AddressOf Signaling_OfferReceived
        AddHandler _signaling.AnswerReceived, AddressOf Signaling_AnswerReceived
        AddHandler _signaling.IceCandidateReceived, AddressOf Signaling_IceCandidateReceived
        AddHandler _signaling.AuxDevReceived, Sub(m) If IsMessageInSession(m, "AuxDev") Then RaiseEvent AuxDevMessageReceived(m)
        AddHandler _signaling.LogRequestReceived, Sub(m) If IsMessageInSession(m, "LogRequest") Then RaiseEvent PartnerLogsRequested()
    End Sub

    ''' <summary>The signaling link; its Publisher is set to the backend's channel broadcast.</summary>
    Public ReadOnly Property Signaling As ClassRemoteSignalingClient
        Get
            Return _signaling
        End Get
    End Property

    Public ReadOnly Property IsHost As Boolean
        Get
            Return _localIsHost
        End Get
    End Property

    Public ReadOnly Property IsSignalingConnected As Boolean
        Get
            Return _isSignalingConnected
        End Get
    End Property

    Public ReadOnly Property IsOneToOneEstablished As Boolean
        Get
            Return _isOneToOneEstablished
        End Get
    End Property

    ''' <summary>True when the host granted this operator receive-only access.</summary>
    Public ReadOnly Property IsReceiveOnly As Boolean
        Get
            Return _peerGrantedReceiveOnly
        End Get
    End Property

    Public ReadOnly Property AudioLossStats As ClassRemoteAudioLossStats
        Get
            Return _audioLossStats
        End Get
    End Property

    ''' <summary>Relay candidates are dropped, so only a direct path can connect.</summary>
    Public Property ForceP2p As Boolean

    Public ReadOnly Property IsGuestSession As Boolean
        Get
            Return String.Equals(_activeLane, "guest", StringComparison.Ordinal)
        End Get
    End Property

#Region "Handshake helpers"

    Private Function NextSeq() As Integer
        Return Interlocked.Increment(_outgoingSeq)
    End Function

    Private Sub SetActiveLane(lane As String)
        _activeLane = If(String.Equals(lane, "guest", StringComparison.OrdinalIgnoreCase), "guest", "main")
    End Sub

    Private Sub ClearActiveLane()
        _activeLane = ""
    End Sub

    ''' <summary>The side with the smaller peer id makes the offers, so the two ends never offer at once.</summary>
    Private Function IsLocalOffererForPeer(peerId As String) As Boolean
        Return String.CompareOrdinal(_localPeerId, If(peerId, "").ToLowerInvariant()) < 0
    End Function

    Private Function IsMessageInSession(message As ClassRemoteSignalingMessage, what As String) As Boolean
        If String.IsNullOrWhiteSpace(_sessionToken) OrElse
           Not String.Equals(If(message.SessionToken, ""), _sessionToken, StringComparison.OrdinalIgnoreCase) Then
            RaiseEvent SessionStateChanged($"{what} from {message.Sender} dropped — not in the current session.")
            Return False
        End If
        Return True
    End Function

    ''' <summary>An offer or candidate of the accepted session shows the guest has the ConnAccept.</summary>
    Private Sub MarkHandshakeProgress(what As String, message As ClassRemoteSignalingMessage)
        If _localIsHost AndAlso _pendingConnAckNonce.Length > 0 Then
            RaiseEvent SessionStateChanged($"Handshake progress ({what}) from {message.Sender} — ConnAck no longer awaited.")
            CancelConnAcceptAckWatchdog()
        End If
    End Sub

    Private Shared Function NormalizeClientMetadata(text As String, maxLength As Integer) As String
        Dim clean = New String(If(text, "").Where(Function(c) Not Char.IsControl(c)).ToArray()).Trim()
        Return If(clean.Length > maxLength, clean.Substring(0, maxLength), clean)
    End Function

    Private Function BuildHandshakeJson(status As String, callsign As String, note As String, target As String,
                                        sessionToken As String, previousSessionToken As String, receiveOnly As Boolean) As String
        Dim o As New JObject From {
            {"status", status}, {"cs", If(callsign, "")}, {"nt", If(note, "")}, {"target", If(target, "")},
            {"st", If(sessionToken, "")}, {"prev", If(previousSessionToken, "")},
            {"app", "OpenShack"}, {"ver", ClassAppVersion.GetInstalledVersion()}}
        If receiveOnly Then o("ro") = 1
        Return o.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Function BuildConnReqPayload() As String
        Return New JObject From {
            {"cs", _localCallsign}, {"nt", _localNote}, {"cid", _localClientInstanceId},
            {"app", "OpenShack"}, {"ver", ClassAppVersion.GetInstalledVersion()}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Function BuildBeaconJson() As String
        Return New JObject From {
            {"cs", _localCallsign}, {"nt", _localNote}, {"ir", If(_localIsHost, "host", "client")},
            {"st", If(_isOneToOneEstablished, "busy", "free")}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Public Async Function SendBeaconNowAsync() As Task
        If Not _isSignalingConnected Then Return
        Try
            Await _signaling.SendBeaconAsync(BuildBeaconJson()).ConfigureAwait(False)
        Catch ex As Exception
            RaiseEvent SessionStateChanged("Beacon send failed: " & ex.Message)
        End Try
    End Function

    Private Shared Function DescribeExceptionChain(ex As Exception) As String
        Dim parts As New List(Of String)()
        Dim e = ex
        While e IsNot Nothing AndAlso parts.Count < 5
            parts.Add(e.GetType().Name & ": " & e.Message)
            e = e.InnerException
        End While
        Return String.Join(" -> ", parts)
    End Function

    ''' <summary>One host per station channel on this machine: a lock file held while hosting.</summary>
    Private Function TryAcquireHostOwnership(channelName As String) As Boolean
        If _hostLock IsNot Nothing Then Return True
        Dim name = "openshack-host-" & ClassRemoteAudioChannelHelper.SanitizeStationId(channelName) & ".lock"
        Try
            _hostLock = New IO.FileStream(IO.Path.Combine(IO.Path.GetTempPath(), name), IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.None, 1, IO.FileOptions.DeleteOnClose)
            Return True
        Catch ex As IO.IOException
            Return False
        End Try
    End Function

    Private Sub ReleaseHostOwnership()
        Dim held = Interlocked.Exchange(_hostLock, Nothing)
        held?.Dispose()
    End Sub

    Private Shared _cryptoPreflightDone As Integer

    ''' <summary>The first session of the process warms the random source that STUN transaction ids draw on.</summary>
    Private Sub StartCryptoPreflightOnce()
        If Interlocked.Exchange(_cryptoPreflightDone, 1) = 0 Then Task.Run(Sub() RandomBytes(16))
    End Sub

    Private Function IsPeerTransportDemonstrablyAlive() As Boolean
        Return _heartbeatPeerAlive AndAlso _lastHeartbeatRxUtc <> DateTime.MinValue AndAlso
               (DateTime.UtcNow - _lastHeartbeatRxUtc).TotalSeconds < 12
    End Function

    Private Function IsAwaitingConnAccept() As Boolean
        Return Not _localIsHost AndAlso Not _isDisconnecting AndAlso _isSignalingConnected AndAlso
               String.IsNullOrWhiteSpace(_activePeerId) AndAlso _connReqTimeoutCts IsNot Nothing
    End Function

    Private Function IsAwaitingConnAcceptAck(hostSessionId As String, ackNonce As String) As Boolean
        Return _localIsHost AndAlso Not _isDisconnecting AndAlso Not String.IsNullOrEmpty(ackNonce) AndAlso
               String.Equals(_pendingConnAckNonce, ackNonce, StringComparison.Ordinal) AndAlso
               String.Equals(_sessionToken, hostSessionId, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub ArmConnReqWatchdog()
        CancelConnReqWatchdog()
        Dim cts As New CancellationTokenSource()
        _connReqTimeoutCts = cts
        Dim worker As New ConnectRecoveryWorker(Nothing) With {.CancelToken = cts.Token, .TimeoutCts = cts, .Session = Me}
        worker.RunConnectRecoveryAsync()
    End Sub

    Private Sub CancelConnReqWatchdog()
        Dim cts = Interlocked.Exchange(_connReqTimeoutCts, Nothing)
        cts?.Cancel()
    End Sub

    Private Sub ArmConnAcceptAckWatchdog(peerId As String, acceptJson As String)
        CancelConnAcceptAckWatchdog()
        Dim cts As New CancellationTokenSource()
        _connAckCts = cts
        _pendingConnAckNonce = Guid.NewGuid().ToString("N")
        Dim worker As New ConnAckRecoveryWorker(Nothing) With {
            .CancelToken = cts.Token, .HostSessionId = _sessionToken, .AckNonce = _pendingConnAckNonce,
            .AcceptPayload = acceptJson, .Session = Me}
        worker.RunConnAckRecoveryAsync()
    End Sub

    Private Sub CancelConnAcceptAckWatchdog()
        _pendingConnAckNonce = ""
        Dim cts = Interlocked.Exchange(_connAckCts, Nothing)
        cts?.Cancel()
    End Sub

    Private Sub ArmFreshOfferWatchdog(label As String, attempts As Integer)
        CancelFreshOfferWatchdog()
        Dim cts As New CancellationTokenSource()
        _freshOfferCts = cts
        Dim ctx As New ConnectContext With {
            .CancelToken = cts.Token, .SessionId = _sessionToken, .ChannelName = _activePeerId,
            .CreatedAt = DateTime.UtcNow, .Attempts = attempts, .Label = label, .Session = Me}
        ctx.StartFreshOfferWatchdog()
    End Sub

    Private Sub CancelFreshOfferWatchdog()
        Dim cts = Interlocked.Exchange(_freshOfferCts, Nothing)
        cts?.Cancel()
    End Sub

    ''' <summary>Drops the active peer and its connection; the station waits for the next operator.</summary>
    Private Sub ResetSessionToWaiting(reason As String)
        RaiseEvent SessionStateChanged("Session reset to waiting: " & reason & ".")
        CancelFreshOfferWatchdog()
        CancelConnAcceptAckWatchdog()
        ClosePeerConnection()
        Dim leftPeer = _activePeerId
        _isOneToOneEstablished = False
        _isNegotiating = False
        _activePeerId = ""
        _remotePeerId = ""
        _sessionToken = ""
        _outgoingSeq = 0
        _activeClientInstanceId = ""
        ClearActiveLane()
        _peerGrantedReceiveOnly = False
        _lastRemoteBeaconUtc = DateTime.MinValue
        _beaconSilenceHeldSinceUtc = DateTime.MinValue
        If Not String.IsNullOrWhiteSpace(leftPeer) Then RaiseEvent PeerLeft(leftPeer)
        If Not _localIsHost Then StopPresence()
        SendBeaconNowAsync()
    End Sub

    Private Async Sub Signaling_ConnAckReceived(message As ClassRemoteSignalingMessage)
        If _isDisconnecting OrElse Not _localIsHost Then Return
        Await _signalingGate.WaitAsync().ConfigureAwait(False)
        Try
            If IsMessageInSession(message, "ConnAck") AndAlso String.Equals(message.Sender, _activePeerId, StringComparison.OrdinalIgnoreCase) Then
                CancelConnAcceptAckWatchdog()
                RaiseEvent SessionStateChanged($"ConnAck from {message.Sender} for session {_sessionToken}.")
            End If
        Finally
            _signalingGate.Release()
        End Try
    End Sub

    Private Sub Signaling_ConnRejectReceived(message As ClassRemoteSignalingMessage)
        If _localIsHost OrElse _isDisconnecting Then Return
        Dim reason = "", cs = "", nt = "", target = ""
        Try
            Dim o = JObject.Parse(message.HandshakePayload)
            reason = If(o("status")?.ToString(), "")
            cs = If(o("cs")?.ToString(), "")
            nt = If(o("nt")?.ToString(), "")
            target = If(o("target")?.ToString(), "")
        Catch
        End Try
        If Not String.Equals(target, _localPeerId, StringComparison.OrdinalIgnoreCase) Then Return
        CancelConnReqWatchdog()
        RaiseEvent SessionStateChanged($"ConnReq rejected by {message.Sender}: {reason} ({cs}).")
        RaiseEvent RemoteSessionRejected(reason, cs, nt)
    End Sub

#End Region

#Region "Presence"

    ''' <summary>Publishes this station's presence on the given channels (guest channel optional).</summary>
    Public Sub AttachPresence(publisher As ClassRemoteSignalingClient, channelName As String, Optional guestPublisher As ClassRemoteSignalingClient = Nothing, Optional guestChannelName As String = "")
        _presencePublisher = publisher
        _presenceChannelName = If(channelName, "")
        _guestPresencePublisher = guestPublisher
        _guestPresenceChannelName = If(guestChannelName, "")
        _guestChannelName = _guestPresenceChannelName
    End Sub

    Private Function BuildLocalPresence(role As String) As String
        Return New JObject From {{"id", _localPeerId}, {"role", role}, {"cs", _localCallsign}, {"nt", _localNote}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Sub StartPresence(role As String)
        _presenceRole = role
        If _presencePublisher IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_presenceChannelName) Then
            _presencePublisher.StartAsync(_presenceChannelName, BuildLocalPresence(role))
        End If
    End Sub

    Private Sub StopPresence()
        _presenceRole = ""
        _presencePublisher?.StopAsync()
    End Sub

    ''' <summary>The host mirrors the operator on its presence, so the roster shows the station busy.</summary>
    Private Sub StartMirrorPresence(callsign As String, note As String)
        If Not _localIsHost Then Return
        Interlocked.Increment(_hostPresenceRefreshGeneration)
        Dim worker As New HostPresenceRefreshWorker With {.Counter = _hostPresenceRefreshGeneration, .Owner = Me}
        worker.RefreshHostPresenceAsync()
    End Sub

    Private Sub PublishMirrorPresence()
        StartMirrorPresence(_localCallsign, _localNote)
    End Sub

#End Region

#Region "ICE"

    Private Sub PrepareIceServers()
        Dim entries = If(_backendProfile?.PreparedIceServers, New List(Of String)())
        Dim servers = entries.Where(Function(e) Not String.IsNullOrWhiteSpace(e)).Select(Function(e) ClassRemoteIceServer.Parse(e)).ToList()
        _iceServers = servers.Select(Function(s) New RTCIceServer With {.urls = s.Url, .username = s.Username, .credential = s.Credential}).ToList()
        If servers.Any(Function(s) s.Url.StartsWith("turn", StringComparison.OrdinalIgnoreCase)) Then _turnCredentialsGeneratedUtc = DateTime.UtcNow
        RaiseEvent IceServersPrepared(servers)
    End Sub

    Private Sub MaybeRefreshBootstrapIceServers()
        If _bootstrapProfileFetchedUtc = DateTime.MinValue OrElse _turnCredentialTtlSeconds <= 0 Then Return
        Dim age = (DateTime.UtcNow - _bootstrapProfileFetchedUtc).TotalSeconds
        If age < _turnCredentialTtlSeconds * BootstrapRefreshTtlFraction Then Return
        If Interlocked.CompareExchange(_bootstrapRefreshInProgress, 1, 0) <> 0 Then Return
        _lastBootstrapRefreshAttemptUtc = DateTime.UtcNow
        Dim refresher As New BootstrapCredentialRefresher With {.AgeSeconds = age, .Session = Me}
        Task.Run(AddressOf refresher.RefreshBootstrapIceServers)
    End Sub

    Private Shared Function GetCandidateType(candidate As String) As String
        Dim parts = If(candidate, "").Split(" "c)
        Dim i = Array.IndexOf(parts, "typ")
        Return If(i >= 0 AndAlso i + 1 < parts.Length, parts(i + 1), "unknown")
    End Function

    Private Shared Function ContainsRelayCandidate(candidate As String) As Boolean
        Return GetCandidateType(candidate) = "relay"
    End Function

    Private Function IsForceP2pActive() As Boolean
        Return ForceP2p
    End Function

    Private Shared Function StripRelayCandidatesFromSdp(sdp As String) As String
        Return String.Join(vbCrLf, If(sdp, "").Replace(vbCrLf, vbLf).Split(CChar(vbLf)).
            Where(Function(l) Not (l.StartsWith("a=candidate:") AndAlso ContainsRelayCandidate(l))))
    End Function

    Private Shared Function DescribeSdpCandidates(sdp As String) As String
        Dim types = If(sdp, "").Replace(vbCrLf, vbLf).Split(CChar(vbLf)).Where(Function(l) l.StartsWith("a=candidate:")).
            GroupBy(Function(l) GetCandidateType(l)).Select(Function(g) $"{g.Key}={g.Count()}")
        Dim text = String.Join(", ", types)
        Return "candidates: " & If(text.Length = 0, "none", text)
    End Function

    Private Function DescribeStuckIceState(pc As RTCPeerConnection) As String
        Dim localCount, remoteCount As Integer
        SyncLock _trickledCandidatesLock
            localCount = _trickledLocalCandidates.Count
            remoteCount = _trickledRemoteCandidates.Count
        End SyncLock
        Return $"ICE state={pc.iceConnectionState}, peer={pc.connectionState}, local candidates={localCount}, remote candidates={remoteCount}, last SDP apply: {_lastRemoteSdpApplyResult}"
    End Function

    Private Sub DumpGatheredCandidates(pc As RTCPeerConnection)
        For Each c In pc.GetRtpChannel().Candidates
            RaiseEvent SessionStateChanged($"ICE gathered: {c.type} | {c.candidate}")
        Next
    End Sub

    Private Sub UpdateRouteStatusFromIceState(state As RTCIceConnectionState)
        If state = RTCIceConnectionState.connected Then
            ' The route goes through a relay when one side offered nothing but relay candidates.
            SyncLock _trickledCandidatesLock
                _isCurrentRouteRelay = Not ForceP2p AndAlso
                    ((_trickledLocalCandidates.Count > 0 AndAlso _trickledLocalCandidates.All(AddressOf ContainsRelayCandidate)) OrElse
                     (_trickledRemoteCandidates.Count > 0 AndAlso _trickledRemoteCandidates.All(AddressOf ContainsRelayCandidate)))
            End SyncLock
            RaiseEvent RouteStatusChanged(If(_isCurrentRouteRelay, "relay", "P2P direct"))
        ElseIf state = RTCIceConnectionState.failed OrElse state = RTCIceConnectionState.disconnected Then
            RaiseEvent RouteStatusChanged("no route")
        End If
    End Sub

    Private Function AddDiscoveredCandidateToLocalDescription(pc As RTCPeerConnection) As RTCIceCandidate
        Dim t = _discoveredCandidateTask
        If t Is Nothing OrElse Not ReferenceEquals(pc, _peerConnection) OrElse t.Status <> TaskStatus.RanToCompletion Then Return Nothing
        Return t.Result
    End Function

    Private Function QueueIceCandidateForSender(peerId As String, candidate As String, sdpMid As String, sdpMLineIndex As UInteger) As String
        SyncLock _pendingIceCandidates
            _pendingIceCandidates.Add(New KeyValuePair(Of String, RTCIceCandidateInit)(peerId,
                New RTCIceCandidateInit With {.candidate = candidate, .sdpMid = sdpMid, .sdpMLineIndex = CUShort(sdpMLineIndex)}))
        End SyncLock
        Return GetCandidateType(candidate)
    End Function

    Private Sub ApplyQueuedIceCandidatesForActivePeer(pc As RTCPeerConnection)
        Dim ready As List(Of RTCIceCandidateInit)
        SyncLock _pendingIceCandidates
            ready = _pendingIceCandidates.Where(Function(p) String.Equals(p.Key, _activePeerId, StringComparison.OrdinalIgnoreCase)).Select(Function(p) p.Value).ToList()
            _pendingIceCandidates.RemoveAll(Function(p) String.Equals(p.Key, _activePeerId, StringComparison.OrdinalIgnoreCase))
        End SyncLock
        For Each c In ready
            If IsForceP2pActive() AndAlso ContainsRelayCandidate(c.candidate) Then Continue For
            pc.addIceCandidate(c)
        Next
    End Sub

#End Region

#Region "Peer connection"

    Private Function EnsurePeerConnectionAsync() As Task
        If _peerConnection IsNot Nothing Then Return Task.CompletedTask
        Dim pc As New RTCPeerConnection()
        _audioLossStats = New ClassRemoteAudioLossStats()
        Dim relay As New PeerConnectionEventRelay With {.PeerConnection = pc, .AudioLossStats = _audioLossStats, .Session = Me}
        AddHandler pc.onconnectionstatechange, AddressOf relay.OnPeerConnectionStateChanged
        AddHandler pc.oniceconnectionstatechange, AddressOf relay.OnIceConnectionStateChanged
        AddHandler pc.onicecandidate, AddressOf relay.OnIceCandidate
        AddHandler pc.OnRtpPacketReceived, AddressOf relay.OnRtpPacketReceived
        AddHandler pc.OnRtpPacketReceived, AddressOf OnAudioPacketReceived
        AddHandler pc.OnReceiveReport, AddressOf relay.OnRtcpReportReceived
        AddHandler pc.ondatachannel, AddressOf AdoptRemoteDataChannel
        _localRelayCandidateSeen = False
        _remoteRelayCandidateSeen = False
        _peerConnection = pc
        _discoveryCts = New CancellationTokenSource()
        Dim stunServers = _iceServers.Where(Function(s) s.urls.StartsWith("stun:", StringComparison.OrdinalIgnoreCase)).ToList()
        _discoveredCandidateTask = If(stunServers.Count = 0, Nothing, GatherDirectUdpCandidateAsync(pc, stunServers, _discoveryCts.Token))
        Return Task.CompletedTask
    End Function

    Private Sub ClosePeerConnection()
        Dim pc = Interlocked.Exchange(_peerConnection, Nothing)
        Interlocked.Exchange(_discoveryCts, Nothing)?.Cancel()
        _catDataChannel = Nothing
        _rigProxyDataChannel = Nothing
        _dl2ccDataChannel = Nothing
        _scopeSweepDataChannel = Nothing
        _heartbeatDataChannel = Nothing
        _logsDataChannel = Nothing
        _audioSession.Reset()
        If pc Is Nothing Then Return
        Try
            pc.close()
        Catch ex As Exception
            RaiseEvent SessionStateChanged("Peer connection close failed: " & ex.Message)
        End Try
    End Sub

    Private Sub StopAudio()
        _audioSession.Reset()
        SyncLock _opusEncodeLock
            _opusEncoder = Nothing
            _opusDecoder = Nothing
        End SyncLock
    End Sub

    Private Sub HandleAnswerCore(message As ClassRemoteSignalingMessage)
        If Not IsMessageInSession(message, "Answer") Then Return
        Dim pc = _peerConnection
        If pc Is Nothing OrElse Not _isNegotiating Then
            RaiseEvent SessionStateChanged($"Answer from {message.Sender} ignored (no offer pending).")
            Return
        End If
        MarkHandshakeProgress("answer", message)
        Dim result = pc.setRemoteDescription(New RTCSessionDescriptionInit With {
            .type = RTCSdpType.answer,
            .sdp = If(IsForceP2pActive(), StripRelayCandidatesFromSdp(message.Sdp), message.Sdp)})
        _lastRemoteSdpApplyResult = $"answer: {result} ({DescribeSdpCandidates(message.Sdp)})"
        _isNegotiating = False
        _negotiationStartedUtc = DateTime.MinValue
        RaiseEvent SessionStateChanged($"Remote answer applied — result={result}, {DescribeSdpCandidates(message.Sdp)}.")
        ApplyQueuedIceCandidatesForActivePeer(pc)
        MonitorIceNeverCheckingAsync(pc)
    End Sub

#End Region

#Region "Data channels"

    Private Sub AdoptRemoteDataChannel(dc As RTCDataChannel)
        Select Case dc.label
            Case CatDataChannelLabel : ConfigureCatDataChannel(dc)
            Case RigProxyDataChannelLabel : ConfigureRigProxyDataChannel(dc)
            Case DL2CCDataChannelLabel : ConfigureDL2CCDataChannel(dc)
            Case ScopeSweepChannelLabel : ConfigureScopeSweepDataChannel(dc)
            Case HeartbeatDataChannelLabel : ConfigureHeartbeatDataChannel(dc)
            Case LogsDataChannelLabel : ConfigureLogsDataChannel(dc)
        End Select
    End Sub

    Private Sub ConfigureCatDataChannel(dc As RTCDataChannel)
        _catDataChannel = dc
        AddHandler dc.onmessage, Sub(ch, proto, data) RaiseEvent CatDataReceived(data)
    End Sub

    Private Sub ConfigureRigProxyDataChannel(dc As RTCDataChannel)
        _rigProxyDataChannel = dc
        AddHandler dc.onmessage, Sub(ch, proto, data) RaiseEvent RigProxyDataReceived(data)
        AddHandler dc.onopen, AddressOf FlushPendingRigPayloadsAsync
        If dc.readyState = RTCDataChannelState.open Then FlushPendingRigPayloadsAsync()
    End Sub

    Private Sub ConfigureDL2CCDataChannel(dc As RTCDataChannel)
        _dl2ccDataChannel = dc
        AddHandler dc.onmessage, Sub(ch, proto, data) RaiseEvent DL2CCDataReceived(data)
    End Sub

    Private Sub ConfigureScopeSweepDataChannel(dc As RTCDataChannel)
        _scopeSweepDataChannel = dc
        AddHandler dc.onmessage, Sub(ch, proto, data) RaiseEvent ScopeSweepDataReceived(data)
        AddHandler dc.onopen, Sub() RaiseEvent ScopeSweepChannelOpened()
        If dc.readyState = RTCDataChannelState.open Then RaiseEvent ScopeSweepChannelOpened()
    End Sub

    Private Sub ConfigureHeartbeatDataChannel(dc As RTCDataChannel)
        _heartbeatDataChannel = dc
        AddHandler dc.onmessage,
            Sub(ch, proto, data)
                Dim text = Encoding.UTF8.GetString(data)
                _lastHeartbeatMessageUtc = DateTime.UtcNow
                _lastHeartbeatRxUtc = DateTime.UtcNow
                _heartbeatPeerAlive = True
                If text.StartsWith("ping") AndAlso ch.readyState = RTCDataChannelState.open Then ch.send("pong" & text.Substring(4))
            End Sub
    End Sub

    Private Sub SendHeartbeatPing()
        Try
            _heartbeatDataChannel?.send("ping:" & DateTime.UtcNow.Ticks)
        Catch ex As Exception
            RaiseEvent SessionStateChanged("Heartbeat send failed: " & ex.Message)
        End Try
    End Sub

    Private Sub ConfigureLogsDataChannel(dc As RTCDataChannel)
        _logsDataChannel = dc
        AddHandler dc.onmessage,
            Sub(ch, proto, data)
                If ReferenceEquals(ch, _logsDataChannel) AndAlso _logsReassembler.Accept(data) Then
                    RaiseEvent PartnerLogsReceived(_logsReassembler.GetBytes(), _logsReassembler.FileName)
                    _logsReassembler = New ClassLogBundleReassembler()
                ElseIf _logsReassembler.WasRejected AndAlso Not _unrequestedLogsFrameReported Then
                    _unrequestedLogsFrameReported = True
                    RaiseEvent SessionStateChanged("Log bundle frame rejected by the reassembler.")
                End If
            End Sub
    End Sub

    Private Sub CloseLogsDataChannel()
        Dim dc = Interlocked.Exchange(_logsDataChannel, Nothing)
        Try
            dc?.close()
        Catch
        End Try
    End Sub

    Private Sub ReleaseLogBundleSlot()
        Interlocked.Exchange(_logBundleSlotBusy, 0)
    End Sub

    ''' <summary>Takes the one log-bundle slot; False while a bundle is being sent.</summary>
    Public Function TryAcquireLogBundleSlot() As Boolean
        Return Interlocked.CompareExchange(_logBundleSlotBusy, 1, 0) = 0
    End Function

    Private Shared Function TrySend(dc As RTCDataChannel, data As Byte()) As Boolean
        If dc Is Nothing OrElse dc.readyState <> RTCDataChannelState.open OrElse data Is Nothing Then Return False
        dc.send(data)
        Return True
    End Function

    Public Function SendCatData(data As Byte()) As Boolean
        Return TrySend(_catDataChannel, data)
    End Function

    Public Function SendDl2ccData(data As Byte()) As Boolean
        Return TrySend(_dl2ccDataChannel, data)
    End Function

    Public Function SendScopeSweepData(data As Byte()) As Boolean
        Return TrySend(_scopeSweepDataChannel, data)
    End Function

    ''' <summary>Rig-proxy bytes wait in a queue until the channel is open, then go in order.</summary>
    Public Sub SendRigProxyData(data As Byte())
        SyncLock _pendingRigPayloadsSync
            _pendingRigPayloads.Enqueue(data)
        End SyncLock
        If _rigProxyDataChannel IsNot Nothing AndAlso _rigProxyDataChannel.readyState = RTCDataChannelState.open Then FlushPendingRigPayloadsAsync()
    End Sub

    ''' <summary>Aux-device commands and states ("AMP_2:CMD:ON") go to the session's peer over signaling.</summary>
    Public Function SendAuxDevAsync(payload As String) As Task Implements IAuxDevCommandSink.SendAuxDevAsync
        If String.IsNullOrWhiteSpace(_sessionToken) Then Return Task.CompletedTask
        Return _signaling.SendAuxDevAsync(payload, _sessionToken, NextSeq())
    End Function

#End Region

#Region "Audio"

    ''' <summary>Encodes 16-bit mono PCM at 48 kHz in 20 ms Opus frames and sends them as RTP.</summary>
    Public Sub SendAudioFrame(pcm16 As Byte(), sampleRate As Integer, channels As Integer)
        Dim pc = _peerConnection
        If pc Is Nothing OrElse pc.connectionState <> RTCPeerConnectionState.connected OrElse pcm16 Is Nothing Then Return
        If sampleRate <> OpusSampleRate OrElse channels <> 1 Then Return
        RaiseEvent OutboundAudioTapped(pcm16, sampleRate, channels)
        SyncLock _opusEncodeLock
            If _opusEncoder Is Nothing Then _opusEncoder = New OpusEncoder(OpusSampleRate, 1, OpusApplication.OPUS_APPLICATION_AUDIO)
            Dim samples(pcm16.Length \ 2 - 1) As Short
            Buffer.BlockCopy(pcm16, 0, samples, 0, samples.Length * 2)
            For offset = 0 To samples.Length - OpusFrameSamples Step OpusFrameSamples
                Dim packet(1275) As Byte
                Dim n = _opusEncoder.Encode(samples, offset, OpusFrameSamples, packet, 0, packet.Length)
                If n <= 0 Then
                    _opusEncodeEmptyStreak += 1 : _opusEncodeEmptyTotal += 1
                    Continue For
                End If
                _opusEncodeEmptyStreak = 0
                Dim payload(n - 1) As Byte
                Buffer.BlockCopy(packet, 0, payload, 0, n)
                Try
                    pc.SendAudio(CUInt(OpusFrameSamples), payload)
                    _audioLossStats?.OnPacketSent()
                    _opusSendFailStreak = 0
                Catch ex As Exception
                    _opusSendFailStreak += 1 : _opusSendFailTotal += 1
                    If (DateTime.UtcNow - _lastOpusSendDiagUtc).TotalSeconds > 10 Then
                        _lastOpusSendDiagUtc = DateTime.UtcNow
                        RaiseEvent SessionStateChanged($"Opus send failed ({_opusSendFailTotal} total): {ex.Message}")
                    End If
                End Try
            Next
        End SyncLock
    End Sub

    Private Sub OnAudioPacketReceived(remoteEndPoint As IPEndPoint, mediaType As SDPMediaTypesEnum, rtpPacket As RTPPacket)
        If mediaType <> SDPMediaTypesEnum.audio OrElse rtpPacket?.Payload Is Nothing Then Return
        Interlocked.Increment(_receivedAudioFrameCount)
        If Not _audioSession.IsRunning Then _audioSession.Start()
        Dim pcm(OpusFrameSamples * 2 - 1) As Byte
        Dim count As Integer
        SyncLock _opusEncodeLock
            If _opusDecoder Is Nothing Then _opusDecoder = New OpusDecoder(OpusSampleRate, 1)
            Dim samples(OpusFrameSamples * 6 - 1) As Short
            Try
                count = _opusDecoder.Decode(rtpPacket.Payload, 0, rtpPacket.Payload.Length, samples, 0, OpusFrameSamples * 6, False)
            Catch
                Return
            End Try
            If count <= 0 Then Return
            ReDim pcm(count * 2 - 1)
            Buffer.BlockCopy(samples, 0, pcm, 0, count * 2)
        End SyncLock
        RaiseEvent InboundAudioReceived(pcm, pcm.Length, OpusSampleRate, 1)
    End Sub

#End Region

End Class
End Namespace
