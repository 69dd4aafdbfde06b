Imports System.Net.Http
Imports System.Text.Json
Imports System.Threading
Imports NAudio.Wave
Imports NAudio.Dsp
Imports System.Runtime.InteropServices
Imports Concentus
Imports Concentus.Enums

Namespace CW1
Partial Public Class ClassContestArenaEngine
    Implements IQsoTrainingEngine

    ''' <summary>
    ''' Enters the whole ESM exchange on one key press: call/exch, AGN, my call,
    ''' exchange + log, TU + log, and B4. Every step goes out through the shared
    ''' over pipeline.
    ''' </summary>
    Public Async Function EsmEnterAsync(keySet As QsoFunctionKeySet, fields As QsoEntryFieldsSnapshot, Optional onCallSent As Action = Nothing) As Task Implements IQsoTrainingEngine.EsmEnterAsync
        If Not IsRunning OrElse _cfg Is Nothing Then Exit Function
        If RefuseKeyboardInPaddleCompetition("ESM") Then Exit Function
        Select Case ClassCwMessageMacros.AdviseEnter(BuildEsmState(fields))
            Case EsmActionKind.SendHisCallAndExch
                ' answer with his call + his exchange, and fire the call-sent
                ' hook on this key.
                Await SendHisCallAndExchAsync(keySet, fields, onCallSent)
            Case EsmActionKind.SendAgn
                ' AGN passes no hook. Only keys that send a call fire onCallSent.
                Await SendFunctionKeyAsync(7, keySet, fields, Nothing)
            Case EsmActionKind.SendMyCall
                Await SendFunctionKeyAsync(3, keySet, fields, onCallSent)
            Case EsmActionKind.SendExchAndLog
                ' LogQso may roll the serial; keep the over's own serial so a
                ' later rollback still names the right row.
                Dim serialAtLog = SerialInPlay
                LogQso(fields)
                _loggedQsoSerialOnAir = serialAtLog
                Await SendFunctionKeyAsync(1, keySet, fields, Nothing)
            Case EsmActionKind.SendTuAndLog
                Await SendTuAndLogAsync(keySet, fields)
            Case EsmActionKind.LogOnly
                LogQso(fields)
            Case EsmActionKind.SendB4
                Await TransmitOwnAndReactAsync("QSO B4", QsoUserActionKind.B4, fields, "", Nothing)
            Case EsmActionKind.SendExch
                Await SendFunctionKeyAsync(1, keySet, fields, Nothing)
            Case EsmActionKind.SendTu
                Await SendFunctionKeyAsync(2, keySet, fields, Nothing)
            Case EsmActionKind.SendCq
                Await SendFunctionKeyAsync(0, keySet, fields, Nothing)
        End Select
    End Function

    ''' <summary>
    ''' The single owner-TX gate. Every owner transmission enqueues here; only
    ''' one pump drains the queue at a time, so overs never key on top of each
    ''' other.
    ''' </summary>
    Private Async Function TransmitOwnAndReactAsync(text As String, action As QsoUserActionKind,
                                                    fields As QsoEntryFieldsSnapshot,
                                                    Optional callToken As String = "",
                                                    Optional onCompleted As Action = Nothing) As Task
        If String.IsNullOrWhiteSpace(text) Then Return
        _lastOwnText = text
        _lastOwnAction = action
        ' A call token means a fresh call is being sent: it takes over from any
        ' live-edited call.
        If Not String.IsNullOrWhiteSpace(callToken) Then _liveEditedCall = Nothing
        ' A QRZ query goes out as a CQ.
        Dim queuedAction = action
        ' Only the queued copy becomes a CQ; _lastOwnAction keeps the action the caller passed.
        If PendingOwnTx.IsQrzQuery(text) Then queuedAction = QsoUserActionKind.Cq
        _ownTxQueue.Enqueue(New PendingOwnTx With {.Text = text, .Action = queuedAction, .Fields = fields, .CallToken = callToken, .OnCompleted = onCompleted})
        ' If a pump is already draining, it will take this entry too, so return at once. The
        ' caller's task then finishes before the text is keyed.
        If _ownTxPumpRunning Then Return
        _ownTxPumpRunning = True
        Try
            Await PumpOwnTxQueueAsync()
        Finally
            ' Reset in Finally so a throw or cancellation inside the pump cannot leave the gate
            ' shut and block all later transmissions.
            _ownTxPumpRunning = False
        End Try
    End Function

    Private Async Function PumpOwnTxQueueAsync() As Task
        Dim ws = New CancelContext With {.Engine = Me, .Token = _sessionCts.Token}
        Dim pump = New List(Of PendingOwnTx)

        ' Everything already queued is gathered into one over; the batch is read
        ' and reacted to once the queue has drained.
        While _ownTxQueue.Count > 0
            Dim m = New OwnTxCompletion With {.Context = ws, .PendingTx = _ownTxQueue.Dequeue()}
            _lastOwnTxUtc = Date.UtcNow
            ' Apply the QSO-style doubling at send time, just before the text is keyed.
            If IsQsoStyleSession Then m.PendingTx.Doubled = QsoNoteDoubleAtKeyUp()
            Post(AddressOf m.RaiseAppend)
            LogLine("TX", m.PendingTx.Text)
            ' Capture the abort generation before awaiting the send. An ABORT during the send
            ' bumps it, and the check below then sees a mismatch.
            m.Generation = Volatile.Read(_ownAbortGeneration)
            Dim dropByTheme As Boolean
            ' A message stacked behind another of the same over follows it after the macro spacing.
            If pump.Count > 0 Then Await Task.Delay(MacroGapMs)
            dropByTheme = Await _router.QueueOwnAsync(m.PendingTx.Text, AddressOf IsOwnTxQueueEmpty, m.PendingTx.CallToken)
            ' On stop or cancel the gathered batch is dropped with no reaction. What a run started
            ' since has queued goes out in that run.
            If Not IsRunning Then Exit While
            If m.Context.Token.IsCancellationRequested Then
                ws = New CancelContext With {.Engine = Me, .Token = _sessionCts.Token}
                pump.Clear()
                Continue While
            End If
            If Not dropByTheme Then
                ' The Send did not complete. Unless an ABORT has landed since this
                ' Send was issued, wipe what is still queued and roll back any
                ' partially logged progress.
                If m.Generation = Volatile.Read(_ownAbortGeneration) Then
                    _ownTxQueue.Clear()
                    ResetInterruptedTxProgress()
                End If
                ' The part of the message that was already keyed still counts.
                Dim keyed = KeyedPartOfCutMessage(m.PendingTx)
                If keyed IsNot Nothing Then
                    pump.Add(keyed)
                    PostNote($"TX INTERRUPTED — '{keyed.Text}' WAS ON THE AIR AND COUNTS")
                ElseIf pump.Count = 0 Then
                    ' Nothing at all keyed: nothing to finish or count.
                    PostNote("TX INTERRUPTED — INCOMPLETE OVER DISCARDED; SEND AGAIN")
                    ' The queue was cleared above unless an ABORT landed mid-send. In that case,
                    ' later entries still go out as a fresh over.
                    Continue While
                Else
                    ' Earlier completed messages stay in the batch; the cut one
                    ' is left out.
                    PostNote("TX INTERRUPTED — COMPLETED MESSAGES KEPT; INCOMPLETE MESSAGE DISCARDED")
                End If
            Else
                If m.PendingTx.OnCompleted IsNot Nothing Then Post(AddressOf m.CompleteIfCurrent)
                ' A live-edited call takes precedence over the snapshot's callsign. Sending a call
                ' token clears it.
                m.PendingTx.SentCall = If(_liveEditedCall, m.PendingTx.Fields.Callsign)
                pump.Add(m.PendingTx)
                ' Outside run mode, a completed my-call send marks the call as delivered.
                If Not EffectiveRunMode AndAlso m.PendingTx.Action = QsoUserActionKind.MyCall Then _myCallDelivered = True : _HisCallSent = True
            End If

            _lastOwnTxUtc = Date.UtcNow

            ' A cut send flushes the batch at once rather than waiting for the queue to drain. Any
            ' branch reaching here has added to the pump or found it non-empty, so pump always
            ' holds at least one entry below.
            If _ownTxQueue.Count = 0 OrElse Not dropByTheme Then
                If IsQsoStyleSession Then
                    ' QSO-style: the whole batch is handed over at once.
                    DispatchQsoBatch(pump, m.Context.Token)
                    pump.Clear()
                Else
                    Dim intent = CombineStackedActions(pump)
                    ' The call reacted to is the one sent with the last message in the batch.
                    Dim call0 = pump(pump.Count - 1).SentCall
                    Dim queryElement As String = Nothing
                    Dim tuBeforeCq As Boolean = False
                    Dim reportParsed As Boolean = False
                    Dim keySentNumeric As Boolean = False
                    ' Messages are joined with single spaces before keying markup is stripped, so
                    ' the parse sees one over.
                    Dim ownText = StripKeyingMarkup(String.Join(" ", pump.Select(Function(p) p.Text)))
                    ' Under contest standards the operator's over is parsed as a
                    ' whole to find what was meant.
                    If AppliesContestStandards Then
                        Dim parsed = ClassCwIntentParser.Parse(TokensFromText(ownText), BuildVocabularyContext())
                        ' The parsed action replaces the action combined from the stacked
                        ' messages.
                        intent = parsed.Action
                        queryElement = parsed.QueryElement
                        tuBeforeCq = parsed.TuBeforeCq
                        ' A keyed report is passed on to the reaction.
                        reportParsed = parsed.Rst.Length > 0
                        keySentNumeric = parsed.NumericExchangeValue.Length > 0
                        call0 = CompetitionKeyboardCall(call0, parsed)
                        LogLine("··", $"KEYBOARD OVER READ AS {intent}" & If(tuBeforeCq, " (TU FIRST)", "") &
                                      If(intent = QsoUserActionKind.HisCallOnly, " " & call0, ""))
                    End If
                    Dim exchCarried = keySentNumeric OrElse ClassCwIntentParser.CarriesNumericExchange(ownText) OrElse _cfg.OverCarriesExchangeWord(ownText)
                    ' Under contest standards a his-call-only over carries no exchange.
                    If AppliesContestStandards AndAlso intent = QsoUserActionKind.HisCallOnly Then
                        exchCarried = False
                    End If
                    ' A CQ counts as TU-then-CQ when the parse found a leading TU
                    ' or a TU is among the batched messages.
                    Dim tuThenCq = (intent = QsoUserActionKind.Cq AndAlso
                                    (tuBeforeCq OrElse pump.Any(Function(p) p.Action = QsoUserActionKind.Tu)))
                    UpdateOwnCallDiscipline(intent, tuThenCq, ownText)
                    If intent = QsoUserActionKind.Tu OrElse tuThenCq Then
                        ' The pool hears of a final acknowledgement only when it has an active
                        ' exchange.
                        If _pool IsNot Nothing AndAlso _pool.HasActive Then _pool.OnUserFinalAckSent(tuThenCq)
                    End If
                    FireReaction(ReactToUserActionAsync(intent, call0, m.Context.Token, exchCarried, tuThenCq, queryElement,
                                                        "", False, ownText, reportParsed))
                    pump.Clear()
                End If
            End If
        End While
    End Function

    Private Async Function ReactToUserActionAsync(action As QsoUserActionKind, sentCallText As String, ct As CancellationToken,
                                                  Optional overSentNumeric As Boolean = False,
                                                  Optional tuBeforeCq As Boolean = False,
                                                  Optional queryElement As String = Nothing,
                                                  Optional signOffCall As String = "",
                                                  Optional fromPaddle As Boolean = False,
                                                  Optional overText As String = "",
                                                  Optional reportParsed As Boolean = False) As Task
        ' Read once so the whole reaction uses the same pool even if _pool is replaced meanwhile.
        Dim pool = _pool
        If pool Is Nothing OrElse OverOutsideTheBand(action) Then Return
        Dim carriesReport = reportParsed OrElse OverCarriesReport(overText)
        Dim carriesMyCall = OverCarriesMyCall(overText)
        Dim speedRequest = SpeedRequestIn(overText)
        ' A bare QRS with no other recognised action is treated as a repeat request.
        If speedRequest = "QRS" AndAlso action = QsoUserActionKind.Other Then
            action = QsoUserActionKind.Agn
        End If
        If AppliesContestStandards Then
            Dim rules = ApplyCompetitionOverRules(action, tuBeforeCq, overText, overSentNumeric)
            ' Item4 marks a CQ without the full own call; no station answers it. Items 1 to 3
            ' replace action, tuBeforeCq and overSentNumeric.
            If rules.Item4 Then
                LogLine("··", "CQ WITHOUT YOUR FULL CALL — NOBODY ANSWERS")
                Return
            End If
            action = rules.Item1
            tuBeforeCq = rules.Item2
            overSentNumeric = rules.Item3
        End If
        If Not overSentNumeric AndAlso BarePowerAnswer(pool, overText) Then overSentNumeric = True
        If ReportClosesWithTu(pool, action, overText) Then action = QsoUserActionKind.Tu
        ' Checked after the contest rules, since they may change overSentNumeric.
        If action = QsoUserActionKind.Other AndAlso overSentNumeric Then
            action = QsoUserActionKind.ExchangeOnly
        End If
        If action = QsoUserActionKind.Cq Then
            _vfo?.MarkCq()
            ClaimRunFrequency()
        End If
        If action = QsoUserActionKind.HisCallOnly OrElse action = QsoUserActionKind.HisCallAndExchange Then
            Dim callText = If(sentCallText, "").Trim().ToUpperInvariant()
            ' Only a single complete token counts as delivered. A queried call (with "?") or
            ' several words leave the last delivered call as it was.
            If callText.Length > 0 AndAlso Not callText.Contains("?"c) AndAlso Not callText.Contains(" "c) Then
                _deliveredCall = callText
            End If
        End If
        ' An exchange counts as delivered only for exchange-bearing actions. When the operator
        ' must send a number, it also needs a numeric part in the over.
        NoteDeliveredExchange(action, tuBeforeCq,
                              (action = QsoUserActionKind.HisCallAndExchange OrElse action = QsoUserActionKind.ExchangeOnly) AndAlso
                              (Not _cfg.UserSendsNumber OrElse overSentNumeric), sentCallText)
        Try
            If fromPaddle AndAlso AutoLogEnabled Then AutoLogCaptureCall(action, sentCallText, signOffCall)
            If fromPaddle Then Interlocked.Increment(_paddleOversInDispatch)
            Dim onlyWord = _cfg.Contest IsNot Nothing AndAlso _cfg.Contest.IsFocContest AndAlso OverWords(overText).Contains("ONLY")
            pool.NoteListeningAnnouncement(overText)
            Dim handled As Boolean
            handled = Await pool.HandleUserOverAsync(action, sentCallText, overSentNumeric, tuBeforeCq, queryElement,
                                                     carriesReport, carriesMyCall, speedRequest, onlyWord)
            If fromPaddle Then
                If AutoLogEnabled Then AutoLogAfterDispatch(handled, action)
            ElseIf action = QsoUserActionKind.Cq Then
                ' A keyboard CQ clears the auto-call state once the pool has reacted.
                SetAutoCall("", "CQ")
            End If
        Catch ex As Exception
            ' Failures are logged and not rethrown, so a reaction error does not stop the session.
            LogDiagnostic($"Pool reaction failed: {ex.Message}")
        Finally
            ' Paired with the increment above so the in-dispatch count drops even when handling
            ' throws.
            If fromPaddle Then Interlocked.Decrement(_paddleOversInDispatch)
        End Try
    End Function
End Class
End Namespace
