' Tears down a remote WebRTC session and reacts to peer join, leave and offer signals. The
' signaling handlers return at once while a disconnect is running, and each waits on a shared gate
' so only one of them changes peer state at a time. The join and leave paths reset the same
' per-peer fields (active and remote peer, token, sequence, client instance, lane, receive-only
' grant) so a new handshake can start. A non-host side then sends a connection request, at most
' one per 5000 ms on a fresh join. DisconnectAsync stops the watchdogs and presence before it
' clears state, and it releases host ownership even when a step throws.
Namespace CW1
Partial Public Class ClassRemoteWebRtcSession
    Implements IAuxDevCommandSink

    Public Async Function DisconnectAsync() As Task
        ' Set first so that join, leave and offer signals arriving during teardown return early
        ' instead of rebuilding the state being cleared.
        _isDisconnecting = True
        CancelFreshOfferWatchdog()
        CancelConnAcceptAckWatchdog()
        _beaconGeneration += 1
        CancelConnReqWatchdog()
        StopPresence()

        Try
            StopAudio()
            ClosePeerConnection()
            ' Only the pending candidate list is cleared under a lock; the other collections here
            ' are cleared without one.
            SyncLock _pendingIceCandidates
                _pendingIceCandidates.Clear()
            End SyncLock
            _knownPeers.Clear()
            _peerCallsigns.Clear()
            _peerNotes.Clear()
            _peerRoles.Clear()
            _activePeerId = ""
            _remotePeerId = ""
            _sessionToken = ""
            _outgoingSeq = 0
            _activeClientInstanceId = ""
            ClearActiveLane()
            _peerGrantedReceiveOnly = False
            _isOneToOneEstablished = False
            _isSignalingConnected = False
            _lastRemoteBeaconUtc = Date.MinValue
            _lastConnReqSentUtc = Date.MinValue
            _isPeerRecoveryInProgress = False

            ' Waits at most 1500 ms for the signaling disconnect; if it is slower, teardown
            ' finishes without it, and WhenAny does not rethrow its failure.
            Await Task.WhenAny(_signaling.DisconnectAsync(), Task.Delay(1500)).ConfigureAwait(False)
        Finally
            ' Runs in Finally so host ownership is released and the disconnecting flag is cleared
            ' even on failure; otherwise every later signal would be ignored.
            ReleaseHostOwnership()
            _isDisconnecting = False
        End Try
    End Function

    ''' <summary>
    ''' Async Sub, so callers cannot await it. The flag blocks overlapping offer attempts, errors
    ''' are swallowed, and Finally resets the flag so a later call can try again.
    ''' </summary>
    Private Async Sub EnsureRigDataChannelReadyAsync()
        If _isRigChannelNegotiationInProgress OrElse Not _isSignalingConnected OrElse String.IsNullOrWhiteSpace(_activePeerId) Then
            Return
        End If

        _isRigChannelNegotiationInProgress = True
        Try
            Await TryInitiateOfferAsync("rig-channel-ready").ConfigureAwait(False)
        Catch
        Finally
            _isRigChannelNegotiationInProgress = False
        End Try
    End Sub

    Private Async Sub Signaling_JoinReceived(message As ClassRemoteSignalingMessage)
        If _isDisconnecting Then Return

        ' The gate serializes the handlers because they all read and reset the same peer fields;
        ' Finally always releases it.
        Await _signalingGate.WaitAsync().ConfigureAwait(False)
        Try
            Await HandleJoinCoreAsync(message).ConfigureAwait(False)
        Catch ex As Exception
            RaiseEvent SessionStateChanged("Join handling failed: " & ex.Message)
        Finally
            _signalingGate.Release()
        End Try
    End Sub

    Private Async Function HandleJoinCoreAsync(message As ClassRemoteSignalingMessage) As Task
        Dim peerId = If(message.Sender, "").Trim()
        If String.IsNullOrWhiteSpace(peerId) Then
            Return
        End If

        ' The sender is recorded as known even when the rest of the join is ignored below.
        If Not _knownPeers.Contains(peerId) Then
            _knownPeers.Add(peerId)
        End If

        ' While 1:1 is established, a join from another peer only gets a beacon; a join from the
        ' active peer means it restarted, so the old connection is torn down.
        If _isOneToOneEstablished Then
            If Not String.Equals(_activePeerId, peerId, StringComparison.OrdinalIgnoreCase) Then
                RaiseEvent SessionStateChanged($"Join from {peerId} while 1:1 established with {_activePeerId} — echoing beacon.")
                SendBeaconNowAsync()
                Return
            End If

            RaiseEvent SessionStateChanged("Peer re-joined while 1:1 established — tearing down stale connection.")
            ClosePeerConnection()
            _lastRemoteBeaconUtc = Date.MinValue
            _activePeerId = ""
            _remotePeerId = ""
            _sessionToken = ""
            _outgoingSeq = 0
            _activeClientInstanceId = ""
            ClearActiveLane()
            _peerGrantedReceiveOnly = False

            ' Stamping the send time makes the 5000 ms throttle below count this request.
            If Not _localIsHost Then
                _lastConnReqSentUtc = DateTime.UtcNow
                _signaling.SendConnReqAsync(BuildConnReqPayload())
            End If

            Return
        End If

        ' Not established but still pointing at this peer means the earlier session died; clearing
        ' it lets the join path below run a new handshake.
        If Not _localIsHost AndAlso String.Equals(_activePeerId, peerId, StringComparison.OrdinalIgnoreCase) Then
            RaiseEvent SessionStateChanged("Stale active peer re-joined after session death — clearing stale reference for re-handshake.")
            _lastRemoteBeaconUtc = Date.MinValue
            _activePeerId = ""
            _remotePeerId = ""
            _sessionToken = ""
            _outgoingSeq = 0
            _activeClientInstanceId = ""
            ClearActiveLane()
            _peerGrantedReceiveOnly = False
        End If

        ' A join is treated as a duplicate only if a token is held and the sender is the current
        ' remote peer.
        If Not String.IsNullOrWhiteSpace(_sessionToken) AndAlso
           String.Equals(_remotePeerId, peerId, StringComparison.OrdinalIgnoreCase) Then
            RaiseEvent SessionStateChanged($"Duplicate join from session peer {peerId} ignored (handshake already accepted).")
            SendBeaconNowAsync()
            Return
        End If

        RaiseEvent SessionStateChanged("Peer joined: " & peerId)
        RaiseEvent PeerJoined(peerId)
        SendBeaconNowAsync()

        If Not _localIsHost AndAlso String.IsNullOrWhiteSpace(_activePeerId) Then
            Dim msSinceLastReq = (DateTime.UtcNow - _lastConnReqSentUtc).TotalMilliseconds
            ' MinValue means no request was sent yet, so one goes out; if the last request was
            ' 3000 ms ago, none is sent, and at 5000 ms or more one is.
            If _lastConnReqSentUtc = Date.MinValue OrElse msSinceLastReq >= 5000 Then
                _lastConnReqSentUtc = DateTime.UtcNow
                _signaling.SendConnReqAsync(BuildConnReqPayload())
            End If
        End If
    End Function

    Private Async Sub Signaling_LeaveReceived(message As ClassRemoteSignalingMessage)
        If _isDisconnecting Then Return

        Await _signalingGate.WaitAsync().ConfigureAwait(False)
        Try
            Dim peerId = If(message.Sender, "").Trim()
            If Not String.IsNullOrWhiteSpace(peerId) Then
                ' Known, callsign and note entries are dropped for any named sender; the session
                ' is reset only if that sender was the active peer.
                _knownPeers.Remove(peerId)
                _peerCallsigns.Remove(peerId)
                _peerNotes.Remove(peerId)
            End If

            If String.Equals(_activePeerId, peerId, StringComparison.OrdinalIgnoreCase) Then
                RaiseEvent PeerLeft(peerId)
                RaiseEvent SessionStateChanged("Peer left: " & peerId)
                _lastRemoteBeaconUtc = Date.MinValue
                _remotePeerId = ""
                _activePeerId = ""
                _sessionToken = ""
                _outgoingSeq = 0
                _activeClientInstanceId = ""
                ClearActiveLane()
                _peerGrantedReceiveOnly = False
                ClosePeerConnection()
                ' Only a non-host stops presence; a host keeps it running.
                If Not _localIsHost Then
                    StopPresence()
                End If
                SendBeaconNowAsync()
            End If
        Catch ex As Exception
            RaiseEvent SessionStateChanged("Leave handling failed: " & ex.Message)
        Finally
            _signalingGate.Release()
        End Try
    End Sub

    Private Async Sub Signaling_OfferReceived(message As ClassRemoteSignalingMessage)
        If _isDisconnecting Then Return

        Await _signalingGate.WaitAsync().ConfigureAwait(False)
        Try
            Await HandleOfferCoreAsync(message).ConfigureAwait(False)
        Catch ex As Exception
            RaiseEvent SessionStateChanged("Offer handling failed: " & DescribeExceptionChain(ex))
            ' A failed offer closes the peer connection so that half-applied negotiation state is
            ' not kept.
            ClosePeerConnection()
        Finally
            _signalingGate.Release()
        End Try
    End Sub

End Class
End Namespace
