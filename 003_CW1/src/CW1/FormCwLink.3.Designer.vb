Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace CW1
Partial Public Class FormCwLink
    Inherits ClassRemoteControlV2FormBase
#Region "Windows Form Designer generated code"

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Tips = New ToolTip(components)
        GrpScenario = New ClassRemoteControlV2GroupBox()
        LblLocationCaption = New Label()
        CmbLocation = New ComboBox()
        RbSetupOperator = New ClassRemoteControlV2RadioButton()
        RbSetupStation = New ClassRemoteControlV2RadioButton()
        RbSetupStandalone = New ClassRemoteControlV2RadioButton()
        LblScenarioCaption = New Label()
        CmbScenario = New ComboBox()
        LblScenarioDesc = New Label()
        PicScenario = New PictureBox()
        TabSelector = New ClassRemoteControlV2TabStrip()
        Tabs = New TabControl()
        TabLink = New TabPage()
        TabFlex = New TabPage()
        TabK4 = New TabPage()
        TabBox = New TabPage()
        TabB2b = New TabPage()
        TabStatus = New TabPage()
        TabAdvanced = New TabPage()
        LblListenPort = New Label()
        TxtListenPort = New TextBox()
        LblTargetHost = New Label()
        TxtTargetHost = New TextBox()
        LblTargetPort = New Label()
        TxtTargetPort = New TextBox()
        LblAuthKey = New Label()
        TxtAuthKey = New TextBox()
        ChkShowKey = New ClassRemoteControlV2CheckBox()
        LblRemoteTarget = New Label()
        CmbRemoteTarget = New ComboBox()
        BtnSetupStationBox = New ClassRemoteControlV2RigButton()
        LblJbFloor = New Label()
        TxtJbFloor = New TextBox()
        LblMode = New Label()
        CmbMode = New ComboBox()
        LblRelays = New Label()
        TxtRelays = New TextBox()
        LblLinkHint = New Label()
        GrpAddresses = New ClassRemoteControlV2GroupBox()
        TxtAddresses = New TextBox()
        BtnCopyAddresses = New ClassRemoteControlV2RigButton()
        LblFlexHost = New Label()
        TxtFlexHost = New TextBox()
        LblFlexPort = New Label()
        TxtFlexPort = New TextBox()
        LblStation = New Label()
        CmbStation = New ComboBox()
        LblFlexState = New Label()
        ChkFootswitch = New ClassRemoteControlV2CheckBox()
        BtnPtt = New ClassRemoteControlV2RigButton()
        LblPttState = New Label()
        BtnDecoder = New ClassRemoteControlV2RigButton()
        BtnKeyer = New ClassRemoteControlV2RigButton()
        LblK4Host = New Label()
        TxtK4Host = New TextBox()
        LblK4Port = New Label()
        TxtK4Port = New TextBox()
        LblK4Password = New Label()
        TxtK4Password = New TextBox()
        ChkK4ShowPassword = New ClassRemoteControlV2CheckBox()
        LblK4State = New Label()
        ChkK4Footswitch = New ClassRemoteControlV2CheckBox()
        LblB2bRole = New Label()
        CmbB2bRole = New ComboBox()
        LblB2bMode = New Label()
        CmbB2bMode = New ComboBox()
        ChkB2bEnable = New ClassRemoteControlV2CheckBox()
        LblB2bTarget = New Label()
        TxtB2bTarget = New TextBox()
        LblB2bTargetPort = New Label()
        TxtB2bTargetPort = New TextBox()
        LblB2bAuth = New Label()
        TxtB2bAuth = New TextBox()
        ChkB2bShowKey = New ClassRemoteControlV2CheckBox()
        LblB2bProf = New Label()
        CmbB2bProf = New ComboBox()
        LblB2bJbMin = New Label()
        TxtB2bJbMin = New TextBox()
        ChkB2bUdp = New ClassRemoteControlV2CheckBox()
        LblB2bUdpInt = New Label()
        CmbB2bUdpInt = New ComboBox()
        BtnB2bApply = New ClassRemoteControlV2RigButton()
        BtnB2bRefresh = New ClassRemoteControlV2RigButton()
        BtnB2bResetStats = New ClassRemoteControlV2RigButton()
        LblB2bWifiState = New Label()
        TxtB2bStatus = New TextBox()
        LblComPort = New Label()
        CmbComPort = New ComboBox()
        ChkEmulatorSidetone = New ClassRemoteControlV2CheckBox()
        LblEmulatorOutput = New Label()
        CmbEmulatorOutput = New ComboBox()
        LblEmulatorVolume = New Label()
        TrkEmulatorSidetone = New TrackBar()
        LblEmulatorVolumeValue = New Label()
        LblBoxState = New Label()
        LblBoxTabHint = New Label()
        LblClientState = New Label()
        LblRtt = New Label()
        LblJb = New Label()
        LblEdges = New Label()
        LblUdp = New Label()
        BtnStatusRefresh = New ClassRemoteControlV2RigButton()
        BtnStatusResetStats = New ClassRemoteControlV2RigButton()
        TxtLog = New TextBox()
        LblAdvancedHeader = New Label()
        ChkShortcutDesktop = New ClassRemoteControlV2CheckBox()
        ChkShortcutStartup = New ClassRemoteControlV2CheckBox()
        LblAdvancedHint = New Label()
        BtnStart = New ClassRemoteControlV2RigButton()
        LblRunState = New Label()
        GrpScenario.SuspendLayout()
        Tabs.SuspendLayout()
        TabLink.SuspendLayout()
        TabFlex.SuspendLayout()
        TabK4.SuspendLayout()
        TabBox.SuspendLayout()
        TabB2b.SuspendLayout()
        TabStatus.SuspendLayout()
        TabAdvanced.SuspendLayout()
        GrpAddresses.SuspendLayout()
        CType(TrkEmulatorSidetone, ComponentModel.ISupportInitialize).BeginInit()
        CType(PicScenario, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' GrpScenario
        ' 
        GrpScenario.Controls.Add(LblLocationCaption)
        GrpScenario.Controls.Add(CmbLocation)
        GrpScenario.Controls.Add(RbSetupOperator)
        GrpScenario.Controls.Add(RbSetupStation)
        GrpScenario.Controls.Add(RbSetupStandalone)
        GrpScenario.Controls.Add(LblScenarioCaption)
        GrpScenario.Controls.Add(CmbScenario)
        GrpScenario.Controls.Add(LblScenarioDesc)
        GrpScenario.Controls.Add(PicScenario)
        GrpScenario.Location = New Point(12, 54)
        GrpScenario.Name = "GrpScenario"
        GrpScenario.Size = New Size(740, 250)
        GrpScenario.TabIndex = 0
        GrpScenario.TabStop = False
        GrpScenario.Text = "Setup"
        ' 
        ' LblLocationCaption
        ' 
        LblLocationCaption.AutoSize = True
        LblLocationCaption.Location = New Point(14, 33)
        LblLocationCaption.Name = "LblLocationCaption"
        LblLocationCaption.Size = New Size(146, 15)
        LblLocationCaption.TabIndex = 0
        LblLocationCaption.Text = "What do you want to set up?"
        ' 
        ' CmbLocation
        ' 
        CmbLocation.DropDownStyle = ComboBoxStyle.DropDownList
        CmbLocation.Location = New Point(110, 30)
        CmbLocation.Name = "CmbLocation"
        CmbLocation.Size = New Size(280, 23)
        CmbLocation.TabIndex = 1
        CmbLocation.Visible = False
        ' 
        ' RbSetupOperator
        ' 
        RbSetupOperator.AutoSize = True
        RbSetupOperator.Location = New Point(180, 30)
        RbSetupOperator.Name = "RbSetupOperator"
        RbSetupOperator.Size = New Size(145, 19)
        RbSetupOperator.TabIndex = 1
        RbSetupOperator.Text = "Operator computer"
        ' 
        ' RbSetupStation
        ' 
        RbSetupStation.AutoSize = True
        RbSetupStation.Location = New Point(352, 30)
        RbSetupStation.Name = "RbSetupStation"
        RbSetupStation.Size = New Size(140, 19)
        RbSetupStation.TabIndex = 2
        RbSetupStation.Text = "Computer at the radio"
        ' 
        ' RbSetupStandalone
        ' 
        RbSetupStandalone.AutoSize = True
        RbSetupStandalone.Location = New Point(520, 30)
        RbSetupStandalone.Name = "RbSetupStandalone"
        RbSetupStandalone.Size = New Size(130, 19)
        RbSetupStandalone.TabIndex = 3
        RbSetupStandalone.Text = "Standalone BrateNia Box"
        ' 
        ' LblScenarioCaption
        ' 
        LblScenarioCaption.AutoSize = True
        LblScenarioCaption.Location = New Point(14, 66)
        LblScenarioCaption.Name = "LblScenarioCaption"
        LblScenarioCaption.Size = New Size(135, 15)
        LblScenarioCaption.TabIndex = 4
        LblScenarioCaption.Text = "This computer will:"
        ' 
        ' CmbScenario
        ' 
        CmbScenario.DropDownStyle = ComboBoxStyle.DropDownList
        CmbScenario.Location = New Point(180, 62)
        CmbScenario.Name = "CmbScenario"
        CmbScenario.Size = New Size(544, 23)
        CmbScenario.TabIndex = 5
        ' 
        ' LblScenarioDesc
        ' 
        LblScenarioDesc.Location = New Point(14, 94)
        LblScenarioDesc.Name = "LblScenarioDesc"
        LblScenarioDesc.Size = New Size(710, 44)
        LblScenarioDesc.TabIndex = 6
        LblScenarioDesc.Text = ""
        ' 
        ' PicScenario
        ' 
        PicScenario.Location = New Point(14, 140)
        PicScenario.Name = "PicScenario"
        PicScenario.Size = New Size(712, 104)
        PicScenario.SizeMode = PictureBoxSizeMode.Zoom
        PicScenario.TabIndex = 7
        PicScenario.TabStop = False
        ' 
        ' TabSelector
        ' 
        TabSelector.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        TabSelector.BaseTabControl = Tabs
        TabSelector.Font = New Font("Segoe UI", 13.0F, FontStyle.Regular, GraphicsUnit.Pixel)
        TabSelector.Location = New Point(12, 312)
        TabSelector.Name = "TabSelector"
        TabSelector.Size = New Size(740, 30)
        TabSelector.TabIndex = 4
        ' 
        ' Tabs
        ' 
        Tabs.Controls.Add(TabLink)
        Tabs.Controls.Add(TabFlex)
        Tabs.Controls.Add(TabK4)
        Tabs.Controls.Add(TabBox)
        Tabs.Controls.Add(TabB2b)
        Tabs.Controls.Add(TabStatus)
        Tabs.Controls.Add(TabAdvanced)
        Tabs.Location = New Point(12, 342)
        Tabs.Name = "Tabs"
        Tabs.SelectedIndex = 0
        Tabs.Size = New Size(740, 348)
        Tabs.TabIndex = 1
        ' 
        ' TabLink
        ' 
        TabLink.Controls.Add(LblListenPort)
        TabLink.Controls.Add(TxtListenPort)
        TabLink.Controls.Add(LblTargetHost)
        TabLink.Controls.Add(TxtTargetHost)
        TabLink.Controls.Add(LblTargetPort)
        TabLink.Controls.Add(TxtTargetPort)
        TabLink.Controls.Add(LblAuthKey)
        TabLink.Controls.Add(TxtAuthKey)
        TabLink.Controls.Add(ChkShowKey)
        TabLink.Controls.Add(LblRemoteTarget)
        TabLink.Controls.Add(CmbRemoteTarget)
        TabLink.Controls.Add(BtnSetupStationBox)
        TabLink.Controls.Add(LblJbFloor)
        TabLink.Controls.Add(TxtJbFloor)
        TabLink.Controls.Add(LblMode)
        TabLink.Controls.Add(CmbMode)
        TabLink.Controls.Add(LblRelays)
        TabLink.Controls.Add(TxtRelays)
        TabLink.Controls.Add(LblLinkHint)
        TabLink.Controls.Add(GrpAddresses)
        TabLink.Name = "TabLink"
        TabLink.Padding = New Padding(3)
        TabLink.Text = "Link"
        ' 
        ' LblListenPort
        ' 
        LblListenPort.AutoSize = True
        LblListenPort.Location = New Point(16, 22)
        LblListenPort.Name = "LblListenPort"
        LblListenPort.Size = New Size(130, 15)
        LblListenPort.TabIndex = 0
        LblListenPort.Text = "Incoming port:"
        TxtListenPort.Location = New Point(180, 19)
        TxtListenPort.Name = "TxtListenPort"
        TxtListenPort.Size = New Size(80, 23)
        TxtListenPort.TabIndex = 1
        LblTargetHost.AutoSize = True
        LblTargetHost.Location = New Point(16, 22)
        LblTargetHost.Name = "LblTargetHost"
        LblTargetHost.Size = New Size(100, 15)
        LblTargetHost.TabIndex = 2
        LblTargetHost.Text = "Station address:"
        TxtTargetHost.Location = New Point(180, 19)
        TxtTargetHost.Name = "TxtTargetHost"
        TxtTargetHost.Size = New Size(240, 23)
        TxtTargetHost.TabIndex = 3
        LblTargetPort.AutoSize = True
        LblTargetPort.Location = New Point(440, 22)
        LblTargetPort.Name = "LblTargetPort"
        LblTargetPort.Size = New Size(35, 15)
        LblTargetPort.TabIndex = 4
        LblTargetPort.Text = "Station port:"
        TxtTargetPort.Location = New Point(535, 19)
        TxtTargetPort.Name = "TxtTargetPort"
        TxtTargetPort.Size = New Size(70, 23)
        TxtTargetPort.TabIndex = 5
        LblAuthKey.AutoSize = True
        LblAuthKey.Location = New Point(16, 56)
        LblAuthKey.Name = "LblAuthKey"
        LblAuthKey.Size = New Size(140, 15)
        LblAuthKey.TabIndex = 6
        LblAuthKey.Text = "Link password:"
        TxtAuthKey.Location = New Point(180, 53)
        TxtAuthKey.MaxLength = 64
        TxtAuthKey.Name = "TxtAuthKey"
        TxtAuthKey.Size = New Size(340, 23)
        TxtAuthKey.TabIndex = 7
        TxtAuthKey.UseSystemPasswordChar = True
        ' 
        ' ChkShowKey
        ' 
        ChkShowKey.AutoSize = True
        ChkShowKey.Location = New Point(530, 55)
        ChkShowKey.Name = "ChkShowKey"
        ChkShowKey.Size = New Size(60, 19)
        ChkShowKey.TabIndex = 8
        ChkShowKey.Text = "Show"
        ' 
        ' LblRemoteTarget
        ' 
        LblRemoteTarget.AutoSize = True
        LblRemoteTarget.Location = New Point(16, 124)
        LblRemoteTarget.Name = "LblRemoteTarget"
        LblRemoteTarget.Size = New Size(94, 15)
        LblRemoteTarget.TabIndex = 12
        LblRemoteTarget.Text = "At the radio, CW goes to:"
        ' 
        ' CmbRemoteTarget
        ' 
        CmbRemoteTarget.DropDownStyle = ComboBoxStyle.DropDownList
        CmbRemoteTarget.Location = New Point(180, 121)
        CmbRemoteTarget.Name = "CmbRemoteTarget"
        CmbRemoteTarget.Size = New Size(260, 23)
        CmbRemoteTarget.TabIndex = 13
        ' 
        ' BtnSetupStationBox
        ' 
        BtnSetupStationBox.Location = New Point(454, 119)
        BtnSetupStationBox.Name = "BtnSetupStationBox"
        BtnSetupStationBox.Size = New Size(170, 28)
        BtnSetupStationBox.TabIndex = 14
        BtnSetupStationBox.Caption = "Configure station Box…"
        ' 
        ' LblJbFloor
        ' 
        LblJbFloor.AutoSize = True
        LblJbFloor.Location = New Point(16, 90)
        LblJbFloor.Name = "LblJbFloor"
        LblJbFloor.Size = New Size(140, 15)
        LblJbFloor.TabIndex = 9
        LblJbFloor.Text = "Minimum timing buffer (ms):"
        ' 
        ' TxtJbFloor
        ' 
        TxtJbFloor.Location = New Point(210, 87)
        TxtJbFloor.Name = "TxtJbFloor"
        TxtJbFloor.Size = New Size(80, 23)
        TxtJbFloor.TabIndex = 10
        LblMode.AutoSize = True
        LblMode.Location = New Point(310, 90)
        LblMode.Name = "LblMode"
        LblMode.Size = New Size(41, 15)
        LblMode.TabIndex = 11
        LblMode.Text = "Connection:"
        ' 
        ' CmbMode
        ' 
        CmbMode.DropDownStyle = ComboBoxStyle.DropDownList
        CmbMode.Location = New Point(390, 87)
        CmbMode.Name = "CmbMode"
        CmbMode.Size = New Size(150, 23)
        CmbMode.TabIndex = 12
        LblRelays.AutoSize = True
        LblRelays.Location = New Point(16, 124)
        LblRelays.Name = "LblRelays"
        LblRelays.Size = New Size(100, 15)
        LblRelays.TabIndex = 13
        LblRelays.Text = "Relay list (CSV):"
        ' 
        ' TxtRelays
        ' 
        TxtRelays.Location = New Point(180, 121)
        TxtRelays.Name = "TxtRelays"
        SetPlaceholderText(TxtRelays, "relay.example:7373")
        TxtRelays.Size = New Size(420, 23)
        TxtRelays.TabIndex = 14
        ' 
        ' LblLinkHint
        ' 
        LblLinkHint.Location = New Point(16, 158)
        LblLinkHint.Name = "LblLinkHint"
        LblLinkHint.Size = New Size(372, 150)
        LblLinkHint.TabIndex = 15
        LblLinkHint.Text = ""
        ' 
        ' GrpAddresses
        ' 
        GrpAddresses.Controls.Add(TxtAddresses)
        GrpAddresses.Controls.Add(BtnCopyAddresses)
        GrpAddresses.Location = New Point(398, 152)
        GrpAddresses.Name = "GrpAddresses"
        GrpAddresses.Size = New Size(326, 156)
        GrpAddresses.TabIndex = 16
        GrpAddresses.TabStop = False
        GrpAddresses.Text = "Give one of these addresses to the operator"
        ' 
        ' TxtAddresses
        ' 
        TxtAddresses.Font = New Font("Consolas", 9.5F)
        TxtAddresses.Location = New Point(14, 30)
        TxtAddresses.Multiline = True
        TxtAddresses.Name = "TxtAddresses"
        TxtAddresses.ReadOnly = True
        TxtAddresses.ScrollBars = ScrollBars.Both
        TxtAddresses.Size = New Size(298, 86)
        TxtAddresses.TabIndex = 0
        TxtAddresses.WordWrap = False
        BtnCopyAddresses.Location = New Point(212, PttMaxSeconds)
        BtnCopyAddresses.Name = "BtnCopyAddresses"
        BtnCopyAddresses.Size = New Size(100, 26)
        BtnCopyAddresses.TabIndex = 1
        BtnCopyAddresses.Caption = "Copy"
        ' 
        ' TabFlex
        ' 
        TabFlex.Controls.Add(LblFlexHost)
        TabFlex.Controls.Add(TxtFlexHost)
        TabFlex.Controls.Add(LblFlexPort)
        TabFlex.Controls.Add(TxtFlexPort)
        TabFlex.Controls.Add(LblStation)
        TabFlex.Controls.Add(CmbStation)
        TabFlex.Controls.Add(LblFlexState)
        TabFlex.Controls.Add(ChkFootswitch)
        TabFlex.Controls.Add(BtnPtt)
        TabFlex.Controls.Add(LblPttState)
        TabFlex.Controls.Add(BtnDecoder)
        TabFlex.Controls.Add(BtnKeyer)
        TabFlex.Name = "TabFlex"
        TabFlex.Padding = New Padding(3)
        TabFlex.Text = "FlexRadio"
        LblFlexHost.AutoSize = True
        LblFlexHost.Location = New Point(16, 22)
        LblFlexHost.Name = "LblFlexHost"
        LblFlexHost.Size = New Size(100, 15)
        LblFlexHost.TabIndex = 0
        LblFlexHost.Text = "FlexRadio address:"
        TxtFlexHost.Location = New Point(180, 19)
        TxtFlexHost.Name = "TxtFlexHost"
        TxtFlexHost.Size = New Size(220, 23)
        TxtFlexHost.TabIndex = 1
        LblFlexPort.AutoSize = True
        LblFlexPort.Location = New Point(420, 22)
        LblFlexPort.Name = "LblFlexPort"
        LblFlexPort.Size = New Size(35, 15)
        LblFlexPort.TabIndex = 2
        LblFlexPort.Text = "Control port:"
        TxtFlexPort.Location = New Point(520, 19)
        TxtFlexPort.Name = "TxtFlexPort"
        TxtFlexPort.Size = New Size(70, 23)
        TxtFlexPort.TabIndex = 3
        LblStation.AutoSize = True
        LblStation.Location = New Point(16, 56)
        LblStation.Name = "LblStation"
        LblStation.Size = New Size(80, 15)
        LblStation.TabIndex = 4
        LblStation.Text = "SmartSDR station:"
        CmbStation.DropDownStyle = ComboBoxStyle.DropDownList
        CmbStation.Location = New Point(180, 53)
        CmbStation.Name = "CmbStation"
        CmbStation.Size = New Size(220, 23)
        CmbStation.TabIndex = 5
        LblFlexState.Location = New Point(16, 92)
        LblFlexState.Name = "LblFlexState"
        LblFlexState.Size = New Size(700, 40)
        LblFlexState.TabIndex = 6
        LblFlexState.Text = "Not connected. Start SmartSDR or Maestro and make sure one station has transmit control."
        ' 
        ' ChkFootswitch
        ' 
        ChkFootswitch.AutoSize = True
        ChkFootswitch.Checked = True
        ChkFootswitch.Location = New Point(16, 142)
        ChkFootswitch.Name = "ChkFootswitch"
        ChkFootswitch.Size = New Size(190, 19)
        ChkFootswitch.TabIndex = 7
        ChkFootswitch.Text = "Use footswitch for voice PTT"
        BtnPtt.Location = New Point(240, 136)
        BtnPtt.Name = "BtnPtt"
        BtnPtt.Size = New Size(110, 30)
        BtnPtt.TabIndex = 8
        BtnPtt.Caption = "Hold for PTT"
        LblPttState.AutoSize = True
        LblPttState.Location = New Point(366, 143)
        LblPttState.Name = "LblPttState"
        LblPttState.Size = New Size(40, 15)
        LblPttState.TabIndex = 9
        LblPttState.Text = "● RX"
        BtnDecoder.Location = New Point(16, 180)
        BtnDecoder.Name = "BtnDecoder"
        BtnDecoder.Size = New Size(110, 30)
        BtnDecoder.TabIndex = 10
        BtnDecoder.Caption = "Open Decoder"
        BtnKeyer.Location = New Point(140, 180)
        BtnKeyer.Name = "BtnKeyer"
        BtnKeyer.Size = New Size(110, 30)
        BtnKeyer.TabIndex = 11
        BtnKeyer.Caption = "Open Keyer"
        ' 
        ' TabK4
        ' 
        TabK4.Controls.Add(LblK4Host)
        TabK4.Controls.Add(TxtK4Host)
        TabK4.Controls.Add(LblK4Port)
        TabK4.Controls.Add(TxtK4Port)
        TabK4.Controls.Add(LblK4Password)
        TabK4.Controls.Add(TxtK4Password)
        TabK4.Controls.Add(ChkK4ShowPassword)
        TabK4.Controls.Add(LblK4State)
        TabK4.Controls.Add(ChkK4Footswitch)
        TabK4.Name = "TabK4"
        TabK4.Padding = New Padding(3)
        TabK4.Text = "Elecraft K4"
        LblK4Host.AutoSize = True
        LblK4Host.Location = New Point(16, 22)
        LblK4Host.Name = "LblK4Host"
        LblK4Host.Size = New Size(100, 15)
        LblK4Host.TabIndex = 0
        LblK4Host.Text = "K4 address:"
        TxtK4Host.Location = New Point(180, 19)
        TxtK4Host.Name = "TxtK4Host"
        TxtK4Host.Size = New Size(220, 23)
        TxtK4Host.TabIndex = 1
        LblK4Port.AutoSize = True
        LblK4Port.Location = New Point(420, 22)
        LblK4Port.Name = "LblK4Port"
        LblK4Port.Size = New Size(35, 15)
        LblK4Port.TabIndex = 2
        LblK4Port.Text = "Remote port:"
        TxtK4Port.Location = New Point(520, 19)
        TxtK4Port.Name = "TxtK4Port"
        TxtK4Port.Size = New Size(70, 23)
        TxtK4Port.TabIndex = 3
        LblK4Password.AutoSize = True
        LblK4Password.Location = New Point(16, 56)
        LblK4Password.Name = "LblK4Password"
        LblK4Password.Size = New Size(100, 15)
        LblK4Password.TabIndex = 4
        LblK4Password.Text = "Remote password:"
        TxtK4Password.Location = New Point(180, 53)
        TxtK4Password.Name = "TxtK4Password"
        TxtK4Password.Size = New Size(220, 23)
        TxtK4Password.TabIndex = 5
        TxtK4Password.UseSystemPasswordChar = True
        ChkK4ShowPassword.AutoSize = True
        ChkK4ShowPassword.Location = New Point(420, 52)
        ChkK4ShowPassword.Name = "ChkK4ShowPassword"
        ChkK4ShowPassword.Size = New Size(60, 19)
        ChkK4ShowPassword.TabIndex = 6
        ChkK4ShowPassword.Text = "Show"
        LblK4State.Location = New Point(16, 92)
        LblK4State.Name = "LblK4State"
        LblK4State.Size = New Size(700, 40)
        LblK4State.TabIndex = 7
        LblK4State.Text = "Not connected. Enable remote connections on the K4 and enter its remote password above."
        ' 
        ' ChkK4Footswitch
        ' 
        ChkK4Footswitch.AutoSize = True
        ChkK4Footswitch.Checked = True
        ChkK4Footswitch.Location = New Point(16, 142)
        ChkK4Footswitch.Name = "ChkK4Footswitch"
        ChkK4Footswitch.Size = New Size(190, 19)
        ChkK4Footswitch.TabIndex = 8
        ChkK4Footswitch.Text = "Use footswitch for voice PTT"
        ' 
        ' TabB2b
        ' 
        TabB2b.Controls.Add(LblB2bRole)
        TabB2b.Controls.Add(CmbB2bRole)
        TabB2b.Controls.Add(LblB2bMode)
        TabB2b.Controls.Add(CmbB2bMode)
        TabB2b.Controls.Add(ChkB2bEnable)
        TabB2b.Controls.Add(LblB2bTarget)
        TabB2b.Controls.Add(TxtB2bTarget)
        TabB2b.Controls.Add(LblB2bTargetPort)
        TabB2b.Controls.Add(TxtB2bTargetPort)
        TabB2b.Controls.Add(LblB2bAuth)
        TabB2b.Controls.Add(TxtB2bAuth)
        TabB2b.Controls.Add(ChkB2bShowKey)
        TabB2b.Controls.Add(LblB2bProf)
        TabB2b.Controls.Add(CmbB2bProf)
        TabB2b.Controls.Add(LblB2bJbMin)
        TabB2b.Controls.Add(TxtB2bJbMin)
        TabB2b.Controls.Add(ChkB2bUdp)
        TabB2b.Controls.Add(LblB2bUdpInt)
        TabB2b.Controls.Add(CmbB2bUdpInt)
        TabB2b.Controls.Add(BtnB2bApply)
        TabB2b.Controls.Add(BtnB2bRefresh)
        TabB2b.Controls.Add(BtnB2bResetStats)
        TabB2b.Controls.Add(LblB2bWifiState)
        TabB2b.Controls.Add(TxtB2bStatus)
        TabB2b.Name = "TabB2b"
        TabB2b.Padding = New Padding(3)
        TabB2b.Text = "Standalone Box"
        LblB2bRole.AutoSize = True
        LblB2bRole.Location = New Point(16, 22)
        LblB2bRole.Name = "LblB2bRole"
        LblB2bRole.Size = New Size(83, 15)
        LblB2bRole.TabIndex = 0
        LblB2bRole.Text = "Box location:"
        CmbB2bRole.DropDownStyle = ComboBoxStyle.DropDownList
        CmbB2bRole.Location = New Point(110, 19)
        CmbB2bRole.Name = "CmbB2bRole"
        CmbB2bRole.Size = New Size(410, 23)
        CmbB2bRole.TabIndex = 1
        LblB2bMode.AutoSize = True
        LblB2bMode.Location = New Point(540, 22)
        LblB2bMode.Name = "LblB2bMode"
        LblB2bMode.Size = New Size(41, 15)
        LblB2bMode.TabIndex = 2
        LblB2bMode.Text = "Connection:"
        CmbB2bMode.DropDownStyle = ComboBoxStyle.DropDownList
        CmbB2bMode.Location = New Point(620, 19)
        CmbB2bMode.Name = "CmbB2bMode"
        CmbB2bMode.Size = New Size(86, 23)
        CmbB2bMode.TabIndex = 3
        ' 
        ' ChkB2bEnable
        ' 
        ChkB2bEnable.AutoSize = True
        ChkB2bEnable.Location = New Point(16, 55)
        ChkB2bEnable.Name = "ChkB2bEnable"
        ChkB2bEnable.Size = New Size(190, 19)
        ChkB2bEnable.TabIndex = 4
        ChkB2bEnable.Text = "Connect automatically after power-on"
        LblB2bTarget.AutoSize = True
        LblB2bTarget.Location = New Point(16, 90)
        LblB2bTarget.Name = "LblB2bTarget"
        LblB2bTarget.Size = New Size(45, 15)
        LblB2bTarget.TabIndex = 5
        LblB2bTarget.Text = "Station address:"
        TxtB2bTarget.Location = New Point(PttMaxSeconds, 87)
        TxtB2bTarget.Name = "TxtB2bTarget"
        TxtB2bTarget.Size = New Size(220, 23)
        TxtB2bTarget.TabIndex = 6
        LblB2bTargetPort.AutoSize = True
        LblB2bTargetPort.Location = New Point(352, 90)
        LblB2bTargetPort.Name = "LblB2bTargetPort"
        LblB2bTargetPort.Size = New Size(35, 15)
        LblB2bTargetPort.TabIndex = 7
        LblB2bTargetPort.Text = "Station port:"
        TxtB2bTargetPort.Location = New Point(445, 87)
        TxtB2bTargetPort.Name = "TxtB2bTargetPort"
        TxtB2bTargetPort.Size = New Size(60, 23)
        TxtB2bTargetPort.TabIndex = 8
        LblB2bAuth.AutoSize = True
        LblB2bAuth.Location = New Point(16, 124)
        LblB2bAuth.Name = "LblB2bAuth"
        LblB2bAuth.Size = New Size(140, 15)
        LblB2bAuth.TabIndex = 9
        LblB2bAuth.Text = "Link password:"
        TxtB2bAuth.Location = New Point(170, 121)
        TxtB2bAuth.MaxLength = 64
        TxtB2bAuth.Name = "TxtB2bAuth"
        SetPlaceholderText(TxtB2bAuth, "Leave blank to keep current password")
        TxtB2bAuth.Size = New Size(240, 23)
        TxtB2bAuth.TabIndex = 10
        TxtB2bAuth.UseSystemPasswordChar = True
        ChkB2bShowKey.AutoSize = True
        ChkB2bShowKey.Location = New Point(420, 123)
        ChkB2bShowKey.Name = "ChkB2bShowKey"
        ChkB2bShowKey.Size = New Size(60, 19)
        ChkB2bShowKey.TabIndex = 11
        ChkB2bShowKey.Text = "Show"
        LblB2bProf.AutoSize = True
        LblB2bProf.Location = New Point(16, 158)
        LblB2bProf.Name = "LblB2bProf"
        LblB2bProf.Size = New Size(60, 15)
        LblB2bProf.TabIndex = 12
        LblB2bProf.Text = "Timing buffer:"
        CmbB2bProf.DropDownStyle = ComboBoxStyle.DropDownList
        CmbB2bProf.Location = New Point(110, 155)
        CmbB2bProf.Name = "CmbB2bProf"
        CmbB2bProf.Size = New Size(150, 23)
        CmbB2bProf.TabIndex = 13
        LblB2bJbMin.AutoSize = True
        LblB2bJbMin.Location = New Point(270, 158)
        LblB2bJbMin.Name = "LblB2bJbMin"
        LblB2bJbMin.Size = New Size(75, 15)
        LblB2bJbMin.TabIndex = 14
        LblB2bJbMin.Text = "Minimum (ms):"
        TxtB2bJbMin.Location = New Point(375, 155)
        TxtB2bJbMin.Name = "TxtB2bJbMin"
        TxtB2bJbMin.Size = New Size(60, 23)
        TxtB2bJbMin.TabIndex = 15
        ChkB2bUdp.AutoSize = True
        ChkB2bUdp.Checked = True
        ChkB2bUdp.Location = New Point(440, 157)
        ChkB2bUdp.Name = "ChkB2bUdp"
        ChkB2bUdp.Size = New Size(90, 19)
        ChkB2bUdp.TabIndex = 16
        ChkB2bUdp.Text = "Low-latency UDP"
        LblB2bUdpInt.AutoSize = True
        LblB2bUdpInt.Location = New Point(560, 158)
        LblB2bUdpInt.Name = "LblB2bUdpInt"
        LblB2bUdpInt.Size = New Size(50, 15)
        LblB2bUdpInt.TabIndex = 17
        LblB2bUdpInt.Text = "Repeat (ms):"
        CmbB2bUdpInt.DropDownStyle = ComboBoxStyle.DropDownList
        CmbB2bUdpInt.Location = New Point(650, 155)
        CmbB2bUdpInt.Name = "CmbB2bUdpInt"
        CmbB2bUdpInt.Size = New Size(56, 23)
        CmbB2bUdpInt.TabIndex = 18
        BtnB2bApply.Location = New Point(16, 190)
        BtnB2bApply.Name = "BtnB2bApply"
        BtnB2bApply.Size = New Size(110, 28)
        BtnB2bApply.TabIndex = 19
        BtnB2bApply.Caption = "Save to Box"
        BtnB2bRefresh.Location = New Point(140, 190)
        BtnB2bRefresh.Name = "BtnB2bRefresh"
        BtnB2bRefresh.Size = New Size(PttMaxSeconds, 28)
        BtnB2bRefresh.TabIndex = 20
        BtnB2bRefresh.Caption = "Read from Box"
        ' 
        ' BtnB2bResetStats
        ' 
        BtnB2bResetStats.Location = New Point(274, 190)
        BtnB2bResetStats.Name = "BtnB2bResetStats"
        BtnB2bResetStats.Size = New Size(110, 28)
        BtnB2bResetStats.TabIndex = 21
        BtnB2bResetStats.Caption = "Reset counters"
        LblB2bWifiState.AutoEllipsis = True
        LblB2bWifiState.Location = New Point(398, 197)
        LblB2bWifiState.Name = "LblB2bWifiState"
        LblB2bWifiState.Size = New Size(318, 17)
        LblB2bWifiState.TabIndex = 23
        LblB2bWifiState.Text = ""
        TxtB2bStatus.Location = New Point(16, 228)
        TxtB2bStatus.Multiline = True
        TxtB2bStatus.Name = "TxtB2bStatus"
        TxtB2bStatus.ReadOnly = True
        TxtB2bStatus.ScrollBars = ScrollBars.Vertical
        TxtB2bStatus.Size = New Size(700, 80)
        TxtB2bStatus.TabIndex = 21
        ' 
        ' TabBox
        ' 
        TabBox.Controls.Add(LblComPort)
        TabBox.Controls.Add(CmbComPort)
        TabBox.Controls.Add(ChkEmulatorSidetone)
        TabBox.Controls.Add(LblEmulatorOutput)
        TabBox.Controls.Add(CmbEmulatorOutput)
        TabBox.Controls.Add(LblEmulatorVolume)
        TabBox.Controls.Add(TrkEmulatorSidetone)
        TabBox.Controls.Add(LblEmulatorVolumeValue)
        TabBox.Controls.Add(LblBoxState)
        TabBox.Controls.Add(LblBoxTabHint)
        TabBox.Name = "TabBox"
        TabBox.Padding = New Padding(3)
        TabBox.Text = "Keying source"
        ' 
        ' LblComPort
        ' 
        LblComPort.AutoSize = True
        LblComPort.Location = New Point(16, 22)
        LblComPort.Name = "LblComPort"
        LblComPort.Size = New Size(150, 15)
        LblComPort.TabIndex = 0
        LblComPort.Text = "BrateNia Winkey port:"
        CmbComPort.DropDownStyle = ComboBoxStyle.DropDownList
        CmbComPort.Location = New Point(180, 19)
        CmbComPort.Name = "CmbComPort"
        CmbComPort.Size = New Size(140, 23)
        CmbComPort.TabIndex = 1
        ' 
        ' ChkEmulatorSidetone
        ' 
        ChkEmulatorSidetone.AutoSize = True
        ChkEmulatorSidetone.Checked = True
        ChkEmulatorSidetone.CheckState = CheckState.Checked
        ChkEmulatorSidetone.Location = New Point(16, 54)
        ChkEmulatorSidetone.Name = "ChkEmulatorSidetone"
        ChkEmulatorSidetone.Size = New Size(150, 19)
        ChkEmulatorSidetone.TabIndex = 2
        ChkEmulatorSidetone.Text = "Play local sidetone"
        ' 
        ' LblEmulatorOutput
        ' 
        LblEmulatorOutput.AutoSize = True
        LblEmulatorOutput.Location = New Point(16, 88)
        LblEmulatorOutput.Name = "LblEmulatorOutput"
        LblEmulatorOutput.Size = New Size(96, 15)
        LblEmulatorOutput.TabIndex = 3
        LblEmulatorOutput.Text = "Sidetone output:"
        CmbEmulatorOutput.DropDownStyle = ComboBoxStyle.DropDownList
        CmbEmulatorOutput.Location = New Point(180, 84)
        CmbEmulatorOutput.Name = "CmbEmulatorOutput"
        CmbEmulatorOutput.Size = New Size(360, 23)
        CmbEmulatorOutput.TabIndex = 4
        ' 
        ' LblEmulatorVolume
        ' 
        LblEmulatorVolume.AutoSize = True
        LblEmulatorVolume.Location = New Point(16, 124)
        LblEmulatorVolume.Name = "LblEmulatorVolume"
        LblEmulatorVolume.Size = New Size(50, 15)
        LblEmulatorVolume.TabIndex = 5
        LblEmulatorVolume.Text = "Volume:"
        TrkEmulatorSidetone.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        TrkEmulatorSidetone.LargeChange = 10
        TrkEmulatorSidetone.Location = New Point(176, 118)
        TrkEmulatorSidetone.Maximum = 100
        TrkEmulatorSidetone.Name = "TrkEmulatorSidetone"
        TrkEmulatorSidetone.Size = New Size(240, 45)
        TrkEmulatorSidetone.TabIndex = 6
        TrkEmulatorSidetone.TickFrequency = 10
        TrkEmulatorSidetone.Value = 20
        LblEmulatorVolumeValue.AutoSize = True
        LblEmulatorVolumeValue.Location = New Point(424, 124)
        LblEmulatorVolumeValue.Name = "LblEmulatorVolumeValue"
        LblEmulatorVolumeValue.Size = New Size(30, 15)
        LblEmulatorVolumeValue.TabIndex = 7
        LblEmulatorVolumeValue.Text = "20%"
        LblBoxState.AutoSize = True
        LblBoxState.Location = New Point(16, 56)
        LblBoxState.Name = "LblBoxState"
        LblBoxState.Size = New Size(110, 15)
        LblBoxState.TabIndex = 2
        LblBoxState.Text = "BrateNia Box: …"
        LblBoxTabHint.Location = New Point(16, 176)
        LblBoxTabHint.Name = "LblBoxTabHint"
        LblBoxTabHint.Size = New Size(700, 140)
        LblBoxTabHint.TabIndex = 8
        LblBoxTabHint.Text = ""
        ' 
        ' TabStatus
        ' 
        TabStatus.Controls.Add(LblClientState)
        TabStatus.Controls.Add(LblRtt)
        TabStatus.Controls.Add(LblJb)
        TabStatus.Controls.Add(LblEdges)
        TabStatus.Controls.Add(LblUdp)
        TabStatus.Controls.Add(BtnStatusRefresh)
        TabStatus.Controls.Add(BtnStatusResetStats)
        TabStatus.Controls.Add(TxtLog)
        TabStatus.Name = "TabStatus"
        TabStatus.Padding = New Padding(3)
        TabStatus.Text = "Status"
        LblClientState.AutoSize = True
        LblClientState.Location = New Point(16, 14)
        LblClientState.Name = "LblClientState"
        LblClientState.Size = New Size(100, 15)
        LblClientState.TabIndex = 0
        LblClientState.Text = "Other end: —"
        LblRtt.AutoSize = True
        LblRtt.Location = New Point(16, 42)
        LblRtt.Name = "LblRtt"
        LblRtt.Size = New Size(60, 15)
        LblRtt.TabIndex = 1
        LblRtt.Text = "Round trip: —"
        LblJb.AutoSize = True
        LblJb.Location = New Point(170, 42)
        LblJb.Name = "LblJb"
        LblJb.Size = New Size(50, 15)
        LblJb.TabIndex = 2
        LblJb.Text = "Timing buffer: —"
        LblEdges.AutoSize = True
        LblEdges.Location = New Point(350, 42)
        LblEdges.Name = "LblEdges"
        LblEdges.Size = New Size(70, 15)
        LblEdges.TabIndex = 3
        LblEdges.Text = "Keying events: 0/0"
        LblUdp.AutoSize = True
        LblUdp.Location = New Point(430, 14)
        LblUdp.Name = "LblUdp"
        LblUdp.Size = New Size(70, 15)
        LblUdp.TabIndex = 4
        LblUdp.Text = "Network path: —"
        BtnStatusRefresh.Location = New Point(620, 70)
        BtnStatusRefresh.Name = "BtnStatusRefresh"
        BtnStatusRefresh.Size = New Size(96, 28)
        BtnStatusRefresh.TabIndex = 6
        BtnStatusRefresh.Caption = "Update status"
        ' 
        ' BtnStatusResetStats
        ' 
        BtnStatusResetStats.Location = New Point(500, 70)
        BtnStatusResetStats.Name = "BtnStatusResetStats"
        BtnStatusResetStats.Size = New Size(112, 28)
        BtnStatusResetStats.TabIndex = 7
        BtnStatusResetStats.Caption = "Reset counters"
        ' 
        ' TxtLog
        ' 
        TxtLog.BackColor = Color.FromArgb(CByte(10), CByte(13), CByte(18))
        TxtLog.ForeColor = Color.FromArgb(CByte(255), CByte(178), CByte(48))
        TxtLog.Location = New Point(16, 104)
        TxtLog.Multiline = True
        TxtLog.Name = "TxtLog"
        TxtLog.ReadOnly = True
        TxtLog.ScrollBars = ScrollBars.Vertical
        TxtLog.Size = New Size(700, 204)
        TxtLog.TabIndex = 5
        ' 
        ' TabAdvanced
        ' 
        TabAdvanced.Controls.Add(LblAdvancedHeader)
        TabAdvanced.Controls.Add(ChkShortcutDesktop)
        TabAdvanced.Controls.Add(ChkShortcutStartup)
        TabAdvanced.Controls.Add(LblAdvancedHint)
        TabAdvanced.Name = "TabAdvanced"
        TabAdvanced.Padding = New Padding(3)
        TabAdvanced.Text = "Advanced"
        LblAdvancedHeader.AutoSize = True
        LblAdvancedHeader.Font = New Font("Segoe UI", 9.75F, FontStyle.Bold)
        LblAdvancedHeader.Location = New Point(16, 16)
        LblAdvancedHeader.Name = "LblAdvancedHeader"
        LblAdvancedHeader.Size = New Size(140, 17)
        LblAdvancedHeader.TabIndex = 0
        LblAdvancedHeader.Text = "Automatic start"
        ChkShortcutDesktop.AutoSize = True
        ChkShortcutDesktop.Location = New Point(16, 48)
        ChkShortcutDesktop.Name = "ChkShortcutDesktop"
        ChkShortcutDesktop.Size = New Size(160, 19)
        ChkShortcutDesktop.TabIndex = 1
        ChkShortcutDesktop.Text = "Create a desktop shortcut"
        ChkShortcutStartup.AutoSize = True
        ChkShortcutStartup.Location = New Point(16, 78)
        ChkShortcutStartup.Name = "ChkShortcutStartup"
        ChkShortcutStartup.Size = New Size(320, 19)
        ChkShortcutStartup.TabIndex = 2
        ChkShortcutStartup.Text = "Start CW Link when I sign in to Windows"
        LblAdvancedHint.Location = New Point(16, 116)
        LblAdvancedHint.Name = "LblAdvancedHint"
        LblAdvancedHint.Size = New Size(700, 190)
        LblAdvancedHint.TabIndex = 3
        LblAdvancedHint.Text = ""
        ' 
        ' BtnStart
        ' 
        BtnStart.Location = New Point(12, 700)
        BtnStart.Name = "BtnStart"
        BtnStart.Size = New Size(140, 30)
        BtnStart.TabIndex = 2
        BtnStart.Caption = "Start CW Link"
        ' 
        ' LblRunState
        ' 
        LblRunState.AutoSize = True
        LblRunState.Location = New Point(168, 708)
        LblRunState.Name = "LblRunState"
        LblRunState.Size = New Size(60, 15)
        LblRunState.TabIndex = 3
        LblRunState.Text = "Stopped"
        ' 
        ' FormCwLink
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(764, 742)
        Controls.Add(GrpScenario)
        Controls.Add(TabSelector)
        Controls.Add(Tabs)
        Controls.Add(BtnStart)
        Controls.Add(LblRunState)
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.FromArgb(28, 31, 38)
        DoubleBuffered = True
        MaximizeBox = False
        Name = "FormCwLink"
        Padding = New Padding(3, 46, 3, 3)
        StartPosition = FormStartPosition.CenterScreen
        Text = "CW Link"
        GrpScenario.ResumeLayout(False)
        GrpScenario.PerformLayout()
        Tabs.ResumeLayout(False)
        TabLink.ResumeLayout(False)
        TabLink.PerformLayout()
        TabFlex.ResumeLayout(False)
        TabFlex.PerformLayout()
        TabK4.ResumeLayout(False)
        TabK4.PerformLayout()
        TabBox.ResumeLayout(False)
        TabBox.PerformLayout()
        TabB2b.ResumeLayout(False)
        TabB2b.PerformLayout()
        TabStatus.ResumeLayout(False)
        TabStatus.PerformLayout()
        TabAdvanced.ResumeLayout(False)
        TabAdvanced.PerformLayout()
        GrpAddresses.ResumeLayout(False)
        GrpAddresses.PerformLayout()
        CType(TrkEmulatorSidetone, ComponentModel.ISupportInitialize).EndInit()
        CType(PicScenario, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub
#End Region


End Class
End Namespace
