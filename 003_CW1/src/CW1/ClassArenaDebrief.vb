' Collects paddle-keying statistics and miskeyed callsigns during a run, then combines them with a
' QSO log to build uppercase debrief lines and a suggested next step. RecordPaddleOver and
' RecordCallAttempt add to fields shared under one lock. BuildLines reads those fields under the
' same lock, and Reset clears them between runs. CharacterConfusions aligns a keyed call against
' the true call with an edit-distance table to name swapped, missing and extra characters. The
' shared NextStep functions rate a log by its share of clean entries and suggest a faster or
' slower speed.
Namespace CW1
Public Class ClassArenaDebrief

    ''' <summary>
    ''' Every read and write of the four fields below happens inside SyncLock on this object.
    ''' </summary>
    Private ReadOnly _lock As New Object()
    Private _charsKeyed As Integer = 0
    Private _charsUnreadable As Integer = 0
    Private ReadOnly _miskeyedCalls As New List(Of KeyValuePair(Of String, String))
    Private ReadOnly _confusions As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

    Sub Reset()
        SyncLock _lock
            _charsKeyed = 0
            _charsUnreadable = 0
            _miskeyedCalls.Clear()
            _confusions.Clear()
        End SyncLock
    End Sub

    Sub RecordPaddleOver(tokens As IEnumerable(Of CwToken))
        If tokens Is Nothing Then Exit Sub
        Dim keyed = 0, unreadable = 0
        For Each token In tokens
            ' A null token or text counts as empty. "<ERR>" is collapsed to "#" so it adds one
            ' character, not five, to the keyed total. Each "*" counts as one unreadable
            ' character.
            Dim display = If(token?.Text, "").Replace("<ERR>", "#")
            keyed += display.Length
            unreadable += display.Count(Function(c) c = "*"c)
        Next
        ' Both totals are summed locally first, so the lock is held only for the two additions.
        SyncLock _lock
            _charsKeyed += keyed
            _charsUnreadable += unreadable
        End SyncLock
    End Sub

    ' "?" (need help) isn't an attempt.
    Sub RecordCallAttempt(keyed As String, actual As String)
        Dim keyedNorm = If(keyed, "").Trim().ToUpperInvariant()
        If keyedNorm.EndsWith("?"c) Then Exit Sub
        Dim keyedCall = keyedNorm
        Dim actualCall = If(actual, "").Trim().ToUpperInvariant()
        ' Skips keyed calls under 2 characters, true calls under 3, exact matches, and partial
        ' calls contained in the true call (for example "K1" inside "K1ABC").
        If keyedCall.Length < 2 OrElse actualCall.Length < 3 OrElse keyedCall = actualCall OrElse actualCall.Contains(keyedCall) Then Exit Sub
        Dim wrongChar = ClassQsoSimOperator.CallMatchPenalty(keyedCall, actualCall)
        ' Only a CallMatchPenalty of 1 or 2 is recorded; any other value leaves the debrief
        ' unchanged.
        If wrongChar < 1 OrElse wrongChar > 2 Then Exit Sub
        SyncLock _lock
            ' A repeated keyed/actual pair is ignored, so resending the same wrong call does not
            ' inflate the confusion counts.
            If _miskeyedCalls.Any(Function(p) p.Key = keyedCall AndAlso p.Value = actualCall) Then Exit Sub
            _miskeyedCalls.Add(New KeyValuePair(Of String, String)(keyedCall, actualCall))
            For Each confusion In CharacterConfusions(keyedCall, actualCall)
                Dim n As Integer = 0
                _confusions.TryGetValue(confusion, n)
                _confusions(confusion) = n + 1
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds an edit-distance table and backtraces it from the bottom-right cell, so the pairs
    ''' come out in left-to-right order. For example, keyed "K1ABD" against "K1ABC" gives ["C → D"],
    ''' and keyed "K1AB" gives ["C MISSING"].
    ''' </summary>
    Shared Function CharacterConfusions(keyed As String, actual As String) As List(Of String)
        Dim pairs As New List(Of String)()
        Dim ki As Integer = keyed.Length
        Dim ai As Integer = actual.Length
        ' VB array bounds are inclusive, so this is a (ki+1) by (ai+1) table whose row 0 and
        ' column 0 hold pure insert or delete costs.
        Dim cost(ki, ai) As Integer
        For i = 0 To ki : cost(i, 0) = i : Next
        For j = 0 To ai : cost(0, j) = j : Next
        For i = 1 To ki
            For j = 1 To ai
                ' A keyed "*" or "?" matches any character at no cost.
                Dim wrongChar As Boolean = keyed(i - 1) <> actual(j - 1) AndAlso keyed(i - 1) <> "*"c AndAlso keyed(i - 1) <> "?"c
                cost(i, j) = Math.Min(Math.Min(cost(i - 1, j) + 1, cost(i, j - 1) + 1), cost(i - 1, j - 1) + If(wrongChar, 1, 0))
            Next
        Next
        Dim x As Integer = ki
        Dim y As Integer = ai
        While x > 0 OrElse y > 0
            If x > 0 AndAlso y > 0 Then
                Dim wrongChar As Boolean = keyed(x - 1) <> actual(y - 1) AndAlso keyed(x - 1) <> "*"c AndAlso keyed(x - 1) <> "?"c
                ' The diagonal step is tried first, so a substitution or match is preferred over a
                ' missing/extra pair of equal cost.
                If cost(x, y) = cost(x - 1, y - 1) + If(wrongChar, 1, 0) Then
                    If wrongChar Then pairs.Insert(0, $"{actual(y - 1)} → {keyed(x - 1)}")
                    x -= 1 : y -= 1
                    Continue While
                End If
            End If
            ' When x is 0 this test always holds, so the Else branch is only reached with x > 0.
            If y > 0 AndAlso cost(x, y) = cost(x, y - 1) + 1 Then
                pairs.Insert(0, $"{actual(y - 1)} MISSING")
                y -= 1
            Else
                ' An extra wildcard character is consumed without being reported.
                If keyed(x - 1) <> "*"c AndAlso keyed(x - 1) <> "?"c Then pairs.Insert(0, $"EXTRA {keyed(x - 1)}")
                x -= 1
            End If
        End While
        Return pairs
    End Function

    Function BuildLines(log As IList(Of QsoLogEntry)) As List(Of String)
        Dim lines As New List(Of String)
        ' Only entries with a known truth are scored; a null log counts as empty.
        Dim verified = If(log, New List(Of QsoLogEntry)()).Where(Function(e) e.HasTruth).ToList()
        If verified.Count > 0 Then
            Dim totalFields = 0, okFields = 0
            For Each e In verified
                ' The callsign always counts as one field, while RST, name and QTH count only when
                ' their true value is non-empty. For example, one entry with all four fields and
                ' three right, plus one with call and RST both right, gives 5/6, shown as 83%.
                totalFields += 1 : If e.CallOk Then okFields += 1
                If e.TrueRst.Length > 0 Then totalFields += 1 : If e.RstOk Then okFields += 1
                If e.TrueName.Length > 0 Then totalFields += 1 : If e.NameOk Then okFields += 1
                If e.TrueQth.Length > 0 Then totalFields += 1 : If e.QthOk Then okFields += 1
            Next
            lines.Add($"COPY ACCURACY {100.0 * okFields / Math.Max(1, totalFields):0}%   ·   {okFields}/{totalFields} LOGGED FIELDS RIGHT")

            Dim busted = verified.Where(Function(e) Not e.CallOk).Select(Function(e) $"{e.Callsign} (WAS {e.TrueCall})").ToList()
            If busted.Count > 0 Then lines.Add("BUSTED CALLS: " & JoinLimited(busted, 4))

            Dim noQso = verified.Where(Function(e) e.NotInPartnerLog).Select(Function(e) e.Callsign).ToList()
            If noQso.Count > 0 Then lines.Add("NOT IN THEIR LOG (TU SENT OVER THEM, NEVER CONFIRMED): " & JoinLimited(noQso, 4))

            Dim wrong As New List(Of String)
            ' Field errors are listed only for correctly copied calls, because busted calls are
            ' already reported above.
            For Each e In verified.Where(Function(x) x.CallOk)
                If Not e.RstOk AndAlso e.TrueRst.Length > 0 Then wrong.Add($"{e.Callsign} {Shown(e.RstRcvd)} (WAS {e.TrueRst})")
                If Not e.NameOk AndAlso e.TrueName.Length > 0 Then wrong.Add($"{e.Callsign} {Shown(e.OpName)} (WAS {e.TrueName})")
                If Not e.QthOk AndAlso e.TrueQth.Length > 0 Then wrong.Add($"{e.Callsign} {Shown(e.Qth)} (WAS {e.TrueQth})")
            Next
            If wrong.Count > 0 Then lines.Add("COPIED WRONG: " & JoinLimited(wrong, 4))
        End If

        SyncLock _lock
            If _charsKeyed > 0 Then
                ' The check above guarantees _charsKeyed is positive, so this cannot divide by
                ' zero.
                Dim pct = 100.0 * _charsUnreadable / _charsKeyed
                lines.Add($"YOUR PADDLE KEYING: {_charsKeyed} CHARACTERS, {_charsUnreadable} UNREADABLE ({pct:0}%)")
            End If
            If _miskeyedCalls.Count > 0 Then
                lines.Add("CALLS KEYED WITH A WRONG CHARACTER: " & JoinLimited(_miskeyedCalls.Select(Function(p) $"{p.Key} (WAS {p.Value})").ToList(), 4))
            End If
            If _confusions.Count > 0 Then
                ' The four most frequent confusions are shown, with ties ordered by key. The "×n"
                ' suffix appears only when a confusion happened more than once.
                lines.Add("WATCH THESE CHARACTERS: " & String.Join("   ·   ",
                    _confusions.OrderByDescending(Function(kv) kv.Value).ThenBy(Function(kv) kv.Key) _
                        .Take(4).Select(Function(kv) If(kv.Value > 1, $"{kv.Key} ×{kv.Value}", kv.Key))))
            End If
        End SyncLock
        Return lines
    End Function

    Shared Function NextStepForQso(styleId As String, levelId As String, wpm As Integer, log As IList(Of QsoLogEntry)) As String
        Dim logged = If(log?.Count, 0)
        ' Fewer than three logged QSOs gives no advice. With five or more at 80% clean, the
        ' suggestion steps up: RST style moves to standard QSO, beginner level moves to realistic,
        ' and otherwise the speed rises by 2 WPM, capped at 60 (25 becomes 27).
        If logged < 3 Then Return ""
        Dim cleanShare = ClassArenaDebrief.CleanShare(log)
        If logged >= 5 AndAlso cleanShare >= 0.8 Then
            If styleId = "rst" Then Return "NEXT STEP: TRY STANDARD QSO — ADD NAME AND QTH"
            If QsoLevelPreset.NormalizeLevelId(levelId) = "beginner" Then Return "NEXT STEP: TRY LEVEL REALISTIC"
            Return $"NEXT STEP: TRY {Math.Min(60, wpm + 2)} WPM"
        End If
        ' Below 50% clean and above 10 WPM, the advice is to drop 2 WPM, but never below 8.
        If cleanShare < 0.5 AndAlso wpm > 10 Then Return $"TIP: SLOW DOWN TO {Math.Max(8, wpm - 2)} WPM UNTIL MOST QSOS ARE CLEAN"
        Return ""
    End Function

    Shared Function NextStepForContest(mode As ContestArenaMode, wpm As Integer, log As IList(Of QsoLogEntry)) As String
        ' Competition runs get no advice; the contest thresholds are stricter than the QSO ones
        ' (5, 10 and 90%, 60%).
        If mode = ContestArenaMode.Competition Then Return ""
        Dim logged = If(log?.Count, 0)
        If logged < 5 Then Return ""
        Dim cleanShare = ClassArenaDebrief.CleanShare(log)
        If logged >= 10 AndAlso cleanShare >= 0.9 Then Return $"NEXT STEP: TRY {Math.Min(60, wpm + 2)} WPM — OR A COMPETITION RUN FOR YOUR PERSONAL BEST"
        If cleanShare < 0.6 AndAlso wpm > 10 Then Return $"TIP: SLOW DOWN TO {Math.Max(8, wpm - 2)} WPM UNTIL MOST QSOS ARE CLEAN"
        Return ""
    End Function

    Private Shared Function CleanShare(log As IList(Of QsoLogEntry)) As Double
        If log Is Nothing OrElse log.Count = 0 Then Return 0.0
        ' Entries without truth count as clean, while the divisor is the whole log.
        Return log.Where(Function(e) Not e.HasTruth OrElse (e.CallOk AndAlso e.RstOk AndAlso e.NameOk AndAlso e.QthOk)).Count() / CDbl(log.Count)
    End Function

    Private Shared Function Shown(value As String) As String
        Return If(String.IsNullOrWhiteSpace(value), "(EMPTY)", value.Trim().ToUpperInvariant())
    End Function

    Private Shared Function JoinLimited(items As List(Of String), limit As Integer) As String
        Dim text = String.Join("   ·   ", items.Take(limit))
        ' For example, six items with a limit of 4 show four items and then "+2 MORE".
        If items.Count > limit Then text &= $"   ·   +{items.Count - limit} MORE"
        Return text
    End Function

End Class
End Namespace
