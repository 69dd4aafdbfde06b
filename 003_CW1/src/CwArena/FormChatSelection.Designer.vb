Namespace CW1
Partial Class FormChatSelection
    Inherits ClassRemoteControlV2FormBase

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.LabelCallsign = New System.Windows.Forms.Label()
        Me.TextBoxCallsign = New System.Windows.Forms.TextBox()
        Me.LabelFrequency = New System.Windows.Forms.Label()
        Me.ComboBoxFrequency = New System.Windows.Forms.ComboBox()
        Me.ButtonJoin = New ClassRemoteControlV2RigButton()
        Me.BtnLogin = New ClassRemoteControlV2RigButton()
        Me.BtnDisconnect = New ClassRemoteControlV2RigButton()
        Me.BtnShare = New ClassRemoteControlV2RigButton()
        Me.QrvLabel = New System.Windows.Forms.Label()
        Me.DataGridViewParticipants = New System.Windows.Forms.DataGridView()
        Me.ColumnParticipantCallsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnParticipantStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ParticipantContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MenuItemPrivateQso = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemJoinChannel = New System.Windows.Forms.ToolStripMenuItem()
        Me.DataGridViewLobbyChat = New System.Windows.Forms.DataGridView()
        Me.ColumnUtc = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnCallsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnText = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TBSend = New System.Windows.Forms.TextBox()
        Me.BtnSend = New ClassRemoteControlV2RigButton()
        Me.MaterialLabel1 = New System.Windows.Forms.Label()
        Me.TBNewChannelName = New System.Windows.Forms.TextBox()
        Me.LabelCreate = New System.Windows.Forms.Label()
        Me.BtnCreateAndJoin = New ClassRemoteControlV2RigButton()
        Me.BtnRequestPrivateQso = New ClassRemoteControlV2RigButton()
        Me.PnlPrivateQsoBanner = New System.Windows.Forms.Panel()
        Me.LblPrivateQsoBannerText = New System.Windows.Forms.Label()
        Me.BtnPrivateQsoAccept = New ClassRemoteControlV2RigButton()
        Me.BtnPrivateQsoDecline = New ClassRemoteControlV2RigButton()
        CType(Me.DataGridViewParticipants, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ParticipantContextMenu.SuspendLayout()
        CType(Me.DataGridViewLobbyChat, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PnlPrivateQsoBanner.SuspendLayout()
        Me.OperatorCard = New ClassRemoteControlV2CardPanel()
        Me.OperatorCard.SuspendLayout()
        Me.RoomsCard = New ClassRemoteControlV2CardPanel()
        Me.RoomsCard.SuspendLayout()
        Me.LobbyCard = New ClassRemoteControlV2CardPanel()
        Me.LobbyCard.SuspendLayout()
        Me.PeopleCard = New ClassRemoteControlV2CardPanel()
        Me.PeopleCard.SuspendLayout()
        Me.SuspendLayout()
        '
        'LabelCallsign
        '
        Me.LabelCallsign.AutoSize = True
        Me.LabelCallsign.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.LabelCallsign.Location = New System.Drawing.Point(16, 16)
        Me.LabelCallsign.Name = "LabelCallsign"
        Me.LabelCallsign.Size = New System.Drawing.Size(101, 17)
        Me.LabelCallsign.TabIndex = 0
        Me.LabelCallsign.Text = "OPERATOR CALLSIGN"
        '
        'TextBoxCallsign
        '
        Me.TextBoxCallsign.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.TextBoxCallsign.Font = New System.Drawing.Font("Segoe UI", 15.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.TextBoxCallsign.Location = New System.Drawing.Point(16, 48)
        Me.TextBoxCallsign.MaxLength = 10
        Me.TextBoxCallsign.Name = "TextBoxCallsign"
        Me.TextBoxCallsign.Size = New System.Drawing.Size(142, 27)
        Me.TextBoxCallsign.TabIndex = 1
        Me.TextBoxCallsign.TabStop = True
        '
        'LabelFrequency
        '
        Me.LabelFrequency.AutoSize = True
        Me.LabelFrequency.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.LabelFrequency.Location = New System.Drawing.Point(16, 12)
        Me.LabelFrequency.Name = "LabelFrequency"
        Me.LabelFrequency.Size = New System.Drawing.Size(34, 17)
        Me.LabelFrequency.TabIndex = 2
        Me.LabelFrequency.Text = "ROOM"
        '
        'ComboBoxFrequency
        '
        Me.ComboBoxFrequency.DropDownHeight = 174
        Me.ComboBoxFrequency.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxFrequency.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.ComboBoxFrequency.FormattingEnabled = True
        Me.ComboBoxFrequency.IntegralHeight = False
        Me.ComboBoxFrequency.Items.AddRange(New Object() {"Beginner", "Fast Channel (QRQ)", "Meeting Point", "Ragchew", "Slow Channel (QRS)"})
        Me.ComboBoxFrequency.Location = New System.Drawing.Point(16, 40)
        Me.ComboBoxFrequency.MaxDropDownItems = 4
        Me.ComboBoxFrequency.Name = "ComboBoxFrequency"
        Me.ComboBoxFrequency.Size = New System.Drawing.Size(412, 25)
        Me.ComboBoxFrequency.TabIndex = 3
        '
        'ButtonJoin
        '
        Me.ButtonJoin.Location = New System.Drawing.Point(440, 36)
        Me.ButtonJoin.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.ButtonJoin.Name = "ButtonJoin"
        Me.ButtonJoin.Size = New System.Drawing.Size(90, 36)
        Me.ButtonJoin.TabIndex = 7
        Me.ButtonJoin.Caption = "Join"
        '
        'BtnLogin
        '
        Me.BtnLogin.Location = New System.Drawing.Point(166, 44)
        Me.BtnLogin.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnLogin.Name = "BtnLogin"
        Me.BtnLogin.Size = New System.Drawing.Size(78, 36)
        Me.BtnLogin.TabIndex = 9
        Me.BtnLogin.Caption = "Connect"
        '
        'BtnDisconnect
        '
        Me.BtnDisconnect.Location = New System.Drawing.Point(16, 96)
        Me.BtnDisconnect.Name = "BtnDisconnect"
        Me.BtnDisconnect.Size = New System.Drawing.Size(228, 36)
        Me.BtnDisconnect.TabIndex = 10
        Me.BtnDisconnect.Caption = "Disconnect"
        Me.BtnDisconnect.Enabled = False
        '
        'BtnShare
        '
        Me.BtnShare.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnShare.Location = New System.Drawing.Point(540, 36)
        Me.BtnShare.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnShare.Name = "BtnShare"
        Me.BtnShare.Size = New System.Drawing.Size(100, 36)
        Me.BtnShare.TabIndex = 30
        Me.BtnShare.Caption = "Share link"
        '
        'QrvLabel
        '
        Me.QrvLabel.AutoSize = True
        Me.QrvLabel.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.QrvLabel.Location = New System.Drawing.Point(16, 12)
        Me.QrvLabel.Name = "QrvLabel"
        Me.QrvLabel.Size = New System.Drawing.Size(29, 17)
        Me.QrvLabel.TabIndex = 11
        Me.QrvLabel.Text = "OPERATORS ONLINE"
        '
        'DataGridViewParticipants
        '
        Me.DataGridViewParticipants.AllowUserToAddRows = False
        Me.DataGridViewParticipants.AllowUserToDeleteRows = False
        Me.DataGridViewParticipants.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.FromArgb(CType(CType(46, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(63, Byte), Integer))
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        DataGridViewCellStyle4.ForeColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(175, Byte), Integer))
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(46, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(63, Byte), Integer))
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(175, Byte), Integer))
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewParticipants.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.DataGridViewParticipants.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewParticipants.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColumnParticipantCallsign, Me.ColumnParticipantStatus})
        Me.DataGridViewParticipants.ContextMenuStrip = Me.ParticipantContextMenu
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.FromArgb(CType(CType(33, Byte), Integer), CType(CType(37, Byte), Integer), CType(CType(45, Byte), Integer))
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        DataGridViewCellStyle5.ForeColor = System.Drawing.Color.FromArgb(CType(CType(215, Byte), Integer), CType(CType(216, Byte), Integer), CType(CType(222, Byte), Integer))
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(58, Byte), Integer), CType(CType(63, Byte), Integer), CType(CType(76, Byte), Integer))
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(240, Byte), Integer))
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewParticipants.DefaultCellStyle = DataGridViewCellStyle5
        Me.DataGridViewParticipants.Location = New System.Drawing.Point(16, 40)
        Me.DataGridViewParticipants.MultiSelect = False
        Me.DataGridViewParticipants.Name = "DataGridViewParticipants"
        Me.DataGridViewParticipants.ReadOnly = True
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(46, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(63, Byte), Integer))
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(175, Byte), Integer))
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(58, Byte), Integer), CType(CType(63, Byte), Integer), CType(CType(76, Byte), Integer))
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(240, Byte), Integer))
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewParticipants.RowHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.DataGridViewParticipants.RowHeadersVisible = False
        Me.DataGridViewParticipants.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridViewParticipants.Size = New System.Drawing.Size(284, 228)
        Me.DataGridViewParticipants.TabIndex = 10
        '
        'ColumnParticipantCallsign
        '
        Me.ColumnParticipantCallsign.HeaderText = "Callsign/Name"
        Me.ColumnParticipantCallsign.Name = "ColumnParticipantCallsign"
        Me.ColumnParticipantCallsign.ReadOnly = True
        Me.ColumnParticipantCallsign.Width = 140
        '
        'ColumnParticipantStatus
        '
        Me.ColumnParticipantStatus.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ColumnParticipantStatus.HeaderText = "Channel"
        Me.ColumnParticipantStatus.Name = "ColumnParticipantStatus"
        Me.ColumnParticipantStatus.ReadOnly = True
        '
        'ParticipantContextMenu
        '
        Me.MenuItemSafety = New System.Windows.Forms.ToolStripMenuItem("Chat rules & safety...")
        Me.MenuItemReport = New System.Windows.Forms.ToolStripMenuItem("Report...")
        Me.MenuItemBlock = New System.Windows.Forms.ToolStripMenuItem("Block")
        Me.ParticipantContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItemPrivateQso, Me.MenuItemJoinChannel, Me.MenuItemReport, Me.MenuItemBlock, New System.Windows.Forms.ToolStripSeparator(), Me.MenuItemSafety})
        Me.DataGridViewLobbyChat.ContextMenuStrip = Me.ParticipantContextMenu
        Me.ContextMenuStrip = Me.ParticipantContextMenu
        Me.ParticipantContextMenu.Name = "ParticipantContextMenu"
        Me.ParticipantContextMenu.Size = New System.Drawing.Size(183, 26)
        '
        'MenuItemPrivateQso
        '
        Me.MenuItemPrivateQso.Name = "MenuItemPrivateQso"
        Me.MenuItemPrivateQso.Size = New System.Drawing.Size(182, 22)
        Me.MenuItemPrivateQso.Text = "Request private QSO"
        '
        'MenuItemJoinChannel
        '
        Me.MenuItemJoinChannel.Name = "MenuItemJoinChannel"
        Me.MenuItemJoinChannel.Text = "Join channel"
        Me.MenuItemJoinChannel.Visible = False
        '
        'DataGridViewLobbyChat
        '
        Me.DataGridViewLobbyChat.AllowUserToAddRows = False
        Me.DataGridViewLobbyChat.AllowUserToDeleteRows = False
        Me.DataGridViewLobbyChat.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(46, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(63, Byte), Integer))
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(175, Byte), Integer))
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(46, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(63, Byte), Integer))
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(175, Byte), Integer))
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewLobbyChat.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridViewLobbyChat.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewLobbyChat.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColumnUtc, Me.ColumnCallsign, Me.ColumnText})
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.FromArgb(CType(CType(33, Byte), Integer), CType(CType(37, Byte), Integer), CType(CType(45, Byte), Integer))
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        DataGridViewCellStyle6.ForeColor = System.Drawing.Color.FromArgb(CType(CType(215, Byte), Integer), CType(CType(216, Byte), Integer), CType(CType(222, Byte), Integer))
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(58, Byte), Integer), CType(CType(63, Byte), Integer), CType(CType(76, Byte), Integer))
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(240, Byte), Integer))
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewLobbyChat.DefaultCellStyle = DataGridViewCellStyle6
        Me.DataGridViewLobbyChat.Location = New System.Drawing.Point(16, 40)
        Me.DataGridViewLobbyChat.MultiSelect = False
        Me.DataGridViewLobbyChat.Name = "DataGridViewLobbyChat"
        Me.DataGridViewLobbyChat.ReadOnly = True
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.FromArgb(CType(CType(46, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(63, Byte), Integer))
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(175, Byte), Integer))
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(58, Byte), Integer), CType(CType(63, Byte), Integer), CType(CType(76, Byte), Integer))
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(240, Byte), Integer))
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewLobbyChat.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.DataGridViewLobbyChat.RowHeadersVisible = False
        Me.DataGridViewLobbyChat.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridViewLobbyChat.Size = New System.Drawing.Size(568, 316)
        Me.DataGridViewLobbyChat.TabIndex = 12
        '
        'ColumnUtc
        '
        Me.ColumnUtc.HeaderText = "UTC"
        Me.ColumnUtc.Name = "ColumnUtc"
        Me.ColumnUtc.ReadOnly = True
        Me.ColumnUtc.Width = 60
        '
        'ColumnCallsign
        '
        Me.ColumnCallsign.HeaderText = "Callsign/Name"
        Me.ColumnCallsign.Name = "ColumnCallsign"
        Me.ColumnCallsign.ReadOnly = True
        Me.ColumnCallsign.Width = 120
        '
        'ColumnText
        '
        Me.ColumnText.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ColumnText.HeaderText = "Text"
        Me.ColumnText.Name = "ColumnText"
        Me.ColumnText.ReadOnly = True
        '
        'TBSend
        '
        Me.TBSend.Font = New System.Drawing.Font("Segoe UI", 15.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.TBSend.Location = New System.Drawing.Point(16, 380)
        Me.TBSend.MaxLength = 50
        Me.TBSend.Name = "TBSend"
        Me.TBSend.Size = New System.Drawing.Size(474, 27)
        Me.TBSend.TabIndex = 13
        Me.TBSend.TabStop = True
        '
        'BtnSend
        '
        Me.BtnSend.Location = New System.Drawing.Point(498, 376)
        Me.BtnSend.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnSend.Name = "BtnSend"
        Me.BtnSend.Size = New System.Drawing.Size(86, 36)
        Me.BtnSend.TabIndex = 14
        Me.BtnSend.Caption = "Send"
        '
        'MaterialLabel1
        '
        Me.MaterialLabel1.AutoSize = True
        Me.MaterialLabel1.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.MaterialLabel1.Location = New System.Drawing.Point(16, 12)
        Me.MaterialLabel1.Name = "MaterialLabel1"
        Me.MaterialLabel1.Size = New System.Drawing.Size(29, 17)
        Me.MaterialLabel1.TabIndex = 15
        Me.MaterialLabel1.Text = "LOBBY TRAFFIC"
        '
        'TBNewChannelName
        '
        Me.TBNewChannelName.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.TBNewChannelName.Font = New System.Drawing.Font("Segoe UI", 15.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.TBNewChannelName.Location = New System.Drawing.Point(16, 108)
        Me.TBNewChannelName.MaxLength = 128
        Me.TBNewChannelName.Name = "TBNewChannelName"
        Me.TBNewChannelName.Size = New System.Drawing.Size(412, 27)
        Me.TBNewChannelName.TabIndex = 16
        Me.TBNewChannelName.TabStop = True
        '
        'LabelCreate
        '
        Me.LabelCreate.AutoSize = True
        Me.LabelCreate.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.LabelCreate.Location = New System.Drawing.Point(16, 80)
        Me.LabelCreate.Name = "LabelCreate"
        Me.LabelCreate.Size = New System.Drawing.Size(149, 17)
        Me.LabelCreate.TabIndex = 17
        Me.LabelCreate.Text = "CREATE A ROOM"
        '
        'BtnCreateAndJoin
        '
        Me.BtnCreateAndJoin.Location = New System.Drawing.Point(440, 104)
        Me.BtnCreateAndJoin.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnCreateAndJoin.Name = "BtnCreateAndJoin"
        Me.BtnCreateAndJoin.Size = New System.Drawing.Size(200, 36)
        Me.BtnCreateAndJoin.TabIndex = 18
        Me.BtnCreateAndJoin.Caption = "Create & join"
        '
        'BtnRequestPrivateQso
        '
        Me.BtnRequestPrivateQso.Location = New System.Drawing.Point(16, 284)
        Me.BtnRequestPrivateQso.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnRequestPrivateQso.Name = "BtnRequestPrivateQso"
        Me.BtnRequestPrivateQso.Size = New System.Drawing.Size(284, 36)
        Me.BtnRequestPrivateQso.TabIndex = 32
        Me.BtnRequestPrivateQso.Caption = "Request private QSO"
        '
        'PnlPrivateQsoBanner
        '
        Me.PnlPrivateQsoBanner.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(22, Byte), Integer))
        Me.PnlPrivateQsoBanner.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PnlPrivateQsoBanner.Controls.Add(Me.LblPrivateQsoBannerText)
        Me.PnlPrivateQsoBanner.Controls.Add(Me.BtnPrivateQsoAccept)
        Me.PnlPrivateQsoBanner.Controls.Add(Me.BtnPrivateQsoDecline)
        Me.PnlPrivateQsoBanner.Location = New System.Drawing.Point(16, 334)
        Me.PnlPrivateQsoBanner.Name = "PnlPrivateQsoBanner"
        Me.PnlPrivateQsoBanner.Size = New System.Drawing.Size(284, 84)
        Me.PnlPrivateQsoBanner.TabIndex = 31
        Me.PnlPrivateQsoBanner.Visible = False
        '
        'LblPrivateQsoBannerText
        '
        Me.LblPrivateQsoBannerText.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LblPrivateQsoBannerText.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(130, Byte), Integer))
        Me.LblPrivateQsoBannerText.Location = New System.Drawing.Point(8, 6)
        Me.LblPrivateQsoBannerText.Name = "LblPrivateQsoBannerText"
        Me.LblPrivateQsoBannerText.Size = New System.Drawing.Size(266, 24)
        Me.LblPrivateQsoBannerText.TabIndex = 0
        Me.LblPrivateQsoBannerText.Text = "Private QSO request"
        '
        'BtnPrivateQsoAccept
        '
        Me.BtnPrivateQsoAccept.Location = New System.Drawing.Point(8, 40)
        Me.BtnPrivateQsoAccept.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnPrivateQsoAccept.Name = "BtnPrivateQsoAccept"
        Me.BtnPrivateQsoAccept.Size = New System.Drawing.Size(124, 34)
        Me.BtnPrivateQsoAccept.TabIndex = 1
        Me.BtnPrivateQsoAccept.Caption = "Accept"
        '
        'BtnPrivateQsoDecline
        '
        Me.BtnPrivateQsoDecline.Location = New System.Drawing.Point(142, 40)
        Me.BtnPrivateQsoDecline.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.BtnPrivateQsoDecline.Name = "BtnPrivateQsoDecline"
        Me.BtnPrivateQsoDecline.Size = New System.Drawing.Size(124, 34)
        Me.BtnPrivateQsoDecline.TabIndex = 2
        Me.BtnPrivateQsoDecline.Caption = "Decline"
        '
        'FormChatSelection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(960, 664)
        '
        'OperatorCard
        '
        Me.OperatorCard.Name = "OperatorCard"
        Me.OperatorCard.Location = New System.Drawing.Point(16, 60)
        Me.OperatorCard.Size = New System.Drawing.Size(260, 146)
        Me.OperatorCard.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left
        Me.OperatorCard.Controls.Add(Me.LabelCallsign)
        Me.OperatorCard.Controls.Add(Me.TextBoxCallsign)
        Me.OperatorCard.Controls.Add(Me.BtnLogin)
        Me.OperatorCard.Controls.Add(Me.BtnDisconnect)
        Me.Controls.Add(Me.OperatorCard)
        '
        'RoomsCard
        '
        Me.RoomsCard.Name = "RoomsCard"
        Me.RoomsCard.Location = New System.Drawing.Point(288, 60)
        Me.RoomsCard.Size = New System.Drawing.Size(656, 146)
        Me.RoomsCard.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left
        Me.RoomsCard.Controls.Add(Me.LabelFrequency)
        Me.RoomsCard.Controls.Add(Me.ComboBoxFrequency)
        Me.RoomsCard.Controls.Add(Me.ButtonJoin)
        Me.RoomsCard.Controls.Add(Me.BtnShare)
        Me.RoomsCard.Controls.Add(Me.LabelCreate)
        Me.RoomsCard.Controls.Add(Me.TBNewChannelName)
        Me.RoomsCard.Controls.Add(Me.BtnCreateAndJoin)
        Me.Controls.Add(Me.RoomsCard)
        '
        'LobbyCard
        '
        Me.LobbyCard.Name = "LobbyCard"
        Me.LobbyCard.Location = New System.Drawing.Point(16, 218)
        Me.LobbyCard.Size = New System.Drawing.Size(600, 430)
        Me.LobbyCard.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left
        Me.LobbyCard.Controls.Add(Me.MaterialLabel1)
        Me.LobbyCard.Controls.Add(Me.DataGridViewLobbyChat)
        Me.LobbyCard.Controls.Add(Me.TBSend)
        Me.LobbyCard.Controls.Add(Me.BtnSend)
        Me.Controls.Add(Me.LobbyCard)
        '
        'PeopleCard
        '
        Me.PeopleCard.Name = "PeopleCard"
        Me.PeopleCard.Location = New System.Drawing.Point(628, 218)
        Me.PeopleCard.Size = New System.Drawing.Size(316, 430)
        Me.PeopleCard.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left
        Me.PeopleCard.Controls.Add(Me.QrvLabel)
        Me.PeopleCard.Controls.Add(Me.DataGridViewParticipants)
        Me.PeopleCard.Controls.Add(Me.BtnRequestPrivateQso)
        Me.PeopleCard.Controls.Add(Me.PnlPrivateQsoBanner)
        Me.Controls.Add(Me.PeopleCard)
        '
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.DoubleBuffered = True
        Me.MaximizeBox = False
        Me.Name = "FormChatSelection"
        Me.Padding = New System.Windows.Forms.Padding(3, 46, 3, 3)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "CQ frequency"
        CType(Me.DataGridViewParticipants, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ParticipantContextMenu.ResumeLayout(False)
        CType(Me.DataGridViewLobbyChat, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PnlPrivateQsoBanner.ResumeLayout(False)
        Me.OperatorCard.ResumeLayout(False)
        Me.OperatorCard.PerformLayout()
        Me.RoomsCard.ResumeLayout(False)
        Me.RoomsCard.PerformLayout()
        Me.LobbyCard.ResumeLayout(False)
        Me.LobbyCard.PerformLayout()
        Me.PeopleCard.ResumeLayout(False)
        Me.PeopleCard.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
