' Low-pass filters demodulated audio arriving at any rate, linearly resamples it to 12 kHz, and
' writes each 60-second chunk as a 16-bit mono WAV on a background task. Append, Flush,
' PendingSamples and Dispose share the chunk list and filter state under one lock, and files are
' written outside it. The first instance created in the process also starts a one-time retention
' sweep. Dispose writes any tail of at least two seconds, then marks the object disposed so later
' Append calls are ignored.
Imports System.IO
Imports NAudio.Wave

Namespace CW1
''' <summary>
''' Records every live-decoder channel to disk as short 12 kHz mono WAV chunks
''' (capture_yyyyMMdd_HHmmss_fff.wav). Reuses ClassAudioDecoderLog's log
''' directory and debug retention. 12 kHz is above the ~5 kHz top of an SSB
''' passband, so band-limiting attenuates only content already outside the
''' audio filter. Samples are low-pass filtered before resampling to the
''' target rate.
''' </summary>
Public NotInheritable Class ClassAudioDecoderCapture
    Implements IDisposable

    Public Const TargetSampleRate As Integer = 12000
    Public Const ChunkSeconds As Integer = 60
    Private Const MinFlushSeconds As Double = 2.0
    Private Const LowPassCutoffHz As Double = 5000.0
    Private Const LowPassTaps As Integer = 63
    Private Const CapturePattern As String = "capture_*.wav"
    ''' <summary>
    ''' Process-wide flag shared by all instances, so the retention sweep starts at most once.
    ''' </summary>
    Private Shared _cleanupDone As Integer = 0

#Region "Enable / location"

    ' Capture is always enabled; retention caps disk use.
    Public Shared ReadOnly Property IsEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Shared ReadOnly Property CaptureDirectory As String
        Get
            Return ClassAudioDecoderLog.GetLogDirectory()
        End Get
    End Property

#End Region

    Private ReadOnly _sync As New Object()
    Private ReadOnly _onChunkWritten As Action(Of String, Double)
    ''' <summary>
    ''' Preallocated for one full chunk: 12000 × 60 = 720,000 samples.
    ''' </summary>
    Private ReadOnly _chunk As New List(Of Single)(CW1.ClassAudioDecoderCapture.TargetSampleRate * CW1.ClassAudioDecoderCapture.ChunkSeconds)
    Private _chunkStartUtc As Date = Date.MinValue
    Private _inputRate As Integer = 0
    Private _taps() As Double = Nothing
    Private _history() As Double = Nothing
    Private _historyPos As Integer = 0
    ''' <summary>
    ''' _step is input samples per output sample, _phase is the next output position between the
    ''' previous and current filtered sample, and _lastFiltered is that previous sample.
    ''' </summary>
    Private _step As Double = 1.0
    Private _phase As Double = 0.0
    Private _lastFiltered As Double = 0.0
    Private _disposed As Boolean = False

    Public Sub New(Optional onChunkWritten As Action(Of String, Double) = Nothing)
        _onChunkWritten = onChunkWritten
        ' Exchange returns the old value, so only the first constructor to run sees 0.
        If System.Threading.Interlocked.Exchange(_cleanupDone, 1) = 0 Then
            Task.Run(AddressOf EnforceRetention)
        End If
    End Sub

    ''' <summary>Feeds demodulated float samples at the given rate; call once per message.</summary>
    Public Sub Append(samples() As Single, count As Integer, sampleRate As Integer)
        If samples Is Nothing OrElse count <= 0 OrElse sampleRate <= 0 Then Exit Sub

        Dim full() As Single = Nothing
        Dim fullStartUtc As Date = Nothing
        SyncLock _sync
            If _disposed Then Exit Sub
            ' A rate change rebuilds the filter and clears its history, so samples already in the
            ' chunk stay but filtering restarts from silence.
            If sampleRate <> _inputRate Then ConfigureResampler(sampleRate)
            If _chunk.Count = 0 Then _chunkStartUtc = Date.UtcNow
            For i As Integer = 0 To count - 1
                PushInput(samples(i))
            Next
            ' Checked only after the whole message, so a chunk can run slightly past 720,000
            ' samples and keeps all of them.
            If _chunk.Count >= CW1.ClassAudioDecoderCapture.TargetSampleRate * CW1.ClassAudioDecoderCapture.ChunkSeconds Then
                full = _chunk.ToArray()
                fullStartUtc = _chunkStartUtc
                _chunk.Clear()
            End If
        End SyncLock

        ' The full chunk is written off the lock and off the caller's thread.
        If full IsNot Nothing Then Task.Run(Sub() WriteChunk(full, fullStartUtc))
    End Sub

    Public Sub Flush()
        Dim tail() As Single = Nothing
        Dim tailStartUtc As Date = Nothing
        SyncLock _sync
            ' Needs at least 12000 × 2 = 24,000 samples, and shorter tails are discarded because
            ' the chunk is cleared either way.
            If _chunk.Count >= CW1.ClassAudioDecoderCapture.TargetSampleRate * CW1.ClassAudioDecoderCapture.MinFlushSeconds Then
                tail = _chunk.ToArray()
                tailStartUtc = _chunkStartUtc
            End If
            _chunk.Clear()
        End SyncLock
        ' Written synchronously, unlike Append, so Dispose returns after the file exists.
        If tail IsNot Nothing Then WriteChunk(tail, tailStartUtc)
    End Sub

    ''' <summary>Waveform-preview snapshot of pending (un-flushed) samples.</summary>
    Friend Function PendingSamples() As Single()
        SyncLock _sync
            Return _chunk.ToArray()
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Flush()
        SyncLock _sync
            _disposed = True
        End SyncLock
    End Sub

#Region "Filter / resample"

    Private Sub ConfigureResampler(sampleRate As Integer)
        _inputRate = sampleRate
        _step = sampleRate / CW1.ClassAudioDecoderCapture.TargetSampleRate
        ReDim _taps(CW1.ClassAudioDecoderCapture.LowPassTaps - 1)

        ' Cutoff is a fraction of the input rate. At 48 kHz, min(5000, 0.45 × 12000 = 5400) /
        ' 48000 ≈ 0.104. At 8 kHz, min(5000, 3600) / 8000 = 0.45.
        Dim cutoff As Double = Math.Min(CW1.ClassAudioDecoderCapture.LowPassCutoffHz, 0.45 * Math.Min(sampleRate, CW1.ClassAudioDecoderCapture.TargetSampleRate)) / sampleRate
        Const centre As Integer = (CW1.ClassAudioDecoderCapture.LowPassTaps - 1) \ 2
        Dim sum As Double = 0.0
        For i As Integer = 0 To CW1.ClassAudioDecoderCapture.LowPassTaps - 1
            Dim x As Integer = i - centre
            ' The x = 0 case is the limit of sin(2πfx)/(πx), which avoids dividing by zero.
            Dim sinc As Double = If(x = 0, 2.0 * cutoff, Math.Sin(2.0 * Math.PI * cutoff * x) / (Math.PI * x))
            ' Hamming window across the 63 taps.
            Dim window As Double = 0.54 - 0.46 * Math.Cos(2.0 * Math.PI * i / (CW1.ClassAudioDecoderCapture.LowPassTaps - 1))
            _taps(i) = sinc * window
            sum += _taps(i)
        Next
        ' Dividing by the sum gives the filter unity gain at DC, so level is preserved.
        For i As Integer = 0 To CW1.ClassAudioDecoderCapture.LowPassTaps - 1
            _taps(i) /= sum
        Next

        ReDim _history(CW1.ClassAudioDecoderCapture.LowPassTaps - 1)
        _historyPos = 0
        _phase = 0.0
        _lastFiltered = 0.0
    End Sub

    Private Sub PushInput(x As Single)
        ' Circular buffer. After the increment, _historyPos points at the oldest sample, so the
        ' loop runs from oldest to newest.
        _history(_historyPos) = x
        _historyPos = (_historyPos + 1) Mod CW1.ClassAudioDecoderCapture.LowPassTaps

        Dim filtered As Double = 0.0
        Dim idx As Integer = _historyPos
        For k As Integer = 0 To CW1.ClassAudioDecoderCapture.LowPassTaps - 1
            filtered += _taps(k) * _history(idx)
            idx += 1
            If idx = CW1.ClassAudioDecoderCapture.LowPassTaps Then idx = 0
        Next

        ' Emits an output at each _phase from 0 to 1 between the last and current filtered value.
        ' With step 4 (48 kHz), the phase goes 0 (emit) → 3 → 2 → 1 (emit), giving one output per
        ' four inputs. A step below 1 emits several outputs per input.
        While _phase <= 1.0
            Dim interp As Double = _lastFiltered + (filtered - _lastFiltered) * _phase
            _chunk.Add(CSng(interp))
            _phase += _step
        End While
        _phase -= 1.0
        _lastFiltered = filtered
    End Sub

    Private Sub WriteChunk(samples() As Single, startUtc As Date)
        ' Any failure ends silently, which skips the callback and the retention update.
        Try
            Dim dir As String = CaptureDirectory
            Directory.CreateDirectory(dir)
            Dim filePath As String = Nothing
            Using writer As New WaveFileWriter(CreateChunkFile(dir, $"{startUtc:yyyyMMdd_HHmmss_fff}", filePath), New WaveFormat(CW1.ClassAudioDecoderCapture.TargetSampleRate, 16, 1))
                ' Samples are clamped to [-1, 1] before the 16-bit conversion.
                Dim clipped(samples.Length - 1) As Single
                For i As Integer = 0 To samples.Length - 1
                    clipped(i) = Math.Max(-1.0F, Math.Min(1.0F, samples(i)))
                Next
                writer.WriteSamples(clipped, 0, clipped.Length)
            End Using
            ' Duration is samples / 12000, so 720,000 samples give 60 s.
            Dim durationSeconds As Double = samples.Length / CW1.ClassAudioDecoderCapture.TargetSampleRate
            _onChunkWritten?.Invoke(filePath, durationSeconds)
            ClassDebugRecordingRetention.RecordingWritten(dir, CW1.ClassAudioDecoderCapture.CapturePattern, {filePath})
        Catch ex As Exception
        End Try
    End Sub

    ' Creates the chunk file exclusively; a name already taken gets a numeric suffix.
    Private Shared Function CreateChunkFile(dir As String, stamp As String, ByRef filePath As String) As FileStream
        Dim n As Integer = 0
        Do
            filePath = Path.Combine(dir, If(n = 0, $"capture_{stamp}.wav", $"capture_{stamp}_{n}.wav"))
            Try
                ' CreateNew fails if the name exists, and only that case retries with _1, _2 and
                ' so on. Other errors propagate to WriteChunk.
                Return New FileStream(filePath, FileMode.CreateNew, FileAccess.ReadWrite, FileShare.Read)
            Catch ex As IOException When File.Exists(filePath)
                n += 1
            End Try
        Loop
    End Function

    ''' <summary>
    ''' The pattern restricts the sweep to capture files inside the shared log directory.
    ''' </summary>
    Public Shared Sub EnforceRetention()
        ClassDebugRecordingRetention.Enforce(CW1.ClassAudioDecoderCapture.CaptureDirectory, CW1.ClassAudioDecoderCapture.CapturePattern)
    End Sub

#End Region

End Class
End Namespace
