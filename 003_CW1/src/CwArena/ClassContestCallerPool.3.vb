Namespace CW1
Partial Friend Class ClassContestCallerPool

    ' The user-scheduled hook: a caller reacts to what the user keyed. It asks
    ' its operator what to send, pauses for the pacing, plays the line and arms
    ' the operator's active nudge. Returns True when its part closed the QSO out.
    Private Async Function ReactActiveAsync(caller As ClassContestCaller,
                                            action As QsoUserActionKind,
                                            sent As String,
                                            Optional overSentNumeric As Boolean = False,
                                            Optional queryElement As String = Nothing,
                                            Optional overSentReport As Boolean = False,
                                            Optional overSentMyCall As Boolean = False) As Task(Of Boolean)
        ' This snapshot is compared after the think-time wait to detect a newer keying into this
        ' caller.
        Dim interactionSnapshot As Integer
        SyncLock _lock
            caller.InteractionSeq += 1
            caller.QuietNudges = 0
            interactionSnapshot = caller.InteractionSeq
            ' a fresh keying supersedes anything held from an earlier round
            caller.HeldReply = Nothing
        End SyncLock

        ' A report-shaped answer may stand in for the number: taken as the
        ' serial when the contest sends no report, or when the operator's last
        ' fill request was for the NR and the report is already in.
        If overSentReport AndAlso Not overSentNumeric AndAlso
           Not caller.UserSentNumeric AndAlso
           _cfg.UserNumberCanLookLikeReport AndAlso _cfg.UserSendsNumber AndAlso
           _cfg.Contest IsNot Nothing Then
            ' Without RST a report-shaped answer can only be the serial. With RST it counts only
            ' once the report is in and NR was the last fill asked.
            If Not _cfg.Contest.UsesRst OrElse
               (caller.UserSentReport AndAlso caller.Op.LastFillElement = "NR") Then
                overSentNumeric = True
                _logLine.Invoke("··", String.Format("{0} TAKES THE REPORT-SHAPED ANSWER AS THE NUMBER",
                    caller.Persona.Callsign))
            End If
        End If

        If overSentNumeric Then
            caller.UserSentNumeric = True
        End If
        If overSentReport Then
            caller.UserSentReport = True
        End If

        ' Once the bye has gone out, a TU or any other keying closes it.
        If caller.AwaitingTuConfirm Then
            ' Any other action leaves the TU confirmation pending.
            If (action = QsoUserActionKind.Tu) OrElse
                (action = QsoUserActionKind.Other) Then
                caller.AwaitingTuConfirm = False
                action = QsoUserActionKind.Tu
            End If
        End If

        Dim quitOnTuConfirm As Boolean = False
        ' The caller asked the user to confirm its callsign.
        If caller.AwaitingCallConfirm Then
            Dim seePlainCall As Boolean = (action = QsoUserActionKind.Tu) OrElse
                (action = QsoUserActionKind.Other) OrElse
                (action = QsoUserActionKind.HisCallOnly)
            Dim regCall As String = If(_cfg.UserCall, "").Trim().ToUpperInvariant()
            Dim rstValue As String = ""
            ' Keep only tokens other than the user's call that hold both a digit and a letter, so
            ' "TU" or "599" never count as a callsign.
            Dim callTokens As List(Of String) = If(sent, "").ToUpperInvariant().Split(
                {" "c}, StringSplitOptions.RemoveEmptyEntries).Where(
                Function(ee As String) ee <> regCall AndAlso ee <> rstValue AndAlso
                    ee.Any(Function(ch As Char) Char.IsDigit(ch)) AndAlso
                    ee.Any(Function(ch As Char) Char.IsLetter(ch))).ToList()
            ' the user keyed a callsign, but none of it is the caller's own
            Dim keyedOtherCall As Boolean = (callTokens.Count > 0) AndAlso
                Not callTokens.Any(Function(ee As String) ee = caller.Persona.Callsign)
            If overSentReport Then
                ' the exchange came with the callsign: the call is implicit
                caller.AwaitingCallConfirm = False
            ElseIf seePlainCall AndAlso keyedOtherCall Then
                ' a busted callsign came back - the caller repeats its call
                Await PlayActiveLineAsync(caller, BuildCallConfirmQuery(caller.Persona.Callsign))
                ArmActiveNudge(caller)
                Return False
            ElseIf seePlainCall Then
                ' no other callsign keyed - the call counts as confirmed
                caller.AwaitingCallConfirm = False
                ' Confirming the call also stands for the report, and the operator hears of it
                ' through ReactToCallConfirmed instead of ReactTo.
                caller.UserSentReport = True
                quitOnTuConfirm = True
                action = QsoUserActionKind.Tu
            ElseIf action = QsoUserActionKind.QuestionMark Then
                ' an explicit query may get a short holding reply first
                If _rnd.NextDouble() < 0.4 Then
                    ' 40% of explicit queries get one of these five replies, each equally likely.
                    Dim shortReplies As String() = {"R", "EN", "OK", "QSL", "R R"}
                    Dim shortReply As String = shortReplies(_rnd.Next(5))
                    ' Nothing is played when the wait reports it did not complete.
                    If Not Await ClassArenaQuietWait.Slept(Pace(150 + _rnd.Next(HeldReplyGraceMs)), _ct) Then
                        Return False
                    End If
                    ' Sounding is reset in Finally so a failed play never leaves the caller marked
                    ' as sounding.
                    caller.Sounding = True
                    Try
                        Await PlayCallerAsync(caller, shortReply)
                    Finally
                        caller.Sounding = False
                    End Try
                End If
                ArmActiveNudge(caller)
                Return False
            End If
        End If

        Dim userCqing As Boolean = (caller.Op.State = QsoOperatorState.Cqing)
        Dim myCallKeyed As Boolean = action = QsoUserActionKind.MyCall OrElse overSentMyCall
        ' While the user is CQing and a partial copy is pending, the caller does not ask again for
        ' the user's call.
        Dim partialWhileCqing As Boolean = userCqing AndAlso caller.PartialMyCall IsNot Nothing

        ' The caller still needs the user's call: ask for it unless it just came.
        If caller.NeedsMyCallAgain AndAlso Not partialWhileCqing Then
            If myCallKeyed Then
                caller.NeedsMyCallAgain = False
            Else
                Await PlayActiveLineAsync(caller, PickMyCallQuery(caller.PartialMyCall))
                ArmActiveNudge(caller)
                Return False
            End If
        End If

        ' the user repaired a busted or partial copy of his call
        Dim quitOnTu As Boolean = (caller.BustedMyCall IsNot Nothing OrElse caller.PartialMyCall IsNot Nothing) AndAlso
            myCallKeyed AndAlso Not userCqing
        If quitOnTu Then
            caller.BustedMyCall = Nothing
            caller.PartialMyCall = Nothing
        End If

        ' Outside FOC contests the club-member argument is always True.
        Dim missing As String = MissingElementFor(_cfg, caller.UserSentNumeric, caller.UserSentReport, action,
            _cfg.Contest Is Nothing OrElse Not _cfg.Contest.IsFocContest OrElse caller.Persona.ClubMember)

        Dim prevState As QsoOperatorState = caller.Op.State
        Dim reaction As QsoOperatorReaction = If(quitOnTuConfirm, caller.Op.ReactToCallConfirmed(),
            caller.Op.ReactTo(action, sent, missing, Nothing, Nothing, False, queryElement, Nothing, Nothing, Nothing, True))
        If reaction.IsFillRequest Then _fillRequested.Invoke()

        ' after a repaired call a contact still undone repeats the exchange
        If quitOnTu AndAlso Not reaction.QsoComplete AndAlso
             Not reaction.IsFillRequest AndAlso _cfg.Contest IsNot Nothing Then
            reaction.ResponseText = ClassQsoContentGenerator.Instance.BuildContestRepeat(
                caller.Persona, _cfg.Contest, ClassQsoContentGenerator.Instance.UserClubMember)
        End If

        ' a band station leads its reply with the user's call as it copied it
        If caller.BandStation IsNot Nothing AndAlso
            reaction.ResponseText IsNot Nothing AndAlso
            (userCqing OrElse quitOnTu OrElse caller.BustedMyCall IsNot Nothing OrElse
            caller.PartialMyCall IsNot Nothing) Then
            Dim myPartial As String = _cfg.UserCall
            Dim partialResponse As String = reaction.ResponseText

            ' When quitOnTu is set, BustedMyCall and PartialMyCall were already cleared above, so
            ' the replacements below never apply and the user's full call is used.
            If quitOnTu AndAlso reaction.QsoComplete Then
                partialResponse = $"{myPartial} TU"
            Else
                If Not partialResponse.Contains(myPartial) Then
                    partialResponse = $"{myPartial} {partialResponse}"
                End If
                ' Swap the user's call for the copy the caller holds, so the reply shows how it
                ' heard the call.
                If caller.BustedMyCall IsNot Nothing Then
                    partialResponse = partialResponse.Replace(myPartial, caller.BustedMyCall)
                ElseIf caller.PartialMyCall IsNot Nothing Then
                    partialResponse = partialResponse.Replace(myPartial, caller.PartialMyCall)
                End If
            End If

            reaction.ResponseText = partialResponse
        End If

        ' in a signal-report contest a fill request becomes a repeat of the
        ' caller's own call, waiting for the user to confirm it
        If reaction.IsFillRequest AndAlso reaction.ResponseText IsNot Nothing AndAlso
            _cfg.Contest IsNot Nothing AndAlso _cfg.Contest.Kind = ContestExchangeKind.SignalReport Then
            reaction.ResponseText = BuildCallConfirmQuery(caller.Persona.Callsign)
            ' The user's next keying then goes through the callsign-confirmation branch above.
            caller.AwaitingCallConfirm = True
            _logLine.Invoke("··", String.Format("{0} REPEATS ITS CALL INSTEAD OF AGN? (5NN PILE-UP)",
                caller.Persona.Callsign))
        End If

        ' A departing caller is removed and the frequency reopens after 500 ms. This is not a
        ' completion, so False is returned.
        If caller.Op.State = QsoOperatorState.Gone Then
            _abandoned.Invoke()
            _note.Invoke(If(action = QsoUserActionKind.Qsy,
                String.Format("{0} QSYED", caller.Persona.Callsign),
                String.Format("{0} GAVE UP", caller.Persona.Callsign)))
            RemoveCaller(caller)
            OpenFrequencyAfter(caller, 500, False)
            Return False
        End If

        Dim holdBurst As Boolean = False
        If reaction.ResponseText IsNot Nothing Then
            If Not Await ClassArenaQuietWait.Slept(Pace(_cfg.Policy.ThinkTimeMs(_rnd,
                caller.Persona.ReactionSpeedFactor)) + reaction.ExtraDelayMs, _ct) Then
                Return False
            End If
            SyncLock _lock
                ' The reply is held if the caller is gone, the user keyed into this caller again
                ' during the think time (the sequence moved past the snapshot), or the user is
                ' transmitting right now.
                holdBurst = (caller.State = ContestCallerState.Gone OrElse
                    caller.InteractionSeq <> interactionSnapshot OrElse _userTransmitting)
                If Not holdBurst Then caller.Sounding = True
            End SyncLock

            ' The user keyed into this caller while it thought its reply through.
            ' A real operator holds the turn, so the unsaid reply waits for the
            ' user to finish.
            If holdBurst Then
                _logLine.Invoke("··", String.Format("{0} HELD ITS REPLY — USER KEYED FIRST",
                    caller.Persona.Callsign))
                ' Capture the state before ReplyNotAired rolls the operator back to prevState, so
                ' the held reply keeps the state it was produced in.
                Dim preHoldState As QsoOperatorState = caller.Op.State
                caller.Op.ReplyNotAired(prevState)
                Dim holdNow As Boolean = False
                SyncLock _lock
                    ' Only an unfinished contact of a still active caller with no newer keying is
                    ' held. If the user has already stopped sending, it is replayed at once;
                    ' otherwise it stays in HeldReply.
                    If Not reaction.QsoComplete AndAlso
                        caller.State = ContestCallerState.Active AndAlso
                        caller.InteractionSeq = interactionSnapshot Then
                        caller.HeldReply = reaction.ResponseText
                        caller.HeldReplyState = preHoldState
                        caller.HeldReplySeq = interactionSnapshot
                        holdNow = Not _userTransmitting
                    End If
                End SyncLock
                If holdNow Then ReplayHeldReplyAfterTx()
            Else
                Try
                    ' The play starts first so ConfirmAtTuAsync runs while the line is still
                    ' sounding; the play itself is awaited last.
                    Dim pendingPlay As Task(Of Boolean) = PlayCallerAsync(caller, reaction.ResponseText)
                    If reaction.QsoComplete Then
                        Await ConfirmAtTuAsync(caller, pendingPlay)
                    End If
                    Await pendingPlay
                Finally
                    caller.Sounding = False
                End Try
            End If
        End If

        If reaction.QsoComplete Then
            SyncLock _lock
                _lastCompleted = caller
            End SyncLock
            _cfg.QsoCompleted?.Invoke(caller)
            RemoveCaller(caller)
            DriftSplitClusters(caller.FrequencyHz)
            ' A completed contact reopens the frequency sooner (350 ms) than an abandoned one.
            OpenFrequencyAfter(caller, 350, True)
            Return True
        End If

        ' A held reply is still to be aired, so no nudge is armed for it.
        If Not holdBurst Then ArmActiveNudge(caller)
        Return False
    End Function

    ' The caller did not hear the TU: it asks whether the QSO is good, by
    ' repeating its exchange or with a short query.
    Private Async Function AskWhetherQsoIsGoodAsync(partner As ClassContestCaller) As Task(Of Boolean)
        ' The next TU or other keying then closes the contact through the AwaitingTuConfirm branch
        ' of ReactActiveAsync.
        partner.AwaitingTuConfirm = True
        Dim here As String = partner.Persona.Callsign
        _logLine.Invoke("··", String.Format("{0} DID NOT HEAR THE TU — IT WENT UNDER ITS EXCHANGE",
            here))
        ' With a contest: 50% repeat the exchange, 30% "OK?", 20% "?". Without one the repeat is
        ' skipped and "OK?" takes 80%.
        Dim pick As Double = _rnd.NextDouble()
        Dim query As String =
            If(pick < 0.5 AndAlso _cfg.Contest IsNot Nothing,
               ClassQsoContentGenerator.Instance.BuildContestRepeat(partner.Persona, _cfg.Contest,
               ClassQsoContentGenerator.Instance.UserClubMember),
               If(pick < 0.8,
                  $"OK? DE {here}",
                  $"? DE {here}"))
        Await PlayActiveLineAsync(partner, query)
        ArmActiveNudge(partner)
        Return False
    End Function

End Class
End Namespace
