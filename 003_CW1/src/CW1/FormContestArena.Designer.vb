Namespace CW1
Partial Class FormContestArena
    Inherits ClassRemoteControlV2FormBase

    Implements IVfoKnobListener

    '''<summary>Required method for Designer support</summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.PanelHeader = New Panel()
        Me.LblStyle = New Label()
        Me.CmbStyle = New ComboBox()
        Me.LblMode = New Label()
        Me.CmbMode = New ComboBox()
        Me.LblDuration = New Label()
        Me.LblLevel = New Label()
        Me.CmbLevel = New ComboBox()
        Me.LblMyQth = New Label()
        Me.TxtMyQth = New TextBox()
        Me.LblMyLoc = New Label()
        Me.TxtMyLoc = New TextBox()
        Me.LblMyState = New Label()
        Me.TxtMyState = New TextBox()
        Me.LblMyPower = New Label()
        Me.TxtMyPower = New TextBox()
        Me.LblMyOblast = New Label()
        Me.TxtMyOblast = New TextBox()
        Me.LblMyDok = New Label()
        Me.TxtMyDok = New TextBox()
        Me.ChkPrefill = New ClassRemoteControlV2CheckBox()
        Me.CmbDuration = New ComboBox()
        Me.BtnEsm = New ClassTrainerConsoleKeycapButton()
        Me.LblWpm = New Label()
        Me.SegWpm = New ClassRemoteControlV2SegmentDisplay()
        Me.BtnWpmDown = New ClassTrainerConsoleKeycapButton()
        Me.BtnWpmUp = New ClassTrainerConsoleKeycapButton()
        Me.LblSerial = New Label()
        Me.SegSerial = New ClassRemoteControlV2SegmentDisplay()
        Me.LblScore = New Label()
        Me.SegScore = New ClassRemoteControlV2SegmentDisplay()
        Me.LblClock = New Label()
        Me.SegClock = New ClassRemoteControlV2SegmentDisplay()
        Me.BtnMacros = New ClassTrainerConsoleKeycapButton()
        Me.BtnStartStop = New ClassTrainerConsoleKeycapButton()
        Me.PanelStation = New Panel()
        Me.LblMyCall = New Label()
        Me.TxtMyCall = New TextBox()
        Me.LblMyName = New Label()
        Me.TxtMyName = New TextBox()
        Me.LblMyZone = New Label()
        Me.TxtMyZone = New TextBox()
        Me.LblMyItu = New Label()
        Me.TxtMyItu = New TextBox()
        Me.LblMyNumber = New Label()
        Me.TxtMyNumber = New TextBox()
        Me.LblActivity = New Label()
        Me.NudActivity = New NumericUpDown()
        Me.LblCrowd = New Label()
        Me.NudCrowd = New NumericUpDown()
        Me.LblVoices = New Label()
        Me.NudVoices = New NumericUpDown()
        Me.LblInput = New Label()
        Me.PnlInput = New Panel()
        Me.BtnInputPaddle = New ClassRemoteControlV2SegmentedRadioButton()
        Me.BtnInputKeyboard = New ClassRemoteControlV2SegmentedRadioButton()
        Me.LblRit = New Label()
        Me.SegRit = New ClassRemoteControlV2SegmentDisplay()
        Me.BtnRitUp = New ClassTrainerConsoleKeycapButton()
        Me.PanelVfo = New Panel()
        Me.PanelBands = New Panel()
        Me.LblBands = New Label()
        Me.LblCondx = New Label()
        Me.CmbCondx = New ComboBox()
        Me.LblBandLoc = New Label()
        Me.TxtBandLoc = New TextBox()
        Me.LblUtc = New Label()
        Me.LblUtcValue = New Label()
        Me.BtnBand160 = New ClassTrainerConsoleKeycapButton()
        Me.BtnBand80 = New ClassTrainerConsoleKeycapButton()
        Me.BtnBand40 = New ClassTrainerConsoleKeycapButton()
        Me.BtnBand30 = New ClassTrainerConsoleKeycapButton()
        Me.BtnBand20 = New ClassTrainerConsoleKeycapButton()
        Me.BtnBand17 = New ClassTrainerConsoleKeycapButton()
        Me.BtnBand15 = New ClassTrainerConsoleKeycapButton()
        Me.BtnBand12 = New ClassTrainerConsoleKeycapButton()
        Me.BtnBand10 = New ClassTrainerConsoleKeycapButton()
        Me.KnobVfo = New ClassRemoteControlV2VfoKnob()
        Me.LblVfo = New Label()
        Me.SegVfo = New ClassRemoteControlV2SegmentDisplay()
        Me.BtnVfoStep = New ClassTrainerConsoleKeycapButton()
        Me.BtnVfoUp = New ClassRemoteControlV2RigButton()
        Me.BtnVfoDown = New ClassRemoteControlV2RigButton()
        Me.PnlOpMode = New Panel()
        Me.BtnOpRun = New ClassRemoteControlV2SegmentedRadioButton()
        Me.BtnOpSp = New ClassRemoteControlV2SegmentedRadioButton()
        Me.LblVfoTx = New Label()
        Me.SegVfoTx = New ClassRemoteControlV2SegmentDisplay()
        Me.LedSplit = New ClassTrainerConsoleLed()
        Me.MeterS = New ClassRemoteControlV2AnalogMeter()
        Me.LedMeterTx = New ClassRemoteControlV2Led()
        Me.ChkVfo = New ClassRemoteControlV2CheckBox()
        Me.ChkBands = New ClassRemoteControlV2CheckBox()
        Me.BtnRitDown = New ClassTrainerConsoleKeycapButton()
        Me.LblBw = New Label()
        Me.SegBw = New ClassRemoteControlV2SegmentDisplay()
        Me.BtnBwUp = New ClassTrainerConsoleKeycapButton()
        Me.BtnBwDown = New ClassTrainerConsoleKeycapButton()
        Me.LblTxDelay = New Label()
        Me.CmbTxDelay = New ComboBox()
        Me.LblAudioOutput = New Label()
        Me.CmbAudioOutput = New ComboBox()
        Me.ChkQrn = New ClassRemoteControlV2CheckBox()
        Me.ChkQrm = New ClassRemoteControlV2CheckBox()
        Me.ChkQsb = New ClassRemoteControlV2CheckBox()
        Me.ChkFlutter = New ClassRemoteControlV2CheckBox()
        Me.ChkLids = New ClassRemoteControlV2CheckBox()
        Me.LblVolume = New Label()
        Me.NudVolume = New ClassSuffixNumericUpDown()
        Me.LblPitch = New Label()
        Me.NudPitch = New NumericUpDown()
        Me.LblSidetoneVolume = New Label()
        Me.NudSidetoneVolume = New ClassSuffixNumericUpDown()
        Me.ChkStraightKey = New ClassRemoteControlV2CheckBox()
        Me.ChkEye = New ClassRemoteControlV2CheckBox()
        Me.ChkTx = New ClassRemoteControlV2CheckBox()
        Me.ChkMon = New ClassRemoteControlV2CheckBox()
        Me.ChkWaterfall = New ClassRemoteControlV2CheckBox()
        Me.ChkSpots = New ClassRemoteControlV2CheckBox()
        Me.ChkPartial = New ClassRemoteControlV2CheckBox()
        Me.ChkCluster = New ClassRemoteControlV2CheckBox()
        Me.ChkBoxAudio = New ClassRemoteControlV2CheckBox()
        Me.ChkAutoLog = New ClassRemoteControlV2CheckBox()
        Me.ChkNoise = New ClassRemoteControlV2CheckBox()
        Me.ChkN1MMBridge = New ClassRemoteControlV2CheckBox()
        Me.ChkLogger = New ClassRemoteControlV2CheckBox()
        Me.PanelEntry = New Panel()
        Me.LblCall = New Label()
        Me.TxtCall = New TextBox()
        Me.LblRstS = New Label()
        Me.TxtRstS = New TextBox()
        Me.LblRstR = New Label()
        Me.TxtRstR = New TextBox()
        Me.LblName = New Label()
        Me.TxtName = New TextBox()
        Me.LblQth = New Label()
        Me.TxtQth = New TextBox()
        Me.LblComment = New Label()
        Me.TxtComment = New TextBox()
        Me.PanelFKeys = New FlowLayoutPanel()
        Me.BtnF1 = New ClassTrainerConsoleKeycapButton()
        Me.BtnF2 = New ClassTrainerConsoleKeycapButton()
        Me.BtnF3 = New ClassTrainerConsoleKeycapButton()
        Me.BtnF4 = New ClassTrainerConsoleKeycapButton()
        Me.BtnF5 = New ClassTrainerConsoleKeycapButton()
        Me.BtnF6 = New ClassTrainerConsoleKeycapButton()
        Me.BtnF7 = New ClassTrainerConsoleKeycapButton()
        Me.BtnF8 = New ClassTrainerConsoleKeycapButton()
        Me.BtnF9 = New ClassTrainerConsoleKeycapButton()
        Me.BtnF10 = New ClassTrainerConsoleKeycapButton()
        Me.BtnF11 = New ClassTrainerConsoleKeycapButton()
        Me.BtnF12 = New ClassTrainerConsoleKeycapButton()
        Me.PanelKeyboard = New Panel()
        Me.LblKeyboard = New Label()
        Me.TxtKeyboardSend = New TextBox()
        Me.BtnKeyboardSend = New ClassTrainerConsoleKeycapButton()
        Me.PanelConversation = New Panel()
        Me.LblBand = New Label()
        Me.CmbBand = New ComboBox()
        Me.BtnStation = New ClassTrainerConsoleKeycapButton()
        Me.PanelShowBar = New Panel()
        Me.LblShow = New Label()
        Me.PanelRates = New Panel()
        Me.LblRateFive = New Label()
        Me.SegRateFive = New ClassRemoteControlV2SegmentDisplay()
        Me.LblRateShort = New Label()
        Me.LblRateAverage = New Label()
        Me.LblRateQuality = New Label()
        Me.RateChart = New ClassContestRateChart()
        Me.PanelLogViews = New Panel()
        Me.BtnLogView = New ClassTrainerConsoleKeycapButton()
        Me.BtnSummaryView = New ClassTrainerConsoleKeycapButton()
        Me.RtbSessionSummary = New RichTextBox()
        Me.LnkRunLeaderboard = New ClassLeaderboardSummaryLink()
        Me.SplitterLog = New Splitter()
        Me.RtbConversation = New RichTextBox()
        Me.PanelLog = New Panel()
        Me.DgvLog = New DataGridView()
        Me.PanelPaddleDecode = New Panel()
        Me.LblPaddleDecode = New Label()
        Me.LblPaddleHeard = New Label()
        Me.TxtPaddleDecode = New TextBox()
        Me.PanelStatus = New Panel()
        Me.LedTx = New ClassTrainerConsoleLed()
        Me.LedRx = New ClassTrainerConsoleLed()
        Me.LedEsm = New ClassTrainerConsoleLed()
        Me.LedBox = New ClassTrainerConsoleLed()
        Me.LblStatus = New Label()
        Me.PanelHeader.SuspendLayout()
        Me.PanelStation.SuspendLayout()
        Me.PanelVfo.SuspendLayout()
        Me.PanelBands.SuspendLayout()
        Me.PnlOpMode.SuspendLayout()
        CType(Me.NudActivity, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NudCrowd, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NudVoices, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NudVolume, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NudPitch, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NudSidetoneVolume, ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelEntry.SuspendLayout()
        Me.PanelFKeys.SuspendLayout()
        Me.PanelKeyboard.SuspendLayout()
        Me.PanelConversation.SuspendLayout()
        Me.PanelShowBar.SuspendLayout()
        Me.PanelRates.SuspendLayout()
        Me.PanelLogViews.SuspendLayout()
        Me.PanelLog.SuspendLayout()
        CType(Me.DgvLog, ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelPaddleDecode.SuspendLayout()
        Me.PanelStatus.SuspendLayout()
        Me.SuspendLayout()
        '
        ' PanelHeader
        '
        Me.PanelHeader.Controls.Add(Me.LblStyle)
        Me.PanelHeader.Controls.Add(Me.CmbStyle)
        Me.PanelHeader.Controls.Add(Me.LblMode)
        Me.PanelHeader.Controls.Add(Me.CmbMode)
        Me.PanelHeader.Controls.Add(Me.LblDuration)
        Me.PanelHeader.Controls.Add(Me.LblLevel)
        Me.PanelHeader.Controls.Add(Me.CmbLevel)
        Me.PanelHeader.Controls.Add(Me.CmbDuration)
        Me.PanelHeader.Controls.Add(Me.BtnEsm)
        Me.PanelHeader.Controls.Add(Me.LblWpm)
        Me.PanelHeader.Controls.Add(Me.SegWpm)
        Me.PanelHeader.Controls.Add(Me.BtnWpmDown)
        Me.PanelHeader.Controls.Add(Me.BtnWpmUp)
        Me.PanelHeader.Controls.Add(Me.LblSerial)
        Me.PanelHeader.Controls.Add(Me.SegSerial)
        Me.PanelHeader.Controls.Add(Me.LblScore)
        Me.PanelHeader.Controls.Add(Me.SegScore)
        Me.PanelHeader.Controls.Add(Me.LblClock)
        Me.PanelHeader.Controls.Add(Me.SegClock)
        Me.PanelHeader.Controls.Add(Me.BtnMacros)
        Me.PanelHeader.Controls.Add(Me.BtnStartStop)
        Me.PanelHeader.Controls.Add(Me.BtnStation)
        Me.PanelHeader.Dock = DockStyle.Top
        Me.PanelHeader.Location = New Point(0, 0)
        Me.PanelHeader.Name = "PanelHeader"
        Me.PanelHeader.Size = New Size(1240, 84)
        Me.PanelHeader.TabIndex = 0
        '
        ' LblStyle
        '
        Me.LblStyle.AutoSize = True
        Me.LblStyle.Location = New Point(12, 8)
        Me.LblStyle.Name = "LblStyle"
        Me.LblStyle.Size = New Size(56, 15)
        Me.LblStyle.TabIndex = 0
        Me.LblStyle.Text = "STYLE"
        '
        ' CmbStyle
        '
        Me.CmbStyle.DrawMode = DrawMode.OwnerDrawVariable
        Me.CmbStyle.DropDownStyle = ComboBoxStyle.DropDownList
        Me.CmbStyle.IntegralHeight = False
        Me.CmbStyle.Location = New Point(12, 28)
        Me.CmbStyle.Name = "CmbStyle"
        Me.CmbStyle.Size = New Size(240, 23)
        Me.CmbStyle.TabIndex = 1
        Me.CmbStyle.TabStop = False
        '
        ' LblMode
        '
        Me.LblMode.AutoSize = True
        Me.LblMode.Location = New Point(264, 8)
        Me.LblMode.Name = "LblMode"
        Me.LblMode.Size = New Size(38, 15)
        Me.LblMode.TabIndex = 2
        Me.LblMode.Text = "MODE"
        '
        ' CmbMode
        '
        Me.CmbMode.DropDownStyle = ComboBoxStyle.DropDownList
        Me.CmbMode.Location = New Point(264, 28)
        Me.CmbMode.Name = "CmbMode"
        Me.CmbMode.Size = New Size(150, 23)
        Me.CmbMode.TabIndex = 3
        Me.CmbMode.TabStop = False
        '
        ' LblDuration
        '
        Me.LblDuration.AutoSize = True
        Me.LblDuration.Location = New Point(396, 8)
        Me.LblDuration.Name = "LblDuration"
        Me.LblDuration.Size = New Size(62, 15)
        Me.LblDuration.TabIndex = 4
        Me.LblDuration.Text = "DURATION"
        '
        ' CmbDuration
        '
        Me.CmbDuration.DropDownStyle = ComboBoxStyle.DropDownList
        Me.CmbDuration.Location = New Point(396, 28)
        Me.CmbDuration.Name = "CmbDuration"
        Me.CmbDuration.Size = New Size(100, 23)
        Me.CmbDuration.TabIndex = 5
        Me.CmbDuration.TabStop = False
        '
        ' LblLevel
        '
        Me.LblLevel.AutoSize = True
        Me.LblLevel.Location = New Point(396, 8)
        Me.LblLevel.Name = "LblLevel"
        Me.LblLevel.Size = New Size(40, 15)
        Me.LblLevel.TabIndex = 4
        Me.LblLevel.Text = "LEVEL"
        Me.LblLevel.Visible = False
        '
        ' CmbLevel
        '
        Me.CmbLevel.DropDownStyle = ComboBoxStyle.DropDownList
        Me.CmbLevel.Location = New Point(396, 28)
        Me.CmbLevel.Name = "CmbLevel"
        Me.CmbLevel.Size = New Size(100, 23)
        Me.CmbLevel.TabIndex = 5
        Me.CmbLevel.TabStop = False
        Me.CmbLevel.Visible = False
        '
        ' LblMyQth
        '
        Me.LblMyQth.AutoSize = True
        Me.LblMyQth.Location = New Point(296, 4)
        Me.LblMyQth.Name = "LblMyQth"
        Me.LblMyQth.Size = New Size(52, 15)
        Me.LblMyQth.TabIndex = 6
        Me.LblMyQth.Text = "MY QTH"
        Me.LblMyQth.Visible = False
        '
        ' TxtMyQth
        '
        Me.TxtMyQth.CharacterCasing = CharacterCasing.Upper
        Me.TxtMyQth.Location = New Point(296, 21)
        Me.TxtMyQth.Name = "TxtMyQth"
        Me.TxtMyQth.Size = New Size(200, 23)
        Me.TxtMyQth.TabIndex = 7
        Me.TxtMyQth.TabStop = False
        Me.TxtMyQth.Visible = False
        '
        ' LblMyLoc
        '
        Me.LblMyLoc.AutoSize = True
        Me.LblMyLoc.Location = New Point(296, 4)
        Me.LblMyLoc.Name = "LblMyLoc"
        Me.LblMyLoc.Size = New Size(BwStepHz, 15)
        Me.LblMyLoc.TabIndex = 6
        Me.LblMyLoc.Text = "MY LOC"
        Me.LblMyLoc.Visible = False
        '
        ' TxtMyLoc
        '
        Me.TxtMyLoc.CharacterCasing = CharacterCasing.Upper
        Me.TxtMyLoc.Location = New Point(296, 21)
        Me.TxtMyLoc.MaxLength = 6
        Me.TxtMyLoc.Name = "TxtMyLoc"
        Me.TxtMyLoc.Size = New Size(80, 23)
        Me.TxtMyLoc.TabIndex = 7
        Me.TxtMyLoc.TabStop = False
        Me.TxtMyLoc.Visible = False
        '
        ' LblMyState
        '
        Me.LblMyState.AutoSize = True
        Me.LblMyState.Location = New Point(296, 4)
        Me.LblMyState.Name = "LblMyState"
        Me.LblMyState.Size = New Size(64, 15)
        Me.LblMyState.TabIndex = 6
        Me.LblMyState.Text = "MY STATE"
        Me.LblMyState.Visible = False
        '
        ' TxtMyState
        '
        Me.TxtMyState.CharacterCasing = CharacterCasing.Upper
        Me.TxtMyState.Location = New Point(296, 21)
        Me.TxtMyState.MaxLength = 2
        Me.TxtMyState.Name = "TxtMyState"
        Me.TxtMyState.Size = New Size(64, 23)
        Me.TxtMyState.TabIndex = 7
        Me.TxtMyState.TabStop = False
        Me.TxtMyState.Visible = False
        '
        ' LblMyPower
        '
        Me.LblMyPower.AutoSize = True
        Me.LblMyPower.Location = New Point(296, 4)
        Me.LblMyPower.Name = "LblMyPower"
        Me.LblMyPower.Size = New Size(64, 15)
        Me.LblMyPower.TabIndex = 6
        Me.LblMyPower.Text = "MY POWER"
        Me.LblMyPower.Visible = False
        '
        ' TxtMyPower
        '
        Me.TxtMyPower.CharacterCasing = CharacterCasing.Upper
        Me.TxtMyPower.Location = New Point(296, 21)
        Me.TxtMyPower.MaxLength = 4
        Me.TxtMyPower.Name = "TxtMyPower"
        Me.TxtMyPower.Size = New Size(64, 23)
        Me.TxtMyPower.TabIndex = 7
        Me.TxtMyPower.TabStop = False
        Me.TxtMyPower.Visible = False
        '
        ' LblMyOblast
        '
        Me.LblMyOblast.AutoSize = True
        Me.LblMyOblast.Location = New Point(296, 4)
        Me.LblMyOblast.Name = "LblMyOblast"
        Me.LblMyOblast.Size = New Size(64, 15)
        Me.LblMyOblast.TabIndex = 6
        Me.LblMyOblast.Text = "MY OBLAST"
        Me.LblMyOblast.Visible = False
        '
        ' TxtMyOblast
        '
        Me.TxtMyOblast.CharacterCasing = CharacterCasing.Upper
        Me.TxtMyOblast.Location = New Point(296, 21)
        Me.TxtMyOblast.MaxLength = 2
        Me.TxtMyOblast.Name = "TxtMyOblast"
        Me.TxtMyOblast.Size = New Size(64, 23)
        Me.TxtMyOblast.TabIndex = 7
        Me.TxtMyOblast.TabStop = False
        Me.TxtMyOblast.Visible = False
        '
        ' LblMyDok
        '
        Me.LblMyDok.AutoSize = True
        Me.LblMyDok.Location = New Point(296, 4)
        Me.LblMyDok.Name = "LblMyDok"
        Me.LblMyDok.Size = New Size(48, 15)
        Me.LblMyDok.TabIndex = 6
        Me.LblMyDok.Text = "MY DOK"
        Me.LblMyDok.Visible = False
        '
        ' TxtMyDok
        '
        Me.TxtMyDok.CharacterCasing = CharacterCasing.Upper
        Me.TxtMyDok.Location = New Point(296, 21)
        Me.TxtMyDok.MaxLength = 8
        Me.TxtMyDok.Name = "TxtMyDok"
        Me.TxtMyDok.Size = New Size(80, 23)
        Me.TxtMyDok.TabIndex = 7
        Me.TxtMyDok.TabStop = False
        Me.TxtMyDok.Visible = False
        '
        ' ChkPrefill
        '
        Me.ChkPrefill.AutoSize = True
        Me.ChkPrefill.Checked = True
        Me.ChkPrefill.Location = New Point(816, 23)
        Me.ChkPrefill.Name = "ChkPrefill"
        Me.ChkPrefill.Size = New Size(75, 19)
        Me.ChkPrefill.TabIndex = 26
        Me.ChkPrefill.TabStop = False
        Me.ChkPrefill.Text = "PREFILL"
        '
        ' BtnEsm
        '
        Me.BtnEsm.CapText = "Ctrl+M"
        Me.BtnEsm.Location = New Point(508, 18)
        Me.BtnEsm.Name = "BtnEsm"
        Me.BtnEsm.Outlined = True
        Me.BtnEsm.Size = New Size(72, 42)
        Me.BtnEsm.TabIndex = 6
        Me.BtnEsm.TabStop = False
        Me.BtnEsm.Text = "ESM"
        '
        ' LblWpm
        '
        Me.LblWpm.AutoSize = True
        Me.LblWpm.Location = New Point(592, 8)
        Me.LblWpm.Name = "LblWpm"
        Me.LblWpm.Size = New Size(36, 15)
        Me.LblWpm.TabIndex = 7
        Me.LblWpm.Text = "WPM"
        '
        ' SegWpm
        '
        Me.SegWpm.DisplayText = "25"
        Me.SegWpm.Location = New Point(592, 24)
        Me.SegWpm.Name = "SegWpm"
        Me.SegWpm.Size = New Size(74, 44)
        Me.SegWpm.TabIndex = 8
        Me.SegWpm.TabStop = False
        '
        ' BtnWpmDown
        '
        Me.BtnWpmDown.Location = New Point(670, 47)
        Me.BtnWpmDown.Name = "BtnWpmDown"
        Me.BtnWpmDown.Size = New Size(30, 21)
        Me.BtnWpmDown.TabIndex = 9
        Me.BtnWpmDown.TabStop = False
        Me.BtnWpmDown.Text = "-"
        '
        ' BtnWpmUp
        '
        Me.BtnWpmUp.Location = New Point(670, 24)
        Me.BtnWpmUp.Name = "BtnWpmUp"
        Me.BtnWpmUp.Size = New Size(30, 21)
        Me.BtnWpmUp.TabIndex = 10
        Me.BtnWpmUp.TabStop = False
        Me.BtnWpmUp.Text = "+"
        '
        ' LblSerial
        '
        Me.LblSerial.AutoSize = True
        Me.LblSerial.Location = New Point(712, 8)
        Me.LblSerial.Name = "LblSerial"
        Me.LblSerial.Size = New Size(24, 15)
        Me.LblSerial.TabIndex = 11
        Me.LblSerial.Text = "NR"
        '
        ' SegSerial
        '
        Me.SegSerial.DisplayText = "001"
        Me.SegSerial.Location = New Point(712, 24)
        Me.SegSerial.Name = "SegSerial"
        Me.SegSerial.Size = New Size(70, 44)
        Me.SegSerial.TabIndex = 12
        Me.SegSerial.TabStop = False
        '
        ' LblScore
        '
        Me.LblScore.AutoSize = True
        Me.LblScore.Location = New Point(794, 8)
        Me.LblScore.Name = "LblScore"
        Me.LblScore.Size = New Size(42, 15)
        Me.LblScore.TabIndex = 13
        Me.LblScore.Text = "SCORE"
        '
        ' SegScore
        '
        Me.SegScore.DisplayText = "0"
        Me.SegScore.Location = New Point(794, 24)
        Me.SegScore.Name = "SegScore"
        Me.SegScore.Size = New Size(104, 44)
        Me.SegScore.TabIndex = 14
        Me.SegScore.TabStop = False
        '
        ' LblClock
        '
        Me.LblClock.AutoSize = True
        Me.LblClock.Location = New Point(910, 8)
        Me.LblClock.Name = "LblClock"
        Me.LblClock.Size = New Size(32, 15)
        Me.LblClock.TabIndex = 15
        Me.LblClock.Text = "TIME"
        '
        ' SegClock
        '
        Me.SegClock.DisplayText = "0.00"
        Me.SegClock.Location = New Point(910, 24)
        Me.SegClock.Name = "SegClock"
        Me.SegClock.Size = New Size(100, 44)
        Me.SegClock.TabIndex = 16
        Me.SegClock.TabStop = False
        '
        ' BtnMacros
        '
        Me.BtnMacros.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Me.BtnMacros.CapText = ""
        Me.BtnMacros.Location = New Point(1018, KnobRitStepHz)
        Me.BtnMacros.Name = "BtnMacros"
        Me.BtnMacros.Outlined = True
        Me.BtnMacros.Size = New Size(80, 44)
        Me.BtnMacros.TabIndex = 17
        Me.BtnMacros.TabStop = False
        Me.BtnMacros.Text = "MACROS"
        '
        ' BtnStartStop
        '
        Me.BtnStartStop.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Me.BtnStartStop.CapText = ""
        Me.BtnStartStop.Location = New Point(1106, 18)
        Me.BtnStartStop.Name = "BtnStartStop"
        Me.BtnStartStop.Size = New Size(122, 48)
        Me.BtnStartStop.TabIndex = 18
        Me.BtnStartStop.TabStop = False
        Me.BtnStartStop.Text = "START"
        '
        ' PanelStation
        '
        Me.PanelStation.Controls.Add(Me.LblBand)
        Me.PanelStation.Controls.Add(Me.CmbBand)
        Me.PanelStation.Controls.Add(Me.ChkQrn)
        Me.PanelStation.Controls.Add(Me.ChkQrm)
        Me.PanelStation.Controls.Add(Me.ChkQsb)
        Me.PanelStation.Controls.Add(Me.ChkFlutter)
        Me.PanelStation.Controls.Add(Me.ChkLids)
        Me.PanelStation.Controls.Add(Me.ChkNoise)
        Me.PanelStation.Controls.Add(Me.LblActivity)
        Me.PanelStation.Controls.Add(Me.NudActivity)
        Me.PanelStation.Controls.Add(Me.LblCrowd)
        Me.PanelStation.Controls.Add(Me.NudCrowd)
        Me.PanelStation.Controls.Add(Me.LblVoices)
        Me.PanelStation.Controls.Add(Me.NudVoices)
        Me.PanelStation.Controls.Add(Me.LblInput)
        Me.PanelStation.Controls.Add(Me.PnlInput)
        Me.PanelStation.Controls.Add(Me.ChkBoxAudio)
        Me.PanelStation.Controls.Add(Me.ChkAutoLog)
        Me.PanelStation.Controls.Add(Me.LblMyCall)
        Me.PanelStation.Controls.Add(Me.TxtMyCall)
        Me.PanelStation.Controls.Add(Me.LblMyName)
        Me.PanelStation.Controls.Add(Me.TxtMyName)
        Me.PanelStation.Controls.Add(Me.LblMyZone)
        Me.PanelStation.Controls.Add(Me.TxtMyZone)
        Me.PanelStation.Controls.Add(Me.LblMyQth)
        Me.PanelStation.Controls.Add(Me.TxtMyQth)
        Me.PanelStation.Controls.Add(Me.LblMyLoc)
        Me.PanelStation.Controls.Add(Me.TxtMyLoc)
        Me.PanelStation.Controls.Add(Me.LblMyState)
        Me.PanelStation.Controls.Add(Me.TxtMyState)
        Me.PanelStation.Controls.Add(Me.LblMyPower)
        Me.PanelStation.Controls.Add(Me.TxtMyPower)
        Me.PanelStation.Controls.Add(Me.LblMyOblast)
        Me.PanelStation.Controls.Add(Me.TxtMyOblast)
        Me.PanelStation.Controls.Add(Me.LblMyDok)
        Me.PanelStation.Controls.Add(Me.TxtMyDok)
        Me.PanelStation.Controls.Add(Me.LblMyItu)
        Me.PanelStation.Controls.Add(Me.TxtMyItu)
        Me.PanelStation.Controls.Add(Me.LblMyNumber)
        Me.PanelStation.Controls.Add(Me.TxtMyNumber)
        Me.PanelStation.Controls.Add(Me.LblTxDelay)
        Me.PanelStation.Controls.Add(Me.CmbTxDelay)
        Me.PanelStation.Controls.Add(Me.LblAudioOutput)
        Me.PanelStation.Controls.Add(Me.CmbAudioOutput)
        Me.PanelStation.Controls.Add(Me.ChkVfo)
        Me.PanelStation.Controls.Add(Me.ChkBands)
        Me.PanelStation.Controls.Add(Me.ChkWaterfall)
        Me.PanelStation.Controls.Add(Me.ChkSpots)
        Me.PanelStation.Controls.Add(Me.ChkPartial)
        Me.PanelStation.Controls.Add(Me.ChkCluster)
        Me.PanelStation.Controls.Add(Me.LblCondx)
        Me.PanelStation.Controls.Add(Me.CmbCondx)
        Me.PanelStation.Controls.Add(Me.LblBandLoc)
        Me.PanelStation.Controls.Add(Me.TxtBandLoc)
        Me.PanelStation.Controls.Add(Me.LblUtc)
        Me.PanelStation.Controls.Add(Me.LblUtcValue)
        Me.PanelStation.Controls.Add(Me.LblVolume)
        Me.PanelStation.Controls.Add(Me.NudVolume)
        Me.PanelStation.Controls.Add(Me.LblPitch)
        Me.PanelStation.Controls.Add(Me.NudPitch)
        Me.PanelStation.Controls.Add(Me.LblSidetoneVolume)
        Me.PanelStation.Controls.Add(Me.NudSidetoneVolume)
        Me.PanelStation.Controls.Add(Me.ChkStraightKey)
        Me.PanelStation.Controls.Add(Me.ChkN1MMBridge)
        Me.PanelStation.Controls.Add(Me.ChkLogger)
        Me.PanelStation.Controls.Add(Me.ChkPrefill)
        Me.PanelStation.Dock = DockStyle.Top
        Me.PanelStation.Visible = False
        Me.PanelStation.Location = New Point(0, 78)
        Me.PanelStation.Name = "PanelStation"
        Me.PanelStation.Size = New Size(1240, 150)
        Me.PanelStation.TabIndex = 1
        '
        ' LblMyCall
        '
        Me.LblMyCall.AutoSize = True
        Me.LblMyCall.Location = New Point(12, 4)
        Me.LblMyCall.Name = "LblMyCall"
        Me.LblMyCall.Size = New Size(52, 15)
        Me.LblMyCall.TabIndex = 0
        Me.LblMyCall.Text = "MY CALL"
        '
        ' TxtMyCall
        '
        Me.TxtMyCall.Location = New Point(12, 21)
        Me.TxtMyCall.Name = "TxtMyCall"
        Me.TxtMyCall.Size = New Size(130, 23)
        Me.TxtMyCall.TabIndex = 1
        Me.TxtMyCall.TabStop = False
        '
        ' LblMyName
        '
        Me.LblMyName.AutoSize = True
        Me.LblMyName.Location = New Point(154, 4)
        Me.LblMyName.Name = "LblMyName"
        Me.LblMyName.Size = New Size(VfoRepeatIntervalMs, 15)
        Me.LblMyName.TabIndex = 2
        Me.LblMyName.Text = "MY NAME"
        '
        ' TxtMyName
        '
        Me.TxtMyName.Location = New Point(154, 21)
        Me.TxtMyName.Name = "TxtMyName"
        Me.TxtMyName.Size = New Size(130, 23)
        Me.TxtMyName.TabIndex = 3
        Me.TxtMyName.TabStop = False
        '
        ' LblMyZone
        '
        Me.LblMyZone.AutoSize = True
        Me.LblMyZone.Location = New Point(296, 4)
        Me.LblMyZone.Name = "LblMyZone"
        Me.LblMyZone.Size = New Size(58, 15)
        Me.LblMyZone.TabIndex = 4
        Me.LblMyZone.Text = "MY ZONE"
        '
        ' TxtMyZone
        '
        Me.TxtMyZone.Location = New Point(296, 21)
        Me.TxtMyZone.Name = "TxtMyZone"
        Me.TxtMyZone.Size = New Size(BwStepHz, 23)
        Me.TxtMyZone.TabIndex = 5
        Me.TxtMyZone.TabStop = False
        '
        ' LblMyItu
        '
        Me.LblMyItu.AutoSize = True
        Me.LblMyItu.Location = New Point(356, 4)
        Me.LblMyItu.Name = "LblMyItu"
        Me.LblMyItu.Size = New Size(BwStepHz, 15)
        Me.LblMyItu.TabIndex = 6
        Me.LblMyItu.Text = "MY ITU"
        '
        ' TxtMyItu
        '
        Me.TxtMyItu.Location = New Point(356, 21)
        Me.TxtMyItu.Name = "TxtMyItu"
        Me.TxtMyItu.Size = New Size(BwStepHz, 23)
        Me.TxtMyItu.TabIndex = 7
        Me.TxtMyItu.TabStop = False
        '
        ' LblMyNumber
        '
        Me.LblMyNumber.AutoSize = True
        Me.LblMyNumber.Location = New Point(416, 4)
        Me.LblMyNumber.Name = "LblMyNumber"
        Me.LblMyNumber.Size = New Size(VfoRepeatIntervalMs, 15)
        Me.LblMyNumber.TabIndex = 8
        Me.LblMyNumber.Text = "MY NR"
        '
        ' TxtMyNumber
        '
        Me.TxtMyNumber.Location = New Point(416, 21)
        Me.TxtMyNumber.Name = "TxtMyNumber"
        Me.TxtMyNumber.Size = New Size(80, 23)
        Me.TxtMyNumber.TabIndex = 9
        Me.TxtMyNumber.TabStop = False
        '
        ' LblActivity
        '
        Me.LblActivity.AutoSize = True
        Me.LblActivity.Location = New Point(12, 54)
        Me.LblActivity.Name = "LblActivity"
        Me.LblActivity.Size = New Size(54, 15)
        Me.LblActivity.TabIndex = 10
        Me.LblActivity.Text = "ACTIVITY"
        '
        ' NudActivity
        '
        Me.NudActivity.Location = New Point(12, 71)
        Me.NudActivity.Maximum = New Decimal(New Integer() {9, 0, 0, 0})
        Me.NudActivity.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NudActivity.Name = "NudActivity"
        Me.NudActivity.Size = New Size(48, 23)
        Me.NudActivity.TabIndex = 11
        Me.NudActivity.TabStop = False
        Me.NudActivity.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        ' LblCrowd
        '
        Me.LblCrowd.AutoSize = True
        Me.LblCrowd.Location = New Point(72, 54)
        Me.LblCrowd.Name = "LblCrowd"
        Me.LblCrowd.Size = New Size(46, 15)
        Me.LblCrowd.TabIndex = 11
        Me.LblCrowd.Text = "CROWD"
        Me.LblCrowd.Visible = False
        '
        ' NudCrowd
        '
        Me.NudCrowd.Location = New Point(72, 71)
        Me.NudCrowd.Maximum = New Decimal(New Integer() {9, 0, 0, 0})
        Me.NudCrowd.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NudCrowd.Name = "NudCrowd"
        Me.NudCrowd.Size = New Size(48, 23)
        Me.NudCrowd.TabIndex = 11
        Me.NudCrowd.TabStop = False
        Me.NudCrowd.Value = New Decimal(New Integer() {3, 0, 0, 0})
        Me.NudCrowd.Visible = False
        '
        ' LblVoices
        '
        Me.LblVoices.AutoSize = True
        Me.LblVoices.Location = New Point(132, 54)
        Me.LblVoices.Name = "LblVoices"
        Me.LblVoices.Size = New Size(VfoRepeatIntervalMs, 15)
        Me.LblVoices.TabIndex = 12
        Me.LblVoices.Text = "STATIONS"
        '
        ' NudVoices
        '
        Me.NudVoices.Location = New Point(132, 71)
        Me.NudVoices.Maximum = New Decimal(New Integer() {6, 0, 0, 0})
        Me.NudVoices.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NudVoices.Name = "NudVoices"
        Me.NudVoices.Size = New Size(48, 23)
        Me.NudVoices.TabIndex = 13
        Me.NudVoices.TabStop = False
        Me.NudVoices.Value = New Decimal(New Integer() {4, 0, 0, 0})
        '
        ' LblInput
        '
        Me.LblInput.AutoSize = True
        Me.LblInput.Location = New Point(292, 54)
        Me.LblInput.Name = "LblInput"
        Me.LblInput.Size = New Size(38, 15)
        Me.LblInput.TabIndex = 22
        Me.LblInput.Text = "INPUT"
        Me.LblInput.Visible = False
        '
        ' PnlInput
        '
        Me.PnlInput.Controls.Add(Me.BtnInputPaddle)
        Me.PnlInput.Controls.Add(Me.BtnInputKeyboard)
        Me.PnlInput.Location = New Point(292, 67)
        Me.PnlInput.Name = "PnlInput"
        Me.PnlInput.Size = New Size(188, 32)
        Me.PnlInput.TabIndex = 23
        Me.PnlInput.Visible = False
        '
        ' BtnInputPaddle
        '
        Me.BtnInputPaddle.Font = New Font("Consolas", 9F, FontStyle.Bold)
        Me.BtnInputPaddle.Location = New Point(0, 1)
        Me.BtnInputPaddle.Name = "BtnInputPaddle"
        Me.BtnInputPaddle.Size = New Size(88, 30)
        Me.BtnInputPaddle.TabIndex = 0
        Me.BtnInputPaddle.TabStop = False
        Me.BtnInputPaddle.Text = "PADDLE"
        Me.BtnInputPaddle.UseVisualStyleBackColor = False
        '
        ' BtnInputKeyboard
        '
        Me.BtnInputKeyboard.Font = New Font("Consolas", 9F, FontStyle.Bold)
        Me.BtnInputKeyboard.Location = New Point(94, 1)
        Me.BtnInputKeyboard.Name = "BtnInputKeyboard"
        Me.BtnInputKeyboard.Size = New Size(94, 30)
        Me.BtnInputKeyboard.TabIndex = 1
        Me.BtnInputKeyboard.TabStop = False
        Me.BtnInputKeyboard.Text = "KEYBOARD"
        Me.BtnInputKeyboard.UseVisualStyleBackColor = False
        '
        ' LblRit
        '
        Me.LblRit.AutoSize = True
        Me.LblRit.Location = New Point(935, 6)
        Me.LblRit.Name = "LblRit"
        Me.LblRit.Size = New Size(24, 15)
        Me.LblRit.TabIndex = 14
        Me.LblRit.Text = "RIT"
        '
        ' SegRit
        '
        Me.SegRit.DigitPadding = 5
        Me.SegRit.DisplayText = "0"
        Me.SegRit.Location = New Point(935, 24)
        Me.SegRit.Name = "SegRit"
        Me.SegRit.Size = New Size(78, 23)
        Me.SegRit.TabIndex = 15
        Me.SegRit.TabStop = False
        '
        ' BtnRitUp
        '
        Me.BtnRitUp.Location = New Point(1047, 24)
        Me.BtnRitUp.Name = "BtnRitUp"
        Me.BtnRitUp.Size = New Size(26, 23)
        Me.BtnRitUp.TabIndex = 16
        Me.BtnRitUp.TabStop = False
        Me.BtnRitUp.Text = "+"
        '
        ' BtnRitDown
        '
        Me.BtnRitDown.Location = New Point(1017, 24)
        Me.BtnRitDown.Name = "BtnRitDown"
        Me.BtnRitDown.Size = New Size(26, 23)
        Me.BtnRitDown.TabIndex = 17
        Me.BtnRitDown.TabStop = False
        Me.BtnRitDown.Text = "-"
        '
        ' LblBw
        '
        Me.LblBw.AutoSize = True
        Me.LblBw.Location = New Point(1089, 6)
        Me.LblBw.Name = "LblBw"
        Me.LblBw.Size = New Size(23, 15)
        Me.LblBw.TabIndex = 18
        Me.LblBw.Text = "BW"
        '
        ' SegBw
        '
        Me.SegBw.DigitPadding = 5
        Me.SegBw.DisplayText = "500"
        Me.SegBw.Location = New Point(1089, 24)
        Me.SegBw.Name = "SegBw"
        Me.SegBw.Size = New Size(78, 23)
        Me.SegBw.TabIndex = 19
        Me.SegBw.TabStop = False
        '
        ' BtnBwUp
        '
        Me.BtnBwUp.Location = New Point(1201, 24)
        Me.BtnBwUp.Name = "BtnBwUp"
        Me.BtnBwUp.Size = New Size(26, 23)
        Me.BtnBwUp.TabIndex = KnobRitStepHz
        Me.BtnBwUp.TabStop = False
        Me.BtnBwUp.Text = "+"
        '
        ' BtnBwDown
        '
        Me.BtnBwDown.Location = New Point(1171, 24)
        Me.BtnBwDown.Name = "BtnBwDown"
        Me.BtnBwDown.Size = New Size(26, 23)
        Me.BtnBwDown.TabIndex = 21
        Me.BtnBwDown.TabStop = False
        Me.BtnBwDown.Text = "-"
        '
        ' ChkQrn
        '
        Me.ChkQrn.AutoSize = True
        Me.ChkQrn.Location = New Point(360, 74)
        Me.ChkQrn.Name = "ChkQrn"
        Me.ChkQrn.Size = New Size(52, 19)
        Me.ChkQrn.TabIndex = 14
        Me.ChkQrn.TabStop = False
        Me.ChkQrn.Text = "QRN"
        Me.ChkQrn.ThirdStateIsHeavy = True
        '
        ' ChkQrm
        '
        Me.ChkQrm.AutoSize = True
        Me.ChkQrm.Location = New Point(420, 74)
        Me.ChkQrm.Name = "ChkQrm"
        Me.ChkQrm.Size = New Size(54, 19)
        Me.ChkQrm.TabIndex = 15
        Me.ChkQrm.TabStop = False
        Me.ChkQrm.Text = "QRM"
        Me.ChkQrm.ThirdStateIsHeavy = True
        '
        ' ChkQsb
        '
        Me.ChkQsb.AutoSize = True
        Me.ChkQsb.Location = New Point(484, 74)
        Me.ChkQsb.Name = "ChkQsb"
        Me.ChkQsb.Size = New Size(BwStepHz, 19)
        Me.ChkQsb.TabIndex = 16
        Me.ChkQsb.TabStop = False
        Me.ChkQsb.Text = "QSB"
        Me.ChkQsb.ThirdStateIsHeavy = True
        '
        ' ChkFlutter
        '
        Me.ChkFlutter.AutoSize = True
        Me.ChkFlutter.Location = New Point(544, 74)
        Me.ChkFlutter.Name = "ChkFlutter"
        Me.ChkFlutter.Size = New Size(74, 19)
        Me.ChkFlutter.TabIndex = 17
        Me.ChkFlutter.TabStop = False
        Me.ChkFlutter.Text = "FLUTTER"
        Me.ChkFlutter.ThirdStateIsHeavy = True
        '
        ' ChkLids
        '
        Me.ChkLids.AutoSize = True
        Me.ChkLids.Location = New Point(626, 74)
        Me.ChkLids.Name = "ChkLids"
        Me.ChkLids.Size = New Size(BwStepHz, 19)
        Me.ChkLids.TabIndex = 18
        Me.ChkLids.TabStop = False
        Me.ChkLids.Text = "LIDS"
        Me.ChkLids.ThirdStateIsHeavy = True
        '
        ' LblPitch
        '
        Me.LblPitch.AutoSize = True
        Me.LblPitch.Location = New Point(652, 4)
        Me.LblPitch.Name = "LblPitch"
        Me.LblPitch.Size = New Size(37, 15)
        Me.LblPitch.TabIndex = VfoRepeatIntervalMs
        Me.LblPitch.Text = "PITCH"
        '
        ' NudPitch
        '
        Me.NudPitch.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        Me.NudPitch.Location = New Point(652, 21)
        Me.NudPitch.Maximum = New Decimal(New Integer() {PitchMaxHz, 0, 0, 0})
        Me.NudPitch.Minimum = New Decimal(New Integer() {PitchMinHz, 0, 0, 0})
        Me.NudPitch.Name = "NudPitch"
        Me.NudPitch.Size = New Size(VfoRepeatIntervalMs, 23)
        Me.NudPitch.TabIndex = 61
        Me.NudPitch.TabStop = False
        Me.NudPitch.Value = New Decimal(New Integer() {KeyboardBackWindowMs, 0, 0, 0})
        '
        ' LblVolume
        '
        Me.LblVolume.AutoSize = True
        Me.LblVolume.Location = New Point(520, 4)
        Me.LblVolume.Name = "LblVolume"
        Me.LblVolume.Size = New Size(30, 15)
        Me.LblVolume.TabIndex = 19
        Me.LblVolume.Text = "VOL"
        '
        ' NudVolume
        '
        Me.NudVolume.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.NudVolume.Location = New Point(520, 21)
        Me.NudVolume.Name = "NudVolume"
        Me.NudVolume.Size = New Size(56, 23)
        Me.NudVolume.TabIndex = KnobRitStepHz
        Me.NudVolume.TabStop = False
        Me.NudVolume.Value = New Decimal(New Integer() {80, 0, 0, 0})
        '
        ' LblSidetoneVolume
        '
        Me.LblSidetoneVolume.AutoSize = True
        Me.LblSidetoneVolume.Location = New Point(584, 4)
        Me.LblSidetoneVolume.Name = "LblSidetoneVolume"
        Me.LblSidetoneVolume.Size = New Size(29, 15)
        Me.LblSidetoneVolume.TabIndex = 21
        Me.LblSidetoneVolume.Text = "SIDE"
        '
        ' NudSidetoneVolume
        '
        Me.NudSidetoneVolume.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.NudSidetoneVolume.Location = New Point(584, 21)
        Me.NudSidetoneVolume.Name = "NudSidetoneVolume"
        Me.NudSidetoneVolume.Size = New Size(56, 23)
        Me.NudSidetoneVolume.TabIndex = 22
        Me.NudSidetoneVolume.TabStop = False
        Me.NudSidetoneVolume.Value = New Decimal(New Integer() {80, 0, 0, 0})
        '
        ' ChkStraightKey
        '
        Me.ChkStraightKey.AutoSize = True
        Me.ChkStraightKey.Location = New Point(1024, 23)
        Me.ChkStraightKey.Name = "ChkStraightKey"
        Me.ChkStraightKey.Size = New Size(110, 19)
        Me.ChkStraightKey.TabIndex = 23
        Me.ChkStraightKey.TabStop = False
        Me.ChkStraightKey.Text = "STRAIGHT KEY"
        '
        ' ChkBoxAudio
        '
        Me.ChkBoxAudio.AutoSize = True
        Me.ChkBoxAudio.Location = New Point(904, 74)
        Me.ChkBoxAudio.Name = "ChkBoxAudio"
        Me.ChkBoxAudio.Size = New Size(100, 19)
        Me.ChkBoxAudio.TabIndex = 24
        Me.ChkBoxAudio.TabStop = False
        Me.ChkBoxAudio.Text = "BOX AUDIO"
        Me.ChkBoxAudio.Visible = False
        '
        ' ChkAutoLog
        '
        Me.ChkAutoLog.AutoSize = True
        Me.ChkAutoLog.Location = New Point(816, 47)
        Me.ChkAutoLog.Name = "ChkAutoLog"
        Me.ChkAutoLog.Size = New Size(95, 19)
        Me.ChkAutoLog.TabIndex = 25
        Me.ChkAutoLog.TabStop = False
        Me.ChkAutoLog.Text = "PADDLE LOGGING"
        '
        ' LblTxDelay
        '
        Me.LblTxDelay.AutoSize = True
        Me.LblTxDelay.Location = New Point(720, 4)
        Me.LblTxDelay.Name = "LblTxDelay"
        Me.LblTxDelay.Size = New Size(58, 15)
        Me.LblTxDelay.TabIndex = 26
        Me.LblTxDelay.Text = "TX DELAY"
        '
        ' CmbTxDelay
        '
        Me.CmbTxDelay.DropDownStyle = ComboBoxStyle.DropDownList
        Me.CmbTxDelay.Location = New Point(720, 21)
        Me.CmbTxDelay.Name = "CmbTxDelay"
        Me.CmbTxDelay.Size = New Size(74, 23)
        Me.CmbTxDelay.TabIndex = 27
        Me.CmbTxDelay.TabStop = False
        '
        ' LblAudioOutput
        '
        Me.LblAudioOutput.AutoSize = True
        Me.LblAudioOutput.Location = New Point(520, 54)
        Me.LblAudioOutput.Name = "LblAudioOutput"
        Me.LblAudioOutput.Size = New Size(88, 15)
        Me.LblAudioOutput.TabIndex = 62
        Me.LblAudioOutput.Text = "AUDIO OUTPUT"
        '
        ' CmbAudioOutput
        '
        Me.CmbAudioOutput.DropDownStyle = ComboBoxStyle.DropDownList
        Me.CmbAudioOutput.DropDownWidth = 320
        Me.CmbAudioOutput.Location = New Point(520, 71)
        Me.CmbAudioOutput.Name = "CmbAudioOutput"
        Me.CmbAudioOutput.Size = New Size(192, 23)
        Me.CmbAudioOutput.TabIndex = 63
        Me.CmbAudioOutput.TabStop = False
        '
        ' ChkNoise
        '
        Me.ChkNoise.AutoSize = True
        Me.ChkNoise.Location = New Point(292, 74)
        Me.ChkNoise.Name = "ChkNoise"
        Me.ChkNoise.Size = New Size(VfoRepeatIntervalMs, 19)
        Me.ChkNoise.TabIndex = 25
        Me.ChkNoise.TabStop = False
        Me.ChkNoise.Text = "NOISE"
        Me.ChkNoise.ThirdStateIsHeavy = True
        '
        ' ChkN1MMBridge
        '
        Me.ChkN1MMBridge.AutoSize = True
        Me.ChkN1MMBridge.Location = New Point(906, 23)
        Me.ChkN1MMBridge.Name = "ChkN1MMBridge"
        Me.ChkN1MMBridge.Size = New Size(100, 19)
        Me.ChkN1MMBridge.TabIndex = 40
        Me.ChkN1MMBridge.TabStop = False
        Me.ChkN1MMBridge.Text = "N1MM+ LINK"
        '
        ' ChkLogger
        '
        Me.ChkLogger.AutoSize = True
        Me.ChkLogger.Location = New Point(1150, 23)
        Me.ChkLogger.Name = "ChkLogger"
        Me.ChkLogger.Size = New Size(72, 19)
        Me.ChkLogger.TabIndex = 41
        Me.ChkLogger.TabStop = False
        Me.ChkLogger.Text = "LOGGER"
        Me.ChkLogger.Visible = False
        '
        ' PanelEntry
        '
        Me.PanelEntry.Controls.Add(Me.PnlOpMode)
        Me.PanelEntry.Controls.Add(Me.LblRit)
        Me.PanelEntry.Controls.Add(Me.SegRit)
        Me.PanelEntry.Controls.Add(Me.BtnRitUp)
        Me.PanelEntry.Controls.Add(Me.BtnRitDown)
        Me.PanelEntry.Controls.Add(Me.LblBw)
        Me.PanelEntry.Controls.Add(Me.SegBw)
        Me.PanelEntry.Controls.Add(Me.BtnBwUp)
        Me.PanelEntry.Controls.Add(Me.BtnBwDown)
        Me.PanelEntry.Controls.Add(Me.LblCall)
        Me.PanelEntry.Controls.Add(Me.TxtCall)
        Me.PanelEntry.Controls.Add(Me.LblRstS)
        Me.PanelEntry.Controls.Add(Me.TxtRstS)
        Me.PanelEntry.Controls.Add(Me.LblRstR)
        Me.PanelEntry.Controls.Add(Me.TxtRstR)
        Me.PanelEntry.Controls.Add(Me.LblName)
        Me.PanelEntry.Controls.Add(Me.TxtName)
        Me.PanelEntry.Controls.Add(Me.LblQth)
        Me.PanelEntry.Controls.Add(Me.TxtQth)
        Me.PanelEntry.Controls.Add(Me.LblComment)
        Me.PanelEntry.Controls.Add(Me.TxtComment)
        Me.PanelEntry.Dock = DockStyle.Top
        Me.PanelEntry.Location = New Point(0, 130)
        Me.PanelEntry.Name = "PanelEntry"
        Me.PanelEntry.Size = New Size(1240, 78)
        Me.PanelEntry.TabIndex = 2
        '
        ' LblCall
        '
        Me.LblCall.AutoSize = True
        Me.LblCall.Location = New Point(12, 6)
        Me.LblCall.Name = "LblCall"
        Me.LblCall.Size = New Size(32, 15)
        Me.LblCall.TabIndex = 0
        Me.LblCall.Text = "CALL"
        '
        ' TxtCall
        '
        Me.TxtCall.Location = New Point(12, 24)
        Me.TxtCall.Name = "TxtCall"
        Me.TxtCall.Size = New Size(180, 23)
        Me.TxtCall.TabIndex = 0
        '
        ' LblRstS
        '
        Me.LblRstS.AutoSize = True
        Me.LblRstS.Location = New Point(202, 6)
        Me.LblRstS.Name = "LblRstS"
        Me.LblRstS.Size = New Size(36, 15)
        Me.LblRstS.TabIndex = 2
        Me.LblRstS.Text = "RST S"
        '
        ' TxtRstS
        '
        Me.TxtRstS.Location = New Point(202, 24)
        Me.TxtRstS.Name = "TxtRstS"
        Me.TxtRstS.Size = New Size(70, 23)
        Me.TxtRstS.TabIndex = 1
        Me.TxtRstS.Text = "599"
        '
        ' LblRstR
        '
        Me.LblRstR.AutoSize = True
        Me.LblRstR.Location = New Point(282, 6)
        Me.LblRstR.Name = "LblRstR"
        Me.LblRstR.Size = New Size(37, 15)
        Me.LblRstR.TabIndex = 4
        Me.LblRstR.Text = "RST R"
        '
        ' TxtRstR
        '
        Me.TxtRstR.Location = New Point(282, 24)
        Me.TxtRstR.Name = "TxtRstR"
        Me.TxtRstR.Size = New Size(70, 23)
        Me.TxtRstR.TabIndex = 2
        Me.TxtRstR.Text = "599"
        '
        ' LblName
        '
        Me.LblName.AutoSize = True
        Me.LblName.Location = New Point(362, 6)
        Me.LblName.Name = "LblName"
        Me.LblName.Size = New Size(42, 15)
        Me.LblName.TabIndex = 6
        Me.LblName.Text = "SERIAL"
        '
        ' TxtName
        '
        Me.TxtName.Location = New Point(362, 24)
        Me.TxtName.Name = "TxtName"
        Me.TxtName.Size = New Size(150, 23)
        Me.TxtName.TabIndex = 3
        '
        ' LblQth
        '
        Me.LblQth.AutoSize = True
        Me.LblQth.Location = New Point(522, 6)
        Me.LblQth.Name = "LblQth"
        Me.LblQth.Size = New Size(30, 15)
        Me.LblQth.TabIndex = 8
        Me.LblQth.Text = "NR"
        '
        ' TxtQth
        '
        Me.TxtQth.Location = New Point(522, 24)
        Me.TxtQth.Name = "TxtQth"
        Me.TxtQth.Size = New Size(180, 23)
        Me.TxtQth.TabIndex = 4
        '
        ' LblComment
        '
        Me.LblComment.AutoSize = True
        Me.LblComment.Location = New Point(712, 6)
        Me.LblComment.Name = "LblComment"
        Me.LblComment.Size = New Size(66, 15)
        Me.LblComment.TabIndex = 10
        Me.LblComment.Text = "COMMENT"
        '
        ' TxtComment
        '
        Me.TxtComment.Location = New Point(712, 24)
        Me.TxtComment.Name = "TxtComment"
        Me.TxtComment.Size = New Size(213, 23)
        Me.TxtComment.TabIndex = 5
        '
        ' PanelFKeys
        '
        Me.PanelFKeys.Controls.Add(Me.BtnF1)
        Me.PanelFKeys.Controls.Add(Me.BtnF2)
        Me.PanelFKeys.Controls.Add(Me.BtnF3)
        Me.PanelFKeys.Controls.Add(Me.BtnF4)
        Me.PanelFKeys.Controls.Add(Me.BtnF5)
        Me.PanelFKeys.Controls.Add(Me.BtnF6)
        Me.PanelFKeys.Controls.Add(Me.BtnF7)
        Me.PanelFKeys.Controls.Add(Me.BtnF8)
        Me.PanelFKeys.Controls.Add(Me.BtnF9)
        Me.PanelFKeys.Controls.Add(Me.BtnF10)
        Me.PanelFKeys.Controls.Add(Me.BtnF11)
        Me.PanelFKeys.Controls.Add(Me.BtnF12)
        Me.PanelFKeys.Dock = DockStyle.Top
        Me.PanelFKeys.Location = New Point(0, 208)
        Me.PanelFKeys.Name = "PanelFKeys"
        Me.PanelFKeys.Padding = New Padding(6, 4, 6, 4)
        Me.PanelFKeys.Size = New Size(1240, 58)
        Me.PanelFKeys.TabIndex = 3
        '
        ' BtnF1
        '
        Me.BtnF1.CapText = "F1"
        Me.BtnF1.Location = New Point(9, 7)
        Me.BtnF1.Name = "BtnF1"
        Me.BtnF1.Size = New Size(96, 44)
        Me.BtnF1.TabIndex = 0
        Me.BtnF1.TabStop = False
        '
        ' BtnF2
        '
        Me.BtnF2.CapText = "F2"
        Me.BtnF2.Location = New Point(111, 7)
        Me.BtnF2.Name = "BtnF2"
        Me.BtnF2.Size = New Size(96, 44)
        Me.BtnF2.TabIndex = 1
        Me.BtnF2.TabStop = False
        '
        ' BtnF3
        '
        Me.BtnF3.CapText = "F3"
        Me.BtnF3.Location = New Point(213, 7)
        Me.BtnF3.Name = "BtnF3"
        Me.BtnF3.Size = New Size(96, 44)
        Me.BtnF3.TabIndex = 2
        Me.BtnF3.TabStop = False
        '
        ' BtnF4
        '
        Me.BtnF4.CapText = "F4"
        Me.BtnF4.Location = New Point(315, 7)
        Me.BtnF4.Name = "BtnF4"
        Me.BtnF4.Size = New Size(96, 44)
        Me.BtnF4.TabIndex = 3
        Me.BtnF4.TabStop = False
        '
        ' BtnF5
        '
        Me.BtnF5.CapText = "F5"
        Me.BtnF5.Location = New Point(417, 7)
        Me.BtnF5.Name = "BtnF5"
        Me.BtnF5.Size = New Size(96, 44)
        Me.BtnF5.TabIndex = 4
        Me.BtnF5.TabStop = False
        '
        ' BtnF6
        '
        Me.BtnF6.CapText = "F6"
        Me.BtnF6.Location = New Point(WM_MBUTTONDOWN, 7)
        Me.BtnF6.Name = "BtnF6"
        Me.BtnF6.Size = New Size(96, 44)
        Me.BtnF6.TabIndex = 5
        Me.BtnF6.TabStop = False
        '
        ' BtnF7
        '
        Me.BtnF7.CapText = "F7"
        Me.BtnF7.Location = New Point(621, 7)
        Me.BtnF7.Name = "BtnF7"
        Me.BtnF7.Size = New Size(96, 44)
        Me.BtnF7.TabIndex = 6
        Me.BtnF7.TabStop = False
        '
        ' BtnF8
        '
        Me.BtnF8.CapText = "F8"
        Me.BtnF8.Location = New Point(723, 7)
        Me.BtnF8.Name = "BtnF8"
        Me.BtnF8.Size = New Size(96, 44)
        Me.BtnF8.TabIndex = 7
        Me.BtnF8.TabStop = False
        '
        ' BtnF9
        '
        Me.BtnF9.CapText = "F9"
        Me.BtnF9.Location = New Point(825, 7)
        Me.BtnF9.Name = "BtnF9"
        Me.BtnF9.Size = New Size(96, 44)
        Me.BtnF9.TabIndex = 8
        Me.BtnF9.TabStop = False
        '
        ' BtnF10
        '
        Me.BtnF10.CapText = "F10"
        Me.BtnF10.Location = New Point(927, 7)
        Me.BtnF10.Name = "BtnF10"
        Me.BtnF10.Size = New Size(96, 44)
        Me.BtnF10.TabIndex = 9
        Me.BtnF10.TabStop = False
        '
        ' BtnF11
        '
        Me.BtnF11.CapText = "F11"
        Me.BtnF11.Location = New Point(1029, 7)
        Me.BtnF11.Name = "BtnF11"
        Me.BtnF11.Size = New Size(96, 44)
        Me.BtnF11.TabIndex = 10
        Me.BtnF11.TabStop = False
        '
        ' BtnF12
        '
        Me.BtnF12.CapText = "F12"
        Me.BtnF12.Location = New Point(1131, 7)
        Me.BtnF12.Name = "BtnF12"
        Me.BtnF12.Size = New Size(96, 44)
        Me.BtnF12.TabIndex = 11
        Me.BtnF12.TabStop = False
        '
        ' PanelKeyboard
        '
        Me.PanelKeyboard.Controls.Add(Me.LblKeyboard)
        Me.PanelKeyboard.Controls.Add(Me.TxtKeyboardSend)
        Me.PanelKeyboard.Controls.Add(Me.BtnKeyboardSend)
        Me.PanelKeyboard.Dock = DockStyle.Top
        Me.PanelKeyboard.Location = New Point(0, 266)
        Me.PanelKeyboard.Name = "PanelKeyboard"
        Me.PanelKeyboard.Size = New Size(1240, 54)
        Me.PanelKeyboard.TabIndex = 4
        '
        ' LblKeyboard
        '
        Me.LblKeyboard.AutoSize = True
        Me.LblKeyboard.Location = New Point(12, 4)
        Me.LblKeyboard.Name = "LblKeyboard"
        Me.LblKeyboard.Size = New Size(150, 15)
        Me.LblKeyboard.TabIndex = 0
        Me.LblKeyboard.Text = "FREE TX — TYPE + ENTER"
        '
        ' TxtKeyboardSend
        '
        Me.TxtKeyboardSend.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.TxtKeyboardSend.Location = New Point(12, 21)
        Me.TxtKeyboardSend.Name = "TxtKeyboardSend"
        Me.TxtKeyboardSend.Size = New Size(1092, 23)
        Me.TxtKeyboardSend.TabIndex = 1
        Me.TxtKeyboardSend.TabStop = False
        '
        ' BtnKeyboardSend
        '
        Me.BtnKeyboardSend.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Me.BtnKeyboardSend.CapText = ""
        Me.BtnKeyboardSend.Location = New Point(1114, 17)
        Me.BtnKeyboardSend.Name = "BtnKeyboardSend"
        Me.BtnKeyboardSend.Size = New Size(114, 30)
        Me.BtnKeyboardSend.TabIndex = 2
        Me.BtnKeyboardSend.TabStop = False
        Me.BtnKeyboardSend.Text = "SEND"
        '
        ' PanelRates
        '
        Me.PanelRates.Controls.Add(Me.LblRateFive)
        Me.PanelRates.Controls.Add(Me.SegRateFive)
        Me.PanelRates.Controls.Add(Me.LblRateShort)
        Me.PanelRates.Controls.Add(Me.LblRateAverage)
        Me.PanelRates.Controls.Add(Me.LblRateQuality)
        Me.PanelRates.Controls.Add(Me.RateChart)
        Me.PanelRates.Dock = DockStyle.Top
        Me.PanelRates.Name = "PanelRates"
        Me.PanelRates.Size = New Size(1240, 88)
        '
        ' LblRateFive
        '
        Me.LblRateFive.Location = New Point(12, 5)
        Me.LblRateFive.Size = New Size(148, 18)
        Me.LblRateFive.Name = "LblRateFive"
        Me.LblRateFive.Text = "RATE / H — LAST 5 MIN"
        '
        ' SegRateFive
        '
        Me.SegRateFive.Location = New Point(12, 25)
        Me.SegRateFive.Size = New Size(138, 51)
        Me.SegRateFive.Name = "SegRateFive"
        Me.SegRateFive.DisplayText = "0"
        Me.SegRateFive.TabStop = False
        '
        ' LblRateShort
        '
        Me.LblRateShort.Location = New Point(168, 8)
        Me.LblRateShort.Size = New Size(350, 23)
        Me.LblRateShort.Name = "LblRateShort"
        Me.LblRateShort.Text = "LAST 1 MIN  0/H"
        '
        ' LblRateAverage
        '
        Me.LblRateAverage.Location = New Point(168, 33)
        Me.LblRateAverage.Size = New Size(350, 23)
        Me.LblRateAverage.Name = "LblRateAverage"
        Me.LblRateAverage.Text = "AVERAGE  0/H  ·  CLEAN  0/H"
        '
        ' LblRateQuality
        '
        Me.LblRateQuality.Location = New Point(168, VfoRepeatIntervalMs)
        Me.LblRateQuality.Size = New Size(360, 19)
        Me.LblRateQuality.Name = "LblRateQuality"
        Me.LblRateQuality.Text = "QSOS 0  ·  CLEAN 0  ·  —"
        '
        ' RateChart
        '
        Me.RateChart.Location = New Point(542, 4)
        Me.RateChart.Size = New Size(686, 80)
        Me.RateChart.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.RateChart.Name = "RateChart"
        '
        ' PanelVfo
        '
        Me.PanelVfo.Controls.Add(Me.KnobVfo)
        Me.PanelVfo.Controls.Add(Me.LblVfo)
        Me.PanelVfo.Controls.Add(Me.SegVfo)
        Me.PanelVfo.Controls.Add(Me.BtnVfoUp)
        Me.PanelVfo.Controls.Add(Me.BtnVfoDown)
        Me.PanelVfo.Controls.Add(Me.BtnVfoStep)
        Me.PanelVfo.Controls.Add(Me.LblVfoTx)
        Me.PanelVfo.Controls.Add(Me.SegVfoTx)
        Me.PanelVfo.Controls.Add(Me.LedSplit)
        Me.PanelVfo.Controls.Add(Me.LedMeterTx)
        Me.PanelVfo.Controls.Add(Me.MeterS)
        Me.PanelVfo.Dock = DockStyle.Top
        Me.PanelVfo.Location = New Point(0, 126)
        Me.PanelVfo.Name = "PanelVfo"
        Me.PanelVfo.Size = New Size(1240, 84)
        Me.PanelVfo.TabIndex = 21
        Me.PanelVfo.Visible = False
        '
        ' PanelBands
        '
        Me.PanelBands.Controls.Add(Me.LblBands)
        Me.PanelBands.Controls.Add(Me.BtnBand160)
        Me.PanelBands.Controls.Add(Me.BtnBand80)
        Me.PanelBands.Controls.Add(Me.BtnBand40)
        Me.PanelBands.Controls.Add(Me.BtnBand30)
        Me.PanelBands.Controls.Add(Me.BtnBand20)
        Me.PanelBands.Controls.Add(Me.BtnBand17)
        Me.PanelBands.Controls.Add(Me.BtnBand15)
        Me.PanelBands.Controls.Add(Me.BtnBand12)
        Me.PanelBands.Controls.Add(Me.BtnBand10)
        Me.PanelBands.Dock = DockStyle.Top
        Me.PanelBands.Location = New Point(0, 210)
        Me.PanelBands.Name = "PanelBands"
        Me.PanelBands.Size = New Size(1240, 40)
        Me.PanelBands.TabIndex = 22
        Me.PanelBands.Visible = False
        '
        ' LblBands
        '
        Me.LblBands.AutoSize = True
        Me.LblBands.Location = New Point(12, 13)
        Me.LblBands.Name = "LblBands"
        Me.LblBands.Size = New Size(34, 15)
        Me.LblBands.TabIndex = 0
        Me.LblBands.Text = "BAND"
        '
        ' LblCondx
        '
        Me.LblCondx.AutoSize = True
        Me.LblCondx.Location = New Point(510, 104)
        Me.LblCondx.Name = "LblCondx"
        Me.LblCondx.Size = New Size(44, 15)
        Me.LblCondx.TabIndex = 10
        Me.LblCondx.Text = "CONDX"
        '
        ' CmbCondx
        '
        Me.CmbCondx.DropDownStyle = ComboBoxStyle.DropDownList
        Me.CmbCondx.Location = New Point(510, 121)
        Me.CmbCondx.Name = "CmbCondx"
        Me.CmbCondx.Size = New Size(66, 23)
        Me.CmbCondx.TabIndex = 11
        Me.CmbCondx.TabStop = False
        '
        ' LblBandLoc
        '
        Me.LblBandLoc.AutoSize = True
        Me.LblBandLoc.Location = New Point(588, 104)
        Me.LblBandLoc.Name = "LblBandLoc"
        Me.LblBandLoc.Size = New Size(28, 15)
        Me.LblBandLoc.TabIndex = 12
        Me.LblBandLoc.Text = "LOC"
        '
        ' TxtBandLoc
        '
        Me.TxtBandLoc.CharacterCasing = CharacterCasing.Upper
        Me.TxtBandLoc.Location = New Point(588, 121)
        Me.TxtBandLoc.MaxLength = 6
        Me.TxtBandLoc.Name = "TxtBandLoc"
        Me.TxtBandLoc.Size = New Size(70, 23)
        Me.TxtBandLoc.TabIndex = 13
        Me.TxtBandLoc.TabStop = False
        '
        ' LblUtc
        '
        Me.LblUtc.AutoSize = True
        Me.LblUtc.Location = New Point(670, 104)
        Me.LblUtc.Name = "LblUtc"
        Me.LblUtc.Size = New Size(28, 15)
        Me.LblUtc.TabIndex = 14
        Me.LblUtc.Text = "UTC"
        '
        ' LblUtcValue
        '
        Me.LblUtcValue.BorderStyle = BorderStyle.FixedSingle
        Me.LblUtcValue.Location = New Point(670, 121)
        Me.LblUtcValue.Name = "LblUtcValue"
        Me.LblUtcValue.Size = New Size(112, 25)
        Me.LblUtcValue.TabIndex = 15
        Me.LblUtcValue.Text = "00:00Z JAN"
        Me.LblUtcValue.TextAlign = ContentAlignment.MiddleCenter
        '
        ' BtnBand160
        '
        Me.BtnBand160.Location = New Point(104, 5)
        Me.BtnBand160.Name = "BtnBand160"
        Me.BtnBand160.Size = New Size(46, 30)
        Me.BtnBand160.TabIndex = 1
        Me.BtnBand160.TabStop = False
        Me.BtnBand160.Text = "160"
        '
        ' BtnBand80
        '
        Me.BtnBand80.Location = New Point(156, 5)
        Me.BtnBand80.Name = "BtnBand80"
        Me.BtnBand80.Size = New Size(46, 30)
        Me.BtnBand80.TabIndex = 2
        Me.BtnBand80.TabStop = False
        Me.BtnBand80.Text = "80"
        '
        ' BtnBand40
        '
        Me.BtnBand40.Location = New Point(208, 5)
        Me.BtnBand40.Name = "BtnBand40"
        Me.BtnBand40.Size = New Size(46, 30)
        Me.BtnBand40.TabIndex = 3
        Me.BtnBand40.TabStop = False
        Me.BtnBand40.Text = "40"
        '
        ' BtnBand30
        '
        Me.BtnBand30.Location = New Point(260, 5)
        Me.BtnBand30.Name = "BtnBand30"
        Me.BtnBand30.Size = New Size(46, 30)
        Me.BtnBand30.TabIndex = 4
        Me.BtnBand30.TabStop = False
        Me.BtnBand30.Text = "30"
        '
        ' BtnBand20
        '
        Me.BtnBand20.Location = New Point(312, 5)
        Me.BtnBand20.Name = "BtnBand20"
        Me.BtnBand20.Size = New Size(46, 30)
        Me.BtnBand20.TabIndex = 5
        Me.BtnBand20.TabStop = False
        Me.BtnBand20.Text = "20"
        '
        ' BtnBand17
        '
        Me.BtnBand17.Location = New Point(364, 5)
        Me.BtnBand17.Name = "BtnBand17"
        Me.BtnBand17.Size = New Size(46, 30)
        Me.BtnBand17.TabIndex = 6
        Me.BtnBand17.TabStop = False
        Me.BtnBand17.Text = "17"
        '
        ' BtnBand15
        '
        Me.BtnBand15.Location = New Point(416, 5)
        Me.BtnBand15.Name = "BtnBand15"
        Me.BtnBand15.Size = New Size(46, 30)
        Me.BtnBand15.TabIndex = 7
        Me.BtnBand15.TabStop = False
        Me.BtnBand15.Text = "15"
        '
        ' BtnBand12
        '
        Me.BtnBand12.Location = New Point(468, 5)
        Me.BtnBand12.Name = "BtnBand12"
        Me.BtnBand12.Size = New Size(46, 30)
        Me.BtnBand12.TabIndex = 8
        Me.BtnBand12.TabStop = False
        Me.BtnBand12.Text = "12"
        '
        ' BtnBand10
        '
        Me.BtnBand10.Location = New Point(520, 5)
        Me.BtnBand10.Name = "BtnBand10"
        Me.BtnBand10.Size = New Size(46, 30)
        Me.BtnBand10.TabIndex = 9
        Me.BtnBand10.TabStop = False
        Me.BtnBand10.Text = "10"
        '
        ' KnobVfo
        '
        Me.KnobVfo.Location = New Point(12, 4)
        Me.KnobVfo.Name = "KnobVfo"
        Me.KnobVfo.DimWhenDisabled = True
        Me.KnobVfo.Size = New Size(76, 76)
        Me.KnobVfo.TabIndex = 0
        Me.KnobVfo.TabStop = False
        '
        ' LblVfo
        '
        Me.LblVfo.AutoSize = True
        Me.LblVfo.Location = New Point(104, 10)
        Me.LblVfo.Name = "LblVfo"
        Me.LblVfo.Size = New Size(28, 15)
        Me.LblVfo.TabIndex = 1
        Me.LblVfo.Text = "VFO"
        '
        ' SegVfo
        '
        Me.SegVfo.DisplayText = "14.025.00"
        Me.SegVfo.Location = New Point(104, 30)
        Me.SegVfo.Name = "SegVfo"
        Me.SegVfo.DimWhenDisabled = True
        Me.SegVfo.Size = New Size(200, 44)
        Me.SegVfo.TabIndex = 2
        Me.SegVfo.TabStop = False
        '
        ' BtnVfoUp
        '
        Me.BtnVfoUp.Caption = "+"
        Me.BtnVfoUp.CaptionFontSize = 14.0F
        Me.BtnVfoUp.Location = New Point(310, 30)
        Me.BtnVfoUp.Name = "BtnVfoUp"
        Me.BtnVfoUp.ShowActiveLed = False
        Me.BtnVfoUp.Size = New Size(26, 21)
        Me.BtnVfoUp.SubCaption = ""
        Me.BtnVfoUp.TabStop = False
        '
        ' BtnVfoDown
        '
        Me.BtnVfoDown.Caption = "-"
        Me.BtnVfoDown.CaptionFontSize = 14.0F
        Me.BtnVfoDown.Location = New Point(310, 53)
        Me.BtnVfoDown.Name = "BtnVfoDown"
        Me.BtnVfoDown.ShowActiveLed = False
        Me.BtnVfoDown.Size = New Size(26, 21)
        Me.BtnVfoDown.SubCaption = ""
        Me.BtnVfoDown.TabStop = False
        '
        ' BtnVfoStep
        '
        Me.BtnVfoStep.Location = New Point(316, 37)
        Me.BtnVfoStep.Name = "BtnVfoStep"
        Me.BtnVfoStep.Size = New Size(92, 30)
        Me.BtnVfoStep.TabIndex = 3
        Me.BtnVfoStep.TabStop = False
        Me.BtnVfoStep.Text = "STEP 50"
        '
        ' PnlOpMode
        '
        Me.PnlOpMode.Controls.Add(Me.BtnOpRun)
        Me.PnlOpMode.Controls.Add(Me.BtnOpSp)
        Me.PnlOpMode.Location = New Point(714, KnobRitStepHz)
        Me.PnlOpMode.Name = "PnlOpMode"
        Me.PnlOpMode.Size = New Size(150, 32)
        Me.PnlOpMode.TabIndex = 5
        '
        ' BtnOpRun
        '
        Me.BtnOpRun.Checked = True
        Me.BtnOpRun.Font = New Font("Consolas", 9F, FontStyle.Bold)
        Me.BtnOpRun.Location = New Point(0, 1)
        Me.BtnOpRun.Name = "BtnOpRun"
        Me.BtnOpRun.Size = New Size(74, 30)
        Me.BtnOpRun.TabIndex = 0
        Me.BtnOpRun.TabStop = False
        Me.BtnOpRun.Text = "RUN"
        Me.BtnOpRun.UseVisualStyleBackColor = False
        '
        ' BtnOpSp
        '
        Me.BtnOpSp.Font = New Font("Consolas", 9F, FontStyle.Bold)
        Me.BtnOpSp.Location = New Point(75, 1)
        Me.BtnOpSp.Name = "BtnOpSp"
        Me.BtnOpSp.Size = New Size(74, 30)
        Me.BtnOpSp.TabIndex = 1
        Me.BtnOpSp.TabStop = False
        Me.BtnOpSp.Text = "S&&P"
        Me.BtnOpSp.UseVisualStyleBackColor = False
        '
        ' LblVfoTx
        '
        Me.LblVfoTx.AutoSize = True
        Me.LblVfoTx.Location = New Point(316, 10)
        Me.LblVfoTx.Name = "LblVfoTx"
        Me.LblVfoTx.Size = New Size(28, 15)
        Me.LblVfoTx.TabIndex = 7
        Me.LblVfoTx.Text = "TX"
        Me.LblVfoTx.Visible = False
        '
        ' SegVfoTx
        '
        Me.SegVfoTx.DisplayText = "14.025.00"
        Me.SegVfoTx.Location = New Point(316, 30)
        Me.SegVfoTx.Name = "SegVfoTx"
        Me.SegVfoTx.Size = New Size(160, 44)
        Me.SegVfoTx.TabIndex = 8
        Me.SegVfoTx.TabStop = False
        Me.SegVfoTx.Visible = False
        '
        ' LedSplit
        '
        Me.LedSplit.ColorKind = ClassTrainerConsoleLed.LedColorKind.Amber
        Me.LedSplit.Location = New Point(352, 8)
        Me.LedSplit.Name = "LedSplit"
        Me.LedSplit.Size = New Size(64, 18)
        Me.LedSplit.TabIndex = 9
        Me.LedSplit.TabStop = False
        Me.LedSplit.Text = "SPLIT"
        '
        ' MeterS
        '
        Me.MeterS.Location = New Point(1040, 2)
        Me.MeterS.Name = "MeterS"
        Me.MeterS.DimWhenDisabled = True
        Me.MeterS.RedZoneStart = TxMeterLevel
        Me.MeterS.Size = New Size(196, 80)
        Me.MeterS.TabIndex = 10
        Me.MeterS.TabStop = False
        Me.MeterS.Title = "SIGNAL"
        '
        ' LedMeterTx
        '
        Me.LedMeterTx.Location = New Point(1213, 11)
        Me.LedMeterTx.Name = "LedMeterTx"
        Me.LedMeterTx.Size = New Size(14, 14)
        Me.LedMeterTx.TabIndex = 11
        Me.LedMeterTx.TabStop = False
        Me.LedMeterTx.Visible = False
        '
        ' LblBand
        '
        Me.LblBand.Location = New Point(194, 54)
        Me.LblBand.Name = "LblBand"
        Me.LblBand.Size = New Size(34, 15)
        Me.LblBand.Text = "FEEL"
        '
        ' CmbBand
        '
        Me.CmbBand.DropDownStyle = ComboBoxStyle.DropDownList
        Me.CmbBand.Location = New Point(194, 71)
        Me.CmbBand.Name = "CmbBand"
        Me.CmbBand.Size = New Size(80, 23)
        Me.CmbBand.TabStop = False
        '
        ' BtnStation
        '
        Me.BtnStation.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Me.BtnStation.CapText = ""
        Me.BtnStation.Location = New Point(12, VfoRepeatIntervalMs)
        Me.BtnStation.Name = "BtnStation"
        Me.BtnStation.Outlined = True
        Me.BtnStation.Size = New Size(100, 24)
        Me.BtnStation.TabStop = False
        Me.BtnStation.Text = "SETTINGS"
        '
        ' PanelConversation
        '
        Me.PanelConversation.Controls.Add(Me.RtbConversation)
        Me.PanelConversation.Controls.Add(Me.PanelShowBar)
        Me.PanelConversation.Dock = DockStyle.Fill
        Me.PanelConversation.Location = New Point(0, 310)
        Me.PanelConversation.Name = "PanelConversation"
        Me.PanelConversation.Padding = New Padding(10)
        Me.PanelConversation.Size = New Size(1240, PitchMinHz)
        Me.PanelConversation.TabIndex = 5
        '
        ' PanelShowBar
        '
        Me.PanelShowBar.Controls.Add(Me.LblShow)
        Me.PanelShowBar.Controls.Add(Me.ChkEye)
        Me.PanelShowBar.Controls.Add(Me.ChkTx)
        Me.PanelShowBar.Controls.Add(Me.ChkMon)
        Me.PanelShowBar.Dock = DockStyle.Top
        Me.PanelShowBar.Location = New Point(10, 10)
        Me.PanelShowBar.Name = "PanelShowBar"
        Me.PanelShowBar.Size = New Size(1220, 26)
        Me.PanelShowBar.TabStop = False
        '
        ' LblShow
        '
        Me.LblShow.Location = New Point(0, 4)
        Me.LblShow.Name = "LblShow"
        Me.LblShow.Size = New Size(46, 18)
        Me.LblShow.Text = "SHOW"
        Me.LblShow.TextAlign = ContentAlignment.MiddleLeft
        '
        ' RtbConversation
        '
        Me.RtbConversation.Dock = DockStyle.Fill
        Me.RtbConversation.Location = New Point(10, 10)
        Me.RtbConversation.Name = "RtbConversation"
        Me.RtbConversation.ReadOnly = True
        Me.RtbConversation.Size = New Size(1220, 324)
        Me.RtbConversation.TabIndex = 0
        Me.RtbConversation.TabStop = False
        Me.RtbConversation.Text = ""
        '
        ' SplitterLog
        '
        Me.SplitterLog.Dock = DockStyle.Top
        Me.SplitterLog.Height = 6
        Me.SplitterLog.Location = New Point(0, 604)
        Me.SplitterLog.MinExtra = 80
        Me.SplitterLog.MinSize = 90
        Me.SplitterLog.Name = "SplitterLog"
        Me.SplitterLog.Size = New Size(1240, 6)
        Me.SplitterLog.TabIndex = 6
        Me.SplitterLog.TabStop = False
        '
        ' PanelLog
        '
        Me.PanelLog.Controls.Add(Me.DgvLog)
        Me.PanelLog.Controls.Add(Me.RtbSessionSummary)
        Me.PanelLog.Controls.Add(Me.PanelLogViews)
        Me.PanelLog.Dock = DockStyle.Top
        Me.PanelLog.Location = New Point(0, 610)
        Me.PanelLog.Name = "PanelLog"
        Me.PanelLog.Padding = New Padding(10, 4, 10, 4)
        Me.PanelLog.Size = New Size(1240, 240)
        Me.PanelLog.TabIndex = 5
        '
        ' PanelLogViews
        '
        Me.PanelLogViews.Controls.Add(Me.BtnLogView)
        Me.PanelLogViews.Controls.Add(Me.BtnSummaryView)
        Me.PanelLogViews.Controls.Add(Me.LnkRunLeaderboard)
        Me.PanelLogViews.Dock = DockStyle.Top
        Me.PanelLogViews.Name = "PanelLogViews"
        Me.PanelLogViews.Size = New Size(1220, 34)
        '
        ' BtnLogView
        '
        Me.BtnLogView.Location = New Point(0, 0)
        Me.BtnLogView.Size = New Size(112, 30)
        Me.BtnLogView.Name = "BtnLogView"
        Me.BtnLogView.Text = "LOGBOOK"
        Me.BtnLogView.GlowActive = True
        '
        ' BtnSummaryView
        '
        Me.BtnSummaryView.Location = New Point(150, 0)
        Me.BtnSummaryView.Size = New Size(174, 30)
        Me.BtnSummaryView.Name = "BtnSummaryView"
        Me.BtnSummaryView.Text = "SESSION SUMMARY"
        Me.BtnSummaryView.Enabled = False
        '
        ' LnkRunLeaderboard
        '
        Me.LnkRunLeaderboard.BackColor = Color.Transparent
        Me.LnkRunLeaderboard.Font = New Font("Segoe UI", 10.0F)
        Me.LnkRunLeaderboard.Location = New Point(306, 0)
        Me.LnkRunLeaderboard.Name = "LnkRunLeaderboard"
        Me.LnkRunLeaderboard.Size = New Size(PitchMinHz, 30)
        Me.LnkRunLeaderboard.TabIndex = 2
        Me.LnkRunLeaderboard.Text = "Show Leaderboard or Publish Score"
        CType(Me.LnkRunLeaderboard, Label).TextAlign = ContentAlignment.MiddleLeft
        Me.LnkRunLeaderboard.Visible = False
        '
        ' RtbSessionSummary
        '
        Me.RtbSessionSummary.Dock = DockStyle.Fill
        Me.RtbSessionSummary.Name = "RtbSessionSummary"
        Me.RtbSessionSummary.ReadOnly = True
        Me.RtbSessionSummary.TabStop = False
        Me.RtbSessionSummary.Visible = False
        '
        ' DgvLog
        '
        Me.DgvLog.AllowUserToAddRows = False
        Me.DgvLog.AllowUserToDeleteRows = False
        Me.DgvLog.Dock = DockStyle.Fill
        Me.DgvLog.Location = New Point(10, 4)
        Me.DgvLog.Name = "DgvLog"
        Me.DgvLog.ReadOnly = False
        Me.DgvLog.RowHeadersVisible = False
        Me.DgvLog.Size = New Size(1220, 170)
        Me.DgvLog.TabIndex = 0
        Me.DgvLog.TabStop = False
        '
        ' PanelPaddleDecode
        '
        Me.PanelPaddleDecode.Controls.Add(Me.TxtPaddleDecode)
        Me.PanelPaddleDecode.Controls.Add(Me.LblPaddleDecode)
        Me.PanelPaddleDecode.Controls.Add(Me.LblPaddleHeard)
        Me.PanelPaddleDecode.Dock = DockStyle.Bottom
        Me.PanelPaddleDecode.Name = "PanelPaddleDecode"
        Me.PanelPaddleDecode.Size = New Size(1240, 32)
        Me.PanelPaddleDecode.TabStop = False
        '
        ' LblPaddleDecode
        '
        Me.LblPaddleDecode.Location = New Point(12, 7)
        Me.LblPaddleDecode.Name = "LblPaddleDecode"
        Me.LblPaddleDecode.Size = New Size(72, KnobRitStepHz)
        Me.LblPaddleDecode.Text = "PADDLE"
        Me.LblPaddleDecode.TextAlign = ContentAlignment.MiddleLeft
        '
        ' TxtPaddleDecode
        '
        Me.TxtPaddleDecode.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.TxtPaddleDecode.AutoSize = False
        Me.TxtPaddleDecode.Location = New Point(88, 4)
        Me.TxtPaddleDecode.Name = "TxtPaddleDecode"
        Me.TxtPaddleDecode.Size = New Size(740, 24)
        Me.TxtPaddleDecode.ReadOnly = True
        Me.TxtPaddleDecode.TabStop = False
        Me.TxtPaddleDecode.AccessibleName = "Decoded paddle CW"
        SetPlaceholderText(Me.TxtPaddleDecode, "Key to see your CW")
        '
        ' LblPaddleHeard
        '
        Me.LblPaddleHeard.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Me.LblPaddleHeard.AutoEllipsis = True
        Me.LblPaddleHeard.Location = New Point(838, 7)
        Me.LblPaddleHeard.Name = "LblPaddleHeard"
        Me.LblPaddleHeard.Size = New Size(390, KnobRitStepHz)
        Me.LblPaddleHeard.Text = ""
        Me.LblPaddleHeard.TextAlign = ContentAlignment.MiddleLeft
        '
        ' PanelStatus
        '
        Me.PanelStatus.Controls.Add(Me.LedTx)
        Me.PanelStatus.Controls.Add(Me.LedRx)
        Me.PanelStatus.Controls.Add(Me.LedEsm)
        Me.PanelStatus.Controls.Add(Me.LedBox)
        Me.PanelStatus.Controls.Add(Me.LblStatus)
        Me.PanelStatus.Dock = DockStyle.Bottom
        Me.PanelStatus.Location = New Point(0, 788)
        Me.PanelStatus.Name = "PanelStatus"
        Me.PanelStatus.Size = New Size(1240, 30)
        Me.PanelStatus.TabIndex = 6
        '
        ' LedTx
        '
        Me.LedTx.ColorKind = ClassTrainerConsoleLed.LedColorKind.Amber
        Me.LedTx.Location = New Point(12, 6)
        Me.LedTx.Name = "LedTx"
        Me.LedTx.Size = New Size(VfoRepeatIntervalMs, 18)
        Me.LedTx.TabIndex = 0
        Me.LedTx.TabStop = False
        Me.LedTx.Text = "TX"
        '
        ' LedRx
        '
        Me.LedRx.ColorKind = ClassTrainerConsoleLed.LedColorKind.Green
        Me.LedRx.Location = New Point(80, 6)
        Me.LedRx.Name = "LedRx"
        Me.LedRx.Size = New Size(VfoRepeatIntervalMs, 18)
        Me.LedRx.TabIndex = 1
        Me.LedRx.TabStop = False
        Me.LedRx.Text = "RX"
        '
        ' LedEsm
        '
        Me.LedEsm.ColorKind = ClassTrainerConsoleLed.LedColorKind.Amber
        Me.LedEsm.Location = New Point(148, 6)
        Me.LedEsm.Name = "LedEsm"
        Me.LedEsm.Size = New Size(70, 18)
        Me.LedEsm.TabIndex = 2
        Me.LedEsm.TabStop = False
        Me.LedEsm.Text = "ESM"
        '
        ' LedBox
        '
        Me.LedBox.ColorKind = ClassTrainerConsoleLed.LedColorKind.Green
        Me.LedBox.Location = New Point(226, 6)
        Me.LedBox.Name = "LedBox"
        Me.LedBox.Size = New Size(70, 18)
        Me.LedBox.TabIndex = 4
        Me.LedBox.TabStop = False
        Me.LedBox.Text = "BOX"
        '
        ' ChkEye
        '
        Me.ChkEye.AutoSize = True
        Me.ChkEye.Location = New Point(48, 3)
        Me.ChkEye.Name = "ChkEye"
        Me.ChkEye.Size = New Size(48, 19)
        Me.ChkEye.TabIndex = 5
        Me.ChkEye.TabStop = False
        Me.ChkEye.Text = "RX"
        '
        ' ChkTx
        '
        Me.ChkTx.AutoSize = True
        Me.ChkTx.Location = New Point(100, 3)
        Me.ChkTx.Name = "ChkTx"
        Me.ChkTx.Size = New Size(44, 19)
        Me.ChkTx.TabIndex = 6
        Me.ChkTx.TabStop = False
        Me.ChkTx.Text = "TX"
        '
        ' ChkMon
        '
        Me.ChkMon.AutoSize = True
        Me.ChkMon.Location = New Point(148, 3)
        Me.ChkMon.Name = "ChkMon"
        Me.ChkMon.Size = New Size(56, 19)
        Me.ChkMon.TabIndex = 7
        Me.ChkMon.TabStop = False
        Me.ChkMon.Text = "NOTES"
        '
        ' ChkWaterfall
        '
        Me.ChkWaterfall.AutoSize = True
        Me.ChkWaterfall.Location = New Point(158, 123)
        Me.ChkWaterfall.Name = "ChkWaterfall"
        Me.ChkWaterfall.Size = New Size(92, 19)
        Me.ChkWaterfall.TabIndex = 9
        Me.ChkWaterfall.TabStop = False
        Me.ChkWaterfall.Text = "WATERFALL"
        Me.ChkWaterfall.Visible = False
        '
        ' ChkSpots
        '
        Me.ChkSpots.AutoSize = True
        Me.ChkSpots.Location = New Point(266, 123)
        Me.ChkSpots.Name = "ChkSpots"
        Me.ChkSpots.Size = New Size(62, 19)
        Me.ChkSpots.TabIndex = 10
        Me.ChkSpots.TabStop = False
        Me.ChkSpots.Text = "SPOTS"
        Me.ChkSpots.Visible = False
        '
        ' ChkPartial
        '
        Me.ChkPartial.AutoSize = True
        Me.ChkPartial.Location = New Point(344, 123)
        Me.ChkPartial.Name = "ChkPartial"
        Me.ChkPartial.Size = New Size(62, 19)
        Me.ChkPartial.TabIndex = 11
        Me.ChkPartial.TabStop = False
        Me.ChkPartial.Text = "CHECK"
        Me.ChkPartial.Visible = False
        '
        ' ChkCluster
        '
        Me.ChkCluster.AutoSize = True
        Me.ChkCluster.Location = New Point(422, 123)
        Me.ChkCluster.Name = "ChkCluster"
        Me.ChkCluster.Size = New Size(72, 19)
        Me.ChkCluster.TabIndex = 12
        Me.ChkCluster.TabStop = False
        Me.ChkCluster.Text = "CLUSTER"
        Me.ChkCluster.Visible = False
        '
        ' ChkVfo
        '
        Me.ChkVfo.AutoSize = True
        Me.ChkVfo.Location = New Point(12, 123)
        Me.ChkVfo.Name = "ChkVfo"
        Me.ChkVfo.Size = New Size(48, 19)
        Me.ChkVfo.TabIndex = 8
        Me.ChkVfo.TabStop = False
        Me.ChkVfo.Text = "VFO"
        '
        ' ChkBands
        '
        Me.ChkBands.AutoSize = True
        Me.ChkBands.Location = New Point(76, 123)
        Me.ChkBands.Name = "ChkBands"
        Me.ChkBands.Size = New Size(62, 19)
        Me.ChkBands.TabIndex = 9
        Me.ChkBands.TabStop = False
        Me.ChkBands.Text = "BANDS"
        Me.ChkBands.Visible = False
        '
        ' LblStatus
        '
        Me.LblStatus.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.LblStatus.Location = New Point(308, 7)
        Me.LblStatus.Name = "LblStatus"
        Me.LblStatus.Size = New Size(920, 17)
        Me.LblStatus.TabIndex = 3
        Me.LblStatus.Text = "READY"
        Me.LblStatus.TextAlign = ContentAlignment.MiddleRight
        '
        ' FormContestArena
        '
        Me.AutoScaleDimensions = New SizeF(7F, 15F)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(1252, 958)
        Me.Controls.Add(Me.PanelConversation)
        Me.Controls.Add(Me.SplitterLog)
        Me.Controls.Add(Me.PanelLog)
        Me.Controls.Add(Me.PanelPaddleDecode)
        Me.Controls.Add(Me.PanelStatus)
        Me.Controls.Add(Me.PanelRates)
        Me.Controls.Add(Me.PanelKeyboard)
        Me.Controls.Add(Me.PanelFKeys)
        Me.Controls.Add(Me.PanelEntry)
        Me.Controls.Add(Me.PanelBands)
        Me.Controls.Add(Me.PanelVfo)
        Me.Controls.Add(Me.PanelStation)
        Me.Controls.Add(Me.PanelHeader)
        Me.FormBorderStyle = FormBorderStyle.None
        Me.BackColor = Color.FromArgb(28, 31, 38)
        Me.DoubleBuffered = True
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimumSize = New Size(1252, 842)
        Me.Name = "FormContestArena"
        Me.Padding = New Padding(6, 46, 6, 6)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "CW DX Arena"
        Me.PanelHeader.ResumeLayout(False)
        Me.PanelHeader.PerformLayout()
        Me.PanelStation.ResumeLayout(False)
        Me.PanelStation.PerformLayout()
        Me.PnlOpMode.ResumeLayout(False)
        Me.PanelVfo.ResumeLayout(False)
        Me.PanelVfo.PerformLayout()
        Me.PanelBands.ResumeLayout(False)
        Me.PanelBands.PerformLayout()
        CType(Me.NudActivity, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NudCrowd, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NudVoices, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NudVolume, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NudPitch, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NudSidetoneVolume, ComponentModel.ISupportInitialize).EndInit()
        Me.PanelEntry.ResumeLayout(False)
        Me.PanelEntry.PerformLayout()
        Me.PanelFKeys.ResumeLayout(False)
        Me.PanelKeyboard.ResumeLayout(False)
        Me.PanelKeyboard.PerformLayout()
        Me.PanelShowBar.ResumeLayout(False)
        Me.PanelConversation.ResumeLayout(False)
        Me.PanelRates.ResumeLayout(False)
        Me.PanelLogViews.ResumeLayout(False)
        Me.PanelLog.ResumeLayout(False)
        CType(Me.DgvLog, ComponentModel.ISupportInitialize).EndInit()
        Me.PanelPaddleDecode.ResumeLayout(False)
        Me.PanelStatus.ResumeLayout(False)
        Me.ResumeLayout(False)
    End Sub

End Class
End Namespace
