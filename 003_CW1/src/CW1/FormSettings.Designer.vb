Namespace CW1
Partial Class FormSettings
    Inherits ClassRemoteControlV2FormBase

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormSettings))
        Me.tabSelector = New Cw1.ClassRemoteControlV2TabStrip()
        Me.tabMain = New System.Windows.Forms.TabControl()
        Me.tabPageLicense = New System.Windows.Forms.TabPage()
        Me.TlpLicense = New System.Windows.Forms.TableLayoutPanel()
        Me.LblCodeCaption = New System.Windows.Forms.Label()
        Me.PnlCodeEntry = New System.Windows.Forms.Panel()
        Me.TxtLicenseCode = New System.Windows.Forms.TextBox()
        Me.BtnActivate = New Cw1.ClassRemoteControlV2RigButton()
        Me.BtnDeactivate = New Cw1.ClassRemoteControlV2RigButton()
        Me.LblActivateStatus = New System.Windows.Forms.Label()
        Me.LblActiveLicensesHeader = New System.Windows.Forms.Label()
        Me.FlpActiveLicenses = New System.Windows.Forms.FlowLayoutPanel()
        Me.LblMachineIdCaption = New System.Windows.Forms.Label()
        Me.TxtMachineId = New System.Windows.Forms.TextBox()
        Me.tabPageCompetition = New System.Windows.Forms.TabPage()
        Me.swCompetitionMode = New Cw1.ClassRemoteControlV2CheckBox()
        Me.radTxIaruHstRules = New Cw1.ClassRemoteControlV2RadioButton()
        Me.radTxGermanDtmRules = New Cw1.ClassRemoteControlV2RadioButton()
        Me.lblTxRules = New System.Windows.Forms.Label()
        Me.flpTxRules = New System.Windows.Forms.FlowLayoutPanel()
        Me.TlpOutput = New System.Windows.Forms.TableLayoutPanel()
        Me.LabelRec = New System.Windows.Forms.Label()
        Me.nudRecordingTime = New Cw1.ClassRemoteControlV2Slider()
        Me.chkCompNewcomer = New Cw1.ClassRemoteControlV2CheckBox()
        Me.LblIncludedCompetitions = New System.Windows.Forms.Label()
        Me.FlpDisciplines = New System.Windows.Forms.FlowLayoutPanel()
        Me.chkCompTx = New Cw1.ClassRemoteControlV2CheckBox()
        Me.chkCompQualityRx = New Cw1.ClassRemoteControlV2CheckBox()
        Me.chkCompListening = New Cw1.ClassRemoteControlV2CheckBox()
        Me.chkCompRufzXP = New Cw1.ClassRemoteControlV2CheckBox()
        Me.chkCompPileUp = New Cw1.ClassRemoteControlV2CheckBox()
        Me.LblPileUpHeader = New System.Windows.Forms.Label()
        Me.LblPileUpDuration = New System.Windows.Forms.Label()
        Me.nudPileUpDuration = New System.Windows.Forms.NumericUpDown()
        Me.LblPileUpSimultaneous = New System.Windows.Forms.Label()
        Me.nudPileUpSimultaneous = New System.Windows.Forms.NumericUpDown()
        Me.LblPileUpRepetitions = New System.Windows.Forms.Label()
        Me.nudPileUpRepetitions = New System.Windows.Forms.NumericUpDown()
        Me.LblPileUpBaseWpm = New System.Windows.Forms.Label()
        Me.nudPileUpBaseWpm = New System.Windows.Forms.NumericUpDown()
        Me.LblCompMaxAttempts = New System.Windows.Forms.Label()
        Me.nudCompMaxAttempts = New System.Windows.Forms.NumericUpDown()
        Me.tabPageChatAI = New System.Windows.Forms.TabPage()
        Me.TableLayoutPanelChat = New System.Windows.Forms.TableLayoutPanel()
        Me.TxtApiUrl = New System.Windows.Forms.TextBox()
        Me.LabelApiKey = New System.Windows.Forms.Label()
        Me.TxtApiKey = New System.Windows.Forms.TextBox()
        Me.LabelApiModel = New System.Windows.Forms.Label()
        Me.TxtApiModel = New System.Windows.Forms.TextBox()
        Me.LabelApiPrompt = New System.Windows.Forms.Label()
        Me.PanelApiPrompt = New System.Windows.Forms.Panel()
        Me.BtnDefaultPrompt = New Cw1.ClassRemoteControlV2RigButton()
        Me.TxtApiPrompt = New System.Windows.Forms.TextBox()
        Me.LabelApiUrl = New System.Windows.Forms.Label()
        Me.tabPageTheme = New System.Windows.Forms.TabPage()
        Me.cardThemeOptions = New Cw1.ClassRemoteControlV2CardPanel()
        Me.lblThemeOptionsHeader = New System.Windows.Forms.Label()
        Me.lblThemePreset = New System.Windows.Forms.Label()
        Me.cmbThemePreset = New System.Windows.Forms.ComboBox()
        Me.lblThemePresetDescription = New System.Windows.Forms.Label()
        Me.sliderThemeText = New Cw1.ClassRemoteControlV2Slider()
        Me.sliderThemeMuted = New Cw1.ClassRemoteControlV2Slider()
        Me.sliderThemeSurfaces = New Cw1.ClassRemoteControlV2Slider()
        Me.sliderThemeBorders = New Cw1.ClassRemoteControlV2Slider()
        Me.lblThemeTone = New System.Windows.Forms.Label()
        Me.cmbThemeTone = New System.Windows.Forms.ComboBox()
        Me.lblThemeAccent = New System.Windows.Forms.Label()
        Me.cmbThemeAccent = New System.Windows.Forms.ComboBox()
        Me.pnlThemeAccentSwatch = New System.Windows.Forms.Panel()
        Me.btnThemeAccentCustom = New Cw1.ClassRemoteControlV2RigButton()
        Me.lblThemeLiveHint = New System.Windows.Forms.Label()
        Me.btnThemeRecommended = New Cw1.ClassRemoteControlV2RigButton()
        Me.cardThemePreview = New Cw1.ClassRemoteControlV2CardPanel()
        Me.lblThemePreviewHeader = New System.Windows.Forms.Label()
        Me.lblThemePreviewHeading = New System.Windows.Forms.Label()
        Me.lblThemePreviewBody = New System.Windows.Forms.Label()
        Me.lblThemePreviewMuted = New System.Windows.Forms.Label()
        Me.pnlThemePreviewReadout = New System.Windows.Forms.Panel()
        Me.lblThemePreviewReadout = New System.Windows.Forms.Label()
        Me.btnThemePreview = New Cw1.ClassRemoteControlV2RigButton()
        Me.ledThemePreview = New Cw1.ClassRemoteControlV2Led()
        Me.lblThemePreviewStatus = New System.Windows.Forms.Label()
        Me.chkThemePreviewSample = New Cw1.ClassRemoteControlV2CheckBox()
        Me.tabPageAdvanced = New System.Windows.Forms.TabPage()
        Me.lblCustomServersFileStatus = New System.Windows.Forms.Label()
        Me.lblCustomServersHint = New System.Windows.Forms.Label()
        Me.swUseCustomServers = New Cw1.ClassRemoteControlV2CheckBox()
        Me.btnOpenDataPathAdvanced = New Cw1.ClassRemoteControlV2RigButton()
        Me.lblPCAudioOutput = New System.Windows.Forms.Label()
        Me.cmbPCAudioOutput = New System.Windows.Forms.ComboBox()
        Me.lblPCAudioOutputHint = New System.Windows.Forms.Label()
        Me.lblRelayRegion = New System.Windows.Forms.Label()
        Me.cmbRelayRegion = New System.Windows.Forms.ComboBox()
        Me.lblRelayRegionHint = New System.Windows.Forms.Label()
        Me.lblScpHeader = New System.Windows.Forms.Label()
        Me.lblScpStatusHint = New System.Windows.Forms.Label()
        Me.btnScpUpdate = New Cw1.ClassRemoteControlV2RigButton()
        Me.chkScpAutoUpdate = New Cw1.ClassRemoteControlV2CheckBox()
        Me.PanelButtons = New System.Windows.Forms.Panel()
        Me.LblVersion = New System.Windows.Forms.TextBox()
        Me.BtnApply = New Cw1.ClassRemoteControlV2RigButton()
        Me.BtnCancel = New Cw1.ClassRemoteControlV2RigButton()
        Me.BtnOk = New Cw1.ClassRemoteControlV2RigButton()
        Me.ToolTipSettings = New System.Windows.Forms.ToolTip(Me.components)
        Me.tabMain.SuspendLayout()
        Me.tabPageLicense.SuspendLayout()
        Me.TlpLicense.SuspendLayout()
        Me.PnlCodeEntry.SuspendLayout()
        Me.tabPageCompetition.SuspendLayout()
        Me.TlpOutput.SuspendLayout()
        Me.FlpDisciplines.SuspendLayout()
        CType(Me.nudPileUpDuration, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPileUpSimultaneous, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPileUpRepetitions, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPileUpBaseWpm, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudCompMaxAttempts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabPageChatAI.SuspendLayout()
        Me.TableLayoutPanelChat.SuspendLayout()
        Me.PanelApiPrompt.SuspendLayout()
        Me.tabPageTheme.SuspendLayout()
        Me.cardThemeOptions.SuspendLayout()
        Me.cardThemePreview.SuspendLayout()
        Me.pnlThemePreviewReadout.SuspendLayout()
        Me.tabPageAdvanced.SuspendLayout()
        Me.PanelButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabSelector
        '
        Me.tabSelector.BaseTabControl = Me.tabMain
        Me.tabSelector.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.tabSelector.Location = New System.Drawing.Point(3, 40)
        Me.tabSelector.Name = "tabSelector"
        Me.tabSelector.Size = New System.Drawing.Size(1137, 29)
        Me.tabSelector.TabIndex = 0
        '
        'tabMain
        '
        Me.tabMain.Controls.Add(Me.tabPageLicense)
        Me.tabMain.Controls.Add(Me.tabPageCompetition)
        Me.tabMain.Controls.Add(Me.tabPageChatAI)
        Me.tabMain.Controls.Add(Me.tabPageTheme)
        Me.tabMain.Controls.Add(Me.tabPageAdvanced)
        Me.tabMain.Location = New System.Drawing.Point(3, 74)
        Me.tabMain.Multiline = True
        Me.tabMain.Name = "tabMain"
        Me.tabMain.SelectedIndex = 0
        Me.tabMain.Size = New System.Drawing.Size(1137, 603)
        Me.tabMain.TabIndex = 1
        '
        'tabPageLicense
        '
        Me.tabPageLicense.BackColor = System.Drawing.Color.White
        Me.tabPageLicense.Controls.Add(Me.TlpLicense)
        Me.tabPageLicense.Location = New System.Drawing.Point(4, 24)
        Me.tabPageLicense.Name = "tabPageLicense"
        Me.tabPageLicense.Padding = New System.Windows.Forms.Padding(8, 18, 8, 8)
        Me.tabPageLicense.Size = New System.Drawing.Size(1129, 575)
        Me.tabPageLicense.TabIndex = 0
        Me.tabPageLicense.Text = "License"
        '
        'TlpLicense
        '
        Me.TlpLicense.ColumnCount = 2
        Me.TlpLicense.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 30.0!))
        Me.TlpLicense.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 70.0!))
        Me.TlpLicense.Controls.Add(Me.LblCodeCaption, 0, 0)
        Me.TlpLicense.Controls.Add(Me.PnlCodeEntry, 1, 0)
        Me.TlpLicense.Controls.Add(Me.LblActivateStatus, 0, 1)
        Me.TlpLicense.Controls.Add(Me.LblActiveLicensesHeader, 0, 2)
        Me.TlpLicense.Controls.Add(Me.FlpActiveLicenses, 0, 3)
        Me.TlpLicense.Controls.Add(Me.LblMachineIdCaption, 0, 4)
        Me.TlpLicense.Controls.Add(Me.TxtMachineId, 1, 4)
        Me.TlpLicense.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TlpLicense.Location = New System.Drawing.Point(8, 18)
        Me.TlpLicense.Margin = New System.Windows.Forms.Padding(2)
        Me.TlpLicense.Name = "TlpLicense"
        Me.TlpLicense.RowCount = 5
        Me.TlpLicense.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 124.0!))
        Me.TlpLicense.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.TlpLicense.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TlpLicense.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TlpLicense.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.TlpLicense.Size = New System.Drawing.Size(1113, 549)
        Me.TlpLicense.TabIndex = 0
        Me.TlpLicense.SetColumnSpan(Me.LblActivateStatus, 2)
        Me.TlpLicense.SetColumnSpan(Me.LblActiveLicensesHeader, 2)
        Me.TlpLicense.SetColumnSpan(Me.FlpActiveLicenses, 2)
        '
        'LblCodeCaption
        '
        Me.LblCodeCaption.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LblCodeCaption.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LblCodeCaption.Location = New System.Drawing.Point(2, 0)
        Me.LblCodeCaption.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.LblCodeCaption.Name = "LblCodeCaption"
        Me.LblCodeCaption.Size = New System.Drawing.Size(329, 124)
        Me.LblCodeCaption.TabIndex = 0
        Me.LblCodeCaption.Text = "License Codes"
        Me.LblCodeCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PnlCodeEntry
        '
        Me.PnlCodeEntry.Controls.Add(Me.TxtLicenseCode)
        Me.PnlCodeEntry.Controls.Add(Me.BtnActivate)
        Me.PnlCodeEntry.Controls.Add(Me.BtnDeactivate)
        Me.PnlCodeEntry.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlCodeEntry.Location = New System.Drawing.Point(335, 2)
        Me.PnlCodeEntry.Margin = New System.Windows.Forms.Padding(2)
        Me.PnlCodeEntry.Name = "PnlCodeEntry"
        Me.PnlCodeEntry.Size = New System.Drawing.Size(776, 120)
        Me.PnlCodeEntry.TabIndex = 1
        '
        'TxtLicenseCode
        '
        Me.TxtLicenseCode.AcceptsReturn = True
        Me.TxtLicenseCode.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.TxtLicenseCode.Font = New System.Drawing.Font("Consolas", 10.0!)
        Me.TxtLicenseCode.Location = New System.Drawing.Point(0, 2)
        Me.TxtLicenseCode.Margin = New System.Windows.Forms.Padding(2)
        Me.TxtLicenseCode.Multiline = True
        Me.TxtLicenseCode.Name = "TxtLicenseCode"
        SetPlaceholderText(Me.TxtLicenseCode, "Paste one or more license codes here.")
        Me.TxtLicenseCode.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TxtLicenseCode.Size = New System.Drawing.Size(570, 116)
        Me.TxtLicenseCode.TabIndex = 0
        '
        'BtnActivate
        '
        Me.BtnActivate.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnActivate.Location = New System.Drawing.Point(574, 2)
        Me.BtnActivate.Margin = New System.Windows.Forms.Padding(2)
        Me.BtnActivate.Name = "BtnActivate"
        Me.BtnActivate.Size = New System.Drawing.Size(90, 36)
        Me.BtnActivate.TabIndex = 1
        Me.BtnActivate.Text = "Activate"
        '
        'BtnDeactivate
        '
        Me.BtnDeactivate.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnDeactivate.Location = New System.Drawing.Point(668, 2)
        Me.BtnDeactivate.Margin = New System.Windows.Forms.Padding(2)
        Me.BtnDeactivate.Name = "BtnDeactivate"
        Me.BtnDeactivate.Size = New System.Drawing.Size(104, 36)
        Me.BtnDeactivate.TabIndex = 2
        Me.BtnDeactivate.Text = "Deactivate"
        '
        'LblActivateStatus
        '
        Me.LblActivateStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LblActivateStatus.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LblActivateStatus.Location = New System.Drawing.Point(2, 124)
        Me.LblActivateStatus.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.LblActivateStatus.Name = "LblActivateStatus"
        Me.LblActivateStatus.Size = New System.Drawing.Size(1109, 36)
        Me.LblActivateStatus.TabIndex = 2
        Me.LblActivateStatus.Text = ""
        '
        'LblActiveLicensesHeader
        '
        Me.LblActiveLicensesHeader.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LblActiveLicensesHeader.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel)
        Me.LblActiveLicensesHeader.Location = New System.Drawing.Point(2, 160)
        Me.LblActiveLicensesHeader.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.LblActiveLicensesHeader.Name = "LblActiveLicensesHeader"
        Me.LblActiveLicensesHeader.Size = New System.Drawing.Size(1109, 30)
        Me.LblActiveLicensesHeader.TabIndex = 3
        Me.LblActiveLicensesHeader.Text = "Active Licenses"
        '
        'FlpActiveLicenses
        '
        Me.FlpActiveLicenses.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlpActiveLicenses.Location = New System.Drawing.Point(2, 192)
        Me.FlpActiveLicenses.Margin = New System.Windows.Forms.Padding(2)
        Me.FlpActiveLicenses.Name = "FlpActiveLicenses"
        Me.FlpActiveLicenses.Padding = New System.Windows.Forms.Padding(4)
        Me.FlpActiveLicenses.Size = New System.Drawing.Size(1109, 319)
        Me.FlpActiveLicenses.TabIndex = 4
        '
        'LblMachineIdCaption
        '
        Me.LblMachineIdCaption.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LblMachineIdCaption.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LblMachineIdCaption.Location = New System.Drawing.Point(2, 511)
        Me.LblMachineIdCaption.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.LblMachineIdCaption.Name = "LblMachineIdCaption"
        Me.LblMachineIdCaption.Size = New System.Drawing.Size(329, 36)
        Me.LblMachineIdCaption.TabIndex = 5
        Me.LblMachineIdCaption.Text = "Machine ID"
        Me.LblMachineIdCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TxtMachineId
        '
        Me.TxtMachineId.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtMachineId.Font = New System.Drawing.Font("Consolas", 9.0!)
        Me.TxtMachineId.ForeColor = System.Drawing.Color.Gray
        Me.TxtMachineId.Location = New System.Drawing.Point(337, 518)
        Me.TxtMachineId.Margin = New System.Windows.Forms.Padding(2)
        Me.TxtMachineId.Name = "TxtMachineId"
        Me.TxtMachineId.ReadOnly = True
        Me.TxtMachineId.Size = New System.Drawing.Size(774, 21)
        Me.TxtMachineId.TabIndex = 6
        Me.TxtMachineId.TabStop = False
        '
        'tabPageCompetition
        '
        Me.tabPageCompetition.BackColor = System.Drawing.Color.White
        Me.tabPageCompetition.Controls.Add(Me.TlpOutput)
        Me.tabPageCompetition.Location = New System.Drawing.Point(4, 24)
        Me.tabPageCompetition.Name = "tabPageCompetition"
        Me.tabPageCompetition.Padding = New System.Windows.Forms.Padding(8, 18, 8, 8)
        Me.tabPageCompetition.Size = New System.Drawing.Size(1129, 575)
        Me.tabPageCompetition.TabIndex = 1
        Me.tabPageCompetition.Text = "Competition"
        '
        'swCompetitionMode
        '
        Me.swCompetitionMode.AutoSize = True
        Me.swCompetitionMode.Margin = New System.Windows.Forms.Padding(4)
        Me.swCompetitionMode.Name = "swCompetitionMode"
        Me.swCompetitionMode.Size = New System.Drawing.Size(188, 37)
        Me.swCompetitionMode.TabIndex = 10
        Me.swCompetitionMode.Text = "Competition Mode"
        '
        'radTxIaruHstRules
        '
        Me.radTxIaruHstRules.AutoSize = True
        Me.radTxIaruHstRules.Margin = New System.Windows.Forms.Padding(4)
        Me.radTxIaruHstRules.Name = "radTxIaruHstRules"
        Me.radTxIaruHstRules.Text = "IARU HST rules"
        Me.radTxIaruHstRules.TabIndex = 25
        '
        'radTxGermanDtmRules
        '
        Me.radTxGermanDtmRules.AutoSize = True
        Me.radTxGermanDtmRules.Checked = True
        Me.radTxGermanDtmRules.Margin = New System.Windows.Forms.Padding(4, 4, 20, 4)
        Me.radTxGermanDtmRules.Name = "radTxGermanDtmRules"
        Me.radTxGermanDtmRules.Text = "German DTM rules"
        Me.radTxGermanDtmRules.TabIndex = 24
        '
        'lblTxRules
        '
        Me.lblTxRules.AutoSize = True
        Me.lblTxRules.Margin = New System.Windows.Forms.Padding(0, 6, 12, 0)
        Me.lblTxRules.Name = "lblTxRules"
        Me.lblTxRules.Text = "TX rules:"
        '
        'flpTxRules
        '
        Me.flpTxRules.AutoSize = True
        Me.flpTxRules.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.flpTxRules.Controls.Add(Me.lblTxRules)
        Me.flpTxRules.Controls.Add(Me.radTxGermanDtmRules)
        Me.flpTxRules.Controls.Add(Me.radTxIaruHstRules)
        Me.flpTxRules.Margin = New System.Windows.Forms.Padding(4)
        Me.flpTxRules.Name = "flpTxRules"
        Me.flpTxRules.TabIndex = 25
        Me.flpTxRules.WrapContents = False
        '
        'TlpOutput
        '
        Me.TlpOutput.ColumnCount = 2
        Me.TlpOutput.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 30.0!))
        Me.TlpOutput.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 70.0!))
        Me.TlpOutput.Controls.Add(Me.swCompetitionMode, 0, 0)
        Me.TlpOutput.Controls.Add(Me.flpTxRules, 1, 0)
        Me.TlpOutput.Controls.Add(Me.LabelRec, 0, 1)
        Me.TlpOutput.Controls.Add(Me.nudRecordingTime, 1, 1)
        Me.TlpOutput.Controls.Add(Me.LblCompMaxAttempts, 0, 2)
        Me.TlpOutput.Controls.Add(Me.nudCompMaxAttempts, 1, 2)
        Me.TlpOutput.Controls.Add(Me.chkCompNewcomer, 0, 3)
        Me.TlpOutput.Controls.Add(Me.LblIncludedCompetitions, 0, 4)
        Me.TlpOutput.Controls.Add(Me.FlpDisciplines, 0, 5)
        Me.TlpOutput.Controls.Add(Me.LblPileUpHeader, 0, 6)
        Me.TlpOutput.Controls.Add(Me.LblPileUpDuration, 0, 7)
        Me.TlpOutput.Controls.Add(Me.nudPileUpDuration, 1, 7)
        Me.TlpOutput.Controls.Add(Me.LblPileUpSimultaneous, 0, 8)
        Me.TlpOutput.Controls.Add(Me.nudPileUpSimultaneous, 1, 8)
        Me.TlpOutput.Controls.Add(Me.LblPileUpRepetitions, 0, 9)
        Me.TlpOutput.Controls.Add(Me.nudPileUpRepetitions, 1, 9)
        Me.TlpOutput.Controls.Add(Me.LblPileUpBaseWpm, 0, 10)
        Me.TlpOutput.Controls.Add(Me.nudPileUpBaseWpm, 1, 10)
        Me.TlpOutput.SetColumnSpan(Me.chkCompNewcomer, 2)
        Me.TlpOutput.SetColumnSpan(Me.LblIncludedCompetitions, 2)
        Me.TlpOutput.SetColumnSpan(Me.FlpDisciplines, 2)
        Me.TlpOutput.SetColumnSpan(Me.LblPileUpHeader, 2)
        Me.TlpOutput.Dock = System.Windows.Forms.DockStyle.Top
        Me.TlpOutput.Location = New System.Drawing.Point(8, 18)
        Me.TlpOutput.Margin = New System.Windows.Forms.Padding(2)
        Me.TlpOutput.Name = "TlpOutput"
        Me.TlpOutput.RowCount = 11
        Me.TlpOutput.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 44.0!))
        Me.TlpOutput.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 48.0!))
        Me.TlpOutput.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.TlpOutput.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.TlpOutput.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TlpOutput.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 48.0!))
        Me.TlpOutput.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 34.0!))
        Me.TlpOutput.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.TlpOutput.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.TlpOutput.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.TlpOutput.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.TlpOutput.Size = New System.Drawing.Size(1113, 424)
        Me.TlpOutput.TabIndex = 0
        '
        'chkCompNewcomer
        '
        Me.chkCompNewcomer.AutoSize = True
        Me.chkCompNewcomer.Location = New System.Drawing.Point(4, 48)
        Me.chkCompNewcomer.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.chkCompNewcomer.Name = "chkCompNewcomer"
        Me.chkCompNewcomer.Size = New System.Drawing.Size(255, 37)
        Me.chkCompNewcomer.TabIndex = 11
        Me.chkCompNewcomer.Text = "Enable Newcomer category"
        '
        'LblIncludedCompetitions
        '
        Me.LblIncludedCompetitions.AutoSize = True
        Me.LblIncludedCompetitions.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LblIncludedCompetitions.Location = New System.Drawing.Point(5, 90)
        Me.LblIncludedCompetitions.Margin = New System.Windows.Forms.Padding(5, 4, 3, 0)
        Me.LblIncludedCompetitions.Name = "LblIncludedCompetitions"
        Me.LblIncludedCompetitions.Size = New System.Drawing.Size(180, 19)
        Me.LblIncludedCompetitions.TabIndex = 12
        Me.LblIncludedCompetitions.Text = "Included competitions:"
        '
        'FlpDisciplines
        '
        Me.FlpDisciplines.Controls.Add(Me.chkCompTx)
        Me.FlpDisciplines.Controls.Add(Me.chkCompQualityRx)
        Me.FlpDisciplines.Controls.Add(Me.chkCompListening)
        Me.FlpDisciplines.Controls.Add(Me.chkCompRufzXP)
        Me.FlpDisciplines.Controls.Add(Me.chkCompPileUp)
        Me.FlpDisciplines.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlpDisciplines.Location = New System.Drawing.Point(3, 122)
        Me.FlpDisciplines.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.FlpDisciplines.Name = "FlpDisciplines"
        Me.FlpDisciplines.Size = New System.Drawing.Size(1107, 48)
        Me.FlpDisciplines.TabIndex = 13
        Me.FlpDisciplines.WrapContents = True
        '
        'chkCompTx
        '
        Me.chkCompTx.AutoSize = True
        Me.chkCompTx.Checked = True
        Me.chkCompTx.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCompTx.Location = New System.Drawing.Point(4, 4)
        Me.chkCompTx.Margin = New System.Windows.Forms.Padding(4, 4, 8, 4)
        Me.chkCompTx.Name = "chkCompTx"
        Me.chkCompTx.Size = New System.Drawing.Size(53, 37)
        Me.chkCompTx.TabIndex = 0
        Me.chkCompTx.Text = "TX"
        '
        'chkCompQualityRx
        '
        Me.chkCompQualityRx.AutoSize = True
        Me.chkCompQualityRx.Checked = True
        Me.chkCompQualityRx.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCompQualityRx.Location = New System.Drawing.Point(69, 4)
        Me.chkCompQualityRx.Margin = New System.Windows.Forms.Padding(4, 4, 8, 4)
        Me.chkCompQualityRx.Name = "chkCompQualityRx"
        Me.chkCompQualityRx.Size = New System.Drawing.Size(110, 37)
        Me.chkCompQualityRx.TabIndex = 1
        Me.chkCompQualityRx.Text = "Quality RX"
        '
        'chkCompListening
        '
        Me.chkCompListening.AutoSize = True
        Me.chkCompListening.Checked = True
        Me.chkCompListening.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCompListening.Location = New System.Drawing.Point(191, 4)
        Me.chkCompListening.Margin = New System.Windows.Forms.Padding(4, 4, 8, 4)
        Me.chkCompListening.Name = "chkCompListening"
        Me.chkCompListening.Size = New System.Drawing.Size(103, 37)
        Me.chkCompListening.TabIndex = 2
        Me.chkCompListening.Text = "Listening"
        '
        'chkCompRufzXP
        '
        Me.chkCompRufzXP.AutoSize = True
        Me.chkCompRufzXP.Checked = True
        Me.chkCompRufzXP.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCompRufzXP.Location = New System.Drawing.Point(306, 4)
        Me.chkCompRufzXP.Margin = New System.Windows.Forms.Padding(4, 4, 8, 4)
        Me.chkCompRufzXP.Name = "chkCompRufzXP"
        Me.chkCompRufzXP.Size = New System.Drawing.Size(118, 37)
        Me.chkCompRufzXP.TabIndex = 3
        Me.chkCompRufzXP.Text = "RufzXP TX!"
        '
        'chkCompPileUp
        '
        Me.chkCompPileUp.AutoSize = True
        Me.chkCompPileUp.Checked = True
        Me.chkCompPileUp.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCompPileUp.Location = New System.Drawing.Point(436, 4)
        Me.chkCompPileUp.Margin = New System.Windows.Forms.Padding(4, 4, 8, 4)
        Me.chkCompPileUp.Name = "chkCompPileUp"
        Me.chkCompPileUp.Size = New System.Drawing.Size(94, 37)
        Me.chkCompPileUp.TabIndex = 4
        Me.chkCompPileUp.Text = "Pile-Up"
        '
        'LblPileUpHeader
        '
        Me.LblPileUpHeader.AutoSize = True
        Me.LblPileUpHeader.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel)
        Me.LblPileUpHeader.Location = New System.Drawing.Point(5, 230)
        Me.LblPileUpHeader.Margin = New System.Windows.Forms.Padding(5, 8, 3, 0)
        Me.LblPileUpHeader.Name = "LblPileUpHeader"
        Me.LblPileUpHeader.Size = New System.Drawing.Size(230, 17)
        Me.LblPileUpHeader.TabIndex = 14
        Me.LblPileUpHeader.Text = "Pile-Up competition settings"
        '
        'LblPileUpDuration
        '
        Me.LblPileUpDuration.AutoSize = True
        Me.LblPileUpDuration.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LblPileUpDuration.Location = New System.Drawing.Point(5, 264)
        Me.LblPileUpDuration.Margin = New System.Windows.Forms.Padding(5, 0, 3, 0)
        Me.LblPileUpDuration.Name = "LblPileUpDuration"
        Me.LblPileUpDuration.Size = New System.Drawing.Size(120, 19)
        Me.LblPileUpDuration.TabIndex = 15
        Me.LblPileUpDuration.Text = "Duration (min)"
        Me.LblPileUpDuration.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'nudPileUpDuration
        '
        Me.nudPileUpDuration.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.nudPileUpDuration.Location = New System.Drawing.Point(336, 261)
        Me.nudPileUpDuration.Margin = New System.Windows.Forms.Padding(2)
        Me.nudPileUpDuration.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.nudPileUpDuration.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudPileUpDuration.Name = "nudPileUpDuration"
        Me.nudPileUpDuration.Size = New System.Drawing.Size(90, 26)
        Me.nudPileUpDuration.TabIndex = 16
        Me.nudPileUpDuration.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudPileUpDuration.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'LblPileUpSimultaneous
        '
        Me.LblPileUpSimultaneous.AutoSize = True
        Me.LblPileUpSimultaneous.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LblPileUpSimultaneous.Location = New System.Drawing.Point(5, 300)
        Me.LblPileUpSimultaneous.Margin = New System.Windows.Forms.Padding(5, 0, 3, 0)
        Me.LblPileUpSimultaneous.Name = "LblPileUpSimultaneous"
        Me.LblPileUpSimultaneous.Size = New System.Drawing.Size(170, 19)
        Me.LblPileUpSimultaneous.TabIndex = 17
        Me.LblPileUpSimultaneous.Text = "Simultaneous callsigns"
        Me.LblPileUpSimultaneous.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'nudPileUpSimultaneous
        '
        Me.nudPileUpSimultaneous.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.nudPileUpSimultaneous.Location = New System.Drawing.Point(336, 297)
        Me.nudPileUpSimultaneous.Margin = New System.Windows.Forms.Padding(2)
        Me.nudPileUpSimultaneous.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudPileUpSimultaneous.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudPileUpSimultaneous.Name = "nudPileUpSimultaneous"
        Me.nudPileUpSimultaneous.Size = New System.Drawing.Size(90, 26)
        Me.nudPileUpSimultaneous.TabIndex = 18
        Me.nudPileUpSimultaneous.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudPileUpSimultaneous.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'LblPileUpRepetitions
        '
        Me.LblPileUpRepetitions.AutoSize = True
        Me.LblPileUpRepetitions.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LblPileUpRepetitions.Location = New System.Drawing.Point(5, 336)
        Me.LblPileUpRepetitions.Margin = New System.Windows.Forms.Padding(5, 0, 3, 0)
        Me.LblPileUpRepetitions.Name = "LblPileUpRepetitions"
        Me.LblPileUpRepetitions.Size = New System.Drawing.Size(90, 19)
        Me.LblPileUpRepetitions.TabIndex = 19
        Me.LblPileUpRepetitions.Text = "Repetitions"
        Me.LblPileUpRepetitions.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'nudPileUpRepetitions
        '
        Me.nudPileUpRepetitions.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.nudPileUpRepetitions.Location = New System.Drawing.Point(336, 333)
        Me.nudPileUpRepetitions.Margin = New System.Windows.Forms.Padding(2)
        Me.nudPileUpRepetitions.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudPileUpRepetitions.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.nudPileUpRepetitions.Name = "nudPileUpRepetitions"
        Me.nudPileUpRepetitions.Size = New System.Drawing.Size(90, 26)
        Me.nudPileUpRepetitions.TabIndex = 20
        Me.nudPileUpRepetitions.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudPileUpRepetitions.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'LblPileUpBaseWpm
        '
        Me.LblPileUpBaseWpm.AutoSize = True
        Me.LblPileUpBaseWpm.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LblPileUpBaseWpm.Location = New System.Drawing.Point(5, 372)
        Me.LblPileUpBaseWpm.Margin = New System.Windows.Forms.Padding(5, 0, 3, 0)
        Me.LblPileUpBaseWpm.Name = "LblPileUpBaseWpm"
        Me.LblPileUpBaseWpm.Size = New System.Drawing.Size(130, 19)
        Me.LblPileUpBaseWpm.TabIndex = 21
        Me.LblPileUpBaseWpm.Text = "Base speed (WPM)"
        Me.LblPileUpBaseWpm.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'nudPileUpBaseWpm
        '
        Me.nudPileUpBaseWpm.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.nudPileUpBaseWpm.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nudPileUpBaseWpm.Location = New System.Drawing.Point(336, 369)
        Me.nudPileUpBaseWpm.Margin = New System.Windows.Forms.Padding(2)
        Me.nudPileUpBaseWpm.Maximum = New Decimal(New Integer() {60, 0, 0, 0})
        Me.nudPileUpBaseWpm.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudPileUpBaseWpm.Name = "nudPileUpBaseWpm"
        Me.nudPileUpBaseWpm.Size = New System.Drawing.Size(90, 26)
        Me.nudPileUpBaseWpm.TabIndex = 22
        Me.nudPileUpBaseWpm.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudPileUpBaseWpm.Value = New Decimal(New Integer() {30, 0, 0, 0})
        '
        'LblCompMaxAttempts
        '
        Me.LblCompMaxAttempts.AutoSize = True
        Me.LblCompMaxAttempts.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LblCompMaxAttempts.Margin = New System.Windows.Forms.Padding(5, 0, 3, 0)
        Me.LblCompMaxAttempts.Name = "LblCompMaxAttempts"
        Me.LblCompMaxAttempts.Size = New System.Drawing.Size(220, 19)
        Me.LblCompMaxAttempts.TabIndex = 23
        Me.LblCompMaxAttempts.Text = "Max attempts per discipline"
        Me.LblCompMaxAttempts.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'nudCompMaxAttempts
        '
        Me.nudCompMaxAttempts.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.nudCompMaxAttempts.Margin = New System.Windows.Forms.Padding(2)
        Me.nudCompMaxAttempts.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudCompMaxAttempts.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudCompMaxAttempts.Name = "nudCompMaxAttempts"
        Me.nudCompMaxAttempts.Size = New System.Drawing.Size(90, 26)
        Me.nudCompMaxAttempts.TabIndex = 24
        Me.nudCompMaxAttempts.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudCompMaxAttempts.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'LabelRec
        '
        Me.LabelRec.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelRec.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LabelRec.Location = New System.Drawing.Point(2, 44)
        Me.LabelRec.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.LabelRec.Name = "LabelRec"
        Me.LabelRec.Size = New System.Drawing.Size(329, 48)
        Me.LabelRec.TabIndex = 2
        Me.LabelRec.Text = "TX Recording Time (s)"
        Me.LabelRec.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'nudRecordingTime
        '
        Me.nudRecordingTime.ForeColor = System.Drawing.Color.FromArgb(CType(CType(222, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.nudRecordingTime.Location = New System.Drawing.Point(336, 47)
        Me.nudRecordingTime.Name = "nudRecordingTime"
        Me.nudRecordingTime.Maximum = 600
        Me.nudRecordingTime.Minimum = 10
        Me.nudRecordingTime.Size = New System.Drawing.Size(645, 40)
        Me.nudRecordingTime.TabIndex = 6
        Me.nudRecordingTime.Label = "Time (s) for TX"
        '
        'tabPageChatAI
        '
        Me.tabPageChatAI.BackColor = System.Drawing.Color.White
        Me.tabPageChatAI.Controls.Add(Me.TableLayoutPanelChat)
        Me.tabPageChatAI.Location = New System.Drawing.Point(4, 24)
        Me.tabPageChatAI.Name = "tabPageChatAI"
        Me.tabPageChatAI.Padding = New System.Windows.Forms.Padding(8, 18, 8, 8)
        Me.tabPageChatAI.Size = New System.Drawing.Size(1129, 575)
        Me.tabPageChatAI.TabIndex = 2
        Me.tabPageChatAI.Text = "Chat / AI"
        '
        'TableLayoutPanelChat
        '
        Me.TableLayoutPanelChat.ColumnCount = 2
        Me.TableLayoutPanelChat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 30.0!))
        Me.TableLayoutPanelChat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 70.0!))
        Me.TableLayoutPanelChat.Controls.Add(Me.TxtApiUrl, 1, 0)
        Me.TableLayoutPanelChat.Controls.Add(Me.LabelApiKey, 0, 1)
        Me.TableLayoutPanelChat.Controls.Add(Me.TxtApiKey, 1, 1)
        Me.TableLayoutPanelChat.Controls.Add(Me.LabelApiModel, 0, 2)
        Me.TableLayoutPanelChat.Controls.Add(Me.TxtApiModel, 1, 2)
        Me.TableLayoutPanelChat.Controls.Add(Me.LabelApiPrompt, 0, 3)
        Me.TableLayoutPanelChat.Controls.Add(Me.PanelApiPrompt, 1, 3)
        Me.TableLayoutPanelChat.Controls.Add(Me.LabelApiUrl, 0, 0)
        Me.TableLayoutPanelChat.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanelChat.Location = New System.Drawing.Point(8, 18)
        Me.TableLayoutPanelChat.Margin = New System.Windows.Forms.Padding(2)
        Me.TableLayoutPanelChat.Name = "TableLayoutPanelChat"
        Me.TableLayoutPanelChat.RowCount = 4
        Me.TableLayoutPanelChat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 42.0!))
        Me.TableLayoutPanelChat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 42.0!))
        Me.TableLayoutPanelChat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 42.0!))
        Me.TableLayoutPanelChat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanelChat.Size = New System.Drawing.Size(1113, 549)
        Me.TableLayoutPanelChat.TabIndex = 0
        '
        'TxtApiUrl
        '
        Me.TxtApiUrl.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtApiUrl.Location = New System.Drawing.Point(335, 9)
        Me.TxtApiUrl.Margin = New System.Windows.Forms.Padding(2)
        Me.TxtApiUrl.Name = "TxtApiUrl"
        Me.TxtApiUrl.Size = New System.Drawing.Size(776, 23)
        Me.TxtApiUrl.TabIndex = 1
        '
        'LabelApiKey
        '
        Me.LabelApiKey.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelApiKey.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LabelApiKey.Location = New System.Drawing.Point(2, 42)
        Me.LabelApiKey.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.LabelApiKey.Name = "LabelApiKey"
        Me.LabelApiKey.Size = New System.Drawing.Size(329, 42)
        Me.LabelApiKey.TabIndex = 2
        Me.LabelApiKey.Text = "API Key"
        Me.LabelApiKey.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TxtApiKey
        '
        Me.TxtApiKey.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtApiKey.Location = New System.Drawing.Point(335, 51)
        Me.TxtApiKey.Margin = New System.Windows.Forms.Padding(2)
        Me.TxtApiKey.Name = "TxtApiKey"
        Me.TxtApiKey.Size = New System.Drawing.Size(776, 23)
        Me.TxtApiKey.TabIndex = 3
        Me.TxtApiKey.UseSystemPasswordChar = True
        '
        'LabelApiModel
        '
        Me.LabelApiModel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelApiModel.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LabelApiModel.Location = New System.Drawing.Point(2, 84)
        Me.LabelApiModel.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.LabelApiModel.Name = "LabelApiModel"
        Me.LabelApiModel.Size = New System.Drawing.Size(329, 42)
        Me.LabelApiModel.TabIndex = 4
        Me.LabelApiModel.Text = "Model"
        Me.LabelApiModel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TxtApiModel
        '
        Me.TxtApiModel.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtApiModel.Location = New System.Drawing.Point(335, 93)
        Me.TxtApiModel.Margin = New System.Windows.Forms.Padding(2)
        Me.TxtApiModel.Name = "TxtApiModel"
        Me.TxtApiModel.Size = New System.Drawing.Size(776, 23)
        Me.TxtApiModel.TabIndex = 5
        '
        'LabelApiPrompt
        '
        Me.LabelApiPrompt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelApiPrompt.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LabelApiPrompt.Location = New System.Drawing.Point(2, 131)
        Me.LabelApiPrompt.Margin = New System.Windows.Forms.Padding(2, 5, 2, 0)
        Me.LabelApiPrompt.Name = "LabelApiPrompt"
        Me.LabelApiPrompt.Size = New System.Drawing.Size(329, 418)
        Me.LabelApiPrompt.TabIndex = 6
        Me.LabelApiPrompt.Text = "Initial Prompt"
        Me.LabelApiPrompt.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'PanelApiPrompt
        '
        Me.PanelApiPrompt.Controls.Add(Me.BtnDefaultPrompt)
        Me.PanelApiPrompt.Controls.Add(Me.TxtApiPrompt)
        Me.PanelApiPrompt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelApiPrompt.Location = New System.Drawing.Point(335, 128)
        Me.PanelApiPrompt.Margin = New System.Windows.Forms.Padding(2)
        Me.PanelApiPrompt.Name = "PanelApiPrompt"
        Me.PanelApiPrompt.Size = New System.Drawing.Size(776, 419)
        Me.PanelApiPrompt.TabIndex = 7
        '
        'BtnDefaultPrompt
        '
        Me.BtnDefaultPrompt.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnDefaultPrompt.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnDefaultPrompt.Location = New System.Drawing.Point(690, 2)
        Me.BtnDefaultPrompt.Margin = New System.Windows.Forms.Padding(2)
        Me.BtnDefaultPrompt.Name = "BtnDefaultPrompt"
        Me.BtnDefaultPrompt.Size = New System.Drawing.Size(84, 36)
        Me.BtnDefaultPrompt.TabIndex = 1
        Me.BtnDefaultPrompt.Text = "Default"
        '
        'TxtApiPrompt
        '
        Me.TxtApiPrompt.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.TxtApiPrompt.Location = New System.Drawing.Point(0, 2)
        Me.TxtApiPrompt.Margin = New System.Windows.Forms.Padding(2)
        Me.TxtApiPrompt.Multiline = True
        Me.TxtApiPrompt.Name = "TxtApiPrompt"
        Me.TxtApiPrompt.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TxtApiPrompt.Size = New System.Drawing.Size(686, 417)
        Me.TxtApiPrompt.TabIndex = 0
        '
        'LabelApiUrl
        '
        Me.LabelApiUrl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelApiUrl.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LabelApiUrl.Location = New System.Drawing.Point(2, 0)
        Me.LabelApiUrl.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.LabelApiUrl.Name = "LabelApiUrl"
        Me.LabelApiUrl.Size = New System.Drawing.Size(329, 42)
        Me.LabelApiUrl.TabIndex = 0
        Me.LabelApiUrl.Text = "API URL"
        Me.LabelApiUrl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tabPageTheme
        '
        Me.tabPageTheme.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.tabPageTheme.Controls.Add(Me.cardThemeOptions)
        Me.tabPageTheme.Controls.Add(Me.cardThemePreview)
        Me.tabPageTheme.Location = New System.Drawing.Point(4, 24)
        Me.tabPageTheme.Name = "tabPageTheme"
        Me.tabPageTheme.Padding = New System.Windows.Forms.Padding(8)
        Me.tabPageTheme.Size = New System.Drawing.Size(1129, 575)
        Me.tabPageTheme.TabIndex = 3
        Me.tabPageTheme.Text = "Theme"
        '
        'cardThemeOptions
        '
        Me.cardThemeOptions.Controls.Add(Me.lblThemeOptionsHeader)
        Me.cardThemeOptions.Controls.Add(Me.lblThemePreset)
        Me.cardThemeOptions.Controls.Add(Me.cmbThemePreset)
        Me.cardThemeOptions.Controls.Add(Me.lblThemePresetDescription)
        Me.cardThemeOptions.Controls.Add(Me.sliderThemeText)
        Me.cardThemeOptions.Controls.Add(Me.sliderThemeMuted)
        Me.cardThemeOptions.Controls.Add(Me.sliderThemeSurfaces)
        Me.cardThemeOptions.Controls.Add(Me.sliderThemeBorders)
        Me.cardThemeOptions.Controls.Add(Me.lblThemeTone)
        Me.cardThemeOptions.Controls.Add(Me.cmbThemeTone)
        Me.cardThemeOptions.Controls.Add(Me.lblThemeAccent)
        Me.cardThemeOptions.Controls.Add(Me.cmbThemeAccent)
        Me.cardThemeOptions.Controls.Add(Me.pnlThemeAccentSwatch)
        Me.cardThemeOptions.Controls.Add(Me.btnThemeAccentCustom)
        Me.cardThemeOptions.Controls.Add(Me.lblThemeLiveHint)
        Me.cardThemeOptions.Controls.Add(Me.btnThemeRecommended)
        Me.cardThemeOptions.Location = New System.Drawing.Point(16, 16)
        Me.cardThemeOptions.Name = "cardThemeOptions"
        Me.cardThemeOptions.Size = New System.Drawing.Size(520, 535)
        Me.cardThemeOptions.TabIndex = 0
        '
        'lblThemeOptionsHeader
        '
        Me.lblThemeOptionsHeader.AutoSize = True
        Me.lblThemeOptionsHeader.BackColor = System.Drawing.Color.Transparent
        Me.lblThemeOptionsHeader.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Bold)
        Me.lblThemeOptionsHeader.ForeColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(226, Byte), Integer), CType(CType(232, Byte), Integer))
        Me.lblThemeOptionsHeader.Location = New System.Drawing.Point(22, 20)
        Me.lblThemeOptionsHeader.Name = "lblThemeOptionsHeader"
        Me.lblThemeOptionsHeader.Size = New System.Drawing.Size(133, 20)
        Me.lblThemeOptionsHeader.TabIndex = 0
        Me.lblThemeOptionsHeader.Text = "THEME PROFILE"
        '
        'lblThemePreset
        '
        Me.lblThemePreset.AutoSize = True
        Me.lblThemePreset.BackColor = System.Drawing.Color.Transparent
        Me.lblThemePreset.ForeColor = System.Drawing.Color.FromArgb(CType(CType(215, Byte), Integer), CType(CType(216, Byte), Integer), CType(CType(222, Byte), Integer))
        Me.lblThemePreset.Location = New System.Drawing.Point(22, 55)
        Me.lblThemePreset.Name = "lblThemePreset"
        Me.lblThemePreset.Size = New System.Drawing.Size(42, 15)
        Me.lblThemePreset.TabIndex = 1
        Me.lblThemePreset.Text = "Preset"
        '
        'cmbThemePreset
        '
        Me.cmbThemePreset.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbThemePreset.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmbThemePreset.FormattingEnabled = True
        Me.cmbThemePreset.Items.AddRange(New Object() {"Clear (Recommended)", "Bright", "Classic", "Soft", "High Contrast", "Custom"})
        Me.cmbThemePreset.Location = New System.Drawing.Point(22, 76)
        Me.cmbThemePreset.Name = "cmbThemePreset"
        Me.cmbThemePreset.Size = New System.Drawing.Size(288, 23)
        Me.cmbThemePreset.TabIndex = 2
        '
        'lblThemePresetDescription
        '
        Me.lblThemePresetDescription.BackColor = System.Drawing.Color.Transparent
        Me.lblThemePresetDescription.ForeColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(175, Byte), Integer))
        Me.lblThemePresetDescription.Location = New System.Drawing.Point(22, 112)
        Me.lblThemePresetDescription.Name = "lblThemePresetDescription"
        Me.lblThemePresetDescription.Size = New System.Drawing.Size(472, 38)
        Me.lblThemePresetDescription.TabIndex = 3
        Me.lblThemePresetDescription.Text = "Clear moves normal text closer to white and separates cards slightly, without cha" &
    "nging status or signal colours."
        '
        'sliderThemeText
        '
        Me.sliderThemeText.Label = "TEXT VISIBILITY"
        Me.sliderThemeText.Location = New System.Drawing.Point(22, 154)
        Me.sliderThemeText.Maximum = 100
        Me.sliderThemeText.Minimum = 0
        Me.sliderThemeText.Name = "sliderThemeText"
        Me.sliderThemeText.Size = New System.Drawing.Size(472, 52)
        Me.sliderThemeText.TabIndex = 4
        Me.sliderThemeText.Value = 45
        Me.sliderThemeText.ValueText = "45%"
        '
        'sliderThemeMuted
        '
        Me.sliderThemeMuted.Label = "MUTED TEXT VISIBILITY"
        Me.sliderThemeMuted.Location = New System.Drawing.Point(22, 214)
        Me.sliderThemeMuted.Maximum = 100
        Me.sliderThemeMuted.Minimum = 0
        Me.sliderThemeMuted.Name = "sliderThemeMuted"
        Me.sliderThemeMuted.Size = New System.Drawing.Size(472, 52)
        Me.sliderThemeMuted.TabIndex = 5
        Me.sliderThemeMuted.Value = 30
        Me.sliderThemeMuted.ValueText = "30%"
        '
        'sliderThemeSurfaces
        '
        Me.sliderThemeSurfaces.Label = "SURFACE SEPARATION"
        Me.sliderThemeSurfaces.Location = New System.Drawing.Point(22, 274)
        Me.sliderThemeSurfaces.Maximum = 20
        Me.sliderThemeSurfaces.Minimum = 0
        Me.sliderThemeSurfaces.Name = "sliderThemeSurfaces"
        Me.sliderThemeSurfaces.Size = New System.Drawing.Size(472, 52)
        Me.sliderThemeSurfaces.TabIndex = 6
        Me.sliderThemeSurfaces.Value = 4
        Me.sliderThemeSurfaces.ValueText = "4%"
        '
        'sliderThemeBorders
        '
        Me.sliderThemeBorders.Label = "BORDER / CONTROL CONTRAST"
        Me.sliderThemeBorders.Location = New System.Drawing.Point(22, 334)
        Me.sliderThemeBorders.Maximum = 50
        Me.sliderThemeBorders.Minimum = 0
        Me.sliderThemeBorders.Name = "sliderThemeBorders"
        Me.sliderThemeBorders.Size = New System.Drawing.Size(472, 52)
        Me.sliderThemeBorders.TabIndex = 7
        Me.sliderThemeBorders.Value = 10
        Me.sliderThemeBorders.ValueText = "10%"
        '
        'lblThemeTone
        '
        Me.lblThemeTone.AutoSize = True
        Me.lblThemeTone.BackColor = System.Drawing.Color.Transparent
        Me.lblThemeTone.Location = New System.Drawing.Point(22, 398)
        Me.lblThemeTone.Name = "lblThemeTone"
        Me.lblThemeTone.Size = New System.Drawing.Size(100, 15)
        Me.lblThemeTone.TabIndex = 8
        Me.lblThemeTone.Text = "Background tone"
        '
        'cmbThemeTone
        '
        Me.cmbThemeTone.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbThemeTone.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmbThemeTone.FormattingEnabled = True
        Me.cmbThemeTone.Items.AddRange(New Object() {"Neutral", "Cool", "Warm"})
        Me.cmbThemeTone.Location = New System.Drawing.Point(22, 419)
        Me.cmbThemeTone.Name = "cmbThemeTone"
        Me.cmbThemeTone.Size = New System.Drawing.Size(210, 23)
        Me.cmbThemeTone.TabIndex = 9
        '
        'lblThemeAccent
        '
        Me.lblThemeAccent.AutoSize = True
        Me.lblThemeAccent.BackColor = System.Drawing.Color.Transparent
        Me.lblThemeAccent.Location = New System.Drawing.Point(254, 398)
        Me.lblThemeAccent.Name = "lblThemeAccent"
        Me.lblThemeAccent.Size = New System.Drawing.Size(92, 15)
        Me.lblThemeAccent.TabIndex = 10
        Me.lblThemeAccent.Text = "Interface accent"
        '
        'cmbThemeAccent
        '
        Me.cmbThemeAccent.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbThemeAccent.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmbThemeAccent.FormattingEnabled = True
        Me.cmbThemeAccent.Items.AddRange(New Object() {"Amber", "Cyan", "Green", "Custom"})
        Me.cmbThemeAccent.Location = New System.Drawing.Point(254, 419)
        Me.cmbThemeAccent.Name = "cmbThemeAccent"
        Me.cmbThemeAccent.Size = New System.Drawing.Size(130, 23)
        Me.cmbThemeAccent.TabIndex = 11
        '
        'pnlThemeAccentSwatch
        '
        Me.pnlThemeAccentSwatch.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlThemeAccentSwatch.Location = New System.Drawing.Point(392, 419)
        Me.pnlThemeAccentSwatch.Name = "pnlThemeAccentSwatch"
        Me.pnlThemeAccentSwatch.Size = New System.Drawing.Size(28, 23)
        Me.pnlThemeAccentSwatch.TabIndex = 12
        '
        'btnThemeAccentCustom
        '
        Me.btnThemeAccentCustom.Location = New System.Drawing.Point(428, 414)
        Me.btnThemeAccentCustom.Name = "btnThemeAccentCustom"
        Me.btnThemeAccentCustom.Size = New System.Drawing.Size(66, 32)
        Me.btnThemeAccentCustom.TabIndex = 13
        Me.btnThemeAccentCustom.Text = "PICK"
        '
        'lblThemeLiveHint
        '
        Me.lblThemeLiveHint.BackColor = System.Drawing.Color.Transparent
        Me.lblThemeLiveHint.ForeColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(175, Byte), Integer))
        Me.lblThemeLiveHint.Location = New System.Drawing.Point(22, 466)
        Me.lblThemeLiveHint.Name = "lblThemeLiveHint"
        Me.lblThemeLiveHint.Size = New System.Drawing.Size(472, 42)
        Me.lblThemeLiveHint.TabIndex = 14
        Me.lblThemeLiveHint.Text = "Changes preview live. Accent colours never replace connected, warning, TX or erro" &
    "r status colours."
        '
        'btnThemeRecommended
        '
        Me.btnThemeRecommended.Location = New System.Drawing.Point(326, 14)
        Me.btnThemeRecommended.Name = "btnThemeRecommended"
        Me.btnThemeRecommended.Size = New System.Drawing.Size(168, 34)
        Me.btnThemeRecommended.TabIndex = 15
        Me.btnThemeRecommended.Text = "Use Recommended"
        '
        'cardThemePreview
        '
        Me.cardThemePreview.Controls.Add(Me.lblThemePreviewHeader)
        Me.cardThemePreview.Controls.Add(Me.lblThemePreviewHeading)
        Me.cardThemePreview.Controls.Add(Me.lblThemePreviewBody)
        Me.cardThemePreview.Controls.Add(Me.lblThemePreviewMuted)
        Me.cardThemePreview.Controls.Add(Me.pnlThemePreviewReadout)
        Me.cardThemePreview.Controls.Add(Me.btnThemePreview)
        Me.cardThemePreview.Controls.Add(Me.ledThemePreview)
        Me.cardThemePreview.Controls.Add(Me.lblThemePreviewStatus)
        Me.cardThemePreview.Controls.Add(Me.chkThemePreviewSample)
        Me.cardThemePreview.Location = New System.Drawing.Point(552, 16)
        Me.cardThemePreview.Name = "cardThemePreview"
        Me.cardThemePreview.Size = New System.Drawing.Size(561, 535)
        Me.cardThemePreview.TabIndex = 1
        '
        'lblThemePreviewHeader
        '
        Me.lblThemePreviewHeader.AutoSize = True
        Me.lblThemePreviewHeader.BackColor = System.Drawing.Color.Transparent
        Me.lblThemePreviewHeader.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Bold)
        Me.lblThemePreviewHeader.ForeColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(226, Byte), Integer), CType(CType(232, Byte), Integer))
        Me.lblThemePreviewHeader.Location = New System.Drawing.Point(24, 20)
        Me.lblThemePreviewHeader.Name = "lblThemePreviewHeader"
        Me.lblThemePreviewHeader.Size = New System.Drawing.Size(101, 20)
        Me.lblThemePreviewHeader.TabIndex = 0
        Me.lblThemePreviewHeader.Text = "LIVE PREVIEW"
        '
        'lblThemePreviewHeading
        '
        Me.lblThemePreviewHeading.AutoSize = True
        Me.lblThemePreviewHeading.BackColor = System.Drawing.Color.Transparent
        Me.lblThemePreviewHeading.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold)
        Me.lblThemePreviewHeading.ForeColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.lblThemePreviewHeading.Location = New System.Drawing.Point(24, 72)
        Me.lblThemePreviewHeading.Name = "lblThemePreviewHeading"
        Me.lblThemePreviewHeading.Size = New System.Drawing.Size(207, 25)
        Me.lblThemePreviewHeading.TabIndex = 1
        Me.lblThemePreviewHeading.Text = "Primary heading text"
        '
        'lblThemePreviewBody
        '
        Me.lblThemePreviewBody.BackColor = System.Drawing.Color.Transparent
        Me.lblThemePreviewBody.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblThemePreviewBody.ForeColor = System.Drawing.Color.FromArgb(CType(CType(215, Byte), Integer), CType(CType(216, Byte), Integer), CType(CType(222, Byte), Integer))
        Me.lblThemePreviewBody.Location = New System.Drawing.Point(24, 116)
        Me.lblThemePreviewBody.Name = "lblThemePreviewBody"
        Me.lblThemePreviewBody.Size = New System.Drawing.Size(510, 50)
        Me.lblThemePreviewBody.TabIndex = 2
        Me.lblThemePreviewBody.Text = "Normal interface text should stay comfortable to read across long operating sessi" &
    "ons."
        '
        'lblThemePreviewMuted
        '
        Me.lblThemePreviewMuted.AutoSize = True
        Me.lblThemePreviewMuted.BackColor = System.Drawing.Color.Transparent
        Me.lblThemePreviewMuted.ForeColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(175, Byte), Integer))
        Me.lblThemePreviewMuted.Location = New System.Drawing.Point(24, 184)
        Me.lblThemePreviewMuted.Name = "lblThemePreviewMuted"
        Me.lblThemePreviewMuted.Size = New System.Drawing.Size(235, 15)
        Me.lblThemePreviewMuted.TabIndex = 3
        Me.lblThemePreviewMuted.Text = "Secondary annotations remain visually quieter."
        '
        'pnlThemePreviewReadout
        '
        Me.pnlThemePreviewReadout.BackColor = System.Drawing.Color.FromArgb(CType(CType(10, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(18, Byte), Integer))
        Me.pnlThemePreviewReadout.Controls.Add(Me.lblThemePreviewReadout)
        Me.pnlThemePreviewReadout.Location = New System.Drawing.Point(24, 232)
        Me.pnlThemePreviewReadout.Name = "pnlThemePreviewReadout"
        Me.pnlThemePreviewReadout.Size = New System.Drawing.Size(510, 74)
        Me.pnlThemePreviewReadout.TabIndex = 4
        '
        'lblThemePreviewReadout
        '
        Me.lblThemePreviewReadout.BackColor = System.Drawing.Color.Transparent
        Me.lblThemePreviewReadout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblThemePreviewReadout.Font = New System.Drawing.Font("Consolas", 22.0!, System.Drawing.FontStyle.Bold)
        Me.lblThemePreviewReadout.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(178, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.lblThemePreviewReadout.Location = New System.Drawing.Point(0, 0)
        Me.lblThemePreviewReadout.Name = "lblThemePreviewReadout"
        Me.lblThemePreviewReadout.Size = New System.Drawing.Size(510, 74)
        Me.lblThemePreviewReadout.TabIndex = 0
        Me.lblThemePreviewReadout.Text = "14.074.000"
        Me.lblThemePreviewReadout.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnThemePreview
        '
        Me.btnThemePreview.Location = New System.Drawing.Point(24, 346)
        Me.btnThemePreview.IsActive = True
        Me.btnThemePreview.Name = "btnThemePreview"
        Me.btnThemePreview.Size = New System.Drawing.Size(164, 44)
        Me.btnThemePreview.TabIndex = 5
        Me.btnThemePreview.Text = "PREVIEW BUTTON"
        '
        'ledThemePreview
        '
        Me.ledThemePreview.IsOn = True
        Me.ledThemePreview.Location = New System.Drawing.Point(223, 351)
        Me.ledThemePreview.Name = "ledThemePreview"
        Me.ledThemePreview.OnColor = System.Drawing.Color.FromArgb(CType(CType(100, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(130, Byte), Integer))
        Me.ledThemePreview.Size = New System.Drawing.Size(30, 30)
        Me.ledThemePreview.TabIndex = 6
        '
        'lblThemePreviewStatus
        '
        Me.lblThemePreviewStatus.AutoSize = True
        Me.lblThemePreviewStatus.BackColor = System.Drawing.Color.Transparent
        Me.lblThemePreviewStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(215, Byte), Integer), CType(CType(216, Byte), Integer), CType(CType(222, Byte), Integer))
        Me.lblThemePreviewStatus.Location = New System.Drawing.Point(265, 359)
        Me.lblThemePreviewStatus.Name = "lblThemePreviewStatus"
        Me.lblThemePreviewStatus.Size = New System.Drawing.Size(106, 15)
        Me.lblThemePreviewStatus.TabIndex = 7
        Me.lblThemePreviewStatus.Text = "Connected status"
        '
        'chkThemePreviewSample
        '
        Me.chkThemePreviewSample.AutoSize = True
        Me.chkThemePreviewSample.BackColor = System.Drawing.Color.Transparent
        Me.chkThemePreviewSample.Checked = True
        Me.chkThemePreviewSample.ForeColor = System.Drawing.Color.FromArgb(CType(CType(215, Byte), Integer), CType(CType(216, Byte), Integer), CType(CType(222, Byte), Integer))
        Me.chkThemePreviewSample.Location = New System.Drawing.Point(24, 412)
        Me.chkThemePreviewSample.Name = "chkThemePreviewSample"
        Me.chkThemePreviewSample.Size = New System.Drawing.Size(170, 19)
        Me.chkThemePreviewSample.TabIndex = 8
        Me.chkThemePreviewSample.TabStop = False
        Me.chkThemePreviewSample.Text = "Enabled option (accent checkmark)"
        '
        'tabPageAdvanced
        '
        Me.tabPageAdvanced.BackColor = System.Drawing.Color.White
        Me.tabPageAdvanced.Controls.Add(Me.lblCustomServersFileStatus)
        Me.tabPageAdvanced.Controls.Add(Me.lblCustomServersHint)
        Me.tabPageAdvanced.Controls.Add(Me.swUseCustomServers)
        Me.tabPageAdvanced.Controls.Add(Me.btnOpenDataPathAdvanced)
        Me.tabPageAdvanced.Controls.Add(Me.lblPCAudioOutput)
        Me.tabPageAdvanced.Controls.Add(Me.cmbPCAudioOutput)
        Me.tabPageAdvanced.Controls.Add(Me.lblPCAudioOutputHint)
        Me.tabPageAdvanced.Controls.Add(Me.lblRelayRegion)
        Me.tabPageAdvanced.Controls.Add(Me.cmbRelayRegion)
        Me.tabPageAdvanced.Controls.Add(Me.lblRelayRegionHint)
        Me.tabPageAdvanced.Controls.Add(Me.lblScpHeader)
        Me.tabPageAdvanced.Controls.Add(Me.lblScpStatusHint)
        Me.tabPageAdvanced.Controls.Add(Me.btnScpUpdate)
        Me.tabPageAdvanced.Controls.Add(Me.chkScpAutoUpdate)
        Me.tabPageAdvanced.Location = New System.Drawing.Point(4, 24)
        Me.tabPageAdvanced.Name = "tabPageAdvanced"
        Me.tabPageAdvanced.Padding = New System.Windows.Forms.Padding(8, 18, 8, 8)
        Me.tabPageAdvanced.Size = New System.Drawing.Size(1129, 575)
        Me.tabPageAdvanced.TabIndex = 4
        Me.tabPageAdvanced.Text = "Advanced"
        '
        'lblCustomServersFileStatus
        '
        Me.lblCustomServersFileStatus.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.lblCustomServersFileStatus.ForeColor = System.Drawing.Color.Firebrick
        Me.lblCustomServersFileStatus.Location = New System.Drawing.Point(16, 504)
        Me.lblCustomServersFileStatus.Name = "lblCustomServersFileStatus"
        Me.lblCustomServersFileStatus.Size = New System.Drawing.Size(980, 44)
        Me.lblCustomServersFileStatus.TabIndex = 2
        Me.lblCustomServersFileStatus.Visible = False
        '
        'lblCustomServersHint
        '
        Me.lblCustomServersHint.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.lblCustomServersHint.Location = New System.Drawing.Point(16, 436)
        Me.lblCustomServersHint.Name = "lblCustomServersHint"
        Me.lblCustomServersHint.Size = New System.Drawing.Size(980, 60)
        Me.lblCustomServersHint.TabIndex = 1
        Me.lblCustomServersHint.Text = "backend-override.json was found in the local data folder. Turn on Use custom serv" &
    "ers to use it; turn it off to keep the built-in managed infrastructure."
        Me.lblCustomServersHint.Visible = False
        '
        'swUseCustomServers
        '
        Me.swUseCustomServers.AutoSize = True
        Me.swUseCustomServers.Location = New System.Drawing.Point(16, 390)
        Me.swUseCustomServers.Margin = New System.Windows.Forms.Padding(0)
        Me.swUseCustomServers.Name = "swUseCustomServers"
        Me.swUseCustomServers.Size = New System.Drawing.Size(195, 37)
        Me.swUseCustomServers.TabIndex = 0
        Me.swUseCustomServers.Text = "Use custom servers"
        Me.ToolTipSettings.SetToolTip(Me.swUseCustomServers, resources.GetString("swUseCustomServers.ToolTip"))
        Me.swUseCustomServers.Visible = False
        '
        'btnOpenDataPathAdvanced
        '
        Me.btnOpenDataPathAdvanced.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOpenDataPathAdvanced.Location = New System.Drawing.Point(999, 12)
        Me.btnOpenDataPathAdvanced.Margin = New System.Windows.Forms.Padding(2)
        Me.btnOpenDataPathAdvanced.Name = "btnOpenDataPathAdvanced"
        Me.btnOpenDataPathAdvanced.Size = New System.Drawing.Size(101, 36)
        Me.btnOpenDataPathAdvanced.TabIndex = 3
        Me.btnOpenDataPathAdvanced.Text = "Open Data"
        '
        'lblPCAudioOutput
        '
        Me.lblPCAudioOutput.AutoSize = True
        Me.lblPCAudioOutput.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.lblPCAudioOutput.Location = New System.Drawing.Point(16, 32)
        Me.lblPCAudioOutput.Name = "lblPCAudioOutput"
        Me.lblPCAudioOutput.Size = New System.Drawing.Size(200, 19)
        Me.lblPCAudioOutput.TabIndex = 4
        Me.lblPCAudioOutput.Text = "PC audio output device:"
        '
        'cmbPCAudioOutput
        '
        Me.cmbPCAudioOutput.BackColor = System.Drawing.Color.White
        Me.cmbPCAudioOutput.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbPCAudioOutput.DropDownHeight = 200
        Me.cmbPCAudioOutput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPCAudioOutput.DropDownWidth = 480
        Me.cmbPCAudioOutput.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel)
        Me.cmbPCAudioOutput.ForeColor = System.Drawing.Color.FromArgb(CType(CType(222, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.cmbPCAudioOutput.FormattingEnabled = True
        Me.cmbPCAudioOutput.IntegralHeight = False
        Me.cmbPCAudioOutput.ItemHeight = 20
        Me.cmbPCAudioOutput.Location = New System.Drawing.Point(16, 57)
        Me.cmbPCAudioOutput.Margin = New System.Windows.Forms.Padding(2)
        Me.cmbPCAudioOutput.Name = "cmbPCAudioOutput"
        Me.cmbPCAudioOutput.Size = New System.Drawing.Size(480, 26)
        Me.cmbPCAudioOutput.TabIndex = 5
        '
        'lblPCAudioOutputHint
        '
        Me.lblPCAudioOutputHint.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.lblPCAudioOutputHint.ForeColor = System.Drawing.Color.Gray
        Me.lblPCAudioOutputHint.Location = New System.Drawing.Point(16, 89)
        Me.lblPCAudioOutputHint.Name = "lblPCAudioOutputHint"
        Me.lblPCAudioOutputHint.Size = New System.Drawing.Size(900, 36)
        Me.lblPCAudioOutputHint.TabIndex = 6
        Me.lblPCAudioOutputHint.Text = "Used for pileup and Morse playback. Apply or OK turns off Windows audio enhanceme" &
    "nts for your selected device. Choose 'Default (Windows)' to follow the default o" &
    "utput."
        '
        'lblRelayRegion
        '
        Me.lblRelayRegion.AutoSize = True
        Me.lblRelayRegion.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.lblRelayRegion.Location = New System.Drawing.Point(16, 153)
        Me.lblRelayRegion.Name = "lblRelayRegion"
        Me.lblRelayRegion.Size = New System.Drawing.Size(200, 19)
        Me.lblRelayRegion.TabIndex = 7
        Me.lblRelayRegion.Text = "Preferred relay region:"
        '
        'cmbRelayRegion
        '
        Me.cmbRelayRegion.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.cmbRelayRegion.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
        Me.cmbRelayRegion.DropDownHeight = 200
        Me.cmbRelayRegion.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRelayRegion.DropDownWidth = 480
        Me.cmbRelayRegion.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel)
        Me.cmbRelayRegion.ForeColor = System.Drawing.Color.FromArgb(CType(CType(222, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.cmbRelayRegion.FormattingEnabled = True
        Me.cmbRelayRegion.IntegralHeight = False
        Me.cmbRelayRegion.ItemHeight = 29
        Me.cmbRelayRegion.Items.AddRange(New Object() {"Europe", "North America", "Oceania", "Africa", "South America", "Asia"})
        Me.cmbRelayRegion.Location = New System.Drawing.Point(16, 179)
        Me.cmbRelayRegion.MaxDropDownItems = 6
        Me.cmbRelayRegion.Name = "cmbRelayRegion"
        Me.cmbRelayRegion.Size = New System.Drawing.Size(480, 35)
        Me.cmbRelayRegion.TabIndex = 8
        '
        'lblRelayRegionHint
        '
        Me.lblRelayRegionHint.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.lblRelayRegionHint.ForeColor = System.Drawing.Color.Gray
        Me.lblRelayRegionHint.Location = New System.Drawing.Point(16, 221)
        Me.lblRelayRegionHint.Name = "lblRelayRegionHint"
        Me.lblRelayRegionHint.Size = New System.Drawing.Size(900, 36)
        Me.lblRelayRegionHint.TabIndex = 9
        Me.lblRelayRegionHint.Text = "Only used when a relay is needed. Your region's relay is preferred; the others st" &
    "ay available as automatic fallback."
        '
        'lblScpHeader
        '
        Me.lblScpHeader.AutoSize = True
        Me.lblScpHeader.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.lblScpHeader.Location = New System.Drawing.Point(16, 275)
        Me.lblScpHeader.Name = "lblScpHeader"
        Me.lblScpHeader.Size = New System.Drawing.Size(330, 19)
        Me.lblScpHeader.TabIndex = 10
        Me.lblScpHeader.Text = "Callsign list (Super Check Partial):"
        '
        'lblScpStatusHint
        '
        Me.lblScpStatusHint.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.lblScpStatusHint.ForeColor = System.Drawing.Color.Gray
        Me.lblScpStatusHint.Location = New System.Drawing.Point(16, 298)
        Me.lblScpStatusHint.Name = "lblScpStatusHint"
        Me.lblScpStatusHint.Size = New System.Drawing.Size(900, 32)
        Me.lblScpStatusHint.TabIndex = 11
        Me.lblScpStatusHint.Text = "Loading the callsign list..."
        '
        'btnScpUpdate
        '
        Me.btnScpUpdate.Location = New System.Drawing.Point(16, 334)
        Me.btnScpUpdate.Margin = New System.Windows.Forms.Padding(2)
        Me.btnScpUpdate.Name = "btnScpUpdate"
        Me.btnScpUpdate.Size = New System.Drawing.Size(118, 36)
        Me.btnScpUpdate.TabIndex = 12
        Me.btnScpUpdate.Text = "Update now"
        Me.ToolTipSettings.SetToolTip(Me.btnScpUpdate, "Download the current full database (SCP.DB) from supercheckpartial.com. It is onl" &
        "y used when it holds at least 60,000 callsigns. MASTER.SCP, the list trainers a" &
        "nd competitions draw calls from, comes with OpenShack updates.")
        '
        'chkScpAutoUpdate
        '
        Me.chkScpAutoUpdate.AutoSize = True
        Me.chkScpAutoUpdate.Location = New System.Drawing.Point(150, 343)
        Me.chkScpAutoUpdate.Margin = New System.Windows.Forms.Padding(0)
        Me.chkScpAutoUpdate.Name = "chkScpAutoUpdate"
        Me.chkScpAutoUpdate.Size = New System.Drawing.Size(230, 37)
        Me.chkScpAutoUpdate.TabIndex = 13
        Me.chkScpAutoUpdate.Text = "Update weekly at startup"
        Me.ToolTipSettings.SetToolTip(Me.chkScpAutoUpdate, "Once a week, download the current full database while the app starts.")
        '
        'PanelButtons
        '
        Me.PanelButtons.Controls.Add(Me.LblVersion)
        Me.PanelButtons.Controls.Add(Me.BtnApply)
        Me.PanelButtons.Controls.Add(Me.BtnCancel)
        Me.PanelButtons.Controls.Add(Me.BtnOk)
        Me.PanelButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelButtons.Location = New System.Drawing.Point(3, 704)
        Me.PanelButtons.Margin = New System.Windows.Forms.Padding(2)
        Me.PanelButtons.Name = "PanelButtons"
        Me.PanelButtons.Size = New System.Drawing.Size(1153, 44)
        Me.PanelButtons.TabIndex = 2
        '
        'LblVersion
        '
        Me.LblVersion.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LblVersion.BackColor = System.Drawing.SystemColors.Control
        Me.LblVersion.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.LblVersion.Font = New System.Drawing.Font("Segoe UI", 8.0!)
        Me.LblVersion.ForeColor = System.Drawing.Color.Gray
        Me.LblVersion.Location = New System.Drawing.Point(6, 14)
        Me.LblVersion.Name = "LblVersion"
        Me.LblVersion.ReadOnly = True
        Me.LblVersion.Size = New System.Drawing.Size(400, 15)
        Me.LblVersion.TabIndex = 7
        Me.LblVersion.TabStop = False
        '
        'BtnApply
        '
        Me.BtnApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnApply.Location = New System.Drawing.Point(1000, 2)
        Me.BtnApply.Margin = New System.Windows.Forms.Padding(2)
        Me.BtnApply.Name = "BtnApply"
        Me.BtnApply.Size = New System.Drawing.Size(67, 36)
        Me.BtnApply.TabIndex = 6
        Me.BtnApply.Text = "Apply"
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.Location = New System.Drawing.Point(854, 2)
        Me.BtnCancel.Margin = New System.Windows.Forms.Padding(2)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(77, 36)
        Me.BtnCancel.TabIndex = 5
        Me.BtnCancel.Text = "Cancel"
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.Location = New System.Drawing.Point(1081, 2)
        Me.BtnOk.Margin = New System.Windows.Forms.Padding(2)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(64, 36)
        Me.BtnOk.TabIndex = 4
        Me.BtnOk.Text = "OK"
        '
        'FormSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1164, 756)
        Me.Controls.Add(Me.PanelButtons)
        Me.Controls.Add(Me.tabMain)
        Me.Controls.Add(Me.tabSelector)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormSettings"
        Me.Padding = New System.Windows.Forms.Padding(3, 40, 8, 8)
        Me.ShowInTaskbar = False
        Me.Sizable = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Settings"
        Me.tabMain.ResumeLayout(False)
        Me.tabPageLicense.ResumeLayout(False)
        Me.TlpLicense.ResumeLayout(False)
        Me.TlpLicense.PerformLayout()
        Me.PnlCodeEntry.ResumeLayout(False)
        Me.PnlCodeEntry.PerformLayout()
        Me.tabPageCompetition.ResumeLayout(False)
        Me.tabPageCompetition.PerformLayout()
        Me.TlpOutput.ResumeLayout(False)
        Me.TlpOutput.PerformLayout()
        Me.FlpDisciplines.ResumeLayout(False)
        Me.FlpDisciplines.PerformLayout()
        Me.tabPageChatAI.ResumeLayout(False)
        Me.TableLayoutPanelChat.ResumeLayout(False)
        Me.TableLayoutPanelChat.PerformLayout()
        Me.PanelApiPrompt.ResumeLayout(False)
        Me.PanelApiPrompt.PerformLayout()
        Me.tabPageTheme.ResumeLayout(False)
        Me.cardThemeOptions.ResumeLayout(False)
        Me.cardThemeOptions.PerformLayout()
        Me.cardThemePreview.ResumeLayout(False)
        Me.cardThemePreview.PerformLayout()
        Me.pnlThemePreviewReadout.ResumeLayout(False)
        Me.tabPageAdvanced.ResumeLayout(False)
        Me.tabPageAdvanced.PerformLayout()
        Me.PanelButtons.ResumeLayout(False)
        Me.PanelButtons.PerformLayout()
        CType(Me.nudPileUpDuration, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPileUpSimultaneous, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPileUpRepetitions, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPileUpBaseWpm, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudCompMaxAttempts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
