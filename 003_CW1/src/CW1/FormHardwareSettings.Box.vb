Imports System.Globalization
Imports System.IO.Ports
Imports System.Text.RegularExpressions

Namespace CW1
Partial Public Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>Firmware built from this date runs WiFi and Bluetooth LE side by side (1.63).</summary>
    Private Shared ReadOnly EXCLUSIVE_RADIO_BUILD As New Date(2025, 11, 1)

    Public Sub New()
        _bufferLock = New Object()
        _lineBuffer = ""
        _timingRegex = New Regex("^(?:T\d*|TIMING):", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        _chkRegex = New Regex("^<?CHK\b", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        _ethReplies = New List(Of String)()
        _boardFeatures = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        _reportedKeyFunctions = New Dictionary(Of Integer, String)()
        _pttPageDesignerTops = New Dictionary(Of Control, Integer)()
        _boxAudioEnhancementLog = New Dictionary(Of String, String)()
        _b2bNet = ""
        InitializeComponent()
        AddHandler Load, AddressOf FormHardwareSettings_Load
    End Sub

#Region "Line helpers"

    ''' <summary>The value of key=value or key="value" in a Box line, "" when absent.</summary>
    Private Shared Function GetValue(line As String, key As String) As String
        Dim m = Regex.Match(line, "(?<![\w:])" & Regex.Escape(key) & "=(?:""([^""]*)""|([^\s>]*))", RegexOptions.IgnoreCase)
        If Not m.Success Then Return ""
        Return If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value)
    End Function

    ''' <summary>Sets a spin box from a Box value, kept inside its range; a value that is no number
    ''' leaves it as it was.</summary>
    Private Shared Sub SetNudValue(nud As NumericUpDown, value As String)
        Dim number As Decimal
        Dim text As String = Regex.Match(If(value, ""), "-?\d+(?:\.\d+)?").Value
        If Not Decimal.TryParse(text, NumberStyles.Number, CultureInfo.InvariantCulture, number) Then Return
        nud.Value = Math.Max(nud.Minimum, Math.Min(nud.Maximum, number))
    End Sub

    Private Sub AppendLog(text As String)
        If IsDisposed OrElse Not IsHandleCreated Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() AppendLog(text))
            Return
        End If
        txtOutput.AppendText(Date.Now.ToString("HH:mm:ss.fff", CultureInfo.InvariantCulture) & "  " & text & vbCrLf)
    End Sub

    ''' <summary>True when the open serial handle no longer works (the USB device went away).</summary>
    Private Function SerialHandleBroken() As Boolean
        Try
            Return _serialPort IsNot Nothing AndAlso _serialPort.IsOpen AndAlso _serialPort.BytesToRead < 0
        Catch
            Return True
        End Try
    End Function

#End Region

#Region "Connection UI"

    Private Sub UpdateConnectionUi()
        If InvokeRequired Then
            BeginInvoke(Sub() UpdateConnectionUi())
            Return
        End If
        UpdateConnectButtonCaption()
        SetDeviceTabsEnabled(_isConnected)
        UpdateRefreshButtonState()
        Text = If(_isConnected, $"{FORM_TITLE} - connected", FORM_TITLE)
        If _chromeBar IsNot Nothing Then _chromeBar.StatusText = Text
    End Sub

    ''' <summary>Every tab but Connection and Log needs a Box.</summary>
    Private Sub SetDeviceTabsEnabled(enabled As Boolean)
        For Each page As TabPage In tabMain.TabPages
            If page Is tabConnection OrElse page Is tabLog Then Continue For
            For Each child As Control In page.Controls
                child.Enabled = enabled
            Next
        Next
    End Sub

    Private Sub UpdateRefreshButtonState()
        btnRefresh.Enabled = _isConnected OrElse Not ClassGeneralSettingsStore.DoNotUseRENREDEXBox
    End Sub

    Private Sub PopulateComPortDropdown()
        ComboBoxLocalKeyerComPort.Items.Clear()
        ComboBoxLocalKeyerComPort.Items.Add(DISABLE_BOX_ITEM)
        ComboBoxLocalKeyerComPort.Items.Add(NO_PORT_ITEM)
        For Each name As String In SerialPort.GetPortNames().OrderBy(Function(n) n)
            ComboBoxLocalKeyerComPort.Items.Add(New ClassComPortHelper.ComPortInfo With {.PortName = name, .Description = ""})
        Next
    End Sub

    ''' <summary>Refresh while disconnected: the port list again, the choice kept.</summary>
    Private Sub RefreshComPortList()
        _suppressUiEvents = True
        Try
            PopulateComPortDropdown()
        Finally
            _suppressUiEvents = False
        End Try
        LoadConnectionSettings()
        UpdateConnectButtonCaption()
    End Sub

    ''' <summary>The port entry whose device names the Box, -1 when none.</summary>
    Private Function FindAutoDetectComboIndex() As Integer
        For i As Integer = 0 To ComboBoxLocalKeyerComPort.Items.Count - 1
            Dim entry = TryCast(ComboBoxLocalKeyerComPort.Items(i), ClassComPortHelper.ComPortInfo)
            If entry IsNot Nothing AndAlso If(entry.Description, "").IndexOf("OpenShack", StringComparison.OrdinalIgnoreCase) >= 0 Then Return i
        Next
        Return -1
    End Function

    Private Sub PopulateFixedComboItems()
        If cmbPaddle.Items.Count = 0 Then cmbPaddle.Items.AddRange(New Object() {"Iambic A", "Iambic B", "Ultimatic", "Bug"})
        If cmbOrient.Items.Count = 0 Then cmbOrient.Items.AddRange(New Object() {"Normal", "Reverse"})
        If cmbUltiPriority.Items.Count = 0 Then cmbUltiPriority.Items.AddRange(New Object() {"LAST", "DOT", "DASH"})
        If cmbAudioRoute.Items.Count = 0 Then cmbAudioRoute.Items.AddRange(New Object() {"Auto", "Speaker", "Both"})
    End Sub

    Private Sub OnNetworkStatusChanged()
        _isConnected = _network IsNot Nothing AndAlso _network.IsConnected
        UpdateConnectionUi()
        AppendLog(If(_isConnected, "TCP connected", "TCP disconnected"))
    End Sub

    Private Sub OnNetworkError()
        AppendLog("Network error")
    End Sub

    ''' <summary>A show-all answer ended with its B2B line: the form is up to date.</summary>
    Private Sub OnShowAllCompleted()
        _showAllPending = False
        AppendLog("All settings read")
    End Sub

    Private Sub txtLogInput_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        btnLogSend.PerformClick()
    End Sub

#End Region

#Region "Board capabilities"

    Private ReadOnly Property IsS3Board As Boolean
        Get
            Return String.Equals(_boardId, BOARD_S3, StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private ReadOnly Property IsSoloPlus As Boolean
        Get
            Return String.Equals(_boardId, BOARD_SOLO_PLUS, StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private ReadOnly Property HasNoSidetoneMix As Boolean
        Get
            Return IsS3Board OrElse IsSoloPlus
        End Get
    End Property

    Private ReadOnly Property HasPttOutput As Boolean
        Get
            Return Not String.Equals(_mapKeyOut, "NONE", StringComparison.OrdinalIgnoreCase) OrElse _boardFeatures.Contains("PTT")
        End Get
    End Property

    Private ReadOnly Property DigitalMixOnly As Boolean
        Get
            Return String.Equals(_boardMixMode, "DIGITAL", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private ReadOnly Property OutputsActiveHighOnly As Boolean
        Get
            Return String.Equals(_boardOutputs, "ACTIVE-HIGH", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private ReadOnly Property S3KeysConfigurable As Boolean
        Get
            Return IsS3Board AndAlso _keyConfigReportsKey56
        End Get
    End Property

    Private ReadOnly Property S3MacroSlots34Available As Boolean
        Get
            Return _macroReportsSlots34
        End Get
    End Property

    ''' <summary>Ethernet carries the Box's network link now.</summary>
    Private ReadOnly Property EthCarriesNetwork As Boolean
        Get
            Return _ethEnabledOnBox AndAlso _ethLastStatus = "CONNECTED"
        End Get
    End Property

    ''' <summary>On leaving the network: WiFi stays as set when Ethernet carried the Box's network
    ''' or the Box-2-Box link runs over Ethernet.</summary>
    Private Shared Function KeepWifiForEthernet(ethernetSession As Boolean, b2bNet As String) As Boolean
        Return ethernetSession OrElse String.Equals(b2bNet, "ETH", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function FootswitchCommand(enabled As Boolean) As String
        Return If(enabled, "FS:ON", "FS:OFF")
    End Function

    Private Shared Function SpeakerOffCommand(speakerOff As Boolean) As String
        Return If(speakerOff, "AUDIO:PA:OFF", "AUDIO:PA:ON")
    End Function

    ''' <summary>Classic Bluetooth needs a serial link (the radio restarts): refused over the network.</summary>
    Private Function RefuseClassicBluetoothCommand() As Boolean
        If Not _isNetworkMode Then Return False
        AppendLog("Classic Bluetooth can only be switched over USB.")
        Return True
    End Function

    Private Function SidetoneShapeRadios() As List(Of (RadioButton, String))
        Return New List(Of (RadioButton, String)) From {
            (rbSidetoneShapeSine, "SINE"), (rbSidetoneShapeSinePlus, "SINEPLUS"),
            (rbSidetoneShapeCrisp, "CRISP"), (rbSidetoneShapeSquare, "SQUARE")}
    End Function

    ''' <summary>Without a BOARD line soon after SHOW:ALL the board counts as the classic Box.</summary>
    Private Async Sub StartBoardDetectionCheck()
        Dim generation As Integer = Threading.Interlocked.Increment(_boardCheckGeneration)
        Await Task.Delay(3000)
        If generation <> _boardCheckGeneration OrElse IsDisposed OrElse Not _isConnected Then Return
        If _boardSource = BoardDetectionSource.None Then
            _boardSource = BoardDetectionSource.ShowAllFallback
            _boardId = BOARD_A1S
            lblBoardType.Text = BOARD_A1S
        End If
    End Sub

#End Region

#Region "Box lines"

    Private Sub ParseFirmwareVersionLine(line As String)
        _fwName = GetValue(line, "name")
        _fwVersion = GetValue(line, "version")
        _fwBuilt = GetValue(line, "build")
        _fwCommit = GetValue(line, "commit")
        lblFirmwareVersion.Text = Trim($"{_fwName} {_fwVersion} {_fwBuilt}")
        If _boardSource < BoardDetectionSource.FirmwareName AndAlso _fwName.IndexOf("S3", StringComparison.OrdinalIgnoreCase) >= 0 Then
            _boardSource = BoardDetectionSource.FirmwareName
            _boardId = BOARD_S3
        End If
    End Sub

    Private Sub ParseBoardLine(line As String)
        _boardSource = BoardDetectionSource.BoardLine
        _boardId = GetValue(line, "id")
        _boardName = GetValue(line, "name")
        _boardOutputs = GetValue(line, "outputs")
        _boardMixMode = GetValue(line, "mixmode")
        _boardFeatures.Clear()
        For Each feature As String In GetValue(line, "features").Split(","c)
            If feature <> "" Then _boardFeatures.Add(feature)
        Next
        Dim tone = Regex.Match(GetValue(line, "tone"), "(\d+)-(\d+)")
        _boardToneMinHz = If(tone.Success, CInt(tone.Groups(1).Value), SIDETONE_MIN_HZ_BOX)
        _boardToneMaxHz = If(tone.Success, CInt(tone.Groups(2).Value), SIDETONE_MAX_HZ_BOX)
        nudSidetoneFreq.Minimum = _boardToneMinHz
        nudSidetoneFreq.Maximum = _boardToneMaxHz
        lblBoardType.Text = "Device: " & If(_boardName <> "", _boardName, _boardId)
        ' The name box is as wide as its text, so the battery field can follow it.
        lblBoardType.Width = TextRenderer.MeasureText(lblBoardType.Text, lblBoardType.Font).Width + 2
        UpdateS3StatusTexts()
        UpdateBatteryLabel()
        If _boardTabsDetached AndAlso IsS3Board Then
            tabMain.TabPages.Insert(tabMain.TabPages.IndexOf(tabLog), tabS3Board)
            _boardTabsDetached = False
        End If
    End Sub

    Private Sub ParseMapLine(line As String)
        _mapKeyOut = GetValue(line, "keyout")
        _mapTxIn = GetValue(line, "txin")
        _mapFoot = GetValue(line, "foot")
        _mapKey5 = GetValue(line, "key5")
        _mapKey6 = GetValue(line, "key6")
        If _boardSource < BoardDetectionSource.MapLine Then _boardSource = BoardDetectionSource.MapLine
    End Sub

    Private Sub ParseMacLine(line As String)
        _boxMac = GetValue(line, "mac")
        If _boxMac = "" Then _boxMac = line.Substring(5).TrimEnd(">"c).Trim()
        lblMacAddress.Text = _boxMac.ToUpperInvariant()
        ClassHardware.Instance.ConnectedDeviceMAC = lblMacAddress.Text
    End Sub

    Private Sub ParseUsbLine(line As String)
        _usbLinkText = line.Trim("<"c, ">"c)
        UpdateS3StatusTexts()
    End Sub

    Private Sub ParseUsbUpdateLine(line As String)
        _usbUpdateText = line.Trim("<"c, ">"c)
        UpdateS3StatusTexts()
    End Sub

    Private Sub ParseUsbAudioLine(line As String)
        Dim text As String = line.Trim("<"c, ">"c)
        If line.StartsWith("<USB:AUDIO:MIC ") Then
            _usbAudioMicText = text
        ElseIf line.StartsWith("<USB:AUDIO:DIAG ") Then
            _usbAudioDiagText = text
        Else
            _usbAudioSpeakerText = text
        End If
        UpdateS3StatusTexts()
    End Sub

    Private Sub ParseAudioBenchLine(line As String)
        _benchPa = GetValue(line, "pa")
        _benchFault = GetValue(line, "fault")
        UpdateS3StatusTexts()
    End Sub

    Private Sub ParseLedLine(line As String)
        _ledText = line.Trim("<"c, ">"c)
        UpdateS3StatusTexts()
    End Sub

    Private Sub UpdateS3StatusTexts()
        lblS3BoardInfo.Text = Trim($"{_boardId} {_boardName} {_fwVersion}")
        lblS3UsbInfo.Text = Trim($"{_usbLinkText} {_usbUpdateText}")
        lblS3UsbAudioInfo.Text = String.Join(vbCrLf, {_usbAudioSpeakerText, _usbAudioMicText, _usbAudioDiagText}.Where(Function(t) Not String.IsNullOrEmpty(t)))
        lblS3BenchInfo.Text = If(String.IsNullOrEmpty(_benchPa), "", $"PA {_benchPa}" & If(String.IsNullOrEmpty(_benchFault), "", $", fault {_benchFault}"))
        lblS3LedInfo.Text = If(_ledText, "")
    End Sub

    Private Sub SetS3Reply(text As String, isError As Boolean)
        lblS3Reply.Text = text
        lblS3Reply.ForeColor = If(isError, Color.OrangeRed, ClassRemoteControlV2Theme.EngravedLight)
    End Sub

    Private Sub ParseS3ErrorLine(line As String)
        SetS3Reply(line.Trim("<"c, ">"c), True)
        AddEthReply(line, True)
    End Sub

    Private Sub ParseBatteryLine(line As String)
        _batteryStatus = ClassBoxBatteryStatus.Parse(line)
        ClassBoxBatteryStatus.Report(_batteryStatus, "Box settings")
        UpdateBatteryLabel()
    End Sub

    ''' <summary>
    ''' The battery field of the header: shown while a Box that reported a known battery state is
    ''' connected, after the device name and clear of the firmware and MAC fields, in the colour of
    ''' the state, with the full report as its tooltip.
    ''' </summary>
    Private Sub UpdateBatteryLabel()
        Dim status As ClassBoxBatteryStatus = _batteryStatus
        Dim show As Boolean = _isConnected AndAlso status IsNot Nothing AndAlso status.IsKnown
        lblBatteryStatus.Visible = show
        If Not show Then
            ttBluetooth.SetToolTip(lblBatteryStatus, "")
            Return
        End If
        lblBatteryStatus.Text = status.HeaderText()
        lblBatteryStatus.ForeColor = If(status.Warn, ClassRemoteControlV2Theme.StatusAmberText,
                                        If(status.IsCharged, ClassRemoteControlV2Theme.StatusGreenText, ClassRemoteControlV2Theme.TextPrimary))
        ttBluetooth.SetToolTip(lblBatteryStatus, status.ToolTipText())
        lblBatteryStatus.Left = lblBoardType.Right + 4
        lblBatteryStatus.Width = Math.Min(lblFirmwareVersion.Left, lblMacAddress.Left) - 4 - lblBatteryStatus.Left
    End Sub

    ''' <summary>The S3 board's own tab stays out of the tab strip until an S3 board is detected.</summary>
    Private Sub DetachBoardTabs()
        If _boardTabsDetached Then Return
        tabMain.TabPages.Remove(tabS3Board)
        _boardTabsDetached = True
    End Sub

    ''' <summary>Forgets the board of the last connection, so the next one is detected afresh.</summary>
    Private Sub ResetBoardDetection()
        Threading.Interlocked.Increment(_boardCheckGeneration)
        _boardSource = BoardDetectionSource.None
        _boardId = ""
        _boardName = ""
        _boardOutputs = ""
        _boardMixMode = ""
        _boardFeatures.Clear()
        _batteryStatus = Nothing
        lblBoardType.Text = ""
        DetachBoardTabs()
    End Sub

    Private Sub ParseEthLine(line As String)
        _ethReported = True
        Dim enabled As String = GetValue(line, "enabled")
        _ethEnabledOnBox = enabled = "1" OrElse enabled.Equals("ON", StringComparison.OrdinalIgnoreCase)
        _ethLastStatus = GetValue(line, "status").ToUpperInvariant()
        _ethNet = GetValue(line, "net")
        swEthOnOff.Checked = _ethEnabledOnBox
        lblEthStatus.Text = $"Ethernet: {If(_ethLastStatus = "", If(_ethEnabledOnBox, "ON", "OFF"), _ethLastStatus)}"
        If Not _ethFieldsUserEdited Then
            Dim dhcp As String = GetValue(line, "dhcp")
            If dhcp <> "" Then swEthDhcp.Checked = dhcp = "1" OrElse dhcp.Equals("ON", StringComparison.OrdinalIgnoreCase)
            txtEthIp.Text = GetValue(line, "ip")
            txtEthMask.Text = GetValue(line, "mask")
            txtEthGw.Text = GetValue(line, "gw")
            txtEthDns.Text = GetValue(line, "dns")
        End If
        txtEthLive.Text = line.Trim("<"c, ">"c)
    End Sub

    ''' <summary>The last few answers to an Ethernet action, under the Ethernet fields.</summary>
    Private Sub AddEthReply(text As String, isError As Boolean)
        _ethReplies.Add(text)
        While _ethReplies.Count > ETH_REPLY_LINES
            _ethReplies.RemoveAt(0)
        End While
        lblEthReply.Text = String.Join(vbCrLf, _ethReplies)
        lblEthReply.ForeColor = If(isError, Color.OrangeRed, ClassRemoteControlV2Theme.EngravedLight)
    End Sub

    ''' <summary>The Box's full keyer dump: the keyer fields and the volumes.</summary>
    Private Sub ParseKeyerFullDump(line As String)
        ParseKeyerLine(line)
        Dim spk As String = GetValue(line, "SPK")
        If spk <> "" Then SetNudValue(nudSpkVol, spk)
        Dim hp As String = GetValue(line, "HP")
        If hp <> "" Then SetNudValue(nudHpVol, hp)
        Dim swpt = Regex.Match(GetValue(line, "SWPT"), "(\d+)/(\d+)")
        If swpt.Success Then
            SetNudValue(nudSwitchpoint, swpt.Groups(1).Value)
            SetNudValue(nudSwitchpointDash, swpt.Groups(2).Value)
        End If
        Dim pmem As String = GetValue(line, "PMEM")
        If pmem <> "" Then swPauseMemory.Checked = pmem.Equals("ON", StringComparison.OrdinalIgnoreCase)
        Dim aspac As String = GetValue(line, "ASPAC")
        If aspac <> "" Then swAutospace.Checked = aspac.Equals("ON", StringComparison.OrdinalIgnoreCase)
        Dim ext As String = GetValue(line, "1STEXT")
        If ext <> "" Then SetNudValue(nud1stExtension, ext)
        Dim keyout As String = GetValue(line, "keyout")
        If keyout <> "" Then swKeyout.Checked = keyout.Equals("ON", StringComparison.OrdinalIgnoreCase)
    End Sub

    Private Sub ParseAudioLine(line As String)
        Dim spk As String = GetValue(line, "spk_vol")
        If spk <> "" Then SetNudValue(nudSpkVol, spk)
        Dim hp As String = GetValue(line, "hp_vol")
        If hp <> "" Then SetNudValue(nudHpVol, hp)
        Dim route As String = GetValue(line, "route")
        If route <> "" Then
            Dim index As Integer = cmbAudioRoute.Items.Cast(Of Object)().ToList().FindIndex(Function(o) String.Equals(CStr(o), route, StringComparison.OrdinalIgnoreCase))
            If index >= 0 Then cmbAudioRoute.SelectedIndex = index
        End If
        Dim mix As String = GetValue(line, "mix")
        If mix <> "" Then swAudioMix.Checked = mix.Equals("ON", StringComparison.OrdinalIgnoreCase)
        Dim mixVol As String = GetValue(line, "mix_vol")
        If mixVol <> "" Then SetNudValue(nudMixVol, mixVol)
        Dim pa As String = GetValue(line, "pa")
        If pa <> "" Then
            _lastLivePa = pa
            swAudioPaOff.Checked = pa.Equals("OFF", StringComparison.OrdinalIgnoreCase)
            lblAudioPaLive.Text = "PA: " & pa
        End If
    End Sub

    Private Sub ParseAudioKeyLine(line As String)
        _audioKeyReported = True
        Dim enabled As String = GetValue(line, "enabled")
        If enabled <> "" Then swAudioKey.Checked = enabled = "1" OrElse enabled.Equals("ON", StringComparison.OrdinalIgnoreCase)
        If Not _audioKeyFieldsUserEdited Then
            Dim freq As String = GetValue(line, "freq")
            If freq <> "" AndAlso Not freq.Equals("AUTO", StringComparison.OrdinalIgnoreCase) Then SetNudValue(nudAudioKeyFreq, freq)
            Dim afc As String = GetValue(line, "afc")
            If afc <> "" Then swAudioKeyAfc.Checked = afc.Equals("ON", StringComparison.OrdinalIgnoreCase) OrElse afc = "1"
            Dim bw As String = GetValue(line, "bw")
            If bw <> "" Then SetNudValue(nudAudioKeyBw, bw)
            Dim wpm As String = GetValue(line, "wpm")
            If wpm <> "" Then SetNudValue(nudAudioKeyWpm, wpm)
        End If
        Dim tone As String = GetValue(line, "tone")
        Dim toneHz As Integer
        If Integer.TryParse(Regex.Match(tone, "\d+").Value, toneHz) Then _audioKeyLastTone = toneHz
        lblAudioKeyLive.Text = line.Trim("<"c, ">"c)
    End Sub

    Private Sub ParseAudioKeyStatsLine(line As String)
        _audioKeyStatsReported = True
        lblAudioKeyStats.Text = line.Trim("<"c, ">"c)
    End Sub

    ''' <summary>An AUDIOKEY answer that a poll asked for (kept out of the log).</summary>
    Private Function TakeAudioKeyPollReply() As Boolean
        If _audioKeyPollsPending <= 0 Then Return False
        _audioKeyPollsPending -= 1
        Return True
    End Function

    Private Sub ParseBtLine(line As String)
        Dim enabled As String = GetValue(line, "enabled")
        If enabled = "" Then enabled = GetValue(line, "state")
        If enabled <> "" Then
            swBluetoothAudio.Checked = enabled = "1" OrElse enabled.Equals("ON", StringComparison.OrdinalIgnoreCase)
            If swBluetoothAudio.Checked Then _bluetoothRadioActive = True
        End If
        Dim gain As String = GetValue(line, "gain")
        If gain <> "" Then SetNudValue(nudBtGain, gain)
        lblBtStatus.Text = line.Trim("<"c, ">"c)
        UpdateBluetoothUiState()
    End Sub

    Private Sub UpdateBluetoothUiState()
        btnBtPair.Enabled = swBluetoothAudio.Checked AndAlso _isConnected
        btnBtApply.Enabled = _isConnected
        lblBtSerialOnlyHint.Visible = _isNetworkMode
    End Sub

    Private Sub ParseBleLine(line As String)
        _bleReported = True
        Dim enabled As String = GetValue(line, "enabled")
        If enabled <> "" Then swBle.Checked = enabled = "1" OrElse enabled.Equals("ON", StringComparison.OrdinalIgnoreCase)
        _bleDiagText = line.Trim("<"c, ">"c)
        lblBleStatus.Text = _bleDiagText
        UpdateBleUiState()
    End Sub

    Private Sub UpdateBleUiState()
        btnBlePair.Enabled = swBle.Checked AndAlso _isConnected
        btnBleKick.Enabled = swBle.Checked AndAlso _isConnected
        btnBleBondsClear.Enabled = _isConnected
        lblBleDiag.Text = If(_bleDiagText, "")
    End Sub

    Private Sub ParseCtrlLine(line As String)
        _ctrlText = line.Trim("<"c, ">"c)
        AppendLog(_ctrlText)
    End Sub

    Private Sub ParseSidetoneLine(line As String)
        Dim enabled As String = GetValue(line, "enabled")
        If enabled <> "" Then swSidetone.Checked = enabled.Equals("ON", StringComparison.OrdinalIgnoreCase) OrElse enabled = "1"
        Dim freq As String = GetValue(line, "freq")
        If freq <> "" Then SetNudValue(nudSidetoneFreq, freq)
        Dim gain As String = GetValue(line, "gain")
        If gain <> "" Then SetNudValue(nudSidetoneGain, gain)
        Dim mixHp As String = GetValue(line, "mix_hp")
        If mixHp <> "" Then SetNudValue(nudSidetoneMixHp, mixHp)
        Dim mixSpk As String = GetValue(line, "mix_spk")
        If mixSpk <> "" Then SetNudValue(nudSidetoneMixSpk, mixSpk)
        Dim ramp As String = GetValue(line, "ramp")
        If ramp <> "" Then SetNudValue(nudSidetoneRamp, ramp)
        Dim shape As String = GetValue(line, "shape").ToUpperInvariant()
        If shape <> "" Then
            _reportedSidetoneShape = shape
            For Each pair In SidetoneShapeRadios()
                pair.Item1.Checked = pair.Item2 = shape
            Next
        End If
    End Sub

    Private Sub ParseRuntimeLine(line As String)
        Dim warn As String = GetValue(line, "warn")
        lblAudioKeyRuntimeWarn.Text = warn
        lblAudioPaRuntimeWarn.Text = warn
        If warn <> "" Then AppendLog("Box runtime warning: " & warn)
    End Sub

    Private Sub ParsePttLine(line As String)
        Dim enabled As String = GetValue(line, "enabled")
        If enabled <> "" Then swPtt.Checked = enabled.Equals("ON", StringComparison.OrdinalIgnoreCase) OrElse enabled = "1"
        Dim delay As String = GetValue(line, "delay")
        If delay <> "" Then SetNudValue(nudPttDelay, delay)
        Dim lead As String = GetValue(line, "lead")
        If lead <> "" Then SetNudValue(nudPttLead, lead)
        Dim output As String = GetValue(line, "output")
        If output <> "" Then swPttPolarity.Checked = output.StartsWith("ACTIVE-HIGH", StringComparison.OrdinalIgnoreCase) OrElse output.Equals("ACTIVEHIGH", StringComparison.OrdinalIgnoreCase)
    End Sub

    Private Sub ParseFsLine(line As String)
        Dim enabled As String = GetValue(line, "enabled")
        If enabled = "" Then enabled = GetValue(line, "state")
        If enabled <> "" Then swFootswitch.Checked = enabled.Equals("ON", StringComparison.OrdinalIgnoreCase) OrElse enabled = "1"
        lblFsWarn.Text = If(IsSoloPlus AndAlso swFootswitch.Checked, SOLO_PLUS_FS_TOOLTIP, "")
    End Sub

    ''' <summary>"&lt;KEY3=SPKONOFF&gt;": the function of one of the Box's keys.</summary>
    Private Sub ParseKeyConfigLine(line As String)
        Dim m = Regex.Match(line, "<KEY(\d)=([^\s>]+)")
        If Not m.Success Then Return
        Dim key As Integer = CInt(m.Groups(1).Value)
        _reportedKeyFunctions(key) = m.Groups(2).Value.ToUpperInvariant()
        If key >= 5 Then _keyConfigReportsKey56 = True
        ApplyKeyMacroUi()
    End Sub

    ''' <summary>Shows the reported key functions and which key/macro controls the Box takes.</summary>
    Private Sub ApplyKeyMacroUi()
        Dim combos = {(3, cmbKey3), (4, cmbKey4), (5, cmbKey5), (6, cmbKey6)}
        For Each pair In combos
            Dim reported As String = Nothing
            If _reportedKeyFunctions.TryGetValue(pair.Item1, reported) Then
                Dim index As Integer = pair.Item2.Items.Cast(Of Object)().ToList().FindIndex(Function(o) String.Equals(CStr(o), reported, StringComparison.OrdinalIgnoreCase))
                If index >= 0 Then pair.Item2.SelectedIndex = index
            End If
        Next
        cmbKey5.Enabled = S3KeysConfigurable
        cmbKey6.Enabled = S3KeysConfigurable
        For Each control As Control In {txtMacro3, txtMacro4, btnMacro3Set, btnMacro4Set, btnMacro3Clear, btnMacro4Clear}
            control.Enabled = S3MacroSlots34Available
        Next
    End Sub

    ''' <summary>"&lt;MACRO:1 text&gt;": the text stored in one macro slot.</summary>
    Private Sub ParseMacroLine(line As String)
        Dim m = Regex.Match(line, "<MACRO:(\d)\s?(.*?)>?$")
        If Not m.Success Then Return
        Dim slot As Integer = CInt(m.Groups(1).Value)
        If slot >= 3 Then _macroReportsSlots34 = True
        Dim boxes = {txtMacro1, txtMacro2, txtMacro3, txtMacro4}
        If slot >= 1 AndAlso slot <= 4 Then boxes(slot - 1).Text = m.Groups(2).Value
        ApplyKeyMacroUi()
    End Sub

    Private Sub ParseB2bLine(line As String)
        Dim state As String = GetValue(line, "state")
        _b2bIsOn = GetValue(line, "on") = "1" OrElse (state <> "" AndAlso Not state.Equals("off", StringComparison.OrdinalIgnoreCase))
        _b2bNet = GetValue(line, "net")
    End Sub

    Private Sub ShowB2bConfigTakeover()
        AppendLog("Box-2-Box: the far Box has taken over the configuration; settings changed here may be overwritten.")
    End Sub

    Private Sub ParseWifiStatusLine(line As String)
        Dim enabled As String = GetValue(line, "enabled")
        _wifiEnabled = enabled = "1" OrElse enabled.Equals("ON", StringComparison.OrdinalIgnoreCase)
        swWifiOnOff.Checked = _wifiEnabled
        _wifiLastStatus = GetValue(line, "status")
        Dim ssid As String = GetValue(line, "ssid")
        If Not _wifiSsidUserPicked AndAlso ssid <> "" Then cmbWifiSsid.Text = ssid
        Dim ip As String = GetValue(line, "ip")
        If ip <> "" Then txtWifiIp.Text = ip
        Dim mask As String = GetValue(line, "mask")
        If mask <> "" Then txtWifiMask.Text = mask
        Dim gw As String = GetValue(line, "gw")
        If gw <> "" Then txtWifiGw.Text = gw
        Dim dns As String = GetValue(line, "dns")
        If dns <> "" Then txtWifiDns.Text = dns
        Dim dhcp As String = GetValue(line, "dhcp")
        If dhcp <> "" Then swWifiDhcp.Checked = dhcp = "1" OrElse dhcp.Equals("ON", StringComparison.OrdinalIgnoreCase)
        lblWifiStatus.Text = If(_wifiEnabled, $"WiFi: {If(_wifiLastStatus = "", "ON", _wifiLastStatus)}", "WiFi: OFF")
        Dim ipv6 As String = GetValue(line, "ipv6")
        If ipv6 <> "" Then
            _wifiIpv6On = ipv6.Equals("ON", StringComparison.OrdinalIgnoreCase) OrElse ipv6 = "1"
            Dim address As String = GetValue(line, "ipv6_addr")
            UpdateWifiIpv6Ui(If(_wifiIpv6On, "on", "off"), address, _wifiEnabled, _wifiEnabled AndAlso _wifiIpv6On AndAlso address = "")
        End If
    End Sub

    ''' <summary>Shows the IPv6 switch and address; <paramref name="watch"/> keeps asking the Box
    ''' until the address arrives.</summary>
    Private Sub UpdateWifiIpv6Ui(state As String, address As String, wifiOn As Boolean, watch As Boolean)
        swWifiIpv6.Checked = state = "on"
        txtWifiIpv6.Text = If(String.IsNullOrEmpty(address), If(wifiOn AndAlso state = "on", "waiting for an address…", "-"), address)
        If watch Then
            If _ipv6WatchTimer Is Nothing Then _ipv6WatchTimer = New Timer With {.Interval = IPV6_WATCH_INTERVAL_MS}
            _ipv6WatchTriesLeft = IPV6_WATCH_TRIES
            _ipv6WatchTimer.Start()
        Else
            StopIpv6AddressWatch()
        End If
    End Sub

    Private Sub StopIpv6AddressWatch()
        _ipv6WatchTimer?.Stop()
        _ipv6WatchTriesLeft = 0
    End Sub

    Private Sub ParseWifiScanLine(line As String)
        Dim ssid As String = GetValue(line, "SSID")
        If ssid = "" Then Return
        If Not cmbWifiSsid.Items.Contains(ssid) Then cmbWifiSsid.Items.Add(ssid)
        lvWifiScan.Items.Add(New ListViewItem(New String() {ssid, GetValue(line, "RSSI"), GetValue(line, "AUTH")}))
    End Sub

    Private Sub lvWifiScan_DoubleClick(sender As Object, e As EventArgs)
        If lvWifiScan.SelectedItems.Count = 0 Then Return
        cmbWifiSsid.Text = lvWifiScan.SelectedItems(0).Text
        _wifiSsidUserPicked = True
        txtWifiPassword.Focus()
    End Sub

    ''' <summary>WiFi notes about Ethernet: standby while the cable carries the network.</summary>
    Private Sub HandleWifiEthernetNote(line As String)
        _wifiEnabled = False
        swWifiOnOff.Checked = False
        lblWifiStatus.Text = "WiFi: standby - Ethernet carries the Box's network"
        AppendLog(line)
    End Sub

    Private Sub swWifiDhcp_CheckedChanged(sender As Object, e As EventArgs) Handles swWifiDhcp.CheckedChanged
        Dim staticAddress As Boolean = Not swWifiDhcp.Checked
        For Each box As TextBox In {txtWifiIp, txtWifiMask, txtWifiGw, txtWifiDns}
            box.Enabled = staticAddress
        Next
    End Sub

    Private Sub swEthDhcp_CheckedChanged(sender As Object, e As EventArgs) Handles swEthDhcp.CheckedChanged
        Dim staticAddress As Boolean = Not swEthDhcp.Checked
        For Each box As TextBox In {txtEthIp, txtEthMask, txtEthGw, txtEthDns}
            box.Enabled = staticAddress
        Next
        If Not _suppressUiEvents Then _ethFieldsUserEdited = True
    End Sub

    Private Sub EthField_TextChanged(sender As Object, e As EventArgs) Handles txtEthIp.TextChanged, txtEthMask.TextChanged, txtEthGw.TextChanged, txtEthDns.TextChanged
        If Not _suppressUiEvents Then _ethFieldsUserEdited = True
    End Sub

    Private Sub AudioKeyField_Changed(sender As Object, e As EventArgs) Handles nudAudioKeyBw.ValueChanged, nudAudioKeyFreq.ValueChanged, nudAudioKeyWpm.ValueChanged, swAudioKeyAfc.CheckedChanged
        If Not _suppressUiEvents Then _audioKeyFieldsUserEdited = True
    End Sub

    Private Sub cmbWifiSsid_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbWifiSsid.SelectedIndexChanged
        If Not _suppressUiEvents Then _wifiSsidUserPicked = True
    End Sub

    Private Sub swFarnsworth_CheckedChanged(sender As Object, e As EventArgs) Handles swFarnsworth.CheckedChanged
        nudFarnsworth.Enabled = swFarnsworth.Checked
    End Sub

    Private Sub swWatchdog_CheckedChanged(sender As Object, e As EventArgs) Handles swWatchdog.CheckedChanged
        nudWatchdog.Enabled = swWatchdog.Checked
    End Sub

    Private Sub swMixMode_CheckedChanged(sender As Object, e As EventArgs) Handles swMixMode.CheckedChanged
        nudMixVol.Enabled = swMixMode.Checked OrElse DigitalMixOnly
    End Sub

    Private Sub swCwWorldCwPttOut_CheckedChanged(sender As Object, e As EventArgs) Handles swCwWorldCwPttOut.CheckedChanged
        If _suppressUiEvents Then Return
        ClassGeneralSettingsStore.CwWorldAppsCwPttOutEnabled = swCwWorldCwPttOut.Checked
        ClassGeneralSettingsStore.Save()
    End Sub

    Private Async Sub tabMain_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabMain.SelectedIndexChanged
        If Not _isConnected Then Return
        If tabMain.SelectedTab Is tabS3Board Then Await RefreshS3BoardAsync()
    End Sub

#End Region

End Class
End Namespace
