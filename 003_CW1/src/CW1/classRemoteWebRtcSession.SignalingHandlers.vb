Imports System.Net.Http
Imports System.Threading.Channels
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SIPSorcery.Net
Imports Supabase.Realtime
Imports Supabase.Realtime.PostgresChanges

Namespace CW1
Partial Public Class ClassRemoteWebRtcSession

    ''' <summary>
    ''' Handles two kinds of incoming signaling traffic for a peer session: periodic beacons and
    ''' connect requests. Beacon handling reads an optional JSON payload of short keys and stores
    ''' identity and role per sender in shared dictionaries. It raises UI events only when the
    ''' sender is the current active peer, and it runs join handling for senders the session does
    ''' not yet know. Connect requests arrive through an Async Sub event handler that processes them
    ''' one at a time behind _signalingGate. A host-only core handler then chooses between
    ''' re-accepting, takeover, guest eviction, clearing a stale slot, a busy reject, or plain
    ''' acceptance, all based on _activePeerId, _activeLane, _isOneToOneEstablished and
    ''' _sessionToken.
    ''' </summary>
    Private Async Function HandleBeaconCoreAsync(ByVal message As ClassRemoteSignalingMessage) As Task
        ' The sender is null-coalesced and trimmed; a blank sender drops the beacon entirely,
        ' because every dictionary and event below is keyed by it.
        Dim sender As String = If(message.Sender, "").Trim()
        If String.IsNullOrWhiteSpace(sender) Then Return

        Dim remoteAudioMode As String = ""
        Dim remoteOpusPresetId As String = ""
        Dim remoteSeismicGaugeMode As String = ""
        Dim remoteSeismicGaugeScale As String = ""
        Dim remoteCallsign As String = ""
        Dim remoteNote As String = ""
        Dim hasIdentityFields As Boolean = False
        Dim remoteRole As String = ""
        Dim remoteListenUrl As String = ""
        Dim hasListenInfo As Boolean = False
        Dim remoteNetworkBoxText As String = ""
        Dim hasNetworkBoxInfo As Boolean = False
        If Not String.IsNullOrWhiteSpace(message.BeaconPayload) Then
            ' The empty Catch swallows malformed JSON: keys read before the failure keep their
            ' values, the rest stay empty, and the beacon is still processed.
            Try
                Dim obj = JObject.Parse(message.BeaconPayload)
                remoteAudioMode = If(obj("am")?.ToString(), "").Trim()
                remoteOpusPresetId = If(obj("op")?.ToString(), "").Trim()
                remoteSeismicGaugeMode = If(obj("sf")?.ToString(), "").Trim()
                remoteSeismicGaugeScale = If(obj("os")?.ToString(), "").Trim()

                ' --- Metadata from the Beacon ------------
                If obj("cs") IsNot Nothing OrElse obj("nt") IsNot Nothing Then
                    hasIdentityFields = True
                    remoteCallsign = If(obj("cs")?.ToString(), "")
                    remoteNote = If(obj("nt")?.ToString(), "")
                End If
                ' The role is lowercased here so that the ordinal comparison with "host" below
                ' accepts any casing.
                remoteRole = If(obj("ir")?.ToString(), "").Trim().ToLowerInvariant()
                If obj("lu") IsNot Nothing Then
                    hasListenInfo = True
                    remoteListenUrl = If(obj("lu")?.ToString(), "")
                End If
                If obj("nb") IsNot Nothing Then
                    hasNetworkBoxInfo = True
                    ' If "nb" is present but is not a JSON object, hasNetworkBoxInfo stays True
                    ' with empty text, so the event below fires with an empty string.
                    If obj("nb").Type = JTokenType.Object Then
                        remoteNetworkBoxText = obj("nb").ToString(Formatting.None)
                    End If
                End If
            Catch
            End Try
        End If

        ' The comparison ignores case; when no active peer is set, no beacon counts as coming from
        ' the active peer.
        Dim isActivePeerBeacon As Boolean =
            Not String.IsNullOrWhiteSpace(_activePeerId) AndAlso
            String.Equals(_activePeerId, sender, StringComparison.OrdinalIgnoreCase)

        ' Signaling activity from the active peer
        If isActivePeerBeacon Then
            ' A non-MinValue hold time marks an ongoing silence episode. The silence is measured
            ' from the last beacon when one is known, otherwise from the hold time; for example, a
            ' last beacon at 10:00:00 and resumption at 10:00:45 reports "45s".
            If _beaconSilenceHeldSinceUtc <> DateTime.MinValue Then
                Dim silenceStartedUtc As DateTime =
                    If(_lastRemoteBeaconUtc = DateTime.MinValue,
                       _beaconSilenceHeldSinceUtc,
                       _lastRemoteBeaconUtc)
                Dim silentInterval As TimeSpan = DateTime.UtcNow - silenceStartedUtc
                Dim silentSeconds As Double = silentInterval.TotalSeconds
                ' Clearing the hold time makes the resumption message fire once per silence
                ' episode.
                _beaconSilenceHeldSinceUtc = DateTime.MinValue
                RaiseEvent SessionStateChanged(
                    $"Remote beacon resumed after {silentSeconds:F0}s of signaling silence — the session was kept alive by the transport heartbeat.")
            End If

            ' Only beacons from the active peer advance this timestamp, so beacons from other
            ' peers do not mask the active peer's silence.
            _lastRemoteBeaconUtc = DateTime.UtcNow
            RaiseEvent PeerBeaconReceived(DateTime.UtcNow,
                                          remoteSeismicGaugeMode,
                                          remoteSeismicGaugeScale)
        End If

        ' Identity is stored per peer; for the active peer it also refreshes
        ' the UI directly.
        If hasIdentityFields Then
            ' Identity is stored for every sender, not only the active peer, so later
            ' connect-request handling can look it up by peer id.
            _peerCallsigns(sender) = If(remoteCallsign, "")
            _peerNotes(sender) = If(remoteNote, "")
            If isActivePeerBeacon Then
                RaiseEvent PeerIdentityReceived(remoteCallsign, remoteNote)
            End If
        End If

        ' Listen info and network-box info are forwarded only for the active peer; for any other
        ' sender they are discarded, not stored.
        If hasListenInfo Then
            If isActivePeerBeacon Then
                RaiseEvent PeerListenInfoReceived(remoteListenUrl)
            End If
        End If

        If hasNetworkBoxInfo Then
            If isActivePeerBeacon Then
                RaiseEvent PeerNetworkBoxInfoReceived(remoteNetworkBoxText)
            End If
        End If

        ' --- Role resolution ---------------------
        If Not String.IsNullOrWhiteSpace(remoteRole) Then
            ' Any non-empty role other than "host" records the sender as non-host; an empty role
            ' leaves an existing entry unchanged.
            _peerRoles(sender) = String.Equals(remoteRole, "host",
                                               StringComparison.Ordinal)
        End If

        ' --- Mode / preset of the active peer -----------------
        If isActivePeerBeacon Then
            ' Empty values keep the previously known mode and preset instead of clearing them.
            If Not String.IsNullOrWhiteSpace(remoteAudioMode) Then
                _remoteAudioMode = remoteAudioMode
                RaiseEvent RemoteAudioModeStatusChanged(_remoteAudioMode)
            End If

            If Not String.IsNullOrWhiteSpace(remoteOpusPresetId) Then
                _remoteOpusPresetId = remoteOpusPresetId
                RaiseEvent RemoteOpusPresetStatusChanged(_remoteOpusPresetId)
            End If
        End If

        ' By De Morgan, join handling runs when _remotePeerId is blank, or when the sender is not
        ' in _knownPeers and no one-to-one session is established.
        If Not (Not String.IsNullOrWhiteSpace(_remotePeerId) AndAlso
                (_knownPeers.Contains(sender) OrElse _isOneToOneEstablished)) Then
            ' The synthesized message carries only the sender; its other fields keep their
            ' defaults.
            Await HandleJoinCoreAsync(New ClassRemoteSignalingMessage With {
                .Sender = sender
            }).ConfigureAwait(False)
        End If
        Await Task.CompletedTask
    End Function


    ''' <summary>
    ''' As an Async Sub, this handler cannot surface exceptions to its caller, so failures are
    ''' reported through SessionStateChanged. The disconnect check happens before waiting on the
    ''' gate, not after acquiring it.
    ''' </summary>
    Private Async Sub Signaling_ConnReqReceived(ByVal message As ClassRemoteSignalingMessage)
        If _isDisconnecting Then Return

        Await _signalingGate.WaitAsync().ConfigureAwait(False)
        Try
            Await HandleConnReqCoreAsync(message).ConfigureAwait(False)
        Catch ex As Exception
            RaiseEvent SessionStateChanged("ConnReq handling failed: " & DescribeExceptionChain(ex))
        Finally
            ' Releasing in Finally keeps one failed request from holding the gate and blocking
            ' every later request.
            _signalingGate.Release()
        End Try
    End Sub

    Private Async Function HandleConnReqCoreAsync(ByVal message As ClassRemoteSignalingMessage) As Task
        ' Only the host answers a connect request
        If Not _localIsHost Then Return

        Dim peerId As String = If(message.Sender, "").Trim()
        If String.IsNullOrWhiteSpace(peerId) Then Return

        Dim remoteCallsign As String = ""
        Dim remoteNote As String = ""
        Dim remoteClientInstanceId As String = ""
        Dim remoteApp As String = ""
        Dim remoteVersion As String = ""
        ' If the handshake payload fails to parse, the request is still handled with empty
        ' identity fields. App and version pass through NormalizeClientMetadata with limits of 32
        ' and 64.
        If Not String.IsNullOrWhiteSpace(message.HandshakePayload) Then
            Try
                Dim h = Newtonsoft.Json.Linq.JObject.Parse(message.HandshakePayload)
                remoteCallsign = If(h("cs")?.ToString(), "")
                remoteNote = If(h("nt")?.ToString(), "")
                remoteClientInstanceId = If(h("cid")?.ToString(), "")
                Dim channelListenState As String = h("lst")?.ToString()
                remoteApp = NormalizeClientMetadata(h("app")?.ToString(), 32)
                remoteVersion = NormalizeClientMetadata(h("ver")?.ToString(), 64)
            Catch
            End Try
        End If

        ' The requester is recorded as a non-host before any decision is made, so even a rejected
        ' peer keeps identity entries.
        _peerCallsigns(peerId) = remoteCallsign
        _peerNotes(peerId) = remoteNote
        _peerRoles(peerId) = False

        ' Decide on the slot state before accepting.
        If Not String.IsNullOrWhiteSpace(_activePeerId) Then
            ' A re-sent request from the current peer gets a fresh accept with the same session
            ' token, without resetting the session.
            If String.Equals(_activePeerId, peerId, StringComparison.OrdinalIgnoreCase) Then
                ' Active peer's connection-request re-send: answer again with
                ' the current session token.
                Dim reAcceptPayload As String =
                    BuildHandshakeJson("ok", _localCallsign, _localNote, peerId,
                                       _sessionToken, "", False)
                ' The accept is sent without a lane argument, unlike the busy reject below, which
                ' uses the requester's lane.
                Await _signaling.SendConnAcceptAsync(reAcceptPayload).ConfigureAwait(False)
                RaiseEvent SessionStateChanged(
                    $"ConnReq re-send from {peerId} — re-sent connaccept (token reused).")
                Return
            ElseIf Not String.IsNullOrWhiteSpace(remoteClientInstanceId) AndAlso
                   String.Equals(_activeClientInstanceId, remoteClientInstanceId,
                                 StringComparison.OrdinalIgnoreCase) Then
                ' Same client instance as the active session under another
                ' peer id: take over the session.
                Dim previousSessionToken As String = _sessionToken
                RaiseEvent SessionStateChanged(
                    $"ConnReq from {peerId} ({remoteCallsign}) — same cid as active session, applying takeover " &
                    $"(prev session={previousSessionToken}, prev peer={_activePeerId}).")
                ' The session is reset before acceptance, and the previous token is passed into
                ' AcceptConnReqAsync; the takeover event then reports the old token and whatever
                ' _sessionToken acceptance produced.
                ResetSessionToWaiting("same-cid takeover on incoming connreq")
                Await AcceptConnReqAsync(
                        peerId,
                        remoteCallsign,
                        remoteNote,
                        remoteClientInstanceId,
                        remoteApp,
                        remoteVersion,
                        previousSessionToken,
                        message.Lane) _
                    .ConfigureAwait(False)
                ' takeover event strictly AFTER acceptance
                RaiseEvent SessionTakeoverApplied(previousSessionToken,
                                                  _sessionToken)
                Return
            ElseIf String.Equals(_activeLane, "guest", StringComparison.Ordinal) AndAlso
                   String.Equals(message.Lane, "main", StringComparison.Ordinal) Then
                ' The owner's connect request replaces a receive-only guest
                ' immediately, without a takeover token.
                Dim evictedSessionToken As String = _sessionToken
                ' Eviction applies only when the active lane is exactly "guest" and the request
                ' arrives on "main", both compared ordinally and case-sensitively; an empty
                ' previous token is passed, so this is not a takeover.
                Dim evictedCallsign As String = ""
                _peerCallsigns.TryGetValue(_activePeerId, evictedCallsign)
                RaiseEvent SessionStateChanged(
                    $"ConnReq from {peerId} ({remoteCallsign}) on the owner lane — evicting receive-only guest " &
                    $"{evictedCallsign} (session={evictedSessionToken}).")
                ResetSessionToWaiting("owner connreq evicts receive-only guest")
                Await AcceptConnReqAsync(peerId, remoteCallsign, remoteNote, remoteClientInstanceId,
                                         remoteApp, remoteVersion, "",
                                         message.Lane) _
                    .ConfigureAwait(False)
                Return
            ElseIf Not _isOneToOneEstablished Then
                ' Slot is held but not established: treat the active peer as
                ' stale, reset it and accept the new peer.
                RaiseEvent SessionStateChanged(
                    $"ConnReq from {peerId} ({remoteCallsign}) — clearing stale active peer '{_activePeerId}' and accepting (slot logically free, established=False).")
                ' After the reset, control leaves the If and reaches the plain acceptance at the
                ' end.
                ResetSessionToWaiting("stale active peer on incoming connreq")
                ' -> falls through to auto-accept below
            Else
                ' Channel occupied by an established 1:1 session — reject with
                ' the occupant's callsign and note.
                Dim occupantCallsign As String = ""
                Dim occupantNote As String = ""
                _peerCallsigns.TryGetValue(_activePeerId, occupantCallsign)
                _peerNotes.TryGetValue(_activePeerId, occupantNote)

                ' The busy payload names the current occupant rather than the host, addresses the
                ' requester's id, and carries the IsGuestSession flag.
                Dim busyReason As String = BuildHandshakeJson(
                    "busy", occupantCallsign, occupantNote, peerId, "", "",
                    IsGuestSession)
                Await _signaling.SendConnRejectAsync(busyReason, message.Lane).ConfigureAwait(False)
                RaiseEvent SessionStateChanged(
                    $"ConnReq from {peerId} ({remoteCallsign}) rejected — channel occupied by {occupantCallsign}.")
                ' Send a beacon right away.
                SendBeaconNowAsync()
                Return
            End If
        End If

        ' This point is reached when no peer is active or a stale peer was just cleared; it passes
        ' no previous session token.
        Await AcceptConnReqAsync(peerId, remoteCallsign, remoteNote, remoteClientInstanceId,
                                 remoteApp, remoteVersion, "",
                                 message.Lane) _
            .ConfigureAwait(False)
    End Function

End Class
End Namespace
