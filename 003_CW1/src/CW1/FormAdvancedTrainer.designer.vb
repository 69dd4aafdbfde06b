Namespace CW1
Partial Class FormAdvancedTrainer
    Inherits ClassRemoteControlV2FormBase

    'Hinweis: Die folgende Prozedur ist für den Designer erforderlich
    'Sie kann mit dem Designer geändert werden.  Bitte ändern Sie sie nicht
    'mit dem Code-Editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        SplitMain = New SplitContainer()
        BoxKeyerPanel = New ClassBoxKeyerPanel()
        TlpLeft = New TableLayoutPanel()
        LblStatsTitle = New Label()
        PnlProgress = New ClassCharacterProgressPanel()
        LblConnectionTitle = New Label()
        LblConnectionStatus = New Label()
        BtnConnect = New ClassRemoteControlV2RigButton()
        PnlRight = New Panel()
        GroupBox1 = New GroupBox()
        LblTimingIntra = New Label()
        PbTimingIntra = New ProgressBar()
        LblTimingInter = New Label()
        PbTimingInter = New ProgressBar()
        LblTimingWord = New Label()
        PbTimingWord = New ProgressBar()
        LblTimingElements = New Label()
        PbTimingElements = New ProgressBar()
        LblTimingDotWpm = New Label()
        LblTimingOverall = New Label()
        FlpTopButtons = New FlowLayoutPanel()
        BtnStartStop = New ClassRemoteControlV2RigButton()
        BtnSettings = New ClassRemoteControlV2RigButton()
        BtnSessions = New ClassRemoteControlV2RigButton()
        BtnAlphabet = New ClassRemoteControlV2RigButton()
        BtnGame = New ClassRemoteControlV2RigButton()
        BtnGameSummit = New ClassRemoteControlV2RigButton()
        NumCharWpm = New ClassRemoteControlV2Stepper()
        NumEffWpm = New ClassRemoteControlV2Stepper()
        NumGroupLength = New ClassRemoteControlV2Stepper()
        ChkLettersOnly = New ClassRemoteControlV2CheckBox()
        LblTrainingTitle = New Label()
        SwTextMode = New ClassRemoteControlV2CheckBox()
        LblPromptSourceCaption = New Label()
        CmbPromptSource = New ComboBox()
        LblItemsPerPromptCaption = New Label()
        CmbItemsPerPrompt = New ComboBox()
        LblSelectedTextFile = New Label()
        LblLandingInfo = New Label()
        FlpAudioControls = New FlowLayoutPanel()
        BtnRepeat = New ClassRemoteControlV2RigButton()
        BtnSkip = New ClassRemoteControlV2RigButton()
        BtnReveal = New ClassRemoteControlV2RigButton()
        LblPrompt = New Label()
        LblInputInstruction = New Label()
        TxtInput = New TextBox()
        LblKeyingStatus = New Label()
        LblFeedback = New Label()
        PnlCopyDiff = New ClassTrainerCopyDiffPanel()
        PnlHistoryRail = New ClassTrainerDiffHistoryPanel()
        PnlKeyingStrip = New ClassTrainerKeyingStrip()
        LblSessionStats = New Label()
        LstTextFiles = New ListBox()
        BtnOpenTextsDir = New ClassRemoteControlV2RigButton()
        PnlSessionComplete = New ClassRemoteControlV2CardPanel()
        TlpSessionComplete = New TableLayoutPanel()
        LblSessionCompleteSummary = New Label()
        PnlSessionReport = New ClassTrainerSessionReportPanel()
        FlpSessionButtons = New FlowLayoutPanel()
        BtnSessionContinue = New ClassRemoteControlV2RigButton()
        BtnDrill = New ClassRemoteControlV2RigButton()
        BtnSessionEnd = New ClassRemoteControlV2RigButton()
        LblSessionCompleteTitle = New Label()
        TimerKeyingTimeout = New Timer(components)
        SwReadMode = New ClassRemoteControlV2CheckBox()
        CType(SplitMain, ComponentModel.ISupportInitialize).BeginInit()
        SplitMain.Panel1.SuspendLayout()
        SplitMain.Panel2.SuspendLayout()
        SplitMain.SuspendLayout()
        TlpLeft.SuspendLayout()
        PnlRight.SuspendLayout()
        GroupBox1.SuspendLayout()
        FlpTopButtons.SuspendLayout()
        FlpAudioControls.SuspendLayout()
        PnlSessionComplete.SuspendLayout()
        TlpSessionComplete.SuspendLayout()
        SuspendLayout()
        ' 
        ' SplitMain
        ' 
        SplitMain.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        SplitMain.Dock = DockStyle.Fill
        SplitMain.FixedPanel = FixedPanel.Panel1
        SplitMain.Location = New Point(3, 46)
        SplitMain.Name = "SplitMain"
        ' 
        ' SplitMain.Panel1
        ' 
        SplitMain.Panel1.Controls.Add(TlpLeft)
        SplitMain.Panel1MinSize = 260
        ' 
        ' SplitMain.Panel2
        ' 
        SplitMain.Panel2.Controls.Add(PnlRight)
        SplitMain.Size = New Size(994, 633)
        SplitMain.SplitterDistance = 280
        SplitMain.TabIndex = 0
        ' 
        ' TlpLeft
        ' 
        TlpLeft.ColumnCount = 1
        TlpLeft.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TlpLeft.Controls.Add(LblStatsTitle, 0, 0)
        TlpLeft.Controls.Add(PnlProgress, 0, 1)
        TlpLeft.Controls.Add(BoxKeyerPanel, 0, 2)
        TlpLeft.Controls.Add(LblConnectionTitle, 0, 3)
        TlpLeft.Controls.Add(LblConnectionStatus, 0, 4)
        TlpLeft.Controls.Add(BtnConnect, 0, 5)
        TlpLeft.Dock = DockStyle.Fill
        TlpLeft.Location = New Point(0, 0)
        TlpLeft.Name = "TlpLeft"
        TlpLeft.Padding = New Padding(8, 6, 8, 6)
        TlpLeft.RowCount = 6
        TlpLeft.RowStyles.Add(New RowStyle())
        TlpLeft.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TlpLeft.RowStyles.Add(New RowStyle())
        TlpLeft.RowStyles.Add(New RowStyle())
        TlpLeft.RowStyles.Add(New RowStyle())
        TlpLeft.RowStyles.Add(New RowStyle())
        TlpLeft.Size = New Size(280, 633)
        TlpLeft.TabIndex = 0
        ' 
        ' LblStatsTitle
        ' 
        LblStatsTitle.AutoSize = True
        LblStatsTitle.Font = New Font("Segoe UI Semibold", 19F, FontStyle.Bold, GraphicsUnit.Point)
        LblStatsTitle.Location = New Point(11, 14)
        LblStatsTitle.Margin = New Padding(3, 8, 3, 3)
        LblStatsTitle.Name = "LblStatsTitle"
        LblStatsTitle.Size = New Size(126, 24)
        LblStatsTitle.TabIndex = 0
        LblStatsTitle.Text = "CHARACTERS"
        ' 
        ' PnlProgress
        ' 
        PnlProgress.AutoScroll = True
        PnlProgress.Dock = DockStyle.Fill
        PnlProgress.Location = New Point(11, 44)
        PnlProgress.Name = "PnlProgress"
        PnlProgress.Size = New Size(258, 470)
        PnlProgress.TabIndex = 1
        ' 
        ' BoxKeyerPanel
        ' 
        BoxKeyerPanel.Name = "BoxKeyerPanel"
        BoxKeyerPanel.Dock = DockStyle.Fill
        BoxKeyerPanel.Size = New Size(258, 34)
        BoxKeyerPanel.Margin = New Padding(3, 6, 3, 3)
        BoxKeyerPanel.Visible = False
        BoxKeyerPanel.TabIndex = 2
        ' 
        ' LblConnectionTitle
        ' 
        LblConnectionTitle.AutoSize = True
        LblConnectionTitle.Font = New Font("Segoe UI Semibold", 19F, FontStyle.Bold, GraphicsUnit.Point)
        LblConnectionTitle.Location = New Point(11, 529)
        LblConnectionTitle.Margin = New Padding(3, 12, 3, 3)
        LblConnectionTitle.Name = "LblConnectionTitle"
        LblConnectionTitle.Size = New Size(41, 24)
        LblConnectionTitle.TabIndex = 2
        LblConnectionTitle.Text = "BOX"
        ' 
        ' LblConnectionStatus
        ' 
        LblConnectionStatus.AutoSize = True
        LblConnectionStatus.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Point)
        LblConnectionStatus.Location = New Point(11, 559)
        LblConnectionStatus.Margin = New Padding(3)
        LblConnectionStatus.Name = "LblConnectionStatus"
        LblConnectionStatus.Size = New Size(90, 17)
        LblConnectionStatus.TabIndex = 3
        LblConnectionStatus.Text = "not connected"
        ' 
        ' BtnConnect
        ' 
        BtnConnect.Location = New Point(11, 585)
        BtnConnect.Margin = New Padding(3, 6, 3, 6)
        BtnConnect.Name = "BtnConnect"
        BtnConnect.Size = New Size(89, 36)
        BtnConnect.TabIndex = 4
        BtnConnect.Caption = "Connect"
        ' 
        ' PnlRight
        ' 
        PnlRight.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        PnlRight.Controls.Add(GroupBox1)
        PnlRight.Controls.Add(FlpTopButtons)
        PnlRight.Controls.Add(NumCharWpm)
        PnlRight.Controls.Add(NumEffWpm)
        PnlRight.Controls.Add(NumGroupLength)
        PnlRight.Controls.Add(ChkLettersOnly)
        PnlRight.Controls.Add(SwReadMode)
        PnlRight.Controls.Add(LblTrainingTitle)
        PnlRight.Controls.Add(SwTextMode)
        PnlRight.Controls.Add(LblPromptSourceCaption)
        PnlRight.Controls.Add(CmbPromptSource)
        PnlRight.Controls.Add(LblItemsPerPromptCaption)
        PnlRight.Controls.Add(CmbItemsPerPrompt)
        PnlRight.Controls.Add(LblSelectedTextFile)
        PnlRight.Controls.Add(LblLandingInfo)
        PnlRight.Controls.Add(FlpAudioControls)
        PnlRight.Controls.Add(LblPrompt)
        PnlRight.Controls.Add(LblInputInstruction)
        PnlRight.Controls.Add(TxtInput)
        PnlRight.Controls.Add(LblKeyingStatus)
        PnlRight.Controls.Add(LblFeedback)
        PnlRight.Controls.Add(PnlCopyDiff)
        PnlRight.Controls.Add(PnlHistoryRail)
        PnlRight.Controls.Add(PnlKeyingStrip)
        PnlRight.Controls.Add(LblSessionStats)
        PnlRight.Controls.Add(LstTextFiles)
        PnlRight.Controls.Add(BtnOpenTextsDir)
        PnlRight.Controls.Add(PnlSessionComplete)
        PnlRight.Dock = DockStyle.Fill
        PnlRight.Location = New Point(0, 0)
        PnlRight.Name = "PnlRight"
        PnlRight.Size = New Size(710, 633)
        PnlRight.TabIndex = 0
        ' 
        ' GroupBox1
        ' 
        GroupBox1.Controls.Add(LblTimingIntra)
        GroupBox1.Controls.Add(PbTimingIntra)
        GroupBox1.Controls.Add(LblTimingInter)
        GroupBox1.Controls.Add(PbTimingInter)
        GroupBox1.Controls.Add(LblTimingWord)
        GroupBox1.Controls.Add(PbTimingWord)
        GroupBox1.Controls.Add(LblTimingElements)
        GroupBox1.Controls.Add(PbTimingElements)
        GroupBox1.Controls.Add(LblTimingDotWpm)
        GroupBox1.Controls.Add(LblTimingOverall)
        GroupBox1.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        GroupBox1.Location = New Point(500, 443)
        GroupBox1.Name = "GroupBox1"
        GroupBox1.Size = New Size(205, 186)
        GroupBox1.TabIndex = 34
        GroupBox1.TabStop = False
        GroupBox1.Text = "Keying timing"
        ' 
        ' LblTimingIntra
        ' 
        LblTimingIntra.AutoSize = True
        LblTimingIntra.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Point)
        LblTimingIntra.Location = New Point(12, 50)
        LblTimingIntra.Name = "LblTimingIntra"
        LblTimingIntra.Size = New Size(85, 17)
        LblTimingIntra.TabIndex = 34
        LblTimingIntra.Text = "Intra (1 dot): 0"
        ' 
        ' PbTimingIntra
        ' 
        PbTimingIntra.Location = New Point(12, 68)
        PbTimingIntra.Name = "PbTimingIntra"
        PbTimingIntra.Size = New Size(181, 8)
        PbTimingIntra.TabIndex = 35
        ' 
        ' LblTimingInter
        ' 
        LblTimingInter.AutoSize = True
        LblTimingInter.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Point)
        LblTimingInter.Location = New Point(12, 82)
        LblTimingInter.Name = "LblTimingInter"
        LblTimingInter.Size = New Size(84, 17)
        LblTimingInter.TabIndex = 36
        LblTimingInter.Text = "Inter (3 dots): 0"
        ' 
        ' PbTimingInter
        ' 
        PbTimingInter.Location = New Point(12, 100)
        PbTimingInter.Name = "PbTimingInter"
        PbTimingInter.Size = New Size(181, 8)
        PbTimingInter.TabIndex = 37
        ' 
        ' LblTimingWord
        ' 
        LblTimingWord.AutoSize = True
        LblTimingWord.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Point)
        LblTimingWord.Location = New Point(12, 114)
        LblTimingWord.Name = "LblTimingWord"
        LblTimingWord.Size = New Size(88, 17)
        LblTimingWord.TabIndex = 38
        LblTimingWord.Text = "Word (7 dots): 0"
        ' 
        ' PbTimingWord
        ' 
        PbTimingWord.Location = New Point(12, 132)
        PbTimingWord.Name = "PbTimingWord"
        PbTimingWord.Size = New Size(181, 8)
        PbTimingWord.TabIndex = 39
        ' 
        ' LblTimingElements
        ' 
        LblTimingElements.AutoSize = True
        LblTimingElements.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Point)
        LblTimingElements.Location = New Point(12, 18)
        LblTimingElements.Name = "LblTimingElements"
        LblTimingElements.Size = New Size(97, 17)
        LblTimingElements.TabIndex = 40
        LblTimingElements.Text = "Element (1:3): 0"
        ' 
        ' PbTimingElements
        ' 
        PbTimingElements.Location = New Point(12, 36)
        PbTimingElements.Name = "PbTimingElements"
        PbTimingElements.Size = New Size(181, 8)
        PbTimingElements.TabIndex = 41
        ' 
        ' LblTimingDotWpm
        ' 
        LblTimingDotWpm.AutoSize = True
        LblTimingDotWpm.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Point)
        LblTimingDotWpm.Location = New Point(12, 146)
        LblTimingDotWpm.Name = "LblTimingDotWpm"
        LblTimingDotWpm.Size = New Size(109, 17)
        LblTimingDotWpm.TabIndex = 42
        LblTimingDotWpm.Text = "Dot speed: - WPM"
        ' 
        ' LblTimingOverall
        ' 
        LblTimingOverall.AutoSize = True
        LblTimingOverall.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Point)
        LblTimingOverall.Location = New Point(12, 164)
        LblTimingOverall.Name = "LblTimingOverall"
        LblTimingOverall.Size = New Size(96, 17)
        LblTimingOverall.TabIndex = 43
        LblTimingOverall.Text = "Overall Score: 0"
        ' 
        ' FlpTopButtons
        ' 
        FlpTopButtons.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        FlpTopButtons.AutoSize = True
        FlpTopButtons.Controls.Add(BtnStartStop)
        FlpTopButtons.Controls.Add(BtnSettings)
        FlpTopButtons.Controls.Add(BtnSessions)
        FlpTopButtons.Controls.Add(BtnAlphabet)
        FlpTopButtons.Controls.Add(BtnGame)
        FlpTopButtons.Controls.Add(BtnGameSummit)
        FlpTopButtons.Location = New Point(8, 6)
        FlpTopButtons.Margin = New Padding(0)
        FlpTopButtons.Name = "FlpTopButtons"
        FlpTopButtons.Size = New Size(694, 48)
        FlpTopButtons.TabIndex = 0
        ' 
        ' BtnStartStop
        ' 
        BtnStartStop.Location = New Point(4, 6)
        BtnStartStop.Margin = New Padding(4, 6, 4, 6)
        BtnStartStop.Name = "BtnStartStop"
        BtnStartStop.Size = New Size(118, 36)
        BtnStartStop.TabIndex = 0
        BtnStartStop.Caption = "Start Session"
        ' 
        ' BtnSettings
        ' 
        BtnSettings.Location = New Point(142, 6)
        BtnSettings.Margin = New Padding(4, 6, 4, 6)
        BtnSettings.Name = "BtnSettings"
        BtnSettings.Size = New Size(90, 36)
        BtnSettings.TabIndex = 1
        BtnSettings.Caption = "Settings"
        ' 
        ' BtnSessions
        ' 
        BtnSessions.Location = New Point(240, 6)
        BtnSessions.Margin = New Padding(4, 6, 4, 6)
        BtnSessions.Name = "BtnSessions"
        BtnSessions.Size = New Size(90, 36)
        BtnSessions.TabIndex = 2
        BtnSessions.Caption = "Sessions"
        ' 
        ' BtnAlphabet
        ' 
        BtnAlphabet.Location = New Point(338, 6)
        BtnAlphabet.Margin = New Padding(4, 6, 4, 6)
        BtnAlphabet.Name = "BtnAlphabet"
        BtnAlphabet.Size = New Size(95, 36)
        BtnAlphabet.TabIndex = 3
        BtnAlphabet.Caption = "Alphabet"
        ' 
        ' BtnGame
        ' 
        BtnGame.Margin = New Padding(4, 6, 4, 6)
        BtnGame.Name = "BtnGame"
        BtnGame.Size = New Size(80, 36)
        BtnGame.TabIndex = 4
        BtnGame.Caption = "Balloons"
        ' 
        ' BtnGameSummit
        ' 
        BtnGameSummit.Margin = New Padding(4, 6, 4, 6)
        BtnGameSummit.Name = "BtnGameSummit"
        BtnGameSummit.Size = New Size(84, 36)
        BtnGameSummit.TabIndex = 5
        BtnGameSummit.Caption = "Summit"
        ' 
        ' NumCharWpm
        ' 
        NumCharWpm.AccessibleName = "Character speed in WPM"
        NumCharWpm.Label = "WPM"
        NumCharWpm.Location = New Point(11, 60)
        NumCharWpm.Maximum = 99
        NumCharWpm.Minimum = 5
        NumCharWpm.Name = "NumCharWpm"
        NumCharWpm.Size = New Size(124, 44)
        NumCharWpm.TabIndex = 1
        NumCharWpm.Value = 25
        ' 
        ' NumEffWpm
        ' 
        NumEffWpm.AccessibleName = "Effective speed in WPM"
        NumEffWpm.Label = "Eff."
        NumEffWpm.Location = New Point(143, 60)
        NumEffWpm.Maximum = 99
        NumEffWpm.Minimum = 5
        NumEffWpm.Name = "NumEffWpm"
        NumEffWpm.Size = New Size(124, 44)
        NumEffWpm.TabIndex = 2
        NumEffWpm.Value = 20
        ' 
        ' NumGroupLength
        ' 
        NumGroupLength.AccessibleName = "Characters in each group"
        NumGroupLength.Label = "Group length"
        NumGroupLength.Location = New Point(275, 60)
        NumGroupLength.Maximum = 10
        NumGroupLength.Minimum = 1
        NumGroupLength.Name = "NumGroupLength"
        NumGroupLength.Size = New Size(148, 44)
        NumGroupLength.TabIndex = 3
        NumGroupLength.Value = 1
        ' 
        ' ChkLettersOnly
        ' 
        ChkLettersOnly.AutoSize = True
        ChkLettersOnly.Location = New Point(14, 110)
        ChkLettersOnly.Name = "ChkLettersOnly"
        ChkLettersOnly.Text = "A-Z only"
        ChkLettersOnly.TabIndex = 33
        ' 
        ' LblTrainingTitle
        ' 
        LblTrainingTitle.AutoSize = True
        LblTrainingTitle.Font = New Font("Segoe UI Semibold", 19F, FontStyle.Bold, GraphicsUnit.Point)
        LblTrainingTitle.Location = New Point(11, 135)
        LblTrainingTitle.Margin = New Padding(3, 9, 3, 3)
        LblTrainingTitle.Name = "LblTrainingTitle"
        LblTrainingTitle.Size = New Size(200, 24)
        LblTrainingTitle.TabIndex = 5
        LblTrainingTitle.Text = "ADVANCED TRAINING"
        ' 
        ' SwTextMode
        ' 
        SwTextMode.AutoSize = True
        SwTextMode.Location = New Point(11, 172)
        SwTextMode.Margin = New Padding(0)
        SwTextMode.Name = "SwTextMode"
        SwTextMode.TabIndex = 4
        SwTextMode.Text = "Text Mode"
        SwTextMode.Visible = False
        ' 
        ' LblPromptSourceCaption
        ' 
        LblPromptSourceCaption.AutoSize = True
        LblPromptSourceCaption.Font = New Font("Segoe UI", 15F, FontStyle.Regular, GraphicsUnit.Point)
        LblPromptSourceCaption.Location = New Point(11, 172)
        LblPromptSourceCaption.Margin = New Padding(3)
        LblPromptSourceCaption.Name = "LblPromptSourceCaption"
        LblPromptSourceCaption.Size = New Size(108, 19)
        LblPromptSourceCaption.TabIndex = 19
        LblPromptSourceCaption.Text = "Prompt source:"
        ' 
        ' CmbPromptSource
        ' 
        CmbPromptSource.DropDownHeight = 120
        CmbPromptSource.DropDownStyle = ComboBoxStyle.DropDownList
        CmbPromptSource.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Point)
        CmbPromptSource.FormattingEnabled = True
        CmbPromptSource.IntegralHeight = False
        CmbPromptSource.Location = New Point(130, 169)
        CmbPromptSource.Name = "CmbPromptSource"
        CmbPromptSource.Size = New Size(190, 26)
        CmbPromptSource.TabIndex = 20
        ' 
        ' LblItemsPerPromptCaption
        ' 
        LblItemsPerPromptCaption.AutoSize = True
        LblItemsPerPromptCaption.Font = New Font("Segoe UI", 15F, FontStyle.Regular, GraphicsUnit.Point)
        LblItemsPerPromptCaption.Location = New Point(333, 172)
        LblItemsPerPromptCaption.Margin = New Padding(3)
        LblItemsPerPromptCaption.Name = "LblItemsPerPromptCaption"
        LblItemsPerPromptCaption.Size = New Size(127, 19)
        LblItemsPerPromptCaption.TabIndex = 21
        LblItemsPerPromptCaption.Text = "Words per prompt"
        ' 
        ' CmbItemsPerPrompt
        ' 
        CmbItemsPerPrompt.DropDownHeight = 120
        CmbItemsPerPrompt.DropDownStyle = ComboBoxStyle.DropDownList
        CmbItemsPerPrompt.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Point)
        CmbItemsPerPrompt.FormattingEnabled = True
        CmbItemsPerPrompt.IntegralHeight = False
        CmbItemsPerPrompt.Location = New Point(492, 168)
        CmbItemsPerPrompt.Name = "CmbItemsPerPrompt"
        CmbItemsPerPrompt.Size = New Size(89, 26)
        CmbItemsPerPrompt.TabIndex = 22
        ' 
        ' LblSelectedTextFile
        ' 
        LblSelectedTextFile.AutoSize = True
        LblSelectedTextFile.Font = New Font("Segoe UI", 15F, FontStyle.Regular, GraphicsUnit.Point)
        LblSelectedTextFile.Location = New Point(558, 172)
        LblSelectedTextFile.Margin = New Padding(3)
        LblSelectedTextFile.Name = "LblSelectedTextFile"
        LblSelectedTextFile.Size = New Size(1, 0)
        LblSelectedTextFile.TabIndex = 18
        LblSelectedTextFile.Visible = False
        ' 
        ' LblLandingInfo
        ' 
        LblLandingInfo.AutoSize = True
        LblLandingInfo.Font = New Font("Segoe UI", 15F, FontStyle.Regular, GraphicsUnit.Point)
        LblLandingInfo.Location = New Point(11, 212)
        LblLandingInfo.Margin = New Padding(3)
        LblLandingInfo.Name = "LblLandingInfo"
        LblLandingInfo.Size = New Size(160, 19)
        LblLandingInfo.TabIndex = 6
        LblLandingInfo.Text = "Full set: A-Z, 0-9, / = ? ."
        ' 
        ' FlpAudioControls
        ' 
        FlpAudioControls.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        FlpAudioControls.AutoSize = True
        FlpAudioControls.Controls.Add(BtnRepeat)
        FlpAudioControls.Controls.Add(BtnSkip)
        FlpAudioControls.Controls.Add(BtnReveal)
        FlpAudioControls.Location = New Point(8, 240)
        FlpAudioControls.Margin = New Padding(0)
        FlpAudioControls.Name = "FlpAudioControls"
        FlpAudioControls.Size = New Size(250, 96)
        FlpAudioControls.TabIndex = 7
        ' 
        ' BtnRepeat
        ' 
        BtnRepeat.Enabled = False
        BtnRepeat.Location = New Point(76, 6)
        BtnRepeat.Margin = New Padding(4, 6, 4, 6)
        BtnRepeat.Name = "BtnRepeat"
        BtnRepeat.Size = New Size(75, 36)
        BtnRepeat.TabIndex = 1
        BtnRepeat.Caption = "Repeat"
        ' 
        ' BtnSkip
        ' 
        BtnSkip.Enabled = False
        BtnSkip.Location = New Point(159, 6)
        BtnSkip.Margin = New Padding(4, 6, 4, 6)
        BtnSkip.Name = "BtnSkip"
        BtnSkip.Size = New Size(64, 36)
        BtnSkip.TabIndex = 2
        BtnSkip.Caption = "Skip"
        ' 
        ' BtnReveal
        ' 
        BtnReveal.Enabled = False
        BtnReveal.Location = New Point(4, 54)
        BtnReveal.Margin = New Padding(4, 6, 4, 6)
        BtnReveal.Name = "BtnReveal"
        BtnReveal.Size = New Size(75, 36)
        BtnReveal.TabIndex = 3
        BtnReveal.Caption = "Reveal"
        ' 
        ' LblPrompt
        ' 
        LblPrompt.AutoSize = True
        LblPrompt.Font = New Font("Segoe UI Semibold", 33F, FontStyle.Bold, GraphicsUnit.Point)
        LblPrompt.Location = New Point(11, 297)
        LblPrompt.Margin = New Padding(3, 6, 3, 6)
        LblPrompt.Name = "LblPrompt"
        LblPrompt.Size = New Size(1, 0)
        LblPrompt.TabIndex = 8
        ' 
        ' LblInputInstruction
        ' 
        LblInputInstruction.AutoSize = True
        LblInputInstruction.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Point)
        LblInputInstruction.Location = New Point(11, 341)
        LblInputInstruction.Margin = New Padding(3)
        LblInputInstruction.Name = "LblInputInstruction"
        LblInputInstruction.Size = New Size(1, 0)
        LblInputInstruction.TabIndex = 9
        ' 
        ' TxtInput
        ' 
        TxtInput.CharacterCasing = CharacterCasing.Upper
        TxtInput.Font = New Font("Segoe UI", 15F, FontStyle.Regular, GraphicsUnit.Point)
        TxtInput.HideSelection = True
        TxtInput.Location = New Point(11, 365)
        TxtInput.MaxLength = 10
        TxtInput.Name = "TxtInput"
        TxtInput.Size = New Size(180, 25)
        TxtInput.TabIndex = 10
        TxtInput.TabStop = False
        ' 
        ' LblKeyingStatus
        ' 
        LblKeyingStatus.AutoSize = True
        LblKeyingStatus.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Point)
        LblKeyingStatus.Location = New Point(11, 421)
        LblKeyingStatus.Margin = New Padding(3)
        LblKeyingStatus.Name = "LblKeyingStatus"
        LblKeyingStatus.Size = New Size(1, 0)
        LblKeyingStatus.TabIndex = 11
        ' 
        ' LblFeedback
        ' 
        LblFeedback.AutoSize = True
        LblFeedback.Font = New Font("Segoe UI", 15F, FontStyle.Regular, GraphicsUnit.Point)
        LblFeedback.Location = New Point(11, 441)
        LblFeedback.Margin = New Padding(3, 12, 3, 3)
        LblFeedback.Name = "LblFeedback"
        LblFeedback.Size = New Size(1, 0)
        LblFeedback.TabIndex = 12
        ' 
        ' PnlCopyDiff
        ' 
        PnlCopyDiff.Location = New Point(11, 291)
        PnlCopyDiff.Margin = New Padding(3, 6, 3, 6)
        PnlCopyDiff.Name = "PnlCopyDiff"
        PnlCopyDiff.Size = New Size(640, 64)
        PnlCopyDiff.TabIndex = 16
        PnlCopyDiff.TabStop = False
        PnlCopyDiff.Visible = False
        ' 
        ' PnlHistoryRail
        ' 
        PnlHistoryRail.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        PnlHistoryRail.Location = New Point(11, 505)
        PnlHistoryRail.Margin = New Padding(3, 12, 3, 3)
        PnlHistoryRail.Name = "PnlHistoryRail"
        PnlHistoryRail.Size = New Size(480, 125)
        PnlHistoryRail.TabIndex = 13
        PnlHistoryRail.TabStop = False
        ' 
        ' PnlKeyingStrip
        ' 
        PnlKeyingStrip.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        PnlKeyingStrip.Location = New Point(500, 205)
        PnlKeyingStrip.Name = "PnlKeyingStrip"
        PnlKeyingStrip.Size = New Size(205, 145)
        PnlKeyingStrip.TabIndex = 40
        PnlKeyingStrip.TabStop = False
        PnlKeyingStrip.Visible = False
        ' 
        ' LblSessionStats
        ' 
        LblSessionStats.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        LblSessionStats.AutoSize = True
        LblSessionStats.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Point)
        LblSessionStats.Location = New Point(11, 610)
        LblSessionStats.Margin = New Padding(3)
        LblSessionStats.Name = "LblSessionStats"
        LblSessionStats.Size = New Size(1, 0)
        LblSessionStats.TabIndex = 14
        ' 
        ' LstTextFiles
        ' 
        LstTextFiles.BorderStyle = BorderStyle.FixedSingle
        LstTextFiles.DrawMode = DrawMode.OwnerDrawFixed
        LstTextFiles.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Point)
        LstTextFiles.IntegralHeight = False
        LstTextFiles.ItemHeight = 28
        LstTextFiles.Location = New Point(11, 203)
        LstTextFiles.Name = "LstTextFiles"
        LstTextFiles.Size = New Size(327, 58)
        LstTextFiles.Sorted = True
        LstTextFiles.TabIndex = 16
        LstTextFiles.Visible = False
        ' 
        ' BtnOpenTextsDir
        ' 
        BtnOpenTextsDir.Location = New Point(346, 214)
        BtnOpenTextsDir.Margin = New Padding(4, 6, 4, 6)
        BtnOpenTextsDir.Name = "BtnOpenTextsDir"
        BtnOpenTextsDir.Size = New Size(56, 36)
        BtnOpenTextsDir.TabIndex = 17
        BtnOpenTextsDir.Caption = "Open"
        BtnOpenTextsDir.Visible = False
        ' 
        ' PnlSessionComplete
        ' 
        PnlSessionComplete.Controls.Add(TlpSessionComplete)
        PnlSessionComplete.Location = New Point(45, 40)
        PnlSessionComplete.Margin = New Padding(6)
        PnlSessionComplete.Name = "PnlSessionComplete"
        PnlSessionComplete.Size = New Size(620, 600)
        PnlSessionComplete.TabIndex = 15
        PnlSessionComplete.Visible = False
        ' 
        ' TlpSessionComplete
        ' 
        TlpSessionComplete.ColumnCount = 1
        TlpSessionComplete.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TlpSessionComplete.Controls.Add(LblSessionCompleteTitle, 0, 0)
        TlpSessionComplete.Controls.Add(LblSessionCompleteSummary, 0, 1)
        TlpSessionComplete.Controls.Add(PnlSessionReport, 0, 2)
        TlpSessionComplete.Controls.Add(FlpSessionButtons, 0, 3)
        TlpSessionComplete.Dock = DockStyle.Fill
        TlpSessionComplete.Location = New Point(0, 0)
        TlpSessionComplete.Name = "TlpSessionComplete"
        TlpSessionComplete.Padding = New Padding(12)
        TlpSessionComplete.RowCount = 4
        TlpSessionComplete.RowStyles.Add(New RowStyle())
        TlpSessionComplete.RowStyles.Add(New RowStyle())
        TlpSessionComplete.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TlpSessionComplete.RowStyles.Add(New RowStyle())
        TlpSessionComplete.Size = New Size(620, 600)
        TlpSessionComplete.TabIndex = 0
        ' 
        ' LblSessionCompleteSummary
        ' 
        LblSessionCompleteSummary.AutoSize = True
        LblSessionCompleteSummary.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Point)
        LblSessionCompleteSummary.Location = New Point(15, 62)
        LblSessionCompleteSummary.Margin = New Padding(3, 3, 3, 12)
        LblSessionCompleteSummary.Name = "LblSessionCompleteSummary"
        LblSessionCompleteSummary.Size = New Size(1, 0)
        LblSessionCompleteSummary.TabIndex = 1
        ' 
        ' PnlSessionReport
        ' 
        PnlSessionReport.Dock = DockStyle.Fill
        PnlSessionReport.Location = New Point(15, 72)
        PnlSessionReport.Name = "PnlSessionReport"
        PnlSessionReport.Size = New Size(590, 380)
        PnlSessionReport.TabIndex = 5
        PnlSessionReport.TabStop = False
        ' 
        ' FlpSessionButtons
        ' 
        FlpSessionButtons.AutoSize = True
        FlpSessionButtons.Controls.Add(BtnDrill)
        FlpSessionButtons.Controls.Add(BtnSessionContinue)
        FlpSessionButtons.Controls.Add(BtnSessionEnd)
        FlpSessionButtons.Location = New Point(12, 480)
        FlpSessionButtons.Margin = New Padding(0)
        FlpSessionButtons.Name = "FlpSessionButtons"
        FlpSessionButtons.Size = New Size(596, 48)
        FlpSessionButtons.TabIndex = 6
        ' 
        ' BtnSessionContinue
        ' 
        BtnSessionContinue.Location = New Point(16, 80)
        BtnSessionContinue.Margin = New Padding(4, 6, 4, 6)
        BtnSessionContinue.Name = "BtnSessionContinue"
        BtnSessionContinue.Size = New Size(122, 36)
        BtnSessionContinue.TabIndex = 2
        BtnSessionContinue.Caption = "Next Session"
        ' 
        ' BtnDrill
        ' 
        BtnDrill.Location = New Point(4, 6)
        BtnDrill.Margin = New Padding(4, 6, 4, 6)
        BtnDrill.Name = "BtnDrill"
        BtnDrill.Size = New Size(170, 36)
        BtnDrill.TabIndex = 5
        BtnDrill.Caption = "Drill Weak Chars"
        BtnDrill.Visible = False
        ' 
        ' BtnSessionEnd
        ' 
        BtnSessionEnd.Location = New Point(16, 128)
        BtnSessionEnd.Margin = New Padding(4, 6, 4, 6)
        BtnSessionEnd.Name = "BtnSessionEnd"
        BtnSessionEnd.Size = New Size(64, 36)
        BtnSessionEnd.TabIndex = 3
        BtnSessionEnd.Caption = "End"
        ' 
        ' LblSessionCompleteTitle
        ' 
        LblSessionCompleteTitle.AutoSize = True
        LblSessionCompleteTitle.Font = New Font("Segoe UI Semibold", 23F, FontStyle.Bold, GraphicsUnit.Point)
        LblSessionCompleteTitle.Location = New Point(15, 18)
        LblSessionCompleteTitle.Margin = New Padding(3, 6, 3, 12)
        LblSessionCompleteTitle.Name = "LblSessionCompleteTitle"
        LblSessionCompleteTitle.Size = New Size(215, 29)
        LblSessionCompleteTitle.TabIndex = 0
        LblSessionCompleteTitle.Text = "Session Complete ✓"
        ' 
        ' TimerKeyingTimeout
        ' 
        TimerKeyingTimeout.Interval = 2000
        ' 
        ' SwReadMode
        ' 
        SwReadMode.AutoSize = True
        SwReadMode.Location = New Point(435, 71)
        SwReadMode.Name = "SwReadMode"
        SwReadMode.TabIndex = 6
        SwReadMode.Text = "Read Mode"
        ' 
        ' FormAdvancedTrainer
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1000, 682)
        Controls.Add(SplitMain)
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DoubleBuffered = True
        MaximizeBox = False
        MinimumSize = New Size(930, 624)
        Name = "FormAdvancedTrainer"
        Padding = New Padding(3, 46, 3, 3)
        Text = "Advanced CW Trainer"
        SplitMain.Panel1.ResumeLayout(False)
        SplitMain.Panel2.ResumeLayout(False)
        CType(SplitMain, ComponentModel.ISupportInitialize).EndInit()
        SplitMain.ResumeLayout(False)
        TlpLeft.ResumeLayout(False)
        TlpLeft.PerformLayout()
        PnlRight.ResumeLayout(False)
        PnlRight.PerformLayout()
        GroupBox1.ResumeLayout(False)
        GroupBox1.PerformLayout()
        FlpTopButtons.ResumeLayout(False)
        FlpTopButtons.PerformLayout()
        FlpAudioControls.ResumeLayout(False)
        FlpAudioControls.PerformLayout()
        PnlSessionComplete.ResumeLayout(False)
        PnlSessionComplete.PerformLayout()
        TlpSessionComplete.ResumeLayout(False)
        TlpSessionComplete.PerformLayout()
        ResumeLayout(False)
    End Sub

End Class
End Namespace
