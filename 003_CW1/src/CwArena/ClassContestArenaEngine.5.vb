Imports System.Threading

Namespace CW1
Partial Public Class ClassContestArenaEngine
    Implements IQsoTrainingEngine

#Region "Replying & QSO handling"

    ' Station reacts to what the user did: answers arrive after a thinking pause, and a partner
    ' that stays unanswered gives up and QSYs.
    Private Async Function ReactQsoAsync(action As QsoUserActionKind, sentCallText As String,
                                         missingElement As String, heardUserCall As String, heardUserName As String,
                                         heardUserQth As Boolean, ct As Threading.CancellationToken,
                                         Optional queryElement As String = Nothing,
                                         Optional tuBeforeCq As Boolean = False,
                                         Optional speedRequest As String = Nothing,
                                         Optional heardUserRst As String = Nothing,
                                         Optional heardUserQthText As String = Nothing,
                                         Optional heardUserText As String = "",
                                         Optional handedOver As Boolean = True) As Task
        ' Only the newest user reaction counts: a pending delayed reply of an earlier TX unit
        ' aborts the moment a newer unit arrives
        Dim gen = Interlocked.Increment(_reactionGen)
        ' The generation is bumped before this return, so even an over sent outside the band
        ' cancels any reply still pending from an earlier over.
        If OverOutsideTheBand(action) Then Return
        ' Sending CQ marks the run frequency
        If action = QsoUserActionKind.Cq Then _vfo?.MarkCq() : ClaimRunFrequency()
        ' Remember the call the user actually delivered: a reporter who missed it later replays it
        If action = QsoUserActionKind.HisCallOnly OrElse action = QsoUserActionKind.HisCallAndExchange Then
            ' Only a single clean token is remembered. Partial calls with "?" and text holding
            ' several calls leave the last delivered call unchanged.
            Dim callNow = (If(sentCallText, "")).Trim().ToUpperInvariant()
            If callNow.Length > 0 AndAlso Not callNow.Contains("?"c) AndAlso
               Not callNow.Contains(" "c) Then _deliveredCall = callNow
        End If
        NoteDeliveredExchange(action, tuBeforeCq, Not String.IsNullOrWhiteSpace(heardUserRst), "")
        ' A dit instead of a goodbye when the user's TU ends with closing dits
        ' (standard and ragchew styles only)
        Dim styleId = _cfg.Style.Id
        Dim isStandardOrRagchew = styleId = "standard" OrElse styleId = "ragchew"
        Dim replyWithDit As Boolean = isStandardOrRagchew AndAlso action = QsoUserActionKind.Tu AndAlso
                                      EndsWithClosingDits(heardUserText)
        ' An active QSO, a CQ or a B4 ends any pending courtesy return
        Dim strongAvailability As Boolean = QsoHasActivePartner OrElse
                                            action = QsoUserActionKind.Cq OrElse
                                            action = QsoUserActionKind.B4
        ' This is cleared before the pool may swallow the over below, so a stolen CQ still ends
        ' the courtesy window.
        If strongAvailability Then _courtesyCaller = Nothing

        ' A user CQ hits a running QSO and a waiting pile-up: a locked-in stranger may QRM it
        Dim pool = _pool
        If pool IsNot Nothing AndAlso pool.OfferToQrmStranger(action, QsoHasActivePartner) Then Return
        ' Anyone heard earlier on the run frequency will answer the user once again
        pool?.AnswerStationsCheckingFrequency()

        ' No partner yet and a waiting pile-up: a call that matches none of the waiting callers
        ' makes the pile-up call again
        If Not QsoHasActivePartner AndAlso action <> QsoUserActionKind.Cq AndAlso
           QsoPileUpSnapshot().Count > 0 AndAlso PickFromQsoPileUp(sentCallText) Is Nothing Then
            Select Case action
                Case QsoUserActionKind.MyCall, QsoUserActionKind.HisCallOnly, QsoUserActionKind.HisCallAndExchange,
                     QsoUserActionKind.ExchangeOnly, QsoUserActionKind.Agn, QsoUserActionKind.NrQuery,
                     QsoUserActionKind.CallQuery
                    ' The same pile-up calls again with no new joiners. Only a bare "?" below
                    ' brings extra callers in.
                    Await RaisePileUpAsync(QsoPileUpSnapshot(), 0, _cfg.MyCall, ct)
                    Return
                Case QsoUserActionKind.QuestionMark
                    Dim snapshot = QsoPileUpSnapshot()
                    Await RaisePileUpAsync(snapshot, QsoPileUpJoiners(snapshot.Count), _cfg.MyCall, ct)
                    Return
            End Select
        End If

        If _vfo IsNot Nothing Then
            Dim blocker = PartnerCaller()
            ' A partner audibly beyond ±400 Hz of the TX frequency is left behind
            If blocker IsNot Nothing AndAlso QsoHasActivePartner AndAlso blocker.FrequencyHz > 0 AndAlso
               Math.Abs(blocker.FrequencyHz - _vfo.TxHz) > 400 Then LeavePartnerBehind(blocker)
            ' No partner: a band station may take the over; a declined engagement ends here
            If Not QsoHasActivePartner AndAlso _band IsNot Nothing AndAlso QsoOverEngagesBandStation(action) Then
                ' True means a band station took the over as partner, and handling goes on with
                ' it.
                If (Await EngageQsoBandStationAsync(action, sentCallText, ct)) = False Then Return
            End If
        End If

        ' Without a partner, every path ends at the return below. The partner logic after this
        ' block never runs.
        If Not QsoHasActivePartner Then
            If replyWithDit Then
                Await ReplyClosingDitsAsync(gen, ct)
            ElseIf CourtesyWindowAnswers(action, queryElement) Then
                ' Within the courtesy window the last partner answers once more
                Await ReplyCourtesyAsync(action, queryElement, gen, ct)
            Else
                ' CQ answers live in the caller pool
                If action = QsoUserActionKind.Cq Then
                    ShowMacroHintOnce()
                    ShowActivatorRefHintOnce()
                    ' An occupant of the frequency may protest the CQ first
                    If pool IsNot Nothing AndAlso Await pool.OccupantProtestsCqAsync() Then Return
                    Await HandleCqWithoutOperatorAsync(heardUserCall, gen, ct)
                ElseIf action = QsoUserActionKind.Qrl Then
                    ' "Is the frequency in use?": the pool answers
                    If pool Is Nothing Then Return
                    ' The argument is false only in search-and-pounce mode.
                    Await pool.AnswerFrequencyCheckAsync(Not (_cfg.QsoMode = QsoTrainerMode.SearchPounce))
                ElseIf action = QsoUserActionKind.Qsy AndAlso pool IsNot Nothing Then
                    ' QSY asked: occupants of the frequency may object
                    Await pool.DefendAgainstQsyAsync()
                End If
            End If
            Return
        End If

        Dim partner = PartnerCaller()
        Dim op = ActiveOp()
        ' The partner caller and the active operator must be the same station. If they have
        ' drifted apart, the over is ignored rather than answered by the wrong one.
        If op Is Nothing OrElse partner Is Nothing OrElse partner.Op IsNot op Then Return

        ' User CQs while the partner is CQing: in S&P the user should answer, otherwise the station QSYs
        If action = QsoUserActionKind.Cq AndAlso op.State = QsoOperatorState.Cqing Then
            ' In S&P the partner keeps its CQ and nothing changes, so the user can still answer
            ' it.
            If _cfg.QsoMode = QsoTrainerMode.SearchPounce Then
                PostNote($"S&P MODE — ANSWER {op.Persona.Callsign}, YOUR OWN CQ FINDS NO TAKERS HERE")
                Return
            End If
            ' The partner is dropped first, so the user's CQ is then handled as if no operator
            ' were there.
            op.State = QsoOperatorState.Gone
            DropPartner(partner)
            _currentQsoIsSp = False
            PostNote($"{op.Persona.Callsign} QSYED — FREQUENCY IS YOURS")
            Await HandleCqWithoutOperatorAsync(heardUserCall, gen, ct)
            Return
        End If

        ' TU before the CQ: a partner that already sent its exchange finishes the QSO in the same cycle
        Dim handOverNow As Boolean = action = QsoUserActionKind.Cq AndAlso tuBeforeCq AndAlso
                                     op.HasSentExchange

        ' QSO timing starts with the first reaction
        If Not _qsoTiming Then _qsoStartUtc = DateTime.UtcNow : _qsoTiming = True

        ' Captured before ReactTo changes the state. It is needed to hold back a completed QSO
        ' until its reply airs, and to hand the state back when the reply is held.
        Dim stateBefore = op.State
        ' A hand-over is answered as a TU
        Dim reaction = op.ReactTo(If(handOverNow, QsoUserActionKind.Tu, action), sentCallText, missingElement, heardUserCall,
                                  heardUserName, heardUserQth, queryElement, speedRequest, heardUserRst, heardUserQthText,
                                  handedOver)
        Dim spStation = _spStation
        If spStation IsNot Nothing AndAlso ReferenceEquals(spStation.Op, op) AndAlso
           op.State <> QsoOperatorState.Cqing AndAlso spStation.State = ArenaBandStationState.Cqing Then spStation.BeginUserQso()

        ' Fill requests are counted
        If reaction.IsFillRequest Then _fillsRequested += 1

        ' Waiting for the user's over on purpose: only one note and the answer repeat watch,
        ' no QSO end, no courtesy return
        If reaction.WaitsForUserOver Then
            ' The note appears once while the flag stays set. The answer repeat watch is armed on
            ' every such reaction.
            If Not _handOverNoteShown Then
                _handOverNoteShown = True
                PostNote(
                    $"{op.Persona.Callsign} WAITS FOR YOUR REPORT — SEND IT (F2) OR HAND OVER WITH K / KN / BK / HW?")
            End If
            ArmAnswerRepeatWatch(op, ct, True)
            Return
        End If

        ' Fatigue/abuse: the partner quits and the QSO is abandoned
        If reaction.AbortedByStation Then
            ' The pause is 400 to 1299 ms scaled by the persona. A factor of 1.5 gives 600 to 1949
            ' ms.
            If Not (Await ClassArenaQuietWait.Slept(
                CInt((400 + _rnd.Next(900)) * op.Persona.ReactionSpeedFactor), ct)) OrElse
               Not IsRunning OrElse ct.IsCancellationRequested OrElse Not IsCurrentPartner(op) Then Return

            ' A station that has had enough says so first
            If reaction.ResponseText IsNot Nothing Then Await PlayQsoPartnerAsync(partner, reaction.ResponseText)
            ' This counts whether or not a parting text was sent.
            _abandonedQsos += 1
            PostNote($"{op.Persona.Callsign} GAVE UP — QRM AT ITS END, NIL COPY (NOT A LOGGABLE QSO)")
            LogLine("··", $"{op.Persona.Callsign} ABORTED THE QSO (QRM AT ITS END)")
            ClearOperator()
            Return
        End If

        ' The dit replaces only a final reply. Unfinished QSOs keep their normal text.
        If reaction.QsoComplete AndAlso replyWithDit Then reaction.ResponseText = ClassQsoContentGenerator.Instance.BuildDitFinal()

        ' A complete QSO with a final reply keeps its prior state until the reply has aired
        If reaction.QsoComplete AndAlso reaction.ResponseText IsNot Nothing Then
            ' ReactTo may already have moved the operator to Done or Gone. Restoring the prior
            ' state keeps the Gone branch below from clearing the partner before the final reply
            ' has aired. The state is set to Done further down.
            op.State = stateBefore
        End If

        ' The station left: note why and count an abandoned QSO unless it was a B4
        If op.State = QsoOperatorState.Gone Then
            ' A worked-before partner leaving is not counted as an abandoned QSO.
            If action = QsoUserActionKind.B4 Then
                PostNote($"WORKED B4 — {op.Persona.Callsign} QSYS")
            ElseIf action = QsoUserActionKind.Cq Then
                _abandonedQsos += 1
                PostNote($"{op.Persona.Callsign} QSYED")
            Else
                _abandonedQsos += 1
                PostNote($"{op.Persona.Callsign} GAVE UP — NO REPLY ANYMORE")
            End If
            ClearOperator()
            ' A CQ goes on without an operator
            If action = QsoUserActionKind.Cq Then
                Await HandleCqWithoutOperatorAsync(heardUserCall, gen, ct)
            End If
            Return
        End If

        ' A hand-over reply follows quickly, after 250 to 649 ms. Other replies use the persona's
        ' think time plus any extra delay the reaction asks for.
        If reaction.ResponseText IsNot Nothing Then
            ' Thinking time comes first, then the reply — the user may reply within this window
            If Not (Await ClassArenaQuietWait.Slept(
                If(handOverNow,
                   CInt(250 + _rnd.Next(400)),
                   CInt(StationPolicy.ThinkTimeMs(_rnd, op.Persona.ReactionSpeedFactor) + reaction.ExtraDelayMs)), ct)) OrElse
               Not IsRunning OrElse ct.IsCancellationRequested OrElse Not IsCurrentPartner(op) Then Return
            ' A newer user over supersedes this reply
            If gen <> _reactionGen Then
                LogLine("··", $"{op.Persona.Callsign} REPLY SUPERSEDED — A NEWER USER OVER ARRIVED")
                Return
            End If
            ' The user keyed meanwhile: the reply is held
            If QsoUserBusy Then
                LogLine("··", $"{op.Persona.Callsign} HELD ITS REPLY — USER KEYED FIRST")
                ' The reply is dropped, and the operator gets back the state it had before this
                ' over.
                op.ReplyNotAired(stateBefore)
                Return
            End If
            ' Re-check after playback: a newer user over is not answered late
            If Not (Await PlayQsoPartnerAsync(partner, reaction.ResponseText)) OrElse Not IsRunning OrElse
               ct.IsCancellationRequested OrElse gen <> _reactionGen OrElse Not IsCurrentPartner(op) Then Return
            ' The station asks for the missing element again
            If reaction.IsFillRequest Then
                Dim fillName As String
                Select Case op.LastFillElement
                    Case "RST" : fillName = "RST"
                    Case "NAME" : fillName = "NAME"
                    Case "QTH" : fillName = "QTH"
                    Case "REF" : fillName = "REFERENCE"
                    ' Any other element, including none, is shown as EXCHANGE.
                    Case Else : fillName = "EXCHANGE"
                End Select
                PostNote($"{op.Persona.Callsign} ASKS FOR YOUR {fillName} AGAIN — SEND IT (F2 / ENTER)")
            End If
            ' Incomplete QSO: watch whether the user answers, otherwise the station falls silent
            If Not reaction.QsoComplete AndAlso QsoHasActivePartner Then ArmAnswerRepeatWatch(op, ct, False)
        End If

        If reaction.QsoComplete Then
            op.State = QsoOperatorState.Done
            If Not replyWithDit AndAlso Not handOverNow Then
                ' The partner may come back for a courtesy return
                _courtesyCaller = partner
                ' The courtesy window lasts 40 s from now, with a fresh reply count. It is not
                ' opened after a closing dit or a hand-over.
                _courtesyUntilUtc = DateTime.UtcNow.AddSeconds(40)
                _courtesyReplies = 0
            End If
            ' The operator is cleared only after the state is set to Done, so the courtesy caller
            ' keeps a finished QSO.
            ClearOperator()
            ' After a hand-over the CQ goes on at once
            If handOverNow Then Await HandleCqWithoutOperatorAsync(heardUserCall, gen, ct) : Return
            ' Next: the waiting pile-up or a tail ender
            If QsoPileUpSnapshot().Count > 0 Then CallPileUpAfterQso(ct) Else MaybeSpawnTailEnder(ct)
        End If
    End Function

#End Region

End Class
End Namespace
