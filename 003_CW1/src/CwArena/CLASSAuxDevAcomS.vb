Imports System.IO.Ports
Imports System.Text
Imports System.Threading

Namespace CW1
''' <summary>
''' Aux device adapter for the ACOM S-series amplifiers (500S/600S/700S/1200S/1400S/2020S).
''' Uses a 9600 8N1 serial link. The adapter requests telemetry from the amplifier,
''' publishes the amplifier's state to the application and sends commands on request.
''' <para>
''' If no frame arrives for LinkTimeoutMs, the link is considered lost. While it is down,
''' telemetry is requested again every TelemetryRetryMs. When the link comes back up, the
''' adapter queries ATU information and antenna/band once.
''' </para>
''' <para>
''' Remote power-on is optional: a DTR/RTS high pulse of PowerOnPulseMs.
''' OPERATE, STANDBY, TUNE and the antenna commands are ignored while the link is down.
''' </para>
''' </summary>
Public Class ClassAuxDevAcomS
    Inherits ClassAuxDeviceAdapterBase

    ' Timing constants.
    Private Const LoopIntervalMs As Integer = 100           ' interval in which the polling loop polls the port and monitors the timers
    Private Const LinkTimeoutMs As Integer = 3000           ' 3 s without any frames -> link considered lost (cable unplugged or amplifier switched off)
    Private Const TelemetryRetryMs As Integer = 1000        ' while the link is down, telemetry is requested again at this interval - if there is a response, the link comes back up
    Private Const PublishThrottleMs As Integer = 200        ' minimum time between publishes of telemetry changes
    Private Const PowerOnPulseMs As Integer = 3000          ' duration of the DTR+RTS power-on pulse
    Private Const ReconnectDelayMs As Integer = 10000       ' interval for reopening the serial port
    Private Const LogSummaryMs As Integer = 10000           ' cadence for the telemetry summary log

    Private ReadOnly _modelName As String                   ' normalized model name (e.g. "1200S")
    Private ReadOnly _remotePowerOn As Boolean              ' opt-in; the power-on pulse via DTR/RTS

    Private ReadOnly _reader As New ClassAcomSFrameReader   ' parser for the received frames
    Private ReadOnly _ioLock As New Object()                ' IO synchronization lock
    Private ReadOnly _stateLock As New Object()

    Private _linkUp As Boolean = False                      ' True while the amplifier is actively sending - not simply 'port open' but 'amplifier answers'
    Private _lastFrameUtc As DateTime = DateTime.MinValue   ' Timestamp of the last received frame
    Private _lastTelemetryRequestUtc As DateTime = DateTime.MinValue   ' Timestamp of the last telemetry request when the link is down
    Private ReadOnly _ampModel As AuxAmpModel               ' the current state of the amplifier
    Private _telemetry As AcomSTelemetry = Nothing          ' the latest telemetry data received
    Private _antenna As Integer = 0                         ' the last known antenna number
    Private _band As Integer = 0                            ' the last known band number
    Private _hasAtu As Boolean = False                      ' True if the amplifier reports ATU presence - TUNE is only sent in this case
    Private _dirty As Boolean = False                       ' True if telemetry was processed but not yet published
    Private _lastPublishUtc As DateTime = DateTime.MinValue ' Timestamp of the last publish
    Private _powerPulseEndUtc As DateTime = DateTime.MinValue   ' Timestamp when the POWER_ON pulse via DTR/RTS should end
    Private _telemetryFrames As Integer = 0                 ' telemetry frames since the last summary log
    Private _lastSummaryUtc As DateTime = DateTime.MinValue ' when the telemetry summary was last logged
    Private _lastLoggedMode As Integer = -1                 ' mode of the last logged telemetry record (only for logging)
    ''' <summary>
    ''' Start values are chosen so the first telemetry record is normally logged.
    ''' </summary>
    Private _lastLoggedError As Integer = -2                ' error code of the last logged telemetry record (only for logging)

    Private Shared ReadOnly KnownModels As String() = {"500S", "600S", "700S", "1200S", "1400S", "2020S"}

    Public Sub New(config As AcomSConfig)
        ' A missing config gives an empty port name.
        MyBase.New(If(config?.ComPort, ""), 9600)   ' baud rate not adjustable, 9600 8N1 with no flow control
        _modelName = NormalizeModel(config?.Model)
        ' A missing config means remote power-on is off.
        _remotePowerOn = (config IsNot Nothing AndAlso config.RemotePowerOn)
        Dim nameSuffix As String = If(config?.Name, "").Trim()
        ' CanTune stays False until a frame 22 reports an ATU. The 500S list adds the 4 m band.
        _ampModel = New AuxAmpModel() With {
            .DeviceName = "ACOM " & _modelName & If(nameSuffix.Length > 0, " " & nameSuffix, ""),
            .RatedPower = RatedPowerForModel(_modelName),
            .Standby = True,
            .Fault = "OFF",
            .AntActive = 0,
            .AntCount = 0,
            .SupportedBands = If(_modelName = "500S",
                                 "160;80;60;40;30;20;17;15;12;10;6;4",
                                 "160;80;60;40;30;20;17;15;12;10;6"),
            .CanPowerOn = _remotePowerOn,
            .CanTune = False
        }
    End Sub

    ''' <summary>
    ''' Set slot number for the amplifier. Is used for sending commands.
    ''' </summary>
    ''' <param name="slotNr"> Slot number for the Amplifier to be set. </param>
    Public Sub SetSlot(ByVal slotNr As Integer)
        SyncLock _stateLock
            _ampModel.ModelId = $"AMP_{slotNr}"
        End SyncLock
    End Sub

    ''' <summary>Fixed maximum output power of the models.</summary>
    Public Shared Function RatedPowerForModel(model As String) As Integer
        Select Case model
            Case "500S" : Return 500
            Case "600S" : Return 600
            Case "700S" : Return 700
            Case "1200S" : Return 1200
            ' The rating does not follow the model name: 2020S maps to 1800.
            Case "2020S" : Return 1800
            Case Else : Return 0                       ' user input required
        End Select
    End Function

    ''' <summary>Normalises the model name to one of the known designations; unknown -> 1200S.</summary>
    Public Shared Function NormalizeModel(model As String) As String
        Dim m As String = (If(model, "")).Trim().ToUpperInvariant()
        If m.StartsWith("ACOM", StringComparison.Ordinal) Then m = m.Substring(4).Trim()
        ' Example: " acom 600s " -> "600S". Empty or unrecognised input -> "1200S".
        If Array.IndexOf(KnownModels, m) < 0 Then Return "1200S"
        Return m
    End Function

    Protected Overrides ReadOnly Property UseDtrRts As Boolean
        Get
            Return False       ' line state only through SetPowerLines()
        End Get
    End Property

    Private ReadOnly Property Tag As String
        Get
            Return $"ACOMS[{_ampModel.ModelId}]"
        End Get
    End Property

    ''' <summary>Resets the link state, publishes it and requests telemetry from the amplifier.</summary>
    Protected Overrides Function WakeDeviceAsync(ct As CancellationToken) As Task
        ' Partial bytes from before the wake must not be combined with new data.
        _reader.Reset()
        Dim published As AuxAmpModel
        SyncLock _stateLock
            _linkUp = False
            _lastFrameUtc = DateTime.MinValue
            ' This is a snapshot, so subscribers never see later changes to _ampModel.
            published = _ampModel.Clone()        ' current state - it is published
            ' Restarts the publish throttle and drops any pending telemetry changes from before
            ' the wake.
            _lastPublishUtc = DateTime.UtcNow
            _dirty = False
            ' The link stays down until a frame arrives. Tick keeps repeating this request every
            ' TelemetryRetryMs.
            RequestTelemetry(DateTime.UtcNow)    ' the answer comes to PollDeviceAsync and is processed in ProcessReceived
        End SyncLock
        RaiseDebugMessage($"{Tag}: {_ampModel.DeviceName} on {_portName} @ 9600, remote power-on {If(_remotePowerOn, "on", "off")}.")
        RaiseAmpModelUpdated(published)
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Stop function, which for safety reasons sets the DTR/RTS lines to low if a power-on pulse is running.
    ''' The "telemetry off" command is sent before the port is closed.
    ''' </summary>
    Public Overrides Sub [Stop]()
        ' Stop on an adapter that is not running does nothing, not even MyBase.Stop.
        If IsRunning Then
            Try
                SyncLock _stateLock
                    ' A running power-on pulse is cut before the port closes, so the lines are not
                    ' left high.
                    If _powerPulseEndUtc <> DateTime.MinValue Then
                        SetPowerLines(False, False)      ' don't leave DTR/RTS high
                        _powerPulseEndUtc = DateTime.MinValue
                    End If
                End SyncLock
                Transmit(ClassAcomSProtocol.BuildTelemetryOff(), "telemetry off")   ' the amplifier stops sending telemetry
                ' At 9600 8N1 a byte takes 10 bits, about 1.04 ms, so 30 ms covers roughly 28
                ' bytes.
                Thread.Sleep(30)                                        ' give the frame time to leave the port
            Catch
                ' ignored - the port is closed below in any case
            End Try
            MyBase.Stop()
        End If
    End Sub

    ''' <summary>Try to reopen the port in case it was closed in the meanwhile - e.g. the USB cable was unplugged.</summary>
    Private Sub TryReopenPort()
        Try
            SyncLock _ioLock
                Port = New SerialPort(_portName, _baudRate, Parity.None, 8, StopBits.One) With {
                    .ReadTimeout = 500,
                    .WriteTimeout = TelemetryRetryMs,
                    .DtrEnable = False,
                    .RtsEnable = False
                }
                Port.Open()
            End SyncLock
            RaiseDebugMessage($"{Tag}: reopened {_portName}.")
            ' LinkFault is cleared before the wake publish, so the first published state after a
            ' reopen carries no stale port fault.
            OnPortOpened()
            ' WakeDeviceAsync returns an already completed task, so Wait does not block here.
            WakeDeviceAsync(CancellationToken.None).Wait()      ' asking the device for its current state after (re)connect
        Catch ex As Exception
            RaiseDeviceError($"Reopen failed on {_portName}: {ex.Message}")
            ' The port is left closed on failure. The loop then sees no open port and retries
            ' after ReconnectDelayMs.
            ClosePort()
            OnPortUnavailable(DescribePortOpenFailure(_portName, ex))        ' "COMx busy" vs. "settings invalid" (see base class)
        End Try
    End Sub

    ''' <summary>
    ''' The port could not be opened or was lost: the link is not active. State is "unreachable".
    ''' Can happen that something was connected earlier, but meanwhile lost, e.g. the USB cable was unplugged
    ''' </summary>
    Protected Overrides Sub OnPortUnavailable(reason As String)
        Dim published As AuxAmpModel
        SyncLock _stateLock
            _linkUp = False
            _telemetry = Nothing
            ' Telemetry is dropped so stale values do not survive a port loss.
            _ampModel.MarkUnreachable(reason)
            published = TakePublish(DateTime.UtcNow)
        End SyncLock
        RaiseAmpModelUpdated(published)
    End Sub

    ''' <summary>
    ''' Clears a stale LinkFault ("port busy") as soon as the port could be opened again -
    ''' otherwise the UI would hide the actual "Turned off" state.
    ''' </summary>
    Protected Overrides Sub OnPortOpened()
        SyncLock _stateLock
            ' _linkUp stays False until the amplifier sends a frame.
            _ampModel.LinkFault = ""      ' the actual amp link is still down
        End SyncLock
    End Sub

    ''' <summary>Poll step, reads the data from the serial port and passes the data for processing.</summary>
    Protected Overrides Function PollDeviceAsync(ct As CancellationToken) As Task
        Dim data As Byte() = ReadAvailable()
        Dim now As DateTime = DateTime.UtcNow
        ' Frames are processed before Tick so that a frame from this cycle refreshes _lastFrameUtc
        ' before the link timeout check. The reverse order could drop a link that just answered.
        If data IsNot Nothing AndAlso data.Length > 0 Then ProcessReceived(data, data.Length, now)
        Tick(now)
        Return Task.CompletedTask
    End Function

    ''' <summary>Get available data from the serial port.</summary>
    ''' <returns>The data read from the input buffer</returns>
    Private Function ReadAvailable() As Byte()
        SyncLock _ioLock
            ' A closed port yields an empty array rather than an error. PollLoopAsync detects the
            ' closed port on its own.
            If Port Is Nothing OrElse Not Port.IsOpen Then Return Array.Empty(Of Byte)()
            Dim n As Integer = Port.BytesToRead
            If n <= 0 Then Return Array.Empty(Of Byte)()
            Dim buf(n - 1) As Byte
            ' Read may return fewer bytes than BytesToRead. The copy makes the array length match
            ' the bytes actually read, and a read of 0 yields an empty array.
            Dim read As Integer = Port.Read(buf, 0, n)
            If read = n Then Return buf
            Dim trimmed(read - 1) As Byte
            Array.Copy(buf, trimmed, read)
            Return trimmed
        End SyncLock
    End Function

    ''' <summary>
    ''' Splits the received bytes into frames, acknowledges them where required and passes them
    ''' for processing. Changes of the amplifier state are published.
    ''' </summary>
    ''' <param name="data"> Buffer with the received data. </param>
    ''' <param name="count">Number of valid bytes in the buffer.</param>
    ''' <param name="nowUtc">UTC timestamp of reception.</param>
    Friend Sub ProcessReceived(data As Byte(), count As Integer, nowUtc As DateTime)
        Dim published As AuxAmpModel = Nothing

        SyncLock _stateLock
            For Each frame In _reader.Push(data, count)
                ' Any frame the reader yields keeps the link alive, including types HandleFrame
                ' ignores and telemetry that fails to decode.
                _lastFrameUtc = nowUtc
                If Not _linkUp Then
                    _linkUp = True
                    RaiseDebugMessage($"{Tag}: amplifier answering.")
                    ' Capability queries once per link setup
                    Transmit(ClassAcomSProtocol.BuildRequestMessage(22), "request ATU info")
                    Transmit(ClassAcomSProtocol.BuildRequestMessage(39), "request antenna/band")
                End If
                Dim frameType As Byte = frame(1)
                ' The acknowledgement is sent before the frame is handled, for every type that
                ' RequiresAck reports.
                If ClassAcomSProtocol.RequiresAck(frameType) Then Transmit(ClassAcomSProtocol.BuildAck(frameType), Nothing)
                If frameType <> 47 Then
                    RaiseDebugMessage($"{Tag}: rx {Hex(frame)}")
                End If
                ' Several frames in one read can each request a publish. Only the last clone is
                ' raised, and it holds the latest state.
                If HandleFrame(frame, nowUtc) Then published = TakePublish(nowUtc)
            Next
        End SyncLock

        ' Events are raised outside _stateLock, so handlers never run while the lock is held. The
        ' published object is a clone, so later frames cannot change it.
        If published IsNot Nothing Then RaiseAmpModelUpdated(published)
    End Sub

    ''' <summary>
    ''' Processes a (verified) data frame according to its frame type code.
    ''' </summary>
    ''' <param name="frame">The data frame to be processed.</param>
    ''' <param name="nowUtc">The UTC timestamp at which the frame is processed.</param>
    ''' <returns>Indicates whether the amplifier state should be published.</returns>
    Private Function HandleFrame(frame As Byte(), nowUtc As DateTime) As Boolean
        Dim typeCode As Byte = frame(1)
        Select Case typeCode
            Case 47
                Dim t As AcomSTelemetry = Nothing
                Return If(ClassAcomSProtocol.TryDecodeTelemetry(frame, t), ApplyTelemetry(t), False)

            Case 39
                Dim ab As AcomSAntennaBand = Nothing
                If Not ClassAcomSProtocol.TryDecodeAntennaBand(frame, ab) Then Return False
                _antenna = ab.Antenna
                _band = ab.Band
                _ampModel.AntActive = ab.Antenna
                ' Fixed at 10, matching the 1..10 wrap in ExecuteCommand.
                _ampModel.AntCount = 10
                RaiseDebugMessage($"{Tag}: antenna {ab.Antenna}, band {ab.Band}, segment {ab.Segment}/{ab.SegmentCount} ({ab.SegmentLowKhz}-{ab.SegmentHighKhz} kHz).")
                Return True   ' publish antenna number and band number

            Case 22
                ' Frames of 4 bytes or fewer count as "no ATU". A non-zero byte 3 is the ATU type.
                _hasAtu = (frame.Length > 4 AndAlso frame(3) <> 0)     ' 0 = no ATU
                _ampModel.CanTune = _hasAtu
                RaiseDebugMessage($"{Tag}: ATU {If(_hasAtu, $"type {frame(3)}", "not fitted")}.")
                Return True

            Case 33
                Dim codes As List(Of Integer) = ClassAcomSProtocol.DecodeErrorBits(frame)
                Dim locations As New List(Of String)()
                For Each code As Integer In codes
                    locations.Add($"0x{code:X2} {ClassAcomSProtocol.ErrorText(code)}")
                Next
                RaiseDebugMessage($"{Tag}: active alarms: {If(locations.Count = 0, "none", String.Join("; ", locations))}.")
                Return False

            Case 17
                RaiseDebugMessage($"{Tag}: amplifier type {frame(3)}, firmware {frame(4)}.{frame(5)}.")
                Return False

            Case 1
                RaiseDebugMessage($"{Tag}: the amplifier rejected the last frame (checksum or format).")
                Return False

            Case Else
                Return False
        End Select
    End Function

    ''' <summary>Telemetry data processing.</summary>
    ''' <param name="t">The telemetry data set received from the Amplifier.</param>
    ''' <returns>Should this data be published immediately?</returns>
    Private Function ApplyTelemetry(t As AcomSTelemetry) As Boolean
        _telemetry = t
        _telemetryFrames += 1
        Dim fault As String
        ' Precedence: a reported error code wins over ATAC, then cooling, then starting. Only a
        ' negative ErrorCode means no error.
        If t.ErrorCode >= 0 Then
            fault = ClassAcomSProtocol.ErrorText(t.ErrorCode)
        ElseIf t.IsAtac Then
            fault = "TUNING"
        ElseIf t.IsTurningOff Then
            fault = "COOLING"
        ElseIf t.Mode = 1 OrElse t.Mode = 2 Then
            fault = "STARTING"
        Else
            fault = "OK"
        End If

        ' Standby = NOT operating - 'Operate' and 'Atac' count as operating, everything else as standby.
        Dim standby As Boolean = Not t.IsOperate AndAlso Not t.IsAtac
        ' Only fault, standby and transmit changes cause an immediate publish. Power, SWR,
        ' temperature and voltage changes only set _dirty and go out through the throttled publish
        ' in Tick.
        Dim changed As Boolean = (Not String.Equals(fault, _ampModel.Fault, StringComparison.Ordinal)) OrElse (standby <> _ampModel.Standby) OrElse (t.IsTransmitting <> _ampModel.IsTransmitting)
        Dim band As String = ClassAcomSProtocol.LpfBandLabel(t.LpfChannel)
        _ampModel.Fault = fault
        _ampModel.Standby = standby
        _ampModel.IsTransmitting = t.IsTransmitting
        _ampModel.OutputPower = t.ForwardPowerW              ' output power in watts
        _ampModel.StandingWaveRatio = CSng(t.Swr)
        _ampModel.FrequencyKhz = t.FrequencyKhz
        ' Example: label "20" becomes "20M". An empty label gives an empty band.
        _ampModel.Band = If(band.Length > 0, band & "M", "")
        ' A raw value of 0 is treated as "no reading" and keeps the previous temperature. The
        ' offset depends on the model.
        If t.TemperatureRaw > 0 Then _ampModel.Temp = t.TemperatureRaw - ClassAcomSProtocol.TemperatureOffset(_modelName)
        _ampModel.PaVoltage = CSng(t.HvVolts)
        _ampModel.PaCurrent = CSng(t.DrainCurrentA)
        _dirty = True
        ' error/mode always logged on change - the periodic summary is in Tick().
        If t.Mode <> _lastLoggedMode OrElse t.ErrorCode <> _lastLoggedError Then
            _lastLoggedMode = t.Mode
            _lastLoggedError = t.ErrorCode
            RaiseDebugMessage($"{Tag}: {t.ModeName}, fault '{fault}', {t.ForwardPowerW} W, SWR {t.Swr:F2}, {t.FrequencyKhz} kHz, LPF {band}.")
        End If
        Return changed
    End Function

    ''' <summary>
    ''' Periodic check in three parts: (a) detection of a lost link, (b) telemetry requests
    ''' while the link is down, (c) throttled publishing of the current telemetry data.
    ''' Also ends a running power-on pulse.
    ''' </summary>
    Friend Sub Tick(nowUtc As DateTime)
        Dim published As AuxAmpModel = Nothing

        SyncLock _stateLock
            ' POWER_ON pulse (started in ExecuteCommand) has ended -> lines low
            If _powerPulseEndUtc <> DateTime.MinValue AndAlso nowUtc >= _powerPulseEndUtc Then
                SetPowerLines(False, False)
                _powerPulseEndUtc = DateTime.MinValue
                RaiseDebugMessage($"{Tag}: power-on pulse ended (DTR/RTS low).")
            End If

            ' (a) DISCONNECT detection - check if amplifier is still sending frames
            If _linkUp AndAlso (nowUtc - _lastFrameUtc).TotalMilliseconds > LinkTimeoutMs Then
                published = LinkLostLocked(nowUtc, "no telemetry")
            End If

            ' (b) if link is lost - request telemetry again in 1 second intervals
            If Not _linkUp AndAlso (nowUtc - _lastTelemetryRequestUtc).TotalMilliseconds >= TelemetryRetryMs Then
                RequestTelemetry(nowUtc)
            End If

            ' (c) publish changed data at most every 200 ms
            If published Is Nothing AndAlso _dirty AndAlso (nowUtc - _lastPublishUtc).TotalMilliseconds >= PublishThrottleMs Then
                published = TakePublish(nowUtc)
            End If

            ' Summary of telemetry counters every 10 seconds
            If _linkUp AndAlso (nowUtc - _lastSummaryUtc).TotalMilliseconds >= LogSummaryMs Then
                _lastSummaryUtc = nowUtc
                RaiseDebugMessage($"{Tag}: {_telemetryFrames} telemetry frames, checksum failures {_reader.ChecksumFailures}, discarded bytes {_reader.DiscardedBytes}.")
                _telemetryFrames = 0
            End If
        End SyncLock

        If published IsNot Nothing Then RaiseAmpModelUpdated(published)
    End Sub

    ' ------------------------------------------------------------------ Link
    ''' <summary>
    ''' Resets the state of the model and publishes the lost link.
    ''' </summary>
    ''' <param name="nowUtc">UTC timestamp of now.</param>
    ''' <param name="reason">Cause of link lost: "no telemetry", "port lost", etc.</param>
    Private Sub LinkLost(nowUtc As DateTime, reason As String)
        Dim published As AuxAmpModel
        SyncLock _stateLock
            ' Returns without publishing if the link is already down. OnPortUnavailable still
            ' publishes the unreachable state.
            If Not _linkUp Then Return
            published = LinkLostLocked(nowUtc, reason)
        End SyncLock
        If published IsNot Nothing Then RaiseAmpModelUpdated(published)
    End Sub

    ''' <summary>
    ''' Resets the state of the model - while the _stateLock is locked.
    ''' </summary>
    Private Function LinkLostLocked(nowUtc As DateTime, reason As String) As AuxAmpModel
        ' Antenna, band, ATU and temperature values are kept. The capability queries on the next
        ' link-up refresh them.
        _linkUp = False
        _telemetry = Nothing
        _ampModel.Fault = "OFF"      ' amplifier unavailable - cable unplugged or amplifier switched off
        _ampModel.Standby = True
        _ampModel.IsTransmitting = False
        _ampModel.OutputPower = 0
        _ampModel.StandingWaveRatio = 0.0F
        RaiseDebugMessage($"{Tag}: link down ({reason}) - amplifier off or cable unplugged.")
        Return TakePublish(nowUtc)
    End Function

    ' ------------------------------------------------------------------ Publish
    ''' <summary>
    ''' Preparation of the state to be published. The state 'is not dirty' is also set here.
    ''' </summary>
    ''' <param name="nowUtc">UTC timestamp of now.</param>
    ''' <returns>The amplifier state to be published.</returns>
    Private Function TakePublish(nowUtc As DateTime) As AuxAmpModel
        ' Callers hold _stateLock. Clearing _dirty keeps Tick from publishing the same state
        ' again.
        _dirty = False
        _lastPublishUtc = nowUtc
        Return _ampModel.Clone()      ' the complete amplifier state is published
    End Function

    ' ------------------------------------------------------------------ Telemetry
    ''' <summary>
    ''' Request that the amplifier sends telemetry frames.
    ''' </summary>
    ''' <param name="nowUtc">UTC timestamp of now.</param>
    Private Sub RequestTelemetry(nowUtc As DateTime)
        ' Callers hold _stateLock. This timestamp drives the one-second retry in Tick.
        _lastTelemetryRequestUtc = nowUtc
        Transmit(ClassAcomSProtocol.BuildTelemetryOn(), Nothing)
    End Sub

    ''' <summary>
    ''' Called whenever a command for the amplifier is entered.
    ''' </summary>
    Public Overrides Function SendCommandAsync(command As String) As Task
        ExecuteCommand(command, DateTime.UtcNow)
        Return Task.CompletedTask
    End Function

    ''' <summary> Processes and executes the incoming command.</summary>
    ''' <param name="command">The command word.</param>
    ''' <param name="now">Current UTC time.</param>
    Friend Sub ExecuteCommand(command As String, now As DateTime)
        ' Commands are trimmed and case-insensitive. Nothing becomes "" and ends in the
        ' unsupported branch.
        Dim cmd As String = (If(command, "")).Trim().ToUpperInvariant()
        RaiseDebugMessage($"{Tag}: command '{cmd}'.")

        ' Lock order is _stateLock before _ioLock, because Transmit and SetPowerLines take
        ' _ioLock. Never take _stateLock while holding _ioLock.
        SyncLock _stateLock
            Select Case cmd
                Case "OPERATE"
                    ' OPERATE is rejected while the link is down
                    If Not _linkUp Then
                        RaiseDebugMessage($"{Tag}: OPERATE ignored - amplifier not answering.")
                    ElseIf Not _ampModel.Standby Then
                        RaiseDebugMessage($"{Tag}: OPERATE ignored - already operating.")
                    Else
                        Transmit(ClassAcomSProtocol.BuildOperate(), "operate")
                    End If
                Case "STANDBY"
                    If Not _linkUp Then
                        RaiseDebugMessage($"{Tag}: STANDBY ignored - amplifier not answering.")
                    ElseIf _ampModel.Standby Then
                        RaiseDebugMessage($"{Tag}: STANDBY ignored - already in standby.")
                    Else
                        Transmit(ClassAcomSProtocol.BuildStandby(), "standby")
                    End If

                Case "POWER_OFF"
                    If _linkUp Then
                        Transmit(ClassAcomSProtocol.BuildPowerOff(), "power off")
                    Else
                        RaiseDebugMessage($"{Tag}: POWER_OFF ignored - amplifier already off.")
                    End If

                Case "POWER_ON"
                    If Not _remotePowerOn Then
                        RaiseDebugMessage($"{Tag}: POWER_ON ignored - remote power-on is not enabled in the settings.")
                    ElseIf _linkUp Then
                        RaiseDebugMessage($"{Tag}: POWER_ON ignored - amplifier already on.")
                    ElseIf _powerPulseEndUtc <> DateTime.MinValue Then
                        RaiseDebugMessage($"{Tag}: POWER_ON ignored - power-on pulse already running.")
                    Else
                        SetPowerLines(True, True)      ' pulse is ended in Tick()
                        ' Example: 3000 ms after now. Tick runs about every 100 ms and drops the
                        ' lines within roughly one loop interval of that time.
                        _powerPulseEndUtc = now.AddMilliseconds(PowerOnPulseMs)
                        RaiseDebugMessage($"{Tag}: power-on pulse started (DTR+RTS high for {PowerOnPulseMs} ms).")
                    End If

                Case "TUNE"
                    If Not _linkUp Then
                        RaiseDebugMessage($"{Tag}: TUNE ignored - amplifier not answering.")
                    ElseIf Not _hasAtu Then
                        RaiseDebugMessage($"{Tag}: TUNE ignored - no ATU reported.")
                    Else
                        Transmit(ClassAcomSProtocol.BuildAtac(), "tune (ATAC)")
                    End If

                Case "ANT_NEXT", "ANT_PREV"
                    ' _antenna and _band start at 0 and stay 0 until a frame 39 arrives, so values
                    ' below 1 mean "not reported". Bands above 10 are not sent.
                    If Not _linkUp OrElse _antenna < 1 OrElse _band < 1 OrElse _band > 10 Then
                        RaiseDebugMessage($"{Tag}: {cmd} ignored - antenna/band not reported yet.")
                    Else
                        ' Cycles through antennas 1..10 with wrap-around. NEXT: 3 -> 4, 10 -> 1.
                        ' PREV: (5+8) Mod 10 + 1 = 4, and (1+8) Mod 10 + 1 = 10.
                        Dim antenna As Integer = If(cmd = "ANT_NEXT", _antenna Mod 10 + 1, (_antenna + 8) Mod 10 + 1)
                        Transmit(ClassAcomSProtocol.BuildAntennaBand(antenna, _band), $"antenna {antenna}")
                        ' The antenna number and band number are published from the amplifier's response (frame 39).
                    End If
                Case "ERROR_RESET"
                    If _linkUp Then    ' reset only when the amplifier is answering
                        Transmit(ClassAcomSProtocol.BuildClearSoftFaults(), "clear soft faults")
                    Else
                        RaiseDebugMessage($"{Tag}: ERROR_RESET ignored - amplifier not answering.")
                    End If

                Case Else
                    RaiseDebugMessage($"{Tag}: command '{cmd}' not supported.")
            End Select
        End SyncLock
    End Sub

    ' ----------------------------------------------------------------------------- Transmit
    ''' <summary>Thread safe Write to the serial port.</summary>
    ''' <param name="frame">The byte array to be written to the serial port.</param>
    ''' <param name="logName">The name to use for logging; Nothing for no log entry.</param>
    Protected Overridable Sub Transmit(frame As Byte(), logName As String)
        ' All writes and line changes go through _ioLock. They cannot interleave with
        ' ReadAvailable or with the port being replaced in TryReopenPort.
        SyncLock _ioLock
            WriteBytesToPort(frame)
        End SyncLock
        If logName IsNot Nothing Then
            RaiseDebugMessage($"{Tag}: tx {logName}: {Hex(frame)}")
        End If
    End Sub

    ''' <summary>
    ''' Sets the values of the DTR and RTS lines based on the parameters passed.
    ''' </summary>
    ''' <param name="dtr">Indicates whether the DTR (Data Terminal Ready) line should be enabled.</param>
    ''' <param name="rts">Indicates whether the RTS (Request to Send) line should be enabled.</param>
    Protected Overridable Sub SetPowerLines(dtr As Boolean, rts As Boolean)
        SyncLock _ioLock
            Try
                If Port IsNot Nothing AndAlso Port.IsOpen Then
                    Port.DtrEnable = dtr
                    Port.RtsEnable = rts
                End If
            Catch ex As Exception
                RaiseDeviceError($"Setting DTR/RTS failed: {ex.Message}")
            End Try
        End SyncLock
    End Sub

    ''' <summary>Formats a byte array in hex notation (e.g. 'AA 22 5A').</summary>
    Private Shared Function Hex(frame As Byte()) As String
        ' Each byte takes two hex digits plus a separator, giving 3n-1 characters for n bytes.
        Dim sb As New StringBuilder(frame.Length * 3)
        For i As Integer = 0 To frame.Length - 1
            If i > 0 Then sb.Append(" "c)
            sb.Append(frame(i).ToString("X2"))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Polling loop with reconnect handling.</summary>
    Protected Overrides Async Function PollLoopAsync(ct As CancellationToken) As Task
        RaiseDebugMessage($"{Tag}: loop started on {_portName}.")
        Do While Not ct.IsCancellationRequested
            Dim failed As Boolean = False
            Try
                If Port IsNot Nothing AndAlso Port.IsOpen Then
                    Await PollDeviceAsync(ct).ConfigureAwait(False) ' poll the serial port
                    ' The delay only follows a successful poll. Cancellation here raises
                    ' OperationCanceledException and ends the loop.
                    Await Task.Delay(LoopIntervalMs, ct).ConfigureAwait(False)   ' 100 ms intervals
                Else
                    failed = True                                   ' the port was lost and needs to be reopened
                End If
            Catch ex As OperationCanceledException
                Exit Do
            Catch ex As Exception
                RaiseDeviceError($"Loop error on {_portName}: {ex.Message}")
                failed = True
            End Try

            If failed Then
                ' Captured before ClosePort. OnPortUnavailable is raised only if a port object
                ' existed.
                Dim hadPort As Boolean = (Port IsNot Nothing)
                ClosePort()
                ' Runs before OnPortUnavailable and does nothing if the link was already down.
                LinkLost(DateTime.UtcNow, "port lost")              ' link down, usually on USB disconnect or power cut
                If hadPort Then OnPortUnavailable($"{_portName} lost - check the USB cable and the power")
                Try
                    ' Any exception, including cancellation, during the reconnect wait ends the
                    ' loop.
                    Await Task.Delay(ReconnectDelayMs, ct).ConfigureAwait(False)
                Catch
                    Exit Do
                End Try
                ' A failed reopen leaves the port closed, so reopen attempts repeat every
                ' ReconnectDelayMs.
                TryReopenPort()
            End If
        Loop
    End Function
End Class
End Namespace
