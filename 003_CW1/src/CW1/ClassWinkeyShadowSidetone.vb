Imports System.Threading

Namespace CW1
''' <summary>
''' The Winkey "shadow" (simulated) PC sidetone.
'''
''' The CW bytes a logger sends to the Box are decoded onto a send buffer. A <see cref="ClassSoftwareCwKeyer"/>
''' times that text, and its element schedule is played as a PC tone.
''' </summary>
Friend Class ClassWinkeyShadowSidetone

    ''' <summary>
    ''' Carries this class's own messages and relays the parser's and the output's.
    ''' </summary>
    Public Event StatusChanged(message As String)

    Private _buffer As ClassWinkeySendBuffer = Nothing
    Private _keyer As ClassSoftwareCwKeyer = Nothing
    Private _parser As ClassWinkeyHostParser = Nothing

    ' The PC tone source itself.
    Private ReadOnly _output As New ClassPcSidetoneOutput("Shadow sidetone")

    Private _tracking As Boolean = False
    ' The enable that switches _output on or off.
    Private _toneEnabled As Boolean = False

    Public Sub New()
        AddHandler _output.StatusChanged, AddressOf Output_StatusChanged
    End Sub

    Public ReadOnly Property IsTracking() As Boolean
        Get
            Return Volatile.Read(_tracking)
        End Get
    End Property

    ''' <summary>
    ''' True while the shadow keyer is tracking and the PC tone is enabled and running.
    ''' </summary>
    Public ReadOnly Property IsToneActive() As Boolean
        Get
            Return Volatile.Read(_tracking) AndAlso _toneEnabled AndAlso _output.IsRunning
        End Get
    End Property

    ''' <summary>
    ''' Apply the sidetone settings: the enable, the volume and the output device.
    ''' The output is retuned only when the enable or the device changed while tracking.
    ''' </summary>
    Public Sub ApplySidetoneSettings(enabled As Boolean, volume As Single, deviceId As String, deviceName As String)
        ' Nothing becomes an empty string, so the comparisons and the stored device values never
        ' hold Nothing.
        Dim id = If(deviceId, ""), name = If(deviceName, "")
        ' Computed before the fields are overwritten. Volume is left out, so a volume change alone
        ' never restarts the output.
        Dim changed As Boolean = (enabled <> _toneEnabled) OrElse
                                  Not String.Equals(id, _output.OutputDeviceId, StringComparison.OrdinalIgnoreCase) OrElse
                                  Not String.Equals(name, _output.OutputDeviceName, StringComparison.OrdinalIgnoreCase)
        _toneEnabled = enabled
        _output.OutputDeviceId = id
        _output.OutputDeviceName = name
        _output.Volume = volume
        ' Retune only when something actually changed.
        If changed AndAlso Volatile.Read(_tracking) Then UpdateToneOutput()
    End Sub

    Public Sub StartTracking()
        If Volatile.Read(_tracking) Then Exit Sub

        ' Buffer, keyer and parser are built on the first start only and reused after a stop, so
        ' the handlers are attached just once.
        If _keyer Is Nothing Then
            _buffer = New ClassWinkeySendBuffer()
            _keyer = New ClassSoftwareCwKeyer(_buffer)
            ' Only the element schedule drives the tone; the keyer's other callbacks have no effect here.
            _keyer.OnSegment = AddressOf OnKeySegment
            _keyer.OnCharKeyed = AddressOf OnCharKeyedIgnored
            _keyer.OnBusyChanged = AddressOf OnBusyChangedIgnored

            ' The parser fills the shared buffer the keyer reads. Its output bytes are discarded.
            _parser = New ClassWinkeyHostParser(_buffer, _keyer,
                                                AddressOf DiscardUpstream,
                                                AddressOf OnKeyImmediate,
                                                AddressOf OnAbort)
            AddHandler _parser.Diagnostic, AddressOf Parser_Diagnostic
        End If

        ' A fresh start: drop any leftovers from a previous session and re-sync the parser.
        _buffer.Clear()
        _parser.Reset()

        ' Start the keyer, then turn the tone on.
        _keyer.Start()
        ' Feed drops bytes until this flag is set, so bytes that arrive before this point are
        ' lost.
        Volatile.Write(_tracking, True)
        UpdateToneOutput()
        RaiseEvent StatusChanged("Shadow sidetone: following the logger bytes sent to the Box" & If(_toneEnabled, " (simulated PC sidetone on).", " (tone off until 'Also with a Box connected' is ticked)."))
    End Sub

    Public Sub StopTracking()
        If Not Volatile.Read(_tracking) Then Exit Sub
        ' Cleared first, so Feed stops passing bytes in while the keyer is shut down.
        Volatile.Write(_tracking, False)
        ' Each step has its own Try, so one failure never skips the later steps and the tone still
        ' stops.
        Try
            _keyer?.Abort()
        Catch
        End Try
        Try
            _keyer?.Stop()
        Catch
        End Try
        Try
            _buffer?.Clear()
        Catch
        End Try
        _output.Stop()
        RaiseEvent StatusChanged("Shadow sidetone: stopped.")
    End Sub

    ''' <summary>
    ''' Silence immediately: drop the pending text, abort the keyer and discard any queued tone,
    ''' while keeping the existing parser.
    ''' </summary>
    Public Sub Reset()
        ' When not tracking there is nothing to silence.
        If Not Volatile.Read(_tracking) Then Exit Sub
        Try
            _buffer?.Clear()
        Catch
        End Try
        Try
            _keyer?.Abort()
        Catch
        End Try
        _output.Reset()
    End Sub

    ''' <summary>
    ''' Feed logger-sent CW bytes in (the same bytes the logger pushes to the Winkey serial port).
    ''' </summary>
    Public Sub Feed(bytes() As Byte)
        If bytes Is Nothing OrElse bytes.Length = 0 Then Exit Sub
        If Not Volatile.Read(_tracking) Then Exit Sub
        ' A local copy, so the parser used for the whole call stays the same even if the field
        ' changes.
        Dim p = _parser
        If p Is Nothing Then Exit Sub

        ' One failing byte ends this call, so the rest of the array is skipped, and the error
        ' becomes a status message instead of reaching the caller.
        Try
            For Each b In bytes
                p.Feed(b)
            Next
        Catch ex As Exception
            RaiseEvent StatusChanged($"Shadow sidetone: decode error: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Start or stop the output and, when it runs, apply the frequency.
    ''' </summary>
    Private Sub UpdateToneOutput()
        If _toneEnabled Then
            ' The pitch is fixed at 600 Hz and is set before each start.
            _output.FrequencyHz = 600.0
            _output.Start()
        Else
            _output.Stop()
        End If
    End Sub

    ''' <summary>
    ''' A timed key segment from the keyer, queued and played.
    ''' </summary>
    Private Sub OnKeySegment(keyDown As Boolean, durationMs As Double)
        _output.EnqueueSegment(keyDown, durationMs)
    End Sub

    ' The keyer services are not driven beyond queueing tone segments.
    Private Sub OnCharKeyedIgnored(c As Char)
    End Sub
    Private Sub OnBusyChangedIgnored(busy As Boolean)
    End Sub

    ''' <summary>
    ''' Bytes the parser would send upstream are dropped.
    ''' </summary>
    Private Sub DiscardUpstream(b As Byte)
    End Sub
    Private Sub OnKeyImmediate(down As Boolean)
        ' A key-down queues 3000 ms of tone. A key-up resets the output, cutting off what is still
        ' queued.
        If down Then _output.EnqueueSegment(True, 3000.0) Else _output.Reset()
    End Sub
    Private Sub OnAbort()
        _output.Reset()
    End Sub

    Private Sub Parser_Diagnostic(message As String)
        RaiseEvent StatusChanged($"Shadow sidetone: {message}")
    End Sub

    ' Relay the output's own status messages.
    Private Sub Output_StatusChanged(message As String)
        RaiseEvent StatusChanged(message)
    End Sub

End Class
End Namespace
