Namespace CW1
Partial Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        ttBluetooth = New ToolTip(components)
        PanelTop = New Panel()
        btnConnect = New ClassRemoteControlV2RigButton()
        lblStatus = New Label()
        lblFirmwareVersion = New TextBox()
        lblMacAddress = New TextBox()
        lblBoardType = New TextBox()
        lblBatteryStatus = New Label()
        btnRefresh = New ClassRemoteControlV2RigButton()
        tabSelector = New ClassRemoteControlV2TabStrip()
        tabMain = New TabControl()
        tabConnection = New TabPage()
        TlpConnection = New TableLayoutPanel()
        LabelComHw = New Label()
        ComboBoxLocalKeyerComPort = New ComboBox()
        LabelHardwareIP = New Label()
        TxtHardwareIP = New TextBox()
        ChkConnectNetwork = New ClassRemoteControlV2CheckBox()
        btnApplyConnection = New ClassRemoteControlV2RigButton()
        lblConnectionTabHint = New Label()
        tabWifi = New TabPage()
        MaterialLabel7 = New Label()
        MaterialLabel1 = New Label()
        swWifiOnOff = New ClassRemoteControlV2CheckBox()
        lblWifiBtHint = New Label()
        lblWifiStatus = New TextBox()
        lblSsid = New Label()
        cmbWifiSsid = New ComboBox()
        btnWifiScan = New ClassRemoteControlV2RigButton()
        lvWifiScan = New ListView()
        txtWifiPassword = New TextBox()
        swWifiDhcp = New ClassRemoteControlV2CheckBox()
        swWifiIpv6 = New ClassRemoteControlV2CheckBox()
        lblWifiIpv6Caption = New Label()
        txtWifiIpv6 = New TextBox()
        txtWifiIp = New TextBox()
        txtWifiMask = New TextBox()
        txtWifiGw = New TextBox()
        txtWifiDns = New TextBox()
        btnWifiApply = New ClassRemoteControlV2RigButton()
        btnWifiConnect = New ClassRemoteControlV2RigButton()
        btnWifiDisconnect = New ClassRemoteControlV2RigButton()
        btnWifiClear = New ClassRemoteControlV2RigButton()
        lblConnectionHint = New Label()
        tabEthernet = New TabPage()
        swEthOnOff = New ClassRemoteControlV2CheckBox()
        lblEthStatus = New Label()
        swEthDhcp = New ClassRemoteControlV2CheckBox()
        txtEthIp = New TextBox()
        txtEthMask = New TextBox()
        txtEthGw = New TextBox()
        txtEthDns = New TextBox()
        btnEthApply = New ClassRemoteControlV2RigButton()
        btnEthShow = New ClassRemoteControlV2RigButton()
        btnEthClear = New ClassRemoteControlV2RigButton()
        lblEthReply = New Label()
        lblEthLiveHeader = New Label()
        txtEthLive = New TextBox()
        lblEthInfo = New Label()
        tabBluetooth = New TabPage()
        lblBleHeader = New Label()
        swBle = New ClassRemoteControlV2CheckBox()
        btnBlePair = New ClassRemoteControlV2RigButton()
        btnBleKick = New ClassRemoteControlV2RigButton()
        btnBleShow = New ClassRemoteControlV2RigButton()
        lblBleStatus = New Label()
        lblBleDiag = New Label()
        btnBleBondsClear = New ClassRemoteControlV2RigButton()
        lblBtS3Notice = New Label()
        tabAudio = New TabPage()
        lblBtGainCaption = New Label()
        MaterialLabel8 = New Label()
        lblBtSwitchConnHint = New Label()
        MaterialLabel5 = New Label()
        MaterialLabel3 = New Label()
        MaterialLabel2 = New Label()
        lblSidetoneHeader = New Label()
        swSidetone = New ClassRemoteControlV2CheckBox()
        lblSidetoneFreq = New Label()
        nudSidetoneFreq = New NumericUpDown()
        lblSidetoneGain = New Label()
        nudSidetoneGain = New NumericUpDown()
        lblSidetoneMixHp = New Label()
        nudSidetoneMixHp = New NumericUpDown()
        lblSidetoneMixSpk = New Label()
        nudSidetoneMixSpk = New NumericUpDown()
        lblSidetoneRamp = New Label()
        nudSidetoneRamp = New NumericUpDown()
        btnSidetoneApply = New ClassRemoteControlV2RigButton()
        lblSidetoneShape = New Label()
        rbSidetoneShapeSine = New ClassRemoteControlV2RadioButton()
        rbSidetoneShapeSinePlus = New ClassRemoteControlV2RadioButton()
        rbSidetoneShapeCrisp = New ClassRemoteControlV2RadioButton()
        rbSidetoneShapeSquare = New ClassRemoteControlV2RadioButton()
        lblVolumeHeader = New Label()
        lblSpkVol = New Label()
        nudSpkVol = New NumericUpDown()
        lblHpVol = New Label()
        nudHpVol = New NumericUpDown()
        btnVolumeApply = New ClassRemoteControlV2RigButton()
        lblLineInHeader = New Label()
        swAudioMix = New ClassRemoteControlV2CheckBox()
        swMixMode = New ClassRemoteControlV2CheckBox()
        lblMixVol = New Label()
        nudMixVol = New NumericUpDown()
        swMixFilter = New ClassRemoteControlV2CheckBox()
        lblFilterLowCut = New Label()
        nudFilterLowCut = New NumericUpDown()
        lblFilterHighCut = New Label()
        nudFilterHighCut = New NumericUpDown()
        btnLineInApply = New ClassRemoteControlV2RigButton()
        lblAudioRoute = New Label()
        cmbAudioRoute = New ComboBox()
        swAudioPaOff = New ClassRemoteControlV2CheckBox()
        lblAudioPaRuntimeWarn = New Label()
        lblAudioPaLive = New Label()
        lblAudioKeyHeader = New Label()
        lblAudioKeyRuntimeWarn = New Label()
        swAudioKey = New ClassRemoteControlV2CheckBox()
        lblAudioKeyFreq = New Label()
        nudAudioKeyFreq = New NumericUpDown()
        lblAudioKeyBw = New Label()
        nudAudioKeyBw = New NumericUpDown()
        lblAudioKeyWpm = New Label()
        nudAudioKeyWpm = New NumericUpDown()
        swAudioKeyAfc = New ClassRemoteControlV2CheckBox()
        btnAudioKeyApply = New ClassRemoteControlV2RigButton()
        btnAudioKeyCenter = New ClassRemoteControlV2RigButton()
        btnAudioKeyStatsReset = New ClassRemoteControlV2RigButton()
        lblAudioKeyLive = New Label()
        lblAudioKeyStats = New Label()
        lblBtHeader = New Label()
        swBluetoothAudio = New ClassRemoteControlV2CheckBox()
        lblBtWifiHint = New Label()
        lblBtStatus = New Label()
        lblBtSerialOnlyHint = New Label()
        nudBtGain = New NumericUpDown()
        btnBtPair = New ClassRemoteControlV2RigButton()
        btnBtApply = New ClassRemoteControlV2RigButton()
        btnBtShow = New ClassRemoteControlV2RigButton()
        tabKeyer = New TabPage()
        lblPaddle = New Label()
        cmbPaddle = New ComboBox()
        lblOrient = New Label()
        cmbOrient = New ComboBox()
        lblWpm = New Label()
        nudWpm = New NumericUpDown()
        lblSwitchpoint = New Label()
        nudSwitchpoint = New NumericUpDown()
        lblSwitchpointDash = New Label()
        nudSwitchpointDash = New NumericUpDown()
        swPauseMemory = New ClassRemoteControlV2CheckBox()
        swFarnsworth = New ClassRemoteControlV2CheckBox()
        nudFarnsworth = New NumericUpDown()
        lblWeight = New Label()
        nudWeight = New NumericUpDown()
        lblRatio = New Label()
        nudRatio = New NumericUpDown()
        lblComp = New Label()
        nudComp = New NumericUpDown()
        swWatchdog = New ClassRemoteControlV2CheckBox()
        nudWatchdog = New NumericUpDown()
        lblUltiPriority = New Label()
        cmbUltiPriority = New ComboBox()
        btnKeyerApply = New ClassRemoteControlV2RigButton()
        btnKeyerReset = New ClassRemoteControlV2RigButton()
        swCwPolarity = New ClassRemoteControlV2CheckBox()
        swPttPolarity = New ClassRemoteControlV2CheckBox()
        lblAnnounceHeader = New Label()
        txtAnnounce = New TextBox()
        swAutospace = New ClassRemoteControlV2CheckBox()
        btnAnnounce = New ClassRemoteControlV2RigButton()
        tabPttCw = New TabPage()
        swKeyout = New ClassRemoteControlV2CheckBox()
        lblKeyoutWarn = New Label()
        swPtt = New ClassRemoteControlV2CheckBox()
        lblPttWarn = New Label()
        swCwWorldCwPttOut = New ClassRemoteControlV2CheckBox()
        lblPttDelay = New Label()
        nudPttDelay = New NumericUpDown()
        lblPttLead = New Label()
        nudPttLead = New NumericUpDown()
        lbl1stExtension = New Label()
        nud1stExtension = New NumericUpDown()
        btnPttDelayLeadApply = New ClassRemoteControlV2RigButton()
        lblPttDuration = New Label()
        nudPttDuration = New NumericUpDown()
        btnPttApply = New ClassRemoteControlV2RigButton()
        btnPttRx = New ClassRemoteControlV2RigButton()
        swFootswitch = New ClassRemoteControlV2CheckBox()
        lblFsWarn = New Label()
        lblTuneDuration = New Label()
        nudTuneDuration = New NumericUpDown()
        btnTune = New ClassRemoteControlV2RigButton()
        btnTuneOff = New ClassRemoteControlV2RigButton()
        tabMacros = New TabPage()
        lblKey3 = New Label()
        cmbKey3 = New ComboBox()
        lblKey4 = New Label()
        cmbKey4 = New ComboBox()
        txtMacro1 = New TextBox()
        btnMacro1Set = New ClassRemoteControlV2RigButton()
        btnMacro1Clear = New ClassRemoteControlV2RigButton()
        txtMacro2 = New TextBox()
        btnMacro2Set = New ClassRemoteControlV2RigButton()
        btnMacro2Clear = New ClassRemoteControlV2RigButton()
        lblKey5 = New Label()
        cmbKey5 = New ComboBox()
        lblKey6 = New Label()
        cmbKey6 = New ComboBox()
        txtMacro3 = New TextBox()
        btnMacro3Set = New ClassRemoteControlV2RigButton()
        btnMacro3Clear = New ClassRemoteControlV2RigButton()
        txtMacro4 = New TextBox()
        btnMacro4Set = New ClassRemoteControlV2RigButton()
        btnMacro4Clear = New ClassRemoteControlV2RigButton()
        tabS3Board = New TabPage()
        lblS3BoardHeader = New Label()
        lblS3BoardInfo = New Label()
        lblS3UsbHeader = New Label()
        lblS3UsbInfo = New Label()
        lblS3ButtonsHeader = New Label()
        lblS3ButtonsInfo = New Label()
        lblS3LedHeader = New Label()
        lblS3LedInfo = New Label()
        btnS3LedRed = New ClassRemoteControlV2RigButton()
        btnS3LedGreen = New ClassRemoteControlV2RigButton()
        btnS3LedBlue = New ClassRemoteControlV2RigButton()
        btnS3LedRestore = New ClassRemoteControlV2RigButton()
        lblS3LedHint = New Label()
        lblS3UsbAudioHeader = New Label()
        lblS3UsbAudioInfo = New Label()
        lblS3UsbAudioNote = New Label()
        lblS3AudioFxInfo = New Label()
        lblS3BenchHeader = New Label()
        lblS3BenchInfo = New Label()
        lblS3BenchNote = New Label()
        lblS3Reply = New Label()
        btnS3Refresh = New ClassRemoteControlV2RigButton()
        tabLog = New TabPage()
        txtOutput = New TextBox()
        PanelLogBottom = New Panel()
        txtLogInput = New TextBox()
        btnLogSend = New ClassRemoteControlV2RigButton()
        PanelTop.SuspendLayout()
        tabMain.SuspendLayout()
        tabConnection.SuspendLayout()
        TlpConnection.SuspendLayout()
        tabWifi.SuspendLayout()
        tabEthernet.SuspendLayout()
        tabBluetooth.SuspendLayout()
        tabAudio.SuspendLayout()
        CType(nudSidetoneFreq, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudSidetoneGain, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudSidetoneMixHp, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudSidetoneMixSpk, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudSidetoneRamp, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudAudioKeyFreq, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudAudioKeyBw, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudAudioKeyWpm, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudSpkVol, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudHpVol, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudMixVol, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudFilterLowCut, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudFilterHighCut, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudBtGain, ComponentModel.ISupportInitialize).BeginInit()
        tabKeyer.SuspendLayout()
        CType(nudWpm, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudSwitchpoint, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudSwitchpointDash, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudFarnsworth, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudWeight, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudRatio, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudComp, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudWatchdog, ComponentModel.ISupportInitialize).BeginInit()
        tabPttCw.SuspendLayout()
        CType(nudPttDelay, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudPttLead, ComponentModel.ISupportInitialize).BeginInit()
        CType(nud1stExtension, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudPttDuration, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudTuneDuration, ComponentModel.ISupportInitialize).BeginInit()
        tabMacros.SuspendLayout()
        tabS3Board.SuspendLayout()
        tabLog.SuspendLayout()
        PanelLogBottom.SuspendLayout()
        SuspendLayout()
        ' 
        ' PanelTop
        ' 
        PanelTop.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        PanelTop.Controls.Add(btnConnect)
        PanelTop.Controls.Add(lblStatus)
        PanelTop.Controls.Add(lblFirmwareVersion)
        PanelTop.Controls.Add(lblMacAddress)
        PanelTop.Controls.Add(lblBoardType)
        PanelTop.Controls.Add(lblBatteryStatus)
        PanelTop.Controls.Add(btnRefresh)
        PanelTop.Location = New Point(3, 49)
        PanelTop.Name = "PanelTop"
        PanelTop.Size = New Size(994, 48)
        PanelTop.TabIndex = 3
        ' 
        ' btnConnect
        ' 
        btnConnect.Location = New Point(6, 6)
        btnConnect.Margin = New Padding(4, 6, 4, 6)
        btnConnect.Name = "btnConnect"
        btnConnect.Size = New Size(140, 36)
        btnConnect.TabIndex = 0
        btnConnect.Caption = "CONNECT"
        ' 
        ' lblStatus
        ' 
        lblStatus.AutoSize = True
        lblStatus.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblStatus.Location = New Point(156, 5)
        lblStatus.Name = "lblStatus"
        lblStatus.Size = New Size(103, 19)
        lblStatus.TabIndex = 1
        lblStatus.Text = "Not connected"
        ' 
        ' lblFirmwareVersion
        ' 
        lblFirmwareVersion.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblFirmwareVersion.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        lblFirmwareVersion.BorderStyle = BorderStyle.None
        lblFirmwareVersion.Font = New Font("Segoe UI", 9F)
        lblFirmwareVersion.ForeColor = Color.FromArgb(CByte(110), CByte(110), CByte(118))
        lblFirmwareVersion.Location = New Point(610, 7)
        lblFirmwareVersion.Name = "lblFirmwareVersion"
        lblFirmwareVersion.ReadOnly = True
        lblFirmwareVersion.Size = New Size(290, 16)
        lblFirmwareVersion.TabIndex = 3
        lblFirmwareVersion.TabStop = False
        ' 
        ' lblMacAddress
        ' 
        lblMacAddress.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblMacAddress.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        lblMacAddress.BorderStyle = BorderStyle.None
        lblMacAddress.Font = New Font("Segoe UI", 9F)
        lblMacAddress.ForeColor = Color.FromArgb(CByte(110), CByte(110), CByte(118))
        lblMacAddress.Location = New Point(610, 25)
        lblMacAddress.Name = "lblMacAddress"
        lblMacAddress.ReadOnly = True
        lblMacAddress.Size = New Size(290, 16)
        lblMacAddress.TabIndex = 4
        lblMacAddress.TabStop = False
        ' 
        ' lblBoardType
        ' 
        lblBoardType.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        lblBoardType.BorderStyle = BorderStyle.None
        lblBoardType.Font = New Font("Segoe UI", 9F)
        lblBoardType.ForeColor = Color.FromArgb(CByte(110), CByte(110), CByte(118))
        lblBoardType.Location = New Point(158, 27)
        lblBoardType.Name = "lblBoardType"
        lblBoardType.ReadOnly = True
        lblBoardType.Size = New Size(340, 16)
        lblBoardType.TabIndex = 5
        lblBoardType.TabStop = False
        ' 
        ' lblBatteryStatus
        ' 
        lblBatteryStatus.AutoEllipsis = True
        lblBatteryStatus.Font = New Font("Segoe UI", 9F)
        lblBatteryStatus.ForeColor = Color.FromArgb(CByte(110), CByte(110), CByte(118))
        lblBatteryStatus.Location = New Point(330, 27)
        lblBatteryStatus.Name = "lblBatteryStatus"
        lblBatteryStatus.Size = New Size(275, 16)
        lblBatteryStatus.TabIndex = 6
        lblBatteryStatus.Visible = False
        ' 
        ' btnRefresh
        ' 
        btnRefresh.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnRefresh.Location = New Point(904, 6)
        btnRefresh.Margin = New Padding(4, 6, 4, 6)
        btnRefresh.Name = "btnRefresh"
        btnRefresh.Size = New Size(84, 36)
        btnRefresh.TabIndex = 2
        btnRefresh.Caption = "REFRESH"
        ' 
        ' tabSelector
        ' 
        tabSelector.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        tabSelector.BaseTabControl = tabMain
        tabSelector.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        tabSelector.Location = New Point(3, 100)
        tabSelector.Name = "tabSelector"
        tabSelector.Size = New Size(994, 30)
        tabSelector.TabIndex = 4
        ' 
        ' tabMain
        ' 
        tabMain.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        tabMain.Controls.Add(tabConnection)
        tabMain.Controls.Add(tabWifi)
        tabMain.Controls.Add(tabEthernet)
        tabMain.Controls.Add(tabBluetooth)
        tabMain.Controls.Add(tabAudio)
        tabMain.Controls.Add(tabKeyer)
        tabMain.Controls.Add(tabPttCw)
        tabMain.Controls.Add(tabMacros)
        tabMain.Controls.Add(tabS3Board)
        tabMain.Controls.Add(tabLog)
        tabMain.Location = New Point(3, 133)
        tabMain.Multiline = True
        tabMain.Name = "tabMain"
        tabMain.SelectedIndex = 0
        tabMain.Size = New Size(994, 586)
        tabMain.TabIndex = 5
        ' 
        ' tabConnection
        ' 
        tabConnection.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        tabConnection.Controls.Add(TlpConnection)
        tabConnection.Controls.Add(lblConnectionTabHint)
        tabConnection.Location = New Point(4, 24)
        tabConnection.Name = "tabConnection"
        tabConnection.Padding = New Padding(8)
        tabConnection.Size = New Size(986, 558)
        tabConnection.TabIndex = 10
        tabConnection.Text = "Connection"
        ' 
        ' TlpConnection
        ' 
        TlpConnection.ColumnCount = 2
        TlpConnection.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30F))
        TlpConnection.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 70F))
        TlpConnection.Controls.Add(LabelComHw, 0, 0)
        TlpConnection.Controls.Add(ComboBoxLocalKeyerComPort, 1, 0)
        TlpConnection.Controls.Add(LabelHardwareIP, 0, 1)
        TlpConnection.Controls.Add(TxtHardwareIP, 1, 1)
        TlpConnection.Controls.Add(ChkConnectNetwork, 1, 2)
        TlpConnection.Controls.Add(btnApplyConnection, 1, 3)
        TlpConnection.Dock = DockStyle.Top
        TlpConnection.Location = New Point(8, 8)
        TlpConnection.Name = "TlpConnection"
        TlpConnection.RowCount = 4
        TlpConnection.RowStyles.Add(New RowStyle(SizeType.Absolute, 46F))
        TlpConnection.RowStyles.Add(New RowStyle(SizeType.Absolute, 46F))
        TlpConnection.RowStyles.Add(New RowStyle(SizeType.Absolute, 38F))
        TlpConnection.RowStyles.Add(New RowStyle(SizeType.Absolute, 46F))
        TlpConnection.Size = New Size(970, 176)
        TlpConnection.TabIndex = 0
        ' 
        ' LabelComHw
        ' 
        LabelComHw.Dock = DockStyle.Fill
        LabelComHw.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LabelComHw.Location = New Point(2, 0)
        LabelComHw.Margin = New Padding(2, 0, 2, 0)
        LabelComHw.Name = "LabelComHw"
        LabelComHw.Size = New Size(287, 46)
        LabelComHw.TabIndex = 0
        LabelComHw.Text = "COM Port"
        LabelComHw.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' ComboBoxLocalKeyerComPort
        ' 
        ComboBoxLocalKeyerComPort.DropDownHeight = 118
        ComboBoxLocalKeyerComPort.DropDownStyle = ComboBoxStyle.DropDownList
        ComboBoxLocalKeyerComPort.DropDownWidth = 612
        ComboBoxLocalKeyerComPort.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        ComboBoxLocalKeyerComPort.FormattingEnabled = True
        ComboBoxLocalKeyerComPort.IntegralHeight = False
        ComboBoxLocalKeyerComPort.Location = New Point(293, 2)
        ComboBoxLocalKeyerComPort.Margin = New Padding(2)
        ComboBoxLocalKeyerComPort.MaxDropDownItems = 4
        ComboBoxLocalKeyerComPort.Name = "ComboBoxLocalKeyerComPort"
        ComboBoxLocalKeyerComPort.Size = New Size(612, 35)
        ComboBoxLocalKeyerComPort.TabIndex = 1
        ' 
        ' LabelHardwareIP
        ' 
        LabelHardwareIP.Dock = DockStyle.Fill
        LabelHardwareIP.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LabelHardwareIP.Location = New Point(2, 46)
        LabelHardwareIP.Margin = New Padding(2, 0, 2, 0)
        LabelHardwareIP.Name = "LabelHardwareIP"
        LabelHardwareIP.Size = New Size(287, 46)
        LabelHardwareIP.TabIndex = 2
        LabelHardwareIP.Text = "Hardware IP Address"
        LabelHardwareIP.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' TxtHardwareIP
        ' 
        TxtHardwareIP.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        TxtHardwareIP.Location = New Point(293, 57)
        TxtHardwareIP.Margin = New Padding(2)
        TxtHardwareIP.Name = "TxtHardwareIP"
        TxtHardwareIP.Size = New Size(675, 23)
        TxtHardwareIP.TabIndex = 3
        ' 
        ' ChkConnectNetwork
        ' 
        ChkConnectNetwork.Anchor = AnchorStyles.Left
        ChkConnectNetwork.AutoSize = True
        ChkConnectNetwork.Location = New Point(291, 92)
        ChkConnectNetwork.Margin = New Padding(0)
        ChkConnectNetwork.Name = "ChkConnectNetwork"
        ChkConnectNetwork.Size = New Size(540, 37)
        ChkConnectNetwork.TabIndex = 4
        ChkConnectNetwork.Text = "Connect hardware through TCP (*for CW Suite only, not for Remote)"
        ' 
        ' btnApplyConnection
        ' 
        btnApplyConnection.Anchor = AnchorStyles.Right
        btnApplyConnection.Location = New Point(839, 132)
        btnApplyConnection.Margin = New Padding(2)
        btnApplyConnection.Name = "btnApplyConnection"
        btnApplyConnection.Size = New Size(129, 36)
        btnApplyConnection.TabIndex = 5
        btnApplyConnection.Caption = "Save & Apply"
        ' 
        ' lblConnectionTabHint
        ' 
        lblConnectionTabHint.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblConnectionTabHint.Location = New Point(16, 200)
        lblConnectionTabHint.Name = "lblConnectionTabHint"
        lblConnectionTabHint.Size = New Size(950, 80)
        lblConnectionTabHint.TabIndex = 1
        lblConnectionTabHint.Text = "Select the COM port for serial connection, or check the TCP checkbox and enter the IP address of the box on WiFi or Ethernet. Click Save && Apply to persist. To disable the OpenShack Box connection completely, select 'Do not use OpenShack Box' in COM Port. To switch back on, select the correct COM port."
        ' 
        ' tabWifi
        ' 
        tabWifi.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        tabWifi.Controls.Add(MaterialLabel7)
        tabWifi.Controls.Add(MaterialLabel1)
        tabWifi.Controls.Add(swWifiOnOff)
        tabWifi.Controls.Add(lblWifiBtHint)
        tabWifi.Controls.Add(lblWifiStatus)
        tabWifi.Controls.Add(lblSsid)
        tabWifi.Controls.Add(cmbWifiSsid)
        tabWifi.Controls.Add(btnWifiScan)
        tabWifi.Controls.Add(lvWifiScan)
        tabWifi.Controls.Add(txtWifiPassword)
        tabWifi.Controls.Add(swWifiDhcp)
        tabWifi.Controls.Add(swWifiIpv6)
        tabWifi.Controls.Add(lblWifiIpv6Caption)
        tabWifi.Controls.Add(txtWifiIpv6)
        tabWifi.Controls.Add(txtWifiIp)
        tabWifi.Controls.Add(txtWifiMask)
        tabWifi.Controls.Add(txtWifiGw)
        tabWifi.Controls.Add(txtWifiDns)
        tabWifi.Controls.Add(btnWifiApply)
        tabWifi.Controls.Add(btnWifiConnect)
        tabWifi.Controls.Add(btnWifiDisconnect)
        tabWifi.Controls.Add(btnWifiClear)
        tabWifi.Controls.Add(lblConnectionHint)
        tabWifi.Location = New Point(4, 24)
        tabWifi.Name = "tabWifi"
        tabWifi.Padding = New Padding(3)
        tabWifi.Size = New Size(986, 558)
        tabWifi.TabIndex = 0
        tabWifi.Text = "WiFi"
        ' 
        ' MaterialLabel7
        ' 
        MaterialLabel7.AutoSize = True
        MaterialLabel7.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Pixel)
        MaterialLabel7.ForeColor = Color.OrangeRed
        MaterialLabel7.Location = New Point(707, 16)
        MaterialLabel7.MaximumSize = New Size(430, 0)
        MaterialLabel7.Name = "MaterialLabel7"
        MaterialLabel7.Size = New Size(263, 17)
        MaterialLabel7.TabIndex = 70
        MaterialLabel7.Text = "Switching Wifi on will switch off Bluetooth."
        MaterialLabel7.Visible = False
        ' 
        ' MaterialLabel1
        ' 
        MaterialLabel1.AutoSize = False
        MaterialLabel1.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        MaterialLabel1.ForeColor = Color.Gray
        MaterialLabel1.Location = New Point(15, 430)
        MaterialLabel1.Name = "MaterialLabel1"
        MaterialLabel1.Size = New Size(955, 38)
        MaterialLabel1.TabIndex = 25
        MaterialLabel1.Text = "Enabling WiFi can disturb Audio. Switch off ""Line-In Mix-Through"" in Audio Settings if Line-In Mix is not needed."
        ' 
        ' swWifiOnOff
        ' 
        swWifiOnOff.AutoSize = True
        swWifiOnOff.Location = New Point(15, 5)
        swWifiOnOff.Margin = New Padding(0)
        swWifiOnOff.Name = "swWifiOnOff"
        swWifiOnOff.Size = New Size(151, 37)
        swWifiOnOff.TabIndex = 26
        swWifiOnOff.Text = "WiFi ON/OFF"
        ' 
        ' lblWifiBtHint
        ' 
        lblWifiBtHint.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblWifiBtHint.Location = New Point(0, 0)
        lblWifiBtHint.Name = "lblWifiBtHint"
        lblWifiBtHint.Size = New Size(100, 23)
        lblWifiBtHint.TabIndex = 27
        ' 
        ' lblWifiStatus
        ' 
        lblWifiStatus.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        lblWifiStatus.ForeColor = Color.FromArgb(CByte(215), CByte(216), CByte(222))
        lblWifiStatus.BorderStyle = BorderStyle.None
        lblWifiStatus.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblWifiStatus.Location = New Point(200, 15)
        lblWifiStatus.Name = "lblWifiStatus"
        lblWifiStatus.ReadOnly = True
        lblWifiStatus.Size = New Size(770, 17)
        lblWifiStatus.TabIndex = 10
        lblWifiStatus.TabStop = False
        lblWifiStatus.Text = "WiFi: unknown"
        ' 
        ' lblSsid
        ' 
        lblSsid.AutoSize = True
        lblSsid.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblSsid.Location = New Point(15, 55)
        lblSsid.Name = "lblSsid"
        lblSsid.Size = New Size(LED_TEST_LEVEL, 17)
        lblSsid.TabIndex = 11
        lblSsid.Text = "SSID:"
        ' 
        ' cmbWifiSsid
        ' 
        cmbWifiSsid.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        cmbWifiSsid.AutoCompleteSource = AutoCompleteSource.ListItems
        cmbWifiSsid.DropDownHeight = 174
        cmbWifiSsid.DropDownStyle = ComboBoxStyle.DropDown
        cmbWifiSsid.DropDownWidth = 121
        cmbWifiSsid.Font = New Font("Microsoft Sans Serif", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        cmbWifiSsid.FormattingEnabled = True
        cmbWifiSsid.IntegralHeight = False
        cmbWifiSsid.Location = New Point(100, 45)
        cmbWifiSsid.MaxDropDownItems = 4
        cmbWifiSsid.Name = "cmbWifiSsid"
        cmbWifiSsid.Size = New Size(350, 49)
        cmbWifiSsid.TabIndex = 12
        ' 
        ' btnWifiScan
        ' 
        btnWifiScan.Location = New Point(470, 50)
        btnWifiScan.Margin = New Padding(4, 6, 4, 6)
        btnWifiScan.Name = "btnWifiScan"
        btnWifiScan.Size = New Size(64, 36)
        btnWifiScan.TabIndex = 13
        btnWifiScan.Caption = "SCAN"
        ' 
        ' lvWifiScan
        ' 
        lvWifiScan.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        lvWifiScan.BackColor = Color.FromArgb(CByte(33), CByte(37), CByte(45))
        lvWifiScan.BorderStyle = BorderStyle.FixedSingle
        lvWifiScan.ForeColor = Color.FromArgb(CByte(215), CByte(216), CByte(222))
        lvWifiScan.Font = New Font("Consolas", 9F)
        lvWifiScan.FullRowSelect = True
        lvWifiScan.GridLines = True
        lvWifiScan.HeaderStyle = ColumnHeaderStyle.Nonclickable
        lvWifiScan.Location = New Point(560, 45)
        lvWifiScan.MultiSelect = False
        lvWifiScan.Name = "lvWifiScan"
        lvWifiScan.Size = New Size(410, 335)
        lvWifiScan.TabIndex = 24
        lvWifiScan.UseCompatibleStateImageBehavior = False
        lvWifiScan.View = View.Details
        ' 
        ' txtWifiPassword
        ' 
        txtWifiPassword.AutoCompleteMode = AutoCompleteMode.None
        txtWifiPassword.AutoCompleteSource = AutoCompleteSource.None
        txtWifiPassword.CharacterCasing = CharacterCasing.Normal
        txtWifiPassword.Font = New Font("Microsoft Sans Serif", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        txtWifiPassword.HideSelection = True
        SetPlaceholderText(txtWifiPassword, "WiFi Password")
        txtWifiPassword.Location = New Point(100, 105)
        txtWifiPassword.MaxLength = 32767
        txtWifiPassword.Name = "txtWifiPassword"
        txtWifiPassword.PasswordChar = Nothing
        txtWifiPassword.ReadOnly = False
        txtWifiPassword.RightToLeft = RightToLeft.No
        txtWifiPassword.SelectedText = ""
        txtWifiPassword.SelectionLength = 0
        txtWifiPassword.SelectionStart = 0
        txtWifiPassword.ShortcutsEnabled = True
        txtWifiPassword.Size = New Size(350, 48)
        txtWifiPassword.TabIndex = 14
        txtWifiPassword.TabStop = False
        txtWifiPassword.TextAlign = HorizontalAlignment.Left
        txtWifiPassword.UseSystemPasswordChar = False
        ' 
        ' swWifiDhcp
        ' 
        swWifiDhcp.AutoSize = True
        swWifiDhcp.Location = New Point(15, 165)
        swWifiDhcp.Margin = New Padding(0)
        swWifiDhcp.Name = "swWifiDhcp"
        swWifiDhcp.Size = New Size(100, 37)
        swWifiDhcp.TabIndex = 15
        swWifiDhcp.Text = "DHCP"
        ' 
        ' swWifiIpv6
        ' 
        swWifiIpv6.AutoSize = True
        swWifiIpv6.Location = New Point(150, 165)
        swWifiIpv6.Margin = New Padding(0)
        swWifiIpv6.Name = "swWifiIpv6"
        swWifiIpv6.Size = New Size(180, 37)
        swWifiIpv6.TabIndex = 16
        swWifiIpv6.Text = "IPv6 (dual-stack)"
        ' 
        ' lblWifiIpv6Caption
        ' 
        lblWifiIpv6Caption.AutoSize = True
        lblWifiIpv6Caption.Location = New Point(15, 478)
        lblWifiIpv6Caption.Name = "lblWifiIpv6Caption"
        lblWifiIpv6Caption.Size = New Size(45, 17)
        lblWifiIpv6Caption.TabIndex = 33
        lblWifiIpv6Caption.Text = "IPv6:"
        ' 
        ' txtWifiIpv6
        ' 
        txtWifiIpv6.BorderStyle = BorderStyle.None
        txtWifiIpv6.Location = New Point(75, 476)
        txtWifiIpv6.Multiline = True
        txtWifiIpv6.Name = "txtWifiIpv6"
        txtWifiIpv6.ReadOnly = True
        txtWifiIpv6.Size = New Size(895, 62)
        txtWifiIpv6.TabIndex = 34
        txtWifiIpv6.TabStop = False
        ' 
        ' txtWifiIp
        ' 
        txtWifiIp.AutoCompleteMode = AutoCompleteMode.None
        txtWifiIp.AutoCompleteSource = AutoCompleteSource.None
        txtWifiIp.CharacterCasing = CharacterCasing.Normal
        txtWifiIp.Font = New Font("Microsoft Sans Serif", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        txtWifiIp.HideSelection = True
        SetPlaceholderText(txtWifiIp, "IP Address")
        txtWifiIp.Location = New Point(15, 215)
        txtWifiIp.MaxLength = 32767
        txtWifiIp.Name = "txtWifiIp"
        txtWifiIp.PasswordChar = Nothing
        txtWifiIp.ReadOnly = False
        txtWifiIp.RightToLeft = RightToLeft.No
        txtWifiIp.SelectedText = ""
        txtWifiIp.SelectionLength = 0
        txtWifiIp.SelectionStart = 0
        txtWifiIp.ShortcutsEnabled = True
        txtWifiIp.Size = New Size(220, 48)
        txtWifiIp.TabIndex = 16
        txtWifiIp.TabStop = False
        txtWifiIp.TextAlign = HorizontalAlignment.Left
        txtWifiIp.UseSystemPasswordChar = False
        ' 
        ' txtWifiMask
        ' 
        txtWifiMask.AutoCompleteMode = AutoCompleteMode.None
        txtWifiMask.AutoCompleteSource = AutoCompleteSource.None
        txtWifiMask.CharacterCasing = CharacterCasing.Normal
        txtWifiMask.Font = New Font("Microsoft Sans Serif", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        txtWifiMask.HideSelection = True
        SetPlaceholderText(txtWifiMask, "Netmask")
        txtWifiMask.Location = New Point(S3_RESTART_POLL_MS, 215)
        txtWifiMask.MaxLength = 32767
        txtWifiMask.Name = "txtWifiMask"
        txtWifiMask.PasswordChar = Nothing
        txtWifiMask.ReadOnly = False
        txtWifiMask.RightToLeft = RightToLeft.No
        txtWifiMask.SelectedText = ""
        txtWifiMask.SelectionLength = 0
        txtWifiMask.SelectionStart = 0
        txtWifiMask.ShortcutsEnabled = True
        txtWifiMask.Size = New Size(220, 48)
        txtWifiMask.TabIndex = 17
        txtWifiMask.TabStop = False
        txtWifiMask.TextAlign = HorizontalAlignment.Left
        txtWifiMask.UseSystemPasswordChar = False
        ' 
        ' txtWifiGw
        ' 
        txtWifiGw.AutoCompleteMode = AutoCompleteMode.None
        txtWifiGw.AutoCompleteSource = AutoCompleteSource.None
        txtWifiGw.CharacterCasing = CharacterCasing.Normal
        txtWifiGw.Font = New Font("Microsoft Sans Serif", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        txtWifiGw.HideSelection = True
        SetPlaceholderText(txtWifiGw, "Gateway")
        txtWifiGw.Location = New Point(15, 275)
        txtWifiGw.MaxLength = 32767
        txtWifiGw.Name = "txtWifiGw"
        txtWifiGw.PasswordChar = Nothing
        txtWifiGw.ReadOnly = False
        txtWifiGw.RightToLeft = RightToLeft.No
        txtWifiGw.SelectedText = ""
        txtWifiGw.SelectionLength = 0
        txtWifiGw.SelectionStart = 0
        txtWifiGw.ShortcutsEnabled = True
        txtWifiGw.Size = New Size(220, 48)
        txtWifiGw.TabIndex = 18
        txtWifiGw.TabStop = False
        txtWifiGw.TextAlign = HorizontalAlignment.Left
        txtWifiGw.UseSystemPasswordChar = False
        ' 
        ' txtWifiDns
        ' 
        txtWifiDns.AutoCompleteMode = AutoCompleteMode.None
        txtWifiDns.AutoCompleteSource = AutoCompleteSource.None
        txtWifiDns.CharacterCasing = CharacterCasing.Normal
        txtWifiDns.Font = New Font("Microsoft Sans Serif", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        txtWifiDns.HideSelection = True
        SetPlaceholderText(txtWifiDns, "DNS Server")
        txtWifiDns.Location = New Point(S3_RESTART_POLL_MS, 275)
        txtWifiDns.MaxLength = 32767
        txtWifiDns.Name = "txtWifiDns"
        txtWifiDns.PasswordChar = Nothing
        txtWifiDns.ReadOnly = False
        txtWifiDns.RightToLeft = RightToLeft.No
        txtWifiDns.SelectedText = ""
        txtWifiDns.SelectionLength = 0
        txtWifiDns.SelectionStart = 0
        txtWifiDns.ShortcutsEnabled = True
        txtWifiDns.Size = New Size(220, 48)
        txtWifiDns.TabIndex = 19
        txtWifiDns.TabStop = False
        txtWifiDns.TextAlign = HorizontalAlignment.Left
        txtWifiDns.UseSystemPasswordChar = False
        ' 
        ' btnWifiApply
        ' 
        btnWifiApply.Location = New Point(15, 340)
        btnWifiApply.Margin = New Padding(4, 6, 4, 6)
        btnWifiApply.Name = "btnWifiApply"
        btnWifiApply.Size = New Size(100, 36)
        btnWifiApply.TabIndex = 20
        btnWifiApply.Caption = "APPLY WIFI"
        ' 
        ' btnWifiConnect
        ' 
        btnWifiConnect.Location = New Point(155, 340)
        btnWifiConnect.Margin = New Padding(4, 6, 4, 6)
        btnWifiConnect.Name = "btnWifiConnect"
        btnWifiConnect.Size = New Size(89, 36)
        btnWifiConnect.TabIndex = 21
        btnWifiConnect.Caption = "CONNECT"
        ' 
        ' btnWifiDisconnect
        ' 
        btnWifiDisconnect.Location = New Point(285, 340)
        btnWifiDisconnect.Margin = New Padding(4, 6, 4, 6)
        btnWifiDisconnect.Name = "btnWifiDisconnect"
        btnWifiDisconnect.Size = New Size(112, 36)
        btnWifiDisconnect.TabIndex = 22
        btnWifiDisconnect.Caption = "DISCONNECT"
        ' 
        ' btnWifiClear
        ' 
        btnWifiClear.Location = New Point(435, 340)
        btnWifiClear.Margin = New Padding(4, 6, 4, 6)
        btnWifiClear.Name = "btnWifiClear"
        btnWifiClear.Size = New Size(66, 36)
        btnWifiClear.TabIndex = 23
        btnWifiClear.Caption = "CLEAR"
        ' 
        ' lblConnectionHint
        ' 
        lblConnectionHint.AutoSize = False
        lblConnectionHint.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        lblConnectionHint.ForeColor = Color.Gray
        lblConnectionHint.Location = New Point(15, 405)
        lblConnectionHint.Name = "lblConnectionHint"
        lblConnectionHint.Size = New Size(955, 17)
        lblConnectionHint.TabIndex = 24
        lblConnectionHint.Text = "Use Settings in Main Menu to switch connection between serial and network."
        ' 
        ' tabEthernet
        ' 
        tabEthernet.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        tabEthernet.Controls.Add(swEthOnOff)
        tabEthernet.Controls.Add(lblEthStatus)
        tabEthernet.Controls.Add(swEthDhcp)
        tabEthernet.Controls.Add(txtEthIp)
        tabEthernet.Controls.Add(txtEthMask)
        tabEthernet.Controls.Add(txtEthGw)
        InitializeComponentPart2()
        InitializeComponentPart3()
        InitializeComponentPart4()
    End Sub

End Class
End Namespace
