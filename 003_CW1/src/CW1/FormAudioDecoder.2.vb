Imports System.Runtime.CompilerServices

Namespace CW1
Partial Public Class FormAudioDecoder
    Inherits ClassRemoteControlV2FormBase

#Region "Signal state detection (Goertzel + adaptive thresholds)"

    ' ------------------------------------------------------------------
    ' Detector state variables
    ' ------------------------------------------------------------------

    ' Slowest speed (WPM) accepted for a split-off mark: a mark longer than
    ' four dots at this speed is not split off. 0 disables the limit.

    ' Hold-off window of the detector in milliseconds.
    Private Const DETECTOR_HOLD_OFF_MS As Integer = 15

    ' Follow time of the noise EMA's fast path: 20 ms.
    Private Const NOISE_FAST_FOLLOW_TAU_SEC As Double = 0.02

    Private Const DETECTOR_ON_THRESHOLD As Double = 15.0 ' On-threshold ceiling

    ' Raw metric EMA - used only for diagnostic output (LogSignalChange).
    Private _metricEma As Double
    Private _lastDetectorUtc As DateTime
    ' Timestamp of the most recent audio window.
    Private _currentAudioTime As DateTime
    Private _signalIsOn As Boolean
    ' Band levels of the windows since the last key-down.
    Private ReadOnly _onStateBands As List(Of Double)
    Private _onStateStart As DateTime
    ' Pause length (us) recorded when the signal switched on.
    Private _onStateGapUs As Long
    ' End of the mark before a confirmed deep key-up, and its band power.
    Private _deepKeyUpEndUtc As DateTime
    Private _deepKeyUpBand As Double
    ' Strongest level step that was kept inside the open mark.
    Private _keptStepUtc As DateTime
    Private _keptStepRise As Double
    ' Level of the kept step frame itself, and of the windows before it.
    Private _keptStepLevel As Double
    Private _keptStepPre As Double

    ' Adaptive detector: EMAs of noise and signal power with hysteresis
    ' thresholds, recalculated from the spread between them.
    Private _adaptiveNoiseEma As Double
    Private _adaptiveSignalEma As Double
    Private _adaptiveTransitionCount As Integer
    Private _adaptiveOnThreshold As Double
    Private _adaptiveOffThreshold As Double
    Private _adaptiveLastRecalcUtc As DateTime

    ' State-machine diagnostics recorder.

#End Region

    ' Regulates the Creation and destruction of any Timing Object held in the LocalTimingList
    Private ReadOnly LocalTimingLock As Object
    ''' <summary>
    ''' Type 0 entries are marks and type 1 entries are pauses; TimingMicroSeconds holds their
    ''' lengths.
    ''' </summary>
    Private LocalTimingList As List(Of ClassTiming)
    Private _lastStateChangeTime As DateTime
    Private _previousStateChangeTime As DateTime
    Private LastDashLength As Long

    ' Transcript of the decoded text; receives the fade-gap hints.

#Region "Lone marks"

    ' A decided lone mark is noise when it is shorter than 70 % of a dot, or
    ' tuned more than 60 Hz away from the carrier.
    Private Const LONE_MARK_MIN_DOT_RATIO As Double = 0.7
    Private Const LONE_MARK_MAX_OFFSET_HZ As Double = 60.0
    ' Evidence recorded for each decided mark.
    Private ReadOnly _markInfo As ConditionalWeakTable(Of ClassTiming, MarkInfo)
    ''' <summary>
    ''' Band power the open mark started with, stored as MarkInfo.Level when the mark is decided.
    ''' </summary>
    Private _markOnBand As Double
    ' Raw-audio ring buffer; a mark's pitch is measured from its samples.
    Private _markAudio As Single()
    Private _markAudioPos As Integer
    Private _markAudioRate As Integer
    ' Detail of the last lone-mark rejection, for the diagnostics.
    Private _lastLoneDetail As String

#End Region

#Region "Fade-gap hints"

    ' A space from 4.5 up to this many units is a fade-gap candidate.
    Private Const FADE_GAP_MAX_UNITS As Double = 6.5
    ' Spaces that have already been judged.
    Private ReadOnly _fadeGapJudged As ConditionalWeakTable(Of ClassTiming, Object)

#End Region

#Region "Adaptive detection bias"

    ' Detection bias (us) used for the character-gap threshold.
    Private _detectorBiasUs As Double

#End Region

    Friend Shared Function IsIsolatedBlip(pauseBeforeUs As Double, dotUs As Double, biasUs As Double, Optional maxShare As Double = 0.3) As Boolean
        ' A dotUs of 0 means no speed is known, and nothing counts as isolated.
        Return dotUs > 0 AndAlso pauseBeforeUs >= WordGapThresholdUs(dotUs, biasUs, maxShare)
    End Function

    ' Reason a decided lone mark is noise, or the empty string when it stays
    ' genuine CW: too short, too weak against the station level, or tuned off
    ' the carrier. offsetHz NaN means the pitch is unknown; the tuning test is skipped.
    Friend Shared Function LoneMarkNoiseReason(durationUs As Double, dotUs As Double, levelRatio As Double, offsetHz As Double) As String
        ' With a 60000 us dot, a lone mark under 42000 us is short. Only the first reason found is
        ' returned, in the order short, weak, off frequency. A levelRatio of 0 skips the weak
        ' test.
        If dotUs > 0 AndAlso durationUs < LONE_MARK_MIN_DOT_RATIO * dotUs Then
            Return "short"
        End If
        If levelRatio > 0 AndAlso levelRatio < 0.5 Then
            Return "weak"
        End If
        If Not Double.IsNaN(offsetHz) AndAlso Math.Abs(offsetHz) > LONE_MARK_MAX_OFFSET_HZ Then
            Return "offfreq"
        End If
        Return ""
    End Function

    ' Pitch of a mark's samples as the offset from centerHz in Hz: Goertzel
    ' scan with parabolic refinement. NaN when fewer than 8 ms of samples are given.
    Friend Shared Function MarkToneOffsetHz(samples As Single(), sampleRate As Integer, centerHz As Double) As Double
        ' At least 8 ms of samples are needed, e.g. 384 at 48000 Hz. The scan covers bins 10 Hz
        ' apart, from centerHz - 150 to centerHz + 150.
        If samples Is Nothing OrElse sampleRate <= 0 OrElse samples.Length < sampleRate * 0.008 Then
            Return Double.NaN
        End If

        ' Hann-windowed samples.
        Dim n = samples.Length
        Dim re(n - 1) As Double
        For i = 0 To n - 1
            re(i) = samples(i) * (0.5 - 0.5 * Math.Cos(2 * Math.PI * i / (n - 1)))
        Next

        ' Coarse scan over +-15 bins of 10 Hz and parabolic refinement.
        Dim powers(30) As Double
        Dim bestIdx = 0
        For b = -15 To 15
            Dim coeff = 2.0 * Math.Cos(2 * Math.PI * (centerHz + 10.0 * b) / sampleRate)
            Dim s1 = 0.0, s2 = 0.0
            For i = 0 To n - 1
                Dim s0 = re(i) + coeff * s1 - s2
                s2 = s1
                s1 = s0
            Next
            powers(b + 15) = s1 * s1 + s2 * s2 - coeff * s1 * s2
            ' Ties keep the lower bin, since only a strictly higher power replaces the best.
            If powers(b + 15) > powers(bestIdx) Then bestIdx = b + 15
        Next

        Dim refine = 0.0
        ' Refinement applies only to an interior bin, and only when the three powers form a peak
        ' (den < 0); it stays within half a bin. For example, powers 4, 9, 6 around index 17 give
        ' den -8, refine 0.125 and an offset of 21.25 Hz.
        If bestIdx > 0 AndAlso bestIdx < 30 Then
            Dim den = powers(bestIdx - 1) - 2.0 * powers(bestIdx) + powers(bestIdx + 1)
            If den < 0 Then refine = 0.5 * (powers(bestIdx - 1) - powers(bestIdx + 1)) / den
        End If

        ' A peak at either edge bin returns ±150 Hz unrefined.
        Return (CDbl(bestIdx - 15) + refine) * 10.0
    End Function

#Region "Per-mark pitch for tuning noise detection"

    ' Copies the window's samples into the raw-audio ring buffer.
    Private Sub AppendMarkAudio(window As Single(), count As Integer)

        If _markAudio Is Nothing Then
            Return
        End If
        ' Once full, the buffer overwrites its oldest samples. count must not exceed
        ' window.Length.
        For i = 0 To count - 1
            _markAudio(_markAudioPos) = window(i)
            _markAudioPos += 1
            If _markAudioPos >= _markAudio.Length Then
                _markAudioPos = 0
            End If
        Next

    End Sub

    ' Pitch offset of a mark of durationUs, read back from the raw-audio
    ' buffer without its last 20 ms and its first 10 ms. NaN when no slice is
    ' cached.
    Private Function MeasureMarkOffsetHz(durationUs As Long, centerHz As Double) As Double

        If _markAudio Is Nothing OrElse _markAudioRate <= 0 Then
            Return Double.NaN
        End If
        ' The slice ends 20 ms before the write position and spans the mark less 10 ms. At 8000
        ' Hz, a 60000 us mark gives 400 samples ending 160 samples back. The count is capped so
        ' the slice fits in the buffer beside the skipped part.
        Dim lead = CInt(_markAudioRate * NOISE_FAST_FOLLOW_TAU_SEC)
        Dim count = Math.Min(CInt(_markAudioRate * (durationUs / 1000000.0 - 0.01)), _markAudio.Length - lead)
        If count <= 0 Then
            Return Double.NaN
        End If
        Dim slice(count - 1) As Single
        Dim start = _markAudioPos - lead - count
        For i = 0 To count - 1
            Dim p = (start + i) Mod _markAudio.Length
            ' VB Mod keeps the sign of the dividend, so a negative index must be wrapped by hand.
            If p < 0 Then
                p += _markAudio.Length
            End If
            slice(i) = _markAudio(p)
        Next
        Return MarkToneOffsetHz(slice, _markAudioRate, centerHz)

    End Function

    ' Remembers a just-decided mark: its tone level and off-band power, the
    ' carrier center, the median body level and, for lone marks, its pitch offset.
    Private Sub RecordMarkInfo(mark As ClassTiming, durationUs As Long, centerHz As Double, offBand As Double)

        ' BodyLevel is 0 when no band levels were collected; DropNoiseLeadRuns then falls back to
        ' Level.
        Dim info As New MarkInfo With {.Level = _markOnBand, .OffBand = offBand, .CenterHz = centerHz,
                .BodyLevel = If(_onStateBands.Count > 0, Median(_onStateBands, 0, _onStateBands.Count), 0)}
        ' This must run after the mark is appended and before its following pause. The last entry
        ' is taken as the mark, and the one before it as the pause leading in.
        Dim appendedIdx = LocalTimingList.Count - 1
        Dim prev As ClassTiming = If(appendedIdx >= 1, LocalTimingList(appendedIdx - 1), Nothing)
        ' Pitch is measured only for a mark that may be judged lone: the first entry, or one after
        ' a word-length pause.
        If LastDotLength > 0 AndAlso
            (prev Is Nothing OrElse (prev.TimingType = 1 AndAlso IsIsolatedBlip(prev.TimingMicroSeconds, LastDotLength, WordBiasUs(), WordBiasShare()))) Then
            info.OffsetHz = MeasureMarkOffsetHz(durationUs, centerHz)
        End If

        _markInfo.AddOrUpdate(mark, info)

    End Sub

    ' Median level of the recent recorded marks that have a space shorter
    ' than two dots before or after them (at most 25 marks, within the last
    ' 120 entries); 0 while fewer than five such marks are found.
    Private Function StationLevel() As Double

        Dim refs As New List(Of Double)
        Dim niceGapUs = 2.0 * LastDotLength
        Dim i = LocalTimingList.Count - 1
        Do While i >= 0 AndAlso refs.Count < 25 AndAlso LocalTimingList.Count - i <= 120
            Dim c = LocalTimingList(i)
            Dim info As MarkInfo = Nothing
            If c.TimingType = 0 AndAlso _markInfo.TryGetValue(c, info) AndAlso info.Level > 0 Then
                ' nicePre tests the entry before the mark whatever its type, while nicePost
                ' requires a pause.
                Dim nicePre = i >= 1 AndAlso LocalTimingList(i - 1).TimingMicroSeconds < niceGapUs
                Dim nicePost = i + 1 < LocalTimingList.Count AndAlso LocalTimingList(i + 1).TimingType = 1 AndAlso LocalTimingList(i + 1).TimingMicroSeconds < niceGapUs
                If nicePre OrElse nicePost Then
                    refs.Add(info.Level)
                End If
            End If
            i -= 1
        Loop

        If refs.Count < 5 Then
            Return 0
        End If
        refs.Sort()
        ' For an even count the upper middle value is taken.
        Return refs(refs.Count \ 2)

    End Function

    ' Reason the mark at index is lone noise, or the empty string when it
    ' stays genuine CW or is not an isolated mark.
    Private Function LoneCandidateNoise(index As Integer) As String

        If LastDotLength <= 0 Then
            Return ""
        End If
        Dim t = LocalTimingList(index)
        If t.TimingType <> 0 Then
            Return ""
        End If
        ' A mark at index 0 has no pause before it and is always a candidate.
        If index >= 1 Then
            Dim gm = LocalTimingList(index - 1)
            If gm.TimingType <> 1 OrElse Not IsIsolatedBlip(gm.TimingMicroSeconds, LastDotLength, WordBiasUs(), WordBiasShare()) Then
                ' Only a mark after a word-length pause is a lone candidate.
                Return ""
            End If
        End If
        Dim info As MarkInfo = Nothing
        If Not _markInfo.TryGetValue(t, info) Then
            Return ""
        End If
        Dim level = StationLevel()
        ' The ratio is 0 when the station level is unknown, which skips the weak test.
        Dim reason = LoneMarkNoiseReason(t.TimingMicroSeconds, LastDotLength, If(level > 0, info.Level / level, 0), info.OffsetHz)
        ' _lastLoneDetail is set only for a noise verdict, and callers read it right after one.
        If reason <> "" Then
            _lastLoneDetail = $"reason={reason} dur={t.TimingMicroSeconds} dot={LastDotLength} level={info.Level:F2} station={level:F2} offset={info.OffsetHz:F0}"
        End If
        Return reason

    End Function

#End Region

    ' Number of leading marks of a run that read as noise, or 0. A lead mark
    ' is noise when it is quieter than half the tail's median level and its
    ' off-band power is more than 20 times the tail's.
    Friend Shared Function NoiseLeadCount(levels As IList(Of Double), offBands As IList(Of Double), Optional afterWordGap As Boolean = False) As Integer

        Dim n As Integer = levels.Count
        If n < 2 OrElse offBands.Count <> n Then
            Return 0
        End If
        ' Incomplete measurements are not judged.
        For i = 0 To n - 1
            If offBands(i) < 0 OrElse levels(i) <= 0 Then
                Return 0
            End If
        Next
        ' At least the last mark stays.
        For k = n - 1 To 1 Step -1
            Dim levelMed As Double = Median(levels, k, n)
            Dim offMed As Double = Median(offBands, k, n)
            Dim offGuard As Double = 0.01 * levelMed
            If offMed >= offGuard Then
                Continue For   ' The tail is noisy itself.
            End If
            ' The quiet-gap exception also needs the lead 13 dB under the tail's lower median, so
            ' one loud outlier in the tail cannot make a faded real mark look like noise.
            Dim tailLow As Double = levels.Skip(k).OrderBy(Function(l) l).ElementAt((n - k - 1) \ 2)
            Dim weak = True
            For j = 0 To k - 1
                Dim strongTail = afterWordGap AndAlso levels.Skip(k).Count(Function(l) l >= levels(j)) > (n - k) \ 2 AndAlso
                                 10 * Math.Log10(tailLow / levels(j)) >= 13
                ' AndAlso binds tighter than OrElse, so the last clause reads (off-band within the
                ' guard AndAlso Not strongTail). A lead mark is noise only when it is below half
                ' the tail median, its off-band exceeds 20 times the tail's, and either its
                ' off-band exceeds the guard or, after a word gap, more than half the tail is at
                ' least as loud and the mark lies 13 dB under the tail's lower median. Example: tail levels 100, 110, 120 give median 110 and guard 1.1;
                ' with a tail off-band median of 0.5, a lead mark at level 40 with off-band 12 is
                ' noise.
                If levels(j) >= 0.5 * levelMed OrElse offBands(j) <= 20 * offMed OrElse offBands(j) <= offGuard AndAlso Not strongTail Then
                    weak = False
                    Exit For
                End If
            Next
            If weak Then
                Return k
            End If
        Next
        Return 0

    End Function

    ''' <summary>
    ''' Takes the median of values(first) up to values(last - 1), with last exclusive. For an even
    ''' count the upper middle value is taken, so 1, 2, 3, 4 gives 3. An empty range throws.
    ''' </summary>
    Private Shared Function Median(values As IList(Of Double), first As Integer, last As Integer) As Double

        Dim slice As New List(Of Double)
        For i = first To last - 1
            slice.Add(values(i))
        Next
        slice.Sort()
        Return slice(slice.Count \ 2)

    End Function

    ' A window's band power drops to 1 % of the mark level or below.
    Friend Shared Function IsDeepDrop(bandPower As Double, markLevel As Double) As Boolean

        Return markLevel > 0 AndAlso bandPower <= 0.01 * markLevel

    End Function

    ' Whether the open pause holds a run of at least four deep 5 ms windows,
    ' measured with Goertzel power from the raw-audio buffer.
    Private Function DeepKeyUpConfirmed(sampleRate As Integer, centerHz As Double) As Boolean

        If _markAudio Is Nothing OrElse sampleRate <= 0 Then
            Return False
        End If
        ' At 8000 Hz a 5 ms window holds 40 samples.
        Dim stepSize = CInt(sampleRate * 5 / 1000.0)
        Dim markSteps = 8   ' 40 ms of the mark.
        If stepSize <= 0 Then
            Return False
        End If
        ' Time since the last state change, less 40 ms, in whole 5 ms windows, capped so all
        ' windows fit in the ring buffer. For example, 100 ms gives (100 - 40) \ 5 = 12.
        Dim pauseSteps = Math.Min(CInt((_currentAudioTime - _lastStateChangeTime).TotalMilliseconds - 40) \ 5,
                                  _markAudio.Length \ stepSize - markSteps - 1)
        If pauseSteps < 2 Then
            Return False
        End If
        Dim slice(stepSize - 1) As Single
        Dim powers As New List(Of Double)
        ' Windows are collected oldest first: k counts down, so start walks toward the write
        ' position. markSteps adds 40 ms of older audio.
        For k = pauseSteps + markSteps To 1 Step -1
            Dim start = _markAudioPos - k * stepSize
            For i = 0 To stepSize - 1
                Dim p = (start + i) Mod _markAudio.Length
                ' Negative indices are wrapped as in MeasureMarkOffsetHz.
                If p < 0 Then
                    p += _markAudio.Length
                End If
                slice(i) = _markAudio(p)
            Next
            powers.Add(GoertzelPower(slice, sampleRate, centerHz))
        Next
        ' Four deep windows in a row, 20 ms, confirm the key-up.
        Return LongestDeepRun(powers, markSteps) >= 4

    End Function

    ' The longest run of deep windows after the first markSteps powers, whose
    ' median is the reference level.
    Friend Shared Function LongestDeepRun(powers As IList(Of Double), markSteps As Integer) As Integer

        ' At least one reference window and one judged window are needed.
        If markSteps < 1 OrElse markSteps >= powers.Count Then
            Return 0
        End If
        Dim baseLevel = Median(powers, 0, markSteps)
        If baseLevel <= 0 Then
            Return 0
        End If
        Dim longestRun = 0
        Dim run = 0
        For i = markSteps To powers.Count - 1
            ' A window is deep at 1 % of the reference or below; a reference of 50 needs 0.5 or
            ' less. Any louder window restarts the run.
            If powers(i) <= 0.01 * baseLevel Then
                run += 1
                If run > longestRun Then
                    longestRun = run
                End If
            Else
                run = 0
            End If
        Next
        Return longestRun

    End Function

    ' Records the mark ended by a confirmed deep key-up and the pause since
    ' then, unless the mark is too short for the glitch rule or too long for
    ' the slowest speed.
    Private Sub SplitMarkAtDeepKeyUp(nowUtc As Date, bandPower As Double, centerHz As Double)

        SyncLock LocalTimingLock
            Dim downUtc = _deepKeyUpEndUtc
            Dim markUs = CLng((downUtc - _lastStateChangeTime).TotalMilliseconds * 1000.0)
            Dim pauseUs = CLng((nowUtc - downUtc).TotalMilliseconds * 1000.0)
            If pauseUs <= 0 OrElse markUs < GlitchThresholdUs() Then
                Return
            End If
            ' The limit is four dots at _filterMinWpm, with a dot of 1200000 / WPM us. At 10 WPM,
            ' a mark over 480000 us is not split off.
            If _filterMinWpm > 0 AndAlso markUs > CLng(1200000 / _filterMinWpm * 4) Then
                Return
            End If
            Dim mark As New ClassTiming
            mark.TimingMicroSeconds = markUs
            mark.TimingType = 0
            mark.TimeStamp = downUtc.TimeOfDay
            LocalTimingList.Add(mark)
            ' RecordMarkInfo runs before the space is added, because it reads the last list entry
            ' as the mark.
            RecordMarkInfo(mark, markUs, centerHz, _deepKeyUpBand)
            Dim space As New ClassTiming
            space.TimingMicroSeconds = pauseUs
            space.TimingType = 1
            space.TimeStamp = nowUtc.TimeOfDay
            LocalTimingList.Add(space)
            ' The pause becomes the previous state and a new mark opens at nowUtc. It takes this
            ' window's band power as its level and the pause length for the level-step rule.
            _previousStateChangeTime = downUtc
            _lastStateChangeTime = nowUtc
            _markOnBand = bandPower
            _onStateGapUs = pauseUs
            ' A key-up and a key-down, both counted toward the six transitions
            ' RecalculateAdaptiveThresholds waits for.
            _adaptiveTransitionCount += 2
            RecalculateAdaptiveThresholds()
            Dim stepLevel = If(_onStateBands.Count > 0, Median(_onStateBands, 0, _onStateBands.Count), 0)
            _diagLog.LogDeepKeyUp(markUs, pauseUs, _deepKeyUpBand, stepLevel, LastDotLength, LastDashLength)
            _diagLog.LogSignalChange(False, markUs, _metricEma, _deepKeyUpBand, 0, 0, _adaptiveOnThreshold, _adaptiveOffThreshold, LastDotLength, LastDashLength)
            _diagLog.LogSignalChange(True, pauseUs, _metricEma, bandPower, 0, 0, _adaptiveOnThreshold, _adaptiveOffThreshold, LastDotLength, LastDashLength)
        End SyncLock

    End Sub

    ' Whether the last two levels of the open mark rise to at least ten times
    ' the median of the head while the window before them stays below that.
    Friend Shared Function IsLevelStep(levels As IList(Of Double)) As Boolean

        ' The last two levels are the step. At least three head levels must precede them, so five
        ' levels in all.
        Dim headEnd = levels.Count - 2
        If headEnd < 3 Then
            Return False
        End If
        ' Example: head levels 1, 1, 2, 1 sort to 1, 1, 1, 2, giving a median of 1 and a limit of
        ' 10.
        Dim head = Median(levels, 0, headEnd)
        If head <= 0 Then
            Return False
        End If
        Dim limit = 10.0 * head
        ' The window just before the step must stay below the limit, so the rise happens at the
        ' step itself.
        If levels(headEnd - 1) >= limit Then
            Return False
        End If
        For i = headEnd To levels.Count - 1
            If levels(i) < limit Then
                Return False
            End If
        Next
        Return True

    End Function

    ' A level step joins the pause before it when that pause is at least a
    ' character gap long.
    Friend Shared Function LevelStepJoinsPause(gapBeforeUs As Long, charGapUs As Double) As Boolean

        Return gapBeforeUs >= charGapUs

    End Function

    ' A level step in the open mark: after a pause of at least a character gap
    ' the time before the step joins that pause and the mark starts at the
    ' step; otherwise the strongest step is kept for later.
    Private Sub SplitMarkAtLevelStep(nowUtc As Date)

        ' Expects at least three head levels with a positive median, as IsLevelStep checks. A
        ' shorter head makes Median throw, and a zero median breaks the rise ratio.
        Dim headEnd = _onStateBands.Count - 2
        Dim levelMed = Median(_onStateBands, 0, headEnd)
        Dim stepLevel = _onStateBands(headEnd)
        ' The step covers the last two band levels and is dated 20 ms back.
        Dim stepUtc = nowUtc.AddMilliseconds(-20)
        SyncLock LocalTimingLock
            Dim markUs = CLng((stepUtc - _lastStateChangeTime).TotalMilliseconds * 1000.0)
            If markUs <= 0 Then
                Return
            End If
            Dim charGapUs = CharGapThresholdUs(LastDotLength, _detectorBiasUs, 0.3)
            ' Without a known dot length, the character gap falls back to 750000 us.
            If charGapUs <= 0 Then
                charGapUs = 750000
            End If
            ' _onStateGapUs is Long.MaxValue on the first switch-on, so that case always joins.
            If Not LevelStepJoinsPause(_onStateGapUs, charGapUs) Then
                _diagLog.LogLevelStepSplit(markUs, levelMed, stepLevel, LastDotLength, LastDashLength,
                    $"kept: pause before {_onStateGapUs \ 1000} ms < char gap {charGapUs / 1000:F0} ms")
                Dim rise = stepLevel / levelMed
                ' Only the strongest kept step is remembered; a _keptStepRise of 0 means none is
                ' kept.
                If rise > _keptStepRise Then
                    _keptStepUtc = stepUtc
                    _keptStepRise = rise
                    _keptStepLevel = stepLevel
                    _keptStepPre = levelMed
                End If
                Return
            End If
            Dim prior = LocalTimingList.Count - 1
            ' When the entry before is not a pause, the time before the step is dropped.
            If prior >= 0 AndAlso LocalTimingList(prior).TimingType = 1 Then
                ' The time before the step joins the preceding pause.
                LocalTimingList(prior).TimingMicroSeconds += markUs
            End If
            ' The open mark now starts at the step. Its head levels are discarded below, and only
            ' the two step levels remain.
            _lastStateChangeTime = stepUtc
            _markOnBand = stepLevel
            _diagLog.LogLevelStepSplit(markUs, levelMed, stepLevel, LastDotLength, LastDashLength,
                If(_onStateGapUs = Long.MaxValue,
                   "joined: first switch-on",
                   $"joined: pause before {_onStateGapUs \ 1000} ms"))
        End SyncLock
        _onStateBands.RemoveRange(0, headEnd)
        _onStateStart = stepUtc
        ForgetKeptStep()

    End Sub

    ' Clears the kept level step.
    Private Sub ForgetKeptStep()

        _keptStepUtc = DateTime.MinValue
        _keptStepRise = 0
        _keptStepLevel = 0
        _keptStepPre = 0

    End Sub

    ' Length of the part after the step when the mark is too long, the step
    ' rose strongly enough (10x for a clamped key-up, else 20x) and the part
    ' itself is a plausible mark; 0 otherwise.
    Friend Shared Function SlowMarkRescueUs(markUs As Long, stepUs As Long, rise As Double, maxMarkUs As Long, minMarkUs As Long,
                                            Optional clampedKeyUp As Boolean = False) As Long

        ' Example: with maxMarkUs 480000, a mark of 600000, a step at 300000 and a rise of 25 give
        ' 300000, provided that is at least minMarkUs.
        If markUs <= maxMarkUs OrElse rise < If(clampedKeyUp, 10, 20) OrElse stepUs <= 0 OrElse stepUs >= markUs Then
            Return 0
        End If
        ' The rescued part runs from the step to the key-up.
        Dim rescuedUs = markUs - stepUs
        If rescuedUs > maxMarkUs OrElse rescuedUs < minMarkUs Then
            Return 0
        End If
        Return rescuedUs

    End Function

    ' Removes noise lead marks from the runs of marks after the decode
    ' frontier; their time joins the pause before them.
    Private Sub DropNoiseLeadRuns(includeOpenTail As Boolean)

        Dim runStart As Integer = Math.Max(0, DecodeFrontier() + 1)
        Do While runStart < LocalTimingList.Count
            Dim runMarks As New List(Of Integer)
            Dim collecting = False
            Dim j = runStart
            Do While j < LocalTimingList.Count
                Dim t = LocalTimingList(j)
                If t.TimingType = 0 Then
                    runMarks.Add(j)
                ElseIf t.PauseType = PauseType.CharacterPause OrElse t.PauseType = PauseType.WordPause Then
                    If runMarks.Count > 0 Then
                        collecting = True
                        Exit Do
                    End If
                End If
                j += 1
            Loop
            ' When no closing pause was found, j equals Count, and the If keeps LocalTimingList(j)
            ' from being read. A run whose closing pause already carries a decoded sign is left
            ' alone.
            If runMarks.Count >= 2 AndAlso (collecting OrElse includeOpenTail) AndAlso
                String.IsNullOrEmpty(If(collecting, LocalTimingList(j).DecodedSign, Nothing)) Then
                ' Body level (or tone level) and off-band power of each mark.
                Dim levels As New List(Of Double)
                Dim offBands As New List(Of Double)
                Dim complete = True
                For Each k In runMarks
                    Dim info As MarkInfo = Nothing
                    If Not _markInfo.TryGetValue(LocalTimingList(k), info) Then
                        complete = False
                        Exit For
                    End If
                    levels.Add(If(info.BodyLevel > 0, info.BodyLevel, info.Level))
                    offBands.Add(info.OffBand)
                Next
                Dim preW = runMarks(0)
                Dim afterWordGap = preW > 0 AndAlso LocalTimingList(preW - 1).TimingType = 1 AndAlso LocalTimingList(preW - 1).PauseType = PauseType.WordPause
                Dim k2 = If(complete AndAlso levels.Count = runMarks.Count, NoiseLeadCount(levels, offBands, afterWordGap), 0)
                If k2 > 0 Then
                    Dim first = runMarks(0)
                    ' runMarks(k2) is the first kept mark. The removed range covers the dropped
                    ' marks and the pauses between them up to that mark, so the kept mark directly
                    ' follows the grown pause.
                    Dim last = runMarks(k2)
                    Dim dropUs As Long = 0
                    For i = first To last - 1
                        dropUs += LocalTimingList(i).TimingMicroSeconds
                    Next
                    ' The dropped marks and pauses join the pause before them.
                    If first >= 1 AndAlso LocalTimingList(first - 1).TimingType = 1 Then
                        LocalTimingList(first - 1).TimingMicroSeconds += dropUs
                    End If
                    LocalTimingList.RemoveRange(first, last - first)
                    Dim levelsText = String.Join(" ", levels.Select(Function(l, x) $"{l:F0} {offBands(x):F0}"))
                    ' The count is recomputed without the word-gap rule, to log which rule
                    ' decided.
                    Dim rule = If(NoiseLeadCount(levels, offBands, False) < k2, "quiet-gap contrast", "noisy gaps")
                    _diagLog.LogNoiseLeadDrop(k2, runMarks.Count, dropUs, LastDotLength, LastDashLength,
                        $"rule={rule} afterWordGap={afterWordGap} level/offBand: {levelsText}")
                    ' Steps j back by the removed count, so it still points at the closing pause.
                    j -= last - first
                End If
            End If
            ' A run without a closing pause is the open tail, and nothing after it is scanned.
            If Not collecting Then
                Exit Do
            End If
            runStart = j + 1
        Loop
    End Sub

    ' Removes lone marks judged noise that stand before an undecoded word
    ' pause of at least 1.25 word gaps; their time joins the pause before.
    Private Sub DropDecidedLoneNoiseMarks()

        Dim loneDotUs = 1.25 * WordGapThresholdUs(LastDotLength, WordBiasUs(), WordBiasShare())
        ' Walking backwards keeps removals from shifting entries still to be visited.
        For i = LocalTimingList.Count - 1 To 1 Step -1
            Dim t = LocalTimingList(i)
            If t.TimingType <> 1 OrElse t.PauseType <> PauseType.WordPause OrElse
                Not String.IsNullOrEmpty(t.DecodedSign) OrElse t.TimingMicroSeconds < loneDotUs Then
                Continue For
            End If

            Dim m = i - 1
            If LoneCandidateNoise(m) <> "" Then
                Dim loneUs = LocalTimingList(m).TimingMicroSeconds
                If m >= 1 Then
                    Dim lm = LocalTimingList(m - 1)
                    ' LoneCandidateNoise reports a mark at index 1 or above only when the entry
                    ' before it is a pause. So lm is a pause, and it absorbs the mark and the
                    ' pause after it. At index 0, their time is discarded.
                    lm.TimingMicroSeconds += LocalTimingList(m).TimingMicroSeconds + t.TimingMicroSeconds
                End If
                LocalTimingList.RemoveRange(m, 2)
                _diagLog.LogLoneDrop(loneUs, LastDotLength, LastDashLength, _lastLoneDetail & " path=gap")
                ' Next steps to m - 1, the grown pause, which is then judged again. A chain of
                ' lone noise marks thus collapses into one pause.
                i = m
            End If
        Next

    End Sub

    ' A lone noise mark at the end of the list: returns True while the pause
    ' after it is shorter than 1.25 word gaps; after that the mark is removed,
    ' the pause before it is marked virtual and the last state change is
    ' moved back to the start of that pause.
    Private Function HoldOrDropTrailingLoneNoise(wordGapUs As Double) As Boolean

        Dim openTail = LocalTimingList.Count - 1
        ' This applies only while the key is up and time has passed since the last change. The
        ' last entry is then the mark before the open pause.
        If openTail < 0 OrElse _signalIsOn OrElse _lastStateChangeTime = DateTime.MinValue OrElse
            _lastDetectorUtc <= _lastStateChangeTime Then
            Return False
        End If
        If LoneCandidateNoise(openTail) = "" Then
            Return False
        End If
        If (_lastDetectorUtc - _lastStateChangeTime).TotalMilliseconds * 1000.0 < 1.25 * wordGapUs Then
            Return True
        End If
        Dim loneMark = LocalTimingList(openTail)
        ' One microsecond is 10 ticks. The open pause moves back to the start of the pause before
        ' the mark, so it covers both.
        Dim stateStart = _lastStateChangeTime.AddTicks(-loneMark.TimingMicroSeconds * 10)
        If openTail >= 1 Then
            Dim lm = LocalTimingList(openTail - 1)
            stateStart = stateStart.AddTicks(-lm.TimingMicroSeconds * 10)
            ' The pause stays in the list as virtual, and CollectFadeSuspectGaps skips virtual
            ' pauses.
            lm.IsVirtual = True
        End If
        LocalTimingList.RemoveAt(openTail)
        _lastStateChangeTime = stateStart
        _previousStateChangeTime = DateTime.MinValue
        _diagLog.LogLoneDrop(loneMark.TimingMicroSeconds, LastDotLength, LastDashLength, _lastLoneDetail & " path=trailing")
        Return False

    End Function

    ' Gap length in element units, corrected by the plausible bias.
    Friend Shared Function TrueGapUnits(gapUs As Double, dotUs As Double, biasUs As Double, Optional maxShare As Double = 0.3) As Double

        Dim elementUs = ElementUnitUs(dotUs, biasUs, maxShare)
        If elementUs <= 0 Then
            Return 0
        End If
        Return (gapUs + PlausibleBiasUs(dotUs, biasUs, maxShare)) / elementUs

    End Function

    ' Whether a gap lasts from 4.5 up to FADE_GAP_MAX_UNITS units.
    Friend Shared Function IsFadeGapLength(gapUs As Double, dotUs As Double, biasUs As Double, Optional maxShare As Double = 0.3) As Boolean

        Dim units = TrueGapUnits(gapUs, dotUs, biasUs, maxShare)
        Return units >= 4.5 AndAlso units < FADE_GAP_MAX_UNITS

    End Function

    ' Whether a mark is under a quarter of the station level while its
    ' strongest neighbour reaches at least 0.6 of it.
    Friend Shared Function IsFadeDip(levelRatio As Double, strongestNeighbourRatio As Double) As Boolean

        Return levelRatio > 0 AndAlso levelRatio < 0.25 AndAlso strongestNeighbourRatio >= 0.6

    End Function

    ' The tone band power a mark was recorded with, or 0.
    Private Function MarkLevel(index As Integer) As Double

        If index < 0 OrElse index >= LocalTimingList.Count Then
            Return 0
        End If
        Dim t = LocalTimingList(index)
        Dim info As MarkInfo = Nothing
        If t.TimingType <> 0 OrElse Not _markInfo.TryGetValue(t, info) Then
            Return 0
        End If
        Return info.Level

    End Function

    ' The strongest level of up to two marks on each side of the slot.
    Private Function StrongestNeighbourLevel(index As Integer) As Double

        Dim strongest = 0.0
        ' Pauses are skipped. Each mark on a side counts as one of its two hops, even when its
        ' level is 0.
        For Each direction In {-1, 1}
            Dim hops = 0
            Dim at = index + direction
            Do While at >= 0 AndAlso at < LocalTimingList.Count AndAlso hops < 2
                If LocalTimingList(at).TimingType = 0 Then
                    strongest = Math.Max(strongest, MarkLevel(at))
                    hops += 1
                End If
                at += direction
            Loop
        Next
        Return strongest

    End Function

    ' Judges each new word pause between two recorded marks once. Returns,
    ' for each reported fade suspect, whether its space was already written.
    Private Function CollectFadeSuspectGaps() As List(Of Boolean)

        Dim suspects As New List(Of Boolean)
        If LastDotLength <= 0 Then
            Return suspects
        End If
        ' -1 means the station level has not been computed yet; it is read at most once per call.
        Dim station As Double = -1
        Dim writtenSeen As Boolean = False
        ' Starting at index 1 or later and stopping one before the end ensures both neighbours, i
        ' - 1 and i + 1, exist.
        Dim firstIdx = Math.Max(1, DecodeFrontier())
        For i = firstIdx To LocalTimingList.Count - 2
            Dim pause = LocalTimingList(i)
            If pause.TimingType <> 1 OrElse pause.PauseType <> PauseType.WordPause OrElse pause.IsVirtual Then
                Continue For
            End If
            Dim decoded = Not String.IsNullOrEmpty(pause.DecodedSign) AndAlso pause.DecodedSign.EndsWith(" ", StringComparison.Ordinal)
            ' After the first unwritten space, unwritten suspects are no longer reported.
            Dim alreadyJudged = writtenSeen
            If Not decoded Then
                writtenSeen = True
            End If
            Dim judged As Object = Nothing
            ' A pause is marked judged only once both neighbouring levels are known, so a pause
            ' between marks without level data is retried on the next call. ConditionalWeakTable
            ' holds its keys weakly, so entries vanish with removed timings.
            If Not _fadeGapJudged.TryGetValue(pause, judged) AndAlso LocalTimingList(i - 1).TimingType = 0 AndAlso LocalTimingList(i + 1).TimingType = 0 Then
                Dim lm = MarkLevel(i - 1)
                Dim rm = MarkLevel(i + 1)
                If lm > 0 AndAlso rm > 0 Then
                    ' The key's presence marks the pause as judged; the stored value is Nothing.
                    _fadeGapJudged.AddOrUpdate(pause, Nothing)
                    If IsFadeGapLength(pause.TimingMicroSeconds, LastDotLength, UnitBiasUs(), UnitBiasShare()) Then
                        If station < 0 Then
                            station = StationLevel()
                        End If
                        If station > 0 Then
                            Dim leftLevel = lm / station
                            Dim rightLevel = rm / station
                            Dim leftNb = StrongestNeighbourLevel(i - 1) / station
                            Dim rightNb = StrongestNeighbourLevel(i + 1) / station
                            Dim suspect = IsFadeDip(leftLevel, leftNb) OrElse IsFadeDip(rightLevel, rightNb)
                            ' Written suspects are always reported. An unwritten one is reported
                            ' only if no earlier unwritten word pause was seen in this call.
                            Dim reported = suspect AndAlso (decoded OrElse Not alreadyJudged)
                            _diagLog.LogFadeGap(pause.TimingMicroSeconds, LastDotLength, LastDashLength,
                                $"units={TrueGapUnits(pause.TimingMicroSeconds, LastDotLength, UnitBiasUs(), UnitBiasShare()):F2} bias={UnitBiasUs():F0} " &
                                    $"before={leftLevel:F2} nbBefore={leftNb:F2} after={rightLevel:F2} nbAfter={rightNb:F2} " &
                                    $"station={station:F2} suspect={suspect} written={decoded} reported={reported}")
                            If reported Then
                                suspects.Add(decoded)
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Return suspects

    End Function

    ' Passes a fade-gap hint to the transcript on the UI thread; a rejected
    ' hint is logged.
    Private Sub NoteFadeGap(alreadyWritten As Boolean)

        If IsDisposed Then
            Return
        End If
        ' Off the UI thread, the hint is re-posted through BeginInvoke. Before the handle exists,
        ' the hint is dropped.
        If InvokeRequired Then
            If IsHandleCreated Then
                BeginInvoke(New Action(Sub() NoteFadeGap(alreadyWritten)))
            End If
            Return
        End If
        If Not _transcript.NoteFadeSuspectGap(alreadyWritten) Then
            _diagLog.LogFadeRepair("hint dropped: the written space is no longer the newest heard text", LastDotLength, LastDashLength)
        End If

    End Sub

#Region "Audio decoding"

#Region "Adaptive mark-onset backdate"

    ' Backdate (us) of a mark onset: 10 ms per window before it, for 4 to 8
    ' windows, when the level before the onset stayed at most 0.6 of the onset
    ' ratio and the pause keeps its minimum length; 0 otherwise.
    Friend Shared Function OnsetBackdateUs(windowsBefore As Integer, pauseUs As Long, minPauseUs As Long,
                                           preOnsetMean As Double, onsetRatio As Double) As Long

        ' Example: 6 windows before the onset give 60000 us. With a 200000 us pause and a 100000
        ' us minimum the backdate stands; with a 150000 us minimum it is 0.
        If windowsBefore < 4 OrElse windowsBefore > 8 OrElse preOnsetMean <= 0 OrElse onsetRatio <= 0 OrElse
           preOnsetMean > 0.6 * onsetRatio Then
            Return 0
        End If
        Dim backdateUs = windowsBefore * 10L * 1000L
        If pauseUs - backdateUs < minPauseUs Then
            Return 0
        End If
        Return backdateUs

    End Function

#End Region

    ''' <summary>
    ''' EMA weight of the noise estimate after dtSec seconds: a fast 20 ms follow
    ''' when the off-band power is below the noise EMA and the band power is at
    ''' least 20 times the off-band power, otherwise 0.5 s.
    ''' </summary>
    Friend Shared Function NoiseEmaAlpha(dtSec As Double, offPowerRaw As Double, noiseEma As Double, bandPower As Double) As Double

        ' Example with dtSec 0.01: the fast path gives alpha = 1 - e^-0.5 ≈ 0.39, the slow path 1
        ' - e^-0.02 ≈ 0.02.
        Dim fast = offPowerRaw < noiseEma AndAlso bandPower >= offPowerRaw * 20.0
        Return 1.0 - Math.Exp(-dtSec / If(fast, NOISE_FAST_FOLLOW_TAU_SEC, 0.5))

    End Function

    ' One step of the in-band floor: it rises toward the band power (at most
    ' three times the floor) with a 2 s follow time, falls with 0.25 s, and
    ' never goes below 0.005.
    Friend Shared Function InBandFloorStep(floor As Double, bandPower As Double, dtSec As Double) As Double

        If floor <= 0 Then
            floor = 0.005
        End If
        ' Capping the target limits each upward step. A floor of 0.01 and a band power of 1.0 with
        ' dtSec 0.01 give alpha ≈ 0.005 and a floor of about 0.0101.
        Dim target = Math.Min(bandPower, floor * 3.0)
        Dim tau = 2.0       ' Follow time upward.
        If target <= floor Then
            tau = 0.25      ' Follow time downward.
        End If
        Dim alpha = 1.0 - Math.Exp(-dtSec / tau)
        Return Math.Max(0.005, floor + alpha * (target - floor))

    End Function

    ''' <summary>
    ''' Example: noise 2 and signal 12 give a spread of 10, an on-threshold of 8 and an
    ''' off-threshold of 5. After clamping, on lies within 4 to 15 and off within 2 to 6. The last
    ''' rule keeps on above off, at 6.5 at most in that case.
    ''' </summary>
    Private Sub RecalculateAdaptiveThresholds()
        ' Wait for enough transitions
        If _adaptiveTransitionCount < 6 Then Return

        Dim noise = _adaptiveNoiseEma
        Dim signal = _adaptiveSignalEma
        ' While signal is not above noise, the previous thresholds stay.
        If signal <= noise OrElse signal <= 0 Then Return

        Dim spread = signal - noise
        Dim onThreshold = noise + spread * 0.6   ' 60% of the spread
        Dim offThreshold = noise + spread * 0.3  ' 30% of the spread, the hysteresis margin

        ' Minimum thresholds
        If onThreshold < 4.0 Then onThreshold = 4.0
        If offThreshold < 2.0 Then offThreshold = 2.0

        ' Clamp the thresholds to their ceilings
        If onThreshold > DETECTOR_ON_THRESHOLD Then onThreshold = DETECTOR_ON_THRESHOLD
        If offThreshold > 6.0 Then offThreshold = 6.0
        If onThreshold <= offThreshold Then onThreshold = offThreshold + 0.5

        _adaptiveOnThreshold = onThreshold
        _adaptiveOffThreshold = offThreshold
        Dim now = DateTime.UtcNow
        ' Only the log is throttled, to once per second of wall-clock time; the thresholds change
        ' on every call.
        If (now - _adaptiveLastRecalcUtc).TotalSeconds >= 1.0 Then
            _adaptiveLastRecalcUtc = now
            _diagLog.LogThresholdUpdate(onThreshold, offThreshold, noise, signal, _adaptiveTransitionCount)
        End If
    End Sub

#End Region

End Class
End Namespace
