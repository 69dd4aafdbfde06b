' Runs the connection handshake on both sides of a session. On the accepting side,
' AcceptConnReqAsync adopts the requesting peer, creates a fresh session token, arms an
' acknowledgement watchdog and sends ConnAccept. On the requesting side,
' Signaling_ConnAcceptReceived takes incoming ConnAccept messages one at a time behind
' _signalingGate and passes them to HandleConnAcceptCoreAsync. That method checks the target and
' session token, adopts the host's token and answers with ConnAck. Both paths reset the shared
' per-session state (_activePeerId, _sessionToken, _outgoingSeq, failure counter), and then only
' the side chosen by IsLocalOffererForPeer starts the WebRTC offer.
Option Strict On
Option Explicit On

Imports Newtonsoft.Json.Linq

Namespace CW1
Partial Public Class ClassRemoteWebRtcSession
    Implements IAuxDevCommandSink

    ''' <summary>
    ''' Switches all per-session fields to peerId before raising any event, so handlers already see
    ''' the new peer and token. previousSessionToken is only echoed in the status text and handshake
    ''' JSON; it is not checked here.
    ''' </summary>
    Private Async Function AcceptConnReqAsync(peerId As String,
                                              requesterCs As String,
                                              requesterNt As String,
                                              requesterCid As String,
                                              requesterApp As String,
                                              requesterVersion As String,
                                              previousSessionToken As String,
                                              Optional lane As String = "") As Task
        ' The Contains check keeps _knownPeers free of duplicates when the same peer connects
        ' again.
        If Not _knownPeers.Contains(peerId) Then
            _knownPeers.Add(peerId)
        End If
        _remotePeerId = peerId
        _activePeerId = peerId
        ' A missing client id becomes an empty string, so the field never holds Nothing.
        _activeClientInstanceId = If(requesterCid, "")
        SetActiveLane(lane)
        StartMirrorPresence(requesterCs, requesterNt)
        ' Each acceptance creates a new token. Format "N" gives 32 hex digits with no hyphens, and
        ' the requester takes this value from the "st" field.
        _sessionToken = Guid.NewGuid().ToString("N")
        _lastRemoteBeaconUtc = DateTime.UtcNow
        ' Outgoing sequence numbers start again at zero for every new session.
        _outgoingSeq = 0
        _consecutiveConnectFailures = 0
        RaiseEvent PeerJoined(peerId)
        RaiseEvent PeerIdentityReceived(requesterCs, requesterNt)
        RaiseEvent PeerClientInfoReceived(requesterApp, requesterVersion)

        Dim guestSuffix = If(IsGuestSession, " on the GUEST lane — receive-only", "")
        If String.IsNullOrWhiteSpace(previousSessionToken) Then
            RaiseEvent SessionStateChanged(String.Format("ConnReq from {0} ({1}) accepted{2} (session={3}).", peerId, requesterCs, guestSuffix, _sessionToken))
        Else
            RaiseEvent SessionStateChanged(String.Format("ConnReq from {0} ({1}) accepted under takeover{2} (session={3}, prev={4}).", peerId, requesterCs, guestSuffix, _sessionToken, previousSessionToken))
        End If

        ' The watchdog is armed with the same JSON before the send is awaited.
        Dim acceptJson = BuildHandshakeJson("ok", _localCallsign, _localNote, peerId, _sessionToken, previousSessionToken, IsGuestSession)
        ArmConnAcceptAckWatchdog(peerId, acceptJson)
        Await _signaling.SendConnAcceptAsync(acceptJson).ConfigureAwait(False)

        ' Only one side starts the offer; the other side just waits for it.
        If IsLocalOffererForPeer(peerId) Then
            Await TryInitiateOfferAsync("connaccept-offerer").ConfigureAwait(False)
        Else
            RaiseEvent SessionStateChanged("ConnAccept sent — awaiting WebRTC offer from peer.")
        End If
    End Function

    ''' <summary>
    ''' Async Sub event handler: every exception is caught and reported as a status message instead
    ''' of escaping. Messages that arrive while disconnecting are dropped before the gate is taken.
    ''' </summary>
    Private Async Sub Signaling_ConnAcceptReceived(message As ClassRemoteSignalingMessage)
        If _isDisconnecting Then Return
        Await _signalingGate.WaitAsync().ConfigureAwait(False)
        Try
            Await HandleConnAcceptCoreAsync(message).ConfigureAwait(False)
        Catch ex As Exception
            RaiseEvent SessionStateChanged("ConnAccept handling failed: " & DescribeExceptionChain(ex))
        Finally
            ' Releasing in Finally means a failed handler cannot keep the gate and block later
            ' signaling messages.
            _signalingGate.Release()
        End Try
    End Sub

    Private Async Function HandleConnAcceptCoreAsync(message As ClassRemoteSignalingMessage) As Task
        ' A sender that is Nothing or blank is dropped with no status message.
        Dim senderPeerId = If(message.Sender, "").Trim()
        If String.IsNullOrWhiteSpace(senderPeerId) Then Return

        Dim target = ""
        Dim peerCallsign = ""
        Dim peerNote = ""
        Dim sessionToken = ""
        Dim previousSessionToken = ""
        Dim appName = ""
        Dim appVersion = ""
        Dim receiveOnly = False

        If Not String.IsNullOrWhiteSpace(message.HandshakePayload) Then
            ' A malformed payload is ignored. Every field keeps its empty default, and the checks
            ' below handle it that way.
            Try
                Dim payload = JObject.Parse(message.HandshakePayload)
                target = If(payload("target")?.ToString(), "")
                peerCallsign = If(payload("cs")?.ToString(), "")
                peerNote = If(payload("nt")?.ToString(), "")
                sessionToken = If(payload("st")?.ToString(), "")
                previousSessionToken = If(payload("prev")?.ToString(), "")
                appName = NormalizeClientMetadata(payload("app")?.ToString(), 32)
                appVersion = NormalizeClientMetadata(payload("ver")?.ToString(), 64)
                Dim roToken = payload("ro")
                ' Receive-only is granted only when the trimmed value is exactly "1". Values such
                ' as "true" or "01" leave it False.
                receiveOnly = roToken IsNot Nothing AndAlso String.Equals(roToken.ToString().Trim(), "1", StringComparison.Ordinal)
            Catch
            End Try
        End If

        ' The target is compared without regard to case. An accept for another peer is logged and
        ' dropped.
        If Not String.Equals(target, _localPeerId, StringComparison.OrdinalIgnoreCase) Then
            RaiseEvent SessionStateChanged(String.Format("ConnAccept from {0} not addressed to us (target={1}), ignored.", senderPeerId, target))
            Return
        End If

        ' When a session is already active, only a repeat from the same peer with the same token
        ' is answered. For example, a peer sending its accept twice with st equal to _sessionToken
        ' gets a second ConnAck, and any other accept is ignored.
        If Not String.IsNullOrWhiteSpace(_activePeerId) Then
            If Not String.Equals(_activePeerId, senderPeerId, StringComparison.OrdinalIgnoreCase) Then
                RaiseEvent SessionStateChanged(String.Format("ConnAccept from {0} ignored — already active with {1}.", senderPeerId, _activePeerId))
                Return
            End If
            If String.IsNullOrWhiteSpace(sessionToken) OrElse Not String.Equals(sessionToken, _sessionToken, StringComparison.OrdinalIgnoreCase) Then
                RaiseEvent SessionStateChanged(String.Format("ConnAccept from {0} ignored — already active with a different session token.", senderPeerId))
                Return
            End If
            ' Acks always send an empty previous token and a receive-only flag of False.
            Dim duplicateAckJson = BuildHandshakeJson("ack", _localCallsign, _localNote, senderPeerId, _sessionToken, "", False)
            Await _signaling.SendConnAckAsync(duplicateAckJson, _sessionToken).ConfigureAwait(False)
            RaiseEvent SessionStateChanged(String.Format("Duplicate ConnAccept from {0} — re-sent ConnAck for session {1}.", senderPeerId, _sessionToken))
            Return
        End If

        ' A new session needs a token from the host. Without one, nothing is adopted.
        If String.IsNullOrWhiteSpace(sessionToken) Then
            RaiseEvent SessionStateChanged(String.Format("ConnAccept from {0} rejected — missing session token (mismatched peer version).", senderPeerId))
            Return
        End If

        _peerCallsigns(senderPeerId) = peerCallsign
        _peerNotes(senderPeerId) = peerNote
        _peerRoles(senderPeerId) = True
        If Not _knownPeers.Contains(senderPeerId) Then
            _knownPeers.Add(senderPeerId)
        End If
        _remotePeerId = senderPeerId
        _activePeerId = senderPeerId
        ' The requester takes the host's token instead of creating its own, so both ends share one
        ' session id.
        _sessionToken = sessionToken
        _lastRemoteBeaconUtc = DateTime.UtcNow
        _outgoingSeq = 0
        _consecutiveConnectFailures = 0
        RaiseEvent PeerJoined(senderPeerId)
        RaiseEvent PeerIdentityReceived(peerCallsign, peerNote)
        RaiseEvent PeerClientInfoReceived(appName, appVersion)
        ' Set before ClientSessionAccepted is raised, so its handlers already see the granted
        ' mode.
        _peerGrantedReceiveOnly = receiveOnly
        RaiseEvent ClientSessionAccepted(senderPeerId)

        If receiveOnly Then
            RaiseEvent SessionStateChanged(String.Format("ConnAccept from host {0} ({1}) — RECEIVE-ONLY access granted (read-only secret): the host ignores PTT, CW keying, levels and device control.", senderPeerId, peerCallsign))
        End If

        If String.IsNullOrWhiteSpace(previousSessionToken) Then
            RaiseEvent SessionStateChanged(String.Format("ConnAccept from host {0} ({1}) — connection authorized (session={2}).", senderPeerId, peerCallsign, _sessionToken))
        Else
            RaiseEvent SessionStateChanged(String.Format("ConnAccept from host {0} ({1}) — takeover applied, replaced prior session {2} with new session {3}.", senderPeerId, peerCallsign, previousSessionToken, _sessionToken))
            RaiseEvent SessionTakeoverApplied(previousSessionToken, _sessionToken)
        End If

        ' Once an accept has been adopted, the pending request watchdog is cancelled before the
        ' ack goes out.
        CancelConnReqWatchdog()
        Dim ackJson = BuildHandshakeJson("ack", _localCallsign, _localNote, senderPeerId, _sessionToken, "", False)
        Await _signaling.SendConnAckAsync(ackJson, _sessionToken).ConfigureAwait(False)
        RaiseEvent SessionStateChanged(String.Format("ConnAck sent for session {0}.", _sessionToken))

        ' The same offerer rule as on the accepting side decides whether this end starts the offer
        ' or waits for it.
        If IsLocalOffererForPeer(senderPeerId) Then
            Await TryInitiateOfferAsync("connaccept").ConfigureAwait(False)
        Else
            RaiseEvent SessionStateChanged("ConnAccept: awaiting WebRTC offer from host.")
        End If
    End Function

End Class
End Namespace
