Imports System.Threading
Imports NAudio.Wave

Namespace CW1
''' <summary>
''' The sound of the DX Arena band: every station's over as a voice through the one receiver
''' (VFO, RIT, filter), the band's bed noise with QRN and a QRM carrier, the receiver's AGC, the
''' S-meter, and the band-change crossfade. The mix plays on the sound card, or is read headless.
''' </summary>
Public Class ClassContestBandAudio
    Implements IDisposable

    Public Event VoiceEnteredPassband(voice As Object)
    Public Event Diagnostic(message As String)
    Public Event SoundingCountChanged(count As Integer)

    Private Const SampleRate As Integer = 44100
    ''' <summary>How far off the receiver a voice is still rendered at all.</summary>
    Private Const RenderableHz As Integer = 3000

    Private Shared ReadOnly MorseCode As Dictionary(Of Char, String) =
        "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789/?=.,+-".ToDictionary(Function(c) c, Function(c) ClassCwMorseCode.PatternForChar(c.ToString()))

    Private ReadOnly _lock As New Object()
    Private ReadOnly _receiver As New ClassContestReceiver()
    Private ReadOnly _bandAgc As New BandAgcController With {.Enabled = True}
    ''' <summary>What sounds on the band, by key: the offset off the VFO it started at, its
    ''' amplitude and its frequency (0 for a voice placed by its pitch offset alone).</summary>
    Private ReadOnly _sounding As New Dictionary(Of Object, (Integer, Single, Long))()
    Private ReadOnly _voices As New Dictionary(Of Object, StationVoice)()
    ''' <summary>The keys of <see cref="_sounding"/> already reported in the passband.</summary>
    Private ReadOnly _inPassband As New HashSet(Of Object)()
    ''' <summary>The voices rendered through the receiver, and those of them outside the passband
    ''' (pre-rendered in the margin).</summary>
    Private _soundingCount As Integer
    Private _marginCount As Integer
    Private Const MaxPassbandVoices As Integer = 8
    Private Const MaxMarginVoices As Integer = 4
    Private ReadOnly _lastTailMs As New Dictionary(Of Object, Double)()
    Private ReadOnly _fades As New Dictionary(Of Object, PileUpFadeMemory)()
    Private ReadOnly _rnd As New Random()
    Private _bandOut As ClassArenaBandOutput
    Private _pulled As Boolean
    Private _noise As BandNoiseProvider
    Private _noiseStage As ISampleProvider
    Private _masterVolume As Single = 1.0F
    Private _receiverMuted As Boolean
    Private _runEnding As Boolean
    Private _qrmOn As Boolean
    Private _qrmLevel As Single = 1.0F
    Private _qrmHz As Long
    Private _bedGain As Single = 1.0F
    Private _qrnScale As Single = 0.4F
    Private _disposed As Boolean

    Public Sub New()
        _receiver.VfoHz = ClassArenaBandPlan.Band20.RunStartHz
    End Sub

#Region "Receiver"

    Public Property VfoHz As Long
        Get
            Return _receiver.VfoHz
        End Get
        Set(value As Long)
            SetVfo(value, False)
        End Set
    End Property

    Public Property RitHz As Integer
        Get
            Return _receiver.RitHz
        End Get
        Set(value As Integer)
            _receiver.RitHz = value
        End Set
    End Property

    Public Property RxBandwidthHz As Integer
        Get
            Return _receiver.BandwidthHz
        End Get
        Set(value As Integer)
            _receiver.BandwidthHz = value
        End Set
    End Property

    ''' <summary>Retunes the receiver: tuning glides, a jump snaps.</summary>
    Public Sub SetVfo(hz As Long, tuning As Boolean)
        If tuning Then _receiver.VfoHz = hz Else _receiver.JumpVfo(hz)
        Dim entered As New List(Of Object)
        SyncLock _lock
            For Each v In _sounding
                If Not IsAudible(v.Value.Item3) Then
                    _inPassband.Remove(v.Key)
                ElseIf _inPassband.Add(v.Key) Then
                    entered.Add(v.Key)
                End If
            Next
        End SyncLock
        For Each key In entered
            RaiseEvent VoiceEnteredPassband(key)
        Next
    End Sub

    ''' <summary>Whether one more voice offsetHz off the VFO may be rendered: the passband and the
    ''' pre-render margin each have a fixed number of slots.</summary>
    Private Function MayRender(offsetHz As Integer) As Boolean
        If IsAudibleOffset(offsetHz, RitHz, RxBandwidthHz, _receiver.CenterHz) Then
            Return _soundingCount - _marginCount < MaxPassbandVoices
        End If
        Return _marginCount < MaxMarginVoices
    End Function

    ''' <summary>True when a station on hz is heard in the receiver's passband.</summary>
    Public Function IsAudible(hz As Long) As Boolean
        If hz <= 0 Then Return True
        Return IsAudibleOffset(CInt(Math.Max(Integer.MinValue, Math.Min(Integer.MaxValue, hz - VfoHz))), RitHz, RxBandwidthHz, _receiver.CenterHz)
    End Function

    ''' <summary>A signal offsetHz off the VFO is heard when, after RIT, it lies inside the filter's
    ''' stopband edge and above zero beat.</summary>
    Public Shared Function IsAudibleOffset(offsetHz As Integer, ritHz As Integer, bandwidthHz As Integer, pitchHz As Double) As Boolean
        Dim off = offsetHz + ritHz
        Return Math.Abs(off) <= ClassContestReceiver.StopbandEdgeHz(bandwidthHz) AndAlso pitchHz + off > 0
    End Function

    ''' <summary>A signal this far off is still rendered (it may leak through the skirts).</summary>
    Public Shared Function IsRenderableOffset(offsetHz As Integer, ritHz As Integer, bandwidthHz As Integer) As Boolean
        Return Math.Abs(offsetHz + ritHz) <= RenderableHz
    End Function

    ''' <summary>Waits until a station on hz comes within the receiver's pre-render margin (by the
    ''' VFO or the RIT): the ms that passed meanwhile, the point of its over it joins at, or -1 when
    ''' it did not come within timeoutMs.</summary>
    Public Async Function WaitForReceiverAsync(hz As Long, timeoutMs As Integer) As Task(Of Integer)
        Dim watch = Stopwatch.StartNew()
        Do
            Dim offsetHz = CInt(Math.Max(Integer.MinValue, Math.Min(Integer.MaxValue, hz - VfoHz)))
            If IsRenderableOffset(offsetHz, RitHz, RxBandwidthHz) Then Return CInt(watch.ElapsedMilliseconds)
            If watch.ElapsedMilliseconds >= timeoutMs Then Return -1
            Await Task.Delay(20)
        Loop
    End Function

#End Region

#Region "Output"

    Private Function Output() As ClassArenaBandOutput
        SyncLock _lock
            If _bandOut Is Nothing Then
                _bandOut = New ClassArenaBandOutput()
                AddHandler _bandOut.Diagnostic, Sub(m) RaiseEvent Diagnostic(m)
            End If
            Return _bandOut
        End SyncLock
    End Function

    Private _headless As MeteredOutput

    ''' <summary>The band's mix for a reader that pulls it itself (no sound card), with its level meter.</summary>
    Friend ReadOnly Property HeadlessOutput As MeteredOutput
        Get
            _pulled = True
            Dim source = Output().Output
            SyncLock _lock
                If _headless Is Nothing OrElse _headless.Source IsNot source Then _headless = New MeteredOutput(source)
                Return _headless
            End SyncLock
        End Get
    End Property

    ''' <summary>The mix as read, with the RMS level of what was read since the last reading.</summary>
    Friend NotInheritable Class MeteredOutput
        Implements ISampleProvider

        Friend ReadOnly Source As ISampleProvider
        Private ReadOnly _lock As New Object()
        Private _sumSquares As Double
        Private _samples As Long

        Friend Sub New(source As ISampleProvider)
            Me.Source = source
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
            Get
                Return Source.WaveFormat
            End Get
        End Property

        Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
            Dim n = Source.Read(buffer, offset, count)
            Dim sum As Double
            For i = offset To offset + n - 1
                sum += CDbl(buffer(i)) * buffer(i)
            Next
            SyncLock _lock
                _sumSquares += sum
                _samples += n
            End SyncLock
            Return n
        End Function

        ''' <summary>The RMS level of the mix read since the last call (0 when nothing was read), and
        ''' a fresh start.</summary>
        Friend Function TakeMeterPower() As Double
            SyncLock _lock
                Dim level = If(_samples = 0, 0.0, Math.Sqrt(_sumSquares / _samples))
                _sumSquares = 0
                _samples = 0
                Return level
            End SyncLock
        End Function
    End Class

    ''' <summary>Opens the sound card for the run's mix.</summary>
    Public Sub OpenDevice()
        SyncLock _lock
            If _bandOut IsNot Nothing AndAlso _pulled Then Return
            _bandOut?.Dispose()
            _bandOut = New ClassArenaBandOutput(Nothing)
            AddHandler _bandOut.Diagnostic, Sub(m) RaiseEvent Diagnostic(m)
            _pulled = _bandOut.OpenProblem Is Nothing
            If Not _pulled Then RaiseEvent Diagnostic("AUDIO OUTPUT DID NOT OPEN: " & _bandOut.OpenProblem)
        End SyncLock
    End Sub

    Public Function MixLevelDiagnostics() As String
        Return Output().MixLevelDiagnostics()
    End Function

    Public Function TakeOutputTimingReport() As String
        Return Output().TakeTimingReport()
    End Function

    Public Sub SetVoicesMuted(muted As Boolean)
        Output().VoicesMuted = muted
    End Sub

    ''' <summary>The own transmission mutes the receiver.</summary>
    Public Sub SetReceiverMuted(muted As Boolean)
        _receiverMuted = muted
    End Sub

    Public Sub SetMasterVolume(volume As Single)
        _masterVolume = Math.Max(0F, Math.Min(1.0F, volume))
    End Sub

#End Region

#Region "Noise, QRN, QRM"

    ''' <summary>Starts the run's bed noise (and the QRM carrier when qrm is on); the AGC starts at idle.</summary>
    Public Sub StartNoise(heavy As Boolean, volume As Single, qrm As Boolean, noiseOn As Boolean,
                          qsb As Boolean, flutter As Boolean, agc As Boolean)
        _runEnding = False
        _bandAgc.Enabled = agc
        _bandAgc.Reset()
        _masterVolume = Math.Max(0F, Math.Min(1.0F, volume))
        _qrmOn = qrm
        _qrmLevel = 1.0F
        _qrmHz = If(qrm, VfoHz + _rnd.Next(-1500, 1500), 0L)
        StopNoise()
        If Not noiseOn Then Return
        Dim noise As New BandNoiseProvider(Me, heavy)
        Dim stage = _receiver.CreateStage(noise)
        SyncLock _lock
            _noise = noise
            _noiseStage = stage
        End SyncLock
        Output().Mixer.AddMixerInput(stage)
    End Sub

    Public Sub StopNoise()
        Dim stage As ISampleProvider
        SyncLock _lock
            stage = _noiseStage
            _noiseStage = Nothing
            _noise = Nothing
        End SyncLock
        If stage IsNot Nothing Then Output().Mixer.RemoveMixerInput(stage)
    End Sub

    ''' <summary>The band's noise: bed gain in dB steps, the QRN share and the QRM level.</summary>
    Public Sub SetBandNoise(bedGain As Single, qrnScale As Single, qrmLevel As Single)
        _bedGain = Math.Max(0F, bedGain)
        _qrnScale = Math.Max(0F, qrnScale)
        _qrmLevel = Math.Max(0F, Math.Min(1.0F, qrmLevel))
    End Sub

    Public Function QrmLevel() As Single
        Return If(_qrmOn, _qrmLevel, 0F)
    End Function

    ''' <summary>The QRM carrier's frequency and amplitude (0, 0 when there is none).</summary>
    Public Function QrmCarrier() As (Long, Double)
        If Not _qrmOn OrElse _qrmHz <= 0 Then Return (0L, 0.0)
        Return (_qrmHz, 0.05 * _qrmLevel)
    End Function

    ''' <summary>The S-meter reading of noise of the given mean square in the passband: the
    ''' amplitude of a sine of that power.</summary>
    Public Shared Function NoiseMeterAmplitude(power As Double) As Double
        Return Math.Sqrt(2.0 * Math.Max(0.0, power))
    End Function

    ''' <summary>Renders seconds of the band's noise bed (heavy or not, with QRN and QRM as given)
    ''' through the output and measures it: the peak, the RMS, the count of samples that are not
    ''' finite and the DC offset.</summary>
    Friend Shared Function RenderNoiseStatsForTest(seconds As Double, heavy As Boolean, qrn As Boolean, qrm As Boolean) As Double()
        Using band As New ClassContestBandAudio()
            band.StartNoise(heavy, 1.0F, qrm, True, False, False, True)
            band.SetBandNoise(1.0F, If(qrn, If(heavy, 1.0F, 0.4F), 0F), 1.0F)
            Dim output = band.HeadlessOutput
            Dim block(4409) As Single
            Dim peak, sumSquares, sum As Double
            Dim nonFinite, total As Long
            Dim samples = CLng(seconds * SampleRate)
            Do While total < samples
                Dim n = output.Read(block, 0, CInt(Math.Min(block.Length, samples - total)))
                If n <= 0 Then Exit Do
                For i = 0 To n - 1
                    Dim v As Double = block(i)
                    If Double.IsNaN(v) OrElse Double.IsInfinity(v) Then
                        nonFinite += 1
                    Else
                        peak = Math.Max(peak, Math.Abs(v))
                        sumSquares += v * v
                        sum += v
                    End If
                Next
                total += n
            Loop
            Dim finite = Math.Max(1L, total - nonFinite)
            Return {peak, Math.Sqrt(sumSquares / finite), nonFinite, Math.Abs(sum / finite)}
        End Using
    End Function

    ''' <summary>
    ''' The noise the antenna brings to the receiver: the band's floor (Gaussian), QRN crackles and
    ''' QRM, strong local stations keying beside the frequency. Everything it collects follows the
    ''' band's openness (QrmLevel); the bed gain sets the floor (unity: S1 in a 500 Hz passband),
    ''' the AF volume and the band AGC what is heard. Its meter reads the mean square of what it
    ''' collects in the receiver's passband, before the volume.
    ''' </summary>
    Private NotInheritable Class BandNoiseProvider
        Implements ISampleProvider

        ''' <summary>The floor's mean square in a 500 Hz passband at bed gain 1: the needle rests on S1.</summary>
        Friend Const FloorMeanSquare As Double = 0.0008
        Private Const ReferenceBandwidthHz As Integer = 500
        ''' <summary>The floor's sigma over the whole audio band that gives FloorMeanSquare in the passband.</summary>
        Private Shared ReadOnly FloorSigma As Double = Math.Sqrt(FloorMeanSquare / PassbandShare(ReferenceBandwidthHz))

        Private ReadOnly _owner As ClassContestBandAudio
        Private ReadOnly _scale As Double = 1.0
        Private _rnd As New Random()
        ''' <summary>The noise's AGC gain now: the hiss opens from silence when the run starts and
        ''' follows the band AGC's noise target.</summary>
        Private _agcGcur As Single
        Private _crackle As Double
        Private ReadOnly _qrm As New List(Of QrmEvent)()
        Private ReadOnly _lock As New Object()
        Private ReadOnly _meterI As New RxLowPass(ReferenceBandwidthHz, SampleRate)
        Private ReadOnly _meterQ As New RxLowPass(ReferenceBandwidthHz, SampleRate)
        Private _meterPhase As Double
        Private _meterSum As Double
        Private _meterCount As Long

        Public Property BedGain As Single = 1.0F
        Public Property Volume As Single = 1.0F
        Public Property BandwidthHz As Integer = ReferenceBandwidthHz
        Public Property CenterHz As Double = 600.0
        Public Property NoiseFloorEnabled As Boolean = True
        Public Property QrnEnabled As Boolean = True
        Public Property QrnScale As Single = 0.4F
        Public Property QrmEnabled As Boolean
        ''' <summary>The band's openness as an amplitude share (0..1): what the antenna collects scales with it.</summary>
        Public Property QrmLevel As Single = 1.0F

        ''' <summary>A noise of its own, not tied to a band (heard at its own volume, without AGC).</summary>
        Private Sub New()
        End Sub

        Public Sub New(owner As ClassContestBandAudio, heavy As Boolean)
            _owner = owner
            _scale = If(heavy, 2.0, 1.0)
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(SampleRate, 1) Implements ISampleProvider.WaveFormat

        ''' <summary>The share of white noise's power a passband of bandwidthHz around the centre takes
        ''' (as the meter measures it): four times its low-pass noise bandwidth over the sample rate.</summary>
        Private Shared Function PassbandShare(bandwidthHz As Integer) As Double
            Dim sum As Double = 0
            For f = 0 To SampleRate \ 2 - 1
                Dim g = RxLowPass.Gain(f + 0.5, bandwidthHz, SampleRate)
                sum += g * g
            Next
            Return 4.0 * sum / SampleRate
        End Function

        ''' <summary>The floor's mean square in the passband now (0 with NOISE off).</summary>
        Friend ReadOnly Property FloorPower As Double
            Get
                If Not NoiseFloorEnabled Then Return 0.0
                Dim a = _scale * BedGain * QrmLevel
                Return FloorMeanSquare * a * a
            End Get
        End Property

        Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
            Dim o = _owner
            If o IsNot Nothing Then
                BedGain = o._bedGain
                QrnScale = o._qrnScale
                QrnEnabled = o._qrnScale > 0
                QrmEnabled = o._qrmOn
                QrmLevel = o._qrmLevel
                Volume = o._masterVolume * If(o._receiverMuted, 0.1F, 1.0F)
                BandwidthHz = o._receiver.BandwidthHz
                CenterHz = o._receiver.CenterHz
            End If
            Dim floorSd = FloorSigma * _scale * BedGain
            Dim phaseStep = 2 * Math.PI * CenterHz / SampleRate
            Dim meterSum As Double = 0
            SyncLock _lock
                _meterI.SetBandwidth(BandwidthHz)
                _meterQ.SetBandwidth(BandwidthHz)
                For i = 0 To count - 1
                    ' Gaussian floor (Box-Muller), with QRN crackles now and then.
                    Dim u1 = 1.0 - _rnd.NextDouble(), u2 = _rnd.NextDouble()
                    Dim g = Math.Sqrt(-2.0 * Math.Log(u1)) * Math.Cos(2 * Math.PI * u2)
                    Dim x = If(NoiseFloorEnabled, g * floorSd, 0.0)
                    If QrnEnabled Then
                        If _rnd.NextDouble() < 0.0002 * QrnScale Then _crackle = 3.0 * QrnScale
                        x += _crackle * FloorSigma * _scale * (_rnd.NextDouble() * 2 - 1)
                        _crackle *= 0.995
                    End If
                    If QrmEnabled Then
                        ' Now and then a new strong local station starts keying beside the frequency.
                        If _qrm.Count < 3 AndAlso _rnd.NextDouble() < 1.0 / (8.0 * SampleRate) Then StartQrmEvent(1500.0F)
                        For k = _qrm.Count - 1 To 0 Step -1
                            x += _qrm(k).NextSample()
                            If _qrm(k).Done Then _qrm.RemoveAt(k)
                        Next
                    End If
                    x *= QrmLevel
                    ' The meter: the passband around the centre, mixed down and low-passed.
                    Dim mi = _meterI.Process(x * Math.Cos(_meterPhase))
                    Dim mq = _meterQ.Process(x * Math.Sin(_meterPhase))
                    meterSum += 2.0 * (mi * mi + mq * mq)
                    _meterPhase += phaseStep
                    If _meterPhase > 2 * Math.PI Then _meterPhase -= 2 * Math.PI
                    Dim gain As Double = 1.0
                    If o IsNot Nothing Then
                        o._bandAgc.AdvanceNoiseGain(_agcGcur)
                        gain = _agcGcur / o._bandAgc.Gmax
                    End If
                    buffer(offset + i) = CSng(x * Volume * gain)
                Next
                _meterSum += meterSum
                _meterCount += count
            End SyncLock
            Return count
        End Function

        ''' <summary>The mean square the meter read in the passband since the last reading.</summary>
        Private Function TakeMeterPower() As Double
            SyncLock _lock
                Dim power = If(_meterCount = 0, 0.0, _meterSum / _meterCount)
                _meterSum = 0
                _meterCount = 0
                Return power
            End SyncLock
        End Function

        ''' <summary>A strong local station starts keying within spreadHz of the passband centre.</summary>
        Private Sub StartQrmEvent(spreadHz As Single)
            SyncLock _lock
                Dim hz = CenterHz + (_rnd.NextDouble() * 2 - 1) * spreadHz
                _qrm.Add(New QrmEvent(Math.Max(50.0, hz), 0.05 + 0.25 * _rnd.NextDouble(),
                                      18 + _rnd.Next(18), CInt((3.0 + 5.0 * _rnd.NextDouble()) * SampleRate), _rnd))
            End SyncLock
        End Sub

        ''' <summary>The strength of the loudest QRM station on the waterfall (0 when none keys).</summary>
        Public Function QrmCarrier() As Double
            SyncLock _lock
                Dim loudest = 0.0
                For Each e In _qrm
                    loudest = Math.Max(loudest, e.Amplitude)
                Next
                Return loudest * QrmLevel
            End SyncLock
        End Function

        ''' <summary>Puts the gain straight at the AGC's target (at the silence of a band change).</summary>
        Public Sub Settle()
            _agcGcur = _owner._bandAgc.NoiseTargetGain
        End Sub
    End Class

    ''' <summary>One QRM station: a tone keyed in random dots and dashes at its speed, with soft
    ''' edges, for its time.</summary>
    Private NotInheritable Class QrmEvent
        Private Const EdgeSamples As Integer = 176
        Friend ReadOnly Amplitude As Double
        Private ReadOnly _step As Double
        Private ReadOnly _dot As Integer
        Private ReadOnly _rnd As Random
        Private _left As Integer
        Private _phase As Double
        Private _envelope As Double
        Private _keyed As Boolean
        Private _elementLeft As Integer

        Friend Sub New(hz As Double, amplitude As Double, wpm As Integer, lengthSamples As Integer, rnd As Random)
            Me.Amplitude = amplitude
            _step = 2 * Math.PI * hz / SampleRate
            _dot = CInt(1.2 / wpm * SampleRate)
            _left = lengthSamples
            _rnd = rnd
        End Sub

        Friend ReadOnly Property Done As Boolean
            Get
                Return _left <= 0
            End Get
        End Property

        Friend Function NextSample() As Double
            If _elementLeft <= 0 Then
                If _keyed Then
                    ' A gap: mostly between elements, now and then between letters or words.
                    Dim r = _rnd.NextDouble()
                    _elementLeft = _dot * If(r < 0.7, 1, If(r < 0.95, 3, 7))
                Else
                    _elementLeft = _dot * If(_rnd.NextDouble() < 0.5, 1, 3)
                End If
                _keyed = Not _keyed
            End If
            _elementLeft -= 1
            _left -= 1
            Dim target = If(_keyed AndAlso _left > EdgeSamples, 1.0, 0.0)
            _envelope += Math.Max(-1.0 / EdgeSamples, Math.Min(1.0 / EdgeSamples, target - _envelope))
            _phase += _step
            If _phase > 2 * Math.PI Then _phase -= 2 * Math.PI
            Return Amplitude * _envelope * Math.Sin(_phase)
        End Function
    End Class

#End Region

#Region "Station voices"

    Private NotInheritable Class StationVoice
        Implements ISampleProvider

        Friend Key As Object
        Friend StationHz As Long
        Friend Amplitude As Single
        Friend Stage As ISampleProvider
        ''' <summary>Rendered in the margin, outside the passband, when it started.</summary>
        Friend InMargin As Boolean
        Friend ReadOnly Ended As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        Friend Cut As Boolean
        Private ReadOnly _generator As ClassPileUpMorsePlayer.VoiceGenerator
        Private ReadOnly _owner As ClassContestBandAudio
        Private ReadOnly _totalMs As Double
        Private _buffer As Short() = New Short(0) {}
        Private _frames As Long
        Private ReadOnly _marks As List(Of (Long, Long))

        Public Sub New(owner As ClassContestBandAudio, generator As ClassPileUpMorsePlayer.VoiceGenerator, marks As List(Of (Long, Long)), totalMs As Double)
            _owner = owner
            _generator = generator
            _marks = marks
            _totalMs = totalMs
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(SampleRate, 1) Implements ISampleProvider.WaveFormat

        Friend ReadOnly Property RemainingMs As Integer
            Get
                Return CInt(Math.Max(0, _totalMs - _frames * 1000.0 / SampleRate))
            End Get
        End Property

        Friend ReadOnly Property IsKeyed As Boolean
            Get
                Dim f = Interlocked.Read(_frames)
                For Each m In _marks
                    If f >= m.Item1 AndAlso f < m.Item2 Then Return True
                Next
                Return False
            End Get
        End Property

        Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
            If Cut Then Return 0
            If _buffer.Length < count Then _buffer = New Short(count - 1) {}
            Dim n = _generator.Fill(_buffer, 0, count)
            Dim gain = If(_owner._receiverMuted, 0.05F, 1.0F) * _owner._masterVolume / 32767.0F
            For i = 0 To n - 1
                buffer(offset + i) = _buffer(i) * gain
            Next
            Interlocked.Add(_frames, n)
            ' The mixer drops an input after its first short read, so a short read is the end.
            If n < count Then Ended.TrySetResult(True)
            Return n
        End Function
    End Class

    Private Function Snapshot() As List(Of StationVoice)
        SyncLock _lock
            Return _voices.Values.ToList()
        End SyncLock
    End Function

    ''' <summary>Plays one over of a station (key: the station, the caller or a one-shot object) on
    ''' stationHz through the receiver; True when it played through, False when it was cut.</summary>
    Public Async Function PlayStationAsync(key As Object, text As String, wpm As Integer, pitchOffsetHz As Integer,
                                           amplitude As Double, fistVariationPercent As Double, qsbPercent As Double,
                                           flutterPercent As Double, dotDashRatio As Double, keyClickPercent As Double,
                                           chirpShiftHz As Double, humPercent As Double, keyEnvelopeMs As Double,
                                           stationHz As Long, onJoin As Action(Of Integer)) As Task(Of Boolean)
        ' After the run's end no voice starts until the next run starts its noise.
        If key Is Nothing OrElse String.IsNullOrWhiteSpace(text) OrElse _disposed OrElse _runEnding Then Return False
        ReleaseVoice(key)
        Dim offsetHz = If(stationHz > 0, CInt(Math.Max(-100000, Math.Min(100000, stationHz - VfoHz))), pitchOffsetHz)
        Dim pitch = _receiver.CenterHz + offsetHz
        Dim fade As PileUpFadeMemory = Nothing
        SyncLock _lock
            If Not _fades.TryGetValue(key, fade) Then
                fade = New PileUpFadeMemory()
                _fades(key) = fade
            End If
        End SyncLock
        Dim p As New ClassPileUpParameter With {
            .Wpm = Math.Max(5, wpm), .Frequency = Math.Max(50, pitch), .Amplitude = amplitude,
            .VariationPercent = fistVariationPercent, .Qsb2Percent = qsbPercent, .Flutter2Percent = flutterPercent,
            .DotDashRatio = If(dotDashRatio > 0, dotDashRatio, 3.0), .KeyClickPercent = keyClickPercent,
            .ChirpShiftHz = chirpShiftHz, .HumPercent = humPercent, .FadeMemory = fade, .RxFilterBandwidthHz = 0}
        Dim generator As New ClassPileUpMorsePlayer.VoiceGenerator(text, p, New Random(_rnd.Next()), MorseCode, CancellationToken.None, True)
        Dim marks = generator.Marks.Select(Function(m) (m.FirstFrame, m.EndFrame)).ToList()
        Dim totalMs = If(marks.Count = 0, 0.0, marks(marks.Count - 1).Item2 * 1000.0 / SampleRate) + generator.TailMs
        Dim voice As New StationVoice(Me, generator, marks, totalMs) With {
            .Key = key, .StationHz = stationHz, .Amplitude = CSng(amplitude)}
        Dim count As Integer
        SyncLock _lock
            If IsRenderableOffset(offsetHz, RitHz, RxBandwidthHz) AndAlso MayRender(offsetHz) Then
                voice.Stage = _receiver.CreateStage(voice, VfoHz, 0, p.Frequency)
                voice.InMargin = Not IsAudibleOffset(offsetHz, RitHz, RxBandwidthHz, _receiver.CenterHz)
                _soundingCount += 1
                If voice.InMargin Then _marginCount += 1
            End If
            _voices(key) = voice
            _sounding(key) = (offsetHz, CSng(amplitude), stationHz)
            _lastTailMs(key) = generator.TailMs
            count = _sounding.Count
        End SyncLock
        _bandAgc.SetSounding(key, If(IsAudible(stationHz), CSng(amplitude), 0F))
        RaiseEvent SoundingCountChanged(count)
        If voice.Stage IsNot Nothing AndAlso _pulled Then Output().AddVoice(voice.Stage)
        onJoin?.Invoke(0)
        Dim entered As Boolean
        SyncLock _lock
            entered = IsAudible(stationHz) AndAlso _inPassband.Add(key)
        End SyncLock
        If entered Then RaiseEvent VoiceEnteredPassband(key)
        ' Nobody pulls the mix (no sound card): the over still takes its time.
        If voice.Stage Is Nothing OrElse Not _pulled Then
            Dim unused = Task.Delay(CInt(totalMs)).ContinueWith(Sub(t) voice.Ended.TrySetResult(True))
        End If
        Await voice.Ended.Task
        generator.SaveFadeTo(fade)
        Dim whole = Not voice.Cut
        Finish(voice)
        Return whole
    End Function

    Private Sub Finish(voice As StationVoice)
        Dim count As Integer
        Dim removed As Boolean
        SyncLock _lock
            Dim current As StationVoice = Nothing
            If _voices.TryGetValue(voice.Key, current) AndAlso current Is voice Then
                Forget(voice)
                removed = True
            End If
            count = _sounding.Count
        End SyncLock
        If voice.Stage IsNot Nothing AndAlso _bandOut IsNot Nothing Then _bandOut.RemoveVoice(voice.Stage)
        If removed Then
            _bandAgc.ClearSounding(voice.Key)
            RaiseEvent SoundingCountChanged(count)
        End If
    End Sub

    ''' <summary>Cuts the voice of key, if it sounds.</summary>
    Public Sub ReleaseVoice(key As Object)
        If key Is Nothing Then Return
        Dim voice As StationVoice = Nothing
        SyncLock _lock
            If Not _voices.TryGetValue(key, voice) Then Return
        End SyncLock
        voice.Cut = True
        voice.Ended.TrySetResult(False)
        Finish(voice)
    End Sub

    ''' <summary>Cuts every station voice (the run ends); the AGC keeps its gain through the fade.</summary>
    Public Sub StopAllStations()
        _runEnding = True
        For Each v In Snapshot()
            v.Cut = True
            v.Ended.TrySetResult(False)
            SyncLock _lock
                Dim current As StationVoice = Nothing
                If _voices.TryGetValue(v.Key, current) AndAlso current Is v Then Forget(v)
            End SyncLock
            If v.Stage IsNot Nothing AndAlso _bandOut IsNot Nothing Then _bandOut.RemoveVoice(v.Stage)
        Next
        RaiseEvent SoundingCountChanged(0)
    End Sub

    Public Function IsRunEnding() As Boolean
        Return _runEnding
    End Function

    ''' <summary>How long the last over of key ran past its last element, in ms.</summary>
    Public Function LastOverTailMs(key As Object) As Double
        SyncLock _lock
            Dim ms As Double
            Return If(key IsNot Nothing AndAlso _lastTailMs.TryGetValue(key, ms), ms, 0.0)
        End SyncLock
    End Function

    ''' <summary>Every voice that sounds: its key, frequency and amplitude.</summary>
    Public Function SoundingVoices() As List(Of (Object, Long, Single))
        SyncLock _lock
            Return _sounding.Select(Function(v) (v.Key, v.Value.Item3, v.Value.Item2)).ToList()
        End SyncLock
    End Function

    ''' <summary>Takes a voice off the band's lists (under _lock), with its render slot.</summary>
    Private Sub Forget(voice As StationVoice)
        _voices.Remove(voice.Key)
        _sounding.Remove(voice.Key)
        _inPassband.Remove(voice.Key)
        If voice.Stage IsNot Nothing Then
            _soundingCount -= 1
            If voice.InMargin Then _marginCount -= 1
        End If
    End Sub

    ''' <summary>Whether the voice of key is keyed now; False when it does not sound here.</summary>
    Public Function TryVoiceKeyed(key As Object, ByRef keyed As Boolean) As Boolean
        Dim voice As StationVoice = Nothing
        SyncLock _lock
            If key Is Nothing OrElse Not _voices.TryGetValue(key, voice) Then Return False
        End SyncLock
        If Not _pulled Then Return False
        keyed = voice.IsKeyed
        Return True
    End Function

    ''' <summary>The S-meter: the loudest keyed voice in the passband, else the noise.</summary>
    Public Function TakeMeterAmplitude() As Single
        Dim peak As Single = 0
        For Each v In Snapshot()
            If IsAudible(v.StationHz) AndAlso (Not _pulled OrElse v.IsKeyed) Then peak = Math.Max(peak, v.Amplitude)
        Next
        Dim noise = _noise
        If noise IsNot Nothing Then peak = Math.Max(peak, CSng(NoiseMeterAmplitude(noise.FloorPower)))
        Return peak
    End Function

    ''' <summary>A band change: the output fades out, the old voices stop at silence, the new band's
    ''' noise is set and the receiver released (onReleased); then it fades in.</summary>
    Public Sub BeginBandChange(bedGainDb As Single?, qrnScale As Single?, onReleased As Action, qrmLevel As Single?)
        Dim atSilence As Action =
            Sub()
                For Each v In Snapshot()
                    ReleaseVoice(v.Key)
                Next
                If bedGainDb.HasValue Then _bedGain = bedGainDb.Value
                If qrnScale.HasValue Then _qrnScale = qrnScale.Value
                If qrmLevel.HasValue Then _qrmLevel = qrmLevel.Value
                If _qrmOn Then _qrmHz = VfoHz + _rnd.Next(-1500, 1500)
                onReleased?.Invoke()
                ' The new band fades in with the noise AGC already settled.
                _noise?.Settle()
            End Sub
        If _pulled Then Output().Crossfade(100, 200, atSilence) Else atSilence()
    End Sub

#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        StopAllStations()
        StopNoise()
        _bandOut?.Dispose()
    End Sub
End Class
End Namespace
