' Serial-connected auxiliary device adapters build on this base. It opens the port, wakes the
' device, then runs a background loop that calls the subclass's PollDeviceAsync about once a
' second. When the port is lost, the loop reopens it after a 60-second wait. Subclasses supply
' polling and command sending, and report results through the protected Raise helpers, which
' forward to the public events. StartAsync, Stop and the loop share Port, IsRunning and the
' cancellation source: Stop cancels and closes, and a later StartAsync first waits for the old
' loop to end.
Imports System.IO.Ports
Imports System.Threading

Namespace CW1
Public MustInherit Class ClassAuxDeviceAdapterBase

    Protected Port As SerialPort
    ''' <summary>
    ''' Replaced on every start; cancelling it ends the poll loop's delays and the loop itself.
    ''' </summary>
    Protected _cts As CancellationTokenSource
    Protected ReadOnly _portName As String
    Protected ReadOnly _baudRate As Integer
    ''' <summary>
    ''' Stays True even when the first open failed, because the loop keeps retrying; only Stop sets
    ''' it back to False here.
    ''' </summary>
    Public Property IsRunning As Boolean = False
    Public Property PowerDownOnStop As Boolean = True
    ''' <summary>
    ''' Counts each completed PollDeviceAsync on an open port; nothing here resets it.
    ''' </summary>
    Protected _pollCount As Integer = 0
    ' Mono opens the port non-blocking: a write while another thread writes fails at once (EAGAIN).
    Private ReadOnly _writeLock As New Object()
    ''' <summary>
    ''' Starts as a completed task so the first StartAsync does not wait.
    ''' </summary>
    Private _pollLoop As Task = Task.CompletedTask

    Public Event AmpModelUpdated(sender As Object, e As AuxAmpModel)
    Public Event TunerModelUpdated(sender As Object, e As AuxTunerModel)
    Public Event AntennaModelUpdated(sender As Object, e As AuxAntennaModel)
    Public Event SwitchModelUpdated(sender As Object, e As AuxSwitchModel)
    Public Event ShutdownModelUpdated(sender As Object, e As AuxShutdownModel)
    Public Event RotatorModelUpdated(sender As Object, e As AuxRotatorModel)
    Public Event StackModelUpdated(sender As Object, e As AuxStackModel)
    Public Event ShutdownArmed(sender As Object)
    Public Event ShutdownCommitting(sender As Object)
    Public Event RawPayloadReady(sender As Object, payload As String)
    Public Event DeviceError(sender As Object, e As String)
    Public Event DebugMessageRaised(message As String)

    Protected MustOverride Function PollDeviceAsync(ct As CancellationToken) As Task
    Public MustOverride Function SendCommandAsync(command As String) As Task

    ''' <summary>
    ''' Sets both DTR and RTS whenever a port is created, at start and on each reconnect.
    ''' </summary>
    Protected Overridable ReadOnly Property UseDtrRts As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Sub New(portName As String, baudRate As Integer)

        ' A null name becomes empty, so StartAsync reports it as not configured.
        _portName = If(portName, "")
        _baudRate = baudRate

    End Sub

    ''' <summary>
    ''' Does nothing unless running. It cancels before closing so the loop leaves its delay instead
    ''' of starting a new poll. The loop task is not awaited here; StartAsync waits for it instead.
    ''' </summary>
    Public Overridable Sub [Stop]()
        If Not IsRunning Then Return
        Try : _cts?.Cancel() : Catch : End Try
        ClosePort()
        IsRunning = False
        RaiseDebugMessage($"{Me.GetType().Name} stopped.")
    End Sub

    ''' <summary>
    ''' Runs after each successful open, at start and on reconnect, before polling resumes; by
    ''' default it does nothing.
    ''' </summary>
    Protected Overridable Function WakeDeviceAsync(ct As CancellationToken) As Task
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Receives a readable reason when no port is set, when opening fails, or when an open port is
    ''' lost.
    ''' </summary>
    Protected Overridable Sub OnPortUnavailable(reason As String)

    End Sub

    Protected Overridable Sub OnPortOpened()

    End Sub

    ''' <summary>
    ''' Maps an open failure to a short message, for example an UnauthorizedAccessException on COM3
    ''' gives "COM3 is in use by another program". A blank name shows as "The COM port". Any other
    ''' exception falls through to the generic text with its message.
    ''' </summary>
    Protected Shared Function DescribePortOpenFailure(portName As String, ex As Exception) As String

        Dim displayName = If(String.IsNullOrWhiteSpace(portName), "The COM port", portName)
        If TypeOf ex Is UnauthorizedAccessException Then Return $"{displayName} is in use by another program"
        ' Mono reports a missing device as a plain IOException with the ENOENT text.
        If TypeOf ex Is IO.FileNotFoundException OrElse TypeOf ex Is IO.DirectoryNotFoundException OrElse
            (TypeOf ex Is IO.IOException AndAlso ex.Message = "No such file or directory") _
            Then Return $"{displayName} not found - check the USB cable and the power"
        If TypeOf ex Is ArgumentException Then Return $"{displayName} is not a valid COM port name"
        Return $"{displayName} cannot be opened: {ex.Message}"

    End Function

    Protected Sub RaiseAmpModelUpdated(model As AuxAmpModel)
        RaiseEvent AmpModelUpdated(Me, model)
    End Sub

    Protected Sub RaiseTunerModelUpdated(model As AuxTunerModel)
        RaiseEvent TunerModelUpdated(Me, model)
    End Sub

    Protected Sub RaiseAntennaModelUpdated(model As AuxAntennaModel)
        RaiseEvent AntennaModelUpdated(Me, model)
    End Sub

    Protected Sub RaiseSwitchModelUpdated(model As AuxSwitchModel)
        RaiseEvent SwitchModelUpdated(Me, model)
    End Sub

    Protected Sub RaiseShutdownModelUpdated(model As AuxShutdownModel)
        RaiseEvent ShutdownModelUpdated(Me, model)
    End Sub

    Protected Sub RaiseRotatorModelUpdated(model As AuxRotatorModel)
        RaiseEvent RotatorModelUpdated(Me, model)
    End Sub

    Protected Sub RaiseStackModelUpdated(model As AuxStackModel)
        RaiseEvent StackModelUpdated(Me, model)
    End Sub

    Protected Sub RaiseShutdownArmed()
        RaiseEvent ShutdownArmed(Me)
    End Sub

    Protected Sub RaiseShutdownCommitting()
        RaiseEvent ShutdownCommitting(Me)
    End Sub

    Protected Sub RaiseRawPayload(payload As String)
        ' Null or empty payloads are dropped without raising the event.
        If Not String.IsNullOrEmpty(payload) Then RaiseEvent RawPayloadReady(Me, payload)
    End Sub

    Protected Sub RaiseDeviceError(message As String)
        ' Every device error is also echoed to the debug stream, prefixed with the concrete type
        ' name.
        RaiseDebugMessage($"{Me.GetType().Name}: {message}")
        RaiseEvent DeviceError(Me, message)
    End Sub

    Protected Sub RaiseDebugMessage(message As String)
        RaiseEvent DebugMessageRaised(message)
    End Sub

    ''' <summary>
    ''' Errors while closing are swallowed. Port always ends as Nothing, which the poll loop reads
    ''' as "no port" rather than "port lost".
    ''' </summary>
    Protected Sub ClosePort()
        Try
            If Port IsNot Nothing Then
                If Port.IsOpen Then Port.Close()
                Port.Dispose()
            End If
        Catch
        End Try
        Port = Nothing
    End Sub

    Protected Sub WriteToPort(data As String)
        If Port Is Nothing OrElse Not Port.IsOpen Then Return
        ' The lock serializes writers from different threads; a failed write is reported as a
        ' device error instead of being thrown.
        Try : SyncLock _writeLock : Port.Write(data) : End SyncLock : Catch ex As Exception
            RaiseDeviceError($"Write failed: {ex.Message}")
        End Try
    End Sub

    Protected Overridable Sub WriteBytesToPort(data As Byte())
        If Port Is Nothing OrElse Not Port.IsOpen Then Return
        Try : SyncLock _writeLock : Port.Write(data, 0, data.Length) : End SyncLock : Catch ex As Exception
            RaiseDeviceError($"Write bytes failed: {ex.Message}")
        End Try
    End Sub

    Protected Function ReadLineFromPort() As String
        If Port Is Nothing OrElse Not Port.IsOpen Then Return ""
        ' A timeout, after the 2-second ReadTimeout, quietly yields an empty string. Other read
        ' errors also yield an empty string, but are reported.
        Try : Return Port.ReadLine()
        Catch _ex As TimeoutException : Return ""
        Catch ex As Exception
            RaiseDeviceError($"Read failed: {ex.Message}")
            Return ""
        End Try
    End Function

    ''' <summary>Adds a received chunk to the buffer and takes the complete frames, each up to the
    ''' terminator (dropped) and trimmed; an incomplete tail stays in the buffer. Callers hold their lock.</summary>
    Protected Shared Function TakeFrames(ByRef buffer As String, chunk As String, terminator As Char) As List(Of String)
        Dim frames As New List(Of String)
        buffer &= chunk
        ' For example, buffer "A" with chunk "B;C;D" and terminator ';' yields frames "AB" and "C"
        ' and leaves "D" in the buffer. Two terminators in a row yield an empty frame.
        Dim cut As Integer = buffer.IndexOf(terminator)
        While cut >= 0
            frames.Add(buffer.Substring(0, cut).Trim())
            buffer = buffer.Substring(cut + 1)
            cut = buffer.IndexOf(terminator)
        End While
        Return frames
    End Function

    ''' <summary>Takes the bytes waiting on the port; none while it is closed.</summary>
    Protected Function ReadBytesFromPort() As Byte()
        If Port Is Nothing OrElse Not Port.IsOpen OrElse Port.BytesToRead = 0 Then Return New Byte() {}
        Dim data(Port.BytesToRead - 1) As Byte
        Dim count As Integer = Port.Read(data, 0, data.Length)
        ' Read can return fewer bytes than were waiting, so the array is cut to the count actually
        ' read.
        Return data.Take(count).ToArray()
    End Function

    Protected Function ReadExistingFromPort() As String
        If Port Is Nothing OrElse Not Port.IsOpen Then Return ""
        ' Any error is swallowed and gives an empty string, with no device error raised.
        Try : Return Port.ReadExisting()
        Catch ex As Exception : Return ""
        End Try
    End Function

    ''' <summary>
    ''' Steps run in order: config check, wait for the old loop, new token, open, mark running,
    ''' OnPortOpened, wake, start the loop. If any of these throws, including the wake, the port is
    ''' closed but the loop still starts. The loop then sees no port and tries to reopen after 60
    ''' seconds.
    ''' </summary>
    Public Overridable Async Function StartAsync() As Task

        If IsRunning Then Return
        ' A blank name or "(none)" stops here with IsRunning still False and no loop started.
        If String.IsNullOrWhiteSpace(_portName) OrElse _portName = "(none)" Then
            RaiseDeviceError("COM port not configured.")
            OnPortUnavailable("No COM port set in the aux device settings")
            Return
        End If

        ' A loop that Stop cancelled may still be in its last exchange; it ends before the port opens
        ' again, so it cannot take the wake's answers.
        Await Task.WhenAny(_pollLoop).ConfigureAwait(False)
        _cts = New CancellationTokenSource()

        Try
            Port = New SerialPort(_portName, _baudRate, Parity.None, 8, StopBits.One) With {
                .ReadTimeout = 2000,
                .WriteTimeout = 2000,
                .DtrEnable = UseDtrRts,
                .RtsEnable = UseDtrRts
            }

            Port.Open()
            IsRunning = True
            RaiseDebugMessage($"{Me.GetType().Name} opened {_portName} @ {_baudRate} (DTR/RTS={UseDtrRts})")
            OnPortOpened()

            Await WakeDeviceAsync(_cts.Token).ConfigureAwait(False)

            ' A faulted loop is only logged through this continuation; nothing restarts it.
            _pollLoop = Task.Run(Function() PollLoopAsync(_cts.Token))
            _pollLoop.ContinueWith(Sub(t) RaiseDebugMessage($"{Me.GetType().Name} poll loop ended: {t.Exception?.InnerException?.Message}"),
            TaskContinuationOptions.OnlyOnFaulted)

        Catch ex As Exception

            RaiseDeviceError($"Start failed on {_portName}: {ex.Message}")
            OnPortUnavailable(ClassAuxDeviceAdapterBase.DescribePortOpenFailure(_portName, ex))
            ClosePort()

            ' IsRunning is set even after a failure, so Stop can still cancel the retrying loop.
            IsRunning = True
            Dim token = _cts.Token
            _pollLoop = Task.Run(Function() PollLoopAsync(token))
            _pollLoop.ContinueWith(Sub(t) RaiseDebugMessage($"{Me.GetType().Name} poll loop ended: {t.Exception?.InnerException?.Message}"),
            TaskContinuationOptions.OnlyOnFaulted)

        End Try

    End Function

    ''' <summary>Starts a device's own loop in place of the serial port and its poll loop.</summary>
    Protected Sub StartOwnLoop(loopAsync As Func(Of CancellationToken, Task))
        ' No port is opened and _pollLoop is not replaced, so StartAsync's wait does not cover
        ' this loop; Stop still cancels its token.
        _cts = New CancellationTokenSource()
        IsRunning = True
        Dim token As CancellationToken = _cts.Token
        Task.Run(Function() loopAsync(token))
    End Sub

    ''' <summary>
    ''' Each pass polls the device and then waits one second. With no open port, it reports, waits
    ''' 60 seconds, reopens, runs OnPortOpened and the wake, then waits the one second. Cancellation
    ''' ends the loop, and any other exception triggers a 60-second back-off.
    ''' </summary>
    Protected Overridable Async Function PollLoopAsync(ct As CancellationToken) As Task

        RaiseDebugMessage($"{Me.GetType().Name} poll loop started on {_portName}.")

        Dim hadError As Boolean = False

        While Not ct.IsCancellationRequested

            Try

                If Port IsNot Nothing AndAlso Port.IsOpen Then
                    Await PollDeviceAsync(ct).ConfigureAwait(False)
                    _pollCount += 1
                Else
                    ' A Port that exists but is closed means the device was lost. A null Port
                    ' means an earlier open failed, so only the retry message is raised.
                    Dim hadPort = (Port IsNot Nothing)
                    ClosePort()
                    If hadPort Then
                        RaiseDeviceError($"Port {_portName} closed unexpectedly — waiting 60s before retry.")
                        OnPortUnavailable($"{_portName} lost - check the USB cable and the power")
                    Else
                        RaiseDeviceError($"Port {_portName} not open — retrying in 60s.")
                    End If
                    Await Task.Delay(60_000, ct).ConfigureAwait(False)

                    Try
                        Port = New SerialPort(_portName, _baudRate, Parity.None, 8, StopBits.One) With {
                    .ReadTimeout = 2000,
                    .WriteTimeout = 2000,
                    .DtrEnable = UseDtrRts,
                    .RtsEnable = UseDtrRts
                }
                        Port.Open()
                        RaiseDebugMessage($"{Me.GetType().Name} reconnected to {_portName}")
                        OnPortOpened()
                        Await WakeDeviceAsync(ct).ConfigureAwait(False)
                    Catch rx As Exception
                        RaiseDeviceError($"Reconnect failed on {_portName}: {rx.Message}")
                        ClosePort()
                        OnPortUnavailable(ClassAuxDeviceAdapterBase.DescribePortOpenFailure(_portName, rx))
                    End Try

                End If

                ' This paces polling to at most about one per second plus the time the poll itself
                ' takes.
                Await Task.Delay(1000, ct).ConfigureAwait(False)

            Catch _ex As OperationCanceledException
                ' Cancellation during a poll or any delay ends the loop quietly.
                Exit While
            Catch ex As Exception
                RaiseDeviceError($"Poll error on {_portName}: {ex.Message}")
                hadError = True
            End Try

            ' After a poll exception, the loop waits 60 seconds before polling again; cancelling
            ' during this wait ends the loop.
            If hadError Then

                hadError = False
                Try
                    Await Task.Delay(60_000, ct).ConfigureAwait(False)
                Catch
                    Exit While
                End Try

            End If

        End While

        RaiseDebugMessage($"{Me.GetType().Name} poll loop ended.")

    End Function

End Class
End Namespace
