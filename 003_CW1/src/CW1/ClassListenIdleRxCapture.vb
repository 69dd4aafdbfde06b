Imports NAudio.CoreAudioApi
Imports NAudio.Wave

Namespace CW1
''' <summary>
''' IDLE RX CAPTURE for the HTTP listen path. Opens the configured external capture device
''' (audio interface / RF stream) in a WasapiCapture. It converts whatever format WASAPI
''' delivers into mono 16-bit PCM and hands it to the listen audio sink, so web listeners
''' hear station RX audio between sessions.
''' <para>
''' FORMAT HANDLING. The common capture formats are converted inline: 32-bit IEEE float (the
''' shared-mode WASAPI default) and 16-bit PCM. Other formats are skipped with a single
''' diagnostic. Mixdown to mono averages the channels and applies the configured gain.
''' </para>
''' </summary>
Public Class ClassListenIdleRxCapture
    Implements IDisposable

    Private ReadOnly _sink As Action(Of Byte(), Integer, Integer, Integer)
    Private ReadOnly _deviceService As ClassRemoteAudioDeviceService
    Private ReadOnly _sync As New Object()
    Private _capture As WasapiCapture
    Private _stoppedCapture As Object
    Private _deviceId As String = ""
    Private _deviceName As String = ""
    Private _monoScratch() As Byte = Array.Empty(Of Byte)
    Private _gain As Single = 1.0F
    Private _formatWarned As Boolean

    Public Event Diagnostic(message As String)

    ''' <param name="deviceService">Shared RX device enumerator; a private one is created when
    ''' null.</param>
    ''' <param name="sink">Listen audio sink (samples, byte-length, sample rate, channels).</param>
    Public Sub New(deviceService As ClassRemoteAudioDeviceService,
                   sink As Action(Of Byte(), Integer, Integer, Integer))
        _deviceService = If(deviceService, New ClassRemoteAudioDeviceService())
        _sink = sink
    End Sub

    Public ReadOnly Property IsRunning As Boolean
        Get
            SyncLock _sync
                Return _capture IsNot Nothing AndAlso _capture IsNot _stoppedCapture
            End SyncLock
        End Get
    End Property

    ''' <summary>Mono-mixdown gain, clamped 0.0-2.0.</summary>
    Public Property Gain As Single
        Get
            Return _gain
        End Get
        Set(value As Single)
            _gain = Math.Max(0.0F, Math.Min(2.0F, value))
        End Set
    End Property

    ''' <summary>
    ''' Opens the given input device for capture. Returns whether a capture is now running.
    ''' A capture that is already running on the same device counts as success. An empty
    ''' device id stops any capture and returns False (no RX input device is configured).
    ''' The stream opens with event sync and a 20 ms buffer.
    ''' </summary>
    Public Function Start(inputDeviceId As String) As Boolean
        Dim id As String = If(inputDeviceId, "")
        SyncLock _sync
            ' Device ids compare case-insensitively, so a differently cased id does not restart
            ' the stream.
            If _capture IsNot Nothing AndAlso _capture IsNot _stoppedCapture AndAlso
               String.Equals(_deviceId, id, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
            ' Any other running capture is released before a different device opens. An empty id
            ' also ends up stopping here.
            StopLocked()
            If id.Length = 0 Then
                RaiseEvent Diagnostic(
                    "Idle RX capture: no RX input device selected - web listeners hear no station audio between sessions.")
                Return False
            End If
            Try
                Dim mmd As MMDevice = _deviceService.GetDevice(DataFlow.Capture, id)
                If mmd Is Nothing Then
                    RaiseEvent Diagnostic("Idle RX capture: the RX input device is not connected.")
                    Return False
                End If
                Dim capture As New WasapiCapture(mmd, True, 20)
                AddHandler capture.DataAvailable, AddressOf Capture_DataAvailable
                AddHandler capture.RecordingStopped, AddressOf Capture_RecordingStopped
                ' _capture is set before StartRecording, so if that call throws, the Catch's
                ' StopLocked still detaches the handlers and disposes the capture.
                _capture = capture
                _deviceId = id
                _deviceName = SafeName(mmd)
                ' Reset for each opened device, so an unsupported format is reported once per
                ' Start, not once per buffer.
                _formatWarned = False
                capture.StartRecording()
                RaiseEvent Diagnostic($"Idle RX capture started on '{_deviceName}' " &
                    $"({capture.WaveFormat.SampleRate} Hz/{capture.WaveFormat.BitsPerSample} bit/" &
                    $"{capture.WaveFormat.Channels} ch, gain {_gain:0.00}).")
                Return True
            Catch ex As Exception
                RaiseEvent Diagnostic($"Idle RX capture could not open the RX input device: {ex.Message}")
                StopLocked()
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>Stops and releases any running capture. No-op when idle; safe to call repeatedly.</summary>
    Public Sub [Stop]()
        SyncLock _sync
            StopLocked()
        End SyncLock
    End Sub

    Private Sub StopLocked()
        Dim capture = _capture
        If capture Is Nothing Then Return
        ' Cleared first so IsRunning reads False at once and a second StopLocked returns early.
        _capture = Nothing
        _stoppedCapture = Nothing
        ' Handlers are detached before StopRecording, so data flushed by a deliberate stop never
        ' reaches the sink, and its RecordingStopped is not reported.
        RemoveHandler capture.DataAvailable, AddressOf Capture_DataAvailable
        RemoveHandler capture.RecordingStopped, AddressOf Capture_RecordingStopped
        Try
            capture.StopRecording()
        Catch ex As Exception
            RaiseEvent Diagnostic($"Idle RX capture StopRecording error: {ex.Message}")
        End Try
        Try
            capture.Dispose()
        Catch
        End Try
        ' The name is logged before it is cleared below.
        RaiseEvent Diagnostic($"Idle RX capture stopped ('{_deviceName}').")
        _deviceId = ""
        _deviceName = ""
    End Sub

    Private Sub Capture_DataAvailable(sender As Object, e As WaveInEventArgs)
        Dim capture = TryCast(sender, WasapiCapture)
        If capture Is Nothing OrElse e.BytesRecorded <= 0 Then Return
        Dim sink = _sink
        If sink Is Nothing Then Return
        Dim fmt As WaveFormat = capture.WaveFormat
        If fmt Is Nothing OrElse fmt.Channels <= 0 Then Return
        ' The scratch buffer is passed ByRef so a larger array replaces the field. It is then
        ' reused by every later callback.
        Dim monoBytes As Integer = ConvertToMonoPcm16(e.Buffer, e.BytesRecorded, fmt, _gain, _monoScratch)
        ' -1 means an unsupported format, while 0 below means only that no complete frame arrived.
        If monoBytes < 0 Then
            If Not _formatWarned Then
                _formatWarned = True
                RaiseEvent Diagnostic(
                    $"Idle RX capture: capture format {fmt.Encoding}/{fmt.BitsPerSample} bit " &
                    "is not supported - no station audio for web listeners.")
            End If
            Return
        End If
        If monoBytes <= 0 Then Return
        ' The sink gets the shared scratch buffer, which the next callback overwrites, so it must
        ' copy or consume the bytes before returning.
        sink(_monoScratch, monoBytes * 2, fmt.SampleRate, 1)   ' samples → bytes (2 bytes/sample)
    End Sub

    ''' <summary>
    ''' Converts a captured WASAPI buffer to mono 16-bit PCM in <paramref name="scratch"/>
    ''' (grown as needed and reused from call to call). Handles 32-bit IEEE float (assumed
    ''' normalised ±1.0; out-of-range results are clipped) and plain 16-bit PCM. Returns the
    ''' mono SAMPLE count, 0 when the buffer holds no complete frame, or -1 for an unsupported
    ''' format. Channel mixdown averages frames and applies <paramref name="gain"/>.
    ''' </summary>
    Friend Shared Function ConvertToMonoPcm16(buffer() As Byte, byteCount As Integer,
                                              fmt As WaveFormat, gain As Single,
                                              ByRef scratch() As Byte) As Integer
        Dim ch As Integer = Math.Max(1, fmt.Channels)
        Dim isFloat As Boolean = (fmt.Encoding = WaveFormatEncoding.IeeeFloat AndAlso fmt.BitsPerSample = 32)
        Dim isPcm16 As Boolean = (fmt.Encoding = WaveFormatEncoding.Pcm AndAlso fmt.BitsPerSample = 16)
        ' Any other encoding or bit depth, including 24-bit or 32-bit integer PCM, is rejected.
        If Not isFloat AndAlso Not isPcm16 Then Return -1
        Dim bytesPerSample As Integer = If(isFloat, 4, 2)
        ' Integer division drops a trailing partial frame, and those bytes are not carried into
        ' the next buffer. For example, 1003 bytes of stereo float makes 125 frames and discards 3
        ' bytes.
        Dim frameCount As Integer = byteCount \ (bytesPerSample * ch)
        If frameCount <= 0 Then Return 0
        If scratch Is Nothing OrElse scratch.Length < frameCount * 2 Then
            ReDim scratch(frameCount * 2 - 1)
        End If
        ' Averaging and gain are one multiply. For example, stereo float with gain 1.0 and both
        ' channels at 0.5 gives sum 32767, times 0.5, which is 16383.5, stored as 16384.
        Dim scale As Double = gain / ch
        For i As Integer = 0 To frameCount - 1
            Dim sum As Double = 0R
            Dim p As Integer = i * bytesPerSample * ch
            For c As Integer = 0 To ch - 1
                If isFloat Then
                    sum += BitConverter.ToSingle(buffer, p + c * 4) * 32767.0  ' float → int16 range
                Else
                    sum += BitConverter.ToInt16(buffer, p + c * 2)
                End If
            Next
            Dim v As Double = sum * scale
            ' Clamp before CShort, because CShort throws OverflowException for values outside the
            ' Int16 range rather than wrapping.
            If v > 32767.0 Then v = 32767.0
            If v < -32768.0 Then v = -32768.0
            Dim s As Short = CShort(v)
            ' Low byte first: 16-bit PCM is little-endian.
            scratch(i * 2) = CByte(s And &HFF)
            scratch(i * 2 + 1) = CByte((s >> 8) And &HFF)
        Next
        Return frameCount
    End Function

    Private Sub Capture_RecordingStopped(sender As Object, e As StoppedEventArgs)
        ' Marked without taking _sync, so a Stop that waits for the capture thread cannot block
        ' on it; the next Start releases this capture and opens the device again.
        _stoppedCapture = sender
        If e.Exception IsNot Nothing Then
            RaiseEvent Diagnostic("Idle RX capture stopped with error: " & e.Exception.Message)
        End If
    End Sub

    Private Shared Function SafeName(device As MMDevice) As String
        Try
            Return device.FriendlyName
        Catch
            Return "(unnamed device)"
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stop returns early when idle, so Dispose calls after the first do nothing.
        [Stop]()
    End Sub

End Class
End Namespace
