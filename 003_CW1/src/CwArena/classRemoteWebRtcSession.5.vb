Imports System.Threading
Imports SIPSorcery.Net

Namespace CW1
Partial Public Class ClassRemoteWebRtcSession
    Implements IAuxDevCommandSink

    Private Async Function EnsureLocalScopeSweepDataChannelAsync() As Task
        ' Creation failures are swallowed, and the session goes on without this channel.
        If _peerConnection IsNot Nothing AndAlso _scopeSweepDataChannel Is Nothing Then
            Try
                Dim scopeSweepDataChannel As RTCDataChannel = Await _peerConnection.createDataChannel(
                    ScopeSweepChannelLabel,
                    New RTCDataChannelInit() With {.ordered = True}).ConfigureAwait(False)
                ConfigureScopeSweepDataChannel(scopeSweepDataChannel)
            Catch
            End Try
        End If
    End Function


    Private Async Function EnsureLocalHeartbeatDataChannelAsync() As Task
        ' Creation failures are swallowed, and the session goes on without a heartbeat channel.
        If _peerConnection IsNot Nothing AndAlso _heartbeatDataChannel Is Nothing Then
            Try
                Dim heartbeatDataChannel As RTCDataChannel = Await _peerConnection.createDataChannel(
                    HeartbeatDataChannelLabel,
                    New RTCDataChannelInit() With {.ordered = True}).ConfigureAwait(False)
                ConfigureHeartbeatDataChannel(heartbeatDataChannel)
            Catch
            End Try
        End If
    End Function

    ''' <summary>
    ''' The WebRTC spec allows the 'disconnected' state to be transient —
    ''' ICE agents can spontaneously return to 'connected' when a STUN
    ''' binding request succeeds or on network route changes. Destroying
    ''' the PeerConnection immediately is aggressive and unnecessary;
    ''' instead, give the connection a grace period. If the connection
    ''' transitions back to 'connected' before the timer fires, nothing
    ''' happens. Otherwise, request a renegotiation.
    ''' </summary>
    Private Async Sub HandleDisconnectedWithGracePeriodAsync()
        ' Each call runs its own delay and nothing cancels an earlier one. Any state other than
        ' connected after 8 s, including connecting, leads to renegotiation.
        Await Task.Delay(8000).ConfigureAwait(False)

        ' Re-evaluate: if the PC recovered, nothing to do.
        Dim pc = _peerConnection
        If pc Is Nothing Then
            Return
        End If

        Dim state = pc.connectionState
        If state = RTCPeerConnectionState.connected Then
            Return
        End If

        RaiseEvent SessionStateChanged(
            $"Peer disconnected grace period expired (state={state}) — triggering renegotiation.")
        ' This is not awaited, so the grace check ends without waiting for the renegotiation.
        Me.RequestRenegotiationAsync("disconnected-grace-expired")
    End Sub

    ''' <summary>
    ''' Periodic supervisor that runs every 4 seconds for the given generation
    ''' and detects stalled or dead PeerConnections.
    '''
    ''' <para>While the PeerConnection is not connected, the failure streak,
    ''' audio baseline and heartbeat timestamp are reset.</para>
    '''
    ''' <para>While connected, each tick sends a heartbeat ping and renegotiates
    ''' when no heartbeat reply has arrived for 12 seconds. On the viewing side
    ''' an audio stall (no new inbound frames while data channels exist) raises
    ''' <c>AudioStallDetected</c>. Every fifth tick the channel health is checked;
    ''' after 3 consecutive checks with no audio and no data channel a
    ''' renegotiation is requested. On a relay route the TURN credential age is
    ''' checked as well and a proactive renegotiation is requested once the
    ''' refresh fraction of its TTL has elapsed.</para>
    ''' </summary>
    Private Async Sub RunSessionSupervisorTickAsync(generation As Integer)
        Await Task.Delay(4000).ConfigureAwait(False)

        ' A newer generation started during the first delay means another supervisor owns the
        ' shared state, so this one leaves without touching it.
        If _healthCheckGeneration <> generation Then
            Return
        End If

        Dim audioSnapshot As Long = Interlocked.Read(_receivedAudioFrameCount)
        Dim audioStallNotified As Boolean = False
        ' Seed the health-check baseline with the current count, so the first fifth-tick check
        ' measures frames received since this supervisor started rather than a value left by an
        ' earlier generation.
        _healthCheckAudioFrameSnapshot = audioSnapshot
        Dim checks As Integer = 0

        ' Runs until a renegotiation is triggered, the PeerConnection is gone,
        ' or a new generation starts (stale supervisor exits silently).
        Do While _healthCheckGeneration = generation
            Await Task.Delay(4000).ConfigureAwait(False)

            If _healthCheckGeneration <> generation Then
                Exit Do
            End If

            Dim pc = _peerConnection
            If pc Is Nothing Then
                Exit Do
            End If

            If pc.connectionState <> RTCPeerConnectionState.connected Then
                _healthCheckConsecutiveFailures = 0
                audioStallNotified = False
                audioSnapshot = Interlocked.Read(_receivedAudioFrameCount)
                ' Restamp while not connected so the time spent reconnecting does not count toward
                ' the 12 s heartbeat timeout once the state returns to connected.
                _lastHeartbeatRxUtc = Date.UtcNow
            Else
                checks += 1

                ' Every third tick is about 12 s.
                If checks Mod 3 = 0 Then
                    _audioLossStats?.SampleRecent()
                End If

                ' Every 45th tick is about 180 s.
                If checks Mod 45 = 0 Then
                    Dim audioLine As String = If(_audioLossStats?.TakeIntervalLine(3), "")
                    If audioLine.Length > 0 Then
                        RaiseEvent DiagnosticLogged("audio", audioLine)
                    End If
                End If

                ' Send a heartbeat ping every supervisor tick (~4 s) when the
                ' heartbeat data channel is open. On relay routes the PC can stay
                ' 'connected' after the relay has stopped forwarding, so a missing
                ' reply is what detects the stale route.
                Dim hbDc = _heartbeatDataChannel
                If hbDc IsNot Nothing AndAlso hbDc.readyState = RTCDataChannelState.open Then
                    SendHeartbeatPing()
                    ' The timeout applies only after the peer has answered heartbeats and a reply
                    ' time exists; Date.MinValue means there is no baseline yet.
                    If _heartbeatPeerAlive AndAlso _lastHeartbeatRxUtc <> Date.MinValue Then
                        Const HeartbeatTimeoutSeconds As Integer = 12
                        ' With 4 s ticks, 12 s means about three ticks with no reply.
                        If (Date.UtcNow - _lastHeartbeatRxUtc).TotalSeconds >= HeartbeatTimeoutSeconds Then
                            RaiseEvent SessionStateChanged(
                                $"Heartbeat: no transport reply for ~{HeartbeatTimeoutSeconds}s while connected — renegotiating.")
                            ' Restamp before exiting so a following check does not time out at
                            ' once on the stale timestamp.
                            _lastHeartbeatRxUtc = Date.UtcNow
                            Me.RequestRenegotiationAsync("heartbeat-timeout")
                            Exit Do
                        End If
                    End If
                End If

                If Not _localIsHost Then
                    Dim nowAudioCount = Interlocked.Read(_receivedAudioFrameCount)
                    ' This per-tick baseline is separate from the fifth-tick one. A stall is
                    ' reported once until frames resume, and only after at least one frame has
                    ' ever arrived.
                    If nowAudioCount > audioSnapshot Then
                        audioSnapshot = nowAudioCount
                        audioStallNotified = False
                    ElseIf Not audioStallNotified AndAlso
                           _audioSession.IsRunning AndAlso
                           nowAudioCount > 0L Then
                        If _catDataChannel IsNot Nothing OrElse
                           _rigProxyDataChannel IsNot Nothing OrElse
                           _dl2ccDataChannel IsNot Nothing Then
                            audioStallNotified = True
                            RaiseEvent SessionStateChanged(
                                "Audio stall: no inbound audio frames for " &
                                "~4s while data channels are open — recovering.")
                            RaiseEvent AudioStallDetected()
                        End If
                    End If
                End If

                ' Every fifth tick is about 20 s, so three failed checks in a row take about 60 s
                ' of silence.
                If checks Mod 5 = 0 Then
                    ' Check whether any monitored channel is still alive.
                    Dim nowAudioCount As Long = Interlocked.Read(_receivedAudioFrameCount)
                    ' This compares against the count from the previous health check, five ticks
                    ' earlier.
                    Dim audioAlive As Boolean = nowAudioCount > _healthCheckAudioFrameSnapshot
                    _healthCheckAudioFrameSnapshot = nowAudioCount
                    ' A channel counts as alive here when its field is set, whatever its ready
                    ' state.
                    Dim catAlive As Boolean = _catDataChannel IsNot Nothing
                    Dim rigAlive As Boolean = _rigProxyDataChannel IsNot Nothing
                    Dim dcAlive As Boolean = _dl2ccDataChannel IsNot Nothing

                    Dim dataChannelAlive = catAlive OrElse rigAlive OrElse dcAlive

                    If audioAlive OrElse dataChannelAlive Then
                        ' At least one monitored channel showed life — reset streak.
                        If _healthCheckConsecutiveFailures > 0 Then
                            RaiseEvent SessionStateChanged(
                                $"Channel health recovered (audio={audioAlive}, cat={catAlive}, " &
                                $"rig={rigAlive}, dl2cc={dcAlive}).")
                        End If

                        _healthCheckConsecutiveFailures = 0
                    Else
                        ' Everything is dead. Count this as a failure.
                        _healthCheckConsecutiveFailures += 1

                        RaiseEvent SessionStateChanged(
                            $"Channel health check failed ({_healthCheckConsecutiveFailures}/{3}): " &
                            $"audio={audioAlive}, cat={catAlive}, rig={rigAlive}, dl2cc={dcAlive}.")

                        If _healthCheckConsecutiveFailures >= 3 Then
                            ' Threshold reached — all channels are dead. Request
                            ' renegotiation and stop this supervisor.
                            RaiseEvent SessionStateChanged(
                                "Channel health check threshold reached — all channels dead, " &
                                "triggering recovery.")
                            Me.RequestRenegotiationAsync("channel-health-failure")
                            Exit Do
                        End If
                    End If

                    ' Relay credential TTL approaching expiry: renegotiate so fresh
                    ' credentials are used before the relay allocation is closed.
                    If _isCurrentRouteRelay AndAlso
                       _turnCredentialTtlSeconds > 0 AndAlso
                       _turnCredentialsGeneratedUtc > Date.MinValue Then
                        ' For example, with a TTL of 3600 s and a fraction of 0.8, renewal fires
                        ' once the age reaches 2880 s. It is checked only on fifth ticks, so it
                        ' can be up to about 20 s late.
                        Dim ageSeconds = (Date.UtcNow - _turnCredentialsGeneratedUtc).TotalSeconds
                        Dim shouldRenewAt =
                            _turnCredentialTtlSeconds * BootstrapRefreshTtlFraction
                        If ageSeconds >= shouldRenewAt Then
                            RaiseEvent SessionStateChanged(
                                $"TURN credential approaching expiry " &
                                $"({CInt(ageSeconds)}s / " &
                                $"{_turnCredentialTtlSeconds}s TTL) — proactive renegotiation.")
                            Me.RequestRenegotiationAsync("turn-credential-refresh")
                            Exit Do
                        End If
                    End If
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Attempts a peer-connection rebuild without reconnecting the signaling
    ''' channel, so the client id stays stable.
    '''
    ''' <para>It re-sends a <c>join</c> over the open signaling connection. If
    ''' this side is not the offerer for the remote peer, it waits for the remote
    ''' side to offer. Otherwise it makes up to 5 attempts: each waits
    ''' <see cref="RelayHoldOffMs"/>, closes the current PeerConnection and tries
    ''' to send a fresh offer. After 5 failed attempts the session is reset to
    ''' waiting.</para>
    ''' </summary>
    Private Async Sub TryRecoverPeerConnectionAsync()
        If _isPeerRecoveryInProgress OrElse
           Not _isSignalingConnected OrElse
           _isOneToOneEstablished OrElse
           String.IsNullOrWhiteSpace(_remotePeerId) Then
            Return
        End If

        ' This guards against re-entry. Finally clears it on every exit, including the early
        ' return for the non-offering side.
        _isPeerRecoveryInProgress = True

        Try
            PrepareIceServers()

            ' Re-send a fresh join so peer presence stays valid
            ' while the media plane recovers.
            Try
                ' A failed join is ignored and recovery continues.
                Await _signaling.SendJoinAsync().ConfigureAwait(False)
            Catch
            End Try

            ' Only the side chosen as offerer sends offers; the other waits, so both sides never
            ' offer at once.
            If Not IsLocalOffererForPeer(_remotePeerId) Then
                RaiseEvent SessionStateChanged("Peer recovery: re-announced join, waiting for remote offerer.")
                Return
            End If

            For recoveryAttempt As Integer = 1 To 5
                Await Task.Delay(RelayHoldOffMs).ConfigureAwait(False)

                ' After each hold-off, lost signaling or an established connection ends recovery
                ' without resetting to waiting.
                If Not _isSignalingConnected OrElse
                   _isOneToOneEstablished OrElse
                   String.IsNullOrWhiteSpace(_remotePeerId) Then
                    Return
                End If

                ' Close first so the new offer is not made on the old PeerConnection.
                ClosePeerConnection()
                If Await TryInitiateOfferAsync($"recovery attempt {recoveryAttempt}").ConfigureAwait(False) Then
                    RaiseEvent SessionStateChanged($"Recovery offer sent (attempt {recoveryAttempt}).")
                    Return
                End If

                RaiseEvent SessionStateChanged($"Recovery offer failed (attempt {recoveryAttempt}/5).")
            Next

            RaiseEvent SessionStateChanged("Peer recovery exhausted.")
            ' This is reached only after all five attempts fail, at least five hold-off delays in
            ' total.
            ResetSessionToWaiting("recovery exhausted")
        Catch ex As Exception
            ' As an Async Sub, exceptions would not reach any caller, so they are reported as a
            ' state change instead.
            RaiseEvent SessionStateChanged("Peer recovery failed: " & ex.Message)
        Finally
            _isPeerRecoveryInProgress = False
        End Try
    End Sub

End Class
End Namespace
