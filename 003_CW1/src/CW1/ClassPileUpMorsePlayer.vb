Imports System.Threading
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Namespace CW1
''' <summary>
''' Plays one pile-up station: its text keyed with the station's fist and heard with the path
''' effects of its ClassPileUpParameter (fading, QSB, flutter, chirp, clicks, hum, noise) through
''' the receiver filter. One over at a time; a copy of the station before its over starts calls
''' the over off.
''' </summary>
Public Class ClassPileUpMorsePlayer
    Friend Const SampleRate As Integer = 44100
    Private Const PreparationMs As Integer = 150

    ''' <summary>The code of each character the stations send (read by the voices).</summary>
    Private ReadOnly MorseCode As Dictionary(Of Char, String) =
        "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789/?=.,+-".ToDictionary(Function(c) c, Function(c) ClassCwMorseCode.PatternForChar(c.ToString()))
    Private ReadOnly _sync As New Object
    Private _random As New Random()
    Private _output As IWavePlayer
    Private _voice As VoiceSource

    Public Property PlaybackFactory As Func(Of IWavePlayer)
    ''' <summary>Puts 150 ms of faint noise before each over, so a Bluetooth headset is awake when it starts.</summary>
    Public Property BluetoothPreview As Boolean
    ''' <summary>The receiver the station is heard through; it filters the voice in place of the voice's own filter.</summary>
    Public Property LiveReceiver As ClassContestReceiver
    ''' <summary>The band's AGC: the station's over counts as sounding while it plays.</summary>
    Public Property BandAgc As BandAgcController

    ''' <summary>Makes the station's random effects repeat from run to run.</summary>
    Public Sub SeedRandomForTest(seed As Integer)
        _random = New Random(seed)
    End Sub

    ''' <summary>Whether the station's key is down at the point its over is played; down when no over streams.</summary>
    Public Function IsKeyDown() As Boolean
        Dim voice = _voice
        Return voice Is Nothing OrElse voice.IsKeyDown()
    End Function

    ''' <summary>
    ''' Waits waitMs before a transmission. Returns False when the station was copied (copied
    ''' completed) before or during the wait, True when it may transmit.
    ''' </summary>
    Public Shared Async Function WaitBeforeTransmissionAsync(waitMs As Integer, copied As Task, ct As CancellationToken) As Task(Of Boolean)
        ct.ThrowIfCancellationRequested()
        If copied IsNot Nothing AndAlso copied.IsCompleted Then Return False
        If waitMs > 0 Then
            Dim delay = Task.Delay(waitMs, ct)
            If copied IsNot Nothing Then Await Task.WhenAny(delay, copied).ConfigureAwait(False) Else Await Task.WhenAny(delay).ConfigureAwait(False)
            ct.ThrowIfCancellationRequested()
        End If
        Return copied Is Nothing OrElse Not copied.IsCompleted
    End Function

    ''' <summary>
    ''' Plays text after the parameter's wait; a copy during the wait calls it off, a copy during
    ''' the over lets it finish. Cancelling stops it.
    ''' </summary>
    Public Async Function PlayTextAsync(text As String, parameter As ClassPileUpParameter, copied As Task, ct As CancellationToken) As Task
        Try
            If Not Await WaitBeforeTransmissionAsync(parameter.WaitTimeMs, copied, ct) Then Return
        Catch ex As OperationCanceledException
            Return
        End Try
        Dim generator As New VoiceGenerator(text, parameter, New Random(_random.Next()), MorseCode, ct, LiveReceiver IsNot Nothing)
        Dim voice As New VoiceSource(generator)
        Dim samples As ISampleProvider = voice.ToSampleProvider()
        If LiveReceiver IsNot Nothing Then samples = LiveReceiver.CreateStage(samples, renderPitchHz:=parameter.Frequency)
        If BluetoothPreview Then samples = New ClassCwFiniteGapProvider(If(LiveReceiver Is Nothing, CType(voice, IWaveProvider), New SampleToWaveProvider16(samples)), generator.Marks, Function() CSng(parameter.Amplitude), PreparationMs, False)
        Dim stopped As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim output As IWavePlayer = If(PlaybackFactory IsNot Nothing, PlaybackFactory.Invoke(), CreateDeviceOutput())
        ' The band's shared output plays each over on a voice of its own and stays open for the next.
        Dim bandOutput = TryCast(output, ClassArenaBandOutput)
        If bandOutput IsNot Nothing Then output = bandOutput.CreatePlayer()
        SyncLock _sync
            _output = output
            _voice = voice
        End SyncLock
        AddHandler output.PlaybackStopped, Sub(s, e) stopped.TrySetResult(True)
        BandAgc?.SetSounding(voice, CSng(parameter.Amplitude))
        Try
            Using ct.Register(Sub() output.Stop())
                output.Init(If(LiveReceiver Is Nothing AndAlso Not BluetoothPreview, CType(voice, IWaveProvider), New SampleToWaveProvider(samples)))
                output.Play()
                Await stopped.Task
            End Using
        Finally
            BandAgc?.ClearSounding(voice)
            SyncLock _sync
                If _output Is output Then
                    _output = Nothing
                    _voice = Nothing
                End If
            End SyncLock
            output.Dispose()
        End Try
    End Function

    Public Sub StopPlayback()
        Dim output As IWavePlayer
        SyncLock _sync
            output = _output
        End SyncLock
        output?.Stop()
    End Sub

    ''' <summary>The PC output; the WinMM wave-out where there is no Core Audio device.</summary>
    Private Shared Function CreateDeviceOutput() As IWavePlayer
        Dim device = ClassPCAudioOutput.GetRenderDevice()
        If device IsNot Nothing Then Return New WasapiOut(device, AudioClientShareMode.Shared, True, 100)
        Return New WaveOutEvent With {.DesiredLatency = 100}
    End Function

    ''' <summary>A voice as a 16-bit mono stream, with the frames read so far.</summary>
    Private NotInheritable Class VoiceSource
        Implements IWaveProvider
        Private ReadOnly _generator As VoiceGenerator
        Private _samples As Short() = Array.Empty(Of Short)()
        Private _position As Long

        Friend Sub New(generator As VoiceGenerator)
            _generator = generator
        End Sub

        Public ReadOnly Property WaveFormat As New WaveFormat(SampleRate, 16, 1) Implements IWaveProvider.WaveFormat

        Friend Function IsKeyDown() As Boolean
            Dim position = Interlocked.Read(_position)
            Return _generator.Marks.Any(Function(m) m.FirstFrame <= position AndAlso position < m.EndFrame)
        End Function

        Public Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
            If _samples.Length < count \ 2 Then _samples = New Short(count \ 2 - 1) {}
            Dim n = _generator.Fill(_samples, 0, count \ 2)
            System.Buffer.BlockCopy(_samples, 0, buffer, offset, n * 2)
            Interlocked.Add(_position, n)
            Return n * 2
        End Function
    End Class

    ''' <summary>The fade state of a voice: the slow QSB and the fast flutter as turning phasors.</summary>
    Private NotInheritable Class FadeEffects
        Public Qsb2Re, Qsb2Im, Qsb2RateHz As Double
        Public FlutterRe, FlutterIm, FlutterRateHz As Double
    End Class

    ''' <summary>
    ''' Renders one over of a station as 16-bit samples at 44.1 kHz. A dot lasts 1200 / WPM ms, a
    ''' dash DotDashRatio dots; elements of a character are one dot apart, characters three dots
    ''' and each space seven. After the last element come a character gap and a 50 ms pad.
    ''' </summary>
    Public NotInheritable Class VoiceGenerator
        Private Const PadMs As Double = 50
        Private ReadOnly _p As ClassPileUpParameter
        Private ReadOnly _rnd As Random
        Private ReadOnly _ct As CancellationToken
        Private ReadOnly _fx As New FadeEffects()
        Private ReadOnly _totalFrames As Long
        Private ReadOnly _rampFrames As Integer
        Private ReadOnly _chirpFrames As Double
        Private ReadOnly _fadingPhase As Double
        Private ReadOnly _lpI, _lpQ As RxLowPass
        Private _position As Long
        Private _markIndex As Integer
        Private _phase As Double

        ''' <summary>The key-down spans of the over, in frames.</summary>
        Friend ReadOnly Property Marks As New List(Of CwToneSpan)
        ''' <summary>How long the over runs past its last element, in ms.</summary>
        Public ReadOnly Property TailMs As Double

        ''' <summary>receiverFilters: the receiver filters the voice, so it leaves out its own RX filter.</summary>
        Public Sub New(text As String, parameter As ClassPileUpParameter, rnd As Random, morseCode As Dictionary(Of Char, String),
                       ct As CancellationToken, receiverFilters As Boolean)
            _p = parameter
            _rnd = rnd
            _ct = ct
            Dim dotFrames = 1.2 / Math.Max(1, parameter.Wpm) * SampleRate
            Dim variation = Math.Max(0, parameter.VariationPercent) / 100.0
            Dim vary = Function(frames As Double) frames * Math.Max(0.3, 1 + variation * (rnd.NextDouble() * 2 - 1))
            Dim t As Double = 0, lastEnd As Double = 0, spaces = 0
            For Each c In If(text, "").ToUpperInvariant()
                Dim pattern As String = Nothing
                If c = " "c Then
                    If Marks.Count > 0 Then spaces += 1
                    Continue For
                End If
                If Not morseCode.TryGetValue(c, pattern) OrElse String.IsNullOrEmpty(pattern) Then Continue For
                If Marks.Count > 0 Then t = lastEnd + vary(If(spaces > 0, 7 * spaces, 3) * dotFrames)
                spaces = 0
                For i = 0 To pattern.Length - 1
                    If i > 0 Then t += vary(dotFrames)
                    Dim length = vary(If(pattern(i) = "-"c, parameter.DotDashRatio, 1.0) * dotFrames)
                    Marks.Add(New CwToneSpan(CLng(t), CLng(t + length) - CLng(t)))
                    t += length
                    lastEnd = t
                Next
            Next
            Dim tailFrames = 3 * dotFrames + PadMs * SampleRate / 1000
            _totalFrames = CLng(lastEnd + tailFrames)
            TailMs = (_totalFrames - If(Marks.Count = 0, 0, Marks(Marks.Count - 1).EndFrame)) * 1000.0 / SampleRate
            ' Key clicks: the 5 ms edges get shorter as the clicks get harder.
            _rampFrames = Math.Max(8, CInt(SampleRate * 0.005 * (1 - Math.Min(100, Math.Max(0, parameter.KeyClickPercent)) / 100.0)))
            _chirpFrames = Math.Max(1, parameter.ChirpDurationPercent / 100.0 * dotFrames)
            _fadingPhase = rnd.NextDouble() * 2 * Math.PI
            If Not receiverFilters AndAlso parameter.RxFilterBandwidthHz > 0 Then
                _lpI = New RxLowPass(parameter.RxFilterBandwidthHz, SampleRate)
                _lpQ = New RxLowPass(parameter.RxFilterBandwidthHz, SampleRate)
            End If
            StartFades(parameter.FadeMemory)
        End Sub

        ''' <summary>Starts the QSB and flutter where the station's last over left them, else at random.</summary>
        Private Sub StartFades(memory As PileUpFadeMemory)
            Dim elapsed = If(memory Is Nothing OrElse memory.SavedUtc = Date.MinValue, 0.0, (DateTime.UtcNow - memory.SavedUtc).TotalSeconds)
            If _p.Qsb2Percent > 0 Then
                If memory IsNot Nothing AndAlso memory.HasQsb Then
                    _fx.Qsb2RateHz = memory.QsbRateHz
                    Turn(memory.QsbRe, memory.QsbIm, 2 * Math.PI * _fx.Qsb2RateHz * elapsed, _fx.Qsb2Re, _fx.Qsb2Im)
                Else
                    _fx.Qsb2RateHz = 0.1 + 0.6 * _rnd.NextDouble()
                    Turn(1, 0, 2 * Math.PI * _rnd.NextDouble(), _fx.Qsb2Re, _fx.Qsb2Im)
                End If
            End If
            If _p.Flutter2Percent > 0 Then
                If memory IsNot Nothing AndAlso memory.HasFlutter Then
                    _fx.FlutterRateHz = memory.FlutterRateHz
                    Turn(memory.FlutterRe, memory.FlutterIm, 2 * Math.PI * _fx.FlutterRateHz * elapsed, _fx.FlutterRe, _fx.FlutterIm)
                Else
                    _fx.FlutterRateHz = 8 + 7 * _rnd.NextDouble()
                    Turn(1, 0, 2 * Math.PI * _rnd.NextDouble(), _fx.FlutterRe, _fx.FlutterIm)
                End If
            End If
        End Sub

        Private Shared Sub Turn(re As Double, im As Double, angle As Double, ByRef newRe As Double, ByRef newIm As Double)
            newRe = re * Math.Cos(angle) - im * Math.Sin(angle)
            newIm = re * Math.Sin(angle) + im * Math.Cos(angle)
        End Sub

        ''' <summary>The present gain of the QSB and flutter (1: no fade).</summary>
        Public ReadOnly Property FadeGain As Double
            Get
                Return (1 - _p.Qsb2Percent / 100.0 * (0.5 - 0.5 * _fx.Qsb2Re)) * (1 - _p.Flutter2Percent / 100.0 * (0.5 - 0.5 * _fx.FlutterRe))
            End Get
        End Property

        ''' <summary>Keeps the fade state for the station's next over.</summary>
        Public Sub SaveFadeTo(memory As PileUpFadeMemory)
            memory.QsbRe = _fx.Qsb2Re
            memory.QsbIm = _fx.Qsb2Im
            memory.QsbRateHz = _fx.Qsb2RateHz
            memory.FlutterRe = _fx.FlutterRe
            memory.FlutterIm = _fx.FlutterIm
            memory.FlutterRateHz = _fx.FlutterRateHz
            memory.SavedUtc = DateTime.UtcNow
        End Sub

        ''' <summary>
        ''' Renders the next count samples at offset (buffer Nothing: a voice that is not heard runs
        ''' on); returns how many there were, 0 at the end of the over or when it is cancelled.
        ''' </summary>
        Public Function Fill(buffer As Short(), offset As Integer, count As Integer) As Integer
            If _ct.IsCancellationRequested Then Return 0
            Dim n = CInt(Math.Min(count, Math.Max(0, _totalFrames - _position)))
            Dim p = _p
            Dim qsbStep = 2 * Math.PI * _fx.Qsb2RateHz / SampleRate, flutterStep = 2 * Math.PI * _fx.FlutterRateHz / SampleRate
            Dim hum = Math.Max(0, p.HumPercent) / 100.0, noise = Math.Max(0, p.AddNoisePercent) / 100.0
            Dim fadingRate = If(p.FadingFrequencyHz > 0, p.FadingFrequencyHz, If(p.FadeDuration > 0, 1 / p.FadeDuration, 0))
            For i = 0 To n - 1
                Dim t = _position / CDbl(SampleRate)
                While _markIndex < Marks.Count AndAlso Marks(_markIndex).EndFrame <= _position
                    _markIndex += 1
                End While
                Dim envelope = 0.0, sinceKeyDown = 0.0
                If _markIndex < Marks.Count AndAlso Marks(_markIndex).FirstFrame <= _position Then
                    Dim mark = Marks(_markIndex)
                    sinceKeyDown = _position - mark.FirstFrame
                    Dim edge = Math.Min(sinceKeyDown, mark.EndFrame - 1 - _position)
                    Dim ramp = Math.Min(_rampFrames, (mark.EndFrame - mark.FirstFrame) \ 2)
                    envelope = If(edge < ramp, 0.5 - 0.5 * Math.Cos(Math.PI * (edge + 0.5) / ramp), 1.0)
                End If
                ' The chirp pulls the tone off by ChirpShiftHz at key-down and lets it settle.
                Dim frequency = p.Frequency + If(envelope > 0, p.ChirpShiftHz * Math.Max(0, 1 - sinceKeyDown / _chirpFrames), 0)
                _phase = (_phase + 2 * Math.PI * frequency / SampleRate) Mod (2 * Math.PI)
                ' A rectified supply hums at twice the mains frequency (100 Hz on 50 Hz mains).
                Dim humWave = Math.Sin(2 * Math.PI * 2 * p.HumMainsHz * t)
                Dim tone = Math.Sin(_phase) * envelope * If(p.HumAsModulation, 1 - 2 * hum * (1 - humWave), 1.0)
                Dim x = p.Amplitude * (tone + If(p.HumAsModulation, 0, hum * humWave))
                If p.FadingPercent > 0 Then x *= 1 - p.FadingPercent / 100.0 * (0.5 - 0.5 * Math.Cos(2 * Math.PI * fadingRate * t + _fadingPhase))
                x *= FadeGain
                If noise > 0 Then x += p.Amplitude * noise * (_rnd.NextDouble() * 2 - 1)
                If _lpI IsNot Nothing Then
                    ' The receiver's CW filter: to the tone's baseband, low-passed, and back.
                    Dim c = Math.Cos(2 * Math.PI * p.Frequency * t), s = Math.Sin(2 * Math.PI * p.Frequency * t)
                    x = 2 * (_lpI.Process(x * c) * c + _lpQ.Process(x * s) * s)
                End If
                If buffer IsNot Nothing Then buffer(offset + i) = CShort(Math.Max(-32767, Math.Min(32767, x * 32767)))
                Turn(_fx.Qsb2Re, _fx.Qsb2Im, qsbStep, _fx.Qsb2Re, _fx.Qsb2Im)
                Turn(_fx.FlutterRe, _fx.FlutterIm, flutterStep, _fx.FlutterRe, _fx.FlutterIm)
                _position += 1
            Next
            Return n
        End Function
    End Class
End Class
End Namespace
