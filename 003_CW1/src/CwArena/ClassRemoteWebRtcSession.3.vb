' Processes inbound WebRTC signaling for the session: remote offers, answers, ICE candidates and
' beacons. An offer is first screened for an unknown sender, glare and an existing 1:1 link with
' another peer. The peer connection is then rebuilt, the remote SDP is applied, and a filtered
' answer is sent back. Answer and beacon handlers take `_signalingGate`, so those two never run at
' the same time. ICE candidates bypass the gate and are queued when they come from a handover peer
' or arrive before a peer connection exists. Relay candidates are dropped under Force P2P, and
' otherwise wait `RelayHoldOffMs` before being added.
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Threading.Channels
Imports System.Threading.Tasks
Imports Concentus.Enums
Imports Concentus.Structs
Imports NAudio.CoreAudioApi
Imports SIPSorcery.Net
Imports SIPSorceryMedia.Abstractions
Namespace CW1
Partial Public Class ClassRemoteWebRtcSession
    Implements IAuxDevCommandSink

    ''' <summary>
    ''' Returns silently when the sender is blank or `IsMessageInSession` rejects the message for
    ''' "Offer".
    ''' </summary>
    Private Async Function HandleOfferCoreAsync(message As ClassRemoteSignalingMessage) As Task
        Dim peerId = If(message.Sender, "").Trim()
        If String.IsNullOrWhiteSpace(peerId) OrElse Not IsMessageInSession(message, "Offer") Then Return

        ' While no peer is active yet, ignore offers from senders that are not among the known peers.
        If String.IsNullOrWhiteSpace(_activePeerId) AndAlso _knownPeers.Count > 0 AndAlso Not _knownPeers.Contains(peerId) Then
            RaiseEvent SessionStateChanged($"Ignored stale offer from {peerId}")
            Return
        End If

        ' Glare rule: when this side is the offerer for this peer and its own offer is still
        ' negotiating, the incoming offer is discarded so the local offer proceeds.
        If IsLocalOffererForPeer(peerId) AndAlso _isNegotiating Then
            RaiseEvent SessionStateChanged("Glare: ignored incoming offer (impolite peer, local offer pending).")
            Return
        End If

        ' Only switch peers when there is no established 1:1 link.
        If Not String.IsNullOrWhiteSpace(_activePeerId) AndAlso
           Not String.Equals(_activePeerId, peerId, StringComparison.OrdinalIgnoreCase) Then
            ' A different peer is accepted only while no 1:1 link exists. In that case the old
            ' connection is closed and the old peer is forgotten, so the new sender can take its
            ' place.
            If _isOneToOneEstablished Then
                RaiseEvent SessionStateChanged($"Offer from {peerId} rejected (already 1:1 with {_activePeerId}).")
                Return
            End If
            ClosePeerConnection()
            _knownPeers.Remove(_activePeerId)
            _activePeerId = ""
            _remotePeerId = ""
        End If

        _remotePeerId = peerId
        ' After a switch `_activePeerId` is empty and becomes the sender. For a repeat offer from
        ' the active peer it is left unchanged.
        If String.IsNullOrWhiteSpace(_activePeerId) Then _activePeerId = peerId
        MarkHandshakeProgress("offer", message)
        _lastInboundOfferUtc = DateTime.UtcNow
        RaiseEvent SessionStateChanged($"Offer received from {_remotePeerId} (sq={message.Seq})")

        ' The connection is closed even for the same peer, so every accepted offer starts on a
        ' fresh connection. Any pending local offer is abandoned, which is why `_isNegotiating` is
        ' cleared.
        ClosePeerConnection()
        _isNegotiating = False
        Await EnsurePeerConnectionAsync().ConfigureAwait(False)

        ' The connection is read into a local once, because another thread may close
        ' `_peerConnection` during the await above.
        Dim peer = _peerConnection
        If peer Is Nothing Then
            RaiseEvent SessionStateChanged("Offer handling aborted — peer connection closed concurrently.")
            Return
        End If
        ' Under Force P2P, relay candidates are removed from the remote SDP before it is applied.
        Dim remoteDescription = New RTCSessionDescriptionInit With {
            .type = RTCSdpType.offer,
            .sdp = If(IsForceP2pActive(), StripRelayCandidatesFromSdp(message.Sdp), message.Sdp)
        }
        Dim setDescriptionResult = peer.setRemoteDescription(remoteDescription)
        _lastRemoteSdpApplyResult = $"offer: {setDescriptionResult} ({DescribeSdpCandidates(remoteDescription.sdp)})"
        RaiseEvent SessionStateChanged($"Remote offer applied — result={setDescriptionResult}, {DescribeSdpCandidates(remoteDescription.sdp)}.")

        ' A non-OK result here means the WebRTC stack rejected the remote offer.
        If setDescriptionResult <> SetDescriptionResultEnum.OK Then
            RaiseEvent SessionStateChanged(
                $"Remote offer REJECTED by the WebRTC stack ({setDescriptionResult}) — ICE cannot start for this round. " &
                "This is a local media/SDP negotiation failure, not a network problem.")
        End If

        ' Processing continues after a rejected offer. The discovered candidate is added to the
        ' local description before the answer is created, and the same value is passed to
        ' `FilterLocalSdp`.
        Dim mediaBridgeCandidate = AddDiscoveredCandidateToLocalDescription(peer)
        Dim answer = peer.createAnswer(New RTCAnswerOptions())
        Await peer.setLocalDescription(answer).ConfigureAwait(False)
        ' Candidates queued for the active peer are applied only once both descriptions have been
        ' set.
        ApplyQueuedIceCandidatesForActivePeer(peer)
        ' This call is not awaited and runs alongside the rest of this method.
        MonitorIceNeverCheckingAsync(peer)

        Await _signaling.SendAnswerAsync(
            ClassRemoteUdpIceDiscovery.FilterLocalSdp(answer.sdp, peer.GetRtpChannel().Candidates, mediaBridgeCandidate),
            _sessionToken, NextSeq()).ConfigureAwait(False)
        RaiseEvent SessionStateChanged("Answer sent.")
    End Function

    ''' <summary>
    ''' Async Sub event handler, so every exception is caught here. A failure resets the negotiation
    ''' flag and start time so a later offer or answer can begin again.
    ''' </summary>
    Private Async Sub Signaling_AnswerReceived(message As ClassRemoteSignalingMessage)
        If _isDisconnecting Then Return
        Await _signalingGate.WaitAsync().ConfigureAwait(False)
        Try
            HandleAnswerCore(message)
        Catch ex As Exception
            _isNegotiating = False
            _negotiationStartedUtc = DateTime.MinValue
            RaiseEvent SessionStateChanged("Answer handling failed: " & DescribeExceptionChain(ex))
        Finally
            _signalingGate.Release()
        End Try
    End Sub

    ''' <summary>
    ''' This handler does not take `_signalingGate`. Failures are reported by exception type name
    ''' only.
    ''' </summary>
    Private Async Sub Signaling_IceCandidateReceived(message As ClassRemoteSignalingMessage)
        Try
            Await ApplyRemoteIceCandidateAsync(message).ConfigureAwait(False)
        Catch ex As Exception
            RaiseEvent SessionStateChanged($"ICE remote candidate rejected ({ex.GetType().Name}).")
        End Try
    End Sub

    Private Async Function ApplyRemoteIceCandidateAsync(message As ClassRemoteSignalingMessage) As Task
        If message Is Nothing OrElse _isDisconnecting Then Return

        ' Sanitize within valid RTC range
        If message.SdpMLineIndex < 0 OrElse message.SdpMLineIndex > UInt16.MaxValue Then
            message.SdpMLineIndex = 0
        End If
        Dim peerId = If(message.Sender, "").Trim()
        If String.IsNullOrWhiteSpace(peerId) OrElse Not IsMessageInSession(message, "ICE") Then Return
        If Not String.IsNullOrWhiteSpace(_activePeerId) AndAlso
           Not String.Equals(_activePeerId, peerId, StringComparison.OrdinalIgnoreCase) Then
            If _isOneToOneEstablished Then
                ' Drop stray candidates from stale peers
                RaiseEvent SessionStateChanged($"ICE remote candidate DROPPED (sender mismatch: got {peerId}, active={_activePeerId}): {GetCandidateType(message.Candidate)}")
            Else
                ' Queue candidates from the new peer so they can be applied later
                Dim queuedCandidate = QueueIceCandidateForSender(peerId, message.Candidate, message.SdpMid, CUInt(message.SdpMLineIndex))
                RaiseEvent SessionStateChanged($"ICE remote candidate QUEUED (sender mismatch during handover: got {peerId}, active={_activePeerId}): {queuedCandidate}")
            End If
            Return
        End If
        ' Handshake progress is marked only for candidates from the active peer, or from any
        ' sender while no peer is active.
        MarkHandshakeProgress("ICE", message)
        Dim remotePeer = _peerConnection
        If remotePeer Is Nothing Then
            ' A candidate that arrives before the connection exists is queued for its sender and
            ' also recorded in the trickled list.
            Dim queuedCandidate = QueueIceCandidateForSender(peerId, message.Candidate, message.SdpMid, CUInt(message.SdpMLineIndex))
            RaiseEvent SessionStateChanged($"ICE remote candidate QUEUED (no peer connection yet): {queuedCandidate} | {message.Candidate}")
            SyncLock _trickledCandidatesLock
                _trickledRemoteCandidates.Add(message.Candidate)
            End SyncLock
            Return
        End If
        Dim candidateType = GetCandidateType(message.Candidate)
        RaiseEvent SessionStateChanged($"ICE remote candidate: {candidateType} | {message.Candidate}")
        ' The trickled list records every candidate accepted from the active peer, including relay
        ' candidates that are dropped below. Access is locked because these handlers can run
        ' concurrently.
        SyncLock _trickledCandidatesLock
            _trickledRemoteCandidates.Add(message.Candidate)
        End SyncLock
        If ContainsRelayCandidate(message.Candidate) Then
            ' The flag is set even when Force P2P then drops the candidate.
            _remoteRelayCandidateSeen = True
            If IsForceP2pActive() Then
                RaiseEvent SessionStateChanged("ICE remote relay candidate dropped (Force P2P enabled).")
                Return
            End If
        End If

        Dim candidate = New RTCIceCandidateInit With {
            .candidate = message.Candidate,
            .sdpMid = message.SdpMid,
            .sdpMLineIndex = CUShort(message.SdpMLineIndex)
        }

        ' Relay candidates wait out the hold-off so direct candidates get time to connect first.
        ' After the delay the candidate is discarded if the session is disconnecting, the
        ' connection was replaced, or it is already connected.
        If ContainsRelayCandidate(message.Candidate) Then
            Await Task.Delay(RelayHoldOffMs).ConfigureAwait(False)
            If _isDisconnecting OrElse Not ReferenceEquals(_peerConnection, remotePeer) Then
                RaiseEvent SessionStateChanged("ICE remote relay candidate suppressed (disconnected or reconnected during hold-off).")
                Return
            End If
            If remotePeer.connectionState = RTCPeerConnectionState.connected Then
                RaiseEvent SessionStateChanged("ICE remote relay candidate skipped (P2P already connected).")
                Return
            End If
        End If

        ' The result of `addIceCandidate` is not checked here.
        remotePeer.addIceCandidate(candidate)
    End Function

    ''' <summary>
    ''' Runs under the same gate as answer handling. Failures report only the exception message, not
    ''' the full chain.
    ''' </summary>
    Private Async Sub Signaling_BeaconReceived(message As ClassRemoteSignalingMessage)
        If _isDisconnecting Then Return
        Await _signalingGate.WaitAsync().ConfigureAwait(False)
        Try
            Await HandleBeaconCoreAsync(message).ConfigureAwait(False)
        Catch ex As Exception
            RaiseEvent SessionStateChanged("Beacon handling failed: " & ex.Message)
        Finally
            _signalingGate.Release()
        End Try
    End Sub

End Class
End Namespace
