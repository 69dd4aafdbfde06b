Imports CW1.ClassLanguage
Imports System.IO.Ports
Imports System.Text.RegularExpressions
Imports NAudio.Wave
Imports Newtonsoft.Json.Linq
Imports System.Collections.Concurrent

Namespace CW1
Partial Public Class FormAudioDecoder : Inherits ClassRemoteControlV2FormBase

    Private Const PHANTOM_MAX_SPEED_RATIO As Double = 0.9
    Private _ignoreFirstPause As Boolean
    Private timingAnalyzer As MorseTimingAnalyzer
    Private decoder As MorseDecoder
    Private lastPauseInfo As String
    Private lastSignalInfo As String
    Private _lastTrailingThresholds As List(Of Double)
    Private Const BIAS_LEARN_MIN_GAP_RATIO As Double = 0.55

    ' Signal bias (self-biasing receiver)
    Private _intraGapUs As Double       ' smoothed median gap within a character (learned)
    Private _charGapBiasUs As Double    ' character-gap bias learned from the keying
    Private Const LEARNED_BORDER_TAIL_MARGIN_US As Double = 30000            ' Margin added above the longest in-letter pause or dot

    Private _learnedInLetterGapUs As Double ' Learned median in-letter gap
    Private _biasCheckDotUs As Double    ' Dot length at the last bias check
    Private _biasCheckUtc As DateTime
    Friend Const RHYTHM_BIAS_MAX_DOT_SHARE As Double = 0.375

    Private Sub DecodePendingTimings()
        If LocalTimingList.Count = 0 Then Exit Sub
        ' Decode received characters from _LocalTimingList through ClassMorseDecoder and display in UI

        ' Ignore first long gap in some cases
        If _ignoreFirstPause Then

            SyncLock LocalTimingLock
                ' Only a gap before the first mark is the silence before the keying; a later one is
                ' a gap in the keying (the first element gap of a C would make it an R).
                If LocalTimingList.Count > 0 AndAlso LocalTimingList(0).TimingType = TimingType.Pause Then LocalTimingList(0).checked = True
            End SyncLock

            ' Only the first pause after the flag is set is ignored.
            _ignoreFirstPause = False
        End If

        ' Make a copy of the LocalTimingList to ensure all queued timings are present when processing starts
        Dim timingSnapshot As New List(Of ClassTiming)
        SyncLock LocalTimingLock
            If LocalTimingList IsNot Nothing AndAlso LocalTimingList.Count > 0 Then
                ' The analysis below runs on this copy so the capture thread is not blocked while
                ' clustering.
                timingSnapshot = LocalTimingList.ToList()
            End If
        End SyncLock
        If timingSnapshot.Count = 0 Then Exit Sub

        ' Gather recent marks and spaces (last 10)
        Dim recentSignals As New List(Of ClassTiming)
        For Each t In timingSnapshot
            If t.TimingType = TimingType.Signal Then recentSignals.Add(t)
        Next
        recentSignals.Reverse()
        Dim recentMarks As New List(Of ClassTiming)
        For i As Integer = 0 To Math.Min(9, recentSignals.Count - 1)
            recentMarks.Add(recentSignals(i))
        Next
        recentMarks.Reverse()
        Dim recentPauses As New List(Of ClassTiming)
        For Each t In timingSnapshot
            If t.TimingType = TimingType.Pause Then recentPauses.Add(t)
        Next
        recentPauses.Reverse()
        Dim recentSpaces As New List(Of ClassTiming)
        For i As Integer = 0 To Math.Min(9, recentPauses.Count - 1)
            recentSpaces.Add(recentPauses(i))
        Next
        recentSpaces.Reverse()

        ' Gather stats to generate speed estimates
        Dim marksUs As New List(Of Long)
        For Each t In recentMarks
            marksUs.Add(t.TimingMicroSeconds)
        Next
        Dim spacesUs As New List(Of Long)
        For Each t In recentSpaces
            spacesUs.Add(t.TimingMicroSeconds)
        Next

        ' Drop long outlier spaces (> 2x the previous dash)
        If LastDashLength > 0 AndAlso spacesUs.Count > 0 Then
            ' Spaces longer than two dashes (word gaps, idle time) would pull the pause clusters
            ' away from the character gaps.
            Dim dashTwice As Long = LastDashLength * 2
            Dim filtered As New List(Of Long)
            For Each us In spacesUs
                If us <= dashTwice Then filtered.Add(us)

            Next
            spacesUs = filtered
        End If

        Dim speedText As String = ""
        Dim markClusters As List(Of (Double, Double, Integer)) = Nothing
        If marksUs.Count >= 2 Then
            markClusters = timingAnalyzer.KMeans1D(marksUs, 2)
            ' Both clusters must hold marks, or a dot or dash mean would come from nothing.
            If markClusters.Count >= 2 AndAlso markClusters(0).Item3 > 0 AndAlso markClusters(1).Item3 > 0 Then
                Dim lowMean As Double = markClusters(0).Item1
                Dim highMean As Double = markClusters(1).Item1
                Dim dot As Double = Math.Min(lowMean, highMean)
                Dim dash As Double = Math.Max(lowMean, highMean)
                ' At the standard 50-unit word, a dot in microseconds is 1200000 / wpm. A 60000 us
                ' dot reads as 20 wpm. Math.Max stops a zero mean from dividing by zero.
                Dim wpmEstimatedSelf As Double = 1200000.0 / Math.Max(1, dot)

                Dim passedSelf As Boolean = True
                If _filterMinWpm > 0 AndAlso wpmEstimatedSelf < _filterMinWpm Then passedSelf = False
                If _filterMaxWpm > 0 AndAlso wpmEstimatedSelf > _filterMaxWpm Then passedSelf = False
                ' recentSignals(0) is the newest mark after the reverse. At least two marks exist
                ' here, so the index is valid.
                NoteSpeedFilterVerdict(wpmEstimatedSelf, passedSelf, recentSignals(0).TimeStamp)

                ' A stale model from the previous pace reads every fast dot as a dash and the filter
                ' rejects the measurement; reseed both units so the model can adapt to the pace change.
                If Not passedSelf AndAlso _filterMinWpm > 0 AndAlso wpmEstimatedSelf < _filterMinWpm _
                        AndAlso StaleModelReadsDotsAsDashes(LastDotLength, LastDashLength, dot, dash, _filterMinWpm) Then
                    _diagLog.LogSpeedReset(LastDotLength, LastDashLength, dot, dash)
                    ' Both units are overwritten outright rather than smoothed, so the next pass
                    ' measures against the new pace.
                    LastDotLength = CLng(dot)
                    LastDashLength = CLng(dash)
                End If

                If passedSelf Then
                    ' The clusters count as dot and dash only when the longer one exceeds 1.4 times the shorter
                    Dim outlierSelf As Boolean = False
                    ' The clusters count as dot and dash only when the longer is more than 1.4
                    ' times the shorter.
                    If dash > dot * 1.4 Then outlierSelf = True
                    If LastDotLength = 0 AndAlso LastDashLength = 0 Then
                        LastDotLength = CLng(dot)
                        LastDashLength = CLng(dash)
                    ElseIf outlierSelf Then
                        ' Smoothing keeps 70% of the stored length and takes 30% of the new
                        ' cluster mean. For example, 60000 and 50000 give 57000.
                        LastDotLength = CLng(LastDotLength * LONE_MARK_MIN_DOT_RATIO + dot * 0.3)
                        LastDashLength = CLng(LastDashLength * LONE_MARK_MIN_DOT_RATIO + dash * 0.3)
                    Else
                        If LastDashLength = 0 Then
                            LastDotLength = CLng(LastDotLength * LONE_MARK_MIN_DOT_RATIO + dot * 0.3)
                        Else
                            ' Without a distinct dash, accept the short cluster as a dot only if it is clearly shorter than the last dash
                            If dot < LastDashLength * PHANTOM_MAX_SPEED_RATIO Then
                                LastDotLength = CLng(LastDotLength * LONE_MARK_MIN_DOT_RATIO + dot * 0.3)
                            End If
                        End If
                    End If
                End If
                ' The text reflects the raw clusters even when the speed filter rejected them, so
                ' the display still changes on a rejected speed.
                speedText = $"dot={dot}, dash={dash}"
            End If
        End If
        If speedText <> "" AndAlso speedText <> lastSignalInfo Then
            lastSignalInfo = speedText
            SpeedDisplay()

            ' Display means, ratio and estimated speed in Letters&Pauses grid
            UpdateAnalysisGrid(markClusters, Nothing, False, Nothing)

            ' Log the speed evaluation
            Dim markClustersOk As Boolean = markClusters IsNot Nothing AndAlso markClusters.Count >= 2 _
                    AndAlso markClusters(0).Item3 > 0 AndAlso markClusters(1).Item3 > 0
            Dim markLowUs As Double = If(markClusters IsNot Nothing AndAlso markClusters.Count >= 2, Math.Min(markClusters(0).Item1, markClusters(1).Item1), 0.0)
            Dim markHighUs As Double = If(markClusters IsNot Nothing AndAlso markClusters.Count >= 2, Math.Max(markClusters(0).Item1, markClusters(1).Item1), 0.0)
            _diagLog.LogSpeedUpdate(LastDotLength, LastDashLength, markLowUs, markHighUs, markClustersOk)
        End If

        ' Analyze spaces for pause classification
        Dim pauseInfo As String = ""
        Dim pauseThresholds As New List(Of Double)
        Dim usedDefaults As Boolean = False
        Dim pauseClusters As List(Of (Double, Double, Integer)) = Nothing
        ' At least 10 spaces are required, so k here is always 3.
        If spacesUs.Count >= 10 Then
            Dim k As Integer = Math.Min(3, spacesUs.Count) ' Algorithm is instable with more than 3 cluster groups
            pauseClusters = timingAnalyzer.KMeans1D(spacesUs, k)
            For Each p In pauseClusters
                pauseThresholds.Add(p.Item1)
            Next
            pauseInfo = "clustered"
        ElseIf LastDotLength > 0 Then  ' So a mark length is known
            usedDefaults = True
            ' With no clustering, the thresholds are 1, 1.5 and 5 dots. For example, a 60000 us
            ' dot gives 60000, 90000 and 300000 us.
            Dim minCharGap As Long = LastDotLength
            Dim minWordGap As Double = LastDotLength * 1.5
            Dim minEndOfTransmission As Double = LastDotLength * 5.0
            pauseThresholds.Add(minCharGap)
            pauseThresholds.Add(minWordGap)
            pauseThresholds.Add(minEndOfTransmission)
            pauseInfo = "defaults"
        End If
        Dim updatePauseInfoUI As Boolean = False
        ' The grid is redrawn only when the threshold source switches between clustered and
        ' defaults, not on every new value.
        If pauseInfo <> lastPauseInfo Then updatePauseInfoUI = True
        If updatePauseInfoUI Then
            If pauseClusters IsNot Nothing OrElse usedDefaults Then
                lastPauseInfo = pauseInfo
                UpdateAnalysisGrid(markClusters, pauseClusters, usedDefaults, pauseThresholds)
            End If
        End If

        ' Update estimates of the internal gaps and the resulting signal bias (self-biasing receiver)
        UpdateIntraGapEstimate(recentPauses)
        UpdateLearnedCharBorder()
        _diagLog.UnitBiasUs = UnitBiasUs()
        _diagLog.UnitBiasShare = UnitBiasShare()

        ' Parse marks and spaces in the _LocalTimingList to assign "." and "-"
        Dim newSignalTimingsExist As Boolean = False
        Dim newPauseTimingsExist As Boolean = False
        SyncLock LocalTimingLock
            For Each t In LocalTimingList
                If t.TimingType = TimingType.Signal AndAlso t.checked = False Then newSignalTimingsExist = True
                ' Examine only gap audio pauses
                If t.TimingType = TimingType.Pause AndAlso t.PauseType = PauseType.Audio Then newPauseTimingsExist = True
                ' Both flags are set, so the rest of the list cannot change the outcome.
                If newSignalTimingsExist AndAlso newPauseTimingsExist Then Exit For
            Next
        End SyncLock
        If newSignalTimingsExist Then
            ' AssignDotDash runs once a dot length is known, or once more than 6 timings are
            ' queued to estimate from.
            If LastDotLength > 0 OrElse LocalTimingList.Count > 6 Then decoder.AssignDotDash(LocalTimingList, LocalTimingLock, LastDotLength, LastDashLength)
        End If

        If newSignalTimingsExist OrElse newPauseTimingsExist Then
            RefineDotDashLocally() ' Optimized for pauses
        End If

        ' Parse gap pauses in the _LocalTimingList to assign types (inter-character, inter-word, newline, end of transmission)
        If newPauseTimingsExist OrElse newSignalTimingsExist Then
            If pauseThresholds.Count > 0 Then
                AssignAudioPauseTypes(pauseThresholds)
                ' Non-decided lone marks and fade-suspect gaps are dropped before the
                ' pause-sequence decode; the latter must be noted before the
                ' drops splice them out of the sequence.
                Dim fadeSuspect As List(Of Boolean)
                SyncLock LocalTimingLock
                    ' Find the last pause that already carries a decoded character
                    Dim lastCharPauseIndex As Integer = -1
                    For li As Integer = LocalTimingList.Count - 1 To 0 Step -1
                        If LocalTimingList(li).TimingType = TimingType.Pause _
                                AndAlso Not String.IsNullOrEmpty(LocalTimingList(li).DecodedSign) Then
                            lastCharPauseIndex = li
                            Exit For
                        End If
                    Next
                    ' Pauses before the newest decoded one are settled. Index 0 is skipped because
                    ' the loop below would be empty.
                    If lastCharPauseIndex > 0 Then
                        For li As Integer = 0 To lastCharPauseIndex - 1
                            Dim element As ClassTiming = LocalTimingList(li)
                            If element.TimingType = TimingType.Pause _
                                    AndAlso (element.PauseType = PauseType.InterWord OrElse element.PauseType = PauseType.Newline) _
                                    AndAlso String.IsNullOrEmpty(element.DecodedSign) Then
                                ' Undecided word gap -> leave a marker
                                element.DecodedSign = "#"
                                ' Marked checked so the undecided word gap is not decoded again on
                                ' later passes.
                                element.checked = True
                            ElseIf element.TimingType = TimingType.Pause _
                                    AndAlso element.PauseType <= PauseType.InterCharacter _
                                    AndAlso Not String.IsNullOrEmpty(element.DecodedSign) _
                                    AndAlso element.DecodedSign <> "#" Then
                                ' A shorter gap that already carries a decoded character becomes an inter-word pause
                                element.PauseType = PauseType.InterWord
                            End If
                        Next
                    End If
                    DropDecidedLoneNoiseMarks()
                    DropNoiseLeadRuns(False)
                    ' Fade suspects are collected inside the lock, but NoteFadeGap runs after it,
                    ' so its work does not hold the capture thread.
                    fadeSuspect = CollectFadeSuspectGaps()
                End SyncLock
                For Each suspect In fadeSuspect
                    NoteFadeGap(suspect)
                Next
                Dim pauseSeq As List(Of String) = decoder.DecodePauseCharacters(LocalTimingList, LocalTimingLock, AddressOf DecodeSequenceUsingMtShared)
                For Each sign As String In pauseSeq
                    AppendDecodedSign(sign, "PauseChar", False)
                Next
            End If
        End If

        Dim trailingThresholds As List(Of Double) = TrailingPauseThresholds(pauseThresholds)
        ' Kept for FlushReceivedBeforeSent, which has no pause analysis of its own.
        _lastTrailingThresholds = trailingThresholds
        Dim trailingSigns As List(Of String) = Nothing
        SyncLock LocalTimingLock
            ' Undecided isolated noise mark at the end of the capture buffer: hold its decoding
            ' or drop the mark once the word gap has matured.
            Dim loneWordGapUs As Double = If(trailingThresholds IsNot Nothing AndAlso trailingThresholds.Count >= 3, trailingThresholds(2), WordGapThresholdUs(LastDotLength, WordBiasUs(), WordBiasShare()))
            Dim noiseHeld As Boolean = HoldOrDropTrailingLoneNoise(loneWordGapUs)
            If Not noiseHeld AndAlso Not _signalIsOn AndAlso LastDotLength > 0 _
                    AndAlso _lastStateChangeTime <> Nothing Then
                ' Microseconds of silence since the last edge. For example, a 60000 us dot needs
                ' 132000 us before noise runs are dropped.
                If (DateTime.UtcNow - _lastStateChangeTime).TotalMilliseconds * 1000 >= LastDotLength * 2.2 Then DropNoiseLeadRuns(True)
            End If
            If Not noiseHeld AndAlso Not _signalIsOn Then
                ' No newer signal edge has arrived: decode the trailing silence since the last state change
                Dim silenceFrom As DateTime = _lastStateChangeTime
                trailingSigns = decoder.DecodeTrailingSignalsOnSilence(LocalTimingList, LocalTimingLock, silenceFrom, Nothing, trailingThresholds, AddressOf DecodeSequenceUsingMtShared, 500000, 1.5, 5, 2.2, False)
            End If
        End SyncLock
        If trailingSigns IsNot Nothing Then AppendTrailingSigns(trailingSigns, trailingThresholds, "rule=trailing silence", "Trailing")

        _diagLog.Flush()
    End Sub

    Private Sub AppendTrailingSigns(signs As List(Of String), thresholds As List(Of Double), rule As String, source As String)
        ' Trailing-silence signs carry the word gap (a trailing space) when their threshold cleared
        For Each sign As String In signs
            ' The word-gap log reads thresholds(2), so it needs three thresholds.
            If sign.EndsWith(" ", StringComparison.Ordinal) AndAlso thresholds IsNot Nothing AndAlso thresholds.Count >= 3 Then
                ' The gap is measured up to now, not up to the last detector sample.
                Dim gapUs As Long = CLng((DateTime.UtcNow - _lastStateChangeTime).TotalMilliseconds * 1000)
                _diagLog.LogWordGap(gapUs, LastDotLength, LastDashLength, thresholds(2), rule)
            End If
            AppendDecodedSign(sign, source, False)
        Next
    End Sub

    Private Sub FlushReceivedBeforeSent()

        ' The transmission state just changed to sent / transmit. Emit the trailing silence
        ' received before it.

        Dim thresholds As List(Of Double) = _lastTrailingThresholds
        If thresholds Is Nothing OrElse thresholds.Count < 3 OrElse LastDotLength <= 0 Then Return
        Dim trailingSigns As List(Of String)
        SyncLock LocalTimingLock
            ' Nothing to flush while a tone is on, before any edge or sample exists, or when no
            ' sample arrived after the last edge.
            If _signalIsOn OrElse _lastDetectorUtc = Nothing OrElse _lastStateChangeTime = Nothing _
                    OrElse _lastDetectorUtc <= _lastStateChangeTime Then Return
            ' The gap up to the last detector sample must reach the second threshold
            If (_lastDetectorUtc - _lastStateChangeTime).TotalMilliseconds * 1000 < thresholds(1) Then Return
            If HoldOrDropTrailingLoneNoise(thresholds(2)) Then Return
            DropNoiseLeadRuns(True)
            ' The last detector sample anchors the flush to the end of the captured window
            Dim bufferTicks As Long = Math.Max(0, (DateTime.UtcNow - _lastDetectorUtc).Ticks)
            ' Now minus flushAt equals the gap from the last state change to the last detector
            ' sample. For example, a change at T, a sample at T+400 ms and now at T+450 ms give
            ' flushAt = T+50 ms, so 400 ms of silence is measured rather than 450 ms.
            Dim flushAt As DateTime = _lastStateChangeTime.AddTicks(bufferTicks)
            trailingSigns = decoder.DecodeTrailingSignalsOnSilence(LocalTimingList, LocalTimingLock, flushAt, Nothing, thresholds, AddressOf DecodeSequenceUsingMtShared, 500000, 1.5, 5, 0, False)
        End SyncLock
        AppendTrailingSigns(trailingSigns, thresholds, "rule=before sent", "BeforeSent")
    End Sub

    ' One-number signal-bias model: the bias is a delay common to every keying
    ' unit, so it shifts every detected mark (and pause). It is only trusted while
    ' it stays within maxShare of the dot.

    Friend Shared Function ElementUnitUs(dotUs As Double, biasUs As Double, Optional maxShare As Double = 0.3) As Double
        ' The bias-free element (dot) length
        If dotUs <= 0 Then Return 0
        ' For example, a 60000 us dot with a 12000 us bias (within the 18000 us ceiling) gives a
        ' 48000 us unit.
        Return dotUs - PlausibleBiasUs(dotUs, biasUs, maxShare)
    End Function

    Friend Shared Function WordGapThresholdUs(dotUs As Double, biasUs As Double, Optional maxShare As Double = 0.3) As Double
        ' The word gap threshold: 4.5 bias-free units, shortened by the bias;
        ' with no plausible bias the plain 4.5 units stand
        If dotUs <= 0 Then Return 0
        Dim bias As Double = PlausibleBiasUs(dotUs, biasUs, maxShare)
        ' For example, with a 60000 us dot and a 12000 us bias, 4.5 × 48000 − 12000 = 204000 us.
        ' Without a bias, the threshold is 270000 us.
        Return 4.5 * (dotUs - bias) - bias
    End Function

    Friend Shared Function CharGapThresholdUs(dotUs As Double, biasUs As Double, Optional maxShare As Double = 0.3) As Double
        ' The inter-character gap threshold: 1.5 dots, or with a plausible bias
        ' at most 2 bias-free units shortened by the bias
        If dotUs <= 0 Then Return 0
        Dim bias3 As Double = dotUs * 1.5
        Dim bias As Double = PlausibleBiasUs(dotUs, biasUs, maxShare)
        If bias <= 0 Then Return bias3
        ' For example, with a 60000 us dot and a 12000 us bias, min(90000, 2 × 48000 − 12000) =
        ' 84000 us.
        Return Math.Min(bias3, 2 * (dotUs - bias) - bias)
    End Function

    Friend Shared Function LearnCharGapBorderUs(gapsUs As IList(Of Double), dotUs As Double, ByRef lowerUs As Double, ByRef upperUs As Double, ByRef inLetterUs As Double) As Double
        ' The gaps are two populations: the in-letter pauses and the inter-character
        ' gaps. Split them with Otsu's method in the logarithm of the readings, iterate
        ' the split to the fixed point of the mean of both populations' medians, and
        ' accept the border only while the upper population is at least twice the
        ' lower. The border is capped just above the longest in-letter pause.
        lowerUs = 0
        upperUs = 0
        inLetterUs = 0
        If gapsUs Is Nothing Then Return 0

        Dim g As New List(Of Double)
        For Each us As Double In gapsUs
            If us > 0 Then g.Add(us)
        Next
        Dim n As Integer = g.Count
        ' Fewer than 12 readings cannot fill two populations of at least 4 with a margin.
        If n < 12 Then Return 0
        g.Sort()

        ' Otsu's split in the logarithm of the reading
        Dim split As Integer = LogOtsuSplit(g)
        If split < 0 Then Return 0

        ' The first guess is the mean of the medians on either side of the Otsu split.
        Dim avg As Double = (g(split \ 2) + g(split + (n - split) \ 2)) / 2
        Dim m As Integer = 0
        ' At most 10 rounds. If the split has not settled, the last lower and upper medians stand.
        For i As Integer = 1 To 10
            ' The fixed point of avg = mean of the lower and upper medians
            m = 0
            While m < n AndAlso g(m) < avg
                m += 1
            End While
            If m < 4 OrElse n - m < 4 Then Return 0 ' A population too small to rest on
            lowerUs = g(m \ 2)
            upperUs = g(m + (n - m) \ 2)
            Dim na As Double = (lowerUs + upperUs) / 2
            If na = avg Then Exit For
            avg = na
        Next
        ' The upper population must be at least twice the lower and at least 1.2 dots, or the
        ' split is not a character gap.
        If upperUs < 2 * lowerUs OrElse upperUs < 1.2 * dotUs Then Return 0 ' No valley between the populations

        ' Mean of the in-letter pauses
        Dim inLetterMean As Double = 0
        For i As Integer = 0 To m - 1
            inLetterMean += g(i)
        Next
        inLetterMean /= m

        ' Longest in-letter pause within 2.2 times their mean
        For i As Integer = 0 To m - 1
            ' The readings are sorted, so this ends on the longest pause within 2.2 times the
            ' mean. The first reading is never above the mean, so inLetterUs is always set.
            If g(i) <= 2.2 * inLetterMean Then inLetterUs = g(i)
        Next

        ' The border must not lie beyond the margin above the longest in-letter pause
        Dim ceiling As Double = Math.Max(1.5 * inLetterUs, inLetterUs + LEARNED_BORDER_TAIL_MARGIN_US)
        Return Math.Min(avg, ceiling)
    End Function

    Private Shared Function LogOtsuSplit(sorted As IList(Of Double)) As Integer
        ' Otsu's maximum between-groups split in the logarithm of the readings,
        ' with the earliest split index on an exact tie
        Dim n As Integer = sorted.Count
        Dim lg(n - 1) As Double
        Dim totalLogSum As Double = 0
        For i As Integer = 0 To n - 1
            ' Math.Log needs positive readings. Both callers keep only readings above zero.
            lg(i) = Math.Log(sorted(i))
            totalLogSum += lg(i)
        Next
        Dim split As Integer = -1
        Dim bestBetween As Double = 0
        Dim leftLogSum As Double = 0
        For i As Integer = 1 To n - 1
            leftLogSum += lg(i - 1)
            ' Each side needs at least 4 readings, and a split is only placed between two
            ' different values, so equal readings stay together.
            If i >= 4 AndAlso n - i >= 4 AndAlso sorted(i) > sorted(i - 1) Then
                Dim meanGap As Double = leftLogSum / i - (totalLogSum - leftLogSum) / (n - i)
                ' Proportional to Otsu's between-group variance. The strict comparison below keeps
                ' the earliest split on a tie.
                Dim between As Double = CDbl(i) * CDbl(n - i) * meanGap * meanGap
                If between > bestBetween Then
                    bestBetween = between
                    split = i
                End If
            End If
        Next
        Return split
    End Function

    Friend Shared Function LearnMarkBorderUs(marksUs As IList(Of Double), ByRef dotUs As Double, ByRef dashUs As Double, ByRef longestDotUs As Double) As Double
        ' The marks are the dots and the dashes. Split them with Otsu's method in the
        ' logarithm of the readings; the border lies a margin above the longest dot
        ' and is only returned while it stays below the dot - dash midpoint
        dotUs = 0
        dashUs = 0
        longestDotUs = 0
        If marksUs Is Nothing Then Return 0

        Dim g As New List(Of Double)
        For Each us As Double In marksUs
            If us > 0 Then g.Add(us)
        Next
        Dim n As Integer = g.Count
        If n < 12 Then Return 0
        g.Sort()

        Dim split As Integer = LogOtsuSplit(g)
        If split < 0 Then Return 0
        dotUs = g(split \ 2)
        dashUs = g(split + (n - split) \ 2)
        ' g(split − 1) is the longest reading in the dot population.
        longestDotUs = g(split - 1)
        If dashUs < 2 * dotUs Then Return 0 ' No clear dash population
        Dim candidate As Double = Math.Max(1.5 * longestDotUs, longestDotUs + LEARNED_BORDER_TAIL_MARGIN_US)
        ' For example, a 70000 us longest dot gives a candidate of 105000 us. This is accepted for
        ' a 60000 us dot and a 180000 us dash, whose midpoint is 120000 us.
        If candidate >= (dotUs + dashUs) / 2 Then Return 0
        Return candidate
    End Function

    Friend Shared Function ChooseMarkBorderUs(modelUs As Double, learnedUs As Double) As Double
        ' The learned border replaces the model border only when it lies clearly below it
        If learnedUs <= 0 OrElse learnedUs > 0.85 * modelUs Then Return modelUs
        Return learnedUs
    End Function

    Friend Shared Function ChooseCharBorderUs(dotBasedUs As Double, learnedUs As Double) As Double
        ' The learned border replaces the dot-based border only when it lies clearly below it
        If learnedUs <= 0 OrElse learnedUs > 0.85 * dotBasedUs Then Return dotBasedUs
        Return learnedUs
    End Function

    Friend Shared Function DashBorderUs(dashLearnedUs As Double, dotLearnedUs As Double, carried As Boolean) As Double
        ' The learned dash border, unless it is missing, shorter than the learned dot,
        ' or carried over without a learned dot
        If dashLearnedUs <= 0 OrElse (dotLearnedUs > 0 AndAlso dashLearnedUs < dotLearnedUs) Then Return 0
        If carried AndAlso dotLearnedUs <= 0 Then Return 0
        Return dashLearnedUs
    End Function

    Friend Shared Function IsClearDot(element As ClassTiming, dotUs As Double) As Boolean
        ' Mark clearly a dot: a signal assigned as dot, no longer than 1.5 dots
        Return element IsNot Nothing AndAlso element.TimingType = TimingType.Signal _
                AndAlso element.DotDash = 1 AndAlso dotUs > 0 _
                AndAlso element.TimingMicroSeconds <= 1.5 * dotUs
    End Function

    Private Shared Function PlausibleBiasUs(dotUs As Double, biasUs As Double, Optional maxShare As Double = 0.3) As Double
        ' Bias plausible against its dot: no more than maxShare of the dot
        If biasUs <= 0 OrElse biasUs > maxShare * dotUs Then Return 0
        Return biasUs
    End Function

    Friend Shared Function RhythmBiasUs(dotUs As Double, inLetterGapUs As Double) As Double
        ' The symmetric-timing reading: with an in-letter gap of 25% to 40% of the dot,
        ' the bias is half the difference between dot and gap
        If dotUs <= 0 OrElse inLetterGapUs <= 0 Then Return 0
        Dim ratio As Double = inLetterGapUs / dotUs
        ' The accepted ratio window maps to a bias between 0.3 and 0.375 of the dot: a ratio of
        ' 0.25 gives (1 - 0.25) / 2 = 0.375, and a ratio just under 0.4 gives just over 0.3. So a
        ' rhythm bias always fails the default 0.3 ceiling and needs RHYTHM_BIAS_MAX_DOT_SHARE to
        ' count.
        If ratio < 0.25 OrElse ratio >= 0.4 Then Return 0
        Return (dotUs - inLetterGapUs) / 2
    End Function

    Friend Shared Function RhythmBorderInValley(dotUs As Double, inLetterGapUs As Double, charBorderUs As Double, pausesUs As IList(Of Double)) As Boolean
        ' With a symmetric-timing bias, check that few character gaps fall just
        ' below the word gap threshold
        Dim bias As Double = RhythmBiasUs(dotUs, inLetterGapUs)
        If bias <= 0 OrElse pausesUs Is Nothing Then Return False
        ' Passing RHYTHM_BIAS_MAX_DOT_SHARE is required: with the default 0.3 share,
        ' PlausibleBiasUs would reject every rhythm bias and the threshold would fall back to 4.5
        ' plain dots.
        Dim wordSpaceUs As Double = WordGapThresholdUs(dotUs, bias, RHYTHM_BIAS_MAX_DOT_SHARE)
        ' Count character gaps between 85% and 100% of the word gap threshold
        Dim charCount As Integer = 0
        Dim gapRangeCount As Integer = 0
        For Each us As Double In pausesUs
            If us >= charBorderUs Then
                charCount += 1
                If us >= 0.85 * wordSpaceUs AndAlso us < wordSpaceUs Then gapRangeCount += 1
            End If
        Next
        ' For example, with 40 character gaps, at most 2 may fall in the band just below the word
        ' gap.
        Return charCount >= 10 AndAlso gapRangeCount <= 0.05 * charCount
    End Function

    Private Function UnitBiasUs() As Double
        ' The unit bias: the symmetric-timing reading when the characters show one,
        ' else the stretch bias, else the bias learned from the keying
        Dim rhythmBias As Double = RhythmBiasUs(LastDotLength, _learnedInLetterGapUs)
        If rhythmBias > 0 Then Return rhythmBias
        ' The rhythm reading takes precedence, then the stretch reading, and only then the learned
        ' unit bias.
        Dim stretchBias As Double = StretchBiasUs(LastDotLength, LastDashLength, _filterMinWpm)
        Return If(stretchBias > 0, stretchBias, _detectorBiasUs)
    End Function

    Private Function UnitBiasShare() As Double
        ' The share ceiling of the current bias reading
        If RhythmBiasUs(LastDotLength, _learnedInLetterGapUs) > 0 Then Return RHYTHM_BIAS_MAX_DOT_SHARE
        Return If(StretchBiasUs(LastDotLength, LastDashLength, _filterMinWpm) > 0, _
                   RHYTHM_BIAS_MAX_DOT_SHARE, 0.3)
    End Function

    Private Function WordBiasUs() As Double
        ' The bias for a lone word gap: the symmetric-timing reading when the characters
        ' show one, else the bias learned from the keying
        Dim rhythmBias As Double = RhythmBiasUs(LastDotLength, _learnedInLetterGapUs)
        Return If(rhythmBias > 0, rhythmBias, _detectorBiasUs)
    End Function

    Private Function WordBiasShare() As Double
        ' The share ceiling of the word gap bias reading
        If RhythmBiasUs(LastDotLength, _learnedInLetterGapUs) > 0 Then Return RHYTHM_BIAS_MAX_DOT_SHARE
        Return 0.3
    End Function

    Private Sub UpdateIntraGapEstimate(pausesNewestFirst As List(Of ClassTiming))
        ' Smoothed median gap within a character, from the newest pauses
        If LastDotLength <= 0 OrElse pausesNewestFirst Is Nothing Then Return
        ' Only gaps shorter than 1.6 dots count
        Dim gapLimit As Double = LastDotLength * 1.6
        Dim samples As New List(Of Double)
        For Each element As ClassTiming In pausesNewestFirst
            ' Virtual and empty pauses are not measured gaps and would pull the median down.
            If element.IsVirtual OrElse element.TimingMicroSeconds <= 0 Then Continue For
            If element.TimingMicroSeconds < gapLimit Then samples.Add(CDbl(element.TimingMicroSeconds))
            ' Only the newest 12 short gaps are used, so older keying ages out of the median.
            If samples.Count >= 12 Then Exit For
        Next
        ' Fewer than 3 samples would make the median a single reading.
        If samples.Count < 3 Then Return
        samples.Sort()
        ' For an even count this takes the upper of the two middle values.
        Dim medianUs As Double = samples(samples.Count \ 2)
        ' EMA-smooth the median
        _intraGapUs = If(_intraGapUs <= 0, medianUs, _intraGapUs + 0.3 * (medianUs - _intraGapUs))

        ' Learn the bias at most once a second, and only while the dot length is stable
        Dim nowUtc As DateTime = DateTime.UtcNow
        If (nowUtc - _biasCheckUtc).TotalSeconds < 1 Then Return
        ' Learning needs two checks at least a second apart with the dot within 5% of the previous
        ' check. For example, a dot of 60000 us passes against 58000 us (2000 is at most 3000).
        ' The first check after a jump only records the new dot.
        Dim lastReading As Boolean = _biasCheckDotUs > 0 AndAlso Math.Abs(LastDotLength - _biasCheckDotUs) <= 0.05 * LastDotLength
        _biasCheckDotUs = LastDotLength
        _biasCheckUtc = nowUtc
        ' The time and dot are stored before this return, so an unstable reading delays learning
        ' by at least another second.
        If Not lastReading Then Return
        Dim charBias As Double = BiasFromKeyingUs(LastDotLength, _intraGapUs, 0.4)
        If charBias > 0 Then _charGapBiasUs = If(_charGapBiasUs <= 0, charBias, _charGapBiasUs + 0.3 * (charBias - _charGapBiasUs))
        ' The unit bias likewise from the keying reading, EMA-smoothed
        Dim detectorBias As Double = BiasFromKeyingUs(LastDotLength, _intraGapUs, BIAS_LEARN_MIN_GAP_RATIO)
        If detectorBias > 0 Then _detectorBiasUs = If(_detectorBiasUs <= 0, detectorBias, _detectorBiasUs + 0.3 * (detectorBias - _detectorBiasUs))
    End Sub

End Class
End Namespace
