Imports System.IO
Imports System.Threading
Imports NAudio.CoreAudioApi
Imports NAudio.Wave

Namespace CW1
''' <summary>
'''    Manages playback of timing data by consuming tones from a jitter buffer
'''    and rendering them through audio playback devices.
''' </summary>
Public Class TimingPlaybackService
    Implements IDisposable

    ''' <summary>
    '''    Holds the audio resources associated with a specific sender.
    ''' </summary>
    Private Class SenderAudio
        Public Output As IWavePlayer
        Public Provider As ClassCwMarkedBuffer
    End Class

    ''' <summary>
    ''' Per-sender playback control. BufferEmptySinceUtc uses DateTime.MaxValue to mean that no
    ''' underrun is being timed.
    ''' </summary>
    Private Class UserPlaybackState
        Public IsPlaying As Boolean = False
        Public ToneHz As Integer = 600
        Public BufferEmptySinceUtc As DateTime = DateTime.MaxValue
    End Class

    ''' <summary>
    '''    Maintains per-sender playback control state.
    ''' </summary>
    Private _userStates As New Dictionary(Of String, UserPlaybackState)(StringComparer.Ordinal)

    ''' <summary>
    '''    The jitter buffer providing queued timing events.
    ''' </summary>
    Private _buffer As TimingJitterBuffer
    ''' <summary>
    '''    Cancellation token controlling the playback loop and audio generation.
    ''' </summary>
    Private _cts As CancellationTokenSource

    ''' <summary>
    ''' Read and written only while holding _waveLock.
    ''' </summary>
    Private ReadOnly _audio As New Dictionary(Of String, SenderAudio)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _safety As ClassChatSafety = ClassChatSafety.Current
    ''' <summary>
    '''    Factory invoked to create the audio output device for each sender.
    ''' </summary>
    Private ReadOnly _createOutput As Func(Of IWavePlayer)
    ''' <summary>
    '''    Synchronizes access to the audio output resources across threads.
    ''' </summary>
    Private ReadOnly _waveLock As New Object()


    Public Event PlaybackStarted(sender As String)
    Public Event PlaybackEnded(sender As String)

    ''' <summary>
    '''    Amount of buffered timing data, in milliseconds, needed before playback from a sender begins.
    ''' </summary>
    Private Const JitterStartThresholdMs As Double = 150.0

    ''' <summary>
    '''    Time to wait before checking a buffer thats empty again before we decide we need to stop playing the current sender.
    ''' </summary>
    Private Const BufferUnderrunGraceMs As Double = 2000.0

    ''' <summary>
    '''    Target depth of the playback audio buffer in milliseconds.
    '''    Kept above the jitter threshold to avoid playback dropouts.
    ''' </summary>
    Private Const TargetAudioBufferMs As Double = 300.0

    ''' <summary>
    '''    Maximum amount of timing data to fetch from the jitter buffer in one pass, in milliseconds.
    ''' </summary>
    Private Const FetchChunkMs As Long = 200

    ''' <summary>
    ''' Starts the playback loop right away and picks the output device itself.
    ''' </summary>
    Public Sub New(buffer As TimingJitterBuffer)
        Me.New(buffer, True, Nothing)
    End Sub

    ''' <summary>
    '''    Internal constructor allowing control over whether the playback loop starts and how audio output is created.
    ''' </summary>
    Friend Sub New(buffer As TimingJitterBuffer, startLoop As Boolean, createOutput As Func(Of IWavePlayer))
        _buffer = buffer
        _createOutput = createOutput
        _cts = New CancellationTokenSource()
        ' Blocks take effect as soon as they change; StopAll removes this handler.
        AddHandler _safety.BlocksChanged, AddressOf ApplyBlocks
        If startLoop Then
            Task.Run(Function() PlaybackLoop(), _cts.Token)
        End If
    End Sub

    ''' <summary>
    ''' The tone applies from the next rendered chunk, because each chunk reads ToneHz when it is
    ''' rendered. No range check is applied.
    ''' </summary>
    Public Sub SetUserTone(user As String, toneHz As Integer)
        SyncLock _userStates
            If Not _userStates.ContainsKey(user) Then
                _userStates(user) = New UserPlaybackState()
            End If
            _userStates(user).ToneHz = toneHz
        End SyncLock
    End Sub


    ''' <summary>
    ''' Checking and pushing under _waveLock keeps this atomic with ApplyBlocks, so data cannot be
    ''' queued between a block's reset and the audio release.
    ''' </summary>
    Public Sub Push(sender As String, timings As List(Of ClassTiming))
        SyncLock _waveLock
            If _cts.IsCancellationRequested OrElse _safety.IsBlocked(sender) Then
                Return
            End If
            _buffer.Push(sender, timings)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Drops queued data, audio and tone state for blocked senders, so an unblocked sender restarts
    ''' at the default 600 Hz.
    ''' </summary>
    Private Sub ApplyBlocks()
        SyncLock _waveLock
            For Each user In _buffer.GetSenders()
                If _safety.IsBlocked(user) Then
                    _buffer.Reset(user)
                End If
            Next
            ' ToList is required because DisposeSenderAudio removes keys while this enumerates.
            For Each blockedUser In _audio.Keys.Where(Function(user) _safety.IsBlocked(user)).ToList()
                DisposeSenderAudio(blockedUser)
            Next
        End SyncLock

        SyncLock _userStates
            For Each blockedUser In _userStates.Keys.Where(Function(user) _safety.IsBlocked(user)).ToList()
                _userStates.Remove(blockedUser)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Spans are in samples from the start of this chunk, the same units as the rendered audio, so
    ''' the buffer can mark where tones lie.
    ''' </summary>
    Private Sub RenderAndPush(sender As String, items As List(Of ClassTiming), toneHz As Integer)
        Dim wavBytes = TimingAudioRenderer.GenerateWavFromTimings(items, toneHz)
        Dim toneSpans As New List(Of CwToneSpan)()
        Dim offset As Long = 0
        For Each ri In TimingAudioRenderer.BuildRenderItems(items)
            If ri.IsTone Then
                toneSpans.Add(New CwToneSpan(offset, ri.Samples))
            End If
            offset += ri.Samples
        Next

        If wavBytes IsNot Nothing AndAlso wavBytes.Length > 0 Then
            SyncLock _waveLock
                ' Checked again because a stop or block can happen after the loop's own check.
                If _cts.IsCancellationRequested OrElse _safety.IsBlocked(sender) Then
                    Return
                End If
                ' Any decode or output error drops this chunk silently and the loop carries on.
                Try
                    Using ms As New MemoryStream(wavBytes)
                        Using reader As New WaveFileReader(ms)
                            If Not _audio.ContainsKey(sender) Then
                                InitializeAudio(sender, reader.WaveFormat)
                            End If
                            ' InitializeAudio swallows failures, so with no device this chunk is
                            ' dropped and the next chunk tries again.
                            If Not _audio.ContainsKey(sender) Then
                                Return
                            End If
                            Dim state = _audio(sender)

                            ' Trims to whole frames so no partial sample frame reaches the
                            ' provider, e.g. BlockAlign 4 with 1003 bytes gives 1000.
                            Dim frameBytes = CInt(reader.Length)
                            Dim block = reader.WaveFormat.BlockAlign
                            Dim extra = frameBytes Mod block
                            If extra > 0 Then
                                frameBytes -= extra
                            End If
                            If frameBytes > 0 Then
                                Dim audioBytes(frameBytes - 1) As Byte
                                Dim read = reader.Read(audioBytes, 0, frameBytes)
                                If read > 0 Then
                                    state.Provider.AddSamples(audioBytes, 0, read, toneSpans)
                                End If
                            End If
                        End Using
                    End Using
                Catch ex As Exception
                End Try
            End SyncLock
        End If
    End Sub



    ''' <summary>
    '''    Creates the audio output resources for a sender using the stored device and format.
    ''' </summary>
    Private Sub InitializeAudio(sender As String, format As WaveFormat)
        ' Create a new SenderAudio object to hold our audio stuff
        Dim ns As New SenderAudio
        ' On failure nothing is added to _audio, so a later chunk retries the setup.
        Try
            ' Create the marked buffer that supplies samples in the sender's format
            ns.Provider = New ClassCwMarkedBuffer(format)

            ' Create the output device, use the provided factory if not null
            If _createOutput IsNot Nothing Then
                ' A supplied factory replaces the whole device selection below.
                ns.Output = _createOutput()
            Else
                Dim mmDev As MMDevice = ClassPCAudioOutput.GetRenderDevice()
                ' Tries the Bluetooth keep-alive output first, then shared WASAPI on the device,
                ' then WaveOutEvent when no device was found.
                ns.Output = ClassBluetoothCwKeepAlive.TryCreateOutput(mmDev, -1, Nothing, False, 0, False, Nothing)
                If ns.Output Is Nothing AndAlso mmDev IsNot Nothing Then
                    ns.Output = New WasapiOut(mmDev, AudioClientShareMode.Shared, True, 100)
                ElseIf ns.Output Is Nothing Then
                    ns.Output = New WaveOutEvent With {.DesiredLatency = 100}
                End If
            End If
            ns.Output.Init(ns.Provider)
            ns.Output.Play()
            ' Stored only after Init and Play succeed.
            _audio(sender) = ns
        Catch ex As Exception
            ns.Output?.Dispose()

        End Try


    End Sub

    Private Sub DisposeAudio()
        SyncLock _waveLock
            For Each sender In _audio.Keys.ToList()
                DisposeSenderAudio(sender)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Caller must hold _waveLock, and the key must exist. The entry is removed first, so it is
    ''' gone even if Stop or Dispose throws.
    ''' </summary>
    Private Sub DisposeSenderAudio(sender As String)
        Dim ns = _audio(sender)
        _audio.Remove(sender)
        Try
            ns.Output.Stop()
        Catch ex As Exception

        Finally
            Try
                ns.Output.Dispose()
            Catch ex As Exception

            End Try
        End Try

    End Sub


    ''' <summary>
    '''    Stops playback, cancels the background loop, and releases audio resources.
    ''' </summary>
    Public Sub StopAll()
        ' Unsubscribing first stops a block change during shutdown from touching audio being
        ' released.
        RemoveHandler _safety.BlocksChanged, AddressOf ApplyBlocks
        _cts.Cancel()
        DisposeAudio()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopAll()
    End Sub

    Public Sub Enqueue(sender As String, timings As List(Of ClassTiming), toneHz As Integer)
        SetUserTone(sender, toneHz)
    End Sub


    ''' <summary>
    '''    Continuously consumes tones from the jitter buffer, initializes audio devices,
    '''    and pushes tone data to the audio output queue whilst managing precise buffer levels.
    ''' </summary>
    Private Async Function PlaybackLoop() As Task
        Do While Not _cts.Token.IsCancellationRequested
            Dim feedProgress As Boolean = False
            Dim faulted As Boolean = False
            Try
                Dim bufferDepthMs As Double = 0
                SyncLock _waveLock
                    If _audio.Count > 0 Then
                        ' The deepest sender decides. If any one holds more than 300 ms, every
                        ' sender waits.
                        bufferDepthMs = _audio.Values.Max(Function(audio) audio.Provider.BufferedDuration.TotalMilliseconds)
                    End If
                End SyncLock
                If bufferDepthMs > TargetAudioBufferMs Then
                    Await Task.Delay(20, _cts.Token)
                    Continue Do
                End If

                For Each sender In _buffer.GetSenders()
                    If _safety.IsBlocked(sender) Then
                        Continue For
                    End If
                    ' The jitter buffer counts microseconds; dividing by 1000 gives ms.
                    Dim bufferedMs = _buffer.GetBufferedDuration(sender) / 1000.0

                    Dim state As UserPlaybackState = Nothing
                    SyncLock _userStates
                        If Not _userStates.ContainsKey(sender) Then
                            _userStates(sender) = New UserPlaybackState()
                        End If
                        state = _userStates(sender)
                    End SyncLock

                    If Not state.IsPlaying Then
                        ' A queued tone starts playback early, so short sends are not held until
                        ' 150 ms builds up.
                        If bufferedMs >= JitterStartThresholdMs OrElse _buffer.HasTone(sender) Then
                            ' Playback begins on a tone. The duration is read again because
                            ' skipping shrinks it, and a queue of only pauses stays idle.
                            _buffer.SkipLeadingPauses(sender)
                            bufferedMs = _buffer.GetBufferedDuration(sender) / 1000.0
                            If bufferedMs > 0 Then
                                SyncLock _waveLock
                                    If _audio.ContainsKey(sender) Then
                                        ' Clears audio left over from the previous session.
                                        _audio(sender).Provider.ClearBuffer()
                                    End If
                                End SyncLock
                                state.IsPlaying = True
                                state.BufferEmptySinceUtc = DateTime.MaxValue
                                RaiseEvent PlaybackStarted(sender)
                            End If
                        End If
                    End If

                    If state.IsPlaying Then
                        Dim chunkItems As List(Of ClassTiming) = Nothing
                        If bufferedMs > 0 Then
                            ' 200 ms becomes 200,000 µs here.
                            chunkItems = _buffer.PopChunk(sender, FetchChunkMs * 1000)
                        End If
                        If chunkItems IsNot Nothing AndAlso chunkItems.Count > 0 Then
                            state.BufferEmptySinceUtc = DateTime.MaxValue
                            feedProgress = True
                            RenderAndPush(sender, chunkItems, state.ToneHz)
                        Else
                            ' The underrun clock starts once and resets whenever data arrives.
                            If state.BufferEmptySinceUtc = DateTime.MaxValue Then
                                state.BufferEmptySinceUtc = DateTime.UtcNow
                            End If
                            Dim underrunMs = (DateTime.UtcNow - state.BufferEmptySinceUtc).TotalMilliseconds
                            ' After 2 s with no data, the sender is fully reset. The next start
                            ' creates a fresh device.
                            If underrunMs > BufferUnderrunGraceMs Then
                                state.IsPlaying = False
                                state.BufferEmptySinceUtc = DateTime.MaxValue
                                _buffer.Reset(sender)
                                SyncLock _waveLock
                                    If _audio.ContainsKey(sender) Then
                                        DisposeSenderAudio(sender)
                                    End If
                                End SyncLock
                                ' Raised on the thread-pool loop thread, so UI handlers must
                                ' marshal.
                                RaiseEvent PlaybackEnded(sender)
                            End If
                        End If
                    End If
                Next
                ' Sleeps only when no sender got data, so refilling continues back to back while
                ' there is work.
                If Not feedProgress Then
                    Await Task.Delay(10, _cts.Token)
                End If
            Catch ex As TaskCanceledException

            Catch ex As Exception
                faulted = True
            End Try
            If faulted Then
                Try
                    ' Not tied to the token, so a stop can wait up to 100 ms here.
                    Await Task.Delay(100) ' avoid tight loop on error
                Catch
                End Try
            End If
        Loop
        ' Releases any devices still open when the loop exits.
        DisposeAudio()
    End Function


End Class
End Namespace
