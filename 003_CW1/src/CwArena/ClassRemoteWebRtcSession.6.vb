Imports NAudio.Wave
Imports SIPSorcery.Net
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace CW1
Partial Public Class ClassRemoteWebRtcSession
    Implements IAuxDevCommandSink

    Private Async Function SendLogsBundleCoreAsync(zipBytes As Byte(), fileName As String) As Task
        If zipBytes Is Nothing OrElse zipBytes.Length = 0 Then
            RaiseEvent SessionStateChanged("Log bundle empty — nothing to send.")
            Return
        End If
        If _peerConnection Is Nothing Then
            RaiseEvent SessionStateChanged("Cannot send logs — no peer connection.")
            Return
        End If

        Try
            ' 1. Ensure a data channel that is open.
            If _logsDataChannel IsNot Nothing AndAlso _logsDataChannel.readyState <> RTCDataChannelState.open Then
                CloseLogsDataChannel()
            End If

            If _logsDataChannel Is Nothing Then
                Dim dcInit As New RTCDataChannelInit With {.ordered = True}
                Dim dc = Await _peerConnection.createDataChannel(LogsDataChannelLabel, dcInit).ConfigureAwait(False)
                ConfigureLogsDataChannel(dc)
            End If

            Dim waited = 0
            ' Polls every 50 ms for up to 8000 ms; a channel that closes meanwhile still waits out
            ' the full window before failing.
            While _logsDataChannel IsNot Nothing AndAlso
                  _logsDataChannel.readyState <> RTCDataChannelState.open AndAlso waited < 8000
                Await Task.Delay(50).ConfigureAwait(False)
                waited += 50
            End While

            If _logsDataChannel Is Nothing OrElse _logsDataChannel.readyState <> RTCDataChannelState.open Then
                RaiseEvent SessionStateChanged("Log channel did not open — transfer aborted.")
                CloseLogsDataChannel()
                Return
            End If

            ' Integer division, so bundles under 1024 bytes report 0 KB.
            RaiseEvent SessionStateChanged($"Sending log bundle '{fileName}' ({zipBytes.Length \ 1024} KB)…")

            ' 2. Header
            _logsDataChannel.send(ClassLogBundleTransfer.BuildHeaderFrame(fileName, zipBytes.Length))

            ' 3. Stream chunks via the send buffer with flow control. Buffered
            '    bytes beyond LogBundleMaxQueuedBytes throttle the pump; a stall
            '    deadline aborts the transfer if the link makes no progress for
            '    LogBundleStallTimeoutMs so it can never hang.
            Dim offset = 0
            Dim chunkIndex = 0
            While offset < zipBytes.Length
                If _logsDataChannel Is Nothing OrElse _logsDataChannel.readyState <> RTCDataChannelState.open Then
                    RaiseEvent SessionStateChanged("Log channel closed mid-transfer — aborted.")
                    CloseLogsDataChannel()
                    Return
                End If
                Dim waitedMs = 0
                ' The stall deadline restarts for every chunk and counts only time spent with the
                ' send buffer above LogBundleMaxQueuedBytes, so a slow link that keeps draining
                ' never trips it.
                Do While _logsDataChannel IsNot Nothing AndAlso
                          _logsDataChannel.readyState = RTCDataChannelState.open AndAlso
                          _logsDataChannel.bufferedAmount > LogBundleMaxQueuedBytes
                    Await Task.Delay(15).ConfigureAwait(False)
                    waitedMs += 15
                    If waitedMs >= LogBundleStallTimeoutMs Then
                        RaiseEvent SessionStateChanged("Log bundle: the link took no data for 30 s — transfer aborted.")
                        CloseLogsDataChannel()
                        Return
                    End If
                Loop
                ' If the channel closed during the wait, nothing is sent and the check at the top
                ' of the loop reports the abort.
                If _logsDataChannel IsNot Nothing AndAlso _logsDataChannel.readyState = RTCDataChannelState.open Then
                    ' Frames carry at most 16384 bytes: a 40000-byte bundle goes out as 16384,
                    ' 16384 and 7232, three chunks.
                    Dim n = Math.Min(16384, zipBytes.Length - offset)
                    _logsDataChannel.send(ClassLogBundleTransfer.BuildChunkFrame(zipBytes, offset, n))
                    offset += n
                    chunkIndex += 1
                End If
            End While

            ' 4. End frame
            _logsDataChannel.send(ClassLogBundleTransfer.BuildEndFrame())

            RaiseEvent SessionStateChanged("Log bundle sent.")
        Catch ex As Exception
            RaiseEvent SessionStateChanged("Log bundle send failed: " & ex.Message)
        End Try

        ' Give the final frames a moment to drain before tearing down the channel.
        Try
            ' Reached only after success or an exception; the early aborts above have already
            ' closed the channel and returned.
            Await Task.Delay(1500).ConfigureAwait(False)
        Catch
        End Try
        CloseLogsDataChannel()
    End Function

    ' Drains _pendingRigPayloads into the rigProxy data channel. Awaits
    ' Task.Yield between sends so the pump is genuinely asynchronous.
    Private Async Sub FlushPendingRigPayloadsAsync()
        ' Async Sub has no Task for a caller to observe, so any failure ends here silently.
        Try
            If _rigProxyDataChannel Is Nothing Then Return
            Dim batch As New List(Of Byte())
            ' The queue is emptied under the lock and sent outside it, so producers are never
            ' blocked by send calls.
            SyncLock _pendingRigPayloadsSync
                While _pendingRigPayloads.Count > 0
                    batch.Add(_pendingRigPayloads.Dequeue())
                End While
            End SyncLock
            For Each payload In batch
                If payload Is Nothing OrElse payload.Length = 0 Then Continue For
                ' Payloads already taken from the queue are not put back; the rest of the batch is
                ' dropped.
                If _rigProxyDataChannel Is Nothing Then Exit For
                _rigProxyDataChannel.send(payload)
                Await Task.Yield()
            Next
        Catch
        End Try
    End Sub

    ' ── ICE "stuck in new" watchdog (one-to-one) ──
    '
    ' It fires ONLY when ICE state is still "new" after 15 s, and then
    ' requests a renegotiation. Self-checks the peer connection reference
    ' and connection established state, so a firing from an already-torn-down
    ' generation is a harmless no-op.
    Private Async Sub MonitorIceNeverCheckingAsync(pc As RTCPeerConnection)
        Await Task.Delay(15000).ConfigureAwait(False)
        ' A newer peer connection replaced this one, so this generation's watchdog does nothing.
        If _peerConnection IsNot pc Then Return
        If _isOneToOneEstablished Then Return
        If pc.iceConnectionState = RTCIceConnectionState.[new] Then
            RaiseEvent SessionStateChanged("ICE stuck in 'new' for 15s — triggering renegotiation.")
            RaiseEvent SessionStateChanged(DescribeStuckIceState(pc))
            RequestRenegotiationAsync("ice-stuck-new")
        End If
    End Sub

    ' Reports when ICE is still "checking" after the timeout, noting any missing
    ' relay candidates.
    Private Async Sub MonitorIceCheckingTimeoutAsync()
        ' Captured before the delay so a replaced connection can be detected afterwards.
        Dim pc = _peerConnection
        If pc Is Nothing Then Return
        Await Task.Delay(LogBundleStallTimeoutMs).ConfigureAwait(False)
        If Not Object.ReferenceEquals(_peerConnection, pc) OrElse _isOneToOneEstablished Then Return

        If pc.iceConnectionState = RTCIceConnectionState.checking Then
            Dim hasLocalRelay = If(_localRelayCandidateSeen, "", " No TURN relay candidates were gathered - verify TURN server reachability and credentials.")
            Dim hasRemoteRelay = If(_remoteRelayCandidateSeen, "", " No remote relay candidates received.")
            RaiseEvent SessionStateChanged($"ICE checking timed out after 30s.{hasLocalRelay}{hasRemoteRelay}")
        End If
    End Sub

End Class
End Namespace
