Imports System.Globalization
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' Remote Station: operates an own or demo station over the Internet. As Host it publishes the
''' station on its channel and hands the operator the rig (rigctld through the rig-proxy data
''' channel) and the audio; as Client it connects to such a station.
''' </summary>
Partial Public Class FormRemoteConnect
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>How the serial keying card reads: what the host's serial CW/PTT keying is doing.</summary>
    Public Enum HostSerialKeyingLevel
        Off
        Running
        Note
        Fault
    End Enum

    Private Const RigConsumer As String = "remote-connect"
    Private Const PanelConsumer As String = "rig-panel"
    Private Const DefaultRigctldPort As Integer = 4532
    ''' <summary>WaveLogGate's ports, where Wavelog's radio page looks: HTTP for QSY, WebSocket for the rig state.</summary>
    Private Const WavelogHttpPort As Integer = 54321
    Private Const WavelogWebSocketPort As Integer = 54322

    Private Shared _activeInstance As FormRemoteConnect

    Private WithEvents _rigPollTimer As New Timer() With {.Interval = 1000}

    Private _session As ClassRemoteWebRtcSession
    Private _panel As FormRemoteControlV2
    Private _wavelogTap As ClassHostRigFrequencyTap
    Private _auxHub As ClassRemoteAuxDeviceHub
    Private _rxOut As NAudio.Wave.WaveOutEvent
    Private _audioMonitor As ClassRemoteAudioMonitor
    Private _stationIn As NAudio.Wave.WaveInEvent
    Private ReadOnly _stationFrame As New List(Of Byte)()
    Private _rxBuffer As NAudio.Wave.BufferedWaveProvider
    Private ReadOnly _auxWindows As New Dictionary(Of String, Form)(StringComparer.OrdinalIgnoreCase)
    Private _wavelogGateway As ClassRemoteConnectWavelogGateway
    Private _backend As ClassRemoteSignalingBackend
    Private ReadOnly _rigHub As New ClassRigctldCommandHub()
    Private _rigBackend As ClassRigctldBackend
    Private _hostRigLink As TcpClient
    Private _simulatorProfile As SimulatorHostProfile
    Private _settingsLoaded As Boolean
    Private _settings As New ClassRemoteConnectSettings()

    ''' <summary>The open Remote Station window, or Nothing.</summary>
    Public Shared ReadOnly Property ActiveInstance As FormRemoteConnect
        Get
            Dim f = _activeInstance
            Return If(f Is Nothing OrElse f.IsDisposed, Nothing, f)
        End Get
    End Property

    ''' <summary>Set when the Host Simulator opened this window; STOP then hides it again.</summary>
    Public Shared Property OpenedForHostSimulator As Boolean

    ''' <summary>Set while the shortcut autostart has already switched the station on.</summary>
    Public Shared Property AutoOnHandledByAutostart As Boolean

    Public Sub New()
        InitializeComponent()
        InitializeCatControls()
        _layoutReady = True
        AddHandler btnCommandCenter.Click, Sub() If _session IsNot Nothing AndAlso Not _session.IsHost Then ShowRigPanel()
        _rigHub.RegisterConsumer(RigConsumer, Sub(reply, name) BeginInvokeSafe(AddressOf ShowRigFrequency))
        _rigHub.RegisterConsumer(PanelConsumer, Sub(reply, name) _panel?.HandleRigDataReceived(reply))
        _rigHub.Log = AddressOf AppendLog
        _activeInstance = Me
        ApplyRoleControls()
        If System.ComponentModel.LicenseManager.UsageMode <> System.ComponentModel.LicenseUsageMode.Designtime Then LoadSettings()
    End Sub

    ''' <summary>The role and the active station of the saved Remote Station settings.</summary>
    Private Sub LoadSettings()
        _settings = If(ClassRemoteConnectSettingsStore.Load(), New ClassRemoteConnectSettings())
        If String.Equals(_settings.HostOrClient, "Host", StringComparison.OrdinalIgnoreCase) Then cmbInstanceRole.SelectedItem = "Host"
        Dim station = _settings.Hosts.FirstOrDefault(Function(h) h.Id = _settings.ActiveHostId)
        If station IsNot Nothing Then
            txtStationId.Text = station.StationId
            txtSecret.Text = station.Secret
        End If
        LoadControlsFromSettings()
        ApplyInstanceRoleMode()
        _settingsLoaded = True
        _isLoadingSettings = False
    End Sub

    ''' <summary>Keeps the role and the station connected to as the active one (not while the simulator drives the window).</summary>
    Private Sub SaveSettings(stationId As String)
        If _simulatorProfile IsNot Nothing Then Return
        _settings.HostOrClient = If(IsHostRole, "Host", "Client")
        Dim station = _settings.Hosts.FirstOrDefault(Function(h) String.Equals(h.StationId, stationId, StringComparison.OrdinalIgnoreCase))
        If station Is Nothing Then
            station = New ClassRemoteHostEntry With {.StationId = stationId, .Name = stationId}
            _settings.Hosts.Add(station)
        End If
        station.Secret = txtSecret.Text
        _settings.ActiveHostId = station.Id
        SaveControlsToSettings()
        Try
            ClassRemoteConnectSettingsStore.Save(_settings)
        Catch ex As Exception
            AppendLog("Settings not saved: " & ex.Message)
        End Try
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        If _activeInstance Is Me Then _activeInstance = Nothing
        _rigPollTimer.Stop()
        _boxIdleWatchdog.Stop()
        DisconnectCore()
        EndBoxIdleAccess("window closed")
        If _settingsLoaded AndAlso _simulatorProfile Is Nothing Then
            SaveControlsToSettings()
            Try
                ClassRemoteConnectSettingsStore.Save(_settings)
            Catch ex As Exception
            End Try
        End If
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>Opens the window (off to the side when the simulator asks) if none is open.</summary>
    Public Shared Sub EnsureInstanceAvailable()
        If ActiveInstance IsNot Nothing Then Return
        Dim f As New FormRemoteConnect()
        f.Show()
    End Sub

    Public ReadOnly Property IsSettingsLoadComplete As Boolean
        Get
            Return _settingsLoaded
        End Get
    End Property

    Public ReadOnly Property IsSignalingUp As Boolean
        Get
            Return _session IsNot Nothing AndAlso _session.IsSignalingConnected
        End Get
    End Property

    Private ReadOnly Property IsHostRole As Boolean
        Get
            Return String.Equals(CStr(cmbInstanceRole.SelectedItem), "Host", StringComparison.Ordinal)
        End Get
    End Property

#Region "Connect"

    Private Async Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        If _session IsNot Nothing Then
            DisconnectCore()
            Return
        End If
        Await ConnectCoreAsync()
    End Sub

    ''' <summary>The shortcut autostart: connects with what the window holds.</summary>
    Public Async Function BeginAutoConnectAsync() As Task
        If _session Is Nothing AndAlso txtStationId.Text.Trim().Length > 0 Then Await ConnectCoreAsync()
    End Function

    Private Async Function ConnectCoreAsync() As Task
        Dim stationId = ClassRemoteAudioChannelHelper.SanitizeStationId(txtStationId.Text)
        If stationId.Length = 0 OrElse txtSecret.Text.Length < 8 Then
            SetStatus("Enter the station ID and its secret (8 characters or more).")
            Return
        End If
        Dim backend = ClassRemoteSignalingBackend.FromProfile()
        If backend Is Nothing Then
            SetStatus("No signaling backend: set the backend profile's server (Settings, custom servers).")
            Return
        End If
        Dim host = IsHostRole
        SaveSettings(stationId)
        Dim session As New ClassRemoteWebRtcSession(host, _settings.OperatorCallsign, If(_simulatorProfile?.OperatorNote, _settings.OperatorNote))
        AddHandler session.SessionStateChanged, AddressOf AppendLog
        AddHandler session.SignalingStatusChanged, Sub(isUp, text)
                                                       SetStatus(text)
                                                       BeginInvokeSafe(Sub() NoteLinkState(isUp, _isPeerConnected))
                                                   End Sub
        AddHandler session.PeerConnectionStatusChanged,
            Sub(state)
                SetStatus("Connection: " & state)
                BeginInvokeSafe(Sub() If _session Is session Then NoteLinkState(_isSignalingConnectedForUi, state = "connected"))
                If Not host AndAlso state = "connected" Then BeginInvokeSafe(AddressOf ShowRigPanel)
                If host AndAlso _simulatorProfile Is Nothing AndAlso state = "connected" Then BeginInvokeSafe(AddressOf StartStationAudio)
            End Sub
        AddHandler session.PeerIdentityReceived, Sub(cs, nt) BeginInvokeSafe(Sub() UpdateRemoteIdentityDisplay(cs, nt))
        AddHandler session.RigProxyDataReceived, AddressOf Session_RigProxyDataReceived
        AddHandler session.DL2CCDataReceived, AddressOf Session_DL2CCDataReceived
        AddHandler session.ClientSessionAccepted, Sub(peer) _rigHub.NotifyTransportReady()
        AddHandler session.PeerJoined, Sub(peer) If host Then _wavelogTap?.SetPeerConnected(True)
        AddHandler session.PeerLeft, Sub(peer)
                                         SetStatus("The other side left.")
                                         _wavelogTap?.SetPeerConnected(False)
                                     End Sub
        If host AndAlso _simulator IsNot Nothing Then HookSimulatorSession(session)
        backend.Connect(session.Signaling)
        _backend = backend
        _session = session
        If Not host Then
            _rigHub.Reset()
            _rigHub.AttachBackend(New ClassRigctldBackend("remote rig", AddressOf session.SendRigProxyData))
        End If
        SetStatus("Connecting…")
        btnConnect.Text = "Disconnect"
        Dim ok = Await session.ConnectAsync(new ClassRemoteAudioChannelHelper().BuildPresenceChannelName(stationId, txtSecret.Text))
        If Not ok Then
            SetStatus("Could not reach the signaling backend.")
            DisconnectCore()
            Return
        End If
        SetStatus(If(host, "Station published — waiting for an operator.", "Connected to the signaling backend — waiting for the station."))
        If host Then
            Await ConnectHostRigAsync()
            Await StartAuxHubAsync(session)
            Await StartLocalBoxRelayAsync()
            StartHostSerialKeying()
            StartAudioMonitor(session)
        Else
            AddHandler session.AuxDevMessageReceived, Sub(m) BeginInvokeSafe(Sub() RouteAuxPayload(m.AuxDevPayload))
            AddHandler session.InboundAudioReceived, AddressOf PlayStationAudio
            AddHandler session.ScopeSweepDataReceived, Sub(data) BeginInvokeSafe(Sub() OfferDemoContest(data))
            Await StartLocalBoxRelayAsync()
        End If
        _rigPollTimer.Start()
    End Function

    Private Sub DisconnectCore()
        Dim session = _session
        _session = Nothing
        _rigPollTimer.Stop()
        Try
            _hostRigLink?.Close()
        Catch
        End Try
        _hostRigLink = Nothing
        _rigBackend?.Close()
        _rigBackend = Nothing
        _wavelogGateway?.Stop()
        _wavelogGateway = Nothing
        _auxHub?.Stop(False)
        _auxHub = Nothing
        StopBoxRelay()
        _rxOut?.Dispose()
        _rxOut = Nothing
        _stationIn?.Dispose()
        _audioMonitor?.StopAll()
        _audioMonitor = Nothing
        _stationIn = Nothing
        _rxBuffer = Nothing
        For Each window In _auxWindows.Values.Where(Function(w) Not w.IsDisposed).ToList()
            BeginInvokeSafe(AddressOf window.Close)
        Next
        _auxWindows.Clear()
        _wavelogTap?.Stop()
        _wavelogTap = Nothing
        If _panel IsNot Nothing AndAlso Not _panel.IsDisposed Then BeginInvokeSafe(AddressOf _panel.Close)
        _panel = Nothing
        Dim backend = _backend
        _backend = Nothing
        If session IsNot Nothing Then
            RemoveHandler session.SessionStateChanged, AddressOf AppendLog
            session.DisconnectAsync().ContinueWith(Sub(t) backend?.Dispose())
        End If
        If Not IsDisposed Then
            NoteLinkState(False, False)
            btnConnect.Text = "Connect"
            SetStatus("Not connected.")
        End If
    End Sub

#End Region

#Region "Aux devices"

    ''' <summary>Host: the station's aux devices announce to the operator and take the operator's commands.</summary>
    Private Async Function StartAuxHubAsync(session As ClassRemoteWebRtcSession) As Task
        Dim hub As New ClassRemoteAuxDeviceHub()
        AddHandler hub.PayloadReadyToSend, Sub(payload) session.SendAuxDevAsync(payload)
        ' An operator who joins a running station gets each device's state, not only its next change.
        AddHandler session.PeerConnectionStatusChanged, Sub(state) If state = "connected" Then hub.RepublishAll()
        AddHandler session.AuxDevMessageReceived,
            Sub(message)
                If session.IsGuestSession AndAlso Not ClassRemoteGuestAccessFilter.IsAuxTrackingCommandAllowed(message.AuxDevPayload) Then Return
                hub.SendCommandAsync(message.AuxDevPayload)
            End Sub
        _auxHub = hub
        Try
            Await hub.StartAsync(_settings.ToAuxDeviceSettings())
        Catch ex As Exception
            AppendLog("Aux devices did not start: " & ex.Message)
        End Try
    End Function

    ''' <summary>Operator: a device's status opens its window (rotator, shutdown, switch) and updates it.</summary>
    Private Sub RouteAuxPayload(payload As String)
        Dim modelId = If(payload, "").Split(":"c)(0)
        Dim sep = modelId.LastIndexOf("_"c)
        Dim slot As Integer
        If sep <= 0 OrElse Not Integer.TryParse(modelId.Substring(sep + 1), slot) OrElse _session Is Nothing Then Return
        Dim window As Form = Nothing
        Dim kind = modelId.Substring(0, sep)
        ' Amplifier, tuner, antenna switch and stack of one slot share the slot's aux device window.
        Dim slotDevice = {"AMP", "TUNER", "ANT", "STACK"}.Contains(kind)
        Dim key = If(slotDevice, "AUX_" & slot, modelId)
        If Not _auxWindows.TryGetValue(key, window) OrElse window.IsDisposed Then
            Select Case kind
                Case "ROTATOR" : window = New FormRemoteConnectRotator(slot, _session)
                Case "SHUTDOWN" : window = New FormRemoteConnectShutdown(slot, _session)
                Case "SWITCH" : window = New FormRemoteConnectUrlSwitcher(slot, _session)
                Case "AMP", "TUNER", "ANT", "STACK" : window = New FormRemoteConnectAuxDevice(slot, _session, _rigHub)
                Case Else : Return
            End Select
            _auxWindows(key) = window
            window.Show(Me)
        End If
        If TypeOf window Is FormRemoteConnectAuxDevice Then
            DirectCast(window, FormRemoteConnectAuxDevice).UpdateFromPayload(payload)
        ElseIf TypeOf window Is FormRemoteConnectRotator Then
            DirectCast(window, FormRemoteConnectRotator).UpdateFromPayload(payload)
        ElseIf TypeOf window Is FormRemoteConnectShutdown Then
            DirectCast(window, FormRemoteConnectShutdown).UpdateFromPayload(payload)
        Else
            DirectCast(window, FormRemoteConnectUrlSwitcher).UpdateFromPayload(payload)
        End If
    End Sub

    ''' <summary>Brings the station's aux device windows to the front.</summary>
    Private Sub btnOpenAuxDevices_Click(sender As Object, e As EventArgs) Handles btnOpenAuxDevices.Click
        Dim windows = _auxWindows.Values.Where(Function(w) Not w.IsDisposed).ToList()
        If windows.Count = 0 Then
            SetStatus(If(_session Is Nothing, "Connect to a station first: its aux devices open as they announce themselves.",
                         "The station has announced no aux devices."))
            Return
        End If
        For Each window In windows
            window.Show()
            window.WindowState = FormWindowState.Normal
            window.BringToFront()
        Next
    End Sub

#End Region

    ''' <summary>Host: the station's receive audio from the default input device, in 20 ms frames, to the operator.</summary>
    Private Sub StartStationAudio()
        If _stationIn IsNot Nothing OrElse _session Is Nothing Then Return
        Try
            Dim input As New NAudio.Wave.WaveInEvent() With {.WaveFormat = New NAudio.Wave.WaveFormat(48000, 16, 1), .BufferMilliseconds = 20}
            AddHandler input.DataAvailable,
                Sub(sender, e)
                    SyncLock _stationFrame
                        _stationFrame.AddRange(e.Buffer.Take(e.BytesRecorded))
                        While _stationFrame.Count >= 1920
                            Dim frame = _stationFrame.GetRange(0, 1920).ToArray()
                            _session?.SendAudioFrame(frame, 48000, 1)
                            _audioMonitor?.PushRx(frame, frame.Length, 48000, 1)
                            _stationFrame.RemoveRange(0, 1920)
                        End While
                    End SyncLock
                End Sub
            input.StartRecording()
            _stationIn = input
        Catch ex As Exception
            AppendLog("No audio input: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Host: the operator's transmit audio and the station's receive audio on the monitor device of the settings.</summary>
    Private Sub StartAudioMonitor(session As ClassRemoteWebRtcSession)
        If String.IsNullOrEmpty(_settings.MonitorDeviceId) OrElse Not (_settings.MonitorTxEnabled OrElse _settings.MonitorRxEnabled) Then Return
        Dim monitor As New ClassRemoteAudioMonitor()
        monitor.SetDevice(_settings.MonitorDeviceId, _settings.MonitorDeviceName)
        monitor.SetTxVolume(_settings.MonitorTxVolume / 100.0F)
        monitor.SetRxVolume(_settings.MonitorRxVolume / 100.0F)
        monitor.SetTxEnabled(_settings.MonitorTxEnabled)
        monitor.SetRxEnabled(_settings.MonitorRxEnabled)
        AddHandler session.InboundAudioReceived, Sub(pcm, count, rate, channels) monitor.PushTx(If(count = pcm.Length, pcm, pcm.Take(count).ToArray()), rate, channels)
        _audioMonitor = monitor
    End Sub

    ''' <summary>Operator: the station's receive audio on the default output device.</summary>
    Private Sub PlayStationAudio(pcm16 As Byte(), validByteCount As Integer, sampleRate As Integer, channels As Integer)
        If _rxBuffer Is Nothing Then
            Try
                Dim buffer As New NAudio.Wave.BufferedWaveProvider(New NAudio.Wave.WaveFormat(sampleRate, 16, channels)) With {
                    .BufferDuration = TimeSpan.FromMilliseconds(500), .DiscardOnBufferOverflow = True}
                Dim output As New NAudio.Wave.WaveOutEvent()
                output.Init(buffer)
                output.Play()
                _rxOut = output
                _rxBuffer = buffer
            Catch ex As Exception
                AppendLog("No audio output: " & ex.Message)
                _rxBuffer = New NAudio.Wave.BufferedWaveProvider(New NAudio.Wave.WaveFormat(sampleRate, 16, channels)) With {.DiscardOnBufferOverflow = True}
            End Try
        End If
        If Not _rxMuteApplied Then _rxBuffer.AddSamples(pcm16, 0, validByteCount)
        FeedRemoteAudioDecoders(pcm16, validByteCount, sampleRate, channels)
    End Sub

#Region "Rig"

    ''' <summary>Host: one link to the station's rigctld for the operator's rig proxy, one for the own hub.</summary>
    Private Async Function ConnectHostRigAsync() As Task
        Dim port = If(_simulatorProfile IsNot Nothing AndAlso _simulatorProfile.RigctldPort > 0, _simulatorProfile.RigctldPort,
                      ResolveLocalRigctldPort(_settings.RigctldCommandLine, ""))
        ' rigctld may still be starting (auto launch, simulator): it gets ten tries a second apart.
        For attempt = 1 To 10
            If _session Is Nothing Then Return
            Try
                Dim link As New TcpClient() With {.NoDelay = True}
                Await link.ConnectAsync("127.0.0.1", port)
                _rigBackend = Await ClassRigctldBackend.ConnectAsync(_rigHub, "127.0.0.1", port)
                _hostRigLink = link
                Dim stream = link.GetStream()
                Dim pump = Task.Run(Async Function()
                                        Dim buffer(4095) As Byte
                                        Try
                                            Do
                                                Dim n = Await stream.ReadAsync(buffer, 0, buffer.Length).ConfigureAwait(False)
                                                If n <= 0 Then Exit Do
                                                Dim outbound = buffer.Take(n).ToArray()
                                                _wavelogTap?.ObserveOutboundBytes(outbound)
                                                _session?.SendRigProxyData(outbound)
                                            Loop
                                        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
                                        End Try
                                    End Function)
                AppendLog($"rigctld at 127.0.0.1:{port} connected.")
                If _settings.HostWaveLogSyncONOFF Then StartWavelogGateway(port)
                Return
            Catch ex As Exception
                If attempt = 10 Then AppendLog($"rigctld at 127.0.0.1:{port} not reachable: {ex.Message}")
            End Try
            Await Task.Delay(1000)
        Next
    End Function

    ''' <summary>The operator's rig panel, on the session's rig hub.</summary>
    Private Sub ShowRigPanel()
        If _panel Is Nothing OrElse _panel.IsDisposed Then
            _panel = New FormRemoteControlV2(Sub(bytes) _rigHub.SendCommand(PanelConsumer, bytes))
            _panel.SetCommandHub(_rigHub)
        End If
        If Not _panel.Visible Then _panel.Show(Me)
    End Sub

    ''' <summary>Host: Wavelog's radio page follows the station's rig, and a click on a spot tunes it.</summary>
    Private Sub StartWavelogGateway(rigctldPort As Integer)
        Dim tap As New ClassHostRigFrequencyTap()
        tap.Configure("127.0.0.1", rigctldPort)
        tap.TrackMode = True
        tap.Start()
        Dim gateway As New ClassRemoteConnectWavelogGateway()
        gateway.SetStateProvider(Function(forBroadcast)
                                     Dim state As New WavelogRigState()
                                     If Not tap.IsRigAnswering Then Return state
                                     state.FreqHz = tap.GetCurrentFrequencyHz()
                                     state.Mode = ClassRemoteConnectWavelogGateway.NormalizeModeForWavelog(tap.GetCurrentMode())
                                     Return state
                                 End Function)
        gateway.SetQsyHandler(Function(hz, mode) tap.RequestQsyAsync(hz, mode, Threading.CancellationToken.None))
        If Not gateway.Start(WavelogHttpPort, WavelogWebSocketPort) Then
            AppendLog("Wavelog gateway: " & gateway.LastStartError)
            tap.Stop()
            Return
        End If
        _wavelogTap = tap
        _wavelogGateway = gateway
        AppendLog($"Wavelog gateway on ports {WavelogHttpPort}/{WavelogWebSocketPort}.")
    End Sub

    Private Sub Session_RigProxyDataReceived(data As Byte())
        If IsHostRole Then
            Try
                _hostRigLink?.GetStream().Write(data, 0, data.Length)
            Catch ex As Exception
                AppendLog("rigctld write failed: " & ex.Message)
            End Try
        Else
            _rigHub.HandleInboundData(data)
        End If
    End Sub

    Private Sub RigPollTimer_Tick(sender As Object, e As EventArgs) Handles _rigPollTimer.Tick
        _remoteAudioDecoders = Application.OpenForms.OfType(Of FormAudioDecoder)().ToArray()
        UpdateCwTrafficLight()
        Dim stats = _session?.AudioLossStats
        lblAudioLoss.Text = AudioLossCardTitle(False) & ": " &
            FormatAudioLossCard(If(stats Is Nothing, CType(Nothing, ClassRemoteAudioLossStats.Snapshot?), stats.GetSnapshot()), Nothing).Item1
        If _session Is Nothing OrElse (Not IsHostRole AndAlso Not _session.IsOneToOneEstablished) Then Return
        _rigHub.SendCommand(RigConsumer, Encoding.ASCII.GetBytes("f" & vbLf))
    End Sub

    Private Sub ShowRigFrequency()
        Dim hz = _rigHub.GetCachedVfoAFrequency()
        If hz > 0 Then lblConnectionStatus.Text = $"Rig: {hz / 1000.0:F1} kHz"
    End Sub

    ''' <summary>QSY of the open station's rig (DX cluster spot); False when no rig is reachable.</summary>
    Public Shared Function TryQSY(frequencyHz As Long) As Boolean
        Dim f = ActiveInstance
        If f Is Nothing OrElse f._session Is Nothing OrElse frequencyHz <= 0 Then Return False
        If Not f.IsHostRole AndAlso Not f._session.IsOneToOneEstablished Then Return False
        f._rigHub.SendCommand(RigConsumer, Encoding.ASCII.GetBytes("F " & frequencyHz.ToString(CultureInfo.InvariantCulture) & vbLf))
        Return True
    End Function

    ''' <summary>The VFO A frequency of the open station's rig, 0 when none is known.</summary>
    Public Shared Function GetCurrentVfoHz() As Long
        Dim f = ActiveInstance
        Return If(f Is Nothing OrElse f._session Is Nothing, 0L, f._rigHub.GetCachedVfoAFrequency())
    End Function

    ''' <summary>Asks the local Box keyer for its settings; False when no Box is linked to this window.</summary>
    Public Shared Function TryRequestLocalKeyerSettings() As Boolean
        Dim f = ActiveInstance
        Return f IsNot Nothing AndAlso f.SendBoxCommand("KEYER:SHOW")
    End Function

    ''' <summary>True when the rigctld command line holds the --vfo option as a whole token.</summary>
    Public Shared Function RigctldCommandLineHasVfo(commandLine As String) As Boolean
        Return Tokens(commandLine).Contains("--vfo")
    End Function

    ''' <summary>The Hamlib model of "-m N" or "--model=N", 0 when there is none.</summary>
    Public Shared Function RigctldModelIdFromCommandLine(commandLine As String) As Integer
        Dim value = OptionValue(Tokens(commandLine), "-m", "--model")
        Dim id As Integer
        Return If(Integer.TryParse(value, id) AndAlso id > 0, id, 0)
    End Function

    ''' <summary>The host:port of "-r" or "--rig-file=" when the rig is on the network, else "".</summary>
    Public Shared Function NetworkRigPathFromCommandLine(commandLine As String) As String
        Dim path = OptionValue(Tokens(commandLine), "-r", "--rig-file")
        Dim m = Regex.Match(If(path, ""), "^(?<host>[^:\s]+):(?<port>\d{1,5})$")
        If Not m.Success OrElse CInt(m.Groups("port").Value) > 65535 Then Return ""
        Return path
    End Function

    ''' <summary>The local rigctld port: -t / --port on the command line, else the given port, else 4532.</summary>
    Public Shared Function ResolveLocalRigctldPort(commandLine As String, fallbackPort As String) As Integer
        Dim port As Integer
        Dim fromLine = OptionValue(Tokens(commandLine), "-t", "--port")
        If Integer.TryParse(fromLine, port) AndAlso port > 0 AndAlso port <= 65535 Then Return port
        If Integer.TryParse(If(fallbackPort, "").Trim(), port) AndAlso port > 0 AndAlso port <= 65535 Then Return port
        Return DefaultRigctldPort
    End Function

    ''' <summary>rigctld's PTT value: 0 releases, 1 keys, 3 keys with the data audio input.</summary>
    Public Shared Function GetHostRigctldPttValue(keyed As Boolean, dataInput As Boolean) As String
        Return If(Not keyed, "0", If(dataInput, "3", "1"))
    End Function

    ''' <summary>
    ''' The additional CAT port's transport as the form shows it: COM or TCP only with its port or
    ''' address filled in, else (none).
    ''' </summary>
    Public Shared Function EffectiveHostCatTransport(settings As ClassRemoteConnectSettings) As String
        Dim assigned = Function(v As String) Not String.IsNullOrWhiteSpace(v) AndAlso v.Trim() <> "(none)"
        Select Case If(settings?.HostCatTransport, "")
            Case "COM" : Return If(assigned(settings.HostRadioCOMPort), "COM", "(none)")
            Case "TCP" : Return If(assigned(settings.HostRadioTCPIP), "TCP", "(none)")
            Case Else : Return "(none)"
        End Select
    End Function

    Private Shared Function Tokens(commandLine As String) As String()
        Return If(commandLine, "").Split({" "c, ChrW(9)}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>The value of a short option ("-t 4532", "-t4532") or a long one ("--port=4532", "--port 4532").</summary>
    Private Shared Function OptionValue(tokens As String(), shortName As String, longName As String) As String
        For i = 0 To tokens.Length - 1
            Dim t = tokens(i)
            If t = shortName OrElse t = longName Then Return If(i + 1 < tokens.Length, tokens(i + 1), "")
            If t.StartsWith(longName & "=") Then Return t.Substring(longName.Length + 1)
            If t.StartsWith(shortName) AndAlso Not t.StartsWith("--") AndAlso t.Length > shortName.Length Then Return t.Substring(shortName.Length)
        Next
        Return ""
    End Function

#End Region



    ''' <summary>
    ''' The signature of a presence watch set: the targets in any order and the Operator-ID
    ''' without case; "" for no targets. A running monitor is refreshed when it changes.
    ''' </summary>
    Public Shared Function BuildPresenceMonitorSignature(targets As List(Of ClassRemotePresenceWatchTarget), operatorId As String) As String
        If targets Is Nothing OrElse targets.Count = 0 Then Return ""
        Dim parts = targets.Where(Function(t) t IsNot Nothing).
            Select(Function(t) t.RowId & "|" & t.ChannelName & "|" & If(t.TrackOwnPresence, "1", "0")).
            OrderBy(Function(p) p, StringComparer.Ordinal)
        Return String.Join(";", parts) & ";op=" & If(operatorId, "").Trim().ToUpperInvariant()
    End Function

#Region "Audio loss card"

    Public Shared Function AudioLossCardTitle(previousSession As Boolean) As String
        Return "Audio packet loss" & If(previousSession, " (previous session)", "")
    End Function

    ''' <summary>
    ''' The rows of the audio loss card: last minute, last 3 minutes, minimum, maximum, then the
    ''' RX and TX totals. Nothing means no connection.
    ''' </summary>
    Public Shared Function FormatAudioLossCard(snapshot As ClassRemoteAudioLossStats.Snapshot?, culture As CultureInfo) As (String, String, String, String, String, String)
        If Not snapshot.HasValue Then Return ("No connection", "n/a", "n/a", "n/a", "n/a", "n/a")
        Dim c = If(culture, CultureInfo.CurrentCulture)
        Dim s = snapshot.Value
        Dim pct As Func(Of Double, String, String) = Function(v, fmt) v.ToString(fmt, c)
        Dim windowRow As Func(Of Long, Long, Double, Long, Long, Double, String) =
            Function(received, lost, lostPct, sent, reportedExpected, reportedPct)
                If received + lost = 0 AndAlso sent = 0 Then Return "Measuring"
                Dim rx = If(received + lost > 0, $"RX {pct(lostPct, "F1")} % lost", "RX: nothing received")
                Dim tx = If(sent = 0, "TX: nothing sent", If(reportedExpected > 0, $"TX {pct(reportedPct, "F1")} % lost", "TX: no reports"))
                Return rx & ", " & tx
            End Function
        Dim extremeRow As Func(Of Double, Double, String) =
            Function(rxPct, txPct)
                If rxPct < 0 AndAlso txPct < 0 Then Return "Measuring"
                Return If(rxPct >= 0, $"RX {pct(rxPct, "F1")} % lost", "RX: n/a") & ", " &
                       If(txPct >= 0, $"TX {pct(txPct, "F1")} % lost", "TX: n/a")
            End Function
        Dim rxTotal = If(s.Received + s.Lost = 0, "No audio received yet",
            $"{s.Received.ToString("N0", c)} packets, {s.Lost.ToString("N0", c)} lost ({pct(s.LostPercent, "F2")} %), longest gap {s.LongestGap.ToString("N0", c)} {If(s.LongestGap = 1, "packet", "packets")}")
        Dim txTotal = If(s.Sent = 0, "No audio sent yet",
            If(s.ReportedExpected = 0, $"{s.Sent.ToString("N0", c)} packets, no reports from the other side yet",
               $"{s.Sent.ToString("N0", c)} packets, {s.ReportedLost.ToString("N0", c)} lost ({pct(s.ReportedLostPercent, "F2")} %)"))
        Return (windowRow(s.ShortReceived, s.ShortLost, s.ShortLostPercent, s.ShortSent, s.ShortReportedExpected, s.ShortReportedLostPercent),
                windowRow(s.RecentReceived, s.RecentLost, s.RecentLostPercent, s.RecentSent, s.RecentReportedExpected, s.RecentReportedLostPercent),
                extremeRow(s.MinLostPercent, s.MinReportedLostPercent),
                extremeRow(s.MaxLostPercent, s.MaxReportedLostPercent),
                rxTotal, txTotal)
    End Function

#End Region

    Private Sub SetStatus(text As String)
        BeginInvokeSafe(Sub() lblConnectionStatus.Text = text)
        AppendLog(text)
    End Sub

    Private Sub AppendLog(text As String)
        BeginInvokeSafe(Sub()
                            If txtLog.TextLength > 200000 Then txtLog.Clear()
                            txtLog.AppendText(DateTime.Now.ToString("HH:mm:ss ") & text & Environment.NewLine)
                        End Sub)
    End Sub

    Private Sub BeginInvokeSafe(action As Action)
        If IsDisposed Then Return
        If Not IsHandleCreated OrElse Not InvokeRequired Then
            If Not InvokeRequired Then action()
            Return
        End If
        Try
            BeginInvoke(action)
        Catch ex As InvalidOperationException
        End Try
    End Sub

End Class
End Namespace
