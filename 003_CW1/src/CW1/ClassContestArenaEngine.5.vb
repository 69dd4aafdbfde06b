Imports System.Threading

Namespace CW1
Partial Public Class ClassContestArenaEngine
    Implements IQsoTrainingEngine

    ' ---------- own-directed courtesy ----------

    ' An arena caller answers as its own QSO turn. class 1/1C pushes through,
    ' a strong 4NN/+QSB fades away for good, 2/2C sends nothing and lets the user
    ' log, 3 adds an AGN request. The second leg seizes the channel even without
    ' this caller in the driver slot, so the writer is called directly. The cap
    ' lets a deaf heavy-QRM class show up once and then vanish from the log
    ' instead of appending to it forever.
    Private Async Function ReplyCourtesyAsync(action As QsoUserActionKind, queryElement As String, reactionGen As Integer, ct As CancellationToken) As Task
        ' Take a local copy so that, after each await, the reference check below can tell whether
        ' another path has replaced or cleared the caller.
        Dim caller = _courtesyCaller

        If caller Is Nothing OrElse Not IsRunning OrElse ct.IsCancellationRequested OrElse Not _repeatEnabled _
            OrElse reactionGen <> _reactionGen OrElse caller IsNot _courtesyCaller Then Exit Function

        ' The class only answers the user's report while that last report is
        ' still unread. If the user has since sent their own RST and TX is free,
        ' the loop has already re-armed answer repetition, so this late courtesy
        ' reply would stack a stale report ahead of the freshest exchange.
        If QsoHasActivePartner OrElse QsoUserBusy OrElse QsoPartnerSounding Then Exit Function

        Dim response As String = caller.Op.CourtesyReply(action, queryElement)
        If String.IsNullOrWhiteSpace(response) Then Exit Function

        ' Courtesy work physically leaves TX during its quiet/removal policy and
        ' only re-seizes TX after the user becomes reply-ready again.
        Await ClassArenaQuietWait.Slept(400 + _rnd.Next(600), ct)
        ' The wait can span a user action, a new reaction generation or a newly seized partner, so
        ' every gate is checked again before keying.
        If Not IsRunning OrElse ct.IsCancellationRequested OrElse reactionGen <> _reactionGen OrElse caller IsNot _courtesyCaller _
            OrElse QsoHasActivePartner OrElse QsoUserBusy OrElse QsoPartnerSounding Then Exit Function

        _courtesyReplies += 1
        LogLine("··", String.Format("{0} ANSWERS AFTER ITS FINAL ({1}/{2})", caller.Persona.Callsign, _courtesyReplies, 3))
        Await PlayQsoPartnerAsync(caller, response)
        ' Refresh, so the desire to joke does not expire before the final TX.
        _courtesyUntilUtc = DateTime.UtcNow.AddSeconds(40)
    End Function

    ' One final 73 for a caller left where only the user unkeys. Classes 1/1C
    ' NEVER skip this. The user may still be transcribing and must not remain the
    ' only operator on the frequency.
    Private Async Function ReplyClosingDitsAsync(reactionGen As Integer, ct As CancellationToken) As Task
        Dim caller = _courtesyCaller
        ' Past the courtesy deadline no goodbye is sent.
        If caller Is Nothing OrElse Date.UtcNow > _courtesyUntilUtc Then Exit Function

        ' A false result from the wait ends the reply without sending.
        Dim slept As Boolean = Await ClassArenaQuietWait.Slept(PendingDiagnosticsMax + _rnd.Next(300), ct)
        If Not slept OrElse Not IsRunning OrElse ct.IsCancellationRequested OrElse reactionGen <> _reactionGen OrElse caller IsNot _courtesyCaller _
            OrElse QsoHasActivePartner OrElse Date.UtcNow > _courtesyUntilUtc OrElse QsoUserBusy OrElse QsoPartnerSounding Then Exit Function

        ' Clear the slot before playing so any other reply path that checks it sees this caller as
        ' already consumed and cannot send a second 73 alongside this one.
        _courtesyCaller = Nothing
        If Not Await PlayQsoPartnerAsync(caller, ClassQsoContentGenerator.Instance.BuildDitFinal()) _
            AndAlso IsRunning AndAlso Not ct.IsCancellationRequested AndAlso reactionGen = _reactionGen AndAlso Not QsoHasActivePartner Then
            ' Restore the caller only when the 73 did not play and this reaction is still current
            ' with no partner, so a later closing attempt can retry it.
            _courtesyCaller = caller
        End If
    End Function

    ' A CQ can still be answered by a caller even though there is no operator to
    ' hold the exchange. The user sees that a caller went to the CQ, then the
    ' class leaves after the normal patience. Callers still waiting in the pool,
    ' and fresh joiners, answer together as a pile-up; otherwise a single caller
    ' answers after the first-reply delay.
    Private Async Function HandleCqWithoutOperatorAsync(heardUserCall As String, reactionGen As Integer, ct As CancellationToken) As Task
        Dim waiting = QsoPileUpSnapshot()
        ' The answer-probability roll applies only when the pool is empty; waiting callers always
        ' answer the CQ.
        If waiting.Count = 0 AndAlso _rnd.NextDouble() > QsoLevel.AnswerProbability Then
            PostNote("NO ANSWER — CALL AGN")
            StartAutoIdleWatch()
            Exit Function
        End If

        ' The class start answering an empty CQ only after the first-reply delay.
        If Not Await ClassArenaQuietWait.Slept(StationPolicy.FirstReplyDelayMs(_rnd), ct) Then Exit Function

        ' Nobody answers while the user's key is still down.
        Do While QsoUserBusy
            If Not Await ClassArenaQuietWait.Slept(150, ct) Then Exit Function
        Loop
        ' The delay and key-down polling can outlast the run or the reaction it was started for.
        If Not IsRunning OrElse reactionGen <> _reactionGen Then Exit Function

        ' Fall back to the configured own call when no user callsign was heard.
        Dim addressCall As String = If(String.IsNullOrWhiteSpace(heardUserCall), _cfg.MyCall, heardUserCall)
        ' Mini pile-up to the CQ being opened: each fresh caller can join the
        ' call, so a clean pull with no previous pool still becomes a scatter of
        ' callers. Callers still waiting in the pool fire again at the new CQ.
        Dim total As Integer = QsoPileUpJoiners(waiting.Count)
        If waiting.Count > 0 OrElse total > 0 Then
            ' With an empty pool one extra fresh caller is added, e.g. 0 waiting and 2 joiners
            ' give 3 fresh callers; with 2 waiting and 1 joiner, 1 fresh caller.
            Await RaisePileUpAsync(waiting, (If(waiting.Count = 0, 1, 0)) + total, addressCall, ct)
            Exit Function
        End If

        Dim op = New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, CreateQsoPersona(False), _cfg.Style.Id, addressCall, QsoOperatorState.AnsweredCq, Nothing, True)
        Dim caller = PutPartner(op)
        _currentQsoIsSp = False   ' this answer stands alone rather than riding an open CQ
        Await PlayQsoPartnerAsync(caller, op.AnswerText())
        ' Open CQ remains classwise: a late user call may now be answered by the already BUSY caller.
        ArmAnswerRepeatWatch(op, ct, False)
    End Function

    ' Open CQ pile-up. Calls go out staggered rather than perfectly
    ' synchronous. Every caller gets a full reply sentence (starting with a
    ' full callsign). Waiting callers reappear here and fire again at the newly
    ' opened CQ. New callers are added to the pool. Each fire costs patience,
    ' so no infinite pile-up builds.
    Friend Async Function RaisePileUpAsync(waiting As List(Of ClassContestCaller), freshCount As Integer, addressCall As String, ct As CancellationToken) As Task
        Dim cg = ClassQsoContentGenerator.Instance

        Dim lurchers As New List(Of (Caller As ClassContestCaller, Text As String))
        ' Callers who also heard the fresh CQ get a brand-new tail-end.
        ' Each unanswered fire costs patience; when it runs out they leave the
        ' pool as "gone".
        For Each c In waiting
            ' Decrement before the check, so a caller at patience 1 leaves on this CQ instead of
            ' firing again.
            c.Patience -= 1
            If c.Patience <= 0 Then
                LeavePileUp(c, "NOBODY PICKED IT")   ' no answer = gone
            Else
                lurchers.Add((c, cg.BuildTailEnd(c.Persona)))
            End If
        Next

        ' Newbie cut-in: a fresh participant can join the call directly. It
        ' counts its fires and leaves when its patience runs out unanswered.
        For fi = 1 To freshCount
            Dim freshOp = New ClassQsoSimOperator(cg, CreateQsoPersona(False), _cfg.Style.Id, addressCall, QsoOperatorState.AnsweredCq, Nothing, True)
            Dim tc = NewQsoCaller(freshOp)
            ' The caller fires now, then in two more pile-ups, and leaves on the third.
            tc.Patience = 3   ' 1 initial + 2 increases
            ' The pile-up list is shared with other tasks, so it is only changed under its lock.
            SyncLock _qsoPileUp : _qsoPileUp.Add(tc) : End SyncLock
            _pool?.AddWaitingCaller(tc)
            lurchers.Add((tc, freshOp.AnswerText()))
        Next

        _currentQsoIsSp = False

        ' Reached when every waiting caller ran out of patience and no fresh caller joined.
        If lurchers.Count = 0 Then
            PostNote("NO ANSWER — CALL AGN")
            Exit Function
        End If

        LogLine("··", String.Format("PILE-UP: {0} CALL", String.Join(", ", lurchers.Select(Function(x) x.Caller.Persona.Callsign))))

        ' The tail-end is tied directly to the waiting caller, so each caller
        ' replies with the human part it heard and not with any class personality.
        Await Task.WhenAll(lurchers.Select(Function(t) CallInFromPileUpAsync(t.Caller, t.Text, ClassQsoScript.OperatorThinkDelayMs(), ct)))
    End Function

    ' Sends the waiting tail-end of a caller of the pool. The tail-end waits
    ' its delay, then for the user's key to come up, and is then sent directly.
    Private Async Function CallInFromPileUpAsync(caller As ClassContestCaller, text As String,
                                                 delayMs As Integer, ct As CancellationToken) As Task

        If Not Await ClassArenaQuietWait.Slept(delayMs, ct) Then Exit Function
        Do While QsoUserBusy
            If Not Await ClassArenaQuietWait.Slept(150, ct) Then Exit Function
        Loop
        ' A caller marked gone during its delay stays silent.
        If Not IsRunning OrElse caller.State = ContestCallerState.Gone Then Exit Function

        Await PlayQsoPartnerAsync(caller, text)
    End Function

    Private Async Function PlayQsoPartnerAsync(caller As ClassContestCaller, text As String) As Task(Of Boolean)
        Dim pool = _pool
        ' Empty text returns False without touching the pool, which the closing 73 treats as a
        ' failed send.
        If caller Is Nothing OrElse pool Is Nothing OrElse String.IsNullOrEmpty(text) Then Return False

        LogPersonaOnce(caller.Op)
        Dim played = Await pool.PlayPartnerAsync(caller, text)
        ' Only text that actually played advances the operator's view of what it sent.
        If played Then caller.Op.ObserveTransmittedText(text)
        ' The timestamp moves even when playback fails.
        _lastPartnerTxUtc = DateTime.UtcNow
        Return played
    End Function

End Class
End Namespace
