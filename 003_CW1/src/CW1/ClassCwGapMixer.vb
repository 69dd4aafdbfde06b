' Mixes the registered voices into a 44.1 kHz stereo float stream and adds a looping noise bed
' sized to the loudest session. Read renders each block plus 176 frames of look-ahead and carries
' that tail into the next call, so output trails rendering by 4 ms. Voice-drawn mark and signal
' flags give forward distances, and stored counters give backward ones. Together they silence the
' noise around marks and signals. Session and voice lists are guarded by one lock, while the audio
' path reuses its work arrays and a cached voice snapshot.
Imports System.Threading
Imports NAudio.Wave

Namespace CW1

''' <summary>
''' Owns the live CW output stage.  It mixes the registered voices into one stereo
''' stream and fills the gaps around their marks with shaped noise at the level of the
''' loudest session.
''' </summary>
Friend NotInheritable Class ClassCwGapMixer
    Implements ISampleProvider

    Friend Const SampleRate As Integer = 44100
    ''' <summary>
    ''' The ramp is 88 frames, which is 2 ms at 44.1 kHz.
    ''' </summary>
    Friend Const RampFrames As Integer = 88
    ''' <summary>
    ''' The look-ahead is 4 ms, twice the ramp, so a signal's wider fade zone fits in the window;
    ''' the 352-sample tail audio holds these frames in stereo.
    ''' </summary>
    Private Const Ahead As Integer = 176
    ''' <summary>
    ''' This amplitude is -84 dB full scale, and the noise level is a 0 to 1 volume times this.
    ''' </summary>
    Friend Shared ReadOnly Peak As Single = CSng(10 ^ -4.2)
    Private ReadOnly _sync As New Object
    Private ReadOnly _sessions As New Dictionary(Of Object, Single)
    Private ReadOnly _voices As New List(Of ClassCwMixerVoice)
    Private ReadOnly _noise As Single()
    Private _noisePosition As Integer
    Private _tailAudio As Single() = New Single(351) {}
    Private _tailMarks As Boolean() = New Boolean(Ahead - 1) {}
    Private _tailSignal As Boolean() = New Boolean(Ahead - 1) {}
    Private _tailLevels As Single() = New Single(Ahead - 1) {}
    Private _primed As Boolean
    ''' <summary>
    ''' Starting the counters at their far values means the first block does not fade as if a mark
    ''' had just ended.
    ''' </summary>
    Private _sinceMark As Integer = RampFrames
    Private _sinceSignal As Integer = Ahead
    Private _generatedFrames As Long
    Private _preparationEndFrame As Long
    Private _voiceSnapshot As ClassCwMixerVoice()
    Private _workAudio As Single() = [Array].Empty(Of Single)
    Private _workMarks As Boolean() = [Array].Empty(Of Boolean)
    Private _workSignal As Boolean() = [Array].Empty(Of Boolean)
    Private _workLevels As Single() = [Array].Empty(Of Single)
    Private _workNextMark As Integer() = [Array].Empty(Of Integer)
    Private _workNextSignal As Integer() = [Array].Empty(Of Integer)

    ''' <summary>
    ''' Provides the current playback cursor.
    ''' </summary>
    Friend Property PlayedFrames As Func(Of Long)

    Friend ReadOnly Property PreparationEndFrame As Long
        Get
            Return Interlocked.Read(_preparationEndFrame)
        End Get
    End Property

    Friend Sub New()
        Dim generator As New Random(73491)
        ' The buffer holds two seconds of noise. It is shifted to zero mean and then scaled so its
        ' largest magnitude is exactly 1.
        _noise = New Single(88199) {}
        Dim sum As Double
        For i As Integer = 0 To _noise.Length - 1
            _noise(i) = CSng(generator.NextDouble * 2 - 1)
            sum += _noise(i)
        Next
        sum /= _noise.Length
        Dim maximum As Double
        For i As Integer = 0 To _noise.Length - 1
            _noise(i) = CSng(_noise(i) - sum)
            maximum = Math.Max(maximum, Math.Abs(CDbl(_noise(i))))
        Next
        For i As Integer = 0 To _noise.Length - 1
            _noise(i) = CSng(_noise(i) / maximum)
        Next
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return WaveFormat.CreateIeeeFloatWaveFormat(SampleRate, 2)
        End Get
    End Property

    Friend ReadOnly Property SessionCount As Integer
        Get
            SyncLock _sync
                Return _sessions.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Adds or updates a channel.  Only the edge from silence to audible state opens a
    ''' preparation deadline; ordinary volume changes leave it alone.
    ''' </summary>
    Friend Sub SetSession(owner As Object, volume As Single)
        SyncLock _sync
            ' The preparation deadline moves only on a silent-to-audible edge, not when one
            ' audible session changes level.
            Dim wasSilent As Boolean = _sessions.Count = 0 OrElse _sessions.Values.Max = 0
            ' A non-finite volume counts as silent.
            _sessions(owner) = If(IsFinite(volume), Clamp(volume, 0, 1), 0)
            If wasSilent AndAlso _sessions.Values.Max > 0 Then
                ' The deadline is 6615 frames (150 ms) past what has been rendered so far. It is
                ' stored with Interlocked so the audio thread can read it without the lock.
                Interlocked.Exchange(_preparationEndFrame, Interlocked.Read(_generatedFrames) + 6615)
            End If
        End SyncLock
    End Sub

    Friend Sub RemoveSession(owner As Object)
        SyncLock _sync
            _sessions.Remove(owner)
        End SyncLock
    End Sub

    Friend Sub Add(voice As ClassCwMixerVoice)
        SyncLock _sync
            If Not _voices.Contains(voice) Then _voices.Add(voice)
            _voiceSnapshot = Nothing
        End SyncLock
    End Sub

    Friend Sub Remove(voice As ClassCwMixerVoice)
        SyncLock _sync
            _voices.Remove(voice)
            _voiceSnapshot = Nothing
        End SyncLock
    End Sub

    Friend Sub Fail(ex As Exception)
        Dim voices As ClassCwMixerVoice()
        SyncLock _sync
            ' The voices are copied under the lock and finished outside it, so the loop stays
            ' valid even if Finish changes the voice list.
            voices = _voices.ToArray
        End SyncLock
        For Each voice In voices
            voice.Finish(ex)
        Next
    End Sub

    Private Sub Render(audio As Single(), marks As Boolean(), signal As Boolean(), levels As Single(), offset As Integer, frames As Integer)
        ' The snapshot is rebuilt only after Add or Remove clears it, which keeps locking off the
        ' audio path otherwise.
        Dim voices As ClassCwMixerVoice() = _voiceSnapshot
        If voices Is Nothing Then
            SyncLock _sync
                voices = _voices.ToArray
                _voiceSnapshot = voices
            End SyncLock
        End If
        For Each voice In voices
            ' Voices receive the absolute frame at which this render starts. _generatedFrames
            ' counts rendered frames, including look-ahead, so it stays 176 ahead of output.
            voice.Mix(audio, marks, signal, levels, offset, frames, _generatedFrames)
        Next
        Interlocked.Add(_generatedFrames, frames)
    End Sub

    ''' <summary>
    ''' Renders one block plus a look-ahead that is carried into the next block, and
    ''' shapes the noise with a two millisecond linear ramp on each side of the marks.
    ''' </summary>
    Public Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        Dim frames = count \ 2
        If frames = 0 Then Return 0
        Dim total = frames + Ahead
        ' The arrays only grow. When they are reused, only the first total entries are cleared,
        ' because later entries are never read.
        If _workMarks.Length < total Then
            _workAudio = New Single(total * 2 - 1) {}
            _workMarks = New Boolean(total - 1) {}
            _workSignal = New Boolean(total - 1) {}
            _workLevels = New Single(total - 1) {}
            _workNextMark = New Integer(total) {}
            _workNextSignal = New Integer(total) {}
        Else
            [Array].Clear(_workAudio, 0, total * 2)
            [Array].Clear(_workMarks, 0, total)
            [Array].Clear(_workSignal, 0, total)
            [Array].Clear(_workLevels, 0, total)
        End If
        Dim audio = _workAudio, marks = _workMarks, signal = _workSignal, levels = _workLevels
        If _primed Then
            [Array].Copy(_tailAudio, audio, 352)
            [Array].Copy(_tailMarks, marks, Ahead)
            [Array].Copy(_tailSignal, signal, Ahead)
            [Array].Copy(_tailLevels, levels, Ahead)
            ' The previous block's look-ahead becomes frames 0 to 175, and new frames are rendered
            ' after it. The first call instead renders the whole window at once.
            Render(audio, marks, signal, levels, Ahead, frames)
        Else
            Render(audio, marks, signal, levels, 0, frames + Ahead)
            _primed = True
        End If
        Dim nextMark = _workNextMark, nextSignal = _workNextSignal
        ' Each entry holds the distance to the next flagged frame, capped at 176. The sentinel
        ' past the window treats unrendered frames as far away.
        nextMark(frames + Ahead) = Ahead : nextSignal(frames + Ahead) = Ahead
        For i = frames + Ahead - 1 To 0 Step -1
            nextMark(i) = If(marks(i), 0, Math.Min(Ahead, nextMark(i + 1) + 1))
            nextSignal(i) = If(signal(i), 0, Math.Min(Ahead, nextSignal(i + 1) + 1))
        Next
        Dim volume As Single = 0
        SyncLock _sync
            For Each value In _sessions.Values
                If value > volume Then volume = value
            Next
            volume *= Peak
        End SyncLock
        For i = 0 To frames - 1
            _sinceMark = If(marks(i), 0, Math.Min(Ahead, _sinceMark + 1))
            _sinceSignal = If(signal(i), 0, Math.Min(Ahead, _sinceSignal + 1))
            ' Marks fade the noise within 88 frames, and signals within 176 frames. For example, a
            ' signal 132 frames ahead with no mark nearby gives min(176, 132 - 88) / 88 = 0.5.
            Dim quiet = Clamp(Math.Min(Math.Min(_sinceMark, nextMark(i)),
                                            Math.Min(_sinceSignal, nextSignal(i)) - RampFrames) / CSng(RampFrames), 0, 1)
            ' A voice level can raise the floor above the loudest session's volume but never lower
            ' it. The same noise sample is added to both channels.
            Dim noise = _noise(_noisePosition) * Math.Max(volume, levels(i) * Peak) * quiet
            _noisePosition = (_noisePosition + 1) Mod _noise.Length
            buffer(offset + i * 2) = audio(i * 2) + noise
            buffer(offset + i * 2 + 1) = audio(i * 2 + 1) + noise
        Next
        ' The last 176 rendered frames are kept as the next call's look-ahead.
        [Array].Copy(audio, frames * 2, _tailAudio, 0, 352)
        [Array].Copy(marks, frames, _tailMarks, 0, Ahead)
        [Array].Copy(signal, frames, _tailSignal, 0, Ahead)
        [Array].Copy(levels, frames, _tailLevels, 0, Ahead)
        Return frames * 2
    End Function
End Class
End Namespace
