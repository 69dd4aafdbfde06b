Imports System.IO.Ports
Imports System.Threading

Namespace CW1
''' <summary>
''' PTT footswitch read from one of the COM port's handshake input lines (CTS, DSR or
''' DCD). The supply pin (DTR or RTS) is raised at open, so a normally-open pedal that
''' connects the input to it drives the input high while pressed. A normally-closed
''' pedal inverts that polarity ("pressed" means the line reads low).
''' </summary>
Public NotInheritable Class ClassSerialFootswitch
    Implements IDisposable

    ''' <summary>Poll period (ms) at which the pin state is sampled.</summary>
    Public Const PollIntervalMs = 10

    ''' <summary>
    ''' Debounce lockout (ms): a new pedal state is accepted only when at least this
    ''' long has passed since the last accepted change.
    ''' </summary>
    Public Const DebounceLockoutMs = 30

    ''' <summary>Interval (ms) between port-open retries after a failure.</summary>
    Public Const ReopenIntervalMs = 2000

    Public Event PedalStateChanged(isPressed As Boolean)

    ''' <summary>Link status change and the detail behind it (empty when not
    ''' applicable).</summary>
    Public Event StatusChanged(status As FootswitchStatus, detail As String)

    ''' <summary>Short human-readable message (troubleshooting detail).</summary>
    Public Event DebugLog(message As String)

    ''' <summary>Which handshake line is sampled as the footswitch input.</summary>
    Public Enum InputLine
        Cts
        Dsr
        Dcd
    End Enum

    ''' <summary>Which pin is raised as the footswitch supply.</summary>
    Public Enum SupplyLine
        Dtr
        Rts
    End Enum

    ''' <summary>Link status for the status display and debug log.</summary>
    Public Enum FootswitchStatus
        Stopped          ' not running
        Released         ' pedal up
        Pressed          ' pedal down
        PortUnavailable  ' COM port absent/busy/gone; open attempts will be retried
    End Enum

    Private ReadOnly _sync As New Object()
    ' Serializes event raising between the poll and Stop.
    Private ReadOnly _eventSync As New Object()
    ' Bumped by Stop so a poll from an earlier run raises nothing afterwards.
    Private _runId As Long
    Private ReadOnly _clock As Stopwatch = Stopwatch.StartNew()

    Private _portName As String = ""
    Private _line As InputLine = InputLine.Cts
    Private _pressedHigh As Boolean = True
    Private _dtrHigh As Boolean = True  ' supply pin state: True = high
    Private _rtsHigh As Boolean = False
    Private _isRunning As Boolean = False

    Private _port As SerialPort
    Private _timer As Threading.Timer
    Private _pollBusy As Integer
    Private _pressed As Boolean      ' current debounced pedal state
    ''' <summary>
    ''' Half of Long.MinValue keeps nowMs - lastEdgeMs from overflowing, which would throw under
    ''' VB's checked arithmetic. The difference stays huge, so the first change after a reset passes
    ''' the lockout.
    ''' </summary>
    Private _lastEdgeMs As Long = Long.MinValue \ 2
    Private _nextReopenMs As Long

    Private _status As FootswitchStatus = FootswitchStatus.Stopped
    Private _statusDetail As String = ""
    Private _lastErrorDetail As String = ""

    ''' <summary>Debounced pedal state (True = pressed), for UI sync; live pedal changes
    ''' arrive via PedalStateChanged.</summary>
    Public ReadOnly Property IsPressed As Boolean
        Get
            SyncLock _sync
                Return _pressed
            End SyncLock
        End Get
    End Property

    ''' <summary>Current link status.</summary>
    Public ReadOnly Property Status As FootswitchStatus
        Get
            SyncLock _sync
                Return _status
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property IsRunning As Boolean
        Get
            SyncLock _sync
                Return _isRunning
            End SyncLock
        End Get
    End Property


    ''' <summary>Parses the saved line name; unrecognised values fall back to CTS.</summary>
    Public Shared Function ParseInputLine(value As String) As InputLine
        Select Case (If(value, "")).Trim().ToUpperInvariant()
            Case "DSR" : Return InputLine.Dsr
            ' "CD" is accepted as an alias for DCD.
            Case "DCD", "CD" : Return InputLine.Dcd
            Case Else : Return InputLine.Cts
        End Select
    End Function

    Public Shared Function InputLineName(line As InputLine) As String
        Select Case line
            Case InputLine.Dsr : Return "DSR"
            Case InputLine.Dcd : Return "DCD"
            Case Else : Return "CTS"
        End Select
    End Function

    ''' <summary>Parses the saved line name; unrecognised values fall back to DTR.</summary>
    Public Shared Function ParseSupplyLine(value As String) As SupplyLine
        Return If(String.Equals((If(value, "")).Trim(), "RTS",
            StringComparison.OrdinalIgnoreCase), SupplyLine.Rts, SupplyLine.Dtr)
    End Function

    Public Shared Function SupplyLineName(line As SupplyLine) As String
        Return If(line = SupplyLine.Rts, "RTS", "DTR")
    End Function

    ''' <summary>
    ''' One debounce step (pure logic; testable). A state change is accepted only
    ''' when at least DebounceLockoutMs have passed since the last accepted change;
    ''' otherwise the current state is kept. Returns the debounced state to commit
    ''' and updates <paramref name="lastEdgeMs"/> on every accepted transition.
    ''' </summary>
    Public Shared Function DebounceStep(currentPressed As Boolean, rawPressed As Boolean,
                                        nowMs As Long, ByRef lastEdgeMs As Long) As Boolean
        If rawPressed = currentPressed Then Return currentPressed
        ' For example, with the last accepted change at 1000 ms, a change seen at 1020 ms is kept
        ' out (20 < 30) and one seen at 1030 ms is accepted. A rejected change that persists is
        ' picked up by a later 10 ms poll.
        If nowMs - lastEdgeMs < DebounceLockoutMs Then Return currentPressed
        lastEdgeMs = nowMs
        Return rawPressed
    End Function

    ''' <summary>
    ''' Starts watching the chosen input line on <paramref name="portName"/>, raising
    ''' the <paramref name="supply"/> pin. A normally-open pedal reads high while
    ''' pressed; <paramref name="normallyClosed"/> inverts that. Safe to call if
    ''' already running (restarts with the new settings). Opening is retried
    ''' automatically, so an absent or busy port is reported via PortUnavailable and
    ''' recovers on its own.
    ''' </summary>
    Public Sub Start(portName As String, line As InputLine, supply As SupplyLine,
                     normallyClosed As Boolean)
        ' Stop releases the old timer and port first, and it raises release and Stopped events if
        ' it was running.
        [Stop]()
        SyncLock _sync
            _portName = (If(portName, "")).Trim()
            _line = line
            _pressedHigh = Not normallyClosed
            ' Exactly one supply pin is driven high.
            _dtrHigh = (supply = SupplyLine.Dtr)
            _rtsHigh = (supply = SupplyLine.Rts)
            _pressed = False
            _lastEdgeMs = Long.MinValue \ 2
            _nextReopenMs = 0
            _isRunning = True
            ' A due time of 0, together with _nextReopenMs = 0, makes the first poll try to open
            ' the port at once.
            _timer = New Threading.Timer(AddressOf PollCallback, Nothing, 0, PollIntervalMs)
        End SyncLock

        Log($"Start port={_portName} input={InputLineName(line)} supply={SupplyLineName(supply)} " &
            $"pedal={If(normallyClosed, "normally closed (pressed = Low)", "normally open (pressed = High)")} " &
            $"DTR={If(_dtrHigh, "High", "Low")} RTS={If(_rtsHigh, "High", "Low")} " &
            $"poll={PollIntervalMs} ms lockout={DebounceLockoutMs} ms")
    End Sub

    ''' <summary>Stops watching, releases the pedal if pressed and closes the port if
    ''' open.</summary>
    Public Sub [Stop]()
        Dim wasRunning As Boolean
        Dim wasPressed As Boolean
        SyncLock _sync
            wasRunning = _isRunning
            _isRunning = False
            Volatile.Write(_runId, _runId + 1)
            Try
                _timer?.Dispose()
            Catch
            End Try
            _timer = Nothing
            ClosePortLocked()
            wasPressed = _pressed
            _pressed = False
        End SyncLock
        ' Events fire only when running changes to stopped, so repeated Stop or Dispose calls stay
        ' silent.
        SyncLock _eventSync
            If wasRunning Then
                If wasPressed Then RaisePedal(False)
                SetStatus(FootswitchStatus.Stopped, "")
                Log("Stopped")
            End If
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    ''' <summary>
    ''' Poll, debounce, events and open attempts run on the shared thread pool
    ''' through one non-reentrant timer callback. Pin-changed events only kick an
    ''' immediate poll.
    ''' </summary>
    Private Sub PollCallback(state As Object)
        ' Timer callbacks can overlap when a poll outlasts 10 ms or PinChanged forces an early
        ' one. This flag drops the overlapping call, and Finally clears it even on the early
        ' Returns.
        If Interlocked.Exchange(_pollBusy, 1) = 1 Then Return
        Try
            Dim toRaise As Boolean? = Nothing
            Dim newStatus As FootswitchStatus? = Nothing
            Dim statusDetail As String = ""
            Dim logMessage As String = Nothing
            Dim runId As Long
            SyncLock _sync
                ' A callback already queued when Stop ran ends here once it gets _sync.
                If Not _isRunning Then Return
                runId = _runId
                Dim nowMs = _clock.ElapsedMilliseconds

                If _port Is Nothing Then
                    ' Port not open: retry it on its back-off schedule.
                    If nowMs < _nextReopenMs Then Return
                    Dim openError = TryOpenPortLocked()
                    If openError IsNot Nothing Then
                        ' For example, a failure at 5000 ms means the next open is tried on the
                        ' first poll at or after 7000 ms.
                        _nextReopenMs = nowMs + ReopenIntervalMs
                        ' Only a new status or a different failure text is reported, so the 2 s
                        ' retries do not repeat the same log line.
                        If _status <> FootswitchStatus.PortUnavailable OrElse _statusDetail <> openError Then
                            newStatus = FootswitchStatus.PortUnavailable
                            statusDetail = openError
                            logMessage =
                                $"Open {_portName} failed: {openError} [{_lastErrorDetail}] (retry every {ReopenIntervalMs} ms)"
                        End If
                    Else
                        ' Just opened: take the pedal's current state without raising
                        ' an edge, and start the debounce clock from now.
                        Dim initialPressed As Boolean = False
                        Dim initialError = TryReadPressedLocked(initialPressed)
                        If initialError IsNot Nothing Then
                            ClosePortLocked()
                            _nextReopenMs = nowMs + ReopenIntervalMs
                            newStatus = FootswitchStatus.PortUnavailable
                            statusDetail = initialError
                            logMessage = $"Read {_portName} failed after open: {initialError} [{_lastErrorDetail}]"
                        Else
                            _pressed = initialPressed
                            ' Starting the lockout at open means changes in the first 30 ms after
                            ' opening are ignored.
                            _lastEdgeMs = nowMs
                            newStatus = If(initialPressed, FootswitchStatus.Pressed, FootswitchStatus.Released)
                            statusDetail = If(initialPressed, "held at start", "")
                            logMessage = $"Opened {_portName}; input {InputLineName(_line)} reads " &
                                $"{If(initialPressed, "pressed", "released")} at open (no edge raised)"
                        End If
                    End If
                Else
                    ' Port open: read the line; if the port has gone away, drop it and
                    ' let the retry branch take over.
                    Dim pressed As Boolean = False
                    Dim readError = TryReadPressedLocked(pressed)
                    If readError IsNot Nothing Then
                        ClosePortLocked()
                        _nextReopenMs = nowMs + ReopenIntervalMs
                        ' A lost port forces a release event so listeners are not left holding a
                        ' pressed pedal.
                        If _pressed Then toRaise = False
                        _pressed = False
                        newStatus = FootswitchStatus.PortUnavailable
                        statusDetail = readError
                        logMessage =
                            $"Read {_portName} failed: {readError} [{_lastErrorDetail}] - pedal released, retrying"
                    Else
                        ' Normal case: debounce, then report an accepted change
                        Dim accepted = DebounceStep(_pressed, pressed, nowMs, _lastEdgeMs)
                        If accepted <> _pressed Then
                            _pressed = accepted
                            toRaise = accepted
                            newStatus = If(accepted, FootswitchStatus.Pressed, FootswitchStatus.Released)
                            logMessage = $"Pedal {If(accepted, "PRESSED", "RELEASED")} ({InputLineName(_line)} " &
                                         $"{If(pressed = _pressedHigh, "high", "low")})"
                        End If
                    End If
                End If
            End SyncLock

            ' The events are raised after _sync is released, so handlers never run under the lock.
            ' The order is always log, pedal, then status. Nothing is raised once Stop has run.
            SyncLock _eventSync
                If Volatile.Read(_runId) <> runId Then Return
                If logMessage IsNot Nothing Then Log(logMessage)
                If toRaise.HasValue Then RaisePedal(toRaise.Value)
                If newStatus.HasValue Then SetStatus(newStatus.Value, statusDetail)
            End SyncLock
        Catch ex As Exception
            Log("Poll error: " & ex.Message)
        Finally
            Interlocked.Exchange(_pollBusy, 0)
        End Try
    End Sub

    ''' <summary>Opens the port at 9600 8N1 with the configured supply pin raised.
    ''' Returns Nothing on success or a short status-display text on failure (full
    ''' exception detail in _lastErrorDetail for the debug log) (requires _sync).</summary>
    Private Function TryOpenPortLocked() As String
        _lastErrorDetail = ""
        ' An empty name never opens a port, but it is still reported and retried on the normal
        ' schedule.
        If _portName = "" Then Return "No COM port"
        Dim p As SerialPort = Nothing
        Try
            ' With Handshake.None the RTS and DTR lines stay under manual control. Hardware
            ' handshaking would make setting RtsEnable throw.
            p = New SerialPort(_portName, 9600, Parity.None, 8, StopBits.One) With {
                .Handshake = Handshake.None,
                .DtrEnable = _dtrHigh,
                .RtsEnable = _rtsHigh,
                .ReadTimeout = 100,
                .WriteTimeout = 100
            }
            p.Open()
            ' Re-assert the supply pin state after open.
            p.DtrEnable = _dtrHigh
            p.RtsEnable = _rtsHigh
            ' The handler is attached only after a successful open. ClosePortLocked detaches it.
            AddHandler p.PinChanged, AddressOf Port_PinChanged
            _port = p
            Return Nothing
        Catch ex As UnauthorizedAccessException
            SafeDisposePort(p)
            _lastErrorDetail = ex.Message
            Return $"{_portName} in use"
        Catch ex As IO.IOException
            SafeDisposePort(p)
            _lastErrorDetail = ex.Message
            Return $"{_portName} not found"
        Catch ex As ArgumentException
            SafeDisposePort(p)
            _lastErrorDetail = ex.Message
            Return $"{_portName} invalid"
        Catch ex As Exception
            SafeDisposePort(p)
            _lastErrorDetail = $"{ex.GetType().Name}: {ex.Message}"
            Return $"{_portName} error"
        End Try
    End Function

    ''' <summary>Reads the chosen handshake line; True while it reads as pressed.
    ''' Returns a status-display text (detail of the failure in _lastErrorDetail)
    ''' when the port is gone or the read fails (requires _sync).</summary>
    Private Function TryReadPressedLocked(ByRef pressed As Boolean) As String
        Try
            Dim p = _port
            ' For example, this returns "COM3 closed" when the name is COM3.
            If p Is Nothing OrElse Not p.IsOpen Then Return $"{_portName} closed"
            Dim held As Boolean
            Select Case _line
                Case InputLine.Dsr : held = p.DsrHolding
                Case InputLine.Dcd : held = p.CDHolding
                Case Else : held = p.CtsHolding
            End Select
            ' For a normally-closed pedal _pressedHigh is False, so a low line (held False) reads
            ' as pressed.
            pressed = (held = _pressedHigh)
            Return Nothing
        Catch ex As Exception
            ' Any read failure: report the port lost.
            _lastErrorDetail = $"{ex.GetType().Name}: {ex.Message}"
            Return $"{_portName} lost"
        End Try
    End Function

    Private Sub Port_PinChanged(sender As Object, e As SerialPinChangedEventArgs)
        Try
            ' PinChanged runs on the port's own event thread. It only reschedules the timer, so
            ' reading and debouncing stay in the single poll callback. Volatile.Read is used
            ' because _timer is written under _sync on other threads.
            Dim t = Volatile.Read(_timer)
            ' Change on a timer that Stop already disposed throws, and the empty Catch absorbs
            ' that.
            t?.Change(0, PollIntervalMs)
        Catch
        End Try
    End Sub

    ''' <summary>Closes and disposes the open port (requires _sync).</summary>
    Private Sub ClosePortLocked()
        Dim p = _port
        _port = Nothing
        If p IsNot Nothing Then
            Try
                ' The handler is detached before disposal so a late pin event from this port does
                ' not kick polls.
                RemoveHandler p.PinChanged, AddressOf Port_PinChanged
            Catch
            End Try
            SafeDisposePort(p)
        End If
    End Sub

    Private Shared Sub SafeDisposePort(port As SerialPort)
        If port Is Nothing Then Return
        Try
            If port.IsOpen Then
                ' The supply pins are dropped before Close so the pedal is left unpowered.
                port.DtrEnable = False
                port.RtsEnable = False
                port.Close()
            End If
        Catch
        End Try
        ' Dispose is attempted even when lowering the pins or Close threw.
        Try
            port.Dispose()
        Catch
        End Try
    End Sub

    Private Sub SetStatus(status As FootswitchStatus, detail As String)
        SyncLock _sync
            ' The stored detail is what the retry branch compares against to suppress repeats.
            _status = status
            _statusDetail = If(detail, "")
        End SyncLock
        Try
            RaiseEvent StatusChanged(status, If(detail, ""))
        Catch ex As Exception
            Log("StatusChanged handler failed: " & ex.Message)
        End Try
    End Sub

    Private Sub RaisePedal(isPressed As Boolean)
        Try
            RaiseEvent PedalStateChanged(isPressed)
        Catch ex As Exception
            Log("PedalStateChanged handler failed: " & ex.Message)
        End Try
    End Sub

    Private Sub Log(message As String)
        Try
            ' Handler failures are swallowed here because Log is also called from the catch paths
            ' and must never throw.
            RaiseEvent DebugLog(message)
        Catch
        End Try
    End Sub

End Class
End Namespace
