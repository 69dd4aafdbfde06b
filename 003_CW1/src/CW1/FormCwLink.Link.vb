Imports System.IO
Imports System.Text.Json

Namespace CW1
''' <summary>
''' CW Link's run time: the scenario picker, the settings of each scenario, starting and stopping
''' the link (station: ClassB2bHostService keying the Box, a FlexRadio or a K4 and the local
''' sidetone; operator: ClassB2bClientService fed by the local Box), PTT and the Standalone Box tab.
''' "Network Box" is the same window showing only the Standalone Box scenarios.
''' </summary>
Partial Public Class FormCwLink

    Private _hostSidetone As ClassPcSidetoneOutput

    Public Sub New()
        Me.New(False)
    End Sub

    Public Sub New(networkBoxOnly As Boolean)
        _networkBoxOnly = networkBoxOnly
        _hostStationListLock = New Object()
        _boxSendLock = New Object()
        _emulatorOutputDeviceIds = New List(Of String) From {""}
        _emulatorOutputDeviceNames = New List(Of String) From {"PC audio output"}
        _scenarioImages = New Dictionary(Of String, Image)()
        _remoteStationsPending = New List(Of String)()
        _scenarios = {
            Scenario("Host — Box", "station", LinkEngine.HostBox, CwLinkMode.Host, "Receives the operator's CW over the network and keys the radio through the OpenShack Box at the station."),
            Scenario("Host — FlexRadio", "station", LinkEngine.HostFlex, CwLinkMode.Host, "Receives the operator's CW over the network and keys a FlexRadio through SmartSDR's control port."),
            Scenario("Host — Elecraft K4", "station", LinkEngine.HostK4, CwLinkMode.Host, "Receives the operator's CW over the network and sends it to an Elecraft K4."),
            Scenario("Operator — Box", "operator", LinkEngine.ClientBox, CwLinkMode.Client, "Sends the CW of the OpenShack Box on this computer to the station computer."),
            Scenario("Operator — Box Emulator", "operator", LinkEngine.ClientEmulator, CwLinkMode.Client, "Sends the CW of a logger's WinKeyer port on this computer to the station computer."),
            Scenario("Local — FlexRadio", "operator", LinkEngine.LocalFlex, CwLinkMode.Local, "Keys a FlexRadio on this network directly from this computer."),
            Scenario("Local — Elecraft K4", "operator", LinkEngine.LocalK4, CwLinkMode.Local, "Sends CW to an Elecraft K4 on this network directly from this computer."),
            Scenario("Standalone Box — Host", "config", LinkEngine.BoxConfig, CwLinkMode.Host, "Sets up the Box at the radio to take the link by itself, without a computer.", 1),
            Scenario("Standalone Box — Operator", "config", LinkEngine.BoxConfig, CwLinkMode.Client, "Sets up the operator's Box to connect to the station by itself, without a computer.", 2)}
        ' The designer's own settings raise the change handlers before the settings are loaded.
        _suppressEvents = True
        InitializeComponent()
        Text = If(networkBoxOnly, "Network Box", "CW Link")
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = Text.ToUpperInvariant(), .StatusText = "STOPPED"}
        Controls.Add(_chromeBar)
        _chromeBar.BringToFront()
        _BoxService = ClassRenredexBoxService.Instance
        _settings = LoadSettings()
        If networkBoxOnly Then _settings.PcLocation = "config"
        _uiTimer = New Timer() With {.Interval = 1000}
        AddHandler _uiTimer.Tick, AddressOf UiTimer_Tick
        _pttTimer = New Timer() With {.Interval = 1000}
        AddHandler _pttTimer.Tick, AddressOf PttTimer_Tick
        FillControls()
    End Sub

    Private Shared Function Scenario(name As String, location As String, engine As LinkEngine, mode As CwLinkMode,
                                     description As String, Optional boxRole As Integer = 0) As ScenarioInfo
        Return New ScenarioInfo With {.Name = name, .DisplayName = name, .Location = location, .Engine = engine,
                                      .Mode = mode, .Description = description, .BoxRole = boxRole}
    End Function

#Region "Settings"

    Private Shared ReadOnly Property SettingsPath As String
        Get
            Return Path.Combine(ClassAppDataPaths.GetRoot(), "CwLinkSettings.json")
        End Get
    End Property

    Private Shared Function LoadSettings() As ClassCwLinkSettings
        Dim settings As ClassCwLinkSettings = Nothing
        Try
            If File.Exists(SettingsPath) Then settings = JsonSerializer.Deserialize(Of ClassCwLinkSettings)(File.ReadAllText(SettingsPath))
        Catch ex As Exception
        End Try
        If settings Is Nothing Then settings = New ClassCwLinkSettings()
        settings.Normalize()
        Return settings
    End Function

    Private Sub SaveSettings()
        If _suppressEvents Then Return
        Try
            _settings.Normalize()
            Directory.CreateDirectory(Path.GetDirectoryName(SettingsPath))
            File.WriteAllText(SettingsPath, JsonSerializer.Serialize(_settings))
        Catch ex As Exception
            AppendLog("Settings not saved: " & ex.Message)
        End Try
    End Sub

    ''' <summary>The settings block that the Link tab edits for the scenario shown.</summary>
    Private Function LinkBlock() As Object
        Select Case CurrentScenario().Engine
            Case LinkEngine.HostFlex : Return _settings.Box2WinFlex
            Case LinkEngine.HostK4 : Return _settings.Box2WinK4
            Case LinkEngine.HostBox : Return _settings.Box2WinBox
            ' The standalone Box at the radio listens as the host Box does; the operator's Box connects as an operator.
            Case LinkEngine.BoxConfig : Return If(CurrentScenario().Mode = CwLinkMode.Host, _settings.Box2WinBox, _settings.ClientLink)
            Case Else : Return _settings.ClientLink
        End Select
    End Function

    Private Sub FillControls()
        _suppressEvents = True
        CmbMode.Items.Clear() : CmbMode.Items.AddRange({"direct", "relay"})
        CmbRemoteTarget.Items.Clear() : CmbRemoteTarget.Items.AddRange({"standalone-box", "windows-box", "windows-flex", "windows-k4"})
        CmbB2bRole.Items.Clear() : CmbB2bRole.Items.AddRange({"Off", "At the radio (host)", "With the operator (client)"})
        CmbB2bMode.Items.Clear() : CmbB2bMode.Items.AddRange({"Wi-Fi", "Ethernet"})
        CmbEmulatorOutput.Items.Clear() : CmbEmulatorOutput.Items.AddRange(_emulatorOutputDeviceNames.ToArray())
        CmbComPort.Items.Clear() : CmbComPort.Items.AddRange(IO.Ports.SerialPort.GetPortNames())
        If _settings.Win2Box.ComPort <> "" AndAlso Not CmbComPort.Items.Contains(_settings.Win2Box.ComPort) Then CmbComPort.Items.Add(_settings.Win2Box.ComPort)
        CmbComPort.SelectedItem = _settings.Win2Box.ComPort
        CmbEmulatorOutput.SelectedIndex = Math.Max(0, _emulatorOutputDeviceIds.IndexOf(_settings.Win2Box.OutputDeviceId))
        ChkEmulatorSidetone.Checked = _settings.Win2Box.SidetoneEnabled
        TrkEmulatorSidetone.Value = Math.Max(TrkEmulatorSidetone.Minimum, Math.Min(TrkEmulatorSidetone.Maximum, _settings.Win2Box.SidetoneVolumePercent))
        LblEmulatorVolumeValue.Text = _settings.Win2Box.SidetoneVolumePercent & "%"
        TxtFlexHost.Text = _settings.FlexKeyer.FlexHost
        TxtFlexPort.Text = _settings.FlexKeyer.FlexPort.ToString()
        ChkFootswitch.Checked = _settings.FlexKeyer.RelayFootswitchPtt
        TxtK4Host.Text = _settings.K4Keyer.K4Host
        TxtK4Port.Text = _settings.K4Keyer.K4Port.ToString()
        TxtK4Password.Text = _settings.K4Keyer.K4Password
        ChkK4Footswitch.Checked = _settings.K4Keyer.RelayFootswitchPtt
        CmbStation.Items.Clear() : CmbStation.Items.Add("(Auto)") : CmbStation.SelectedIndex = 0
        RbSetupOperator.Checked = _settings.PcLocation = "operator"
        RbSetupStation.Checked = _settings.PcLocation = "station"
        RbSetupStandalone.Checked = _settings.PcLocation = "config"
        RbSetupOperator.Enabled = Not _networkBoxOnly
        RbSetupStation.Enabled = Not _networkBoxOnly
        _suppressEvents = False
        FillScenarios()
    End Sub

    ''' <summary>Offers the scenarios of the chosen location and selects the saved one.</summary>
    Private Sub FillScenarios()
        _suppressEvents = True
        CmbScenario.Items.Clear()
        For Each s In _scenarios.Where(Function(x) x.Location = _settings.PcLocation)
            CmbScenario.Items.Add(s.Name)
        Next
        CmbScenario.SelectedItem = _settings.Scenario
        If CmbScenario.SelectedIndex < 0 AndAlso CmbScenario.Items.Count > 0 Then CmbScenario.SelectedIndex = 0
        _suppressEvents = False
        ShowScenario()
    End Sub

    ''' <summary>Puts the settings of the scenario shown into the Link tab.</summary>
    Private Sub ShowScenario()
        Dim s = CurrentScenario()
        _uiScenario = s
        If CmbScenario.SelectedItem IsNot Nothing Then _settings.Scenario = CStr(CmbScenario.SelectedItem)
        LblScenarioDesc.Text = s.Description
        _suppressEvents = True
        Dim block = LinkBlock()
        Dim isClient = s.Mode = CwLinkMode.Client
        TxtListenPort.Enabled = Not isClient
        TxtTargetHost.Enabled = isClient
        TxtTargetPort.Enabled = isClient
        CmbRemoteTarget.Enabled = isClient
        If isClient Then
            TxtTargetHost.Text = _settings.ClientLink.TargetHost
            TxtTargetPort.Text = _settings.ClientLink.TargetPort.ToString()
            TxtJbFloor.Text = _settings.ClientLink.JitterMinMs.ToString()
            CmbRemoteTarget.SelectedItem = _settings.ClientLink.RemoteStationType
        Else
            TxtListenPort.Text = block.ListenPort.ToString()
            TxtJbFloor.Text = block.JitterFloorMs.ToString()
        End If
        TxtAuthKey.Text = block.AuthKey
        CmbMode.SelectedItem = block.Mode
        TxtRelays.Text = block.Relays
        TxtRelays.Enabled = block.Mode = "relay"
        TxtAddresses.Text = String.Join(Environment.NewLine, LocalAddresses())
        _suppressEvents = False
        SaveSettings()
    End Sub

    Private Shared Function LocalAddresses() As IEnumerable(Of String)
        Try
            Return Net.Dns.GetHostAddresses(Net.Dns.GetHostName()).
                Where(Function(a) a.AddressFamily = Net.Sockets.AddressFamily.InterNetwork).Select(Function(a) a.ToString()).ToList()
        Catch ex As Exception
            Return {"127.0.0.1"}
        End Try
    End Function

#End Region

#Region "Members the nested classes and FormMain call"

    Private Function CurrentScenario() As ScenarioInfo
        Dim name = CStr(CmbScenario.SelectedItem)
        For Each s In _scenarios
            If s.Name = name Then Return s
        Next
        Return _scenarios.First(Function(x) x.Location = _settings.PcLocation)
    End Function

    ''' <summary>Adds a timestamped line to the log; safe from any thread.</summary>
    Friend Sub AppendLog(message As String)
        Dim appender As New LogAppender With {.Message = message, .Owner = Me}
        OnUi(AddressOf appender.AppendToLog)
    End Sub

    Private Sub OnUi(action As Action)
        If IsDisposed Then Return
        If InvokeRequired Then
            Try
                BeginInvoke(action)
            Catch ex As InvalidOperationException
            End Try
        Else
            action()
        End If
    End Sub

    ''' <summary>Reads a "&lt;B2B ... state=...&gt;" or "&lt;WIFI ...&gt;" line of the local Box into the tab.</summary>
    Private Sub ParseB2bShow(line As String)
        Dim fields = System.Text.RegularExpressions.Regex.Matches(line, "(\w+)=([^\s>]+)").Cast(Of System.Text.RegularExpressions.Match)().
            ToDictionary(Function(m) m.Groups(1).Value.ToLowerInvariant(), Function(m) m.Groups(2).Value, StringComparer.Ordinal)
        Dim value As String = Nothing
        If fields.TryGetValue("state", value) Then _b2bNetState = value
        If fields.TryGetValue("wifi", value) Then _b2bWifiState = value
        If fields.TryGetValue("ip", value) Then _b2bBoxIp = value
        _suppressEvents = True
        If fields.TryGetValue("role", value) Then
            CmbB2bRole.SelectedIndex = If(value = "host", 1, If(value = "client", 2, 0))
        End If
        If fields.TryGetValue("on", value) Then ChkB2bEnable.Checked = value = "1"
        If fields.TryGetValue("target", value) Then TxtB2bTarget.Text = value
        If fields.TryGetValue("port", value) Then TxtB2bTargetPort.Text = value
        If fields.TryGetValue("jb", value) Then TxtB2bJbMin.Text = value.Replace("ms", "")
        If fields.TryGetValue("udp", value) Then ChkB2bUdp.Checked = value = "1"
        _suppressEvents = False
        UpdateB2bWifiHint()
    End Sub

    Private Sub UpdateB2bWifiHint()
        If _b2bNetState = "" AndAlso _b2bWifiState = "" Then
            LblB2bWifiState.Text = If(_BoxService.IsConnected, "", "Connect the Box by USB to set it up.")
            Return
        End If
        LblB2bWifiState.Text = String.Format("Link: {0}   Wi-Fi: {1}{2}", If(_b2bNetState = "", "—", _b2bNetState),
                                             If(_b2bWifiState = "", "—", _b2bWifiState), If(_b2bBoxIp = "", "", "   IP " & _b2bBoxIp))
    End Sub

    ''' <summary>Starts the saved link by itself (the --cwlink start) once the window is up.</summary>
    Public Sub BeginAutoStart()
        If _running Then Return
        AppendLog("Automatic start.")
        StartLink()
    End Sub

    Partial Friend NotInheritable Class BoxLineRouter
        ''' <summary>Whether the engine keys from or to the Box on this computer.</summary>
        Private Shared Function ModeUsesLocalBox(engine As LinkEngine) As Boolean
            Return engine = LinkEngine.HostBox OrElse engine = LinkEngine.ClientBox
        End Function

        ''' <summary>A local Box line "&lt;B2B ...&gt;" as the peer sees it: "&lt;B2B:PEER ...&gt;".</summary>
        Private Shared Function RetagBoxLineAsPeer(line As String) As String
            Dim i = line.IndexOf("<B2B", StringComparison.OrdinalIgnoreCase)
            If i < 0 Then Return "<B2B:PEER " & line.Trim("<"c, ">"c) & ">"
            Return line.Substring(0, i) & "<B2B:PEER" & line.Substring(i + 4)
        End Function
    End Class

#End Region

#Region "Running the link"

    Private Async Sub StartLink()
        If _running Then Return
        Dim s = CurrentScenario()
        If s.Engine = LinkEngine.BoxConfig Then
            AppendLog("The Standalone Box scenarios only set the Box up: use Apply on the Standalone Box tab.")
            Return
        End If
        SaveSettings()
        _activeScenario = s
        _running = True
        BtnStart.Enabled = False
        Dim err = ""
        Try
            Select Case s.Engine
                Case LinkEngine.HostBox, LinkEngine.HostFlex, LinkEngine.HostK4
                    err = Await StartHostAsync(s)
                Case LinkEngine.ClientBox, LinkEngine.ClientEmulator
                    err = Await StartClientAsync(s)
                Case LinkEngine.LocalFlex
                    err = Await ConnectFlexAsync(_settings.FlexKeyer.FlexHost, _settings.FlexKeyer.FlexPort)
                    If err = "" AndAlso Await _BoxService.EnsureConnectedAsync() Then
                        _boxOpenedByUs = True
                        AddHandler _BoxService.LineReceived, AddressOf BoxService_LineReceived
                    End If
                Case LinkEngine.LocalK4
                    err = Await ConnectK4Async(_settings.K4Keyer.K4Host, _settings.K4Keyer.K4Port)
            End Select
        Catch ex As Exception
            err = ex.Message
        End Try
        BtnStart.Enabled = True
        If err <> "" Then
            AppendLog(err)
            StopLink()
            LblRunState.Text = err
            Return
        End If
        BtnStart.Text = "Stop"
        LblRunState.Text = "Running: " & s.DisplayName
        _chromeBar.StatusText = "RUNNING"
        _uiTimer.Start()
    End Sub

    Private Async Function StartHostAsync(s As ScenarioInfo) As Task(Of String)
        Dim block = LinkBlock()
        Dim stationType = If(s.Engine = LinkEngine.HostFlex, "windows-flex", If(s.Engine = LinkEngine.HostK4, "windows-k4", "windows-box"))
        If s.Engine = LinkEngine.HostFlex Then
            Dim flexErr = Await ConnectFlexAsync(_settings.Box2WinFlex.FlexHost, _settings.Box2WinFlex.FlexPort)
            If flexErr <> "" Then Return flexErr
        ElseIf s.Engine = LinkEngine.HostK4 Then
            Dim k4Err = Await ConnectK4Async(_settings.Box2WinK4.K4Host, _settings.Box2WinK4.K4Port)
            If k4Err <> "" Then Return k4Err
        ElseIf Await _BoxService.EnsureConnectedAsync() Then
            _boxOpenedByUs = True
            AddHandler _BoxService.LineReceived, AddressOf BoxService_LineReceived
        Else
            AppendLog("No OpenShack Box found: the CW plays on the local sidetone only.")
        End If
        If _settings.Win2Box.SidetoneEnabled Then StartSidetone()
        _b2b = New ClassB2bHostService(CInt(block.ListenPort), CStr(block.AuthKey), stationType)
        AddHandler _b2b.Log, AddressOf AppendLog
        AddHandler _b2b.ClientChanged, AddressOf Host_ClientChanged
        AddHandler _b2b.TimingReceived, AddressOf Host_TimingReceived
        AddHandler _b2b.TextReceived, AddressOf Host_TextReceived
        AddHandler _b2b.PttChanged, AddressOf Host_PttChanged
        AddHandler _b2b.ControlLineReceived, AddressOf Peer_ControlLineReceived
        Return _b2b.Start()
    End Function

    Private Sub StartSidetone()
        _hostSidetone = New ClassPcSidetoneOutput("Sidetone") With {.Volume = _settings.Win2Box.SidetoneVolumePercent / 100.0F,
            .OutputDeviceId = _settings.Win2Box.OutputDeviceId, .OutputDeviceName = _settings.Win2Box.OutputDeviceName}
        AddHandler _hostSidetone.StatusChanged, AddressOf AppendLog
        _hostSidetone.Start()
    End Sub

    ''' <summary>The emulator's keying: to the station as it starts, and to the local sidetone.</summary>
    Private Sub Emulator_Segment(keyDown As Boolean, durationMs As Double)
        _hostSidetone?.EnqueueSegment(keyDown, durationMs)
        If _client IsNot Nothing Then
            Dim unused = _client.SendTimingAsync(If(keyDown, 0, 1), CLng(durationMs * 1000))
        End If
    End Sub

    Private Async Function StartClientAsync(s As ScenarioInfo) As Task(Of String)
        Dim link = _settings.ClientLink
        If link.TargetHost = "" Then Return "Enter the station's address."
        _client = New ClassB2bClientService(link.TargetHost, link.TargetPort, link.AuthKey)
        AddHandler _client.Log, AddressOf AppendLog
        AddHandler _client.ControlLineReceived, AddressOf Peer_ControlLineReceived
        AddHandler _client.RttMeasured, Sub(ms) _hostRttMs = ms
        AddHandler _client.Disconnected, Sub() OnUi(AddressOf StopLink)
        Dim err = Await _client.ConnectAsync()
        If err <> "" Then Return err
        If s.Engine = LinkEngine.ClientEmulator Then
            _emulator = New ClassRenredexBoxEmulatorService()
            AddHandler _emulator.StatusChanged, AddressOf AppendLog
            AddHandler _emulator.Segment, AddressOf Emulator_Segment
            If _settings.Win2Box.SidetoneEnabled Then StartSidetone()
            Dim emulatorErr = _emulator.Start(_settings.Win2Box.ComPort)
            If emulatorErr <> "" Then Return emulatorErr
        ElseIf s.Engine = LinkEngine.ClientBox Then
            If Await _BoxService.EnsureConnectedAsync() Then
                _boxOpenedByUs = True
                AddHandler _BoxService.LineReceived, AddressOf BoxService_LineReceived
            Else
                AppendLog("No OpenShack Box found: open the Keyer or connect the Box to send CW.")
            End If
        End If
        OnUi(Sub() LblClientState.Text = String.Format("Other end: {0}:{1} ({2})", link.TargetHost, link.TargetPort, _client.RemoteStationType))
        Return ""
    End Function

    Private Async Function ConnectFlexAsync(host As String, port As Integer) As Task(Of String)
        _flex = New ClassFlexKeyerService(host, port)
        AddHandler _flex.Log, AddressOf AppendLog
        AddHandler _flex.StateChanged, Sub(connected, detail)
                                           _hostFlexLinkUp = connected
                                           OnUi(Sub() LblFlexState.Text = If(connected, "Connected to the FlexRadio at " & detail & ".", "Not connected to the FlexRadio."))
                                       End Sub
        Return Await _flex.ConnectAsync()
    End Function

    Private Async Function ConnectK4Async(host As String, port As Integer) As Task(Of String)
        _k4 = New ClassK4KeyerService(host, port)
        AddHandler _k4.Log, AddressOf AppendLog
        AddHandler _k4.StateChanged, Sub(connected, detail)
                                         Dim updater As New K4StateUpdater With {.IsConnected = connected, .Detail = detail, .Owner = Me}
                                         OnUi(AddressOf updater.RefreshK4State)
                                     End Sub
        Return Await _k4.ConnectAsync()
    End Function

    Private Sub StopLink()
        _uiTimer.Stop()
        SetPtt(False)
        _running = False
        _b2b?.Dispose() : _b2b = Nothing
        _client?.Dispose() : _client = Nothing
        _flex?.Dispose() : _flex = Nothing
        _k4?.Dispose() : _k4 = Nothing
        If _emulator IsNot Nothing Then
            Dim unused = _emulator.StopAsync()
            _emulator = Nothing
        End If
        _hostSidetone?.Stop() : _hostSidetone = Nothing
        If _boxOpenedByUs Then
            RemoveHandler _BoxService.LineReceived, AddressOf BoxService_LineReceived
            _boxOpenedByUs = False
        End If
        BtnStart.Text = "Start"
        LblRunState.Text = "Stopped"
        _chromeBar.StatusText = "STOPPED"
    End Sub

    Private Sub Host_ClientChanged(connected As Boolean, peer As String)
        AppendLog(If(connected, "Operator linked from " & peer & ".", "Operator " & peer & " left."))
        OnUi(Sub() LblClientState.Text = If(connected, "Other end: " & peer, "Other end: —"))
    End Sub

    ''' <summary>The operator's keying: to the radio of the scenario and to the local sidetone.</summary>
    Private Sub Host_TimingReceived(timingType As Integer, microSeconds As Long)
        _hostSidetone?.EnqueueSegment(timingType = 0, microSeconds / 1000.0)
        If _flex IsNot Nothing Then _flex.QueueTiming(timingType, microSeconds)
        If _boxOpenedByUs AndAlso _activeScenario.Engine = LinkEngine.HostBox Then
            Threading.Interlocked.Increment(_boxSinkSeq)
            Dim unused = _BoxService.SendCommandAsync(String.Format("TX:{0} {1} {2}", _boxSinkSeq, timingType, microSeconds))
        End If
    End Sub

    ''' <summary>Logs what the operator keyed a word at a time; the K4 keys it as text.</summary>
    Private Sub Host_TextReceived(text As String)
        If _k4 IsNot Nothing Then
            Dim unused = _k4.SendTextAsync(text)
        End If
        If text.Trim() <> "" Then AppendLog("Received CW: " & text.Trim())
    End Sub

    Private Sub Host_PttChanged(isOn As Boolean)
        AppendLog(If(isOn, "PTT on (from the operator).", "PTT off (from the operator)."))
        If _flex IsNot Nothing Then
            Dim unused = _flex.SetPttAsync(isOn)
        End If
        If _k4 IsNot Nothing Then
            Dim unused2 = _k4.SetPttAsync(isOn)
        End If
        OnUi(Sub() LblPttState.Text = If(isOn, "● TX", "● RX"))
    End Sub

    ''' <summary>A state line of the peer's Box, shown on the Standalone Box tab.</summary>
    Private Sub Peer_ControlLineReceived(line As String)
        If line.IndexOf("<B2B:PEER", StringComparison.OrdinalIgnoreCase) < 0 Then
            AppendLog("Other end: " & line)
            Return
        End If
        Dim appender As New B2bStatusAppender With {.Text = "Remote: " & line, .Owner = Me}
        OnUi(AddressOf appender.AppendLine)
    End Sub

    ''' <summary>
    ''' The local Box's lines: its keying goes to the station (or, linked to no station, to the
    ''' local FlexRadio), the rest to the router.
    ''' </summary>
    Private Sub BoxService_LineReceived(line As String)
        Dim trimmed = line.Trim()
        If trimmed.StartsWith("TX:", StringComparison.Ordinal) Then
            Dim parts = trimmed.Substring(3).Split(" "c)
            Dim timingType As Integer, us As Long
            If parts.Length >= 3 AndAlso Integer.TryParse(parts(1), timingType) AndAlso Long.TryParse(parts(2), us) Then
                If _client IsNot Nothing Then
                    Dim unused = _client.SendTimingAsync(timingType, us)
                ElseIf _flex IsNot Nothing AndAlso _b2b Is Nothing Then
                    _flex.QueueTiming(timingType, us)
                End If
            End If
            Return
        End If
        Dim router As New BoxLineRouter With {.Line = line, .Owner = Me}
        OnUi(AddressOf router.RouteLine)
    End Sub

    Private Sub UiTimer_Tick(sender As Object, e As EventArgs)
        If _client IsNot Nothing Then
            Dim unused = _client.PingAsync()
            LblRtt.Text = String.Format("Round trip: {0} ms", _hostRttMs)
            LblEdges.Text = String.Format("Keying events: {0}/0", _client.EdgesSent)
        ElseIf _b2b IsNot Nothing Then
            LblEdges.Text = String.Format("Keying events: 0/{0}", _b2b.EdgesReceived)
        End If
        LblJb.Text = String.Format("Timing buffer: {0} ms", If(_client IsNot Nothing, _settings.ClientLink.JitterMinMs, CInt(LinkBlock().JitterFloorMs)))
        LblUdp.Text = "Network path: TCP"
    End Sub

    ''' <summary>PTT from this window: to the station over the link, or to the local radio.</summary>
    Private Sub SetPtt(isOn As Boolean)
        If _pttOn = isOn Then Return
        _pttOn = isOn
        If _client IsNot Nothing Then
            Dim unused = _client.SetPttAsync(isOn)
        End If
        If _flex IsNot Nothing AndAlso _b2b Is Nothing Then
            Dim unused2 = _flex.SetPttAsync(isOn)
        End If
        If _k4 IsNot Nothing AndAlso _b2b Is Nothing Then
            Dim unused3 = _k4.SetPttAsync(isOn)
        End If
        _pttRemainingSeconds = PttMaxSeconds
        If isOn Then _pttTimer.Start() Else _pttTimer.Stop()
        LblPttState.Text = If(isOn, String.Format("● TX {0}s", _pttRemainingSeconds), "● RX")
    End Sub

    Private Sub PttTimer_Tick(sender As Object, e As EventArgs)
        _pttRemainingSeconds -= 1
        LblPttState.Text = String.Format("● TX {0}s", _pttRemainingSeconds)
        If _pttRemainingSeconds <= 0 Then
            AppendLog("PTT released after two minutes.")
            SetPtt(False)
        End If
    End Sub

#End Region

#Region "Handlers"

    Private Sub BtnStart_Click(sender As Object, e As EventArgs) Handles BtnStart.Click
        If _running Then StopLink() Else StartLink()
    End Sub

    Private Sub BtnPtt_MouseDown(sender As Object, e As MouseEventArgs) Handles BtnPtt.MouseDown
        _pttViaButton = True
        SetPtt(True)
    End Sub

    Private Sub BtnPtt_MouseUp(sender As Object, e As MouseEventArgs) Handles BtnPtt.MouseUp
        _pttViaButton = False
        SetPtt(False)
    End Sub

    Private Sub BtnKeyer_Click(sender As Object, e As EventArgs) Handles BtnKeyer.Click
        If _keyer Is Nothing OrElse _keyer.IsDisposed Then
            _keyer = New FormKeyer() With {.ConnectionManagedExternally = _running AndAlso _boxOpenedByUs}
        End If
        _keyer.Show()
        _keyer.BringToFront()
    End Sub

    Private Sub BtnDecoder_Click(sender As Object, e As EventArgs) Handles BtnDecoder.Click
        If _passiveDecoder Is Nothing OrElse _passiveDecoder.IsDisposed Then
            _decoderSeq += 1
            _passiveDecoder = New FormDecoding()
        End If
        _passiveDecoder.Show()
        _passiveDecoder.BringToFront()
    End Sub

    Private Sub BtnCopyAddresses_Click(sender As Object, e As EventArgs) Handles BtnCopyAddresses.Click
        If TxtAddresses.Text <> "" Then Clipboard.SetText(TxtAddresses.Text)
    End Sub

    Private Sub BtnSetupStationBox_Click(sender As Object, e As EventArgs) Handles BtnSetupStationBox.Click
        RbSetupStandalone.Checked = True
        Tabs.SelectedTab = TabB2b
    End Sub

    Private Sub BtnStatusRefresh_Click(sender As Object, e As EventArgs) Handles BtnStatusRefresh.Click
        UiTimer_Tick(sender, e)
    End Sub

    Private Sub BtnStatusResetStats_Click(sender As Object, e As EventArgs) Handles BtnStatusResetStats.Click
        If _client IsNot Nothing Then _client.EdgesSent = 0
        If _b2b IsNot Nothing Then _b2b.EdgesReceived = 0
        _hostRttMs = 0
        UiTimer_Tick(sender, e)
    End Sub

    Private Sub Location_CheckedChanged(sender As Object, e As EventArgs) Handles RbSetupOperator.CheckedChanged,
        RbSetupStation.CheckedChanged, RbSetupStandalone.CheckedChanged, CmbLocation.SelectedIndexChanged
        If _suppressEvents OrElse TypeOf sender Is RadioButton AndAlso Not DirectCast(sender, RadioButton).Checked Then Return
        _settings.PcLocation = If(RbSetupOperator.Checked, "operator", If(RbSetupStandalone.Checked, "config", "station"))
        FillScenarios()
    End Sub

    Private Sub CmbScenario_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbScenario.SelectedIndexChanged
        If _suppressEvents Then Return
        ShowScenario()
        If CurrentScenario().Engine = LinkEngine.BoxConfig Then Tabs.SelectedTab = TabB2b
    End Sub

    Private Sub LinkField_Changed(sender As Object, e As EventArgs) Handles TxtListenPort.TextChanged, TxtTargetHost.TextChanged,
        TxtTargetPort.TextChanged, TxtAuthKey.TextChanged, TxtJbFloor.TextChanged, CmbMode.SelectedIndexChanged, CmbRemoteTarget.SelectedIndexChanged
        If _suppressEvents Then Return
        Dim block = LinkBlock()
        Dim value As Integer
        If CurrentScenario().Mode = CwLinkMode.Client Then
            _settings.ClientLink.TargetHost = TxtTargetHost.Text
            If Integer.TryParse(TxtTargetPort.Text, value) Then _settings.ClientLink.TargetPort = value
            If Integer.TryParse(TxtJbFloor.Text, value) Then _settings.ClientLink.JitterMinMs = value
            If CmbRemoteTarget.SelectedItem IsNot Nothing Then _settings.ClientLink.RemoteStationType = CStr(CmbRemoteTarget.SelectedItem)
        Else
            If Integer.TryParse(TxtListenPort.Text, value) Then block.ListenPort = value
            If Integer.TryParse(TxtJbFloor.Text, value) Then block.JitterFloorMs = value
        End If
        block.AuthKey = TxtAuthKey.Text
        If CmbMode.SelectedItem IsNot Nothing Then block.Mode = CStr(CmbMode.SelectedItem)
        TxtRelays.Enabled = block.Mode = "relay"
        SaveSettings()
    End Sub

    Private Sub ChkShowKey_CheckedChanged(sender As Object, e As EventArgs) Handles ChkShowKey.CheckedChanged
        TxtAuthKey.UseSystemPasswordChar = Not ChkShowKey.Checked
    End Sub

    Private Sub ChkB2bShowKey_CheckedChanged(sender As Object, e As EventArgs) Handles ChkB2bShowKey.CheckedChanged
        TxtB2bAuth.UseSystemPasswordChar = Not ChkB2bShowKey.Checked
    End Sub

    Private Sub ChkK4ShowPassword_CheckedChanged(sender As Object, e As EventArgs) Handles ChkK4ShowPassword.CheckedChanged
        TxtK4Password.UseSystemPasswordChar = Not ChkK4ShowPassword.Checked
    End Sub

    Private Sub FlexField_Changed(sender As Object, e As EventArgs) Handles TxtFlexHost.TextChanged, TxtFlexPort.TextChanged, ChkFootswitch.CheckedChanged
        If _suppressEvents Then Return
        Dim port As Integer
        _settings.FlexKeyer.FlexHost = TxtFlexHost.Text
        _settings.Box2WinFlex.FlexHost = TxtFlexHost.Text
        If Integer.TryParse(TxtFlexPort.Text, port) Then
            _settings.FlexKeyer.FlexPort = port
            _settings.Box2WinFlex.FlexPort = port
        End If
        _settings.FlexKeyer.RelayFootswitchPtt = ChkFootswitch.Checked
        SaveSettings()
    End Sub

    ''' <summary>Leaving the FlexRadio fields tries the radio once and shows whether it answers.</summary>
    Private Async Sub FlexField_Leave(sender As Object, e As EventArgs) Handles TxtFlexHost.Leave, TxtFlexPort.Leave
        Dim key = _settings.FlexKeyer.FlexHost & ":" & _settings.FlexKeyer.FlexPort
        If _running OrElse _flexPreviewBusy OrElse key = _flexPreviewKey OrElse _settings.FlexKeyer.FlexHost = "" Then Return
        _flexPreviewBusy = True
        _flexPreviewKey = key
        _flexPreview = New ClassFlexKeyerService(_settings.FlexKeyer.FlexHost, _settings.FlexKeyer.FlexPort)
        Dim err = Await _flexPreview.ConnectAsync()
        LblFlexState.Text = If(err = "", "The FlexRadio at " & _flexPreview.Endpoint & " answers.", err)
        _flexPreview.Dispose()
        _flexPreview = Nothing
        _flexPreviewBusy = False
    End Sub

    Private Sub K4Field_Changed(sender As Object, e As EventArgs) Handles TxtK4Host.TextChanged, TxtK4Port.TextChanged,
        TxtK4Password.TextChanged, ChkK4Footswitch.CheckedChanged
        If _suppressEvents Then Return
        Dim port As Integer
        _settings.K4Keyer.K4Host = TxtK4Host.Text
        _settings.Box2WinK4.K4Host = TxtK4Host.Text
        If Integer.TryParse(TxtK4Port.Text, port) Then
            _settings.K4Keyer.K4Port = port
            _settings.Box2WinK4.K4Port = port
        End If
        _settings.K4Keyer.K4Password = TxtK4Password.Text
        _settings.Box2WinK4.K4Password = TxtK4Password.Text
        _settings.K4Keyer.RelayFootswitchPtt = ChkK4Footswitch.Checked
        SaveSettings()
    End Sub

    Private Sub CmbStation_DropDown(sender As Object, e As EventArgs) Handles CmbStation.DropDown
        Dim updater As StationListUpdater
        SyncLock _hostStationListLock
            If _remoteStationsPending.Count = 0 Then Return
            updater = New StationListUpdater(Nothing) With {.Stations = New List(Of String)(_remoteStationsPending), .Owner = Me}
        End SyncLock
        updater.RefreshStations()
    End Sub

    Private Sub CmbStation_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbStation.SelectedIndexChanged
        If _suppressEvents Then Return
        Dim station = If(CmbStation.SelectedIndex <= 0, "", CStr(CmbStation.SelectedItem))
        _settings.ClientLink.RemoteStation = station
        _settings.FlexKeyer.FlexStation = station
        SaveSettings()
    End Sub

    Private Sub KeyingSource_Changed(sender As Object, e As EventArgs) Handles CmbComPort.SelectedIndexChanged,
        ChkEmulatorSidetone.CheckedChanged, CmbEmulatorOutput.SelectedIndexChanged, TrkEmulatorSidetone.ValueChanged
        LblEmulatorVolumeValue.Text = TrkEmulatorSidetone.Value & "%"
        If _suppressEvents Then Return
        Dim w = _settings.Win2Box
        If CmbComPort.SelectedItem IsNot Nothing Then w.ComPort = CStr(CmbComPort.SelectedItem)
        w.SidetoneEnabled = ChkEmulatorSidetone.Checked
        w.SidetoneVolumePercent = TrkEmulatorSidetone.Value
        If CmbEmulatorOutput.SelectedIndex >= 0 Then
            w.OutputDeviceId = _emulatorOutputDeviceIds(CmbEmulatorOutput.SelectedIndex)
            w.OutputDeviceName = If(CmbEmulatorOutput.SelectedIndex = 0, "", _emulatorOutputDeviceNames(CmbEmulatorOutput.SelectedIndex))
        End If
        If _hostSidetone IsNot Nothing Then _hostSidetone.Volume = w.SidetoneVolumePercent / 100.0F
        SaveSettings()
    End Sub

    Private Sub ChkShortcut_CheckedChanged(sender As Object, e As EventArgs) Handles ChkShortcutDesktop.CheckedChanged, ChkShortcutStartup.CheckedChanged
        If _suppressEvents Then Return
        Dim box = DirectCast(sender, CheckBox)
        Dim folder = If(box Is ChkShortcutDesktop, Environment.SpecialFolder.DesktopDirectory, Environment.SpecialFolder.Startup)
        Dim file = Path.Combine(Environment.GetFolderPath(folder), "OpenShack CW Link.lnk")
        Try
            If box.Checked Then
                Dim shell As Object = CreateObject("WScript.Shell")
                Dim link As Object = shell.CreateShortcut(file)
                link.TargetPath = Application.ExecutablePath
                link.Arguments = "--cwlink"
                link.WorkingDirectory = Application.StartupPath
                link.Save()
            ElseIf IO.File.Exists(file) Then
                IO.File.Delete(file)
            End If
        Catch ex As Exception
            AppendLog("Shortcut not changed: " & ex.Message)
        End Try
    End Sub

    Private Async Sub Tabs_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Tabs.SelectedIndexChanged
        If Tabs.SelectedTab Is TabB2b Then Await RefreshB2bAsync()
    End Sub

#End Region

#Region "Standalone Box"

    Private Async Function SendBoxCommandsAsync(ParamArray commands As String()) As Task
        If Not Await _BoxService.EnsureConnectedAsync() Then
            UpdateB2bWifiHint()
            Return
        End If
        RemoveHandler _BoxService.LineReceived, AddressOf BoxService_LineReceived
        AddHandler _BoxService.LineReceived, AddressOf BoxService_LineReceived
        _boxOpenedByUs = True
        For Each boxCommand As String In commands
            Await _BoxService.SendCommandAsync(boxCommand)
        Next
    End Function

    Private Function RefreshB2bAsync() As Task
        Return SendBoxCommandsAsync("WIFI:SHOW", "B2B:SHOW")
    End Function

    Private Async Sub BtnB2bRefresh_Click(sender As Object, e As EventArgs) Handles BtnB2bRefresh.Click
        Await RefreshB2bAsync()
    End Sub

    Private Async Sub BtnB2bResetStats_Click(sender As Object, e As EventArgs) Handles BtnB2bResetStats.Click
        Await SendBoxCommandsAsync("B2B:STATS:RESET", "B2B:SHOW")
    End Sub

    ''' <summary>Writes the Standalone Box settings into the Box, which then links by itself.</summary>
    Private Async Sub BtnB2bApply_Click(sender As Object, e As EventArgs) Handles BtnB2bApply.Click
        Dim role = If(CmbB2bRole.SelectedIndex = 1, "HOST", If(CmbB2bRole.SelectedIndex = 2, "CLIENT", "OFF"))
        _b2bSavePending = False
        Dim commands As New List(Of String) From {"B2B:ROLE:" & role, "B2B:NET:" & If(CmbB2bMode.SelectedIndex = 1, "ETH", "WIFI")}
        ' A field left empty is not sent, so the Box keeps its value (a blank password keeps the current one).
        For Each field In {("TARGET", TxtB2bTarget.Text.Trim()), ("PORT", TxtB2bTargetPort.Text.Trim()), ("AUTH", TxtB2bAuth.Text), ("JB", TxtB2bJbMin.Text.Trim())}
            If field.Item2 <> "" Then commands.Add("B2B:" & field.Item1 & ":" & field.Item2)
        Next
        commands.AddRange({"B2B:UDP:" & If(ChkB2bUdp.Checked, "ON", "OFF"),
                           "B2B:" & If(ChkB2bEnable.Checked AndAlso role <> "OFF", "ON", "OFF"),
                           "B2B:SHOW"})
        Await SendBoxCommandsAsync(commands.ToArray())
        AppendLog("Standalone Box settings sent to the Box.")
    End Sub

    Private Sub B2bField_Changed(sender As Object, e As EventArgs) Handles CmbB2bRole.SelectedIndexChanged, CmbB2bMode.SelectedIndexChanged, TxtB2bAuth.TextChanged
        If _suppressEvents Then Return
        _b2bSavePending = True
        LblB2bWifiState.Text = "Changed: press Apply to write it into the Box."
    End Sub

#End Region

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If _running Then StopLink()
        MyBase.OnFormClosing(e)
    End Sub

End Class
End Namespace
