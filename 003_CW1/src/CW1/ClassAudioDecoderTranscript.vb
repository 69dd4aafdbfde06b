Imports System.Globalization
Imports System.Text

Namespace CW1
    ''' <summary>
    ''' Builds a styled transcript of what the CW decoder hears and sends.
    ''' Turns a stream of decoded signs into a list of <see cref="TranscriptOp"/>
    ''' edit operations that a colour-capable text control can replay:
    ''' append text in a style, restyle a range of already-written text, or
    ''' replace a range with other text. Each line starts with a title that
    ''' holds the time (UTC, HH:mm) and the WPM.
    ''' </summary>
    ''' <remarks>
    ''' Callsigns are coloured when their word closes:
    ''' <list type="number">
    ''' <item>A callsign that is the user's own, or that the known-call lookup
    ''' (<see cref="IsKnownCall"/>) accepts, is coloured at once.</item>
    ''' <item>An unknown callsign-like word is recorded as a pending call
    ''' (<see cref="_pendingCalls"/>). When it is heard again, the repeat and
    ''' every recorded earlier copy are coloured as a repeated call.</item>
    ''' <item>A word pair split by a fade-suspect gap is re-read as one call
    ''' when exactly one reading of the pair is a known call.</item>
    ''' </list>
    ''' Ops are replayed in order by the consumer; offsets of restyle and
    ''' replace ops count from the end of the written text.
    ''' </remarks>
    Public Class ClassAudioDecoderTranscript

        ''' <summary>Silence after which the next sign starts a new line.</summary>
        Public Const LineBreakSilenceSeconds As Double = 3.0

        ''' <summary>Silence after which an open word is judged by <see cref="Tick"/>.</summary>
        Public Const WordCloseSilenceSeconds As Double = 1.5

        ''' <summary>
        ''' Must equal the length FormatWpm returns (two padded digits plus "wpm"). The blank field
        ''' and every WPM replace assume this width.
        ''' </summary>
        Private Const WpmFieldWidth As Integer = 5
        Private Const WpmSettleSigns As Integer = 10

        ''' <summary>
        ''' Nothing means no call is known.
        ''' </summary>
        Public Property IsKnownCall As Func(Of String, Boolean)
        ''' <summary>
        ''' Looked up with the body taken from uppercased text; Nothing means there is no own call.
        ''' </summary>
        Public Property OwnCalls As HashSet(Of String)
        ''' <summary>Current WPM for a direction: True for sent, False for received.</summary>
        Public Property CurrentWpm As Func(Of Boolean, Integer)

        ' Output layout state.
        Private _hasText As Boolean = False
        Private _lineOpen As Boolean = False
        Private _lineIsSent As Boolean = False
        Private _breakPending As Boolean = False   ' an end-of-over sign was written
        Private _lastWasSpace As Boolean = True    ' no need to lead with a space
        Private _lastVisibleUtc As Date = Date.MinValue  ' time of the last visible output

        ' Open word state.
        Private ReadOnly _word As New StringBuilder()
        ''' <summary>
        ''' Set from the first sign of the word.
        ''' </summary>
        Private _wordIsSent As Boolean = False

        ''' <summary>The line title has a WPM field that is still updated.</summary>
        Private _wpmFieldTracked As Boolean = False
        Private _wpmShown As Integer = 0           ' value shown (0 = not yet shown)
        ''' <summary>Characters written after the WPM field of the line title.</summary>
        Private _charsAfterWpmField As Integer = 0
        ''' <summary>Number of signs since the line was opened.</summary>
        Private _lineSigns As Integer = 0

        ' Confirmed calls; an exact repeat is coloured instantly.
        Private ReadOnly _confirmedCalls As New HashSet(Of String)(StringComparer.Ordinal)
        ''' <summary>Unconfirmed call -> absolute start of each earlier occurrence of the call.</summary>
        Private ReadOnly _pendingCalls As New Dictionary(Of String, List(Of Long))(StringComparer.Ordinal)
        Private Const MaxPendingCalls As Integer = 500
        ''' <summary>Most recent unconfirmed copies kept per call.</summary>
        Private Const MaxPendingCopies As Integer = 8

        ' Absolute character offset of the end of the written text.
        Private _totalChars As Long = 0

        ' Fade-gap repair state.
        Private _lastHeardWord As String = ""      ' the most recent closed received word
        Private _lastHeardWordEnd As Long = -1     ' its absolute end offset
        Private _fadeHintPending As Boolean = False  ' the core flagged a fade-suspect gap
        Private _suspectSpaceAt As Long = -1       ' absolute offset of a fade-suspect space

        ''' <summary>Spans coloured while the word was still open (see <see cref="ColourOpenWord"/>).</summary>
        Private ReadOnly _earlySpans As New List(Of CallSpan)
        ''' <summary>
        ''' True from ColourOpenWord until the next sign of the word or its close.
        ''' </summary>
        Private _wordColouredEarly As Boolean = False

        ' Spelled-out callsigns (one to three characters per word).
        Private Const SpelledFragmentMaxChars As Integer = 3
        ''' <summary>
        ''' Spelled readings take two to eight fragments of up to three characters each.
        ''' </summary>
        Private Const SpelledMinFragments As Integer = 2
        Private Const SpelledMaxFragments As Integer = 8
        ''' <summary>
        ''' Also serves as the minimum window size in JudgeEndingAt and SpelledReading.
        ''' </summary>
        Private Const JoinedNeighbourWords As Integer = 2
        Private ReadOnly _spelledRun As New List(Of SpelledFragment)
        ''' <summary>Callsign -> absolute starts and lengths of its unconfirmed spelled readings.</summary>
        Private ReadOnly _pendingSpelled As New Dictionary(Of String, List(Of (AbsoluteStart As Long, Length As Integer)))(StringComparer.Ordinal)

        ' Signs that close an over.
        Private Shared ReadOnly EndOfOverProsigns As New HashSet(Of String)(StringComparer.Ordinal) From {
            "<KN>", "<SK>", "<BK>", "<AR>", "+"}
        ' Words that close an over.
        Private Shared ReadOnly EndOfOverWords As New HashSet(Of String)(StringComparer.Ordinal) From {
            "K", "KN", "BK", "SK", "AR"}

        ''' <summary>Called by the core when it flags a fade-suspect gap. Returns True if
        ''' the hint was taken: either the gap is still to be written, or it was just
        ''' written as the space after the last received word.</summary>
        Public Function NoteFadeSuspectGap(alreadyWritten As Boolean) As Boolean
            ' The hint waits for the next received space in AddSignCore.
            If Not alreadyWritten Then
                _fadeHintPending = True
                Return True
            End If

            ' The gap was already written as a received space right after the last
            ' word: mark that space as fade-suspect.
            If _lineOpen AndAlso Not _lineIsSent AndAlso _lastWasSpace AndAlso
               _word.Length = 0 AndAlso _lastHeardWordEnd >= 0 AndAlso
               _totalChars = _lastHeardWordEnd + 1 Then
                ' _totalChars one past the word's end means only the space was written after it.
                _suspectSpaceAt = _lastHeardWordEnd
                Return True
            End If
            Return False
        End Function

        ''' <summary>Adds a decoded sign; a sign holding spaces is split into its parts first.</summary>
        Public Function AddSign(sign As String, isSent As Boolean, nowUtc As Date) As TranscriptUpdate
            ' A lone " " goes straight to AddSignCore as a word space; Length > 1 keeps it out of
            ' the split.
            If sign IsNot Nothing AndAlso sign.Length > 1 AndAlso sign.IndexOf(" "c) >= 0 Then
                Dim spacedUpdate As New TranscriptUpdate()
                For Each subSign In SplitSign(sign)
                    Dim subUpdate = AddSignCore(subSign, isSent, nowUtc)
                    spacedUpdate.Ops.AddRange(subUpdate.Ops)
                    ' When several parts complete a call, the last one is reported.
                    If subUpdate.CompletedCall IsNot Nothing Then
                        spacedUpdate.CompletedCall = subUpdate.CompletedCall
                        spacedUpdate.CompletedCallStyle = subUpdate.CompletedCallStyle
                    End If
                    spacedUpdate.Accepted = spacedUpdate.Accepted OrElse subUpdate.Accepted
                Next
                Return spacedUpdate
            End If
            Return AddSignCore(sign, isSent, nowUtc)
        End Function

        ''' <summary>Adds a single sign into the transcript.</summary>
        Private Function AddSignCore(sign As String, isSent As Boolean, nowUtc As Date) As TranscriptUpdate
            ' An empty or Nothing sign gives an update with no ops and Accepted False.
            Dim update As New TranscriptUpdate()
            If String.IsNullOrEmpty(sign) Then Return update

            If sign = " " Then ' a word space
                ' A space from the other direction leaves the open word as it is.
                If _word.Length > 0 AndAlso _wordIsSent = isSent Then CloseWord(update)

                ' The hint is taken by the next received space, even if that space is then dropped
                ' below.
                Dim hintWasPending As Boolean = _fadeHintPending AndAlso Not isSent
                If Not isSent Then _fadeHintPending = False

                ' A space never leads a line, never doubles and never crosses direction.
                If Not _lineOpen OrElse _lastWasSpace OrElse isSent <> _lineIsSent Then Return update

                ' A fade-suspect gap right after the last received word: mark this space.
                If hintWasPending AndAlso _lastHeardWordEnd = _totalChars Then _suspectSpaceAt = _totalChars

                Append(update, " ", BaseStyle(isSent), False)
                _lastWasSpace = True
                update.Accepted = True
                Return update
            End If

            ' New line if none is open, the direction changed, an over ended or after a long silence.
            Dim longSilence As Boolean = _lastVisibleUtc <> Date.MinValue AndAlso
                                         (nowUtc - _lastVisibleUtc).TotalSeconds >= LineBreakSilenceSeconds
            If Not _lineOpen OrElse isSent <> _lineIsSent OrElse _breakPending OrElse longSilence Then
                ' Must run before StartLine. CloseWord takes the word's start as _totalChars minus
                ' its length, which is wrong once the title is appended.
                CloseWord(update) ' close any open word first
                StartLine(update, isSent, nowUtc)
            End If

            Dim style = SignStyle(sign, isSent)

            If style = TranscriptStyle.Prosign Then ' a prosign closes the word, if any
                ' Closing before the append keeps the open word at the tail when it is judged.
                CloseWord(update)
                Append(update, sign, style)
                ' An end-of-over prosign makes the next sign start a new line.
                If EndOfOverProsigns.Contains(sign) Then _breakPending = True
            Else
                ' The word goes on after it was coloured early; drop those colours and re-decide at close.
                If _wordColouredEarly Then UndoEarlyColours(update)
                ' A word takes the direction of its first sign.
                If _word.Length = 0 Then _wordIsSent = isSent
                _word.Append(sign)
                Append(update, sign, style)
            End If

            ' Prosigns count towards WpmSettleSigns too.
            _lineSigns += 1
            _lastWasSpace = False
            _lastVisibleUtc = nowUtc
            update.Accepted = True
            Return update
        End Function

        ''' <summary>Splits a sign holding spaces into its parts and single spaces.</summary>
        Private Shared Function SplitSign(sign As String) As List(Of String)
            Dim parts As New List(Of String)
            Dim current As New StringBuilder()
            For Each c As Char In sign
                If c = " "c Then
                    If current.Length > 0 Then
                        parts.Add(current.ToString())
                        current.Clear()
                    End If
                    ' Runs of spaces collapse to one " " part. Example: "CQ  DE " gives "CQ", " ",
                    ' "DE", " ".
                    If parts.Count = 0 OrElse parts(parts.Count - 1) <> " " Then parts.Add(" ")
                Else
                    current.Append(c)
                End If
            Next
            If current.Length > 0 Then parts.Add(current.ToString())
            Return parts
        End Function

        ''' <summary>Judges an open word after a silence: colours it early, or closes it.</summary>
        Public Function Tick(nowUtc As Date) As TranscriptUpdate
            Dim update As New TranscriptUpdate()
            ' Silence runs from the last visible sign. _wordColouredEarly keeps a word from being
            ' coloured twice; the next sign or the close clears it.
            If _word.Length > 0 AndAlso Not _wordColouredEarly AndAlso
               _lastVisibleUtc <> Date.MinValue Then
                If (nowUtc - _lastVisibleUtc).TotalSeconds >= WordCloseSilenceSeconds Then
                    If WordMayGoOn() Then
                        ColourOpenWord(update)
                    Else
                        CloseWord(update)
                    End If
                End If
            End If
            Return update
        End Function

        ''' <summary>Whether the open word may still go on, so it is only coloured, not closed.</summary>
        Private Function WordMayGoOn() As Boolean
            If _wordIsSent Then Return False   ' sent words are never repaired

            Dim token = _word.ToString().ToUpperInvariant()
            If EndOfOverWords.Contains(token) Then Return False

            Dim tokenStart As Long = _totalChars - token.Length
            ' These are the same conditions as in CloseWord, so this preview agrees with what
            ' closing the word would do.
            If _suspectSpaceAt >= 0 AndAlso _suspectSpaceAt = tokenStart - 1 AndAlso
               _suspectSpaceAt = _lastHeardWordEnd AndAlso
               TryRepairFadeGap(Nothing, token, False) Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>Colours the callsigns of the open word without recording them.</summary>
        Private Sub ColourOpenWord(update As TranscriptUpdate)
            Dim token = _word.ToString().ToUpperInvariant()
            Dim tokenStart As Long = _totalChars - token.Length
            ' A word holding *, # or <ERR> neither counts nor shows repeats of pending calls.
            Dim isKnownToken As Boolean = token.IndexOfAny({"*"c, "#"c}) >= 0 OrElse token.Contains("<ERR>")

            Dim searchFrom As Integer = 0
            For Each segment In CallTextSegments(token)
                ' searchFrom maps a segment that occurs twice to its own position. Example:
                ' "AB*AB" gives segments at 0 and 3.
                Dim segmentStart = token.IndexOf(segment, searchFrom, StringComparison.Ordinal)
                searchFrom = segmentStart + segment.Length
                ' record is False: nothing is remembered or confirmed until the word closes.
                For Each span In FindCallSpans(segment, tokenStart + segmentStart, False, Not isKnownToken)
                    RestyleAbsolute(update, span.AbsoluteStart, span.Length, span.Style)
                    _earlySpans.Add(span)
                    If span.Style = TranscriptStyle.ScpCall OrElse span.Style = TranscriptStyle.RepeatCall Then
                        update.CompletedCall = span.Callsign
                        update.CompletedCallStyle = span.Style
                    End If
                Next
            Next
            ' Set even when no span was found, so Tick does not judge the same word again.
            _wordColouredEarly = True
        End Sub

        ''' <summary>Removes the colours given to the open word early.</summary>
        Private Sub UndoEarlyColours(update As TranscriptUpdate)
            For Each span In _earlySpans
                ' Only received words are coloured early, so Received is their base style.
                RestyleAbsolute(update, span.AbsoluteStart, span.Length, TranscriptStyle.Received)
            Next
            _earlySpans.Clear()
            _wordColouredEarly = False
        End Sub

        ''' <summary>Adds a separator text on a line of its own.</summary>
        Public Function AddSeparator(text As String) As TranscriptUpdate
            Dim update As New TranscriptUpdate()
            If String.IsNullOrEmpty(text) Then Return update

            CloseWord(update)
            ' Must run before ClearFadeState, which empties the run without judging it.
            FinishSpelledRun(update)
            ClearFadeState()
            ' Tracking stops before the separator is written, so the separator is not counted as
            ' text after the old field.
            _wpmFieldTracked = False
            If _hasText Then Append(update, ControlChars.Lf, TranscriptStyle.Stamp)
            Append(update, text, TranscriptStyle.Stamp)
            ' With no line open, the next sign starts a new line with a title.
            _lineOpen = False
            _breakPending = False
            _lastWasSpace = True
            update.Accepted = True
            Return update
        End Function

        ''' <summary>Extracts the callsign held in a word, or Nothing.</summary>
        Public Function ExtractCallsign(word As String, ByRef callStart As Integer) As String
            ' callStart stays 0 when Nothing is returned.
            callStart = 0
            If String.IsNullOrEmpty(word) Then Return Nothing
            Dim token = word.ToUpperInvariant()
            ' Tokens under three characters, or with any character outside A-Z, 0-9 and /, give
            ' Nothing.
            If token.Length < 3 OrElse Not IsCallText(token) Then Return Nothing

            Dim spans = FindCallSpans(token, 0, False)
            For Each span In spans
                ' Start >= 0 keeps only spans inside the token.
                If span.Start >= 0 Then
                    callStart = span.Start
                    Return token.Substring(span.Start, span.Length)
                End If
            Next
            ' Otherwise the whole token is returned when it is callsign-like and not made only of
            ' common words.
            If ClassCwMorseCode.ExtractCallsignBody(token) IsNot Nothing AndAlso Not SplitsIntoCommonWords(token) Then Return token
            Return Nothing
        End Function

        ''' <summary>Clears the whole transcript state.</summary>
        Public Sub Reset()
            _hasText = False
            _lineOpen = False
            _lineIsSent = False
            _breakPending = False
            _lastWasSpace = True
            _lastVisibleUtc = Date.MinValue
            _word.Clear()
            _wordIsSent = False
            _earlySpans.Clear()
            _wordColouredEarly = False
            _wpmFieldTracked = False
            _wpmShown = 0
            _charsAfterWpmField = 0
            _lineSigns = 0
            _confirmedCalls.Clear()
            _pendingCalls.Clear()
            _pendingSpelled.Clear()
            _totalChars = 0
            ClearFadeState()
        End Sub

        ''' <summary>Resets the fade-gap repair state and the spelled run.</summary>
        Private Sub ClearFadeState()
            _lastHeardWord = ""
            _lastHeardWordEnd = -1
            _fadeHintPending = False
            _suspectSpaceAt = -1
            _spelledRun.Clear()
        End Sub

        ''' <summary>Starts a new line with its title.</summary>
        Private Sub StartLine(update As TranscriptUpdate, isSent As Boolean, nowUtc As Date)
            ' Must run before ClearFadeState, which empties the run without judging it.
            FinishSpelledRun(update)
            ClearFadeState()
            _wpmFieldTracked = False
            If _hasText Then Append(update, ControlChars.Lf, TranscriptStyle.Stamp)
            Dim lockedWpm = WpmOf(isSent)
            ' An unknown WPM leaves a blank field of the same width, so a later Replace fits it.
            Dim wpmField As String = If(lockedWpm > 0, FormatWpm(lockedWpm), New String(" "c, WpmFieldWidth))
            Append(update, nowUtc.ToString("HH:mm", CultureInfo.InvariantCulture) & "z " & wpmField & " ",
                   TranscriptStyle.Stamp, True)

            _wpmFieldTracked = True                    ' the WPM field is updated from now on
            _wpmShown = lockedWpm                      ' value shown (0 if none yet)
            ' The title is "HH:mmz " + field + " ", so only its trailing space follows the field.
            _charsAfterWpmField = 1                    ' the space after the WPM field
            _lineSigns = 0
            _lineOpen = True
            _lineIsSent = isSent
            _breakPending = False
            _lastWasSpace = True
        End Sub

        ''' <summary>Closes the open word and judges it.</summary>
        Private Sub CloseWord(update As TranscriptUpdate)
            If _word.Length = 0 Then Return
            _earlySpans.Clear()
            _wordColouredEarly = False
            Dim token = _word.ToString()
            Dim tokenIsSent = _wordIsSent
            _word.Clear()
            Dim upper = token.ToUpperInvariant()
            If EndOfOverWords.Contains(upper) Then _breakPending = True  ' a closing K/AR ends the over

            ' Update the WPM field of the line title.
            If _wpmFieldTracked AndAlso _lineOpen AndAlso _lineIsSent = tokenIsSent Then
                Dim lockedWpm = WpmOf(tokenIsSent)
                ' Values above 99 show as 99, so they cause no replace when 99 is already shown.
                If lockedWpm > 0 AndAlso Math.Min(99, lockedWpm) <> Math.Min(99, _wpmShown) Then
                    ' The WPM field is overwritten in place. It ends _charsAfterWpmField
                    ' characters before the end and is WpmFieldWidth long. Example: after the
                    ' title "HH:mmz 20wpm " and the word "CQ", _charsAfterWpmField is 3, so the
                    ' field starts 8 characters from the end.
                    update.Ops.Add(New TranscriptOp With {.Kind = OpKind.Replace, .TailOffset = _charsAfterWpmField + WpmFieldWidth, .Length = WpmFieldWidth, .Text = FormatWpm(lockedWpm), .Style = TranscriptStyle.Stamp, .IsLineStamp = True})
                    _wpmShown = lockedWpm
                End If
                ' Once a value is shown and the line has WpmSettleSigns signs, the field is no
                ' longer updated.
                If _wpmShown > 0 AndAlso _lineSigns >= WpmSettleSigns Then _wpmFieldTracked = False ' settled
            End If

            ' Received words are judged for callsigns.
            If Not tokenIsSent Then
                ' Valid only because an open word is always the tail of the written text. Every
                ' path that writes anything else (space, prosign, new line, separator) closes the
                ' word first.
                Dim tokenStart As Long = _totalChars - token.Length

                ' Fade-gap repair: the last word and this one, split by a fade-suspect
                ' gap, may together be one known call.
                Dim suspectGap As Long = _suspectSpaceAt
                ' The suspect gap is used once, whether or not the repair succeeds.
                _suspectSpaceAt = -1
                If suspectGap >= 0 AndAlso suspectGap = tokenStart - 1 AndAlso
                   suspectGap = _lastHeardWordEnd AndAlso TryRepairFadeGap(update, upper) Then
                    ' A repaired pair is neither recorded as pending nor added to a spelled run.
                    _spelledRun.Clear()
                    Return
                End If
                _lastHeardWord = upper
                ' The word is the tail, so its end is _totalChars.
                _lastHeardWordEnd = _totalChars
                ' A word carrying *, # or <ERR> records no copies of pending calls.
                Dim isKnownToken As Boolean = upper.IndexOfAny({"*"c, "#"c}) >= 0 OrElse upper.Contains("<ERR>")
                Dim searchFrom As Integer = 0
                For Each segment In CallTextSegments(upper)
                    Dim segmentStart = upper.IndexOf(segment, searchFrom, StringComparison.Ordinal)
                    searchFrom = segmentStart + segment.Length
                    For Each span In FindCallSpans(segment, tokenStart + segmentStart, True, Not isKnownToken)
                        update.Ops.Add(New TranscriptOp With {.Kind = OpKind.Restyle, .TailOffset = CInt(Math.Min(Integer.MaxValue, _totalChars - span.AbsoluteStart)), .Length = span.Length, .Style = span.Style})
                        If span.Style = TranscriptStyle.ScpCall OrElse span.Style = TranscriptStyle.RepeatCall Then
                            update.CompletedCall = span.Callsign
                            update.CompletedCallStyle = span.Style
                        End If
                    Next
                Next

                ' Spelled-out callsign
                UpdateSpelledRun(update, upper, tokenStart)
            End If
        End Sub

        ''' <summary>Extends or starts a run of short words of call characters (a spelled-out callsign) and judges the run.</summary>
        Private Sub UpdateSpelledRun(update As TranscriptUpdate, word As String, wordStart As Long)
            ' "DE" ends a run; any other word of one to three call characters extends it.
            If word.Length = 0 OrElse word.Length > SpelledFragmentMaxChars OrElse
               Not IsCallText(word) OrElse word = "DE" Then
                FinishSpelledRun(update)
                Return
            End If
            If _spelledRun.Count > 0 Then
                Dim last = _spelledRun(_spelledRun.Count - 1)
                ' Fragments must be neighbours split by exactly one space. A 2-character fragment
                ' at 100 needs the next one to start at 103. Otherwise the old run is judged and a
                ' new run starts.
                If last.Start + last.Text.Length + 1 <> wordStart Then FinishSpelledRun(update)
            End If
            _spelledRun.Add(New SpelledFragment With {.Text = word, .Start = wordStart})
            ' Only the last SpelledMaxFragments fragments are kept.
            If _spelledRun.Count > SpelledMaxFragments Then _spelledRun.RemoveAt(0)
            ' The newest fragment is judged only as an extension of the reading that ends before
            ' it. Its own readings wait for the next fragment or for FinishSpelledRun.
            If _spelledRun.Count >= JoinedNeighbourWords Then JudgeEndingAt(update, _spelledRun.Count - 2, _spelledRun.Count - 1)
        End Sub

        ''' <summary>Ends the spelled run, giving it a last judgement.</summary>
        Private Sub FinishSpelledRun(update As TranscriptUpdate)
            If update IsNot Nothing AndAlso _spelledRun.Count > 0 Then JudgeEndingAt(update, _spelledRun.Count - 1, -1)
            _spelledRun.Clear()
        End Sub

        ''' <summary>Whether the fragments first to last join into a callsign reading.</summary>
        Private Function SpelledReading(first As Integer, last As Integer, ByRef joined As String,
                                        ByRef spanStart As Long, ByRef spanLength As Integer) As Boolean
            Dim fragmentCount = last - first + 1
            ' A reading needs at least two fragments.
            If first < 0 OrElse last >= _spelledRun.Count OrElse fragmentCount < JoinedNeighbourWords Then Return False
            Dim fragments = _spelledRun.GetRange(first, fragmentCount)
            joined = String.Concat(fragments.Select(Function(f) f.Text))
            ' Readings over 12 characters are never taken as calls, the same cap as in
            ' FindCallSpans.
            If joined.Length > 12 Then Return False
            Dim body = ClassCwMorseCode.ExtractCallsignBody(joined)
            ' The whole join must be the callsign body and must not split into common words.
            If body Is Nothing OrElse body <> joined OrElse SplitsIntoCommonWords(joined) Then Return False
            spanStart = fragments(0).Start
            ' The span covers the fragments and the spaces between them. Fragments "D" at 100 and
            ' "L1" at 102 give a length of 4.
            spanLength = CInt(fragments(fragmentCount - 1).Start + fragments(fragmentCount - 1).Text.Length - spanStart)
            Return True
        End Function

        ''' <summary>Evaluates spelled readings ending at endIndex, longest first.</summary>
        Private Sub JudgeEndingAt(update As TranscriptUpdate, endIndex As Integer, extendedBy As Integer)
            Dim spanStart As Long, spanLength As Integer, style As TranscriptStyle
            Dim longerStart As Long, longerLength As Integer, longerStyle As TranscriptStyle
            Dim longerJoined As String, longerValid As Boolean
            ' first counts the fragments in the window, from all fragments up to endIndex down to
            ' two. windowStart is where that window begins, so longer readings are tried first.
            For first = endIndex + 1 To 2 Step -1
                Dim windowStart = endIndex - first + 1
                Dim joined As String = Nothing
                If Not SpelledReading(windowStart, endIndex, joined, spanStart, spanLength) OrElse Not ClassifyKnown(joined, joined, style) Then Continue For
                ' A reading that goes on into the next fragment and is known too wins later.
                If extendedBy >= 0 Then
                    longerJoined = Nothing
                    longerValid = SpelledReading(windowStart, extendedBy, longerJoined, longerStart, longerLength)
                    If longerValid AndAlso ClassifyKnown(longerJoined, longerJoined, longerStyle) Then Return
                End If
                RestyleAbsolute(update, spanStart, spanLength, style)
                update.CompletedCall = joined
                update.CompletedCallStyle = style
                Return
            Next
            ' No known reading: the longest reading not starting with a common CW word
            ' is recorded as an unconfirmed spelled copy, unless the run goes on or the
            ' reading is mostly E, T and I.
            For first = endIndex + 1 To 2 Step -1
                Dim windowStart = endIndex - first + 1
                Dim joined As String = Nothing
                If SpelledReading(windowStart, endIndex, joined, spanStart, spanLength) Then
                    Dim firstText = _spelledRun(windowStart).Text
                    ' A one-character first fragment is always allowed. A longer one that is a
                    ' common CW word moves the loop on to shorter windows that start later.
                    If firstText.Length < 2 OrElse Not ClassCwMorseCode.IsCommonCwWord(firstText) Then
                        ' If the reading goes on into the next fragment as a valid reading,
                        ' nothing is recorded now; the longer reading is judged later.
                        If extendedBy >= 0 Then
                            longerJoined = Nothing
                            longerValid = SpelledReading(windowStart, extendedBy, longerJoined, longerStart, longerLength)
                            If longerValid Then Exit For
                        End If
                        ' Example: "K1ET" has two of four characters other than E, T and I, a
                        ' ratio of 0.5, so it is not recorded.
                        If SolidRatio(joined) >= 0.6 Then RegisterSpelledCopy(update, joined, spanStart, spanLength)
                        Return
                    End If
                End If
            Next
        End Sub

        ''' <summary>Records a spelled reading; a copy at another position confirms all copies.</summary>
        Private Sub RegisterSpelledCopy(update As TranscriptUpdate, callsign As String, start As Long, length As Integer)
            Dim copies As List(Of (AbsoluteStart As Long, Length As Integer)) = Nothing
            If _pendingSpelled.TryGetValue(callsign, copies) Then
                ' The same start means this reading was judged again, not heard again, so it does
                ' not confirm itself.
                If Not copies.Exists(Function(c) c.AbsoluteStart = start) Then
                    ' Confirmed by the repeat.
                    For Each earlier In copies
                        RestyleAbsolute(update, earlier.AbsoluteStart, earlier.Length, TranscriptStyle.RepeatCall)
                    Next
                    RestyleAbsolute(update, start, length, TranscriptStyle.RepeatCall)
                    _pendingSpelled.Remove(callsign)
                    _confirmedCalls.Add(callsign)
                    update.CompletedCall = callsign
                    update.CompletedCallStyle = TranscriptStyle.RepeatCall
                    Return
                End If
            Else
                ' First copy.
                If _pendingSpelled.Count >= MaxPendingCalls Then _pendingSpelled.Remove(_pendingSpelled.OrderBy(Function(p) p.Value(0).AbsoluteStart).First().Key)
                _pendingSpelled(callsign) = New List(Of (AbsoluteStart As Long, Length As Integer)) From {(start, length)}
            End If
        End Sub

        ''' <summary>Restyles a range given by its absolute start.</summary>
        Private Sub RestyleAbsolute(update As TranscriptUpdate, start As Long, length As Integer,
                                    style As TranscriptStyle)
            If length <= 0 OrElse start < 0 OrElse start + length > _totalChars Then Return
            update.Ops.Add(New TranscriptOp With {.Kind = OpKind.Restyle,
                .TailOffset = CInt(Math.Min(Integer.MaxValue, _totalChars - start)),
                .Length = length, .Style = style})
        End Sub

        ''' <summary>The known spelled-out callsign in a line around the character at index, or Nothing.</summary>
        Public Function ExtractSpelledCallsign(lineText As String, index As Integer,
                                               ByRef spanStart As Integer,
                                               ByRef spanLength As Integer) As String
            spanStart = 0 : spanLength = 0
            If String.IsNullOrEmpty(lineText) OrElse index < 0 OrElse index >= lineText.Length Then Return Nothing

            ' Words of the line, with their offsets.
            Dim fragments As New List(Of (Text As String, Start As Integer))
            Dim offset As Integer = 0
            ' Splits on single spaces. The step of Length + 1 matches the written layout, and two
            ' spaces give an empty word.
            For Each w In lineText.Split(" "c)
                fragments.Add((w.ToUpperInvariant(), offset)) : offset += w.Length + 1
            Next
            ' Takes the word starting at or before index, so an index on a space picks the word
            ' before it.
            Dim pivot = fragments.FindLastIndex(Function(t) t.Start <= index)
            If pivot < 0 OrElse Not IsSpelledFragment(fragments(pivot).Text) Then Return Nothing

            ' Fragments around the pivot
            Dim first = pivot, last = pivot
            While first > 0 AndAlso IsSpelledFragment(fragments(first - 1).Text)
                ' At most SpelledMaxFragments - 1 fragments are taken on each side of the pivot.
                If pivot - (first - 1) >= SpelledMaxFragments Then Exit While
                first -= 1
            End While
            While last < fragments.Count - 1 AndAlso IsSpelledFragment(fragments(last + 1).Text)
                If last + 1 - pivot >= SpelledMaxFragments Then Exit While
                last += 1
            End While

            ' Each window holding the pivot: the longest known reading wins.
            Dim bestToken As String = Nothing
            For wStart = first To pivot
                For [wEnd] = last To pivot Step -1
                    Dim count = [wEnd] - wStart + 1
                    If count < SpelledMinFragments Then Continue For
                    Dim fragmentGroup = fragments.GetRange(wStart, count)
                    Dim join = String.Concat(fragmentGroup.Select(Function(t) t.Text))
                    If join.Length > 12 Then Continue For
                    Dim body = ClassCwMorseCode.ExtractCallsignBody(join)
                    If body Is Nothing OrElse body <> join OrElse SplitsIntoCommonWords(join) Then Continue For
                    Dim style As TranscriptStyle
                    If ClassifyKnown(join, body, style) Then
                        ' On a tie the reading found first stays.
                        If bestToken Is Nothing OrElse join.Length > bestToken.Length Then
                            bestToken = join
                            spanStart = fragmentGroup(0).Start
                            spanLength = fragmentGroup(count - 1).Start + fragmentGroup(count - 1).Text.Length - spanStart
                        End If
                    End If
                Next
            Next
            Return bestToken
        End Function

        ''' <summary>Whether the token is an own, known or confirmed callsign.</summary>
        Public Function IsTreatedAsCall(token As String) As Boolean
            If String.IsNullOrEmpty(token) Then Return False
            Dim word = token.ToUpperInvariant()
            Dim body = ClassCwMorseCode.ExtractCallsignBody(word)
            If body Is Nothing Then Return False
            Dim style As TranscriptStyle
            Return ClassifyKnown(word, body, style)
        End Function

        ''' <summary>The callsign spread over several words of a line around the character at index, or Nothing.</summary>
        Public Function ExtractCallsignAcrossSpaces(lineText As String, index As Integer,
                                                    ByRef spanStart As Integer,
                                                    ByRef spanLength As Integer) As String
            spanStart = 0 : spanLength = 0
            If String.IsNullOrEmpty(lineText) OrElse index < 0 OrElse index >= lineText.Length Then Return Nothing

            ' First: a spelled-out callsign.
            Dim best = ExtractSpelledCallsign(lineText, index, spanStart, spanLength)

            ' Words of the line, with their offsets.
            Dim fragments As New List(Of String)
            Dim offsets As New List(Of Integer)
            Dim lineOffset As Integer = 0
            For Each word In lineText.Split(" "c)
                fragments.Add(word) : offsets.Add(lineOffset) : lineOffset += word.Length + 1
            Next
            ' The last word that starts at or before index.
            Dim clicked = offsets.FindLastIndex(Function(s) s <= index)
            Dim clickedFirst As Integer, clickedLast As Integer
            Dim joinedCall = JoinedCallsignAt(fragments, clicked, AddressOf IsTreatedAsCall,
                                              clickedFirst, clickedLast)
            ' A joined call replaces the spelled one only when it is strictly longer.
            If joinedCall IsNot Nothing AndAlso (best Is Nothing OrElse joinedCall.Length > best.Length) Then
                best = joinedCall
                spanStart = offsets(clickedFirst)
                spanLength = offsets(clickedLast) + fragments(clickedLast).Length - spanStart
            End If
            Return best
        End Function

        ''' <summary>The longest callsign made of two or more neighbouring words holding the word at index.</summary>
        Friend Shared Function JoinedCallsignAt(words As IReadOnlyList(Of String), index As Integer,
                                                isTreatedAsCall As Func(Of String, Boolean),
                                                ByRef firstWord As Integer,
                                                ByRef lastWord As Integer) As String
            firstWord = index : lastWord = index
            If words Is Nothing OrElse isTreatedAsCall Is Nothing OrElse index < 0 OrElse index >= words.Count Then
                Return Nothing
            End If

            If Not IsJoinableWord(words(index)) Then Return Nothing

            ' Up to two joinable words on each side.
            Dim firstSearch = index, lastSearch = index
            While firstSearch > 0 AndAlso index - firstSearch < JoinedNeighbourWords AndAlso
                  IsJoinableWord(words(firstSearch - 1))
                firstSearch -= 1
            End While
            While lastSearch < words.Count - 1 AndAlso lastSearch - index < JoinedNeighbourWords AndAlso
                  IsJoinableWord(words(lastSearch + 1))
                lastSearch += 1
            End While

            ' Search callsign readings inside these.
            Dim best As String = Nothing
            For first = firstSearch To index
                For last = lastSearch To index Step -1
                    If last - first < 1 Then Continue For   ' a single word never joins
                    ' Words are joined without spaces.
                    Dim joined = String.Concat(words.Skip(first).Take(last - first + 1))
                    ' Only readings longer than the best so far are tested.
                    If best IsNot Nothing AndAlso joined.Length <= best.Length Then Continue For
                    If ClassCwMorseCode.ExtractCallsignBody(joined) Is Nothing OrElse
                       SplitsIntoCommonWords(joined) OrElse Not isTreatedAsCall(joined) Then Continue For
                    best = joined : firstWord = first : lastWord = last
                Next
            Next
            Return best
        End Function

        Private Shared Function IsJoinableWord(word As String) As Boolean
            Return Not String.IsNullOrEmpty(word) AndAlso IsCallText(word)
        End Function

        ''' <summary>Share of characters other than E, T and I.</summary>
        Private Shared Function SolidRatio(text As String) As Double
            If String.IsNullOrEmpty(text) Then Return 0
            ' Example: "TEST5" has S and 5 outside E, T and I, a ratio of 2 / 5 = 0.4.
            Return CDbl(text.Count(Function(c) c <> "E"c AndAlso
                Not (c = "T"c OrElse c = "I"c))) / CDbl(text.Length)
        End Function

        ''' <summary>Short word of call characters.</summary>
        Private Shared Function IsSpelledFragment(token As String) As Boolean
            Return token.Length >= 1 AndAlso token.Length <= SpelledFragmentMaxChars AndAlso IsCallText(token)
        End Function

        ''' <summary>Re-reads the last word and the word right, split by a fade-suspect gap,
        ''' as one callsign: a dot lost at the gap, or no gap at all. If exactly one reading is
        ''' known, the pair is replaced by it and True is returned. With apply=False it only
        ''' tests whether the pair would be repaired, without changing anything.</summary>
        Private Function TryRepairFadeGap(update As TranscriptUpdate, right As String, Optional apply As Boolean = True) As Boolean
            Dim left = _lastHeardWord
            Dim pair = left & " " & right

            If left.Length = 0 OrElse right.Length = 0 OrElse
               Not IsCallText(left) OrElse Not IsCallText(right) Then
                If apply Then update.FadeRepair = $"{pair} kept: not call text"
                Return False
            End If

            ' A word that holds a call as printed is kept.
            If FindCallSpans(left, 0, False).Count > 0 OrElse FindCallSpans(right, 0, False).Count > 0 Then
                If apply Then update.FadeRepair = $"{pair} kept: a word is a call as printed"
                Return False
            End If

            ' A dot lost at the end of the left word or at the start of the right word.
            Dim candidates As New List(Of (Reading As String, Kind As String))
            ' A dot added after the last character's pattern; for example, a final T (-) is read
            ' as N (-.).
            Dim dot = DotExtended(ClassCwMorseCode.PatternForChar(left(left.Length - 1).ToString()), True)
            If dot IsNot Nothing Then candidates.Add((left.Substring(0, left.Length - 1) & dot & right, "left+dot"))
            ' A dot added before the first character's pattern; for example, a leading T (-) is
            ' read as A (.-).
            dot = DotExtended(ClassCwMorseCode.PatternForChar(right(0).ToString()), False)
            If dot IsNot Nothing Then candidates.Add((left & dot & right.Substring(1), "dot+right"))
            ' Or the gap was no gap at all.
            candidates.Add((left & right, "joined"))

            Dim knownReadings As New List(Of (Reading As String, Kind As String))
            For Each candidate In candidates
                Dim body = ClassCwMorseCode.ExtractCallsignBody(candidate.Reading)
                ' The reading must be wholly a callsign body and known. Equal readings from
                ' different kinds count once.
                If body IsNot Nothing AndAlso body = candidate.Reading AndAlso
                   ClassifyKnown(candidate.Reading, body, Nothing) AndAlso
                   Not knownReadings.Exists(Function(k) k.Reading = candidate.Reading) Then knownReadings.Add(candidate)
            Next
            ' No known reading, or more than one, keeps the pair as written.
            If knownReadings.Count <> 1 Then
                If apply Then update.FadeRepair = $"{pair} kept: {knownReadings.Count} known readings ({String.Join(", ", candidates.Select(Function(c) c.Reading))})"
                Return False
            End If
            If Not apply Then Return True

            Dim repaired = knownReadings(0).Reading
            ' Replace the written pair and drop its pending record.
            Dim pairStart As Long = _lastHeardWordEnd - left.Length
            ' The replaced range runs from the left word's start to the end: the left word, the
            ' space, and the right word, which is the tail.
            Dim oldFromEnd As Integer = CInt(_totalChars - pairStart)
            update.Ops.Add(New TranscriptOp With {.Kind = OpKind.Replace, .TailOffset = oldFromEnd, .Length = oldFromEnd,
                                                  .Text = repaired, .Style = TranscriptStyle.RepairedCall})
            ' Every reading has left.Length + right.Length characters and the pair had one more
            ' (its space), so delta is always -1 here.
            Dim delta As Integer = repaired.Length - oldFromEnd
            _totalChars += delta
            ' The pair lies after the WPM field, so the count of characters after the field
            ' shrinks too.
            If _wpmFieldTracked Then _charsAfterWpmField += delta
            Dim starts As List(Of Long) = Nothing
            If _pendingCalls.TryGetValue(left, starts) Then
                ' left is wholly call text, so its one segment was recorded at pairStart. That
                ' copy no longer exists as written.
                starts.Remove(pairStart)
                If starts.Count = 0 Then _pendingCalls.Remove(left)
            End If

            ' The repaired call becomes the last heard word, so a further fade-suspect gap can
            ' extend it.
            _lastHeardWord = repaired
            _lastHeardWordEnd = _totalChars
            update.CompletedCall = repaired
            update.CompletedCallStyle = TranscriptStyle.RepairedCall
            update.FadeRepair = $"{pair} -> {repaired} ({knownReadings(0).Kind})"
            Return True
        End Function

        ''' <summary>The letter or digit whose pattern is pattern with a dot added after it (atEnd) or before it, or Nothing.</summary>
        Private Shared Function DotExtended(pattern As String, atEnd As Boolean) As String
            If String.IsNullOrEmpty(pattern) Then Return Nothing
            Dim result = ClassCwMorseCode.CharForPattern(If(atEnd, pattern & ".", "."c & pattern))
            ' Patterns that give no character, several characters or punctuation yield Nothing.
            If result Is Nothing OrElse result.Length <> 1 OrElse Not Char.IsLetterOrDigit(result(0)) Then Return Nothing
            Return result
        End Function

        ''' <summary>The runs of call characters in a word.</summary>
        Private Shared Function CallTextSegments(word As String) As List(Of String)
            Dim segments As New List(Of String)
            Dim current As New StringBuilder()
            For Each c In word
                If IsCallChar(c) Then
                    current.Append(c)
                ElseIf current.Length > 0 Then
                    segments.Add(current.ToString())
                    current.Clear()
                End If
            Next
            If current.Length > 0 Then segments.Add(current.ToString())
            Return segments
        End Function

        ''' <summary>Callsign spans in a segment of call text. With record, unknown
        ''' callsign-like text is remembered as a pending copy and repeats confirm earlier copies.</summary>
        Private Function FindCallSpans(segment As String, absoluteStart As Long, record As Boolean, Optional countCopies As Boolean = True) As List(Of CallSpan)
            Dim spans As New List(Of CallSpan)
            If segment.Length < 3 Then Return spans

            ' The whole segment is a known call.
            Dim wholeBody = ClassCwMorseCode.ExtractCallsignBody(segment)
            Dim wholeStyle As TranscriptStyle
            If wholeBody IsNot Nothing AndAlso ClassifyKnown(segment, wholeBody, wholeStyle) Then
                spans.Add(MakeSpan(segment, 0, segment.Length, absoluteStart, wholeStyle))
                Return spans
            End If

            ' Substrings, longest first and then leftmost, that do not overlap an earlier hit.
            Dim matchedCalls As New List(Of String)
            ' The whole segment was judged above, so substrings run from one character shorter
            ' (capped at 12) down to 3.
            For length = Math.Min(segment.Length - 1, 12) To 3 Step -1
                For start As Integer = 0 To segment.Length - length
                    If Overlaps(spans, start, length) Then Continue For
                    Dim candidate = segment.Substring(start, length)
                    Dim body = ClassCwMorseCode.ExtractCallsignBody(candidate)
                    If body Is Nothing Then Continue For
                    Dim style As TranscriptStyle
                    If ClassifyKnown(candidate, body, style) Then
                        ' Three characters count only as the own call.
                        If length >= 4 OrElse style = TranscriptStyle.OwnCall Then
                            spans.Add(MakeSpan(candidate, start, length, absoluteStart, style))
                        End If
                        Continue For
                    End If

                    ' A repeat of a pending call.
                    If Not countCopies OrElse length < 4 OrElse Not _pendingCalls.ContainsKey(candidate) Then Continue For
                    style = TranscriptStyle.RepeatCall
                    If Not matchedCalls.Contains(candidate) Then matchedCalls.Add(candidate)
                    spans.Add(MakeSpan(candidate, start, length, absoluteStart, style))
                Next
            Next

            ' A callsign-like segment whose rest is not common words holds no call by chance.
            If wholeBody IsNot Nothing AndAlso spans.Count > 0 AndAlso Not RestIsCommonWords(segment, spans) Then
                spans.Clear() : matchedCalls.Clear()
            End If

            ' A hit that is the start of a longer call reading is dropped; the longer
            ' reading is remembered as a pending copy.
            Dim shortestSpanIndex As Integer, longerReadingLength As Integer
            ' Spans with a rest that is not common words reach this point only when the segment
            ' itself is not callsign-like, because such spans of a callsign-like segment were
            ' cleared above.
            If spans.Count > 0 AndAlso Not RestIsCommonWords(segment, spans) AndAlso
               LongerCallReading(segment, spans, shortestSpanIndex, longerReadingLength) Then
                Dim shortPart = spans(shortestSpanIndex)
                spans.RemoveAt(shortestSpanIndex)
                matchedCalls.Remove(shortPart.Callsign)
                If [record] Then
                    If countCopies Then RememberCopy(segment.Substring(shortPart.Start, longerReadingLength), absoluteStart + shortPart.Start)
                End If
            End If

            ' The same callsign twice in a row within the segment.
            For half = 4 To segment.Length \ 2
                For start As Integer = 0 To segment.Length - 2 * half
                    Dim first = segment.Substring(start, half)
                    If first <> segment.Substring(start + half, half) OrElse Overlaps(spans, start, 2 * half) OrElse
                       ClassCwMorseCode.ExtractCallsignBody(first) Is Nothing OrElse SplitsIntoCommonWords(first) Then Continue For
                    Dim style = If(IsKnown(first), TranscriptStyle.ScpCall, TranscriptStyle.RepeatCall)
                    spans.Add(MakeSpan(first, start, half, absoluteStart, style))
                    spans.Add(MakeSpan(first, start + half, half, absoluteStart, style))
                    If style = TranscriptStyle.RepeatCall AndAlso Not matchedCalls.Contains(first) Then matchedCalls.Add(first)
                Next
            Next

            ' A callsign-like segment with no hit: coloured if it repeats a pending
            ' call, else remembered as a pending copy.
            If countCopies AndAlso spans.Count = 0 AndAlso wholeBody IsNot Nothing AndAlso Not SplitsIntoCommonWords(segment) Then
                If _pendingCalls.ContainsKey(segment) Then
                    spans.Add(MakeSpan(segment, 0, segment.Length, absoluteStart, TranscriptStyle.RepeatCall))
                    matchedCalls.Add(segment)
                ElseIf [record] Then
                    RememberCopy(segment, absoluteStart)
                End If
            End If

            ' A repeat confirms the earlier occurrences.
            If [record] Then
                For Each matchedCall In matchedCalls
                    spans.AddRange(ConfirmCall(matchedCall))
                Next
            End If
            Return spans
        End Function

        ''' <summary>Style of an own, known or confirmed call; False if it is none of these.</summary>
        Private Function ClassifyKnown(candidate As String, body As String, ByRef style As TranscriptStyle) As Boolean
            ' The order sets precedence: own beats known, and known beats confirmed.
            If IsOwn(body) Then
                style = TranscriptStyle.OwnCall
            ElseIf IsKnown(candidate) OrElse IsKnown(body) Then
                style = TranscriptStyle.ScpCall
            ElseIf _confirmedCalls.Contains(candidate) Then
                style = TranscriptStyle.RepeatCall
            Else
                Return False
            End If
            Return True
        End Function

        ''' <summary>Confirms a callsign and returns spans for its pending earlier occurrences in <see cref="_pendingCalls"/>, in the repeat style.</summary>
        Private Function ConfirmCall(callsign As String) As List(Of CallSpan)
            Dim confirmed As New List(Of CallSpan)
            _confirmedCalls.Add(callsign)
            Dim pending As List(Of Long) = Nothing
            If _pendingCalls.TryGetValue(callsign, pending) Then
                ' Start -1 marks a span outside the segment. Overlaps, RestIsCommonWords,
                ' LongerCallReading and ExtractCallsign skip such spans.
                For Each pendingStart As Long In pending
                    confirmed.Add(New CallSpan With {.Start = -1,
                        .Length = callsign.Length, .AbsoluteStart = pendingStart,
                        .Style = TranscriptStyle.RepeatCall, .Callsign = callsign})
                Next
                _pendingCalls.Remove(callsign)
            End If
            Return confirmed
        End Function

        ''' <summary>Records an occurrence of an unconfirmed call.</summary>
        Private Sub RememberCopy(callsign As String, absoluteStart As Long)
            ' At the limit, every pending call is forgotten at once, not only the oldest.
            If _pendingCalls.Count >= MaxPendingCalls Then _pendingCalls.Clear()
            Dim starts As List(Of Long) = Nothing
            If Not _pendingCalls.TryGetValue(callsign, starts) Then
                starts = New List(Of Long)
                _pendingCalls(callsign) = starts
            End If
            starts.Add(absoluteStart)
            ' Keeps the MaxPendingCopies most recent starts of the call.
            If starts.Count > MaxPendingCopies Then starts.RemoveAt(0)
        End Sub

        Private Shared Function MakeSpan(callsign As String, start As Integer, length As Integer,
                                         segmentAbsoluteStart As Long, style As TranscriptStyle) As CallSpan
            Return New CallSpan With {.Start = start, .Length = length,
                .AbsoluteStart = segmentAbsoluteStart + start,
                .Style = style, .Callsign = callsign}
        End Function

        Private Shared Function RestIsCommonWords(segment As String, spans As List(Of CallSpan)) As Boolean
            Dim covered(segment.Length - 1) As Boolean
            For Each span In spans
                If span.Start >= 0 Then
                    For i = span.Start To span.Start + span.Length - 1
                        covered(i) = True
                    Next
                End If
            Next
            Dim rest As New StringBuilder()
            ' The loop runs to segment.Length inclusive so a trailing uncovered run is tested too.
            ' A fully covered segment gives True.
            For i = 0 To segment.Length
                If i < segment.Length AndAlso Not covered(i) Then
                    rest.Append(segment(i))
                ElseIf rest.Length > 0 Then
                    If Not SplitsIntoCommonWords(rest.ToString()) Then Return False
                    rest.Clear()
                End If
            Next
            Return True
        End Function

        ''' <summary>Seeks a call reading longer than a span, at the span's start in the segment, that leaves only common words around it.</summary>
        Private Shared Function LongerCallReading(segment As String, spans As List(Of CallSpan), ByRef shortestSpanIndex As Integer, ByRef longerReadingLength As Integer) As Boolean
            For shortest = 0 To spans.Count - 1
                Dim shortSpan = spans(shortest)
                If shortSpan.Start < 0 Then Continue For
                Dim longestReading = Math.Min(12, segment.Length - shortSpan.Start)
                For length = longestReading To shortSpan.Length + 1 Step -1
                    Dim candidate = segment.Substring(shortSpan.Start, length)
                    If ClassCwMorseCode.ExtractCallsignBody(candidate) <> candidate OrElse SplitsIntoCommonWords(candidate) Then Continue For
                    Dim rest As New List(Of CallSpan)
                    For Each span In spans
                        If span.Start < 0 OrElse (span.Start = shortSpan.Start AndAlso span.Length = shortSpan.Length) Then Continue For
                        If span.Start >= shortSpan.Start + length OrElse shortSpan.Start >= span.Start + span.Length Then rest.Add(span)
                    Next
                    rest.Add(New CallSpan With {.Start = shortSpan.Start, .Length = length})
                    If RestIsCommonWords(segment, rest) Then
                        shortestSpanIndex = shortest
                        longerReadingLength = length
                        Return True
                    End If
                Next
            Next
            Return False
        End Function

        ''' <summary>Whether a span overlaps the range of length characters from start.</summary>
        Private Shared Function Overlaps(spans As List(Of CallSpan), start As Integer, length As Integer) As Boolean
            For Each span In spans
                If span.Start >= 0 AndAlso start < span.Start + span.Length AndAlso span.Start < start + length Then Return True
            Next
            Return False
        End Function

        ''' <summary>Whether the text splits entirely into common CW words.</summary>
        Friend Shared Function SplitsIntoCommonWords(text As String) As Boolean
            ' Nothing or an empty string never splits.
            If String.IsNullOrEmpty(text) Then Return False
            Dim splits(text.Length) As Boolean ' splits(j): the first j characters split into common words
            splits(0) = True
            ' splits(j) becomes True when some i < j has splits(i) and characters i to j-1 form
            ' one common word. splits(0) stands for the empty prefix.
            For j = 1 To text.Length
                For i = 0 To j - 1
                    If splits(i) AndAlso ClassCwMorseCode.IsCommonCwWord(text.Substring(i, j - i)) Then
                        splits(j) = True : Exit For
                    End If
                Next
            Next
            Return splits(text.Length)
        End Function

        ''' <summary>Is char in A-Z, 0-9, /</summary>
        Private Shared Function IsCallChar(c As Char) As Boolean
            Return (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse c = "/"c
        End Function

        ''' <summary>Every char of the token is a callsign character.</summary>
        Private Shared Function IsCallText(token As String) As Boolean
            For Each c In token
                If Not IsCallChar(c) Then Return False
            Next
            Return True
        End Function

        Private Function IsOwn(body As String) As Boolean
            Return OwnCalls IsNot Nothing AndAlso OwnCalls.Contains(body)
        End Function

        Private Function IsKnown(callsign As String) As Boolean
            Return IsKnownCall IsNot Nothing AndAlso IsKnownCall(callsign)
        End Function

        ''' <summary>Current WPM for a direction, 0 if unknown.</summary>
        Private Function WpmOf(isSent As Boolean) As Integer
            If CurrentWpm Is Nothing Then Return 0
            ' A negative value counts as unknown.
            Return Math.Max(0, CurrentWpm(isSent))
        End Function

        ''' <summary>WPM field of a line title.</summary>
        Private Shared Function FormatWpm(wpm As Integer) As String
            ' Example: 7 gives " 7wpm" and 120 gives "99wpm"; the result is always five
            ' characters.
            Return Math.Min(99, wpm).ToString(CultureInfo.InvariantCulture).PadLeft(2) & "wpm"
        End Function

        Private Shared Function BaseStyle(isSent As Boolean) As TranscriptStyle
            Return If(isSent, TranscriptStyle.Sent, TranscriptStyle.Received)
        End Function

        Private Shared Function SignStyle(sign As String, isSent As Boolean) As TranscriptStyle
            If sign = "*" OrElse sign = "#" OrElse sign = "<ERR>" Then Return TranscriptStyle.Garble
            ' "=" is styled as a prosign but does not end an over. "<...>" needs at least one
            ' character between the brackets.
            If sign = "+" OrElse sign = "=" OrElse (sign.Length > 2 AndAlso sign.StartsWith("<", StringComparison.Ordinal) AndAlso sign.EndsWith(">", StringComparison.Ordinal)) Then
                Return TranscriptStyle.Prosign
            End If
            Return BaseStyle(isSent)
        End Function

        Private Sub Append(update As TranscriptUpdate, text As String, style As TranscriptStyle, Optional isLineStamp As Boolean = False)
            update.Ops.Add(New TranscriptOp With {.Kind = OpKind.Append, .Text = text, .Style = style, .IsLineStamp = isLineStamp})
            ' Every written character must pass through here, or through the repair's delta,
            ' because all absolute offsets are counts kept in _totalChars.
            _totalChars += text.Length
            _hasText = True
            If _wpmFieldTracked Then _charsAfterWpmField += text.Length
        End Sub

        ''' <summary>Kind of a display op.</summary>
        Public Enum OpKind
            Append       ' add text at the end
            Restyle      ' recolour a range
            Replace      ' replace a range with text
        End Enum

        ''' <summary>Display style of a range of text.</summary>
        Public Enum TranscriptStyle
            Received          ' received text
            Sent              ' sent text
            Stamp             ' line titles and separators
            Prosign           ' prosigns
            Garble            ' '*', '#' or '<ERR>'
            ScpCall           ' a known callsign
            RepeatCall        ' a callsign heard more than once
            OwnCall           ' the user's own callsign
            RepairedCall      ' a word pair re-read as a callsign
        End Enum

        ''' <summary>A display op. <see cref="OpKind.Append"/> adds <see cref="Text"/> at the end.
        ''' <see cref="OpKind.Restyle"/> and <see cref="OpKind.Replace"/> act on <see cref="Length"/>
        ''' characters starting <see cref="TailOffset"/> characters before the end.</summary>
        Public Class TranscriptOp
            Public Property Kind As OpKind
            Public Property Text As String = ""
            Public Property Style As TranscriptStyle
            ''' <summary>
            ''' Counted from the end of the text as it stands after all earlier ops are replayed.
            ''' </summary>
            Public Property TailOffset As Integer
            Public Property Length As Integer
            Public Property IsLineStamp As Boolean
        End Class

        ''' <summary>Result of <see cref="AddSign"/>, <see cref="AddSeparator"/> or <see cref="Tick"/>: the ordered display ops, and the callsign it coloured, if any.</summary>
        Public Class TranscriptUpdate
            Public ReadOnly Property Ops As New List(Of TranscriptOp)
            Public Property CompletedCall As String
            Public Property CompletedCallStyle As TranscriptStyle
            ''' <summary>Something was written.</summary>
            Public Property Accepted As Boolean
            ''' <summary>How a word pair behind a fade-suspect gap was judged, or Nothing.</summary>
            Public Property FadeRepair As String
        End Class

        ' A callsign span found in a segment.
        Private Structure CallSpan
            Public Start As Integer        ' start within the segment; -1 for a pending occurrence
            Public Length As Integer
            ''' <summary>
            ''' Offset in the whole transcript, as counted by _totalChars.
            ''' </summary>
            Public AbsoluteStart As Long
            Public Style As TranscriptStyle
            Public Callsign As String
        End Structure

        ' A word of a spelled-out callsign.
        Private Structure SpelledFragment
            Public Text As String
            Public Start As Long           ' absolute offset of the word
        End Structure

    End Class
End Namespace
