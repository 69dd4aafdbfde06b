Imports System.Threading
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Namespace CW1

''' <summary>
''' One CW playback on a shared ClassCwGapMixer, used like an output device. It adds its source
''' (resampled to 44.1 kHz stereo) to the mix and tells the mixer where its marks are, so the gap
''' noise keeps off them: from the mark spans it is given, else from the source's own activity
''' (ICwSampleActivity), else, with signal gating, wherever it sounds. A preparation of preNoiseMs
''' (or, with prepareSession, the mixer's session preparation) comes before the source; a bounded
''' voice fills its preparation and gaps with noise at its own level up to its last mark. It stops
''' once the device has played its last frame.
''' </summary>
Friend NotInheritable Class ClassCwMixerVoice
    Implements IWavePlayer

    Private ReadOnly _sync As New Object
    Private ReadOnly _mixer As ClassCwGapMixer
    Private ReadOnly _marks As List(Of CwToneSpan)
    Private ReadOnly _signalGating As Boolean
    Private ReadOnly _preFrames As Integer
    Private ReadOnly _release As Action
    Private ReadOnly _prepareSession As Boolean
    Private ReadOnly _boundedVolume As Func(Of Single)
    Private ReadOnly _lastMarkEnd As Long
    Private _activity As ICwSampleActivity
    Private _source As ISampleProvider
    Private _state As PlaybackState = PlaybackState.Stopped
    Private _released As Integer
    ''' <summary>Timeline frames where the voice starts, where its source starts and where it ended (-1: not yet).</summary>
    Private _startFrame As Long = -1
    Private _sourceStart As Long
    Private _endFrame As Long = -1
    Private _sourceFrames As Long
    Private _markIndex As Integer
    Private _read As Single() = [Array].Empty(Of Single)
    Private _readActivity As Boolean() = [Array].Empty(Of Boolean)

    Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs) Implements IWavePlayer.PlaybackStopped
    Public Property Volume As Single = 1.0F Implements IWavePlayer.Volume

    Friend Sub New(mixer As ClassCwGapMixer, marks As List(Of CwToneSpan), signalGating As Boolean, preNoiseMs As Integer,
                   release As Action, prepareSession As Boolean, boundedVolume As Func(Of Single))
        _mixer = mixer
        _marks = marks
        _signalGating = signalGating
        _preFrames = CInt(Clamp(preNoiseMs, 0, 1000) * 44.1)
        _release = release
        _prepareSession = prepareSession
        _boundedVolume = boundedVolume
        _lastMarkEnd = If(marks Is Nothing OrElse marks.Count = 0, Long.MaxValue, marks.Max(Function(m) m.EndFrame))
    End Sub

    Public ReadOnly Property PlaybackState As PlaybackState Implements IWavePlayer.PlaybackState
        Get
            Return _state
        End Get
    End Property

    Public ReadOnly Property OutputWaveFormat As WaveFormat Implements IWavePlayer.OutputWaveFormat
        Get
            Return _mixer.WaveFormat
        End Get
    End Property

    Public Sub Init(waveProvider As IWaveProvider) Implements IWavePlayer.Init
        _activity = If(_marks Is Nothing, TryCast(waveProvider, ICwSampleActivity), Nothing)
        Dim samples = waveProvider.ToSampleProvider()
        If samples.WaveFormat.SampleRate <> ClassCwGapMixer.SampleRate Then
            samples = New WdlResamplingSampleProvider(samples, ClassCwGapMixer.SampleRate)
        End If
        If samples.WaveFormat.Channels = 1 Then samples = New MonoToStereoSampleProvider(samples)
        _source = samples
    End Sub

    Public Sub Play() Implements IWavePlayer.Play
        If _source Is Nothing Then Throw New InvalidOperationException("Init must be called before Play.")
        SyncLock _sync
            If _startFrame = -2 Then Return
            _state = PlaybackState.Playing
        End SyncLock
        _mixer.Add(Me)
    End Sub

    Public Sub Pause() Implements IWavePlayer.Pause
        SyncLock _sync
            If _state = PlaybackState.Playing Then _state = PlaybackState.Paused
        End SyncLock
    End Sub

    Public Sub [Stop]() Implements IWavePlayer.Stop
        Finish(Nothing)
    End Sub

    ''' <summary>Ends the voice, with the error of a failed output or Nothing.</summary>
    Friend Sub Finish(ex As Exception)
        SyncLock _sync
            If _state = PlaybackState.Stopped AndAlso _startFrame = -2 Then Return
            _state = PlaybackState.Stopped
            _startFrame = -2
        End SyncLock
        _mixer.Remove(Me)
        If Interlocked.Exchange(_released, 1) = 0 Then _release?.Invoke()
        RaiseEvent PlaybackStopped(Me, New StoppedEventArgs(ex))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Finish(Nothing)
    End Sub

    ''' <summary>
    ''' Adds the voice to the mixer's block: frames from offset, the first of them at timelineFrame.
    ''' </summary>
    Friend Sub Mix(audio As Single(), marks As Boolean(), signal As Boolean(), levels As Single(),
                   offset As Integer, frames As Integer, timelineFrame As Long)
        SyncLock _sync
            If _state <> PlaybackState.Playing OrElse _endFrame >= 0 Then Return
            If _startFrame = -1 Then
                _startFrame = If(_prepareSession, Math.Max(timelineFrame, _mixer.PreparationEndFrame), timelineFrame)
                _sourceStart = _startFrame + _preFrames
            End If
            Dim level = If(_boundedVolume Is Nothing, 0F, Clamp(_boundedVolume(), 0F, 1.0F))
            ' The voice's preparation, before its source starts.
            For i = CInt(Math.Max(0, _startFrame - timelineFrame)) To CInt(Math.Min(frames, _sourceStart - timelineFrame)) - 1
                levels(offset + i) = Math.Max(levels(offset + i), level)
            Next
            Dim first = CInt(Math.Max(0, _sourceStart - timelineFrame))
            Dim wanted = frames - first
            If wanted <= 0 Then Return
            If _read.Length < wanted * 2 Then
                _read = New Single(wanted * 2 - 1) {}
                _readActivity = New Boolean(wanted - 1) {}
            End If
            Dim read = _source.Read(_read, 0, wanted * 2) \ 2
            _activity?.CopyActivity(_readActivity, read)
            For j = 0 To read - 1
                Dim p = offset + first + j
                Dim left = _read(j * 2) * Volume, right = _read(j * 2 + 1) * Volume
                audio(p * 2) += left
                audio(p * 2 + 1) += right
                Dim sourceFrame = _sourceFrames + j
                If _marks IsNot Nothing Then
                    While _markIndex < _marks.Count AndAlso _marks(_markIndex).EndFrame <= sourceFrame
                        _markIndex += 1
                    End While
                    If _markIndex < _marks.Count AndAlso _marks(_markIndex).FirstFrame <= sourceFrame Then marks(p) = True
                ElseIf _activity IsNot Nothing AndAlso _readActivity(j) Then
                    marks(p) = True
                End If
                If _signalGating AndAlso (left <> 0 OrElse right <> 0) Then signal(p) = True
                If sourceFrame < _lastMarkEnd Then levels(p) = Math.Max(levels(p), level)
            Next
            _sourceFrames += read
            If read < wanted Then
                _endFrame = timelineFrame + first + read
                Task.Run(AddressOf CompleteWhenPlayedAsync)
            End If
        End SyncLock
    End Sub

    ''' <summary>Waits until the device clock has passed the last frame, then ends the voice.</summary>
    Private Async Function CompleteWhenPlayedAsync() As Task
        Dim played = _mixer.PlayedFrames
        Try
            While played IsNot Nothing AndAlso _state <> PlaybackState.Stopped AndAlso played() < _endFrame
                Await Task.Delay(5).ConfigureAwait(False)
            End While
            Finish(Nothing)
        Catch ex As Exception
            Finish(ex)
        End Try
    End Function
End Class
End Namespace
