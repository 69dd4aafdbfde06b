Imports System.Threading

Namespace CW1

Partial Public Class ClassContestArenaEngine

    ''' <summary>Keys text over CW for the logger program rather than a human or the paddle.
    ''' The text is already sent, so the session reacts as if the operator had just keyed
    ''' those words.</summary>
    Public Async Function SubmitKeyedOverAsync(text As String, wpm As Integer,
                                               cutShort As Boolean) As Task
        If Not IsRunning OrElse _cfg Is Nothing OrElse RefuseKeyboardInPaddleCompetition("LOGGER TX") Then Return
        Dim cleaned = StripKeyingMarkup(If(text, "")).ToUpperInvariant()
        If cutShort Then
            ' Clearing a queued CQ: the leftover queue entry never finished keying, so
            ' whatever made it to the air is an unfinished over. Key it WHOLE — complete
            ' every word already transmitted — so the partner reacts to a fair block, not
            ' a truncated fragment.
            Dim whole = ClassQsoOwnTxKeyer.CompleteWords(cleaned, If(text, "").EndsWith(" "c))
            ' CompleteWords keeps only fully keyed words. A trailing space marks the last word as
            ' finished. An empty result means no whole word reached the air.
            If whole.Length = 0 Then
                PostNote("LOGGER TX CLEARED — INCOMPLETE OVER DISCARDED")
                Return
            End If
            LogLine("··", $"LOGGER TX CLEARED — KEYED WHOLE: {whole}")
            cleaned = whole
        End If
        ' Runs of spaces are collapsed and the ends trimmed, e.g. "CQ  TEST " becomes "CQ TEST".
        ' This lets the single-space split below produce no empty tokens.
        Dim sp = String.Join(" ", cleaned.Split(New Char() {" "c},
            StringSplitOptions.RemoveEmptyEntries))
        If sp.Length = 0 Then Return
        ' A WPM the logger keys at re-syncs the session before the text is processed.
        If wpm >= 5 AndAlso wpm <= 99 AndAlso
           wpm <> _cfg.Wpm Then
            SetOwnWpm(wpm, False)
            LogLine("··", $"WPM SYNC — THE LOGGER KEYS {wpm} WPM, SESSION FOLLOWS")
            Post(Sub() ApplyWpm(wpm))
        End If
        ' QSO style: the dialogue manager decides whether this over is taken.
        If IsQsoStyleSession AndAlso QsoPaddleOverDoubled(sp) Then Return
        _lastOwnText = sp
        _lastOwnAction = QsoUserActionKind.Other
        Post(Sub() ShowOwnInTx(sp))
        LogLine("TX", $"(LOGGER) {sp}")
        Dim sendTokens = sp.Split(" "c).Select(
            Function(s) New CwToken(s, "")).ToList
        Await ProcessDecodedOverCoreAsync(sendTokens, sp,
            hadErrorSign:=False, QsoConversationKind.OwnTx,
            postRawText:=False, externallyKeyed:=True)
    End Function

    ''' <summary>
    ''' Fired by the decoder when the operator paddles a finished over. Overs that arrive
    ''' while the box keys the operator's own message or the logger's text are echoes and
    ''' are ignored.
    ''' </summary>
    Private Async Sub Paddle_OverCompleted(tokens As List(Of CwToken),
                                           rawText As String, hadErrorSign As Boolean)
        ' As an Async Sub, any exception escaping here would go unobserved by the caller and reach
        ' the synchronization context. The Try keeps failures in the diagnostic log.
        Try
            If Not IsRunning OrElse _cfg Is Nothing Then Return
            ' The echo flags are read with Volatile so a value set on another thread is seen here.
            If Volatile.Read(_paddleOverIsOwnBoxEcho) Then
                LogLine("··", $"PADDLE OVER '{rawText}' WHILE THE BOX KEYED YOUR MESSAGE — IGNORED (THE BOX REPORTS ITS OWN KEYING)")
                Return
            End If
            If Volatile.Read(_paddleOverIsLoggerEcho) OrElse LoggerKeyedRecently Then
                LogLine("··", $"PADDLE OVER '{rawText}' WHILE THE LOGGER KEYED — IGNORED (THE BOX KEYED THE LOGGER'S TEXT)")
                Return
            End If
            If IsQsoStyleSession Then
                ' QSO style: the dialogue manager decides whether this over is taken.
                If QsoPaddleOverDoubled(rawText) Then Return
            Else
                ' Adopt a WPM change first so the decode prints at the live rate.
                AdoptLiveWpmIfChanged()
            End If
            Await ProcessDecodedOverAsync(tokens, rawText, hadErrorSign, QsoConversationKind.OwnPaddle,
                                          True)
        Catch ex As Exception
            LogDiagnostic($"Paddle over handling failed: {ex.Message}")
        End Try
    End Sub

    ''' <summary>Keys plain text over CW and reacts to it like a finished own over. The
    ''' router approves it first; an aborted send keeps only the words that went out.</summary>
    Public Async Function SendFreeTextAsync(text As String) As Task Implements IQsoTrainingEngine.SendFreeTextAsync
        If Not IsRunning OrElse _cfg Is Nothing OrElse RefuseKeyboardInPaddleCompetition("FREE TX") OrElse
           String.IsNullOrWhiteSpace(text) Then Return

        If IsQsoStyleSession Then QsoNoteDoubleAtKeyUp()
        Dim txt = text.Trim().ToUpperInvariant()
        _lastOwnText = txt
        _lastOwnAction = QsoUserActionKind.Other

        Post(Sub() ShowOwnInTx(txt))
        LogLine("TX", txt)

        ' Hold this session's own-abort generation across the approval, so an abort in
        ' this very window is recognised below.
        Dim token = _sessionCts.Token
        ' Capture the abort generation before awaiting the router. If it has changed by the time
        ' approval returns, an own abort happened during the wait.
        Dim grantedGeneration = Volatile.Read(_ownAbortGeneration)
        Dim allowed = Await _router.QueueOwnAsync(txt, Nothing, "")
        ' The session may have stopped or been cancelled while the router held the text. Nothing
        ' more is shown or processed then.
        If Not IsRunning OrElse token.IsCancellationRequested Then Return
        If Not allowed Then
            ' Interrupted-TX progress is reset only when no new own abort was counted during the
            ' approval wait. An abort in that window keeps its progress.
            If grantedGeneration = Volatile.Read(_ownAbortGeneration) Then
                ResetInterruptedTxProgress()
            End If
            ' ESC never truncates a transmission silently. The operator sees how much
            ' actually went out (it counts for the other party) or is told to send again.
            Dim cutShortText = If(_router.LastOwnAbortKeyedWords, "").Trim().ToUpperInvariant()
            If cutShortText.Length = 0 Then
                PostNote("TX INTERRUPTED — INCOMPLETE OVER DISCARDED; SEND AGAIN")
                Return
            End If
            LogLine("··", $"TX CUT BY ESC — KEYED WHOLE: {cutShortText}")
            PostNote($"TX INTERRUPTED — '{cutShortText}' WAS ON THE AIR AND COUNTS")
            txt = cutShortText
        End If

        ' QSO style: the dialogue manager decides whether this text is taken.
        If IsQsoStyleSession AndAlso QsoFreeTextDoubled() Then Return

        Dim tokenStrings = txt.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim tokens = tokenStrings.Select(Function(s) New CwToken(s, "")).ToList()
        If tokens.Count = 0 Then Return
        Await ProcessDecodedOverAsync(tokens, txt, False, QsoConversationKind.OwnTx,
                                      False)
    End Function

    ''' <summary>
    ''' The reaction core for every own transmission: free text, the logger speaking for
    ''' the operator, and the operator's paddle overs all reach this single body. It sees
    ''' only the tokens that actually went over the air.
    ''' </summary>
    Private Async Function ProcessDecodedOverCoreAsync(tokens As List(Of CwToken),
                                                       rawText As String, hadErrorSign As Boolean,
                                                       displayKind As QsoConversationKind,
                                                       postRawText As Boolean,
                                                       externallyKeyed As Boolean) As Task
        If Not IsRunning OrElse _cfg Is Nothing Then Return

        ' QSO partner style: the dialogue manager handles the over.
        If IsQsoStyleSession Then
            Await ProcessQsoOverAsync(tokens, rawText, hadErrorSign, displayKind, postRawText)
            Return
        End If

        ' Take the session's token now, so the reaction below stays tied to this session even if a
        ' new one starts during the await.
        Dim token = _sessionCts.Token
        _lastOwnTxUtc = DateTime.UtcNow
        If postRawText Then
            ' A corrected send shows the retracted word marked with its EEEE.
            Dim displayText = rawText & If(hadErrorSign, "  (EEEE — WORD RETRACTED)", "")
            Post(Sub() ShowOwnInTx(displayText))
            LogLine("TX", $"(PADDLE) {displayText}")
        End If

        ' The intent is taken from the tokens. The vocabulary context carries the
        ' learned callsigns.
        Dim vocabulary = BuildVocabularyContext()
        Dim parsed = ClassCwIntentParser.Parse(tokens, vocabulary)
        For Each note In parsed.Annotations
            PostNote(note)
        Next
        Dim intentText = ClassCwIntentParser.DescribeForOperator(parsed)
        Dim annotationText = String.Join(" | ", parsed.Annotations)
        Post(Sub() RaiseEvent OverUnderstood(displayKind, intentText, annotationText))

        ' Paddle overs go to the debrief, with the typed call matched to the closest
        ' candidate call.
        If displayKind = QsoConversationKind.OwnPaddle Then
            _debrief.RecordPaddleOver(tokens)
            ' A sign-off call takes precedence over the partner call as the call the operator
            ' typed.
            Dim callTyped = If(parsed.SignOffCallText.Length > 0,
                               parsed.SignOffCallText, parsed.PartnerCallText)
            If callTyped.Length > 0 Then
                ' Copy the list so adding the partner call leaves the vocabulary's own list
                ' unchanged. CandidateCalls may be Nothing.
                Dim candidates = New List(Of String)(
                    If(vocabulary.CandidateCalls, New List(Of String)()))
                candidates.Add(vocabulary.PartnerCall)
                ' Blank candidates are skipped. OrderBy is stable, so on equal distance the
                ' earlier candidate wins and the partner call comes last. With no candidates,
                ' target is Nothing and nothing is recorded.
                Dim target = candidates _
                    .Where(Function(c) Not String.IsNullOrWhiteSpace(c)) _
                    .OrderBy(Function(c) _callMatcher.Distance(callTyped, c)) _
                    .FirstOrDefault()
                If target IsNot Nothing Then _debrief.RecordCallAttempt(callTyped, target)
            End If
        End If

        Select Case parsed.Action
            Case QsoUserActionKind.HisCallAndExchange
                _HisCallSent = True
                _ExchSent = True
                ' Sending the call and exchange again starts a new exchange, so an earlier TU no
                ' longer counts.
                _TuSent = False
                ' An empty parsed call keeps the previously sent call.
                If parsed.PartnerCallText.Length > 0 Then
                    _lastSentHisCall = parsed.PartnerCallText.Trim().TrimEnd("?"c).ToUpperInvariant()
                End If
            Case QsoUserActionKind.ExchangeOnly
                _ExchSent = True
            Case QsoUserActionKind.MyCall
                ' MyCall opens an attempt only when not in run mode.
                If Not EffectiveRunMode Then
                    OpenSearchPounceAttempt()
                    _myCallDelivered = True : _HisCallSent = True
                End If
            Case QsoUserActionKind.Tu
                _TuSent = True
        End Select
        ' A TU ahead of a CQ counts as TU sent whatever the main action was.
        If parsed.TuBeforeCq Then _TuSent = True
        ' With no partner call parsed, the whole raw text is passed as the sent call.
        Dim sentCall = If(parsed.PartnerCallText.Length > 0, parsed.PartnerCallText, parsed.RawText)
        UpdateOwnCallDiscipline(parsed.Action, parsed.TuBeforeCq,
                                String.Join(" ", tokens.Select(Function(t) t.Text)))

        Await ReactToUserActionAsync(parsed.Action, sentCall, token,
                                     parsed.NumericExchangeValue.Length > 0,
                                     parsed.TuBeforeCq,
                                     parsed.QueryElement,
                                     parsed.SignOffCallText,
                                     (displayKind = QsoConversationKind.OwnPaddle OrElse externallyKeyed),
                                     String.Join(" ", tokens.Select(Function(t) t.Text)),
                                     (parsed.Rst.Length > 0))
    End Function

    ''' <summary>
    ''' Reads the box's sidetone pitch: the cached value is used at once, then one query is
    ''' fired now and the result is taken again ~400 ms later.
    ''' </summary>
    Private Async Sub QueryBoxSidetoneAsync(decoder As FormDecoding)
        Try
            ' Zero means no known pitch, so the router keeps its current value.
            If decoder.LastKnownSidetoneHz > 0 Then
                _router.BoxSidetoneHz = decoder.LastKnownSidetoneHz
            End If

            Await decoder.QuerySidetoneFreqAsync()
            ' The delay gives the query's answer time to update the cached value.
            Await Task.Delay(400)
            ' The decoder may be disposed during the wait, so check it before reading again.
            If decoder IsNot Nothing AndAlso Not decoder.IsDisposed AndAlso
               decoder.LastKnownSidetoneHz > 0 Then
                _router.BoxSidetoneHz = decoder.LastKnownSidetoneHz
                LogLine("··", $"BOX SIDETONE {decoder.LastKnownSidetoneHz} HZ — PARTNER PITCHED AROUND IT")
            End If
        Catch
            ' best effort
        End Try
    End Sub

End Class

End Namespace
