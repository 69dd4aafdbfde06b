Namespace CW1
Partial Class FormKeyer
    Inherits ClassRemoteControlV2FormBase

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        TabSelector = New ClassRemoteControlV2TabStrip()
        TabMain = New ClassRemoteControlV2TabHost()
        TabCw = New System.Windows.Forms.TabPage()
        TlpCwMain = New System.Windows.Forms.TableLayoutPanel()
        TlpCwLeft = New System.Windows.Forms.TableLayoutPanel()
        BtnSend = New ClassRemoteControlV2RigButton()
        TxtSend = New System.Windows.Forms.TextBox()
        BtnCwStop = New ClassRemoteControlV2RigButton()
        LblCwRouteHint = New System.Windows.Forms.Label()
        BtnEnableCwRoute = New ClassRemoteControlV2RigButton()
        ChkImmediateSend = New ClassRemoteControlV2CheckBox()
        FlpWpm = New System.Windows.Forms.FlowLayoutPanel()
        BtnWpmMinus = New ClassRemoteControlV2RigButton()
        BtnWpmPlus = New ClassRemoteControlV2RigButton()
        LblWpm = New System.Windows.Forms.Label()
        NumWpm = New System.Windows.Forms.NumericUpDown()
        FlpSidetone = New System.Windows.Forms.FlowLayoutPanel()
        LblSidetone = New System.Windows.Forms.Label()
        BtnGainMinus = New ClassRemoteControlV2RigButton()
        BtnGainPlus = New ClassRemoteControlV2RigButton()
        NumSidetoneGain = New System.Windows.Forms.NumericUpDown()
        TlpMacros = New System.Windows.Forms.TableLayoutPanel()
        LblF1 = New System.Windows.Forms.Label()
        TxtMacro1 = New System.Windows.Forms.TextBox()
        BtnMacro1 = New ClassRemoteControlV2RigButton()
        LblF2 = New System.Windows.Forms.Label()
        TxtMacro2 = New System.Windows.Forms.TextBox()
        BtnMacro2 = New ClassRemoteControlV2RigButton()
        LblF3 = New System.Windows.Forms.Label()
        TxtMacro3 = New System.Windows.Forms.TextBox()
        BtnMacro3 = New ClassRemoteControlV2RigButton()
        LblF4 = New System.Windows.Forms.Label()
        TxtMacro4 = New System.Windows.Forms.TextBox()
        BtnMacro4 = New ClassRemoteControlV2RigButton()
        LblF5 = New System.Windows.Forms.Label()
        TxtMacro5 = New System.Windows.Forms.TextBox()
        BtnMacro5 = New ClassRemoteControlV2RigButton()
        LblF6 = New System.Windows.Forms.Label()
        TxtMacro6 = New System.Windows.Forms.TextBox()
        BtnMacro6 = New ClassRemoteControlV2RigButton()
        LblF7 = New System.Windows.Forms.Label()
        TxtMacro7 = New System.Windows.Forms.TextBox()
        BtnMacro7 = New ClassRemoteControlV2RigButton()
        LblF8 = New System.Windows.Forms.Label()
        TxtMacro8 = New System.Windows.Forms.TextBox()
        BtnMacro8 = New ClassRemoteControlV2RigButton()
        LblF9 = New System.Windows.Forms.Label()
        TxtMacro9 = New System.Windows.Forms.TextBox()
        BtnMacro9 = New ClassRemoteControlV2RigButton()
        LblF10 = New System.Windows.Forms.Label()
        TxtMacro10 = New System.Windows.Forms.TextBox()
        BtnMacro10 = New ClassRemoteControlV2RigButton()
        TabVoice = New System.Windows.Forms.TabPage()
        LblVoiceHint = New System.Windows.Forms.Label()
        LblVoiceEscHint = New System.Windows.Forms.Label()
        LblVoicePttCountdown = New System.Windows.Forms.Label()
        LblVoicePttState = New System.Windows.Forms.Label()
        LblVoicePttMode = New System.Windows.Forms.Label()
        SwVoicePttToggle = New ClassRemoteControlV2CheckBox()
        BtnVoicePtt = New ClassRemoteControlV2RigButton()
        FlpVoiceNamesRow2 = New System.Windows.Forms.FlowLayoutPanel()
        TxtVoiceName6 = New System.Windows.Forms.TextBox()
        TxtVoiceName7 = New System.Windows.Forms.TextBox()
        TxtVoiceName8 = New System.Windows.Forms.TextBox()
        TxtVoiceName9 = New System.Windows.Forms.TextBox()
        TxtVoiceName10 = New System.Windows.Forms.TextBox()
        FlpVoiceButtonsRow2 = New System.Windows.Forms.FlowLayoutPanel()
        BtnVoice6 = New ClassRemoteControlV2RigButton()
        BtnVoice7 = New ClassRemoteControlV2RigButton()
        BtnVoice8 = New ClassRemoteControlV2RigButton()
        BtnVoice9 = New ClassRemoteControlV2RigButton()
        BtnVoice10 = New ClassRemoteControlV2RigButton()
        FlpVoiceNamesRow1 = New System.Windows.Forms.FlowLayoutPanel()
        TxtVoiceName1 = New System.Windows.Forms.TextBox()
        TxtVoiceName2 = New System.Windows.Forms.TextBox()
        TxtVoiceName3 = New System.Windows.Forms.TextBox()
        TxtVoiceName4 = New System.Windows.Forms.TextBox()
        TxtVoiceName5 = New System.Windows.Forms.TextBox()
        FlpVoiceButtonsRow1 = New System.Windows.Forms.FlowLayoutPanel()
        BtnVoice1 = New ClassRemoteControlV2RigButton()
        BtnVoice2 = New ClassRemoteControlV2RigButton()
        BtnVoice3 = New ClassRemoteControlV2RigButton()
        BtnVoice4 = New ClassRemoteControlV2RigButton()
        BtnVoice5 = New ClassRemoteControlV2RigButton()
        BtnVoiceRecordMode = New ClassRemoteControlV2RigButton()
        TabSettings = New System.Windows.Forms.TabPage()
        TxtLog = New System.Windows.Forms.TextBox()
        BtnConnect = New ClassRemoteControlV2RigButton()
        LblConnectionStatus = New System.Windows.Forms.Label()
        LblConnectionTitle = New System.Windows.Forms.Label()
        CmbVoiceTarget = New System.Windows.Forms.ComboBox()
        LblVoiceTarget = New System.Windows.Forms.Label()
        CmbVoiceSource = New System.Windows.Forms.ComboBox()
        LblVoiceSource = New System.Windows.Forms.Label()
        LblVoiceMonitor = New System.Windows.Forms.Label()
        SliderVoiceMonitor = New System.Windows.Forms.TrackBar()
        SwCommandListener = New ClassRemoteControlV2CheckBox()
        LblN1mmCommandListener = New System.Windows.Forms.Label()
        LblCmdListenerPort = New System.Windows.Forms.Label()
        TabMain.SuspendLayout()
        TabCw.SuspendLayout()
        TlpCwMain.SuspendLayout()
        TlpCwLeft.SuspendLayout()
        FlpWpm.SuspendLayout()
        CType(NumWpm, ComponentModel.ISupportInitialize).BeginInit()
        FlpSidetone.SuspendLayout()
        CType(NumSidetoneGain, ComponentModel.ISupportInitialize).BeginInit()
        CType(SliderVoiceMonitor, ComponentModel.ISupportInitialize).BeginInit()
        TlpMacros.SuspendLayout()
        TabVoice.SuspendLayout()
        FlpVoiceNamesRow2.SuspendLayout()
        FlpVoiceButtonsRow2.SuspendLayout()
        FlpVoiceNamesRow1.SuspendLayout()
        FlpVoiceButtonsRow1.SuspendLayout()
        TabSettings.SuspendLayout()
        SuspendLayout()
        ' 
        ' TabSelector
        ' 
        TabSelector.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        TabSelector.BaseTabControl = TabMain
        TabSelector.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Point)
        TabSelector.Location = New Point(3, 46)
        TabSelector.Name = "TabSelector"
        TabSelector.Size = New Size(494, 30)
        TabSelector.TabIndex = 0
        ' 
        ' TabMain
        ' 
        TabMain.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        TabMain.Controls.Add(TabCw)
        TabMain.Controls.Add(TabVoice)
        TabMain.Controls.Add(TabSettings)
        TabMain.Location = New Point(3, 76)
        TabMain.Multiline = True
        TabMain.Name = "TabMain"
        TabMain.SelectedIndex = 0
        TabMain.Size = New Size(491, 423)
        TabMain.TabIndex = 1
        ' 
        ' TabCw
        ' 
        TabCw.Controls.Add(TlpCwMain)
        TabCw.Location = New Point(4, 24)
        TabCw.Name = "TabCw"
        TabCw.Padding = New Padding(3)
        TabCw.Size = New Size(483, 395)
        TabCw.TabIndex = 0
        TabCw.Text = "CW"
        ' 
        ' TlpCwMain
        ' 
        TlpCwMain.ColumnCount = 2
        TlpCwMain.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 165F))
        TlpCwMain.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TlpCwMain.Controls.Add(TlpCwLeft, 0, 0)
        TlpCwMain.Controls.Add(TlpMacros, 1, 0)
        TlpCwMain.Dock = DockStyle.Fill
        TlpCwMain.Location = New Point(3, 3)
        TlpCwMain.Name = "TlpCwMain"
        TlpCwMain.Padding = New Padding(8, 6, 8, 2)
        TlpCwMain.RowCount = 1
        TlpCwMain.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TlpCwMain.Size = New Size(477, 389)
        TlpCwMain.TabIndex = 0
        ' 
        ' TlpCwLeft
        ' 
        TlpCwLeft.ColumnCount = 1
        TlpCwLeft.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TlpCwLeft.Controls.Add(BtnSend, 0, 0)
        TlpCwLeft.Controls.Add(TxtSend, 0, 1)
        TlpCwLeft.Controls.Add(BtnCwStop, 0, 2)
        TlpCwLeft.Controls.Add(ChkImmediateSend, 0, 3)
        TlpCwLeft.Controls.Add(FlpWpm, 0, 4)
        TlpCwLeft.Controls.Add(LblCwRouteHint, 0, 5)
        TlpCwLeft.Controls.Add(BtnEnableCwRoute, 0, 6)
        TlpCwLeft.Controls.Add(FlpSidetone, 0, 7)
        TlpCwLeft.Dock = DockStyle.Fill
        TlpCwLeft.Location = New Point(11, 9)
        TlpCwLeft.Name = "TlpCwLeft"
        TlpCwLeft.RowCount = 8
        TlpCwLeft.RowStyles.Add(New RowStyle())
        TlpCwLeft.RowStyles.Add(New RowStyle())
        TlpCwLeft.RowStyles.Add(New RowStyle())
        TlpCwLeft.RowStyles.Add(New RowStyle())
        TlpCwLeft.RowStyles.Add(New RowStyle())
        TlpCwLeft.RowStyles.Add(New RowStyle())
        TlpCwLeft.RowStyles.Add(New RowStyle())
        TlpCwLeft.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TlpCwLeft.Size = New Size(159, 371)
        TlpCwLeft.TabIndex = 0
        ' 
        ' BtnSend
        ' 
        BtnSend.Location = New Point(3, 3)
        BtnSend.Margin = New Padding(3)
        BtnSend.Name = "BtnSend"
        BtnSend.Size = New Size(58, 30)
        BtnSend.TabIndex = 5
        BtnSend.Text = "Send"
        ' 
        ' TxtSend
        ' 
        TxtSend.CharacterCasing = CharacterCasing.Upper
        TxtSend.Dock = DockStyle.Fill
        TxtSend.Location = New Point(3, 39)
        TxtSend.MaxLength = 120
        TxtSend.Multiline = True
        TxtSend.Name = "TxtSend"
        TxtSend.Size = New Size(153, 44)
        TxtSend.TabIndex = 4
        ' 
        ' BtnCwStop
        ' 
        BtnCwStop.Location = New Point(3, 86)
        BtnCwStop.Margin = New Padding(3, 0, 3, 3)
        BtnCwStop.Name = "BtnCwStop"
        BtnCwStop.Size = New Size(58, 30)
        BtnCwStop.TabIndex = 22
        BtnCwStop.Text = "STOP"
        ' 
        ' LblCwRouteHint
        ' 
        LblCwRouteHint.AutoSize = False
        LblCwRouteHint.Font = New Font("Segoe UI", 10F, FontStyle.Regular, GraphicsUnit.Point)
        LblCwRouteHint.ForeColor = Color.FromArgb(CByte(255), CByte(90), CByte(70))
        LblCwRouteHint.Location = New Point(3, 175)
        LblCwRouteHint.Margin = New Padding(3, 3, 3, 0)
        LblCwRouteHint.Name = "LblCwRouteHint"
        LblCwRouteHint.Size = New Size(153, 56)
        LblCwRouteHint.TabIndex = 40
        LblCwRouteHint.Text = "CW route off"
        LblCwRouteHint.Visible = False
        ' 
        ' BtnEnableCwRoute
        ' 
        BtnEnableCwRoute.Location = New Point(3, 231)
        BtnEnableCwRoute.Margin = New Padding(3, 2, 3, 3)
        BtnEnableCwRoute.Name = "BtnEnableCwRoute"
        BtnEnableCwRoute.Size = New Size(104, 30)
        BtnEnableCwRoute.TabIndex = 41
        BtnEnableCwRoute.Text = "Enable CW"
        BtnEnableCwRoute.Visible = False
        ' 
        ' ChkImmediateSend
        ' 
        ChkImmediateSend.AutoSize = True
        ChkImmediateSend.Location = New Point(3, 122)
        ChkImmediateSend.Margin = New Padding(3, 3, 3, 3)
        ChkImmediateSend.Name = "ChkImmediateSend"
        ChkImmediateSend.Size = New Size(112, 19)
        ChkImmediateSend.TabIndex = 24
        ChkImmediateSend.Text = "Immediate Send"
        ' 
        ' FlpWpm
        ' 
        FlpWpm.AutoSize = True
        FlpWpm.Controls.Add(LblWpm)
        FlpWpm.Controls.Add(BtnWpmMinus)
        FlpWpm.Controls.Add(BtnWpmPlus)
        FlpWpm.Controls.Add(NumWpm)
        FlpWpm.Location = New Point(0, 144)
        FlpWpm.Margin = New Padding(0)
        FlpWpm.Name = "FlpWpm"
        FlpWpm.Size = New Size(159, 58)
        FlpWpm.TabIndex = 7
        ' 
        ' BtnWpmMinus
        ' 
        BtnWpmMinus.Location = New Point(3, 27)
        BtnWpmMinus.Margin = New Padding(3)
        BtnWpmMinus.Name = "BtnWpmMinus"
        BtnWpmMinus.Size = New Size(40, 28)
        BtnWpmMinus.TabIndex = 0
        BtnWpmMinus.Text = "-"
        ' 
        ' BtnWpmPlus
        ' 
        BtnWpmPlus.Location = New Point(49, 27)
        BtnWpmPlus.Margin = New Padding(3)
        BtnWpmPlus.Name = "BtnWpmPlus"
        BtnWpmPlus.Size = New Size(40, 28)
        BtnWpmPlus.TabIndex = 2
        BtnWpmPlus.Text = "+"
        ' 
        ' LblWpm
        ' 
        LblWpm.AutoSize = True
        LblWpm.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        LblWpm.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        FlpWpm.SetFlowBreak(LblWpm, True)
        LblWpm.Location = New Point(3, 13)
        LblWpm.Margin = New Padding(3, 0, 3, 0)
        LblWpm.Name = "LblWpm"
        LblWpm.Size = New Size(76, 17)
        LblWpm.TabIndex = 6
        LblWpm.Text = "Speed (WPM)"
        ' 
        ' NumWpm
        ' 
        NumWpm.Font = New Font("Segoe UI", 11F)
        NumWpm.Location = New Point(95, 27)
        NumWpm.Minimum = New Decimal(New Integer() {5, 0, 0, 0})
        NumWpm.Name = "NumWpm"
        NumWpm.Size = New Size(58, 27)
        NumWpm.TabIndex = 1
        NumWpm.Value = New Decimal(New Integer() {30, 0, 0, 0})
        ' 
        ' FlpSidetone
        ' 
        FlpSidetone.AutoSize = True
        FlpSidetone.Controls.Add(LblSidetone)
        FlpSidetone.Controls.Add(BtnGainMinus)
        FlpSidetone.Controls.Add(BtnGainPlus)
        FlpSidetone.Controls.Add(NumSidetoneGain)
        FlpSidetone.Location = New Point(0, 202)
        FlpSidetone.Margin = New Padding(0)
        FlpSidetone.Name = "FlpSidetone"
        FlpSidetone.Size = New Size(159, 58)
        FlpSidetone.TabIndex = 9
        ' 
        ' LblSidetone
        ' 
        LblSidetone.AutoSize = True
        LblSidetone.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        LblSidetone.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        FlpSidetone.SetFlowBreak(LblSidetone, True)
        LblSidetone.Location = New Point(3, 13)
        LblSidetone.Margin = New Padding(3, 0, 3, 0)
        LblSidetone.Name = "LblSidetone"
        LblSidetone.Size = New Size(98, 17)
        LblSidetone.TabIndex = 8
        LblSidetone.Text = "Sidetone volume"
        ' 
        ' BtnGainMinus
        ' 
        BtnGainMinus.Location = New Point(3, 27)
        BtnGainMinus.Margin = New Padding(3)
        BtnGainMinus.Name = "BtnGainMinus"
        BtnGainMinus.Size = New Size(40, 28)
        BtnGainMinus.TabIndex = 0
        BtnGainMinus.Text = "-"
        ' 
        ' BtnGainPlus
        ' 
        BtnGainPlus.Location = New Point(49, 27)
        BtnGainPlus.Margin = New Padding(3)
        BtnGainPlus.Name = "BtnGainPlus"
        BtnGainPlus.Size = New Size(40, 28)
        BtnGainPlus.TabIndex = 2
        BtnGainPlus.Text = "+"
        ' 
        ' NumSidetoneGain
        ' 
        NumSidetoneGain.Font = New Font("Segoe UI", 11F)
        NumSidetoneGain.Location = New Point(95, 27)
        NumSidetoneGain.Name = "NumSidetoneGain"
        NumSidetoneGain.Size = New Size(58, 27)
        NumSidetoneGain.TabIndex = 1
        NumSidetoneGain.Value = New Decimal(New Integer() {30, 0, 0, 0})
        ' 
        ' TlpMacros
        ' 
        TlpMacros.ColumnCount = 3
        TlpMacros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 32F))
        TlpMacros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 194F))
        TlpMacros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 64F))
        TlpMacros.Controls.Add(LblF1, 0, 0)
        TlpMacros.Controls.Add(TxtMacro1, 1, 0)
        TlpMacros.Controls.Add(BtnMacro1, 2, 0)
        TlpMacros.Controls.Add(LblF2, 0, 1)
        TlpMacros.Controls.Add(TxtMacro2, 1, 1)
        TlpMacros.Controls.Add(BtnMacro2, 2, 1)
        TlpMacros.Controls.Add(LblF3, 0, 2)
        TlpMacros.Controls.Add(TxtMacro3, 1, 2)
        TlpMacros.Controls.Add(BtnMacro3, 2, 2)
        TlpMacros.Controls.Add(LblF4, 0, 3)
        TlpMacros.Controls.Add(TxtMacro4, 1, 3)
        TlpMacros.Controls.Add(BtnMacro4, 2, 3)
        TlpMacros.Controls.Add(LblF5, 0, 4)
        TlpMacros.Controls.Add(TxtMacro5, 1, 4)
        TlpMacros.Controls.Add(BtnMacro5, 2, 4)
        TlpMacros.Controls.Add(LblF6, 0, 5)
        TlpMacros.Controls.Add(TxtMacro6, 1, 5)
        TlpMacros.Controls.Add(BtnMacro6, 2, 5)
        TlpMacros.Controls.Add(LblF7, 0, 6)
        TlpMacros.Controls.Add(TxtMacro7, 1, 6)
        TlpMacros.Controls.Add(BtnMacro7, 2, 6)
        TlpMacros.Controls.Add(LblF8, 0, 7)
        TlpMacros.Controls.Add(TxtMacro8, 1, 7)
        TlpMacros.Controls.Add(BtnMacro8, 2, 7)
        TlpMacros.Controls.Add(LblF9, 0, 8)
        TlpMacros.Controls.Add(TxtMacro9, 1, 8)
        TlpMacros.Controls.Add(BtnMacro9, 2, 8)
        TlpMacros.Controls.Add(LblF10, 0, 9)
        TlpMacros.Controls.Add(TxtMacro10, 1, 9)
        TlpMacros.Controls.Add(BtnMacro10, 2, 9)
        TlpMacros.Dock = DockStyle.Fill
        TlpMacros.Location = New Point(176, 9)
        TlpMacros.Name = "TlpMacros"
        TlpMacros.RowCount = 11
        TlpMacros.RowStyles.Add(New RowStyle())
        TlpMacros.RowStyles.Add(New RowStyle())
        TlpMacros.RowStyles.Add(New RowStyle())
        TlpMacros.RowStyles.Add(New RowStyle())
        TlpMacros.RowStyles.Add(New RowStyle())
        TlpMacros.RowStyles.Add(New RowStyle())
        TlpMacros.RowStyles.Add(New RowStyle())
        TlpMacros.RowStyles.Add(New RowStyle())
        TlpMacros.RowStyles.Add(New RowStyle())
        TlpMacros.RowStyles.Add(New RowStyle())
        TlpMacros.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TlpMacros.Size = New Size(290, 371)
        TlpMacros.TabIndex = 1
        ' 
        ' LblF1
        ' 
        LblF1.AutoSize = True
        LblF1.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblF1.Location = New Point(3, 8)
        LblF1.Margin = New Padding(3, 8, 3, 3)
        LblF1.Name = "LblF1"
        LblF1.Size = New Size(17, 17)
        LblF1.TabIndex = 1
        LblF1.Text = "F1"
        ' 
        ' TxtMacro1
        ' 
        TxtMacro1.AutoSize = False
        TxtMacro1.CharacterCasing = CharacterCasing.Upper
        TxtMacro1.Dock = DockStyle.Fill
        TxtMacro1.Location = New Point(35, 3)
        TxtMacro1.MaxLength = 120
        TxtMacro1.Name = "TxtMacro1"
        TxtMacro1.Size = New Size(188, 28)
        TxtMacro1.TabIndex = 1
        ' 
        ' BtnMacro1
        ' 
        BtnMacro1.Location = New Point(229, 3)
        BtnMacro1.Margin = New Padding(3)
        BtnMacro1.Name = "BtnMacro1"
        BtnMacro1.Size = New Size(58, 28)
        BtnMacro1.TabIndex = 11
        BtnMacro1.Text = "Send"
        ' 
        ' LblF2
        ' 
        LblF2.AutoSize = True
        LblF2.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblF2.Location = New Point(3, 42)
        LblF2.Margin = New Padding(3, 8, 3, 3)
        LblF2.Name = "LblF2"
        LblF2.Size = New Size(17, 17)
        LblF2.TabIndex = FormContentBottomMargin
        LblF2.Text = "F2"
        ' 
        ' TxtMacro2
        ' 
        TxtMacro2.AutoSize = False
        TxtMacro2.CharacterCasing = CharacterCasing.Upper
        TxtMacro2.Dock = DockStyle.Fill
        TxtMacro2.Location = New Point(35, 37)
        TxtMacro2.MaxLength = 120
        TxtMacro2.Name = "TxtMacro2"
        TxtMacro2.Size = New Size(188, 28)
        TxtMacro2.TabIndex = 2
        ' 
        ' BtnMacro2
        ' 
        BtnMacro2.Location = New Point(229, 37)
        BtnMacro2.Margin = New Padding(3)
        BtnMacro2.Name = "BtnMacro2"
        BtnMacro2.Size = New Size(58, 28)
        BtnMacro2.TabIndex = FormContentBottomMargin
        BtnMacro2.Text = "Send"
        ' 
        ' LblF3
        ' 
        LblF3.AutoSize = True
        LblF3.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblF3.Location = New Point(3, 76)
        LblF3.Margin = New Padding(3, 8, 3, 3)
        LblF3.Name = "LblF3"
        LblF3.Size = New Size(17, 17)
        LblF3.TabIndex = 13
        LblF3.Text = "F3"
        ' 
        ' TxtMacro3
        ' 
        TxtMacro3.AutoSize = False
        TxtMacro3.CharacterCasing = CharacterCasing.Upper
        TxtMacro3.Dock = DockStyle.Fill
        TxtMacro3.Location = New Point(35, 71)
        TxtMacro3.MaxLength = 120
        TxtMacro3.Name = "TxtMacro3"
        TxtMacro3.Size = New Size(188, 28)
        TxtMacro3.TabIndex = 3
        ' 
        ' BtnMacro3
        ' 
        BtnMacro3.Location = New Point(229, 71)
        BtnMacro3.Margin = New Padding(3)
        BtnMacro3.Name = "BtnMacro3"
        BtnMacro3.Size = New Size(58, 28)
        BtnMacro3.TabIndex = 13
        BtnMacro3.Text = "Send"
        ' 
        ' LblF4
        ' 
        LblF4.AutoSize = True
        LblF4.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblF4.Location = New Point(3, 110)
        LblF4.Margin = New Padding(3, 8, 3, 3)
        LblF4.Name = "LblF4"
        LblF4.Size = New Size(17, 17)
        LblF4.TabIndex = 14
        LblF4.Text = "F4"
        ' 
        ' TxtMacro4
        ' 
        TxtMacro4.AutoSize = False
        TxtMacro4.CharacterCasing = CharacterCasing.Upper
        TxtMacro4.Dock = DockStyle.Fill
        TxtMacro4.Location = New Point(35, 105)
        TxtMacro4.MaxLength = 120
        TxtMacro4.Name = "TxtMacro4"
        TxtMacro4.Size = New Size(188, 28)
        TxtMacro4.TabIndex = 4
        ' 
        ' BtnMacro4
        ' 
        BtnMacro4.Location = New Point(229, 105)
        BtnMacro4.Margin = New Padding(3)
        BtnMacro4.Name = "BtnMacro4"
        BtnMacro4.Size = New Size(58, 28)
        BtnMacro4.TabIndex = 14
        BtnMacro4.Text = "Send"
        ' 
        ' LblF5
        ' 
        LblF5.AutoSize = True
        LblF5.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblF5.Location = New Point(3, 144)
        LblF5.Margin = New Padding(3, 8, 3, 3)
        LblF5.Name = "LblF5"
        LblF5.Size = New Size(17, 17)
        LblF5.TabIndex = 15
        LblF5.Text = "F5"
        ' 
        ' TxtMacro5
        ' 
        TxtMacro5.AutoSize = False
        TxtMacro5.CharacterCasing = CharacterCasing.Upper
        TxtMacro5.Dock = DockStyle.Fill
        TxtMacro5.Location = New Point(35, 139)
        TxtMacro5.MaxLength = 120
        TxtMacro5.Name = "TxtMacro5"
        TxtMacro5.Size = New Size(188, 28)
        TxtMacro5.TabIndex = 5
        ' 
        ' BtnMacro5
        ' 
        BtnMacro5.Location = New Point(229, 139)
        BtnMacro5.Margin = New Padding(3)
        BtnMacro5.Name = "BtnMacro5"
        BtnMacro5.Size = New Size(58, 28)
        BtnMacro5.TabIndex = 15
        BtnMacro5.Text = "Send"
        ' 
        ' LblF6
        ' 
        LblF6.AutoSize = True
        LblF6.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblF6.Location = New Point(3, 178)
        LblF6.Margin = New Padding(3, 8, 3, 3)
        LblF6.Name = "LblF6"
        LblF6.Size = New Size(17, 17)
        LblF6.TabIndex = 16
        LblF6.Text = "F6"
        ' 
        ' TxtMacro6
        ' 
        TxtMacro6.AutoSize = False
        TxtMacro6.CharacterCasing = CharacterCasing.Upper
        TxtMacro6.Dock = DockStyle.Fill
        TxtMacro6.Location = New Point(35, 173)
        TxtMacro6.MaxLength = 120
        TxtMacro6.Name = "TxtMacro6"
        TxtMacro6.Size = New Size(188, 28)
        TxtMacro6.TabIndex = 6
        ' 
        ' BtnMacro6
        ' 
        BtnMacro6.Location = New Point(229, 173)
        BtnMacro6.Margin = New Padding(3)
        BtnMacro6.Name = "BtnMacro6"
        BtnMacro6.Size = New Size(58, 28)
        BtnMacro6.TabIndex = 16
        BtnMacro6.Text = "Send"
        ' 
        ' LblF7
        ' 
        LblF7.AutoSize = True
        LblF7.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblF7.Location = New Point(3, 212)
        LblF7.Margin = New Padding(3, 8, 3, 3)
        LblF7.Name = "LblF7"
        LblF7.Size = New Size(17, 17)
        LblF7.TabIndex = 17
        LblF7.Text = "F7"
        ' 
        ' TxtMacro7
        ' 
        TxtMacro7.AutoSize = False
        TxtMacro7.CharacterCasing = CharacterCasing.Upper
        TxtMacro7.Dock = DockStyle.Fill
        TxtMacro7.Location = New Point(35, 207)
        TxtMacro7.MaxLength = 120
        TxtMacro7.Name = "TxtMacro7"
        TxtMacro7.Size = New Size(188, 28)
        TxtMacro7.TabIndex = 7
        ' 
        ' BtnMacro7
        ' 
        BtnMacro7.Location = New Point(229, 207)
        BtnMacro7.Margin = New Padding(3)
        BtnMacro7.Name = "BtnMacro7"
        BtnMacro7.Size = New Size(58, 28)
        BtnMacro7.TabIndex = 17
        BtnMacro7.Text = "Send"
        ' 
        ' LblF8
        ' 
        LblF8.AutoSize = True
        LblF8.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblF8.Location = New Point(3, 246)
        LblF8.Margin = New Padding(3, 8, 3, 3)
        LblF8.Name = "LblF8"
        LblF8.Size = New Size(17, 17)
        LblF8.TabIndex = 18
        LblF8.Text = "F8"
        ' 
        ' TxtMacro8
        ' 
        TxtMacro8.AutoSize = False
        TxtMacro8.CharacterCasing = CharacterCasing.Upper
        TxtMacro8.Dock = DockStyle.Fill
        TxtMacro8.Location = New Point(35, 241)
        TxtMacro8.MaxLength = 120
        TxtMacro8.Name = "TxtMacro8"
        TxtMacro8.Size = New Size(188, 28)
        TxtMacro8.TabIndex = 8
        ' 
        ' BtnMacro8
        ' 
        BtnMacro8.Location = New Point(229, 241)
        BtnMacro8.Margin = New Padding(3)
        BtnMacro8.Name = "BtnMacro8"
        BtnMacro8.Size = New Size(58, 28)
        BtnMacro8.TabIndex = 18
        BtnMacro8.Text = "Send"
        ' 
        ' LblF9
        ' 
        LblF9.AutoSize = True
        LblF9.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblF9.Location = New Point(3, 280)
        LblF9.Margin = New Padding(3, 8, 3, 3)
        LblF9.Name = "LblF9"
        LblF9.Size = New Size(17, 17)
        LblF9.TabIndex = 19
        LblF9.Text = "F9"
        ' 
        ' TxtMacro9
        ' 
        TxtMacro9.AutoSize = False
        TxtMacro9.CharacterCasing = CharacterCasing.Upper
        TxtMacro9.Dock = DockStyle.Fill
        TxtMacro9.Location = New Point(35, 275)
        TxtMacro9.MaxLength = 120
        TxtMacro9.Name = "TxtMacro9"
        TxtMacro9.Size = New Size(188, 28)
        TxtMacro9.TabIndex = 9
        ' 
        ' BtnMacro9
        ' 
        BtnMacro9.Location = New Point(229, 275)
        BtnMacro9.Margin = New Padding(3)
        BtnMacro9.Name = "BtnMacro9"
        BtnMacro9.Size = New Size(58, 28)
        BtnMacro9.TabIndex = 19
        BtnMacro9.Text = "Send"
        ' 
        ' LblF10
        ' 
        LblF10.AutoSize = True
        LblF10.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblF10.Location = New Point(3, 314)
        LblF10.Margin = New Padding(3, 8, 3, 3)
        LblF10.Name = "LblF10"
        LblF10.Size = New Size(25, 17)
        LblF10.TabIndex = VoiceRecordingMaxSeconds
        LblF10.Text = "F10"
        ' 
        ' TxtMacro10
        ' 
        TxtMacro10.AutoSize = False
        TxtMacro10.CharacterCasing = CharacterCasing.Upper
        TxtMacro10.Dock = DockStyle.Fill
        TxtMacro10.Location = New Point(35, 309)
        TxtMacro10.MaxLength = 120
        TxtMacro10.Name = "TxtMacro10"
        TxtMacro10.Size = New Size(188, 28)
        TxtMacro10.TabIndex = 10
        ' 
        ' BtnMacro10
        ' 
        BtnMacro10.Location = New Point(229, 309)
        BtnMacro10.Margin = New Padding(3)
        BtnMacro10.Name = "BtnMacro10"
        BtnMacro10.Size = New Size(58, 28)
        BtnMacro10.TabIndex = VoiceRecordingMaxSeconds
        BtnMacro10.Text = "Send"
        ' 
        ' TabVoice
        ' 
        TabVoice.Controls.Add(LblVoiceHint)
        TabVoice.Controls.Add(LblVoiceEscHint)
        TabVoice.Controls.Add(LblVoicePttCountdown)
        TabVoice.Controls.Add(LblVoicePttState)
        TabVoice.Controls.Add(LblVoicePttMode)
        TabVoice.Controls.Add(SwVoicePttToggle)
        TabVoice.Controls.Add(BtnVoicePtt)
        TabVoice.Controls.Add(FlpVoiceNamesRow2)
        TabVoice.Controls.Add(FlpVoiceButtonsRow2)
        TabVoice.Controls.Add(FlpVoiceNamesRow1)
        TabVoice.Controls.Add(FlpVoiceButtonsRow1)
        TabVoice.Controls.Add(BtnVoiceRecordMode)
        TabVoice.Controls.Add(LblVoiceMonitor)
        TabVoice.Controls.Add(SliderVoiceMonitor)
        TabVoice.Location = New Point(4, 24)
        TabVoice.Name = "TabVoice"
        TabVoice.Padding = New Padding(3)
        TabVoice.Size = New Size(483, 395)
        TabVoice.TabIndex = 1
        TabVoice.Text = "Voice"
        ' 
        ' LblVoiceHint
        ' 
        LblVoiceHint.AutoSize = True
        LblVoiceHint.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblVoiceHint.Location = New Point(16, 16)
        LblVoiceHint.Name = "LblVoiceHint"
        LblVoiceHint.Size = New Size(445, 17)
        LblVoiceHint.TabIndex = 5
        LblVoiceHint.Text = "Record: F1–F10 starts/stops recording. Playback: F1–F10 sends/plays."
        ' 
        ' LblVoiceEscHint
        ' 
        LblVoiceEscHint.AutoSize = True
        LblVoiceEscHint.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblVoiceEscHint.Location = New Point(16, 36)
        LblVoiceEscHint.Name = "LblVoiceEscHint"
        LblVoiceEscHint.Size = New Size(110, 17)
        LblVoiceEscHint.TabIndex = 17
        LblVoiceEscHint.Text = "Press ESC to stop."
        ' 
        ' LblVoicePttCountdown
        ' 
        LblVoicePttCountdown.AutoSize = True
        LblVoicePttCountdown.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblVoicePttCountdown.Location = New Point(236, 270)
        LblVoicePttCountdown.Name = "LblVoicePttCountdown"
        LblVoicePttCountdown.Size = New Size(106, 17)
        LblVoicePttCountdown.TabIndex = 13
        LblVoicePttCountdown.Text = "PTT timeout: 60s"
        ' 
        ' LblVoicePttState
        ' 
        LblVoicePttState.AutoSize = True
        LblVoicePttState.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblVoicePttState.Location = New Point(247, 289)
        LblVoicePttState.Name = "LblVoicePttState"
        LblVoicePttState.Size = New Size(31, 17)
        LblVoicePttState.TabIndex = 14
        LblVoicePttState.Text = "● RX"
        ' 
        ' LblVoicePttMode
        ' 
        LblVoicePttMode.AutoSize = True
        LblVoicePttMode.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblVoicePttMode.Location = New Point(297, 244)
        LblVoicePttMode.Name = "LblVoicePttMode"
        LblVoicePttMode.Size = New Size(117, 17)
        LblVoicePttMode.TabIndex = FormContentBottomMargin
        LblVoicePttMode.Text = "Mode: Hold SPACE"
        ' 
        ' SwVoicePttToggle
        ' 
        SwVoicePttToggle.AutoSize = True
        SwVoicePttToggle.Location = New Point(277, 246)
        SwVoicePttToggle.Margin = New Padding(0)
        SwVoicePttToggle.Name = "SwVoicePttToggle"
        SwVoicePttToggle.Size = New Size(14, 14)
        SwVoicePttToggle.TabIndex = 11
        ' 
        ' BtnVoicePtt
        ' 
        BtnVoicePtt.Location = New Point(400, 130)
        BtnVoicePtt.Margin = New Padding(4, 6, 4, 6)
        BtnVoicePtt.Name = "BtnVoicePtt"
        BtnVoicePtt.Size = New Size(64, 36)
        BtnVoicePtt.TabIndex = 10
        BtnVoicePtt.Text = "PTT"
        ' 
        ' FlpVoiceNamesRow2
        ' 
        FlpVoiceNamesRow2.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        FlpVoiceNamesRow2.Controls.Add(TxtVoiceName6)
        FlpVoiceNamesRow2.Controls.Add(TxtVoiceName7)
        FlpVoiceNamesRow2.Controls.Add(TxtVoiceName8)
        FlpVoiceNamesRow2.Controls.Add(TxtVoiceName9)
        FlpVoiceNamesRow2.Controls.Add(TxtVoiceName10)
        FlpVoiceNamesRow2.Location = New Point(16, 199)
        FlpVoiceNamesRow2.Name = "FlpVoiceNamesRow2"
        FlpVoiceNamesRow2.Size = New Size(352, 32)
        FlpVoiceNamesRow2.TabIndex = 9
        FlpVoiceNamesRow2.WrapContents = False
        ' 
        ' TxtVoiceName6
        ' 
        TxtVoiceName6.Location = New Point(4, 3)
        TxtVoiceName6.Margin = New Padding(4, 3, 4, 3)
        TxtVoiceName6.MaxLength = 10
        TxtVoiceName6.Name = "TxtVoiceName6"
        TxtVoiceName6.Size = New Size(64, 23)
        TxtVoiceName6.TabIndex = 5
        ' 
        ' TxtVoiceName7
        ' 
        TxtVoiceName7.Location = New Point(76, 3)
        TxtVoiceName7.Margin = New Padding(4, 3, 4, 3)
        TxtVoiceName7.MaxLength = 10
        TxtVoiceName7.Name = "TxtVoiceName7"
        TxtVoiceName7.Size = New Size(64, 23)
        TxtVoiceName7.TabIndex = 6
        ' 
        ' TxtVoiceName8
        ' 
        TxtVoiceName8.Location = New Point(148, 3)
        TxtVoiceName8.Margin = New Padding(4, 3, 4, 3)
        TxtVoiceName8.MaxLength = 10
        TxtVoiceName8.Name = "TxtVoiceName8"
        TxtVoiceName8.Size = New Size(64, 23)
        TxtVoiceName8.TabIndex = 7
        ' 
        ' TxtVoiceName9
        ' 
        TxtVoiceName9.Location = New Point(220, 3)
        TxtVoiceName9.Margin = New Padding(4, 3, 4, 3)
        TxtVoiceName9.MaxLength = 10
        TxtVoiceName9.Name = "TxtVoiceName9"
        TxtVoiceName9.Size = New Size(64, 23)
        TxtVoiceName9.TabIndex = 8
        ' 
        ' TxtVoiceName10
        ' 
        TxtVoiceName10.Location = New Point(292, 3)
        TxtVoiceName10.Margin = New Padding(4, 3, 4, 3)
        TxtVoiceName10.MaxLength = 10
        TxtVoiceName10.Name = "TxtVoiceName10"
        TxtVoiceName10.Size = New Size(64, 23)
        TxtVoiceName10.TabIndex = 9
        ' 
        ' FlpVoiceButtonsRow2
        ' 
        FlpVoiceButtonsRow2.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        FlpVoiceButtonsRow2.Controls.Add(BtnVoice6)
        FlpVoiceButtonsRow2.Controls.Add(BtnVoice7)
        FlpVoiceButtonsRow2.Controls.Add(BtnVoice8)
        FlpVoiceButtonsRow2.Controls.Add(BtnVoice9)
        FlpVoiceButtonsRow2.Controls.Add(BtnVoice10)
        FlpVoiceButtonsRow2.Location = New Point(16, 151)
        FlpVoiceButtonsRow2.Name = "FlpVoiceButtonsRow2"
        FlpVoiceButtonsRow2.Size = New Size(352, 48)
        FlpVoiceButtonsRow2.TabIndex = 8
        FlpVoiceButtonsRow2.WrapContents = False
        ' 
        ' BtnVoice6
        ' 
        BtnVoice6.Location = New Point(4, 6)
        BtnVoice6.Margin = New Padding(4, 6, 4, 6)
        BtnVoice6.Name = "BtnVoice6"
        BtnVoice6.Size = New Size(64, 36)
        BtnVoice6.TabIndex = 5
        BtnVoice6.Text = "F6"
        ' 
        ' BtnVoice7
        ' 
        BtnVoice7.Location = New Point(76, 6)
        BtnVoice7.Margin = New Padding(4, 6, 4, 6)
        BtnVoice7.Name = "BtnVoice7"
        BtnVoice7.Size = New Size(64, 36)
        BtnVoice7.TabIndex = 6
        BtnVoice7.Text = "F7"
        ' 
        ' BtnVoice8
        ' 
        BtnVoice8.Location = New Point(148, 6)
        BtnVoice8.Margin = New Padding(4, 6, 4, 6)
        BtnVoice8.Name = "BtnVoice8"
        BtnVoice8.Size = New Size(64, 36)
        BtnVoice8.TabIndex = 7
        BtnVoice8.Text = "F8"
        ' 
        ' BtnVoice9
        ' 
        BtnVoice9.Location = New Point(220, 6)
        BtnVoice9.Margin = New Padding(4, 6, 4, 6)
        BtnVoice9.Name = "BtnVoice9"
        BtnVoice9.Size = New Size(64, 36)
        BtnVoice9.TabIndex = 8
        BtnVoice9.Text = "F9"
        ' 
        ' BtnVoice10
        ' 
        BtnVoice10.Location = New Point(292, 6)
        BtnVoice10.Margin = New Padding(4, 6, 4, 6)
        BtnVoice10.Name = "BtnVoice10"
        BtnVoice10.Size = New Size(64, 36)
        BtnVoice10.TabIndex = 9
        BtnVoice10.Text = "F10"
        ' 
        ' FlpVoiceNamesRow1
        ' 
        FlpVoiceNamesRow1.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        FlpVoiceNamesRow1.Controls.Add(TxtVoiceName1)
        FlpVoiceNamesRow1.Controls.Add(TxtVoiceName2)
        FlpVoiceNamesRow1.Controls.Add(TxtVoiceName3)
        FlpVoiceNamesRow1.Controls.Add(TxtVoiceName4)
        FlpVoiceNamesRow1.Controls.Add(TxtVoiceName5)
        FlpVoiceNamesRow1.Location = New Point(16, 113)
        FlpVoiceNamesRow1.Name = "FlpVoiceNamesRow1"
        FlpVoiceNamesRow1.Size = New Size(352, 32)
        FlpVoiceNamesRow1.TabIndex = 7
        FlpVoiceNamesRow1.WrapContents = False
        ' 
        ' TxtVoiceName1
        ' 
        TxtVoiceName1.Location = New Point(4, 3)
        TxtVoiceName1.Margin = New Padding(4, 3, 4, 3)
        TxtVoiceName1.MaxLength = 10
        TxtVoiceName1.Name = "TxtVoiceName1"
        TxtVoiceName1.Size = New Size(64, 23)
        TxtVoiceName1.TabIndex = 0
        ' 
        ' TxtVoiceName2
        ' 
        TxtVoiceName2.Location = New Point(76, 3)
        TxtVoiceName2.Margin = New Padding(4, 3, 4, 3)
        TxtVoiceName2.MaxLength = 10
        TxtVoiceName2.Name = "TxtVoiceName2"
        TxtVoiceName2.Size = New Size(64, 23)
        TxtVoiceName2.TabIndex = 1
        ' 
        ' TxtVoiceName3
        ' 
        TxtVoiceName3.Location = New Point(148, 3)
        TxtVoiceName3.Margin = New Padding(4, 3, 4, 3)
        TxtVoiceName3.MaxLength = 10
        TxtVoiceName3.Name = "TxtVoiceName3"
        TxtVoiceName3.Size = New Size(64, 23)
        TxtVoiceName3.TabIndex = 2
        ' 
        ' TxtVoiceName4
        ' 
        TxtVoiceName4.Location = New Point(220, 3)
        TxtVoiceName4.Margin = New Padding(4, 3, 4, 3)
        TxtVoiceName4.MaxLength = 10
        TxtVoiceName4.Name = "TxtVoiceName4"
        TxtVoiceName4.Size = New Size(64, 23)
        TxtVoiceName4.TabIndex = 3
        ' 
        ' TxtVoiceName5
        ' 
        TxtVoiceName5.Location = New Point(292, 3)
        TxtVoiceName5.Margin = New Padding(4, 3, 4, 3)
        TxtVoiceName5.MaxLength = 10
        TxtVoiceName5.Name = "TxtVoiceName5"
        TxtVoiceName5.Size = New Size(64, 23)
        TxtVoiceName5.TabIndex = 4
        ' 
        ' FlpVoiceButtonsRow1
        ' 
        FlpVoiceButtonsRow1.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        FlpVoiceButtonsRow1.Controls.Add(BtnVoice1)
        FlpVoiceButtonsRow1.Controls.Add(BtnVoice2)
        FlpVoiceButtonsRow1.Controls.Add(BtnVoice3)
        FlpVoiceButtonsRow1.Controls.Add(BtnVoice4)
        FlpVoiceButtonsRow1.Controls.Add(BtnVoice5)
        FlpVoiceButtonsRow1.Location = New Point(16, 65)
        FlpVoiceButtonsRow1.Name = "FlpVoiceButtonsRow1"
        FlpVoiceButtonsRow1.Size = New Size(352, 48)
        FlpVoiceButtonsRow1.TabIndex = 6
        FlpVoiceButtonsRow1.WrapContents = False
        ' 
        ' BtnVoice1
        ' 
        BtnVoice1.Location = New Point(4, 6)
        BtnVoice1.Margin = New Padding(4, 6, 4, 6)
        BtnVoice1.Name = "BtnVoice1"
        BtnVoice1.Size = New Size(64, 36)
        BtnVoice1.TabIndex = 0
        BtnVoice1.Text = "F1"
        ' 
        ' BtnVoice2
        ' 
        BtnVoice2.Location = New Point(76, 6)
        BtnVoice2.Margin = New Padding(4, 6, 4, 6)
        BtnVoice2.Name = "BtnVoice2"
        BtnVoice2.Size = New Size(64, 36)
        BtnVoice2.TabIndex = 1
        BtnVoice2.Text = "F2"
        ' 
        ' BtnVoice3
        ' 
        BtnVoice3.Location = New Point(148, 6)
        BtnVoice3.Margin = New Padding(4, 6, 4, 6)
        BtnVoice3.Name = "BtnVoice3"
        BtnVoice3.Size = New Size(64, 36)
        BtnVoice3.TabIndex = 2
        BtnVoice3.Text = "F3"
        ' 
        ' BtnVoice4
        ' 
        BtnVoice4.Location = New Point(220, 6)
        BtnVoice4.Margin = New Padding(4, 6, 4, 6)
        BtnVoice4.Name = "BtnVoice4"
        BtnVoice4.Size = New Size(64, 36)
        BtnVoice4.TabIndex = 3
        BtnVoice4.Text = "F4"
        ' 
        ' BtnVoice5
        ' 
        BtnVoice5.Location = New Point(292, 6)
        BtnVoice5.Margin = New Padding(4, 6, 4, 6)
        BtnVoice5.Name = "BtnVoice5"
        BtnVoice5.Size = New Size(64, 36)
        BtnVoice5.TabIndex = 4
        BtnVoice5.Text = "F5"
        ' 
        ' BtnVoiceRecordMode
        ' 
        BtnVoiceRecordMode.Location = New Point(16, 270)
        BtnVoiceRecordMode.Margin = New Padding(4, 6, 4, 6)
        BtnVoiceRecordMode.Name = "BtnVoiceRecordMode"
        BtnVoiceRecordMode.Size = New Size(157, 36)
        BtnVoiceRecordMode.TabIndex = 4
        BtnVoiceRecordMode.Text = "Record Mode: OFF"
        ' 
        ' LblVoiceMonitor
        ' 
        LblVoiceMonitor.AutoSize = True
        LblVoiceMonitor.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblVoiceMonitor.Location = New Point(16, 320)
        LblVoiceMonitor.Name = "LblVoiceMonitor"
        LblVoiceMonitor.Size = New Size(110, 17)
        LblVoiceMonitor.TabIndex = 15
        LblVoiceMonitor.Text = "Monitor volume"
        ' 
        ' SliderVoiceMonitor
        ' 
        SliderVoiceMonitor.Location = New Point(16, 342)
        SliderVoiceMonitor.Name = "SliderVoiceMonitor"
        SliderVoiceMonitor.Maximum = ImmediateSendDelayMs
        SliderVoiceMonitor.Minimum = 0
        SliderVoiceMonitor.Size = New Size(340, 40)
        SliderVoiceMonitor.SmallChange = 5
        SliderVoiceMonitor.TabIndex = 16
        SliderVoiceMonitor.Value = ImmediateSendDelayMs
        ' 
        ' TabSettings
        ' 
        TabSettings.Controls.Add(TxtLog)
        TabSettings.Controls.Add(BtnConnect)
        TabSettings.Controls.Add(LblConnectionStatus)
        TabSettings.Controls.Add(LblConnectionTitle)
        TabSettings.Controls.Add(CmbVoiceTarget)
        TabSettings.Controls.Add(LblVoiceTarget)
        TabSettings.Controls.Add(CmbVoiceSource)
        TabSettings.Controls.Add(LblVoiceSource)
        TabSettings.Controls.Add(SwCommandListener)
        TabSettings.Controls.Add(LblN1mmCommandListener)
        TabSettings.Controls.Add(LblCmdListenerPort)
        TabSettings.Location = New Point(4, 24)
        TabSettings.Name = "TabSettings"
        TabSettings.Padding = New Padding(3)
        TabSettings.Size = New Size(483, 395)
        TabSettings.TabIndex = 2
        TabSettings.Text = "Settings"
        ' 
        ' TxtLog
        ' 
        TxtLog.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        TxtLog.Font = New Font("Consolas", 9F)
        TxtLog.Location = New Point(16, 278)
        TxtLog.Multiline = True
        TxtLog.Name = "TxtLog"
        TxtLog.ReadOnly = True
        TxtLog.ScrollBars = ScrollBars.Vertical
        TxtLog.Size = New Size(360, 88)
        TxtLog.TabIndex = 11
        TxtLog.TabStop = False
        TxtLog.Visible = False
        ' 
        ' BtnConnect
        ' 
        BtnConnect.Location = New Point(16, 238)
        BtnConnect.Margin = New Padding(3, 6, 3, 6)
        BtnConnect.Name = "BtnConnect"
        BtnConnect.Size = New Size(89, 30)
        BtnConnect.TabIndex = 2
        BtnConnect.Text = "Connect"
        ' 
        ' LblConnectionStatus
        ' 
        LblConnectionStatus.AutoSize = True
        LblConnectionStatus.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblConnectionStatus.Location = New Point(16, 215)
        LblConnectionStatus.Margin = New Padding(3)
        LblConnectionStatus.Name = "LblConnectionStatus"
        LblConnectionStatus.Size = New Size(92, 17)
        LblConnectionStatus.TabIndex = 1
        LblConnectionStatus.Text = "Not connected"
        ' 
        ' LblConnectionTitle
        ' 
        LblConnectionTitle.AutoSize = True
        LblConnectionTitle.Font = New Font("Segoe UI Semibold", 19F, FontStyle.Bold, GraphicsUnit.Point)
        LblConnectionTitle.Location = New Point(16, 188)
        LblConnectionTitle.Margin = New Padding(3, 8, 3, 3)
        LblConnectionTitle.Name = "LblConnectionTitle"
        LblConnectionTitle.Size = New Size(105, 24)
        LblConnectionTitle.TabIndex = 0
        LblConnectionTitle.Text = "BOX KEYER"
        ' 
        ' CmbVoiceTarget
        ' 
        CmbVoiceTarget.DropDownHeight = 174
        CmbVoiceTarget.DropDownStyle = ComboBoxStyle.DropDownList
        CmbVoiceTarget.DropDownWidth = 121
        CmbVoiceTarget.Font = New Font("Segoe UI Semibold", 13F, FontStyle.Bold, GraphicsUnit.Point)
        CmbVoiceTarget.FormattingEnabled = True
        CmbVoiceTarget.IntegralHeight = False
        CmbVoiceTarget.Location = New Point(16, 84)
        CmbVoiceTarget.MaxDropDownItems = 4
        CmbVoiceTarget.Name = "CmbVoiceTarget"
        CmbVoiceTarget.Size = New Size(300, 24)
        CmbVoiceTarget.TabIndex = 3
        ' 
        ' LblVoiceTarget
        ' 
        LblVoiceTarget.AutoSize = True
        LblVoiceTarget.Font = New Font("Segoe UI Semibold", 13F, FontStyle.Bold, GraphicsUnit.Point)
        LblVoiceTarget.Location = New Point(16, 64)
        LblVoiceTarget.Name = "LblVoiceTarget"
        LblVoiceTarget.Size = New Size(205, 17)
        LblVoiceTarget.TabIndex = 2
        LblVoiceTarget.Text = "Voice target (when used locally)"
        ' 
        ' CmbVoiceSource
        ' 
        CmbVoiceSource.DropDownHeight = 174
        CmbVoiceSource.DropDownStyle = ComboBoxStyle.DropDownList
        CmbVoiceSource.DropDownWidth = 121
        CmbVoiceSource.Font = New Font("Segoe UI Semibold", 13F, FontStyle.Bold, GraphicsUnit.Point)
        CmbVoiceSource.FormattingEnabled = True
        CmbVoiceSource.IntegralHeight = False
        CmbVoiceSource.Location = New Point(16, 34)
        CmbVoiceSource.MaxDropDownItems = 4
        CmbVoiceSource.Name = "CmbVoiceSource"
        CmbVoiceSource.Size = New Size(300, 24)
        CmbVoiceSource.TabIndex = 1
        ' 
        ' LblVoiceSource
        ' 
        LblVoiceSource.AutoSize = True
        LblVoiceSource.Font = New Font("Segoe UI Semibold", 13F, FontStyle.Bold, GraphicsUnit.Point)
        LblVoiceSource.Location = New Point(16, 14)
        LblVoiceSource.Name = "LblVoiceSource"
        LblVoiceSource.Size = New Size(83, 17)
        LblVoiceSource.TabIndex = 0
        LblVoiceSource.Text = "Voice source"
        ' 
        ' SwCommandListener
        ' 
        SwCommandListener.AutoSize = True
        SwCommandListener.Location = New Point(16, 136)
        SwCommandListener.Margin = New Padding(0)
        SwCommandListener.Name = "SwCommandListener"
        SwCommandListener.Size = New Size(58, 37)
        SwCommandListener.TabIndex = 21
        ' 
        ' LblN1mmCommandListener
        ' 
        LblN1mmCommandListener.AutoSize = True
        LblN1mmCommandListener.Font = New Font("Segoe UI Semibold", 13F, FontStyle.Bold, GraphicsUnit.Point)
        LblN1mmCommandListener.Location = New Point(16, 114)
        LblN1mmCommandListener.Name = "LblN1mmCommandListener"
        LblN1mmCommandListener.Size = New Size(208, 17)
        LblN1mmCommandListener.TabIndex = VoiceRecordingMaxSeconds
        LblN1mmCommandListener.Text = "Command Receiver (UDP 50444)"
        ' 
        ' LblCmdListenerPort
        ' 
        LblCmdListenerPort.AutoSize = True
        LblCmdListenerPort.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblCmdListenerPort.Location = New Point(36, 134)
        LblCmdListenerPort.Name = "LblCmdListenerPort"
        LblCmdListenerPort.Size = New Size(74, 17)
        LblCmdListenerPort.TabIndex = 22
        LblCmdListenerPort.Text = "UDP :50444"
        ' 
        ' FormKeyer
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(500, 505)
        Controls.Add(TabSelector)
        Controls.Add(TabMain)
        KeyPreview = True
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DoubleBuffered = True
        MaximizeBox = False
        Name = "FormKeyer"
        Padding = New Padding(3, 46, 3, 3)
        Text = "Keyer"
        TabMain.ResumeLayout(False)
        TabCw.ResumeLayout(False)
        TlpCwMain.ResumeLayout(False)
        TlpCwLeft.ResumeLayout(False)
        TlpCwLeft.PerformLayout()
        FlpWpm.ResumeLayout(False)
        FlpWpm.PerformLayout()
        CType(NumWpm, ComponentModel.ISupportInitialize).EndInit()
        FlpSidetone.ResumeLayout(False)
        FlpSidetone.PerformLayout()
        CType(NumSidetoneGain, ComponentModel.ISupportInitialize).EndInit()
        CType(SliderVoiceMonitor, ComponentModel.ISupportInitialize).EndInit()
        TlpMacros.ResumeLayout(False)
        TlpMacros.PerformLayout()
        TabVoice.ResumeLayout(False)
        TabVoice.PerformLayout()
        FlpVoiceNamesRow2.ResumeLayout(False)
        FlpVoiceNamesRow2.PerformLayout()
        FlpVoiceButtonsRow2.ResumeLayout(False)
        FlpVoiceButtonsRow2.PerformLayout()
        FlpVoiceNamesRow1.ResumeLayout(False)
        FlpVoiceNamesRow1.PerformLayout()
        FlpVoiceButtonsRow1.ResumeLayout(False)
        FlpVoiceButtonsRow1.PerformLayout()
        TabSettings.ResumeLayout(False)
        TabSettings.PerformLayout()
        ResumeLayout(False)
    End Sub

End Class
End Namespace
