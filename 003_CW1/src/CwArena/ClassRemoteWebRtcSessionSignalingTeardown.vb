' Tears down and rebuilds a WebRTC peer connection when either side asks for renegotiation, and
' adds helpers to resend a connection request and to start an offer. A local renegotiation counts
' against a cap of three failed attempts. It tells the peer on a best-effort basis, closes the
' local connection, then either recovers as offerer or waits for a fresh offer under a watchdog.
' An incoming renegotiation message goes through a signaling gate, is checked against the session
' and the active peer, and repeats the same teardown without touching the failure count.
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Threading
Imports System.Threading.Channels
Imports Microsoft.Data.Sqlite
Imports SIPSorcery.Net
Imports Supabase.Gotrue.Exceptions
Imports Supabase.Realtime.Exceptions

Namespace CW1
Partial Public Class ClassRemoteWebRtcSession
    Implements IAuxDevCommandSink


    Private Async Function RequestRenegotiationAsync(reason As String) As Task
        If _isDisconnecting Then Exit Function

        If String.IsNullOrWhiteSpace(_sessionToken) Then
            RaiseEvent SessionStateChanged("Renegotiation skipped (" & reason & "): no session token.")
            Exit Function
        End If

        If String.IsNullOrWhiteSpace(_activePeerId) Then
            RaiseEvent SessionStateChanged("Renegotiation skipped (" & reason & "): no active peer.")
            Exit Function
        End If

        ' Every skip returns before the failure counter is incremented, so a skipped request never
        ' uses up an attempt.
        If _isPeerRecoveryInProgress Then
            RaiseEvent SessionStateChanged("Renegotiation skipped (" & reason & "): recovery already in progress.")
            Exit Function
        End If

        ' Treat a renegotiation as a failed attempt so it shares the
        ' cap with the main recovery cycle.
        _consecutiveConnectFailures += 1
        ' The literal 3 shown here matches the cap checked below; the third request in a row logs
        ' "3/3" and then gives up.
        RaiseEvent SessionStateChanged("Renegotiation requested: " & reason & " " & $"(consecutive failure {_consecutiveConnectFailures}/{3}).")

        ' --- Bidirectional renegotiation -----------------------------------
        '
        ' 1) Best-effort: tell the peer to drop its stale peer connection.
        ' 2) Tear down our own peer connection.
        ' 3) The local offerer recovers the peer connection; the other side
        '    arms a watchdog and waits for a fresh offer from the peer.
        Try
            ' A send failure is only reported, and teardown goes ahead anyway.
            Await _signaling.SendConnRenegAsync(_sessionToken, NextSeq()).ConfigureAwait(False)
        Catch ex As Exception
            RaiseEvent SessionStateChanged("Renegotiation: ConnReneg send failed: " & ex.Message)
        End Try

        _isOneToOneEstablished = False
        ClosePeerConnection()

        ' Example: from 0, the third request in a row raises the counter to 3, so the session
        ' returns to waiting and the counter resets to 0. Force P2P is read before the reset call
        ' so the failure event can report it.
        If _consecutiveConnectFailures >= 3 Then
            Dim forceP2pOnExhaust As Boolean = IsForceP2pActive()
            _consecutiveConnectFailures = 0
            RaiseEvent SessionStateChanged($"Giving up after {3} consecutive failed connection attempts (Force P2P={forceP2pOnExhaust}, Relay TLS only={_relayTlsOnly}).")
            ResetSessionToWaiting("connection attempts exhausted")
            RaiseEvent PeerConnectionEstablishFailed(forceP2pOnExhaust)
            Exit Function
        End If

        If IsLocalOffererForPeer(_activePeerId) Then
            ' This call is not awaited, so this method returns while recovery carries on.
            TryRecoverPeerConnectionAsync()
        Else
            RaiseEvent SessionStateChanged("Renegotiation: awaiting fresh offer from peer.")
            ArmFreshOfferWatchdog("renegotiation", 0)
        End If
    End Function

    Private Async Sub Signaling_ConnRenegReceived(message As ClassRemoteSignalingMessage)
        If _isDisconnecting Then Exit Sub
        ' The gate handles one ConnReneg at a time. The Finally releases it even if handling
        ' throws, and the Catch keeps exceptions inside this Async Sub.
        Await _signalingGate.WaitAsync().ConfigureAwait(False)
        Try
            Await HandleConnRenegCoreAsync(message).ConfigureAwait(False)
        Catch ex As Exception
            RaiseEvent SessionStateChanged("ConnReneg handling failed: " & ex.Message)
        Finally
            _signalingGate.Release()
        End Try
    End Sub

    Private Async Function HandleConnRenegCoreAsync(message As ClassRemoteSignalingMessage) As Task
        If Not IsMessageInSession(message, "ConnReneg") Then Exit Function

        ' A missing sender becomes empty and is dropped. The match against the active peer ignores
        ' case.
        Dim senderId As String = (If(message.Sender, "")).Trim()
        If String.IsNullOrWhiteSpace(senderId) Then Exit Function
        If Not String.Equals(senderId, _activePeerId, StringComparison.OrdinalIgnoreCase) Then
            RaiseEvent SessionStateChanged($"ConnReneg from {senderId} dropped — sender does not match active peer {_activePeerId}.")
            Exit Function
        End If

        RaiseEvent SessionStateChanged($"ConnReneg received (sq={message.Seq}) — tearing down local peer connection.")
        _isOneToOneEstablished = False
        ClosePeerConnection()

        ' Unlike the local path, this neither increments the failure counter nor checks for
        ' recovery already in progress, and the offerer awaits a new offer directly.
        If IsLocalOffererForPeer(_activePeerId) Then
            Await TryInitiateOfferAsync("connreneg-remote").ConfigureAwait(False)
        Else
            RaiseEvent SessionStateChanged("ConnReneg: awaiting fresh offer from peer.")
            ArmFreshOfferWatchdog("connreneg-remote", 0)
        End If
    End Function

    ''' <summary>
    ''' Resends our idempotent ConnReq while a ConnAccept is still awaited.
    ''' </summary>
    Private Async Function ResendConnReqAsync(reason As String) As Task
        If Not IsAwaitingConnAccept() Then Exit Function
        ' The timestamp is set before sending, so it records the attempt even if the send throws.
        Me._lastConnReqSentUtc = Date.UtcNow

        RaiseEvent SessionStateChanged("Re-sending idempotent ConnReq (" & reason & ").")
        Await _signaling.SendConnReqAsync(BuildConnReqPayload()).ConfigureAwait(False)
    End Function

    Private Shared Async Function WaitHandshakeDelayAsync(delayMs As Integer, token As CancellationToken) As Task(Of Boolean)
        Try
            Await Task.Delay(delayMs, token).ConfigureAwait(False)
            ' Returns True only when the full delay passes; cancellation during the wait surfaces
            ' as TaskCanceledException and gives False.
            Return Not token.IsCancellationRequested
        Catch ex As TaskCanceledException
            Return False
        End Try
    End Function

    Private Async Function TryInitiateOfferAsync(reason As String) As Task(Of Boolean)
        If Not _isSignalingConnected Then Return False
        If String.IsNullOrWhiteSpace(_activePeerId) Then Return False
        If _isNegotiating Then
            RaiseEvent SessionStateChanged("Offer skipped (" & reason & "): negotiation in progress.")
            Return False
        End If

        ' Builds the peer connection if one is needed before offering. The failure log shows
        ' whether a connection exists and whether negotiation is still flagged.
        Await EnsurePeerConnectionAsync().ConfigureAwait(False)
        Dim result = Await CreateAndSendOfferAsync().ConfigureAwait(False)
        If Not result Then
            RaiseEvent SessionStateChanged("Offer failed (" & reason & "). pc=" & CStr(_peerConnection IsNot Nothing) & " neg=" & CStr(_isNegotiating))
        End If
        Return result
    End Function

End Class
End Namespace
