Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Namespace CW1
''' <summary>
''' A simulated caller microphone: a 20 ms paced pump that pulls audio from a re-pointable NAudio
''' <see cref="ISampleProvider"/>, resamples it to the 48 kHz transport, mixes an optional overlay
''' on top, converts float→s16 PCM and hands each 960-sample frame to the send callback.
'''
''' <para>The provider returned by the source callback may change at any time. A missing source or
''' EOF yields silence so the uplink keeps pacing across a source swap.</para>
''' </summary>
Friend NotInheritable Class ClassSimAudioSource
    Implements IDisposable

    Public Const FrameMs As Integer = 20
    Private Const SourceRate As Integer = 44100        ' source sample rate
    Private Const TransportRate As Integer = 48000     ' transport rate
    ''' <summary>
    ''' 48000 samples/s × 20 ms / 1000 = 960 samples per channel.
    ''' </summary>
    Private Const FrameSamples As Integer = 960        ' 20 ms @ 48 kHz

    Private ReadOnly _send As Action(Of Byte(), UInteger)
    Private ReadOnly _mixExtra As Action(Of Single(), Integer, Integer)
    Private ReadOnly _getChannels As Func(Of Integer)
    Private ReadOnly _log As Action(Of String)
    Private ReadOnly _resampler As WdlResamplingSampleProvider
    ''' <summary>
    ''' This buffer is reused every frame and is touched only by the pump thread.
    ''' </summary>
    Private ReadOnly _floats(FrameSamples - 1) As Single
    ''' <summary>
    ''' The size is 960 samples × channels × 2 bytes, which is 1920 bytes for mono and 3840 for
    ''' stereo.
    ''' </summary>
    Private _pcm As Byte() = Array.Empty(Of Byte)()          ' reused PCM output frame; sized to the transport width on first send
    Private _thread As Threading.Thread
    Private _running As Integer        ' 0/1, Interlocked
    Private _disposed As Boolean
    ' Pacing diagnostics: frames handed to the uplink, the worst lateness past the intended send
    ' time, and samples clamped to full scale.
    Private _framesSent As Long
    ''' <summary>
    ''' This is written only by the pump thread.
    ''' </summary>
    Private _maxLateMs As Double
    Private _clippedSamples As Long

    ' 1 ms timer resolution, so Sleep honours short waits instead of the coarse default tick.
    <System.Runtime.InteropServices.DllImport("winmm.dll", EntryPoint:="timeBeginPeriod")>
    Private Shared Function timeBeginPeriod(ByVal ms As UInteger) As UInteger
    End Function

    <System.Runtime.InteropServices.DllImport("winmm.dll", EntryPoint:="timeEndPeriod")>
    Private Shared Function timeEndPeriod(ByVal ms As UInteger) As UInteger
    End Function

    ''' <param name="getSource">Returns the current 44.1 kHz mono source; Nothing → silence.</param>
    ''' <param name="send">Receives each 20 ms s16 PCM frame + sample count (960), on the pump thread.</param>
    ''' <param name="getChannels">Returns the transport channel count (clamped to 1..2).</param>
    ''' <param name="mixExtra">Optional overlay mixed in before quantising. Runs on the pump thread.</param>
    Public Sub New(getSource As Func(Of ISampleProvider),
                   send As Action(Of Byte(), UInteger),
                   getChannels As Func(Of Integer),
                   log As Action(Of String),
                   Optional mixExtra As Action(Of Single(), Integer, Integer) = Nothing)
        _send = send
        _mixExtra = mixExtra
        _getChannels = getChannels
        _log = log
        ' One SwitchProvider wraps the source for the resampler's whole lifetime, so swapping the
        ' source does not reset the 44.1 to 48 kHz conversion.
        _resampler = New WdlResamplingSampleProvider(New SwitchProvider(getSource), TransportRate)
    End Sub

    ''' <summary>Is the pump thread running?</summary>
    Public ReadOnly Property IsRunning As Boolean
        Get
            Return Threading.Volatile.Read(_running) = 1
        End Get
    End Property

    ''' <summary>Frames handed to the uplink since this pump last started — 20 ms of audio each.</summary>
    Public ReadOnly Property FramesSent As Long
        Get
            Return Threading.Interlocked.Read(_framesSent)
        End Get
    End Property

    ''' <summary>Worst lateness (ms past the intended send time) the pacer has seen since this pump
    ''' last started.</summary>
    Public ReadOnly Property MaxLatenessMs As Double
        Get
            Return _maxLateMs
        End Get
    End Property

    ''' <summary>Samples clamped to full scale since this pump last started.</summary>
    Public ReadOnly Property ClippedSamples As Long
        Get
            Return Threading.Interlocked.Read(_clippedSamples)
        End Get
    End Property

    Public Sub Start()
        ' Only the caller that moves the flag from 0 to 1 starts a thread. A disposed pump never
        ' restarts.
        If Not _disposed AndAlso Threading.Interlocked.CompareExchange(_running, 1, 0) = 0 Then
            ' The counters are reset before the thread exists, so it starts from zero.
            _framesSent = 0 : _maxLateMs = 0 : _clippedSamples = 0
            _thread = New Threading.Thread(AddressOf Run) With {
                .IsBackground = True,
                .Name = "HostSimulatorAudio",
                .Priority = Threading.ThreadPriority.AboveNormal}
            _thread.Start()
            _log?.Invoke($"Audio pump started ({TransportRate} Hz, {FrameMs} ms frames).")
        End If
    End Sub

    Public Sub [Stop]()
        If Threading.Interlocked.Exchange(_running, 0) <> 0 Then
            Dim t = _thread : _thread = Nothing
            ' The wait is bounded at 500 ms. The loop exits at its next check of _running.
            Try : t?.Join(500) : Catch : End Try
            _log?.Invoke($"Audio pump stopped after {FramesSent} frames (worst lateness {_maxLateMs:F0} ms, {ClippedSamples} clamped samples).")
        End If
    End Sub

    ''' <summary>Drift-free pacing at a steady 50 frames/s: a 1 ms timer resolution (via winmm) lets
    ''' <c>Thread.Sleep</c> honour short waits; the final <c>Sleep(0)</c>s wait out the last fraction
    ''' to a wall-clock deadline, re-reading elapsed time every pass. More than 500 ms late, the lost
    ''' frames are skipped instead of sent in a burst.</summary>
    Private Sub Run()
        Dim timerRaised As Boolean = False
        ' timeBeginPeriod returns 0 on success, and only then does Finally make the matching
        ' timeEndPeriod call.
        Try : timerRaised = (timeBeginPeriod(1) = 0) : Catch : End Try
        Try
            Dim sw = Stopwatch.StartNew()
            Dim idx As Long = 0
            Do While Threading.Volatile.Read(_running) = 1
                ' Deadlines are measured from the start rather than from the last send, so timing
                ' error does not accumulate. For example, frame 50 is due at 1000 ms.
                Dim frameTargetMs As Double = idx * CDbl(FrameMs)
                Dim waitMs = frameTargetMs - sw.Elapsed.TotalMilliseconds
                ' This sleeps until about 1 ms before the deadline. A wait of 7.6 ms gives
                ' Sleep(6), and waits of 2 ms or less go straight to the spin.
                If waitMs > 2 Then Threading.Thread.Sleep(CInt(Math.Floor(waitMs - 1)))
                ' Checking _running here keeps Stop from waiting out the spin.
                Do While sw.Elapsed.TotalMilliseconds < frameTargetMs AndAlso Threading.Volatile.Read(_running) = 1
                    Threading.Thread.Sleep(0)  ' yield — re-read the clock each pass
                Loop
                Dim lateMs = sw.Elapsed.TotalMilliseconds - frameTargetMs
                If lateMs > _maxLateMs Then _maxLateMs = lateMs
                If lateMs > 500 Then
                    ' This jumps to the current slot. At 1230 ms elapsed, idx becomes 61 (due at
                    ' 1220 ms), and the frames in between are never sent.
                    idx = CLng(Math.Floor(sw.Elapsed.TotalMilliseconds / FrameMs))
                Else
                    SendOneFrame()
                    idx += 1
                End If
            Loop
        Catch ex As Exception
            _log?.Invoke("Audio pump stopped: " & ex.Message)
            Threading.Volatile.Write(_running, 0)
        Finally
            If timerRaised Then
                Try : timeEndPeriod(1) : Catch : End Try
            End If
        End Try
    End Sub

    Private Sub SendOneFrame()
        ' The resampler yields 960 samples @ 48 kHz per 20 ms frame.
        Dim got = _resampler.Read(_floats, 0, FrameSamples)
        ' A short read is zero-filled so the frame is always a full 960 samples.
        If got < FrameSamples Then Array.Clear(_floats, Math.Max(0, got), FrameSamples - Math.Max(0, got))
        If _mixExtra IsNot Nothing Then
            ' An exception from the overlay is dropped, and the frame goes out with whatever it
            ' left in the buffer.
            Try : _mixExtra(_floats, 0, FrameSamples) : Catch : End Try
        End If
        ' Quantise to the transport width: a stereo transport gets the mono frame duplicated
        ' into both channels.
        Dim outCh As Integer = 1
        ' The width is read every frame, so a channel change applies at the next frame. A failing
        ' callback falls back to mono.
        Try : outCh = Math.Max(1, Math.Min(2, _getChannels())) : Catch : End Try
        Dim byteCount = FrameSamples * outCh * 2
        If _pcm.Length <> byteCount Then ReDim _pcm(byteCount - 1)
        Dim clipped As Long = 0L
        Dim j As Integer = 0
        For i = 0 To FrameSamples - 1
            Dim f = _floats(i)
            If f > 1.0F Then
                f = 1.0F : clipped += 1
            ElseIf f < -1.0F Then
                f = -1.0F : clipped += 1
            End If
            ' After clamping, +1.0 maps to 32767 and -1.0 to -32767, so the cast cannot overflow.
            Dim s As Short = CShort(f * 32767.0F)
            Dim lo As Byte = CByte(s And 255)
            ' Samples are stored little-endian, low byte first. The And 255 mask keeps the
            ' sign-extended shift within Byte range.
            Dim hi As Byte = CByte((s >> 8) And 255)
            _pcm(j) = lo : _pcm(j + 1) = hi : j += 2
            If outCh = 2 Then _pcm(j) = lo : _pcm(j + 1) = hi : j += 2
        Next
        If clipped > 0 Then Threading.Interlocked.Add(_clippedSamples, clipped)
        ' The sample count is per channel, so it stays 960 for stereo. A failed send is dropped,
        ' but the frame still counts as sent.
        Try : _send(_pcm, FrameSamples) : Catch : End Try
        Threading.Interlocked.Increment(_framesSent)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _disposed Then
            _disposed = True
            ' _disposed is set before stopping, so Start cannot bring the pump back.
            [Stop]()
        End If
    End Sub

    ''' <summary>Re-reads the (re-pointable) source on every read, so the resampler's filter state
    ''' survives a source change; EOF/no-source yields silence. Reports a fixed 44.1 kHz mono
    ''' float WaveFormat.</summary>
    Private NotInheritable Class SwitchProvider
        Implements ISampleProvider
        Private ReadOnly _get As Func(Of ISampleProvider)
        ''' <summary>
        ''' A fixed 44.1 kHz mono format makes the resampler always convert from SourceRate,
        ''' whatever the current source reports.
        ''' </summary>
        Private ReadOnly _format As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(SourceRate, 1)
        Public Sub New(getSource As Func(Of ISampleProvider))
            _get = getSource
        End Sub
        Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
            Get
                Return _format
            End Get
        End Property
        Public Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
            Dim src As ISampleProvider = Nothing
            Try : src = _get() : Catch : End Try
            Dim got As Integer = 0
            If src IsNot Nothing Then
                ' A source that throws counts as zero samples read.
                Try : got = src.Read(buffer, offset, count) : Catch : got = 0 : End Try
            End If
            If got < count Then Array.Clear(buffer, offset + Math.Max(0, got), count - Math.Max(0, got))
            ' Reporting the full count every time means the resampler never sees EOF, so the pump
            ' keeps sending silence across gaps.
            Return count
        End Function
    End Class
End Class
End Namespace
