Imports System.Threading

Namespace CW1
''' <summary>The pile-up of the caller pool: the callers that answer a CQ and call again, the
''' watches on the active caller, and the frequency opening after a QSO.</summary>
Partial Friend Class ClassContestCallerPool

    ' Bumped by every new over of the user: older scheduled calls and watches stand down.
    Private _callGeneration As Integer

    ''' <summary>The user called CQ (fresh: a new CQ, not a repeat): up to MaxVoices callers answer
    ''' (one in single-call mode), each at his own pitch and delay; how many answered.</summary>
    Friend Function OnUserCq(fresh As Boolean) As Integer
        Dim created As New List(Of ClassContestCaller)
        SyncLock _lock
            ' A caller left on another frequency (the user moved) does not hear the CQ: he leaves.
            Dim vfo = _cfg.Vfo
            If vfo IsNot Nothing AndAlso Not _cfg.DxSideSplit Then
                For Each gone In _callers.Where(Function(c) c.State <> ContestCallerState.Active AndAlso c.FrequencyHz > 0 AndAlso
                                                          Math.Abs(c.FrequencyHz - vfo.RxHz) > 400).ToList()
                    gone.State = ContestCallerState.Gone
                    _callers.Remove(gone)
                    If _standingBy Is gone Then _standingBy = Nothing
                Next
            End If
            Dim waiting = _callers.Where(Function(c) c.State = ContestCallerState.Waiting).ToList()
            ' The CQ reopens the pile: who stood by calls again.
            For Each c In waiting
                c.Parked = False
            Next
            Dim want = If(_cfg.SingleCalls, 1, Math.Max(1, Math.Min(_cfg.MaxVoices, 1 + _rnd.Next(Math.Max(1, _cfg.Activity + 1)))))
            ' On the DX side the first CQ into the swarm forms the whole pile.
            If _cfg.DxSideSplit AndAlso Not _cfg.SingleCalls Then want = Math.Max(want, _cfg.SplitPileSize)
            If _cfg.SingleCalls AndAlso waiting.Count > 0 Then want = 0
            For i = waiting.Count + 1 To want
                Dim caller = CreateCaller()
                If caller Is Nothing Then Exit For
                _callers.Add(caller)
                created.Add(caller)
            Next
            created.AddRange(waiting)
        End SyncLock
        If created.Count = 0 Then Return 0
        ScheduleCalls(created, 300)
        Return created.Count
    End Function

    ''' <summary>Each caller answers once after delayMs plus his own pause (parked while another
    ''' caller is active), unless a newer over of the user came first.</summary>
    Private Sub ScheduleCalls(callers As IEnumerable(Of ClassContestCaller), delayMs As Integer)
        Dim generation = Volatile.Read(_callGeneration)
        For Each c In callers.ToList()
            Dim caller = c
            Dim pause = delayMs + _rnd.Next(700)
            Task.Run(Async Function()
                         If generation <> Volatile.Read(_callGeneration) Then Return
                         Await ParkOrAnswerAsync(pause, caller, False, True)
                     End Function, _ct)
        Next
    End Sub

    ''' <summary>The waiting callers call again after delayMs.</summary>
    Private Sub RescheduleWaitingCalls(delayMs As Integer)
        Dim waiting As List(Of ClassContestCaller)
        SyncLock _lock
            waiting = _callers.Where(Function(c) c.State = ContestCallerState.Waiting).ToList()
        End SyncLock
        ScheduleCalls(waiting, delayMs)
    End Sub

    ''' <summary>Impatient callers (lids) call over the user's QSO now and then.</summary>
    Private Sub ScheduleImpatientOverCalls()
        If Not _cfg.LidsEnabled Then Return
        Dim lids As List(Of ClassContestCaller)
        SyncLock _lock
            lids = _callers.Where(Function(c) c.State = ContestCallerState.Waiting AndAlso c.LidImpatient).ToList()
        End SyncLock
        ScheduleCalls(lids, 200)
    End Sub

    ''' <summary>A call that fits several callers in part: they call again.</summary>
    Private Sub HandlePartialCall(sentCall As String, heardCallers As HashSet(Of ClassContestCaller))
        Dim fitting As List(Of ClassContestCaller)
        SyncLock _lock
            fitting = _callers.Where(Function(c) c.State = ContestCallerState.Waiting AndAlso Not heardCallers.Contains(c) AndAlso
                                                 ClassQsoSimOperator.CallMatchPenaltyWithFragments(sentCall, c.Persona.Callsign) <= 3).ToList()
        End SyncLock
        If fitting.Count = 0 Then
            RescheduleWaitingCalls(300)
        Else
            ScheduleCalls(fitting, 200)
        End If
    End Sub

    ''' <summary>A doubled over: the active band station repeats what it sent.</summary>
    Private Sub ArmDoubleRepeat(caller As ClassContestCaller)
        Dim text = caller.OverText
        If String.IsNullOrWhiteSpace(text) Then Return
        Dim seq = caller.InteractionSeq
        Task.Run(Async Function()
                     Await Task.Delay(Pace(400 + _rnd.Next(400)), _ct)
                     If caller.InteractionSeq = seq AndAlso caller.State = ContestCallerState.Active Then Await PlayCallerAsync(caller, text)
                 End Function, _ct)
    End Sub

    ''' <summary>The active caller waits for the user; after a silence he asks again.</summary>
    Private Sub ArmActiveNudge(caller As ClassContestCaller)
        If caller Is Nothing Then Return
        Dim seq = caller.InteractionSeq
        Dim generation = Volatile.Read(_callGeneration)
        Task.Run(Async Function()
                     Await Task.Delay(NextNudgeDelayMs(caller), _ct)
                     If caller.InteractionSeq <> seq OrElse generation <> Volatile.Read(_callGeneration) OrElse
                        caller.State <> ContestCallerState.Active OrElse _userTransmitting Then Return
                     caller.QuietNudges += 1
                     Await PlayCallerAsync(caller, SilenceNudgeText(caller))
                 End Function, _ct)
    End Sub

    ''' <summary>After the caller's over: with no answer in time, an active caller gives up the QSO
    ''' and a waiting one loses patience, calls again or leaves (allowTimeout).</summary>
    Private Sub ArmReplyTimeout(caller As ClassContestCaller, allowTimeout As Boolean)
        Dim giveUpMs = _cfg.Policy.GiveUpDelayMs(_rnd)
        ' A contest station (no give-up delay) waits for the run as long as it takes.
        If caller Is Nothing OrElse Not allowTimeout OrElse giveUpMs <= 0 Then Return
        caller.ReplyTimerSeq += 1
        Dim seq = caller.ReplyTimerSeq
        Dim interaction = caller.InteractionSeq
        Dim generation = Volatile.Read(_callGeneration)
        Task.Run(Async Function()
                     Await Task.Delay(Pace(giveUpMs), _ct)
                     If caller.ReplyTimerSeq <> seq OrElse caller.InteractionSeq <> interaction OrElse _userTransmitting Then Return
                     If caller.State = ContestCallerState.Active Then
                         _logLine("··", $"{caller.Persona.Callsign} GAVE UP — NO ANSWER")
                         RemoveCaller(caller)
                         _abandoned.Invoke()
                         OpenFrequencyAfter(caller, 500, False)
                     ElseIf caller.State = ContestCallerState.Waiting AndAlso generation = Volatile.Read(_callGeneration) Then
                         caller.Patience -= 1
                         If caller.Patience <= 0 Then
                             _logLine("··", $"{caller.Persona.Callsign} LEFT — NOT WORKED")
                             RemoveCaller(caller)
                         Else
                             ScheduleCalls({caller}, 0)
                         End If
                     End If
                 End Function, _ct)
    End Sub

    ''' <summary>A QSO ended (completed or not): after delayMs the waiting callers call again.</summary>
    Private Sub OpenFrequencyAfter(caller As ClassContestCaller, delayMs As Integer, completed As Boolean)
        OnQsoOpeningAfter(delayMs, completed)
    End Sub

    ''' <summary>The frequency opens: the callers that wait call after delayMs.</summary>
    Private Sub OnQsoOpeningAfter(delayMs As Integer, completed As Boolean)
        If completed Then ThinPileAfterQso()
        RescheduleWaitingCalls(delayMs)
    End Sub

    ''' <summary>A reply held while the user transmitted goes out when the user stops.</summary>
    Private Sub ReplayHeldReplyAfterTx()
        Dim held As ClassContestCaller
        SyncLock _lock
            held = _callers.FirstOrDefault(Function(c) c.State = ContestCallerState.Active AndAlso Not String.IsNullOrEmpty(c.HeldReply))
        End SyncLock
        If held Is Nothing Then Return
        Task.Run(Async Function()
                     While _userTransmitting AndAlso Not _ct.IsCancellationRequested
                         Await Task.Delay(50, _ct)
                     End While
                     Await SendHeldReplyAsync(held)
                 End Function, _ct)
    End Sub

    ''' <summary>The split's hot spot goes where the DX just worked; its clusters drift away from there.</summary>
    Private Sub DriftSplitClusters(workedHz As Long)
        If workedHz <= 0 Then Return
        ' The pile's hot spot moves to where the DX just worked (offsets above the TX frequency).
        Dim workedOffset = workedHz - UserTxHz()
        _splitHotSpotHz = workedOffset
        Dim clusters = _splitClustersHz
        If clusters Is Nothing Then Return
        SyncLock _lock
            For i = 0 To clusters.Count - 1
                If Math.Abs(clusters(i) - workedOffset) < 300 Then clusters(i) += If(clusters(i) >= workedOffset, 150, -150)
            Next
        End SyncLock
    End Sub

    ''' <summary>Now and then a "cop" on the frequency tells the lids off.</summary>
    Private Sub MaybeCopSnap()
        If Not _cfg.LidsEnabled OrElse _rnd.NextDouble() > 0.2 Then Return
        _logLine("··", "A COP ON FREQUENCY: UP UP")
    End Sub

    ''' <summary>The element the caller still misses from the user's exchange (Nothing when complete):
    ''' where a report is required (the contest sends one, or an FOC style), a missing report comes
    ''' first, also after a TU; then a missing number, where the contest's exchange has one, which in the
    ''' FOC contests only a member asks for (<paramref name="clubOk"/>): a non-member working a member
    ''' exchanges the report alone.</summary>
    Friend Shared Function MissingElementFor(cfg As ContestPoolConfig, sentNumeric As Boolean, sentReport As Boolean,
                                              action As QsoUserActionKind, clubOk As Boolean) As String
        Dim closing = action = QsoUserActionKind.Tu AndAlso cfg.RequireReport
        If action <> QsoUserActionKind.HisCallAndExchange AndAlso action <> QsoUserActionKind.ExchangeOnly AndAlso Not closing Then Return Nothing
        Dim contest = cfg.Contest
        If cfg.RequireReport AndAlso Not sentReport AndAlso (contest Is Nothing OrElse contest.UsesRst OrElse contest.IsFocContest) Then Return "RST"
        If cfg.UserSendsNumber AndAlso Not sentNumeric AndAlso clubOk AndAlso (contest Is Nothing OrElse contest.UsesNumericExchange) Then Return "NR"
        Return Nothing
    End Function

    ''' <summary>A caller asks whether his call was meant: "DL1ABC?".</summary>
    Private Shared Function BuildCallConfirmQuery(callsign As String) As String
        Return callsign & "?"
    End Function

    ''' <summary>The user's transmitter went on or off.</summary>
    Friend Sub OnUserTxStateChanged(transmitting As Boolean)
        SyncLock _lock
            If transmitting Then
                _userTxStartUtc = DateTime.UtcNow
                _userHasTransmitted = True
                Interlocked.Increment(_callGeneration)
                For Each c In _callers
                    If c.Sounding Then _missedUserOver.Add(c)
                Next
                CoverQrmStranger()
            Else
                _userTxEndUtc = DateTime.UtcNow
            End If
            _userTransmitting = transmitting
        End SyncLock
    End Sub

    ''' <summary>The user's final TU went out: the active caller's QSO is done.</summary>
    Friend Sub OnUserFinalAckSent(cqFollows As Boolean)
        Dim active = ActiveCaller
        If active Is Nothing Then Return
        active.InteractionSeq += 1
    End Sub

    ''' <summary>An over that tells the split pile-up where the user listens ("UP 3"): on the DX
    ''' side about six in ten waiting callers move there (±600 Hz); True when the pile moved. A bare
    ''' UP, or any over outside the DX side, moves nobody.</summary>
    Friend Function NoteListeningAnnouncement(overText As String) As Boolean
        Dim words = If(overText, "").Trim().ToUpperInvariant().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim vfo = _cfg.Vfo
        If Not _cfg.DxSideSplit OrElse vfo Is Nothing Then Return False
        Dim i = Array.IndexOf(words, "UP")
        Dim kHz As Integer
        If i < 0 OrElse i + 1 >= words.Length OrElse Not Integer.TryParse(words(i + 1), kHz) OrElse kHz < 1 OrElse kHz > 20 Then Return False
        Dim target = vfo.TxHz + kHz * 1000L
        SyncLock _lock
            For Each c In _callers.Where(Function(x) x.State = ContestCallerState.Waiting)
                If _rnd.NextDouble() < 0.6 Then c.FrequencyHz = target + _rnd.Next(-600, 601)
            Next
        End SyncLock
        _logLine("··", $"THE PILE-UP HEARD UP {kHz} — CALLERS MOVE TO {ClassArenaVfo.Format(target)}")
        Return True
    End Function

    ''' <summary>The partner's over, played as the caller's voice; True when it played through.</summary>
    Friend Function PlayPartnerAsync(caller As ClassContestCaller, text As String) As Task(Of Boolean)
        Return PlayCallerAsync(caller, text)
    End Function

End Class
End Namespace
