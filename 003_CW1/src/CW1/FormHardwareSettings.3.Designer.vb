Imports Microsoft.VisualBasic.CompilerServices

Namespace CW1
Partial Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponentPart3()
        'lblAudioKeyWpm
        '
        Me.lblAudioKeyWpm.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblAudioKeyWpm.Location = New System.Drawing.Point(15, 457)
        Me.lblAudioKeyWpm.Name = "lblAudioKeyWpm"
        Me.lblAudioKeyWpm.Size = New System.Drawing.Size(122, 17)
        Me.lblAudioKeyWpm.TabIndex = 88
        Me.lblAudioKeyWpm.Text = "Max. speed (WPM):"
        '
        'nudAudioKeyWpm
        '
        Me.nudAudioKeyWpm.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudAudioKeyWpm.Location = New System.Drawing.Point(160, 454)
        Me.nudAudioKeyWpm.Maximum = New Decimal(New Integer() {AUDIO_KEY_POLL_MS, 0, 0, 0})
        Me.nudAudioKeyWpm.Minimum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.nudAudioKeyWpm.Name = "nudAudioKeyWpm"
        Me.nudAudioKeyWpm.Size = New System.Drawing.Size(80, 23)
        Me.nudAudioKeyWpm.TabIndex = 89
        Me.nudAudioKeyWpm.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'swAudioKeyAfc
        '
        Me.swAudioKeyAfc.AutoSize = True
        Me.swAudioKeyAfc.Location = New System.Drawing.Point(260, 385)
        Me.swAudioKeyAfc.Margin = New System.Windows.Forms.Padding(0)
        Me.swAudioKeyAfc.Name = "swAudioKeyAfc"
        Me.swAudioKeyAfc.Size = New System.Drawing.Size(178, 37)
        Me.swAudioKeyAfc.TabIndex = 92
        Me.swAudioKeyAfc.Text = "Follow tone (AFC)"
        '
        'btnAudioKeyApply
        '
        Me.btnAudioKeyApply.Location = New System.Drawing.Point(15, 482)
        Me.btnAudioKeyApply.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnAudioKeyApply.Name = "btnAudioKeyApply"
        Me.btnAudioKeyApply.Size = New System.Drawing.Size(150, 36)
        Me.btnAudioKeyApply.TabIndex = 93
        Me.btnAudioKeyApply.Caption = "APPLY AUDIO KEY"
        '
        'lblAudioKeyLive
        '
        Me.lblAudioKeyLive.AutoSize = False
        Me.lblAudioKeyLive.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblAudioKeyLive.ForeColor = System.Drawing.Color.Gray
        Me.lblAudioKeyLive.Location = New System.Drawing.Point(15, 521)
        Me.lblAudioKeyLive.Name = "lblAudioKeyLive"
        Me.lblAudioKeyLive.Size = New System.Drawing.Size(470, 17)
        Me.lblAudioKeyLive.TabIndex = 94
        '
        'btnAudioKeyCenter
        '
        Me.btnAudioKeyCenter.Location = New System.Drawing.Point(171, 482)
        Me.btnAudioKeyCenter.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnAudioKeyCenter.Name = "btnAudioKeyCenter"
        Me.btnAudioKeyCenter.Size = New System.Drawing.Size(140, 36)
        Me.btnAudioKeyCenter.TabIndex = 95
        Me.btnAudioKeyCenter.Caption = "SET AS CENTER"
        '
        'btnAudioKeyStatsReset
        '
        Me.btnAudioKeyStatsReset.Location = New System.Drawing.Point(317, 482)
        Me.btnAudioKeyStatsReset.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnAudioKeyStatsReset.Name = "btnAudioKeyStatsReset"
        Me.btnAudioKeyStatsReset.Size = New System.Drawing.Size(130, 36)
        Me.btnAudioKeyStatsReset.TabIndex = 96
        Me.btnAudioKeyStatsReset.Caption = "RESET STATS"
        '
        'lblAudioKeyStats
        '
        Me.lblAudioKeyStats.AutoSize = False
        Me.lblAudioKeyStats.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblAudioKeyStats.ForeColor = System.Drawing.Color.Gray
        Me.lblAudioKeyStats.Location = New System.Drawing.Point(15, 539)
        Me.lblAudioKeyStats.Name = "lblAudioKeyStats"
        Me.lblAudioKeyStats.Size = New System.Drawing.Size(470, 17)
        Me.lblAudioKeyStats.TabIndex = 97
        '
        'lblBtHeader
        '
        Me.lblBtHeader.AutoSize = True
        Me.lblBtHeader.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblBtHeader.Location = New System.Drawing.Point(18, 20)
        Me.lblBtHeader.Name = "lblBtHeader"
        Me.lblBtHeader.Size = New System.Drawing.Size(101, 19)
        Me.lblBtHeader.TabIndex = 58
        Me.lblBtHeader.Text = "━━ Bluetooth Audio ━━"
        '
        'swBluetoothAudio
        '
        Me.swBluetoothAudio.AutoSize = True
        Me.swBluetoothAudio.Location = New System.Drawing.Point(12, 39)
        Me.swBluetoothAudio.Margin = New System.Windows.Forms.Padding(0)
        Me.swBluetoothAudio.Name = "swBluetoothAudio"
        Me.swBluetoothAudio.Size = New System.Drawing.Size(171, 37)
        Me.swBluetoothAudio.TabIndex = 59
        Me.swBluetoothAudio.Text = "Bluetooth Audio"
        '
        'lblBtWifiHint
        '
        Me.lblBtWifiHint.AutoSize = True
        Me.lblBtWifiHint.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblBtWifiHint.ForeColor = System.Drawing.Color.OrangeRed
        Me.lblBtWifiHint.Location = New System.Drawing.Point(177, 20)
        Me.lblBtWifiHint.MaximumSize = New System.Drawing.Size(210, 0)
        Me.lblBtWifiHint.Name = "lblBtWifiHint"
        Me.lblBtWifiHint.Size = New System.Drawing.Size(197, 17)
        Me.lblBtWifiHint.TabIndex = 60
        Me.lblBtWifiHint.Text = "Switching BT on will disable Wifi"
        '
        'lblBtStatus
        '
        Me.lblBtStatus.AutoSize = True
        Me.lblBtStatus.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblBtStatus.Location = New System.Drawing.Point(18, 81)
        Me.lblBtStatus.MaximumSize = New System.Drawing.Size(430, 0)
        Me.lblBtStatus.Name = "lblBtStatus"
        Me.lblBtStatus.Size = New System.Drawing.Size(332, 17)
        Me.lblBtStatus.TabIndex = 61
        Me.lblBtStatus.Text = "BT: Init NO | Connected NO | Source LINEIN | Gain 100%"
        '
        'lblBtSerialOnlyHint
        '
        Me.lblBtSerialOnlyHint.AutoSize = True
        Me.lblBtSerialOnlyHint.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblBtSerialOnlyHint.ForeColor = System.Drawing.Color.OrangeRed
        Me.lblBtSerialOnlyHint.Location = New System.Drawing.Point(18, 77)
        Me.lblBtSerialOnlyHint.MaximumSize = New System.Drawing.Size(430, 0)
        Me.lblBtSerialOnlyHint.Name = "lblBtSerialOnlyHint"
        Me.lblBtSerialOnlyHint.Size = New System.Drawing.Size(313, 17)
        Me.lblBtSerialOnlyHint.TabIndex = 62
        Me.lblBtSerialOnlyHint.Text = "Bluetooth only available in serial connection mode."
        Me.lblBtSerialOnlyHint.Visible = False
        '
        'nudBtGain
        '
        Me.nudBtGain.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nudBtGain.Location = New System.Drawing.Point(172, 102)
        Me.nudBtGain.Name = "nudBtGain"
        Me.nudBtGain.Size = New System.Drawing.Size(80, 23)
        Me.nudBtGain.TabIndex = 64
        Me.nudBtGain.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'btnBtPair
        '
        Me.btnBtPair.Location = New System.Drawing.Point(220, 35)
        Me.btnBtPair.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnBtPair.Name = "btnBtPair"
        Me.btnBtPair.Size = New System.Drawing.Size(79, 36)
        Me.btnBtPair.TabIndex = 65
        Me.btnBtPair.Caption = "PAIRING"
        '
        'btnBtApply
        '
        Me.btnBtApply.Location = New System.Drawing.Point(18, 131)
        Me.btnBtApply.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnBtApply.Name = "btnBtApply"
        Me.btnBtApply.Size = New System.Drawing.Size(88, 36)
        Me.btnBtApply.TabIndex = 66
        Me.btnBtApply.Caption = "APPLY BT"
        '
        'btnBtShow
        '
        Me.btnBtShow.Location = New System.Drawing.Point(114, 131)
        Me.btnBtShow.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnBtShow.Name = "btnBtShow"
        Me.btnBtShow.Size = New System.Drawing.Size(86, 36)
        Me.btnBtShow.TabIndex = 67
        Me.btnBtShow.Caption = "SHOW BT"
        '
        'tabKeyer
        '
        Me.tabKeyer.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.tabKeyer.Controls.Add(Me.lblPaddle)
        Me.tabKeyer.Controls.Add(Me.cmbPaddle)
        Me.tabKeyer.Controls.Add(Me.lblOrient)
        Me.tabKeyer.Controls.Add(Me.cmbOrient)
        Me.tabKeyer.Controls.Add(Me.lblWpm)
        Me.tabKeyer.Controls.Add(Me.nudWpm)
        Me.tabKeyer.Controls.Add(Me.lblSwitchpoint)
        Me.tabKeyer.Controls.Add(Me.nudSwitchpoint)
        Me.tabKeyer.Controls.Add(Me.lblSwitchpointDash)
        Me.tabKeyer.Controls.Add(Me.nudSwitchpointDash)
        Me.tabKeyer.Controls.Add(Me.swPauseMemory)
        Me.tabKeyer.Controls.Add(Me.swFarnsworth)
        Me.tabKeyer.Controls.Add(Me.nudFarnsworth)
        Me.tabKeyer.Controls.Add(Me.lblWeight)
        Me.tabKeyer.Controls.Add(Me.nudWeight)
        Me.tabKeyer.Controls.Add(Me.lblRatio)
        Me.tabKeyer.Controls.Add(Me.nudRatio)
        Me.tabKeyer.Controls.Add(Me.lblComp)
        Me.tabKeyer.Controls.Add(Me.nudComp)
        Me.tabKeyer.Controls.Add(Me.swWatchdog)
        Me.tabKeyer.Controls.Add(Me.nudWatchdog)
        Me.tabKeyer.Controls.Add(Me.lblUltiPriority)
        Me.tabKeyer.Controls.Add(Me.cmbUltiPriority)
        Me.tabKeyer.Controls.Add(Me.btnKeyerApply)
        Me.tabKeyer.Controls.Add(Me.btnKeyerReset)
        Me.tabKeyer.Controls.Add(Me.swCwPolarity)
        Me.tabKeyer.Controls.Add(Me.swPttPolarity)
        Me.tabKeyer.Controls.Add(Me.lblAnnounceHeader)
        Me.tabKeyer.Controls.Add(Me.txtAnnounce)
        Me.tabKeyer.Controls.Add(Me.swAutospace)
        Me.tabKeyer.Controls.Add(Me.btnAnnounce)
        Me.tabKeyer.Location = New System.Drawing.Point(4, 24)
        Me.tabKeyer.Name = "tabKeyer"
        Me.tabKeyer.Padding = New System.Windows.Forms.Padding(3)
        Me.tabKeyer.Size = New System.Drawing.Size(986, 558)
        Me.tabKeyer.TabIndex = 2
        Me.tabKeyer.Text = "Keyer"
        '
        'lblPaddle
        '
        Me.lblPaddle.AutoSize = True
        Me.lblPaddle.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblPaddle.Location = New System.Drawing.Point(15, 25)
        Me.lblPaddle.Name = "lblPaddle"
        Me.lblPaddle.Size = New System.Drawing.Size(87, 17)
        Me.lblPaddle.TabIndex = 0
        Me.lblPaddle.Text = "Paddle Type:"
        '
        'cmbPaddle
        '
        Me.cmbPaddle.DropDownHeight = 174
        Me.cmbPaddle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPaddle.DropDownWidth = 121
        Me.cmbPaddle.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.cmbPaddle.FormattingEnabled = True
        Me.cmbPaddle.IntegralHeight = False
        Me.cmbPaddle.Location = New System.Drawing.Point(200, 15)
        Me.cmbPaddle.MaxDropDownItems = 4
        Me.cmbPaddle.Name = "cmbPaddle"
        Me.cmbPaddle.Size = New System.Drawing.Size(S3_RESTART_POLL_MS, 49)
        Me.cmbPaddle.TabIndex = 51
        '
        'lblOrient
        '
        Me.lblOrient.AutoSize = True
        Me.lblOrient.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblOrient.Location = New System.Drawing.Point(15, 82)
        Me.lblOrient.Name = "lblOrient"
        Me.lblOrient.Size = New System.Drawing.Size(81, 17)
        Me.lblOrient.TabIndex = 52
        Me.lblOrient.Text = "Orientation:"
        '
        'cmbOrient
        '
        Me.cmbOrient.DropDownHeight = 174
        Me.cmbOrient.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrient.DropDownWidth = 121
        Me.cmbOrient.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.cmbOrient.FormattingEnabled = True
        Me.cmbOrient.IntegralHeight = False
        Me.cmbOrient.Location = New System.Drawing.Point(200, 75)
        Me.cmbOrient.MaxDropDownItems = 4
        Me.cmbOrient.Name = "cmbOrient"
        Me.cmbOrient.Size = New System.Drawing.Size(S3_RESTART_POLL_MS, 49)
        Me.cmbOrient.TabIndex = 53
        '
        'lblWpm
        '
        Me.lblWpm.AutoSize = True
        Me.lblWpm.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblWpm.Location = New System.Drawing.Point(15, 140)
        Me.lblWpm.Name = "lblWpm"
        Me.lblWpm.Size = New System.Drawing.Size(93, 17)
        Me.lblWpm.TabIndex = 54
        Me.lblWpm.Text = "WPM (5-100):"
        '
        'nudWpm
        '
        Me.nudWpm.Location = New System.Drawing.Point(290, 137)
        Me.nudWpm.Minimum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nudWpm.Name = "nudWpm"
        Me.nudWpm.Size = New System.Drawing.Size(80, 23)
        Me.nudWpm.TabIndex = 55
        Me.nudWpm.Value = New Decimal(New Integer() {30, 0, 0, 0})
        '
        'lblSwitchpoint
        '
        Me.lblSwitchpoint.AutoSize = True
        Me.lblSwitchpoint.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblSwitchpoint.Location = New System.Drawing.Point(15, 175)
        Me.lblSwitchpoint.Name = "lblSwitchpoint"
        Me.lblSwitchpoint.Size = New System.Drawing.Size(243, 17)
        Me.lblSwitchpoint.TabIndex = 56
        Me.lblSwitchpoint.Text = "Switchpoint DOT (0-100%, Iambic B):"
        '
        'nudSwitchpoint
        '
        Me.nudSwitchpoint.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nudSwitchpoint.Location = New System.Drawing.Point(290, 172)
        Me.nudSwitchpoint.Name = "nudSwitchpoint"
        Me.nudSwitchpoint.Size = New System.Drawing.Size(80, 23)
        Me.nudSwitchpoint.TabIndex = 57
        Me.nudSwitchpoint.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'lblSwitchpointDash
        '
        Me.lblSwitchpointDash.AutoSize = True
        Me.lblSwitchpointDash.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblSwitchpointDash.Location = New System.Drawing.Point(15, 205)
        Me.lblSwitchpointDash.Name = "lblSwitchpointDash"
        Me.lblSwitchpointDash.Size = New System.Drawing.Size(252, 17)
        Me.lblSwitchpointDash.TabIndex = 58
        Me.lblSwitchpointDash.Text = "Switchpoint DASH (0-100%, Iambic B):"
        '
        'nudSwitchpointDash
        '
        Me.nudSwitchpointDash.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nudSwitchpointDash.Location = New System.Drawing.Point(290, 202)
        Me.nudSwitchpointDash.Name = "nudSwitchpointDash"
        Me.nudSwitchpointDash.Size = New System.Drawing.Size(80, 23)
        Me.nudSwitchpointDash.TabIndex = 59
        Me.nudSwitchpointDash.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'swPauseMemory
        '
        Me.swPauseMemory.AutoSize = True
        Me.swPauseMemory.Checked = True
        Me.swPauseMemory.CheckState = System.Windows.Forms.CheckState.Checked
        Me.swPauseMemory.Location = New System.Drawing.Point(15, 235)
        Me.swPauseMemory.Margin = New System.Windows.Forms.Padding(0)
        Me.swPauseMemory.Name = "swPauseMemory"
        Me.swPauseMemory.Size = New System.Drawing.Size(220, 37)
        Me.swPauseMemory.TabIndex = 60
        Me.swPauseMemory.Text = "Pause Memory (Iambic B)"
        '
        'swFarnsworth
        '
        Me.swFarnsworth.AutoSize = True
        Me.swFarnsworth.Location = New System.Drawing.Point(15, 275)
        Me.swFarnsworth.Margin = New System.Windows.Forms.Padding(0)
        Me.swFarnsworth.Name = "swFarnsworth"
        Me.swFarnsworth.Size = New System.Drawing.Size(138, 37)
        Me.swFarnsworth.TabIndex = 61
        Me.swFarnsworth.Text = "Farnsworth"
        '
        'nudFarnsworth
        '
        Me.nudFarnsworth.Enabled = False
        Me.nudFarnsworth.Location = New System.Drawing.Point(200, 282)
        Me.nudFarnsworth.Minimum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nudFarnsworth.Name = "nudFarnsworth"
        Me.nudFarnsworth.Size = New System.Drawing.Size(80, 23)
        Me.nudFarnsworth.TabIndex = 62
        Me.nudFarnsworth.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'lblWeight
        '
        Me.lblWeight.AutoSize = True
        Me.lblWeight.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblWeight.Location = New System.Drawing.Point(520, 25)
        Me.lblWeight.Name = "lblWeight"
        Me.lblWeight.Size = New System.Drawing.Size(103, 17)
        Me.lblWeight.TabIndex = 70
        Me.lblWeight.Text = "Weight (10-90):"
        '
        'nudWeight
        '
        Me.nudWeight.Location = New System.Drawing.Point(700, 22)
        Me.nudWeight.Maximum = New Decimal(New Integer() {90, 0, 0, 0})
        Me.nudWeight.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudWeight.Name = "nudWeight"
        Me.nudWeight.Size = New System.Drawing.Size(80, 23)
        Me.nudWeight.TabIndex = 71
        Me.nudWeight.Value = New Decimal(New Integer() {50, 0, 0, 0})
        '
        'lblRatio
        '
        Me.lblRatio.AutoSize = True
        Me.lblRatio.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblRatio.Location = New System.Drawing.Point(520, 60)
        Me.lblRatio.Name = "lblRatio"
        Me.lblRatio.Size = New System.Drawing.Size(109, 17)
        Me.lblRatio.TabIndex = 72
        Me.lblRatio.Text = "Ratio (250-350):"
        '
        'nudRatio
        '
        Me.nudRatio.Location = New System.Drawing.Point(700, 57)
        Me.nudRatio.Maximum = New Decimal(New Integer() {350, 0, 0, 0})
        Me.nudRatio.Minimum = New Decimal(New Integer() {S3_RESTART_POLL_MS, 0, 0, 0})
        Me.nudRatio.Name = "nudRatio"
        Me.nudRatio.Size = New System.Drawing.Size(80, 23)
        Me.nudRatio.TabIndex = 73
        Me.nudRatio.Value = New Decimal(New Integer() {SIDETONE_MIN_HZ_SOLO, 0, 0, 0})
        '
        'lblComp
        '
        Me.lblComp.AutoSize = True
        Me.lblComp.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblComp.Location = New System.Drawing.Point(520, 95)
        Me.lblComp.Name = "lblComp"
        Me.lblComp.Size = New System.Drawing.Size(170, 17)
        Me.lblComp.TabIndex = 74
        Me.lblComp.Text = "Compensation (0-250ms):"
        '
        'nudComp
        '
        Me.nudComp.Location = New System.Drawing.Point(700, 92)
        Me.nudComp.Maximum = New Decimal(New Integer() {S3_RESTART_POLL_MS, 0, 0, 0})
        Me.nudComp.Name = "nudComp"
        Me.nudComp.Size = New System.Drawing.Size(80, 23)
        Me.nudComp.TabIndex = 77
        '
        'swWatchdog
        '
        Me.swWatchdog.AutoSize = True
        Me.swWatchdog.Location = New System.Drawing.Point(520, 125)
        Me.swWatchdog.Margin = New System.Windows.Forms.Padding(0)
        Me.swWatchdog.Name = "swWatchdog"
        Me.swWatchdog.Size = New System.Drawing.Size(130, 37)
        Me.swWatchdog.TabIndex = 78
        Me.swWatchdog.Text = "Watchdog"
        '
        'nudWatchdog
        '
        Me.nudWatchdog.Location = New System.Drawing.Point(700, 132)
        Me.nudWatchdog.Maximum = New Decimal(New Integer() {120, 0, 0, 0})
        Me.nudWatchdog.Minimum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nudWatchdog.Name = "nudWatchdog"
        Me.nudWatchdog.Size = New System.Drawing.Size(80, 23)
        Me.nudWatchdog.TabIndex = 79
        Me.nudWatchdog.Value = New Decimal(New Integer() {30, 0, 0, 0})
        '
        'lblUltiPriority
        '
        Me.lblUltiPriority.AutoSize = True
        Me.lblUltiPriority.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblUltiPriority.Location = New System.Drawing.Point(520, 175)
        Me.lblUltiPriority.Name = "lblUltiPriority"
        Me.lblUltiPriority.Size = New System.Drawing.Size(114, 17)
        Me.lblUltiPriority.TabIndex = 80
        Me.lblUltiPriority.Text = "Ultimatic Priority:"
        '
        'cmbUltiPriority
        '
        Me.cmbUltiPriority.DropDownHeight = 131
        Me.cmbUltiPriority.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbUltiPriority.DropDownWidth = 121
        Me.cmbUltiPriority.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.cmbUltiPriority.FormattingEnabled = True
        Me.cmbUltiPriority.IntegralHeight = False
        Me.cmbUltiPriority.Location = New System.Drawing.Point(700, 165)
        Me.cmbUltiPriority.MaxDropDownItems = 3
        Me.cmbUltiPriority.Name = "cmbUltiPriority"
        Me.cmbUltiPriority.Size = New System.Drawing.Size(150, 49)
        Me.cmbUltiPriority.TabIndex = 81
        '
        'btnKeyerApply
        '
        Me.btnKeyerApply.Location = New System.Drawing.Point(15, 325)
        Me.btnKeyerApply.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnKeyerApply.Name = "btnKeyerApply"
        Me.btnKeyerApply.Size = New System.Drawing.Size(67, 36)
        Me.btnKeyerApply.TabIndex = 58
        Me.btnKeyerApply.Caption = "APPLY"
        '
        'btnKeyerReset
        '
        Me.btnKeyerReset.Location = New System.Drawing.Point(135, 325)
        Me.btnKeyerReset.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnKeyerReset.Name = "btnKeyerReset"
        Me.btnKeyerReset.Size = New System.Drawing.Size(140, 36)
        Me.btnKeyerReset.TabIndex = 59
        Me.btnKeyerReset.Caption = "RESET DEFAULTS"
        '
        'swCwPolarity
        '
        Me.swCwPolarity.AutoSize = True
        Me.swCwPolarity.Location = New System.Drawing.Point(15, 375)
        Me.swCwPolarity.Margin = New System.Windows.Forms.Padding(0)
        Me.swCwPolarity.Name = "swCwPolarity"
        Me.swCwPolarity.Size = New System.Drawing.Size(218, 37)
        Me.swCwPolarity.TabIndex = 65
        Me.swCwPolarity.Text = "CW Output Active-High"
        '
        'swPttPolarity
        '
        Me.swPttPolarity.AutoSize = True
        Me.swPttPolarity.Location = New System.Drawing.Point(15, 415)
        Me.swPttPolarity.Margin = New System.Windows.Forms.Padding(0)
        Me.swPttPolarity.Name = "swPttPolarity"
        Me.swPttPolarity.Size = New System.Drawing.Size(224, 37)
        Me.swPttPolarity.TabIndex = 66
        Me.swPttPolarity.Text = "PTT Output Active-High"
        '
        'lblAnnounceHeader
        '
        Me.lblAnnounceHeader.AutoSize = True
        Me.lblAnnounceHeader.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblAnnounceHeader.Location = New System.Drawing.Point(15, 470)
        Me.lblAnnounceHeader.Name = "lblAnnounceHeader"
        Me.lblAnnounceHeader.Size = New System.Drawing.Size(146, 19)
        Me.lblAnnounceHeader.TabIndex = 62
        Me.lblAnnounceHeader.Text = "━━ Morse Playback ━━"
        '
        'txtAnnounce
        '
        Me.txtAnnounce.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.None
        Me.txtAnnounce.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.None
        Me.txtAnnounce.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtAnnounce.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.txtAnnounce.HideSelection = True
        SetPlaceholderText(Me.txtAnnounce, "Text to announce as Morse (max 50 chars)")
        Me.txtAnnounce.Location = New System.Drawing.Point(15, 500)
        Me.txtAnnounce.MaxLength = 50
        Me.txtAnnounce.Name = "txtAnnounce"
        Me.txtAnnounce.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtAnnounce.ReadOnly = False
        Me.txtAnnounce.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtAnnounce.SelectedText = ""
        Me.txtAnnounce.SelectionLength = 0
        Me.txtAnnounce.SelectionStart = 0
        Me.txtAnnounce.ShortcutsEnabled = True
        Me.txtAnnounce.Size = New System.Drawing.Size(350, 48)
        Me.txtAnnounce.TabIndex = 63
        Me.txtAnnounce.TabStop = False
        Me.txtAnnounce.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtAnnounce.UseSystemPasswordChar = False
        '
        'swAutospace
        '
        Me.swAutospace.AutoSize = True
        Me.swAutospace.Location = New System.Drawing.Point(520, 220)
        Me.swAutospace.Margin = New System.Windows.Forms.Padding(0)
        Me.swAutospace.Name = "swAutospace"
        Me.swAutospace.Size = New System.Drawing.Size(139, 37)
        Me.swAutospace.TabIndex = 82
        Me.swAutospace.Text = "Auto Space"
        '
        'btnAnnounce
        '
        Me.btnAnnounce.Location = New System.Drawing.Point(380, 505)
        Me.btnAnnounce.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnAnnounce.Name = "btnAnnounce"
        Me.btnAnnounce.Size = New System.Drawing.Size(64, 36)
        Me.btnAnnounce.TabIndex = 64
        Me.btnAnnounce.Caption = "SEND"
        '
        'tabPttCw
        '
        Me.tabPttCw.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.tabPttCw.Controls.Add(Me.swKeyout)
        Me.tabPttCw.Controls.Add(Me.lblKeyoutWarn)
        Me.tabPttCw.Controls.Add(Me.swPtt)
        Me.tabPttCw.Controls.Add(Me.lblPttWarn)
        Me.tabPttCw.Controls.Add(Me.lblPttDelay)
        Me.tabPttCw.Controls.Add(Me.nudPttDelay)
        Me.tabPttCw.Controls.Add(Me.lblPttLead)
        Me.tabPttCw.Controls.Add(Me.nudPttLead)
        Me.tabPttCw.Controls.Add(Me.lbl1stExtension)
        Me.tabPttCw.Controls.Add(Me.nud1stExtension)
        Me.tabPttCw.Controls.Add(Me.btnPttDelayLeadApply)
        Me.tabPttCw.Controls.Add(Me.lblPttDuration)
        Me.tabPttCw.Controls.Add(Me.nudPttDuration)
        Me.tabPttCw.Controls.Add(Me.btnPttApply)
        Me.tabPttCw.Controls.Add(Me.btnPttRx)
        Me.tabPttCw.Controls.Add(Me.swFootswitch)
        Me.tabPttCw.Controls.Add(Me.lblFsWarn)
        Me.tabPttCw.Controls.Add(Me.lblTuneDuration)
        Me.tabPttCw.Controls.Add(Me.nudTuneDuration)
        Me.tabPttCw.Controls.Add(Me.btnTune)
        Me.tabPttCw.Controls.Add(Me.btnTuneOff)
        Me.tabPttCw.Controls.Add(Me.swCwWorldCwPttOut)
        Me.tabPttCw.Location = New System.Drawing.Point(4, 24)
        Me.tabPttCw.Name = "tabPttCw"
        Me.tabPttCw.Padding = New System.Windows.Forms.Padding(3)
        Me.tabPttCw.Size = New System.Drawing.Size(986, 558)
        Me.tabPttCw.TabIndex = 3
        Me.tabPttCw.Text = "PTT+CW"
        '
        'swCwWorldCwPttOut
        '
        Me.swCwWorldCwPttOut.AutoSize = True
        Me.swCwWorldCwPttOut.Location = New System.Drawing.Point(560, 10)
        Me.swCwWorldCwPttOut.Margin = New System.Windows.Forms.Padding(0)
        Me.swCwWorldCwPttOut.Name = "swCwWorldCwPttOut"
        Me.swCwWorldCwPttOut.Size = New System.Drawing.Size(330, 37)
        Me.swCwWorldCwPttOut.TabIndex = 90
        Me.swCwWorldCwPttOut.Text = "CW && PTT out in CW WORLD apps"
        '
        'swKeyout
        '
        Me.swKeyout.AutoSize = True
        Me.swKeyout.Checked = True
        Me.swKeyout.CheckState = System.Windows.Forms.CheckState.Checked
        Me.swKeyout.Location = New System.Drawing.Point(15, 10)
        Me.swKeyout.Margin = New System.Windows.Forms.Padding(0)
        Me.swKeyout.Name = "swKeyout"
        Me.swKeyout.Size = New System.Drawing.Size(209, 37)
        Me.swKeyout.TabIndex = 70
        Me.swKeyout.Text = "CW Output (KEYOUT)"
        '
        'lblKeyoutWarn
        '
        Me.lblKeyoutWarn.AutoSize = True
        Me.lblKeyoutWarn.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblKeyoutWarn.ForeColor = System.Drawing.Color.OrangeRed
        Me.lblKeyoutWarn.Location = New System.Drawing.Point(270, 18)
        Me.lblKeyoutWarn.Name = "lblKeyoutWarn"
        Me.lblKeyoutWarn.Size = New System.Drawing.Size(248, 19)
        Me.lblKeyoutWarn.TabIndex = 71
        Me.lblKeyoutWarn.Text = "● Runtime only — resets on reboot"
        '
        'swPtt
        '
        Me.swPtt.AutoSize = True
        Me.swPtt.Checked = True
        Me.swPtt.CheckState = System.Windows.Forms.CheckState.Checked
        Me.swPtt.Location = New System.Drawing.Point(15, 55)
        Me.swPtt.Margin = New System.Windows.Forms.Padding(0)
        Me.swPtt.Name = "swPtt"
        Me.swPtt.Size = New System.Drawing.Size(88, 37)
        Me.swPtt.TabIndex = 72
        Me.swPtt.Text = "PTT"
        '
        'lblPttWarn
        '
        Me.lblPttWarn.AutoSize = True
        Me.lblPttWarn.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblPttWarn.ForeColor = System.Drawing.Color.OrangeRed
        Me.lblPttWarn.Location = New System.Drawing.Point(270, 63)
        Me.lblPttWarn.Name = "lblPttWarn"
        Me.lblPttWarn.Size = New System.Drawing.Size(248, 19)
        Me.lblPttWarn.TabIndex = 73
        Me.lblPttWarn.Text = "● Runtime only — resets on reboot"
        '
        'lblPttDelay
        '
        Me.lblPttDelay.AutoSize = True
        Me.lblPttDelay.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblPttDelay.Location = New System.Drawing.Point(15, 107)
        Me.lblPttDelay.Name = "lblPttDelay"
        Me.lblPttDelay.Size = New System.Drawing.Size(152, 17)
        Me.lblPttDelay.TabIndex = 74
        Me.lblPttDelay.Text = "PTT Delay (0-1000 ms):"
        '
        'nudPttDelay
        '
        Me.nudPttDelay.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudPttDelay.Location = New System.Drawing.Point(S3_RESTART_POLL_MS, 104)
        Me.nudPttDelay.Maximum = New Decimal(New Integer() {AUDIO_KEY_POLL_MS, 0, 0, 0})
        Me.nudPttDelay.Name = "nudPttDelay"
        Me.nudPttDelay.Size = New System.Drawing.Size(80, 23)
        Me.nudPttDelay.TabIndex = 75
        Me.nudPttDelay.Value = New Decimal(New Integer() {170, 0, 0, 0})
        '
        'lblPttLead
        '
        Me.lblPttLead.AutoSize = True
        Me.lblPttLead.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblPttLead.Location = New System.Drawing.Point(15, 140)
        Me.lblPttLead.Name = "lblPttLead"
        Me.lblPttLead.Size = New System.Drawing.Size(149, 17)
        Me.lblPttLead.TabIndex = 76
        Me.lblPttLead.Text = "PTT Lead (0-1000 ms):"
        '
        'nudPttLead
        '
        Me.nudPttLead.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudPttLead.Location = New System.Drawing.Point(S3_RESTART_POLL_MS, 137)
        Me.nudPttLead.Maximum = New Decimal(New Integer() {AUDIO_KEY_POLL_MS, 0, 0, 0})
        Me.nudPttLead.Name = "nudPttLead"
        Me.nudPttLead.Size = New System.Drawing.Size(80, 23)
        Me.nudPttLead.TabIndex = 77
        '
        'lbl1stExtension
        '
        Me.lbl1stExtension.AutoSize = True
        Me.lbl1stExtension.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lbl1stExtension.Location = New System.Drawing.Point(15, 170)
        Me.lbl1stExtension.Name = "lbl1stExtension"
        Me.lbl1stExtension.Size = New System.Drawing.Size(158, 17)
        Me.lbl1stExtension.TabIndex = 89
        Me.lbl1stExtension.Text = "1st Char Ext (0-250 ms):"
        '
        'nud1stExtension
        '
        Me.nud1stExtension.Location = New System.Drawing.Point(S3_RESTART_POLL_MS, 167)
        Me.nud1stExtension.Maximum = New Decimal(New Integer() {S3_RESTART_POLL_MS, 0, 0, 0})
        Me.nud1stExtension.Name = "nud1stExtension"
        Me.nud1stExtension.Size = New System.Drawing.Size(80, 23)
        Me.nud1stExtension.TabIndex = 90
        '
        'btnPttDelayLeadApply
        '
        Me.btnPttDelayLeadApply.Location = New System.Drawing.Point(15, 200)
        Me.btnPttDelayLeadApply.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnPttDelayLeadApply.Name = "btnPttDelayLeadApply"
        Me.btnPttDelayLeadApply.Size = New System.Drawing.Size(67, 36)
        Me.btnPttDelayLeadApply.TabIndex = 88
        Me.btnPttDelayLeadApply.Caption = "Apply"
        '
        'lblPttDuration
        '
        Me.lblPttDuration.AutoSize = True
        Me.lblPttDuration.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblPttDuration.Location = New System.Drawing.Point(15, 247)
        Me.lblPttDuration.Name = "lblPttDuration"
        Me.lblPttDuration.Size = New System.Drawing.Size(152, 17)
        Me.lblPttDuration.TabIndex = 78
        Me.lblPttDuration.Text = "XMIT Duration (1-30 s):"
        '
        'nudPttDuration
        '
        Me.nudPttDuration.Location = New System.Drawing.Point(S3_RESTART_POLL_MS, 244)
        Me.nudPttDuration.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.nudPttDuration.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudPttDuration.Name = "nudPttDuration"
        Me.nudPttDuration.Size = New System.Drawing.Size(80, 23)
        Me.nudPttDuration.TabIndex = 86
        Me.nudPttDuration.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'btnPttApply
        '
        Me.btnPttApply.Location = New System.Drawing.Point(15, 282)
        Me.btnPttApply.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnPttApply.Name = "btnPttApply"
        Me.btnPttApply.Size = New System.Drawing.Size(64, 36)
        Me.btnPttApply.TabIndex = 78
        Me.btnPttApply.Caption = "XMIT"
        '
        'btnPttRx
        '
        Me.btnPttRx.Location = New System.Drawing.Point(115, 282)
        Me.btnPttRx.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnPttRx.Name = "btnPttRx"
        Me.btnPttRx.Size = New System.Drawing.Size(64, 36)
        Me.btnPttRx.TabIndex = 85
        Me.btnPttRx.Caption = "RX"
        '
        'swFootswitch
        '
        Me.swFootswitch.AutoSize = True
        Me.swFootswitch.Checked = True
        Me.swFootswitch.CheckState = System.Windows.Forms.CheckState.Checked
        Me.swFootswitch.Location = New System.Drawing.Point(15, 332)
        Me.swFootswitch.Margin = New System.Windows.Forms.Padding(0)
        Me.swFootswitch.Name = "swFootswitch"
        Me.swFootswitch.Size = New System.Drawing.Size(136, 37)
        Me.swFootswitch.TabIndex = 79
        Me.swFootswitch.Text = "Footswitch"
        '
        'lblFsWarn
        '
        Me.lblFsWarn.AutoSize = True
        Me.lblFsWarn.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblFsWarn.ForeColor = System.Drawing.Color.OrangeRed
        Me.lblFsWarn.Location = New System.Drawing.Point(270, 340)
        Me.lblFsWarn.Name = "lblFsWarn"
        Me.lblFsWarn.Size = New System.Drawing.Size(248, 19)
        Me.lblFsWarn.TabIndex = 80
        Me.lblFsWarn.Text = "● Runtime only — resets on reboot"
        '
        'lblTuneDuration
        '
        Me.lblTuneDuration.AutoSize = True
        Me.lblTuneDuration.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblTuneDuration.Location = New System.Drawing.Point(15, 387)
        Me.lblTuneDuration.Name = "lblTuneDuration"
        Me.lblTuneDuration.Size = New System.Drawing.Size(149, 17)
        Me.lblTuneDuration.TabIndex = 87
        Me.lblTuneDuration.Text = "Tune Duration (1-30 s):"
        '
        'nudTuneDuration
        '
        Me.nudTuneDuration.Location = New System.Drawing.Point(S3_RESTART_POLL_MS, 384)
        Me.nudTuneDuration.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.nudTuneDuration.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudTuneDuration.Name = "nudTuneDuration"
        Me.nudTuneDuration.Size = New System.Drawing.Size(80, 23)
        Me.nudTuneDuration.TabIndex = 82
        Me.nudTuneDuration.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'btnTune
        '
        Me.btnTune.Location = New System.Drawing.Point(15, 422)
        Me.btnTune.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnTune.Name = "btnTune"
        Me.btnTune.Size = New System.Drawing.Size(64, 36)
        Me.btnTune.TabIndex = 83
        Me.btnTune.Caption = "TUNE"
        '
        'btnTuneOff
        '
        Me.btnTuneOff.Location = New System.Drawing.Point(115, 422)
        Me.btnTuneOff.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnTuneOff.Name = "btnTuneOff"
        Me.btnTuneOff.Size = New System.Drawing.Size(89, 36)
        Me.btnTuneOff.TabIndex = 84
        Me.btnTuneOff.Caption = "TUNE OFF"
        '
        'tabMacros
        '
        Me.tabMacros.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.tabMacros.Controls.Add(Me.lblKey3)
        Me.tabMacros.Controls.Add(Me.cmbKey3)
        Me.tabMacros.Controls.Add(Me.lblKey4)
        Me.tabMacros.Controls.Add(Me.cmbKey4)
        Me.tabMacros.Controls.Add(Me.txtMacro1)
        Me.tabMacros.Controls.Add(Me.btnMacro1Set)
        Me.tabMacros.Controls.Add(Me.btnMacro1Clear)
        Me.tabMacros.Controls.Add(Me.txtMacro2)
        Me.tabMacros.Controls.Add(Me.btnMacro2Set)
        Me.tabMacros.Controls.Add(Me.btnMacro2Clear)
        Me.tabMacros.Controls.Add(Me.lblKey5)
        Me.tabMacros.Controls.Add(Me.cmbKey5)
        Me.tabMacros.Controls.Add(Me.lblKey6)
        Me.tabMacros.Controls.Add(Me.cmbKey6)
        Me.tabMacros.Controls.Add(Me.txtMacro3)
        Me.tabMacros.Controls.Add(Me.btnMacro3Set)
        Me.tabMacros.Controls.Add(Me.btnMacro3Clear)
        Me.tabMacros.Controls.Add(Me.txtMacro4)
        Me.tabMacros.Controls.Add(Me.btnMacro4Set)
        Me.tabMacros.Controls.Add(Me.btnMacro4Clear)
        Me.tabMacros.Location = New System.Drawing.Point(4, 24)
        Me.tabMacros.Name = "tabMacros"
        Me.tabMacros.Padding = New System.Windows.Forms.Padding(3)
        Me.tabMacros.Size = New System.Drawing.Size(986, 558)
        Me.tabMacros.TabIndex = 4
        Me.tabMacros.Text = "Macros"
        '
        'lblKey3
        '
        Me.lblKey3.AutoSize = True
        Me.lblKey3.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblKey3.Location = New System.Drawing.Point(15, 25)
        Me.lblKey3.Name = "lblKey3"
        Me.lblKey3.Size = New System.Drawing.Size(102, 17)
        Me.lblKey3.TabIndex = 0
        Me.lblKey3.Text = "KEY3 Function:"
        '
        'cmbKey3
        '
        Me.cmbKey3.DropDownHeight = 301
        Me.cmbKey3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbKey3.DropDownWidth = 121
        Me.cmbKey3.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.cmbKey3.FormattingEnabled = True
        Me.cmbKey3.IntegralHeight = False
        Me.cmbKey3.Location = New System.Drawing.Point(200, 15)
        Me.cmbKey3.MaxDropDownItems = 8
        Me.cmbKey3.Name = "cmbKey3"
        Me.cmbKey3.Size = New System.Drawing.Size(S3_RESTART_POLL_MS, 49)
        Me.cmbKey3.TabIndex = 91
        '
        'lblKey4
        '
        Me.lblKey4.AutoSize = True
        Me.lblKey4.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblKey4.Location = New System.Drawing.Point(15, 82)
        Me.lblKey4.Name = "lblKey4"
        Me.lblKey4.Size = New System.Drawing.Size(102, 17)
        Me.lblKey4.TabIndex = 93
        Me.lblKey4.Text = "KEY4 Function:"
        '
        'cmbKey4
        '
        Me.cmbKey4.DropDownHeight = 301
        Me.cmbKey4.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbKey4.DropDownWidth = 121
        Me.cmbKey4.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.cmbKey4.FormattingEnabled = True
        Me.cmbKey4.IntegralHeight = False
        Me.cmbKey4.Location = New System.Drawing.Point(200, 75)
        Me.cmbKey4.MaxDropDownItems = 8
        Me.cmbKey4.Name = "cmbKey4"
        Me.cmbKey4.Size = New System.Drawing.Size(S3_RESTART_POLL_MS, 49)
        Me.cmbKey4.TabIndex = 94
        '
        'txtMacro1
        '
        Me.txtMacro1.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.None
        Me.txtMacro1.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.None
        Me.txtMacro1.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.txtMacro1.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.txtMacro1.HideSelection = True
        SetPlaceholderText(Me.txtMacro1, "Macro 1 text (max 50 chars)")
        Me.txtMacro1.Location = New System.Drawing.Point(15, 145)
        Me.txtMacro1.MaxLength = 50
        Me.txtMacro1.Name = "txtMacro1"
        Me.txtMacro1.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtMacro1.ReadOnly = False
        Me.txtMacro1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMacro1.SelectedText = ""
        Me.txtMacro1.SelectionLength = 0
        Me.txtMacro1.SelectionStart = 0
        Me.txtMacro1.ShortcutsEnabled = True
        Me.txtMacro1.Size = New System.Drawing.Size(440, 48)
        Me.txtMacro1.TabIndex = 96
        Me.txtMacro1.TabStop = False
        Me.txtMacro1.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtMacro1.UseSystemPasswordChar = False
        '
        'btnMacro1Set
        '
        Me.btnMacro1Set.Location = New System.Drawing.Point(470, 150)
        Me.btnMacro1Set.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnMacro1Set.Name = "btnMacro1Set"
        Me.btnMacro1Set.Size = New System.Drawing.Size(64, 36)
        Me.btnMacro1Set.TabIndex = 97
        Me.btnMacro1Set.Caption = "SET"
        '
        'btnMacro1Clear
        '
        Me.btnMacro1Clear.Location = New System.Drawing.Point(SIDETONE_MIN_HZ_BOX, 150)
        Me.btnMacro1Clear.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnMacro1Clear.Name = "btnMacro1Clear"
        Me.btnMacro1Clear.Size = New System.Drawing.Size(66, 36)
        Me.btnMacro1Clear.TabIndex = 98
        Me.btnMacro1Clear.Caption = "CLEAR"
        '
        'txtMacro2
        '
        Me.txtMacro2.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.None
        Me.txtMacro2.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.None
        Me.txtMacro2.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.txtMacro2.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.txtMacro2.HideSelection = True
        SetPlaceholderText(Me.txtMacro2, "Macro 2 text (max 50 chars)")
        Me.txtMacro2.Location = New System.Drawing.Point(15, 210)
        Me.txtMacro2.MaxLength = 50
        Me.txtMacro2.Name = "txtMacro2"
        Me.txtMacro2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtMacro2.ReadOnly = False
        Me.txtMacro2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMacro2.SelectedText = ""
        Me.txtMacro2.SelectionLength = 0
        Me.txtMacro2.SelectionStart = 0
        Me.txtMacro2.ShortcutsEnabled = True
        Me.txtMacro2.Size = New System.Drawing.Size(440, 48)
        Me.txtMacro2.TabIndex = 99
        Me.txtMacro2.TabStop = False
        Me.txtMacro2.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtMacro2.UseSystemPasswordChar = False
        '
        'btnMacro2Set
        '
        Me.btnMacro2Set.Location = New System.Drawing.Point(470, 215)
        Me.btnMacro2Set.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnMacro2Set.Name = "btnMacro2Set"
        Me.btnMacro2Set.Size = New System.Drawing.Size(64, 36)
        Me.btnMacro2Set.TabIndex = 100
        Me.btnMacro2Set.Caption = "SET"
        '
        'btnMacro2Clear
        '
        Me.btnMacro2Clear.Location = New System.Drawing.Point(SIDETONE_MIN_HZ_BOX, 215)
        Me.btnMacro2Clear.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnMacro2Clear.Name = "btnMacro2Clear"
        Me.btnMacro2Clear.Size = New System.Drawing.Size(66, 36)
        Me.btnMacro2Clear.TabIndex = 101
        Me.btnMacro2Clear.Caption = "CLEAR"
        '
        'lblKey5
        '
        Me.lblKey5.AutoSize = True
        Me.lblKey5.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblKey5.Location = New System.Drawing.Point(500, 25)
        Me.lblKey5.Name = "lblKey5"
        Me.lblKey5.Size = New System.Drawing.Size(185, 17)
        Me.lblKey5.TabIndex = 102
        Me.lblKey5.Text = "KEY5 (default: speaker on/off):"
        Me.lblKey5.Visible = False
        '
    End Sub

End Class
End Namespace
