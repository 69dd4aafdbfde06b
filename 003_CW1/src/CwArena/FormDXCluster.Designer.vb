Namespace CW1

Partial Class FormDXCluster
    Inherits ClassRemoteControlV2FormBase

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TabSelector = New ClassRemoteControlV2TabStrip()
        Me.TabMain = New ClassRemoteControlV2TabHost()
        Me.TabSpots = New System.Windows.Forms.TabPage()
        Me.TlpSpots = New System.Windows.Forms.TableLayoutPanel()
        Me.TlpStatusRow = New System.Windows.Forms.TableLayoutPanel()
        Me.LblStatus = New System.Windows.Forms.Label()
        Me.CmbServer = New System.Windows.Forms.ComboBox()
        Me.BtnConnect = New ClassRemoteControlV2RigButton()
        Me.TlpFilter = New System.Windows.Forms.TableLayoutPanel()
        Me.TxtFilterFreq = New System.Windows.Forms.TextBox()
        Me.TxtFilterDXCall = New System.Windows.Forms.TextBox()
        Me.TxtFilterSpotter = New System.Windows.Forms.TextBox()
        Me.TxtFilterComment = New System.Windows.Forms.TextBox()
        Me.LvSpots = New System.Windows.Forms.ListView()
        Me.ColFreq = New System.Windows.Forms.ColumnHeader()
        Me.ColDXCall = New System.Windows.Forms.ColumnHeader()
        Me.ColSpotter = New System.Windows.Forms.ColumnHeader()
        Me.ColComment = New System.Windows.Forms.ColumnHeader()
        Me.ColTime = New System.Windows.Forms.ColumnHeader()
        Me.ColQSY = New System.Windows.Forms.ColumnHeader()
        Me.TxtRawOutput = New System.Windows.Forms.TextBox()
        Me.TlpCommandRow = New System.Windows.Forms.TableLayoutPanel()
        Me.TxtCommand = New System.Windows.Forms.TextBox()
        Me.BtnSend = New ClassRemoteControlV2RigButton()
        Me.TabSettings = New System.Windows.Forms.TabPage()
        Me.TlpSettings = New System.Windows.Forms.TableLayoutPanel()
        Me.LblCallsign = New System.Windows.Forms.Label()
        Me.TxtCallsign = New System.Windows.Forms.TextBox()
        Me.LblServersTitle = New System.Windows.Forms.Label()
        Me.LvServers = New System.Windows.Forms.ListView()
        Me.ColServerName = New System.Windows.Forms.ColumnHeader()
        Me.ColServerHost = New System.Windows.Forms.ColumnHeader()
        Me.ColServerPort = New System.Windows.Forms.ColumnHeader()
        Me.LblServerName = New System.Windows.Forms.Label()
        Me.TxtServerName = New System.Windows.Forms.TextBox()
        Me.LblServerHost = New System.Windows.Forms.Label()
        Me.TxtServerHost = New System.Windows.Forms.TextBox()
        Me.LblServerPort = New System.Windows.Forms.Label()
        Me.TxtServerPort = New System.Windows.Forms.TextBox()
        Me.FlpServerButtons = New System.Windows.Forms.FlowLayoutPanel()
        Me.BtnAdd = New ClassRemoteControlV2RigButton()
        Me.BtnUpdate = New ClassRemoteControlV2RigButton()
        Me.BtnDelete = New ClassRemoteControlV2RigButton()
        Me.LblOptionsTitle = New System.Windows.Forms.Label()
        Me.ChkAutoReconnect = New ClassRemoteControlV2CheckBox()
        Me.ChkBlockBeacon = New ClassRemoteControlV2CheckBox()
        Me.FlpMaxAge = New System.Windows.Forms.FlowLayoutPanel()
        Me.ChkMaxAge = New ClassRemoteControlV2CheckBox()
        Me.NumMaxAge = New System.Windows.Forms.NumericUpDown()
        Me.LblMaxAgeUnit = New System.Windows.Forms.Label()
        Me.LblRawOutput = New System.Windows.Forms.Label()
        Me.LblRigFreq = New System.Windows.Forms.Label()
        Me.ChkBandFilter = New ClassRemoteControlV2CheckBox()
        Me.ChkModeRangeFilter = New ClassRemoteControlV2CheckBox()
        Me.LblSpotFilterTitle = New System.Windows.Forms.Label()
        Me.FlpContinents = New System.Windows.Forms.FlowLayoutPanel()
        Me.FlpSkimmer = New System.Windows.Forms.FlowLayoutPanel()
        Me.ChkSkimmerEnable = New ClassRemoteControlV2CheckBox()
        Me.ChkSkimmerOnly = New ClassRemoteControlV2CheckBox()
        Me.ChkContAF = New ClassRemoteControlV2CheckBox()
        Me.ChkContAS = New ClassRemoteControlV2CheckBox()
        Me.ChkContEU = New ClassRemoteControlV2CheckBox()
        Me.ChkContNA = New ClassRemoteControlV2CheckBox()
        Me.ChkContOC = New ClassRemoteControlV2CheckBox()
        Me.ChkContSA = New ClassRemoteControlV2CheckBox()
        Me.TabMain.SuspendLayout()
        Me.TabSpots.SuspendLayout()
        Me.TlpSpots.SuspendLayout()
        Me.TlpStatusRow.SuspendLayout()
        Me.FlpMaxAge.SuspendLayout()
        CType(Me.NumMaxAge, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TlpFilter.SuspendLayout()
        Me.TlpCommandRow.SuspendLayout()
        Me.TabSettings.SuspendLayout()
        Me.TlpSettings.SuspendLayout()
        Me.FlpServerButtons.SuspendLayout()
        Me.FlpContinents.SuspendLayout()
        Me.FlpSkimmer.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabSelector
        '
        Me.TabSelector.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabSelector.BaseTabControl = Me.TabMain
        Me.TabSelector.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.TabSelector.Location = New System.Drawing.Point(3, 46)
        Me.TabSelector.Name = "TabSelector"
        Me.TabSelector.Size = New System.Drawing.Size(794, 30)
        Me.TabSelector.TabIndex = 0
        '
        'TabMain
        '
        Me.TabMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabMain.Controls.Add(Me.TabSpots)
        Me.TabMain.Controls.Add(Me.TabSettings)
        Me.TabMain.Location = New System.Drawing.Point(3, 80)
        Me.TabMain.Multiline = True
        Me.TabMain.Name = "TabMain"
        Me.TabMain.SelectedIndex = 0
        Me.TabMain.Size = New System.Drawing.Size(794, 592)
        Me.TabMain.TabIndex = 1
        '
        'TabSpots
        '
        Me.TabSpots.Controls.Add(Me.TlpSpots)
        Me.TabSpots.Location = New System.Drawing.Point(4, 24)
        Me.TabSpots.Name = "TabSpots"
        Me.TabSpots.Padding = New System.Windows.Forms.Padding(3)
        Me.TabSpots.Size = New System.Drawing.Size(786, 552)
        Me.TabSpots.TabIndex = 0
        Me.TabSpots.Text = "Spots"
        '
        'TlpSpots
        '
        Me.TlpSpots.ColumnCount = 1
        Me.TlpSpots.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TlpSpots.Controls.Add(Me.TlpStatusRow, 0, 0)
        Me.TlpSpots.Controls.Add(Me.FlpMaxAge, 0, 1)
        Me.TlpSpots.Controls.Add(Me.TlpFilter, 0, 2)
        Me.TlpSpots.Controls.Add(Me.LvSpots, 0, 3)
        Me.TlpSpots.Controls.Add(Me.LblRawOutput, 0, 4)
        Me.TlpSpots.Controls.Add(Me.TxtRawOutput, 0, 5)
        Me.TlpSpots.Controls.Add(Me.TlpCommandRow, 0, 6)
        Me.TlpSpots.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TlpSpots.Location = New System.Drawing.Point(3, 3)
        Me.TlpSpots.Name = "TlpSpots"
        Me.TlpSpots.RowCount = 7
        Me.TlpSpots.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSpots.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSpots.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSpots.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 75.0!))
        Me.TlpSpots.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSpots.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TlpSpots.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSpots.Size = New System.Drawing.Size(780, 546)
        Me.TlpSpots.TabIndex = 0
        '
        'TlpStatusRow
        '
        Me.TlpStatusRow.AutoSize = True
        Me.TlpStatusRow.ColumnCount = 3
        Me.TlpStatusRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TlpStatusRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TlpStatusRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TlpStatusRow.Controls.Add(Me.LblStatus, 0, 0)
        Me.TlpStatusRow.Controls.Add(Me.CmbServer, 1, 0)
        Me.TlpStatusRow.Controls.Add(Me.BtnConnect, 2, 0)
        Me.TlpStatusRow.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TlpStatusRow.Name = "TlpStatusRow"
        Me.TlpStatusRow.RowCount = 1
        Me.TlpStatusRow.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpStatusRow.Size = New System.Drawing.Size(780, 36)
        Me.TlpStatusRow.TabIndex = 0
        '
        'LblStatus
        '
        Me.LblStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblStatus.AutoEllipsis = True
        Me.LblStatus.AutoSize = False
        Me.LblStatus.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LblStatus.Location = New System.Drawing.Point(3, 9)
        Me.LblStatus.Name = "LblStatus"
        Me.LblStatus.Size = New System.Drawing.Size(100, 17)
        Me.LblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.LblStatus.TabIndex = 0
        Me.LblStatus.Text = "Disconnected"
        '
        'CmbServer
        '
        Me.CmbServer.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CmbServer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbServer.Location = New System.Drawing.Point(390, 6)
        Me.CmbServer.Name = "CmbServer"
        Me.CmbServer.Size = New System.Drawing.Size(250, 23)
        Me.CmbServer.TabIndex = 1
        '
        'BtnConnect
        '
        Me.BtnConnect.Location = New System.Drawing.Point(646, 3)
        Me.BtnConnect.Margin = New System.Windows.Forms.Padding(3)
        Me.BtnConnect.Name = "BtnConnect"
        Me.BtnConnect.Size = New System.Drawing.Size(100, 30)
        Me.BtnConnect.TabIndex = 2
        Me.BtnConnect.Text = "Connect"
        '
        'FlpMaxAge
        '
        Me.FlpMaxAge.AutoSize = True
        Me.FlpMaxAge.Controls.Add(Me.ChkMaxAge)
        Me.FlpMaxAge.Controls.Add(Me.NumMaxAge)
        Me.FlpMaxAge.Controls.Add(Me.LblMaxAgeUnit)
        Me.FlpMaxAge.Controls.Add(Me.LblRigFreq)
        Me.FlpMaxAge.Controls.Add(Me.ChkBandFilter)
        Me.FlpMaxAge.Controls.Add(Me.ChkModeRangeFilter)
        Me.FlpMaxAge.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlpMaxAge.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.FlpMaxAge.Name = "FlpMaxAge"
        Me.FlpMaxAge.Size = New System.Drawing.Size(780, 28)
        Me.FlpMaxAge.TabIndex = 5
        Me.FlpMaxAge.WrapContents = False
        '
        'ChkMaxAge
        '
        Me.ChkMaxAge.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.ChkMaxAge.AutoSize = True
        Me.ChkMaxAge.Location = New System.Drawing.Point(3, 3)
        Me.ChkMaxAge.Margin = New System.Windows.Forms.Padding(3)
        Me.ChkMaxAge.Name = "ChkMaxAge"
        Me.ChkMaxAge.Size = New System.Drawing.Size(145, 19)
        Me.ChkMaxAge.TabIndex = 0
        Me.ChkMaxAge.Text = "Only spots last"
        '
        'NumMaxAge
        '
        Me.NumMaxAge.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.NumMaxAge.Enabled = False
        Me.NumMaxAge.Location = New System.Drawing.Point(154, 3)
        Me.NumMaxAge.Margin = New System.Windows.Forms.Padding(3)
        Me.NumMaxAge.Maximum = New Decimal(New Integer() {60, 0, 0, 0})
        Me.NumMaxAge.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumMaxAge.Name = "NumMaxAge"
        Me.NumMaxAge.Size = New System.Drawing.Size(55, 23)
        Me.NumMaxAge.TabIndex = 1
        Me.NumMaxAge.Value = New Decimal(New Integer() {15, 0, 0, 0})
        '
        'LblMaxAgeUnit
        '
        Me.LblMaxAgeUnit.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LblMaxAgeUnit.AutoSize = True
        Me.LblMaxAgeUnit.Location = New System.Drawing.Point(215, 5)
        Me.LblMaxAgeUnit.Margin = New System.Windows.Forms.Padding(3)
        Me.LblMaxAgeUnit.Name = "LblMaxAgeUnit"
        Me.LblMaxAgeUnit.Size = New System.Drawing.Size(50, 15)
        Me.LblMaxAgeUnit.TabIndex = 2
        Me.LblMaxAgeUnit.Text = "minutes"
        '
        'LblRawOutput
        '
        Me.LblRawOutput.AutoSize = True
        Me.LblRawOutput.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold)
        Me.LblRawOutput.ForeColor = System.Drawing.Color.FromArgb(CType(CType(110, Byte), Integer), CType(CType(110, Byte), Integer), CType(CType(118, Byte), Integer))
        Me.LblRawOutput.Location = New System.Drawing.Point(3, 351)
        Me.LblRawOutput.Margin = New System.Windows.Forms.Padding(3, 3, 3, 1)
        Me.LblRawOutput.Name = "LblRawOutput"
        Me.LblRawOutput.Size = New System.Drawing.Size(115, 13)
        Me.LblRawOutput.TabIndex = 6
        Me.LblRawOutput.Text = "Raw Cluster Output:"
        '
        'LblRigFreq
        '
        Me.LblRigFreq.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LblRigFreq.AutoSize = True
        Me.LblRigFreq.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular)
        Me.LblRigFreq.ForeColor = System.Drawing.Color.FromArgb(CType(CType(110, Byte), Integer), CType(CType(110, Byte), Integer), CType(CType(118, Byte), Integer))
        Me.LblRigFreq.Margin = New System.Windows.Forms.Padding(16, 3, 10, 3)
        Me.LblRigFreq.Name = "LblRigFreq"
        Me.LblRigFreq.Size = New System.Drawing.Size(110, 15)
        Me.LblRigFreq.TabIndex = 0
        Me.LblRigFreq.Text = "Rig: —"
        '
        'ChkBandFilter
        '
        Me.ChkBandFilter.AutoSize = True
        Me.ChkBandFilter.Margin = New System.Windows.Forms.Padding(3, 4, 10, 3)
        Me.ChkBandFilter.Name = "ChkBandFilter"
        Me.ChkBandFilter.TabIndex = 1
        Me.ChkBandFilter.Text = "Band filter"
        '
        'ChkModeRangeFilter
        '
        Me.ChkModeRangeFilter.AutoSize = True
        Me.ChkModeRangeFilter.Margin = New System.Windows.Forms.Padding(3, 4, 3, 3)
        Me.ChkModeRangeFilter.Name = "ChkModeRangeFilter"
        Me.ChkModeRangeFilter.TabIndex = 2
        Me.ChkModeRangeFilter.Text = "Mode range filter"
        '
        'TlpFilter
        '
        Me.TlpFilter.AutoSize = True
        Me.TlpFilter.ColumnCount = 6
        Me.TlpFilter.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15.0!))
        Me.TlpFilter.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TlpFilter.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TlpFilter.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 30.0!))
        Me.TlpFilter.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.0!))
        Me.TlpFilter.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 7.0!))
        Me.TlpFilter.Controls.Add(Me.TxtFilterFreq, 0, 0)
        Me.TlpFilter.Controls.Add(Me.TxtFilterDXCall, 1, 0)
        Me.TlpFilter.Controls.Add(Me.TxtFilterSpotter, 2, 0)
        Me.TlpFilter.Controls.Add(Me.TxtFilterComment, 3, 0)
        Me.TlpFilter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TlpFilter.Name = "TlpFilter"
        Me.TlpFilter.RowCount = 1
        Me.TlpFilter.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpFilter.Size = New System.Drawing.Size(780, 29)
        Me.TlpFilter.TabIndex = 1
        '
        'TxtFilterFreq
        '
        Me.TxtFilterFreq.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtFilterFreq.Margin = New System.Windows.Forms.Padding(1)
        Me.TxtFilterFreq.Name = "TxtFilterFreq"
        SetPlaceholderText(Me.TxtFilterFreq, "Filter Freq...")
        Me.TxtFilterFreq.Size = New System.Drawing.Size(115, 23)
        Me.TxtFilterFreq.TabIndex = 0
        '
        'TxtFilterDXCall
        '
        Me.TxtFilterDXCall.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtFilterDXCall.Margin = New System.Windows.Forms.Padding(1)
        Me.TxtFilterDXCall.Name = "TxtFilterDXCall"
        SetPlaceholderText(Me.TxtFilterDXCall, "Filter DX Call...")
        Me.TxtFilterDXCall.Size = New System.Drawing.Size(154, 23)
        Me.TxtFilterDXCall.TabIndex = 1
        '
        'TxtFilterSpotter
        '
        Me.TxtFilterSpotter.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtFilterSpotter.Margin = New System.Windows.Forms.Padding(1)
        Me.TxtFilterSpotter.Name = "TxtFilterSpotter"
        SetPlaceholderText(Me.TxtFilterSpotter, "Filter Spotter...")
        Me.TxtFilterSpotter.Size = New System.Drawing.Size(154, 23)
        Me.TxtFilterSpotter.TabIndex = 2
        '
        'TxtFilterComment
        '
        Me.TxtFilterComment.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtFilterComment.Margin = New System.Windows.Forms.Padding(1)
        Me.TxtFilterComment.Name = "TxtFilterComment"
        SetPlaceholderText(Me.TxtFilterComment, "Filter Comment...")
        Me.TxtFilterComment.Size = New System.Drawing.Size(232, 23)
        Me.TxtFilterComment.TabIndex = 3
        '
        'LvSpots
        '
        Me.LvSpots.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LvSpots.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColFreq, Me.ColDXCall, Me.ColSpotter, Me.ColComment, Me.ColTime, Me.ColQSY})
        Me.LvSpots.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LvSpots.FullRowSelect = True
        Me.LvSpots.GridLines = True
        Me.LvSpots.Location = New System.Drawing.Point(3, 68)
        Me.LvSpots.Margin = New System.Windows.Forms.Padding(3)
        Me.LvSpots.MultiSelect = False
        Me.LvSpots.Name = "LvSpots"
        Me.LvSpots.Size = New System.Drawing.Size(774, 280)
        Me.LvSpots.TabIndex = 2
        Me.LvSpots.UseCompatibleStateImageBehavior = False
        Me.LvSpots.View = System.Windows.Forms.View.Details
        '
        'ColFreq
        '
        Me.ColFreq.Text = "Freq (kHz)"
        Me.ColFreq.Width = 100
        '
        'ColDXCall
        '
        Me.ColDXCall.Text = "DX Call"
        Me.ColDXCall.Width = 120
        '
        'ColSpotter
        '
        Me.ColSpotter.Text = "Spotter"
        Me.ColSpotter.Width = 120
        '
        'ColComment
        '
        Me.ColComment.Text = "Comment"
        Me.ColComment.Width = 220
        '
        'ColTime
        '
        Me.ColTime.Text = "Time"
        Me.ColTime.Width = 60
        '
        'ColQSY
        '
        Me.ColQSY.Text = "QSY"
        Me.ColQSY.Width = 50
        '
        'TxtRawOutput
        '
        Me.TxtRawOutput.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtRawOutput.BackColor = System.Drawing.Color.Black
        Me.TxtRawOutput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TxtRawOutput.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.TxtRawOutput.ForeColor = System.Drawing.Color.Lime
        Me.TxtRawOutput.Location = New System.Drawing.Point(3, 354)
        Me.TxtRawOutput.Margin = New System.Windows.Forms.Padding(3)
        Me.TxtRawOutput.Multiline = True
        Me.TxtRawOutput.Name = "TxtRawOutput"
        Me.TxtRawOutput.ReadOnly = True
        Me.TxtRawOutput.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TxtRawOutput.Size = New System.Drawing.Size(774, 150)
        Me.TxtRawOutput.TabIndex = 3
        '
        'TlpCommandRow
        '
        Me.TlpCommandRow.AutoSize = True
        Me.TlpCommandRow.ColumnCount = 2
        Me.TlpCommandRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TlpCommandRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TlpCommandRow.Controls.Add(Me.TxtCommand, 0, 0)
        Me.TlpCommandRow.Controls.Add(Me.BtnSend, 1, 0)
        Me.TlpCommandRow.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TlpCommandRow.Name = "TlpCommandRow"
        Me.TlpCommandRow.RowCount = 1
        Me.TlpCommandRow.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpCommandRow.Size = New System.Drawing.Size(780, 36)
        Me.TlpCommandRow.TabIndex = 4
        '
        'TxtCommand
        '
        Me.TxtCommand.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtCommand.Location = New System.Drawing.Point(3, 6)
        Me.TxtCommand.Name = "TxtCommand"
        SetPlaceholderText(Me.TxtCommand, "Enter cluster command...")
        Me.TxtCommand.Size = New System.Drawing.Size(670, 23)
        Me.TxtCommand.TabIndex = 0
        '
        'BtnSend
        '
        Me.BtnSend.Location = New System.Drawing.Point(679, 3)
        Me.BtnSend.Margin = New System.Windows.Forms.Padding(3)
        Me.BtnSend.Name = "BtnSend"
        Me.BtnSend.Size = New System.Drawing.Size(80, 30)
        Me.BtnSend.TabIndex = 1
        Me.BtnSend.Text = "Send"
        '
        'TabSettings
        '
        Me.TabSettings.Controls.Add(Me.TlpSettings)
        Me.TabSettings.Location = New System.Drawing.Point(4, 24)
        Me.TabSettings.Name = "TabSettings"
        Me.TabSettings.Padding = New System.Windows.Forms.Padding(6)
        Me.TabSettings.Size = New System.Drawing.Size(786, 552)
        Me.TabSettings.TabIndex = 1
        Me.TabSettings.Text = "Settings"
        '
        'TlpSettings
        '
        Me.TlpSettings.ColumnCount = 2
        Me.TlpSettings.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize))
        Me.TlpSettings.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TlpSettings.Controls.Add(Me.LblCallsign, 0, 0)
        Me.TlpSettings.Controls.Add(Me.TxtCallsign, 1, 0)
        Me.TlpSettings.Controls.Add(Me.LblServersTitle, 0, 1)
        Me.TlpSettings.Controls.Add(Me.LvServers, 0, 2)
        Me.TlpSettings.Controls.Add(Me.LblServerName, 0, 3)
        Me.TlpSettings.Controls.Add(Me.TxtServerName, 1, 3)
        Me.TlpSettings.Controls.Add(Me.LblServerHost, 0, 4)
        Me.TlpSettings.Controls.Add(Me.TxtServerHost, 1, 4)
        Me.TlpSettings.Controls.Add(Me.LblServerPort, 0, 5)
        Me.TlpSettings.Controls.Add(Me.TxtServerPort, 1, 5)
        Me.TlpSettings.Controls.Add(Me.FlpServerButtons, 0, 6)
        Me.TlpSettings.Controls.Add(Me.LblOptionsTitle, 0, 7)
        Me.TlpSettings.Controls.Add(Me.ChkAutoReconnect, 0, 8)
        Me.TlpSettings.Controls.Add(Me.ChkBlockBeacon, 0, 9)
        Me.TlpSettings.Controls.Add(Me.LblSpotFilterTitle, 0, 10)
        Me.TlpSettings.Controls.Add(Me.FlpContinents, 0, 11)
        Me.TlpSettings.Controls.Add(Me.FlpSkimmer, 0, 12)
        Me.TlpSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TlpSettings.Location = New System.Drawing.Point(6, 6)
        Me.TlpSettings.Name = "TlpSettings"
        Me.TlpSettings.RowCount = 14
        Me.TlpSettings.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSettings.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSettings.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 140.0!))
        Me.TlpSettings.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSettings.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSettings.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSettings.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSettings.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSettings.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSettings.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSettings.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSettings.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSettings.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TlpSettings.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TlpSettings.Size = New System.Drawing.Size(774, 540)
        Me.TlpSettings.TabIndex = 0
        '
        'LblCallsign
        '
        Me.LblCallsign.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblCallsign.AutoSize = True
        Me.LblCallsign.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LblCallsign.Location = New System.Drawing.Point(3, 6)
        Me.LblCallsign.Margin = New System.Windows.Forms.Padding(3)
        Me.LblCallsign.Name = "LblCallsign"
        Me.LblCallsign.Size = New System.Drawing.Size(80, 17)
        Me.LblCallsign.TabIndex = 0
        Me.LblCallsign.Text = "Your Callsign"
        '
        'TxtCallsign
        '
        Me.TxtCallsign.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtCallsign.Location = New System.Drawing.Point(89, 3)
        Me.TxtCallsign.Margin = New System.Windows.Forms.Padding(3)
        Me.TxtCallsign.Name = "TxtCallsign"
        Me.TxtCallsign.Size = New System.Drawing.Size(682, 23)
        Me.TxtCallsign.TabIndex = 1
        '
        'LblServersTitle
        '
        Me.TlpSettings.SetColumnSpan(Me.LblServersTitle, 2)
        Me.LblServersTitle.AutoSize = True
        Me.LblServersTitle.Font = New System.Drawing.Font("Segoe UI", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel)
        Me.LblServersTitle.Location = New System.Drawing.Point(3, 35)
        Me.LblServersTitle.Margin = New System.Windows.Forms.Padding(3, 6, 3, 3)
        Me.LblServersTitle.Name = "LblServersTitle"
        Me.LblServersTitle.Size = New System.Drawing.Size(100, 20)
        Me.LblServersTitle.TabIndex = 2
        Me.LblServersTitle.Text = "Saved Servers"
        '
        'LvServers
        '
        Me.TlpSettings.SetColumnSpan(Me.LvServers, 2)
        Me.LvServers.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColServerName, Me.ColServerHost, Me.ColServerPort})
        Me.LvServers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LvServers.FullRowSelect = True
        Me.LvServers.GridLines = True
        Me.LvServers.Location = New System.Drawing.Point(3, 61)
        Me.LvServers.Margin = New System.Windows.Forms.Padding(3)
        Me.LvServers.MultiSelect = False
        Me.LvServers.Name = "LvServers"
        Me.LvServers.Size = New System.Drawing.Size(768, 134)
        Me.LvServers.TabIndex = 3
        Me.LvServers.UseCompatibleStateImageBehavior = False
        Me.LvServers.View = System.Windows.Forms.View.Details
        '
        'ColServerName
        '
        Me.ColServerName.Text = "Name"
        Me.ColServerName.Width = 200
        '
        'ColServerHost
        '
        Me.ColServerHost.Text = "Host"
        Me.ColServerHost.Width = 350
        '
        'ColServerPort
        '
        Me.ColServerPort.Text = "Port"
        Me.ColServerPort.Width = 80
        '
        'LblServerName
        '
        Me.LblServerName.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblServerName.AutoSize = True
        Me.LblServerName.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LblServerName.Location = New System.Drawing.Point(3, 204)
        Me.LblServerName.Margin = New System.Windows.Forms.Padding(3)
        Me.LblServerName.Name = "LblServerName"
        Me.LblServerName.Size = New System.Drawing.Size(80, 17)
        Me.LblServerName.TabIndex = 4
        Me.LblServerName.Text = "Name"
        '
        'TxtServerName
        '
        Me.TxtServerName.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtServerName.Location = New System.Drawing.Point(89, 201)
        Me.TxtServerName.Margin = New System.Windows.Forms.Padding(3)
        Me.TxtServerName.Name = "TxtServerName"
        Me.TxtServerName.Size = New System.Drawing.Size(682, 23)
        Me.TxtServerName.TabIndex = 5
        '
        'LblServerHost
        '
        Me.LblServerHost.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblServerHost.AutoSize = True
        Me.LblServerHost.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LblServerHost.Location = New System.Drawing.Point(3, 233)
        Me.LblServerHost.Margin = New System.Windows.Forms.Padding(3)
        Me.LblServerHost.Name = "LblServerHost"
        Me.LblServerHost.Size = New System.Drawing.Size(80, 17)
        Me.LblServerHost.TabIndex = 6
        Me.LblServerHost.Text = "Host"
        '
        'TxtServerHost
        '
        Me.TxtServerHost.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtServerHost.Location = New System.Drawing.Point(89, 230)
        Me.TxtServerHost.Margin = New System.Windows.Forms.Padding(3)
        Me.TxtServerHost.Name = "TxtServerHost"
        Me.TxtServerHost.Size = New System.Drawing.Size(682, 23)
        Me.TxtServerHost.TabIndex = 7
        '
        'LblServerPort
        '
        Me.LblServerPort.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblServerPort.AutoSize = True
        Me.LblServerPort.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.LblServerPort.Location = New System.Drawing.Point(3, 262)
        Me.LblServerPort.Margin = New System.Windows.Forms.Padding(3)
        Me.LblServerPort.Name = "LblServerPort"
        Me.LblServerPort.Size = New System.Drawing.Size(80, 17)
        Me.LblServerPort.TabIndex = 8
        Me.LblServerPort.Text = "Port"
        '
        'TxtServerPort
        '
        Me.TxtServerPort.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtServerPort.Location = New System.Drawing.Point(89, 259)
        Me.TxtServerPort.Margin = New System.Windows.Forms.Padding(3)
        Me.TxtServerPort.Name = "TxtServerPort"
        Me.TxtServerPort.Size = New System.Drawing.Size(682, 23)
        Me.TxtServerPort.TabIndex = 9
        Me.TxtServerPort.Text = "7300"
        '
        'FlpServerButtons
        '
        Me.TlpSettings.SetColumnSpan(Me.FlpServerButtons, 2)
        Me.FlpServerButtons.AutoSize = True
        Me.FlpServerButtons.Controls.Add(Me.BtnAdd)
        Me.FlpServerButtons.Controls.Add(Me.BtnUpdate)
        Me.FlpServerButtons.Controls.Add(Me.BtnDelete)
        Me.FlpServerButtons.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlpServerButtons.Location = New System.Drawing.Point(3, 288)
        Me.FlpServerButtons.Margin = New System.Windows.Forms.Padding(3)
        Me.FlpServerButtons.Name = "FlpServerButtons"
        Me.FlpServerButtons.Size = New System.Drawing.Size(768, 36)
        Me.FlpServerButtons.TabIndex = 10
        '
        'BtnAdd
        '
        Me.BtnAdd.Margin = New System.Windows.Forms.Padding(3)
        Me.BtnAdd.Name = "BtnAdd"
        Me.BtnAdd.Size = New System.Drawing.Size(64, 30)
        Me.BtnAdd.TabIndex = 0
        Me.BtnAdd.Text = "Add"
        '
        'BtnUpdate
        '
        Me.BtnUpdate.Margin = New System.Windows.Forms.Padding(3)
        Me.BtnUpdate.Name = "BtnUpdate"
        Me.BtnUpdate.Size = New System.Drawing.Size(80, 30)
        Me.BtnUpdate.TabIndex = 1
        Me.BtnUpdate.Text = "Update"
        '
        'BtnDelete
        '
        Me.BtnDelete.Margin = New System.Windows.Forms.Padding(3)
        Me.BtnDelete.Name = "BtnDelete"
        Me.BtnDelete.Size = New System.Drawing.Size(76, 30)
        Me.BtnDelete.TabIndex = 2
        Me.BtnDelete.Text = "Delete"
        '
        'LblOptionsTitle
        '
        Me.TlpSettings.SetColumnSpan(Me.LblOptionsTitle, 2)
        Me.LblOptionsTitle.AutoSize = True
        Me.LblOptionsTitle.Font = New System.Drawing.Font("Segoe UI", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel)
        Me.LblOptionsTitle.Location = New System.Drawing.Point(3, 333)
        Me.LblOptionsTitle.Margin = New System.Windows.Forms.Padding(3, 6, 3, 3)
        Me.LblOptionsTitle.Name = "LblOptionsTitle"
        Me.LblOptionsTitle.Size = New System.Drawing.Size(60, 20)
        Me.LblOptionsTitle.TabIndex = 11
        Me.LblOptionsTitle.Text = "Options"
        '
        'ChkAutoReconnect
        '
        Me.TlpSettings.SetColumnSpan(Me.ChkAutoReconnect, 2)
        Me.ChkAutoReconnect.AutoSize = True
        Me.ChkAutoReconnect.Checked = True
        Me.ChkAutoReconnect.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChkAutoReconnect.Location = New System.Drawing.Point(3, 359)
        Me.ChkAutoReconnect.Margin = New System.Windows.Forms.Padding(3)
        Me.ChkAutoReconnect.Name = "ChkAutoReconnect"
        Me.ChkAutoReconnect.Size = New System.Drawing.Size(210, 19)
        Me.ChkAutoReconnect.TabIndex = 12
        Me.ChkAutoReconnect.Text = "Auto-reconnect on disconnect"
        '
        'ChkBlockBeacon
        '
        Me.TlpSettings.SetColumnSpan(Me.ChkBlockBeacon, 2)
        Me.ChkBlockBeacon.AutoSize = True
        Me.ChkBlockBeacon.Location = New System.Drawing.Point(3, 384)
        Me.ChkBlockBeacon.Margin = New System.Windows.Forms.Padding(3)
        Me.ChkBlockBeacon.Name = "ChkBlockBeacon"
        Me.ChkBlockBeacon.Size = New System.Drawing.Size(210, 19)
        Me.ChkBlockBeacon.TabIndex = 13
        Me.ChkBlockBeacon.Text = "Block beacon spots (DXF)"
        '
        'FlpSkimmer
        '
        Me.TlpSettings.SetColumnSpan(Me.FlpSkimmer, 2)
        Me.FlpSkimmer.AutoSize = True
        Me.FlpSkimmer.Controls.Add(Me.ChkSkimmerEnable)
        Me.FlpSkimmer.Controls.Add(Me.ChkSkimmerOnly)
        Me.FlpSkimmer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlpSkimmer.Margin = New System.Windows.Forms.Padding(3, 1, 3, 4)
        Me.FlpSkimmer.Name = "FlpSkimmer"
        Me.FlpSkimmer.Size = New System.Drawing.Size(768, 30)
        Me.FlpSkimmer.TabIndex = 16
        '
        'ChkSkimmerEnable
        '
        Me.ChkSkimmerEnable.AutoSize = True
        Me.ChkSkimmerEnable.Margin = New System.Windows.Forms.Padding(3, 8, 12, 3)
        Me.ChkSkimmerEnable.Name = "ChkSkimmerEnable"
        Me.ChkSkimmerEnable.TabIndex = 0
        Me.ChkSkimmerEnable.Text = "Include skimmer spots"
        '
        'ChkSkimmerOnly
        '
        Me.ChkSkimmerOnly.AutoSize = True
        Me.ChkSkimmerOnly.Margin = New System.Windows.Forms.Padding(3, 8, 3, 3)
        Me.ChkSkimmerOnly.Name = "ChkSkimmerOnly"
        Me.ChkSkimmerOnly.TabIndex = 1
        Me.ChkSkimmerOnly.Text = "Skimmer only (CW)"
        '
        'LblSpotFilterTitle
        '
        Me.TlpSettings.SetColumnSpan(Me.LblSpotFilterTitle, 2)
        Me.LblSpotFilterTitle.AutoSize = True
        Me.LblSpotFilterTitle.Font = New System.Drawing.Font("Segoe UI", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel)
        Me.LblSpotFilterTitle.Location = New System.Drawing.Point(3, 384)
        Me.LblSpotFilterTitle.Margin = New System.Windows.Forms.Padding(3, 6, 3, 3)
        Me.LblSpotFilterTitle.Name = "LblSpotFilterTitle"
        Me.LblSpotFilterTitle.Size = New System.Drawing.Size(200, 20)
        Me.LblSpotFilterTitle.TabIndex = 14
        Me.LblSpotFilterTitle.Text = "Spotter Continent Filter (DX Spider)"
        '
        'FlpContinents
        '
        Me.TlpSettings.SetColumnSpan(Me.FlpContinents, 2)
        Me.FlpContinents.AutoSize = True
        Me.FlpContinents.Controls.Add(Me.ChkContAF)
        Me.FlpContinents.Controls.Add(Me.ChkContAS)
        Me.FlpContinents.Controls.Add(Me.ChkContEU)
        Me.FlpContinents.Controls.Add(Me.ChkContNA)
        Me.FlpContinents.Controls.Add(Me.ChkContOC)
        Me.FlpContinents.Controls.Add(Me.ChkContSA)
        Me.FlpContinents.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlpContinents.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.FlpContinents.Name = "FlpContinents"
        Me.FlpContinents.Size = New System.Drawing.Size(768, 36)
        Me.FlpContinents.TabIndex = 15
        '
        'ChkContAF
        '
        Me.ChkContAF.AutoSize = True
        Me.ChkContAF.Margin = New System.Windows.Forms.Padding(3, 8, 6, 3)
        Me.ChkContAF.Name = "ChkContAF"
        Me.ChkContAF.TabIndex = 0
        Me.ChkContAF.Text = "AF"
        '
        'ChkContAS
        '
        Me.ChkContAS.AutoSize = True
        Me.ChkContAS.Margin = New System.Windows.Forms.Padding(3, 8, 6, 3)
        Me.ChkContAS.Name = "ChkContAS"
        Me.ChkContAS.TabIndex = 1
        Me.ChkContAS.Text = "AS"
        '
        'ChkContEU
        '
        Me.ChkContEU.AutoSize = True
        Me.ChkContEU.Margin = New System.Windows.Forms.Padding(3, 8, 6, 3)
        Me.ChkContEU.Name = "ChkContEU"
        Me.ChkContEU.TabIndex = 2
        Me.ChkContEU.Text = "EU"
        '
        'ChkContNA
        '
        Me.ChkContNA.AutoSize = True
        Me.ChkContNA.Margin = New System.Windows.Forms.Padding(3, 8, 6, 3)
        Me.ChkContNA.Name = "ChkContNA"
        Me.ChkContNA.TabIndex = 3
        Me.ChkContNA.Text = "NA"
        '
        'ChkContOC
        '
        Me.ChkContOC.AutoSize = True
        Me.ChkContOC.Margin = New System.Windows.Forms.Padding(3, 8, 6, 3)
        Me.ChkContOC.Name = "ChkContOC"
        Me.ChkContOC.TabIndex = 4
        Me.ChkContOC.Text = "OC"
        '
        'ChkContSA
        '
        Me.ChkContSA.AutoSize = True
        Me.ChkContSA.Margin = New System.Windows.Forms.Padding(3, 8, 6, 3)
        Me.ChkContSA.Name = "ChkContSA"
        Me.ChkContSA.TabIndex = 5
        Me.ChkContSA.Text = "SA"
        '
        'FormDXCluster
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 678)
        Me.Controls.Add(Me.TabSelector)
        Me.Controls.Add(Me.TabMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.DoubleBuffered = True
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(700, 522)
        Me.Name = "FormDXCluster"
        Me.Padding = New System.Windows.Forms.Padding(3, 46, 3, 3)
        Me.Text = "DX Cluster"
        Me.TabMain.ResumeLayout(False)
        Me.TabSpots.ResumeLayout(False)
        Me.TlpSpots.ResumeLayout(False)
        Me.TlpSpots.PerformLayout()
        Me.TlpStatusRow.ResumeLayout(False)
        Me.TlpStatusRow.PerformLayout()
        Me.FlpMaxAge.ResumeLayout(False)
        Me.FlpMaxAge.PerformLayout()
        CType(Me.NumMaxAge, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TlpFilter.ResumeLayout(False)
        Me.TlpFilter.PerformLayout()
        Me.TlpCommandRow.ResumeLayout(False)
        Me.TlpCommandRow.PerformLayout()
        Me.TabSettings.ResumeLayout(False)
        Me.TlpSettings.ResumeLayout(False)
        Me.TlpSettings.PerformLayout()
        Me.FlpServerButtons.ResumeLayout(False)
        Me.FlpContinents.ResumeLayout(False)
        Me.FlpContinents.PerformLayout()
        Me.FlpSkimmer.ResumeLayout(False)
        Me.FlpSkimmer.PerformLayout()
        Me.ResumeLayout(False)

    End Sub


End Class

End Namespace
