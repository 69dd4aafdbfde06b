' Drives a serial antenna-switch controller through a request-and-answer exchange and mirrors its
' state into a shared AuxStackModel. The polling loop calls PollOnce. PollOnce first identifies
' the controller by reading its version, checking the product type and reading a 148-byte
' configuration in two chunks, and after that reads the status each cycle. Commands from
' SendCommandAsync are checked against the last status and configuration, sent, and followed at
' once by a status read. Every port exchange goes through Query under _ioLock, while _stateLock
' guards the cached state and the model, and every published model is a clone taken under that
' lock.
Imports System.Threading

Namespace CW1
    ''' <summary>
    ''' Aux device adapter for the microHAM "micro STACK MAX" antenna switch controller,
    ''' driven over the serial line with the microHAM protocol. Device settings stay in
    ''' the microHAM Device Configurator.
    ''' </summary>
    Public Class ClassAuxDevMicroHamStackMax
        Inherits ClassAuxDeviceAdapterBase

        ''' <summary>
        ''' PollLoopAsync waits PollIntervalMs between cycles while the link is up and
        ''' RetryIntervalMs while it is down; the reopened port also uses PollIntervalMs as its
        ''' write timeout.
        ''' </summary>
        Private Const PollIntervalMs As Integer = 1000
        Private Const RetryIntervalMs As Integer = 2000
        ''' <summary>
        ''' Query waits at most AnswerTimeoutMs in total for a complete answer packet after sending.
        ''' </summary>
        Private Const AnswerTimeoutMs As Integer = 400
        ''' <summary>
        ''' CountMiss marks the link down when the consecutive miss count reaches exactly this
        ''' value.
        ''' </summary>
        Private Const MissesBeforeLinkDown As Integer = 3
        ''' <summary>
        ''' Pause after a lost port before TryReopenPort is attempted.
        ''' </summary>
        Private Const ReconnectDelayMs As Integer = 10000

        ''' <summary>
        ''' The configuration is read as two EEPROM requests: 52 bytes from address 0, then the
        ''' remaining 96 bytes from address 52. Both are copied into one 148-byte buffer at their
        ''' own addresses.
        ''' </summary>
        Private Const ConfigBlockSize As Integer = 148
        Private Const ConfigFirstChunk As Integer = 52
        ''' <summary>
        ''' Memory area compared by MemoryEqualsCurrent: 16 bytes at address 160, with four bytes
        ''' for each of memories 1 to 4.
        ''' </summary>
        Private Const MemoryAddress As Integer = 160
        Private Const MemorySize As Integer = 16

        ''' <summary>
        ''' Assembles answer packets from raw bytes; Query resets it before each request so that
        ''' only the current answer is parsed.
        ''' </summary>
        Private ReadOnly _reader As New ClassMicroHamFrameReader()
        ''' <summary>
        ''' _ioLock serializes port use in Query and TryReopenPort, and _stateLock guards the
        ''' identification flag, miss count, cached status and configuration, and the model. In the
        ''' shown code the two locks are never nested, and no port I/O runs while _stateLock is
        ''' held.
        ''' </summary>
        Private ReadOnly _ioLock As New Object()
        Private ReadOnly _stateLock As New Object()

        ''' <summary>
        ''' Live model. It is changed only under _stateLock, and only clones of it are published.
        ''' </summary>
        Private ReadOnly _model As AuxStackModel
        Private _identified As Boolean = False
        Private _version As MicroHamVersion = Nothing
        Private _config As StackMaxConfigRecord = Nothing
        Private _status As StackMaxStatus = Nothing
        Private _misses As Integer = 0
        ''' <summary>
        ''' Set during a bootloader episode so that the long bootloader message is logged once; it
        ''' is reset when a valid version answer arrives.
        ''' </summary>
        Private _bootloaderReported As Boolean = False
        ''' <summary>
        ''' Raw hex of the last logged status. A status is logged only when it differs, and
        ''' MarkLinkDown clears this so that the first status after recovery is logged again.
        ''' </summary>
        Private _lastStatusHex As String = ""

        Public Sub New(config As StackMaxConfig)
            ' The base adapter gets the COM port name (empty when config is Nothing) and a fixed
            ' 19200 baud.
            MyBase.New(If(config?.ComPort, ""), 19200)
            ' An optional name is trimmed and appended to the display name. The model starts with
            ' the link down and a waiting fault until the first status read succeeds.
            Dim myName As String = (If(config?.Name, "")).Trim()
            _model = New AuxStackModel With {
                .DeviceName = "micro STACK MAX" + (If(myName.Length > 0, " " & myName, "")),
                .LinkUp = False,
                .Fault = "Waiting for the controller"
            }
        End Sub

        ''' <summary>
        ''' ModelId also forms the Tag prefix of every log line.
        ''' </summary>
        Public Sub SetSlot(slotNr As Integer)
            SyncLock _stateLock
                _model.ModelId = $"STACK_{slotNr}"
            End SyncLock
        End Sub

        ''' <summary>
        ''' DTR and RTS stay low, matching the settings TryReopenPort uses when it builds a new
        ''' port.
        ''' </summary>
        Protected Overrides ReadOnly Property UseDtrRts As Boolean
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property Tag As String
            Get
                Return $"STACKMAX[{_model.ModelId}]"
            End Get
        End Property

        ' ============================================================
        ' == Bring-up
        ' ============================================================
        Protected Overrides Function WakeDeviceAsync(ct As CancellationToken) As Task
            ' Starting or restarting forces a fresh identification and clears the miss count, so
            ' the next PollOnce reads version and configuration again before any status.
            Dim modelCopy As AuxStackModel
            SyncLock _stateLock
                _identified = False
                _misses = 0
                modelCopy = _model.Clone()
            End SyncLock
            RaiseDebugMessage($"{Tag}: {_model.DeviceName} on {_portName} @ 19200 8N1, DTR/RTS low.")
            ' Publishes the waiting state to listeners right away, before the first poll.
            RaiseStackModelUpdated(modelCopy)
            Return Task.CompletedTask
        End Function

        Private Sub TryReopenPort()
            Try
                ' Swapping Port under _ioLock keeps Query from using the port while it is being
                ' replaced.
                SyncLock _ioLock
                    ' The new port is 8N1 at the stored baud rate with DTR and RTS off, a 500 ms
                    ' read timeout and a 1000 ms write timeout.
                    Port = New IO.Ports.SerialPort(_portName, _baudRate, IO.Ports.Parity.None, 8, IO.Ports.StopBits.One) With {
                        .ReadTimeout = 500,
                        .WriteTimeout = PollIntervalMs,
                        .DtrEnable = False,
                        .RtsEnable = False
                    }
                    Port.Open()
                End SyncLock
                RaiseDebugMessage($"{Tag}: reopened {_portName}.")
                ' Bringing the device up again clears identification, so the controller is
                ' identified anew on the next poll.
                WakeDeviceAsync(CancellationToken.None).Wait()
            Catch ex As Exception
                ' A failed open leaves the port not open, so PollLoopAsync treats it as lost again
                ' and retries after the next reconnect delay.
                RaiseDeviceError($"Reopen failed on {_portName}: {ex.Message}")
            End Try
        End Sub

        ' ============================================================
        ' == Poll cycle
        ' ============================================================
        Protected Overrides Function PollDeviceAsync(ct As CancellationToken) As Task
            ' The poll runs synchronously on the loop's thread, and the returned task is already
            ' complete.
            PollOnce()
            Return Task.CompletedTask
        End Function

        ''' <summary>One poll cycle: identify the controller if needed, then read + publish the status.</summary>
        Friend Sub PollOnce()
            ' The flag is copied under the lock, and Identify then runs outside the lock because
            ' it does port I/O.
            Dim identified As Boolean
            SyncLock _stateLock
                identified = _identified
            End SyncLock
            ' Status is read only after identification has succeeded, in this cycle or an earlier
            ' one. A failed identification skips the status read until the next cycle.
            If identified OrElse Identify() Then
                ReadStatusAndPublish()
            End If
        End Sub

        ''' <summary>Read the product type and the configuration EEPROM. After that the
        ''' controller answers to get status.</summary>
        Private Function Identify() As Boolean
            ' No answer counts as a miss, and three misses in a row mark the link down.
            Dim reply As MicroHamPacket = Query(ClassMicroHamDeviceProtocol.BuildGetVersion(), "get version")
            If reply Is Nothing Then
                CountMiss()
                Return False
            End If

            ' An &HAE answer is handled as the bootloader case. It still counts as a reply, which
            ' resets the miss count so the link-down path is not taken, but the model shows the
            ' firmware fault and identification is retried every cycle.
            If reply.Command = &HAE Then
                ' A freshly reprogrammed controller runs its bootloader until
                ' the microHAM Device Configurator loads the firmware.
                NoteAnswer()
                If Not _bootloaderReported Then
                    _bootloaderReported = True
                    RaiseDebugMessage($"{Tag}: the controller runs its bootloader (CBL_UNDEF_COM) - its firmware must be loaded with the microHAM Device Configurator.")
                End If
                SetFault("Firmware missing - load it with the microHAM Device Configurator")
                Return False
            End If

            Dim version As MicroHamVersion = Nothing
            ' An answer that does not decode counts as a reply but leaves the controller
            ' unidentified, so the next cycle tries again.
            If Not ClassMicroHamDeviceProtocol.TryDecodeVersion(reply, version) Then
                NoteAnswer()
                RaiseDebugMessage($"{Tag}: unexpected answer to get version: 0x{reply.Command:X2} ({ClassMicroHamDeviceProtocol.ErrorAnswerText(reply.Command)}).")
                Return False
            End If
            NoteAnswer()
            _bootloaderReported = False
            ' BootloaderMinor is shown with its top bit masked off.
            RaiseDebugMessage($"{Tag}: product type {version.ProductType}, hardware {version.HardwareVersion}.{version.MechanicalVersion}, serial {version.SerialNumber}, firmware {version.FirmwareText}, bootloader {version.BootloaderMajor}.{(version.BootloaderMinor And &H7F)}.")

            ' Product type 2 = micro STACK MAX, 1 = micro BAND DECODER
            If version.ProductType <> 2 Then
                ' Any product type other than 2 sets a fault naming what was found, which blocks
                ' status polling.
                Dim otherStack As String = If(version.ProductType = 1, "a micro BAND DECODER", $"product type {version.ProductType}")
                SetFault($"Not a micro STACK MAX ({otherStack})")
                Return False
            End If

            ' If either chunk read fails, identification stops here; ReadEeprom has already
            ' counted a miss or logged the bad answer.
            Dim configData(ConfigBlockSize - 1) As Byte
            If Not ReadConfigChunk(0, ConfigFirstChunk, configData) Then Return False
            If Not ReadConfigChunk(ConfigFirstChunk, ConfigBlockSize - ConfigFirstChunk, configData) Then Return False
            Dim config As StackMaxConfigRecord = ClassMicroHamDeviceProtocol.DecodeConfig(configData)

            ' All decoded configuration goes into the state and the model in one locked step, so
            ' ExecuteCommand never finds _identified set without _config. The model is not
            ' published here; the status read that follows in PollOnce publishes it.
            SyncLock _stateLock
                _version = version
                _config = config
                _identified = True
                _model.Firmware = version.FirmwareText
                _model.StackType = ClassMicroHamDeviceProtocol.StackTypeName(config.StackType)
                _model.SelectableMask = config.SelectableMask
                _model.AntCount = AntennaButtonCount(config)
                _model.AuxAllowedMask = config.AuxAllowedMask
                _model.SplitEnabled = config.SplitEnabled
                _model.MemoryEnabled = config.MemoryModeEnabled
                ' The list is cleared before it is filled, so a re-identification does not append
                ' to the old entries.
                _model.BopList.Clear()
                _model.BopList.AddRange(config.BopList)
                ' Copies four base labels and four memory labels.
                For idx As Integer = 0 To 3
                    _model.Labels(idx) = config.BaseLabels(idx)
                    _model.MemoryLabels(idx) = config.MemoryLabels(idx)
                Next
            End SyncLock

            RaiseDebugMessage($"{Tag}: switch '{_model.StackType}', antennas mask 0x{config.EnabledAntennas:X} ({_model.AntCount} buttons), AUX mask 0x{config.AuxAllowedMask:X}, " &
                              $"BOP list [{String.Join(" ", config.BopList.ConvertAll(Function(b As Integer) "0x" + b.ToString("X2")))}], split {If(config.SplitEnabled, "enabled", "disabled")}, " &
                              $"memory mode {If(config.MemoryModeEnabled, "enabled", "disabled")}, inhibit {config.InhibitTimeMs} ms, " &
                              $"labels [{String.Join("|", config.BaseLabels)}], memory labels [{String.Join("|", config.MemoryLabels)}].")
            Return True
        End Function

        Private Function ReadConfigChunk(address As Integer, size As Integer, target() As Byte) As Boolean
            Dim chunk() As Byte = ReadEeprom(address, size)
            If chunk Is Nothing Then Return False
            ' Copies exactly size bytes to the chunk's own address in target. ReadEeprom has
            ' already checked that at least size bytes came back, and any extra bytes are dropped.
            Array.Copy(chunk, 0, target, address, size)
            Return True
        End Function

        ''' <summary>Read one EEPROM range from the controller.</summary>
        Private Function ReadEeprom(address As Integer, size As Integer) As Byte()
            ' Passing a log name makes Query log the raw request and answer frames.
            Dim reply As MicroHamPacket = Query(ClassMicroHamDeviceProtocol.BuildReadConfig(address, size),
                                                $"read config 0x{address:X4}+{size}")
            If reply Is Nothing Then
                CountMiss()
                Return Nothing
            End If
            ' Any reply resets the miss count, even one that fails the checks below.
            NoteAnswer()
            Dim answerAddr As Integer
            Dim content() As Byte = Nothing
            ' The answer must decode, echo the requested address and carry at least size bytes.
            ' Otherwise Nothing is returned without counting a miss, because a reply did arrive.
            If Not ClassMicroHamDeviceProtocol.TryDecodeReadConfig(reply, answerAddr, content) OrElse answerAddr <> address OrElse content.Length < size Then
                RaiseDebugMessage($"{Tag}: unexpected answer to read config 0x{address:X4}: 0x{reply.Command:X2}, {reply.Content.Length} bytes.")
                Return Nothing
            End If
            Return content
        End Function

        ''' <summary>
        ''' The button count is the position of the highest selectable antenna among the four low
        ''' mask bits, with a minimum of 2. For example, SelectableMask 0b0101 has bits 0 and 2 set
        ''' and gives 3, while a mask of 1 or 0 gives 2.
        ''' </summary>
        Private Shared Function AntennaButtonCount(cfg As StackMaxConfigRecord) As Integer
            Dim count As Integer = 0
            For bit As Integer = 0 To 3
                If (cfg.SelectableMask And (1 << bit)) <> 0 Then count = bit + 1
            Next
            Return Math.Max(2, count)
        End Function

        ' ============================================================
        ' == Status
        ' ============================================================
        ''' <summary>Read one status answer and push the state into the model.</summary>
        Private Sub ReadStatusAndPublish()
            ' Status polls pass no log name, so Query does not log raw frames on every cycle.
            Dim reply As MicroHamPacket = Query(ClassMicroHamDeviceProtocol.BuildGetStackStatus(), Nothing)
            If reply Is Nothing Then
                CountMiss()
                Return
            End If
            NoteAnswer()
            Dim st As StackMaxStatus = Nothing
            If Not ClassMicroHamDeviceProtocol.TryDecodeStackStatus(reply, st) Then
                ' An &HAE answer here drops the identification, so the next PollOnce runs
                ' Identify, which then reports the bootloader state.
                If reply.Command = &HAE Then
                    SyncLock _stateLock
                        _identified = False
                    End SyncLock
                End If
                RaiseDebugMessage($"{Tag}: unexpected answer to get status: 0x{reply.Command:X2} ({ClassMicroHamDeviceProtocol.ErrorAnswerText(reply.Command)}).")
                Return
            End If

            Dim modelCopy As AuxStackModel
            SyncLock _stateLock
                ' Keeps the decoded status for command checks, copies the switch state into the
                ' model, and marks the link up with the fault cleared.
                _status = st
                _model.Rx = st.Rx
                _model.Tx = st.Tx
                _model.AuxMask = st.AuxMask
                _model.Split = st.SplitActive
                _model.Ptt = st.PttActive
                _model.Pending = st.ChangePending
                _model.LinkUp = True
                _model.Fault = ""
                modelCopy = _model.Clone()
            End SyncLock
            ' Logging only on change writes one line per state change instead of one per poll. The
            ' model is still published on every cycle.
            Dim statusHex As String = ClassMicroHamDeviceProtocol.Hex(reply.Content)
            If statusHex <> _lastStatusHex Then
                _lastStatusHex = statusHex
                RaiseDebugMessage($"{Tag}: status {statusHex} - RX {modelCopy.DescribeSelection(modelCopy.Rx)}" &
                                  $"{If(modelCopy.Split, $", TX {modelCopy.DescribeSelection(modelCopy.Tx)}, split on", "")}" &
                                  $"{If(modelCopy.AuxMask <> 0, $", AUX {modelCopy.DescribeSelection(modelCopy.AuxMask)}", "")}" &
                                  $"{If(modelCopy.Ptt, ", PTT", "")}{If(modelCopy.Pending, ", change waits for RX", "")}.")
            End If
            RaiseStackModelUpdated(modelCopy)
        End Sub

        ''' <summary>
        ''' Any answer, valid or not, resets the consecutive miss count.
        ''' </summary>
        Private Sub NoteAnswer()
            SyncLock _stateLock
                _misses = 0
            End SyncLock
        End Sub

        Private Sub CountMiss()
            Dim linkDown As Boolean
            SyncLock _stateLock
                _misses += 1
                ' Using equality raises link down only once. Misses 1 and 2 do nothing, the third
                ' marks the link down, and the fourth and later stay silent until NoteAnswer
                ' resets the count.
                linkDown = (_misses = MissesBeforeLinkDown)
            End SyncLock
            If linkDown Then MarkLinkDown("no answer")
        End Sub

        Private Sub MarkLinkDown(reason As String)
            Dim modelCopy As AuxStackModel
            SyncLock _stateLock
                ' Clearing _identified and _status makes ExecuteCommand reject commands and makes
                ' PollOnce identify the controller again once answers return. PTT and pending are
                ' cleared, while Rx, Tx and AUX keep their last values.
                _identified = False
                _status = Nothing
                _model.LinkUp = False
                _model.Ptt = False
                _model.Pending = False
                _model.Fault = "Not answering - check power and the PC cable"
                modelCopy = _model.Clone()
            End SyncLock
            _lastStatusHex = ""
            RaiseDebugMessage($"{Tag}: link down ({reason}).")
            RaiseStackModelUpdated(modelCopy)
        End Sub

        Private Sub SetFault(text As String)
            Dim modelCopy As AuxStackModel
            SyncLock _stateLock
                ' A fault forces re-identification on the next poll but keeps the cached status
                ' and configuration. ExecuteCommand still rejects commands because _identified is
                ' False.
                _identified = False
                _model.LinkUp = False
                _model.Fault = text
                modelCopy = _model.Clone()
            End SyncLock
            RaiseStackModelUpdated(modelCopy)
        End Sub

        ' ============================================================
        ' == Commands
        ' ============================================================
        Public Overrides Function SendCommandAsync(command As String) As Task
            ' Runs synchronously, including the port exchange and the status read that follows it.
            ExecuteCommand(command)
            Return Task.CompletedTask
        End Function

        ''' <summary>Apply one command. It is checked against the current status and
        ''' configuration and skipped when it makes no sense.</summary>
        Friend Sub ExecuteCommand(command As String)
            ' A Nothing command becomes an empty string, and trimming plus upper-casing let "ant_3
            ' " match "ANT_3".
            Dim cmd As String = (If(command, "")).Trim().ToUpperInvariant()
            RaiseDebugMessage($"{Tag}: command '{cmd}'.")

            Dim frame() As Byte = Nothing
            Dim logName As String = Nothing
            Dim memoryIndex As Integer = -1
            SyncLock _stateLock
                ' Commands need a completed identification and at least one status read since
                ' then, because every check reads both _status and _config.
                If Not _identified OrElse _status Is Nothing OrElse _config Is Nothing Then
                    RaiseDebugMessage($"{Tag}: '{cmd}' ignored - controller not answering.")
                    Return
                End If
                ' The frame is built while _stateLock is held, so the checks see one consistent
                ' pair of status and configuration. The port exchange happens after the lock is
                ' released.
                frame = BuildCommandFrame(cmd, logName, memoryIndex)
            End SyncLock
            If frame Is Nothing Then Return

            ' For MEM_ commands only, the memory comparison costs one extra EEPROM request before
            ' the command is sent.
            If memoryIndex >= 0 AndAlso MemoryEqualsCurrent(memoryIndex) Then
                ' Retrieving the memory that is already active is skipped.
                RaiseDebugMessage($"{Tag}: '{cmd}' ignored - memory {memoryIndex + 1} is already active.")
                Return
            End If

            ' The answer is judged by its command byte. &HB5 is accepted silently, any other byte
            ' is logged with its error text, and no answer counts as a miss.
            Dim reply As MicroHamPacket = Query(frame, logName)
            If reply Is Nothing Then
                CountMiss()
                RaiseDebugMessage($"{Tag}: no answer to {logName}.")
            ElseIf reply.Command <> &HB5 Then
                NoteAnswer()
                RaiseDebugMessage($"{Tag}: {logName} answered 0x{reply.Command:X2} ({ClassMicroHamDeviceProtocol.ErrorAnswerText(reply.Command)}).")
            Else
                NoteAnswer()
            End If
            ' The answer may only acknowledge the change - the resulting state
            ' comes with the next status reading, right away.
            ReadStatusAndPublish()
        End Sub

        ''' <summary>Build the stack event frame for a command, or Nothing when the
        ''' command has no effect at the moment (then only a log line is written).</summary>
        Private Function BuildCommandFrame(cmd As String, ByRef logName As String, ByRef memoryIndex As Integer) As Byte()
            ' The caller holds _stateLock, so these copies of the cached status and configuration
            ' stay fixed during the checks.
            Dim st As StackMaxStatus = _status
            Dim cfg As StackMaxConfigRecord = _config
            Dim value As Integer

            ' ANT_ takes a bit mask, not an antenna number. The mask is limited to selectable
            ' antennas, and antennas on AUX are removed from it. For example, ANT_7 (0b0111) with
            ' SelectableMask 0b0011 and AuxMask 0b0010 gives 0b0001.
            If cmd.StartsWith("ANT_", StringComparison.Ordinal) AndAlso Integer.TryParse(cmd.Substring(4), value) Then
                Dim newSelection As Integer = value And cfg.SelectableMask And Not st.AuxMask
                If newSelection = 0 Then
                    RaiseDebugMessage($"{Tag}: {cmd} ignored - no selectable antenna in mask 0x{value:X} (selectable 0x{cfg.SelectableMask:X}, AUX 0x{st.AuxMask:X}).")
                    Return Nothing
                End If
                ' The comparison uses the TX selection while split and PTT are both active, and
                ' the RX selection otherwise, so a command that would change nothing is not sent.
                Dim targetSelection As Integer = If(st.SplitActive AndAlso st.PttActive, st.Tx, st.Rx)
                If targetSelection = newSelection Then
                    RaiseDebugMessage($"{Tag}: {cmd} ignored - already selected.")
                    Return Nothing
                End If
                logName = $"set antennas 0x{newSelection:X}"
                ' The first argument of BuildStackEvent selects the event, and antenna selection
                ' sends the new mask as a single byte.
                Return ClassMicroHamDeviceProtocol.BuildStackEvent(3, New Byte() {CByte(newSelection)})

            ElseIf cmd = "SPLIT_ON" Then
                ' Split can be turned on only when the configuration allows it, while turning it
                ' off only requires split to be active.
                If Not cfg.SplitEnabled Then
                    RaiseDebugMessage($"{Tag}: SPLIT_ON ignored - T/R split is disabled in the controller's configuration.")
                    Return Nothing
                End If
                If st.SplitActive Then
                    RaiseDebugMessage($"{Tag}: SPLIT_ON ignored - split already on.")
                    Return Nothing
                End If
                logName = "set T/R split"
                Return ClassMicroHamDeviceProtocol.BuildStackEvent(6, New Byte() {})

            ElseIf cmd = "SPLIT_OFF" Then
                If Not st.SplitActive Then
                    RaiseDebugMessage($"{Tag}: SPLIT_OFF ignored - split already off.")
                    Return Nothing
                End If
                logName = "cancel T/R split"
                Return ClassMicroHamDeviceProtocol.BuildStackEvent(5, New Byte() {})

            ElseIf cmd = "BOP_OFF" Then
                ' BOP_OFF and AUX_OFF are matched exactly before the BOP_ and AUX_ prefix
                ' branches, whose numeric parse would fail on "OFF" anyway.
                If ActiveBopIndexLocked() < 0 Then
                    RaiseDebugMessage($"{Tag}: BOP_OFF ignored - no BOP active.")
                    Return Nothing
                End If
                logName = "cancel BOP"
                Return ClassMicroHamDeviceProtocol.BuildStackEvent(8, New Byte() {})

            ElseIf cmd = "AUX_OFF" Then
                If st.AuxMask = 0 Then
                    RaiseDebugMessage($"{Tag}: AUX_OFF ignored - no antenna on AUX.")
                    Return Nothing
                End If
                logName = "cancel AUX"
                Return ClassMicroHamDeviceProtocol.BuildStackEvent(11, New Byte() {})

            ElseIf cmd.StartsWith("BOP_", StringComparison.Ordinal) AndAlso Integer.TryParse(cmd.Substring(4), value) Then
                ' BOP_ takes a zero-based index into the configured BOP list and sends that index.
                ' For example, with three combinations, BOP_0 to BOP_2 are accepted and BOP_3 is
                ' rejected.
                If value < 0 OrElse value >= cfg.BopList.Count Then
                    RaiseDebugMessage($"{Tag}: {cmd} ignored - the controller has {cfg.BopList.Count} BOP combination(s).")
                    Return Nothing
                End If
                ' ActiveBopIndexLocked may be called here because the caller holds _stateLock.
                If ActiveBopIndexLocked() = value Then
                    RaiseDebugMessage($"{Tag}: {cmd} ignored - already active.")
                    Return Nothing
                End If
                logName = $"set BOP {value} (0x{cfg.BopList(value):X2})"
                Return ClassMicroHamDeviceProtocol.BuildStackEvent(9, New Byte() {CByte(value)})

            ElseIf cmd.StartsWith("AUX_", StringComparison.Ordinal) AndAlso Integer.TryParse(cmd.Substring(4), value) Then
                ' AUX_ takes an antenna number from 1 to 4 that AuxAllowedMask must allow, and
                ' sends it as a one-bit mask. For example, AUX_3 gives 1 << 2 = 0b0100.
                If value < 1 OrElse value > 4 OrElse (cfg.AuxAllowedMask And (1 << (value - 1))) = 0 Then
                    RaiseDebugMessage($"{Tag}: {cmd} ignored - antenna {value} may not go to AUX (allowed mask 0x{cfg.AuxAllowedMask:X}).")
                    Return Nothing
                End If
                Dim newMask As Integer = 1 << (value - 1)
                If st.AuxMask = newMask Then
                    RaiseDebugMessage($"{Tag}: {cmd} ignored - antenna {value} is already on AUX.")
                    Return Nothing
                End If
                logName = $"set AUX antenna {value}"
                Return ClassMicroHamDeviceProtocol.BuildStackEvent(12, New Byte() {CByte(newMask)})

            ElseIf cmd.StartsWith("MEM_", StringComparison.Ordinal) AndAlso Integer.TryParse(cmd.Substring(4), value) Then
                ' MEM_ takes a memory number from 1 to 4 and sends it zero-based. Setting
                ' memoryIndex tells ExecuteCommand to compare with the stored memory before
                ' sending.
                If Not cfg.MemoryModeEnabled OrElse value < 1 OrElse value > 4 Then
                    RaiseDebugMessage($"{Tag}: {cmd} ignored - memory mode is disabled in the controller's configuration or no such memory.")
                    Return Nothing
                End If
                memoryIndex = value - 1
                logName = $"retrieve memory {value}"
                Return ClassMicroHamDeviceProtocol.BuildStackEvent(2, New Byte() {CByte(value - 1)})

            Else
                ' Unknown commands, and known prefixes with a non-numeric suffix, end here.
                RaiseDebugMessage($"{Tag}: command '{cmd}' not supported.")
                Return Nothing
            End If
        End Function

        ''' <summary>Index of the BOP preselector now active, or -1. Caller holds the lock.</summary>
        Private Function ActiveBopIndexLocked() As Integer
            ' Returns -1 when no status or configuration is cached.
            If _status Is Nothing OrElse _config Is Nothing Then Return -1
            Dim activeValue As Integer = _status.ActiveSelection
            ' A selection with no bit set in the upper nibble (&HF0) is taken as a plain antenna
            ' selection, not a BOP. Otherwise the value is looked up in the BOP list, giving -1
            ' when it is not listed. For example, ActiveSelection &H30 with BopList [&H10, &H30]
            ' gives 1.
            If (activeValue And &HF0) = 0 Then Return -1
            Return _config.BopList.IndexOf(activeValue)
        End Function

        ''' <summary>Does the controller's current state already equal memory 'index'
        ''' (compared with the memory's config bytes)?</summary>
        Private Function MemoryEqualsCurrent(index As Integer) As Boolean
            ' Reads all four memories in one 16-byte request. A failed read returns False, so the
            ' command is sent anyway.
            Dim eeprom() As Byte = ReadEeprom(MemoryAddress, MemorySize)
            If eeprom Is Nothing Then Return False
            ' Each memory takes four bytes, so memory 3 (index 2) uses bytes 8 to 11. Byte 0 is
            ' compared with AUX and byte 2 with RX, while byte 3 is compared with TX only when bit
            ' 7 of the status AUX value is set. Byte 1 is not compared.
            Dim offset As Integer = index * 4
            SyncLock _stateLock
                If _status Is Nothing Then Return False
                Return eeprom(offset) = _status.Aux AndAlso
                       eeprom(offset + 2) = _status.Rx AndAlso
                       ((_status.Aux And &H80) = 0 OrElse eeprom(offset + 3) = _status.Tx)
            End SyncLock
        End Function

        ''' <summary>
        ''' Send one packet and wait for its answer. All port access goes through here,
        ''' so everything is serialized.
        ''' </summary>
        Private Function Query(packet() As Byte, logName As String) As MicroHamPacket
            SyncLock _ioLock
                ' Resetting and discarding first keeps bytes left over from an earlier exchange
                ' from being taken as this answer.
                _reader.Reset()
                DiscardInput()
                SendBytes(packet)
                If logName IsNot Nothing Then
                    RaiseDebugMessage($"{Tag}: tx {logName}: {ClassMicroHamDeviceProtocol.Hex(packet)}")
                End If
                Dim sw As Stopwatch = Stopwatch.StartNew()
                ' Waits up to AnswerTimeoutMs in total, passing the remaining time to each
                ' ReceiveBytes call. An empty chunk keeps the wait going, while Nothing means the
                ' port is gone and ends the wait early.
                While sw.ElapsedMilliseconds < AnswerTimeoutMs
                    Dim chunk() As Byte = ReceiveBytes(CInt(AnswerTimeoutMs - sw.ElapsedMilliseconds))
                    If chunk IsNot Nothing AndAlso chunk.Length > 0 Then
                        Dim completed As List(Of MicroHamPacket) = _reader.Push(chunk, chunk.Length)
                        If completed.Count > 0 Then
                            If logName IsNot Nothing Then
                                RaiseDebugMessage($"{Tag}: rx 0x{completed(0).Command:X2} {ClassMicroHamDeviceProtocol.Hex(completed(0).Content)}")
                            End If
                            ' Only the first complete packet is returned, and any further packets
                            ' in the same chunk are dropped.
                            Return completed(0)
                        End If
                    ElseIf chunk Is Nothing Then
                        Exit While
                    End If
                End While
                ' Reached on timeout or a closed port. The reader's checksum failure count is
                ' logged when it is not zero, and returning Nothing lets the caller count a miss.
                If _reader.ChecksumFailures > 0 Then
                    RaiseDebugMessage($"{Tag}: {_reader.ChecksumFailures} answer(s) with a bad checksum.")
                End If
                Return Nothing
            End SyncLock
        End Function

        ' ============================================================
        ' == Raw I/O
        ' ============================================================
        Protected Overridable Sub SendBytes(data() As Byte)
            WriteBytesToPort(data)
        End Sub

        Protected Overridable Function ReceiveBytes(maxWaitMs As Integer) As Byte()
            ' Nothing signals a missing or closed port, which makes Query stop waiting at once.
            If Port Is Nothing OrElse Not Port.IsOpen Then Return Nothing
            Dim sw As Stopwatch = Stopwatch.StartNew()
            ' Checks BytesToRead every 5 ms until data arrives or maxWaitMs passes, and a timeout
            ' returns an empty array.
            While Port.BytesToRead = 0 AndAlso sw.ElapsedMilliseconds < maxWaitMs
                Thread.Sleep(5)
            End While
            Dim toRead As Integer = Port.BytesToRead
            If toRead <= 0 Then Return Array.Empty(Of Byte)()
            Dim buffer(toRead - 1) As Byte
            Dim read As Integer = Port.Read(buffer, 0, toRead)
            ' Read may return fewer bytes than were reported, so the buffer is trimmed to what was
            ' actually read.
            If read < toRead Then Array.Resize(buffer, read)
            Return buffer
        End Function

        Protected Overridable Sub DiscardInput()
            Try
                ' Errors from the discard are ignored, so a failing discard never stops the
                ' request from being sent.
                If Port IsNot Nothing AndAlso Port.IsOpen Then Port.DiscardInBuffer()
            Catch
            End Try
        End Sub

        ' ============================================================
        ' == Own polling loop (serialized port access, COM-port reconnect)
        ' ============================================================
        Protected Overrides Async Function PollLoopAsync(ct As CancellationToken) As Task
            RaiseDebugMessage($"{Tag}: loop started on {_portName}.")
            ' Each pass either polls and then waits, or handles a lost port; only cancellation
            ' ends the loop.
            While Not ct.IsCancellationRequested
                Dim portLost As Boolean = False
                Try
                    ' A closed or missing port is treated as lost without polling.
                    If Port IsNot Nothing AndAlso Port.IsOpen Then
                        Await PollDeviceAsync(ct).ConfigureAwait(False)
                        Dim intervalMs As Integer
                        SyncLock _stateLock
                            ' Polling slows to RetryIntervalMs while the link is down.
                            intervalMs = If(_model.LinkUp, PollIntervalMs, RetryIntervalMs)
                        End SyncLock
                        Await Task.Delay(intervalMs, ct).ConfigureAwait(False)
                    Else
                        portLost = True
                    End If
                Catch ex As OperationCanceledException
                    Exit While
                Catch ex As Exception
                    ' Any other error, including port I/O exceptions thrown during the poll, is
                    ' reported and treated as a lost port.
                    RaiseDeviceError($"Loop error on {_portName}: {ex.Message}")
                    portLost = True
                End Try

                If portLost Then
                    ' Recovery runs in order: close the port, publish link down, wait
                    ' ReconnectDelayMs, then reopen, and a cancellation during the wait ends the
                    ' loop. MarkLinkDown runs on every lost-port pass, so a port that stays
                    ' unavailable logs link down every ten seconds.
                    ClosePort()
                    MarkLinkDown("port lost")
                    Try
                        Await Task.Delay(ReconnectDelayMs, ct).ConfigureAwait(False)
                    Catch
                        Exit While
                    End Try
                    TryReopenPort()
                End If
            End While
        End Function

    End Class
End Namespace
