Namespace CW1
Partial Class FormMorseGame
    Inherits ClassRemoteControlV2FormBase


    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        SplitMain = New SplitContainer()
        BoxKeyerPanel = New ClassBoxKeyerPanel()
        PnlInputMode = New Panel()
        LblInputMode = New Label()
        InputModeTip = New ToolTip(components)
        PnlLeft = New Panel()
        BtnStartStop = New Button()
        BtnStartLevelMinus = New Button()
        LblStartLevelValue = New Label()
        BtnStartLevelPlus = New Button()
        BtnBurstsMinus = New Button()
        LblBurstsValue = New Label()
        BtnBurstsPlus = New Button()
        BtnResetLevel = New Button()
        TrkVolume = New TrackBar()
        BtnOpenSettings = New Button()
        PnlSettings = New Panel()
        PnlLettersOnly = New Panel()
        ChkLettersOnly = New ClassRemoteControlV2CheckBox()
        BtnSettingsClose = New Button()
        BtnModeShow = New ClassRemoteControlV2SegmentedRadioButton()
        BtnModeListen = New ClassRemoteControlV2SegmentedRadioButton()
        BtnTargetCharacters = New Button()
        BtnTargetGroups = New Button()
        BtnTargetWords = New Button()
        BtnTargetCallsigns = New Button()
        BtnWordFilePrev = New Button()
        LblWordFileValue = New Label()
        BtnWordFileNext = New Button()
        BtnGroupLengthMinus = New Button()
        LblGroupLengthValue = New Label()
        BtnGroupLengthPlus = New Button()
        BtnAudioBox = New Button()
        BtnAudioPc = New Button()
        BtnFreqMinus = New Button()
        LblFreqValue = New Label()
        BtnFreqPlus = New Button()
        BtnWpmMinus = New Button()
        LblWpmValue = New Label()
        BtnWpmPlus = New Button()
        BtnWpmRampMinus = New Button()
        LblWpmRampValue = New Label()
        BtnWpmRampPlus = New Button()
        PnlCanvas = New ClassDoubleBufferedPanel()
        LnkRunLeaderboard = New ClassLeaderboardSummaryLink()
        TimerGame = New Timer(components)
        TimerSpawn = New Timer(components)
        TimerKeying = New Timer(components)
        CType(SplitMain, ComponentModel.ISupportInitialize).BeginInit()
        CType(TrkVolume, ComponentModel.ISupportInitialize).BeginInit()
        SplitMain.Panel1.SuspendLayout()
        SplitMain.Panel2.SuspendLayout()
        SplitMain.SuspendLayout()
        PnlLeft.SuspendLayout()
        PnlSettings.SuspendLayout()
        SuspendLayout()
        ' 
        ' SplitMain
        ' 
        SplitMain.BackColor = Color.FromArgb(CByte(30), CByte(45), CByte(80))
        SplitMain.Dock = DockStyle.Fill
        SplitMain.FixedPanel = FixedPanel.Panel1
        SplitMain.IsSplitterFixed = True
        SplitMain.Location = New Point(3, 24)
        SplitMain.Name = "SplitMain"
        SplitMain.SplitterWidth = 2
        SplitMain.Panel1.Controls.Add(PnlLeft)
        SplitMain.Panel2.Controls.Add(PnlCanvas)
        SplitMain.Panel2.Controls.Add(BoxKeyerPanel)
        SplitMain.Size = New Size(814, ReferenceCanvasHeight)
        SplitMain.SplitterDistance = 160
        SplitMain.TabIndex = 0
        ' 
        ' BoxKeyerPanel
        ' 
        BoxKeyerPanel.Name = "BoxKeyerPanel"
        BoxKeyerPanel.Dock = DockStyle.Bottom
        BoxKeyerPanel.Size = New Size(652, 34)
        BoxKeyerPanel.Visible = False
        BoxKeyerPanel.TabIndex = 1
        ' 
        ' PnlLeft
        ' 
        PnlLeft.BackColor = Color.FromArgb(CByte(15), CByte(15), CByte(35))
        PnlLeft.Controls.Add(BtnStartStop)
        PnlLeft.Controls.Add(PnlInputMode)
        PnlLeft.Controls.Add(BtnStartLevelMinus)
        PnlLeft.Controls.Add(LblStartLevelValue)
        PnlLeft.Controls.Add(BtnStartLevelPlus)
        PnlLeft.Controls.Add(BtnBurstsMinus)
        PnlLeft.Controls.Add(LblBurstsValue)
        PnlLeft.Controls.Add(BtnBurstsPlus)
        PnlLeft.Controls.Add(BtnWpmMinus)
        PnlLeft.Controls.Add(LblWpmValue)
        PnlLeft.Controls.Add(BtnWpmPlus)
        PnlLeft.Controls.Add(BtnResetLevel)
        PnlLeft.Controls.Add(TrkVolume)
        PnlLeft.Controls.Add(BtnOpenSettings)
        PnlLeft.Controls.Add(PnlSettings)
        PnlLeft.Dock = DockStyle.Fill
        PnlLeft.Location = New Point(0, 0)
        PnlLeft.Name = "PnlLeft"
        PnlLeft.Size = New Size(160, ReferenceCanvasHeight)
        PnlLeft.TabIndex = 0
        ' 
        ' BtnStartStop
        ' 
        BtnStartStop.BackColor = Color.FromArgb(CByte(20), CByte(20), CByte(55))
        BtnStartStop.FlatStyle = FlatStyle.Flat
        BtnStartStop.FlatAppearance.BorderColor = Color.FromArgb(CByte(0), CByte(170), CByte(220))
        BtnStartStop.FlatAppearance.BorderSize = 1
        BtnStartStop.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(0), CByte(50), CByte(90))
        BtnStartStop.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(0), CByte(80), CByte(120))
        BtnStartStop.Font = New Font("Consolas", 10F, FontStyle.Bold)
        BtnStartStop.ForeColor = Color.FromArgb(CByte(0), CByte(210), CByte(255))
        BtnStartStop.Location = New Point(8, 344)
        BtnStartStop.Name = "BtnStartStop"
        BtnStartStop.Size = New Size(136, 36)
        BtnStartStop.TabIndex = 15
        BtnStartStop.Text = "Start Game"
        BtnStartStop.UseVisualStyleBackColor = False
        ' 
        ' BtnStartLevelMinus
        ' 
        BtnStartLevelMinus.BackColor = Color.FromArgb(CByte(20), CByte(20), CByte(55))
        BtnStartLevelMinus.FlatStyle = FlatStyle.Flat
        BtnStartLevelMinus.FlatAppearance.BorderColor = Color.FromArgb(CByte(0), CByte(120), CByte(170))
        BtnStartLevelMinus.FlatAppearance.BorderSize = 1
        BtnStartLevelMinus.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(0), CByte(40), CByte(CeilingY))
        BtnStartLevelMinus.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(0), CByte(DefaultDitMs), CByte(100))
        BtnStartLevelMinus.Font = New Font("Consolas", 12F, FontStyle.Bold)
        BtnStartLevelMinus.ForeColor = Color.FromArgb(CByte(0), CByte(210), CByte(255))
        BtnStartLevelMinus.Location = New Point(8, 458)
        BtnStartLevelMinus.Name = "BtnStartLevelMinus"
        BtnStartLevelMinus.Size = New Size(36, 28)
        BtnStartLevelMinus.TabIndex = 20
        BtnStartLevelMinus.Text = "−"
        BtnStartLevelMinus.UseVisualStyleBackColor = False
        ' 
        ' LblStartLevelValue
        ' 
        LblStartLevelValue.BackColor = Color.FromArgb(CByte(15), CByte(15), CByte(35))
        LblStartLevelValue.Font = New Font("Consolas", 13F, FontStyle.Bold)
        LblStartLevelValue.ForeColor = Color.FromArgb(CByte(255), CByte(215), CByte(0))
        LblStartLevelValue.Location = New Point(48, 458)
        LblStartLevelValue.Name = "LblStartLevelValue"
        LblStartLevelValue.Size = New Size(56, 28)
        LblStartLevelValue.TabIndex = 21
        LblStartLevelValue.Text = "1"
        LblStartLevelValue.TextAlign = CType(BalloonRadius, ContentAlignment)
        ' 
        ' BtnStartLevelPlus
        ' 
        BtnStartLevelPlus.BackColor = Color.FromArgb(CByte(20), CByte(20), CByte(55))
        BtnStartLevelPlus.FlatStyle = FlatStyle.Flat
        BtnStartLevelPlus.FlatAppearance.BorderColor = Color.FromArgb(CByte(0), CByte(120), CByte(170))
        BtnStartLevelPlus.FlatAppearance.BorderSize = 1
        BtnStartLevelPlus.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(0), CByte(40), CByte(CeilingY))
        BtnStartLevelPlus.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(0), CByte(DefaultDitMs), CByte(100))
        BtnStartLevelPlus.Font = New Font("Consolas", 12F, FontStyle.Bold)
        BtnStartLevelPlus.ForeColor = Color.FromArgb(CByte(0), CByte(210), CByte(255))
        BtnStartLevelPlus.Location = New Point(108, 458)
        BtnStartLevelPlus.Name = "BtnStartLevelPlus"
        BtnStartLevelPlus.Size = New Size(36, 28)
        BtnStartLevelPlus.TabIndex = EntryStripBottomGap
        BtnStartLevelPlus.Text = "+"
        BtnStartLevelPlus.UseVisualStyleBackColor = False
        ' 
        ' BtnBurstsMinus
        ' 
        BtnBurstsMinus.BackColor = Color.FromArgb(CByte(20), CByte(20), CByte(55))
        BtnBurstsMinus.FlatStyle = FlatStyle.Flat
        BtnBurstsMinus.FlatAppearance.BorderColor = Color.FromArgb(CByte(0), CByte(120), CByte(170))
        BtnBurstsMinus.FlatAppearance.BorderSize = 1
        BtnBurstsMinus.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(0), CByte(40), CByte(CeilingY))
        BtnBurstsMinus.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(0), CByte(DefaultDitMs), CByte(100))
        BtnBurstsMinus.Font = New Font("Consolas", 12F, FontStyle.Bold)
        BtnBurstsMinus.ForeColor = Color.FromArgb(CByte(0), CByte(210), CByte(255))
        BtnBurstsMinus.Location = New Point(8, 502)
        BtnBurstsMinus.Name = "BtnBurstsMinus"
        BtnBurstsMinus.Size = New Size(36, 28)
        BtnBurstsMinus.TabIndex = 23
        BtnBurstsMinus.Text = "−"
        BtnBurstsMinus.UseVisualStyleBackColor = False
        ' 
        ' LblBurstsValue
        ' 
        LblBurstsValue.BackColor = Color.FromArgb(CByte(15), CByte(15), CByte(35))
        LblBurstsValue.Font = New Font("Consolas", 13F, FontStyle.Bold)
        LblBurstsValue.ForeColor = Color.FromArgb(CByte(255), CByte(215), CByte(0))
        LblBurstsValue.Location = New Point(48, 502)
        LblBurstsValue.Name = "LblBurstsValue"
        LblBurstsValue.Size = New Size(56, 28)
        LblBurstsValue.TabIndex = 26
        LblBurstsValue.Text = "10"
        LblBurstsValue.TextAlign = CType(BalloonRadius, ContentAlignment)
        ' 
        ' BtnBurstsPlus
        ' 
        BtnBurstsPlus.BackColor = Color.FromArgb(CByte(20), CByte(20), CByte(55))
        BtnBurstsPlus.FlatStyle = FlatStyle.Flat
        BtnBurstsPlus.FlatAppearance.BorderColor = Color.FromArgb(CByte(0), CByte(120), CByte(170))
        BtnBurstsPlus.FlatAppearance.BorderSize = 1
        BtnBurstsPlus.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(0), CByte(40), CByte(CeilingY))
        BtnBurstsPlus.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(0), CByte(DefaultDitMs), CByte(100))
        BtnBurstsPlus.Font = New Font("Consolas", 12F, FontStyle.Bold)
        BtnBurstsPlus.ForeColor = Color.FromArgb(CByte(0), CByte(210), CByte(255))
        BtnBurstsPlus.Location = New Point(108, 502)
        BtnBurstsPlus.Name = "BtnBurstsPlus"
        BtnBurstsPlus.Size = New Size(36, 28)
        BtnBurstsPlus.TabIndex = 27
        BtnBurstsPlus.Text = "+"
        BtnBurstsPlus.UseVisualStyleBackColor = False
        ' 
        ' BtnResetLevel
        ' 
        BtnResetLevel.BackColor = Color.FromArgb(CByte(20), CByte(20), CByte(55))
        BtnResetLevel.FlatStyle = FlatStyle.Flat
        BtnResetLevel.FlatAppearance.BorderColor = Color.FromArgb(CByte(50), CByte(CeilingY), CByte(120))
        BtnResetLevel.FlatAppearance.BorderSize = 1
        BtnResetLevel.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(20), CByte(30), CByte(65))
        BtnResetLevel.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(30), CByte(45), CByte(80))
        BtnResetLevel.Font = New Font("Consolas", 9F, FontStyle.Regular)
        BtnResetLevel.ForeColor = Color.FromArgb(CByte(90), CByte(110), CByte(160))
        BtnResetLevel.Location = New Point(8, 578)
        BtnResetLevel.Name = "BtnResetLevel"
        BtnResetLevel.Size = New Size(136, 30)
        BtnResetLevel.TabIndex = 18
        BtnResetLevel.Text = "Reset Level"
        BtnResetLevel.UseVisualStyleBackColor = False
        ' 
        ' TrkVolume
        ' 
        TrkVolume.BackColor = Color.FromArgb(CByte(15), CByte(15), CByte(35))
        TrkVolume.Location = New Point(8, 626)
        TrkVolume.Maximum = 100
        TrkVolume.Minimum = 0
        TrkVolume.Name = "TrkVolume"
        TrkVolume.Size = New Size(136, 27)
        TrkVolume.TabIndex = 24
        TrkVolume.TickFrequency = 10
        TrkVolume.TickStyle = TickStyle.None
        TrkVolume.Value = CeilingY
        ' 
        ' BtnOpenSettings
        ' 
        BtnOpenSettings.BackColor = Color.FromArgb(CByte(15), CByte(15), CByte(35))
        BtnOpenSettings.FlatStyle = FlatStyle.Flat
        BtnOpenSettings.FlatAppearance.BorderColor = Color.FromArgb(CByte(15), CByte(15), CByte(35))
        BtnOpenSettings.FlatAppearance.BorderSize = 0
        BtnOpenSettings.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(30), CByte(45), CByte(80))
        BtnOpenSettings.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(40), CByte(DefaultDitMs), CByte(100))
        BtnOpenSettings.Font = New Font("Segoe MDL2 Assets", 16F)
        BtnOpenSettings.ForeColor = Color.FromArgb(CByte(220), CByte(235), CByte(255))
        BtnOpenSettings.Location = New Point(122, 2)
        BtnOpenSettings.Name = "BtnOpenSettings"
        BtnOpenSettings.Size = New Size(36, BalloonRadius)
        BtnOpenSettings.TabIndex = 25
        BtnOpenSettings.Text = ChrW(&HE713)
        BtnOpenSettings.UseVisualStyleBackColor = False
        ' 
        ' PnlSettings
        ' 
        PnlSettings.BackColor = Color.FromArgb(CByte(15), CByte(15), CByte(35))
        PnlSettings.Controls.Add(BtnSettingsClose)
        PnlSettings.Controls.Add(PnlLettersOnly)
        ' 
        ' PnlLettersOnly
        ' 
        PnlLettersOnly.Location = New Point(8, 184)
        PnlLettersOnly.Size = New Size(144, 26)
        PnlLettersOnly.Name = "PnlLettersOnly"
        PnlLettersOnly.TabIndex = 69
        PnlLettersOnly.Controls.Add(ChkLettersOnly)
        ' 
        ' ChkLettersOnly
        ' 
        ChkLettersOnly.Location = New Point(6, 2)
        ChkLettersOnly.Size = New Size(134, EntryStripBottomGap)
        ChkLettersOnly.Text = "A-Z only"
        InputModeTip.SetToolTip(ChkLettersOnly, "Letters only for CHAR and GROUP, with separate A-Z leaderboards.")
        ChkLettersOnly.Name = "ChkLettersOnly"
        ChkLettersOnly.TabIndex = CeilingY
        ChkLettersOnly.AccessibleDescription = "Use letters only for characters and groups, with separate A-Z leaderboards."
        PnlSettings.Controls.Add(BtnTargetCharacters)
        PnlSettings.Controls.Add(BtnTargetGroups)
        PnlSettings.Controls.Add(BtnTargetWords)
        PnlSettings.Controls.Add(BtnTargetCallsigns)
        PnlSettings.Controls.Add(BtnWordFilePrev)
        PnlSettings.Controls.Add(LblWordFileValue)
        PnlSettings.Controls.Add(BtnWordFileNext)
        PnlSettings.Controls.Add(BtnGroupLengthMinus)
        PnlSettings.Controls.Add(LblGroupLengthValue)
        PnlSettings.Controls.Add(BtnGroupLengthPlus)
        PnlSettings.Controls.Add(BtnAudioBox)
        PnlSettings.Controls.Add(BtnAudioPc)
        PnlSettings.Controls.Add(BtnFreqMinus)
        PnlSettings.Controls.Add(LblFreqValue)
        PnlSettings.Controls.Add(BtnFreqPlus)
        PnlSettings.Controls.Add(BtnWpmRampMinus)
        PnlSettings.Controls.Add(LblWpmRampValue)
        PnlSettings.Controls.Add(BtnWpmRampPlus)
        PnlSettings.Dock = DockStyle.Fill
        PnlSettings.Location = New Point(0, 0)
        PnlSettings.Name = "PnlSettings"
        PnlSettings.Size = New Size(160, ReferenceCanvasHeight)
        PnlSettings.TabIndex = 30
        PnlSettings.Visible = False
        ' 
        ' BtnSettingsClose
        ' 
        BtnSettingsClose.BackColor = Color.FromArgb(CByte(15), CByte(15), CByte(35))
        BtnSettingsClose.FlatStyle = FlatStyle.Flat
        BtnSettingsClose.FlatAppearance.BorderColor = Color.FromArgb(CByte(180), CByte(80), CByte(80))
        BtnSettingsClose.FlatAppearance.BorderSize = 1
        BtnSettingsClose.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(160), CByte(40), CByte(40))
        BtnSettingsClose.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(200), CByte(DefaultDitMs), CByte(DefaultDitMs))
        BtnSettingsClose.BackColor = Color.FromArgb(CByte(15), CByte(15), CByte(35))
        BtnSettingsClose.Location = New Point(130, 8)
        BtnSettingsClose.Name = "BtnSettingsClose"
        BtnSettingsClose.Size = New Size(EntryStripBottomGap, EntryStripBottomGap)
        BtnSettingsClose.TabIndex = 31
        BtnSettingsClose.Text = ""
        BtnSettingsClose.UseVisualStyleBackColor = False
        ' 
        ' BtnModeShow
        ' 
        BtnModeShow.Font = New Font("Consolas", 9F, FontStyle.Bold)
        BtnModeShow.Location = New Point(8, 56)
        BtnModeShow.Name = "BtnModeShow"
        BtnModeShow.Size = New Size(68, 30)
        BtnModeShow.TabIndex = BalloonRadius
        BtnModeShow.Text = "KEY"
        BtnModeShow.UseVisualStyleBackColor = False
        ' 
        ' BtnModeListen
        ' 
        BtnModeListen.Font = New Font("Consolas", 9F, FontStyle.Bold)
        BtnModeListen.Location = New Point(84, 56)
        BtnModeListen.Name = "BtnModeListen"
        BtnModeListen.Size = New Size(68, 30)
        BtnModeListen.TabIndex = 33
        BtnModeListen.Text = "TYPE"
        BtnModeListen.UseVisualStyleBackColor = False
        ' 
        ' BtnTargetCharacters
        ' 
        BtnTargetCharacters.FlatStyle = FlatStyle.Flat
        BtnTargetCharacters.FlatAppearance.BorderSize = 1
        BtnTargetCharacters.Font = New Font("Consolas", 8.5F, FontStyle.Bold)
        BtnTargetCharacters.Location = New Point(8, 116)
        BtnTargetCharacters.Name = "BtnTargetCharacters"
        BtnTargetCharacters.Size = New Size(68, 28)
        BtnTargetCharacters.TabIndex = 42
        BtnTargetCharacters.Text = "CHAR"
        BtnTargetCharacters.UseVisualStyleBackColor = False
        ' 
        ' BtnTargetGroups
        ' 
        BtnTargetGroups.FlatStyle = FlatStyle.Flat
        BtnTargetGroups.FlatAppearance.BorderSize = 1
        BtnTargetGroups.Font = New Font("Consolas", 8.5F, FontStyle.Bold)
        BtnTargetGroups.Location = New Point(84, 116)
        BtnTargetGroups.Name = "BtnTargetGroups"
        BtnTargetGroups.Size = New Size(68, 28)
        BtnTargetGroups.TabIndex = 43
        BtnTargetGroups.Text = "GROUP"
        BtnTargetGroups.UseVisualStyleBackColor = False
        ' 
        ' BtnTargetWords
        ' 
        BtnTargetWords.FlatStyle = FlatStyle.Flat
        BtnTargetWords.FlatAppearance.BorderSize = 1
        BtnTargetWords.Font = New Font("Consolas", 8.5F, FontStyle.Bold)
        BtnTargetWords.Location = New Point(8, 150)
        BtnTargetWords.Name = "BtnTargetWords"
        BtnTargetWords.Size = New Size(68, 28)
        BtnTargetWords.TabIndex = 44
        BtnTargetWords.Text = "WORD"
        BtnTargetWords.UseVisualStyleBackColor = False
        ' 
        ' BtnTargetCallsigns
        ' 
        BtnTargetCallsigns.FlatStyle = FlatStyle.Flat
        BtnTargetCallsigns.FlatAppearance.BorderSize = 1
        BtnTargetCallsigns.Font = New Font("Consolas", 8.5F, FontStyle.Bold)
        BtnTargetCallsigns.Location = New Point(84, 150)
        BtnTargetCallsigns.Name = "BtnTargetCallsigns"
        BtnTargetCallsigns.Size = New Size(68, 28)
        BtnTargetCallsigns.TabIndex = 45
        BtnTargetCallsigns.Text = "CALL"
        BtnTargetCallsigns.UseVisualStyleBackColor = False
        ' 
        ' BtnWordFilePrev
        ' 
        BtnWordFilePrev.BackColor = Color.FromArgb(CByte(20), CByte(20), CByte(55))
        BtnWordFilePrev.FlatStyle = FlatStyle.Flat
        BtnWordFilePrev.FlatAppearance.BorderColor = Color.FromArgb(CByte(0), CByte(120), CByte(170))
        BtnWordFilePrev.FlatAppearance.BorderSize = 1
        BtnWordFilePrev.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(0), CByte(40), CByte(CeilingY))
        BtnWordFilePrev.Font = New Font("Consolas", 12F, FontStyle.Bold)
        BtnWordFilePrev.ForeColor = Color.FromArgb(CByte(0), CByte(210), CByte(255))
        BtnWordFilePrev.Location = New Point(8, 234)
        BtnWordFilePrev.Name = "BtnWordFilePrev"
        BtnWordFilePrev.Size = New Size(28, 28)
        BtnWordFilePrev.TabIndex = 49
        BtnWordFilePrev.Text = "<"
        BtnWordFilePrev.UseVisualStyleBackColor = False
        ' 
        ' LblWordFileValue
        ' 
        LblWordFileValue.BackColor = Color.FromArgb(CByte(15), CByte(15), CByte(35))
        LblWordFileValue.Font = New Font("Consolas", 8.5F, FontStyle.Bold)
        LblWordFileValue.ForeColor = Color.FromArgb(CByte(255), CByte(215), CByte(0))
        LblWordFileValue.Location = New Point(40, 234)
        LblWordFileValue.Name = "LblWordFileValue"
        LblWordFileValue.Size = New Size(72, 28)
        LblWordFileValue.TabIndex = 50
        LblWordFileValue.Text = "WORDS_EN"
        LblWordFileValue.TextAlign = CType(BalloonRadius, ContentAlignment)
        ' 
        ' BtnWordFileNext
        ' 
        BtnWordFileNext.BackColor = Color.FromArgb(CByte(20), CByte(20), CByte(55))
        BtnWordFileNext.FlatStyle = FlatStyle.Flat
        BtnWordFileNext.FlatAppearance.BorderColor = Color.FromArgb(CByte(0), CByte(120), CByte(170))
        BtnWordFileNext.FlatAppearance.BorderSize = 1
        BtnWordFileNext.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(0), CByte(40), CByte(CeilingY))
        BtnWordFileNext.Font = New Font("Consolas", 12F, FontStyle.Bold)
        BtnWordFileNext.ForeColor = Color.FromArgb(CByte(0), CByte(210), CByte(255))
        BtnWordFileNext.Location = New Point(116, 234)
        BtnWordFileNext.Name = "BtnWordFileNext"
        BtnWordFileNext.Size = New Size(28, 28)
        BtnWordFileNext.TabIndex = 51
        BtnWordFileNext.Text = ">"
        BtnWordFileNext.UseVisualStyleBackColor = False
        ' 
        ' BtnGroupLengthMinus
        ' 
        BtnGroupLengthMinus.BackColor = Color.FromArgb(CByte(20), CByte(20), CByte(55))
        BtnGroupLengthMinus.FlatStyle = FlatStyle.Flat
        BtnGroupLengthMinus.FlatAppearance.BorderColor = Color.FromArgb(CByte(0), CByte(120), CByte(170))
        BtnGroupLengthMinus.FlatAppearance.BorderSize = 1
        BtnGroupLengthMinus.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(0), CByte(40), CByte(CeilingY))
        BtnGroupLengthMinus.Font = New Font("Consolas", 12F, FontStyle.Bold)
        BtnGroupLengthMinus.ForeColor = Color.FromArgb(CByte(0), CByte(210), CByte(255))
        BtnGroupLengthMinus.Location = New Point(8, 294)
        BtnGroupLengthMinus.Name = "BtnGroupLengthMinus"
        BtnGroupLengthMinus.Size = New Size(36, 28)
        BtnGroupLengthMinus.TabIndex = EntryStripH
        BtnGroupLengthMinus.Text = "-"
        BtnGroupLengthMinus.UseVisualStyleBackColor = False
        ' 
        ' LblGroupLengthValue
        ' 
        LblGroupLengthValue.BackColor = Color.FromArgb(CByte(15), CByte(15), CByte(35))
        LblGroupLengthValue.Font = New Font("Consolas", 13F, FontStyle.Bold)
        LblGroupLengthValue.ForeColor = Color.FromArgb(CByte(255), CByte(215), CByte(0))
        LblGroupLengthValue.Location = New Point(48, 294)
        LblGroupLengthValue.Name = "LblGroupLengthValue"
        LblGroupLengthValue.Size = New Size(56, 28)
        LblGroupLengthValue.TabIndex = 47
        LblGroupLengthValue.Text = "2"
        LblGroupLengthValue.TextAlign = CType(BalloonRadius, ContentAlignment)
        ' 
        ' BtnGroupLengthPlus
        ' 
        BtnGroupLengthPlus.BackColor = Color.FromArgb(CByte(20), CByte(20), CByte(55))
        BtnGroupLengthPlus.FlatStyle = FlatStyle.Flat
        BtnGroupLengthPlus.FlatAppearance.BorderColor = Color.FromArgb(CByte(0), CByte(120), CByte(170))
        BtnGroupLengthPlus.FlatAppearance.BorderSize = 1
        BtnGroupLengthPlus.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(0), CByte(40), CByte(CeilingY))
        BtnGroupLengthPlus.Font = New Font("Consolas", 12F, FontStyle.Bold)
        BtnGroupLengthPlus.ForeColor = Color.FromArgb(CByte(0), CByte(210), CByte(255))
        BtnGroupLengthPlus.Location = New Point(108, 294)
        BtnGroupLengthPlus.Name = "BtnGroupLengthPlus"
        BtnGroupLengthPlus.Size = New Size(36, 28)
        BtnGroupLengthPlus.TabIndex = 48
        BtnGroupLengthPlus.Text = "+"
        BtnGroupLengthPlus.UseVisualStyleBackColor = False
        ' 
        ' BtnAudioBox
        ' 
        BtnAudioBox.FlatStyle = FlatStyle.Flat
        BtnAudioBox.FlatAppearance.BorderSize = 1
        BtnAudioBox.Font = New Font("Consolas", 9F, FontStyle.Bold)
        BtnAudioBox.Location = New Point(8, 354)
        BtnAudioBox.Name = "BtnAudioBox"
        BtnAudioBox.Size = New Size(68, 30)
        BtnAudioBox.TabIndex = 34
        BtnAudioBox.Text = "BOX"
        BtnAudioBox.UseVisualStyleBackColor = False
        ' 
        ' BtnAudioPc
        ' 
        BtnAudioPc.FlatStyle = FlatStyle.Flat
        BtnAudioPc.FlatAppearance.BorderSize = 1
        BtnAudioPc.Font = New Font("Consolas", 9F, FontStyle.Bold)
        BtnAudioPc.Location = New Point(84, 354)
        BtnAudioPc.Name = "BtnAudioPc"
        BtnAudioPc.Size = New Size(68, 30)
        BtnAudioPc.TabIndex = 35
        BtnAudioPc.Text = "PC"
        BtnAudioPc.UseVisualStyleBackColor = False
        ' 
        ' BtnFreqMinus
        ' 
        BtnFreqMinus.BackColor = Color.FromArgb(CByte(20), CByte(20), CByte(55))
        BtnFreqMinus.FlatStyle = FlatStyle.Flat
        BtnFreqMinus.FlatAppearance.BorderColor = Color.FromArgb(CByte(0), CByte(120), CByte(170))
        BtnFreqMinus.FlatAppearance.BorderSize = 1
        BtnFreqMinus.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(0), CByte(40), CByte(CeilingY))
        BtnFreqMinus.Font = New Font("Consolas", 12F, FontStyle.Bold)
        BtnFreqMinus.ForeColor = Color.FromArgb(CByte(0), CByte(210), CByte(255))
        BtnFreqMinus.Location = New Point(8, 414)
        BtnFreqMinus.Name = "BtnFreqMinus"
        BtnFreqMinus.Size = New Size(36, 28)
        BtnFreqMinus.TabIndex = 36
        BtnFreqMinus.Text = "−"
        BtnFreqMinus.UseVisualStyleBackColor = False
        ' 
        ' LblFreqValue
        ' 
        LblFreqValue.BackColor = Color.FromArgb(CByte(15), CByte(15), CByte(35))
        LblFreqValue.Font = New Font("Consolas", 10F, FontStyle.Bold)
        LblFreqValue.ForeColor = Color.FromArgb(CByte(255), CByte(215), CByte(0))
        LblFreqValue.Location = New Point(48, 414)
        LblFreqValue.Name = "LblFreqValue"
        LblFreqValue.Size = New Size(56, 28)
        LblFreqValue.TabIndex = 37
        LblFreqValue.Text = "600 Hz"
        LblFreqValue.TextAlign = CType(BalloonRadius, ContentAlignment)
        ' 
        ' BtnFreqPlus
        ' 
        BtnFreqPlus.BackColor = Color.FromArgb(CByte(20), CByte(20), CByte(55))
        BtnFreqPlus.FlatStyle = FlatStyle.Flat
        BtnFreqPlus.FlatAppearance.BorderColor = Color.FromArgb(CByte(0), CByte(120), CByte(170))
        BtnFreqPlus.FlatAppearance.BorderSize = 1
        BtnFreqPlus.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(0), CByte(40), CByte(CeilingY))
        BtnFreqPlus.Font = New Font("Consolas", 12F, FontStyle.Bold)
        BtnFreqPlus.ForeColor = Color.FromArgb(CByte(0), CByte(210), CByte(255))
        BtnFreqPlus.Location = New Point(108, 414)
        BtnFreqPlus.Name = "BtnFreqPlus"
        BtnFreqPlus.Size = New Size(36, 28)
        BtnFreqPlus.TabIndex = 38
        BtnFreqPlus.Text = "+"
        BtnFreqPlus.UseVisualStyleBackColor = False
        ' 
        ' BtnWpmMinus
        ' 
        BtnWpmMinus.BackColor = Color.FromArgb(CByte(20), CByte(20), CByte(55))
        BtnWpmMinus.FlatStyle = FlatStyle.Flat
        BtnWpmMinus.FlatAppearance.BorderColor = Color.FromArgb(CByte(0), CByte(120), CByte(170))
        BtnWpmMinus.FlatAppearance.BorderSize = 1
        BtnWpmMinus.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(0), CByte(40), CByte(CeilingY))
        BtnWpmMinus.Font = New Font("Consolas", 12F, FontStyle.Bold)
        BtnWpmMinus.ForeColor = Color.FromArgb(CByte(0), CByte(210), CByte(255))
        BtnWpmMinus.Location = New Point(8, 546)
        BtnWpmMinus.Name = "BtnWpmMinus"
        BtnWpmMinus.Size = New Size(36, 28)
        BtnWpmMinus.TabIndex = 39
        BtnWpmMinus.Text = "−"
        BtnWpmMinus.UseVisualStyleBackColor = False
        ' 
        ' LblWpmValue
        ' 
        LblWpmValue.BackColor = Color.FromArgb(CByte(15), CByte(15), CByte(35))
        LblWpmValue.Font = New Font("Consolas", 10F, FontStyle.Bold)
        LblWpmValue.ForeColor = Color.FromArgb(CByte(255), CByte(215), CByte(0))
        LblWpmValue.Location = New Point(48, 546)
        LblWpmValue.Name = "LblWpmValue"
        LblWpmValue.Size = New Size(56, 28)
        LblWpmValue.TabIndex = 40
        LblWpmValue.Text = "12"
        LblWpmValue.TextAlign = CType(BalloonRadius, ContentAlignment)
        ' 
        ' BtnWpmPlus
        ' 
        BtnWpmPlus.BackColor = Color.FromArgb(CByte(20), CByte(20), CByte(55))
        BtnWpmPlus.FlatStyle = FlatStyle.Flat
        BtnWpmPlus.FlatAppearance.BorderColor = Color.FromArgb(CByte(0), CByte(120), CByte(170))
        BtnWpmPlus.FlatAppearance.BorderSize = 1
        BtnWpmPlus.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(0), CByte(40), CByte(CeilingY))
        BtnWpmPlus.Font = New Font("Consolas", 12F, FontStyle.Bold)
        BtnWpmPlus.ForeColor = Color.FromArgb(CByte(0), CByte(210), CByte(255))
        BtnWpmPlus.Location = New Point(108, 546)
        BtnWpmPlus.Name = "BtnWpmPlus"
        BtnWpmPlus.Size = New Size(36, 28)
        BtnWpmPlus.TabIndex = 41
        BtnWpmPlus.Text = "+"
        BtnWpmPlus.UseVisualStyleBackColor = False
        ' 
        ' BtnWpmRampMinus
        ' 
        BtnWpmRampMinus.BackColor = Color.FromArgb(CByte(20), CByte(20), CByte(55))
        BtnWpmRampMinus.FlatStyle = FlatStyle.Flat
        BtnWpmRampMinus.FlatAppearance.BorderColor = Color.FromArgb(CByte(0), CByte(120), CByte(170))
        BtnWpmRampMinus.FlatAppearance.BorderSize = 1
        BtnWpmRampMinus.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(0), CByte(40), CByte(CeilingY))
        BtnWpmRampMinus.Font = New Font("Consolas", 12F, FontStyle.Bold)
        BtnWpmRampMinus.ForeColor = Color.FromArgb(CByte(0), CByte(210), CByte(255))
        BtnWpmRampMinus.Location = New Point(8, 472)
        BtnWpmRampMinus.Name = "BtnWpmRampMinus"
        BtnWpmRampMinus.Size = New Size(36, 28)
        BtnWpmRampMinus.TabIndex = 42
        BtnWpmRampMinus.Text = "−"
        BtnWpmRampMinus.UseVisualStyleBackColor = False
        ' 
        ' LblWpmRampValue
        ' 
        LblWpmRampValue.BackColor = Color.FromArgb(CByte(15), CByte(15), CByte(35))
        LblWpmRampValue.Font = New Font("Consolas", 10F, FontStyle.Bold)
        LblWpmRampValue.ForeColor = Color.FromArgb(CByte(255), CByte(215), CByte(0))
        LblWpmRampValue.Location = New Point(48, 472)
        LblWpmRampValue.Name = "LblWpmRampValue"
        LblWpmRampValue.Size = New Size(56, 28)
        LblWpmRampValue.TabIndex = 43
        LblWpmRampValue.Text = "+2"
        LblWpmRampValue.TextAlign = CType(BalloonRadius, ContentAlignment)
        ' 
        ' BtnWpmRampPlus
        ' 
        BtnWpmRampPlus.BackColor = Color.FromArgb(CByte(20), CByte(20), CByte(55))
        BtnWpmRampPlus.FlatStyle = FlatStyle.Flat
        BtnWpmRampPlus.FlatAppearance.BorderColor = Color.FromArgb(CByte(0), CByte(120), CByte(170))
        BtnWpmRampPlus.FlatAppearance.BorderSize = 1
        BtnWpmRampPlus.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(0), CByte(40), CByte(CeilingY))
        BtnWpmRampPlus.Font = New Font("Consolas", 12F, FontStyle.Bold)
        BtnWpmRampPlus.ForeColor = Color.FromArgb(CByte(0), CByte(210), CByte(255))
        BtnWpmRampPlus.Location = New Point(108, 472)
        BtnWpmRampPlus.Name = "BtnWpmRampPlus"
        BtnWpmRampPlus.Size = New Size(36, 28)
        BtnWpmRampPlus.TabIndex = 44
        BtnWpmRampPlus.Text = "+"
        BtnWpmRampPlus.UseVisualStyleBackColor = False
        ' 
        ' PnlCanvas
        ' 
        PnlCanvas.BackColor = Color.FromArgb(CByte(15), CByte(15), CByte(35))
        PnlCanvas.Controls.Add(LnkRunLeaderboard)
        PnlCanvas.Dock = DockStyle.Fill
        PnlCanvas.Location = New Point(0, 0)
        PnlCanvas.Name = "PnlCanvas"
        PnlCanvas.Size = New Size(650, ReferenceCanvasHeight)
        PnlCanvas.TabIndex = 0
        ' 
        ' LnkRunLeaderboard
        ' 
        LnkRunLeaderboard.Location = New Point(145, 300)
        LnkRunLeaderboard.Name = "LnkRunLeaderboard"
        LnkRunLeaderboard.Size = New Size(360, BalloonRadius)
        LnkRunLeaderboard.TabIndex = 0
        LnkRunLeaderboard.Text = "Show Leaderboard or Publish Score"
        LnkRunLeaderboard.Font = New Font("Segoe UI", 10.0F)
        LnkRunLeaderboard.LinkColor = Color.White
        LnkRunLeaderboard.ActiveLinkColor = Color.White
        LnkRunLeaderboard.VisitedLinkColor = Color.White
        LnkRunLeaderboard.Visible = False
        ' 
        ' TimerGame
        ' 
        TimerGame.Interval = 30
        ' 
        ' TimerSpawn
        ' 
        TimerSpawn.Interval = 3500
        ' 
        ' TimerKeying
        ' 
        TimerKeying.Interval = 350
        ' 
        ' PnlInputMode
        ' 
        PnlInputMode.Name = "PnlInputMode"
        PnlInputMode.Location = New Point(8, 382)
        PnlInputMode.Size = New Size(144, DefaultDitMs)
        PnlInputMode.TabIndex = 0
        PnlInputMode.AccessibleName = "Answer input method"
        PnlInputMode.Controls.Add(LblInputMode)
        PnlInputMode.Controls.Add(BtnModeListen)
        PnlInputMode.Controls.Add(BtnModeShow)
        ' 
        ' LblInputMode
        ' 
        LblInputMode.Name = "LblInputMode"
        LblInputMode.Location = New Point(0, 0)
        LblInputMode.Size = New Size(144, BalloonStringLen)
        LblInputMode.Font = New Font("Segoe UI", 8F)
        LblInputMode.TextAlign = CType(BalloonRadius, ContentAlignment)
        LblInputMode.Text = "Answer by"
        ' 
        ' BtnModeListen / BtnModeShow (positions relative to PnlInputMode)
        ' 
        BtnModeListen.Location = New Point(0, BalloonStringLen)
        BtnModeShow.Location = New Point(74, BalloonStringLen)
        BtnModeListen.Size = New Size(CeilingY, 44)
        BtnModeShow.Size = New Size(CeilingY, 44)
        BtnModeListen.TabIndex = 0
        BtnModeShow.TabIndex = 1
        BtnModeListen.AccessibleName = "TYPE: answer using the keyboard"
        BtnModeShow.AccessibleName = "KEY: answer using the OpenShack Box"
        ' 
        ' SplitMain
        ' 
        SplitMain.TabIndex = 1
        ' 
        ' FormMorseGame
        ' 
        ClientSize = New Size(820, 704)
        Controls.Add(SplitMain)
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DoubleBuffered = True
        MaximizeBox = False
        MinimumSize = New Size(640, 704)
        Name = "FormMorseGame"
        Padding = New Padding(3, EntryStripH, 3, 3)
        Text = "Balloon Burst"
        SplitMain.Panel1.ResumeLayout(False)
        SplitMain.Panel2.ResumeLayout(False)
        CType(TrkVolume, ComponentModel.ISupportInitialize).EndInit()
        CType(SplitMain, ComponentModel.ISupportInitialize).EndInit()
        SplitMain.ResumeLayout(False)
        PnlSettings.ResumeLayout(False)
        PnlLeft.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

End Class
End Namespace
