Option Strict Off
Imports System.Threading

Namespace CW1
Partial Public Class ClassContestArenaEngine
    Implements IQsoTrainingEngine

    Private Async Function ProcessQsoOverAsync(tokens As List(Of CwToken), rawText As String,
                                               hadErrorSign As Boolean,
                                               displayKind As QsoConversationKind,
                                               postRawText As Boolean) As Task

        ' Read once before any await, so the reply below runs under the session that was live when
        ' this over finished.
        Dim ct As CancellationToken = _sessionCts.Token

        ' Stamp the time of our own most recent transmission.
        _lastOwnTxUtc = DateTime.UtcNow

        ' Re-post the completed over into the message log so the paddled line
        ' shows alongside the partner's responses.
        If postRawText Then
            Dim displayText As String = rawText & If(hadErrorSign, "  (EEEE — WORD RETRACTED)", "")
            Post(Sub() RaiseEvent ConversationAppend(displayKind, displayText))
            LogLine("TX", $"(PADDLE) {displayText}")
        End If

        Dim ctxQ As CwVocabularyContext = BuildQsoVocabularyContext()
        Dim intent As CwParsedTransmission = ClassCwIntentParser.Parse(tokens, ctxQ)

        ' Surface what the parser understood from the user's over, one note per line.
        For Each line In intent.Annotations
            PostNote(line)
        Next

        Dim description As String = ClassCwIntentParser.DescribeForOperator(intent)
        Dim annotationText As String = String.Join(" | ", intent.Annotations)
        Post(Sub() RaiseEvent OverUnderstood(displayKind, description, annotationText))

        ' Paddle over: score the operator's copy of the partner's call against
        ' the closest call we actually know about.
        If displayKind = QsoConversationKind.OwnPaddle Then
            _debrief.RecordPaddleOver(tokens)
            ' A call keyed at sign-off takes precedence over the partner call parsed earlier in
            ' the over.
            Dim expected As String = If(intent.SignOffCallText.Length > 0, intent.SignOffCallText, intent.PartnerCallText)
            If expected.Length > 0 Then
                ' Copied so that adding the partner call leaves ctxQ's list untouched; a null
                ' candidate list becomes empty.
                Dim candidates As New List(Of String)(If(ctxQ.CandidateCalls, New List(Of String)))
                candidates.Add(ctxQ.PartnerCall)
                ' Blank entries are dropped, and OrderBy is stable, so on equal penalty an earlier
                ' candidate beats the partner call added last.
                Dim bestMatch As String = candidates.Where(Function(c) Not String.IsNullOrWhiteSpace(c)).
                                                    OrderBy(Function(c) CallPenalty(expected, c)).
                                                    FirstOrDefault()
                If bestMatch IsNot Nothing Then
                    _debrief.RecordCallAttempt(expected, bestMatch)
                End If
            End If
        End If

        Select Case intent.Action
            Case QsoUserActionKind.HisCallAndExchange
                _HisCallSent = True
                _ExchSent = True
                ' Sending his call with the exchange starts a new round, so any earlier TU no
                ' longer counts.
                _TuSent = False
                If intent.PartnerCallText.Length > 0 Then _lastSentHisCall = intent.PartnerCallText.Trim.ToUpperInvariant
            Case QsoUserActionKind.ExchangeOnly
                _ExchSent = True
            Case QsoUserActionKind.MyCall
                ' Sending our own call opens an attempt only in search-and-pounce, never in run
                ' mode.
                If Not EffectiveRunMode Then
                    OpenSearchPounceAttempt()
                    _myCallDelivered = True : _HisCallSent = True
                End If
            Case QsoUserActionKind.HisCallOnly
                If Not EffectiveRunMode AndAlso intent.OwnCallText.Length > 0 Then
                    OpenSearchPounceAttempt()
                End If
            Case QsoUserActionKind.Tu
                _TuSent = True
        End Select

        ' A leading TU in a CQ credits the partner's next sign-off TU.
        If intent.TuBeforeCq Then _TuSent = True

        ' The user's own over supplied these fields: latch them.
        If intent.Rst.Length > 0 Then _userCumRst = True
        If intent.NameValue.Length > 0 Then _userCumName = True
        If intent.QthValue.Length > 0 Then _userCumQth = True
        If intent.NumericExchangeValue.Length > 0 Then _userCumNr = True

        ' With no parsed call, the whole raw over is passed on as the call.
        Dim hisCall As String = If(intent.PartnerCallText.Length > 0,
                                   intent.PartnerCallText, intent.RawText)

        ' A cleanly keyed partner call (no query mark, no unreadable character).
        If displayKind = QsoConversationKind.OwnPaddle AndAlso intent.PartnerCallText.Length > 0 AndAlso
           Not intent.PartnerCallText.EndsWith("?") AndAlso Not intent.PartnerCallText.Contains("*"c) Then
            ' Only call-bearing actions raise KeyedCall.
            If intent.Action = QsoUserActionKind.HisCallOnly OrElse intent.Action = QsoUserActionKind.HisCallAndExchange Then
                Dim keyedCall As String = intent.PartnerCallText
                Post(Sub() RaiseEvent KeyedCallSuggested(keyedCall))
            End If
        End If

        ' Name/QTH the user carried in his over: the parsed value, otherwise
        ' detected inside the raw text.
        Dim hisName As String = If(intent.NameValue.Length > 0, intent.NameValue, NameHeardIn(rawText))
        ' A QTH detected only in the raw text is taken as our configured QTH; a null MyQth gives
        ' empty, so hadQth is False.
        Dim hisQth As String = If(intent.QthValue.Length > 0, intent.QthValue,
                                  If(QthHeardIn(rawText),
                                     If(_cfg.MyQth, "").Trim.ToUpperInvariant, ""))
        Dim hadQth As Boolean = hisQth.Length > 0

        ' Name presence is tested against Nothing only, not length.
        ObserveUserStyle(rawText, intent.Action, hisName IsNot Nothing, hadQth)

        Await ReactQsoAsync(intent.Action, hisCall, ComputeMissingElement(intent),
                            intent.OwnCallText, hisName, hadQth, ct, intent.QueryElement,
                            intent.TuBeforeCq, intent.SpeedRequest, intent.Rst, hisQth,
                            rawText, OverHandsOver(rawText))
    End Function
End Class
End Namespace
