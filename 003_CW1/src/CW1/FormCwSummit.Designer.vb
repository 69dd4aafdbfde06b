Namespace CW1
Partial Class FormCwSummit
    Inherits ClassRemoteControlV2FormBase

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.SplitMain = New System.Windows.Forms.SplitContainer()
        Me.BoxKeyerPanel = New ClassBoxKeyerPanel()
        Me.PnlInputMode = New System.Windows.Forms.Panel()
        Me.LblInputMode = New System.Windows.Forms.Label()
        Me.InputModeTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.PnlLeft = New System.Windows.Forms.Panel()
        Me.BtnStartStop = New System.Windows.Forms.Button()
        Me.BtnStartWpmMinus = New System.Windows.Forms.Button()
        Me.LblStartWpmValue = New System.Windows.Forms.Label()
        Me.BtnStartWpmPlus = New System.Windows.Forms.Button()
        Me.BtnDurationMinus = New System.Windows.Forms.Button()
        Me.LblDurationValue = New System.Windows.Forms.Label()
        Me.BtnDurationPlus = New System.Windows.Forms.Button()
        Me.TrkVolume = New System.Windows.Forms.TrackBar()
        Me.BtnOpenSettings = New System.Windows.Forms.Button()
        Me.PnlCanvas = New ClassDoubleBufferedPanel()
        Me.LnkRunLeaderboard = New ClassLeaderboardSummaryLink()
        Me.PnlSettings = New System.Windows.Forms.Panel()
        Me.ChkLettersOnly = New ClassRemoteControlV2CheckBox()
        Me.BtnSettingsClose = New System.Windows.Forms.Button()
        Me.BtnInputPaddle = New ClassRemoteControlV2SegmentedRadioButton()
        Me.BtnInputKeyboard = New ClassRemoteControlV2SegmentedRadioButton()
        Me.BtnTargetCharacters = New System.Windows.Forms.Button()
        Me.BtnTargetGroups = New System.Windows.Forms.Button()
        Me.BtnTargetWords = New System.Windows.Forms.Button()
        Me.BtnTargetCallsigns = New System.Windows.Forms.Button()
        Me.BtnWordFilePrev = New System.Windows.Forms.Button()
        Me.LblWordFileValue = New System.Windows.Forms.Label()
        Me.BtnWordFileNext = New System.Windows.Forms.Button()
        Me.BtnGroupLengthMinus = New System.Windows.Forms.Button()
        Me.LblGroupLengthValue = New System.Windows.Forms.Label()
        Me.BtnGroupLengthPlus = New System.Windows.Forms.Button()
        Me.BtnAudioBox = New System.Windows.Forms.Button()
        Me.BtnAudioPc = New System.Windows.Forms.Button()
        Me.BtnFreqMinus = New System.Windows.Forms.Button()
        Me.LblFreqValue = New System.Windows.Forms.Label()
        Me.BtnFreqPlus = New System.Windows.Forms.Button()
        Me.BtnFarnsMinus = New System.Windows.Forms.Button()
        Me.LblFarnsValue = New System.Windows.Forms.Label()
        Me.BtnFarnsPlus = New System.Windows.Forms.Button()
        Me.BtnTimeoutMinus = New ClassRemoteControlV2RigButton()
        Me.LblTimeoutValue = New System.Windows.Forms.Label()
        Me.BtnTimeoutPlus = New ClassRemoteControlV2RigButton()
        Me.BtnPauseMinus = New ClassRemoteControlV2RigButton()
        Me.LblPauseValue = New System.Windows.Forms.Label()
        Me.BtnPausePlus = New ClassRemoteControlV2RigButton()
        Me.BtnStepUpMinus = New System.Windows.Forms.Button()
        Me.LblStepUpValue = New System.Windows.Forms.Label()
        Me.BtnStepUpPlus = New System.Windows.Forms.Button()
        Me.BtnStepDownMinus = New System.Windows.Forms.Button()
        Me.LblStepDownValue = New System.Windows.Forms.Label()
        Me.BtnStepDownPlus = New System.Windows.Forms.Button()
        Me.BtnPlusAfterMinus = New System.Windows.Forms.Button()
        Me.LblPlusAfterValue = New System.Windows.Forms.Label()
        Me.BtnPlusAfterPlus = New System.Windows.Forms.Button()
        Me.BtnMinusAfterMinus = New System.Windows.Forms.Button()
        Me.LblMinusAfterValue = New System.Windows.Forms.Label()
        Me.BtnMinusAfterPlus = New System.Windows.Forms.Button()
        Me.BtnRepeatsMinus = New System.Windows.Forms.Button()
        Me.LblRepeatsValue = New System.Windows.Forms.Label()
        Me.BtnRepeatsPlus = New System.Windows.Forms.Button()
        Me.TimerGame = New System.Windows.Forms.Timer(Me.components)
        Me.TimerKeying = New System.Windows.Forms.Timer(Me.components)
        CType(Me.SplitMain, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TrkVolume, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitMain.Panel1.SuspendLayout()
        Me.SplitMain.Panel2.SuspendLayout()
        Me.SplitMain.SuspendLayout()
        Me.PnlLeft.SuspendLayout()
        Me.PnlSettings.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitMain
        '
        Me.SplitMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.SplitMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitMain.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitMain.IsSplitterFixed = True
        Me.SplitMain.Location = New System.Drawing.Point(3, 24)
        Me.SplitMain.Name = "SplitMain"
        Me.SplitMain.SplitterWidth = 2
        '
        'SplitMain.Panel1
        '
        Me.SplitMain.Panel1.Controls.Add(Me.PnlLeft)
        '
        'SplitMain.Panel2
        '
        Me.SplitMain.Panel2.Controls.Add(Me.PnlSettings)
        Me.SplitMain.Panel2.Controls.Add(Me.PnlCanvas)
        Me.SplitMain.Panel2.Controls.Add(Me.BoxKeyerPanel)
        Me.SplitMain.Size = New System.Drawing.Size(974, 653)
        Me.SplitMain.SplitterDistance = 160
        Me.SplitMain.TabIndex = 0
        '
        'BoxKeyerPanel
        '
        Me.BoxKeyerPanel.Name = "BoxKeyerPanel"
        Me.BoxKeyerPanel.Dock = DockStyle.Bottom
        Me.BoxKeyerPanel.Size = New System.Drawing.Size(812, 34)
        Me.BoxKeyerPanel.Visible = False
        Me.BoxKeyerPanel.TabIndex = 1
        '
        'PnlLeft
        '
        Me.PnlLeft.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.PnlLeft.Controls.Add(Me.BtnStartStop)
        Me.PnlLeft.Controls.Add(Me.PnlInputMode)
        Me.PnlLeft.Controls.Add(Me.BtnStartWpmMinus)
        Me.PnlLeft.Controls.Add(Me.LblStartWpmValue)
        Me.PnlLeft.Controls.Add(Me.BtnStartWpmPlus)
        Me.PnlLeft.Controls.Add(Me.BtnDurationMinus)
        Me.PnlLeft.Controls.Add(Me.LblDurationValue)
        Me.PnlLeft.Controls.Add(Me.BtnDurationPlus)
        Me.PnlLeft.Controls.Add(Me.TrkVolume)
        Me.PnlLeft.Controls.Add(Me.BtnOpenSettings)
        Me.PnlLeft.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlLeft.Location = New System.Drawing.Point(0, 0)
        Me.PnlLeft.Name = "PnlLeft"
        Me.PnlLeft.Size = New System.Drawing.Size(160, 653)
        Me.PnlLeft.TabIndex = 0
        '
        'BtnStartStop
        '
        Me.BtnStartStop.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnStartStop.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnStartStop.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.BtnStartStop.FlatAppearance.BorderSize = 1
        Me.BtnStartStop.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(110, Byte), Integer))
        Me.BtnStartStop.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(120, Byte), Integer))
        Me.BtnStartStop.Font = New System.Drawing.Font("Consolas", 10.0!, System.Drawing.FontStyle.Bold)
        Me.BtnStartStop.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnStartStop.Location = New System.Drawing.Point(8, 358)
        Me.BtnStartStop.Name = "BtnStartStop"
        Me.BtnStartStop.Size = New System.Drawing.Size(136, 36)
        Me.BtnStartStop.TabIndex = 15
        Me.BtnStartStop.Text = "Start Game"
        Me.BtnStartStop.UseVisualStyleBackColor = False
        '
        'BtnStartWpmMinus
        '
        Me.BtnStartWpmMinus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnStartWpmMinus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnStartWpmMinus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnStartWpmMinus.FlatAppearance.BorderSize = 1
        Me.BtnStartWpmMinus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnStartWpmMinus.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(100, Byte), Integer))
        Me.BtnStartWpmMinus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnStartWpmMinus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnStartWpmMinus.Location = New System.Drawing.Point(8, 472)
        Me.BtnStartWpmMinus.Name = "BtnStartWpmMinus"
        Me.BtnStartWpmMinus.Size = New System.Drawing.Size(36, 28)
        Me.BtnStartWpmMinus.TabIndex = 11
        Me.BtnStartWpmMinus.Text = "−"
        Me.BtnStartWpmMinus.UseVisualStyleBackColor = False
        '
        'LblStartWpmValue
        '
        Me.LblStartWpmValue.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.LblStartWpmValue.Font = New System.Drawing.Font("Consolas", 13.0!, System.Drawing.FontStyle.Bold)
        Me.LblStartWpmValue.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(215, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.LblStartWpmValue.Location = New System.Drawing.Point(48, 472)
        Me.LblStartWpmValue.Name = "LblStartWpmValue"
        Me.LblStartWpmValue.Size = New System.Drawing.Size(60, 28)
        Me.LblStartWpmValue.TabIndex = 7
        Me.LblStartWpmValue.Text = "20"
        Me.LblStartWpmValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BtnStartWpmPlus
        '
        Me.BtnStartWpmPlus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnStartWpmPlus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnStartWpmPlus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnStartWpmPlus.FlatAppearance.BorderSize = 1
        Me.BtnStartWpmPlus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnStartWpmPlus.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(100, Byte), Integer))
        Me.BtnStartWpmPlus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnStartWpmPlus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnStartWpmPlus.Location = New System.Drawing.Point(108, 472)
        Me.BtnStartWpmPlus.Name = "BtnStartWpmPlus"
        Me.BtnStartWpmPlus.Size = New System.Drawing.Size(36, 28)
        Me.BtnStartWpmPlus.TabIndex = 13
        Me.BtnStartWpmPlus.Text = "+"
        Me.BtnStartWpmPlus.UseVisualStyleBackColor = False
        '
        'BtnDurationMinus
        '
        Me.BtnDurationMinus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnDurationMinus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnDurationMinus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnDurationMinus.FlatAppearance.BorderSize = 1
        Me.BtnDurationMinus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnDurationMinus.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(100, Byte), Integer))
        Me.BtnDurationMinus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnDurationMinus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnDurationMinus.Location = New System.Drawing.Point(8, 516)
        Me.BtnDurationMinus.Name = "BtnDurationMinus"
        Me.BtnDurationMinus.Size = New System.Drawing.Size(36, 28)
        Me.BtnDurationMinus.TabIndex = 14
        Me.BtnDurationMinus.Text = "−"
        Me.BtnDurationMinus.UseVisualStyleBackColor = False
        '
        'LblDurationValue
        '
        Me.LblDurationValue.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.LblDurationValue.Font = New System.Drawing.Font("Consolas", 13.0!, System.Drawing.FontStyle.Bold)
        Me.LblDurationValue.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(215, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.LblDurationValue.Location = New System.Drawing.Point(48, 516)
        Me.LblDurationValue.Name = "LblDurationValue"
        Me.LblDurationValue.Size = New System.Drawing.Size(60, 28)
        Me.LblDurationValue.TabIndex = 15
        Me.LblDurationValue.Text = "3m"
        Me.LblDurationValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BtnDurationPlus
        '
        Me.BtnDurationPlus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnDurationPlus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnDurationPlus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnDurationPlus.FlatAppearance.BorderSize = 1
        Me.BtnDurationPlus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnDurationPlus.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(100, Byte), Integer))
        Me.BtnDurationPlus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnDurationPlus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnDurationPlus.Location = New System.Drawing.Point(108, 516)
        Me.BtnDurationPlus.Name = "BtnDurationPlus"
        Me.BtnDurationPlus.Size = New System.Drawing.Size(36, 28)
        Me.BtnDurationPlus.TabIndex = 16
        Me.BtnDurationPlus.Text = "+"
        Me.BtnDurationPlus.UseVisualStyleBackColor = False
        '
        'TrkVolume
        '
        Me.TrkVolume.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.TrkVolume.Location = New System.Drawing.Point(8, 562)
        Me.TrkVolume.Maximum = 100
        Me.TrkVolume.Minimum = 0
        Me.TrkVolume.Name = "TrkVolume"
        Me.TrkVolume.Size = New System.Drawing.Size(136, 27)
        Me.TrkVolume.TabIndex = 17
        Me.TrkVolume.TickFrequency = 15
        Me.TrkVolume.TickStyle = System.Windows.Forms.TickStyle.None
        Me.TrkVolume.Value = 70
        '
        'BtnOpenSettings
        '
        Me.BtnOpenSettings.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.BtnOpenSettings.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnOpenSettings.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.BtnOpenSettings.FlatAppearance.BorderSize = 0
        Me.BtnOpenSettings.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.BtnOpenSettings.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(100, Byte), Integer))
        Me.BtnOpenSettings.Font = New System.Drawing.Font("Segoe MDL2 Assets", 16.0!)
        Me.BtnOpenSettings.ForeColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnOpenSettings.Location = New System.Drawing.Point(122, 2)
        Me.BtnOpenSettings.Name = "BtnOpenSettings"
        Me.BtnOpenSettings.Size = New System.Drawing.Size(36, 32)
        Me.BtnOpenSettings.TabIndex = 18
        Me.BtnOpenSettings.Text = ChrW(&HE713)
        Me.BtnOpenSettings.UseVisualStyleBackColor = False
        '
        'PnlCanvas
        '
        Me.PnlCanvas.BackColor = System.Drawing.Color.FromArgb(CType(CType(4, Byte), Integer), CType(CType(16, Byte), Integer), CType(CType(34, Byte), Integer))
        Me.PnlCanvas.Controls.Add(Me.LnkRunLeaderboard)
        Me.PnlCanvas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlCanvas.Location = New System.Drawing.Point(0, 0)
        Me.PnlCanvas.Name = "PnlCanvas"
        Me.PnlCanvas.Size = New System.Drawing.Size(812, 653)
        Me.PnlCanvas.TabIndex = 0
        '
        'LnkRunLeaderboard
        '
        Me.LnkRunLeaderboard.BackColor = ClassRemoteControlV2Theme.Surface
        Me.LnkRunLeaderboard.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        Me.LnkRunLeaderboard.LinkColor = ClassRemoteControlV2Theme.TextPrimary
        Me.LnkRunLeaderboard.ActiveLinkColor = ClassRemoteControlV2Theme.TextPrimary
        Me.LnkRunLeaderboard.VisitedLinkColor = ClassRemoteControlV2Theme.TextPrimary
        Me.LnkRunLeaderboard.Font = New Font("Segoe UI", 10.0F, FontStyle.Regular)
        Me.LnkRunLeaderboard.Location = New Point(226, 504)
        Me.LnkRunLeaderboard.Size = New Size(360, 32)
        Me.LnkRunLeaderboard.Name = "LnkRunLeaderboard"
        Me.LnkRunLeaderboard.Text = "Show Leaderboard or Publish Score"
        Me.LnkRunLeaderboard.TextAlign = ContentAlignment.MiddleCenter
        Me.LnkRunLeaderboard.TabIndex = 0
        Me.LnkRunLeaderboard.TabStop = True
        Me.LnkRunLeaderboard.Visible = False
        Me.LnkRunLeaderboard.AccessibleDescription = "Open the leaderboard at this completed run to view or publish its score."
        '
        'PnlSettings
        '
        Me.PnlSettings.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.PnlSettings.Controls.Add(Me.BtnSettingsClose)
        Me.PnlSettings.Controls.Add(Me.ChkLettersOnly)
        Me.ChkLettersOnly.BackColor = ClassRemoteControlV2Theme.Surface
        Me.ChkLettersOnly.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        Me.ChkLettersOnly.Location = New System.Drawing.Point(16, 326)
        Me.ChkLettersOnly.Size = New System.Drawing.Size(144, 28)
        Me.ChkLettersOnly.Text = "A-Z only"
        Me.ChkLettersOnly.Name = "ChkLettersOnly"
        Me.ChkLettersOnly.TabIndex = 70
        Me.ChkLettersOnly.AccessibleDescription = "Use letters only for characters and groups, with separate A-Z leaderboards."
        Me.PnlSettings.Controls.Add(Me.BtnTargetCharacters)
        Me.PnlSettings.Controls.Add(Me.BtnTargetGroups)
        Me.PnlSettings.Controls.Add(Me.BtnTargetWords)
        Me.PnlSettings.Controls.Add(Me.BtnTargetCallsigns)
        Me.PnlSettings.Controls.Add(Me.BtnWordFilePrev)
        Me.PnlSettings.Controls.Add(Me.LblWordFileValue)
        Me.PnlSettings.Controls.Add(Me.BtnWordFileNext)
        Me.PnlSettings.Controls.Add(Me.BtnGroupLengthMinus)
        Me.PnlSettings.Controls.Add(Me.LblGroupLengthValue)
        Me.PnlSettings.Controls.Add(Me.BtnGroupLengthPlus)
        Me.PnlSettings.Controls.Add(Me.BtnAudioBox)
        Me.PnlSettings.Controls.Add(Me.BtnAudioPc)
        Me.PnlSettings.Controls.Add(Me.BtnFreqMinus)
        Me.PnlSettings.Controls.Add(Me.LblFreqValue)
        Me.PnlSettings.Controls.Add(Me.BtnFreqPlus)
        Me.PnlSettings.Controls.Add(Me.BtnFarnsMinus)
        Me.PnlSettings.Controls.Add(Me.LblFarnsValue)
        Me.PnlSettings.Controls.Add(Me.BtnFarnsPlus)
        Me.PnlSettings.Controls.Add(Me.BtnTimeoutMinus)
        Me.PnlSettings.Controls.Add(Me.LblTimeoutValue)
        Me.PnlSettings.Controls.Add(Me.BtnTimeoutPlus)
        Me.PnlSettings.Controls.Add(Me.BtnPauseMinus)
        Me.PnlSettings.Controls.Add(Me.LblPauseValue)
        Me.PnlSettings.Controls.Add(Me.BtnPausePlus)
        Me.PnlSettings.Controls.Add(Me.BtnStepUpMinus)
        Me.PnlSettings.Controls.Add(Me.LblStepUpValue)
        Me.PnlSettings.Controls.Add(Me.BtnStepUpPlus)
        Me.PnlSettings.Controls.Add(Me.BtnStepDownMinus)
        Me.PnlSettings.Controls.Add(Me.LblStepDownValue)
        Me.PnlSettings.Controls.Add(Me.BtnStepDownPlus)
        Me.PnlSettings.Controls.Add(Me.BtnPlusAfterMinus)
        Me.PnlSettings.Controls.Add(Me.LblPlusAfterValue)
        Me.PnlSettings.Controls.Add(Me.BtnPlusAfterPlus)
        Me.PnlSettings.Controls.Add(Me.BtnMinusAfterMinus)
        Me.PnlSettings.Controls.Add(Me.LblMinusAfterValue)
        Me.PnlSettings.Controls.Add(Me.BtnMinusAfterPlus)
        Me.PnlSettings.Controls.Add(Me.BtnRepeatsMinus)
        Me.PnlSettings.Controls.Add(Me.LblRepeatsValue)
        Me.PnlSettings.Controls.Add(Me.BtnRepeatsPlus)
        Me.PnlSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlSettings.Location = New System.Drawing.Point(0, 0)
        Me.PnlSettings.Name = "PnlSettings"
        Me.PnlSettings.Size = New System.Drawing.Size(812, 653)
        Me.PnlSettings.TabIndex = 30
        Me.PnlSettings.Visible = False
        '
        'BtnSettingsClose
        '
        Me.BtnSettingsClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnSettingsClose.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.BtnSettingsClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnSettingsClose.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(180, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.BtnSettingsClose.FlatAppearance.BorderSize = 1
        Me.BtnSettingsClose.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(160, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.BtnSettingsClose.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(200, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.BtnSettingsClose.Location = New System.Drawing.Point(782, 8)
        Me.BtnSettingsClose.Name = "BtnSettingsClose"
        Me.BtnSettingsClose.Size = New System.Drawing.Size(22, 22)
        Me.BtnSettingsClose.TabIndex = 31
        Me.BtnSettingsClose.Text = ""
        Me.BtnSettingsClose.UseVisualStyleBackColor = False
        '
        'BtnInputPaddle
        '
        Me.BtnInputPaddle.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Bold)
        Me.BtnInputPaddle.Location = New System.Drawing.Point(16, 58)
        Me.BtnInputPaddle.Name = "BtnInputPaddle"
        Me.BtnInputPaddle.Size = New System.Drawing.Size(68, 30)
        Me.BtnInputPaddle.TabIndex = 32
        Me.BtnInputPaddle.Text = "KEY"
        Me.BtnInputPaddle.UseVisualStyleBackColor = False
        '
        'BtnInputKeyboard
        '
        Me.BtnInputKeyboard.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Bold)
        Me.BtnInputKeyboard.Location = New System.Drawing.Point(92, 58)
        Me.BtnInputKeyboard.Name = "BtnInputKeyboard"
        Me.BtnInputKeyboard.Size = New System.Drawing.Size(68, 30)
        Me.BtnInputKeyboard.TabIndex = 33
        Me.BtnInputKeyboard.Text = "TYPE"
        Me.BtnInputKeyboard.UseVisualStyleBackColor = False
        '
        'BtnTargetCharacters
        '
        Me.BtnTargetCharacters.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnTargetCharacters.FlatAppearance.BorderSize = 1
        Me.BtnTargetCharacters.Font = New System.Drawing.Font("Consolas", 8.5!, System.Drawing.FontStyle.Bold)
        Me.BtnTargetCharacters.Location = New System.Drawing.Point(16, 118)
        Me.BtnTargetCharacters.Name = "BtnTargetCharacters"
        Me.BtnTargetCharacters.Size = New System.Drawing.Size(68, 28)
        Me.BtnTargetCharacters.TabIndex = 34
        Me.BtnTargetCharacters.Text = "CHAR"
        Me.BtnTargetCharacters.UseVisualStyleBackColor = False
        '
        'BtnTargetGroups
        '
        Me.BtnTargetGroups.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnTargetGroups.FlatAppearance.BorderSize = 1
        Me.BtnTargetGroups.Font = New System.Drawing.Font("Consolas", 8.5!, System.Drawing.FontStyle.Bold)
        Me.BtnTargetGroups.Location = New System.Drawing.Point(92, 118)
        Me.BtnTargetGroups.Name = "BtnTargetGroups"
        Me.BtnTargetGroups.Size = New System.Drawing.Size(68, 28)
        Me.BtnTargetGroups.TabIndex = 35
        Me.BtnTargetGroups.Text = "GROUP"
        Me.BtnTargetGroups.UseVisualStyleBackColor = False
        '
        'BtnTargetWords
        '
        Me.BtnTargetWords.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnTargetWords.FlatAppearance.BorderSize = 1
        Me.BtnTargetWords.Font = New System.Drawing.Font("Consolas", 8.5!, System.Drawing.FontStyle.Bold)
        Me.BtnTargetWords.Location = New System.Drawing.Point(16, 152)
        Me.BtnTargetWords.Name = "BtnTargetWords"
        Me.BtnTargetWords.Size = New System.Drawing.Size(68, 28)
        Me.BtnTargetWords.TabIndex = 36
        Me.BtnTargetWords.Text = "WORD"
        Me.BtnTargetWords.UseVisualStyleBackColor = False
        '
        'BtnTargetCallsigns
        '
        Me.BtnTargetCallsigns.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnTargetCallsigns.FlatAppearance.BorderSize = 1
        Me.BtnTargetCallsigns.Font = New System.Drawing.Font("Consolas", 8.5!, System.Drawing.FontStyle.Bold)
        Me.BtnTargetCallsigns.Location = New System.Drawing.Point(92, 152)
        Me.BtnTargetCallsigns.Name = "BtnTargetCallsigns"
        Me.BtnTargetCallsigns.Size = New System.Drawing.Size(68, 28)
        Me.BtnTargetCallsigns.TabIndex = 37
        Me.BtnTargetCallsigns.Text = "CALL"
        Me.BtnTargetCallsigns.UseVisualStyleBackColor = False
        '
        'BtnWordFilePrev
        '
        Me.BtnWordFilePrev.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnWordFilePrev.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnWordFilePrev.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnWordFilePrev.FlatAppearance.BorderSize = 1
        Me.BtnWordFilePrev.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnWordFilePrev.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnWordFilePrev.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnWordFilePrev.Location = New System.Drawing.Point(16, 210)
        Me.BtnWordFilePrev.Name = "BtnWordFilePrev"
        Me.BtnWordFilePrev.Size = New System.Drawing.Size(28, 28)
        Me.BtnWordFilePrev.TabIndex = 38
        Me.BtnWordFilePrev.Text = "<"
        Me.BtnWordFilePrev.UseVisualStyleBackColor = False
        '
        'LblWordFileValue
        '
        Me.LblWordFileValue.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.LblWordFileValue.Font = New System.Drawing.Font("Consolas", 8.5!, System.Drawing.FontStyle.Bold)
        Me.LblWordFileValue.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(215, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.LblWordFileValue.Location = New System.Drawing.Point(48, 210)
        Me.LblWordFileValue.Name = "LblWordFileValue"
        Me.LblWordFileValue.Size = New System.Drawing.Size(80, 28)
        Me.LblWordFileValue.TabIndex = 39
        Me.LblWordFileValue.Text = "WORDS_EN"
        Me.LblWordFileValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BtnWordFileNext
        '
        Me.BtnWordFileNext.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnWordFileNext.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnWordFileNext.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnWordFileNext.FlatAppearance.BorderSize = 1
        Me.BtnWordFileNext.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnWordFileNext.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnWordFileNext.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnWordFileNext.Location = New System.Drawing.Point(132, 210)
        Me.BtnWordFileNext.Name = "BtnWordFileNext"
        Me.BtnWordFileNext.Size = New System.Drawing.Size(28, 28)
        Me.BtnWordFileNext.TabIndex = 40
        Me.BtnWordFileNext.Text = ">"
        Me.BtnWordFileNext.UseVisualStyleBackColor = False
        '
        'BtnGroupLengthMinus
        '
        Me.BtnGroupLengthMinus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnGroupLengthMinus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnGroupLengthMinus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnGroupLengthMinus.FlatAppearance.BorderSize = 1
        Me.BtnGroupLengthMinus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnGroupLengthMinus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnGroupLengthMinus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnGroupLengthMinus.Location = New System.Drawing.Point(16, 270)
        Me.BtnGroupLengthMinus.Name = "BtnGroupLengthMinus"
        Me.BtnGroupLengthMinus.Size = New System.Drawing.Size(36, 28)
        Me.BtnGroupLengthMinus.TabIndex = 41
        Me.BtnGroupLengthMinus.Text = "−"
        Me.BtnGroupLengthMinus.UseVisualStyleBackColor = False
        '
        'LblGroupLengthValue
        '
        Me.LblGroupLengthValue.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.LblGroupLengthValue.Font = New System.Drawing.Font("Consolas", 13.0!, System.Drawing.FontStyle.Bold)
        Me.LblGroupLengthValue.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(215, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.LblGroupLengthValue.Location = New System.Drawing.Point(60, 270)
        Me.LblGroupLengthValue.Name = "LblGroupLengthValue"
        Me.LblGroupLengthValue.Size = New System.Drawing.Size(60, 28)
        Me.LblGroupLengthValue.TabIndex = 42
        Me.LblGroupLengthValue.Text = "3"
        Me.LblGroupLengthValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BtnGroupLengthPlus
        '
        Me.BtnGroupLengthPlus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnGroupLengthPlus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnGroupLengthPlus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnGroupLengthPlus.FlatAppearance.BorderSize = 1
        Me.BtnGroupLengthPlus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnGroupLengthPlus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnGroupLengthPlus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnGroupLengthPlus.Location = New System.Drawing.Point(124, 270)
        Me.BtnGroupLengthPlus.Name = "BtnGroupLengthPlus"
        Me.BtnGroupLengthPlus.Size = New System.Drawing.Size(36, 28)
        Me.BtnGroupLengthPlus.TabIndex = 43
        Me.BtnGroupLengthPlus.Text = "+"
        Me.BtnGroupLengthPlus.UseVisualStyleBackColor = False
        '
        'BtnAudioBox
        '
        Me.BtnAudioBox.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnAudioBox.FlatAppearance.BorderSize = 1
        Me.BtnAudioBox.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Bold)
        Me.BtnAudioBox.Location = New System.Drawing.Point(232, 58)
        Me.BtnAudioBox.Name = "BtnAudioBox"
        Me.BtnAudioBox.Size = New System.Drawing.Size(68, 30)
        Me.BtnAudioBox.TabIndex = 44
        Me.BtnAudioBox.Text = "BOX"
        Me.BtnAudioBox.UseVisualStyleBackColor = False
        '
        'BtnAudioPc
        '
        Me.BtnAudioPc.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnAudioPc.FlatAppearance.BorderSize = 1
        Me.BtnAudioPc.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Bold)
        Me.BtnAudioPc.Location = New System.Drawing.Point(308, 58)
        Me.BtnAudioPc.Name = "BtnAudioPc"
        Me.BtnAudioPc.Size = New System.Drawing.Size(68, 30)
        Me.BtnAudioPc.TabIndex = 45
        Me.BtnAudioPc.Text = "PC"
        Me.BtnAudioPc.UseVisualStyleBackColor = False
        '
        'BtnFreqMinus
        '
        Me.BtnFreqMinus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnFreqMinus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnFreqMinus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnFreqMinus.FlatAppearance.BorderSize = 1
        Me.BtnFreqMinus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnFreqMinus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnFreqMinus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnFreqMinus.Location = New System.Drawing.Point(232, 118)
        Me.BtnFreqMinus.Name = "BtnFreqMinus"
        Me.BtnFreqMinus.Size = New System.Drawing.Size(36, 28)
        Me.BtnFreqMinus.TabIndex = 46
        Me.BtnFreqMinus.Text = "−"
        Me.BtnFreqMinus.UseVisualStyleBackColor = False
        '
        'LblFreqValue
        '
        Me.LblFreqValue.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.LblFreqValue.Font = New System.Drawing.Font("Consolas", 10.0!, System.Drawing.FontStyle.Bold)
        Me.LblFreqValue.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(215, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.LblFreqValue.Location = New System.Drawing.Point(272, 118)
        Me.LblFreqValue.Name = "LblFreqValue"
        Me.LblFreqValue.Size = New System.Drawing.Size(64, 28)
        Me.LblFreqValue.TabIndex = 47
        Me.LblFreqValue.Text = "600 Hz"
        Me.LblFreqValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BtnFreqPlus
        '
        Me.BtnFreqPlus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnFreqPlus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnFreqPlus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnFreqPlus.FlatAppearance.BorderSize = 1
        Me.BtnFreqPlus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnFreqPlus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnFreqPlus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnFreqPlus.Location = New System.Drawing.Point(340, 118)
        Me.BtnFreqPlus.Name = "BtnFreqPlus"
        Me.BtnFreqPlus.Size = New System.Drawing.Size(36, 28)
        Me.BtnFreqPlus.TabIndex = 48
        Me.BtnFreqPlus.Text = "+"
        Me.BtnFreqPlus.UseVisualStyleBackColor = False
        '
        'BtnFarnsMinus
        '
        Me.BtnFarnsMinus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnFarnsMinus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnFarnsMinus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnFarnsMinus.FlatAppearance.BorderSize = 1
        Me.BtnFarnsMinus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnFarnsMinus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnFarnsMinus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnFarnsMinus.Location = New System.Drawing.Point(232, 178)
        Me.BtnFarnsMinus.Name = "BtnFarnsMinus"
        Me.BtnFarnsMinus.Size = New System.Drawing.Size(36, 28)
        Me.BtnFarnsMinus.TabIndex = 49
        Me.BtnFarnsMinus.Text = "−"
        Me.BtnFarnsMinus.UseVisualStyleBackColor = False
        '
        'LblFarnsValue
        '
        Me.LblFarnsValue.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.LblFarnsValue.Font = New System.Drawing.Font("Consolas", 10.0!, System.Drawing.FontStyle.Bold)
        Me.LblFarnsValue.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(215, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.LblFarnsValue.Location = New System.Drawing.Point(272, 178)
        Me.LblFarnsValue.Name = "LblFarnsValue"
        Me.LblFarnsValue.Size = New System.Drawing.Size(64, 28)
        Me.LblFarnsValue.TabIndex = 50
        Me.LblFarnsValue.Text = "OFF"
        Me.LblFarnsValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BtnFarnsPlus
        '
        Me.BtnFarnsPlus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnFarnsPlus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnFarnsPlus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnFarnsPlus.FlatAppearance.BorderSize = 1
        Me.BtnFarnsPlus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnFarnsPlus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnFarnsPlus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnFarnsPlus.Location = New System.Drawing.Point(340, 178)
        Me.BtnFarnsPlus.Name = "BtnFarnsPlus"
        Me.BtnFarnsPlus.Size = New System.Drawing.Size(36, 28)
        Me.BtnFarnsPlus.TabIndex = 51
        Me.BtnFarnsPlus.Text = "+"
        Me.BtnFarnsPlus.UseVisualStyleBackColor = False
        '
        'BtnTimeoutMinus
        '
        Me.BtnTimeoutMinus.Location = New System.Drawing.Point(232, 238)
        Me.BtnTimeoutMinus.Name = "BtnTimeoutMinus"
        Me.BtnTimeoutMinus.Size = New System.Drawing.Size(36, 28)
        Me.BtnTimeoutMinus.TabIndex = 52
        Me.BtnTimeoutMinus.Text = "−"
        Me.BtnTimeoutMinus.AccessibleName = "Shorter answer timeout"
        '
        'LblTimeoutValue
        '
        Me.LblTimeoutValue.BackColor = ClassRemoteControlV2Theme.Surface
        Me.LblTimeoutValue.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        Me.LblTimeoutValue.Font = New System.Drawing.Font("Consolas", 10.0!, System.Drawing.FontStyle.Bold)
        Me.LblTimeoutValue.Location = New System.Drawing.Point(272, 238)
        Me.LblTimeoutValue.Name = "LblTimeoutValue"
        Me.LblTimeoutValue.Size = New System.Drawing.Size(76, 28)
        Me.LblTimeoutValue.TabIndex = 53
        Me.LblTimeoutValue.Text = "3000 ms"
        Me.LblTimeoutValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BtnTimeoutPlus
        '
        Me.BtnTimeoutPlus.Location = New System.Drawing.Point(352, 238)
        Me.BtnTimeoutPlus.Name = "BtnTimeoutPlus"
        Me.BtnTimeoutPlus.Size = New System.Drawing.Size(36, 28)
        Me.BtnTimeoutPlus.TabIndex = 54
        Me.BtnTimeoutPlus.Text = "+"
        Me.BtnTimeoutPlus.AccessibleName = "Longer answer timeout"
        '
        'BtnPauseMinus
        '
        Me.BtnPauseMinus.Location = New System.Drawing.Point(232, 302)
        Me.BtnPauseMinus.Name = "BtnPauseMinus"
        Me.BtnPauseMinus.Size = New System.Drawing.Size(36, 28)
        Me.BtnPauseMinus.TabIndex = 71
        Me.BtnPauseMinus.Text = "−"
        Me.BtnPauseMinus.AccessibleName = "Shorter pause after answer"
        '
        'LblPauseValue
        '
        Me.LblPauseValue.BackColor = ClassRemoteControlV2Theme.Surface
        Me.LblPauseValue.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        Me.LblPauseValue.Font = New System.Drawing.Font("Consolas", 10.0!, System.Drawing.FontStyle.Bold)
        Me.LblPauseValue.Location = New System.Drawing.Point(272, 302)
        Me.LblPauseValue.Name = "LblPauseValue"
        Me.LblPauseValue.Size = New System.Drawing.Size(76, 28)
        Me.LblPauseValue.TabIndex = 72
        Me.LblPauseValue.Text = "900 ms"
        Me.LblPauseValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BtnPausePlus
        '
        Me.BtnPausePlus.Location = New System.Drawing.Point(352, 302)
        Me.BtnPausePlus.Name = "BtnPausePlus"
        Me.BtnPausePlus.Size = New System.Drawing.Size(36, 28)
        Me.BtnPausePlus.TabIndex = 73
        Me.BtnPausePlus.Text = "+"
        Me.BtnPausePlus.AccessibleName = "Longer pause after answer"
        '
        'BtnStepUpMinus
        '
        Me.BtnStepUpMinus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnStepUpMinus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnStepUpMinus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnStepUpMinus.FlatAppearance.BorderSize = 1
        Me.BtnStepUpMinus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnStepUpMinus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnStepUpMinus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnStepUpMinus.Location = New System.Drawing.Point(448, 58)
        Me.BtnStepUpMinus.Name = "BtnStepUpMinus"
        Me.BtnStepUpMinus.Size = New System.Drawing.Size(36, 28)
        Me.BtnStepUpMinus.TabIndex = 55
        Me.BtnStepUpMinus.Text = "−"
        Me.BtnStepUpMinus.UseVisualStyleBackColor = False
        '
        'LblStepUpValue
        '
        Me.LblStepUpValue.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.LblStepUpValue.Font = New System.Drawing.Font("Consolas", 13.0!, System.Drawing.FontStyle.Bold)
        Me.LblStepUpValue.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(215, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.LblStepUpValue.Location = New System.Drawing.Point(488, 58)
        Me.LblStepUpValue.Name = "LblStepUpValue"
        Me.LblStepUpValue.Size = New System.Drawing.Size(60, 28)
        Me.LblStepUpValue.TabIndex = 56
        Me.LblStepUpValue.Text = "1"
        Me.LblStepUpValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BtnStepUpPlus
        '
        Me.BtnStepUpPlus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnStepUpPlus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnStepUpPlus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnStepUpPlus.FlatAppearance.BorderSize = 1
        Me.BtnStepUpPlus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnStepUpPlus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnStepUpPlus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnStepUpPlus.Location = New System.Drawing.Point(548, 58)
        Me.BtnStepUpPlus.Name = "BtnStepUpPlus"
        Me.BtnStepUpPlus.Size = New System.Drawing.Size(36, 28)
        Me.BtnStepUpPlus.TabIndex = 57
        Me.BtnStepUpPlus.Text = "+"
        Me.BtnStepUpPlus.UseVisualStyleBackColor = False
        '
        'BtnStepDownMinus
        '
        Me.BtnStepDownMinus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnStepDownMinus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnStepDownMinus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnStepDownMinus.FlatAppearance.BorderSize = 1
        Me.BtnStepDownMinus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnStepDownMinus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnStepDownMinus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnStepDownMinus.Location = New System.Drawing.Point(448, 118)
        Me.BtnStepDownMinus.Name = "BtnStepDownMinus"
        Me.BtnStepDownMinus.Size = New System.Drawing.Size(36, 28)
        Me.BtnStepDownMinus.TabIndex = 58
        Me.BtnStepDownMinus.Text = "−"
        Me.BtnStepDownMinus.UseVisualStyleBackColor = False
        '
        'LblStepDownValue
        '
        Me.LblStepDownValue.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.LblStepDownValue.Font = New System.Drawing.Font("Consolas", 13.0!, System.Drawing.FontStyle.Bold)
        Me.LblStepDownValue.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(215, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.LblStepDownValue.Location = New System.Drawing.Point(488, 118)
        Me.LblStepDownValue.Name = "LblStepDownValue"
        Me.LblStepDownValue.Size = New System.Drawing.Size(60, 28)
        Me.LblStepDownValue.TabIndex = 59
        Me.LblStepDownValue.Text = "1"
        Me.LblStepDownValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BtnStepDownPlus
        '
        Me.BtnStepDownPlus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnStepDownPlus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnStepDownPlus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnStepDownPlus.FlatAppearance.BorderSize = 1
        Me.BtnStepDownPlus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnStepDownPlus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnStepDownPlus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnStepDownPlus.Location = New System.Drawing.Point(548, 118)
        Me.BtnStepDownPlus.Name = "BtnStepDownPlus"
        Me.BtnStepDownPlus.Size = New System.Drawing.Size(36, 28)
        Me.BtnStepDownPlus.TabIndex = 60
        Me.BtnStepDownPlus.Text = "+"
        Me.BtnStepDownPlus.UseVisualStyleBackColor = False
        '
        'BtnPlusAfterMinus
        '
        Me.BtnPlusAfterMinus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnPlusAfterMinus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnPlusAfterMinus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnPlusAfterMinus.FlatAppearance.BorderSize = 1
        Me.BtnPlusAfterMinus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnPlusAfterMinus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnPlusAfterMinus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnPlusAfterMinus.Location = New System.Drawing.Point(448, 178)
        Me.BtnPlusAfterMinus.Name = "BtnPlusAfterMinus"
        Me.BtnPlusAfterMinus.Size = New System.Drawing.Size(36, 28)
        Me.BtnPlusAfterMinus.TabIndex = 61
        Me.BtnPlusAfterMinus.Text = "−"
        Me.BtnPlusAfterMinus.UseVisualStyleBackColor = False
        '
        'LblPlusAfterValue
        '
        Me.LblPlusAfterValue.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.LblPlusAfterValue.Font = New System.Drawing.Font("Consolas", 13.0!, System.Drawing.FontStyle.Bold)
        Me.LblPlusAfterValue.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(215, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.LblPlusAfterValue.Location = New System.Drawing.Point(488, 178)
        Me.LblPlusAfterValue.Name = "LblPlusAfterValue"
        Me.LblPlusAfterValue.Size = New System.Drawing.Size(60, 28)
        Me.LblPlusAfterValue.TabIndex = 62
        Me.LblPlusAfterValue.Text = "1"
        Me.LblPlusAfterValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BtnPlusAfterPlus
        '
        Me.BtnPlusAfterPlus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnPlusAfterPlus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnPlusAfterPlus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnPlusAfterPlus.FlatAppearance.BorderSize = 1
        Me.BtnPlusAfterPlus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnPlusAfterPlus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnPlusAfterPlus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnPlusAfterPlus.Location = New System.Drawing.Point(548, 178)
        Me.BtnPlusAfterPlus.Name = "BtnPlusAfterPlus"
        Me.BtnPlusAfterPlus.Size = New System.Drawing.Size(36, 28)
        Me.BtnPlusAfterPlus.TabIndex = 63
        Me.BtnPlusAfterPlus.Text = "+"
        Me.BtnPlusAfterPlus.UseVisualStyleBackColor = False
        '
        'BtnMinusAfterMinus
        '
        Me.BtnMinusAfterMinus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnMinusAfterMinus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnMinusAfterMinus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnMinusAfterMinus.FlatAppearance.BorderSize = 1
        Me.BtnMinusAfterMinus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnMinusAfterMinus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnMinusAfterMinus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnMinusAfterMinus.Location = New System.Drawing.Point(448, 238)
        Me.BtnMinusAfterMinus.Name = "BtnMinusAfterMinus"
        Me.BtnMinusAfterMinus.Size = New System.Drawing.Size(36, 28)
        Me.BtnMinusAfterMinus.TabIndex = 64
        Me.BtnMinusAfterMinus.Text = "−"
        Me.BtnMinusAfterMinus.UseVisualStyleBackColor = False
        '
        'LblMinusAfterValue
        '
        Me.LblMinusAfterValue.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.LblMinusAfterValue.Font = New System.Drawing.Font("Consolas", 13.0!, System.Drawing.FontStyle.Bold)
        Me.LblMinusAfterValue.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(215, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.LblMinusAfterValue.Location = New System.Drawing.Point(488, 238)
        Me.LblMinusAfterValue.Name = "LblMinusAfterValue"
        Me.LblMinusAfterValue.Size = New System.Drawing.Size(60, 28)
        Me.LblMinusAfterValue.TabIndex = 65
        Me.LblMinusAfterValue.Text = "1"
        Me.LblMinusAfterValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BtnMinusAfterPlus
        '
        Me.BtnMinusAfterPlus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnMinusAfterPlus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnMinusAfterPlus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnMinusAfterPlus.FlatAppearance.BorderSize = 1
        Me.BtnMinusAfterPlus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnMinusAfterPlus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnMinusAfterPlus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnMinusAfterPlus.Location = New System.Drawing.Point(548, 238)
        Me.BtnMinusAfterPlus.Name = "BtnMinusAfterPlus"
        Me.BtnMinusAfterPlus.Size = New System.Drawing.Size(36, 28)
        Me.BtnMinusAfterPlus.TabIndex = 66
        Me.BtnMinusAfterPlus.Text = "+"
        Me.BtnMinusAfterPlus.UseVisualStyleBackColor = False
        '
        'BtnRepeatsMinus
        '
        Me.BtnRepeatsMinus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnRepeatsMinus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnRepeatsMinus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnRepeatsMinus.FlatAppearance.BorderSize = 1
        Me.BtnRepeatsMinus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnRepeatsMinus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnRepeatsMinus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnRepeatsMinus.Location = New System.Drawing.Point(448, 298)
        Me.BtnRepeatsMinus.Name = "BtnRepeatsMinus"
        Me.BtnRepeatsMinus.Size = New System.Drawing.Size(36, 28)
        Me.BtnRepeatsMinus.TabIndex = 67
        Me.BtnRepeatsMinus.Text = "−"
        Me.BtnRepeatsMinus.UseVisualStyleBackColor = False
        '
        'LblRepeatsValue
        '
        Me.LblRepeatsValue.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.LblRepeatsValue.Font = New System.Drawing.Font("Consolas", 13.0!, System.Drawing.FontStyle.Bold)
        Me.LblRepeatsValue.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(215, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.LblRepeatsValue.Location = New System.Drawing.Point(488, 298)
        Me.LblRepeatsValue.Name = "LblRepeatsValue"
        Me.LblRepeatsValue.Size = New System.Drawing.Size(60, 28)
        Me.LblRepeatsValue.TabIndex = 68
        Me.LblRepeatsValue.Text = "0"
        Me.LblRepeatsValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BtnRepeatsPlus
        '
        Me.BtnRepeatsPlus.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnRepeatsPlus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnRepeatsPlus.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.BtnRepeatsPlus.FlatAppearance.BorderSize = 1
        Me.BtnRepeatsPlus.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnRepeatsPlus.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnRepeatsPlus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BtnRepeatsPlus.Location = New System.Drawing.Point(548, 298)
        Me.BtnRepeatsPlus.Name = "BtnRepeatsPlus"
        Me.BtnRepeatsPlus.Size = New System.Drawing.Size(36, 28)
        Me.BtnRepeatsPlus.TabIndex = 69
        Me.BtnRepeatsPlus.Text = "+"
        Me.BtnRepeatsPlus.UseVisualStyleBackColor = False
        '
        'TimerGame
        '
        Me.TimerGame.Interval = 30
        '
        'TimerKeying
        '
        Me.TimerKeying.Interval = 350
        '
        'PnlInputMode
        '
        Me.PnlInputMode.Name = "PnlInputMode"
        Me.PnlInputMode.Location = New System.Drawing.Point(8, 394)
        Me.PnlInputMode.Size = New System.Drawing.Size(144, 60)
        Me.PnlInputMode.TabIndex = 0
        Me.PnlInputMode.AccessibleName = "Answer input method"
        Me.PnlInputMode.Controls.Add(Me.LblInputMode)
        Me.PnlInputMode.Controls.Add(Me.BtnInputKeyboard)
        Me.PnlInputMode.Controls.Add(Me.BtnInputPaddle)
        Me.LblInputMode.Name = "LblInputMode"
        Me.LblInputMode.Location = New System.Drawing.Point(0, 0)
        Me.LblInputMode.Size = New System.Drawing.Size(144, 16)
        Me.LblInputMode.Font = New System.Drawing.Font("Segoe UI", 8.0!)
        Me.LblInputMode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.LblInputMode.Text = "Answer by"
        Me.BtnInputKeyboard.Location = New System.Drawing.Point(0, 16)
        Me.BtnInputPaddle.Location = New System.Drawing.Point(74, 16)
        Me.BtnInputKeyboard.Size = New System.Drawing.Size(70, 44)
        Me.BtnInputPaddle.Size = New System.Drawing.Size(70, 44)
        Me.BtnInputKeyboard.TabIndex = 0
        Me.BtnInputPaddle.TabIndex = 1
        Me.BtnInputKeyboard.AccessibleName = "TYPE: answer using the keyboard"
        Me.BtnInputPaddle.AccessibleName = "KEY: answer using the OpenShack Box"
        '
        'FormCwSummit
        '
        Me.SplitMain.TabIndex = 1
        Me.ClientSize = New System.Drawing.Size(980, 702)
        Me.Controls.Add(Me.SplitMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.DoubleBuffered = True
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(820, 702)
        Me.Name = "FormCwSummit"
        Me.Padding = New System.Windows.Forms.Padding(3, 46, 3, 3)
        Me.Text = "CW Summit"
        Me.SplitMain.Panel1.ResumeLayout(False)
        Me.SplitMain.Panel2.ResumeLayout(False)
        CType(Me.TrkVolume, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SplitMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitMain.ResumeLayout(False)
        Me.PnlSettings.ResumeLayout(False)
        Me.PnlLeft.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
