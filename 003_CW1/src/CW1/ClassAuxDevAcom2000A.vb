' Drives an amplifier over a 1200-baud serial link: a poll loop reads the pending bytes, a frame
' reader turns them into messages, and handlers update a private lifecycle phase, operate flag,
' segment, fault and measurement values under a state lock. On every pass a tick advances the
' timers for the power-on pulse, warm-up, HV-off confirmation, heartbeat, auto-tune and
' measurement-pair scheduling. It then copies the state into the shared amplifier model and
' publishes a clone when the status changed or throttled pending changes exist. Outside commands
' go through the same state lock and are gated by the phase. Port writes take a separate I/O lock
' inside the state lock, and model events are raised only after the state lock is released.
Imports System.IO.Ports
Imports System.Text
Imports System.Threading

Namespace CW1
''' <summary>
''' Adapter of the ACOM 2000A amplifier on a serial port at 1200 baud.
'''
''' <see cref="ClassAcom2000AFrameReader"/> reassembles the frames from the byte stream,
''' <see cref="ClassAcom2000AProtocol"/> encodes/decodes the serial format, and
''' <see cref="AuxAmpModel"/> is the common amplifier representation.
'''
''' The amplifier state (phase, operate, segment, antenna, fault, measurements) is taken
''' from the frames it sends. While the amplifier is ready, one measurement channel pair is
''' requested: the transmit pair ('i' + 'z') while forward LED bytes are seen, otherwise the
''' receive pairs ('x'+'y', 'l'+'p', 'h'+'r'), rotating every ten seconds.
''' With remote power-on enabled, POWER_ON raises DTR and RTS for the power-on pulse.
''' </summary>
Public Class ClassAuxDevAcom2000A
    Inherits ClassAuxDeviceAdapterBase

#Region "Timing configuration"

    ''' <summary>
    ''' Pause between poll iterations, so every timer below is checked at roughly this granularity;
    ''' the 400 ms transmit freshness, for example, spans about four ticks.
    ''' </summary>
    Private Const LoopIntervalMs As Integer = 100
    ''' <summary>No frame from the amplifier for this long takes the link down.</summary>
    Private Const LinkTimeoutMs As Integer = 12000
    ''' <summary>Warm-up length of the amplifier.</summary>
    Private Const WarmupSeconds As Integer = 150
    ''' <summary>Grace after the warm-up before a missing HV-on message is assumed.</summary>
    Private Const WarmupGraceMs As Integer = 60000
    ''' <summary>Length of the DTR+RTS power-on pulse.</summary>
    Private Const PowerOnPulseMs As Integer = 10000
    ''' <summary>Time after the start of the power-on pulse before the power-on gives up
    ''' on the amplifier's first message.</summary>
    Private Const PowerOnAnswerTimeoutMs As Integer = 40000
    ''' <summary>Time after an HV-off message without a cooling message before the
    ''' amplifier is taken as ready again.</summary>
    Private Const HvOffConfirmMs As Integer = 15000
    ''' <summary>Hold time of the transmit measurement pair after the last forward LED sample.</summary>
    Private Const TxHoldMs As Integer = 2000
    ''' <summary>Hold time of the transmit indication after the last forward LED sample.</summary>
    Private Const TxLedFreshMs As Integer = 400
    ''' <summary>
    ''' A receive pair that has been active this long is replaced by the next one in the rotation.
    ''' </summary>
    Private Const MeasureRotateMs As Integer = 10000
    ''' <summary>
    ''' Minimum age of an active pair before it is swapped for another non-empty pair; starting from
    ''' no pair or stopping to no pair is not delayed.
    ''' </summary>
    Private Const MeasureMinSwitchMs As Integer = 1000
    ''' <summary>
    ''' Maximum age of an SWR ('z') reading before the LED-based estimate is used instead.
    ''' </summary>
    Private Const MeasureFreshMs As Integer = 3000
    ''' <summary>
    ''' Maximum age of the temperature, voltage, current and frequency readings before they are
    ''' treated as missing.
    ''' </summary>
    Private Const SlowValueFreshMs As Integer = 60000
    ''' <summary>Pause of the measurement cycle while the RCU is measuring.</summary>
    Private Const RcuMeasurePauseMs As Integer = 30000
    ''' <summary>
    ''' Status requests closer together than this are dropped, not queued.
    ''' </summary>
    Private Const StatusRequestMinMs As Integer = 1000
    ''' <summary>
    ''' Interval between tune-marker requests while waiting for drive.
    ''' </summary>
    Private Const TuneMarkerPollMs As Integer = 1000
    ''' <summary>
    ''' The tune marker must stay in range this long before the auto-tune start is sent.
    ''' </summary>
    Private Const TuneInRangeHoldMs As Integer = 2000
    ''' <summary>
    ''' Total wait for usable drive before the tune is aborted.
    ''' </summary>
    Private Const TuneDriveTimeoutMs As Integer = 60000
    ''' <summary>
    ''' Wait for the tune result after the auto-tune start was sent.
    ''' </summary>
    Private Const TuneAnswerTimeoutMs As Integer = 10000
    ''' <summary>
    ''' How long a tune result text stays in the status line after the tune ends.
    ''' </summary>
    Private Const TuneResultShowMs As Integer = 10000
    ''' <summary>
    ''' A stored fault is cleared by an LED status with protection off only once it is older than
    ''' this.
    ''' </summary>
    Private Const FaultClearDelayMs As Integer = 5000
    ''' <summary>Minimum interval between model publications of pending changes.</summary>
    Private Const PublishThrottleMs As Integer = 200
    ''' <summary>Retry delay after the port was lost.</summary>
    Private Const ReconnectDelayMs As Integer = 10000
    ''' <summary>
    ''' Interval of the debug summary; its counters are reset each time it is written.
    ''' </summary>
    Private Const LogSummaryMs As Integer = 10000
    ''' <summary>
    ''' Letters requested while transmitting: the model reads 'i' as output power and 'z' as SWR.
    ''' </summary>
    Private Const TransmitPair As String = "iz"

#End Region

#Region "State"

    ''' Internal lifecycle phase.
    Private Enum PowerPhase As Integer
        ''' <summary>
        ''' Also the start phase; the first frame heard while in this phase moves it to Ready.
        ''' </summary>
        Off = 0         '"OFF"
        PoweringOn = 1  '"HEATING" while the power-on pulse is still active
        WarmingUp = 2   '"HEATING", 150 s until the tubes are warm
        Ready = 3
        PoweringOff = 4 '"COOLING"
    End Enum

    ''' <summary>
    ''' WaitingDrive polls markers until drive is in range, WaitingResult waits for the 'Q' answer,
    ''' and Finishing keeps the result text until its deadline, then standby is sent.
    ''' </summary>
    Private Enum TunePhase As Integer
        Idle = 0
        WaitingDrive = 1
        WaitingResult = 2
        Finishing = 3
    End Enum

    ''' <summary>Amplifier address byte on the bus.</summary>
    Private ReadOnly _ampAddress As Byte
    ''' <summary>PC address byte on the bus.</summary>
    Private ReadOnly _pcAddress As Byte = 113
    ''' <summary>RPON adapter installed — POWER_ON may switch the amplifier on via the DTR/RTS pulse.</summary>
    Private ReadOnly _remotePowerOn As Boolean

    ''' <summary>
    ''' Keeps partial frames across reads; reset whenever the port is (re)opened.
    ''' </summary>
    Private ReadOnly _reader As New ClassAcom2000AFrameReader()

    ''' <summary>Serializes port access (reader vs. loop).</summary>
    Private ReadOnly _ioLock As Object = New Object()
    ''' <summary>Model, lifecycle and measurement bookkeeping.</summary>
    Private ReadOnly _stateLock As Object = New Object()

    ''' <summary>
    ''' Set by the first frame heard from the amplifier and cleared on heartbeat timeout, port loss
    ''' or wake; most commands and the measurement cycle require it.
    ''' </summary>
    Private _linkUp As Boolean = False
    ''' <summary>
    ''' Stamped by every frame from the amplifier that reaches the heartbeat logic; the heartbeat
    ''' compares against it.
    ''' </summary>
    Private _lastHeardUtc As Date = Date.MinValue

    Private _phase As PowerPhase = PowerPhase.Off
    ''' <summary>
    ''' Start of the current phase; the warm-up countdown and the phase timeouts are measured from
    ''' here.
    ''' </summary>
    Private _phaseSinceUtc As Date = Date.MinValue
    ''' <summary>End of the power-on pulse (during it DTR and RTS are high).</summary>
    Private _powerPulseEndUtc As Date = Date.MinValue
    ''' <summary>
    ''' Updated only from the amplifier's own replies and LED status; commands transmit and wait for
    ''' the answer instead of setting it.
    ''' </summary>
    Private _operate As Boolean = False
    Private _lastStatusRequestUtc As Date = Date.MinValue
    ''' <summary>A cooling or off message has confirmed the power-off.</summary>
    Private _powerOffConfirmed As Boolean = False
    ''' <summary>
    ''' Last segment/antenna report; while Nothing, antenna and tune commands are refused.
    ''' </summary>
    Private _segment As Acom2000ASegmentInfo = Nothing
    Private _faultText As String = ""
    ''' <summary>
    ''' Time the current fault arrived, used for the delayed clearing.
    ''' </summary>
    Private _faultUtc As Date = Date.MinValue

    Private _forwardLevel As Integer = 0
    Private _reflectedLevel As Integer = 0
    ''' <summary>
    ''' Stamped only by forward LED samples above zero, so a zero sample lets the transmit state
    ''' expire.
    ''' </summary>
    Private _lastForwardLedUtc As Date = Date.MinValue

    ''' Measurement channel values and the time they were answered.
    Private ReadOnly _values As New Dictionary(Of Char, Double)()
    ''' <summary>
    ''' Answer time per measurement letter; FreshValue uses it to treat old readings as missing.
    ''' </summary>
    Private ReadOnly _valueUtc As New Dictionary(Of Char, Date)()
    ''' <summary>
    ''' -1 until an air temperature report decodes; otherwise the fallback temperature is this value
    ''' times ten.
    ''' </summary>
    Private _airBars As Integer = -1

    ''' Active measurement pair sent to the amplifier.
    Private _activePair As String = ""
    ''' <summary>
    ''' When the active pair was last changed; drives rotation and the minimum switch interval.
    ''' </summary>
    Private _activePairSinceUtc As Date = Date.MinValue
    Private _receivePairIndex As Integer = 0
    ''' <summary>
    ''' Measurement scheduling stays paused until this time after an 'MM' message.
    ''' </summary>
    Private _rcuMeasureUntilUtc As Date = Date.MinValue

    Private _tunePhase As TunePhase = TunePhase.Idle
    Private _tuneStartUtc As Date = Date.MinValue
    ''' <summary>
    ''' Deadline of WaitingResult or Finishing, depending on the tune phase.
    ''' </summary>
    Private _tuneDeadlineUtc As Date = Date.MinValue
    Private _lastMarkerRequestUtc As Date = Date.MinValue
    ''' <summary>
    ''' First time the marker entered the accepted range in an unbroken run; MinValue when out of
    ''' range.
    ''' </summary>
    Private _inRangeSinceUtc As Date = Date.MinValue
    Private _tuneMarker As Integer = -1
    Private _tuneText As String = ""
    ''' <summary>
    ''' Tune text stays visible until this time once the tune is idle.
    ''' </summary>
    Private _tuneTextUntilUtc As Date = Date.MinValue

    ''' <summary>
    ''' Set by LED, measurement and air temperature frames, which are not published at once; the
    ''' tick publishes them throttled.
    ''' </summary>
    Private _dirty As Boolean = False
    Private _lastPublishUtc As Date = Date.MinValue
    Private _lastSummaryUtc As Date = Date.MinValue
    Private _ledBytes As Integer = 0
    Private _measurementReplies As Integer = 0
    Private _foreignAmpLogged As Boolean = False

    ''' <summary>
    ''' Rotation order of the receive pairs; the index wraps around after the last pair.
    ''' </summary>
    Private Shared ReadOnly ReceivePairs As String() = {"xy", "lp", "hr"}

#End Region

#Region "Amplifier data model"

    ''' <summary>
    ''' Common amplifier representation — published as clones.
    ''' </summary>
    Private ReadOnly _ampModel As AuxAmpModel

#End Region

#Region "Construction"

    ''' <param name="config">Port/amplifier configuration; <c>Nothing</c> uses amplifier address 1.</param>
    Public Sub New(config As Acom2000AConfig)
        ' An absent configuration gives an empty port name; the link always runs at 1200 baud.
        MyBase.New(If(config?.ComPort, ""), 1200)

        ' Clamps the address to 1..15, so 0 becomes 1 and 20 becomes 15.
        Dim ampAddressBits As Integer = If(config Is Nothing, 1, Math.Max(1, Math.Min(15, config.AmpAddress)))
        _ampAddress = ClassAcom2000AProtocol.AmplifierAddress(ampAddressBits)
        _remotePowerOn = config IsNot Nothing AndAlso config.RemotePowerOn
        Dim configuredName As String = (If(config?.Name, "")).Trim()
        ' The model starts as off and standby until the amplifier answers.
        _ampModel = New AuxAmpModel() With {
            .DeviceName = "ACOM 2000A" & If(configuredName.Length > 0, " " & configuredName, ""),
            .RatedPower = 2000,
            .Standby = True,
            .Fault = "OFF",
            .SupportedBands = "160;80;40;30;20;17;15;12;10",
            .CanPowerOn = _remotePowerOn,
            .CanTune = True
        }
    End Sub

#End Region

#Region "Start/stop and service tasks"
    ''' <summary>
    ''' The model id set here appears in the published model and in every log tag.
    ''' </summary>
    Public Sub SetSlot(slotNr As Integer)
        SyncLock _stateLock
            _ampModel.ModelId = String.Format("AMP_{0}", slotNr)
        End SyncLock
    End Sub

    ''' <summary>The adapter does not set DTR/RTS on opening the port.</summary>
    Protected Overrides ReadOnly Property UseDtrRts() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Reads the model id without taking the state lock.
    ''' </summary>
    Private ReadOnly Property Tag As String
        Get
            Return String.Format("ACOM2000A[{0}]", _ampModel.ModelId)
        End Get
    End Property

    ''' <summary>Resets the frame reassembly and the link state after a (re-)opened port
    ''' and requests the amplifier status.</summary>
    Protected Overrides Function WakeDeviceAsync(ct As CancellationToken) As Task
        ' Reset first so bytes left from the previous connection are not joined to new frames.
        _reader.Reset()

        Dim outgoing As AuxAmpModel
        Dim nowUtc As Date = Date.UtcNow
        SyncLock _stateLock
            _linkUp = False
            ' Forgetting the pair makes the scheduler send a fresh start-measuring request once
            ' the link is up.
            _activePair = ""
            outgoing = TakePublish(nowUtc)
            ' Subject to the one-second throttle, so it may not be sent if a request went out just
            ' before.
            RequestStatus(nowUtc)
        End SyncLock

        RaiseDebugMessage($"{Tag}: {_ampModel.DeviceName} on {_portName} @ 1200, amplifier address 0x{_ampAddress:X2}, PC 0x{_pcAddress:X2}, remote power-on {If(_remotePowerOn, "on", "off")}.")
        RaiseAmpModelUpdated(outgoing)
        Return Task.CompletedTask
    End Function

    ''' <summary>Ends a running power-on pulse and the measurement — the amplifier stays on.</summary>
    Public Overrides Sub [Stop]()
        ' Only acts while running; otherwise nothing is sent and the base stop is not called.
        If IsRunning Then
            Try
                SyncLock _stateLock
                    ' Drops DTR and RTS so an unfinished power-on pulse does not stay active.
                    If _powerPulseEndUtc <> Date.MinValue Then
                        SetPowerLines(False, False)
                        _powerPulseEndUtc = Date.MinValue
                    End If
                    If _activePair.Length > 0 Then
                        Transmit(ClassAcom2000AProtocol.BuildStopMeasuring(_ampAddress, _pcAddress), "stop measuring")
                        _activePair = ""
                    End If
                End SyncLock
                ' Short pause before the base stop so the frames just written can leave the port;
                ' any error is swallowed so the base stop still runs.
                Thread.Sleep(60)
            Catch
            End Try
            MyBase.Stop()
        End If
    End Sub

    ''' <summary>Reopens the port.</summary>
    Private Sub TryReopenPort()
        Try
            SyncLock _ioLock
                ' Both lines start low; in this adapter DTR and RTS high together form the
                ' power-on pulse.
                Port = New SerialPort(_portName, _baudRate, Parity.None, 8, StopBits.One) With {
                    .ReadTimeout = 500,
                    .WriteTimeout = 2000,
                    .DtrEnable = False,
                    .RtsEnable = False
                }
                Port.Open()
            End SyncLock
            RaiseDebugMessage($"{Tag}: reopened {_portName}.")
            ' Clears the link fault, then the wake resets the reader and link state and requests
            ' status.
            OnPortOpened()
            ' Blocks on the wake task, which completes synchronously.
            WakeDeviceAsync(CancellationToken.None).Wait()
        Catch ex As Exception
            RaiseDeviceError($"Reopen failed on {_portName}: {ex.Message}")
            ' On failure the port is closed and the model marked unreachable; the poll loop
            ' retries after its reconnect delay.
            ClosePort()
            OnPortUnavailable(DescribePortOpenFailure(_portName, ex))
        End Try
    End Sub

#End Region

#Region "Link state changes"

    ''' <summary>
    ''' A ready or cooling amplifier is assumed off; power-on and warm-up phases are left to their
    ''' own timeouts, which end in Off without a link.
    ''' </summary>
    Protected Overrides Sub OnPortUnavailable(reason As String)
        Dim outgoing As AuxAmpModel
        SyncLock _stateLock
            _linkUp = False
            _activePair = ""
            If _phase = PowerPhase.Ready OrElse _phase = PowerPhase.PoweringOff Then
                _operate = False
                SetPhase(PowerPhase.Off, Date.UtcNow)
            End If
            _ampModel.MarkUnreachable(reason)
            outgoing = TakePublish(Date.UtcNow)
        End SyncLock
        RaiseAmpModelUpdated(outgoing)
    End Sub

    Protected Overrides Sub OnPortOpened()
        SyncLock _stateLock
            _ampModel.LinkFault = ""
        End SyncLock
    End Sub

#End Region

#Region "Poll loop — read frames, store information, run the measurement cycle"

    ''' <summary>
    ''' Polls then pauses each pass; a missing port or any exception marks the port lost, closes it,
    ''' waits the reconnect delay and reopens, until cancelled.
    ''' </summary>
    Protected Overrides Async Function PollLoopAsync(ct As CancellationToken) As Task
        RaiseDebugMessage($"{Tag}: loop started on {_portName}.")
        While Not ct.IsCancellationRequested
            Dim portLost As Boolean = False
            Try
                If Port Is Nothing OrElse Not Port.IsOpen Then
                    portLost = True
                Else
                    Await PollDeviceAsync(ct).ConfigureAwait(False)
                    Await Task.Delay(LoopIntervalMs, ct).ConfigureAwait(False)
                End If
            Catch ex As OperationCanceledException
                ' Cancellation during polling or the pause ends the loop.
                Exit While
            Catch ex As Exception
                RaiseDeviceError($"Loop error on {_portName}: {ex.Message}")
                portLost = True
            End Try

            If portLost Then
                ' Unavailability is only reported when a port object still exists.
                If Port IsNot Nothing Then
                    OnPortUnavailable($"{_portName} lost - check the USB cable and the power")
                End If
                ClosePort()
                Try
                    ' A cancelled reconnect wait ends the loop instead of reopening.
                    Await Task.Delay(ReconnectDelayMs, ct).ConfigureAwait(False)
                Catch
                    Exit While
                End Try
                TryReopenPort()
            End If
        End While
    End Function

    ''' <summary>
    ''' The tick runs even when no bytes arrived, so timers and timeouts keep advancing.
    ''' </summary>
    Protected Overrides Function PollDeviceAsync(ct As CancellationToken) As Task
        Dim incoming = ReadAvailable()
        Dim now As Date = Date.UtcNow
        If incoming IsNot Nothing AndAlso incoming.Length > 0 Then ProcessReceived(incoming, incoming.Length, now)
        Tick(now)
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Reads all pending bytes of the port without blocking while holding the port lock.
    ''' </summary>
    Private Function ReadAvailable() As Byte()
        SyncLock _ioLock
            If Port Is Nothing OrElse Not Port.IsOpen Then Return Array.Empty(Of Byte)()
            ' Only the bytes already buffered are read, so the call does not wait for more.
            Dim available = Port.BytesToRead
            If available <= 0 Then Return Array.Empty(Of Byte)()
            Dim buffer = New Byte(available - 1) {}
            Dim count = Port.Read(buffer, 0, available)
            ' Read may return fewer bytes than reported; the buffer is then trimmed to the count
            ' actually read.
            If count = available Then Return buffer

            Dim exact = New Byte(count - 1) {}
            Array.Copy(buffer, exact, count)
            Return exact
        End SyncLock
    End Function

    ''' <summary>Feeds read bytes into the frame reassembly and applies the frames to the
    ''' amplifier model.</summary>
    Friend Sub ProcessReceived(data As Byte(), count As Integer, nowUtc As Date)
        Dim outgoing As AuxAmpModel = Nothing
        SyncLock _stateLock
            Dim framesChanged As Boolean = False
            ' One push may yield none, one or several complete frames.
            For Each message As Acom2000AMessage In _reader.Push(data, count)
                If HandleMessage(message, nowUtc) Then framesChanged = True
            Next
            ' Refreshing after LED frames too lets a start or end of transmitting publish
            ' immediately rather than throttled.
            If RefreshModel(nowUtc) Then framesChanged = True
            If framesChanged Then outgoing = TakePublish(nowUtc)
        End SyncLock
        If outgoing IsNot Nothing Then RaiseAmpModelUpdated(outgoing)
    End Sub

    ''' <summary>Handles one incoming frame — returns whether the model has to be published
    ''' at once.</summary>
    Private Function HandleMessage(message As Acom2000AMessage, nowUtc As Date) As Boolean
        ' LED samples carry no address check and count as heard from the amplifier; they only mark
        ' the model dirty.
        Select Case message.Kind
            Case Acom2000AMessageKind.ForwardLed
                Heard(nowUtc)
                _ledBytes += 1
                _forwardLevel = message.LedLevel
                If message.LedLevel > 0 Then _lastForwardLedUtc = nowUtc
                _dirty = True
                Return False
            Case Acom2000AMessageKind.ReflectedLed
                Heard(nowUtc)
                _ledBytes += 1
                _reflectedLevel = message.LedLevel
                _dirty = True
                Return False
        End Select

        ' Frames from other sources are ignored; the first one that carries another amplifier
        ' address is logged once.
        If message.Source <> _ampAddress Then
            If ClassAcom2000AProtocol.IsAmplifierAddress(message.Source) AndAlso Not _foreignAmpLogged Then
                _foreignAmpLogged = True
                RaiseDebugMessage($"{Tag}: heard another amplifier at 0x{message.Source:X2} (configured 0x{_ampAddress:X2}); check the amplifier address in the settings.")
            End If
            Return False
        End If
        ' Frames from the amplifier to other addresses are dropped before the heartbeat is
        ' stamped.
        If Not message.IsAddressedTo(_pcAddress) Then Return False

        Heard(nowUtc)
        ' Multi-letter commands get a NUL letter so they never match a measurement letter.
        Dim letter As Char = If(message.Command.Length = 1, message.Command(0), ChrW(0))
        ' Measurement replies are stored with their time; a failed decode drops the reply
        ' silently.
        If message.Command.Length = 1 AndAlso ClassAcom2000AProtocol.IsMeasurementLetter(letter) Then
            Dim value As Double
            If ClassAcom2000AProtocol.TryDecodeMeasurement(message, value) Then
                _values(letter) = value
                _valueUtc(letter) = nowUtc
                _measurementReplies += 1
                _dirty = True
            End If
            Return False
        End If

        ' Every command except 'L' is logged.
        If message.Command <> "L" Then RaiseDebugMessage($"{Tag}: rx {message}")

        Select Case message.Command
            Case "L"
                Return False
            ' Power-on message: starts the warm-up countdown and clears any fault and the operate
            ' flag.
            Case "1"
                SetPhase(PowerPhase.WarmingUp, nowUtc)
                _faultText = ""
                _operate = False
                RaiseDebugMessage($"{Tag}: power on - {WarmupSeconds} s warm-up, commands blocked until HV on.")
                Return True
            ' Read by phase: during power-on or warm-up it means HV on and the amplifier becomes
            ' ready; otherwise it is taken as HV off, unconfirmed, and the tick returns to Ready
            ' if no cooling message follows within 15 s.
            Case "2"
                If _phase = PowerPhase.PoweringOn OrElse _phase = PowerPhase.WarmingUp Then
                    SetPhase(PowerPhase.Ready, nowUtc)
                    RaiseDebugMessage($"{Tag}: HV on - amplifier ready.")
                    RequestStatus(nowUtc)
                ElseIf _phase <> PowerPhase.PoweringOff Then
                    SetPhase(PowerPhase.PoweringOff, nowUtc)
                    _powerOffConfirmed = False
                    _operate = False
                    RaiseDebugMessage($"{Tag}: HV off - amplifier switching off.")
                End If
                Return True
            ' Cooling messages confirm the power-off, so the HV-off fallback to Ready no longer
            ' applies.
            Case "0", "3"
                SetPhase(PowerPhase.PoweringOff, nowUtc)
                _powerOffConfirmed = True
                _operate = False
                Return True
            Case "4"
                SetPhase(PowerPhase.Off, nowUtc)
                _powerOffConfirmed = True
                _operate = False
                Return True
            Case "O"
                _operate = True
                ClearFault()
                Return True
            Case "S"
                _operate = False
                ClearFault()
                Return True
            ' Publishes only when the operate flag changed or a fault was cleared; e.g. a fault
            ' received at t survives a protection-off status at t+3 s and is cleared by one at t+6
            ' s.
            Case "U"
                Dim ledStatus As Acom2000ALedStatus = Nothing
                If Not ClassAcom2000AProtocol.TryDecodeLedStatus(message, ledStatus) Then Return False
                Dim changed As Boolean = ledStatus.Operate <> _operate
                _operate = ledStatus.Operate
                If ledStatus.Protection = Acom2000ALedState.Off AndAlso _faultText.Length > 0 Then
                    If (nowUtc - _faultUtc).TotalMilliseconds > FaultClearDelayMs Then
                        ClearFault()
                        changed = True
                    End If
                End If
                Return changed
            Case "W1"
                Dim segment As Acom2000ASegmentInfo = Nothing
                If Not ClassAcom2000AProtocol.TryDecodeSegmentInfo(message, segment) Then Return False
                _segment = segment
                Return True
            ' The model is marked dirty even when the bars fail to decode.
            Case "I"
                Dim bars As Integer
                If ClassAcom2000AProtocol.TryDecodeAirTemperatureBars(message, bars) Then _airBars = bars
                _dirty = True
                Return False
            Case "E"
                Dim errorCode As Integer
                Dim errorDetail As Integer
                ' A fault that fails to decode leaves the previous fault text unchanged.
                If Not ClassAcom2000AProtocol.TryDecodeError(message, errorCode, errorDetail) Then Return False
                _faultText = ClassAcom2000AProtocol.ErrorText(errorCode, errorDetail)
                _faultUtc = nowUtc
                RaiseDebugMessage($"{Tag}: fault {errorCode}: {_faultText}")
                Return True
            ' Forgets the active pair without sending stop and pauses the scheduler for 30 s;
            ' afterwards a fresh pair is started.
            Case "MM"
                _activePair = ""
                _rcuMeasureUntilUtc = nowUtc.AddMilliseconds(RcuMeasurePauseMs)
                RaiseDebugMessage($"{Tag}: RCU is measuring - DTM measurements paused.")
                Return False
            ' Marker and result frames publish immediately even when their payload fails to
            ' decode.
            Case "P"
                Dim marker As Integer
                If ClassAcom2000AProtocol.TryDecodeTuneMarker(message, marker) Then HandleTuneMarker(marker, nowUtc)
                Return True
            Case "Q"
                Dim result As Integer
                If ClassAcom2000AProtocol.TryDecodeTuneResult(message, result) Then HandleTuneResult(result, nowUtc)
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' The first frame after a link loss marks the link up, moves an Off phase to Ready and
    ''' requests status; later frames only refresh the heartbeat time.
    ''' </summary>
    Private Sub Heard(nowUtc As Date)
        _lastHeardUtc = nowUtc
        If Not _linkUp Then
            _linkUp = True
            If _phase = PowerPhase.Off Then SetPhase(PowerPhase.Ready, nowUtc)
            RaiseDebugMessage($"{Tag}: amplifier answering ({_phase}).")
            RequestStatus(nowUtc)
        End If
    End Sub

#End Region

#Region "Power cycle and lifecycle"

    ''' <summary>
    ''' Setting the current phase again does nothing, so the phase start time and countdowns are not
    ''' restarted.
    ''' </summary>
    Private Sub SetPhase(phase As PowerPhase, nowUtc As Date)
        If _phase <> phase Then
            _phase = phase
            _phaseSinceUtc = nowUtc
            ' a tune ends when the amplifier leaves the ready phase
            If phase <> PowerPhase.Ready Then AbortTune(nowUtc, "")
        End If
    End Sub

    Private Sub ClearFault()
        _faultText = ""
        _faultUtc = Date.MinValue
    End Sub

    ''' <summary>
    ''' Requests within one second of the previous one are skipped; FinishTune clears the stamp to
    ''' force one.
    ''' </summary>
    Private Sub RequestStatus(nowUtc As Date)
        If (nowUtc - _lastStatusRequestUtc).TotalMilliseconds < StatusRequestMinMs Then Return
        _lastStatusRequestUtc = nowUtc
        Transmit(ClassAcom2000AProtocol.BuildStatusRequest(_ampAddress, _pcAddress), "status request")
    End Sub

#End Region

#Region "Link model — every tick evaluates the power pulse, the lifecycle phase and the heartbeat"

    ''' <summary>
    ''' Per pass: end the pulse, apply phase timeouts and heartbeat, run the tune timers and the
    ''' measurement scheduler, refresh the model, publish, and write the periodic summary.
    ''' </summary>
    Friend Sub Tick(nowUtc As Date)
        Dim outgoing As AuxAmpModel = Nothing
        SyncLock _stateLock
            Dim modelChanged As Boolean = False

            '-- power-on pulse: complete after the pulse length --
            If _powerPulseEndUtc <> Date.MinValue AndAlso nowUtc >= _powerPulseEndUtc Then
                SetPowerLines(False, False)
                _powerPulseEndUtc = Date.MinValue
                RaiseDebugMessage($"{Tag}: power-on pulse ended (DTR/RTS low).")
            End If

            Select Case _phase
                ' After 40 s without a power-on message: with a link the warm-up is assumed,
                ' otherwise the phase returns to Off.
                Case PowerPhase.PoweringOn
                    If (nowUtc - _phaseSinceUtc).TotalMilliseconds > PowerOnAnswerTimeoutMs Then
                        If _linkUp Then
                            Dim started = _phaseSinceUtc
                            RaiseDebugMessage($"{Tag}: amplifier answering but sent no power-on message - warm-up assumed from the pulse.")
                            SetPhase(PowerPhase.WarmingUp, nowUtc)
                            ' Restores the pulse start so the countdown runs from the pulse; e.g.
                            ' 40 s after the pulse the status shows HEATING 110s.
                            _phaseSinceUtc = started
                        Else
                            RaiseDebugMessage($"{Tag}: no answer after the power-on pulse - check the RPON adapter and the main switch.")
                            SetPhase(PowerPhase.Off, nowUtc)
                        End If
                        modelChanged = True
                    End If
                Case PowerPhase.WarmingUp
                    ' Limit is 150 s of warm-up plus 60 s of grace, 210 s after the phase started.
                    If (nowUtc - _phaseSinceUtc).TotalMilliseconds > WarmupSeconds * 1000 + WarmupGraceMs Then
                        RaiseDebugMessage($"{Tag}: no HV-on message after the warm-up - assuming {If(_linkUp, "ready", "off")}.")
                        SetPhase(If(_linkUp, PowerPhase.Ready, PowerPhase.Off), nowUtc)
                        modelChanged = True
                    End If
                Case PowerPhase.Ready, PowerPhase.PoweringOff
                    ' An unconfirmed HV-off with the link up becomes Ready after 15 s; the
                    ' heartbeat check is skipped on that pass.
                    If _phase = PowerPhase.PoweringOff AndAlso Not _powerOffConfirmed AndAlso _linkUp Then
                        If (nowUtc - _phaseSinceUtc).TotalMilliseconds > HvOffConfirmMs Then
                            RaiseDebugMessage($"{Tag}: no cooling message after the '2' - it was HV on, amplifier ready.")
                            SetPhase(PowerPhase.Ready, nowUtc)
                            RequestStatus(nowUtc)
                            modelChanged = True
                            Exit Select
                        End If
                    End If

                    '-- heartbeat: amplifier off or cable unplugged --
                    If _linkUp Then
                        If (nowUtc - _lastHeardUtc).TotalMilliseconds > LinkTimeoutMs Then
                            _linkUp = False
                            _operate = False
                            _activePair = ""
                            SetPhase(PowerPhase.Off, nowUtc)
                            RaiseDebugMessage($"{Tag}: link down (no heartbeat) - amplifier off or cable unplugged.")
                            modelChanged = True
                        End If
                    End If
            End Select
            ' Forgets the pair when off without a link, so the scheduler starts cleanly once the
            ' link returns.
            If Not _linkUp AndAlso _phase = PowerPhase.Off AndAlso _activePair.Length > 0 Then _activePair = ""

            '-- tune timers, measurement cycle --
            RunTuneTimers(nowUtc)
            RunMeasurementScheduler(nowUtc)
            If RefreshModel(nowUtc) Then modelChanged = True
            ' AndAlso binds tighter than OrElse: status changes publish at once, while dirty-only
            ' changes wait until 200 ms have passed since the last publication.
            If modelChanged OrElse _dirty AndAlso (nowUtc - _lastPublishUtc).TotalMilliseconds >= PublishThrottleMs Then
                outgoing = TakePublish(nowUtc)
            End If

            If _linkUp Then
                If (nowUtc - _lastSummaryUtc).TotalMilliseconds >= LogSummaryMs Then
                    _lastSummaryUtc = nowUtc
                    RaiseDebugMessage($"{Tag}: {_ledBytes} LED bytes, {_measurementReplies} measurement replies, pair '{_activePair}', malformed {_reader.MalformedFrames}, discarded {_reader.DiscardedBytes}.")
                    _ledBytes = 0
                    _measurementReplies = 0
                End If
            End If
        End SyncLock
        If outgoing IsNot Nothing Then RaiseAmpModelUpdated(outgoing)
    End Sub

    ''' <summary>
    ''' True only with a non-zero forward level whose last sample is at most 400 ms old; e.g. a
    ''' sample at t still counts at t+400 ms but not at t+500 ms.
    ''' </summary>
    Private Function IsTransmitting(nowUtc As Date) As Boolean
        If _forwardLevel > 0 Then
            Return (nowUtc - _lastForwardLedUtc).TotalMilliseconds <= TxLedFreshMs
        End If
        Return False
    End Function

#End Region

#Region "Measurement cycle — transmit pair while transmitting, otherwise rotating receive pairs"

    Private Sub RunMeasurementScheduler(nowUtc As Date)
        ' Measuring requires a link, the Ready phase, no tune and an elapsed RCU pause; otherwise
        ' the wanted pair is empty and any active pair is stopped.
        Dim canMeasure As Boolean = _linkUp AndAlso _phase = PowerPhase.Ready AndAlso _tunePhase = TunePhase.Idle AndAlso nowUtc >= _rcuMeasureUntilUtc
        Dim wanted As String = ""
        If canMeasure Then
            ' A forward LED sample within the last 2 s selects the transmit pair, which outlasts
            ' the 400 ms transmit indication.
            If _lastForwardLedUtc <> Date.MinValue AndAlso (nowUtc - _lastForwardLedUtc).TotalMilliseconds <= TxHoldMs Then
                wanted = TransmitPair
            Else
                ' The index only advances after a receive pair has been active 10 s, so returning
                ' from the transmit pair resumes the same receive pair; e.g. 'xy' active 10 s is
                ' followed by 'lp'.
                If _activePair.Length > 0 AndAlso _activePair <> TransmitPair Then
                    If (nowUtc - _activePairSinceUtc).TotalMilliseconds >= MeasureRotateMs Then
                        _receivePairIndex = (_receivePairIndex + 1) Mod ReceivePairs.Length
                    End If
                End If
                wanted = ReceivePairs(_receivePairIndex)
            End If
        End If

        If wanted <> _activePair Then
            ' Swapping one pair for another waits until the active one is at least 1 s old; e.g.
            ' transmit starting 0.5 s after 'xy' began takes effect half a second later.
            If wanted.Length <= 0 OrElse _activePair.Length <= 0 OrElse (nowUtc - _activePairSinceUtc).TotalMilliseconds >= MeasureMinSwitchMs Then
                ' The running pair is stopped before the new one is started.
                If _activePair.Length > 0 Then
                    Transmit(ClassAcom2000AProtocol.BuildStopMeasuring(_ampAddress, _pcAddress), Nothing)
                End If
                If wanted.Length > 0 Then
                    Transmit(ClassAcom2000AProtocol.BuildStartMeasuring(_ampAddress, _pcAddress, wanted(0), wanted(1)),
                             $"measure {ClassAcom2000AProtocol.MeasurementName(wanted(0))} + {ClassAcom2000AProtocol.MeasurementName(wanted(1))}")
                End If
                _activePair = wanted
                _activePairSinceUtc = nowUtc
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns NaN when the letter was never answered or its answer is older than the given age.
    ''' </summary>
    Private Function FreshValue(letter As Char, nowUtc As Date, maxAgeMs As Integer) As Double
        Dim value As Double
        Dim stamp As Date
        If Not _values.TryGetValue(letter, value) OrElse Not _valueUtc.TryGetValue(letter, stamp) Then
            Return Double.NaN
        ElseIf (nowUtc - stamp).TotalMilliseconds > maxAgeMs Then
            Return Double.NaN
        Else
            Return value
        End If
    End Function

    ''' <summary>Writes the current state into the model — returns whether status, standby
    ''' or transmit state changed.</summary>
    Private Function RefreshModel(nowUtc As Date) As Boolean
        ' Transmitting needs a link, the Ready phase and a fresh forward LED sample; standby holds
        ' whenever the phase is not Ready or the amplifier is not operating.
        Dim transmitting As Boolean = _linkUp AndAlso _phase = PowerPhase.Ready AndAlso IsTransmitting(nowUtc)
        Dim standby As Boolean = _phase <> PowerPhase.Ready OrElse Not _operate
        Dim status As String = StatusLine(nowUtc)
        ' Only status, standby and transmit state count as a change; measurement updates rely on
        ' the dirty flag.
        Dim changed As Boolean = Not String.Equals(status, _ampModel.Fault, StringComparison.Ordinal) OrElse standby <> _ampModel.Standby OrElse transmitting <> _ampModel.IsTransmitting

        Dim power As Integer = 0
        If transmitting Then
            ' Power from an 'i' reading at most 1.5 s old, otherwise estimated from the forward
            ' LED level.
            Dim measuredPower As Double = FreshValue("i"c, nowUtc, 1500)
            power = CInt(If(Double.IsNaN(measuredPower), ClassAcom2000AProtocol.ForwardLedWatts(_forwardLevel), measuredPower))
        End If

        ' Without a fresh 'z' reading the SWR is estimated from the LED powers: forward 1000 W and
        ' reflected 40 W give rho 0.2 and SWR 1.5; reflected at or above forward leaves 0.
        Dim swr As Double = FreshValue("z"c, nowUtc, MeasureFreshMs)
        If Double.IsNaN(swr) OrElse Double.IsInfinity(swr) Then
            swr = 0
            If transmitting Then
                Dim forward As Double = ClassAcom2000AProtocol.ForwardLedWatts(_forwardLevel)
                Dim reflected As Double = ClassAcom2000AProtocol.ReflectedLedWatts(_reflectedLevel)
                If forward > 0 AndAlso reflected < forward Then
                    Dim rho As Double = Math.Sqrt(reflected / forward)
                    swr = (1 + rho) / (1 - rho)
                End If
            End If
        End If

        Dim tempX As Double = FreshValue("x"c, nowUtc, SlowValueFreshMs)
        Dim tempY As Double = FreshValue("y"c, nowUtc, SlowValueFreshMs)
        ' Highest fresh reading of 'x' and 'y', e.g. x 45 and no y give 45; with neither, the air
        ' bars times ten or 0.
        Dim temperature As Integer = If(_airBars >= 0, _airBars * 10, 0)
        If Not Double.IsNaN(tempX) OrElse Not Double.IsNaN(tempY) Then
            temperature = CInt(Math.Max(If(Double.IsNaN(tempX), Double.MinValue, tempX), If(Double.IsNaN(tempY), Double.MinValue, tempY)))
        End If

        Dim voltage As Double = FreshValue("l"c, nowUtc, SlowValueFreshMs)
        Dim current As Double = FreshValue("p"c, nowUtc, SlowValueFreshMs)
        Dim frequency As Double = FreshValue("h"c, nowUtc, SlowValueFreshMs)

        _ampModel.Fault = status
        _ampModel.Standby = standby
        _ampModel.IsTransmitting = transmitting
        _ampModel.OutputPower = power
        _ampModel.StandingWaveRatio = CSng(swr)
        _ampModel.Temp = If(_linkUp, temperature, 0)
        _ampModel.PaVoltage = If(Double.IsNaN(voltage) OrElse Not _linkUp, 0.0F, CSng(voltage))
        ' The 'p' reading is divided by 1000 before publishing; voltage and current read 0 without
        ' a link or fresh value.
        _ampModel.PaCurrent = If(Double.IsNaN(current) OrElse Not _linkUp, 0.0F, CSng(current / 1000))

        ' Antenna index is shown from 1 of 10; the frequency falls back to the segment midpoint by
        ' integer division, e.g. 14000 and 14350 give 14175.
        If _segment IsNot Nothing AndAlso _linkUp Then
            Dim band As String = ClassAcom2000AProtocol.BandLabel(_segment.Band)
            _ampModel.Band = If(band.Length > 0, band & "M", "")
            _ampModel.AntActive = _segment.Antenna + 1
            _ampModel.AntCount = 10
            _ampModel.FrequencyKhz = If(Double.IsNaN(frequency),
                (ClassAcom2000AProtocol.SegmentLowerKhz(_segment.Segment) + ClassAcom2000AProtocol.SegmentUpperKhz(_segment.Segment)) \ 2,
                CInt(frequency))
            Return changed
        End If
        ' Band, antenna and frequency are cleared only when the link is down; with a link but no
        ' segment the previous values stay.
        If Not _linkUp Then
            _ampModel.Band = ""
            _ampModel.AntActive = 0
            _ampModel.AntCount = 0
            _ampModel.FrequencyKhz = 0
        End If
        Return changed
    End Function

    ''' <summary>Status line for the model: phase text, tune text, fault or "OK".</summary>
    Private Function StatusLine(nowUtc As Date) As String
        Select Case _phase
            Case PowerPhase.Off
                Return "OFF"
            Case PowerPhase.PoweringOn
                Return "HEATING"
            Case PowerPhase.WarmingUp
                ' Whole seconds elapsed are subtracted and clamped at 0; e.g. 37.6 s elapsed shows
                ' HEATING 113s.
                Dim remaining As Integer = Math.Max(0, WarmupSeconds - CInt(Math.Floor((nowUtc - _phaseSinceUtc).TotalSeconds)))
                Return String.Format("HEATING {0}s", remaining)
            Case PowerPhase.PoweringOff
                Return "COOLING"
            Case Else
                If _tuneText.Length > 0 Then
                    ' Tune text is shown while a tune runs or until its show deadline.
                    If _tunePhase <> TunePhase.Idle OrElse nowUtc < _tuneTextUntilUtc Then
                        Return _tuneText
                    End If
                End If
                If _faultText.Length > 0 Then
                    Return _faultText
                End If
                Return "OK"
        End Select
    End Function

#End Region

#Region "Auto-tune"

    ''' <summary>
    ''' Requires a reported segment: stops measuring, loads default tuning for the current segment
    ''' and antenna, clears the frequency cell and switches to operate before waiting for drive.
    ''' </summary>
    Private Sub StartTune(nowUtc As Date)
        If _activePair.Length > 0 Then
            Transmit(ClassAcom2000AProtocol.BuildStopMeasuring(_ampAddress, _pcAddress), Nothing)
            _activePair = ""
        End If
        Transmit(ClassAcom2000AProtocol.BuildSetDefaultTuning(_ampAddress, _pcAddress, _segment.Segment, _segment.Antenna), "tune: DEF tuning")
        Transmit(ClassAcom2000AProtocol.BuildClearFrequencyCell(_ampAddress, _pcAddress), "tune: clear frequency cell")
        Transmit(ClassAcom2000AProtocol.BuildOperate(_ampAddress, _pcAddress), "tune: operate")
        _tunePhase = TunePhase.WaitingDrive
        _tuneStartUtc = nowUtc
        _tuneMarker = -1
        _inRangeSinceUtc = Date.MinValue
        _lastMarkerRequestUtc = Date.MinValue
        _tuneText = "TUNING - APPLY 10-20 W"
        RaiseDebugMessage($"{Tag}: auto-tune started on segment {_segment.Segment}, antenna {_segment.Antenna + 1}.")
    End Sub

    ''' <summary>
    ''' Markers only count while waiting for drive; 5 to 8 is accepted, and the hold time keeps its
    ''' first in-range stamp until a marker outside the range resets it.
    ''' </summary>
    Private Sub HandleTuneMarker(marker As Integer, nowUtc As Date)
        If _tunePhase = TunePhase.WaitingDrive Then
            _tuneMarker = marker
            If marker >= 5 AndAlso marker <= 8 Then
                If _inRangeSinceUtc = Date.MinValue Then _inRangeSinceUtc = nowUtc
                _tuneText = String.Format("TUNING - DRIVE OK ({0})", marker)
                Return
            End If
            _inRangeSinceUtc = Date.MinValue
            _tuneText = String.Format("TUNING - APPLY 10-20 W ({0})", marker)
        End If
    End Sub

    ''' <summary>
    ''' Results 0 to 2 keep their text for 10 s in the Finishing phase; 3 ends the tune at once, and
    ''' any other value keeps the current text and still enters Finishing.
    ''' </summary>
    Private Sub HandleTuneResult(result As Integer, nowUtc As Date)
        If _tunePhase <> TunePhase.Idle Then
            Select Case result
                Case 0
                    _tuneText = "TUNE FAILED - DEFAULT KEPT"
                Case 1
                    _tuneText = "TUNE OK - SAVED"
                Case 2
                    _tuneText = "TUNE FAILED - DRIVE UNSTABLE"
                Case 3
                    FinishTune(nowUtc, Nothing)
                    Return
            End Select
            RaiseDebugMessage($"{Tag}: auto-tune result Q{result}: {_tuneText}.")
            _tunePhase = TunePhase.Finishing
            _tuneDeadlineUtc = nowUtc.AddMilliseconds(TuneResultShowMs)
        End If
    End Sub

    ''' <summary>
    ''' While waiting for drive, at most one frame is sent per pass: the auto-tune start after 2 s
    ''' in range, otherwise a marker request each second; after 60 s the tune is aborted.
    ''' </summary>
    Private Sub RunTuneTimers(nowUtc As Date)
        Select Case _tunePhase
            Case TunePhase.WaitingDrive
                If (nowUtc - _tuneStartUtc).TotalMilliseconds > TuneDriveTimeoutMs Then
                    FinishTune(nowUtc, "TUNE ABORTED - NO DRIVE")
                    Return
                End If
                If _inRangeSinceUtc <> Date.MinValue Then
                    If (nowUtc - _inRangeSinceUtc).TotalMilliseconds >= TuneInRangeHoldMs Then
                        Transmit(ClassAcom2000AProtocol.BuildStartAutoTune(_ampAddress, _pcAddress), "tune: start auto-tune")
                        _tunePhase = TunePhase.WaitingResult
                        _tuneDeadlineUtc = nowUtc.AddMilliseconds(TuneAnswerTimeoutMs)
                        _tuneText = "TUNING"
                        Return
                    End If
                End If
                If (nowUtc - _lastMarkerRequestUtc).TotalMilliseconds >= TuneMarkerPollMs Then
                    _lastMarkerRequestUtc = nowUtc
                    Transmit(ClassAcom2000AProtocol.BuildTuneMarkerRequest(_ampAddress, _pcAddress), Nothing)
                    Return
                End If
            Case TunePhase.WaitingResult
                If nowUtc > _tuneDeadlineUtc Then
                    FinishTune(nowUtc, "TUNE FAILED - NO ANSWER")
                    Return
                End If
            Case TunePhase.Finishing
                If nowUtc > _tuneDeadlineUtc Then
                    FinishTune(nowUtc, Nothing)
                End If
            Case Else
                Return
        End Select
    End Sub

    ''' <summary>
    ''' A text still starting with "TUNING" becomes "TUNE FINISHED"; the status throttle is cleared
    ''' so a request goes out, and standby is always sent.
    ''' </summary>
    Private Sub FinishTune(nowUtc As Date, text As String)
        If text IsNot Nothing Then _tuneText = text
        If _tuneText.StartsWith("TUNING", StringComparison.Ordinal) Then _tuneText = "TUNE FINISHED"
        _tunePhase = TunePhase.Idle
        _tuneTextUntilUtc = nowUtc.AddMilliseconds(TuneResultShowMs)
        _lastStatusRequestUtc = Date.MinValue
        RequestStatus(nowUtc)
        Transmit(ClassAcom2000AProtocol.BuildStandby(_ampAddress, _pcAddress), "tune: standby")
        RaiseDebugMessage($"{Tag}: auto-tune finished: {_tuneText}.")
    End Sub

    ''' <summary>
    ''' Sends no frames, unlike FinishTune; used when the phase leaves Ready, and an empty text lets
    ''' the status line fall back to fault or "OK".
    ''' </summary>
    Private Sub AbortTune(nowUtc As Date, text As String)
        If _tunePhase <> TunePhase.Idle Then
            _tunePhase = TunePhase.Idle
            _tuneText = text
            _tuneTextUntilUtc = nowUtc.AddMilliseconds(TuneResultShowMs)
        End If
    End Sub

#End Region

#Region "Command processing"

    Public Overrides Function SendCommandAsync(command As String) As Task
        ExecuteCommand(command, Date.UtcNow)
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Processes one command. During the power-on and warm-up phases only POWER_OFF is
    ''' accepted.
    ''' </summary>
    Friend Sub ExecuteCommand(command As String, now As Date)
        ' Null becomes empty, and the command is trimmed and compared in upper case.
        Dim c As String = If(command, "").Trim().ToUpperInvariant()
        RaiseDebugMessage($"{Tag}: command '{c}'.")
        Dim outgoing As AuxAmpModel = Nothing
        SyncLock _stateLock
            ' During power-on and warm-up every command except POWER_OFF is dropped.
            If _phase = PowerPhase.PoweringOn OrElse _phase = PowerPhase.WarmingUp Then
                If c <> "POWER_OFF" Then
                    RaiseDebugMessage($"{Tag}: {c} dropped - warm-up running; any key press now would switch the amplifier off.")
                    Return
                End If
            End If

            Dim ready As Boolean = _linkUp AndAlso _phase = PowerPhase.Ready

            Select Case c
                Case "OPERATE"
                    If Not ready Then
                        RaiseDebugMessage($"{Tag}: OPERATE ignored - amplifier not ready.")
                    ElseIf _tunePhase <> TunePhase.Idle Then
                        RaiseDebugMessage($"{Tag}: OPERATE ignored - auto-tune running.")
                    ElseIf _operate Then
                        RaiseDebugMessage($"{Tag}: OPERATE ignored - already operating.")
                    Else
                        ' Only the frame is sent; the operate flag changes when the amplifier
                        ' replies.
                        Transmit(ClassAcom2000AProtocol.BuildOperate(_ampAddress, _pcAddress), "operate")
                    End If
                Case "STANDBY"
                    If Not ready Then
                        RaiseDebugMessage($"{Tag}: STANDBY ignored - amplifier not ready.")
                    ElseIf _tunePhase <> TunePhase.Idle Then
                        ' STANDBY during a tune aborts it; FinishTune itself sends the standby
                        ' frame.
                        FinishTune(now, "TUNE ABORTED")
                    ElseIf Not _operate Then
                        RaiseDebugMessage($"{Tag}: STANDBY ignored - already in standby.")
                    Else
                        Transmit(ClassAcom2000AProtocol.BuildStandby(_ampAddress, _pcAddress), "standby")
                    End If
                Case "POWER_OFF"
                    ' Allowed in every phase except Off and cooling, including during warm-up and
                    ' without a link.
                    If _phase = PowerPhase.Off OrElse _phase = PowerPhase.PoweringOff Then
                        RaiseDebugMessage($"{Tag}: POWER_OFF ignored - amplifier already off.")
                    Else
                        Transmit(ClassAcom2000AProtocol.BuildPowerOff(_ampAddress, _pcAddress), "power off")
                    End If
                Case "POWER_ON"
                    If Not _remotePowerOn Then
                        RaiseDebugMessage($"{Tag}: POWER_ON ignored - remote power-on is not enabled in the settings.")
                    ElseIf _phase <> PowerPhase.Off Then
                        RaiseDebugMessage($"{Tag}: POWER_ON ignored - amplifier already on.")
                    Else
                        ' Raises both lines for 10 s; the tick lowers them, and publishing now
                        ' shows HEATING at once.
                        SetPowerLines(True, True)
                        _powerPulseEndUtc = now.AddMilliseconds(PowerOnPulseMs)
                        SetPhase(PowerPhase.PoweringOn, now)
                        RaiseDebugMessage($"{Tag}: power-on pulse started (DTR+RTS high for {PowerOnPulseMs} ms).")
                        RefreshModel(now)
                        outgoing = TakePublish(now)
                    End If
                Case "ANT_NEXT", "ANT_PREV"
                    If Not ready OrElse _segment Is Nothing Then
                        RaiseDebugMessage($"{Tag}: {c} ignored - amplifier not ready or antenna not reported yet.")
                    ElseIf _tunePhase <> TunePhase.Idle Then
                        RaiseDebugMessage($"{Tag}: {c} ignored - auto-tune running.")
                    Else
                        ' Antennas wrap over ten positions: index 9 next gives 0, index 0 previous
                        ' gives (0 + 9) mod 10 = 9.
                        Dim antenna As Integer = If(c = "ANT_NEXT", (_segment.Antenna + 1) Mod 10, (_segment.Antenna + 9) Mod 10)
                        Transmit(ClassAcom2000AProtocol.BuildSelectAntenna(_ampAddress, _pcAddress, antenna), $"antenna {antenna + 1}")
                    End If
                Case "TUNE"
                    If Not ready OrElse _segment Is Nothing Then
                        RaiseDebugMessage($"{Tag}: TUNE ignored - amplifier not ready or segment not reported yet.")
                    ElseIf _tunePhase <> TunePhase.Idle Then
                        RaiseDebugMessage($"{Tag}: TUNE ignored - auto-tune already running.")
                    Else
                        StartTune(now)
                        RefreshModel(now)
                        outgoing = TakePublish(now)
                    End If
                Case Else
                    RaiseDebugMessage($"{Tag}: command '{c}' not supported.")
            End Select
        End SyncLock
        If outgoing IsNot Nothing Then RaiseAmpModelUpdated(outgoing)
    End Sub

#End Region

#Region "Model access"

    ''' <summary>
    ''' Called under the state lock; clears the dirty flag, stamps the throttle time and returns a
    ''' clone for raising after the lock is released.
    ''' </summary>
    Private Function TakePublish(nowUtc As Date) As AuxAmpModel
        _dirty = False
        _lastPublishUtc = nowUtc
        Return _ampModel.Clone()
    End Function

#End Region

#Region "Serial access and helper methods"

    ''' <summary>Only transmitting method — port access through <see cref="_ioLock"/>.</summary>
    Protected Overridable Sub Transmit(frame As Byte(), logName As String)
        ' Writes under the I/O lock; frames sent with no log name, such as marker polls and stop
        ' requests, are not logged.
        SyncLock _ioLock
            WriteBytesToPort(frame)
        End SyncLock
        If logName IsNot Nothing Then
            RaiseDebugMessage($"{Tag}: tx {logName}: {Hex(frame)}")
        End If
    End Sub

    ''' <summary>DTR/RTS switching with error handling (no cable).</summary>
    Protected Overridable Sub SetPowerLines(dtr As Boolean, rts As Boolean)
        ' Lines change only on an open port; errors are reported as device errors instead of
        ' thrown.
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

    ''' <summary>Hex dump of a frame for the log.</summary>
    Private Shared Function Hex(frame As Byte()) As String
        ' Two hex digits per byte separated by spaces, e.g. bytes 1 and 171 give "01 AB".
        Dim builder As New StringBuilder(frame.Length * 3)
        For i As Integer = 0 To frame.Length - 1
            If i > 0 Then builder.Append(" "c)
            builder.Append(frame(i).ToString("X2"))
        Next
        Return builder.ToString()
    End Function

#End Region

End Class
End Namespace
