' Wraps one Winkey COM port for a background link that receives and sends raw bytes. Open creates
' the port and remembers its name so it can be reopened later. StartLoops starts two tasks: a
' reader that polls BytesToRead and passes each chunk to the callback, and a consumer that writes
' queued upstream bytes one at a time under a lock. The reader counts error passes in a row and
' recreates the port after five. StopWritingAsync clears the token source and task fields, so
' StopReadingAsync must run first for the reader to be cancelled and awaited.
Imports System.IO.Ports
Imports System.Threading
Imports System.Threading.Channels

Namespace CW1
''' <summary>
''' Owns a single Winkey-protocol COM port: open the port, run a reader loop that pushes
''' raw received bytes to a caller-supplied callback, and run a writer loop that drains an
''' unbounded channel of upstream bytes out the port.
''' </summary>
Friend NotInheritable Class ClassWinkeySerialLink
    ''' <summary>
    ''' Used by CreatePort and echoed in the status messages.
    ''' </summary>
    Friend Const WinkeyBaudRate As Integer = 1200

    ''' <summary>
    ''' Upper bound on how long each stop method waits for its loop before it carries on anyway.
    ''' </summary>
    Private Const STOP_TASK_TIMEOUT_MS As Integer = 5000
    ''' <summary>
    ''' Error passes in a row that ReadLoopAsync allows before it tears down and recreates the port;
    ''' a successful read or an empty poll resets the count.
    ''' </summary>
    Private Const MAX_CONSECUTIVE_READ_ERRORS As Integer = 5

    ''' <summary>
    ''' Raised both on the caller's thread and on the background loop tasks, so handlers can run on
    ''' thread-pool threads.
    ''' </summary>
    Public Event StatusChanged(message As String)

    Private ReadOnly _label As String

    ''' <summary>
    ''' Replaced by TryReopenComPortAsync on the reader task and set to Nothing by CleanupComPort,
    ''' so other code copies it to a local before use.
    ''' </summary>
    Private _comPort As SerialPort = Nothing
    Private _comPortName As String = ""
    ''' <summary>
    ''' Taken only by the upstream consumer, around the snapshot of the port and the write.
    ''' </summary>
    Private ReadOnly _comWriteSync As New Object

    Private _upstreamChannel As Channel(Of Byte) = Nothing
    Private _upstreamConsumerTask As Task = Nothing

    Private _cts As CancellationTokenSource = Nothing
    Private _readTask As Task = Nothing

    ''' <summary>
    ''' Runs on the reader task with the loop's shared buffer, whose contents are only valid during
    ''' the call because the next read overwrites them.
    ''' </summary>
    Private _onBytes As Action(Of Byte(), Integer)
    ''' <summary>
    ''' When True, each received chunk and each sent byte is reported through StatusChanged as hex.
    ''' </summary>
    Private _ProtocolTrace As Boolean = False

    Public Sub New(label As String)
        _label = label
    End Sub

    Public Property ProtocolTrace As Boolean
        Get
            Return _ProtocolTrace
        End Get
        Set(value As Boolean)
            _ProtocolTrace = value
        End Set
    End Property

    Public ReadOnly Property PortName As String
        Get
            Return _comPortName
        End Get
    End Property

    Public ReadOnly Property IsOpen As Boolean
        Get
            Dim port = _comPort
            ' The local copy stops the field from turning Nothing between the null check and the
            ' IsOpen call.
            Return port IsNot Nothing AndAlso port.IsOpen
        End Get
    End Property

    ''' <summary>
    ''' Opens the COM port at 1200 8N2 with RTS/DTR high and short timeouts.
    ''' Returns False and sets failure (with a status message) on any error.
    ''' </summary>
    Public Function Open(portName As String, ByRef failure As String) As Boolean
        failure = ""

        ' Null becomes empty and the name is trimmed and upper-cased, so " com3 " becomes "COM3";
        ' it is kept even on failure and reused for reopening.
        _comPortName = (If(portName, "")).Trim().ToUpperInvariant()

        Try
            _comPort = CreatePort(_comPortName)
            _comPort.Open()
            RaiseEvent StatusChanged($"{_label}: virtual COM port {_comPortName} opened at {WinkeyBaudRate} baud.")
            Return True
        Catch ex As Exception
            failure = ex.Message
            RaiseEvent StatusChanged($"{_label}: failed to open {_comPortName}: {ex.Message}")
            ' Releases a port that was created but failed to open, so IsOpen reports False.
            CleanupComPort()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts the reader and upstream-writer loops. onBytes receives each chunk of
    ''' raw received bytes (buffer/count) on the reader task. Call after a successful Open.
    ''' </summary>
    Public Sub StartLoops(onBytes As Action(Of Byte(), Integer))
        ' Stored before either task starts, so the reader never sees a stale callback.
        _onBytes = onBytes

        _cts = New CancellationTokenSource()

        ' SingleReader matches the one consumer task, SingleWriter False lets WriteUpstream run
        ' from any thread, and disabling synchronous continuations keeps the consumer off the
        ' writer's thread.
        _upstreamChannel = Channel.CreateUnbounded(Of Byte)(New UnboundedChannelOptions With {
            .SingleReader = True,
            .SingleWriter = False,
            .AllowSynchronousContinuations = False
        })

        _upstreamConsumerTask = Task.Run(Function() UpstreamConsumerLoopAsync(_upstreamChannel.Reader))

        ' Only the reader gets the token; the consumer ends when the channel is completed.
        _readTask = Task.Run(Function() ReadLoopAsync(_cts.Token))
    End Sub

    ''' <summary>
    ''' Queues a byte for the upstream-writer loop to push out the COM port (in order).
    ''' Safe to call before StartLoops (no-op until the channel exists).
    ''' </summary>
    Public Sub WriteUpstream(b As Byte)
        ' Local copy because StopWritingAsync can set the field to Nothing at any time.
        Dim channel = _upstreamChannel
        If channel Is Nothing Then
            Return
        End If

        ' On an unbounded channel TryWrite fails only once the channel is completed, so bytes
        ' queued after StopWritingAsync are dropped without notice.
        channel.Writer.TryWrite(b)
    End Sub

    Private Shared Function CreatePort(name As String) As SerialPort
        ' Settings are 8 data bits, no parity and two stop bits; the 100 ms read timeout keeps
        ' Read from blocking long, and the write timeout caps a stuck write at one second.
        Return New SerialPort(name, WinkeyBaudRate) With {
            .Parity = Parity.None,
            .DataBits = 8,
            .StopBits = StopBits.Two,
            .Handshake = Handshake.None,
            .DtrEnable = True,
            .RtsEnable = True,
            .ReadTimeout = 100,
            .WriteTimeout = 1000
        }
    End Function

    Private Sub CleanupComPort()
        ' The field is cleared first so other code sees no port while closing; Close and Dispose
        ' are tried separately so Dispose still runs after a Close failure.
        Dim port = _comPort
        _comPort = Nothing

        If port IsNot Nothing Then
            Try
                If port.IsOpen Then
                    port.Close()
                End If
            Catch ex As Exception
                RaiseEvent StatusChanged($"{_label}: COM Close error: {ex.Message}")
            End Try

            Try
                port.Dispose()
            Catch ex As Exception
                RaiseEvent StatusChanged($"{_label}: COM Dispose error: {ex.Message}")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Cancels the reader loop, closes the COM port, then waits for the reader to exit.
    ''' Closing the port lets the reader's blocking Read call throw and unblock.
    ''' </summary>
    Public Async Function StopReadingAsync() As Task
        Try
            ' Cancel can throw if the source was already disposed; that is ignored.
            _cts?.Cancel()
        Catch
        End Try

        ' Closing the port before waiting makes any pending port call fail fast, so the reader
        ' reaches its cancellation check.
        CleanupComPort()

        If _readTask IsNot Nothing Then
            Try
                ' Waits up to STOP_TASK_TIMEOUT_MS for the reader; a cancelled or faulted reader
                ' task does not throw from WhenAny.
                Dim finished = Await Task.WhenAny(_readTask, Task.Delay(STOP_TASK_TIMEOUT_MS)).ConfigureAwait(False)
                If finished IsNot _readTask Then
                    RaiseEvent StatusChanged($"{_label}: read task did not exit within {STOP_TASK_TIMEOUT_MS} ms; proceeding.")
                End If
            Catch ex As Exception
                RaiseEvent StatusChanged($"{_label}: read task wait error: {ex.Message}")
            End Try
        End If

        ' A reopen that the reader finished after the cleanup above is closed here.
        CleanupComPort()
    End Function

    ''' <summary>
    ''' Completes the upstream channel, waits for the write consumer to drain/exit,
    ''' then releases the cancellation source, tasks and channel.
    ''' </summary>
    Public Async Function StopWritingAsync() As Task
        If _upstreamChannel IsNot Nothing Then
            Try
                ' Completing the writer lets the consumer write out the bytes still queued, after
                ' which WaitToReadAsync returns False and the loop ends.
                _upstreamChannel.Writer.TryComplete()
            Catch
            End Try
        End If

        If _upstreamConsumerTask IsNot Nothing Then
            Try
                Dim finished = Await Task.WhenAny(_upstreamConsumerTask, Task.Delay(STOP_TASK_TIMEOUT_MS)).ConfigureAwait(False)
                If finished IsNot _upstreamConsumerTask Then
                    RaiseEvent StatusChanged($"{_label}: upstream consumer did not drain within {STOP_TASK_TIMEOUT_MS} ms; proceeding.")
                End If
            Catch ex As Exception
                RaiseEvent StatusChanged($"{_label}: upstream consumer wait error: {ex.Message}")
            End Try
        End If

        ' Resets all loop state, so a later StartLoops builds a fresh token source, channel and
        ' tasks.
        _cts?.Dispose()
        _cts = Nothing
        _readTask = Nothing
        _upstreamConsumerTask = Nothing
        _upstreamChannel = Nothing
    End Function

    Private Async Function ReadLoopAsync(ct As CancellationToken) As Task
        ' Each read is capped at 256 bytes; with 300 bytes waiting, one pass reads 256 and the
        ' next reads 44.
        Dim buf(255) As Byte
        Dim consecutiveErrors As Integer = 0

        Do Until ct.IsCancellationRequested
            Dim hadError = False
            Dim backoffMs = 0

            ' A missing or closed port counts as an error, so after five 200 ms waits, about one
            ' second, a reopen is tried.
            If _comPort Is Nothing OrElse Not _comPort.IsOpen Then
                hadError = True

                Try
                    Await Task.Delay(200, ct).ConfigureAwait(False)
                Catch ex As OperationCanceledException
                    Exit Do
                End Try
            Else
                Try
                    Dim n = 0
                    Dim readFailed = False

                    Try
                        ' Polls the byte count instead of blocking in Read; a port closed
                        ' underneath makes this throw and counts as an error.
                        n = _comPort.BytesToRead
                    Catch
                        readFailed = True
                    End Try

                    If readFailed Then
                        hadError = True
                        Await Task.Delay(100, ct).ConfigureAwait(False)
                    ElseIf n = 0 Then
                        ' An empty poll proves the port works, so the error count resets before a
                        ' 5 ms sleep.
                        consecutiveErrors = 0
                        Await Task.Delay(5, ct).ConfigureAwait(False)
                    Else
                        Dim toRead = Math.Min(n, buf.Length)
                        Dim actual = 0
                        Dim failed = False
                        Dim timedOut = False

                        Try
                            actual = _comPort.Read(buf, 0, toRead)
                        Catch ex As TimeoutException
                            timedOut = True
                        Catch ex As Exception
                            ' During shutdown the closed port makes Read throw, so the message is
                            ' suppressed.
                            If Not ct.IsCancellationRequested Then
                                RaiseEvent StatusChanged($"{_label}: COM read error: {ex.Message}")
                            End If
                            failed = True
                        End Try

                        If failed Then
                            hadError = True
                            Await Task.Delay(100, ct).ConfigureAwait(False)
                        ElseIf Not timedOut AndAlso actual > 0 Then
                            consecutiveErrors = 0

                            If ProtocolTrace Then
                                RaiseEvent StatusChanged("WK RX " & BitConverter.ToString(buf, 0, actual))
                            End If

                            _onBytes?.Invoke(buf, actual)
                        End If
                    End If
                Catch ex As OperationCanceledException
                    Exit Do
                Catch ex As Exception
                    ' When cancellation is already requested the error is swallowed and the Do
                    ' Until check ends the loop.
                    If Not ct.IsCancellationRequested Then
                        RaiseEvent StatusChanged($"{_label}: read loop error: {ex.Message}")
                        hadError = True
                        backoffMs = 200
                    End If
                End Try

                If backoffMs > 0 Then
                    Await Task.Delay(backoffMs, ct).ConfigureAwait(False)
                End If
            End If

            If hadError Then
                consecutiveErrors += 1

                ' Five failed BytesToRead polls at 100 ms each lead to a reopen after about half a
                ' second; the count resets first, so a failed reopen is retried after five more
                ' errors.
                If consecutiveErrors >= MAX_CONSECUTIVE_READ_ERRORS AndAlso Not ct.IsCancellationRequested Then
                    consecutiveErrors = 0
                    Await TryReopenComPortAsync(ct).ConfigureAwait(False)
                End If
            End If
        Loop
    End Function

    Private Async Function TryReopenComPortAsync(ct As CancellationToken) As Task
        ' Without a stored name there is nothing to reopen.
        If ct.IsCancellationRequested OrElse String.IsNullOrWhiteSpace(_comPortName) Then
            Return
        End If

        RaiseEvent StatusChanged($"{_label}: COM port appears stuck — attempting to reopen {_comPortName}.")

        ' The stale handle is released first and the 300 ms pause gives the driver time before the
        ' port is opened again.
        CleanupComPort()

        Try
            Await Task.Delay(300, ct).ConfigureAwait(False)
        Catch ex As OperationCanceledException
            Return
        End Try

        Try
            ' Assigned before Open so CleanupComPort below can release it if Open throws.
            _comPort = CreatePort(_comPortName)
            _comPort.Open()
            RaiseEvent StatusChanged($"{_label}: virtual COM port {_comPortName} reopened.")
        Catch ex As Exception
            RaiseEvent StatusChanged($"{_label}: failed to reopen {_comPortName}: {ex.Message}")
            CleanupComPort()
        End Try
    End Function

    ''' <summary>Drains queued upstream bytes and writes them out the COM port in order.</summary>
    Private Async Function UpstreamConsumerLoopAsync(reader As ChannelReader(Of Byte)) As Task
        Try
            Dim b As Byte

            ' The inner loop drains every byte available; the outer wait returns False only once
            ' the channel is completed and empty.
            Do While Await reader.WaitToReadAsync().ConfigureAwait(False)
                While reader.TryRead(b)
                    Dim wrote As Boolean = False
                    Dim writeError As String = Nothing

                    ' Bytes that arrive while no port is open are dropped without a message.
                    SyncLock _comWriteSync
                        Dim port = _comPort

                        If port IsNot Nothing AndAlso port.IsOpen Then
                            Try
                                ' Writing one byte per call keeps order, and an exception affects
                                ' only that byte.
                                port.Write(New Byte() {b}, 0, 1)
                                wrote = True
                            Catch ex As Exception
                                writeError = ex.Message
                            End Try
                        End If
                    End SyncLock

                    ' Events are raised outside the lock so handlers never run while it is held.
                    If writeError IsNot Nothing Then
                        RaiseEvent StatusChanged($"{_label}: COM write error: {writeError}")
                    ElseIf wrote AndAlso ProtocolTrace Then
                        RaiseEvent StatusChanged("WK TX " & b.ToString("X2"))
                    End If
                End While
            Loop
        Catch ex As Exception
            ' An unexpected exception ends the consumer; bytes queued after that are never
            ' written.
            RaiseEvent StatusChanged($"{_label}: upstream consumer error: {ex.Message}")
        End Try
    End Function

End Class
End Namespace
