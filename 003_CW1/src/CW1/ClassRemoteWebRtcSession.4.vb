' Background workers nested in the session class handle delayed retries around the connection
' handshake and host presence. The presence refresh waits a settle delay, then re-publishes "host"
' presence only if its captured generation is still current and the session is still host. The
' guest ConnReq worker and the host ConnAccept worker run the same schedule of two rounds. In each
' round they wait, re-send twice and wait out the remainder, and they may reconnect signaling once
' when ClassRemoteHandshakeRecoveryPolicy allows. Either worker stops as soon as a wait returns
' False or the awaited reply has arrived. If both rounds pass with no reply, the guest raises
' HostNoResponseDetectedEvent and the host resets to waiting under the signaling gate.
Imports System.Threading

Namespace CW1
Partial Public Class ClassRemoteWebRtcSession

    ''' <summary>
    ''' Re-publishes host presence on the presence channels after the settle delay,
    ''' unless a newer refresh or a role change has superseded this one.
    ''' </summary>
    Partial Friend NotInheritable Class HostPresenceRefreshWorker
        Public Counter As Integer
        Public Owner As ClassRemoteWebRtcSession

        Friend Async Function RefreshHostPresenceAsync() As Task
            ' The checks run after the delay, not before, so they see the role and generation as
            ' they stand once things have settled.
            Await Task.Delay(HostPresenceRefreshSettleMs).ConfigureAwait(False)
            If Counter <> Volatile.Read(Owner._hostPresenceRefreshGeneration) OrElse
               Not Owner._localIsHost OrElse
               Not String.Equals(Owner._presenceRole, "host", StringComparison.Ordinal) Then
                Return
            End If
            Try
                ' Each publisher is skipped on its own if it is Nothing or its channel name is
                ' blank. Each one that runs gets a freshly built "host" presence.
                If Owner._presencePublisher IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Owner._presenceChannelName) Then
                    Await Owner._presencePublisher.StartAsync(Owner._presenceChannelName, Owner.BuildLocalPresence("host")).ConfigureAwait(False)
                End If
                If Owner._guestPresencePublisher IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Owner._guestPresenceChannelName) Then
                    Await Owner._guestPresencePublisher.StartAsync(Owner._guestPresenceChannelName, Owner.BuildLocalPresence("host")).ConfigureAwait(False)
                End If
            Catch ex As Exception
                ' A failure is reported as a state message and swallowed. If the first StartAsync
                ' throws, the guest channel is not attempted in this pass.
                Owner.SessionStateChangedEvent?.Invoke("Host presence refresh failed: " & ex.Message)
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Guest side: re-sends the ConnReq while no ConnAccept has arrived, refreshes
    ''' the signaling channel once, and reports a non-responding host after two rounds.
    ''' </summary>
    Friend NotInheritable Class ConnectRecoveryWorker
        Public CancelToken As CancellationToken
        Public TimeoutCts As CancellationTokenSource
        Public Session As ClassRemoteWebRtcSession

        ''' <summary>
        ''' Copies only the token and timeout source. Session is left Nothing and must be assigned
        ''' before RunConnectRecoveryAsync is called.
        ''' </summary>
        Public Sub New(other As ConnectRecoveryWorker)
            If other IsNot Nothing Then
                CancelToken = other.CancelToken
                TimeoutCts = other.TimeoutCts
            End If
        End Sub

        Friend Async Function RunConnectRecoveryAsync() As Task
            ' Two rounds, indexes 0 and 1. A False wait result, or IsAwaitingConnAccept turning
            ' False, ends the worker quietly at any step.
            For round = 0 To 1
                If Not Await WaitHandshakeDelayAsync(HandshakeFirstRetryDelayMs, CancelToken).ConfigureAwait(False) OrElse Not Session.IsAwaitingConnAccept() Then
                    Return
                End If
                ' Fire-and-forget: the resend task is not awaited. The label is 1-based, so round
                ' index 0 yields "round 1, retry 1".
                Session.ResendConnReqAsync(String.Format("round {0}, retry 1", round + 1))
                If Not Await WaitHandshakeDelayAsync(HandshakeSecondRetryDelayMs, CancelToken).ConfigureAwait(False) OrElse Not Session.IsAwaitingConnAccept() Then
                    Return
                End If
                Session.ResendConnReqAsync(String.Format("round {0}, retry 2", round + 1))
                If Not Await WaitHandshakeDelayAsync(HandshakeRoundRemainderMs, CancelToken).ConfigureAwait(False) OrElse Not Session.IsAwaitingConnAccept() Then
                    Return
                End If
                If ClassRemoteHandshakeRecoveryPolicy.ShouldRefreshAfterRound(round) Then
                    Dim refreshed As Boolean
                    Session.SessionStateChangedEvent?.Invoke("No handshake response after 30 seconds — replacing the signaling channel once (WebRTC state unchanged).")
                    refreshed = Await Session._signaling.ReconnectAsync().ConfigureAwait(False)
                    ' The state is re-checked after the reconnect await, because cancellation or a
                    ' ConnAccept may have arrived while it ran.
                    If CancelToken.IsCancellationRequested OrElse Not Session.IsAwaitingConnAccept() Then
                        Return
                    End If
                    If refreshed Then
                        ' On success the connected flag is restored, then a beacon and a fresh
                        ' ConnReq are sent on the new channel. On failure the loop simply
                        ' continues into the next round.
                        Session._isSignalingConnected = True
                        Session.SendBeaconNowAsync()
                        Session.ResendConnReqAsync("after signaling channel refresh")
                    Else
                        Session.SessionStateChangedEvent?.Invoke("Signaling channel refresh did not subscribe; retaining the second 30-second recovery window.")
                    End If
                End If
            Next
            If Not CancelToken.IsCancellationRequested AndAlso Session.IsAwaitingConnAccept() Then
                ' The owner's field is cleared only if it still holds this worker's source, so a
                ' newer attempt's timeout source is left alone.
                If Session._connReqTimeoutCts Is TimeoutCts Then
                    Session._connReqTimeoutCts = Nothing
                End If
                Session.SessionStateChangedEvent?.Invoke(String.Format("Host did not respond after {0} seconds and one signaling refresh — aborting connect.", 60))
                Session.HostNoResponseDetectedEvent?.Invoke()
            End If
        End Function
    End Class

    ''' <summary>
    ''' Host side: re-sends the ConnAccept while no ConnAck has arrived, refreshes
    ''' the signaling channel once, and releases the stale host slot after two rounds.
    ''' </summary>
    Friend NotInheritable Class ConnAckRecoveryWorker
        Public CancelToken As CancellationToken
        ''' <summary>
        ''' HostSessionId and AckNonce pin the exact pending accept. IsAwaitingConnAcceptAck is
        ''' checked against them, so a newer session's handshake stops this worker.
        ''' </summary>
        Public HostSessionId As String
        Public AckNonce As String
        ''' <summary>
        ''' The same payload is re-sent verbatim on every retry and after a signaling refresh.
        ''' </summary>
        Public AcceptPayload As String
        Public Session As ClassRemoteWebRtcSession

        ''' <summary>
        ''' Session is not copied and must be set before RunConnAckRecoveryAsync runs.
        ''' </summary>
        Public Sub New(other As ConnAckRecoveryWorker)
            If other IsNot Nothing Then
                CancelToken = other.CancelToken
                HostSessionId = other.HostSessionId
                AckNonce = other.AckNonce
                AcceptPayload = other.AcceptPayload
            End If
        End Sub

        Friend Async Function RunConnAckRecoveryAsync() As Task
            For round = 0 To 1
                If Not Await WaitHandshakeDelayAsync(HandshakeFirstRetryDelayMs, CancelToken).ConfigureAwait(False) OrElse Not Session.IsAwaitingConnAcceptAck(HostSessionId, AckNonce) Then
                    Return
                End If
                Session.SessionStateChangedEvent?.Invoke(String.Format("ConnAck pending — re-sending ConnAccept (round {0}, retry 1).", round + 1))
                ' The send is not awaited, so a send failure does not stop the retry schedule.
                Session._signaling.SendConnAcceptAsync(AcceptPayload)
                If Not Await WaitHandshakeDelayAsync(HandshakeSecondRetryDelayMs, CancelToken).ConfigureAwait(False) OrElse Not Session.IsAwaitingConnAcceptAck(HostSessionId, AckNonce) Then
                    Return
                End If
                Session.SessionStateChangedEvent?.Invoke(String.Format("ConnAck pending — re-sending ConnAccept (round {0}, retry 2).", round + 1))
                Session._signaling.SendConnAcceptAsync(AcceptPayload)
                If Not Await WaitHandshakeDelayAsync(HandshakeRoundRemainderMs, CancelToken).ConfigureAwait(False) OrElse Not Session.IsAwaitingConnAcceptAck(HostSessionId, AckNonce) Then
                    Return
                End If
                If ClassRemoteHandshakeRecoveryPolicy.ShouldRefreshAfterRound(round) Then
                    Dim refreshed As Boolean
                    Session.SessionStateChangedEvent?.Invoke("No ConnAck or negotiation progress after 30 seconds — replacing the host signaling channel once.")
                    refreshed = Await Session._signaling.ReconnectAsync().ConfigureAwait(False)
                    If CancelToken.IsCancellationRequested OrElse Not Session.IsAwaitingConnAcceptAck(HostSessionId, AckNonce) Then
                        Return
                    End If
                    If refreshed Then
                        Session._isSignalingConnected = True
                        Session.SendBeaconNowAsync()
                        Session._signaling.SendConnAcceptAsync(AcceptPayload)
                    Else
                        Session.SessionStateChangedEvent?.Invoke("Host signaling refresh did not subscribe; retaining the second 30-second recovery window.")
                    End If
                End If
            Next
            ' A cheap pre-check so the gate is not taken when nothing remains to release.
            If CancelToken.IsCancellationRequested OrElse Not Session.IsAwaitingConnAcceptAck(HostSessionId, AckNonce) Then
                Return
            End If
            ' The session is reset only while _signalingGate is held, and the ack state is
            ' re-checked inside it, because a ConnAck may have been processed while this worker
            ' waited for the gate.
            Await Session._signalingGate.WaitAsync().ConfigureAwait(False)
            Try
                If Session.IsAwaitingConnAcceptAck(HostSessionId, AckNonce) Then
                    Session.SessionStateChangedEvent?.Invoke("Handshake made no progress after one signaling refresh — releasing the stale host slot.")
                    Session.ResetSessionToWaiting("connection acknowledgement timeout")
                End If
            Finally
                ' Released in Finally so the gate is freed even if ResetSessionToWaiting throws.
                Session._signalingGate.Release()
            End Try
        End Function
    End Class

    ''' <summary>
    ''' State shared by one connect attempt.
    ''' </summary>
    Partial Friend NotInheritable Class ConnectContext
        Public CancelToken As CancellationToken
        Public SessionId As String
        Public ChannelName As String
        Public CreatedAt As DateTime
        ''' <summary>
        ''' Starts at zero with the parameterless constructor. Like the other fields, it is filled
        ''' in by whoever creates the context.
        ''' </summary>
        Public Attempts As Integer
        Public Label As String
        Public Session As ClassRemoteWebRtcSession

        Public Sub New()
        End Sub
    End Class

End Class
End Namespace
