Namespace CW1
Partial Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart2()
        Me.tabEthernet.Controls.Add(Me.txtEthDns)
        Me.tabEthernet.Controls.Add(Me.btnEthApply)
        Me.tabEthernet.Controls.Add(Me.btnEthShow)
        Me.tabEthernet.Controls.Add(Me.btnEthClear)
        Me.tabEthernet.Controls.Add(Me.lblEthReply)
        Me.tabEthernet.Controls.Add(Me.lblEthLiveHeader)
        Me.tabEthernet.Controls.Add(Me.txtEthLive)
        Me.tabEthernet.Controls.Add(Me.lblEthInfo)
        Me.tabEthernet.Location = New System.Drawing.Point(4, 24)
        Me.tabEthernet.Name = "tabEthernet"
        Me.tabEthernet.Padding = New System.Windows.Forms.Padding(3)
        Me.tabEthernet.Size = New System.Drawing.Size(986, 558)
        Me.tabEthernet.TabIndex = 12
        Me.tabEthernet.Text = "Ethernet"
        '
        'swEthOnOff
        '
        Me.swEthOnOff.AutoSize = True
        Me.swEthOnOff.Location = New System.Drawing.Point(15, 5)
        Me.swEthOnOff.Margin = New System.Windows.Forms.Padding(0)
        Me.swEthOnOff.Name = "swEthOnOff"
        Me.swEthOnOff.Size = New System.Drawing.Size(170, 37)
        Me.swEthOnOff.TabIndex = 0
        Me.swEthOnOff.Text = "Ethernet ON/OFF"
        '
        'lblEthStatus
        '
        Me.lblEthStatus.AutoSize = False
        Me.lblEthStatus.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblEthStatus.Location = New System.Drawing.Point(200, 14)
        Me.lblEthStatus.Name = "lblEthStatus"
        Me.lblEthStatus.Size = New System.Drawing.Size(770, 19)
        Me.lblEthStatus.TabIndex = 1
        Me.lblEthStatus.Text = "Ethernet: unknown"
        '
        'swEthDhcp
        '
        Me.swEthDhcp.AutoSize = True
        Me.swEthDhcp.Checked = True
        Me.swEthDhcp.CheckState = System.Windows.Forms.CheckState.Checked
        Me.swEthDhcp.Location = New System.Drawing.Point(15, 55)
        Me.swEthDhcp.Margin = New System.Windows.Forms.Padding(0)
        Me.swEthDhcp.Name = "swEthDhcp"
        Me.swEthDhcp.Size = New System.Drawing.Size(100, 37)
        Me.swEthDhcp.TabIndex = 2
        Me.swEthDhcp.Text = "DHCP"
        '
        'txtEthIp
        '
        Me.txtEthIp.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.txtEthIp.Location = New System.Drawing.Point(15, 100)
        Me.txtEthIp.MaxLength = 15
        Me.txtEthIp.Name = "txtEthIp"
        SetPlaceholderText(Me.txtEthIp, "IP Address")
        Me.txtEthIp.Size = New System.Drawing.Size(220, 48)
        Me.txtEthIp.TabIndex = 3
        '
        'txtEthMask
        '
        Me.txtEthMask.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.txtEthMask.Location = New System.Drawing.Point(S3_RESTART_POLL_MS, 100)
        Me.txtEthMask.MaxLength = 15
        Me.txtEthMask.Name = "txtEthMask"
        SetPlaceholderText(Me.txtEthMask, "Netmask")
        Me.txtEthMask.Size = New System.Drawing.Size(220, 48)
        Me.txtEthMask.TabIndex = 4
        '
        'txtEthGw
        '
        Me.txtEthGw.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.txtEthGw.Location = New System.Drawing.Point(15, 160)
        Me.txtEthGw.MaxLength = 15
        Me.txtEthGw.Name = "txtEthGw"
        SetPlaceholderText(Me.txtEthGw, "Gateway")
        Me.txtEthGw.Size = New System.Drawing.Size(220, 48)
        Me.txtEthGw.TabIndex = 5
        '
        'txtEthDns
        '
        Me.txtEthDns.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.txtEthDns.Location = New System.Drawing.Point(S3_RESTART_POLL_MS, 160)
        Me.txtEthDns.MaxLength = 15
        Me.txtEthDns.Name = "txtEthDns"
        SetPlaceholderText(Me.txtEthDns, "DNS Server")
        Me.txtEthDns.Size = New System.Drawing.Size(220, 48)
        Me.txtEthDns.TabIndex = 6
        '
        'btnEthApply
        '
        Me.btnEthApply.Location = New System.Drawing.Point(15, 220)
        Me.btnEthApply.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnEthApply.Name = "btnEthApply"
        Me.btnEthApply.Size = New System.Drawing.Size(80, 36)
        Me.btnEthApply.TabIndex = 7
        Me.btnEthApply.Caption = "APPLY"
        '
        'btnEthShow
        '
        Me.btnEthShow.Location = New System.Drawing.Point(110, 220)
        Me.btnEthShow.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnEthShow.Name = "btnEthShow"
        Me.btnEthShow.Size = New System.Drawing.Size(70, 36)
        Me.btnEthShow.TabIndex = 8
        Me.btnEthShow.Caption = "SHOW"
        '
        'btnEthClear
        '
        Me.btnEthClear.Location = New System.Drawing.Point(195, 220)
        Me.btnEthClear.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnEthClear.Name = "btnEthClear"
        Me.btnEthClear.Size = New System.Drawing.Size(70, 36)
        Me.btnEthClear.TabIndex = 9
        Me.btnEthClear.Caption = "CLEAR"
        '
        'lblEthReply
        '
        Me.lblEthReply.AutoSize = False
        Me.lblEthReply.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblEthReply.Location = New System.Drawing.Point(15, 270)
        Me.lblEthReply.Name = "lblEthReply"
        Me.lblEthReply.Size = New System.Drawing.Size(955, 60)
        Me.lblEthReply.TabIndex = 10
        '
        'lblEthLiveHeader
        '
        Me.lblEthLiveHeader.AutoSize = True
        Me.lblEthLiveHeader.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblEthLiveHeader.Location = New System.Drawing.Point(500, 55)
        Me.lblEthLiveHeader.Name = "lblEthLiveHeader"
        Me.lblEthLiveHeader.Size = New System.Drawing.Size(120, 19)
        Me.lblEthLiveHeader.TabIndex = 11
        Me.lblEthLiveHeader.Text = "━━ Live status ━━"
        '
        'txtEthLive
        '
        Me.txtEthLive.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtEthLive.Font = New System.Drawing.Font("Consolas", 9.0!)
        Me.txtEthLive.Location = New System.Drawing.Point(500, 80)
        Me.txtEthLive.Multiline = True
        Me.txtEthLive.Name = "txtEthLive"
        Me.txtEthLive.ReadOnly = True
        Me.txtEthLive.Size = New System.Drawing.Size(470, 176)
        Me.txtEthLive.TabIndex = 12
        Me.txtEthLive.TabStop = False
        '
        'lblEthInfo
        '
        Me.lblEthInfo.AutoSize = False
        Me.lblEthInfo.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.lblEthInfo.ForeColor = System.Drawing.Color.Gray
        Me.lblEthInfo.Location = New System.Drawing.Point(15, 350)
        Me.lblEthInfo.Name = "lblEthInfo"
        Me.lblEthInfo.Size = New System.Drawing.Size(955, LED_TEST_LEVEL)
        Me.lblEthInfo.TabIndex = 13
        Me.lblEthInfo.Text = "Ethernet is used first whenever the cable has a link; WiFi (if set up) is the au" &
    "tomatic fallback. Bluetooth LE can run together with Ethernet. Ethernet is off b" &
    "y default."
        '
        'tabBluetooth
        '
        Me.tabBluetooth.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.tabBluetooth.Controls.Add(Me.lblBtHeader)
        Me.tabBluetooth.Controls.Add(Me.swBluetoothAudio)
        Me.tabBluetooth.Controls.Add(Me.lblBtWifiHint)
        Me.tabBluetooth.Controls.Add(Me.btnBtPair)
        Me.tabBluetooth.Controls.Add(Me.lblBtStatus)
        Me.tabBluetooth.Controls.Add(Me.lblBtSerialOnlyHint)
        Me.tabBluetooth.Controls.Add(Me.lblBtSwitchConnHint)
        Me.tabBluetooth.Controls.Add(Me.lblBtGainCaption)
        Me.tabBluetooth.Controls.Add(Me.nudBtGain)
        Me.tabBluetooth.Controls.Add(Me.btnBtApply)
        Me.tabBluetooth.Controls.Add(Me.btnBtShow)
        Me.tabBluetooth.Controls.Add(Me.lblBleHeader)
        Me.tabBluetooth.Controls.Add(Me.swBle)
        Me.tabBluetooth.Controls.Add(Me.btnBlePair)
        Me.tabBluetooth.Controls.Add(Me.btnBleKick)
        Me.tabBluetooth.Controls.Add(Me.btnBleShow)
        Me.tabBluetooth.Controls.Add(Me.lblBleStatus)
        Me.tabBluetooth.Controls.Add(Me.lblBleDiag)
        Me.tabBluetooth.Controls.Add(Me.btnBleBondsClear)
        Me.tabBluetooth.Controls.Add(Me.lblBtS3Notice)
        Me.tabBluetooth.Location = New System.Drawing.Point(4, 24)
        Me.tabBluetooth.Name = "tabBluetooth"
        Me.tabBluetooth.Padding = New System.Windows.Forms.Padding(3)
        Me.tabBluetooth.Size = New System.Drawing.Size(986, 558)
        Me.tabBluetooth.TabIndex = 11
        Me.tabBluetooth.Text = "Bluetooth"
        '
        'lblBleHeader
        '
        Me.lblBleHeader.AutoSize = True
        Me.lblBleHeader.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblBleHeader.Location = New System.Drawing.Point(520, 20)
        Me.lblBleHeader.Name = "lblBleHeader"
        Me.lblBleHeader.Size = New System.Drawing.Size(120, 19)
        Me.lblBleHeader.TabIndex = 80
        Me.lblBleHeader.Text = "━━ Bluetooth LE ━━"
        '
        'swBle
        '
        Me.swBle.AutoSize = True
        Me.swBle.Location = New System.Drawing.Point(514, 39)
        Me.swBle.Margin = New System.Windows.Forms.Padding(0)
        Me.swBle.Name = "swBle"
        Me.swBle.Size = New System.Drawing.Size(200, 37)
        Me.swBle.TabIndex = 81
        Me.swBle.Text = "Bluetooth LE"
        '
        'btnBlePair
        '
        Me.btnBlePair.Location = New System.Drawing.Point(722, 35)
        Me.btnBlePair.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnBlePair.Name = "btnBlePair"
        Me.btnBlePair.Size = New System.Drawing.Size(90, 36)
        Me.btnBlePair.TabIndex = 82
        Me.btnBlePair.Caption = "PAIRING"
        '
        'btnBleKick
        '
        Me.btnBleKick.Location = New System.Drawing.Point(618, 168)
        Me.btnBleKick.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnBleKick.Name = "btnBleKick"
        Me.btnBleKick.Size = New System.Drawing.Size(90, 36)
        Me.btnBleKick.TabIndex = 86
        Me.btnBleKick.Caption = "KICK"
        '
        'btnBleShow
        '
        Me.btnBleShow.Location = New System.Drawing.Point(520, 168)
        Me.btnBleShow.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnBleShow.Name = "btnBleShow"
        Me.btnBleShow.Size = New System.Drawing.Size(90, 36)
        Me.btnBleShow.TabIndex = 85
        Me.btnBleShow.Caption = "SHOW BLE"
        '
        'lblBleStatus
        '
        Me.lblBleStatus.AutoSize = True
        Me.lblBleStatus.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblBleStatus.Location = New System.Drawing.Point(520, 81)
        Me.lblBleStatus.MaximumSize = New System.Drawing.Size(450, 0)
        Me.lblBleStatus.Name = "lblBleStatus"
        Me.lblBleStatus.Size = New System.Drawing.Size(45, 17)
        Me.lblBleStatus.TabIndex = 88
        Me.lblBleStatus.Text = "BLE: —"
        '
        'lblBleDiag
        '
        Me.lblBleDiag.AutoSize = True
        Me.lblBleDiag.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblBleDiag.ForeColor = System.Drawing.Color.Gray
        Me.lblBleDiag.Location = New System.Drawing.Point(520, 124)
        Me.lblBleDiag.MaximumSize = New System.Drawing.Size(450, 0)
        Me.lblBleDiag.Name = "lblBleDiag"
        Me.lblBleDiag.Size = New System.Drawing.Size(0, 17)
        Me.lblBleDiag.TabIndex = 89
        '
        'btnBleBondsClear
        '
        Me.btnBleBondsClear.Location = New System.Drawing.Point(716, 168)
        Me.btnBleBondsClear.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnBleBondsClear.Name = "btnBleBondsClear"
        Me.btnBleBondsClear.Size = New System.Drawing.Size(110, 36)
        Me.btnBleBondsClear.TabIndex = 93
        Me.btnBleBondsClear.Caption = "CLEAR ALL"
        '
        'lblBtS3Notice
        '
        Me.lblBtS3Notice.AutoSize = False
        Me.lblBtS3Notice.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblBtS3Notice.Location = New System.Drawing.Point(18, 50)
        Me.lblBtS3Notice.Name = "lblBtS3Notice"
        Me.lblBtS3Notice.Size = New System.Drawing.Size(440, 44)
        Me.lblBtS3Notice.TabIndex = 94
        Me.lblBtS3Notice.Text = "This box has no Bluetooth Classic audio (A2DP). Bluetooth LE is available on the r" &
    "ight."
        Me.lblBtS3Notice.Visible = False
        '
        'tabAudio
        '
        Me.tabAudio.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.tabAudio.Controls.Add(Me.MaterialLabel8)
        Me.tabAudio.Controls.Add(Me.MaterialLabel5)
        Me.tabAudio.Controls.Add(Me.MaterialLabel3)
        Me.tabAudio.Controls.Add(Me.MaterialLabel2)
        Me.tabAudio.Controls.Add(Me.lblSidetoneHeader)
        Me.tabAudio.Controls.Add(Me.swSidetone)
        Me.tabAudio.Controls.Add(Me.lblSidetoneFreq)
        Me.tabAudio.Controls.Add(Me.nudSidetoneFreq)
        Me.tabAudio.Controls.Add(Me.lblSidetoneGain)
        Me.tabAudio.Controls.Add(Me.nudSidetoneGain)
        Me.tabAudio.Controls.Add(Me.lblSidetoneMixHp)
        Me.tabAudio.Controls.Add(Me.nudSidetoneMixHp)
        Me.tabAudio.Controls.Add(Me.lblSidetoneMixSpk)
        Me.tabAudio.Controls.Add(Me.nudSidetoneMixSpk)
        Me.tabAudio.Controls.Add(Me.lblSidetoneRamp)
        Me.tabAudio.Controls.Add(Me.nudSidetoneRamp)
        Me.tabAudio.Controls.Add(Me.btnSidetoneApply)
        Me.tabAudio.Controls.Add(Me.lblSidetoneShape)
        Me.tabAudio.Controls.Add(Me.rbSidetoneShapeSine)
        Me.tabAudio.Controls.Add(Me.rbSidetoneShapeSinePlus)
        Me.tabAudio.Controls.Add(Me.rbSidetoneShapeCrisp)
        Me.tabAudio.Controls.Add(Me.rbSidetoneShapeSquare)
        Me.tabAudio.Controls.Add(Me.lblVolumeHeader)
        Me.tabAudio.Controls.Add(Me.lblSpkVol)
        Me.tabAudio.Controls.Add(Me.nudSpkVol)
        Me.tabAudio.Controls.Add(Me.lblHpVol)
        Me.tabAudio.Controls.Add(Me.nudHpVol)
        Me.tabAudio.Controls.Add(Me.btnVolumeApply)
        Me.tabAudio.Controls.Add(Me.lblLineInHeader)
        Me.tabAudio.Controls.Add(Me.swAudioMix)
        Me.tabAudio.Controls.Add(Me.swMixMode)
        Me.tabAudio.Controls.Add(Me.lblMixVol)
        Me.tabAudio.Controls.Add(Me.nudMixVol)
        Me.tabAudio.Controls.Add(Me.swMixFilter)
        Me.tabAudio.Controls.Add(Me.lblFilterLowCut)
        Me.tabAudio.Controls.Add(Me.nudFilterLowCut)
        Me.tabAudio.Controls.Add(Me.lblFilterHighCut)
        Me.tabAudio.Controls.Add(Me.nudFilterHighCut)
        Me.tabAudio.Controls.Add(Me.btnLineInApply)
        Me.tabAudio.Controls.Add(Me.lblAudioRoute)
        Me.tabAudio.Controls.Add(Me.cmbAudioRoute)
        Me.tabAudio.Controls.Add(Me.swAudioPaOff)
        Me.tabAudio.Controls.Add(Me.lblAudioPaRuntimeWarn)
        Me.tabAudio.Controls.Add(Me.lblAudioPaLive)
        Me.tabAudio.Controls.Add(Me.lblAudioKeyHeader)
        Me.tabAudio.Controls.Add(Me.lblAudioKeyRuntimeWarn)
        Me.tabAudio.Controls.Add(Me.swAudioKey)
        Me.tabAudio.Controls.Add(Me.lblAudioKeyFreq)
        Me.tabAudio.Controls.Add(Me.nudAudioKeyFreq)
        Me.tabAudio.Controls.Add(Me.lblAudioKeyBw)
        Me.tabAudio.Controls.Add(Me.nudAudioKeyBw)
        Me.tabAudio.Controls.Add(Me.lblAudioKeyWpm)
        Me.tabAudio.Controls.Add(Me.nudAudioKeyWpm)
        Me.tabAudio.Controls.Add(Me.swAudioKeyAfc)
        Me.tabAudio.Controls.Add(Me.btnAudioKeyApply)
        Me.tabAudio.Controls.Add(Me.btnAudioKeyCenter)
        Me.tabAudio.Controls.Add(Me.btnAudioKeyStatsReset)
        Me.tabAudio.Controls.Add(Me.lblAudioKeyLive)
        Me.tabAudio.Controls.Add(Me.lblAudioKeyStats)
        Me.tabAudio.Location = New System.Drawing.Point(4, 24)
        Me.tabAudio.Name = "tabAudio"
        Me.tabAudio.Padding = New System.Windows.Forms.Padding(3)
        Me.tabAudio.Size = New System.Drawing.Size(986, 558)
        Me.tabAudio.TabIndex = 1
        Me.tabAudio.Text = "Audio"
        '
        'lblBtGainCaption
        '
        Me.lblBtGainCaption.AutoSize = True
        Me.lblBtGainCaption.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblBtGainCaption.Location = New System.Drawing.Point(18, 105)
        Me.lblBtGainCaption.MaximumSize = New System.Drawing.Size(430, 0)
        Me.lblBtGainCaption.Name = "lblBtGainCaption"
        Me.lblBtGainCaption.Size = New System.Drawing.Size(146, 17)
        Me.lblBtGainCaption.TabIndex = 70
        Me.lblBtGainCaption.Text = "Bluetooth Gain (0-100):"
        '
        'MaterialLabel8
        '
        Me.MaterialLabel8.AutoSize = True
        Me.MaterialLabel8.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.MaterialLabel8.ForeColor = System.Drawing.Color.Gray
        Me.MaterialLabel8.Location = New System.Drawing.Point(15, 320)
        Me.MaterialLabel8.MaximumSize = New System.Drawing.Size(430, 0)
        Me.MaterialLabel8.Name = "MaterialLabel8"
        Me.MaterialLabel8.Size = New System.Drawing.Size(283, 17)
        Me.MaterialLabel8.TabIndex = 69
        Me.MaterialLabel8.Text = "and a low output level in Mix Volume Settings."
        '
        'lblBtSwitchConnHint
        '
        Me.lblBtSwitchConnHint.AutoSize = True
        Me.lblBtSwitchConnHint.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblBtSwitchConnHint.ForeColor = System.Drawing.Color.OrangeRed
        Me.lblBtSwitchConnHint.Location = New System.Drawing.Point(18, 94)
        Me.lblBtSwitchConnHint.MaximumSize = New System.Drawing.Size(430, 0)
        Me.lblBtSwitchConnHint.Name = "lblBtSwitchConnHint"
        Me.lblBtSwitchConnHint.Size = New System.Drawing.Size(SIDETONE_MIN_HZ_SOLO, 17)
        Me.lblBtSwitchConnHint.TabIndex = 68
        Me.lblBtSwitchConnHint.Text = "Use Settings in main menu to switch connection."
        Me.lblBtSwitchConnHint.Visible = False
        '
        'MaterialLabel5
        '
        Me.MaterialLabel5.AutoSize = True
        Me.MaterialLabel5.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.MaterialLabel5.ForeColor = System.Drawing.Color.Gray
        Me.MaterialLabel5.Location = New System.Drawing.Point(15, 341)
        Me.MaterialLabel5.MaximumSize = New System.Drawing.Size(430, 0)
        Me.MaterialLabel5.Name = "MaterialLabel5"
        Me.MaterialLabel5.Size = New System.Drawing.Size(290, 17)
        Me.MaterialLabel5.TabIndex = 57
        Me.MaterialLabel5.Text = "- best to use Headphones with volume control -"
        '
        'MaterialLabel3
        '
        Me.MaterialLabel3.AutoSize = True
        Me.MaterialLabel3.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.MaterialLabel3.ForeColor = System.Drawing.Color.Gray
        Me.MaterialLabel3.Location = New System.Drawing.Point(15, 298)
        Me.MaterialLabel3.MaximumSize = New System.Drawing.Size(430, 0)
        Me.MaterialLabel3.Name = "MaterialLabel3"
        Me.MaterialLabel3.Size = New System.Drawing.Size(265, 17)
        Me.MaterialLabel3.TabIndex = 55
        Me.MaterialLabel3.Text = "Use a relatively high audio level for Line IN -"
        '
        'MaterialLabel2
        '
        Me.MaterialLabel2.AutoSize = True
        Me.MaterialLabel2.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.MaterialLabel2.ForeColor = System.Drawing.Color.Gray
        Me.MaterialLabel2.Location = New System.Drawing.Point(15, 272)
        Me.MaterialLabel2.MaximumSize = New System.Drawing.Size(430, 0)
        Me.MaterialLabel2.Name = "MaterialLabel2"
        Me.MaterialLabel2.Size = New System.Drawing.Size(244, 17)
        Me.MaterialLabel2.TabIndex = 54
        Me.MaterialLabel2.Text = "Audio to LINE IN might introduce noise!"
        '
        'lblSidetoneHeader
        '
        Me.lblSidetoneHeader.AutoSize = True
        Me.lblSidetoneHeader.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblSidetoneHeader.Location = New System.Drawing.Point(19, 8)
        Me.lblSidetoneHeader.Name = "lblSidetoneHeader"
        Me.lblSidetoneHeader.Size = New System.Drawing.Size(211, 19)
        Me.lblSidetoneHeader.TabIndex = 30
        Me.lblSidetoneHeader.Text = "━━ Sidetone && Mix Settings ━━"
        '
        'swSidetone
        '
        Me.swSidetone.AutoSize = True
        Me.swSidetone.Location = New System.Drawing.Point(15, 35)
        Me.swSidetone.Margin = New System.Windows.Forms.Padding(0)
        Me.swSidetone.Name = "swSidetone"
        Me.swSidetone.Size = New System.Drawing.Size(181, 37)
        Me.swSidetone.TabIndex = 31
        Me.swSidetone.Text = "Sidetone Enabled"
        '
        'lblSidetoneFreq
        '
        Me.lblSidetoneFreq.AutoSize = True
        Me.lblSidetoneFreq.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblSidetoneFreq.Location = New System.Drawing.Point(15, 83)
        Me.lblSidetoneFreq.Name = "lblSidetoneFreq"
        Me.lblSidetoneFreq.Size = New System.Drawing.Size(161, 17)
        Me.lblSidetoneFreq.TabIndex = 32
        Me.lblSidetoneFreq.Text = "Frequency (550-750 Hz):"
        '
        'nudSidetoneFreq
        '
        Me.nudSidetoneFreq.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudSidetoneFreq.Location = New System.Drawing.Point(S3_RESTART_POLL_MS, 80)
        Me.nudSidetoneFreq.Maximum = New Decimal(New Integer() {SIDETONE_MAX_HZ_BOX, 0, 0, 0})
        Me.nudSidetoneFreq.Minimum = New Decimal(New Integer() {SIDETONE_MIN_HZ_BOX, 0, 0, 0})
        Me.nudSidetoneFreq.Name = "nudSidetoneFreq"
        Me.nudSidetoneFreq.Size = New System.Drawing.Size(80, 23)
        Me.nudSidetoneFreq.TabIndex = 33
        Me.nudSidetoneFreq.Value = New Decimal(New Integer() {640, 0, 0, 0})
        '
        'lblSidetoneGain
        '
        Me.lblSidetoneGain.AutoSize = True
        Me.lblSidetoneGain.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblSidetoneGain.Location = New System.Drawing.Point(15, 115)
        Me.lblSidetoneGain.Name = "lblSidetoneGain"
        Me.lblSidetoneGain.Size = New System.Drawing.Size(99, 17)
        Me.lblSidetoneGain.TabIndex = 34
        Me.lblSidetoneGain.Text = "Gain (5-200%):"
        '
        'nudSidetoneGain
        '
        Me.nudSidetoneGain.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nudSidetoneGain.Location = New System.Drawing.Point(S3_RESTART_POLL_MS, 112)
        Me.nudSidetoneGain.Maximum = New Decimal(New Integer() {200, 0, 0, 0})
        Me.nudSidetoneGain.Minimum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nudSidetoneGain.Name = "nudSidetoneGain"
        Me.nudSidetoneGain.Size = New System.Drawing.Size(80, 23)
        Me.nudSidetoneGain.TabIndex = 35
        Me.nudSidetoneGain.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'lblSidetoneMixHp
        '
        Me.lblSidetoneMixHp.AutoSize = True
        Me.lblSidetoneMixHp.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblSidetoneMixHp.Location = New System.Drawing.Point(15, 147)
        Me.lblSidetoneMixHp.Name = "lblSidetoneMixHp"
        Me.lblSidetoneMixHp.Size = New System.Drawing.Size(122, 17)
        Me.lblSidetoneMixHp.TabIndex = 36
        Me.lblSidetoneMixHp.Text = "Mix HP (50-400%):"
        '
        'nudSidetoneMixHp
        '
        Me.nudSidetoneMixHp.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudSidetoneMixHp.Location = New System.Drawing.Point(S3_RESTART_POLL_MS, 144)
        Me.nudSidetoneMixHp.Maximum = New Decimal(New Integer() {400, 0, 0, 0})
        Me.nudSidetoneMixHp.Minimum = New Decimal(New Integer() {50, 0, 0, 0})
        Me.nudSidetoneMixHp.Name = "nudSidetoneMixHp"
        Me.nudSidetoneMixHp.Size = New System.Drawing.Size(80, 23)
        Me.nudSidetoneMixHp.TabIndex = 37
        Me.nudSidetoneMixHp.Value = New Decimal(New Integer() {170, 0, 0, 0})
        '
        'lblSidetoneMixSpk
        '
        Me.lblSidetoneMixSpk.AutoSize = True
        Me.lblSidetoneMixSpk.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblSidetoneMixSpk.Location = New System.Drawing.Point(15, 179)
        Me.lblSidetoneMixSpk.Name = "lblSidetoneMixSpk"
        Me.lblSidetoneMixSpk.Size = New System.Drawing.Size(129, 17)
        Me.lblSidetoneMixSpk.TabIndex = 38
        Me.lblSidetoneMixSpk.Text = "Mix SPK (50-400%):"
        '
        'nudSidetoneMixSpk
        '
        Me.nudSidetoneMixSpk.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudSidetoneMixSpk.Location = New System.Drawing.Point(S3_RESTART_POLL_MS, 176)
        Me.nudSidetoneMixSpk.Maximum = New Decimal(New Integer() {400, 0, 0, 0})
        Me.nudSidetoneMixSpk.Minimum = New Decimal(New Integer() {50, 0, 0, 0})
        Me.nudSidetoneMixSpk.Name = "nudSidetoneMixSpk"
        Me.nudSidetoneMixSpk.Size = New System.Drawing.Size(80, 23)
        Me.nudSidetoneMixSpk.TabIndex = 39
        Me.nudSidetoneMixSpk.Value = New Decimal(New Integer() {125, 0, 0, 0})
        '
        'lblSidetoneRamp
        '
        Me.lblSidetoneRamp.AutoSize = True
        Me.lblSidetoneRamp.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblSidetoneRamp.Location = New System.Drawing.Point(15, 211)
        Me.lblSidetoneRamp.Name = "lblSidetoneRamp"
        Me.lblSidetoneRamp.Size = New System.Drawing.Size(144, 17)
        Me.lblSidetoneRamp.TabIndex = LED_TEST_LEVEL
        Me.lblSidetoneRamp.Text = "Ramp Time (2-15 ms):"
        '
        'nudSidetoneRamp
        '
        Me.nudSidetoneRamp.Location = New System.Drawing.Point(S3_RESTART_POLL_MS, 208)
        Me.nudSidetoneRamp.Maximum = New Decimal(New Integer() {15, 0, 0, 0})
        Me.nudSidetoneRamp.Minimum = New Decimal(New Integer() {2, 0, 0, 0})
        Me.nudSidetoneRamp.Name = "nudSidetoneRamp"
        Me.nudSidetoneRamp.Size = New System.Drawing.Size(80, 23)
        Me.nudSidetoneRamp.TabIndex = 41
        Me.nudSidetoneRamp.Value = New Decimal(New Integer() {4, 0, 0, 0})
        '
        'btnSidetoneApply
        '
        Me.btnSidetoneApply.Location = New System.Drawing.Point(15, 234)
        Me.btnSidetoneApply.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnSidetoneApply.Name = "btnSidetoneApply"
        Me.btnSidetoneApply.Size = New System.Drawing.Size(140, 36)
        Me.btnSidetoneApply.TabIndex = 42
        Me.btnSidetoneApply.Caption = "APPLY SIDETONE"
        '
        'lblSidetoneShape
        '
        Me.lblSidetoneShape.AutoSize = True
        Me.lblSidetoneShape.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblSidetoneShape.Location = New System.Drawing.Point(360, 83)
        Me.lblSidetoneShape.Name = "lblSidetoneShape"
        Me.lblSidetoneShape.Size = New System.Drawing.Size(74, 17)
        Me.lblSidetoneShape.TabIndex = 43
        Me.lblSidetoneShape.Text = "Tone shape:"
        '
        'rbSidetoneShapeSine
        '
        Me.rbSidetoneShapeSine.AutoCheck = False
        Me.rbSidetoneShapeSine.AutoSize = True
        Me.rbSidetoneShapeSine.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.rbSidetoneShapeSine.Location = New System.Drawing.Point(360, 114)
        Me.rbSidetoneShapeSine.Name = "rbSidetoneShapeSine"
        Me.rbSidetoneShapeSine.Size = New System.Drawing.Size(50, 21)
        Me.rbSidetoneShapeSine.TabIndex = 44
        Me.rbSidetoneShapeSine.Text = "Sine"
        '
        'rbSidetoneShapeSinePlus
        '
        Me.rbSidetoneShapeSinePlus.AutoCheck = False
        Me.rbSidetoneShapeSinePlus.AutoSize = True
        Me.rbSidetoneShapeSinePlus.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.rbSidetoneShapeSinePlus.Location = New System.Drawing.Point(360, 146)
        Me.rbSidetoneShapeSinePlus.Name = "rbSidetoneShapeSinePlus"
        Me.rbSidetoneShapeSinePlus.Size = New System.Drawing.Size(60, 21)
        Me.rbSidetoneShapeSinePlus.TabIndex = 45
        Me.rbSidetoneShapeSinePlus.Text = "Sine+"
        '
        'rbSidetoneShapeCrisp
        '
        Me.rbSidetoneShapeCrisp.AutoCheck = False
        Me.rbSidetoneShapeCrisp.AutoSize = True
        Me.rbSidetoneShapeCrisp.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.rbSidetoneShapeCrisp.Location = New System.Drawing.Point(360, 178)
        Me.rbSidetoneShapeCrisp.Name = "rbSidetoneShapeCrisp"
        Me.rbSidetoneShapeCrisp.Size = New System.Drawing.Size(58, 21)
        Me.rbSidetoneShapeCrisp.TabIndex = 46
        Me.rbSidetoneShapeCrisp.Text = "Crisp"
        '
        'rbSidetoneShapeSquare
        '
        Me.rbSidetoneShapeSquare.AutoCheck = False
        Me.rbSidetoneShapeSquare.AutoSize = True
        Me.rbSidetoneShapeSquare.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.rbSidetoneShapeSquare.Location = New System.Drawing.Point(360, 210)
        Me.rbSidetoneShapeSquare.Name = "rbSidetoneShapeSquare"
        Me.rbSidetoneShapeSquare.Size = New System.Drawing.Size(66, 21)
        Me.rbSidetoneShapeSquare.TabIndex = 47
        Me.rbSidetoneShapeSquare.Text = "Square"
        '
        'lblVolumeHeader
        '
        Me.lblVolumeHeader.AutoSize = True
        Me.lblVolumeHeader.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblVolumeHeader.Location = New System.Drawing.Point(500, 8)
        Me.lblVolumeHeader.Name = "lblVolumeHeader"
        Me.lblVolumeHeader.Size = New System.Drawing.Size(87, 19)
        Me.lblVolumeHeader.TabIndex = 41
        Me.lblVolumeHeader.Text = "━━ Volume ━━"
        '
        'lblSpkVol
        '
        Me.lblSpkVol.AutoSize = True
        Me.lblSpkVol.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblSpkVol.Location = New System.Drawing.Point(500, LED_TEST_LEVEL)
        Me.lblSpkVol.Name = "lblSpkVol"
        Me.lblSpkVol.Size = New System.Drawing.Size(110, 17)
        Me.lblSpkVol.TabIndex = 42
        Me.lblSpkVol.Text = "Speaker (0-100):"
        '
        'nudSpkVol
        '
        Me.nudSpkVol.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nudSpkVol.Location = New System.Drawing.Point(735, 37)
        Me.nudSpkVol.Name = "nudSpkVol"
        Me.nudSpkVol.Size = New System.Drawing.Size(80, 23)
        Me.nudSpkVol.TabIndex = 43
        Me.nudSpkVol.Value = New Decimal(New Integer() {80, 0, 0, 0})
        '
        'lblHpVol
        '
        Me.lblHpVol.AutoSize = True
        Me.lblHpVol.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblHpVol.Location = New System.Drawing.Point(500, 72)
        Me.lblHpVol.Name = "lblHpVol"
        Me.lblHpVol.Size = New System.Drawing.Size(132, 17)
        Me.lblHpVol.TabIndex = 44
        Me.lblHpVol.Text = "Headphone (0-100):"
        '
        'nudHpVol
        '
        Me.nudHpVol.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nudHpVol.Location = New System.Drawing.Point(735, 69)
        Me.nudHpVol.Name = "nudHpVol"
        Me.nudHpVol.Size = New System.Drawing.Size(80, 23)
        Me.nudHpVol.TabIndex = 45
        Me.nudHpVol.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'btnVolumeApply
        '
        Me.btnVolumeApply.Location = New System.Drawing.Point(500, 103)
        Me.btnVolumeApply.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnVolumeApply.Name = "btnVolumeApply"
        Me.btnVolumeApply.Size = New System.Drawing.Size(129, 36)
        Me.btnVolumeApply.TabIndex = 46
        Me.btnVolumeApply.Caption = "APPLY VOLUME"
        '
        'lblLineInHeader
        '
        Me.lblLineInHeader.AutoSize = True
        Me.lblLineInHeader.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblLineInHeader.Location = New System.Drawing.Point(500, 160)
        Me.lblLineInHeader.Name = "lblLineInHeader"
        Me.lblLineInHeader.Size = New System.Drawing.Size(80, 19)
        Me.lblLineInHeader.TabIndex = 47
        Me.lblLineInHeader.Text = "━━ Line-In ━━"
        '
        'swAudioMix
        '
        Me.swAudioMix.AutoSize = True
        Me.swAudioMix.Location = New System.Drawing.Point(500, 185)
        Me.swAudioMix.Margin = New System.Windows.Forms.Padding(0)
        Me.swAudioMix.Name = "swAudioMix"
        Me.swAudioMix.Size = New System.Drawing.Size(199, 37)
        Me.swAudioMix.TabIndex = 48
        Me.swAudioMix.Text = "Line-In Mix-Through"
        '
        'swMixMode
        '
        Me.swMixMode.AutoSize = True
        Me.swMixMode.Location = New System.Drawing.Point(500, 225)
        Me.swMixMode.Margin = New System.Windows.Forms.Padding(0)
        Me.swMixMode.Name = "swMixMode"
        Me.swMixMode.Size = New System.Drawing.Size(178, 37)
        Me.swMixMode.TabIndex = 54
        Me.swMixMode.Text = "Digital Mix Mode"
        '
        'lblMixVol
        '
        Me.lblMixVol.AutoSize = True
        Me.lblMixVol.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblMixVol.Location = New System.Drawing.Point(500, 275)
        Me.lblMixVol.Name = "lblMixVol"
        Me.lblMixVol.Size = New System.Drawing.Size(142, 17)
        Me.lblMixVol.TabIndex = 52
        Me.lblMixVol.Text = "Mix Volume (0-100%):"
        '
        'nudMixVol
        '
        Me.nudMixVol.Location = New System.Drawing.Point(735, 272)
        Me.nudMixVol.Name = "nudMixVol"
        Me.nudMixVol.Size = New System.Drawing.Size(80, 23)
        Me.nudMixVol.TabIndex = 53
        Me.nudMixVol.Value = New Decimal(New Integer() {50, 0, 0, 0})
        '
        'swMixFilter
        '
        Me.swMixFilter.AutoSize = True
        Me.swMixFilter.Location = New System.Drawing.Point(500, SIDETONE_MIN_HZ_SOLO)
        Me.swMixFilter.Margin = New System.Windows.Forms.Padding(0)
        Me.swMixFilter.Name = "swMixFilter"
        Me.swMixFilter.Size = New System.Drawing.Size(173, 37)
        Me.swMixFilter.TabIndex = 71
        Me.swMixFilter.Text = "Digital Mix Filter"
        '
        'lblFilterLowCut
        '
        Me.lblFilterLowCut.AutoSize = True
        Me.lblFilterLowCut.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblFilterLowCut.Location = New System.Drawing.Point(500, 345)
        Me.lblFilterLowCut.Name = "lblFilterLowCut"
        Me.lblFilterLowCut.Size = New System.Drawing.Size(148, 17)
        Me.lblFilterLowCut.TabIndex = 72
        Me.lblFilterLowCut.Text = "Low Cut (50-5000 Hz):"
        '
        'nudFilterLowCut
        '
        Me.nudFilterLowCut.Location = New System.Drawing.Point(735, 342)
        Me.nudFilterLowCut.Maximum = New Decimal(New Integer() {5000, 0, 0, 0})
        Me.nudFilterLowCut.Minimum = New Decimal(New Integer() {50, 0, 0, 0})
        Me.nudFilterLowCut.Name = "nudFilterLowCut"
        Me.nudFilterLowCut.Size = New System.Drawing.Size(80, 23)
        Me.nudFilterLowCut.TabIndex = 73
        Me.nudFilterLowCut.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'lblFilterHighCut
        '
        Me.lblFilterHighCut.AutoSize = True
        Me.lblFilterHighCut.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblFilterHighCut.Location = New System.Drawing.Point(500, 370)
        Me.lblFilterHighCut.Name = "lblFilterHighCut"
        Me.lblFilterHighCut.Size = New System.Drawing.Size(166, 17)
        Me.lblFilterHighCut.TabIndex = 74
        Me.lblFilterHighCut.Text = "High Cut (500-20000 Hz):"
        '
        'nudFilterHighCut
        '
        Me.nudFilterHighCut.Location = New System.Drawing.Point(735, 367)
        Me.nudFilterHighCut.Maximum = New Decimal(New Integer() {S3_RESTART_TIMEOUT_MS, 0, 0, 0})
        Me.nudFilterHighCut.Minimum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.nudFilterHighCut.Name = "nudFilterHighCut"
        Me.nudFilterHighCut.Size = New System.Drawing.Size(80, 23)
        Me.nudFilterHighCut.TabIndex = 75
        Me.nudFilterHighCut.Value = New Decimal(New Integer() {5000, 0, 0, 0})
        '
        'btnLineInApply
        '
        Me.btnLineInApply.Location = New System.Drawing.Point(500, 395)
        Me.btnLineInApply.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnLineInApply.Name = "btnLineInApply"
        Me.btnLineInApply.Size = New System.Drawing.Size(121, 36)
        Me.btnLineInApply.TabIndex = 51
        Me.btnLineInApply.Caption = "APPLY LINE-IN"
        '
        'lblAudioRoute
        '
        Me.lblAudioRoute.AutoSize = True
        Me.lblAudioRoute.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblAudioRoute.Location = New System.Drawing.Point(500, 445)
        Me.lblAudioRoute.Name = "lblAudioRoute"
        Me.lblAudioRoute.Size = New System.Drawing.Size(81, 17)
        Me.lblAudioRoute.TabIndex = 76
        Me.lblAudioRoute.Text = "Audio Route:"
        '
        'cmbAudioRoute
        '
        Me.cmbAudioRoute.DropDownHeight = 174
        Me.cmbAudioRoute.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAudioRoute.DropDownWidth = 121
        Me.cmbAudioRoute.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.cmbAudioRoute.FormattingEnabled = True
        Me.cmbAudioRoute.IntegralHeight = False
        Me.cmbAudioRoute.Items.AddRange(New Object() {"AUTO", "BOTH", "SPEAKER"})
        Me.cmbAudioRoute.Location = New System.Drawing.Point(635, 430)
        Me.cmbAudioRoute.MaxDropDownItems = 4
        Me.cmbAudioRoute.Name = "cmbAudioRoute"
        Me.cmbAudioRoute.Size = New System.Drawing.Size(180, 49)
        Me.cmbAudioRoute.TabIndex = 77
        '
        'swAudioPaOff
        '
        Me.swAudioPaOff.AutoSize = True
        Me.swAudioPaOff.Location = New System.Drawing.Point(500, 485)
        Me.swAudioPaOff.Margin = New System.Windows.Forms.Padding(0)
        Me.swAudioPaOff.Name = "swAudioPaOff"
        Me.swAudioPaOff.Size = New System.Drawing.Size(123, 37)
        Me.swAudioPaOff.TabIndex = 78
        Me.swAudioPaOff.Text = "Speaker Off"
        '
        'lblAudioPaRuntimeWarn
        '
        Me.lblAudioPaRuntimeWarn.AutoSize = True
        Me.lblAudioPaRuntimeWarn.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblAudioPaRuntimeWarn.ForeColor = System.Drawing.Color.OrangeRed
        Me.lblAudioPaRuntimeWarn.Location = New System.Drawing.Point(640, 493)
        Me.lblAudioPaRuntimeWarn.Name = "lblAudioPaRuntimeWarn"
        Me.lblAudioPaRuntimeWarn.Size = New System.Drawing.Size(248, 19)
        Me.lblAudioPaRuntimeWarn.TabIndex = 79
        Me.lblAudioPaRuntimeWarn.Text = "● Runtime only — resets on reboot"
        '
        'lblAudioPaLive
        '
        Me.lblAudioPaLive.AutoSize = False
        Me.lblAudioPaLive.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblAudioPaLive.ForeColor = System.Drawing.Color.Gray
        Me.lblAudioPaLive.Location = New System.Drawing.Point(500, 527)
        Me.lblAudioPaLive.Name = "lblAudioPaLive"
        Me.lblAudioPaLive.Size = New System.Drawing.Size(470, 17)
        Me.lblAudioPaLive.TabIndex = 80
        '
        'lblAudioKeyHeader
        '
        Me.lblAudioKeyHeader.AutoSize = True
        Me.lblAudioKeyHeader.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblAudioKeyHeader.Location = New System.Drawing.Point(19, 362)
        Me.lblAudioKeyHeader.Name = "lblAudioKeyHeader"
        Me.lblAudioKeyHeader.Size = New System.Drawing.Size(155, 19)
        Me.lblAudioKeyHeader.TabIndex = 81
        Me.lblAudioKeyHeader.Text = "━━ Audio Key Input ━━"
        '
        'lblAudioKeyRuntimeWarn
        '
        Me.lblAudioKeyRuntimeWarn.AutoSize = True
        Me.lblAudioKeyRuntimeWarn.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblAudioKeyRuntimeWarn.ForeColor = System.Drawing.Color.OrangeRed
        Me.lblAudioKeyRuntimeWarn.Location = New System.Drawing.Point(240, 362)
        Me.lblAudioKeyRuntimeWarn.Name = "lblAudioKeyRuntimeWarn"
        Me.lblAudioKeyRuntimeWarn.Size = New System.Drawing.Size(248, 19)
        Me.lblAudioKeyRuntimeWarn.TabIndex = 82
        Me.lblAudioKeyRuntimeWarn.Text = "● Runtime only — resets on reboot"
        '
        'swAudioKey
        '
        Me.swAudioKey.AutoSize = True
        Me.swAudioKey.Location = New System.Drawing.Point(15, 385)
        Me.swAudioKey.Margin = New System.Windows.Forms.Padding(0)
        Me.swAudioKey.Name = "swAudioKey"
        Me.swAudioKey.Size = New System.Drawing.Size(243, 37)
        Me.swAudioKey.TabIndex = 83
        Me.swAudioKey.Text = "Take TX timing from LINE IN"
        '
        'lblAudioKeyFreq
        '
        Me.lblAudioKeyFreq.AutoSize = True
        Me.lblAudioKeyFreq.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblAudioKeyFreq.Location = New System.Drawing.Point(15, 429)
        Me.lblAudioKeyFreq.Name = "lblAudioKeyFreq"
        Me.lblAudioKeyFreq.Size = New System.Drawing.Size(127, 17)
        Me.lblAudioKeyFreq.TabIndex = 84
        Me.lblAudioKeyFreq.Text = "Tone (200-2000 Hz):"
        '
        'nudAudioKeyFreq
        '
        Me.nudAudioKeyFreq.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudAudioKeyFreq.Location = New System.Drawing.Point(160, 426)
        Me.nudAudioKeyFreq.Maximum = New Decimal(New Integer() {S3_RESTART_SETTLE_MS, 0, 0, 0})
        Me.nudAudioKeyFreq.Minimum = New Decimal(New Integer() {200, 0, 0, 0})
        Me.nudAudioKeyFreq.Name = "nudAudioKeyFreq"
        Me.nudAudioKeyFreq.Size = New System.Drawing.Size(80, 23)
        Me.nudAudioKeyFreq.TabIndex = 85
        Me.nudAudioKeyFreq.Value = New Decimal(New Integer() {600, 0, 0, 0})
        '
        'lblAudioKeyBw
        '
        Me.lblAudioKeyBw.AutoSize = True
        Me.lblAudioKeyBw.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblAudioKeyBw.Location = New System.Drawing.Point(260, 429)
        Me.lblAudioKeyBw.Name = "lblAudioKeyBw"
        Me.lblAudioKeyBw.Size = New System.Drawing.Size(103, 17)
        Me.lblAudioKeyBw.TabIndex = 86
        Me.lblAudioKeyBw.Text = "Bandwidth (Hz):"
        '
        'nudAudioKeyBw
        '
        Me.nudAudioKeyBw.Increment = New Decimal(New Integer() {50, 0, 0, 0})
        Me.nudAudioKeyBw.Location = New System.Drawing.Point(400, 426)
        Me.nudAudioKeyBw.Maximum = New Decimal(New Integer() {BOOT_BAUD_RATE, 0, 0, 0})
        Me.nudAudioKeyBw.Minimum = New Decimal(New Integer() {50, 0, 0, 0})
        Me.nudAudioKeyBw.Name = "nudAudioKeyBw"
        Me.nudAudioKeyBw.Size = New System.Drawing.Size(80, 23)
        Me.nudAudioKeyBw.TabIndex = 87
        Me.nudAudioKeyBw.Value = New Decimal(New Integer() {500, 0, 0, 0})
        '
        'lblAudioKeyWpm
        '
        Me.lblAudioKeyWpm.AutoSize = True
    End Sub

End Class
End Namespace
