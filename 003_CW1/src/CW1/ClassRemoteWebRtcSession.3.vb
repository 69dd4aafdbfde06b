' Gathers local ICE candidates, sends them to the peer over signaling, and handles pulling and
' pushing debug log bundles. GatherDirectUdpCandidateAsync asks STUN for a mapped address of the
' media socket and passes any result into PeerConnection_OnIceCandidate. That handler reports,
' records and sends each candidate, holding relay candidates back for a delay. Both methods
' compare _peerConnection by reference, so results that belong to a replaced connection are
' dropped. The log methods reset reassembly state before a request and free the bundle slot after
' a send.
Imports SIPSorcery.Net

Namespace CW1
Partial Public Class ClassRemoteWebRtcSession
    Implements IAuxDevCommandSink

    ''' <summary>
    ''' Asks the STUN servers for a mapped UDP address of the media socket and
    ''' trickles the resulting candidate to the peer.
    ''' </summary>
    Private Async Function GatherDirectUdpCandidateAsync(pc As RTCPeerConnection, servers As List(Of RTCIceServer), token As System.Threading.CancellationToken) As Task(Of RTCIceCandidate)
        Try
            Dim candidate = Await ClassRemoteUdpIceDiscovery.DiscoverAsync(
                pc.GetRtpChannel(),
                servers,
                token).ConfigureAwait(False)
            ' Discovery is awaited, so the session may have been cancelled or replaced meanwhile;
            ' the candidate is then discarded and Nothing returned.
            If token.IsCancellationRequested OrElse Not ReferenceEquals(_peerConnection, pc) Then Return Nothing
            If candidate Is Nothing Then
                RaiseEvent SessionStateChanged("UDP STUN: no binding response on the media socket.")
            Else
                RaiseEvent SessionStateChanged($"UDP STUN: media port {pc.GetRtpChannel().RTPPort} mapped to {candidate.address}:{candidate.port}.")
                PeerConnection_OnIceCandidate(pc, candidate)
            End If
            Return candidate
        Catch ex As OperationCanceledException When token.IsCancellationRequested
            Return Nothing
        Catch ex As Exception
            If Not token.IsCancellationRequested Then RaiseEvent SessionStateChanged($"UDP STUN gathering failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    Private Async Sub PeerConnection_OnIceCandidate(pc As RTCPeerConnection, candidate As RTCIceCandidate)
        If _isDisconnecting OrElse Not ReferenceEquals(_peerConnection, pc) Then Return
        ' A Nothing candidate marks the end of gathering, and the message says whether any relay
        ' candidate was seen before it.
        If candidate Is Nothing Then
            Dim relayNote = If(_localRelayCandidateSeen, "relay candidates gathered (TURN OK)", "NO relay candidates gathered - TURN server may be unreachable or credentials invalid")
            RaiseEvent SessionStateChanged($"ICE gathering done: {relayNote}.")
            Exit Sub
        End If
        ' Stream-reflexive candidates are not recorded or sent.
        If ClassRemoteUdpIceDiscovery.IsStreamReflexive(candidate) Then
            RaiseEvent SessionStateChanged($"ICE omitted TCP-derived direct UDP candidate {candidate.address}:{candidate.port}.")
            Exit Sub
        End If
        Dim candidateType = GetCandidateType(candidate.candidate)
        RaiseEvent SessionStateChanged($"ICE local candidate: {candidateType} | {candidate.candidate}")
        ' The recorded list is shared, so it is guarded by the lock.
        SyncLock _trickledCandidatesLock
            _trickledLocalCandidates.Add(candidate.candidate)
        End SyncLock

        If ContainsRelayCandidate(candidate.candidate) Then
            ' The route status is raised only for the first relay candidate, and only while not
            ' yet connected.
            If Not _localRelayCandidateSeen AndAlso (_peerConnection Is Nothing OrElse _peerConnection.connectionState <> RTCPeerConnectionState.connected) Then
                RaiseEvent RouteStatusChanged("connecting P2P (relay held)")
            End If
            _localRelayCandidateSeen = True
            ' Fields are copied before the hold-off so the later send uses this candidate's
            ' values, and pcCap is what gets rechecked afterwards.
            Dim candCopy = candidate.candidate
            Dim midCopy = candidate.sdpMid
            Dim mlineCopy As UInteger = candidate.sdpMLineIndex
            Dim pcCap = pc
            ' After the delay the relay candidate is dropped on disconnect, replacement or an
            ' existing connection, so a direct path gets a head start.
            Await Task.Delay(RelayHoldOffMs).ConfigureAwait(False)
            If _isDisconnecting OrElse Not ReferenceEquals(_peerConnection, pcCap) Then
                RaiseEvent SessionStateChanged("ICE local relay candidate suppressed (disconnected or reconnected during hold-off).")
                Exit Sub
            End If
            If pcCap.connectionState = RTCPeerConnectionState.connected Then
                RaiseEvent SessionStateChanged("ICE local relay candidate skipped (P2P already connected).")
                Exit Sub
            End If
            Await _signaling.SendIceCandidateAsync(candCopy, midCopy, CInt(mlineCopy), _sessionToken, NextSeq()).ConfigureAwait(False)
            Exit Sub
        End If

        ' Non-relay candidates go out at once, each with a new sequence number from NextSeq.
        Await _signaling.SendIceCandidateAsync(candidate.candidate, candidate.sdpMid, candidate.sdpMLineIndex, _sessionToken, NextSeq()).ConfigureAwait(False)
    End Sub

    ''' <summary>Sends a <c>log_request</c> to the connected peer.</summary>
    Public Async Function RequestPartnerLogsAsync() As Task
        If Not _isOneToOneEstablished OrElse String.IsNullOrWhiteSpace(_sessionToken) Then
            RaiseEvent SessionStateChanged("Cannot request logs — no established session.")
            Return
        End If
        ' A stale reassembler from a previous pull could otherwise swallow new chunks.
        _logsReassembler = New ClassLogBundleReassembler()
        ' This flag is reset together with the reassembler, so the new pull starts from fresh
        ' state.
        _unrequestedLogsFrameReported = False
        ' A failed send is reported through SessionStateChanged instead of thrown to the caller.
        Try
            RaiseEvent SessionStateChanged("Requesting debug logs from peer…")
            Await _signaling.SendLogRequestAsync(_sessionToken, NextSeq()).ConfigureAwait(False)
        Catch ex As Exception
            RaiseEvent SessionStateChanged("Log request send failed: " & ex.Message)
        End Try
    End Function

    ''' <summary>Sends a zipped logs bundle to the connected peer.</summary>
    Public Async Function SendLogsBundleAsync(zipBytes As Byte(), fileName As String) As Task
        Try
            Await SendLogsBundleCoreAsync(zipBytes, fileName).ConfigureAwait(False)
        Finally
            ReleaseLogBundleSlot()
        End Try
    End Function
End Class
End Namespace
