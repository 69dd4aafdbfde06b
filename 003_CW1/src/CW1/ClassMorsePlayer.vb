Imports System.Threading
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Namespace CW1
''' <summary>
''' Plays Morse as a sine tone on the PC audio output: text at a speed with optional Farnsworth
''' spacing, a dot/dash pattern, a chat schedule or a prepared timing WAV. A dot lasts 1200 / WPM
''' ms, a dash three dots; elements of a character are one dot apart, characters three and words
''' seven, at the Farnsworth speed where one is given. One playback runs at a time: a new one
''' stops the one before.
''' </summary>
Public Class ClassMorsePlayer
    Friend Const SampleRate As Integer = 44100
    ''' <summary>Silence before the first mark of a text or pattern, so the output runs when the tone starts.</summary>
    Private Const LeadInMs As Integer = 50
    ''' <summary>Rise and fall of each mark, so the tone starts and stops without a click.</summary>
    Private Const RampMs As Double = 5.0
    Private Const DefaultPreparationMs As Integer = 150

    Private ReadOnly _sync As New Object()
    Private _output As IWavePlayer
    Private _source As ScheduleProvider

    Public Property Frequency As Double = 600
    Public Property Volume As Single = 0.5F
    ''' <summary>Plays BluetoothPreparationMs of faint noise before the CW and in its gaps, so a
    ''' Bluetooth headset is awake when the first mark starts.</summary>
    Public Property BluetoothPreview As Boolean
    Public Property BluetoothPreparationMs As Integer = DefaultPreparationMs
    ''' <summary>Makes the output for each playback; Nothing takes the PC audio output.</summary>
    Public Property PlaybackFactory As Func(Of IWavePlayer)

    ''' <summary>Position in the played CW (preparation left out), Nothing when idle.</summary>
    Public ReadOnly Property PlaybackTime As TimeSpan?
        Get
            Dim source = _source
            If source Is Nothing Then Return Nothing
            Return TimeSpan.FromSeconds(source.Position / CDbl(SampleRate))
        End Get
    End Property

    ''' <summary>Plays text at wpm; farnsworthWpm below wpm stretches the gaps (-1 or 0: off).</summary>
    Public Function PlayTextAsync(text As String, wpm As Integer, farnsworthWpm As Integer, prepareBluetooth As Boolean) As Task
        Dim marks As New List(Of CwToneSpan)
        Dim endMs = AddText(marks, text, wpm, farnsworthWpm, LeadInMs)
        Return PlayMarksAsync(marks, Frames(endMs), prepareBluetooth OrElse BluetoothPreview, BluetoothPreparationMs)
    End Function

    ''' <summary>Plays one pattern such as ".-.-." at wpm; with the Bluetooth preview the preparation takes the place of the lead-in.</summary>
    Public Function PlayPatternAsync(pattern As String, wpm As Integer) As Task
        Dim marks As New List(Of CwToneSpan)
        Dim endMs = AddPattern(marks, pattern, 1200.0 / wpm, If(BluetoothPreview, 0, LeadInMs))
        Return PlayMarksAsync(marks, Frames(endMs), BluetoothPreview, BluetoothPreparationMs)
    End Function

    ''' <summary>Plays a chat schedule exactly as long as its TotalMs: a tone for each signal element, silence for the others.</summary>
    Public Function PlayChatScheduleAsync(schedule As ClassMorseSymbolRenderer.TextMorseSchedule, isLocalMonitor As Boolean) As Task
        Dim marks As New List(Of CwToneSpan)
        Dim startMs As Double = 0
        For Each element In schedule.Elements
            If element.Timing.TimingType = 0 Then marks.Add(ToneSpan(startMs, element.AtMs))
            startMs = element.AtMs
        Next
        Return PlayMarksAsync(marks, Frames(schedule.TotalMs), BluetoothPreview, BluetoothPreparationMs)
    End Function

    ''' <summary>Plays a prepared 16-bit WAV whose marks are given in samples.</summary>
    Friend Async Function PlayTimingPreviewAsync(wav As Byte(), marks As List(Of CwToneSpan)) As Task
        Dim pcm As Byte()
        Using reader As New WaveFileReader(New IO.MemoryStream(wav))
            pcm = New Byte(CInt(reader.Length) - 1) {}
            reader.Read(pcm, 0, pcm.Length)
        End Using
        Dim samples(pcm.Length \ 2 - 1) As Short
        System.Buffer.BlockCopy(pcm, 0, samples, 0, samples.Length * 2)
        Await PlayAsync(samples, marks, BluetoothPreview, BluetoothPreparationMs)
    End Function

    Public Sub StopPlayback()
        Dim output As IWavePlayer
        SyncLock _sync
            output = _output
        End SyncLock
        output?.Stop()
    End Sub

    ''' <summary>How long PlayTextAsync (or PlayPatternAsync, for a pattern) plays the text.</summary>
    Public Shared Function EstimatePlaybackDurationMs(text As String, wpm As Integer, farnsworthWpm As Integer,
                                                      prepareBluetooth As Boolean, isPattern As Boolean,
                                                      includeLeadIn As Boolean, bluetoothPreview As Boolean) As Integer
        Dim marks As New List(Of CwToneSpan)
        Dim leadIn = If(includeLeadIn AndAlso Not (isPattern AndAlso bluetoothPreview), LeadInMs, 0)
        Dim endMs = If(isPattern, AddPattern(marks, text, 1200.0 / wpm, leadIn), AddText(marks, text, wpm, farnsworthWpm, leadIn))
        Return CInt(Math.Ceiling(endMs)) + If(prepareBluetooth OrElse bluetoothPreview, DefaultPreparationMs, 0)
    End Function

    ''' <summary>How long the box keys the text at wpm, without lead-in or Farnsworth spacing.</summary>
    Public Shared Function EstimateBoxPlaybackDurationMs(text As String, wpm As Integer) As Integer
        Return CInt(Math.Ceiling(AddText(New List(Of CwToneSpan), text, wpm, -1, 0)))
    End Function

    ''' <summary>Adds the marks of text from startMs on and returns where its last mark ends.</summary>
    Private Shared Function AddText(marks As List(Of CwToneSpan), text As String, wpm As Integer, farnsworthWpm As Integer, startMs As Double) As Double
        Dim dotMs = 1200.0 / wpm
        Dim spaceDotMs = If(farnsworthWpm > 0 AndAlso farnsworthWpm < wpm, 1200.0 / farnsworthWpm, dotMs)
        Dim t = startMs, endMs = startMs, gapDots = 0
        For Each ch In If(text, "")
            If Char.IsWhiteSpace(ch) Then
                If endMs > startMs Then gapDots = 7
                Continue For
            End If
            Dim pattern = ClassCwMorseCode.PatternForChar(ch.ToString())
            If pattern = "" Then Continue For
            If endMs > startMs Then t = endMs + Math.Max(gapDots, 3) * spaceDotMs
            endMs = AddPattern(marks, pattern, dotMs, t)
            gapDots = 0
        Next
        ' A trailing space keeps its word space, so the next text follows a word apart.
        Return endMs + gapDots * spaceDotMs
    End Function

    Private Shared Function AddPattern(marks As List(Of CwToneSpan), pattern As String, dotMs As Double, startMs As Double) As Double
        Dim t = startMs
        For i = 0 To pattern.Length - 1
            If i > 0 Then t += dotMs
            Dim length = If(pattern(i) = "-"c, 3 * dotMs, dotMs)
            marks.Add(ToneSpan(t, t + length))
            t += length
        Next
        Return t
    End Function

    Private Shared Function Frames(ms As Double) As Long
        Return CLng(Math.Round(ms * SampleRate / 1000.0))
    End Function

    Private Shared Function ToneSpan(fromMs As Double, toMs As Double) As CwToneSpan
        Return New CwToneSpan(Frames(fromMs), Frames(toMs) - Frames(fromMs))
    End Function

    Private Function PlayMarksAsync(marks As List(Of CwToneSpan), totalFrames As Long, prepare As Boolean, preparationMs As Integer) As Task
        Dim samples(CInt(totalFrames) - 1) As Short
        Dim omega = 2 * Math.PI * Frequency / SampleRate
        Dim rampFrames = CInt(SampleRate * RampMs / 1000)
        For Each mark In marks
            Dim length = CInt(mark.EndFrame - mark.FirstFrame)
            Dim ramp = Math.Min(rampFrames, length \ 2)
            For k = 0 To length - 1
                Dim edge = Math.Min(k, length - 1 - k)
                Dim envelope = If(edge < ramp, 0.5 - 0.5 * Math.Cos(Math.PI * edge / ramp), 1.0)
                samples(CInt(mark.FirstFrame) + k) = CShort(32767 * Clamp(Volume, 0, 1) * envelope * Math.Sin(omega * k))
            Next
        Next
        Return PlayAsync(samples, marks, prepare, preparationMs)
    End Function

    ''' <summary>Plays the samples; a preparation puts faint noise before them and into their gaps (ClassCwFiniteGapProvider).</summary>
    Private Async Function PlayAsync(samples As Short(), marks As List(Of CwToneSpan), prepare As Boolean, preparationMs As Integer) As Task
        Dim source As New ScheduleProvider(samples)
        Dim provider = If(prepare, New ClassCwFiniteGapProvider(source, marks, Function() Volume, preparationMs, True), source.ToSampleProvider())
        Dim stopped As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim output As IWavePlayer = If(PlaybackFactory IsNot Nothing, PlaybackFactory.Invoke(), CreateDeviceOutput())
        Dim previous As IWavePlayer
        SyncLock _sync
            previous = _output
            _output = output
            _source = source
        End SyncLock
        previous?.Stop()
        AddHandler output.PlaybackStopped, Sub(s, e)
                                               If e.Exception IsNot Nothing Then stopped.TrySetException(e.Exception) Else stopped.TrySetResult(True)
                                           End Sub
        Try
            output.Init(New SampleToWaveProvider(provider))
            output.Play()
            Await stopped.Task
        Finally
            SyncLock _sync
                If _output Is output Then
                    _output = Nothing
                    _source = Nothing
                End If
            End SyncLock
            output.Dispose()
        End Try
    End Function

    ''' <summary>The chosen PC output; the WinMM wave-out where there is no Core Audio device.</summary>
    Friend Shared Function CreateDeviceOutput() As IWavePlayer
        Dim device = ClassPCAudioOutput.GetRenderDevice()
        If device IsNot Nothing Then Return New WasapiOut(device, AudioClientShareMode.Shared, True, 100)
        Return New WaveOutEvent With {.DesiredLatency = 100}
    End Function

    ''' <summary>Mono 16-bit samples, with the count of frames read so far.</summary>
    Private NotInheritable Class ScheduleProvider
        Implements IWaveProvider
        Private ReadOnly _samples As Short()
        Private _position As Long

        Friend Sub New(samples As Short())
            _samples = samples
        End Sub

        Friend ReadOnly Property Position As Long
            Get
                Return Interlocked.Read(_position)
            End Get
        End Property

        Public ReadOnly Property WaveFormat As New WaveFormat(SampleRate, 16, 1) Implements IWaveProvider.WaveFormat

        Public Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
            Dim position = CInt(Interlocked.Read(_position))
            Dim n = Math.Max(0, Math.Min(count \ 2, _samples.Length - position))
            System.Buffer.BlockCopy(_samples, position * 2, buffer, offset, n * 2)
            Interlocked.Add(_position, n)
            Return n * 2
        End Function
    End Class
End Class
End Namespace
