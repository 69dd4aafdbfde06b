' Shares one continuously playing audio output per device among keep-alive instances and
' short-lived mixer voices. A keep-alive registers a mixer session on the endpoint for its device
' through StartOnDevice and removes it on Stop. TryCreateOutput hands out voices that each hold a
' reference on the endpoint. An endpoint is unregistered and disposed once it has neither sessions
' nor voice references. The registry and every instance's _endpoint are read and written only
' under RegistryLock; an endpoint whose output stops on its own is marked faulted and replaced on
' its next use.
Imports NAudio.CoreAudioApi
Imports NAudio.Wave

Namespace CW1
Public NotInheritable Class ClassBluetoothCwKeepAlive
    Implements IDisposable
    Public Const PreparationMs As Integer = 150
    Private ReadOnly _name As String
    Private _endpoint As ClassCwAudioEndpoint
    Private Shared ReadOnly RegistryLock As New Object()
    ''' <summary>
    ''' Shared by all instances and keyed case-insensitively by the MMDevice ID or by "waveout:"
    ''' plus the legacy device number; at most one endpoint per key is registered at a time.
    ''' </summary>
    Private Shared ReadOnly Endpoints As New Dictionary(Of String, ClassCwAudioEndpoint)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(name As String)
        _name = name
    End Sub

    Public Sub Start(volume As Single)
        StartOnDevice(volume, ClassPCAudioOutput.GetRenderDevice(), -1)
    End Sub
    ''' <summary>
    ''' A faulted endpoint, or one for a different device, is released first; an endpoint that is
    ''' still valid only gets its volume updated. Creation errors are swallowed and leave _endpoint
    ''' Nothing, so a later call tries again.
    ''' </summary>
    Friend Sub StartOnDevice(volume As Single, device As MMDevice, legacyDevice As Integer)
        SyncLock RegistryLock
            Dim key = EndpointKey(device, legacyDevice)
            If _endpoint IsNot Nothing AndAlso (_endpoint.Faulted OrElse Not String.Equals(_endpoint.Key, key, StringComparison.OrdinalIgnoreCase)) Then
                ReleaseLocked()
            End If
            If _endpoint IsNot Nothing Then
                _endpoint.Mixer.SetSession(Me, volume)
                Return
            End If

            Dim endpoint As ClassCwAudioEndpoint = Nothing
            Try
                ' A faulted entry is overwritten here, while voices still holding the old instance
                ' keep it until they release it.
                If Not Endpoints.TryGetValue(key, endpoint) OrElse endpoint.Faulted Then
                    endpoint = New ClassCwAudioEndpoint(key, device, legacyDevice)
                    Endpoints(key) = endpoint
                End If
                endpoint.Mixer.SetSession(Me, volume)
                _endpoint = endpoint
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub
    Public Sub SetVolume(volume As Single)
        SyncLock RegistryLock
            Dim endpoint = _endpoint
            If endpoint Is Nothing Then Return
            endpoint.Mixer.SetSession(Me, volume)
        End SyncLock
    End Sub
    Public Sub [Stop]()
        SyncLock RegistryLock
            ReleaseLocked()
        End SyncLock
    End Sub
    ''' <summary>
    ''' Callers must hold RegistryLock.
    ''' </summary>
    Private Sub ReleaseLocked()
        Dim endpoint = _endpoint
        _endpoint = Nothing
        If endpoint IsNot Nothing Then
            endpoint.Mixer.RemoveSession(Me)
            RetireLocked(endpoint)
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    Private Shared Function EndpointKey(device As MMDevice, legacyDevice As Integer) As String
        ' For example, no MMDevice with legacy device 2 gives the key "waveout:2".
        Return If(device Is Nothing, "waveout:" & legacyDevice.ToString(), device.ID)
    End Function

    ''' <summary>
    ''' Without boundedVolume, this returns Nothing unless a healthy endpoint exists that has at
    ''' least one keep-alive session, so such a voice only joins an output that is already kept
    ''' open. With boundedVolume, it may create the endpoint. Each voice adds one reference, and its
    ''' release callback gives that reference back.
    ''' </summary>
    Friend Shared Function TryCreateOutput(device As MMDevice, legacyDevice As Integer,
            Optional marks As List(Of CwToneSpan) = Nothing, Optional signalGating As Boolean = False,
            Optional preNoiseMs As Integer = 0, Optional prepareSession As Boolean = False,
            Optional boundedVolume As Func(Of Single) = Nothing) As IWavePlayer
        SyncLock RegistryLock
            Dim endpoint As ClassCwAudioEndpoint = Nothing
            Dim key = EndpointKey(device, legacyDevice)
            If Not Endpoints.TryGetValue(key, endpoint) OrElse endpoint.Faulted Then
                If boundedVolume Is Nothing Then Return Nothing
                Try
                    endpoint = New ClassCwAudioEndpoint(key, device, legacyDevice)
                    Endpoints(key) = endpoint
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
            If endpoint.Mixer.SessionCount = 0 AndAlso boundedVolume Is Nothing Then Return Nothing
            endpoint.VoiceReferences += 1
            Return New ClassCwMixerVoice(endpoint.Mixer, marks, signalGating, preNoiseMs, Sub() ReleaseVoice(endpoint), prepareSession, boundedVolume)
        End SyncLock
    End Function
    Private Shared Sub ReleaseVoice(endpoint As ClassCwAudioEndpoint)
        SyncLock RegistryLock
            endpoint.VoiceReferences -= 1
            RetireLocked(endpoint)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Removes the registry entry only if it is still this exact instance, because a faulted
    ''' endpoint may already have been replaced under the same key. The player is disposed on the
    ''' thread pool, outside the lock.
    ''' </summary>
    Private Shared Sub RetireLocked(endpoint As ClassCwAudioEndpoint)
        If endpoint.Mixer.SessionCount <> 0 OrElse endpoint.VoiceReferences <> 0 Then Return
        Dim registered As ClassCwAudioEndpoint = Nothing
        If Endpoints.TryGetValue(endpoint.Key, registered) AndAlso ReferenceEquals(registered, endpoint) Then
            Endpoints.Remove(endpoint.Key)
        End If
        Task.Run(Sub() endpoint.Dispose())
    End Sub

    ''' <summary>
    ''' Polls every 5 ms for up to about one second. It stops when the played position reaches the
    ''' mixer's PreparationEndFrame, when the endpoint faults, when this instance switches to
    ''' another endpoint, or when reading the position throws.
    ''' </summary>
    Public Async Function WaitForPreparationAsync() As Task
        Dim endpoint As ClassCwAudioEndpoint
        SyncLock RegistryLock
            endpoint = _endpoint
        End SyncLock
        If endpoint Is Nothing Then Return
        Dim watch = Stopwatch.StartNew()
        While Not endpoint.Faulted AndAlso watch.ElapsedMilliseconds < 1000
            Dim current As ClassCwAudioEndpoint
            SyncLock RegistryLock
                current = _endpoint
                If Not ReferenceEquals(current, endpoint) Then Exit While
            End SyncLock
            Try
                If endpoint.Mixer.PlayedFrames.Invoke() >= endpoint.Mixer.PreparationEndFrame Then Exit While
            Catch ex As Exception
                Exit While
            End Try
            Await Task.Delay(5).ConfigureAwait(False)
        End While
    End Function
End Class
Friend NotInheritable Class ClassCwAudioEndpoint
    Implements IDisposable
    Friend ReadOnly Key As String
    Friend ReadOnly Mixer As New ClassCwGapMixer()
    Friend VoiceReferences As Integer
    Private ReadOnly _output As IWavePlayer
    Private _faulted As Integer
    Private _disposed As Integer

    Friend ReadOnly Property Faulted As Boolean
        Get
            Return Threading.Volatile.Read(_faulted) <> 0
        End Get
    End Property

    Friend Sub New(key As String, device As MMDevice, legacyDevice As Integer)
        Me.Key = key
        ' With no MMDevice it uses WaveOutEvent with 60 ms latency and 3 buffers; otherwise it
        ' uses shared-mode, event-driven WASAPI with 30 ms latency.
        _output = If(device Is Nothing,
            CType(New WaveOutEvent() With {.DeviceNumber = legacyDevice, .DesiredLatency = 60, .NumberOfBuffers = 3}, IWavePlayer),
            New WasapiOut(device, AudioClientShareMode.Shared, True, 30))
        AddHandler _output.PlaybackStopped, AddressOf OutputStopped
        Try
            _output.Init(Mixer.ToWaveProvider())
            Mixer.PlayedFrames = AddressOf ReadPlayedFrames
            _output.Play()
        Catch
            ' Disposes the half-started player and rethrows, so the caller never registers a
            ' broken endpoint.
            _output.Dispose()
            Throw
        End Try
    End Sub
    Private Function ReadPlayedFrames() As Long
        Dim playedBytes As Long = If(TypeOf _output Is WasapiOut,
            CType(CType(_output, WasapiOut).GetPosition(), Long),
            CType(CType(_output, WaveOutEvent).GetPosition(), Long))
        ' Converts played bytes to 44.1 kHz frames: at 176400 bytes per second, 88200 played bytes
        ' gives 88200 × 44100 / 176400 = 22050 frames.
        Return CLng(Math.Floor(playedBytes * 44100.0R / _output.OutputWaveFormat.AverageBytesPerSecond))
    End Function
    ''' <summary>
    ''' Any stop that arrives before Dispose counts as a fault. The mixer is failed with the event's
    ''' exception, or with a generic one when the event carries none.
    ''' </summary>
    Private Sub OutputStopped(sender As Object, e As StoppedEventArgs)
        If Threading.Volatile.Read(_disposed) <> 0 Then Return
        Threading.Interlocked.Exchange(_faulted, 1)
        Mixer.Fail(If(e.Exception, New InvalidOperationException("CW audio endpoint stopped.")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The exchange makes Dispose run only once. Setting _disposed before Stop also keeps a
        ' late PlaybackStopped from being treated as a fault.
        If Threading.Interlocked.Exchange(_disposed, 1) <> 0 Then Return
        RemoveHandler _output.PlaybackStopped, AddressOf OutputStopped
        Try
            _output.Stop()
        Finally
            _output.Dispose()
        End Try
    End Sub
End Class
End Namespace
