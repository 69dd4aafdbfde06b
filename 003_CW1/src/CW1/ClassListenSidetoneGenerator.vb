Namespace CW1
    ''' <summary>
    ''' PCM generator for the receive sidetone path. Plays the peer's keying as
    ''' explicit key-down/key-up timed segments, rendered as a 16-bit tone.
    ''' </summary>
    ''' <remarks>
    ''' The exact durations the peer's keyer produced are played back, so
    ''' inter-element timing is preserved sample-for-sample rather than
    ''' reconstructed from a timing model.
    ''' </remarks>
    Public Class ClassListenSidetoneGenerator

        ''' <summary>
        ''' Every ms-to-sample conversion uses this rate: 1 ms = 48 samples.
        ''' </summary>
        Public Const OutputSampleRate As Integer = 48000

        ''' <summary>Raised with a short diagnostic line after a queue-overflow drop is
        ''' handled, so the host UI can write an operator-visible breadcrumb. May fire
        ''' from the enqueuing thread and/or the audio callback thread.</summary>
        Public Event Diagnostic(ByVal message As String)

        Private _frequency As Double = 600.0
        Private _volume As Single = 0.8F

        ' ── Timed-segment queue ───────────────────────────────────────────────
        Private Structure Segment
            Public KeyDown As Boolean
            Public Samples As Integer
        End Structure

        Private ReadOnly _segQueue As New Queue(Of Segment)()
        Private ReadOnly _segLock As New Object()
        Private _queuedSamples As Long = 0
        ''' <summary>
        ''' Set when a key-down segment is dequeued for playback; cleared only by TakeAiredKeyDown
        ''' and Reset.
        ''' </summary>
        Private _keyDownSinceTake As Boolean = False

        ' ── Playback pre-roll ─────────────────────────────────────────────────
        Private _playing As Boolean = False             ' True once pre-roll met
        ''' <summary>
        ''' _playing, _curKeyDown and _curRemaining are owned by the ReadFrame caller and are not
        ''' guarded by _segLock.
        ''' </summary>
        Private _curKeyDown As Boolean = False
        Private _curRemaining As Integer = 0
        Private _prebufferMs As Double = MinGapMs

        ' Cap on buffered air-time for the inbound (receive) sidetone path. When
        ' timing is not faithful, the oldest segments are dropped once the queue
        ' exceeds this budget. Queue pressure costs only freshness; a segment is
        ' never shrunk.
        Private Const MaxQueueMs As Double = 500.0
        ' A single key-down/key-up segment can never legitimately exceed a few
        ' seconds, so any longer segment is clamped to this length before it is
        ' enqueued.
        Private Const MaxSegmentMs As Double = 3000.0

        ' Overflow diagnostic: drops are tallied and surfaced as ONE coalesced
        ' line per reporting window — see TryBuildDropReportLocked().
        Private _pendingDropSegments As Long = 0
        Private _pendingDropSamples As Long = 0
        Private _lastDropReportTicks As Long = 0
        Private Const DropReportIntervalMs As Long = 2000

        ''' <summary>Queued air-time toward which a long key-up gap is shortened
        ''' when timing is not faithful.</summary>
        Private Const CatchUpTargetMs As Double = 150.0

        ''' <summary>Shortest key-up gap kept when a gap is shortened during
        ''' catch-up; also the default pre-roll.</summary>
        Private Const MinGapMs As Double = 40.0

        ' Raised-cosine attack/decay ramp to avoid key clicks.
        Private _phase As Double = 0.0
        Private _envelope As Double = 0.0
        Private ReadOnly _rampSamples As Integer
        Private ReadOnly _rampStep As Double
        Private _rampPos As Double = 0.0
        Private Const RampMs As Double = 5.0
        ''' <summary>
        ''' With volume and envelope each at most 1, the sample magnitude stays at or below this,
        ''' within the 16-bit range.
        ''' </summary>
        Private Const PeakAmplitude As Double = 27851.95

        ' _catchUpTargetSamples = CatchUpTargetMs in samples.
        ' _minGapSamples = MinGapMs in samples.
        Private ReadOnly _catchUpTargetSamples As Integer
        Private ReadOnly _minGapSamples As Integer

        ''' <summary>True  = Faithful Timing: trust the producer; never drop queued
        ''' segments and never shorten a key-up gap.
        ''' False = drop the oldest queued segments past <see cref="MaxQueueMs"/> and
        ''' shorten long key-up gaps toward the catch-up target.</summary>
        Public Property FaithfulTiming As Boolean = False

        Public Sub New()
            ' 5 ms × 48000 / 1000 = 240 samples. Math.Max(1, …) keeps _rampStep finite if the ramp
            ' would round to zero.
            _rampSamples = Math.Max(1, CInt(RampMs / 1000.0 * OutputSampleRate))
            _rampStep = 1.0 / _rampSamples
            _catchUpTargetSamples = Math.Max(1, CInt(CatchUpTargetMs / 1000.0 * OutputSampleRate))
            _minGapSamples = Math.Max(1, CInt(MinGapMs / 1000.0 * OutputSampleRate))
        End Sub

        ''' <summary>Tone frequency in Hz, clamped to 100..2000.</summary>
        Public Property Frequency As Double
            Get
                Return _frequency
            End Get
            Set(ByVal value As Double)
                _frequency = Math.Max(100.0, Math.Min(2000.0, value))
            End Set
        End Property

        ''' <summary>Output volume, clamped to 0..1.</summary>
        Public Property Volume As Single
            Get
                Return _volume
            End Get
            Set(ByVal value As Single)
                _volume = Math.Max(0.0F, Math.Min(1.0F, value))
            End Set
        End Property

        ''' <summary>Milliseconds of queued segments required before playback
        ''' starts, clamped to 0..1000.</summary>
        Public Property PrebufferMs As Double
            Get
                Return _prebufferMs
            End Get
            Set(ByVal value As Double)
                _prebufferMs = Math.Max(0.0, Math.Min(1000.0, value))
            End Set
        End Property

        ''' <summary>Milliseconds of timed segments currently queued ahead of the
        ''' local cursor. 0 when nothing is queued.</summary>
        Public ReadOnly Property BufferedMs As Double
            Get
                SyncLock _segLock
                    ' Example: 24000 queued samples report as 500 ms.
                    Return _queuedSamples / CDbl(OutputSampleRate) * 1000.0
                End SyncLock
            End Get
        End Property

        ''' <summary>True if the segment currently being played is a key-down that
        ''' has not finished its remaining samples. The playback thread this reads
        ''' is not synchronized with the caller; this is a display/advisory query.</summary>
        Public ReadOnly Property AiringKeyDown As Boolean
            Get
                ' Read without _segLock, so the value may lag the audio thread by one sample.
                Return _playing AndAlso _curKeyDown AndAlso _curRemaining > 0
            End Get
        End Property

        ''' <summary>True if a key-down segment has started playing since the last
        ''' call, or a key-down is playing right now.</summary>
        Public Function TakeAiredKeyDown() As Boolean
            ' Read and clear the latched flag, then OR it with the live state.
            Dim keyed As Boolean
            SyncLock _segLock
                keyed = _keyDownSinceTake
                _keyDownSinceTake = False
            End SyncLock
            ' The latch catches a key-down that started and finished between two polls. The live
            ' check covers one still airing.
            Return keyed OrElse AiringKeyDown
        End Function

        ''' <summary>Enqueue a key-down or key-up segment with an explicit duration in
        ''' milliseconds.</summary>
        Public Sub EnqueueSegment(ByVal keyDown As Boolean, ByVal durationMs As Double)
            If durationMs <= 0 Then Return
            ' Clamp oversized segments before they enter the queue.
            If durationMs > MaxSegmentMs Then durationMs = MaxSegmentMs
            ' CInt rounds to nearest. 3000 ms gives 144000 samples; durations under about 0.0104
            ' ms round to 0 samples and are ignored below.
            Dim sampleCount As Integer = CInt(durationMs / 1000.0 * OutputSampleRate)
            If sampleCount <= 0 Then Return

            ' Backlog policy (latency bound): unless timing is faithful, the oldest
            ' segments are dropped while total buffered air-time exceeds MaxQueueMs,
            ' always keeping the newest one.
            Dim maxQueueSamples As Long = CLng(MaxQueueMs / 1000.0 * OutputSampleRate)
            Dim capQueue As Boolean = Not FaithfulTiming

            ' Build any overflow diagnostic INSIDE the lock, but raise it only AFTER
            ' the SyncLock is released, so a handler that marshals to the UI thread
            ' never blocks while holding _segLock.
            Dim pendingDiagnostic As String = Nothing
            SyncLock _segLock
                _segQueue.Enqueue(New Segment() With {
                    .KeyDown = keyDown,
                    .Samples = sampleCount})
                _queuedSamples += sampleCount

                ' Count > 1 always keeps the newest segment, so one clamped segment of up to 3000
                ' ms (144000 samples) can still sit above the 24000-sample cap.
                While capQueue AndAlso _queuedSamples > maxQueueSamples AndAlso _segQueue.Count > 1
                    Dim shed = _segQueue.Dequeue()
                    _queuedSamples -= shed.Samples
                    _pendingDropSegments += 1
                    _pendingDropSamples += shed.Samples
                End While

                pendingDiagnostic = TryBuildDropReportLocked()
            End SyncLock

            If pendingDiagnostic IsNot Nothing Then RaiseEvent Diagnostic(pendingDiagnostic)
        End Sub

        ''' <summary>Returns one coalesced overflow diagnostic per reporting window
        ''' instead of one per over-budget enqueue. The drop counters accumulate;
        ''' once the window has elapsed a single line states what was dropped and
        ''' the tally is reset. Must be called with _segLock held.</summary>
        Private Function TryBuildDropReportLocked() As String
            If _pendingDropSegments <= 0 Then Return Nothing
            Dim now As Long = TickCount64
            ' _lastDropReportTicks starts at 0, so the first drop is normally reported at once.
            ' Later reports come at most every 2000 ms.
            If now - _lastDropReportTicks < DropReportIntervalMs Then Return Nothing

            ' Example: 24000 dropped samples / 48000 × 1000 = 500 ms.
            Dim approxMs As Long = CLng(_pendingDropSamples / CDbl(OutputSampleRate) * 1000.0)
            Dim msg As String = String.Format("Sidetone queue overflow — dropped {0} segment(s) (~{1} ms) to bound latency.",
                _pendingDropSegments, approxMs)
            _pendingDropSegments = 0
            _pendingDropSamples = 0
            _lastDropReportTicks = now
            Return msg
        End Function

        ''' <summary>Raised-cosine ramp: T = 0.5*(1-cos(PI*x)) where x is the ramp
        ''' progress in [0,1]. It is zero-derivative at both the start and end of the
        ''' ramp, so the tone starts and stops without clicks.</summary>
        Private Shared Function RaisedCosine(ByVal x As Double) As Double
            If x <= 0.0 Then Return 0.0
            If x >= 1.0 Then Return 1.0
            Return 0.5 * (1.0 - Math.Cos(Math.PI * x))
        End Function


        ''' <summary>Fill `sampleCount` samples at `buffer[0..]` as mono 16-bit LE PCM.
        ''' Returns the number of bytes written, or 0 if the buffer is too small.</summary>
        Public Function ReadFrame(ByVal buffer() As Byte, ByVal sampleCount As Integer) As Integer
            If buffer Is Nothing OrElse sampleCount <= 0 Then Return 0
            ' Two bytes per mono 16-bit sample.
            If buffer.Length < sampleCount * 2 Then Return 0

            ' Emit at most ONE queue-overflow diagnostic per reporting window.
            Dim diagnostic As String = Nothing
            SyncLock _segLock
                ' Checked here too, so a tally left by the last over-budget enqueue is still
                ' reported once the window passes, even if no further enqueues arrive.
                diagnostic = TryBuildDropReportLocked()
            End SyncLock
            If diagnostic IsNot Nothing Then RaiseEvent Diagnostic(diagnostic)

            ' Pre-roll: hold off until the queued pre-roll is large enough to ride
            ' out any residual jitter, then start playing.
            If Not _playing Then
                Dim preroll As Long
                SyncLock _segLock
                    preroll = _queuedSamples
                End SyncLock
                Dim prebufSamples As Long = CLng(_prebufferMs / 1000.0 * OutputSampleRate)
                ' The preroll > 0 test keeps a PrebufferMs of 0 from starting playback on an empty
                ' queue.
                If preroll > 0 AndAlso preroll >= prebufSamples Then _playing = True
            End If

            ' Frequency and volume are read once per call, so a change made from another thread
            ' takes effect at the next frame boundary.
            Dim f As Double = _frequency
            Dim v As Double = _volume
            Dim two_pi As Double = 2.0 * Math.PI
            Dim phaseInc As Double = two_pi * f / OutputSampleRate
            For i As Integer = 0 To sampleCount - 1
                Dim target As Double = 0.0
                If _playing Then
                    If _curRemaining <= 0 Then
                        Dim got As Boolean = False
                        SyncLock _segLock
                            If _segQueue.Count > 0 Then
                                Dim seg = _segQueue.Dequeue()
                                _curKeyDown = seg.KeyDown
                                _curRemaining = seg.Samples
                                _queuedSamples -= seg.Samples
                                If seg.KeyDown Then _keyDownSinceTake = True
                                ' Catch-up on a key-up gap: if the gap plus everything
                                ' queued after it exceeds the catch-up target, shorten
                                ' the gap, but never below MinGapMs.
                                If Not FaithfulTiming AndAlso Not seg.KeyDown AndAlso _curRemaining + _queuedSamples > _catchUpTargetSamples Then
                                    ' Example: 150 ms target is 7200 samples. A 24000-sample gap
                                    ' with 4800 queued behind it keeps 7200 − 4800 = 2400 samples
                                    ' (50 ms). With 6000 queued, 1200 is below the 1920-sample
                                    ' floor, so 1920 is kept.
                                    Dim keepGap As Long = _catchUpTargetSamples - _queuedSamples
                                    If keepGap < _minGapSamples Then keepGap = _minGapSamples
                                    If _curRemaining > keepGap Then _curRemaining = CInt(keepGap)
                                End If
                                got = True
                            End If
                        End SyncLock
                        If Not got Then
                            ' Underrun puts the generator back into pre-roll, so playback resumes
                            ' only after PrebufferMs is queued again. The target stays 0, so the
                            ' envelope ramps down instead of cutting off.
                            _playing = False
                            _curKeyDown = False
                            _curRemaining = 0
                        End If
                    End If
                    If _curRemaining > 0 Then
                        target = If(_curKeyDown, 1.0, 0.0)
                        _curRemaining -= 1
                    End If
                End If

                ' The ramp moves _rampPos one step per sample, 240 samples for 5 ms. A reversal
                ' mid-ramp continues from the current position, so there is no jump in level.
                If target > _envelope Then
                    _rampPos += _rampStep
                    If _rampPos >= 1.0 Then _rampPos = 1.0
                    _envelope = RaisedCosine(_rampPos)
                ElseIf target < _envelope AndAlso _envelope > 0.0 Then
                    _rampPos -= _rampStep
                    If _rampPos <= 0.0 Then _rampPos = 0.0
                    _envelope = RaisedCosine(_rampPos)
                ElseIf target >= 1.0 Then
                    _rampPos = 1.0
                    _envelope = 1.0
                Else
                    _rampPos = 0.0
                    _envelope = 0.0
                End If

                Dim sample As Double = 0.0
                If _envelope > 0.0 Then
                    sample = Math.Sin(_phase) * _envelope * v * PeakAmplitude
                    If sample > 32767.0 Then sample = 32767.0
                    If sample < -32768.0 Then sample = -32768.0
                End If
                ' CShort rounds to the nearest integer rather than truncating.
                Dim s16 As Short = CShort(sample)

                Dim idx As Integer = i * 2
                ' Little-endian: low byte first. The shift on a Short is arithmetic, and masking
                ' with &HFF keeps each byte in 0..255.
                buffer(idx) = CByte(s16 And &HFF)
                buffer(idx + 1) = CByte((s16 >> 8) And &HFF)

                _phase += phaseInc
                ' Wrapping keeps _phase in [0, 2π), so Sin keeps its precision over long runs.
                ' Floor also covers an increment larger than one cycle.
                If _phase > two_pi Then _phase -= two_pi * Math.Floor(_phase / two_pi)
            Next

            Return sampleCount * 2
        End Function

        ''' <summary>
        ''' Playback state is cleared outside the lock. Call this when no ReadFrame is running, or
        ''' the audio thread may see a partly reset state.
        ''' </summary>
        Public Sub Reset()
            SyncLock _segLock
                _segQueue.Clear()
                _queuedSamples = 0
                _pendingDropSegments = 0
                _pendingDropSamples = 0
                _keyDownSinceTake = False
            End SyncLock
            _playing = False
            _curKeyDown = False
            _curRemaining = 0
            _phase = 0.0
            _envelope = 0.0
            _rampPos = 0.0
        End Sub

    End Class
End Namespace
