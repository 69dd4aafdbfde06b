' Runs the connect path for a remote WebRTC session and keeps it alive with a periodic beacon
' loop. ConnectAsync resets all per-link state, increments the beacon generation, connects
' signaling, sends Join, a beacon and (for guests) a connection request, then starts
' RunBeaconLoopAsync with the new generation. Each loop pass waits, checks how long the remote
' side has been silent, refreshes bootstrap ICE servers, makes sure the host's guest channel
' exists and sends a beacon. A loop stops by itself once signaling drops or a newer connect has
' moved _beaconGeneration past its own generation. RebuildHostPresenceAsync restarts host presence
' independently of that loop.
Imports System.Net.WebSockets
Imports System.Text.Json
Imports System.Threading
Imports System.Threading.Channels
Imports SIPSorceryMedia.Abstractions
Imports NAudio.Wave

Namespace CW1
Partial Public Class ClassRemoteWebRtcSession
    Implements IAuxDevCommandSink

#Region "Host presence rebuild"

    ''' <summary>
    ''' Stops both presence publishers, then restarts only host presence and its mirror, and only
    ''' while hosting with signaling up. Failures are reported through SessionStateChanged instead
    ''' of being thrown.
    ''' </summary>
    Private Async Function RebuildHostPresenceAsync() As Task
        Try
            If _presencePublisher IsNot Nothing Then Await _presencePublisher.StopAsync().ConfigureAwait(False)
            If _guestPresencePublisher IsNot Nothing Then Await _guestPresencePublisher.StopAsync().ConfigureAwait(False)
            If _localIsHost AndAlso _isSignalingConnected Then
                StartPresence("host")
                PublishMirrorPresence()
            End If
        Catch ex As Exception
            RaiseEvent SessionStateChanged("Host presence rebuild failed: " & ex.Message)
        End Try
    End Function

#End Region

#Region "Public entrypoints"

    'Full connection pipeline: connect Supabase websocket, create/join channel, send Join and ConnReq, then spawn beacon loop
    Public Async Function ConnectAsync(channelName As String) As Task(Of Boolean)
        Try
            If _localIsHost Then
                ' The ownership check runs before any state is reset, so a blocked host returns
                ' False with its existing session fields untouched.
                If Not TryAcquireHostOwnership(channelName) Then
                    RaiseEvent SessionStateChanged("Host start blocked: another DTM process already owns this station channel.")
                    RaiseEvent SignalingStatusChanged(False, "Another host instance is already active for this station.")
                    Return False
                End If
            Else
                ' A guest connect gives up any host ownership left over from an earlier host role.
                ReleaseHostOwnership()
            End If

            'Beacon gen bump first so any in-flight task from the previous link aborts itself on its next generation check
            _beaconGeneration += 1
            ' Captured value for this connect's loop. For example, if the previous connect ran at
            ' generation 3, this one runs at 4 and the old loop exits at its next generation
            ' check.
            Dim spawnGeneration As Integer = _beaconGeneration

            ' The watchdogs and the old peer connection are torn down before the peer identifiers
            ' and tokens below are cleared.
            CancelConnReqWatchdog()
            CancelConnAcceptAckWatchdog()
            ClosePeerConnection()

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
            _isNegotiating = False
            _lastConnReqSentUtc = DateTime.MinValue
            _negotiationStartedUtc = DateTime.MinValue
            _isPeerRecoveryInProgress = False
            _consecutiveConnectFailures = 0

            'Reset beacon state for fresh connect - must be set before beacon loop is (re)started below
            _lastRemoteBeaconUtc = DateTime.MinValue
            SyncLock _trickledCandidatesLock
                _trickledLocalCandidates.Clear()
                _trickledRemoteCandidates.Clear()
            End SyncLock

            ClassBackendProfileProvider.InvalidateCache()
            _backendProfile = ClassBackendProfileProvider.GetEffectiveProfile()
            ' The fetch time is stamped only when the profile came from bootstrap; otherwise it
            ' stays at MinValue.
            _bootstrapProfileFetchedUtc = If(_backendProfile IsNot Nothing AndAlso _backendProfile.FromBootstrap, DateTime.UtcNow, DateTime.MinValue)
            _lastBootstrapRefreshAttemptUtc = DateTime.MinValue

            ' Runs after the backend profile has been reloaded above.
            PrepareIceServers()

            StartCryptoPreflightOnce()

            RaiseEvent SessionStateChanged("Connecting signaling...")
            ' Only a host passes its guest channel name; guests pass an empty string.
            Dim guestArg = If(_localIsHost, _guestChannelName, "")
            Dim ok As Boolean = Await _signaling.ConnectAsync(channelName, _localPeerId, guestArg).ConfigureAwait(False)

            If ok Then
                _isSignalingConnected = True
                If _localIsHost Then StartPresence("host")
                Await _signaling.SendJoinAsync().ConfigureAwait(False)
                ' Sends one beacon right away instead of waiting for the first loop delay.
                SendBeaconNowAsync()
                If Not _localIsHost Then
                    ' The send time is stamped and the watchdog armed before the request goes out,
                    ' so a slow or failed send is still covered by the watchdog.
                    _lastConnReqSentUtc = DateTime.UtcNow
                    ArmConnReqWatchdog()
                    Await _signaling.SendConnReqAsync(BuildConnReqPayload()).ConfigureAwait(False)
                End If
                ' Not awaited; the loop keeps this connect's generation, and the increment
                ' above makes older loops exit.
                Task.Run(Function() RunBeaconLoopAsync(spawnGeneration))
            Else
                ' On a failed connect the host releases ownership so a later attempt can claim the
                ' channel again.
                If _localIsHost Then ReleaseHostOwnership()
            End If
            Return ok

        Catch ex As Exception
            'SessionStateChanged and SignalingStatusChanged event bubbling has had issues to reach the UI.
            'Therefore write error to string to bubble up one layer and if this works then suspicion about the event bubbling was false.
            Dim stackStr = If(ex.StackTrace, "").Replace(Environment.NewLine, " | ")
            ' Logs the exception type and message, then the stack flattened onto one line.
            RaiseEvent SessionStateChanged($"ConnectAsync threw {ex.GetType().FullName}: {ex.Message}")
            If stackStr.Length > 0 Then RaiseEvent SessionStateChanged($"Stack: {stackStr}")
            Dim inner = ex.InnerException
            Dim innerIndex As Integer = 0
            ' Walks at most five inner exceptions, numbered Inner[0] to Inner[4].
            Do While inner IsNot Nothing AndAlso innerIndex < 5
                RaiseEvent SessionStateChanged($"Inner[{innerIndex}] {inner.GetType().FullName}: {inner.Message}")
                inner = inner.InnerException : innerIndex += 1
            Loop
            If _localIsHost Then ReleaseHostOwnership()
            Return False
        End Try
    End Function

#End Region


#Region "Beacon loop"

    Private Async Function CheckRemoteBeaconTimeoutAsync(generation As Integer) As Task
        ' A zero timeout means a busy gate makes this tick skip the check instead of queueing. The
        ' early return sits outside the Try, so Release runs only after a successful acquire.
        Dim acquired As Boolean = Await _signalingGate.WaitAsync(0).ConfigureAwait(False)
        If Not acquired Then Return

        Try
            ' The generation is checked again here because the loop has awaited since its own
            ' check.
            If _isDisconnecting OrElse Not _isSignalingConnected OrElse generation <> _beaconGeneration Then Return
            If Not _isOneToOneEstablished OrElse _lastRemoteBeaconUtc = DateTime.MinValue Then Return

            Dim silenceMs = (DateTime.UtcNow - _lastRemoteBeaconUtc).TotalMilliseconds
            ' Silence is measured from the last remote beacon received. For example, with the last
            ' beacon at t=0, a check at t=20s returns, while a check at t=35s gets 35000 ≥ 25000
            ' and goes on.
            If silenceMs < 25000 Then Return

            'Beacon timeout: tear down stale session without cancelling the beacon loop
            If IsPeerTransportDemonstrablyAlive() Then
                'Signaling backend has a more aggressive default disconnect timout than Supabase
                'A backend outage must not hard reset an alive OpenShack session in the background
                If _beaconSilenceHeldSinceUtc = DateTime.MinValue Then
                    ' Only the first detection is stamped and logged, so repeated checks during
                    ' the same outage do not flood the log.
                    _beaconSilenceHeldSinceUtc = DateTime.UtcNow
                    RaiseEvent SessionStateChanged($"Beacon silent for {silenceMs:F0}ms but the peer still answers the transport heartbeat — " &
                                                   "signaling backend outage suspected, keeping the session.")
                End If
                Return
            End If

            RaiseEvent SessionStateChanged($"Beacon timeout ({silenceMs:F0}ms silence) — tearing down stale session.")
            ' The generation is not changed here, so this beacon loop keeps running after the
            ' reset.
            ResetSessionToWaiting($"remote beacon timeout ({silenceMs:F0}ms silence)")
        Finally
            _signalingGate.Release()
        End Try
    End Function

    Private Async Function RunBeaconLoopAsync(generation As Integer) As Task
        Try
            RaiseEvent SessionStateChanged($"Beacon loop started (gen={generation}).")
            Do While _isSignalingConnected AndAlso generation = _beaconGeneration
                ' Waits 15 s between beacons once one-to-one is established, and ConnReqThrottleMs
                ' while it is not.
                Await Task.Delay(If(_isOneToOneEstablished, 15000, ConnReqThrottleMs)).ConfigureAwait(False)
                If Not _isSignalingConnected OrElse generation <> _beaconGeneration Then Exit Do

                Await CheckRemoteBeaconTimeoutAsync(generation).ConfigureAwait(False)

                ' Re-checked after the timeout check, since that await or the reset inside it may
                ' have changed the link.
                If Not _isSignalingConnected OrElse generation <> _beaconGeneration Then Exit Do
                MaybeRefreshBootstrapIceServers()
                ' A host re-ensures its guest channel on every pass.
                If _localIsHost Then Await _signaling.EnsureGuestChannelAsync().ConfigureAwait(False)
                Dim beaconJson As String = BuildBeaconJson()
                Await _signaling.SendBeaconAsync(beaconJson).ConfigureAwait(False)
            Loop
            ' Logs this loop's generation next to the current one and the signaling flag, which
            ' shows why the loop ended.
            RaiseEvent SessionStateChanged($"Beacon loop exited (gen={generation} cur={_beaconGeneration} sig={_isSignalingConnected}).")
        Catch ex As Exception
            ' Any exception ends this loop; a new loop only starts with the next ConnectAsync.
            RaiseEvent SessionStateChanged("Beacon loop crashed: " & ex.Message)
        End Try
    End Function

#End Region


End Class
End Namespace
