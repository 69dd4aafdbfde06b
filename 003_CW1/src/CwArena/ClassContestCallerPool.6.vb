Imports System.Threading

Namespace CW1
Partial Friend Class ClassContestCallerPool

    ' ================================================================
    '  LEFT-BEHIND CALLER
    '  The loser of a multi-station CQ race lingers for a few passes:
    '  after each randomized pause it calls the op again, as long as
    '  it is still the left-behind station. After one more pause it
    '  may sign off on the air (GoodbyeOnAir), and if nothing took
    '  it out of the left-behind slot meanwhile, it gives up and
    '  leaves the band. A cancelled band ends it quietly.
    ' ================================================================

    Friend Async Function RunLeftBehindAsync(policy As ClassArenaStationPolicy, token As CancellationToken,
                                             caller As ClassContestCaller, callsign As String,
                                             userCallsign As String) As Task
        Try
            ' If LeftBehindCalls is zero or less, no calls are made and the caller goes straight
            ' to the final pause.
            For attempt = 1 To policy.LeftBehindCalls
                If Not Await ClassArenaQuietWait.Slept(policy.LeftBehindPauseMs(_rnd), token) Then Return
                ' The slot can change during the pause, so it is checked again after every sleep
                ' and the caller stops once replaced.
                If Not ReferenceEquals(_leftBehind, caller) Then Return
                Await PlayCallerAsync(caller, If(policy.Conversational,
                    $"{callsign} {callsign} DE {userCallsign} K", $"{callsign}?"))
            Next
            If Not Await ClassArenaQuietWait.Slept(policy.LeftBehindPauseMs(_rnd), token) Then Return
            If Not ReferenceEquals(_leftBehind, caller) Then Return
            If policy.GoodbyeOnAir Then
                Await PlayCallerAsync(caller,
                    ClassQsoContentGenerator.Instance.BuildGiveUp(caller.Persona, callsign, _cfg.StyleId))
            End If
        Catch ex As OperationCanceledException
            ' A cancelled band returns before the departure block, so the caller's state, voice
            ' and band QSO are left untouched.
            Return
        End Try
        ' The swap clears the slot only if it still holds this caller, so the departure runs at
        ' most once. If another path has already taken the caller out of the slot, nothing here
        ' runs.
        If Interlocked.CompareExchange(_leftBehind, Nothing, caller) Is caller Then
            ' Still the left-behind station — it tries no more and
            ' departs.
            _abandoned.Invoke()
            _note.Invoke($"{userCallsign} GAVE UP — YOU TUNED AWAY")
            _logLine.Invoke("··", $"{userCallsign} GAVE UP — THE USER TUNED AWAY")
            caller.State = ContestCallerState.Gone
            _audio?.ReleaseVoice(caller)
            caller.BandStation?.EndUserQso()
        End If
    End Function

    ' ================================================================
    '  HELD REPLY — after a grace and the caller's think time, an
    '  active caller whose reply was held back sends it anyway when
    '  the op's over came to nothing.
    ' ================================================================

    Private Async Function SendHeldReplyAsync(caller As ClassContestCaller) As Task
        Dim reply As String = Nothing
        If Not Await ClassArenaQuietWait.Slept(Pace(HeldReplyGraceMs + _cfg.Policy.ThinkTimeMs(_rnd, caller.Persona.ReactionSpeedFactor)), _ct) Then Return
        SyncLock _lock
            ' The sequence test drops a held reply once any newer interaction has happened, so a
            ' stale reply is never aired.
            If caller.State <> ContestCallerState.Active OrElse caller.HeldReply Is Nothing OrElse
               caller.InteractionSeq <> caller.HeldReplySeq OrElse _userTransmitting OrElse caller.Sounding Then
                Return
            End If
            reply = caller.HeldReply
            ' Clearing the reply under the lock stops a second task from sending the same reply.
            caller.HeldReply = Nothing
            caller.Op.ReplyAiredLate(caller.HeldReplyState)
            ' Sounding is set before the lock is released so concurrent tasks see the caller busy.
            ' The Finally clears it even if playback throws.
            caller.Sounding = True
        End SyncLock
        _logLine.Invoke("··", $"{caller.Persona.Callsign} SENDS ITS HELD REPLY — YOUR OVER CAME TO NOTHING")
        Try
            Await PlayCallerAsync(caller, reply)
        Finally
            caller.Sounding = False
        End Try
        ArmActiveNudge(caller)
    End Function

    Private Shared Function MatchesCallsign(x As ClassContestCaller, callsign As String) As Boolean
        ' Callers already gone never match, and case is ignored.
        Return x.State <> ContestCallerState.Gone AndAlso
               String.Equals(x.Persona.Callsign, callsign, StringComparison.OrdinalIgnoreCase)
    End Function

    ' ================================================================
    '  ANSWER OR PARK — a waiting caller answers after its pause,
    '  unless the op is keying; while callers are silenced, or while
    '  another caller is active (outside a cop check), it parks.
    ' ================================================================

    Private Async Function ParkOrAnswerAsync(pauseMs As Integer, caller As ClassContestCaller,
                                             copCheck As Boolean, allowTimeout As Boolean) As Task
        Dim needsCopSnap As Boolean
        If Not Await ClassArenaQuietWait.Slept(Pace(pauseMs), _ct) Then Return
        SyncLock _lock
            If caller.State <> ContestCallerState.Waiting OrElse caller.Sounding Then Return
            ' While the op is keying, the caller stays waiting but is not parked.
            If _userTransmitting Then Return
            If CallersSilenced Then
                caller.Parked = True
                Return
            End If
            Dim anyActive = _callers.Any(Function(c) c.State = ContestCallerState.Active)
            If Not copCheck Then
                If anyActive Then
                    caller.Parked = True
                    Return
                End If
            End If
            ' A cop snap can only follow an answer given during a cop check while another caller
            ' is active.
            needsCopSnap = copCheck AndAlso anyActive
            caller.Parked = False
            caller.Sounding = True
        End SyncLock
        Try
            Await PlayCallerAsync(caller, caller.Op.AnswerText())
        Finally
            caller.Sounding = False
        End Try
        If needsCopSnap Then MaybeCopSnap()
        ArmReplyTimeout(caller, allowTimeout)
    End Function

    ' ================================================================
    '  TAIL-END — a waiting caller drops its call right at the end
    '  of the op's QSO, unless the op is keying or callers are
    '  silenced.
    ' ================================================================

    Private Async Function TailEndAsync(pauseMs As Integer, caller As ClassContestCaller) As Task
        ' This pause is used as given and is not passed through Pace.
        If Not Await ClassArenaQuietWait.Slept(pauseMs, _ct) Then Return
        SyncLock _lock
            If caller.State <> ContestCallerState.Waiting OrElse caller.Sounding Then Return
            If _userTransmitting Then Return
            If CallersSilenced Then Return
            caller.Parked = False
            caller.Sounding = True
        End SyncLock
        _logLine.Invoke("··", $"{caller.Persona.Callsign} TAIL-ENDS THE QSO")
        Try
            Await PlayCallerAsync(caller, caller.Op.AnswerText())
        Finally
            caller.Sounding = False
        End Try
        ArmReplyTimeout(caller, False)
    End Function

End Class
End Namespace
