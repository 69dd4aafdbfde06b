Imports System.IO.Ports

Namespace CW1
Partial Public Class FormRemoteConnect

    Private Const UniformButtonWidth As Integer = 150
    Private Const IcomSourceRigctld As String = "rigctld"
    Private Const IcomSourceDedicatedCom As String = "Dedicated COM"

    ''' <summary>True until the saved settings are on the controls; role and settings changes are not applied or written meanwhile.</summary>
    Private _isLoadingSettings As Boolean = True
    Private _currentInstanceRole As String = "Client"
    Private _v2ShellReady As Boolean
    Private _chromeBar As ClassRemoteControlV2ChromeBar
    Private _tabStrip As ClassRemoteControlV2TabStrip
    Private _hostAudioPttTransport As PttTransport = PttTransport.RigctldCat
    Private _refreshingPttTransports As Boolean
    ''' <summary>Set once the controls are built; their change handlers wait for it.</summary>
    Private _layoutReady As Boolean

    Protected Overrides Sub OnLoad(e As EventArgs)
        InitializeV2Shell()
        ApplyUniformButtonWidths()
        PositionCommandCenterButton()
        MyBase.OnLoad(e)
        If System.ComponentModel.LicenseManager.UsageMode = System.ComponentModel.LicenseUsageMode.Designtime Then Return
        RefreshBoxQuickSettings("Remote Station opened", 0)
        _boxIdleWatchdog.Start()
    End Sub

#Region "Shell and role layout"

    ''' <summary>The console chrome: brand bar on top and the tab strip over the main tabs.</summary>
    Private Sub InitializeV2Shell()
        If _v2ShellReady Then Return
        _v2ShellReady = True
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {.Name = "chromeBar", .BrandText = "REMOTE STATION", .Dock = DockStyle.Top}
        _tabStrip = New ClassRemoteControlV2TabStrip() With {.Name = "tabStripMain", .BaseTabControl = tabMain,
            .Location = New Point(tabMain.Left, tabMain.Top - 32), .Size = New Size(tabMain.Width, 30)}
        Controls.Add(_tabStrip)
        Controls.Add(_chromeBar)
        _chromeBar.BringToFront()
    End Sub

    ''' <summary>The command buttons share one width, wide enough for the longest caption; the Box rows' -/+ keep theirs.</summary>
    Private Sub ApplyUniformButtonWidths()
        Dim buttons = {btnConnect, btnCommandCenter, btnOpenAuxDevices, btnHostSerialKeyingTest, btnHostSerialKeyingPttTest, btnIcomCopyRigctldOptions}
        Dim width = Math.Max(UniformButtonWidth, buttons.Max(Function(b) TextRenderer.MeasureText(b.Text, b.Font).Width + 24))
        For Each b In buttons
            b.Width = width
        Next
    End Sub

    ''' <summary>The rig panel button sits beside Connect.</summary>
    Private Sub PositionCommandCenterButton()
        btnCommandCenter.Location = New Point(btnConnect.Right + 8, btnConnect.Top)
    End Sub

    Private Sub cmbInstanceRole_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbInstanceRole.SelectedIndexChanged
        If Not _isLoadingSettings Then ApplyInstanceRoleMode()
    End Sub

    ''' <summary>Shows what the chosen role uses: its rig settings page, its service rows and audio controls.</summary>
    Private Sub ApplyInstanceRoleMode()
        _currentInstanceRole = If(IsHostRole, "Host", "Client")
        ApplyRoleControls()
        ParkRoleSettingsPage(If(IsHostRole, tabSettingsRigClient, tabSettingsRigHost))
        ShowRoleSettingsPage(If(IsHostRole, tabSettingsRigHost, tabSettingsRigClient))
    End Sub

    Private Sub ApplyRoleControls()
        Dim host = _currentInstanceRole = "Host"
        cbAutoStartTrx.Visible = Not host
        cbLocalPttOut.Visible = Not host
        cbLocalKeyOut.Visible = Not host
        PlaceCatServiceRow(host)
        ApplyMicPolicyControlVisibility()
        LayoutAudioCards()
    End Sub

    ''' <summary>The CAT port row takes the TRX emulator's row on the host, which has no emulator.</summary>
    Private Sub PlaceCatServiceRow(isHost As Boolean)
        Dim pitch = cbAutoStartTrx.Top - cbAutoStartRigCtld.Top
        cbAutoStartCom.Top = If(isHost, cbAutoStartTrx.Top, cbAutoStartTrx.Top + pitch)
    End Sub

    ''' <summary>The microphone and digital audio cards serve the operator only.</summary>
    Private Sub ApplyMicPolicyControlVisibility()
        Dim client = _currentInstanceRole <> "Host"
        cardAudioMic.Visible = client
        cardDigitalAudio.Visible = client
    End Sub

    Private Sub LayoutAudioCards()
        cbMuteTx.Visible = _currentInstanceRole = "Host"
        cardAudioMic.Top = cardAudioDevices.Bottom + cardAudioDevices.Left
        cardDigitalAudio.Top = If(cardAudioMic.Visible, cardAudioMic.Bottom, cardAudioDevices.Bottom) + cardAudioDevices.Left
    End Sub

    ''' <summary>Takes the other role's settings page out of the settings tabs.</summary>
    Private Sub ParkRoleSettingsPage(page As TabPage)
        If tabSettingsSplit.TabPages.Contains(page) Then tabSettingsSplit.TabPages.Remove(page)
    End Sub

    Private Sub ShowRoleSettingsPage(page As TabPage)
        If tabSettingsSplit.TabPages.Contains(page) Then Return
        tabSettingsSplit.TabPages.Insert(0, page)
        ' Mono leaves an inserted page hidden while it is the selected one: selecting another page and back shows it.
        Dim selected = tabSettingsSplit.SelectedIndex
        tabSettingsSplit.SelectedIndex = If(selected = 0, 1, 0)
        tabSettingsSplit.SelectedIndex = selected
    End Sub

    ''' <summary>The other side's callsign and note beside the connection title; empty hides them.</summary>
    Private Sub UpdateRemoteIdentityDisplay(callsign As String, note As String)
        Dim text = String.Join(" — ", {If(callsign, "").Trim(), If(note, "").Trim()}.Where(Function(t) t.Length > 0))
        lblOpRemoteNote.Text = text
        lblOpRemoteNote.Visible = text.Length > 0
    End Sub

#End Region

    ''' <summary>The station's secret in its own dialog, where one can be generated.</summary>
    Private Sub btnEditSecret_Click(sender As Object, e As EventArgs) Handles btnEditSecret.Click
        Using dialog As New FormRemoteStationEdit(txtStationId.Text.Trim(), txtSecret.Text, False, "",
                                                  Function(secret) If(secret.Length < 8, "The secret needs 8 characters or more.", ""))
            If dialog.ShowDialog(Me) = DialogResult.OK Then txtSecret.Text = dialog.SecretValue
        End Using
    End Sub

#Region "Settings on the controls"

    Private Sub LoadControlsFromSettings()
        Dim s = _settings
        cbAutoStartRigCtld.Checked = s.ClientRigCtlDAutoStart
        cbAutoStartTrx.Checked = s.TrxEmulatorAutostart
        cbAutoStartCom.Checked = s.ClientCOMAutoStart
        cbAutoStartAudio.Checked = s.ClientAudioAutoStart
        cbMuteRxDuringTx.Checked = s.MuteRxDuringTx
        tbRxVolume.Value = Math.Max(0, Math.Min(100, s.RxVolume))
        tbTxVolume.Value = Math.Max(0, Math.Min(100, s.TxVolume))
        txtRigctldCmdLine.Text = s.RigctldCommandLine
        cbRigctldAutoLaunch.Checked = s.RigctldAutoLaunch
        cbUseExternalRigctld.Checked = s.UseExternalRigctld
        cbRigctldPowerOn.Checked = s.RigctldPowerOnEnabled
        cbRigctldPowerOff.Checked = s.RigctldPowerOffEnabled
        cbIcomWaterfallSupport.Checked = s.Waterfall.Icom.Enabled
        SelectText(cmbIcomSource, s.Waterfall.Icom.Source)
        SelectText(cmbIcomEndpoint, s.Waterfall.Icom.ComPort)
        numIcomUdpPort.Value = Math.Max(numIcomUdpPort.Minimum, Math.Min(numIcomUdpPort.Maximum, s.Waterfall.Icom.SpectrumUdpPort))
        cbHostPttDataInput.Checked = s.HostAudioPttDataInput
        [Enum].TryParse(s.HostAudioPttTransport, _hostAudioPttTransport)
        SelectText(cmbHostSerialKeyingPort, s.HostSerialKeyingComPort)
        SelectText(cmbHostSerialKeyingCw, s.HostSerialKeyingCwLine)
        SelectText(cmbHostSerialKeyingPtt, s.HostSerialKeyingPttLine)
        cbHostSerialKeyingCw.Checked = s.HostSerialKeyingCwEnabled
        cbHostSerialKeyingPtt.Checked = s.HostSerialKeyingPttEnabled
        SelectText(cmbCatRole, EffectiveHostCatTransport(s))
        SelectText(cmbHostComPort, s.HostRadioCOMPort)
        SelectText(cmbHostComBaud, s.HostRadioCOMBaudrate.ToString())
        txtHostTcpIp.Text = s.HostRadioTCPIP
        txtHostTcpPort.Text = s.HostRadioTCPPort.ToString()
        cbRotatorParkOnIdle.Checked = s.RotatorParkOnIdleEnabled
        numRotatorParkMinutes.Value = Math.Max(numRotatorParkMinutes.Minimum, Math.Min(numRotatorParkMinutes.Maximum, s.RotatorParkOnIdleMinutes))
        cbSpeAmplifier.Checked = s.SpeAmplifier.Enabled
        SelectText(cmbSpeComPort, s.SpeAmplifier.ComPort)
        cbStackMax.Checked = s.StackMax.Enabled
        SelectText(cmbStackMaxComPort, s.StackMax.ComPort)
        Dim policy As MicPolicy
        If [Enum].TryParse(s.ClientMicPolicy, policy) Then cmbMicPolicy.SelectedIndex = CInt(policy)
        cbAutoDigitalAudio.Checked = s.AutoDigitalAudio
        RefreshAudioModePttHostControls()
        UpdateIcomSourceControls()
    End Sub

    Private Sub SaveControlsToSettings()
        Dim s = _settings
        s.ClientRigCtlDAutoStart = cbAutoStartRigCtld.Checked
        s.TrxEmulatorAutostart = cbAutoStartTrx.Checked
        s.ClientCOMAutoStart = cbAutoStartCom.Checked
        s.ClientAudioAutoStart = cbAutoStartAudio.Checked
        s.MuteRxDuringTx = cbMuteRxDuringTx.Checked
        s.RxVolume = tbRxVolume.Value
        s.TxVolume = tbTxVolume.Value
        s.RigctldCommandLine = txtRigctldCmdLine.Text
        s.RigctldAutoLaunch = cbRigctldAutoLaunch.Checked
        s.UseExternalRigctld = cbUseExternalRigctld.Checked
        s.RigctldPowerOnEnabled = cbRigctldPowerOn.Checked
        s.RigctldPowerOffEnabled = cbRigctldPowerOff.Checked
        s.Waterfall.Icom.Enabled = cbIcomWaterfallSupport.Checked
        s.Waterfall.Icom.Source = CStr(cmbIcomSource.SelectedItem)
        If CStr(cmbIcomSource.SelectedItem) = IcomSourceDedicatedCom Then s.Waterfall.Icom.ComPort = CStr(cmbIcomEndpoint.SelectedItem)
        s.Waterfall.Icom.SpectrumUdpPort = CInt(numIcomUdpPort.Value)
        s.HostAudioPttDataInput = cbHostPttDataInput.Checked
        s.HostAudioPttTransport = _hostAudioPttTransport.ToString()
        s.HostSerialKeyingComPort = CStr(cmbHostSerialKeyingPort.SelectedItem)
        s.HostSerialKeyingCwLine = CStr(cmbHostSerialKeyingCw.SelectedItem)
        s.HostSerialKeyingPttLine = CStr(cmbHostSerialKeyingPtt.SelectedItem)
        s.HostSerialKeyingCwEnabled = cbHostSerialKeyingCw.Checked
        s.HostSerialKeyingPttEnabled = cbHostSerialKeyingPtt.Checked
        s.HostCatTransport = CStr(cmbCatRole.SelectedItem)
        s.HostRadioCOMPort = CStr(cmbHostComPort.SelectedItem)
        Dim baud As ULong
        If ULong.TryParse(CStr(cmbHostComBaud.SelectedItem), baud) Then s.HostRadioCOMBaudrate = baud
        s.HostRadioTCPIP = txtHostTcpIp.Text.Trim()
        Dim tcpPort As UInteger
        If UInteger.TryParse(txtHostTcpPort.Text.Trim(), tcpPort) Then s.HostRadioTCPPort = tcpPort
        s.RotatorParkOnIdleEnabled = cbRotatorParkOnIdle.Checked
        s.RotatorParkOnIdleMinutes = CInt(numRotatorParkMinutes.Value)
        s.SpeAmplifier.Enabled = cbSpeAmplifier.Checked
        s.SpeAmplifier.ComPort = CStr(cmbSpeComPort.SelectedItem)
        s.StackMax.Enabled = cbStackMax.Checked
        s.StackMax.ComPort = CStr(cmbStackMaxComPort.SelectedItem)
        s.ClientMicPolicy = CType(Math.Max(0, cmbMicPolicy.SelectedIndex), MicPolicy).ToString()
        s.AutoDigitalAudio = cbAutoDigitalAudio.Checked
    End Sub

    ''' <summary>Selects the item with this text, adding it when the list lacks it (a port that is unplugged now).</summary>
    Private Shared Sub SelectText(box As ComboBox, text As String)
        If String.IsNullOrWhiteSpace(text) Then Return
        If Not box.Items.Contains(text) Then box.Items.Add(text)
        box.SelectedItem = text
    End Sub

#End Region

#Region "Station rig settings"

    ''' <summary>The additional CAT port's transports and the COM port lists.</summary>
    Private Sub InitializeCatControls()
        cmbCatRole.Items.Clear()
        cmbCatRole.Items.AddRange({"(none)", "COM", "TCP"})
        cmbCatRole.SelectedIndex = 0
        Dim ports = SerialPort.GetPortNames().Distinct().OrderBy(Function(p) p).ToArray()
        For Each box In {cmbHostComPort, cmbHostSerialKeyingPort, cmbIcomEndpoint, cmbSpeComPort, cmbStackMaxComPort}
            box.Items.Clear()
            box.Items.AddRange(ports)
        Next
        ApplyCatRoleVisibility()
    End Sub

    Private Sub cmbCatRole_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCatRole.SelectedIndexChanged
        If Not _layoutReady Then Return
        ApplyCatRoleVisibility()
    End Sub

    ''' <summary>Only the chosen transport's fields can be edited.</summary>
    Private Sub ApplyCatRoleVisibility()
        Dim role = CStr(cmbCatRole.SelectedItem)
        cmbHostComPort.Enabled = role = "COM"
        cmbHostComBaud.Enabled = role = "COM"
        txtHostTcpIp.Enabled = role = "TCP"
        txtHostTcpPort.Enabled = role = "TCP"
    End Sub

    ''' <summary>What else on this tab holds the port ("" for nothing): the ICOM Waterfall's own COM source, the SPE amplifier, the micro STACK MAX, each only while switched on.</summary>
    Private Function FindHostSerialKeyingPortConflict(port As String) As String
        Dim same = Function(box As ComboBox) String.Equals(CStr(box.SelectedItem), port, StringComparison.OrdinalIgnoreCase)
        If cbIcomWaterfallSupport.Checked AndAlso CStr(cmbIcomSource.SelectedItem) = IcomSourceDedicatedCom AndAlso same(cmbIcomEndpoint) Then
            Return "the ICOM Waterfall's Dedicated COM source"
        End If
        If cbSpeAmplifier.Checked AndAlso same(cmbSpeComPort) Then Return "the SPE amplifier"
        If cbStackMax.Checked AndAlso same(cmbStackMaxComPort) Then Return "the micro STACK MAX"
        Return ""
    End Function

    ''' <summary>The serial keying card's status line with its light.</summary>
    Public Sub ShowHostSerialKeyingStatus(text As String, level As HostSerialKeyingLevel)
        lblHostSerialKeyingStatus.Text = text
        lblHostSerialKeyingLight.ForeColor = If(level = HostSerialKeyingLevel.Running, Color.LimeGreen,
                                               If(level = HostSerialKeyingLevel.Note, Color.Orange,
                                               If(level = HostSerialKeyingLevel.Fault, Color.Firebrick, Color.Gray)))
    End Sub

    Private Sub HostSerialKeying_Changed(sender As Object, e As EventArgs) Handles cbHostSerialKeyingCw.CheckedChanged, cbHostSerialKeyingPtt.CheckedChanged,
            cmbHostSerialKeyingCw.SelectedIndexChanged, cmbHostSerialKeyingPtt.SelectedIndexChanged, cmbHostSerialKeyingPort.SelectedIndexChanged
        If Not _layoutReady Then Return
        RefreshAudioModePttHostControls()
        RefreshHostSerialKeyingStatus()
    End Sub

    ''' <summary>Judges the keying card's choices; the keying itself starts with the session.</summary>
    Private Sub RefreshHostSerialKeyingStatus()
        Dim cwOn = cbHostSerialKeyingCw.Checked
        Dim pttOn = cbHostSerialKeyingPtt.Checked
        Dim port = CStr(cmbHostSerialKeyingPort.SelectedItem)
        If Not cwOn AndAlso Not pttOn Then
            ShowHostSerialKeyingStatus("Off.", HostSerialKeyingLevel.Off)
        ElseIf String.IsNullOrEmpty(port) Then
            ShowHostSerialKeyingStatus("Choose the COM port that keys the radio.", HostSerialKeyingLevel.Note)
        ElseIf cwOn AndAlso pttOn AndAlso CStr(cmbHostSerialKeyingCw.SelectedItem) = CStr(cmbHostSerialKeyingPtt.SelectedItem) Then
            ShowHostSerialKeyingStatus($"CW and PTT cannot both be on {cmbHostSerialKeyingCw.SelectedItem}. Choose different lines.", HostSerialKeyingLevel.Note)
        ElseIf FindHostSerialKeyingPortConflict(port).Length > 0 Then
            ShowHostSerialKeyingStatus($"{port} is already set for {FindHostSerialKeyingPortConflict(port)} on this tab. Choose another port here or there.", HostSerialKeyingLevel.Note)
        Else
            ShowHostSerialKeyingStatus($"{port} will be used. Takes effect when the station goes online.", HostSerialKeyingLevel.Note)
        End If
    End Sub

    ''' <summary>
    ''' PTT for Audio Modes: rigctld, or the keying card's PTT line while it is on; a stored Box
    ''' choice stays listed. The data input is a rigctld command, greyed otherwise.
    ''' </summary>
    Private Sub RefreshAudioModePttHostControls()
        _refreshingPttTransports = True
        Try
            cmbHostSerialKeyingCw.Enabled = cbHostSerialKeyingCw.Checked
            cmbHostSerialKeyingPtt.Enabled = cbHostSerialKeyingPtt.Checked
            cmbHostPttTransport.Items.Clear()
            cmbHostPttTransport.Items.Add("rigctld")
            If cbHostSerialKeyingPtt.Checked Then
                cmbHostPttTransport.Items.Add($"Hardware PTT ({cmbHostSerialKeyingPtt.SelectedItem})")
            ElseIf _hostAudioPttTransport = PttTransport.Box Then
                cmbHostPttTransport.Items.Add("Box (OpenShack)")
            End If
            cmbHostPttTransport.SelectedIndex = If(_hostAudioPttTransport = PttTransport.Box, cmbHostPttTransport.Items.Count - 1, 0)
            cbHostPttDataInput.Enabled = cmbHostPttTransport.SelectedIndex = 0
        Finally
            _refreshingPttTransports = False
        End Try
    End Sub

    Private Sub cmbHostPttTransport_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbHostPttTransport.SelectedIndexChanged
        If Not _layoutReady Then Return
        If _refreshingPttTransports Then Return
        _hostAudioPttTransport = If(cmbHostPttTransport.SelectedIndex > 0, PttTransport.Box, PttTransport.RigctldCat)
        cbHostPttDataInput.Enabled = cmbHostPttTransport.SelectedIndex = 0
    End Sub

    Private Sub Icom_Changed(sender As Object, e As EventArgs) Handles cbIcomWaterfallSupport.CheckedChanged, cmbIcomSource.SelectedIndexChanged,
            cbRigctldAutoLaunch.CheckedChanged, cbUseExternalRigctld.CheckedChanged, txtRigctldCmdLine.TextChanged, numIcomUdpPort.ValueChanged
        If Not _layoutReady Then Return
        UpdateIcomSourceControls()
    End Sub

    ''' <summary>The rigctld options that send an ICOM rig's spectrum to the UDP port.</summary>
    Private Function IcomRigctldOptions() As String
        Return "--set-conf=multicast_data_port=" & CInt(numIcomUdpPort.Value)
    End Function

    ''' <summary>
    ''' The ICOM Waterfall's notes for the way rigctld runs: started here on a COM port (the port
    ''' is shared), started here for a network rig (the options are added), or started by the
    ''' operator (the options to add are shown, with a copy button).
    ''' </summary>
    Public Sub UpdateIcomSourceControls()
        Dim waterfallOn = cbIcomWaterfallSupport.Checked
        Dim viaRigctld = waterfallOn AndAlso CStr(cmbIcomSource.SelectedItem) = IcomSourceRigctld
        cmbIcomEndpoint.Enabled = waterfallOn AndAlso Not viaRigctld
        Dim commandLine = txtRigctldCmdLine.Text
        Dim networkRig = NetworkRigPathFromCommandLine(commandLine)
        Dim startedHere = cbRigctldAutoLaunch.Checked AndAlso Not cbUseExternalRigctld.Checked
        Dim sharedCom = viaRigctld AndAlso startedHere AndAlso networkRig.Length = 0
        Dim options = IcomRigctldOptions()
        lblRigctldIcomWaterfallNote.Visible = viaRigctld AndAlso startedHere
        lblRigctldIcomWaterfallNote.Text = If(sharedCom,
            $"ICOM Waterfall will share {OptionValue(Tokens(commandLine), "-r", "--rig-file")}: OpenShack opens it and passes the spectrum on.",
            $"ICOM Waterfall is on, so OpenShack starts rigctld with this line plus {options}.")
        numIcomUdpPort.Visible = viaRigctld AndAlso Not sharedCom
        lblIcomUdpPort.Visible = numIcomUdpPort.Visible
        Dim startedByOperator = viaRigctld AndAlso Not startedHere
        lblIcomRigctldOptions.Visible = startedByOperator
        btnIcomCopyRigctldOptions.Visible = startedByOperator
        lblIcomRigctldOptions.Text = If(cbUseExternalRigctld.Checked,
            "External rigctld selected: start it with " & options,
            "Automatic start of rigctld.exe is off: start rigctld with " & options)
    End Sub

    Private Sub btnIcomCopyRigctldOptions_Click(sender As Object, e As EventArgs) Handles btnIcomCopyRigctldOptions.Click
        If Not _layoutReady Then Return
        Try
            Clipboard.SetText(IcomRigctldOptions())
        Catch ex As Exception
            AppendLog("Clipboard: " & ex.Message)
        End Try
    End Sub

#End Region

End Class
End Namespace
