Imports System.Threading

Namespace CW1
    ''' <summary>
    ''' Denkovi USB relay board as a simple, fully stateful 8-relay switch panel. Every relay
    ''' owns its state.
    '''
    ''' The NAME of a relay is what makes a button point at it. The frontend shows only relays
    ''' whose name is filled in. A relay without a name is NOT remote controlled and is refused
    ''' here. There is exactly one button per relay, so pressing one cannot steal another relay's
    ''' state.
    '''
    ''' The ONLY logic that applies: relays of the interlock group must never be on together.
    ''' Switching one on first switches off every other lit relay of the group (break-before-make).
    '''
    ''' The protocol is hidden in <see cref="ClassDenkoviUsbRelayBoard"/>. Outputs are read back,
    ''' so other tools switching the board directly show up in the frontend within a second.
    '''
    ''' Caveats:
    '''   - STOPPING the adapter leaves all relays exactly as they are. The outputs at stop are
    '''     noted into RAM (valid for 10 s) and restored when the board opens again, in case the
    '''     reopen changed them.
    '''   - the board is polled once a second. While it is not reachable, the open is retried
    '''     every 5 seconds.
    '''</summary>
    Public Class ClassAuxDevDenkoviRelay
        Inherits ClassAuxDeviceAdapterBase

        Public Const RelayCount As Integer = 8

        ' Pause between "switch the other interlock relays off" and "now switch the new one on",
        ' so that two interlock relays never draw current at the same time.
        Private Const BreakBeforeMakeMs As Integer = 50
        ' How fast the physically lit outputs are read back. This is also how fast changes made by
        ' other tools get picked up. A board that is not reachable thus reports an error only once
        ' per second.
        Private Const PollIntervalMs As Integer = 1000
        ' While the board is not reachable, the open is only retried this often.
        Private Const ReopenIntervalMs As Integer = 5000

        ' On Stop the relays are deliberately left as they are. Reopening the board can change the
        ' outputs, so at Stop the outputs are noted into RAM. If the board comes back within this
        ' window and the outputs differ, they are restored once. Beyond the window the board is
        ' left entirely alone.
        Private Shared ReadOnly RestoreWindow As TimeSpan = TimeSpan.FromSeconds(10)
        ''' <summary>
        ''' Shared, and keyed by serial number ignoring case, so a new adapter instance for the same
        ''' board finds the mark left by the previous one's Stop.
        ''' </summary>
        Private Shared ReadOnly _lastOutputsAtStop As New Dictionary(Of String, (Byte, Date))(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly _lastOutputsLock As New Object()

        Private ReadOnly _config As DenkoviRelayConfig
        Private ReadOnly _board As ClassDenkoviUsbRelayBoard
        ''' <summary>
        ''' A SemaphoreSlim is used instead of SyncLock because SendCommandAsync awaits the
        ''' break-before-make delay while holding it, and SyncLock cannot span an Await.
        ''' </summary>
        Private ReadOnly _boardLock As New SemaphoreSlim(1, 1)
        Private ReadOnly _switchModel As AuxSwitchModel
        ' Relays that must never be lit together.
        Private ReadOnly _interlockMask As Byte
        ''' <summary>
        ''' Nothing means the outputs are unknown, the board being closed or unreadable.
        ''' </summary>
        Private _lastOutputs As Byte?
        ' Last reported error text. The frontend gets every error only ONCE, not every poll
        ' second.
        Private _lastReportedError As String

        Public Sub New(config As DenkoviRelayConfig)
            MyBase.New("", 0)
            _config = If(config, New DenkoviRelayConfig())
            _board = New ClassDenkoviUsbRelayBoard(_config.SerialNumber)

            ' Entries that are missing or not marked Interlock stay outside the group.
            Dim interlock As Integer = 0
            For nr As Integer = 1 To RelayCount
                Dim entry As DenkoviRelayEntry = GetEntry(nr)
                If entry IsNot Nothing AndAlso entry.Interlock Then
                    interlock = interlock Or ClassDenkoviUsbRelayBoard.RelayBit(nr)
                End If
            Next
            _interlockMask = CByte(interlock)

            ' ModelId is set by SetSlot()
            _switchModel = New AuxSwitchModel() With {
                .DeviceName = If(String.IsNullOrWhiteSpace(_config.DeviceName), "Relays", _config.DeviceName.Trim()),
                .Label1 = GetLabel(1),
                .Label2 = GetLabel(2),
                .Label3 = GetLabel(3),
                .Label4 = GetLabel(4),
                .Label5 = GetLabel(5),
                .Label6 = GetLabel(6),
                .Label7 = GetLabel(7),
                .Label8 = GetLabel(8),
                .Label9 = "",
                .Label10 = "",
                .States = New String("-"c, RelayCount)
            }
        End Sub

        Public Sub SetSlot(slotNr As Integer)
            _switchModel.ModelId = $"SWITCH_{slotNr}"
        End Sub

        Public Overrides Function StartAsync() As Task
            If IsRunning Then
                Return Task.CompletedTask
            End If
            _cts = New CancellationTokenSource()
            IsRunning = True
            Dim interlockText As String = If(_interlockMask = 0, "none", ClassDenkoviUsbRelayBoard.FormatRelays(_interlockMask))
            ' Name of every relay. This shows which relays are remote controlled.
            RaiseDebugMessage($"Denkovi relays: started — device='{_switchModel.DeviceName}', board='{_config.SerialNumber}', interlock group={interlockText}, " &
                              $"names: {String.Join(", ", Enumerable.Range(1, RelayCount).Select(Function(n) $"{n}='{GetLabel(n)}'"))}")
            RaiseSwitchModelUpdated(_switchModel.Clone())
            Dim token = _cts.Token
            ' Not awaited. StartAsync returns at once and the loop catches its own exceptions per
            ' iteration.
            Task.Run(Function() RunLoopAsync(token))
            Return Task.CompletedTask
        End Function

        Public Overrides Sub [Stop]()
            If Not IsRunning Then Return
            Try
                _cts?.Cancel()
            Catch
            End Try
            ' Relays are left completely untouched. A stop must not cut a relay during an ongoing
            ' QSO. Only the physically lit outputs at stop get noted into RAM, so that a FAST reopen
            ' can undo a change caused by opening the board.
            _boardLock.Wait()
            Try
                If _board.IsOpen Then
                    Dim lit As Byte? = _board.ReadRelays()
                    If lit.HasValue Then
                        SyncLock _lastOutputsLock
                            _lastOutputsAtStop(_config.SerialNumber) = (lit.Value, Date.UtcNow)
                        End SyncLock
                        RaiseDebugMessage($"Denkovi relays: outputs at stop {ClassDenkoviUsbRelayBoard.FormatRelays(lit.Value)}.")
                    End If
                End If
                _board.Close()
            Finally
                _boardLock.Release()
            End Try
            IsRunning = False
            RaiseDebugMessage("Denkovi relays: stopped (relays left as they are).")
        End Sub

        ''' <summary>
        ''' Polling is done by RunLoopAsync instead.
        ''' </summary>
        Protected Overrides Function PollDeviceAsync(ct As CancellationToken) As Task
            Return Task.CompletedTask
        End Function

        ' Opens the board and reads back its outputs. Nothing is switched on connect: we take
        ' what the board shows. There is one exception. If outputs were noted at a recent Stop
        ' (within RestoreWindow) and the reopen changed them, they are restored once.
        Private Function OpenBoard() As Boolean
            Dim openError As String = _board.Open()
            If openError IsNot Nothing Then
                ReportError(openError)
                PublishOutputs(Nothing)
                Return False
            End If
            ' A board that opens but cannot be read is closed again so the loop retries the open.
            Dim onNow As Byte? = _board.ReadRelays()
            If Not onNow.HasValue Then
                _board.Close()
                ReportError($"Relay board {_config.SerialNumber}: opened but the outputs could not be read.")
                PublishOutputs(Nothing)
                Return False
            End If
            ' The mark from the stop is used only once, and only within the restore window.
            Dim atStop As (Byte, Date)
            atStop = Nothing
            Dim hasMark As Boolean
            SyncLock _lastOutputsLock
                ' The mark is removed whenever it is found, even when expired or equal, so it is
                ' used at most once.
                hasMark = _lastOutputsAtStop.TryGetValue(_config.SerialNumber, atStop)
                If hasMark Then _lastOutputsAtStop.Remove(_config.SerialNumber)
            End SyncLock
            ' Example: stop at t, reopen at t+4 s with different outputs restores them; reopen at
            ' t+12 s drops the mark and writes nothing.
            If hasMark AndAlso (Date.UtcNow - atStop.Item2) <= RestoreWindow AndAlso onNow.Value <> atStop.Item1 Then
                RaiseDebugMessage($"Denkovi relays: reopen changed the outputs {ClassDenkoviUsbRelayBoard.FormatRelays(atStop.Item1)} -> {ClassDenkoviUsbRelayBoard.FormatRelays(onNow.Value)} — restoring after the adapter restart.")
                ' The write result is ignored here; the re-read below decides what gets published
                ' and returned.
                _board.WriteRelays(atStop.Item1)
                onNow = _board.ReadRelays()
            End If
            ' Board online again. The next error episode is worth reporting once more.
            _lastReportedError = Nothing
            RaiseDebugMessage($"Denkovi relays: board {_config.SerialNumber} open (sync bit-bang), outputs {(If(onNow.HasValue, ClassDenkoviUsbRelayBoard.FormatRelays(onNow.Value), "?"))}.")
            PublishOutputs(onNow)
            ' Returns False when the re-read after a restore fails, even though the board stays
            ' open; the next poll then reads it again.
            Return onNow.HasValue
        End Function

        ' Plans the toggle of a relay under the interlock rule. A lit relay is simply switched off.
        ' Before an interlock relay goes on, the other lit interlock relays go off first.
        ' breakFirst then carries that intermediate state for the break-before-make pause.
        Public Shared Function PlanToggle(current As Byte, relayNr As Integer, interlockMask As Byte, ByRef breakFirst As Byte?) As Byte
            ' Nothing means no intermediate write is needed.
            breakFirst = Nothing
            Dim mask As Byte = ClassDenkoviUsbRelayBoard.RelayBit(relayNr)
            ' A lit relay is only switched off, even when it is in the interlock group; the others
            ' keep their state.
            If (current And mask) <> 0 Then
                Return CByte(current And Not mask)     ' plain switch off
            End If
            Dim victims As Byte = 0
            ' Only a relay inside the interlock group pushes others off. Example: relays 2 and 3
            ' are in the group, 2 and 5 are lit; pressing 3 plans an intermediate state with 2 off
            ' and 5 still lit, then 3 added.
            If (interlockMask And mask) <> 0 Then
                victims = CByte(current And interlockMask And Not mask)
            End If
            If victims = 0 Then
                Return CByte(current Or mask)          ' nothing in the way - just switch on
            End If
            Dim stepOut As Byte = CByte(current And Not victims)
            breakFirst = stepOut
            Return CByte(stepOut Or mask)
        End Function

        ' Maps the open failure kind to the result text for a button press on an unreachable board.
        Public Shared Function OfflineResultText(kind As ClassDenkoviUsbRelayBoard.OpenFailureKind, comPort As String) As String
            Select Case kind
                Case ClassDenkoviUsbRelayBoard.OpenFailureKind.InUse
                    Return If(String.IsNullOrEmpty(comPort), "BOARD IN USE", $"BOARD IN USE ({comPort})")
                Case ClassDenkoviUsbRelayBoard.OpenFailureKind.NotFound
                    Return "BOARD NOT FOUND"
                ' Any other failure kind falls back to the generic offline text.
                Case Else
                    Return "BOARD OFFLINE"
            End Select
        End Function

        ' A failed write closes the board, so that the poll loop reopens it.
        Private Sub FailWrite(relayNr As Integer)
            ' Called with _boardLock held. Closing makes the poll loop reopen the board after the
            ' reopen interval.
            _board.Close()
            PublishOutputs(Nothing)
            ReportError($"Relay board {_config.SerialNumber}: write failed while switching relay {relayNr}.")
            SendResult(relayNr, "WRITE FAILED")
        End Sub

        Private Sub PublishOutputs(outputs As Byte?)
            Dim states As String = If(outputs.HasValue, ClassDenkoviUsbRelayBoard.FormatRelays(outputs.Value), New String("-"c, RelayCount))
            ' Publishing Nothing shows dashes, the same as the initial state, so an unreachable
            ' board at start raises no extra update.
            Dim changed As Boolean = (Not Nullable.Equals(_lastOutputs, outputs)) OrElse
                                     (Not String.Equals(_switchModel.States, states, StringComparison.Ordinal))
            ' Kept even when nothing changed, so the next comparison starts from the latest value.
            _lastOutputs = outputs
            If Not changed Then Return
            _switchModel.States = states
            RaiseSwitchModelUpdated(_switchModel.Clone())
        End Sub

        ' Result of BTN_<relayNr>. SwitchId = that relay number (1-8).
        Private Sub SendResult(relayNr As Integer, status As String)
            RaiseRawPayload(ClassAuxDevicePayload.SerializeSwitchResult(_switchModel.ModelId, relayNr, status))
        End Sub

        Private Sub ReportError(text As String)
            ' The same text again only goes to the debug log. A different text replaces it, so
            ' alternating errors are each raised once per switch. OpenBoard clears it on success.
            If String.Equals(text, _lastReportedError, StringComparison.Ordinal) Then
                RaiseDebugMessage($"Denkovi relays: {text}")
            Else
                _lastReportedError = text
                RaiseDeviceError(text)
            End If
        End Sub

        Private Function DescribeRelays(mask As Byte) As String
            Dim parts As New List(Of String)()
            For nr As Integer = 1 To RelayCount
                If (mask And ClassDenkoviUsbRelayBoard.RelayBit(nr)) <> 0 Then
                    parts.Add($"relay {nr} '{GetLabel(nr)}'")
                End If
            Next
            Return String.Join(", ", parts)
        End Function

        Private Function GetEntry(relayNr As Integer) As DenkoviRelayEntry
            If _config.Relays Is Nothing Then Return Nothing
            ' Relay numbers are 1-based, the list 0-based. A missing or short list leaves the
            ' relay unnamed and outside the interlock group.
            Dim i As Integer = relayNr - 1
            If i < 0 OrElse i >= _config.Relays.Count Then Return Nothing
            Return _config.Relays(i)
        End Function

        Private Function GetLabel(relayNr As Integer) As String
            ' A name of only spaces counts as no name, so the relay is refused.
            Return If(GetEntry(relayNr)?.Name, "").Trim()
        End Function

        ' ------------------------------------------------------------------------------------------
        '  poll loop: regular, independent of BTN_ commands
        ' ------------------------------------------------------------------------------------------
        Private Async Function RunLoopAsync(ct As CancellationToken) As Task
            While Not ct.IsCancellationRequested
                Dim wait As Integer = PollIntervalMs
                Await _boardLock.WaitAsync().ConfigureAwait(False)
                Try
                    ' Checked again after the lock, because Stop may have cancelled while this
                    ' iteration waited.
                    If ct.IsCancellationRequested Then Exit While
                    If Not _board.IsOpen Then
                        ' A failed open waits the reopen interval instead of the poll interval.
                        If Not OpenBoard() Then wait = ReopenIntervalMs
                    Else
                        ' The read brings the physically lit outputs to the frontend. A read failure
                        ' is treated as a vanished board: close, report the error, and reopen after
                        ' ReopenIntervalMs.
                        Dim onNow As Byte? = _board.ReadRelays()
                        If onNow.HasValue Then
                            PublishOutputs(onNow)
                        Else
                            _board.Close()
                            ReportError($"Relay board {_config.SerialNumber}: read failed — board unplugged or powered off? Retrying every {ReopenIntervalMs \ 1000} s.")
                            PublishOutputs(Nothing)
                            wait = ReopenIntervalMs
                        End If
                    End If
                Catch ex As Exception
                    ReportError($"Relay board {_config.SerialNumber}: {ex.Message}")
                    Try
                        _board.Close()
                    Catch
                    End Try
                    PublishOutputs(Nothing)
                    wait = ReopenIntervalMs
                Finally
                    _boardLock.Release()
                End Try
                ' WhenAny keeps the cancelled delay from throwing; the While condition then ends
                ' the loop.
                Await Task.WhenAny(Task.Delay(wait, ct)).ConfigureAwait(False)
            End While
        End Function

        ' ------------------------------------------------------------------------------------------
        '  incoming button commands (BTN_<relayNr>, SwitchId = relay number)
        ' ------------------------------------------------------------------------------------------
        Public Overrides Async Function SendCommandAsync(command As String) As Task
            If String.IsNullOrWhiteSpace(command) Then Return
            ' Commands are matched case-insensitively, and the number is parsed as an integer, so
            ' "btn_03" also reaches relay 3.
            Dim cmd As String = command.Trim().ToUpperInvariant()
            If Not cmd.StartsWith("BTN_") Then
                RaiseDebugMessage($"Denkovi relays: unknown command '{command}'.")
                Return
            End If
            Dim nr As Integer
            If Not Integer.TryParse(cmd.Substring(4), nr) OrElse nr < 1 OrElse nr > RelayCount Then
                RaiseDebugMessage($"Denkovi relays: invalid relay in '{command}'.")
                Return
            End If
            Dim label As String = GetLabel(nr)
            ' The refusal happens before taking the lock, so an unnamed relay never touches the
            ' board.
            If label.Length = 0 Then
                ' Every relay is remote controlled via its name. An unnamed relay is not shown,
                ' so it is not operable either.
                RaiseDebugMessage($"Denkovi relays: BTN_{nr} refused — relay {nr} has no name, so it is not remote controlled.")
                SendResult(nr, "NOT SHOWN")
                Return
            End If

            Await _boardLock.WaitAsync().ConfigureAwait(False)
            Try
                ' No open is attempted here; only the poll loop reopens the board.
                If Not _board.IsOpen Then
                    ' Board not reachable: answer with the text that matches the open failure.
                    Dim offline As String = OfflineResultText(_board.LastOpenFailure, _board.LastComPort)
                    RaiseDebugMessage($"Denkovi relays: BTN_{nr} ('{label}') — board not reachable ({_board.LastOpenFailure}{If(_board.LastComPort.Length > 0, ", " & _board.LastComPort, "")}), answering '{offline}'.")
                    SendResult(nr, offline)
                    Return
                End If
                ' The outputs are read fresh instead of using _lastOutputs, so a change made by
                ' another tool since the last poll is the base of the toggle.
                Dim onNow As Byte? = _board.ReadRelays()
                If Not onNow.HasValue Then
                    _board.Close()
                    PublishOutputs(Nothing)
                    ReportError($"Relay board {_config.SerialNumber}: read failed before switching.")
                    SendResult(nr, "BOARD OFFLINE")
                    Return
                End If
                Dim outputs As Byte = onNow.Value
                ' Taken before planning only for the log line; PlanToggle decides on its own
                ' whether the relay goes on.
                Dim newlyOn As Boolean = (outputs And ClassDenkoviUsbRelayBoard.RelayBit(nr)) = 0
                Dim breakFirst As Byte? = Nothing
                Dim target As Byte = PlanToggle(outputs, nr, _interlockMask, breakFirst)
                ' If interlock relays have to make room, they are switched off first, then the
                ' target output is written as the final state.
                If breakFirst.HasValue Then
                    ' Victims are the relays lit before but off in the intermediate state, i.e.
                    ' the interlock relays being made room for.
                    Dim victims As Byte = CByte(outputs And Not breakFirst.Value)
                    RaiseDebugMessage($"Denkovi relays: interlock — {DescribeRelays(victims)} off before relay {nr} on ({ClassDenkoviUsbRelayBoard.FormatRelays(outputs)} -> {ClassDenkoviUsbRelayBoard.FormatRelays(breakFirst.Value)}).")
                    If Not _board.WriteRelays(breakFirst.Value) Then
                        FailWrite(nr)
                        Return
                    End If
                    ' From here the log shows the step from the intermediate state, not from the
                    ' original outputs.
                    outputs = breakFirst.Value
                    ' The delay runs while _boardLock is still held, so neither the poll loop nor
                    ' another button press can act on the board in its intermediate state.
                    Await Task.Delay(BreakBeforeMakeMs).ConfigureAwait(False)
                End If
                RaiseDebugMessage($"Denkovi relays: BTN_{nr} ('{label}') relay {nr} {(If(newlyOn, "ON", "OFF"))} — {ClassDenkoviUsbRelayBoard.FormatRelays(outputs)} -> {ClassDenkoviUsbRelayBoard.FormatRelays(target)}.")
                If Not _board.WriteRelays(target) Then
                    FailWrite(nr)
                    Return
                End If
                ' The readback, not the target, is published, so a mismatch shows the real state
                ' in the frontend.
                Dim readBack As Byte? = _board.ReadRelays()
                PublishOutputs(readBack)
                If Not readBack.HasValue Then
                    SendResult(nr, "NO READBACK")
                ElseIf readBack.Value <> target Then
                    RaiseDebugMessage($"Denkovi relays: readback {ClassDenkoviUsbRelayBoard.FormatRelays(readBack.Value)} differs from the written {ClassDenkoviUsbRelayBoard.FormatRelays(target)}.")
                    SendResult(nr, "READBACK MISMATCH")
                Else
                    SendResult(nr, "OK")
                End If
            Catch ex As Exception
                ReportError($"Relay board {_config.SerialNumber}: switching relay {nr} failed: {ex.Message}")
                SendResult(nr, $"ERROR: {ex.Message}")
            Finally
                _boardLock.Release()
            End Try
        End Function

    End Class
End Namespace
