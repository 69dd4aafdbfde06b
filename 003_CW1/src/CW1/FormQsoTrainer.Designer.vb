Namespace CW1
Partial Class FormQsoTrainer
    Inherits System.Windows.Forms.Form

    '''<summary>
    '''Required method for Designer support - do not modify
    '''the contents of this method with the code editor.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        PanelHeader = New Panel()
        LblStyle = New Label()
        CmbStyle = New ComboBox()
        LblLevel = New Label()
        CmbLevel = New ComboBox()
        LblMode = New Label()
        CmbMode = New ComboBox()
        BtnEsm = New ClassTrainerConsoleKeycapButton()
        LblAudio = New Label()
        CmbAudio = New ComboBox()
        LblWpm = New Label()
        SegWpm = New ClassRemoteControlV2SegmentDisplay()
        BtnWpmDown = New ClassTrainerConsoleKeycapButton()
        BtnWpmUp = New ClassTrainerConsoleKeycapButton()
        LblClock = New Label()
        SegClock = New ClassRemoteControlV2SegmentDisplay()
        BtnMacros = New ClassTrainerConsoleKeycapButton()
        BtnStartStop = New ClassTrainerConsoleKeycapButton()
        PanelStation = New Panel()
        LblMyCall = New Label()
        TxtMyCall = New TextBox()
        LblMyName = New Label()
        TxtMyName = New TextBox()
        LblMyQth = New Label()
        TxtMyQth = New TextBox()
        LblMyZone = New Label()
        TxtMyZone = New TextBox()
        LblMyNumber = New Label()
        TxtMyNumber = New TextBox()
        LblVolume = New Label()
        NudVolume = New NumericUpDown()
        LblSidetoneVolume = New Label()
        NudSidetoneVolume = New NumericUpDown()
        ChkStraightKey = New ClassRemoteControlV2CheckBox()
        ChkQrn = New ClassRemoteControlV2CheckBox()
        ChkQrm = New ClassRemoteControlV2CheckBox()
        ChkQsb = New ClassRemoteControlV2CheckBox()
        ChkFlutter = New ClassRemoteControlV2CheckBox()
        ChkEye = New ClassRemoteControlV2CheckBox()
        ChkTx = New ClassRemoteControlV2CheckBox()
        ChkMon = New ClassRemoteControlV2CheckBox()
        LblMyItu = New Label()
        TxtMyItu = New TextBox()
        PanelEntry = New Panel()
        LblCall = New Label()
        TxtCall = New TextBox()
        LblRstS = New Label()
        TxtRstS = New TextBox()
        LblRstR = New Label()
        TxtRstR = New TextBox()
        LblName = New Label()
        TxtName = New TextBox()
        LblQth = New Label()
        TxtQth = New TextBox()
        LblComment = New Label()
        TxtComment = New TextBox()
        PanelFKeys = New FlowLayoutPanel()
        BtnF1 = New ClassTrainerConsoleKeycapButton()
        BtnF2 = New ClassTrainerConsoleKeycapButton()
        BtnF3 = New ClassTrainerConsoleKeycapButton()
        BtnF4 = New ClassTrainerConsoleKeycapButton()
        BtnF5 = New ClassTrainerConsoleKeycapButton()
        BtnF6 = New ClassTrainerConsoleKeycapButton()
        BtnF7 = New ClassTrainerConsoleKeycapButton()
        BtnF8 = New ClassTrainerConsoleKeycapButton()
        BtnF9 = New ClassTrainerConsoleKeycapButton()
        BtnF10 = New ClassTrainerConsoleKeycapButton()
        BtnF11 = New ClassTrainerConsoleKeycapButton()
        BtnF12 = New ClassTrainerConsoleKeycapButton()
        PanelKeyboard = New Panel()
        LblKeyboard = New Label()
        TxtKeyboardSend = New TextBox()
        BtnKeyboardSend = New ClassTrainerConsoleKeycapButton()
        PanelConversation = New Panel()
        RtbConversation = New RichTextBox()
        SplitterLog = New Splitter()
        PanelLog = New Panel()
        DgvLog = New DataGridView()
        PanelStatus = New Panel()
        LedTx = New ClassTrainerConsoleLed()
        LedRx = New ClassTrainerConsoleLed()
        LedEsm = New ClassTrainerConsoleLed()
        LedBox = New ClassTrainerConsoleLed()
        LblStatus = New Label()
        PanelHeader.SuspendLayout()
        PanelStation.SuspendLayout()
        PanelEntry.SuspendLayout()
        PanelFKeys.SuspendLayout()
        PanelKeyboard.SuspendLayout()
        PanelConversation.SuspendLayout()
        PanelLog.SuspendLayout()
        CType(DgvLog, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(NudVolume, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(NudSidetoneVolume, System.ComponentModel.ISupportInitialize).BeginInit()
        PanelStatus.SuspendLayout()
        SuspendLayout()
        ' 
        ' PanelHeader
        ' 
        PanelHeader.Controls.Add(LblStyle)
        PanelHeader.Controls.Add(CmbStyle)
        PanelHeader.Controls.Add(LblLevel)
        PanelHeader.Controls.Add(CmbLevel)
        PanelHeader.Controls.Add(LblMode)
        PanelHeader.Controls.Add(CmbMode)
        PanelHeader.Controls.Add(BtnEsm)
        PanelHeader.Controls.Add(LblAudio)
        PanelHeader.Controls.Add(CmbAudio)
        PanelHeader.Controls.Add(LblWpm)
        PanelHeader.Controls.Add(SegWpm)
        PanelHeader.Controls.Add(BtnWpmDown)
        PanelHeader.Controls.Add(BtnWpmUp)
        PanelHeader.Controls.Add(LblClock)
        PanelHeader.Controls.Add(SegClock)
        PanelHeader.Controls.Add(BtnMacros)
        PanelHeader.Controls.Add(BtnStartStop)
        PanelHeader.Dock = DockStyle.Top
        PanelHeader.Location = New Point(0, 0)
        PanelHeader.Name = "PanelHeader"
        PanelHeader.Size = New Size(1240, 78)
        PanelHeader.TabIndex = 0
        ' 
        ' LblStyle
        ' 
        LblStyle.AutoSize = True
        LblStyle.Location = New Point(12, 8)
        LblStyle.Name = "LblStyle"
        LblStyle.Size = New Size(38, 15)
        LblStyle.TabIndex = 0
        LblStyle.Text = "STYLE"
        ' 
        ' CmbStyle
        ' 
        CmbStyle.DropDownStyle = ComboBoxStyle.DropDownList
        CmbStyle.Location = New Point(12, 28)
        CmbStyle.Name = "CmbStyle"
        CmbStyle.Size = New Size(240, 23)
        CmbStyle.TabIndex = 1
        CmbStyle.TabStop = False
        ' 
        ' LblLevel
        ' 
        LblLevel.AutoSize = True
        LblLevel.Location = New Point(264, 8)
        LblLevel.Name = "LblLevel"
        LblLevel.Size = New Size(38, 15)
        LblLevel.TabIndex = 2
        LblLevel.Text = "LEVEL"
        ' 
        ' CmbLevel
        ' 
        CmbLevel.DropDownStyle = ComboBoxStyle.DropDownList
        CmbLevel.Location = New Point(264, 28)
        CmbLevel.Name = "CmbLevel"
        CmbLevel.Size = New Size(130, 23)
        CmbLevel.TabIndex = 3
        CmbLevel.TabStop = False
        ' 
        ' LblMode
        ' 
        LblMode.AutoSize = True
        LblMode.Location = New Point(406, 8)
        LblMode.Name = "LblMode"
        LblMode.Size = New Size(38, 15)
        LblMode.TabIndex = 4
        LblMode.Text = "MODE"
        ' 
        ' CmbMode
        ' 
        CmbMode.DropDownStyle = ComboBoxStyle.DropDownList
        CmbMode.Location = New Point(406, 28)
        CmbMode.Name = "CmbMode"
        CmbMode.Size = New Size(150, 23)
        CmbMode.TabIndex = 5
        CmbMode.TabStop = False
        ' 
        ' BtnEsm
        ' 
        BtnEsm.CapText = "Ctrl+M"
        BtnEsm.Location = New Point(568, 18)
        BtnEsm.Name = "BtnEsm"
        BtnEsm.Size = New Size(72, 42)
        BtnEsm.TabIndex = 6
        BtnEsm.TabStop = False
        BtnEsm.Text = "ESM"
        ' 
        ' LblAudio
        ' 
        LblAudio.AutoSize = True
        LblAudio.Location = New Point(652, 8)
        LblAudio.Name = "LblAudio"
        LblAudio.Size = New Size(40, 15)
        LblAudio.TabIndex = 7
        LblAudio.Text = "AUDIO"
        ' 
        ' CmbAudio
        ' 
        CmbAudio.DropDownStyle = ComboBoxStyle.DropDownList
        CmbAudio.Location = New Point(652, 28)
        CmbAudio.Name = "CmbAudio"
        CmbAudio.Size = New Size(70, 23)
        CmbAudio.TabIndex = 8
        CmbAudio.TabStop = False
        ' 
        ' LblWpm
        ' 
        LblWpm.AutoSize = True
        LblWpm.Location = New Point(734, 8)
        LblWpm.Name = "LblWpm"
        LblWpm.Size = New Size(36, 15)
        LblWpm.TabIndex = 9
        LblWpm.Text = "WPM"
        ' 
        ' SegWpm
        ' 
        SegWpm.DisplayText = "20"
        SegWpm.Location = New Point(734, 24)
        SegWpm.Name = "SegWpm"
        SegWpm.Size = New Size(74, 44)
        SegWpm.TabIndex = 10
        SegWpm.TabStop = False
        ' 
        ' BtnWpmDown
        ' 
        BtnWpmDown.Location = New Point(812, 47)
        BtnWpmDown.Name = "BtnWpmDown"
        BtnWpmDown.Size = New Size(30, 21)
        BtnWpmDown.TabIndex = 11
        BtnWpmDown.TabStop = False
        BtnWpmDown.Text = "-"
        ' 
        ' BtnWpmUp
        ' 
        BtnWpmUp.Location = New Point(812, 24)
        BtnWpmUp.Name = "BtnWpmUp"
        BtnWpmUp.Size = New Size(30, 21)
        BtnWpmUp.TabIndex = 12
        BtnWpmUp.TabStop = False
        BtnWpmUp.Text = "+"
        ' 
        ' LblClock
        ' 
        LblClock.AutoSize = True
        LblClock.Location = New Point(856, 8)
        LblClock.Name = "LblClock"
        LblClock.Size = New Size(32, 15)
        LblClock.TabIndex = 13
        LblClock.Text = "TIME"
        ' 
        ' SegClock
        ' 
        SegClock.DisplayText = "0.00"
        SegClock.Location = New Point(856, 24)
        SegClock.Name = "SegClock"
        SegClock.Size = New Size(110, 44)
        SegClock.TabIndex = 14
        SegClock.TabStop = False
        ' 
        ' BtnMacros
        ' 
        BtnMacros.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        BtnMacros.CapText = ""
        BtnMacros.Location = New Point(978, 20)
        BtnMacros.Name = "BtnMacros"
        BtnMacros.Size = New Size(92, 44)
        BtnMacros.TabIndex = 15
        BtnMacros.TabStop = False
        BtnMacros.Text = "MACROS"
        ' 
        ' BtnStartStop
        ' 
        BtnStartStop.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        BtnStartStop.CapText = ""
        BtnStartStop.Location = New Point(1078, 18)
        BtnStartStop.Name = "BtnStartStop"
        BtnStartStop.Size = New Size(150, 48)
        BtnStartStop.TabIndex = 16
        BtnStartStop.TabStop = False
        BtnStartStop.Text = "START"
        ' 
        ' PanelStation
        ' 
        PanelStation.Controls.Add(LblMyCall)
        PanelStation.Controls.Add(TxtMyCall)
        PanelStation.Controls.Add(LblMyName)
        PanelStation.Controls.Add(TxtMyName)
        PanelStation.Controls.Add(LblMyQth)
        PanelStation.Controls.Add(TxtMyQth)
        PanelStation.Controls.Add(LblMyZone)
        PanelStation.Controls.Add(TxtMyZone)
        PanelStation.Controls.Add(LblMyNumber)
        PanelStation.Controls.Add(TxtMyNumber)
        PanelStation.Controls.Add(LblMyItu)
        PanelStation.Controls.Add(TxtMyItu)
        PanelStation.Controls.Add(LblVolume)
        PanelStation.Controls.Add(NudVolume)
        PanelStation.Controls.Add(LblSidetoneVolume)
        PanelStation.Controls.Add(NudSidetoneVolume)
        PanelStation.Controls.Add(ChkStraightKey)
        PanelStation.Controls.Add(ChkQrn)
        PanelStation.Controls.Add(ChkQrm)
        PanelStation.Controls.Add(ChkQsb)
        PanelStation.Controls.Add(ChkFlutter)
        PanelStation.Dock = DockStyle.Top
        PanelStation.Location = New Point(0, 78)
        PanelStation.Name = "PanelStation"
        PanelStation.Size = New Size(1240, 52)
        PanelStation.TabIndex = 1
        ' 
        ' LblMyCall
        ' 
        LblMyCall.AutoSize = True
        LblMyCall.Location = New Point(12, 4)
        LblMyCall.Name = "LblMyCall"
        LblMyCall.Size = New Size(52, 15)
        LblMyCall.TabIndex = 0
        LblMyCall.Text = "MY CALL"
        ' 
        ' TxtMyCall
        ' 
        TxtMyCall.Location = New Point(12, 21)
        TxtMyCall.Name = "TxtMyCall"
        TxtMyCall.Size = New Size(130, 23)
        TxtMyCall.TabIndex = 1
        TxtMyCall.TabStop = False
        ' 
        ' LblMyName
        ' 
        LblMyName.AutoSize = True
        LblMyName.Location = New Point(154, 4)
        LblMyName.Name = "LblMyName"
        LblMyName.Size = New Size(60, 15)
        LblMyName.TabIndex = 2
        LblMyName.Text = "MY NAME"
        ' 
        ' TxtMyName
        ' 
        TxtMyName.Location = New Point(154, 21)
        TxtMyName.Name = "TxtMyName"
        TxtMyName.Size = New Size(130, 23)
        TxtMyName.TabIndex = 3
        TxtMyName.TabStop = False
        ' 
        ' LblMyQth
        ' 
        LblMyQth.AutoSize = True
        LblMyQth.Location = New Point(296, 4)
        LblMyQth.Name = "LblMyQth"
        LblMyQth.Size = New Size(50, 15)
        LblMyQth.TabIndex = 4
        LblMyQth.Text = "MY QTH"
        ' 
        ' TxtMyQth
        ' 
        TxtMyQth.Location = New Point(296, 21)
        TxtMyQth.Name = "TxtMyQth"
        TxtMyQth.Size = New Size(160, 23)
        TxtMyQth.TabIndex = 5
        TxtMyQth.TabStop = False
        ' 
        ' LblMyZone
        ' 
        LblMyZone.AutoSize = True
        LblMyZone.Location = New Point(468, 4)
        LblMyZone.Name = "LblMyZone"
        LblMyZone.Size = New Size(58, 15)
        LblMyZone.TabIndex = 6
        LblMyZone.Text = "MY ZONE"
        ' 
        ' TxtMyZone
        ' 
        TxtMyZone.Location = New Point(468, 21)
        TxtMyZone.Name = "TxtMyZone"
        TxtMyZone.Size = New Size(50, 23)
        TxtMyZone.TabIndex = 7
        TxtMyZone.TabStop = False
        ' 
        ' LblMyItu
        ' 
        LblMyItu.AutoSize = True
        LblMyItu.Location = New Point(528, 4)
        LblMyItu.Name = "LblMyItu"
        LblMyItu.Size = New Size(50, 15)
        LblMyItu.TabIndex = 8
        LblMyItu.Text = "MY ITU"
        ' 
        ' TxtMyItu
        ' 
        TxtMyItu.Location = New Point(528, 21)
        TxtMyItu.Name = "TxtMyItu"
        TxtMyItu.Size = New Size(50, 23)
        TxtMyItu.TabIndex = 9
        TxtMyItu.TabStop = False
        ' 
        ' LblMyNumber
        ' 
        LblMyNumber.AutoSize = True
        LblMyNumber.Location = New Point(588, 4)
        LblMyNumber.Name = "LblMyNumber"
        LblMyNumber.Size = New Size(60, 15)
        LblMyNumber.TabIndex = 10
        LblMyNumber.Text = "MY NR"
        ' 
        ' TxtMyNumber
        ' 
        TxtMyNumber.Location = New Point(588, 21)
        TxtMyNumber.Name = "TxtMyNumber"
        TxtMyNumber.Size = New Size(80, 23)
        TxtMyNumber.TabIndex = 11
        TxtMyNumber.TabStop = False
        ' 
        ' LblVolume
        ' 
        LblVolume.AutoSize = True
        LblVolume.Location = New Point(914, 4)
        LblVolume.Name = "LblVolume"
        LblVolume.Size = New Size(30, 15)
        LblVolume.TabIndex = 12
        LblVolume.Text = "VOL"
        ' 
        ' NudVolume
        ' 
        NudVolume.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        NudVolume.Location = New Point(914, 21)
        NudVolume.Name = "NudVolume"
        NudVolume.Size = New Size(56, 23)
        NudVolume.TabIndex = 13
        NudVolume.TabStop = False
        NudVolume.Value = New Decimal(New Integer() {80, 0, 0, 0})
        ' 
        ' LblSidetoneVolume
        ' 
        LblSidetoneVolume.AutoSize = True
        LblSidetoneVolume.Location = New Point(982, 4)
        LblSidetoneVolume.Name = "LblSidetoneVolume"
        LblSidetoneVolume.Size = New Size(29, 15)
        LblSidetoneVolume.TabIndex = 14
        LblSidetoneVolume.Text = "SIDE"
        ' 
        ' NudSidetoneVolume
        ' 
        NudSidetoneVolume.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        NudSidetoneVolume.Location = New Point(982, 21)
        NudSidetoneVolume.Name = "NudSidetoneVolume"
        NudSidetoneVolume.Size = New Size(56, 23)
        NudSidetoneVolume.TabIndex = 15
        NudSidetoneVolume.TabStop = False
        NudSidetoneVolume.Value = New Decimal(New Integer() {80, 0, 0, 0})
        ' 
        ' ChkStraightKey
        ' 
        ChkStraightKey.AutoSize = True
        ChkStraightKey.Location = New Point(1058, 22)
        ChkStraightKey.Name = "ChkStraightKey"
        ChkStraightKey.Size = New Size(110, 19)
        ChkStraightKey.TabIndex = 16
        ChkStraightKey.TabStop = False
        ChkStraightKey.Text = "STRAIGHT KEY"
        ' 
        ' ChkQrn
        ' 
        ChkQrn.AutoSize = True
        ChkQrn.Location = New Point(672, 22)
        ChkQrn.Name = "ChkQrn"
        ChkQrn.Size = New Size(54, 19)
        ChkQrn.TabIndex = 17
        ChkQrn.TabStop = False
        ChkQrn.Text = "QRN"
        ' 
        ' ChkQrm
        ' 
        ChkQrm.AutoSize = True
        ChkQrm.Location = New Point(724, 22)
        ChkQrm.Name = "ChkQrm"
        ChkQrm.Size = New Size(54, 19)
        ChkQrm.TabIndex = 18
        ChkQrm.TabStop = False
        ChkQrm.Text = "QRM"
        ' 
        ' ChkQsb
        ' 
        ChkQsb.AutoSize = True
        ChkQsb.Location = New Point(776, 22)
        ChkQsb.Name = "ChkQsb"
        ChkQsb.Size = New Size(51, 19)
        ChkQsb.TabIndex = 19
        ChkQsb.TabStop = False
        ChkQsb.Text = "QSB"
        ' 
        ' ChkFlutter
        ' 
        ChkFlutter.AutoSize = True
        ChkFlutter.Location = New Point(828, 22)
        ChkFlutter.Name = "ChkFlutter"
        ChkFlutter.Size = New Size(74, 19)
        ChkFlutter.TabIndex = 20
        ChkFlutter.TabStop = False
        ChkFlutter.Text = "FLUTTER"
        ' 
        ' PanelEntry
        ' 
        PanelEntry.Controls.Add(LblCall)
        PanelEntry.Controls.Add(TxtCall)
        PanelEntry.Controls.Add(LblRstS)
        PanelEntry.Controls.Add(TxtRstS)
        PanelEntry.Controls.Add(LblRstR)
        PanelEntry.Controls.Add(TxtRstR)
        PanelEntry.Controls.Add(LblName)
        PanelEntry.Controls.Add(TxtName)
        PanelEntry.Controls.Add(LblQth)
        PanelEntry.Controls.Add(TxtQth)
        PanelEntry.Controls.Add(LblComment)
        PanelEntry.Controls.Add(TxtComment)
        PanelEntry.Dock = DockStyle.Top
        PanelEntry.Location = New Point(0, 130)
        PanelEntry.Name = "PanelEntry"
        PanelEntry.Size = New Size(1240, 78)
        PanelEntry.TabIndex = 2
        ' 
        ' LblCall
        ' 
        LblCall.AutoSize = True
        LblCall.Location = New Point(12, 6)
        LblCall.Name = "LblCall"
        LblCall.Size = New Size(32, 15)
        LblCall.TabIndex = 0
        LblCall.Text = "CALL"
        ' 
        ' TxtCall
        ' 
        TxtCall.Location = New Point(12, 24)
        TxtCall.Name = "TxtCall"
        TxtCall.Size = New Size(180, 23)
        TxtCall.TabIndex = 0
        ' 
        ' LblRstS
        ' 
        LblRstS.AutoSize = True
        LblRstS.Location = New Point(202, 6)
        LblRstS.Name = "LblRstS"
        LblRstS.Size = New Size(36, 15)
        LblRstS.TabIndex = 2
        LblRstS.Text = "RST S"
        ' 
        ' TxtRstS
        ' 
        TxtRstS.Location = New Point(202, 24)
        TxtRstS.Name = "TxtRstS"
        TxtRstS.Size = New Size(70, 23)
        TxtRstS.TabIndex = 1
        TxtRstS.Text = "599"
        ' 
        ' LblRstR
        ' 
        LblRstR.AutoSize = True
        LblRstR.Location = New Point(282, 6)
        LblRstR.Name = "LblRstR"
        LblRstR.Size = New Size(37, 15)
        LblRstR.TabIndex = 4
        LblRstR.Text = "RST R"
        ' 
        ' TxtRstR
        ' 
        TxtRstR.Location = New Point(282, 24)
        TxtRstR.Name = "TxtRstR"
        TxtRstR.Size = New Size(70, 23)
        TxtRstR.TabIndex = 2
        TxtRstR.Text = "599"
        ' 
        ' LblName
        ' 
        LblName.AutoSize = True
        LblName.Location = New Point(362, 6)
        LblName.Name = "LblName"
        LblName.Size = New Size(42, 15)
        LblName.TabIndex = 6
        LblName.Text = "NAME"
        ' 
        ' TxtName
        ' 
        TxtName.Location = New Point(362, 24)
        TxtName.Name = "TxtName"
        TxtName.Size = New Size(150, 23)
        TxtName.TabIndex = 3
        ' 
        ' LblQth
        ' 
        LblQth.AutoSize = True
        LblQth.Location = New Point(522, 6)
        LblQth.Name = "LblQth"
        LblQth.Size = New Size(30, 15)
        LblQth.TabIndex = 8
        LblQth.Text = "QTH"
        ' 
        ' TxtQth
        ' 
        TxtQth.Location = New Point(522, 24)
        TxtQth.Name = "TxtQth"
        TxtQth.Size = New Size(180, 23)
        TxtQth.TabIndex = 4
        ' 
        ' LblComment
        ' 
        LblComment.AutoSize = True
        LblComment.Location = New Point(712, 6)
        LblComment.Name = "LblComment"
        LblComment.Size = New Size(66, 15)
        LblComment.TabIndex = 10
        LblComment.Text = "COMMENT"
        ' 
        ' TxtComment
        ' 
        TxtComment.Location = New Point(712, 24)
        TxtComment.Name = "TxtComment"
        TxtComment.Size = New Size(250, 23)
        TxtComment.TabIndex = 5
        ' 
        ' PanelFKeys
        ' 
        PanelFKeys.Controls.Add(BtnF1)
        PanelFKeys.Controls.Add(BtnF2)
        PanelFKeys.Controls.Add(BtnF3)
        PanelFKeys.Controls.Add(BtnF4)
        PanelFKeys.Controls.Add(BtnF5)
        PanelFKeys.Controls.Add(BtnF6)
        PanelFKeys.Controls.Add(BtnF7)
        PanelFKeys.Controls.Add(BtnF8)
        PanelFKeys.Controls.Add(BtnF9)
        PanelFKeys.Controls.Add(BtnF10)
        PanelFKeys.Controls.Add(BtnF11)
        PanelFKeys.Controls.Add(BtnF12)
        PanelFKeys.Dock = DockStyle.Top
        PanelFKeys.Location = New Point(0, 208)
        PanelFKeys.Name = "PanelFKeys"
        PanelFKeys.Padding = New Padding(6, 4, 6, 4)
        PanelFKeys.Size = New Size(1240, 58)
        PanelFKeys.TabIndex = 3
        ' 
        ' BtnF1
        ' 
        BtnF1.CapText = "F1"
        BtnF1.Location = New Point(9, 7)
        BtnF1.Name = "BtnF1"
        BtnF1.Size = New Size(96, 44)
        BtnF1.TabIndex = 0
        BtnF1.TabStop = False
        ' 
        ' BtnF2
        ' 
        BtnF2.CapText = "F2"
        BtnF2.Location = New Point(111, 7)
        BtnF2.Name = "BtnF2"
        BtnF2.Size = New Size(96, 44)
        BtnF2.TabIndex = 1
        BtnF2.TabStop = False
        ' 
        ' BtnF3
        ' 
        BtnF3.CapText = "F3"
        BtnF3.Location = New Point(213, 7)
        BtnF3.Name = "BtnF3"
        BtnF3.Size = New Size(96, 44)
        BtnF3.TabIndex = 2
        BtnF3.TabStop = False
        ' 
        ' BtnF4
        ' 
        BtnF4.CapText = "F4"
        BtnF4.Location = New Point(315, 7)
        BtnF4.Name = "BtnF4"
        BtnF4.Size = New Size(96, 44)
        BtnF4.TabIndex = 3
        BtnF4.TabStop = False
        ' 
        ' BtnF5
        ' 
        BtnF5.CapText = "F5"
        BtnF5.Location = New Point(417, 7)
        BtnF5.Name = "BtnF5"
        BtnF5.Size = New Size(96, 44)
        BtnF5.TabIndex = 4
        BtnF5.TabStop = False
        ' 
        ' BtnF6
        ' 
        BtnF6.CapText = "F6"
        BtnF6.Location = New Point(519, 7)
        BtnF6.Name = "BtnF6"
        BtnF6.Size = New Size(96, 44)
        BtnF6.TabIndex = 5
        BtnF6.TabStop = False
        ' 
        ' BtnF7
        ' 
        BtnF7.CapText = "F7"
        BtnF7.Location = New Point(621, 7)
        BtnF7.Name = "BtnF7"
        BtnF7.Size = New Size(96, 44)
        BtnF7.TabIndex = 6
        BtnF7.TabStop = False
        ' 
        ' BtnF8
        ' 
        BtnF8.CapText = "F8"
        BtnF8.Location = New Point(723, 7)
        BtnF8.Name = "BtnF8"
        BtnF8.Size = New Size(96, 44)
        BtnF8.TabIndex = 7
        BtnF8.TabStop = False
        ' 
        ' BtnF9
        ' 
        BtnF9.CapText = "F9"
        BtnF9.Location = New Point(825, 7)
        BtnF9.Name = "BtnF9"
        BtnF9.Size = New Size(96, 44)
        BtnF9.TabIndex = 8
        BtnF9.TabStop = False
        ' 
        ' BtnF10
        ' 
        BtnF10.CapText = "F10"
        BtnF10.Location = New Point(927, 7)
        BtnF10.Name = "BtnF10"
        BtnF10.Size = New Size(96, 44)
        BtnF10.TabIndex = 9
        BtnF10.TabStop = False
        ' 
        ' BtnF11
        ' 
        BtnF11.CapText = "F11"
        BtnF11.Location = New Point(1029, 7)
        BtnF11.Name = "BtnF11"
        BtnF11.Size = New Size(96, 44)
        BtnF11.TabIndex = 10
        BtnF11.TabStop = False
        ' 
        ' BtnF12
        ' 
        BtnF12.CapText = "F12"
        BtnF12.Location = New Point(1131, 7)
        BtnF12.Name = "BtnF12"
        BtnF12.Size = New Size(96, 44)
        BtnF12.TabIndex = 11
        BtnF12.TabStop = False
        ' 
        ' PanelKeyboard
        ' 
        PanelKeyboard.Controls.Add(LblKeyboard)
        PanelKeyboard.Controls.Add(TxtKeyboardSend)
        PanelKeyboard.Controls.Add(BtnKeyboardSend)
        PanelKeyboard.Dock = DockStyle.Top
        PanelKeyboard.Location = New Point(0, 266)
        PanelKeyboard.Name = "PanelKeyboard"
        PanelKeyboard.Size = New Size(1240, 54)
        PanelKeyboard.TabIndex = 4
        ' 
        ' LblKeyboard
        ' 
        LblKeyboard.AutoSize = True
        LblKeyboard.Location = New Point(12, 4)
        LblKeyboard.Name = "LblKeyboard"
        LblKeyboard.Size = New Size(120, 15)
        LblKeyboard.TabIndex = 0
        LblKeyboard.Text = "FREE TX — TYPE + ENTER"
        ' 
        ' TxtKeyboardSend
        ' 
        TxtKeyboardSend.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        TxtKeyboardSend.Location = New Point(12, 21)
        TxtKeyboardSend.Name = "TxtKeyboardSend"
        TxtKeyboardSend.Size = New Size(1092, 23)
        TxtKeyboardSend.TabIndex = 1
        ' 
        ' BtnKeyboardSend
        ' 
        BtnKeyboardSend.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        BtnKeyboardSend.CapText = ""
        BtnKeyboardSend.Location = New Point(1114, 17)
        BtnKeyboardSend.Name = "BtnKeyboardSend"
        BtnKeyboardSend.Size = New Size(114, 30)
        BtnKeyboardSend.TabIndex = 2
        BtnKeyboardSend.TabStop = False
        BtnKeyboardSend.Text = "SEND"
        ' 
        ' PanelConversation
        ' 
        PanelConversation.Controls.Add(RtbConversation)
        PanelConversation.Dock = DockStyle.Fill
        PanelConversation.Location = New Point(0, 310)
        PanelConversation.Name = "PanelConversation"
        PanelConversation.Padding = New Padding(10)
        PanelConversation.Size = New Size(1240, 300)
        PanelConversation.TabIndex = 5
        ' 
        ' RtbConversation
        ' 
        RtbConversation.Dock = DockStyle.Fill
        RtbConversation.Location = New Point(10, 10)
        RtbConversation.Name = "RtbConversation"
        RtbConversation.ReadOnly = True
        RtbConversation.Size = New Size(1220, 324)
        RtbConversation.TabIndex = 0
        RtbConversation.TabStop = False
        RtbConversation.Text = ""
        ' 
        ' SplitterLog
        ' 
        SplitterLog.Dock = DockStyle.Bottom
        SplitterLog.Height = 6
        SplitterLog.Location = New Point(0, 604)
        SplitterLog.MinExtra = 80
        SplitterLog.MinSize = 178
        SplitterLog.Name = "SplitterLog"
        SplitterLog.Size = New Size(1240, 6)
        SplitterLog.TabIndex = 6
        SplitterLog.TabStop = False
        ' 
        ' PanelLog
        ' 
        PanelLog.Controls.Add(DgvLog)
        PanelLog.Dock = DockStyle.Bottom
        PanelLog.Location = New Point(0, 610)
        PanelLog.Name = "PanelLog"
        PanelLog.Padding = New Padding(10, 4, 10, 4)
        PanelLog.Size = New Size(1240, 178)
        PanelLog.TabIndex = 5
        ' 
        ' DgvLog
        ' 
        DgvLog.AllowUserToAddRows = False
        DgvLog.AllowUserToDeleteRows = False
        DgvLog.Dock = DockStyle.Fill
        DgvLog.Location = New Point(10, 4)
        DgvLog.Name = "DgvLog"
        DgvLog.ReadOnly = True
        DgvLog.RowHeadersVisible = False
        DgvLog.Size = New Size(1220, 170)
        DgvLog.TabIndex = 0
        DgvLog.TabStop = False
        ' 
        ' PanelStatus
        ' 
        PanelStatus.Controls.Add(LedTx)
        PanelStatus.Controls.Add(LedRx)
        PanelStatus.Controls.Add(LedEsm)
        PanelStatus.Controls.Add(LedBox)
        PanelStatus.Controls.Add(ChkEye)
        PanelStatus.Controls.Add(ChkTx)
        PanelStatus.Controls.Add(ChkMon)
        PanelStatus.Controls.Add(LblStatus)
        PanelStatus.Dock = DockStyle.Bottom
        PanelStatus.Location = New Point(0, 788)
        PanelStatus.Name = "PanelStatus"
        PanelStatus.Size = New Size(1240, 30)
        PanelStatus.TabIndex = 6
        ' 
        ' LedTx
        ' 
        LedTx.ColorKind = ClassTrainerConsoleLed.LedColorKind.Amber
        LedTx.Location = New Point(12, 6)
        LedTx.Name = "LedTx"
        LedTx.Size = New Size(60, 18)
        LedTx.TabIndex = 0
        LedTx.TabStop = False
        LedTx.Text = "TX"
        ' 
        ' LedRx
        ' 
        LedRx.ColorKind = ClassTrainerConsoleLed.LedColorKind.Green
        LedRx.Location = New Point(80, 6)
        LedRx.Name = "LedRx"
        LedRx.Size = New Size(60, 18)
        LedRx.TabIndex = 1
        LedRx.TabStop = False
        LedRx.Text = "RX"
        ' 
        ' LedEsm
        ' 
        LedEsm.ColorKind = ClassTrainerConsoleLed.LedColorKind.Amber
        LedEsm.Location = New Point(148, 6)
        LedEsm.Name = "LedEsm"
        LedEsm.Size = New Size(70, 18)
        LedEsm.TabIndex = 2
        LedEsm.TabStop = False
        LedEsm.Text = "ESM"
        ' 
        ' LedBox
        ' 
        LedBox.ColorKind = ClassTrainerConsoleLed.LedColorKind.Green
        LedBox.Location = New Point(226, 6)
        LedBox.Name = "LedBox"
        LedBox.Size = New Size(70, 18)
        LedBox.TabIndex = 4
        LedBox.TabStop = False
        LedBox.Text = "BOX"
        ' 
        ' ChkEye
        ' 
        ChkEye.AutoSize = True
        ChkEye.Location = New Point(308, 5)
        ChkEye.Name = "ChkEye"
        ChkEye.Size = New Size(48, 19)
        ChkEye.TabIndex = 5
        ChkEye.TabStop = False
        ChkEye.Text = "RX"
        ' 
        ' ChkTx
        ' 
        ChkTx.AutoSize = True
        ChkTx.Location = New Point(356, 5)
        ChkTx.Name = "ChkTx"
        ChkTx.Size = New Size(44, 19)
        ChkTx.TabIndex = 6
        ChkTx.TabStop = False
        ChkTx.Text = "TX"
        ' 
        ' ChkMon
        ' 
        ChkMon.AutoSize = True
        ChkMon.Location = New Point(404, 5)
        ChkMon.Name = "ChkMon"
        ChkMon.Size = New Size(56, 19)
        ChkMon.TabIndex = 7
        ChkMon.TabStop = False
        ChkMon.Text = "MON"
        ' 
        ' LblStatus
        ' 
        LblStatus.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        LblStatus.Location = New Point(466, 7)
        LblStatus.Name = "LblStatus"
        LblStatus.Size = New Size(762, 17)
        LblStatus.TabIndex = 3
        LblStatus.Text = "READY"
        LblStatus.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' FormQsoTrainer
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1240, 818)
        Controls.Add(PanelConversation)
        Controls.Add(SplitterLog)
        Controls.Add(PanelLog)
        Controls.Add(PanelStatus)
        Controls.Add(PanelKeyboard)
        Controls.Add(PanelFKeys)
        Controls.Add(PanelEntry)
        Controls.Add(PanelStation)
        Controls.Add(PanelHeader)
        KeyPreview = True
        MaximizeBox = False
        MinimumSize = New Size(1080, 700)
        Name = "FormQsoTrainer"
        StartPosition = FormStartPosition.CenterScreen
        Text = "QSO Trainer"
        PanelHeader.ResumeLayout(False)
        PanelHeader.PerformLayout()
        PanelStation.ResumeLayout(False)
        PanelStation.PerformLayout()
        PanelEntry.ResumeLayout(False)
        PanelEntry.PerformLayout()
        PanelFKeys.ResumeLayout(False)
        PanelKeyboard.ResumeLayout(False)
        PanelKeyboard.PerformLayout()
        PanelConversation.ResumeLayout(False)
        PanelLog.ResumeLayout(False)
        CType(DgvLog, System.ComponentModel.ISupportInitialize).EndInit()
        CType(NudVolume, System.ComponentModel.ISupportInitialize).EndInit()
        CType(NudSidetoneVolume, System.ComponentModel.ISupportInitialize).EndInit()
        PanelStatus.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

End Class
End Namespace
