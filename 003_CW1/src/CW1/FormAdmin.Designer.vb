Namespace CW1
Partial Public Class FormAdmin
    Inherits ClassRemoteControlV2FormBase

    Private Sub InitializeComponent()
        tabSelector = New ClassRemoteControlV2TabStrip()
        tabMain = New TabControl()
        tabPageGenerate = New TabPage()
        TlpGenerate = New TableLayoutPanel()
        tabPageCustomers = New TabPage()
        PnlCustomersBar = New Panel()
        BtnRefreshCustomers = New ClassRemoteControlV2RigButton()
        BtnNewCustomer = New ClassRemoteControlV2RigButton()
        BtnImportWoo = New ClassRemoteControlV2RigButton()
        TxtCustomerSearch = New TextBox()
        BtnSearchCustomers = New ClassRemoteControlV2RigButton()
        LblCustomersStatus = New Label()
        TxtWooUrl = New TextBox()
        TxtWooKey = New TextBox()
        TxtWooSecret = New TextBox()
        ScCustomers = New SplitContainer()
        DgvCustomers = New DataGridView()
        PnlCustomerEdit = New Panel()
        TlpCustomerEdit = New TableLayoutPanel()
        TxtCustCallsign = New TextBox()
        TxtCustFirstName = New TextBox()
        TxtCustLastName = New TextBox()
        TxtCustEmail = New TextBox()
        TxtCustPhone = New TextBox()
        TxtCustCompany = New TextBox()
        TxtCustAddress1 = New TextBox()
        TxtCustCity = New TextBox()
        TxtCustPostcode = New TextBox()
        TxtCustCountry = New TextBox()
        LblCustWooInfo = New Label()
        BtnSaveCustomer = New ClassRemoteControlV2RigButton()
        BtnDeleteCustomer = New ClassRemoteControlV2RigButton()
        LblCustomerEditStatus = New Label()
        PnlCustomerNotes = New Panel()
        LblCustomerNotesCaption = New Label()
        DgvCustomerNotes = New DataGridView()
        PnlCustomerNotesInput = New Panel()
        TxtNewCustomerNote = New TextBox()
        BtnAddCustomerNote = New ClassRemoteControlV2RigButton()
        BtnDelCustomerNote = New ClassRemoteControlV2RigButton()
        LblCustomerNotesStatus = New Label()
        tabPageSales = New TabPage()
        PnlSalesBar = New Panel()
        BtnRefreshSalesOrders = New ClassRemoteControlV2RigButton()
        TxtSalesMac = New TextBox()
        BtnSalesUseConnectedMac = New ClassRemoteControlV2RigButton()
        CboSalesLicenseType = New ComboBox()
        BtnSalesPrefillGenerate = New ClassRemoteControlV2RigButton()
        BtnSalesProvision = New ClassRemoteControlV2RigButton()
        BtnSalesMarkDone = New ClassRemoteControlV2RigButton()
        LblSalesStatus = New Label()
        ScSales = New SplitContainer()
        DgvSalesOrders = New DataGridView()
        DgvSalesItems = New DataGridView()
        ScHardwareOuter = New SplitContainer()
        PnlHardwareNotes = New Panel()
        LblHardwareNotesCaption = New Label()
        DgvHardwareNotes = New DataGridView()
        PnlHardwareNotesInput = New Panel()
        TxtNewHardwareNote = New TextBox()
        BtnAddHardwareNote = New ClassRemoteControlV2RigButton()
        BtnDelHardwareNote = New ClassRemoteControlV2RigButton()
        LblHardwareNotesStatus = New Label()
        ScCodesOuter = New SplitContainer()
        PnlCodesNotes = New Panel()
        LblCodesNotesCaption = New Label()
        DgvCodesNotes = New DataGridView()
        PnlCodesNotesInput = New Panel()
        TxtNewCodesNote = New TextBox()
        BtnAddCodesNote = New ClassRemoteControlV2RigButton()
        BtnDelCodesNote = New ClassRemoteControlV2RigButton()
        LblCodesNotesStatus = New Label()
        TxtHwSerial = New TextBox()
        TxtHwDescription = New TextBox()
        TxtHwCustomerSearch = New TextBox()
        BtnLinkCustomer = New ClassRemoteControlV2RigButton()
        BtnUnlinkCustomer = New ClassRemoteControlV2RigButton()
        LblHwCustomer = New Label()
        LblType = New Label()
        CboLicenseType = New ComboBox()
        LblCount = New Label()
        NudCount = New NumericUpDown()
        LblMac = New Label()
        TxtMacAddress = New TextBox()
        LblMacHint = New Label()
        LblNote = New Label()
        TxtNote = New TextBox()
        LblPurchaseId = New Label()
        TxtPurchaseId = New TextBox()
        LblValidDays = New Label()
        NudValidDays = New NumericUpDown()
        LblValidFrom = New Label()
        DtpValidFrom = New DateTimePicker()
        LblValidTo = New Label()
        DtpValidTo = New DateTimePicker()
        BtnGenerate = New ClassRemoteControlV2RigButton()
        LblGenerateStatus = New Label()
        TxtGeneratedCodes = New TextBox()
        tabPageCodes = New TabPage()
        ScCodes = New SplitContainer()
        DgvCodes = New DataGridView()
        DgvActivations = New DataGridView()
        PnlActivationsBar = New Panel()
        LblActivationsCaption = New TextBox()
        BtnDeactivateActivation = New ClassRemoteControlV2RigButton()
        LblActivationsStatus = New Label()
        PnlCodesBar = New Panel()
        BtnRefreshCodes = New ClassRemoteControlV2RigButton()
        BtnRevoke = New ClassRemoteControlV2RigButton()
        LblCodesStatus = New Label()
        TxtCodesNote = New TextBox()
        TxtCodesPurchaseId = New TextBox()
        BtnSaveCodesMeta = New ClassRemoteControlV2RigButton()
        TxtSearchMachineId = New TextBox()
        BtnSearchMachineId = New ClassRemoteControlV2RigButton()
        tabPageHardware = New TabPage()
        DgvHardware = New DataGridView()
        PnlHardwareBar = New Panel()
        BtnRefreshHardware = New ClassRemoteControlV2RigButton()
        BtnClearProvisioning = New ClassRemoteControlV2RigButton()
        BtnRemoveDevice = New ClassRemoteControlV2RigButton()
        LblHardwareStatus = New Label()
        TxtHardwareFilter = New TextBox()
        BtnClearHardwareFilter = New ClassRemoteControlV2RigButton()
        TxtHardwareNote = New TextBox()
        TxtHardwarePurchaseId = New TextBox()
        BtnSaveHardwareMeta = New ClassRemoteControlV2RigButton()
        tabPageNews = New TabPage()
        TlpNews = New TableLayoutPanel()
        PnlNewsList = New Panel()
        LstNews = New ListBox()
        LblNewsListTitle = New Label()
        PnlNewsListBtns = New Panel()
        BtnNewNews = New ClassRemoteControlV2RigButton()
        BtnDeleteNews = New ClassRemoteControlV2RigButton()
        TlpNewsEditor = New TableLayoutPanel()
        LblNewsTitleCap = New Label()
        TxtNewsTitle = New TextBox()
        LblNewsBodyCap = New Label()
        TxtNewsBody = New TextBox()
        LblNewsExpiresCap = New Label()
        DtpNewsExpires = New DateTimePicker()
        ChkNewsActive = New ClassRemoteControlV2CheckBox()
        BtnSaveNews = New ClassRemoteControlV2RigButton()
        LblSaveNewsStatus = New Label()
        tabPageVersion = New TabPage()
        TlpVersion = New TableLayoutPanel()
        LblAppVerCap = New Label()
        TxtAppVersion = New TextBox()
        BtnUseBuildVersion = New ClassRemoteControlV2RigButton()
        LblFwVerCap = New Label()
        TxtFirmwareVersion = New TextBox()
        LblDownloadCap = New Label()
        TxtDownloadUrl = New TextBox()
        LblFwUrlCap = New Label()
        TxtFirmwareUpdateUrl = New TextBox()
        LblReleaseNotesCap = New Label()
        TxtReleaseNotes = New TextBox()
        BtnSaveVersion = New ClassRemoteControlV2RigButton()
        LblVersionStatus = New Label()
        tabPageAudit = New TabPage()
        DgvAudit = New DataGridView()
        PnlAuditBar = New Panel()
        BtnRefreshAudit = New ClassRemoteControlV2RigButton()
        LblAuditStatus = New Label()
        tabPageWebScores = New TabPage()
        ScWebScores = New SplitContainer()
        DgvWebScores = New DataGridView()
        TxtWebScoreDetails = New TextBox()
        PnlWebScoresBar = New Panel()
        BtnRefreshWebScores = New ClassRemoteControlV2RigButton()
        BtnDeleteWebScore = New ClassRemoteControlV2RigButton()
        BtnRepublishWebScores = New ClassRemoteControlV2RigButton()
        TxtWebScoreFilter = New TextBox()
        BtnClearWebScoreFilter = New ClassRemoteControlV2RigButton()
        LblWebScoresStatus = New Label()
        tabMain.SuspendLayout()
        tabPageGenerate.SuspendLayout()
        TlpGenerate.SuspendLayout()
        CType(NudCount, ComponentModel.ISupportInitialize).BeginInit()
        CType(NudValidDays, ComponentModel.ISupportInitialize).BeginInit()
        tabPageCodes.SuspendLayout()
        CType(ScCodesOuter, ComponentModel.ISupportInitialize).BeginInit()
        ScCodesOuter.Panel1.SuspendLayout()
        ScCodesOuter.Panel2.SuspendLayout()
        ScCodesOuter.SuspendLayout()
        PnlCodesNotes.SuspendLayout()
        PnlCodesNotesInput.SuspendLayout()
        CType(DgvCodesNotes, ComponentModel.ISupportInitialize).BeginInit()
        CType(ScCodes, ComponentModel.ISupportInitialize).BeginInit()
        ScCodes.Panel1.SuspendLayout()
        ScCodes.Panel2.SuspendLayout()
        ScCodes.SuspendLayout()
        CType(DgvCodes, ComponentModel.ISupportInitialize).BeginInit()
        CType(DgvActivations, ComponentModel.ISupportInitialize).BeginInit()
        PnlActivationsBar.SuspendLayout()
        PnlCodesBar.SuspendLayout()
        tabPageHardware.SuspendLayout()
        CType(ScHardwareOuter, ComponentModel.ISupportInitialize).BeginInit()
        ScHardwareOuter.Panel1.SuspendLayout()
        ScHardwareOuter.Panel2.SuspendLayout()
        ScHardwareOuter.SuspendLayout()
        PnlHardwareNotes.SuspendLayout()
        PnlHardwareNotesInput.SuspendLayout()
        CType(DgvHardware, ComponentModel.ISupportInitialize).BeginInit()
        CType(DgvHardwareNotes, ComponentModel.ISupportInitialize).BeginInit()
        PnlHardwareBar.SuspendLayout()
        tabPageCustomers.SuspendLayout()
        PnlCustomersBar.SuspendLayout()
        CType(ScCustomers, ComponentModel.ISupportInitialize).BeginInit()
        ScCustomers.Panel1.SuspendLayout()
        ScCustomers.Panel2.SuspendLayout()
        ScCustomers.SuspendLayout()
        CType(DgvCustomers, ComponentModel.ISupportInitialize).BeginInit()
        PnlCustomerEdit.SuspendLayout()
        PnlCustomerNotes.SuspendLayout()
        PnlCustomerNotesInput.SuspendLayout()
        CType(DgvCustomerNotes, ComponentModel.ISupportInitialize).BeginInit()
        tabPageSales.SuspendLayout()
        PnlSalesBar.SuspendLayout()
        CType(ScSales, ComponentModel.ISupportInitialize).BeginInit()
        ScSales.Panel1.SuspendLayout()
        ScSales.Panel2.SuspendLayout()
        ScSales.SuspendLayout()
        CType(DgvSalesOrders, ComponentModel.ISupportInitialize).BeginInit()
        CType(DgvSalesItems, ComponentModel.ISupportInitialize).BeginInit()
        tabPageNews.SuspendLayout()
        TlpNews.SuspendLayout()
        PnlNewsList.SuspendLayout()
        PnlNewsListBtns.SuspendLayout()
        TlpNewsEditor.SuspendLayout()
        tabPageVersion.SuspendLayout()
        TlpVersion.SuspendLayout()
        tabPageAudit.SuspendLayout()
        CType(DgvAudit, ComponentModel.ISupportInitialize).BeginInit()
        PnlAuditBar.SuspendLayout()
        tabPageWebScores.SuspendLayout()
        CType(ScWebScores, ComponentModel.ISupportInitialize).BeginInit()
        ScWebScores.Panel1.SuspendLayout()
        ScWebScores.Panel2.SuspendLayout()
        ScWebScores.SuspendLayout()
        CType(DgvWebScores, ComponentModel.ISupportInitialize).BeginInit()
        PnlWebScoresBar.SuspendLayout()
        SuspendLayout()
        ' 
        ' tabSelector
        ' 
        tabSelector.BaseTabControl = tabMain
        tabSelector.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        tabSelector.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        tabSelector.Location = New Point(3, 46)
        tabSelector.Name = "tabSelector"
        tabSelector.Size = New Size(1254, 29)
        tabSelector.TabIndex = 0
        ' 
        ' tabMain
        ' 
        tabMain.Controls.Add(tabPageGenerate)
        tabMain.Controls.Add(tabPageCodes)
        tabMain.Controls.Add(tabPageHardware)
        tabMain.Controls.Add(tabPageCustomers)
        tabMain.Controls.Add(tabPageSales)
        tabMain.Controls.Add(tabPageWebScores)
        tabMain.Controls.Add(tabPageNews)
        tabMain.Controls.Add(tabPageVersion)
        tabMain.Controls.Add(tabPageAudit)
        tabMain.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        tabMain.Location = New Point(3, 80)
        tabMain.Multiline = True
        tabMain.Name = "tabMain"
        tabMain.SelectedIndex = 0
        tabMain.Size = New Size(1254, 605)
        tabMain.TabIndex = 1
        ' 
        ' tabPageGenerate
        ' 
        tabPageGenerate.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        tabPageGenerate.Controls.Add(TlpGenerate)
        tabPageGenerate.Location = New Point(4, 24)
        tabPageGenerate.Name = "tabPageGenerate"
        tabPageGenerate.Padding = New Padding(12, 16, 12, 12)
        tabPageGenerate.Size = New Size(1286, 608)
        tabPageGenerate.TabIndex = 0
        tabPageGenerate.Text = "Generate"
        ' 
        ' TlpGenerate
        ' 
        TlpGenerate.ColumnCount = 2
        TlpGenerate.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 160F))
        TlpGenerate.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TlpGenerate.Controls.Add(LblType, 0, 0)
        TlpGenerate.Controls.Add(CboLicenseType, 1, 0)
        TlpGenerate.Controls.Add(LblCount, 0, 1)
        TlpGenerate.Controls.Add(NudCount, 1, 1)
        TlpGenerate.Controls.Add(LblMac, 0, 2)
        TlpGenerate.Controls.Add(TxtMacAddress, 1, 2)
        TlpGenerate.Controls.Add(LblMacHint, 1, 3)
        TlpGenerate.Controls.Add(LblNote, 0, 4)
        TlpGenerate.Controls.Add(TxtNote, 1, 4)
        TlpGenerate.Controls.Add(LblPurchaseId, 0, 5)
        TlpGenerate.Controls.Add(TxtPurchaseId, 1, 5)
        TlpGenerate.Controls.Add(LblValidDays, 0, 6)
        TlpGenerate.Controls.Add(NudValidDays, 1, 6)
        TlpGenerate.Controls.Add(LblValidFrom, 0, 7)
        TlpGenerate.Controls.Add(DtpValidFrom, 1, 7)
        TlpGenerate.Controls.Add(LblValidTo, 0, 8)
        TlpGenerate.Controls.Add(DtpValidTo, 1, 8)
        TlpGenerate.Controls.Add(BtnGenerate, 1, 9)
        TlpGenerate.Controls.Add(LblGenerateStatus, 1, 10)
        TlpGenerate.Controls.Add(TxtGeneratedCodes, 0, 11)
        TlpGenerate.Dock = DockStyle.Fill
        TlpGenerate.Location = New Point(12, 16)
        TlpGenerate.Name = "TlpGenerate"
        TlpGenerate.RowCount = 12
        TlpGenerate.RowStyles.Add(New RowStyle(SizeType.Absolute, 44F))
        TlpGenerate.RowStyles.Add(New RowStyle(SizeType.Absolute, 44F))
        TlpGenerate.RowStyles.Add(New RowStyle(SizeType.Absolute, 44F))
        TlpGenerate.RowStyles.Add(New RowStyle(SizeType.Absolute, 28F))
        TlpGenerate.RowStyles.Add(New RowStyle(SizeType.Absolute, 44F))
        TlpGenerate.RowStyles.Add(New RowStyle(SizeType.Absolute, 44F))
        TlpGenerate.RowStyles.Add(New RowStyle(SizeType.Absolute, 44F))
        TlpGenerate.RowStyles.Add(New RowStyle(SizeType.Absolute, 44F))
        TlpGenerate.RowStyles.Add(New RowStyle(SizeType.Absolute, 44F))
        TlpGenerate.RowStyles.Add(New RowStyle(SizeType.Absolute, 46F))
        TlpGenerate.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        TlpGenerate.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TlpGenerate.Size = New Size(1262, 580)
        TlpGenerate.TabIndex = 0
        ' 
        ' LblType
        ' 
        LblType.Dock = DockStyle.Fill
        LblType.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblType.Location = New Point(2, 0)
        LblType.Margin = New Padding(2, 0, 2, 0)
        LblType.Name = "LblType"
        LblType.Size = New Size(156, 44)
        LblType.TabIndex = 0
        LblType.Text = "License Type"
        LblType.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' CboLicenseType
        ' 
        CboLicenseType.DropDownStyle = ComboBoxStyle.DropDownList
        CboLicenseType.Font = New Font("Segoe UI", 11F)
        CboLicenseType.Location = New Point(162, 2)
        CboLicenseType.Margin = New Padding(2)
        CboLicenseType.Name = "CboLicenseType"
        CboLicenseType.Size = New Size(200, 26)
        CboLicenseType.TabIndex = 1
        ' 
        ' LblCount
        ' 
        LblCount.Dock = DockStyle.Fill
        LblCount.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblCount.Location = New Point(2, 44)
        LblCount.Margin = New Padding(2, 0, 2, 0)
        LblCount.Name = "LblCount"
        LblCount.Size = New Size(156, 44)
        LblCount.TabIndex = 2
        LblCount.Text = "Quantity"
        LblCount.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' NudCount
        ' 
        NudCount.Font = New Font("Segoe UI", 11F)
        NudCount.Location = New Point(162, 46)
        NudCount.Margin = New Padding(2)
        NudCount.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        NudCount.Name = "NudCount"
        NudCount.Size = New Size(80, 25)
        NudCount.TabIndex = 3
        NudCount.Value = New Decimal(New Integer() {1, 0, 0, 0})
        ' 
        ' LblMac
        ' 
        LblMac.Dock = DockStyle.Fill
        LblMac.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblMac.Location = New Point(2, 88)
        LblMac.Margin = New Padding(2, 0, 2, 0)
        LblMac.Name = "LblMac"
        LblMac.Size = New Size(156, 44)
        LblMac.TabIndex = 4
        LblMac.Text = "MAC Address"
        LblMac.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' TxtMacAddress
        ' 
        TxtMacAddress.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        TxtMacAddress.Font = New Font("Consolas", 10F)
        TxtMacAddress.Location = New Point(162, 90)
        TxtMacAddress.Margin = New Padding(2)
        TxtMacAddress.Name = "TxtMacAddress"
        SetPlaceholderText(TxtMacAddress, "AA:BB:CC:DD:EE:FF  (optional — hardware provisioning)")
        TxtMacAddress.Size = New Size(898, 23)
        TxtMacAddress.TabIndex = 5
        ' 
        ' LblMacHint
        ' 
        LblMacHint.Dock = DockStyle.Fill
        LblMacHint.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblMacHint.ForeColor = Color.FromArgb(CByte(110), CByte(110), CByte(118))
        LblMacHint.Location = New Point(162, 132)
        LblMacHint.Margin = New Padding(2, 0, 2, 0)
        LblMacHint.Name = "LblMacHint"
        LblMacHint.Size = New Size(898, 28)
        LblMacHint.TabIndex = 6
        LblMacHint.Text = "If MAC is set the code is pre-assigned and activates silently on first hardware connect."
        ' 
        ' LblNote
        ' 
        LblNote.Dock = DockStyle.Fill
        LblNote.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblNote.Location = New Point(2, 160)
        LblNote.Margin = New Padding(2, 0, 2, 0)
        LblNote.Name = "LblNote"
        LblNote.Size = New Size(156, 44)
        LblNote.TabIndex = 10
        LblNote.Text = "Note"
        LblNote.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' TxtNote
        ' 
        TxtNote.Font = New Font("Segoe UI", 11F)
        TxtNote.Location = New Point(162, 162)
        TxtNote.Margin = New Padding(2)
        TxtNote.Name = "TxtNote"
        TxtNote.Size = New Size(400, 25)
        TxtNote.TabIndex = 11
        ' 
        ' LblPurchaseId
        ' 
        LblPurchaseId.Dock = DockStyle.Fill
        LblPurchaseId.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblPurchaseId.Location = New Point(2, 204)
        LblPurchaseId.Margin = New Padding(2, 0, 2, 0)
        LblPurchaseId.Name = "LblPurchaseId"
        LblPurchaseId.Size = New Size(156, 44)
        LblPurchaseId.TabIndex = 12
        LblPurchaseId.Text = "Purchase ID"
        LblPurchaseId.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' TxtPurchaseId
        ' 
        TxtPurchaseId.Font = New Font("Segoe UI", 11F)
        TxtPurchaseId.Location = New Point(162, 206)
        TxtPurchaseId.Margin = New Padding(2)
        TxtPurchaseId.Name = "TxtPurchaseId"
        TxtPurchaseId.Size = New Size(240, 25)
        TxtPurchaseId.TabIndex = 13
        ' 
        ' LblValidDays
        ' 
        LblValidDays.Dock = DockStyle.Fill
        LblValidDays.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblValidDays.Margin = New Padding(2, 0, 2, 0)
        LblValidDays.Name = "LblValidDays"
        LblValidDays.Size = New Size(156, 44)
        LblValidDays.TabIndex = 14
        LblValidDays.Text = "Valid days"
        LblValidDays.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' NudValidDays
        ' 
        NudValidDays.Font = New Font("Segoe UI", 11F)
        NudValidDays.Margin = New Padding(2)
        NudValidDays.Maximum = New Decimal(New Integer() {3650, 0, 0, 0})
        NudValidDays.Name = "NudValidDays"
        NudValidDays.Size = New Size(120, 25)
        NudValidDays.TabIndex = 15
        ' 
        ' LblValidFrom
        ' 
        LblValidFrom.Dock = DockStyle.Fill
        LblValidFrom.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblValidFrom.Margin = New Padding(2, 0, 2, 0)
        LblValidFrom.Name = "LblValidFrom"
        LblValidFrom.Size = New Size(156, 44)
        LblValidFrom.TabIndex = 16
        LblValidFrom.Text = "Valid from (optional)"
        LblValidFrom.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' DtpValidFrom
        ' 
        DtpValidFrom.Checked = False
        DtpValidFrom.Font = New Font("Segoe UI", 11F)
        DtpValidFrom.Format = DateTimePickerFormat.[Short]
        DtpValidFrom.Margin = New Padding(2)
        DtpValidFrom.Name = "DtpValidFrom"
        DtpValidFrom.ShowCheckBox = True
        DtpValidFrom.Size = New Size(160, 25)
        DtpValidFrom.TabIndex = 17
        ' 
        ' LblValidTo
        ' 
        LblValidTo.Dock = DockStyle.Fill
        LblValidTo.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblValidTo.Margin = New Padding(2, 0, 2, 0)
        LblValidTo.Name = "LblValidTo"
        LblValidTo.Size = New Size(156, 44)
        LblValidTo.TabIndex = 18
        LblValidTo.Text = "Valid to (optional)"
        LblValidTo.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' DtpValidTo
        ' 
        DtpValidTo.Checked = False
        DtpValidTo.Font = New Font("Segoe UI", 11F)
        DtpValidTo.Format = DateTimePickerFormat.[Short]
        DtpValidTo.Margin = New Padding(2)
        DtpValidTo.Name = "DtpValidTo"
        DtpValidTo.ShowCheckBox = True
        DtpValidTo.Size = New Size(160, 25)
        DtpValidTo.TabIndex = 19
        ' 
        ' BtnGenerate
        ' 
        BtnGenerate.Location = New Point(162, 162)
        BtnGenerate.Margin = New Padding(2)
        BtnGenerate.Name = "BtnGenerate"
        BtnGenerate.Size = New Size(146, 36)
        BtnGenerate.TabIndex = 7
        BtnGenerate.Caption = "Generate Codes"
        ' 
        ' LblGenerateStatus
        ' 
        LblGenerateStatus.Dock = DockStyle.Fill
        LblGenerateStatus.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblGenerateStatus.Location = New Point(162, 206)
        LblGenerateStatus.Margin = New Padding(2, 0, 2, 0)
        LblGenerateStatus.Name = "LblGenerateStatus"
        LblGenerateStatus.Size = New Size(898, 30)
        LblGenerateStatus.TabIndex = 8
        ' 
        ' TxtGeneratedCodes
        ' 
        TlpGenerate.SetColumnSpan(TxtGeneratedCodes, 2)
        TxtGeneratedCodes.Dock = DockStyle.Fill
        TxtGeneratedCodes.Font = New Font("Consolas", 10F)
        TxtGeneratedCodes.Location = New Point(2, 238)
        TxtGeneratedCodes.Margin = New Padding(2)
        TxtGeneratedCodes.Multiline = True
        TxtGeneratedCodes.Name = "TxtGeneratedCodes"
        TxtGeneratedCodes.ReadOnly = True
        TxtGeneratedCodes.ScrollBars = ScrollBars.Vertical
        TxtGeneratedCodes.Size = New Size(1258, 340)
        TxtGeneratedCodes.TabIndex = 9
        TxtGeneratedCodes.TabStop = False
        ' 
        ' tabPageCodes
        ' 
        tabPageCodes.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        tabPageCodes.Controls.Add(ScCodesOuter)
        tabPageCodes.Controls.Add(PnlCodesBar)
        tabPageCodes.Location = New Point(4, 24)
        tabPageCodes.Name = "tabPageCodes"
        tabPageCodes.Padding = New Padding(8)
        tabPageCodes.Size = New Size(1286, 608)
        tabPageCodes.TabIndex = 1
        tabPageCodes.Text = "Codes"
        ' 
        ' ScCodesOuter
        ' 
        ScCodesOuter.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ScCodesOuter.Location = New Point(8, 139)
        ScCodesOuter.Name = "ScCodesOuter"
        ScCodesOuter.Orientation = Orientation.Vertical
        ' 
        ' ScCodesOuter.Panel1
        ' 
        ScCodesOuter.Panel1.Controls.Add(ScCodes)
        ' 
        ' ScCodesOuter.Panel2
        ' 
        ScCodesOuter.Panel2.Controls.Add(PnlCodesNotes)
        ScCodesOuter.Size = New Size(1270, 461)
        ScCodesOuter.SplitterDistance = 790
        ScCodesOuter.Panel1MinSize = 300
        ScCodesOuter.Panel2MinSize = 220
        ScCodesOuter.TabIndex = 3
        ' 
        ' PnlCodesNotes
        ' 
        PnlCodesNotes.Controls.Add(DgvCodesNotes)
        PnlCodesNotes.Controls.Add(PnlCodesNotesInput)
        PnlCodesNotes.Controls.Add(LblCodesNotesStatus)
        PnlCodesNotes.Controls.Add(LblCodesNotesCaption)
        PnlCodesNotes.Dock = DockStyle.Fill
        PnlCodesNotes.Name = "PnlCodesNotes"
        PnlCodesNotes.TabIndex = 0
        ' 
        ' LblCodesNotesCaption
        ' 
        LblCodesNotesCaption.Dock = DockStyle.Top
        LblCodesNotesCaption.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblCodesNotesCaption.Name = "LblCodesNotesCaption"
        LblCodesNotesCaption.Size = New Size(276, 26)
        LblCodesNotesCaption.TabIndex = 0
        LblCodesNotesCaption.Text = "Notes"
        ' 
        ' DgvCodesNotes
        ' 
        DgvCodesNotes.AllowUserToAddRows = False
        DgvCodesNotes.AllowUserToDeleteRows = False
        DgvCodesNotes.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DgvCodesNotes.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvCodesNotes.Dock = DockStyle.Fill
        DgvCodesNotes.Font = New Font("Segoe UI", 9F)
        DgvCodesNotes.MultiSelect = False
        DgvCodesNotes.Name = "DgvCodesNotes"
        DgvCodesNotes.ReadOnly = True
        DgvCodesNotes.RowHeadersVisible = False
        DgvCodesNotes.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DgvCodesNotes.TabIndex = 1
        ' 
        ' PnlCodesNotesInput
        ' 
        PnlCodesNotesInput.Controls.Add(TxtNewCodesNote)
        PnlCodesNotesInput.Controls.Add(BtnAddCodesNote)
        PnlCodesNotesInput.Controls.Add(BtnDelCodesNote)
        PnlCodesNotesInput.Dock = DockStyle.Bottom
        PnlCodesNotesInput.Name = "PnlCodesNotesInput"
        PnlCodesNotesInput.Size = New Size(276, 44)
        PnlCodesNotesInput.TabIndex = 2
        ' 
        ' TxtNewCodesNote
        ' 
        TxtNewCodesNote.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        TxtNewCodesNote.Font = New Font("Segoe UI", 9F)
        TxtNewCodesNote.Location = New Point(0, 8)
        TxtNewCodesNote.Name = "TxtNewCodesNote"
        SetPlaceholderText(TxtNewCodesNote, "New note…")
        TxtNewCodesNote.Size = New Size(240, 23)
        TxtNewCodesNote.TabIndex = 0
        ' 
        ' BtnAddCodesNote
        ' 
        BtnAddCodesNote.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        BtnAddCodesNote.Location = New Point(248, 4)
        BtnAddCodesNote.Name = "BtnAddCodesNote"
        BtnAddCodesNote.Size = New Size(52, 32)
        BtnAddCodesNote.TabIndex = 1
        BtnAddCodesNote.Caption = "Add"
        ' 
        ' BtnDelCodesNote
        ' 
        BtnDelCodesNote.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        BtnDelCodesNote.Location = New Point(306, 4)
        BtnDelCodesNote.Name = "BtnDelCodesNote"
        BtnDelCodesNote.Size = New Size(67, 32)
        BtnDelCodesNote.TabIndex = 2
        BtnDelCodesNote.Caption = "Delete"
        ' 
        ' LblCodesNotesStatus
        ' 
        LblCodesNotesStatus.Dock = DockStyle.Bottom
        LblCodesNotesStatus.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblCodesNotesStatus.Name = "LblCodesNotesStatus"
        LblCodesNotesStatus.Size = New Size(276, 18)
        LblCodesNotesStatus.TabIndex = 3
        ' 
        ' ScCodes
        ' 
        ScCodes.Dock = DockStyle.Fill
        ScCodes.Name = "ScCodes"
        ScCodes.Orientation = Orientation.Horizontal
        ' 
        ' ScCodes.Panel1
        ' 
        ScCodes.Panel1.Controls.Add(DgvCodes)
        ' 
        ' ScCodes.Panel2
        ' 
        ScCodes.Panel2.Controls.Add(DgvActivations)
        ScCodes.Panel2.Controls.Add(PnlActivationsBar)
        ScCodes.SplitterDistance = 285
        ScCodes.Panel1MinSize = 80
        ScCodes.Panel2MinSize = 80
        ScCodes.TabIndex = 0
        ' 
        ' DgvCodes
        ' 
        DgvCodes.AllowUserToAddRows = False
        DgvCodes.AllowUserToDeleteRows = False
        DgvCodes.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DgvCodes.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvCodes.Dock = DockStyle.Fill
        DgvCodes.Font = New Font("Consolas", 9F)
        DgvCodes.Location = New Point(0, 0)
        DgvCodes.MultiSelect = False
        DgvCodes.Name = "DgvCodes"
        DgvCodes.ReadOnly = True
        DgvCodes.RowHeadersVisible = False
        DgvCodes.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DgvCodes.Size = New Size(1270, 285)
        DgvCodes.TabIndex = 0
        ' 
        ' DgvActivations
        ' 
        DgvActivations.AllowUserToAddRows = False
        DgvActivations.AllowUserToDeleteRows = False
        DgvActivations.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        DgvActivations.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DgvActivations.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvActivations.Font = New Font("Consolas", 9F)
        DgvActivations.Location = New Point(0, 48)
        DgvActivations.MultiSelect = False
        DgvActivations.Name = "DgvActivations"
        DgvActivations.ReadOnly = True
        DgvActivations.RowHeadersVisible = False
        DgvActivations.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DgvActivations.Size = New Size(1270, 164)
        DgvActivations.TabIndex = 1
        ' 
        ' PnlActivationsBar
        ' 
        PnlActivationsBar.Controls.Add(LblActivationsCaption)
        PnlActivationsBar.Controls.Add(BtnDeactivateActivation)
        PnlActivationsBar.Controls.Add(LblActivationsStatus)
        PnlActivationsBar.Dock = DockStyle.Top
        PnlActivationsBar.Location = New Point(0, 0)
        PnlActivationsBar.Name = "PnlActivationsBar"
        PnlActivationsBar.Size = New Size(1270, 44)
        PnlActivationsBar.TabIndex = 0
        ' 
        ' LblActivationsCaption
        ' 
        LblActivationsCaption.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        LblActivationsCaption.ForeColor = Color.FromArgb(CByte(170), CByte(170), CByte(175))
        LblActivationsCaption.BorderStyle = BorderStyle.None
        LblActivationsCaption.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblActivationsCaption.Location = New Point(3, 10)
        LblActivationsCaption.Name = "LblActivationsCaption"
        LblActivationsCaption.ReadOnly = True
        LblActivationsCaption.Size = New Size(400, 17)
        LblActivationsCaption.TabIndex = 0
        LblActivationsCaption.TabStop = False
        LblActivationsCaption.Text = "Activations — select a code above"
        ' 
        ' BtnDeactivateActivation
        ' 
        BtnDeactivateActivation.Location = New Point(418, 2)
        BtnDeactivateActivation.Margin = New Padding(4, 6, 4, 6)
        BtnDeactivateActivation.Name = "BtnDeactivateActivation"
        BtnDeactivateActivation.Size = New Size(183, 36)
        BtnDeactivateActivation.TabIndex = 1
        BtnDeactivateActivation.Caption = "Deactivate"
        ' 
        ' LblActivationsStatus
        ' 
        LblActivationsStatus.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        LblActivationsStatus.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblActivationsStatus.Location = New Point(608, 10)
        LblActivationsStatus.Name = "LblActivationsStatus"
        LblActivationsStatus.Size = New Size(430, 24)
        LblActivationsStatus.TabIndex = 2
        ' 
        ' PnlCodesBar
        ' 
        PnlCodesBar.Controls.Add(BtnRefreshCodes)
        PnlCodesBar.Controls.Add(BtnRevoke)
        PnlCodesBar.Controls.Add(LblCodesStatus)
        PnlCodesBar.Controls.Add(TxtCodesNote)
        PnlCodesBar.Controls.Add(TxtCodesPurchaseId)
        PnlCodesBar.Controls.Add(BtnSaveCodesMeta)
        PnlCodesBar.Controls.Add(TxtSearchMachineId)
        PnlCodesBar.Controls.Add(BtnSearchMachineId)
        PnlCodesBar.Dock = DockStyle.Top
        PnlCodesBar.Location = New Point(8, 8)
        PnlCodesBar.Name = "PnlCodesBar"
        PnlCodesBar.Size = New Size(1270, 125)
        PnlCodesBar.TabIndex = 0
        ' 
        ' BtnRefreshCodes
        ' 
        BtnRefreshCodes.Location = New Point(0, 4)
        BtnRefreshCodes.Margin = New Padding(4, 6, 4, 6)
        BtnRefreshCodes.Name = "BtnRefreshCodes"
        BtnRefreshCodes.Size = New Size(84, 36)
        BtnRefreshCodes.TabIndex = 0
        BtnRefreshCodes.Caption = "Refresh"
        ' 
        ' BtnRevoke
        ' 
        BtnRevoke.Location = New Point(100, 4)
        BtnRevoke.Margin = New Padding(4, 6, 4, 6)
        BtnRevoke.Name = "BtnRevoke"
        BtnRevoke.Size = New Size(151, 36)
        BtnRevoke.TabIndex = 1
        BtnRevoke.Caption = "Revoke"
        ' 
        ' LblCodesStatus
        ' 
        LblCodesStatus.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        LblCodesStatus.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblCodesStatus.Location = New Point(262, 10)
        LblCodesStatus.Name = "LblCodesStatus"
        LblCodesStatus.Size = New Size(700, 24)
        LblCodesStatus.TabIndex = 2
        ' 
        ' TxtCodesNote
        ' 
        TxtCodesNote.Font = New Font("Segoe UI", 10F)
        TxtCodesNote.Location = New Point(3, 51)
        TxtCodesNote.Name = "TxtCodesNote"
        SetPlaceholderText(TxtCodesNote, "Note")
        TxtCodesNote.Size = New Size(380, 24)
        TxtCodesNote.TabIndex = 3
        ' 
        ' TxtCodesPurchaseId
        ' 
        TxtCodesPurchaseId.Font = New Font("Segoe UI", 10F)
        TxtCodesPurchaseId.Location = New Point(386, 50)
        TxtCodesPurchaseId.Name = "TxtCodesPurchaseId"
        SetPlaceholderText(TxtCodesPurchaseId, "Purchase ID")
        TxtCodesPurchaseId.Size = New Size(200, 24)
        TxtCodesPurchaseId.TabIndex = 4
        ' 
        ' BtnSaveCodesMeta
        ' 
        BtnSaveCodesMeta.Location = New Point(590, 46)
        BtnSaveCodesMeta.Margin = New Padding(4, 6, 4, 6)
        BtnSaveCodesMeta.Name = "BtnSaveCodesMeta"
        BtnSaveCodesMeta.Size = New Size(99, 36)
        BtnSaveCodesMeta.TabIndex = 5
        BtnSaveCodesMeta.Caption = "Save Note"
        ' 
        ' TxtSearchMachineId
        ' 
        TxtSearchMachineId.Font = New Font("Segoe UI", 10F)
        TxtSearchMachineId.Location = New Point(3, 84)
        TxtSearchMachineId.Name = "TxtSearchMachineId"
        SetPlaceholderText(TxtSearchMachineId, "Find by machine ID…")
        TxtSearchMachineId.Size = New Size(380, 24)
        TxtSearchMachineId.TabIndex = 6
        ' 
        ' BtnSearchMachineId
        ' 
        BtnSearchMachineId.Location = New Point(386, 84)
        BtnSearchMachineId.Margin = New Padding(4, 6, 4, 6)
        BtnSearchMachineId.Name = "BtnSearchMachineId"
        BtnSearchMachineId.Size = New Size(64, 36)
        BtnSearchMachineId.TabIndex = 7
        BtnSearchMachineId.Caption = "Find"
        ' 
        ' tabPageHardware
        ' 
        tabPageHardware.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        tabPageHardware.Controls.Add(ScHardwareOuter)
        tabPageHardware.Controls.Add(PnlHardwareBar)
        tabPageHardware.Location = New Point(4, 24)
        tabPageHardware.Name = "tabPageHardware"
        tabPageHardware.Padding = New Padding(8)
        tabPageHardware.Size = New Size(1286, 608)
        tabPageHardware.TabIndex = 2
        tabPageHardware.Text = "Hardware"
        ' 
        ' ScHardwareOuter
        ' 
        ScHardwareOuter.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ScHardwareOuter.Location = New Point(8, 152)
        ScHardwareOuter.Name = "ScHardwareOuter"
        ScHardwareOuter.Orientation = Orientation.Vertical
        ' 
        ' ScHardwareOuter.Panel1
        ' 
        ScHardwareOuter.Panel1.Controls.Add(DgvHardware)
        ' 
        ' ScHardwareOuter.Panel2
        ' 
        ScHardwareOuter.Panel2.Controls.Add(PnlHardwareNotes)
        ScHardwareOuter.Size = New Size(1270, 448)
        ScHardwareOuter.SplitterDistance = 780
        ScHardwareOuter.Panel1MinSize = 300
        ScHardwareOuter.Panel2MinSize = 220
        ScHardwareOuter.TabIndex = 1
        ' 
        ' DgvHardware
        ' 
        DgvHardware.AllowUserToAddRows = False
        DgvHardware.AllowUserToDeleteRows = False
        DgvHardware.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        DgvHardware.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvHardware.Dock = DockStyle.Fill
        DgvHardware.Font = New Font("Consolas", 9F)
        DgvHardware.MultiSelect = False
        DgvHardware.Name = "DgvHardware"
        DgvHardware.ReadOnly = True
        DgvHardware.RowHeadersVisible = False
        DgvHardware.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DgvHardware.TabIndex = 0
        ' 
        ' PnlHardwareNotes
        ' 
        PnlHardwareNotes.Controls.Add(DgvHardwareNotes)
        PnlHardwareNotes.Controls.Add(PnlHardwareNotesInput)
        PnlHardwareNotes.Controls.Add(LblHardwareNotesStatus)
        PnlHardwareNotes.Controls.Add(LblHardwareNotesCaption)
        PnlHardwareNotes.Dock = DockStyle.Fill
        PnlHardwareNotes.Name = "PnlHardwareNotes"
        PnlHardwareNotes.TabIndex = 0
        ' 
        ' LblHardwareNotesCaption
        ' 
        LblHardwareNotesCaption.Dock = DockStyle.Top
        LblHardwareNotesCaption.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblHardwareNotesCaption.Name = "LblHardwareNotesCaption"
        LblHardwareNotesCaption.Size = New Size(286, 26)
        LblHardwareNotesCaption.TabIndex = 0
        LblHardwareNotesCaption.Text = "Notes"
        ' 
        ' DgvHardwareNotes
        ' 
        DgvHardwareNotes.AllowUserToAddRows = False
        DgvHardwareNotes.AllowUserToDeleteRows = False
        DgvHardwareNotes.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DgvHardwareNotes.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvHardwareNotes.Dock = DockStyle.Fill
        DgvHardwareNotes.Font = New Font("Segoe UI", 9F)
        DgvHardwareNotes.MultiSelect = False
        DgvHardwareNotes.Name = "DgvHardwareNotes"
        DgvHardwareNotes.ReadOnly = True
        DgvHardwareNotes.RowHeadersVisible = False
        DgvHardwareNotes.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DgvHardwareNotes.TabIndex = 1
        ' 
        ' PnlHardwareNotesInput
        ' 
        PnlHardwareNotesInput.Controls.Add(TxtNewHardwareNote)
        PnlHardwareNotesInput.Controls.Add(BtnAddHardwareNote)
        PnlHardwareNotesInput.Controls.Add(BtnDelHardwareNote)
        PnlHardwareNotesInput.Dock = DockStyle.Bottom
        PnlHardwareNotesInput.Name = "PnlHardwareNotesInput"
        PnlHardwareNotesInput.Size = New Size(286, 44)
        PnlHardwareNotesInput.TabIndex = 2
        ' 
        ' TxtNewHardwareNote
        ' 
        TxtNewHardwareNote.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        TxtNewHardwareNote.Font = New Font("Segoe UI", 9F)
        TxtNewHardwareNote.Location = New Point(0, 8)
        TxtNewHardwareNote.Name = "TxtNewHardwareNote"
        SetPlaceholderText(TxtNewHardwareNote, "New note…")
        TxtNewHardwareNote.Size = New Size(240, 23)
        TxtNewHardwareNote.TabIndex = 0
        ' 
        ' BtnAddHardwareNote
        ' 
        BtnAddHardwareNote.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        BtnAddHardwareNote.Location = New Point(248, 4)
        BtnAddHardwareNote.Name = "BtnAddHardwareNote"
        BtnAddHardwareNote.Size = New Size(52, 32)
        BtnAddHardwareNote.TabIndex = 1
        BtnAddHardwareNote.Caption = "Add"
        ' 
        ' BtnDelHardwareNote
        ' 
        BtnDelHardwareNote.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        BtnDelHardwareNote.Location = New Point(306, 4)
        BtnDelHardwareNote.Name = "BtnDelHardwareNote"
        BtnDelHardwareNote.Size = New Size(67, 32)
        BtnDelHardwareNote.TabIndex = 2
        BtnDelHardwareNote.Caption = "Delete"
        ' 
        ' LblHardwareNotesStatus
        ' 
        LblHardwareNotesStatus.Dock = DockStyle.Bottom
        LblHardwareNotesStatus.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblHardwareNotesStatus.Name = "LblHardwareNotesStatus"
        LblHardwareNotesStatus.Size = New Size(286, 18)
        LblHardwareNotesStatus.TabIndex = 3
        ' 
        ' PnlHardwareBar
        ' 
        PnlHardwareBar.Controls.Add(BtnRefreshHardware)
        PnlHardwareBar.Controls.Add(BtnClearProvisioning)
        PnlHardwareBar.Controls.Add(BtnRemoveDevice)
        PnlHardwareBar.Controls.Add(LblHardwareStatus)
        PnlHardwareBar.Controls.Add(TxtHardwareFilter)
        PnlHardwareBar.Controls.Add(BtnClearHardwareFilter)
        PnlHardwareBar.Controls.Add(TxtHardwareNote)
        PnlHardwareBar.Controls.Add(TxtHardwarePurchaseId)
        PnlHardwareBar.Controls.Add(BtnSaveHardwareMeta)
        PnlHardwareBar.Controls.Add(TxtHwSerial)
        PnlHardwareBar.Controls.Add(TxtHwDescription)
        PnlHardwareBar.Controls.Add(TxtHwCustomerSearch)
        PnlHardwareBar.Controls.Add(BtnLinkCustomer)
        PnlHardwareBar.Controls.Add(BtnUnlinkCustomer)
        PnlHardwareBar.Controls.Add(LblHwCustomer)
        PnlHardwareBar.Dock = DockStyle.Top
        PnlHardwareBar.Location = New Point(8, 8)
        PnlHardwareBar.Name = "PnlHardwareBar"
        PnlHardwareBar.Size = New Size(1270, 136)
        PnlHardwareBar.TabIndex = 0
        ' 
        ' BtnRefreshHardware
        ' 
        BtnRefreshHardware.Location = New Point(0, 4)
        BtnRefreshHardware.Margin = New Padding(4, 6, 4, 6)
        BtnRefreshHardware.Name = "BtnRefreshHardware"
        BtnRefreshHardware.Size = New Size(84, 36)
        BtnRefreshHardware.TabIndex = 0
        BtnRefreshHardware.Caption = "Refresh"
        ' 
        ' BtnClearProvisioning
        ' 
        BtnClearProvisioning.Location = New Point(100, 4)
        BtnClearProvisioning.Margin = New Padding(4, 6, 4, 6)
        BtnClearProvisioning.Name = "BtnClearProvisioning"
        BtnClearProvisioning.Size = New Size(171, 36)
        BtnClearProvisioning.TabIndex = 1
        BtnClearProvisioning.Caption = "Clear Provisioning"
        ' 
        ' BtnRemoveDevice
        ' 
        BtnRemoveDevice.Location = New Point(276, 4)
        BtnRemoveDevice.Margin = New Padding(4, 6, 4, 6)
        BtnRemoveDevice.Name = "BtnRemoveDevice"
        BtnRemoveDevice.Size = New Size(133, 36)
        BtnRemoveDevice.TabIndex = 2
        BtnRemoveDevice.Caption = "Remove Device"
        ' 
        ' LblHardwareStatus
        ' 
        LblHardwareStatus.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        LblHardwareStatus.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblHardwareStatus.Location = New Point(424, 10)
        LblHardwareStatus.Name = "LblHardwareStatus"
        LblHardwareStatus.Size = New Size(350, 24)
        LblHardwareStatus.TabIndex = 3
        ' 
        ' TxtHardwareFilter
        ' 
        TxtHardwareFilter.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        TxtHardwareFilter.Font = New Font("Segoe UI", 10F)
        TxtHardwareFilter.Location = New Point(782, 8)
        TxtHardwareFilter.Name = "TxtHardwareFilter"
        SetPlaceholderText(TxtHardwareFilter, "Filter by customer, description, serial, MAC…")
        TxtHardwareFilter.Size = New Size(240, 23)
        TxtHardwareFilter.TabIndex = 13
        ' 
        ' BtnClearHardwareFilter
        ' 
        BtnClearHardwareFilter.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        BtnClearHardwareFilter.Location = New Point(1130, 4)
        BtnClearHardwareFilter.Name = "BtnClearHardwareFilter"
        BtnClearHardwareFilter.Size = New Size(100, 32)
        BtnClearHardwareFilter.TabIndex = 14
        BtnClearHardwareFilter.Caption = "Clear Filter"
        ' 
        ' TxtHardwareNote
        ' 
        TxtHardwareNote.Font = New Font("Segoe UI", 10F)
        TxtHardwareNote.Location = New Point(0, 50)
        TxtHardwareNote.Name = "TxtHardwareNote"
        SetPlaceholderText(TxtHardwareNote, "Note")
        TxtHardwareNote.Size = New Size(200, 24)
        TxtHardwareNote.TabIndex = 4
        ' 
        ' TxtHardwarePurchaseId
        ' 
        TxtHardwarePurchaseId.Font = New Font("Segoe UI", 10F)
        TxtHardwarePurchaseId.Location = New Point(208, 50)
        TxtHardwarePurchaseId.Name = "TxtHardwarePurchaseId"
        SetPlaceholderText(TxtHardwarePurchaseId, "Purchase ID")
        TxtHardwarePurchaseId.Size = New Size(150, 24)
        TxtHardwarePurchaseId.TabIndex = 5
        ' 
        ' TxtHwSerial
        ' 
        TxtHwSerial.Font = New Font("Segoe UI", 10F)
        TxtHwSerial.Location = New Point(366, 50)
        TxtHwSerial.Name = "TxtHwSerial"
        SetPlaceholderText(TxtHwSerial, "Serial #")
        TxtHwSerial.Size = New Size(140, 24)
        TxtHwSerial.TabIndex = 6
        ' 
        ' TxtHwDescription
        ' 
        TxtHwDescription.Font = New Font("Segoe UI", 10F)
        TxtHwDescription.Location = New Point(514, 50)
        TxtHwDescription.Name = "TxtHwDescription"
        SetPlaceholderText(TxtHwDescription, "Description")
        TxtHwDescription.Size = New Size(200, 24)
        TxtHwDescription.TabIndex = 7
        ' 
        ' BtnSaveHardwareMeta
        ' 
        BtnSaveHardwareMeta.Location = New Point(722, 46)
        BtnSaveHardwareMeta.Margin = New Padding(4, 6, 4, 6)
        BtnSaveHardwareMeta.Name = "BtnSaveHardwareMeta"
        BtnSaveHardwareMeta.Size = New Size(84, 36)
        BtnSaveHardwareMeta.TabIndex = 8
        BtnSaveHardwareMeta.Caption = "Save"
        ' 
        ' TxtHwCustomerSearch
        ' 
        TxtHwCustomerSearch.Font = New Font("Segoe UI", 10F)
        TxtHwCustomerSearch.Location = New Point(0, 92)
        TxtHwCustomerSearch.Name = "TxtHwCustomerSearch"
        SetPlaceholderText(TxtHwCustomerSearch, "Customer callsign or email…")
        TxtHwCustomerSearch.Size = New Size(280, 24)
        TxtHwCustomerSearch.TabIndex = 9
        ' 
        ' BtnLinkCustomer
        ' 
        BtnLinkCustomer.Location = New Point(290, 88)
        BtnLinkCustomer.Name = "BtnLinkCustomer"
        BtnLinkCustomer.Size = New Size(64, 32)
        BtnLinkCustomer.TabIndex = 10
        BtnLinkCustomer.Caption = "Link"
        ' 
        ' BtnUnlinkCustomer
        ' 
        BtnUnlinkCustomer.Location = New Point(362, 88)
        BtnUnlinkCustomer.Name = "BtnUnlinkCustomer"
        BtnUnlinkCustomer.Size = New Size(73, 32)
        BtnUnlinkCustomer.TabIndex = 11
        BtnUnlinkCustomer.Caption = "Unlink"
        ' 
        ' LblHwCustomer
        ' 
        LblHwCustomer.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblHwCustomer.Location = New Point(444, 96)
        LblHwCustomer.Name = "LblHwCustomer"
        LblHwCustomer.Size = New Size(580, 22)
        LblHwCustomer.TabIndex = 12
        LblHwCustomer.Text = "No customer linked"
        ' 
        ' tabPageCustomers
        ' 
        tabPageCustomers.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        tabPageCustomers.Controls.Add(ScCustomers)
        tabPageCustomers.Controls.Add(PnlCustomersBar)
        tabPageCustomers.Location = New Point(4, 24)
        tabPageCustomers.Name = "tabPageCustomers"
        tabPageCustomers.Padding = New Padding(8)
        tabPageCustomers.Size = New Size(1286, 608)
        tabPageCustomers.TabIndex = 7
        tabPageCustomers.Text = "Customers"
        ' 
        ' PnlCustomersBar
        ' 
        PnlCustomersBar.Controls.Add(BtnRefreshCustomers)
        PnlCustomersBar.Controls.Add(BtnNewCustomer)
        PnlCustomersBar.Controls.Add(BtnImportWoo)
        PnlCustomersBar.Controls.Add(TxtCustomerSearch)
        PnlCustomersBar.Controls.Add(BtnSearchCustomers)
        PnlCustomersBar.Controls.Add(LblCustomersStatus)
        PnlCustomersBar.Controls.Add(TxtWooUrl)
        PnlCustomersBar.Controls.Add(TxtWooKey)
        PnlCustomersBar.Controls.Add(TxtWooSecret)
        PnlCustomersBar.Dock = DockStyle.Top
        PnlCustomersBar.Location = New Point(8, 8)
        PnlCustomersBar.Name = "PnlCustomersBar"
        PnlCustomersBar.Size = New Size(1270, 76)
        PnlCustomersBar.TabIndex = 0
        ' 
        ' BtnRefreshCustomers
        ' 
        BtnRefreshCustomers.Location = New Point(0, 4)
        BtnRefreshCustomers.Margin = New Padding(4, 6, 4, 6)
        BtnRefreshCustomers.Name = "BtnRefreshCustomers"
        BtnRefreshCustomers.Size = New Size(84, 36)
        BtnRefreshCustomers.TabIndex = 0
        BtnRefreshCustomers.Caption = "Refresh"
        ' 
        ' BtnNewCustomer
        ' 
        BtnNewCustomer.Location = New Point(100, 4)
        BtnNewCustomer.Margin = New Padding(4, 6, 4, 6)
        BtnNewCustomer.Name = "BtnNewCustomer"
        BtnNewCustomer.Size = New Size(76, 36)
        BtnNewCustomer.TabIndex = 1
        BtnNewCustomer.Caption = "New"
        ' 
        ' TxtCustomerSearch
        ' 
        TxtCustomerSearch.Font = New Font("Segoe UI", 10F)
        TxtCustomerSearch.Location = New Point(184, 8)
        TxtCustomerSearch.Name = "TxtCustomerSearch"
        SetPlaceholderText(TxtCustomerSearch, "Search callsign, name or email…")
        TxtCustomerSearch.Size = New Size(300, 24)
        TxtCustomerSearch.TabIndex = 2
        ' 
        ' BtnSearchCustomers
        ' 
        BtnSearchCustomers.Location = New Point(490, 4)
        BtnSearchCustomers.Name = "BtnSearchCustomers"
        BtnSearchCustomers.Size = New Size(64, 36)
        BtnSearchCustomers.TabIndex = 3
        BtnSearchCustomers.Caption = "Search"
        ' 
        ' LblCustomersStatus
        ' 
        LblCustomersStatus.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        LblCustomersStatus.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblCustomersStatus.Location = New Point(600, 10)
        LblCustomersStatus.Name = "LblCustomersStatus"
        LblCustomersStatus.Size = New Size(460, 24)
        LblCustomersStatus.TabIndex = 4
        ' 
        ' BtnImportWoo
        ' 
        BtnImportWoo.Location = New Point(0, 42)
        BtnImportWoo.Name = "BtnImportWoo"
        BtnImportWoo.Size = New Size(172, 30)
        BtnImportWoo.TabIndex = 5
        BtnImportWoo.Caption = "Import WooCommerce"
        ' 
        ' TxtWooUrl
        ' 
        TxtWooUrl.Font = New Font("Segoe UI", 9F)
        TxtWooUrl.Location = New Point(215, 46)
        TxtWooUrl.Name = "TxtWooUrl"
        SetPlaceholderText(TxtWooUrl, "https://shop.example.com")
        TxtWooUrl.Size = New Size(215, 22)
        TxtWooUrl.TabIndex = 6
        ' 
        ' TxtWooKey
        ' 
        TxtWooKey.Font = New Font("Segoe UI", 9F)
        TxtWooKey.Location = New Point(440, 46)
        TxtWooKey.Name = "TxtWooKey"
        SetPlaceholderText(TxtWooKey, "Consumer key")
        TxtWooKey.Size = New Size(180, 22)
        TxtWooKey.TabIndex = 7
        ' 
        ' TxtWooSecret
        ' 
        TxtWooSecret.Font = New Font("Segoe UI", 9F)
        TxtWooSecret.Location = New Point(630, 46)
        TxtWooSecret.Name = "TxtWooSecret"
        SetPlaceholderText(TxtWooSecret, "Consumer secret (saved)")
        TxtWooSecret.PasswordChar = "*"c
        TxtWooSecret.Size = New Size(255, 22)
        TxtWooSecret.TabIndex = 8
        ' 
        ' ScCustomers
        ' 
        ScCustomers.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ScCustomers.Location = New Point(8, 92)
        ScCustomers.Name = "ScCustomers"
        ScCustomers.Orientation = Orientation.Horizontal
        ' 
        ' ScCustomers.Panel1
        ' 
        ScCustomers.Panel1.Controls.Add(DgvCustomers)
        ' 
        ' ScCustomers.Panel2
        ' 
        ScCustomers.Panel2.Controls.Add(PnlCustomerNotes)
        ScCustomers.Panel2.Controls.Add(PnlCustomerEdit)
        ScCustomers.Size = New Size(1270, 508)
        ScCustomers.SplitterDistance = 210
        ScCustomers.Panel1MinSize = 80
        ScCustomers.Panel2MinSize = 200
        ScCustomers.TabIndex = 1
        ' 
        ' DgvCustomers
        ' 
        DgvCustomers.AllowUserToAddRows = False
        DgvCustomers.AllowUserToDeleteRows = False
        DgvCustomers.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DgvCustomers.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvCustomers.Dock = DockStyle.Fill
        DgvCustomers.Font = New Font("Consolas", 9F)
        DgvCustomers.MultiSelect = False
        DgvCustomers.Name = "DgvCustomers"
        DgvCustomers.ReadOnly = True
        DgvCustomers.RowHeadersVisible = False
        DgvCustomers.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DgvCustomers.TabIndex = 0
        ' 
        ' PnlCustomerEdit
        ' 
        PnlCustomerEdit.AutoScroll = True
        PnlCustomerEdit.Controls.Add(TlpCustomerEdit)
        PnlCustomerEdit.Dock = DockStyle.Left
        PnlCustomerEdit.Width = 470
        PnlCustomerEdit.Name = "PnlCustomerEdit"
        PnlCustomerEdit.TabIndex = 0
        ' 
        ' TlpCustomerEdit
        ' 
        TlpCustomerEdit.AutoSize = True
        TlpCustomerEdit.ColumnCount = 2
        TlpCustomerEdit.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110F))
        TlpCustomerEdit.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TlpCustomerEdit.Controls.Add(New Label() With {.Text = "Callsign:", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Pixel)}, 0, 0)
        TlpCustomerEdit.Controls.Add(TxtCustCallsign, 1, 0)
        TlpCustomerEdit.Controls.Add(New Label() With {.Text = "First Name:", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Pixel)}, 0, 1)
        TlpCustomerEdit.Controls.Add(TxtCustFirstName, 1, 1)
        TlpCustomerEdit.Controls.Add(New Label() With {.Text = "Last Name:", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Pixel)}, 0, 2)
        TlpCustomerEdit.Controls.Add(TxtCustLastName, 1, 2)
        TlpCustomerEdit.Controls.Add(New Label() With {.Text = "Email:", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Pixel)}, 0, 3)
        TlpCustomerEdit.Controls.Add(TxtCustEmail, 1, 3)
        TlpCustomerEdit.Controls.Add(New Label() With {.Text = "Phone:", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Pixel)}, 0, 4)
        TlpCustomerEdit.Controls.Add(TxtCustPhone, 1, 4)
        TlpCustomerEdit.Controls.Add(New Label() With {.Text = "Company:", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Pixel)}, 0, 5)
        TlpCustomerEdit.Controls.Add(TxtCustCompany, 1, 5)
        TlpCustomerEdit.Controls.Add(New Label() With {.Text = "Address:", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Pixel)}, 0, 6)
        TlpCustomerEdit.Controls.Add(TxtCustAddress1, 1, 6)
        TlpCustomerEdit.Controls.Add(New Label() With {.Text = "City:", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Pixel)}, 0, 7)
        TlpCustomerEdit.Controls.Add(TxtCustCity, 1, 7)
        TlpCustomerEdit.Controls.Add(New Label() With {.Text = "Postcode:", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Pixel)}, 0, 8)
        TlpCustomerEdit.Controls.Add(TxtCustPostcode, 1, 8)
        TlpCustomerEdit.Controls.Add(New Label() With {.Text = "Country:", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Pixel)}, 0, 9)
        TlpCustomerEdit.Controls.Add(TxtCustCountry, 1, 9)
        TlpCustomerEdit.Controls.Add(LblCustWooInfo, 0, 10)
        TlpCustomerEdit.Controls.Add(BtnSaveCustomer, 0, 11)
        TlpCustomerEdit.Controls.Add(BtnDeleteCustomer, 1, 11)
        TlpCustomerEdit.Controls.Add(LblCustomerEditStatus, 0, 12)
        TlpCustomerEdit.Dock = DockStyle.Top
        TlpCustomerEdit.Location = New Point(0, 0)
        TlpCustomerEdit.Name = "TlpCustomerEdit"
        TlpCustomerEdit.RowCount = 13
        TlpCustomerEdit.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        TlpCustomerEdit.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        TlpCustomerEdit.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        TlpCustomerEdit.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        TlpCustomerEdit.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        TlpCustomerEdit.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        TlpCustomerEdit.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        TlpCustomerEdit.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        TlpCustomerEdit.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        TlpCustomerEdit.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        TlpCustomerEdit.RowStyles.Add(New RowStyle(SizeType.Absolute, 24F))
        TlpCustomerEdit.RowStyles.Add(New RowStyle(SizeType.Absolute, 40F))
        TlpCustomerEdit.RowStyles.Add(New RowStyle(SizeType.Absolute, 22F))
        TlpCustomerEdit.Size = New Size(430, 376)
        TlpCustomerEdit.TabIndex = 0
        ' 
        ' TxtCustCallsign
        ' 
        TxtCustCallsign.Dock = DockStyle.Fill
        TxtCustCallsign.Font = New Font("Segoe UI", 10F)
        TxtCustCallsign.Margin = New Padding(2, 5, 2, 3)
        TxtCustCallsign.Name = "TxtCustCallsign"
        TxtCustCallsign.TabIndex = 0
        ' 
        ' TxtCustFirstName
        ' 
        TxtCustFirstName.Dock = DockStyle.Fill
        TxtCustFirstName.Font = New Font("Segoe UI", 10F)
        TxtCustFirstName.Margin = New Padding(2, 5, 2, 3)
        TxtCustFirstName.Name = "TxtCustFirstName"
        TxtCustFirstName.TabIndex = 1
        ' 
        ' TxtCustLastName
        ' 
        TxtCustLastName.Dock = DockStyle.Fill
        TxtCustLastName.Font = New Font("Segoe UI", 10F)
        TxtCustLastName.Margin = New Padding(2, 5, 2, 3)
        TxtCustLastName.Name = "TxtCustLastName"
        TxtCustLastName.TabIndex = 2
        ' 
        ' TxtCustEmail
        ' 
        TxtCustEmail.Dock = DockStyle.Fill
        TxtCustEmail.Font = New Font("Segoe UI", 10F)
        TxtCustEmail.Margin = New Padding(2, 5, 2, 3)
        TxtCustEmail.Name = "TxtCustEmail"
        TxtCustEmail.TabIndex = 3
        ' 
        ' TxtCustPhone
        ' 
        TxtCustPhone.Dock = DockStyle.Fill
        TxtCustPhone.Font = New Font("Segoe UI", 10F)
        TxtCustPhone.Margin = New Padding(2, 5, 2, 3)
        TxtCustPhone.Name = "TxtCustPhone"
        TxtCustPhone.TabIndex = 4
        ' 
        ' TxtCustCompany
        ' 
        TxtCustCompany.Dock = DockStyle.Fill
        TxtCustCompany.Font = New Font("Segoe UI", 10F)
        TxtCustCompany.Margin = New Padding(2, 5, 2, 3)
        TxtCustCompany.Name = "TxtCustCompany"
        TxtCustCompany.TabIndex = 5
        ' 
        ' TxtCustAddress1
        ' 
        TxtCustAddress1.Dock = DockStyle.Fill
        TxtCustAddress1.Font = New Font("Segoe UI", 10F)
        TxtCustAddress1.Margin = New Padding(2, 5, 2, 3)
        TxtCustAddress1.Name = "TxtCustAddress1"
        TxtCustAddress1.TabIndex = 6
        ' 
        ' TxtCustCity
        ' 
        TxtCustCity.Dock = DockStyle.Fill
        TxtCustCity.Font = New Font("Segoe UI", 10F)
        TxtCustCity.Margin = New Padding(2, 5, 2, 3)
        TxtCustCity.Name = "TxtCustCity"
        TxtCustCity.TabIndex = 7
        ' 
        ' TxtCustPostcode
        ' 
        TxtCustPostcode.Dock = DockStyle.Fill
        TxtCustPostcode.Font = New Font("Segoe UI", 10F)
        TxtCustPostcode.Margin = New Padding(2, 5, 2, 3)
        TxtCustPostcode.Name = "TxtCustPostcode"
        TxtCustPostcode.TabIndex = 8
        ' 
        ' TxtCustCountry
        ' 
        TxtCustCountry.Dock = DockStyle.Fill
        TxtCustCountry.Font = New Font("Segoe UI", 10F)
        TxtCustCountry.Margin = New Padding(2, 5, 2, 3)
        TxtCustCountry.Name = "TxtCustCountry"
        TxtCustCountry.TabIndex = 9
        ' 
        ' LblCustWooInfo
        ' 
        TlpCustomerEdit.SetColumnSpan(LblCustWooInfo, 2)
        LblCustWooInfo.Dock = DockStyle.Fill
        LblCustWooInfo.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblCustWooInfo.Name = "LblCustWooInfo"
        LblCustWooInfo.TabIndex = 10
        ' 
        ' BtnSaveCustomer
        ' 
        BtnSaveCustomer.Location = New Point(2, 2)
        BtnSaveCustomer.Name = "BtnSaveCustomer"
        BtnSaveCustomer.Size = New Size(84, 36)
        BtnSaveCustomer.TabIndex = 11
        BtnSaveCustomer.Caption = "Save"
        ' 
        ' BtnDeleteCustomer
        ' 
        BtnDeleteCustomer.Location = New Point(96, 2)
        BtnDeleteCustomer.Name = "BtnDeleteCustomer"
        BtnDeleteCustomer.Size = New Size(84, 36)
        BtnDeleteCustomer.TabIndex = 12
        BtnDeleteCustomer.Caption = "Delete"
        ' 
        ' LblCustomerEditStatus
        ' 
        TlpCustomerEdit.SetColumnSpan(LblCustomerEditStatus, 2)
        LblCustomerEditStatus.Dock = DockStyle.Fill
        LblCustomerEditStatus.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblCustomerEditStatus.Name = "LblCustomerEditStatus"
        LblCustomerEditStatus.TabIndex = 13
        ' 
        ' PnlCustomerNotes
        ' 
        PnlCustomerNotes.Controls.Add(DgvCustomerNotes)
        PnlCustomerNotes.Controls.Add(PnlCustomerNotesInput)
        PnlCustomerNotes.Controls.Add(LblCustomerNotesStatus)
        PnlCustomerNotes.Controls.Add(LblCustomerNotesCaption)
        PnlCustomerNotes.Dock = DockStyle.Fill
        PnlCustomerNotes.Name = "PnlCustomerNotes"
        PnlCustomerNotes.TabIndex = 0
        ' 
        ' LblCustomerNotesCaption
        ' 
        LblCustomerNotesCaption.Dock = DockStyle.Top
        LblCustomerNotesCaption.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblCustomerNotesCaption.Name = "LblCustomerNotesCaption"
        LblCustomerNotesCaption.Size = New Size(626, 26)
        LblCustomerNotesCaption.TabIndex = 0
        LblCustomerNotesCaption.Text = "Notes"
        ' 
        ' DgvCustomerNotes
        ' 
        DgvCustomerNotes.AllowUserToAddRows = False
        DgvCustomerNotes.AllowUserToDeleteRows = False
        DgvCustomerNotes.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DgvCustomerNotes.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvCustomerNotes.Dock = DockStyle.Fill
        DgvCustomerNotes.Font = New Font("Segoe UI", 9F)
        DgvCustomerNotes.MultiSelect = False
        DgvCustomerNotes.Name = "DgvCustomerNotes"
        DgvCustomerNotes.ReadOnly = True
        DgvCustomerNotes.RowHeadersVisible = False
        DgvCustomerNotes.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DgvCustomerNotes.TabIndex = 1
        ' 
        ' PnlCustomerNotesInput
        ' 
        PnlCustomerNotesInput.Controls.Add(TxtNewCustomerNote)
        PnlCustomerNotesInput.Controls.Add(BtnAddCustomerNote)
        PnlCustomerNotesInput.Controls.Add(BtnDelCustomerNote)
        PnlCustomerNotesInput.Dock = DockStyle.Bottom
        PnlCustomerNotesInput.Name = "PnlCustomerNotesInput"
        PnlCustomerNotesInput.Size = New Size(626, 44)
        PnlCustomerNotesInput.TabIndex = 2
        ' 
        ' TxtNewCustomerNote
        ' 
        TxtNewCustomerNote.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        TxtNewCustomerNote.Font = New Font("Segoe UI", 9F)
        TxtNewCustomerNote.Location = New Point(0, 8)
        TxtNewCustomerNote.Name = "TxtNewCustomerNote"
        SetPlaceholderText(TxtNewCustomerNote, "New note…")
        TxtNewCustomerNote.Size = New Size(240, 23)
        TxtNewCustomerNote.TabIndex = 0
        ' 
        ' BtnAddCustomerNote
        ' 
        BtnAddCustomerNote.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        BtnAddCustomerNote.Location = New Point(248, 4)
        BtnAddCustomerNote.Name = "BtnAddCustomerNote"
        BtnAddCustomerNote.Size = New Size(52, 32)
        BtnAddCustomerNote.TabIndex = 1
        BtnAddCustomerNote.Caption = "Add"
        ' 
        ' BtnDelCustomerNote
        ' 
        BtnDelCustomerNote.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        BtnDelCustomerNote.Location = New Point(306, 4)
        BtnDelCustomerNote.Name = "BtnDelCustomerNote"
        BtnDelCustomerNote.Size = New Size(67, 32)
        BtnDelCustomerNote.TabIndex = 2
        BtnDelCustomerNote.Caption = "Delete"
        ' 
        ' LblCustomerNotesStatus
        ' 
        LblCustomerNotesStatus.Dock = DockStyle.Bottom
        LblCustomerNotesStatus.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblCustomerNotesStatus.Name = "LblCustomerNotesStatus"
        LblCustomerNotesStatus.Size = New Size(626, 18)
        LblCustomerNotesStatus.TabIndex = 3
        ' 
        ' tabPageSales
        ' 
        tabPageSales.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        tabPageSales.Controls.Add(ScSales)
        tabPageSales.Controls.Add(PnlSalesBar)
        tabPageSales.Location = New Point(4, 24)
        tabPageSales.Name = "tabPageSales"
        tabPageSales.Padding = New Padding(8)
        tabPageSales.Size = New Size(1286, 608)
        tabPageSales.TabIndex = 8
        tabPageSales.Text = "Sales Queue"
        ' 
        ' PnlSalesBar
        ' 
        PnlSalesBar.Controls.Add(BtnRefreshSalesOrders)
        PnlSalesBar.Controls.Add(TxtSalesMac)
        PnlSalesBar.Controls.Add(BtnSalesUseConnectedMac)
        PnlSalesBar.Controls.Add(CboSalesLicenseType)
        PnlSalesBar.Controls.Add(BtnSalesPrefillGenerate)
        PnlSalesBar.Controls.Add(BtnSalesProvision)
        PnlSalesBar.Controls.Add(BtnSalesMarkDone)
        PnlSalesBar.Controls.Add(LblSalesStatus)
        PnlSalesBar.Dock = DockStyle.Top
        PnlSalesBar.Location = New Point(8, 8)
        PnlSalesBar.Name = "PnlSalesBar"
        PnlSalesBar.Size = New Size(1270, 92)
        PnlSalesBar.TabIndex = 0
        ' 
        ' BtnRefreshSalesOrders
        ' 
        BtnRefreshSalesOrders.Location = New Point(0, 8)
        BtnRefreshSalesOrders.Margin = New Padding(4, 6, 4, 6)
        BtnRefreshSalesOrders.Name = "BtnRefreshSalesOrders"
        BtnRefreshSalesOrders.Size = New Size(84, 36)
        BtnRefreshSalesOrders.TabIndex = 0
        BtnRefreshSalesOrders.Caption = "Refresh"
        ' 
        ' TxtSalesMac
        ' 
        TxtSalesMac.Font = New Font("Consolas", 10F)
        TxtSalesMac.Location = New Point(100, 14)
        TxtSalesMac.Name = "TxtSalesMac"
        SetPlaceholderText(TxtSalesMac, "MAC address")
        TxtSalesMac.Size = New Size(175, 23)
        TxtSalesMac.TabIndex = 1
        ' 
        ' BtnSalesUseConnectedMac
        ' 
        BtnSalesUseConnectedMac.Location = New Point(294, 8)
        BtnSalesUseConnectedMac.Name = "BtnSalesUseConnectedMac"
        BtnSalesUseConnectedMac.Size = New Size(174, 36)
        BtnSalesUseConnectedMac.TabIndex = 2
        BtnSalesUseConnectedMac.Caption = "Use Connected MAC"
        ' 
        ' CboSalesLicenseType
        ' 
        CboSalesLicenseType.DropDownStyle = ComboBoxStyle.DropDownList
        CboSalesLicenseType.Font = New Font("Segoe UI", 10F)
        CboSalesLicenseType.Location = New Point(100, 58)
        CboSalesLicenseType.Name = "CboSalesLicenseType"
        CboSalesLicenseType.Size = New Size(175, 23)
        CboSalesLicenseType.TabIndex = 3
        ' 
        ' BtnSalesPrefillGenerate
        ' 
        BtnSalesPrefillGenerate.Location = New Point(294, 50)
        BtnSalesPrefillGenerate.Name = "BtnSalesPrefillGenerate"
        BtnSalesPrefillGenerate.Size = New Size(166, 36)
        BtnSalesPrefillGenerate.TabIndex = 4
        BtnSalesPrefillGenerate.Caption = "Review in Generate"
        ' 
        ' BtnSalesProvision
        ' 
        BtnSalesProvision.Location = New Point(474, 50)
        BtnSalesProvision.Name = "BtnSalesProvision"
        BtnSalesProvision.Size = New Size(142, 36)
        BtnSalesProvision.TabIndex = 5
        BtnSalesProvision.Caption = "Provision Item"
        ' 
        ' BtnSalesMarkDone
        ' 
        BtnSalesMarkDone.Location = New Point(630, 50)
        BtnSalesMarkDone.Name = "BtnSalesMarkDone"
        BtnSalesMarkDone.Size = New Size(104, 36)
        BtnSalesMarkDone.TabIndex = 6
        BtnSalesMarkDone.Caption = "Mark Done"
        ' 
        ' LblSalesStatus
        ' 
        LblSalesStatus.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        LblSalesStatus.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblSalesStatus.Location = New Point(748, 8)
        LblSalesStatus.Name = "LblSalesStatus"
        LblSalesStatus.Size = New Size(508, 78)
        LblSalesStatus.TabIndex = 7
        LblSalesStatus.TextAlign = ContentAlignment.TopLeft
        ' 
        ' ScSales
        ' 
        ScSales.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ScSales.Location = New Point(8, 108)
        ScSales.Name = "ScSales"
        ScSales.Orientation = Orientation.Horizontal
        ' 
        ' ScSales.Panel1
        ' 
        ScSales.Panel1.Controls.Add(DgvSalesOrders)
        ' 
        ' ScSales.Panel2
        ' 
        ScSales.Panel2.Controls.Add(DgvSalesItems)
        ScSales.Size = New Size(1270, 492)
        ScSales.SplitterDistance = 260
        ScSales.TabIndex = 1
        ' 
        ' DgvSalesOrders
        ' 
        DgvSalesOrders.AllowUserToAddRows = False
        DgvSalesOrders.AllowUserToDeleteRows = False
        DgvSalesOrders.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DgvSalesOrders.BackgroundColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DgvSalesOrders.BorderStyle = BorderStyle.None
        DgvSalesOrders.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvSalesOrders.Dock = DockStyle.Fill
        DgvSalesOrders.Font = New Font("Consolas", 9F)
        DgvSalesOrders.MultiSelect = False
        DgvSalesOrders.Name = "DgvSalesOrders"
        DgvSalesOrders.ReadOnly = True
        DgvSalesOrders.RowHeadersVisible = False
        DgvSalesOrders.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DgvSalesOrders.TabIndex = 0
        ' 
        ' DgvSalesItems
        ' 
        DgvSalesItems.AllowUserToAddRows = False
        DgvSalesItems.AllowUserToDeleteRows = False
        DgvSalesItems.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DgvSalesItems.BackgroundColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DgvSalesItems.BorderStyle = BorderStyle.None
        DgvSalesItems.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvSalesItems.Dock = DockStyle.Fill
        DgvSalesItems.Font = New Font("Consolas", 9F)
        DgvSalesItems.MultiSelect = False
        DgvSalesItems.Name = "DgvSalesItems"
        DgvSalesItems.ReadOnly = True
        DgvSalesItems.RowHeadersVisible = False
        DgvSalesItems.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DgvSalesItems.TabIndex = 0
        ' 
        ' tabPageNews
        ' 
        tabPageNews.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        tabPageNews.Controls.Add(TlpNews)
        tabPageNews.Location = New Point(4, 24)
        tabPageNews.Name = "tabPageNews"
        tabPageNews.Padding = New Padding(8, 8, 8, 52)
        tabPageNews.Size = New Size(1286, 608)
        tabPageNews.TabIndex = 2
        tabPageNews.Text = "News"
        ' 
        ' TlpNews
        ' 
        TlpNews.ColumnCount = 2
        TlpNews.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 280F))
        TlpNews.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TlpNews.Controls.Add(PnlNewsList, 0, 0)
        TlpNews.Controls.Add(TlpNewsEditor, 1, 0)
        TlpNews.Dock = DockStyle.Fill
        TlpNews.Location = New Point(8, 8)
        TlpNews.Name = "TlpNews"
        TlpNews.RowCount = 1
        TlpNews.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TlpNews.Size = New Size(1270, 592)
        TlpNews.TabIndex = 0
        ' 
        ' PnlNewsList
        ' 
        PnlNewsList.Controls.Add(LstNews)
        PnlNewsList.Controls.Add(LblNewsListTitle)
        PnlNewsList.Controls.Add(PnlNewsListBtns)
        PnlNewsList.Dock = DockStyle.Fill
        PnlNewsList.Location = New Point(3, 3)
        PnlNewsList.Name = "PnlNewsList"
        PnlNewsList.Padding = New Padding(0, 0, 8, 0)
        PnlNewsList.Size = New Size(274, 586)
        PnlNewsList.TabIndex = 0
        ' 
        ' LstNews
        ' 
        LstNews.Dock = DockStyle.Fill
        LstNews.Font = New Font("Segoe UI", 11F)
        LstNews.FormattingEnabled = True
        LstNews.Location = New Point(0, 28)
        LstNews.Name = "LstNews"
        LstNews.Size = New Size(266, 514)
        LstNews.TabIndex = 1
        ' 
        ' LblNewsListTitle
        ' 
        LblNewsListTitle.Dock = DockStyle.Top
        LblNewsListTitle.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblNewsListTitle.Location = New Point(0, 0)
        LblNewsListTitle.Name = "LblNewsListTitle"
        LblNewsListTitle.Size = New Size(266, 28)
        LblNewsListTitle.TabIndex = 0
        LblNewsListTitle.Text = "News Items"
        ' 
        ' PnlNewsListBtns
        ' 
        PnlNewsListBtns.Controls.Add(BtnNewNews)
        PnlNewsListBtns.Controls.Add(BtnDeleteNews)
        PnlNewsListBtns.Dock = DockStyle.Bottom
        PnlNewsListBtns.Location = New Point(0, 542)
        PnlNewsListBtns.Name = "PnlNewsListBtns"
        PnlNewsListBtns.Size = New Size(266, 44)
        PnlNewsListBtns.TabIndex = 2
        ' 
        ' BtnNewNews
        ' 
        BtnNewNews.Location = New Point(0, 4)
        BtnNewNews.Margin = New Padding(4, 6, 4, 6)
        BtnNewNews.Name = "BtnNewNews"
        BtnNewNews.Size = New Size(64, 36)
        BtnNewNews.TabIndex = 0
        BtnNewNews.Caption = "New"
        ' 
        ' BtnDeleteNews
        ' 
        BtnDeleteNews.Location = New Point(72, 4)
        BtnDeleteNews.Margin = New Padding(4, 6, 4, 6)
        BtnDeleteNews.Name = "BtnDeleteNews"
        BtnDeleteNews.Size = New Size(73, 36)
        BtnDeleteNews.TabIndex = 1
        BtnDeleteNews.Caption = "Delete"
        ' 
        ' TlpNewsEditor
        ' 
        TlpNewsEditor.ColumnCount = 2
        TlpNewsEditor.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100F))
        TlpNewsEditor.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TlpNewsEditor.Controls.Add(LblNewsTitleCap, 0, 0)
        TlpNewsEditor.Controls.Add(TxtNewsTitle, 1, 0)
        TlpNewsEditor.Controls.Add(LblNewsBodyCap, 0, 1)
        TlpNewsEditor.Controls.Add(TxtNewsBody, 0, 2)
        TlpNewsEditor.Controls.Add(LblNewsExpiresCap, 0, 3)
        TlpNewsEditor.Controls.Add(DtpNewsExpires, 1, 3)
        TlpNewsEditor.Controls.Add(ChkNewsActive, 0, 4)
        TlpNewsEditor.Controls.Add(BtnSaveNews, 1, 5)
        TlpNewsEditor.Controls.Add(LblSaveNewsStatus, 0, 6)
        TlpNewsEditor.Dock = DockStyle.Fill
        TlpNewsEditor.Location = New Point(283, 3)
        TlpNewsEditor.Name = "TlpNewsEditor"
        TlpNewsEditor.RowCount = 7
        TlpNewsEditor.RowStyles.Add(New RowStyle(SizeType.Absolute, 36F))
        TlpNewsEditor.RowStyles.Add(New RowStyle(SizeType.Absolute, 26F))
        TlpNewsEditor.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TlpNewsEditor.RowStyles.Add(New RowStyle(SizeType.Absolute, 36F))
        TlpNewsEditor.RowStyles.Add(New RowStyle(SizeType.Absolute, 34F))
        TlpNewsEditor.RowStyles.Add(New RowStyle(SizeType.Absolute, 44F))
        TlpNewsEditor.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        TlpNewsEditor.Size = New Size(784, 586)
        TlpNewsEditor.TabIndex = 1
        ' 
        ' LblNewsTitleCap
        ' 
        LblNewsTitleCap.Dock = DockStyle.Fill
        LblNewsTitleCap.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblNewsTitleCap.Location = New Point(0, 0)
        LblNewsTitleCap.Margin = New Padding(0, 0, 4, 0)
        LblNewsTitleCap.Name = "LblNewsTitleCap"
        LblNewsTitleCap.Size = New Size(96, 36)
        LblNewsTitleCap.TabIndex = 0
        LblNewsTitleCap.Text = "Title"
        LblNewsTitleCap.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' TxtNewsTitle
        ' 
        TxtNewsTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        TxtNewsTitle.Font = New Font("Segoe UI", 11F)
        TxtNewsTitle.Location = New Point(102, 2)
        TxtNewsTitle.Margin = New Padding(2)
        TxtNewsTitle.Name = "TxtNewsTitle"
        TxtNewsTitle.Size = New Size(680, 25)
        TxtNewsTitle.TabIndex = 1
        ' 
        ' LblNewsBodyCap
        ' 
        TlpNewsEditor.SetColumnSpan(LblNewsBodyCap, 2)
        LblNewsBodyCap.Dock = DockStyle.Fill
        LblNewsBodyCap.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblNewsBodyCap.Location = New Point(0, 36)
        LblNewsBodyCap.Margin = New Padding(0)
        LblNewsBodyCap.Name = "LblNewsBodyCap"
        LblNewsBodyCap.Size = New Size(784, 26)
        LblNewsBodyCap.TabIndex = 2
        LblNewsBodyCap.Text = "Body"
        ' 
        ' TxtNewsBody
        ' 
        TlpNewsEditor.SetColumnSpan(TxtNewsBody, 2)
        TxtNewsBody.Dock = DockStyle.Fill
        TxtNewsBody.Font = New Font("Segoe UI", 11F)
        TxtNewsBody.Location = New Point(2, 64)
        TxtNewsBody.Margin = New Padding(2)
        TxtNewsBody.Multiline = True
        TxtNewsBody.Name = "TxtNewsBody"
        TxtNewsBody.ScrollBars = ScrollBars.Vertical
        TxtNewsBody.Size = New Size(780, 376)
        TxtNewsBody.TabIndex = 3
        ' 
        ' LblNewsExpiresCap
        ' 
        LblNewsExpiresCap.Dock = DockStyle.Fill
        LblNewsExpiresCap.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblNewsExpiresCap.Location = New Point(0, 442)
        LblNewsExpiresCap.Margin = New Padding(0, 0, 4, 0)
        LblNewsExpiresCap.Name = "LblNewsExpiresCap"
        LblNewsExpiresCap.Size = New Size(96, 36)
        LblNewsExpiresCap.TabIndex = 4
        LblNewsExpiresCap.Text = "Expires"
        LblNewsExpiresCap.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' DtpNewsExpires
        ' 
        DtpNewsExpires.Checked = False
        DtpNewsExpires.Format = DateTimePickerFormat.[Short]
        DtpNewsExpires.Location = New Point(102, 444)
        DtpNewsExpires.Margin = New Padding(2)
        DtpNewsExpires.Name = "DtpNewsExpires"
        DtpNewsExpires.ShowCheckBox = True
        DtpNewsExpires.Size = New Size(160, 23)
        DtpNewsExpires.TabIndex = 5
        ' 
        ' ChkNewsActive
        ' 
        ChkNewsActive.AutoSize = True
        ChkNewsActive.Checked = True
        ChkNewsActive.CheckState = CheckState.Checked
        TlpNewsEditor.SetColumnSpan(ChkNewsActive, 2)
        ChkNewsActive.Font = New Font("Segoe UI", 11F)
        ChkNewsActive.Location = New Point(2, 480)
        ChkNewsActive.Margin = New Padding(2)
        ChkNewsActive.Name = "ChkNewsActive"
        ChkNewsActive.Size = New Size(69, 22)
        ChkNewsActive.TabIndex = 6
        ChkNewsActive.Text = "Active"
        ' 
        ' BtnSaveNews
        ' 
        BtnSaveNews.Location = New Point(102, 514)
        BtnSaveNews.Margin = New Padding(2)
        BtnSaveNews.Name = "BtnSaveNews"
        BtnSaveNews.Size = New Size(64, 36)
        BtnSaveNews.TabIndex = 7
        BtnSaveNews.Caption = "Save"
        ' 
        ' LblSaveNewsStatus
        ' 
        TlpNewsEditor.SetColumnSpan(LblSaveNewsStatus, 2)
        LblSaveNewsStatus.Dock = DockStyle.Fill
        LblSaveNewsStatus.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblSaveNewsStatus.Location = New Point(0, 556)
        LblSaveNewsStatus.Margin = New Padding(0)
        LblSaveNewsStatus.Name = "LblSaveNewsStatus"
        LblSaveNewsStatus.Size = New Size(784, 30)
        LblSaveNewsStatus.TabIndex = 8
        ' 
        ' tabPageVersion
        ' 
        tabPageVersion.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        tabPageVersion.Controls.Add(TlpVersion)
        tabPageVersion.Location = New Point(4, 24)
        tabPageVersion.Name = "tabPageVersion"
        tabPageVersion.Padding = New Padding(12, 16, 12, 52)
        tabPageVersion.Size = New Size(1286, 608)
        tabPageVersion.TabIndex = 3
        tabPageVersion.Text = "Version"
        ' 
        ' TlpVersion
        ' 
        TlpVersion.ColumnCount = 3
        TlpVersion.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 160F))
        TlpVersion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TlpVersion.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 140F))
        TlpVersion.Controls.Add(LblAppVerCap, 0, 0)
        TlpVersion.Controls.Add(TxtAppVersion, 1, 0)
        TlpVersion.Controls.Add(BtnUseBuildVersion, 2, 0)
        TlpVersion.Controls.Add(LblFwVerCap, 0, 1)
        TlpVersion.Controls.Add(TxtFirmwareVersion, 1, 1)
        TlpVersion.Controls.Add(LblDownloadCap, 0, 2)
        TlpVersion.Controls.Add(TxtDownloadUrl, 1, 2)
        TlpVersion.Controls.Add(LblFwUrlCap, 0, 3)
        TlpVersion.Controls.Add(TxtFirmwareUpdateUrl, 1, 3)
        TlpVersion.Controls.Add(LblReleaseNotesCap, 0, 4)
        TlpVersion.Controls.Add(TxtReleaseNotes, 0, 5)
        TlpVersion.Controls.Add(BtnSaveVersion, 1, 6)
        TlpVersion.Controls.Add(LblVersionStatus, 0, 7)
        TlpVersion.Dock = DockStyle.Fill
        TlpVersion.Location = New Point(12, 16)
        TlpVersion.Name = "TlpVersion"
        TlpVersion.RowCount = 8
        TlpVersion.RowStyles.Add(New RowStyle(SizeType.Absolute, 44F))
        TlpVersion.RowStyles.Add(New RowStyle(SizeType.Absolute, 44F))
        TlpVersion.RowStyles.Add(New RowStyle(SizeType.Absolute, 44F))
        TlpVersion.RowStyles.Add(New RowStyle(SizeType.Absolute, 44F))
        TlpVersion.RowStyles.Add(New RowStyle(SizeType.Absolute, 26F))
        TlpVersion.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TlpVersion.RowStyles.Add(New RowStyle(SizeType.Absolute, 46F))
        TlpVersion.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        TlpVersion.Size = New Size(1262, 580)
        TlpVersion.TabIndex = 0
        ' 
        ' LblAppVerCap
        ' 
        LblAppVerCap.Dock = DockStyle.Fill
        LblAppVerCap.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblAppVerCap.Location = New Point(2, 0)
        LblAppVerCap.Margin = New Padding(2, 0, 2, 0)
        LblAppVerCap.Name = "LblAppVerCap"
        LblAppVerCap.Size = New Size(156, 44)
        LblAppVerCap.TabIndex = 0
        LblAppVerCap.Text = "App Version"
        LblAppVerCap.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' TxtAppVersion
        ' 
        TxtAppVersion.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        TxtAppVersion.Font = New Font("Consolas", 10F)
        TxtAppVersion.Location = New Point(162, 2)
        TxtAppVersion.Margin = New Padding(2)
        TxtAppVersion.Name = "TxtAppVersion"
        SetPlaceholderText(TxtAppVersion, "e.g. 1.2.0")
        TxtAppVersion.Size = New Size(758, 23)
        TxtAppVersion.TabIndex = 1
        ' 
        ' BtnUseBuildVersion
        ' 
        BtnUseBuildVersion.Dock = DockStyle.Fill
        BtnUseBuildVersion.Location = New Point(926, 4)
        BtnUseBuildVersion.Margin = New Padding(4, 4, 2, 4)
        BtnUseBuildVersion.Name = "BtnUseBuildVersion"
        BtnUseBuildVersion.Size = New Size(134, 36)
        BtnUseBuildVersion.TabIndex = 12
        BtnUseBuildVersion.Caption = "Use build"
        ' 
        ' LblFwVerCap
        ' 
        LblFwVerCap.Dock = DockStyle.Fill
        LblFwVerCap.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblFwVerCap.Location = New Point(2, 44)
        LblFwVerCap.Margin = New Padding(2, 0, 2, 0)
        LblFwVerCap.Name = "LblFwVerCap"
        LblFwVerCap.Size = New Size(156, 44)
        LblFwVerCap.TabIndex = 2
        LblFwVerCap.Text = "Firmware Version"
        LblFwVerCap.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' TxtFirmwareVersion
        ' 
        TxtFirmwareVersion.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        TxtFirmwareVersion.Font = New Font("Consolas", 10F)
        TxtFirmwareVersion.Location = New Point(162, 46)
        TxtFirmwareVersion.Margin = New Padding(2)
        TxtFirmwareVersion.Name = "TxtFirmwareVersion"
        SetPlaceholderText(TxtFirmwareVersion, "e.g. 2026-04-20  (minimum required firmware build date — leave blank if no requirement)")
        TxtFirmwareVersion.Size = New Size(758, 23)
        TxtFirmwareVersion.TabIndex = 3
        ' 
        ' LblDownloadCap
        ' 
        LblDownloadCap.Dock = DockStyle.Fill
        LblDownloadCap.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblDownloadCap.Location = New Point(2, 88)
        LblDownloadCap.Margin = New Padding(2, 0, 2, 0)
        LblDownloadCap.Name = "LblDownloadCap"
        LblDownloadCap.Size = New Size(156, 44)
        LblDownloadCap.TabIndex = 4
        LblDownloadCap.Text = "Download URL"
        LblDownloadCap.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' TxtDownloadUrl
        ' 
        TxtDownloadUrl.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        TxtDownloadUrl.Font = New Font("Consolas", 10F)
        TxtDownloadUrl.Location = New Point(162, 90)
        TxtDownloadUrl.Margin = New Padding(2)
        TxtDownloadUrl.Name = "TxtDownloadUrl"
        SetPlaceholderText(TxtDownloadUrl, "https://…")
        TxtDownloadUrl.Size = New Size(758, 23)
        TxtDownloadUrl.TabIndex = 5
        ' 
        ' LblFwUrlCap
        ' 
        LblFwUrlCap.Dock = DockStyle.Fill
        LblFwUrlCap.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblFwUrlCap.Location = New Point(2, 132)
        LblFwUrlCap.Margin = New Padding(2, 0, 2, 0)
        LblFwUrlCap.Name = "LblFwUrlCap"
        LblFwUrlCap.Size = New Size(156, 44)
        LblFwUrlCap.TabIndex = 10
        LblFwUrlCap.Text = "Firmware URL"
        LblFwUrlCap.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' TxtFirmwareUpdateUrl
        ' 
        TxtFirmwareUpdateUrl.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        TxtFirmwareUpdateUrl.Font = New Font("Consolas", 10F)
        TxtFirmwareUpdateUrl.Location = New Point(162, 134)
        TxtFirmwareUpdateUrl.Margin = New Padding(2)
        TxtFirmwareUpdateUrl.Name = "TxtFirmwareUpdateUrl"
        SetPlaceholderText(TxtFirmwareUpdateUrl, "https://firmware.example/webflash")
        TxtFirmwareUpdateUrl.Size = New Size(758, 23)
        TxtFirmwareUpdateUrl.TabIndex = 11
        ' 
        ' LblReleaseNotesCap
        ' 
        TlpVersion.SetColumnSpan(LblReleaseNotesCap, 2)
        LblReleaseNotesCap.Dock = DockStyle.Fill
        LblReleaseNotesCap.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblReleaseNotesCap.Location = New Point(2, 176)
        LblReleaseNotesCap.Margin = New Padding(2, 0, 2, 0)
        LblReleaseNotesCap.Name = "LblReleaseNotesCap"
        LblReleaseNotesCap.Size = New Size(918, 26)
        LblReleaseNotesCap.TabIndex = 6
        LblReleaseNotesCap.Text = "Release Notes"
        ' 
        ' TxtReleaseNotes
        ' 
        TlpVersion.SetColumnSpan(TxtReleaseNotes, 2)
        TxtReleaseNotes.Dock = DockStyle.Fill
        TxtReleaseNotes.Font = New Font("Segoe UI", 11F)
        TxtReleaseNotes.Location = New Point(2, 204)
        TxtReleaseNotes.Margin = New Padding(2)
        TxtReleaseNotes.Multiline = True
        TxtReleaseNotes.Name = "TxtReleaseNotes"
        TxtReleaseNotes.ScrollBars = ScrollBars.Vertical
        TxtReleaseNotes.Size = New Size(918, 298)
        TxtReleaseNotes.TabIndex = 7
        ' 
        ' BtnSaveVersion
        ' 
        BtnSaveVersion.Location = New Point(162, 506)
        BtnSaveVersion.Margin = New Padding(2)
        BtnSaveVersion.Name = "BtnSaveVersion"
        BtnSaveVersion.Size = New Size(64, 36)
        BtnSaveVersion.TabIndex = 8
        BtnSaveVersion.Caption = "Save"
        ' 
        ' LblVersionStatus
        ' 
        TlpVersion.SetColumnSpan(LblVersionStatus, 3)
        LblVersionStatus.Dock = DockStyle.Fill
        LblVersionStatus.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblVersionStatus.Location = New Point(2, 550)
        LblVersionStatus.Margin = New Padding(2, 0, 2, 0)
        LblVersionStatus.Name = "LblVersionStatus"
        LblVersionStatus.Size = New Size(1258, 30)
        LblVersionStatus.TabIndex = 9
        ' 
        ' tabPageWebScores
        ' 
        tabPageWebScores.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        tabPageWebScores.Controls.Add(ScWebScores)
        tabPageWebScores.Controls.Add(PnlWebScoresBar)
        tabPageWebScores.Location = New Point(4, 24)
        tabPageWebScores.Name = "tabPageWebScores"
        tabPageWebScores.Padding = New Padding(8)
        tabPageWebScores.Size = New Size(1286, 608)
        tabPageWebScores.TabIndex = 8
        tabPageWebScores.Text = "Web Scores"
        ' 
        ' ScWebScores
        ' 
        ScWebScores.Dock = DockStyle.Fill
        ScWebScores.Location = New Point(8, 56)
        ScWebScores.Name = "ScWebScores"
        ScWebScores.Orientation = Orientation.Horizontal
        ' 
        ' ScWebScores.Panel1
        ' 
        ScWebScores.Panel1.Controls.Add(DgvWebScores)
        ' 
        ' ScWebScores.Panel2
        ' 
        ScWebScores.Panel2.Controls.Add(TxtWebScoreDetails)
        ScWebScores.Size = New Size(1270, 544)
        ScWebScores.SplitterDistance = 388
        ScWebScores.TabIndex = 1
        ' 
        ' DgvWebScores
        ' 
        DgvWebScores.AllowUserToAddRows = False
        DgvWebScores.AllowUserToDeleteRows = False
        DgvWebScores.AllowUserToResizeRows = False
        DgvWebScores.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        DgvWebScores.BackgroundColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DgvWebScores.BorderStyle = BorderStyle.None
        DgvWebScores.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvWebScores.Dock = DockStyle.Fill
        DgvWebScores.Location = New Point(0, 0)
        DgvWebScores.MultiSelect = False
        DgvWebScores.Name = "DgvWebScores"
        DgvWebScores.ReadOnly = True
        DgvWebScores.RowHeadersVisible = False
        DgvWebScores.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DgvWebScores.Size = New Size(1270, 388)
        DgvWebScores.TabIndex = 0
        ' 
        ' TxtWebScoreDetails
        ' 
        TxtWebScoreDetails.BackColor = Color.FromArgb(CByte(17), CByte(19), CByte(24))
        TxtWebScoreDetails.BorderStyle = BorderStyle.FixedSingle
        TxtWebScoreDetails.Dock = DockStyle.Fill
        TxtWebScoreDetails.Font = New Font("Consolas", 9F)
        TxtWebScoreDetails.ForeColor = Color.FromArgb(CByte(224), CByte(226), CByte(230))
        TxtWebScoreDetails.Location = New Point(0, 0)
        TxtWebScoreDetails.Multiline = True
        TxtWebScoreDetails.Name = "TxtWebScoreDetails"
        TxtWebScoreDetails.ReadOnly = True
        TxtWebScoreDetails.ScrollBars = ScrollBars.Both
        TxtWebScoreDetails.Size = New Size(1270, 152)
        TxtWebScoreDetails.TabIndex = 0
        TxtWebScoreDetails.WordWrap = False
        ' 
        ' PnlWebScoresBar
        ' 
        PnlWebScoresBar.Controls.Add(BtnRefreshWebScores)
        PnlWebScoresBar.Controls.Add(BtnDeleteWebScore)
        PnlWebScoresBar.Controls.Add(BtnRepublishWebScores)
        PnlWebScoresBar.Controls.Add(TxtWebScoreFilter)
        PnlWebScoresBar.Controls.Add(BtnClearWebScoreFilter)
        PnlWebScoresBar.Controls.Add(LblWebScoresStatus)
        PnlWebScoresBar.Dock = DockStyle.Top
        PnlWebScoresBar.Location = New Point(8, 8)
        PnlWebScoresBar.Name = "PnlWebScoresBar"
        PnlWebScoresBar.Size = New Size(1270, 48)
        PnlWebScoresBar.TabIndex = 0
        ' 
        ' BtnRefreshWebScores
        ' 
        BtnRefreshWebScores.Location = New Point(0, 4)
        BtnRefreshWebScores.Name = "BtnRefreshWebScores"
        BtnRefreshWebScores.Size = New Size(84, 36)
        BtnRefreshWebScores.TabIndex = 0
        BtnRefreshWebScores.Caption = "REFRESH"
        ' 
        ' BtnDeleteWebScore
        ' 
        BtnDeleteWebScore.Enabled = False
        BtnDeleteWebScore.Location = New Point(92, 4)
        BtnDeleteWebScore.Name = "BtnDeleteWebScore"
        BtnDeleteWebScore.Size = New Size(118, 36)
        BtnDeleteWebScore.TabIndex = 1
        BtnDeleteWebScore.Caption = "DELETE SCORE"
        ' 
        ' BtnRepublishWebScores
        ' 
        BtnRepublishWebScores.Location = New Point(218, 4)
        BtnRepublishWebScores.Name = "BtnRepublishWebScores"
        BtnRepublishWebScores.Size = New Size(104, 36)
        BtnRepublishWebScores.TabIndex = 2
        BtnRepublishWebScores.Caption = "REPUBLISH"
        ' 
        ' TxtWebScoreFilter
        ' 
        TxtWebScoreFilter.Font = New Font("Segoe UI", 10F)
        TxtWebScoreFilter.Location = New Point(334, 10)
        TxtWebScoreFilter.Name = "TxtWebScoreFilter"
        SetPlaceholderText(TxtWebScoreFilter, "Filter callsign, competition or category")
        TxtWebScoreFilter.Size = New Size(250, 25)
        TxtWebScoreFilter.TabIndex = 3
        ' 
        ' BtnClearWebScoreFilter
        ' 
        BtnClearWebScoreFilter.Location = New Point(592, 4)
        BtnClearWebScoreFilter.Name = "BtnClearWebScoreFilter"
        BtnClearWebScoreFilter.Size = New Size(68, 36)
        BtnClearWebScoreFilter.TabIndex = 4
        BtnClearWebScoreFilter.Caption = "CLEAR"
        ' 
        ' LblWebScoresStatus
        ' 
        LblWebScoresStatus.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        LblWebScoresStatus.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblWebScoresStatus.Location = New Point(672, 10)
        LblWebScoresStatus.Name = "LblWebScoresStatus"
        LblWebScoresStatus.Size = New Size(590, 24)
        LblWebScoresStatus.TabIndex = 5
        ' 
        ' tabPageAudit
        ' 
        tabPageAudit.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        tabPageAudit.Controls.Add(DgvAudit)
        tabPageAudit.Controls.Add(PnlAuditBar)
        tabPageAudit.Location = New Point(4, 24)
        tabPageAudit.Name = "tabPageAudit"
        tabPageAudit.Padding = New Padding(8)
        tabPageAudit.Size = New Size(1286, 608)
        tabPageAudit.TabIndex = 5
        tabPageAudit.Text = "Audit Log"
        ' 
        ' DgvAudit
        ' 
        DgvAudit.AllowUserToAddRows = False
        DgvAudit.AllowUserToDeleteRows = False
        DgvAudit.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DgvAudit.BackgroundColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DgvAudit.BorderStyle = BorderStyle.None
        DgvAudit.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvAudit.Dock = DockStyle.Fill
        DgvAudit.Location = New Point(8, 56)
        DgvAudit.Name = "DgvAudit"
        DgvAudit.ReadOnly = True
        DgvAudit.RowHeadersVisible = False
        DgvAudit.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DgvAudit.Size = New Size(1270, 544)
        DgvAudit.TabIndex = 1
        ' 
        ' PnlAuditBar
        ' 
        PnlAuditBar.Controls.Add(BtnRefreshAudit)
        PnlAuditBar.Controls.Add(LblAuditStatus)
        PnlAuditBar.Dock = DockStyle.Top
        PnlAuditBar.Location = New Point(8, 8)
        PnlAuditBar.Name = "PnlAuditBar"
        PnlAuditBar.Size = New Size(1270, 48)
        PnlAuditBar.TabIndex = 0
        ' 
        ' BtnRefreshAudit
        ' 
        BtnRefreshAudit.Location = New Point(0, 4)
        BtnRefreshAudit.Margin = New Padding(4, 6, 4, 6)
        BtnRefreshAudit.Name = "BtnRefreshAudit"
        BtnRefreshAudit.Size = New Size(84, 36)
        BtnRefreshAudit.TabIndex = 0
        BtnRefreshAudit.Caption = "Refresh"
        ' 
        ' LblAuditStatus
        ' 
        LblAuditStatus.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        LblAuditStatus.Location = New Point(96, 10)
        LblAuditStatus.Name = "LblAuditStatus"
        LblAuditStatus.Size = New Size(700, 24)
        LblAuditStatus.TabIndex = 1
        ' 
        ' FormAdmin
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1260, 688)
        MinimumSize = New Size(1060, 582)
        Controls.Add(tabMain)
        Controls.Add(tabSelector)
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DoubleBuffered = True
        MaximizeBox = False
        Name = "FormAdmin"
        Padding = New Padding(3, 46, 3, 3)
        Text = "Admin Panel"
        tabMain.ResumeLayout(False)
        tabPageGenerate.ResumeLayout(False)
        TlpGenerate.ResumeLayout(False)
        TlpGenerate.PerformLayout()
        CType(NudCount, ComponentModel.ISupportInitialize).EndInit()
        CType(NudValidDays, ComponentModel.ISupportInitialize).EndInit()
        tabPageCodes.ResumeLayout(False)
        PnlCodesNotes.ResumeLayout(False)
        PnlCodesNotesInput.ResumeLayout(False)
        PnlCodesNotesInput.PerformLayout()
        CType(DgvCodesNotes, ComponentModel.ISupportInitialize).EndInit()
        ScCodesOuter.Panel1.ResumeLayout(False)
        ScCodesOuter.Panel2.ResumeLayout(False)
        CType(ScCodesOuter, ComponentModel.ISupportInitialize).EndInit()
        ScCodesOuter.ResumeLayout(False)
        ScCodes.Panel1.ResumeLayout(False)
        ScCodes.Panel2.ResumeLayout(False)
        CType(ScCodes, ComponentModel.ISupportInitialize).EndInit()
        ScCodes.ResumeLayout(False)
        CType(DgvCodes, ComponentModel.ISupportInitialize).EndInit()
        CType(DgvActivations, ComponentModel.ISupportInitialize).EndInit()
        PnlActivationsBar.ResumeLayout(False)
        PnlActivationsBar.PerformLayout()
        PnlCodesBar.ResumeLayout(False)
        PnlCodesBar.PerformLayout()
        tabPageHardware.ResumeLayout(False)
        PnlHardwareNotes.ResumeLayout(False)
        PnlHardwareNotesInput.ResumeLayout(False)
        PnlHardwareNotesInput.PerformLayout()
        CType(DgvHardware, ComponentModel.ISupportInitialize).EndInit()
        CType(DgvHardwareNotes, ComponentModel.ISupportInitialize).EndInit()
        ScHardwareOuter.Panel1.ResumeLayout(False)
        ScHardwareOuter.Panel2.ResumeLayout(False)
        CType(ScHardwareOuter, ComponentModel.ISupportInitialize).EndInit()
        ScHardwareOuter.ResumeLayout(False)
        PnlHardwareBar.ResumeLayout(False)
        PnlHardwareBar.PerformLayout()
        tabPageCustomers.ResumeLayout(False)
        PnlCustomersBar.ResumeLayout(False)
        PnlCustomersBar.PerformLayout()
        ScCustomers.Panel1.ResumeLayout(False)
        ScCustomers.Panel2.ResumeLayout(False)
        CType(ScCustomers, ComponentModel.ISupportInitialize).EndInit()
        ScCustomers.ResumeLayout(False)
        CType(DgvCustomers, ComponentModel.ISupportInitialize).EndInit()
        PnlCustomerEdit.ResumeLayout(False)
        PnlCustomerEdit.PerformLayout()
        TlpCustomerEdit.ResumeLayout(False)
        TlpCustomerEdit.PerformLayout()
        PnlCustomerNotes.ResumeLayout(False)
        PnlCustomerNotesInput.ResumeLayout(False)
        PnlCustomerNotesInput.PerformLayout()
        CType(DgvCustomerNotes, ComponentModel.ISupportInitialize).EndInit()
        tabPageSales.ResumeLayout(False)
        PnlSalesBar.ResumeLayout(False)
        PnlSalesBar.PerformLayout()
        ScSales.Panel1.ResumeLayout(False)
        ScSales.Panel2.ResumeLayout(False)
        CType(ScSales, ComponentModel.ISupportInitialize).EndInit()
        ScSales.ResumeLayout(False)
        CType(DgvSalesOrders, ComponentModel.ISupportInitialize).EndInit()
        CType(DgvSalesItems, ComponentModel.ISupportInitialize).EndInit()
        tabPageNews.ResumeLayout(False)
        TlpNews.ResumeLayout(False)
        PnlNewsList.ResumeLayout(False)
        PnlNewsListBtns.ResumeLayout(False)
        PnlNewsListBtns.PerformLayout()
        TlpNewsEditor.ResumeLayout(False)
        TlpNewsEditor.PerformLayout()
        tabPageVersion.ResumeLayout(False)
        TlpVersion.ResumeLayout(False)
        TlpVersion.PerformLayout()
        tabPageWebScores.ResumeLayout(False)
        ScWebScores.Panel1.ResumeLayout(False)
        ScWebScores.Panel2.ResumeLayout(False)
        ScWebScores.Panel2.PerformLayout()
        CType(ScWebScores, ComponentModel.ISupportInitialize).EndInit()
        ScWebScores.ResumeLayout(False)
        CType(DgvWebScores, ComponentModel.ISupportInitialize).EndInit()
        PnlWebScoresBar.ResumeLayout(False)
        PnlWebScoresBar.PerformLayout()
        tabPageAudit.ResumeLayout(False)
        CType(DgvAudit, ComponentModel.ISupportInitialize).EndInit()
        PnlAuditBar.ResumeLayout(False)
        PnlAuditBar.PerformLayout()
        ResumeLayout(False)
    End Sub

End Class
End Namespace
