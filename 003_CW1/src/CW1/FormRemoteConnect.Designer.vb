Namespace CW1
Partial Public Class FormRemoteConnect

    ' Main tabs
    Friend WithEvents tabMain As ClassRemoteControlV2TabHost
    Friend WithEvents tabOperation As TabPage
    Friend WithEvents tabStations As TabPage
    Friend WithEvents tabSettings As TabPage
    Friend WithEvents tabStatus As TabPage
    Friend WithEvents tabDebug As TabPage
    Friend WithEvents tabSettingsSplit As ClassRemoteControlV2TabHost
    Friend WithEvents tabSettingsRigHost As TabPage
    Friend WithEvents tabSettingsRigClient As TabPage
    Friend WithEvents tabSettingsAudio As TabPage

    ' Operate: connection card
    Friend WithEvents cardOpConnect As ClassRemoteControlV2CardPanel
    Friend WithEvents lblOpConnectSection As Label
    Friend WithEvents lblOpRemoteNote As Label
    Friend WithEvents lblInstanceRole As Label
    Friend WithEvents cmbInstanceRole As ComboBox
    Friend WithEvents lblConnectionStatus As Label
    Friend WithEvents btnConnect As ClassRemoteControlV2RigButton
    Friend WithEvents btnCommandCenter As ClassRemoteControlV2RigButton
    Friend WithEvents btnOpenAuxDevices As ClassRemoteControlV2RigButton
    Friend WithEvents lblAudioLoss As Label

    ' Operate: CW / PTT card
    Friend WithEvents cardOpCwPtt As ClassRemoteControlV2CardPanel
    Friend WithEvents lblOpCwPttSection As Label
    Friend WithEvents lblCwTrafficLight As Label
    Friend WithEvents lblPttTrafficLight As Label
    Friend WithEvents cbLocalKeyOut As ClassRemoteControlV2CheckBox
    Friend WithEvents cbLocalPttOut As ClassRemoteControlV2CheckBox
    Friend WithEvents lblBoxToneCaption As Label
    Friend WithEvents btnBoxToneDown As ClassRemoteControlV2RigButton
    Friend WithEvents lblBoxToneValue As Label
    Friend WithEvents btnBoxToneUp As ClassRemoteControlV2RigButton
    Friend WithEvents lblBoxToneVolCaption As Label
    Friend WithEvents btnBoxToneVolDown As ClassRemoteControlV2RigButton
    Friend WithEvents lblBoxToneVolValue As Label
    Friend WithEvents btnBoxToneVolUp As ClassRemoteControlV2RigButton
    Friend WithEvents lblBoxPhonesCaption As Label
    Friend WithEvents btnBoxPhonesDown As ClassRemoteControlV2RigButton
    Friend WithEvents lblBoxPhonesValue As Label
    Friend WithEvents btnBoxPhonesUp As ClassRemoteControlV2RigButton
    Friend WithEvents lblBoxSpeakerCaption As Label
    Friend WithEvents btnBoxSpeakerDown As ClassRemoteControlV2RigButton
    Friend WithEvents lblBoxSpeakerValue As Label
    Friend WithEvents btnBoxSpeakerUp As ClassRemoteControlV2RigButton
    Friend WithEvents lblBoxWpmCaption As Label
    Friend WithEvents btnBoxWpmDown As ClassRemoteControlV2RigButton
    Friend WithEvents lblBoxWpmValue As Label
    Friend WithEvents btnBoxWpmUp As ClassRemoteControlV2RigButton

    ' Operate: audio card
    Friend WithEvents cardOpAudio As ClassRemoteControlV2CardPanel
    Friend WithEvents lblOpAudioSection As Label
    Friend WithEvents cbAutoStartAudio As ClassRemoteControlV2CheckBox
    Friend WithEvents lblActiveTxDevice As Label
    Friend WithEvents lblActiveRxDevice As Label
    Friend WithEvents lblRxVolumeCaption As Label
    Friend WithEvents lblRxVolumeMin As Label
    Friend WithEvents tbRxVolume As TrackBar
    Friend WithEvents lvlRxLevel As ClassRemoteControlV2LevelBar
    Friend WithEvents lblDeviceVolumeCaption As Label
    Friend WithEvents lblDeviceVolumeMin As Label
    Friend WithEvents cbMuteRx As ClassRemoteControlV2CheckBox
    Friend WithEvents cbMuteRxDuringTx As ClassRemoteControlV2CheckBox
    Friend WithEvents lblTxVolumeCaption As Label
    Friend WithEvents lblTxVolumeMin As Label
    Friend WithEvents tbTxVolume As TrackBar
    Friend WithEvents lvlTxLevel As ClassRemoteControlV2LevelBar
    Friend WithEvents lblTxDeviceVolumeCaption As Label
    Friend WithEvents lblTxDeviceVolumeMin As Label
    Friend WithEvents cbMuteTx As ClassRemoteControlV2CheckBox

    ' Operate: rig services card
    Friend WithEvents cardOpRig As ClassRemoteControlV2CardPanel
    Friend WithEvents lblOpRigSection As Label
    Friend WithEvents cbAutoStartRigCtld As ClassRemoteControlV2CheckBox
    Friend WithEvents cbAutoStartTrx As ClassRemoteControlV2CheckBox
    Friend WithEvents cbAutoStartCom As ClassRemoteControlV2CheckBox

    ' Stations
    Friend WithEvents cardStations As ClassRemoteControlV2CardPanel
    Friend WithEvents txtStationId As TextBox
    Friend WithEvents txtSecret As TextBox
    Friend WithEvents btnEditSecret As ClassRemoteControlV2RigButton

    ' Status and debug
    Friend WithEvents txtBoxStats As TextBox
    Friend WithEvents btnBoxStats As ClassRemoteControlV2RigButton
    Private txtLog As TextBox

    ' Settings, host rig
    Friend WithEvents cardHostRigctldLauncher As ClassRemoteControlV2CardPanel
    Friend WithEvents cbRigctldAutoLaunch As ClassRemoteControlV2CheckBox
    Friend WithEvents cbUseExternalRigctld As ClassRemoteControlV2CheckBox
    Friend WithEvents lblRigctldCmdLine As Label
    Friend WithEvents lblRigctldSerialKeyingNote As Label
    Friend WithEvents txtRigctldCmdLine As TextBox
    Friend WithEvents lblRigctldIcomWaterfallNote As Label
    Friend WithEvents cardHostIcomWaterfall As ClassRemoteControlV2CardPanel
    Friend WithEvents cbIcomWaterfallSupport As ClassRemoteControlV2CheckBox
    Friend WithEvents cmbIcomSource As ComboBox
    Friend WithEvents cmbIcomEndpoint As ComboBox
    Friend WithEvents lblIcomUdpPort As Label
    Friend WithEvents numIcomUdpPort As NumericUpDown
    Friend WithEvents lblIcomRigctldOptions As Label
    Friend WithEvents btnIcomCopyRigctldOptions As ClassRemoteControlV2RigButton
    Friend WithEvents cardHostRigctldPower As ClassRemoteControlV2CardPanel
    Friend WithEvents cbRigctldPowerOn As ClassRemoteControlV2CheckBox
    Friend WithEvents cbRigctldPowerOff As ClassRemoteControlV2CheckBox
    Friend WithEvents cardHostAudioPtt As ClassRemoteControlV2CardPanel
    Friend WithEvents cmbHostPttTransport As ComboBox
    Friend WithEvents cbHostPttDataInput As ClassRemoteControlV2CheckBox
    Friend WithEvents cardHostSerialKeying As ClassRemoteControlV2CardPanel
    Friend WithEvents cmbHostSerialKeyingPort As ComboBox
    Friend WithEvents cbHostSerialKeyingCw As ClassRemoteControlV2CheckBox
    Friend WithEvents cmbHostSerialKeyingCw As ComboBox
    Friend WithEvents cbHostSerialKeyingPtt As ClassRemoteControlV2CheckBox
    Friend WithEvents cmbHostSerialKeyingPtt As ComboBox
    Friend WithEvents btnHostSerialKeyingTest As ClassRemoteControlV2RigButton
    Friend WithEvents btnHostSerialKeyingPttTest As ClassRemoteControlV2RigButton
    Friend WithEvents lblHostSerialKeyingLight As Label
    Friend WithEvents lblHostSerialKeyingStatus As Label
    Friend WithEvents cardHostCat As ClassRemoteControlV2CardPanel
    Friend WithEvents cmbCatRole As ComboBox
    Friend WithEvents cmbHostComPort As ComboBox
    Friend WithEvents cmbHostComBaud As ComboBox
    Friend WithEvents txtHostTcpIp As TextBox
    Friend WithEvents txtHostTcpPort As TextBox
    Friend WithEvents cardHostRotator As ClassRemoteControlV2CardPanel
    Friend WithEvents cbRotatorParkOnIdle As ClassRemoteControlV2CheckBox
    Friend WithEvents numRotatorParkMinutes As NumericUpDown
    Friend WithEvents cardHostSpe As ClassRemoteControlV2CardPanel
    Friend WithEvents cbSpeAmplifier As ClassRemoteControlV2CheckBox
    Friend WithEvents cmbSpeComPort As ComboBox
    Friend WithEvents cardHostStackMax As ClassRemoteControlV2CardPanel
    Friend WithEvents cbStackMax As ClassRemoteControlV2CheckBox
    Friend WithEvents cmbStackMaxComPort As ComboBox

    ' Settings, audio
    Friend WithEvents cardAudioDevices As ClassRemoteControlV2CardPanel
    Friend WithEvents cmbAudioSource As ComboBox
    Friend WithEvents cmbAudioTarget As ComboBox
    Friend WithEvents cardAudioMic As ClassRemoteControlV2CardPanel
    Friend WithEvents lblAudioMicSection As Label
    Friend WithEvents cmbMicPolicy As ComboBox
    Friend WithEvents lblAudioMicHint As Label
    Friend WithEvents cardDigitalAudio As ClassRemoteControlV2CardPanel
    Friend WithEvents cbAutoDigitalAudio As ClassRemoteControlV2CheckBox

    Private Sub InitializeComponent()
        SuspendLayout()
        Text = "Remote Station"
        Name = "FormRemoteConnect"
        ClientSize = New Size(780, 702)

        tabMain = New ClassRemoteControlV2TabHost() With {.Name = "tabMain", .Location = New Point(10, 80), .Size = New Size(760, 600)}
        tabOperation = Page("tabOperation", "Operate")
        tabStations = Page("tabStations", "Stations")
        tabSettings = Page("tabSettings", "Settings")
        tabStatus = Page("tabStatus", "Status")
        tabDebug = Page("tabDebug", "Debug")
        tabMain.TabPages.AddRange({tabOperation, tabStations, tabSettings, tabStatus, tabDebug})
        tabSettingsSplit = New ClassRemoteControlV2TabHost() With {.Name = "tabSettingsSplit", .Dock = DockStyle.Fill}
        tabSettingsRigHost = Page("tabSettingsRigHost", "Station rig")
        tabSettingsRigClient = Page("tabSettingsRigClient", "Operator rig")
        tabSettingsAudio = Page("tabSettingsAudio", "Audio")
        For Each p In {tabSettingsRigHost, tabSettingsRigClient, tabSettingsAudio}
            p.AutoScroll = True
        Next
        tabSettingsSplit.TabPages.AddRange({tabSettingsRigHost, tabSettingsRigClient, tabSettingsAudio})
        tabSettings.Controls.Add(tabSettingsSplit)

        ' ---- Operate: connection
        cardOpConnect = Card("cardOpConnect", 8, 8, 360, 176)
        lblOpConnectSection = Caption(cardOpConnect, "lblOpConnectSection", "Connection", 14, 10, 110)
        lblOpRemoteNote = Caption(cardOpConnect, "lblOpRemoteNote", "", 128, 10, 130)
        lblOpRemoteNote.Font = New Font(Font, FontStyle.Regular)
        lblInstanceRole = Lbl(cardOpConnect, "lblInstanceRole", "Role", 264, 12)
        cmbInstanceRole = Combo(cardOpConnect, "cmbInstanceRole", 264, 32, 82, {"Client", "Host"})
        lblConnectionStatus = Note(cardOpConnect, "lblConnectionStatus", "Not connected.", 14, 34, 240, 26)
        btnConnect = Button(cardOpConnect, "btnConnect", "Connect", 14, 64, 150)
        btnCommandCenter = Button(cardOpConnect, "btnCommandCenter", "Rig panel", 172, 64, 150)
        btnOpenAuxDevices = Button(cardOpConnect, "btnOpenAuxDevices", "Aux devices", 14, 104, 150)
        lblAudioLoss = Note(cardOpConnect, "lblAudioLoss", "", 14, 144, 330, 24)

        ' ---- Operate: CW / PTT
        cardOpCwPtt = Card("cardOpCwPtt", 376, 8, 350, 168)
        lblOpCwPttSection = Caption(cardOpCwPtt, "lblOpCwPttSection", "CW / PTT", 14, 10, 150)
        Lbl(cardOpCwPtt, "lblCwCaption", "CW", 14, 30)
        lblCwTrafficLight = Note(cardOpCwPtt, "lblCwTrafficLight", "● Disconnected", 14, 48, 150, 18)
        Lbl(cardOpCwPtt, "lblPttCaption", "PTT", 14, 68)
        lblPttTrafficLight = Note(cardOpCwPtt, "lblPttTrafficLight", "● Disconnected", 14, 86, 150, 18)
        cbLocalKeyOut = Check(cardOpCwPtt, "cbLocalKeyOut", "Local key out", 14, 112, 140)
        cbLocalPttOut = Check(cardOpCwPtt, "cbLocalPttOut", "Local PTT out", 14, 136, 140)
        BoxRow("Tone", "Sidetone", 34, lblBoxToneCaption, btnBoxToneDown, lblBoxToneValue, btnBoxToneUp)
        BoxRow("ToneVol", "Sidetone vol", 60, lblBoxToneVolCaption, btnBoxToneVolDown, lblBoxToneVolValue, btnBoxToneVolUp)
        BoxRow("Phones", "Headphones", 86, lblBoxPhonesCaption, btnBoxPhonesDown, lblBoxPhonesValue, btnBoxPhonesUp)
        BoxRow("Speaker", "Speaker", 112, lblBoxSpeakerCaption, btnBoxSpeakerDown, lblBoxSpeakerValue, btnBoxSpeakerUp)
        BoxRow("Wpm", "Speed", 138, lblBoxWpmCaption, btnBoxWpmDown, lblBoxWpmValue, btnBoxWpmUp)

        ' ---- Operate: rig services
        cardOpRig = Card("cardOpRig", 376, 184, 350, 112)
        lblOpRigSection = Caption(cardOpRig, "lblOpRigSection", "Start with the session", 14, 10, 250)
        cbAutoStartRigCtld = Check(cardOpRig, "cbAutoStartRigCtld", "rigctld", 14, 32, 300)
        cbAutoStartTrx = Check(cardOpRig, "cbAutoStartTrx", "TRX emulator", 14, 56, 300)
        cbAutoStartCom = Check(cardOpRig, "cbAutoStartCom", "CAT port", 14, 80, 300)

        ' ---- Operate: audio
        cardOpAudio = Card("cardOpAudio", 8, 192, 360, 276)
        lblOpAudioSection = Lbl(cardOpAudio, "lblOpAudioSection", "Audio", 14, 10)
        lblOpAudioSection.Font = New Font(Font, FontStyle.Bold)
        cbAutoStartAudio = Check(cardOpAudio, "cbAutoStartAudio", "Start audio with the session", 14, 30, 300)
        lblActiveTxDevice = Lbl(cardOpAudio, "lblActiveTxDevice", "TX: default device", 14, 56)
        lblActiveRxDevice = Lbl(cardOpAudio, "lblActiveRxDevice", "RX: default device", 14, 74)
        lblRxVolumeCaption = Lbl(cardOpAudio, "lblRxVolumeCaption", "RX volume", 14, 98)
        lblRxVolumeMin = Lbl(cardOpAudio, "lblRxVolumeMin", "0", 150, 98)
        tbRxVolume = Slider(cardOpAudio, "tbRxVolume", 180, 94)
        lvlRxLevel = Level(cardOpAudio, "lvlRxLevel", 14, 120)
        lblDeviceVolumeCaption = Lbl(cardOpAudio, "lblDeviceVolumeCaption", "Device volume", 14, 136)
        lblDeviceVolumeMin = Lbl(cardOpAudio, "lblDeviceVolumeMin", "0", 150, 136)
        cbMuteRx = Check(cardOpAudio, "cbMuteRx", "Mute RX", 14, 156, 100)
        cbMuteRxDuringTx = Check(cardOpAudio, "cbMuteRxDuringTx", "Mute RX during TX", 130, 156, 200)
        lblTxVolumeCaption = Lbl(cardOpAudio, "lblTxVolumeCaption", "TX volume", 14, 184)
        lblTxVolumeMin = Lbl(cardOpAudio, "lblTxVolumeMin", "0", 150, 184)
        tbTxVolume = Slider(cardOpAudio, "tbTxVolume", 180, 180)
        lvlTxLevel = Level(cardOpAudio, "lvlTxLevel", 14, 206)
        lblTxDeviceVolumeCaption = Lbl(cardOpAudio, "lblTxDeviceVolumeCaption", "TX device volume", 14, 222)
        lblTxDeviceVolumeMin = Lbl(cardOpAudio, "lblTxDeviceVolumeMin", "0", 150, 222)
        cbMuteTx = Check(cardOpAudio, "cbMuteTx", "Mute TX", 14, 244, 150)
        tabOperation.Controls.AddRange({cardOpConnect, cardOpCwPtt, cardOpRig, cardOpAudio})

        ' ---- Stations
        cardStations = Card("cardStations", 8, 8, 720, 104)
        Caption(cardStations, "lblStationsSection", "Station", 14, 10, 200)
        Lbl(cardStations, "lblStationId", "Station ID", 14, 40)
        txtStationId = Field(cardStations, "txtStationId", 130, 36, 240)
        Lbl(cardStations, "lblSecret", "Secret", 14, 72)
        txtSecret = Field(cardStations, "txtSecret", 130, 68, 240)
        txtSecret.UseSystemPasswordChar = True
        btnEditSecret = Button(cardStations, "btnEditSecret", "Secret…", 390, 64, 150)
        tabStations.Controls.Add(cardStations)

        ' ---- Status and debug
        txtBoxStats = New TextBox() With {.Name = "txtBoxStats", .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
                                          .Location = New Point(8, 8), .Size = New Size(720, 200)}
        btnBoxStats = Button(tabStatus, "btnBoxStats", "Box stats", 8, 216, 150)
        tabStatus.Controls.Add(txtBoxStats)
        txtLog = New TextBox() With {.Name = "txtLog", .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill}
        tabDebug.Controls.Add(txtLog)

        ' ---- Settings, station rig: one column, 10 px apart
        Dim y = 10
        cardHostRigctldLauncher = HostCard("cardHostRigctldLauncher", "Internal rigctld", y, 172)
        cbRigctldAutoLaunch = Check(cardHostRigctldLauncher, "cbRigctldAutoLaunch", "Automatically start rigctld.exe", 14, 32, 320)
        cbUseExternalRigctld = Check(cardHostRigctldLauncher, "cbUseExternalRigctld", "External rigctld", 350, 32, 320)
        lblRigctldCmdLine = Lbl(cardHostRigctldLauncher, "lblRigctldCmdLine", "Command line", 14, 66)
        lblRigctldSerialKeyingNote = Note(cardHostRigctldLauncher, "lblRigctldSerialKeyingNote", "", 130, 60, 556, 36)
        lblRigctldSerialKeyingNote.Visible = False
        txtRigctldCmdLine = Field(cardHostRigctldLauncher, "txtRigctldCmdLine", 14, 100, 672)
        lblRigctldIcomWaterfallNote = Note(cardHostRigctldLauncher, "lblRigctldIcomWaterfallNote", "", 14, 128, 672, 36)
        lblRigctldIcomWaterfallNote.Visible = False
        y = cardHostRigctldLauncher.Bottom + 10
        cardHostIcomWaterfall = HostCard("cardHostIcomWaterfall", "ICOM Waterfall", y, 162)
        cbIcomWaterfallSupport = Check(cardHostIcomWaterfall, "cbIcomWaterfallSupport", "ICOM Waterfall support", 14, 32, 320)
        Lbl(cardHostIcomWaterfall, "lblIcomSource", "Source", 14, 64)
        cmbIcomSource = Combo(cardHostIcomWaterfall, "cmbIcomSource", 130, 60, 160, {"rigctld", "Dedicated COM"})
        Lbl(cardHostIcomWaterfall, "lblIcomEndpoint", "COM port", 310, 64)
        cmbIcomEndpoint = Combo(cardHostIcomWaterfall, "cmbIcomEndpoint", 400, 60, 120, {})
        lblIcomUdpPort = Lbl(cardHostIcomWaterfall, "lblIcomUdpPort", "Spectrum UDP port", 14, 94)
        numIcomUdpPort = New NumericUpDown() With {.Name = "numIcomUdpPort", .Minimum = 1024, .Maximum = 65535, .Value = 30578,
                                                   .Location = New Point(160, 90), .Width = 90}
        cardHostIcomWaterfall.Controls.Add(numIcomUdpPort)
        lblIcomRigctldOptions = Note(cardHostIcomWaterfall, "lblIcomRigctldOptions", "", 14, 118, 520, 36)
        btnIcomCopyRigctldOptions = Button(cardHostIcomWaterfall, "btnIcomCopyRigctldOptions", "Copy options", 546, 118, 150)
        y = cardHostIcomWaterfall.Bottom + 10
        cardHostRigctldPower = HostCard("cardHostRigctldPower", "Transceiver handling", y, 66)
        cbRigctldPowerOn = Check(cardHostRigctldPower, "cbRigctldPowerOn", "Switch the radio on at start", 14, 32, 320)
        cbRigctldPowerOff = Check(cardHostRigctldPower, "cbRigctldPowerOff", "Switch the radio off at the end", 350, 32, 320)
        y = cardHostRigctldPower.Bottom + 10
        cardHostAudioPtt = HostCard("cardHostAudioPtt", "PTT for Audio Modes", y, 70)
        Lbl(cardHostAudioPtt, "lblHostPttTransport", "PTT by", 14, 38)
        cmbHostPttTransport = Combo(cardHostAudioPtt, "cmbHostPttTransport", 130, 34, 200, {"rigctld"})
        cbHostPttDataInput = Check(cardHostAudioPtt, "cbHostPttDataInput", "Data audio input (PTT 3)", 350, 34, 320)
        y = cardHostAudioPtt.Bottom + 10
        cardHostSerialKeying = HostCard("cardHostSerialKeying", "CW and PTT without a Box", y, 186)
        Lbl(cardHostSerialKeying, "lblHostSerialKeyingPort", "COM port", 14, 38)
        cmbHostSerialKeyingPort = Combo(cardHostSerialKeying, "cmbHostSerialKeyingPort", 130, 34, 220, {})
        cbHostSerialKeyingCw = Check(cardHostSerialKeying, "cbHostSerialKeyingCw", "CW on", 14, 68, 100)
        cmbHostSerialKeyingCw = Combo(cardHostSerialKeying, "cmbHostSerialKeyingCw", 130, 66, 80, {"DTR", "RTS"})
        cbHostSerialKeyingPtt = Check(cardHostSerialKeying, "cbHostSerialKeyingPtt", "PTT on", 240, 68, 100)
        cmbHostSerialKeyingPtt = Combo(cardHostSerialKeying, "cmbHostSerialKeyingPtt", 350, 66, 80, {"DTR", "RTS"})
        cmbHostSerialKeyingCw.SelectedIndex = 0
        cmbHostSerialKeyingPtt.SelectedIndex = 1
        btnHostSerialKeyingTest = Button(cardHostSerialKeying, "btnHostSerialKeyingTest", "Test CW", 14, 98, 150)
        btnHostSerialKeyingPttTest = Button(cardHostSerialKeying, "btnHostSerialKeyingPttTest", "Test PTT", 172, 98, 150)
        lblHostSerialKeyingLight = Lbl(cardHostSerialKeying, "lblHostSerialKeyingLight", "●", 14, 136)
        lblHostSerialKeyingStatus = Note(cardHostSerialKeying, "lblHostSerialKeyingStatus", "Off.", 34, 136, 652, 44)
        y = cardHostSerialKeying.Bottom + 10
        cardHostCat = HostCard("cardHostCat", "Additional CAT port", y, 96)
        Lbl(cardHostCat, "lblCatRole", "Transport", 14, 38)
        cmbCatRole = Combo(cardHostCat, "cmbCatRole", 130, 34, 100, {})
        Lbl(cardHostCat, "lblHostCom", "COM", 250, 38)
        cmbHostComPort = Combo(cardHostCat, "cmbHostComPort", 300, 34, 110, {})
        Lbl(cardHostCat, "lblHostComBaud", "Baud", 430, 38)
        cmbHostComBaud = Combo(cardHostCat, "cmbHostComBaud", 480, 34, 110, {"4800", "9600", "19200", "38400", "57600", "115200"})
        Lbl(cardHostCat, "lblHostTcp", "TCP", 250, 68)
        txtHostTcpIp = Field(cardHostCat, "txtHostTcpIp", 300, 64, 150)
        txtHostTcpPort = Field(cardHostCat, "txtHostTcpPort", 480, 64, 110)
        y = cardHostCat.Bottom + 10
        cardHostRotator = HostCard("cardHostRotator", "Rotator", y, 66)
        cbRotatorParkOnIdle = Check(cardHostRotator, "cbRotatorParkOnIdle", "Park the rotator when idle, minutes:", 14, 32, 320)
        numRotatorParkMinutes = New NumericUpDown() With {.Name = "numRotatorParkMinutes", .Minimum = 1, .Maximum = 1440, .Value = 30,
                                                          .Location = New Point(350, 32), .Width = 80}
        cardHostRotator.Controls.Add(numRotatorParkMinutes)
        y = cardHostRotator.Bottom + 10
        cardHostSpe = HostCard("cardHostSpe", "SPE amplifier", y, 66)
        cbSpeAmplifier = Check(cardHostSpe, "cbSpeAmplifier", "SPE amplifier on", 14, 32, 200)
        cmbSpeComPort = Combo(cardHostSpe, "cmbSpeComPort", 230, 32, 110, {})
        y = cardHostSpe.Bottom + 10
        cardHostStackMax = HostCard("cardHostStackMax", "micro STACK MAX", y, 66)
        cbStackMax = Check(cardHostStackMax, "cbStackMax", "micro STACK MAX on", 14, 32, 200)
        cmbStackMaxComPort = Combo(cardHostStackMax, "cmbStackMaxComPort", 230, 32, 110, {})
        tabSettingsRigHost.Controls.AddRange({cardHostRigctldLauncher, cardHostIcomWaterfall, cardHostRigctldPower, cardHostAudioPtt,
                                              cardHostSerialKeying, cardHostCat, cardHostRotator, cardHostSpe, cardHostStackMax})

        ' ---- Settings, audio
        cardAudioDevices = Card("cardAudioDevices", 10, 10, 700, 100)
        Caption(cardAudioDevices, "lblAudioDevicesSection", "Audio source and target", 14, 10, 300)
        Lbl(cardAudioDevices, "lblAudioSource", "Source", 14, 40)
        cmbAudioSource = Combo(cardAudioDevices, "cmbAudioSource", 130, 36, 400, {"Default device"})
        Lbl(cardAudioDevices, "lblAudioTarget", "Target", 14, 70)
        cmbAudioTarget = Combo(cardAudioDevices, "cmbAudioTarget", 130, 66, 400, {"Default device"})
        cardAudioMic = Card("cardAudioMic", 10, 120, 700, 100)
        lblAudioMicSection = Caption(cardAudioMic, "lblAudioMicSection", "Microphone", 14, 10, 300)
        cmbMicPolicy = Combo(cardAudioMic, "cmbMicPolicy", 14, 34, 200, {"Auto", "Always on", "Off"})
        lblAudioMicHint = Note(cardAudioMic, "lblAudioMicHint", "Auto opens the microphone while PTT is on in a voice mode.", 14, 64, 670, 30)
        cardDigitalAudio = Card("cardDigitalAudio", 10, 230, 700, 66)
        Caption(cardDigitalAudio, "lblDigitalAudioSection", "Digital modes", 14, 10, 300)
        cbAutoDigitalAudio = Check(cardDigitalAudio, "cbAutoDigitalAudio", "Digital audio devices start with the session", 14, 32, 420)
        tabSettingsAudio.Controls.AddRange({cardAudioDevices, cardAudioMic, cardDigitalAudio})

        Controls.Add(tabMain)
        ResumeLayout(False)
    End Sub

    Private Shared Function Page(name As String, text As String) As TabPage
        Return New TabPage(text) With {.Name = name}
    End Function

    Private Shared Function Card(name As String, x As Integer, y As Integer, w As Integer, h As Integer) As ClassRemoteControlV2CardPanel
        Return New ClassRemoteControlV2CardPanel() With {.Name = name, .Location = New Point(x, y), .Size = New Size(w, h)}
    End Function

    Private Function HostCard(name As String, title As String, y As Integer, h As Integer) As ClassRemoteControlV2CardPanel
        Dim c = Card(name, 10, y, 700, h)
        Caption(c, name.Replace("card", "lbl") & "Section", title, 14, 10, 400)
        Return c
    End Function

    ''' <summary>A card's title: bold, cut with an ellipsis.</summary>
    Private Function Caption(parent As Control, name As String, text As String, x As Integer, y As Integer, w As Integer) As Label
        Dim l As New Label() With {.Name = name, .Text = text, .Location = New Point(x, y), .Size = New Size(w, 20), .AutoEllipsis = True,
                                   .Font = New Font(Font, FontStyle.Bold)}
        parent.Controls.Add(l)
        Return l
    End Function

    Private Shared Function Lbl(parent As Control, name As String, text As String, x As Integer, y As Integer) As Label
        Dim l As New Label() With {.Name = name, .Text = text, .Location = New Point(x, y), .AutoSize = True}
        parent.Controls.Add(l)
        Return l
    End Function

    ''' <summary>A fixed label that wraps its text.</summary>
    Private Shared Function Note(parent As Control, name As String, text As String, x As Integer, y As Integer, w As Integer, h As Integer) As Label
        Dim l As New Label() With {.Name = name, .Text = text, .Location = New Point(x, y), .Size = New Size(w, h)}
        parent.Controls.Add(l)
        Return l
    End Function

    Private Shared Function Check(parent As Control, name As String, text As String, x As Integer, y As Integer, w As Integer) As ClassRemoteControlV2CheckBox
        Dim c As New ClassRemoteControlV2CheckBox() With {.Name = name, .Text = text, .Location = New Point(x, y), .Size = New Size(w, 22)}
        parent.Controls.Add(c)
        Return c
    End Function

    Private Shared Function Button(parent As Control, name As String, text As String, x As Integer, y As Integer, w As Integer) As ClassRemoteControlV2RigButton
        Dim b As New ClassRemoteControlV2RigButton() With {.Name = name, .Text = text, .Location = New Point(x, y), .Size = New Size(w, 32)}
        parent.Controls.Add(b)
        Return b
    End Function

    Private Shared Function Combo(parent As Control, name As String, x As Integer, y As Integer, w As Integer, items As String()) As ComboBox
        Dim c As New ComboBox() With {.Name = name, .DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(x, y), .Width = w}
        c.Items.AddRange(items)
        If items.Length > 0 Then c.SelectedIndex = 0
        parent.Controls.Add(c)
        Return c
    End Function

    Private Shared Function Field(parent As Control, name As String, x As Integer, y As Integer, w As Integer) As TextBox
        Dim t As New TextBox() With {.Name = name, .Location = New Point(x, y), .Width = w}
        parent.Controls.Add(t)
        Return t
    End Function

    Private Shared Function Slider(parent As Control, name As String, x As Integer, y As Integer) As TrackBar
        Dim t As New TrackBar() With {.Name = name, .AutoSize = False, .Minimum = 0, .Maximum = 100, .Value = 100, .TickStyle = TickStyle.None,
                                      .Location = New Point(x, y), .Size = New Size(160, 24)}
        parent.Controls.Add(t)
        Return t
    End Function

    Private Shared Function Level(parent As Control, name As String, x As Integer, y As Integer) As ClassRemoteControlV2LevelBar
        Dim l As New ClassRemoteControlV2LevelBar() With {.Name = name, .Location = New Point(x, y), .Size = New Size(150, 12)}
        parent.Controls.Add(l)
        Return l
    End Function

    ''' <summary>One Box quick-setting row of the CW / PTT card: caption, -, value, +; hidden until a Box answers.</summary>
    Private Sub BoxRow(key As String, caption As String, y As Integer,
                       ByRef cap As Label, ByRef down As ClassRemoteControlV2RigButton, ByRef value As Label, ByRef up As ClassRemoteControlV2RigButton)
        cap = Lbl(cardOpCwPtt, "lblBox" & key & "Caption", caption, 166, y + 2)
        down = Button(cardOpCwPtt, "btnBox" & key & "Down", "-", 241, y, 22)
        value = Note(cardOpCwPtt, "lblBox" & key & "Value", "—", 264, y + 2, 61, 17)
        value.TextAlign = ContentAlignment.MiddleCenter
        up = Button(cardOpCwPtt, "btnBox" & key & "Up", "+", 326, y, 22)
        down.Height = 21
        up.Height = 21
        For Each c As Control In {cap, down, value, up}
            c.Visible = False
        Next
    End Sub

End Class
End Namespace
