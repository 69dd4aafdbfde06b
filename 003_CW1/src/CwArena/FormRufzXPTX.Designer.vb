Namespace CW1
Partial Class FormRufzXPTX
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        TimerCompetition = New Timer(components)
        BtnTimeline = New ClassRemoteControlV2RigButton()
        ButtonStart = New ClassRemoteControlV2RigButton()
        BtnMetrics = New ClassRemoteControlV2RigButton()
        ButtonStop = New ClassRemoteControlV2RigButton()
        chkUseBoxAudio = New ClassRemoteControlV2CheckBox()
        GroupBoxSettings = New ClassRemoteControlV2GroupBox()
        LabelLeaderboardEligibility = New Label()
        SliderMinutes = New ClassRemoteControlV2Slider()
        lblDuration = New Label()
        cmbWaitTime = New ComboBox()
        LabelWaittime = New Label()
        CmbTimeout = New ComboBox()
        Label2 = New Label()
        ComboBoxFrequency = New ComboBox()
        LabelFrequency = New Label()
        ComboBoxStartWPM = New ComboBox()
        LabelStartWPM = New Label()
        cmbFarnsworth = New ComboBox()
        lblFarnsworth = New Label()
        cmbWPMplus = New ComboBox()
        lblWPMplus = New Label()
        cmbWPMinus = New ComboBox()
        lblWPMinus = New Label()
        cmbSuccessConsecutivePlus = New ComboBox()
        lblSuccessConsecutivePlus = New Label()
        cmbMissesConsecutiveMinus = New ComboBox()
        lblMissesConsecutiveMinus = New Label()
        cmbCallRepeats = New ComboBox()
        lblCallRepeats = New Label()
        chkStraightKey = New ClassRemoteControlV2CheckBox()
        GroupBoxStatus = New ClassRemoteControlV2GroupBox()
        LabelBestSpeedVal = New Label()
        LabelBestSpeed = New Label()
        LabelCurrentSpeedVal = New Label()
        LabelMessage = New Label()
        LabelCurrentSpeed = New Label()
        LabelScoreVal = New Label()
        LabelScore = New Label()
        LabelTimeLeftVal = New Label()
        LabelTimeLeft = New Label()
        GroupBoxInput = New ClassRemoteControlV2GroupBox()
        TextBoxDecoded = New TextBox()
        LabelInstructions = New Label()
        LabelDL4MM = New Label()
        GroupBoxActions = New ClassRemoteControlV2GroupBox()
        BoxKeyerPanel = New ClassBoxKeyerPanel()
        dgvResults = New DataGridView()
        LnkRunLeaderboard = New ClassLeaderboardSummaryLink()
        colIndex = New DataGridViewTextBoxColumn()
        colTime = New DataGridViewTextBoxColumn()
        colCallsign = New DataGridViewTextBoxColumn()
        colUserInput = New DataGridViewTextBoxColumn()
        colWpm = New DataGridViewTextBoxColumn()
        colPoints = New DataGridViewTextBoxColumn()
        GroupBoxSettings.SuspendLayout()
        GroupBoxStatus.SuspendLayout()
        GroupBoxInput.SuspendLayout()
        GroupBoxActions.SuspendLayout()
        CType(dgvResults, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' TimerCompetition
        TimerCompetition.Interval = 1000
        ' BtnTimeline
        BtnTimeline.Location = New Point(16, 34)
        BtnTimeline.Margin = New Padding(3, 4, 3, 4)
        BtnTimeline.Name = "BtnTimeline"
        BtnTimeline.Size = New Size(92, 36)
        BtnTimeline.TabIndex = 15
        BtnTimeline.Caption = "Timeline"
        ' ButtonStart
        ButtonStart.Enabled = False
        ButtonStart.Location = New Point(226, 34)
        ButtonStart.Margin = New Padding(3, 4, 3, 4)
        ButtonStart.Name = "ButtonStart"
        ButtonStart.Size = New Size(191, 36)
        ButtonStart.TabIndex = 12
        ButtonStart.Caption = "Waiting for VVV="
        ' BtnMetrics
        BtnMetrics.Location = New Point(114, 34)
        BtnMetrics.Margin = New Padding(3, 4, 3, 4)
        BtnMetrics.Name = "BtnMetrics"
        BtnMetrics.Size = New Size(92, 36)
        BtnMetrics.TabIndex = 14
        BtnMetrics.Caption = "Metrics"
        ' ButtonStop
        ButtonStop.Location = New Point(423, 34)
        ButtonStop.Margin = New Padding(3, 4, 3, 4)
        ButtonStop.Name = "ButtonStop"
        ButtonStop.Size = New Size(98, 36)
        ButtonStop.TabIndex = 13
        ButtonStop.Caption = "Abort"
        ' chkUseBoxAudio
        chkUseBoxAudio.AutoSize = True
        chkUseBoxAudio.Location = New Point(16, 172)
        chkUseBoxAudio.Margin = New Padding(0)
        chkUseBoxAudio.Name = "chkUseBoxAudio"
        chkUseBoxAudio.Size = New Size(130, 24)
        chkUseBoxAudio.TabIndex = 35
        chkUseBoxAudio.Text = "Use Box Audio"
        chkUseBoxAudio.UseVisualStyleBackColor = True
        ' GroupBoxSettings
        GroupBoxSettings.Controls.Add(LabelLeaderboardEligibility)
        GroupBoxSettings.Controls.Add(SliderMinutes)
        GroupBoxSettings.Controls.Add(lblDuration)
        GroupBoxSettings.Controls.Add(cmbWaitTime)
        GroupBoxSettings.Controls.Add(LabelWaittime)
        GroupBoxSettings.Controls.Add(CmbTimeout)
        GroupBoxSettings.Controls.Add(Label2)
        GroupBoxSettings.Controls.Add(ComboBoxFrequency)
        GroupBoxSettings.Controls.Add(LabelFrequency)
        GroupBoxSettings.Controls.Add(ComboBoxStartWPM)
        GroupBoxSettings.Controls.Add(LabelStartWPM)
        GroupBoxSettings.Controls.Add(cmbFarnsworth)
        GroupBoxSettings.Controls.Add(lblFarnsworth)
        GroupBoxSettings.Controls.Add(cmbWPMplus)
        GroupBoxSettings.Controls.Add(lblWPMplus)
        GroupBoxSettings.Controls.Add(cmbWPMinus)
        GroupBoxSettings.Controls.Add(lblWPMinus)
        GroupBoxSettings.Controls.Add(cmbSuccessConsecutivePlus)
        GroupBoxSettings.Controls.Add(lblSuccessConsecutivePlus)
        GroupBoxSettings.Controls.Add(cmbMissesConsecutiveMinus)
        GroupBoxSettings.Controls.Add(lblMissesConsecutiveMinus)
        GroupBoxSettings.Controls.Add(cmbCallRepeats)
        GroupBoxSettings.Controls.Add(lblCallRepeats)
        GroupBoxSettings.Controls.Add(chkUseBoxAudio)
        GroupBoxSettings.Controls.Add(chkStraightKey)
        GroupBoxSettings.Font = New Font("Segoe UI", 10F)
        GroupBoxSettings.Location = New Point(19, 59)
        GroupBoxSettings.Margin = New Padding(3, 4, 3, 4)
        GroupBoxSettings.MinimumSize = New Size(136, 50)
        GroupBoxSettings.Name = "GroupBoxSettings"
        GroupBoxSettings.Padding = New Padding(3, 4, 3, 4)
        GroupBoxSettings.Size = New Size(537, 230)
        GroupBoxSettings.TabIndex = 22
        GroupBoxSettings.TabStop = False
        GroupBoxSettings.Text = "Settings"
        ' LabelLeaderboardEligibility
        LabelLeaderboardEligibility.AutoEllipsis = True
        LabelLeaderboardEligibility.BackColor = Color.Transparent
        LabelLeaderboardEligibility.Font = New Font("Segoe UI", 9F, FontStyle.Bold, GraphicsUnit.Point)
        LabelLeaderboardEligibility.ForeColor = Color.FromArgb(CByte(100), CByte(245), CByte(130))
        LabelLeaderboardEligibility.Location = New Point(16, 200)
        LabelLeaderboardEligibility.Name = "LabelLeaderboardEligibility"
        LabelLeaderboardEligibility.Size = New Size(505, 22)
        LabelLeaderboardEligibility.TabIndex = 39
        LabelLeaderboardEligibility.Text = "LEADERBOARD ELIGIBLE  ·  RufzXP TX  ·  3 min"
        LabelLeaderboardEligibility.TextAlign = ContentAlignment.MiddleLeft
        ' SliderMinutes
        SliderMinutes.Location = New Point(97, 136)
        SliderMinutes.Name = "SliderMinutes"
        SliderMinutes.Maximum = 10
        SliderMinutes.Size = New Size(240, 30)
        SliderMinutes.TabIndex = 24
        SliderMinutes.Value = 3
        ' lblDuration
        lblDuration.AutoSize = True
        lblDuration.BackColor = Color.Transparent
        lblDuration.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblDuration.Location = New Point(16, 140)
        lblDuration.Name = "lblDuration"
        lblDuration.Size = New Size(66, 19)
        lblDuration.TabIndex = 23
        lblDuration.Text = "Duration:"
        ' cmbWaitTime
        cmbWaitTime.DropDownHeight = 118
        cmbWaitTime.DropDownStyle = ComboBoxStyle.DropDownList
        cmbWaitTime.DropDownWidth = 72
        cmbWaitTime.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        cmbWaitTime.FormattingEnabled = True
        cmbWaitTime.IntegralHeight = False
        cmbWaitTime.Location = New Point(449, 68)
        cmbWaitTime.Margin = New Padding(2)
        cmbWaitTime.MaxDropDownItems = 4
        cmbWaitTime.Name = "cmbWaitTime"
        cmbWaitTime.Size = New Size(72, 26)
        cmbWaitTime.TabIndex = 9
        ' LabelWaittime
        LabelWaittime.AutoSize = True
        LabelWaittime.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LabelWaittime.Location = New Point(354, 72)
        LabelWaittime.Margin = New Padding(2, 0, 2, 0)
        LabelWaittime.Name = "LabelWaittime"
        LabelWaittime.Size = New Size(74, 19)
        LabelWaittime.TabIndex = 8
        LabelWaittime.Text = "Wait (ms):"
        ' CmbTimeout
        CmbTimeout.DropDownHeight = 100
        CmbTimeout.DropDownStyle = ComboBoxStyle.DropDownList
        CmbTimeout.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        CmbTimeout.FormattingEnabled = True
        CmbTimeout.IntegralHeight = False
        CmbTimeout.Location = New Point(449, 102)
        CmbTimeout.Margin = New Padding(2)
        CmbTimeout.Name = "CmbTimeout"
        CmbTimeout.Size = New Size(72, 26)
        CmbTimeout.TabIndex = 7
        ' Label2
        Label2.AutoSize = True
        Label2.BackColor = Color.Transparent
        Label2.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        Label2.Location = New Point(354, 106)
        Label2.Margin = New Padding(2, 0, 2, 0)
        Label2.Name = "Label2"
        Label2.Size = New Size(101, 19)
        Label2.TabIndex = 6
        Label2.Text = "Timeout (ms):"
        ' ComboBoxFrequency
        ComboBoxFrequency.DropDownHeight = 100
        ComboBoxFrequency.DropDownStyle = ComboBoxStyle.DropDownList
        ComboBoxFrequency.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        ComboBoxFrequency.FormattingEnabled = True
        ComboBoxFrequency.IntegralHeight = False
        ComboBoxFrequency.Location = New Point(449, 34)
        ComboBoxFrequency.Margin = New Padding(2)
        ComboBoxFrequency.Name = "ComboBoxFrequency"
        ComboBoxFrequency.Size = New Size(72, 26)
        ComboBoxFrequency.TabIndex = 5
        ' LabelFrequency
        LabelFrequency.AutoSize = True
        LabelFrequency.BackColor = Color.Transparent
        LabelFrequency.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LabelFrequency.Location = New Point(354, 38)
        LabelFrequency.Margin = New Padding(2, 0, 2, 0)
        LabelFrequency.Name = "LabelFrequency"
        LabelFrequency.Size = New Size(78, 19)
        LabelFrequency.TabIndex = 4
        LabelFrequency.Text = "Frequency:"
        ' ComboBoxStartWPM
        ComboBoxStartWPM.DropDownHeight = 100
        ComboBoxStartWPM.DropDownStyle = ComboBoxStyle.DropDownList
        ComboBoxStartWPM.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        ComboBoxStartWPM.FormattingEnabled = True
        ComboBoxStartWPM.IntegralHeight = False
        ComboBoxStartWPM.Location = New Point(97, 34)
        ComboBoxStartWPM.Margin = New Padding(2)
        ComboBoxStartWPM.Name = "ComboBoxStartWPM"
        ComboBoxStartWPM.Size = New Size(64, 26)
        ComboBoxStartWPM.TabIndex = 1
        ' LabelStartWPM
        LabelStartWPM.AutoSize = True
        LabelStartWPM.BackColor = Color.Transparent
        LabelStartWPM.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LabelStartWPM.Location = New Point(16, 38)
        LabelStartWPM.Name = "LabelStartWPM"
        LabelStartWPM.Size = New Size(81, 19)
        LabelStartWPM.TabIndex = 0
        LabelStartWPM.Text = "Start WPM:"
        ' cmbFarnsworth
        cmbFarnsworth.DropDownHeight = 100
        cmbFarnsworth.DropDownStyle = ComboBoxStyle.DropDownList
        cmbFarnsworth.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        cmbFarnsworth.FormattingEnabled = True
        cmbFarnsworth.IntegralHeight = False
        cmbFarnsworth.Location = New Point(261, 34)
        cmbFarnsworth.Margin = New Padding(2)
        cmbFarnsworth.Name = "cmbFarnsworth"
        cmbFarnsworth.Size = New Size(76, 26)
        cmbFarnsworth.TabIndex = 37
        ' lblFarnsworth
        lblFarnsworth.AutoSize = True
        lblFarnsworth.BackColor = Color.Transparent
        lblFarnsworth.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblFarnsworth.Location = New Point(178, 38)
        lblFarnsworth.Name = "lblFarnsworth"
        lblFarnsworth.Size = New Size(85, 19)
        lblFarnsworth.TabIndex = 36
        lblFarnsworth.Text = "Farnsworth:"
        ' cmbWPMplus
        cmbWPMplus.DropDownHeight = 100
        cmbWPMplus.DropDownStyle = ComboBoxStyle.DropDownList
        cmbWPMplus.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        cmbWPMplus.FormattingEnabled = True
        cmbWPMplus.IntegralHeight = False
        cmbWPMplus.Location = New Point(97, 68)
        cmbWPMplus.Margin = New Padding(2)
        cmbWPMplus.Name = "cmbWPMplus"
        cmbWPMplus.Size = New Size(64, 26)
        cmbWPMplus.TabIndex = 25
        ' lblWPMplus
        lblWPMplus.AutoSize = True
        lblWPMplus.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblWPMplus.Location = New Point(16, 72)
        lblWPMplus.Margin = New Padding(2, 0, 2, 0)
        lblWPMplus.Name = "lblWPMplus"
        lblWPMplus.Size = New Size(52, 19)
        lblWPMplus.TabIndex = 26
        lblWPMplus.Text = "+WPM:"
        ' cmbWPMinus
        cmbWPMinus.DropDownHeight = 100
        cmbWPMinus.DropDownStyle = ComboBoxStyle.DropDownList
        cmbWPMinus.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        cmbWPMinus.FormattingEnabled = True
        cmbWPMinus.IntegralHeight = False
        cmbWPMinus.Location = New Point(97, 102)
        cmbWPMinus.Margin = New Padding(2)
        cmbWPMinus.Name = "cmbWPMinus"
        cmbWPMinus.Size = New Size(64, 26)
        cmbWPMinus.TabIndex = CreditLineReserve
        ' lblWPMinus
        lblWPMinus.AutoSize = True
        lblWPMinus.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblWPMinus.Location = New Point(16, 106)
        lblWPMinus.Margin = New Padding(2, 0, 2, 0)
        lblWPMinus.Name = "lblWPMinus"
        lblWPMinus.Size = New Size(47, 19)
        lblWPMinus.TabIndex = 28
        lblWPMinus.Text = "-WPM:"
        ' cmbSuccessConsecutivePlus
        cmbSuccessConsecutivePlus.DropDownHeight = 100
        cmbSuccessConsecutivePlus.DropDownStyle = ComboBoxStyle.DropDownList
        cmbSuccessConsecutivePlus.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        cmbSuccessConsecutivePlus.FormattingEnabled = True
        cmbSuccessConsecutivePlus.IntegralHeight = False
        cmbSuccessConsecutivePlus.Location = New Point(261, 68)
        cmbSuccessConsecutivePlus.Margin = New Padding(2)
        cmbSuccessConsecutivePlus.Name = "cmbSuccessConsecutivePlus"
        cmbSuccessConsecutivePlus.Size = New Size(76, 26)
        cmbSuccessConsecutivePlus.TabIndex = 31
        ' lblSuccessConsecutivePlus
        lblSuccessConsecutivePlus.AutoSize = True
        lblSuccessConsecutivePlus.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblSuccessConsecutivePlus.Location = New Point(178, 72)
        lblSuccessConsecutivePlus.Margin = New Padding(2, 0, 2, 0)
        lblSuccessConsecutivePlus.Name = "lblSuccessConsecutivePlus"
        lblSuccessConsecutivePlus.Size = New Size(47, 19)
        lblSuccessConsecutivePlus.TabIndex = 32
        lblSuccessConsecutivePlus.Text = "+after:"
        ' cmbMissesConsecutiveMinus
        cmbMissesConsecutiveMinus.DropDownHeight = 100
        cmbMissesConsecutiveMinus.DropDownStyle = ComboBoxStyle.DropDownList
        cmbMissesConsecutiveMinus.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        cmbMissesConsecutiveMinus.FormattingEnabled = True
        cmbMissesConsecutiveMinus.IntegralHeight = False
        cmbMissesConsecutiveMinus.Location = New Point(261, 102)
        cmbMissesConsecutiveMinus.Margin = New Padding(2)
        cmbMissesConsecutiveMinus.Name = "cmbMissesConsecutiveMinus"
        cmbMissesConsecutiveMinus.Size = New Size(76, 26)
        cmbMissesConsecutiveMinus.TabIndex = 33
        ' lblMissesConsecutiveMinus
        lblMissesConsecutiveMinus.AutoSize = True
        lblMissesConsecutiveMinus.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblMissesConsecutiveMinus.Location = New Point(178, 106)
        lblMissesConsecutiveMinus.Margin = New Padding(2, 0, 2, 0)
        lblMissesConsecutiveMinus.Name = "lblMissesConsecutiveMinus"
        lblMissesConsecutiveMinus.Size = New Size(42, 19)
        lblMissesConsecutiveMinus.TabIndex = 34
        lblMissesConsecutiveMinus.Text = "-after:"
        ' cmbCallRepeats
        cmbCallRepeats.DropDownHeight = 100
        cmbCallRepeats.DropDownStyle = ComboBoxStyle.DropDownList
        cmbCallRepeats.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        cmbCallRepeats.FormattingEnabled = True
        cmbCallRepeats.IntegralHeight = False
        cmbCallRepeats.Location = New Point(449, 136)
        cmbCallRepeats.Margin = New Padding(2)
        cmbCallRepeats.Name = "cmbCallRepeats"
        cmbCallRepeats.Size = New Size(72, 26)
        cmbCallRepeats.TabIndex = 29
        ' lblCallRepeats
        lblCallRepeats.AutoSize = True
        lblCallRepeats.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblCallRepeats.Location = New Point(354, 140)
        lblCallRepeats.Margin = New Padding(2, 0, 2, 0)
        lblCallRepeats.Name = "lblCallRepeats"
        lblCallRepeats.Size = New Size(62, 19)
        lblCallRepeats.TabIndex = 30
        lblCallRepeats.Text = "Repeats:"
        ' chkStraightKey
        chkStraightKey.AutoSize = True
        chkStraightKey.Location = New Point(178, 172)
        chkStraightKey.Margin = New Padding(0)
        chkStraightKey.Name = "chkStraightKey"
        chkStraightKey.Size = New Size(117, 24)
        chkStraightKey.TabIndex = 38
        chkStraightKey.Text = "Straight Key"
        chkStraightKey.UseVisualStyleBackColor = True
        ' GroupBoxStatus
        GroupBoxStatus.Controls.Add(LabelBestSpeedVal)
        GroupBoxStatus.Controls.Add(LabelBestSpeed)
        GroupBoxStatus.Controls.Add(LabelCurrentSpeedVal)
        GroupBoxStatus.Controls.Add(LabelMessage)
        GroupBoxStatus.Controls.Add(LabelCurrentSpeed)
        GroupBoxStatus.Controls.Add(LabelScoreVal)
        GroupBoxStatus.Controls.Add(LabelScore)
        GroupBoxStatus.Controls.Add(LabelTimeLeftVal)
        GroupBoxStatus.Controls.Add(LabelTimeLeft)
        GroupBoxStatus.Font = New Font("Segoe UI", 10F)
        GroupBoxStatus.Location = New Point(19, 297)
        GroupBoxStatus.Margin = New Padding(3, 4, 3, 4)
        GroupBoxStatus.MinimumSize = New Size(136, 50)
        GroupBoxStatus.Name = "GroupBoxStatus"
        GroupBoxStatus.Padding = New Padding(3, 4, 3, 4)
        GroupBoxStatus.Size = New Size(537, 100)
        GroupBoxStatus.TabIndex = 21
        GroupBoxStatus.TabStop = False
        GroupBoxStatus.Text = "Competition Status"
        ' LabelBestSpeedVal
        LabelBestSpeedVal.AutoSize = True
        LabelBestSpeedVal.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LabelBestSpeedVal.ForeColor = Color.FromArgb(CByte(255), CByte(178), CByte(48))
        LabelBestSpeedVal.Location = New Point(403, 52)
        LabelBestSpeedVal.Name = "LabelBestSpeedVal"
        LabelBestSpeedVal.Size = New Size(10, 19)
        LabelBestSpeedVal.TabIndex = 7
        LabelBestSpeedVal.Text = "0"
        ' LabelBestSpeed
        LabelBestSpeed.AutoSize = True
        LabelBestSpeed.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LabelBestSpeed.Location = New Point(403, 30)
        LabelBestSpeed.Name = "LabelBestSpeed"
        LabelBestSpeed.Size = New Size(80, 19)
        LabelBestSpeed.TabIndex = 6
        LabelBestSpeed.Text = "Best Speed"
        ' LabelCurrentSpeedVal
        LabelCurrentSpeedVal.AutoSize = True
        LabelCurrentSpeedVal.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LabelCurrentSpeedVal.ForeColor = Color.FromArgb(CByte(255), CByte(178), CByte(48))
        LabelCurrentSpeedVal.Location = New Point(274, 52)
        LabelCurrentSpeedVal.Name = "LabelCurrentSpeedVal"
        LabelCurrentSpeedVal.Size = New Size(19, 19)
        LabelCurrentSpeedVal.TabIndex = 5
        LabelCurrentSpeedVal.Text = "30"
        ' LabelMessage
        LabelMessage.AutoSize = True
        LabelMessage.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LabelMessage.ForeColor = Color.FromArgb(CByte(235), CByte(236), CByte(240))
        LabelMessage.Location = New Point(16, 74)
        LabelMessage.Name = "LabelMessage"
        LabelMessage.Size = New Size(45, 19)
        LabelMessage.TabIndex = 7
        LabelMessage.Text = "Ready"
        ' LabelCurrentSpeed
        LabelCurrentSpeed.AutoSize = True
        LabelCurrentSpeed.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LabelCurrentSpeed.Location = New Point(274, 30)
        LabelCurrentSpeed.Name = "LabelCurrentSpeed"
        LabelCurrentSpeed.Size = New Size(39, 19)
        LabelCurrentSpeed.TabIndex = 4
        LabelCurrentSpeed.Text = "WPM"
        ' LabelScoreVal
        LabelScoreVal.AutoSize = True
        LabelScoreVal.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LabelScoreVal.ForeColor = Color.FromArgb(CByte(255), CByte(178), CByte(48))
        LabelScoreVal.Location = New Point(145, 52)
        LabelScoreVal.Name = "LabelScoreVal"
        LabelScoreVal.Size = New Size(10, 19)
        LabelScoreVal.TabIndex = 3
        LabelScoreVal.Text = "0"
        ' LabelScore
        LabelScore.AutoSize = True
        LabelScore.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LabelScore.Location = New Point(145, 30)
        LabelScore.Name = "LabelScore"
        LabelScore.Size = New Size(41, 19)
        LabelScore.TabIndex = 2
        LabelScore.Text = "Score"
        ' LabelTimeLeftVal
        LabelTimeLeftVal.AutoSize = True
        LabelTimeLeftVal.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LabelTimeLeftVal.ForeColor = Color.FromArgb(CByte(255), CByte(178), CByte(48))
        LabelTimeLeftVal.Location = New Point(16, 52)
        LabelTimeLeftVal.Name = "LabelTimeLeftVal"
        LabelTimeLeftVal.Size = New Size(41, 19)
        LabelTimeLeftVal.TabIndex = 1
        LabelTimeLeftVal.Text = "00:00"
        ' LabelTimeLeft
        LabelTimeLeft.AutoSize = True
        LabelTimeLeft.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LabelTimeLeft.Location = New Point(16, 30)
        LabelTimeLeft.Name = "LabelTimeLeft"
        LabelTimeLeft.Size = New Size(69, 19)
        LabelTimeLeft.TabIndex = 0
        LabelTimeLeft.Text = "Time Left"
        ' GroupBoxInput
        GroupBoxInput.Controls.Add(TextBoxDecoded)
        GroupBoxInput.Controls.Add(BoxKeyerPanel)
        GroupBoxInput.Controls.Add(LabelInstructions)
        GroupBoxInput.Font = New Font("Segoe UI", 10F)
        GroupBoxInput.Location = New Point(19, 405)
        GroupBoxInput.Margin = New Padding(3, 4, 3, 4)
        GroupBoxInput.MinimumSize = New Size(136, 50)
        GroupBoxInput.Name = "GroupBoxInput"
        GroupBoxInput.Padding = New Padding(3, 4, 3, 4)
        GroupBoxInput.Size = New Size(537, 96)
        GroupBoxInput.TabIndex = 20
        GroupBoxInput.TabStop = False
        GroupBoxInput.Text = "Your Input"
        ' TextBoxDecoded
        TextBoxDecoded.Font = New Font("Courier New", 17F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        TextBoxDecoded.Location = New Point(16, 34)
        TextBoxDecoded.Margin = New Padding(3, 4, 3, 4)
        TextBoxDecoded.Name = "TextBoxDecoded"
        TextBoxDecoded.ReadOnly = True
        TextBoxDecoded.Size = New Size(227, 33)
        TextBoxDecoded.TabIndex = 0
        ' BoxKeyerPanel
        BoxKeyerPanel.Location = New Point(251, 34)
        BoxKeyerPanel.Name = "BoxKeyerPanel"
        BoxKeyerPanel.Size = New Size(270, 34)
        BoxKeyerPanel.TabIndex = 1
        ' LabelInstructions
        LabelInstructions.AutoSize = True
        LabelInstructions.Font = New Font("Segoe UI", 11F, FontStyle.Italic, GraphicsUnit.Pixel)
        LabelInstructions.Location = New Point(16, 74)
        LabelInstructions.Margin = New Padding(0)
        LabelInstructions.Name = "LabelInstructions"
        LabelInstructions.Size = New Size(90, 14)
        LabelInstructions.TabIndex = 18
        LabelInstructions.Text = "LabelInstructions"
        ' LabelDL4MM
        LabelDL4MM.AutoSize = True
        LabelDL4MM.Font = New Font("Segoe UI", 11F, FontStyle.Italic, GraphicsUnit.Pixel)
        LabelDL4MM.ForeColor = Color.Transparent
        LabelDL4MM.Location = New Point(214, 593)
        LabelDL4MM.Name = "LabelDL4MM"
        LabelDL4MM.Size = New Size(144, 14)
        LabelDL4MM.TabIndex = 23
        LabelDL4MM.Text = "Original RufzXP by N0CALL "
        ' GroupBoxActions
        GroupBoxActions.Controls.Add(BtnTimeline)
        GroupBoxActions.Controls.Add(BtnMetrics)
        GroupBoxActions.Controls.Add(ButtonStop)
        GroupBoxActions.Controls.Add(ButtonStart)
        GroupBoxActions.Font = New Font("Segoe UI", 10F)
        GroupBoxActions.Location = New Point(19, 509)
        GroupBoxActions.Margin = New Padding(3, 4, 3, 4)
        GroupBoxActions.MinimumSize = New Size(136, 50)
        GroupBoxActions.Name = "GroupBoxActions"
        GroupBoxActions.Padding = New Padding(3, 4, 3, 4)
        GroupBoxActions.Size = New Size(537, 80)
        GroupBoxActions.TabIndex = 21
        GroupBoxActions.TabStop = False
        GroupBoxActions.Text = "Actions"
        ' LnkRunLeaderboard
        LnkRunLeaderboard.Location = New Point(107, ResultsAreaTop)
        LnkRunLeaderboard.Name = "LnkRunLeaderboard"
        LnkRunLeaderboard.Size = New Size(360, 32)
        LnkRunLeaderboard.TabIndex = 25
        LnkRunLeaderboard.Visible = False
        ' dgvResults
        dgvResults.AllowUserToAddRows = False
        dgvResults.AllowUserToDeleteRows = False
        dgvResults.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgvResults.Columns.AddRange(New DataGridViewColumn() {colIndex, colTime, colCallsign, colUserInput, colWpm, colPoints})
        dgvResults.Location = New Point(19, ResultsAreaTop)
        dgvResults.Name = "dgvResults"
        dgvResults.ReadOnly = True
        dgvResults.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.AutoSizeToAllHeaders
        dgvResults.Size = New Size(537, PreferredResultsGridHeight)
        dgvResults.TabIndex = 26
        dgvResults.Visible = False
        ' colIndex
        colIndex.HeaderText = "#"
        colIndex.Name = "colIndex"
        colIndex.ReadOnly = True
        colIndex.Width = 50
        ' colTime
        colTime.HeaderText = "Time"
        colTime.Name = "colTime"
        colTime.ReadOnly = True
        ' colCallsign
        colCallsign.HeaderText = "Sent Call"
        colCallsign.Name = "colCallsign"
        colCallsign.ReadOnly = True
        ' colUserInput
        colUserInput.HeaderText = "Your Input"
        colUserInput.Name = "colUserInput"
        colUserInput.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        colUserInput.ReadOnly = True
        ' colWpm
        colWpm.HeaderText = "WPM"
        colWpm.Name = "colWpm"
        colWpm.ReadOnly = True
        colWpm.Width = 60
        ' colPoints
        colPoints.HeaderText = "Points"
        colPoints.Name = "colPoints"
        colPoints.ReadOnly = True
        colPoints.Width = 70
        ' FormRufzXPTX
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        ClientSize = New Size(573, CompactClientHeight)
        Controls.Add(dgvResults)
        Controls.Add(LnkRunLeaderboard)
        Controls.Add(GroupBoxActions)
        Controls.Add(LabelDL4MM)
        Controls.Add(GroupBoxInput)
        Controls.Add(GroupBoxStatus)
        Controls.Add(GroupBoxSettings)
        DoubleBuffered = True
        FormBorderStyle = FormBorderStyle.None
        Margin = New Padding(3, 4, 3, 4)
        MaximizeBox = False
        MinimizeBox = False
        MinimumSize = New Size(126, 72)
        Name = "FormRufzXPTX"
        Padding = New Padding(3, 46, 3, 3)
        StartPosition = FormStartPosition.CenterScreen
        Text = "RufzXP TX!"
        GroupBoxSettings.ResumeLayout(False)
        GroupBoxSettings.PerformLayout()
        GroupBoxStatus.ResumeLayout(False)
        GroupBoxStatus.PerformLayout()
        GroupBoxInput.ResumeLayout(False)
        GroupBoxInput.PerformLayout()
        GroupBoxActions.ResumeLayout(False)
        CType(dgvResults, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
End Namespace
