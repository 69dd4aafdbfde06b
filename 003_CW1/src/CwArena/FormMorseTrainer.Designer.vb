Namespace CW1
Partial Class FormMorseTrainer
    Inherits ClassRemoteControlV2FormBase
    ''' <summary>Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.</summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.SplitMain = New System.Windows.Forms.SplitContainer()
        Me.BoxKeyerPanel = New ClassBoxKeyerPanel()
        Me.TlpLeft = New System.Windows.Forms.TableLayoutPanel()
        Me.LblLessonTitle = New System.Windows.Forms.Label()
        Me.LblLessonChars = New System.Windows.Forms.Label()
        Me.PnlNewChar = New System.Windows.Forms.Panel()
        Me.LblProgressTitle = New System.Windows.Forms.Label()
        Me.PnlProgress = New ClassCharacterProgressPanel()
        Me.LblConnectionTitle = New System.Windows.Forms.Label()
        Me.LblConnectionStatus = New System.Windows.Forms.Label()
        Me.BtnConnect = New ClassRemoteControlV2RigButton()
        Me.PnlRight = New System.Windows.Forms.Panel()
        Me.FlpTopButtons = New System.Windows.Forms.FlowLayoutPanel()
        Me.BtnStartStop = New ClassRemoteControlV2RigButton()
        Me.BtnSettings = New ClassRemoteControlV2RigButton()
        Me.BtnLessons = New ClassRemoteControlV2RigButton()
        Me.BtnAlphabet = New ClassRemoteControlV2RigButton()
        Me.BtnGame = New ClassRemoteControlV2RigButton()
        Me.BtnGameSummit = New ClassRemoteControlV2RigButton()
        Me.NumCharWpm = New ClassRemoteControlV2Stepper()
        Me.NumEffWpm = New ClassRemoteControlV2Stepper()
        Me.NumGroupLength = New ClassRemoteControlV2Stepper()
        Me.LblLandingInfo = New System.Windows.Forms.Label()
        Me.PnlProgressSummary = New ClassMorseTrainerProgressCard()
        Me.FlpAudioControls = New System.Windows.Forms.FlowLayoutPanel()
        Me.BtnRepeat = New ClassRemoteControlV2RigButton()
        Me.BtnSkip = New ClassRemoteControlV2RigButton()
        Me.LblPrompt = New System.Windows.Forms.Label()
        Me.LblInputInstruction = New System.Windows.Forms.Label()
        Me.TxtInput = New System.Windows.Forms.TextBox()
        Me.LblKeyingStatus = New System.Windows.Forms.Label()
        Me.LblFeedback = New ClassMorsePatternLabel()
        Me.PnlCopyDiff = New ClassTrainerCopyDiffPanel()
        Me.PnlHistoryRail = New ClassTrainerDiffHistoryPanel()
        Me.PnlKeyingStrip = New ClassTrainerKeyingStrip()
        Me.GrpKeyingTiming = New System.Windows.Forms.GroupBox()
        Me.LblKeyDashes = New System.Windows.Forms.Label()
        Me.PbKeyDashes = New System.Windows.Forms.ProgressBar()
        Me.LblKeyInside = New System.Windows.Forms.Label()
        Me.PbKeyInside = New System.Windows.Forms.ProgressBar()
        Me.LblKeySpeed = New System.Windows.Forms.Label()
        Me.LblKeyUneven = New System.Windows.Forms.Label()
        Me.LblSessionStats = New System.Windows.Forms.Label()
        Me.PnlSessionComplete = New ClassRemoteControlV2CardPanel()
        Me.TlpSessionComplete = New System.Windows.Forms.TableLayoutPanel()
        Me.LblSessionCompleteTitle = New System.Windows.Forms.Label()
        Me.LblSessionCompleteSummary = New ClassMorsePatternLabel()
        Me.PnlSessionReport = New ClassTrainerSessionReportPanel()
        Me.FlpSessionButtons = New System.Windows.Forms.FlowLayoutPanel()
        Me.BtnSessionContinue = New ClassRemoteControlV2RigButton()
        Me.BtnNextLesson = New ClassRemoteControlV2RigButton()
        Me.BtnDrill = New ClassRemoteControlV2RigButton()
        Me.BtnSessionEnd = New ClassRemoteControlV2RigButton()
        Me.TimerKeyingTimeout = New System.Windows.Forms.Timer(Me.components)
        Me.SwReadMode = New ClassRemoteControlV2CheckBox()
        CType(Me.SplitMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpKeyingTiming.SuspendLayout()
        Me.SplitMain.Panel1.SuspendLayout()
        Me.SplitMain.Panel2.SuspendLayout()
        Me.SplitMain.SuspendLayout()
        Me.TlpLeft.SuspendLayout()
        Me.PnlRight.SuspendLayout()
        Me.FlpTopButtons.SuspendLayout()
        Me.FlpAudioControls.SuspendLayout()
        Me.PnlSessionComplete.SuspendLayout()
        Me.TlpSessionComplete.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitMain
        '
        Me.SplitMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.SplitMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitMain.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitMain.Location = New System.Drawing.Point(3, 46)
        Me.SplitMain.Name = "SplitMain"
        '
        'SplitMain.Panel1
        '
        Me.SplitMain.Panel1.Controls.Add(Me.TlpLeft)
        Me.SplitMain.Panel1MinSize = 260
        '
        'SplitMain.Panel2
        '
        Me.SplitMain.Panel2.Controls.Add(Me.PnlRight)
        Me.SplitMain.Size = New System.Drawing.Size(994, 633)
        Me.SplitMain.SplitterDistance = 280
        Me.SplitMain.TabIndex = 0
        '
        'TlpLeft
        '
        Me.TlpLeft.ColumnCount = 1
        Me.TlpLeft.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TlpLeft.Controls.Add(Me.LblLessonTitle, 0, 0)
        Me.TlpLeft.Controls.Add(Me.LblLessonChars, 0, 1)
        Me.TlpLeft.Controls.Add(Me.PnlNewChar, 0, 2)
        Me.TlpLeft.Controls.Add(Me.LblProgressTitle, 0, 3)
        Me.TlpLeft.Controls.Add(Me.PnlProgress, 0, 4)
        Me.TlpLeft.Controls.Add(Me.BoxKeyerPanel, 0, 5)
        Me.TlpLeft.Controls.Add(Me.LblConnectionTitle, 0, 6)
        Me.TlpLeft.Controls.Add(Me.LblConnectionStatus, 0, 7)
        Me.TlpLeft.Controls.Add(Me.BtnConnect, 0, 8)
        Me.TlpLeft.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TlpLeft.Location = New System.Drawing.Point(0, 0)
        Me.TlpLeft.Name = "TlpLeft"
        Me.TlpLeft.Padding = New System.Windows.Forms.Padding(8, 6, 8, 6)
        Me.TlpLeft.RowCount = 9
        Me.TlpLeft.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpLeft.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpLeft.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 38.0!))
        Me.TlpLeft.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpLeft.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TlpLeft.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpLeft.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpLeft.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpLeft.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpLeft.Size = New System.Drawing.Size(280, 633)
        Me.TlpLeft.TabIndex = 0
        '
        'LblLessonTitle
        '
        Me.LblLessonTitle.AutoSize = True
        Me.LblLessonTitle.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.LblLessonTitle.Location = New System.Drawing.Point(11, 14)
        Me.LblLessonTitle.Margin = New System.Windows.Forms.Padding(3, 8, 3, 3)
        Me.LblLessonTitle.Name = "LblLessonTitle"
        Me.LblLessonTitle.Size = New System.Drawing.Size(75, 24)
        Me.LblLessonTitle.TabIndex = 0
        Me.LblLessonTitle.Text = "LESSON"
        '
        'LblLessonChars
        '
        Me.LblLessonChars.AutoSize = True
        Me.LblLessonChars.Font = New System.Drawing.Font("Segoe UI", 15.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblLessonChars.Location = New System.Drawing.Point(11, 44)
        Me.LblLessonChars.Margin = New System.Windows.Forms.Padding(3)
        Me.LblLessonChars.Name = "LblLessonChars"
        Me.LblLessonChars.Size = New System.Drawing.Size(104, 19)
        Me.LblLessonChars.TabIndex = 1
        Me.LblLessonChars.Text = "Lesson 1: K, M"
        '
        'PnlNewChar
        '
        Me.PnlNewChar.BackColor = System.Drawing.Color.Transparent
        Me.PnlNewChar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlNewChar.Margin = New System.Windows.Forms.Padding(3, 2, 3, 6)
        Me.PnlNewChar.MinimumSize = New System.Drawing.Size(0, 32)
        Me.PnlNewChar.Name = "PnlNewChar"
        Me.PnlNewChar.TabIndex = 7
        '
        'LblProgressTitle
        '
        Me.LblProgressTitle.AutoSize = True
        Me.LblProgressTitle.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.LblProgressTitle.Location = New System.Drawing.Point(11, 78)
        Me.LblProgressTitle.Margin = New System.Windows.Forms.Padding(3, 12, 3, 3)
        Me.LblProgressTitle.Name = "LblProgressTitle"
        Me.LblProgressTitle.Size = New System.Drawing.Size(101, 24)
        Me.LblProgressTitle.TabIndex = 2
        Me.LblProgressTitle.Text = "PROGRESS"
        '
        'PnlProgress
        '
        Me.PnlProgress.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlProgress.ForeColor = System.Drawing.Color.FromArgb(CType(CType(215, Byte), Integer), CType(CType(216, Byte), Integer), CType(CType(222, Byte), Integer))
        Me.PnlProgress.Location = New System.Drawing.Point(11, 108)
        Me.PnlProgress.Name = "PnlProgress"
        Me.PnlProgress.Size = New System.Drawing.Size(258, 410)
        Me.PnlProgress.TabIndex = 3
        Me.PnlProgress.TabStop = False
        '
        'BoxKeyerPanel
        '
        Me.BoxKeyerPanel.Name = "BoxKeyerPanel"
        Me.BoxKeyerPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BoxKeyerPanel.Size = New System.Drawing.Size(258, 34)
        Me.BoxKeyerPanel.Margin = New System.Windows.Forms.Padding(3, 6, 3, 3)
        Me.BoxKeyerPanel.Visible = False
        Me.BoxKeyerPanel.TabIndex = 4
        '
        'LblConnectionTitle
        '
        Me.LblConnectionTitle.AutoSize = True
        Me.LblConnectionTitle.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.LblConnectionTitle.Location = New System.Drawing.Point(11, 529)
        Me.LblConnectionTitle.Margin = New System.Windows.Forms.Padding(3, 12, 3, 3)
        Me.LblConnectionTitle.Name = "LblConnectionTitle"
        Me.LblConnectionTitle.Size = New System.Drawing.Size(41, 24)
        Me.LblConnectionTitle.TabIndex = 4
        Me.LblConnectionTitle.Text = "BOX"
        '
        'LblConnectionStatus
        '
        Me.LblConnectionStatus.AutoSize = True
        Me.LblConnectionStatus.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblConnectionStatus.Location = New System.Drawing.Point(11, 559)
        Me.LblConnectionStatus.Margin = New System.Windows.Forms.Padding(3)
        Me.LblConnectionStatus.Name = "LblConnectionStatus"
        Me.LblConnectionStatus.Size = New System.Drawing.Size(90, 17)
        Me.LblConnectionStatus.TabIndex = 5
        Me.LblConnectionStatus.Text = "not connected"
        '
        'BtnConnect
        '
        Me.BtnConnect.Location = New System.Drawing.Point(11, 585)
        Me.BtnConnect.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.BtnConnect.Name = "BtnConnect"
        Me.BtnConnect.Size = New System.Drawing.Size(89, 36)
        Me.BtnConnect.TabIndex = 6
        Me.BtnConnect.Caption = "Connect"
        '
        'PnlRight
        '
        Me.PnlRight.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.PnlRight.Controls.Add(Me.FlpTopButtons)
        Me.PnlRight.Controls.Add(Me.NumCharWpm)
        Me.PnlRight.Controls.Add(Me.NumEffWpm)
        Me.PnlRight.Controls.Add(Me.NumGroupLength)
        Me.PnlRight.Controls.Add(Me.SwReadMode)
        Me.PnlRight.Controls.Add(Me.LblLandingInfo)
        Me.PnlRight.Controls.Add(Me.PnlProgressSummary)
        Me.PnlRight.Controls.Add(Me.FlpAudioControls)
        Me.PnlRight.Controls.Add(Me.LblPrompt)
        Me.PnlRight.Controls.Add(Me.PnlCopyDiff)
        Me.PnlRight.Controls.Add(Me.LblInputInstruction)
        Me.PnlRight.Controls.Add(Me.TxtInput)
        Me.PnlRight.Controls.Add(Me.LblKeyingStatus)
        Me.PnlRight.Controls.Add(Me.LblFeedback)
        Me.PnlRight.Controls.Add(Me.PnlHistoryRail)
        Me.PnlRight.Controls.Add(Me.PnlKeyingStrip)
        Me.PnlRight.Controls.Add(Me.GrpKeyingTiming)
        Me.PnlRight.Controls.Add(Me.LblSessionStats)
        Me.PnlRight.Controls.Add(Me.PnlSessionComplete)
        Me.PnlRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlRight.Location = New System.Drawing.Point(0, 0)
        Me.PnlRight.Name = "PnlRight"
        Me.PnlRight.Size = New System.Drawing.Size(710, 633)
        Me.PnlRight.TabIndex = 0
        '
        'FlpTopButtons
        '
        Me.FlpTopButtons.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FlpTopButtons.AutoSize = True
        Me.FlpTopButtons.Controls.Add(Me.BtnStartStop)
        Me.FlpTopButtons.Controls.Add(Me.BtnSettings)
        Me.FlpTopButtons.Controls.Add(Me.BtnLessons)
        Me.FlpTopButtons.Controls.Add(Me.BtnAlphabet)
        Me.FlpTopButtons.Controls.Add(Me.BtnGame)
        Me.FlpTopButtons.Controls.Add(Me.BtnGameSummit)
        Me.FlpTopButtons.Location = New System.Drawing.Point(8, 6)
        Me.FlpTopButtons.Margin = New System.Windows.Forms.Padding(0)
        Me.FlpTopButtons.Name = "FlpTopButtons"
        Me.FlpTopButtons.Size = New System.Drawing.Size(694, 48)
        Me.FlpTopButtons.TabIndex = 0
        '
        'BtnStartStop
        '
        Me.BtnStartStop.Location = New System.Drawing.Point(4, 6)
        Me.BtnStartStop.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnStartStop.Name = "BtnStartStop"
        Me.BtnStartStop.Size = New System.Drawing.Size(118, 36)
        Me.BtnStartStop.TabIndex = 0
        Me.BtnStartStop.Caption = "Start Session"
        '
        'BtnSettings
        '
        Me.BtnSettings.Location = New System.Drawing.Point(142, 6)
        Me.BtnSettings.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnSettings.Name = "BtnSettings"
        Me.BtnSettings.Size = New System.Drawing.Size(90, 36)
        Me.BtnSettings.TabIndex = 1
        Me.BtnSettings.Caption = "Settings"
        '
        'BtnLessons
        '
        Me.BtnLessons.Location = New System.Drawing.Point(240, 6)
        Me.BtnLessons.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnLessons.Name = "BtnLessons"
        Me.BtnLessons.Size = New System.Drawing.Size(85, 36)
        Me.BtnLessons.TabIndex = 2
        Me.BtnLessons.Caption = "Lessons"
        '
        'BtnAlphabet
        '
        Me.BtnAlphabet.Location = New System.Drawing.Point(333, 6)
        Me.BtnAlphabet.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnAlphabet.Name = "BtnAlphabet"
        Me.BtnAlphabet.Size = New System.Drawing.Size(95, 36)
        Me.BtnAlphabet.TabIndex = 3
        Me.BtnAlphabet.Caption = "Alphabet"
        '
        'BtnGame
        '
        Me.BtnGame.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnGame.Name = "BtnGame"
        Me.BtnGame.Size = New System.Drawing.Size(80, 36)
        Me.BtnGame.TabIndex = 10
        Me.BtnGame.Caption = "Balloons"
        '
        'BtnGameSummit
        '
        Me.BtnGameSummit.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnGameSummit.Name = "BtnGameSummit"
        Me.BtnGameSummit.Size = New System.Drawing.Size(84, 36)
        Me.BtnGameSummit.TabIndex = 11
        Me.BtnGameSummit.Caption = "Summit"
        '
        'SwReadMode
        '
        Me.SwReadMode.AutoSize = True
        Me.SwReadMode.Location = New System.Drawing.Point(435, 71)
        Me.SwReadMode.Name = "SwReadMode"
        Me.SwReadMode.TabIndex = 4
        Me.SwReadMode.Text = "Read Mode"
        '
        'NumCharWpm
        '
        Me.NumCharWpm.AccessibleName = "Character speed in WPM"
        Me.NumCharWpm.Label = "WPM"
        Me.NumCharWpm.Location = New System.Drawing.Point(11, 60)
        Me.NumCharWpm.Maximum = 99
        Me.NumCharWpm.Minimum = 5
        Me.NumCharWpm.Name = "NumCharWpm"
        Me.NumCharWpm.Size = New System.Drawing.Size(124, 44)
        Me.NumCharWpm.TabIndex = 1
        Me.NumCharWpm.Value = 20
        '
        'NumEffWpm
        '
        Me.NumEffWpm.AccessibleName = "Effective speed in WPM"
        Me.NumEffWpm.Label = "Eff."
        Me.NumEffWpm.Location = New System.Drawing.Point(143, 60)
        Me.NumEffWpm.Maximum = 99
        Me.NumEffWpm.Minimum = 5
        Me.NumEffWpm.Name = "NumEffWpm"
        Me.NumEffWpm.Size = New System.Drawing.Size(124, 44)
        Me.NumEffWpm.TabIndex = 2
        Me.NumEffWpm.Value = 10
        '
        'NumGroupLength
        '
        Me.NumGroupLength.AccessibleName = "Characters in each group"
        Me.NumGroupLength.Label = "Group length"
        Me.NumGroupLength.Location = New System.Drawing.Point(275, 60)
        Me.NumGroupLength.Maximum = 5
        Me.NumGroupLength.Minimum = 1
        Me.NumGroupLength.Name = "NumGroupLength"
        Me.NumGroupLength.Size = New System.Drawing.Size(148, 44)
        Me.NumGroupLength.TabIndex = 3
        Me.NumGroupLength.Value = 1
        '
        'LblLandingInfo
        '
        Me.LblLandingInfo.AutoSize = True
        Me.LblLandingInfo.Font = New System.Drawing.Font("Segoe UI", 15.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblLandingInfo.Location = New System.Drawing.Point(11, 140)
        Me.LblLandingInfo.Margin = New System.Windows.Forms.Padding(3)
        Me.LblLandingInfo.Name = "LblLandingInfo"
        Me.LblLandingInfo.Size = New System.Drawing.Size(573, 19)
        Me.LblLandingInfo.TabIndex = 4
        Me.LblLandingInfo.Text = "Press Start Session to begin. Use Repeat/Skip as needed and type what you hear."
        '
        'PnlProgressSummary
        '
        Me.PnlProgressSummary.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PnlProgressSummary.Location = New System.Drawing.Point(11, 226)
        Me.PnlProgressSummary.Name = "PnlProgressSummary"
        Me.PnlProgressSummary.Size = New System.Drawing.Size(688, 116)
        Me.PnlProgressSummary.TabIndex = 20
        Me.PnlProgressSummary.Visible = False
        '
        'FlpAudioControls
        '
        Me.FlpAudioControls.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.FlpAudioControls.AutoSize = True
        Me.FlpAudioControls.Controls.Add(Me.BtnRepeat)
        Me.FlpAudioControls.Controls.Add(Me.BtnSkip)
        Me.FlpAudioControls.Location = New System.Drawing.Point(8, 170)
        Me.FlpAudioControls.Margin = New System.Windows.Forms.Padding(0)
        Me.FlpAudioControls.Name = "FlpAudioControls"
        Me.FlpAudioControls.Size = New System.Drawing.Size(250, 48)
        Me.FlpAudioControls.TabIndex = 5
        '
        'BtnRepeat
        '
        Me.BtnRepeat.Enabled = False
        Me.BtnRepeat.Location = New System.Drawing.Point(76, 6)
        Me.BtnRepeat.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnRepeat.Name = "BtnRepeat"
        Me.BtnRepeat.Size = New System.Drawing.Size(75, 36)
        Me.BtnRepeat.TabIndex = 1
        Me.BtnRepeat.Caption = "Repeat"
        '
        'BtnSkip
        '
        Me.BtnSkip.Enabled = False
        Me.BtnSkip.Location = New System.Drawing.Point(159, 6)
        Me.BtnSkip.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnSkip.Name = "BtnSkip"
        Me.BtnSkip.Size = New System.Drawing.Size(64, 36)
        Me.BtnSkip.TabIndex = 2
        Me.BtnSkip.Caption = "Skip"
        '
        'LblPrompt
        '
        Me.LblPrompt.AutoSize = True
        Me.LblPrompt.Font = New System.Drawing.Font("Segoe UI", 34.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.LblPrompt.Location = New System.Drawing.Point(11, 228)
        Me.LblPrompt.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.LblPrompt.Name = "LblPrompt"
        Me.LblPrompt.Size = New System.Drawing.Size(1, 0)
        Me.LblPrompt.TabIndex = 6
        '
        'LblInputInstruction
        '
        Me.LblInputInstruction.AutoSize = True
        Me.LblInputInstruction.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.LblInputInstruction.Location = New System.Drawing.Point(11, 272)
        Me.LblInputInstruction.Margin = New System.Windows.Forms.Padding(3)
        Me.LblInputInstruction.Name = "LblInputInstruction"
        Me.LblInputInstruction.Size = New System.Drawing.Size(1, 0)
        Me.LblInputInstruction.TabIndex = 7
        '
        'TxtInput
        '
        Me.TxtInput.AccessibleDescription = "Type the Morse character(s) you heard"
        Me.TxtInput.AccessibleName = "Character input"
        Me.TxtInput.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.TxtInput.Font = New System.Drawing.Font("Segoe UI", 15.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.TxtInput.Location = New System.Drawing.Point(11, 296)
        Me.TxtInput.MaxLength = 1
        Me.TxtInput.Name = "TxtInput"
        Me.TxtInput.Size = New System.Drawing.Size(180, 48)
        Me.TxtInput.TabIndex = 8
        Me.TxtInput.TabStop = False
        '
        'LblKeyingStatus
        '
        Me.LblKeyingStatus.AutoSize = True
        Me.LblKeyingStatus.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblKeyingStatus.Location = New System.Drawing.Point(11, 352)
        Me.LblKeyingStatus.Margin = New System.Windows.Forms.Padding(3)
        Me.LblKeyingStatus.Name = "LblKeyingStatus"
        Me.LblKeyingStatus.Size = New System.Drawing.Size(1, 0)
        Me.LblKeyingStatus.TabIndex = 9
        '
        'LblFeedback
        '
        Me.LblFeedback.AutoSize = True
        Me.LblFeedback.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.LblFeedback.Location = New System.Drawing.Point(11, 372)
        Me.LblFeedback.Margin = New System.Windows.Forms.Padding(3, 12, 3, 3)
        Me.LblFeedback.Name = "LblFeedback"
        Me.LblFeedback.Size = New System.Drawing.Size(1, 0)
        Me.LblFeedback.TabIndex = 10
        '
        'PnlCopyDiff
        '
        Me.PnlCopyDiff.Location = New System.Drawing.Point(11, 222)
        Me.PnlCopyDiff.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.PnlCopyDiff.Name = "PnlCopyDiff"
        Me.PnlCopyDiff.Size = New System.Drawing.Size(600, 64)
        Me.PnlCopyDiff.TabIndex = 14
        Me.PnlCopyDiff.TabStop = False
        Me.PnlCopyDiff.Visible = False
        '
        'PnlKeyingStrip
        '
        Me.PnlKeyingStrip.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PnlKeyingStrip.Location = New System.Drawing.Point(500, 216)
        Me.PnlKeyingStrip.Name = "PnlKeyingStrip"
        Me.PnlKeyingStrip.Size = New System.Drawing.Size(205, 140)
        Me.PnlKeyingStrip.TabIndex = 40
        Me.PnlKeyingStrip.TabStop = False
        Me.PnlKeyingStrip.Visible = False
        '
        'GrpKeyingTiming
        '
        Me.GrpKeyingTiming.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GrpKeyingTiming.Controls.Add(Me.LblKeyDashes)
        Me.GrpKeyingTiming.Controls.Add(Me.PbKeyDashes)
        Me.GrpKeyingTiming.Controls.Add(Me.LblKeyInside)
        Me.GrpKeyingTiming.Controls.Add(Me.PbKeyInside)
        Me.GrpKeyingTiming.Controls.Add(Me.LblKeySpeed)
        Me.GrpKeyingTiming.Controls.Add(Me.LblKeyUneven)
        Me.GrpKeyingTiming.Location = New System.Drawing.Point(500, 499)
        Me.GrpKeyingTiming.Name = "GrpKeyingTiming"
        Me.GrpKeyingTiming.Size = New System.Drawing.Size(205, 130)
        Me.GrpKeyingTiming.TabIndex = 41
        Me.GrpKeyingTiming.TabStop = False
        Me.GrpKeyingTiming.Text = "Keying timing"
        Me.GrpKeyingTiming.Visible = False
        '
        'LblKeyDashes
        '
        Me.LblKeyDashes.AutoSize = True
        Me.LblKeyDashes.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblKeyDashes.Location = New System.Drawing.Point(12, 18)
        Me.LblKeyDashes.Name = "LblKeyDashes"
        Me.LblKeyDashes.Size = New System.Drawing.Size(90, 15)
        Me.LblKeyDashes.TabIndex = 0
        Me.LblKeyDashes.Text = "Dots and dashes:"
        '
        'PbKeyDashes
        '
        Me.PbKeyDashes.Location = New System.Drawing.Point(12, 36)
        Me.PbKeyDashes.Name = "PbKeyDashes"
        Me.PbKeyDashes.Size = New System.Drawing.Size(181, 8)
        Me.PbKeyDashes.TabIndex = 1
        '
        'LblKeyInside
        '
        Me.LblKeyInside.AutoSize = True
        Me.LblKeyInside.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblKeyInside.Location = New System.Drawing.Point(12, 50)
        Me.LblKeyInside.Name = "LblKeyInside"
        Me.LblKeyInside.Size = New System.Drawing.Size(130, 15)
        Me.LblKeyInside.TabIndex = 2
        Me.LblKeyInside.Text = "Pauses inside characters:"
        '
        'PbKeyInside
        '
        Me.PbKeyInside.Location = New System.Drawing.Point(12, 68)
        Me.PbKeyInside.Name = "PbKeyInside"
        Me.PbKeyInside.Size = New System.Drawing.Size(181, 8)
        Me.PbKeyInside.TabIndex = 3
        '
        'LblKeySpeed
        '
        Me.LblKeySpeed.AutoSize = True
        Me.LblKeySpeed.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblKeySpeed.Location = New System.Drawing.Point(12, 84)
        Me.LblKeySpeed.Name = "LblKeySpeed"
        Me.LblKeySpeed.Size = New System.Drawing.Size(42, 15)
        Me.LblKeySpeed.TabIndex = 4
        Me.LblKeySpeed.Text = "Speed:"
        '
        'LblKeyUneven
        '
        Me.LblKeyUneven.AutoSize = True
        Me.LblKeyUneven.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblKeyUneven.Location = New System.Drawing.Point(12, 104)
        Me.LblKeyUneven.Name = "LblKeyUneven"
        Me.LblKeyUneven.Size = New System.Drawing.Size(110, 15)
        Me.LblKeyUneven.TabIndex = 5
        Me.LblKeyUneven.Text = "uneven:"
        '
        'PnlHistoryRail
        '
        Me.PnlHistoryRail.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PnlHistoryRail.Location = New System.Drawing.Point(11, 402)
        Me.PnlHistoryRail.Margin = New System.Windows.Forms.Padding(3, 12, 3, 3)
        Me.PnlHistoryRail.Name = "PnlHistoryRail"
        Me.PnlHistoryRail.Size = New System.Drawing.Size(480, 202)
        Me.PnlHistoryRail.TabIndex = 11
        Me.PnlHistoryRail.TabStop = False
        '
        'LblSessionStats
        '
        Me.LblSessionStats.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblSessionStats.AutoSize = True
        Me.LblSessionStats.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblSessionStats.Location = New System.Drawing.Point(11, 610)
        Me.LblSessionStats.Margin = New System.Windows.Forms.Padding(3)
        Me.LblSessionStats.Name = "LblSessionStats"
        Me.LblSessionStats.Size = New System.Drawing.Size(1, 0)
        Me.LblSessionStats.TabIndex = 12
        '
        'PnlSessionComplete
        '
        Me.PnlSessionComplete.Controls.Add(Me.TlpSessionComplete)
        Me.PnlSessionComplete.Location = New System.Drawing.Point(45, 40)
        Me.PnlSessionComplete.Margin = New System.Windows.Forms.Padding(6)
        Me.PnlSessionComplete.Name = "PnlSessionComplete"
        Me.PnlSessionComplete.Size = New System.Drawing.Size(620, 600)
        Me.PnlSessionComplete.TabIndex = 13
        Me.PnlSessionComplete.Visible = False
        '
        'TlpSessionComplete
        '
        Me.TlpSessionComplete.ColumnCount = 1
        Me.TlpSessionComplete.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TlpSessionComplete.Controls.Add(Me.LblSessionCompleteTitle, 0, 0)
        Me.TlpSessionComplete.Controls.Add(Me.LblSessionCompleteSummary, 0, 1)
        Me.TlpSessionComplete.Controls.Add(Me.PnlSessionReport, 0, 2)
        Me.TlpSessionComplete.Controls.Add(Me.FlpSessionButtons, 0, 3)
        Me.TlpSessionComplete.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TlpSessionComplete.Location = New System.Drawing.Point(14, 14)
        Me.TlpSessionComplete.Name = "TlpSessionComplete"
        Me.TlpSessionComplete.RowCount = 4
        Me.TlpSessionComplete.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSessionComplete.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSessionComplete.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TlpSessionComplete.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSessionComplete.Size = New System.Drawing.Size(592, 572)
        Me.TlpSessionComplete.TabIndex = 0
        '
        'LblSessionCompleteTitle
        '
        Me.LblSessionCompleteTitle.AutoSize = True
        Me.LblSessionCompleteTitle.Font = New System.Drawing.Font("Segoe UI", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.LblSessionCompleteTitle.Location = New System.Drawing.Point(3, 6)
        Me.LblSessionCompleteTitle.Margin = New System.Windows.Forms.Padding(3, 6, 3, 12)
        Me.LblSessionCompleteTitle.Name = "LblSessionCompleteTitle"
        Me.LblSessionCompleteTitle.Size = New System.Drawing.Size(201, 29)
        Me.LblSessionCompleteTitle.TabIndex = 0
        Me.LblSessionCompleteTitle.Text = "Session Complete ✓"
        '
        'LblSessionCompleteSummary
        '
        Me.LblSessionCompleteSummary.AutoSize = True
        Me.LblSessionCompleteSummary.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblSessionCompleteSummary.Location = New System.Drawing.Point(3, 50)
        Me.LblSessionCompleteSummary.Margin = New System.Windows.Forms.Padding(3, 3, 3, 12)
        Me.LblSessionCompleteSummary.Name = "LblSessionCompleteSummary"
        Me.LblSessionCompleteSummary.Size = New System.Drawing.Size(1, 0)
        Me.LblSessionCompleteSummary.TabIndex = 1
        '
        'PnlSessionReport
        '
        Me.PnlSessionReport.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlSessionReport.Location = New System.Drawing.Point(3, 60)
        Me.PnlSessionReport.Name = "PnlSessionReport"
        Me.PnlSessionReport.Size = New System.Drawing.Size(586, 380)
        Me.PnlSessionReport.TabIndex = 5
        Me.PnlSessionReport.TabStop = False
        '
        'FlpSessionButtons
        '
        Me.FlpSessionButtons.AutoSize = True
        Me.FlpSessionButtons.Controls.Add(Me.BtnNextLesson)
        Me.FlpSessionButtons.Controls.Add(Me.BtnDrill)
        Me.FlpSessionButtons.Controls.Add(Me.BtnSessionContinue)
        Me.FlpSessionButtons.Controls.Add(Me.BtnSessionEnd)
        Me.FlpSessionButtons.Location = New System.Drawing.Point(0, 448)
        Me.FlpSessionButtons.Margin = New System.Windows.Forms.Padding(0)
        Me.FlpSessionButtons.Name = "FlpSessionButtons"
        Me.FlpSessionButtons.Size = New System.Drawing.Size(592, 48)
        Me.FlpSessionButtons.TabIndex = 6
        '
        'BtnSessionContinue
        '
        Me.BtnSessionContinue.Location = New System.Drawing.Point(4, 68)
        Me.BtnSessionContinue.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnSessionContinue.Name = "BtnSessionContinue"
        Me.BtnSessionContinue.Size = New System.Drawing.Size(130, 36)
        Me.BtnSessionContinue.TabIndex = 3
        Me.BtnSessionContinue.Caption = "Repeat Lesson"
        '
        'BtnNextLesson
        '
        Me.BtnNextLesson.Location = New System.Drawing.Point(4, 68)
        Me.BtnNextLesson.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnNextLesson.Name = "BtnNextLesson"
        Me.BtnNextLesson.Size = New System.Drawing.Size(122, 36)
        Me.BtnNextLesson.TabIndex = 2
        Me.BtnNextLesson.Caption = "Next Lesson"
        Me.BtnNextLesson.Visible = False
        '
        'BtnDrill
        '
        Me.BtnDrill.Location = New System.Drawing.Point(4, 116)
        Me.BtnDrill.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnDrill.Name = "BtnDrill"
        Me.BtnDrill.Size = New System.Drawing.Size(170, 36)
        Me.BtnDrill.TabIndex = 5
        Me.BtnDrill.Caption = "Drill Weak Chars"
        Me.BtnDrill.Visible = False
        '
        'BtnSessionEnd
        '
        Me.BtnSessionEnd.Location = New System.Drawing.Point(4, 116)
        Me.BtnSessionEnd.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnSessionEnd.Name = "BtnSessionEnd"
        Me.BtnSessionEnd.Size = New System.Drawing.Size(64, 36)
        Me.BtnSessionEnd.TabIndex = 4
        Me.BtnSessionEnd.Caption = "End"
        '
        'TimerKeyingTimeout
        '
        Me.TimerKeyingTimeout.Interval = 2000
        '
        'FormMorseTrainer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1000, 682)
        Me.Controls.Add(Me.SplitMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.DoubleBuffered = True
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(930, 548)
        Me.Name = "FormMorseTrainer"
        Me.Padding = New System.Windows.Forms.Padding(3, 46, 3, 3)
        Me.Text = "Morse Trainer"
        Me.SplitMain.Panel1.ResumeLayout(False)
        Me.SplitMain.Panel2.ResumeLayout(False)
        CType(Me.SplitMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitMain.ResumeLayout(False)
        Me.TlpLeft.ResumeLayout(False)
        Me.TlpLeft.PerformLayout()
        Me.PnlRight.ResumeLayout(False)
        Me.PnlRight.PerformLayout()
        Me.FlpTopButtons.ResumeLayout(False)
        Me.FlpTopButtons.PerformLayout()
        Me.FlpAudioControls.ResumeLayout(False)
        Me.FlpAudioControls.PerformLayout()
        Me.PnlSessionComplete.ResumeLayout(False)
        Me.PnlSessionComplete.PerformLayout()
        Me.TlpSessionComplete.ResumeLayout(False)
        Me.TlpSessionComplete.PerformLayout()
        Me.GrpKeyingTiming.ResumeLayout(False)
        Me.GrpKeyingTiming.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
