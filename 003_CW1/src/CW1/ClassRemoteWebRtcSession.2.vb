' Creates and sends this session's WebRTC offer, using a busy flag and a start timestamp to guard
' the negotiation. CreateAndSendOfferAsync first ensures the local data channels exist. It then
' builds the offer, sets it as the local description and sends a filtered SDP with a sequence
' number through the signaling object. The flag and timestamp are shared state: each failure after
' they are set clears both. A background watcher also clears them after 25 seconds unless a newer
' offer has replaced the timestamp.
Imports CW1.REBCOMM.ClassGlobalObj2
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.WebSockets
Imports System.Threading.Channels
Imports Newtonsoft.Json.Linq

Namespace CW1
Partial Public Class ClassRemoteWebRtcSession
    Implements IAuxDevCommandSink

    ' ── Offer / ICE ────────────────────────────────────────────────────────────

    Private Async Function CreateAndSendOfferAsync() As Task(Of Boolean)
        If _peerConnection Is Nothing Then Return False
        ' Refuses to start while another offer is pending, so two offers never overlap.
        If _isNegotiating Then Return False

        ' Both are set before any await, so a concurrent caller already sees the flag, and the
        ' timestamp marks this attempt for the timeout watcher.
        _isNegotiating = True
        _negotiationStartedUtc = DateTime.UtcNow

        Try
            Await EnsureLocalCatDataChannelAsync().ConfigureAwait(False)
            Await EnsureLocalRigProxyDataChannelAsync().ConfigureAwait(False)
            Await EnsureLocalDL2CCDataChannelAsync().ConfigureAwait(False)
            Await EnsureLocalScopeSweepDataChannelAsync().ConfigureAwait(False)
            Await EnsureLocalHeartbeatDataChannelAsync().ConfigureAwait(False)

            'nAudio in new versions causes lock and delay. So we want to wait a bit to ensure that it is completed.
            Await Task.Delay(200).ConfigureAwait(False)

            Dim localDescription As SIPSorcery.Net.RTCSessionDescriptionInit

            ' Reads the field once into a local because it may have become Nothing during the
            ' awaits above.
            Dim pc = _peerConnection
            If pc Is Nothing Then
                _isNegotiating = False
                _negotiationStartedUtc = Nothing
                Return False
            End If

            ' The discovered candidate is captured before the offer is created and is later passed
            ' to FilterLocalSdp for the sent SDP.
            Dim discoveredCandidate = AddDiscoveredCandidateToLocalDescription(pc)
            Dim offerOptions As New SIPSorcery.Net.RTCOfferOptions()

            localDescription = pc.createOffer(offerOptions)


            ' An empty SDP counts as failure, and the state is reset so a later call can retry.
            If String.IsNullOrWhiteSpace(localDescription.sdp) Then
                _isNegotiating = False
                _negotiationStartedUtc = Nothing
                Return False
            End If

            Await pc.setLocalDescription(localDescription).ConfigureAwait(False)

            ' Include the relay-discovered server-reflexive candidate in the
            ' offer SDP.  SIPSorcery's setLocalDescription does not always
            ' add it as a candidate line (causes ICE STUN failure on some
            ' NAT types when ufrag/pwd changes without a candidate).
            Dim seq = NextSeq()
            Await _signaling.SendOfferAsync(
                ClassRemoteUdpIceDiscovery.FilterLocalSdp(localDescription.sdp, pc.GetRtpChannel().Candidates, discoveredCandidate),
                _sessionToken,
                seq).ConfigureAwait(False)
            RaiseEvent SessionStateChanged($"Offer sent (sq={seq}).")
            ' Not awaited; the watcher runs on its own while this method returns.
            MonitorNegotiationTimeoutAsync()

            Return True
        Catch ex As Exception
            _isNegotiating = False
            _negotiationStartedUtc = Nothing
            ' The state is reset first and the original exception then reaches the caller.
            Throw
        End Try
    End Function

    Private Async Sub MonitorNegotiationTimeoutAsync()
        Dim watchStartedUtc = _negotiationStartedUtc
        ' Nothing for a Date is MinValue, so a cleared timestamp means there is no negotiation to
        ' watch.
        If watchStartedUtc = DateTime.MinValue Then Return
        Await Task.Delay(25000).ConfigureAwait(False)

        ' If offer A started at T1 and offer B later set T2, A's watcher sees T2 ≠ T1 and leaves
        ' B's negotiation alone.
        If _negotiationStartedUtc <> watchStartedUtc Then Return
        If Not _isNegotiating Then Return

        RaiseEvent SessionStateChanged("Negotiation timeout (no answer within 25s) — resetting.")
        _isNegotiating = False
        _negotiationStartedUtc = Nothing
    End Sub

    Private Async Function EnsureLocalRigProxyDataChannelAsync() As Task
        ' Returns early when there is no peer connection or the channel field is already set, so
        ' repeated offers don't open a second channel with this label.
        If _peerConnection Is Nothing OrElse _rigProxyDataChannel IsNot Nothing Then Return

        Try
            ' Ordered delivery keeps messages in the order they were sent.
            Dim init = New SIPSorcery.Net.RTCDataChannelInit() With {
                .ordered = True
            }

            Dim dc As SIPSorcery.Net.RTCDataChannel
            dc = Await _peerConnection.createDataChannel(RigProxyDataChannelLabel, init).ConfigureAwait(False)

            ConfigureRigProxyDataChannel(dc)
        Catch
            ' Non-fatal.
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the rig proxy channel, for the CAT label; failures are ignored.
    ''' </summary>
    Private Async Function EnsureLocalCatDataChannelAsync() As Task
        If _peerConnection Is Nothing OrElse _catDataChannel IsNot Nothing Then Return

        Try
            Dim init = New SIPSorcery.Net.RTCDataChannelInit() With {
                .ordered = True
            }

            Dim dc As SIPSorcery.Net.RTCDataChannel
            dc = Await _peerConnection.createDataChannel(CatDataChannelLabel, init).ConfigureAwait(False)

            ConfigureCatDataChannel(dc)
        Catch
            ' Non-fatal.
        End Try
    End Function

    ''' <summary>
    ''' Same pattern for the DL2CC label; a creation error leaves the field unset, so a later offer
    ''' tries again.
    ''' </summary>
    Private Async Function EnsureLocalDL2CCDataChannelAsync() As Task
        If _peerConnection Is Nothing OrElse _dl2ccDataChannel IsNot Nothing Then Return

        Try
            Dim init = New SIPSorcery.Net.RTCDataChannelInit() With {
                .ordered = True
            }

            Dim dc As SIPSorcery.Net.RTCDataChannel
            dc = Await _peerConnection.createDataChannel(DL2CCDataChannelLabel, init).ConfigureAwait(False)

            ConfigureDL2CCDataChannel(dc)
        Catch
            ' Non-fatal.
        End Try
    End Function

End Class
End Namespace
