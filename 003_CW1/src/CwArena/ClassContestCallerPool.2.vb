Namespace CW1
Partial Friend Class ClassContestCallerPool

    ''' <summary>The user finished a transmission. Decides which callers heard it and how they react.</summary>
    ''' <param name="action">What the user sent this over.</param>
    ''' <param name="sentCallText">The callsign or fragment sent in the over, if any.</param>
    ''' <param name="overSentNumeric">True when this over carried a number.</param>
    ''' <param name="tuBeforeCq">True when a TU was sent before the user's CQ.</param>
    Public Async Function HandleUserOverAsync(action As QsoUserActionKind, sentCallText As String,
                                              Optional overSentNumeric As Boolean = False,
                                              Optional tuBeforeCq As Boolean = False,
                                              Optional queryElement As String = Nothing,
                                              Optional overSentReport As Boolean = False,
                                              Optional overSentMyCall As Boolean = False,
                                              Optional speedRequest As String = Nothing,
                                              Optional membersOnlyRefusal As Boolean = False) As Task(Of Boolean)
        ' A null call becomes an empty string, so every later Trim, EndsWith and Length check can
        ' run without a null test.
        Dim sentCall = (If(sentCallText, "")).Trim().ToUpperInvariant()

        ' When the over goes to a QRM stranger, nothing else is processed for it.
        If OfferToQrmStranger(action, ActiveCaller IsNot Nothing) Then Return False
        ' This runs before the QRL and QSY branches, so the stations checking the frequency are
        ' handled on every over.
        AnswerStationsCheckingFrequency()

        ' A QRL? is answered by the stations checking the frequency.
        If action = QsoUserActionKind.Qrl Then
            Await AnswerFrequencyCheckAsync(True)
            Return False
        End If

        ' A QSY request: the callers defend the frequency.
        If action = QsoUserActionKind.Qsy Then
            Await DefendAgainstQsyAsync()
            Return False
        End If

        ' Callers that missed the over, minus those whose sending ended in time to hear it.
        Dim heardCallers As HashSet(Of ClassContestCaller)
        ' The missed-over set is copied and cleared under the lock, so each over consumes it once
        ' and later misses start a fresh set.
        SyncLock _lock
            heardCallers = New HashSet(Of ClassContestCaller)(_missedUserOver)
            _missedUserOver.Clear()
        End SyncLock
        Dim windowMs = UserOverMs()
        ' The set holds the callers that missed the over. A caller is dropped from it when its
        ' sending had no recorded end (MinValue) or it heard most of the over.
        ' ToList is needed because the set is changed inside the loop.
        For Each st In heardCallers.Where(Function(h) h.SoundingEndedUtc = DateTime.MinValue OrElse
                                              HeardMostOfOver((h.SoundingEndedUtc - _userTxStartUtc).TotalMilliseconds, windowMs)).ToList()
            ' With MinValue the difference is hugely negative, so the log reports that the caller
            ' had already sent its last element.
            Dim clipMs As Double = (st.SoundingEndedUtc - _userTxStartUtc).TotalMilliseconds
            _logLine("··",
                (If(clipMs > 0, $"{st.Persona.Callsign} CLIPPED ONLY — HEARD THE OVER", $"{st.Persona.Callsign} HAD SENT ITS LAST ELEMENT — HEARD THE OVER")))
            heardCallers.Remove(st)
        Next
        If membersOnlyRefusal AndAlso RefuseNonMember(sentCall, heardCallers) Then Return False

        ' A "QRS" over asks the callers to slow down.
        If String.Equals((If(speedRequest, "")).Trim(), "QRS", StringComparison.OrdinalIgnoreCase) Then SlowDownForQrs(heardCallers)

        ' A TU (or a CQ right after a TU): an active caller that missed the over and has already sent
        ' its exchange asks whether the QSO is good.
        If (action = QsoUserActionKind.Tu OrElse (action = QsoUserActionKind.Cq AndAlso tuBeforeCq)) Then
            Dim checkerOnTu = ActiveCaller
            ' This applies only when the active caller is in the missed set and has already sent
            ' its exchange. Otherwise the TU goes on to the steps below.
            If checkerOnTu IsNot Nothing AndAlso heardCallers.Contains(checkerOnTu) AndAlso checkerOnTu.Op.HasSentExchange Then
                Return Await AskWhetherQsoIsGoodAsync(checkerOnTu)
            End If
        End If

        ' After a CQ or TU nobody counts as having missed the over, so every later check of
        ' heardCallers sees an empty set.
        If action = QsoUserActionKind.Cq OrElse action = QsoUserActionKind.Tu Then heardCallers.Clear()

        ' A callsign query ("call?"): the active caller answers when the query matches its call;
        ' anything else is handled as a partial call.
        If sentCall.Trim().EndsWith("?"c) AndAlso action = QsoUserActionKind.HisCallOnly Then
            Dim checkCall = sentCall.Trim().TrimEnd("?"c)
            Dim checker = ActiveCaller
            ' The caller must have heard the over. A lone "?" leaves checkCall empty and is
            ' handled as a partial call.
            If checker IsNot Nothing AndAlso Not heardCallers.Contains(checker) AndAlso checkCall.Length > 0 AndAlso
               (ClassCwIntentParser.FragmentMatchesCall(checkCall, checker.Persona.Callsign) OrElse IsActiveCallConfirm(checkCall, checker, heardCallers)) Then
                ' The reply is built from the call-query kind, and the sent text still carries its
                ' "?".
                Dim answer = Await ReactActiveAsync(checker, QsoUserActionKind.CallQuery, sentCall, False, Nothing, False, False)
                Return answer
            End If
            HandlePartialCall(sentCall, heardCallers)
            Return False
        End If

        ' The active caller does not follow a VFO move of more than 400 Hz: it is left behind.
        Dim activeNow = ActiveCaller
        If activeNow IsNot Nothing AndAlso activeNow.BandStation IsNot Nothing AndAlso _cfg.Vfo IsNot Nothing Then
            Dim offset = Math.Abs(activeNow.BandStation.FrequencyHz - _cfg.Vfo.TxHz)
            ' The limit is strict: an offset of exactly 400 Hz stays in the QSO. For example, a
            ' station at 7025300 Hz with the TX at 7025750 Hz is 450 Hz off and is left behind.
            If offset > 400 Then
                LeaveBandCallerBehind(activeNow)
                activeNow = Nothing
            End If
        End If

        ' Nobody active: a caller left behind may resume.
        If activeNow Is Nothing AndAlso _leftBehind IsNot Nothing Then
            Dim resumed = TryResumeLeftBehind()
            If resumed IsNot Nothing Then
                SyncLock _lock
                    ' Any other Active caller is demoted first, so the resumed station is the only
                    ' Active one.
                    For Each c In _callers
                        If c.State = ContestCallerState.Active Then c.State = ContestCallerState.Waiting
                    Next
                    resumed.State = ContestCallerState.Active
                    _callers.Add(resumed)
                End SyncLock
                activeNow = resumed
            End If
        End If

        ' The user sends his own call with nobody active: try to engage a station on the band.
        If _cfg.Band IsNot Nothing AndAlso Not _cfg.DxSideSplit AndAlso activeNow Is Nothing AndAlso action = QsoUserActionKind.MyCall Then
            Dim engaged = Await TryEngageBandStationAsync(action, sentCall, overSentNumeric, overSentReport, overSentMyCall)
            ' Nothing means no band station was engaged, and handling continues with the steps
            ' below.
            If engaged IsNot Nothing Then Return engaged.Value
        End If

        If action = QsoUserActionKind.Cq Then
            If activeNow IsNot Nothing Then
                ' A CQ sent after a TU, to a caller that has sent its exchange, is treated as a TU
                ' for that QSO.
                If tuBeforeCq AndAlso activeNow.Op.HasSentExchange Then
                    Return Await ReactActiveAsync(activeNow, QsoUserActionKind.Tu, sentCall, overSentNumeric, Nothing, overSentReport, overSentMyCall)
                End If
                Await ReactActiveAsync(activeNow, action, sentCall, False, Nothing, False, False)
                Return False
            End If
            ' The user CQs with nobody active: an occupant may protest, otherwise the callers answer.
            Dim cqAnswer = Await OccupantProtestsCqAsync()
            If cqAnswer Then Return False
            If OnUserCq(True) = 0 Then _note("NO ANSWER — CALL AGN")
            Return False
        End If

        ' The active caller missed the over: a band station repeats, any other caller stands by.
        If activeNow IsNot Nothing AndAlso heardCallers.Contains(activeNow) Then
            ' A band station repeats instead of standing by, and it stays active.
            If activeNow.BandStation IsNot Nothing Then
                _note($"DOUBLED — {activeNow.Persona.Callsign} DID NOT COPY; HE REPEATS")
                ArmDoubleRepeat(activeNow)
                Return False
            End If
            SyncLock _lock
                activeNow.State = ContestCallerState.Waiting
                activeNow.Parked = True
                _standingBy = activeNow
            End SyncLock
            _note($"DOUBLED — {activeNow.Persona.Callsign} DID NOT COPY (STANDS BY)")
            activeNow = Nothing
        End If

        ' The user addressed a call: find the caller it identifies.
        If action = QsoUserActionKind.HisCallOnly OrElse action = QsoUserActionKind.HisCallAndExchange Then
            Dim best As ClassContestCaller = Nothing
            Dim bestPenalty = Integer.MaxValue
            Dim runnerUpPenalty = Integer.MaxValue
            Dim standingMatch As ClassContestCaller = Nothing
            Dim identified As Boolean
            Dim ambiguous As Boolean
            SyncLock _lock
                For Each c In _callers
                    If c.State = ContestCallerState.Gone Then Continue For
                    ' Callers that missed the over cannot be chosen. The first of them that
                    ' matches within penalty 2 is kept only to report the doubling.
                    If heardCallers.Contains(c) Then
                        If standingMatch Is Nothing AndAlso ClassQsoSimOperator.CallMatchPenaltyWithFragments(sentCall, c.Persona.Callsign) <= 2 Then standingMatch = c
                        Continue For
                    End If
                    Dim penalty = ClassQsoSimOperator.CallMatchPenaltyWithFragments(sentCall, c.Persona.Callsign)
                    ' Strict comparisons keep the earlier caller when penalties are equal, and the
                    ' tie then becomes the runner-up. With penalties 3 and 4 the caller is
                    ' identified; with 3 and 3 nobody is.
                    If penalty < bestPenalty Then
                        runnerUpPenalty = bestPenalty
                        bestPenalty = penalty
                        best = c
                    ElseIf penalty < runnerUpPenalty Then
                        runnerUpPenalty = penalty
                    End If
                Next
                ' Identified when close enough and no other caller as close (a part of the call that
                ' two callers share picks neither), or at penalty 3 with no other caller as close.
                ambiguous = best IsNot Nothing AndAlso runnerUpPenalty = bestPenalty
                identified = best IsNot Nothing AndAlso Not ambiguous AndAlso (bestPenalty <= 2 OrElse (bestPenalty = 3 AndAlso runnerUpPenalty > 3))
                If identified Then
                    ' The caller that was active before is parked rather than dropped, so it can
                    ' return later.
                    If activeNow IsNot Nothing AndAlso Not ReferenceEquals(activeNow, best) Then
                        activeNow.State = ContestCallerState.Waiting
                        activeNow.Parked = True
                    End If
                    best.State = ContestCallerState.Active
                    best.Parked = False
                    best.QuietNudges = 0
                    _standingBy = Nothing
                    _lastCompleted = Nothing
                    For Each c In _callers
                        If c.State = ContestCallerState.Waiting Then c.Parked = True
                    Next
                End If
            End SyncLock
            If identified Then
                ' With lids enabled, the caller sometimes answers to a mangled call or with his full call.
                Dim answerCall = sentCall
                If _cfg.LidsEnabled Then
                    ' A mangled answer happens only on an exact match, 1% of the time. An inexact
                    ' match gets the full call 4% of the time.
                    If bestPenalty = 0 AndAlso _rnd.NextDouble() < 0.01 Then
                        answerCall = MangleOneChar(sentCall)
                    ElseIf bestPenalty > 0 AndAlso _rnd.NextDouble() < 0.04 Then
                        answerCall = best.Persona.Callsign
                    End If
                End If
                ScheduleImpatientOverCalls()
                Return Await ReactActiveAsync(best, action, answerCall, overSentNumeric, Nothing, overSentReport, overSentMyCall)
            End If
            ' No caller identified: try a station on the band.
            If _cfg.Band IsNot Nothing AndAlso Not _cfg.DxSideSplit AndAlso standingMatch Is Nothing Then
                Dim engaged = Await TryEngageBandStationAsync(action, sentCall, overSentNumeric, overSentReport, overSentMyCall)
                If engaged IsNot Nothing Then Return engaged.Value
            End If
            If standingMatch IsNot Nothing Then
                _note($"DOUBLED — {standingMatch.Persona.Callsign} DID NOT COPY")
            End If
            ' An active caller that heard an over for another call still waits and asks again.
            Dim nudgeTarget As ClassContestCaller = Nothing
            SyncLock _lock
                ' The callers that share the part of the call keep calling; the others stand by.
                For Each c In _callers
                    If c.State = ContestCallerState.Waiting Then c.Parked = Not (ambiguous AndAlso bestPenalty <= 2 AndAlso
                        Not heardCallers.Contains(c) AndAlso ClassQsoSimOperator.CallMatchPenaltyWithFragments(sentCall, c.Persona.Callsign) = bestPenalty)
                Next
                ' A nudge goes only to a caller that is still Active and heard the over for
                ' another call.
                If activeNow IsNot Nothing AndAlso activeNow.State = ContestCallerState.Active AndAlso Not heardCallers.Contains(activeNow) Then
                    activeNow.InteractionSeq += 1
                    nudgeTarget = activeNow
                End If
            End SyncLock
            If nudgeTarget IsNot Nothing Then
                _logLine("··", $"{nudgeTarget.Persona.Callsign} HEARD AN OVER FOR {If(sentCall.Length > 0, sentCall, "ANOTHER CALL")} — STILL WAITS FOR YOU, ASKS AGAIN")
                ArmActiveNudge(nudgeTarget)
            End If
            Return False
        End If

        ' Worked before: the caller QSYs.
        If action = QsoUserActionKind.B4 Then
            Dim workedB4 As ClassContestCaller = Nothing
            SyncLock _lock
                ' An empty call skips matching, and the active caller is taken as the one worked
                ' before.
                If sentCall.Length > 0 Then
                    ' OrderBy is stable, so among equal penalties the earliest caller in the list
                    ' is chosen.
                    workedB4 = _callers.Where(Function(c) c.State <> ContestCallerState.Gone AndAlso
                                                ClassQsoSimOperator.CallMatchPenaltyWithFragments(sentCall, c.Persona.Callsign) <= 2).
                                        OrderBy(Function(c) ClassQsoSimOperator.CallMatchPenaltyWithFragments(sentCall, c.Persona.Callsign)).FirstOrDefault()
                End If
                If workedB4 Is Nothing Then workedB4 = _callers.FirstOrDefault(Function(c) c.State = ContestCallerState.Active)
            End SyncLock
            If workedB4 IsNot Nothing Then
                _note($"WORKED B4 — {workedB4.Persona.Callsign} QSYS")
                RemoveCaller(workedB4)
                OnQsoOpeningAfter(350, True)
            End If
            Return False
        End If

        ' The active caller receives the over.
        If activeNow IsNot Nothing Then Return Await ReactActiveAsync(activeNow, action, sentCall, overSentNumeric, queryElement, overSentReport, overSentMyCall)

        ' Nobody active: the last worked band station repeats its exchange with the call.
        If action = QsoUserActionKind.NrQuery OrElse action = QsoUserActionKind.Agn OrElse action = QsoUserActionKind.QuestionMark Then
            ' This is reached only with nobody active. A repeat from the last band station takes
            ' precedence over treating "?" as a CQ.
            Dim last = LastWorkedBandStationInRange()
            If last IsNot Nothing AndAlso _cfg.Contest IsNot Nothing Then
                last.Interject($"{_cfg.UserCall} {ClassQsoContentGenerator.Instance.BuildContestRepeat(last.Persona, _cfg.Contest, ClassQsoContentGenerator.Instance.UserClubMember)}")
                _logLine("··", $"{last.Persona.Callsign} REPEATS ITS EXCHANGE AFTER THE QSO, WITH THE CALL")
                Return False
            End If
        End If

        ' A TU can bring back a caller standing by.
        If action = QsoUserActionKind.Tu Then
            Dim comeback = TakeStandingBy(heardCallers, True)
            If comeback IsNot Nothing Then
                _logLine("··", $"{comeback.Persona.Callsign} STEPS BACK IN — THE TU WAS FOR IT")
                Return Await ReactActiveAsync(comeback, action, sentCall, overSentNumeric, queryElement, overSentReport, overSentMyCall)
            End If
            ' With nobody to come back, a new opening is scheduled 350 ms later.
            OnQsoOpeningAfter(350, False)
            Return False
        End If

        ' A lone question mark counts as a CQ.
        If action = QsoUserActionKind.QuestionMark Then
            OnUserCq(False)
            Return False
        End If

        ' AGN or a call query: the waiting callers call again.
        If action = QsoUserActionKind.Agn OrElse action = QsoUserActionKind.CallQuery Then
            SyncLock _lock
                For Each c In _callers
                    If c.State = ContestCallerState.Waiting Then c.Parked = False
                Next
            End SyncLock
            ' The callers call again after 200 to 699 ms, since Next(500) returns 0 to 499.
            RescheduleWaitingCalls(200 + _rnd.Next(500))
            Return False
        End If

        ' An exchange without a call can be for a caller standing by.
        If action = QsoUserActionKind.ExchangeOnly Then
            Dim comeback = TakeStandingBy(heardCallers, False)
            If comeback IsNot Nothing Then
                _logLine("··", $"{comeback.Persona.Callsign} STEPS BACK IN — THE EXCHANGE WAS FOR IT")
                Return Await ReactActiveAsync(comeback, action, sentCall, overSentNumeric, queryElement, overSentReport, overSentMyCall)
            End If
            SyncLock _lock
                For Each c In _callers
                    If c.State = ContestCallerState.Waiting Then c.Parked = True
                Next
            End SyncLock
            Return False
        End If

        ' Otherwise the waiting callers call again (with lids) or stay parked.
        If _cfg.LidsEnabled Then
            ' The delay is 150 to 649 ms.
            RescheduleWaitingCalls(150 + _rnd.Next(500))
        Else
            SyncLock _lock
                For Each c In _callers
                    If c.State = ContestCallerState.Waiting Then c.Parked = True
                Next
            End SyncLock
        End If
        Return False
    End Function


End Class
End Namespace
