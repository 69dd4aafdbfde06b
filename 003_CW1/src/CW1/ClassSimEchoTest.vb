' Records the transmit audio into a fixed 30 s mono buffer at 48 kHz and replays it through the
' states Idle, Recording, Waiting, Playing and back to Idle. SetPtt starts a recording and marks
' PTT release. PushTxAudio downmixes and resamples the incoming 16-bit PCM into the buffer. Mix is
' called per output block: it advances the state on elapsed time, ducks the live audio and adds
' the gain-scaled, soft-limited recording. Both directions also feed a kind-tagged ring that
' Spectrum reads a fixed delay behind the newest write. Every field is guarded by _sync, and log
' messages are built inside the lock but invoked after leaving it.
Namespace CW1
''' <summary>
''' Listening/echo test on the radio audio: the audio sent while PTT is on
''' (plus a short tail after PTT off) is recorded, and after a pause it is
''' played back with an AGC-normalised gain while the live audio is ducked.
'''
''' A circular buffer of the recorded and played-back audio feeds a delayed
''' FFT spectrum display.
''' </summary>
Friend NotInheritable Class ClassSimEchoTest
    Public Const Rate As Integer = 48000
    Public Const MaxRecordSeconds As Integer = 30
    Public Const TailMs As Integer = 300

    Public Const PauseMs As Integer = 500
    Public Const MinRecordMs As Integer = 300
    Public Const EchoTargetPeak As Single = 0.55F
    Public Const EchoCeiling As Single = 0.7F
    Public Const MaxEchoGain As Single = 30.0F
    Public Const BandDuck As Single = 0.16F
    Public Const DuckAttackMs As Double = 10.0R
    Public Const DuckReleaseMs As Double = 400.0R
    Public Const EchoMeterSUnits As Double = 19.0R
    Public Const DisplayDelayMs As Integer = 150

    Private Enum EchoState
        Idle
        Recording
        Waiting
        Playing
    End Enum

    Private ReadOnly _sync As New Object
    ''' <summary>
    ''' Holds 30 × 48000 = 1,440,000 samples; samples past that are dropped from the recording but
    ''' still reach the ring.
    ''' </summary>
    Private ReadOnly _buffer(MaxRecordSeconds * Rate - 1) As Single
    Private _length As Integer
    Private _playPos As Integer
    Private _state As EchoState = EchoState.Idle
    ''' <summary>
    ''' Date.MinValue while Recording means PTT is still held; once set, it times the tail, the
    ''' too-short check and the pause before playback.
    ''' </summary>
    Private _pttOffUtc As Date = Date.MinValue
    ''' <summary>
    ''' Fractional position between _lastInSample and the current input sample, in input-sample
    ''' units, carried across calls.
    ''' </summary>
    Private _resamplePhase As Double
    Private _lastInSample As Single

    Private Const SpectrumLog2 As Integer = 11
    Private Const SpectrumSize As Integer = 2 ^ SpectrumLog2
    ''' <summary>
    ''' 16384 samples, about 341 ms at 48 kHz; it must be a power of two for the index masks.
    ''' </summary>
    Private Const RingSize As Integer = 1 << 14
    ''' <summary>
    ''' 150 × 48000 \ 1000 = 7200 samples.
    ''' </summary>
    Private Const DelaySamples As Integer = DisplayDelayMs * Rate \ 1000
    Private ReadOnly _ring(RingSize - 1) As Single
    Private ReadOnly _ringKind(RingSize - 1) As Byte
    Private _ringPos As Integer
    Private _ringLastWriteUtc As Date = Date.MinValue
    Private _echoGain As Single = 1.0F
    Private _duck As Single = 1.0F
    Private _echoEnv As Single
    Private ReadOnly _fft(SpectrumSize - 1) As NAudio.Dsp.Complex
    Private ReadOnly _log As Action(Of String)

    Public Enum SignalKind
        None
        Transmit
        Echo
    End Enum

    Public Sub New(ByVal log As Action(Of String))
        _log = log
    End Sub

    Public Sub SetPtt(ByVal isOn As Boolean, ByVal voiceMode As Boolean)
        Dim message As String = Nothing

        SyncLock _sync
            If isOn Then
                If Not voiceMode Then Return
                ' A repeated PTT-on while PTT is still held keeps the recording running, but
                ' PTT-on during the tail starts a fresh one.
                If _state = EchoState.Recording AndAlso _pttOffUtc = Date.MinValue Then Return

                If _state = EchoState.Playing OrElse _state = EchoState.Waiting Then
                    message = "Echo test: echo stopped, the operator transmits again."
                End If

                _state = EchoState.Recording
                _length = 0
                _playPos = 0
                _pttOffUtc = Date.MinValue

                _resamplePhase = 0.0R
            Else
                ' Only the first release sets the time, so repeated PTT-off events do not extend
                ' the tail.
                If _state = EchoState.Recording AndAlso _pttOffUtc = Date.MinValue Then
                    _pttOffUtc = Date.UtcNow
                End If
            End If
        End SyncLock

        If message IsNot Nothing Then
            _log?.Invoke(message)
        End If
    End Sub

    Public Sub Reset()
        SyncLock _sync
            _state = EchoState.Idle
            _length = 0
            _playPos = 0
            _pttOffUtc = Date.MinValue
            _duck = 1.0F
            _echoEnv = 0.0F
            _ringLastWriteUtc = Date.MinValue
        End SyncLock
    End Sub

    Public Sub PushTxAudio(ByVal pcm16 As Byte(), ByVal validByteCount As Integer, ByVal sampleRate As Integer, ByVal channels As Integer)
        If pcm16 Is Nothing OrElse validByteCount < 2 OrElse sampleRate <= 0 Then Return

        Dim chanCount As Integer = Math.Max(1, channels)
        ' Counts frames, not samples; for example, 3840 bytes of stereo data give 960 frames.
        Dim sampleCount As Integer = validByteCount \ (2 * chanCount)
        If sampleCount <= 0 Then Return

        SyncLock _sync
            If _state <> EchoState.Recording Then Return
            ' Audio arriving more than TailMs after release is ignored, even though the state
            ' stays Recording until Mix moves it on.
            If _pttOffUtc <> Date.MinValue AndAlso (Date.UtcNow - _pttOffUtc).TotalMilliseconds > TailMs Then Return

            ' Input samples consumed per output sample. At 24 kHz the step is 0.5: the first input
            ' emits outputs at phases 0, 0.5 and 1, and each later input emits two.
            Dim stepPerOut As Double = sampleRate / Rate

            For i As Integer = 0 To sampleCount - 1
                Dim mixed As Integer = 0
                Dim baseOfs As Integer = i * chanCount * 2

                For c As Integer = 0 To chanCount - 1
                    Dim ofs As Integer = baseOfs + c * 2
                    mixed += BitConverter.ToInt16(pcm16, ofs)
                Next

                ' Averages the channels and scales 16-bit values to roughly −1..1.
                Dim inSample As Single = CSng(mixed / chanCount / 32768.0R)

                If sampleRate = Rate Then
                    AppendRecorded(inSample)
                Else
                    While _resamplePhase <= 1.0R
                        AppendRecorded(_lastInSample + CSng((inSample - _lastInSample) * _resamplePhase))
                        _resamplePhase += stepPerOut
                    End While
                    _resamplePhase -= 1.0R
                End If

                _lastInSample = inSample
            Next

            ' Marks the ring as fresh for Spectrum; while recording, Mix leaves this timestamp to
            ' this method.
            _ringLastWriteUtc = Date.UtcNow
        End SyncLock
    End Sub

    Private Sub AppendRecorded(ByVal sample As Single)
        If _length < _buffer.Length Then
            _buffer(_length) = sample
            _length += 1
        End If

        WriteRing(sample, SignalKind.Transmit)
    End Sub

    Private Sub WriteRing(ByVal sample As Single, ByVal kind As SignalKind)
        _ring(_ringPos) = sample
        _ringKind(_ringPos) = CByte(kind)
        ' Wraps the position with a mask instead of a modulo.
        _ringPos = (_ringPos + 1) And (RingSize - 1)
    End Sub

    ''' <summary>
    ''' Splits the recording into 960-sample (20 ms) blocks and ignores any partial last block. It
    ''' uses the 95th-percentile block peak so isolated clicks do not set the gain. For example,
    ''' with 100 blocks the index is 95; a reference of 0.11 gives 0.55 / 0.11 = 5 (+14 dB), while
    ''' 0.01 would give 55 and is capped at 30.
    ''' </summary>
    Private Function ComputeEchoGain() As Single

        Dim blocks As Integer = _length \ 960

        If blocks <= 0 Then Return 1.0F

        Dim blockPeaks As Single() = New Single(blocks - 1) {}

        For b As Integer = 0 To blocks - 1

            Dim blockPeak As Single = 0.0F

            For i As Integer = b * 960 To b * 960 + 959
                Dim a As Single = Math.Abs(_buffer(i))
                If a > blockPeak Then blockPeak = a
            Next

            blockPeaks(b) = blockPeak

        Next

        Array.Sort(blockPeaks)

        Dim referencePeak As Single = blockPeaks(Math.Min(blocks - 1, CInt(Math.Floor(blocks * 0.95))))

        ' Near-silent recordings are played at unity gain instead of being boosted.
        If referencePeak < 0.00001F Then Return 1.0F

        Return Math.Min(MaxEchoGain, EchoTargetPeak / referencePeak)

    End Function


    ''' <summary>
    ''' Values up to 0.55 pass unchanged, and larger magnitudes approach 0.7 along a tanh curve. For
    ''' example, 1.0 gives 0.55 + 0.15 × tanh(3) ≈ 0.699.
    ''' </summary>
    Private Shared Function SoftLimit(ByVal x As Single) As Single
        Dim a As Single = Math.Abs(x)
        If a <= EchoTargetPeak Then Return x
        Dim knee As Single = EchoCeiling - EchoTargetPeak
        Dim compressed As Single = EchoTargetPeak + knee * CSng(Math.Tanh((a - EchoTargetPeak) / knee))
        Return If(x < 0.0F, -compressed, compressed)
    End Function

    Public ReadOnly Property MeterSUnits As Double
        Get
            SyncLock _sync
                If _state <> EchoState.Playing OrElse _echoEnv < 0.001F Then Return 0.0R
                ' The target peak maps to 19 S-units and each 20 dB moves one decade, clamped to
                ' 0..29; an envelope of 0.275 gives about 13.
                Return Math.Max(0.0R, Math.Min(29.0R, EchoMeterSUnits + 20.0R * Math.Log10(_echoEnv / EchoTargetPeak)))
            End SyncLock
        End Get
    End Property

    Public Sub Mix(ByVal buffer As Single(), ByVal offset As Integer, ByVal count As Integer)
        Dim message As String = Nothing

        SyncLock _sync
            ' All timed transitions happen here, so the test only progresses while Mix is being
            ' called. The length is multiplied as a Long.
            If _state = EchoState.Recording AndAlso _pttOffUtc <> Date.MinValue Then
                If (Date.UtcNow - _pttOffUtc).TotalMilliseconds >= TailMs Then
                    If (_length * 1000L) \ Rate < MinRecordMs Then
                        _state = EchoState.Idle : message = String.Format("Echo test: over of {0} ms is too short for an echo.", (_length * 1000L) \ Rate)
                    Else
                        _state = EchoState.Waiting
                    End If
                End If
            End If

            ' Playback starts TailMs + PauseMs = 800 ms after PTT release.
            If _state = EchoState.Waiting AndAlso (Date.UtcNow - _pttOffUtc).TotalMilliseconds >= TailMs + PauseMs Then
                _state = EchoState.Playing
                _playPos = 0
                _echoGain = ComputeEchoGain()
                _echoEnv = 0.0F
                message = String.Format("Echo test: playing back {0:F1} s at {1:+0.0;-0.0} dB.", _length / CDbl(Rate), 20.0R * Math.Log10(_echoGain))
            End If

            ' Each value is a one-pole coefficient whose time constant in samples is ms × 48: 480
            ' samples for attack, 19200 for release, and 14400 for the envelope decay multiplier.
            Dim DuckAttackAlpha As Single = CSng(1.0R - Math.Exp(-1.0R / (DuckAttackMs * CDbl(Rate) / 1000.0R)))
            Dim DuckReleaseAlpha As Single = CSng(1.0R - Math.Exp(-1.0R / (DuckReleaseMs * CDbl(Rate) / 1000.0R)))
            Dim EnvReleaseAlpha As Single = CSng(Math.Exp(-1.0R / (300.0R * CDbl(Rate) / 1000.0R)))

            Dim recording As Boolean = _state = EchoState.Recording
            Dim playing As Boolean

            For i As Integer = 0 To count - 1
                playing = _state = EchoState.Playing

                Dim target As Single = If(playing, BandDuck, 1.0F)
                ' Moving down toward BandDuck uses the fast attack, and returning to 1 uses the
                ' slow release.
                _duck += (target - _duck) * If(target < _duck, DuckAttackAlpha, DuckReleaseAlpha)

                ' Applied in every state, so the duck eases in and out rather than switching.
                buffer(offset + i) *= _duck

                If playing Then

                    ' Consumes one recorded sample per output sample, so the echo plays at Rate.
                    Dim echoSample As Single = SoftLimit(_buffer(_playPos) * _echoGain)
                    _playPos += 1
                    buffer(offset + i) += echoSample
                    WriteRing(echoSample, SignalKind.Echo)
                    Dim s As Single = Math.Abs(echoSample)
                    ' Peak follower with an instant rise and an exponential fall.
                    _echoEnv = If(s > _echoEnv, s, _echoEnv * EnvReleaseAlpha)

                    ' Ends playback mid-block; the remaining output samples are only ducked while
                    ' the duck releases.
                    If _playPos >= _length Then
                        _state = EchoState.Idle
                        _length = 0
                        _playPos = 0
                        _echoEnv = 0.0F
                    End If
                ElseIf Not recording Then

                    ' Tags silence as None so Spectrum blanks the display when nothing is being
                    ' transmitted or echoed; while recording, PushTxAudio feeds the ring instead.
                    WriteRing(0.0F, SignalKind.None)
                End If
            Next

            If Not recording Then _ringLastWriteUtc = Date.UtcNow
        End SyncLock

        If message IsNot Nothing Then _log?.Invoke(message)
    End Sub

    ''' <summary>
    ''' Returns dB magnitudes per bin, with binHz = 48000 / 2048 = 23.4375 Hz; for maxHz 3000 it
    ''' returns Ceiling(128) + 1 = 129 bins.
    ''' </summary>
    Public Function Spectrum(ByVal maxHz As Double, ByRef binHz As Double, ByRef kind As SignalKind) As Single()
        binHz = Rate / CDbl(SpectrumSize)
        kind = SignalKind.None

        Dim bins As Integer = Math.Min(SpectrumSize \ 2, CInt(Math.Ceiling(maxHz / binHz)) + 1)

        SyncLock _sync
            If _ringLastWriteUtc = Date.MinValue Then Return Nothing

            Dim dt As Double = (Date.UtcNow - _ringLastWriteUtc).TotalMilliseconds

            ' Returns Nothing when the ring has never been written or has not been written for
            ' more than 210 ms.
            If dt > DisplayDelayMs + 60.0R Then Return Nothing

            ' Aims at the ring position of about 150 ms ago by subtracting the time since the last
            ' write. For example, dt = 50 ms gives 7200 − 2400 = 4800 samples back, and dt ≥ 150
            ' ms reads the newest samples.
            Dim sampleBack As Integer = Math.Max(0, DelaySamples - CInt(dt * Rate / 1000.0R))
            Dim idx As Integer = (_ringPos - sampleBack + RingSize) And (RingSize - 1)

            ' The kind is taken from the newest sample inside the analysis window.
            kind = CType(_ringKind((idx - 1 + RingSize) And (RingSize - 1)), SignalKind)
            If kind = SignalKind.None Then Return Nothing

            ' The 2048-sample Hann-windowed frame ends at idx; a negative start wraps through the
            ' mask.
            Dim start As Integer = idx - SpectrumSize

            For i As Integer = 0 To SpectrumSize - 1
                Dim w As Double = 0.5R * (1.0R - Math.Cos(2.0R * Math.PI * i / (SpectrumSize - 1)))
                _fft(i).X = CSng(_ring((start + i + RingSize) And (RingSize - 1)) * w)
                _fft(i).Y = 0.0F
            Next

            NAudio.Dsp.FastFourierTransform.FFT(True, SpectrumLog2, _fft)
        End SyncLock

        Dim result As Single() = New Single(bins - 1) {}

        For k As Integer = 0 To bins - 1
            Dim mag As Double = Math.Sqrt(_fft(k).X * _fft(k).X + _fft(k).Y * _fft(k).Y)
            ' Magnitudes are floored at 1e-6 relative to 0.25, so silent bins read −120 dB rather
            ' than negative infinity.
            result(k) = CSng(20.0R * Math.Log10(Math.Max(mag / 0.25R, 0.000001R)))
        Next

        Return result
    End Function


End Class
End Namespace
