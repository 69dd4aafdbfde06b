Imports System.Net
Imports System.Threading
Imports SIPSorcery.Net

Namespace CW1
    Partial Public Class ClassRemoteWebRtcSession
        Implements IAuxDevCommandSink

        Partial Friend NotInheritable Class ConnectContext

            ''' <summary>
            ''' Per-slot timer that runs after an answer. It either re-arms itself with Attempts + 1
            ''' or releases the slot, so at most one pending instance per arm chain reaches the
            ''' final reset.
            ''' </summary>
            Friend Async Function StartFreshOfferWatchdog() As Task
                Try
                    Await Task.Delay(15000, CancelToken).ConfigureAwait(False)
                Catch ex As TaskCanceledException
                    ' Expected on CancelFreshOfferWatchdog — silent.
                    Return
                End Try

                ' Adaptive re-arm: if the offerer is demonstrably still alive
                ' (a fresh inbound offer arrived after the watchdog was armed),
                ' don't tear down — re-arm the watchdog, bounded per slot so a
                ' true zombie still gets cleaned up eventually.
                If CancelToken.IsCancellationRequested _
                   OrElse Session._isDisconnecting _
                   OrElse Session._isOneToOneEstablished _
                   OrElse Not String.Equals(Session._sessionToken, SessionId, StringComparison.OrdinalIgnoreCase) _
                   OrElse Not String.Equals(Session._activePeerId, ChannelName, StringComparison.OrdinalIgnoreCase) Then
                    ' Leave without resetting when the watchdog no longer owns the session. That
                    ' covers a cancelled token, a teardown already running, an established
                    ' connection, or a session token or active peer that changed since arming.
                    ' Resetting here would release a slot that now belongs to someone else.
                    Exit Function
                End If

                Dim perSlotOfferWasUpdatedSinceArm As Boolean =
                    Session._lastInboundOfferUtc > CreatedAt
                ' Re-arm only while the partner keeps sending offers after this watchdog was
                ' armed, and only below 12 attempts. If the first arm passes Attempts = 0, a live
                ' re-offering peer can hold the slot for 13 windows of 15 s, about 195 s, before
                ' it is released.
                If perSlotOfferWasUpdatedSinceArm AndAlso Attempts < 12 Then
                    Session.SessionStateChangedEvent?.Invoke(String.Format("Fresh-offer watchdog: peer still re-offering (re-arm {0}/{1}) — keeping session, awaiting transport recovery.", Attempts + 1, 12))
                    Session.ArmFreshOfferWatchdog(Label, Attempts + 1)
                    Exit Function
                End If

                ' The logged duration must stay in step with the delay above.
                Session.SessionStateChangedEvent?.Invoke(String.Format("Fresh-offer watchdog expired after {0}ms — peer presumed gone, releasing slot.", 15000))
                Session.ResetSessionToWaiting("answerer fresh-offer timeout")
            End Function

        End Class

        ''' <summary>
        ''' Binds each handler set to one RTCPeerConnection, so events from a replaced connection
        ''' can be told apart from the active one.
        ''' </summary>
        Friend NotInheritable Class PeerConnectionEventRelay

            Public PeerConnection As RTCPeerConnection

            ' Reception-side loss estimator for the Played path, fed per-packet
            ' sequence numbers and the remote side's RTCP Receiver Reports.
            Public AudioLossStats As ClassRemoteAudioLossStats

            Public Session As ClassRemoteWebRtcSession

            Public Sub New()
            End Sub

            Friend Sub OnPeerConnectionStateChanged(state As RTCPeerConnectionState)
                Session.SessionStateChangedEvent?.Invoke($"Peer state: {state}")
                Session.PeerConnectionStatusChangedEvent?.Invoke(state.ToString())
                If state = RTCPeerConnectionState.connected Then
                    Session._isOneToOneEstablished = True
                    Session.CancelConnAcceptAckWatchdog()
                    ' Connection reached — reset the reconnect loop guard so a stale
                    ' True cannot block the next recovery attempt.
                    Session._isPeerRecoveryInProgress = False
                    ' Zeroed on every successful connect, so only back-to-back failures
                    ' accumulate.
                    Session._consecutiveConnectFailures = 0
                    ' The PC is connected, so the offer attempt completed; the
                    ' per-slot fresh-offer watchdog is no longer needed.
                    Session.CancelFreshOfferWatchdog()
                    ' Presence is only meaningful for guests (listeners advertising
                    ' to hosts); host-side PCs intentionally skip it.
                    If Not Session._localIsHost Then
                        Session.StartPresence("operating")
                    End If
                    Session.UpdateRouteStatusFromIceState(RTCIceConnectionState.connected)
                    ' Push an immediate beacon so the partner sees the new route
                    ' classification right away.
                    Try
                        ' Not awaited. The Try only catches exceptions thrown before the call
                        ' returns, not faults inside the returned task.
                        Session.SendBeaconNowAsync()
                    Catch
                    End Try
                    ' Reset mid-call heartbeat probe tracking and the audio frame
                    ' counters for the new (or recovered) connection so stale failure
                    ' counts from the previous PC don't cause a false-positive disconnect.
                    Session._healthCheckConsecutiveFailures = 0
                    Session._healthCheckAudioStallCount = 0
                    Session._receivedAudioFrameCount = 0
                    Session._healthCheckAudioFrameSnapshot = 0
                    ' Reset the Opus TX failure counters and the diag timestamp so the
                    ' new PC's counters start from zero.
                    SyncLock Session._opusEncodeLock
                        ' Reset under the encode lock so the audio send path never sees a
                        ' half-reset set of counters.
                        Session._opusSendFailStreak = 0
                        Session._opusEncodeEmptyStreak = 0
                        Session._opusSendFailTotal = 0
                        Session._opusEncodeEmptyTotal = 0
                        Session._lastOpusSendDiagUtc = DateTime.MinValue
                    End SyncLock
                    ' Reset the application-level heartbeat state for the new PC so
                    ' a stale state from the previous PC doesn't carry over.
                    Session._heartbeatPeerAlive = False
                    ' MinValue marks "no heartbeat seen yet" on the new connection, rather than an
                    ' age carried over from the old one.
                    Session._lastHeartbeatRxUtc = DateTime.MinValue
                    Session._lastHeartbeatMessageUtc = DateTime.MinValue
                    ' Kick the session supervisor so the heartbeat channel and the
                    ' first disconnect-detection tick start right away.
                    Session.RunSessionSupervisorTickAsync(Interlocked.Increment(Session._healthCheckGeneration))
                ElseIf state = RTCPeerConnectionState.failed Then
                    ' Only renegotiate when this PC is still the active one; a stale
                    ' failed event from an already-replaced PC is discarded.
                    If PeerConnection Is Session._peerConnection Then
                        Session.RequestRenegotiationAsync("pc-failed")
                    End If
                ElseIf state = RTCPeerConnectionState.closed Then
                    If PeerConnection Is Session._peerConnection Then
                        ' Clear the established flag before renegotiating, so the fresh-offer
                        ' watchdog and other checks treat the session as not connected.
                        Session._isOneToOneEstablished = False
                        Session.RequestRenegotiationAsync("pc-closed-remote")
                    End If
                ElseIf state = RTCPeerConnectionState.disconnected Then
                    ' Disconnected is not acted on at once; the grace-period handler decides
                    ' whether it recovers on its own.
                    Session.HandleDisconnectedWithGracePeriodAsync()
                End If
            End Sub

            Friend Sub OnIceConnectionStateChanged(state As RTCIceConnectionState)
                Session.SessionStateChangedEvent?.Invoke($"ICE state: {state}")
                Session.IceStateChangedEvent?.Invoke(state.ToString())
                Session.UpdateRouteStatusFromIceState(state)
                If state = RTCIceConnectionState.checking Then
                    ' Only the checking state starts the timeout monitor; later states are
                    ' expected to end it.
                    Session.MonitorIceCheckingTimeoutAsync()
                ElseIf state = RTCIceConnectionState.connected Then
                    ' Log what the local ICE agent gathered for this connection.
                    Try
                        ' Diagnostic only; a failure here must not disturb the state change.
                        Session.DumpGatheredCandidates(PeerConnection)
                    Catch
                    End Try
                End If
            End Sub

            Friend Sub OnIceCandidate(candidate As RTCIceCandidate)
                Session.PeerConnection_OnIceCandidate(PeerConnection, candidate)
            End Sub

            ' Drive the Played-path loss estimator off the inbound audio RTP
            ' plane: OnPacketReceived records the arriving sequence number, and
            ' OnRemoteReceptionReport seeds the remote-loss baseline from the
            ' partner's RTCP Receiver Reports.
            Friend Sub OnRtpPacketReceived(remoteEndPoint As IPEndPoint,
                                           mediaType As SDPMediaTypesEnum,
                                           rtpPacket As RTPPacket)
                ' Only audio feeds the loss estimator. Other media types and null packets are
                ' ignored.
                If mediaType = SDPMediaTypesEnum.audio AndAlso rtpPacket IsNot Nothing Then
                    AudioLossStats.OnPacketReceived(rtpPacket.Header.SequenceNumber)
                End If
            End Sub

            Friend Sub OnRtcpReportReceived(remoteEndPoint As IPEndPoint,
                                            mediaType As SDPMediaTypesEnum,
                                            report As RTCPCompoundPacket)
                ' Exceptions are swallowed so a malformed report cannot escape into the RTP
                ' transport's event thread.
                Try
                    If report Is Nothing Then Return
                    ' Prefer Receiver Report blocks, and fall back to the blocks carried in a
                    ' Sender Report, since a partner that also sends reports its reception there.
                    Dim receptionReports = report.ReceiverReport?.ReceptionReports
                    If receptionReports Is Nothing Then
                        receptionReports = report.SenderReport?.ReceptionReports
                    End If
                    ' Only the first block is used. FractionLost is loss out of 256, so 64 means
                    ' 25 %.
                    If receptionReports Is Nothing OrElse receptionReports.Count = 0 Then Return
                    ' Seed the baseline from the first reception-report block: its
                    ' fraction-lost byte and extended highest sequence number.
                    AudioLossStats.OnRemoteReceptionReport(receptionReports(0).FractionLost,
                                                           receptionReports(0).ExtendedHighestSequenceNumber)
                Catch
                End Try
            End Sub
        End Class

        Friend NotInheritable Class IceCandidateMatcher

            Public ReferenceCandidate As RTCIceCandidate

            Public Sub New()
            End Sub

            Friend Function Matches(ByVal c As RTCIceCandidate) As Boolean
                ' An equivalent candidate still does not match when it is stream-reflexive.
                Return Not ClassRemoteUdpIceDiscovery.IsStreamReflexive(c) AndAlso c.IsEquivalent(ReferenceCandidate)
            End Function
        End Class

        Friend NotInheritable Class BootstrapCredentialRefresher

            Public AgeSeconds As Double

            Public Session As ClassRemoteWebRtcSession

            Public Sub New()
            End Sub

            ''' <summary>
            ''' Rebuilds ICE servers from a freshly fetched profile. Any failure keeps the current
            ''' servers, and the next aging check retries.
            ''' </summary>
            Friend Sub RefreshBootstrapIceServers()
                Try
                    Session.SessionStateChangedEvent?.Invoke($"Bootstrap credentials aging ({CInt(AgeSeconds)}s / {Session._turnCredentialTtlSeconds}s TTL) — refreshing ICE servers.")
                    ' Drop the cached profile first, otherwise GetEffectiveProfile could return
                    ' the same aging credentials.
                    ClassBackendProfileProvider.InvalidateCache()
                    Dim freshProfile As ClassBackendProfileProvider.ClassBackendProfile = ClassBackendProfileProvider.GetEffectiveProfile()
                    ' Adopt the profile only if it came from bootstrap and carries at least one
                    ' ICE server. A reachable backend that returns an empty list is treated as a
                    ' failure.
                    If freshProfile IsNot Nothing AndAlso
                       freshProfile.FromBootstrap AndAlso
                       freshProfile.PreparedIceServers IsNot Nothing AndAlso
                       freshProfile.PreparedIceServers.Count > 0 Then
                        Session._backendProfile = freshProfile
                        ' The fetch time moves only on success, so after a failure the credentials
                        ' still count as aging and the refresh is tried again.
                        Session._bootstrapProfileFetchedUtc = DateTime.UtcNow
                        Session.PrepareIceServers()
                        Session.SessionStateChangedEvent?.Invoke($"Bootstrap ICE servers refreshed ({freshProfile.PreparedIceServers.Count} entries, region={If(freshProfile.ResolvedRegion, "")}).")
                    Else
                        Session.SessionStateChangedEvent?.Invoke("Bootstrap refresh failed — edge function unreachable or returned no ICE servers; will retry.")
                    End If
                Catch ex As Exception
                    Session.SessionStateChangedEvent?.Invoke("Bootstrap refresh error: " & ex.Message)
                Finally
                    ' Cleared on every path, including exceptions, so one failed refresh never
                    ' blocks later ones.
                    Interlocked.Exchange(Session._bootstrapRefreshInProgress, 0)
                End Try
            End Sub

        End Class

        Public Delegate Sub AudioDeviceLostEventHandler(direction As String, deviceName As String, reason As String)
        Public Delegate Sub AudioStallDetectedEventHandler()
        Public Delegate Sub AuxDevMessageReceivedEventHandler(message As ClassRemoteSignalingMessage)
        Public Delegate Sub CatDataReceivedEventHandler(data As Byte())
        Public Delegate Sub ClientSessionAcceptedEventHandler(peerId As String)
        Public Delegate Sub DL2CCDataReceivedEventHandler(data As Byte())
        Public Delegate Sub DiagnosticLoggedEventHandler(source As String, text As String)
        Public Delegate Sub HostNoResponseDetectedEventHandler()
        Public Delegate Sub IceServersPreparedEventHandler(servers As List(Of ClassRemoteIceServer))
        Public Delegate Sub IceStateChangedEventHandler(stateText As String)
        Public Delegate Sub InboundAudioReceivedEventHandler(pcm16 As Byte(), validByteCount As Integer, sampleRate As Integer, channels As Integer)
        Public Delegate Sub OutboundAudioTappedEventHandler(pcm16 As Byte(), sampleRate As Integer, channels As Integer)
        Public Delegate Sub PartnerLogsReceivedEventHandler(zipBytes As Byte(), fileName As String)
        Public Delegate Sub PartnerLogsRequestedEventHandler()
        Public Delegate Sub PeerBeaconReceivedEventHandler(peerLastSeenUtc As DateTime, remoteServiceFlags As String, remoteOfferedServices As String)
        Public Delegate Sub PeerClientInfoReceivedEventHandler(clientApp As String, clientVersion As String)
        Public Delegate Sub PeerConnectionEstablishFailedEventHandler(forceP2pWasEnabled As Boolean)
        Public Delegate Sub PeerConnectionStatusChangedEventHandler(stateText As String)
        Public Delegate Sub PeerIdentityReceivedEventHandler(remoteCallsign As String, remoteNote As String)
        Public Delegate Sub PeerJoinedEventHandler(peerId As String)
        Public Delegate Sub PeerLeftEventHandler(peerId As String)
        Public Delegate Sub PeerListenInfoReceivedEventHandler(remoteListenUrl As String)
        Public Delegate Sub PeerNetworkBoxInfoReceivedEventHandler(networkBoxInfoJson As String)
        Public Delegate Sub RemoteAudioModeStatusChangedEventHandler(statusText As String)
        Public Delegate Sub RemoteOpusPresetStatusChangedEventHandler(statusText As String)
        Public Delegate Sub RemoteSessionRejectedEventHandler(reason As String, occupantCallsign As String, occupantNote As String)
        Public Delegate Sub RigProxyDataReceivedEventHandler(data As Byte())
        Public Delegate Sub RouteStatusChangedEventHandler(routeText As String)
        Public Delegate Sub ScopeSweepChannelOpenedEventHandler()
        Public Delegate Sub ScopeSweepDataReceivedEventHandler(data As Byte())
        Public Delegate Sub ServiceControlReceivedEventHandler(serviceCommand As String)
        Public Delegate Sub SessionStateChangedEventHandler(statusText As String)
        Public Delegate Sub SessionTakeoverAppliedEventHandler(previousSessionToken As String, newSessionToken As String)
        Public Delegate Sub SignalingStatusChangedEventHandler(isConnected As Boolean, statusText As String)
        Public Delegate Sub WaterfallAnnouncementReceivedEventHandler(message As ClassRemoteSignalingMessage)

    End Class
End Namespace
