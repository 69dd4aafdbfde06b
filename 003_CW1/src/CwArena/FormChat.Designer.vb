Namespace CW1
Partial Class FormChat
    Inherits ClassRemoteControlV2FormBase

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim DataGridViewCellStyle1 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As DataGridViewCellStyle = New DataGridViewCellStyle()
        DataGridViewParticipants = New DataGridView()
        ColumnParticipantCallsign = New DataGridViewTextBoxColumn()
        ColumnParticipantStatus = New DataGridViewTextBoxColumn()
        ColumnParticipantTone = New DataGridViewTextBoxColumn()
        ButtonSend = New ClassRemoteControlV2RigButton()
        CheckBoxPrivate = New ClassRemoteControlV2CheckBox()
        LabelParticipants = New Label()
        DataGridViewChat = New DataGridView()
        ColumnUtc = New DataGridViewTextBoxColumn()
        ColumnCallsign = New DataGridViewTextBoxColumn()
        ColumnText = New DataGridViewTextBoxColumn()
        ChatContextMenu = New ContextMenuStrip(components)
        MenuItemQsy = New ToolStripMenuItem()
        MenuItemSafety = New ToolStripMenuItem("Chat rules & safety...")
        MenuItemReport = New ToolStripMenuItem("Report...")
        MenuItemBlock = New ToolStripMenuItem("Block")
        BtnCQ = New ClassRemoteControlV2RigButton()
        ComboBoxFrequency = New ComboBox()
        LabelFrequency = New Label()
        CBPlayMessagesAsCW = New ClassRemoteControlV2CheckBox()
        CBNoMessageOutput = New ClassRemoteControlV2CheckBox()
        ComboBoxWPM = New ComboBox()
        ComboBoxFarnsworth = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel),
            .Location = New Point(550, 104),
            .Size = New Size(112, 26),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left,
            .AccessibleName = "Farnsworth effective WPM"
        }
        LabelFarnsworth = New Label() With {
            .Text = "FARNSWORTH",
            .AutoSize = True,
            .Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel),
            .Location = New Point(550, 78),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }
        LabelWPM = New Label()
        LblLogHeader = New Label()
        BtnStop = New ClassRemoteControlV2RigButton()
        BtnShare = New ClassRemoteControlV2RigButton()
        BtnDisconnect = New ClassRemoteControlV2RigButton()
        BtnRoomSettings = New ClassRemoteControlV2RigButton()
        CBAdminAllOthersListen = New ClassRemoteControlV2CheckBox()
        CBUseBoxAudio = New ClassRemoteControlV2CheckBox()
        TextBoxMessage = New TextBox()
        DecodedTextToolTip = New ToolTip(components)
        DecodedTextToolTip.InitialDelay = 0
        DecodedTextToolTip.ReshowDelay = 0
        DecodedTextToolTip.AutoPopDelay = 30000
        DecodedTextToolTip.UseAnimation = False
        DecodedTextToolTip.UseFading = False
        DataGridViewChat.ShowCellToolTips = False
        CType(DataGridViewParticipants, ComponentModel.ISupportInitialize).BeginInit()
        CType(DataGridViewChat, ComponentModel.ISupportInitialize).BeginInit()
        ChatContextMenu.SuspendLayout()
        TrafficCard = New ClassRemoteControlV2CardPanel()
        TrafficCard.SuspendLayout()
        ParticipantsCard = New ClassRemoteControlV2CardPanel()
        ParticipantsCard.SuspendLayout()
        ControlsCard = New ClassRemoteControlV2CardPanel()
        BoxKeyerPanel = New ClassBoxKeyerPanel()
        ControlsCard.SuspendLayout()
        SuspendLayout()
        ' 
        ' DataGridViewParticipants
        ' 
        DataGridViewParticipants.AllowUserToAddRows = False
        DataGridViewParticipants.AllowUserToDeleteRows = False
        DataGridViewParticipants.BackgroundColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DataGridViewCellStyle1.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = Color.FromArgb(CByte(46), CByte(51), CByte(63))
        DataGridViewCellStyle1.Font = New Font("Segoe UI", 10F)
        DataGridViewCellStyle1.ForeColor = Color.FromArgb(CByte(170), CByte(170), CByte(175))
        DataGridViewCellStyle1.SelectionBackColor = Color.FromArgb(CByte(46), CByte(51), CByte(63))
        DataGridViewCellStyle1.SelectionForeColor = Color.FromArgb(CByte(170), CByte(170), CByte(175))
        DataGridViewCellStyle1.WrapMode = DataGridViewTriState.True
        DataGridViewParticipants.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        DataGridViewParticipants.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewParticipants.Columns.AddRange(New DataGridViewColumn() {ColumnParticipantCallsign, ColumnParticipantStatus, ColumnParticipantTone})
        DataGridViewCellStyle2.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = Color.FromArgb(CByte(33), CByte(37), CByte(45))
        DataGridViewCellStyle2.Font = New Font("Segoe UI", 10F)
        DataGridViewCellStyle2.ForeColor = Color.FromArgb(CByte(215), CByte(216), CByte(222))
        DataGridViewCellStyle2.SelectionBackColor = Color.FromArgb(CByte(58), CByte(63), CByte(76))
        DataGridViewCellStyle2.SelectionForeColor = Color.FromArgb(CByte(235), CByte(236), CByte(240))
        DataGridViewCellStyle2.WrapMode = DataGridViewTriState.False
        DataGridViewParticipants.DefaultCellStyle = DataGridViewCellStyle2
        DataGridViewParticipants.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        DataGridViewParticipants.Location = New Point(16, 40)
        DataGridViewParticipants.MultiSelect = False
        DataGridViewParticipants.Name = "DataGridViewParticipants"
        DataGridViewParticipants.ReadOnly = True
        DataGridViewCellStyle3.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = Color.FromArgb(CByte(46), CByte(51), CByte(63))
        DataGridViewCellStyle3.Font = New Font("Segoe UI", 10F)
        DataGridViewCellStyle3.ForeColor = Color.FromArgb(CByte(170), CByte(170), CByte(175))
        DataGridViewCellStyle3.SelectionBackColor = Color.FromArgb(CByte(46), CByte(51), CByte(63))
        DataGridViewCellStyle3.SelectionForeColor = Color.FromArgb(CByte(170), CByte(170), CByte(175))
        DataGridViewCellStyle3.WrapMode = DataGridViewTriState.True
        DataGridViewParticipants.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        DataGridViewParticipants.RowHeadersVisible = False
        DataGridViewParticipants.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridViewParticipants.Size = New Size(256, 414)
        DataGridViewParticipants.TabIndex = 1
        ' 
        ' ColumnParticipantCallsign
        ' 
        ColumnParticipantCallsign.HeaderText = "Call/Name"
        ColumnParticipantCallsign.Name = "ColumnParticipantCallsign"
        ColumnParticipantCallsign.ReadOnly = True
        ColumnParticipantCallsign.Width = 90
        ' 
        ' ColumnParticipantStatus
        ' 
        ColumnParticipantStatus.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        ColumnParticipantStatus.HeaderText = "Status"
        ColumnParticipantStatus.Name = "ColumnParticipantStatus"
        ColumnParticipantStatus.ReadOnly = True
        ' 
        ' ColumnParticipantTone
        ' 
        ColumnParticipantTone.HeaderText = "(Hz)"
        ColumnParticipantTone.Name = "ColumnParticipantTone"
        ColumnParticipantTone.ReadOnly = True
        ColumnParticipantTone.Width = 40
        ' 
        ' ButtonSend
        ' 
        ButtonSend.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        ButtonSend.Location = New Point(556, 408)
        ButtonSend.Margin = New Padding(4, 6, 4, 6)
        ButtonSend.Name = "ButtonSend"
        ButtonSend.Size = New Size(96, 38)
        ButtonSend.TabIndex = 3
        ButtonSend.Caption = "Send"
        ' 
        ' CheckBoxPrivate
        ' 
        CheckBoxPrivate.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        CheckBoxPrivate.AutoSize = True
        CheckBoxPrivate.Location = New Point(442, 32)
        CheckBoxPrivate.Margin = New Padding(0)
        CheckBoxPrivate.Name = "CheckBoxPrivate"
        CheckBoxPrivate.Size = New Size(100, 37)
        CheckBoxPrivate.TabIndex = 4
        CheckBoxPrivate.Text = "Private"
        CheckBoxPrivate.UseVisualStyleBackColor = True
        ' 
        ' LabelParticipants
        ' 
        LabelParticipants.AutoSize = True
        LabelParticipants.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        LabelParticipants.Location = New Point(16, 12)
        LabelParticipants.Name = "LabelParticipants"
        LabelParticipants.Size = New Size(29, 17)
        LabelParticipants.TabIndex = 5
        LabelParticipants.Text = "PARTICIPANTS"
        LabelParticipants.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' DataGridViewChat
        ' 
        DataGridViewChat.AllowUserToAddRows = False
        DataGridViewChat.AllowUserToDeleteRows = False
        DataGridViewChat.BackgroundColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DataGridViewCellStyle4.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = Color.FromArgb(CByte(46), CByte(51), CByte(63))
        DataGridViewCellStyle4.Font = New Font("Segoe UI", 10F)
        DataGridViewCellStyle4.ForeColor = Color.FromArgb(CByte(170), CByte(170), CByte(175))
        DataGridViewCellStyle4.SelectionBackColor = Color.FromArgb(CByte(46), CByte(51), CByte(63))
        DataGridViewCellStyle4.SelectionForeColor = Color.FromArgb(CByte(170), CByte(170), CByte(175))
        DataGridViewCellStyle4.WrapMode = DataGridViewTriState.True
        DataGridViewChat.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        DataGridViewChat.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewChat.Columns.AddRange(New DataGridViewColumn() {ColumnUtc, ColumnCallsign, ColumnText})
        DataGridViewChat.ContextMenuStrip = ChatContextMenu
        DataGridViewCellStyle5.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = Color.FromArgb(CByte(33), CByte(37), CByte(45))
        DataGridViewCellStyle5.Font = New Font("Segoe UI", 10F)
        DataGridViewCellStyle5.ForeColor = Color.FromArgb(CByte(215), CByte(216), CByte(222))
        DataGridViewCellStyle5.SelectionBackColor = Color.FromArgb(CByte(58), CByte(63), CByte(76))
        DataGridViewCellStyle5.SelectionForeColor = Color.FromArgb(CByte(235), CByte(236), CByte(240))
        DataGridViewCellStyle5.WrapMode = DataGridViewTriState.False
        DataGridViewChat.DefaultCellStyle = DataGridViewCellStyle5
        DataGridViewChat.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        DataGridViewChat.Location = New Point(16, 40)
        DataGridViewChat.MultiSelect = False
        DataGridViewChat.Name = "DataGridViewChat"
        DataGridViewChat.ReadOnly = True
        DataGridViewCellStyle6.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = Color.FromArgb(CByte(46), CByte(51), CByte(63))
        DataGridViewCellStyle6.Font = New Font("Segoe UI", 10F)
        DataGridViewCellStyle6.ForeColor = Color.FromArgb(CByte(170), CByte(170), CByte(175))
        DataGridViewCellStyle6.SelectionBackColor = Color.FromArgb(CByte(46), CByte(51), CByte(63))
        DataGridViewCellStyle6.SelectionForeColor = Color.FromArgb(CByte(170), CByte(170), CByte(175))
        DataGridViewCellStyle6.WrapMode = DataGridViewTriState.True
        DataGridViewChat.RowHeadersDefaultCellStyle = DataGridViewCellStyle6
        DataGridViewChat.RowHeadersVisible = False
        DataGridViewChat.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridViewChat.Size = New Size(636, 348)
        DataGridViewChat.TabIndex = 0
        ' 
        ' ColumnUtc
        ' 
        ColumnUtc.HeaderText = "UTC"
        ColumnUtc.Name = "ColumnUtc"
        ColumnUtc.ReadOnly = True
        ColumnUtc.Width = 60
        ' 
        ' ColumnCallsign
        ' 
        ColumnCallsign.HeaderText = "Callsign"
        ColumnCallsign.Name = "ColumnCallsign"
        ColumnCallsign.ReadOnly = True
        ColumnCallsign.Width = 120
        ' 
        ' ColumnText
        ' 
        ColumnText.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        ColumnText.HeaderText = "Text"
        ColumnText.Name = "ColumnText"
        ColumnText.ReadOnly = True
        ' 
        ' ChatContextMenu
        ' 
        ChatContextMenu.Items.AddRange(New ToolStripItem() {MenuItemQsy, MenuItemReport, MenuItemBlock, New ToolStripSeparator(), MenuItemSafety})
        DataGridViewParticipants.ContextMenuStrip = ChatContextMenu
        ContextMenuStrip = ChatContextMenu
        ChatContextMenu.Name = "ChatContextMenu"
        ChatContextMenu.Size = New Size(97, 26)
        ' 
        ' MenuItemQsy
        ' 
        MenuItemQsy.Name = "MenuItemQsy"
        MenuItemQsy.Size = New Size(96, 22)
        MenuItemQsy.Text = "QSY"
        ' 
        ' BtnCQ
        ' 
        BtnCQ.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        BtnCQ.Location = New Point(246, 32)
        BtnCQ.Margin = New Padding(4, 6, 4, 6)
        BtnCQ.Name = "BtnCQ"
        BtnCQ.Size = New Size(76, 38)
        BtnCQ.TabIndex = 6
        BtnCQ.Caption = "CQ"
        ' 
        ' ComboBoxFrequency
        ' 
        ComboBoxFrequency.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        ComboBoxFrequency.DropDownHeight = 100
        ComboBoxFrequency.DropDownStyle = ComboBoxStyle.DropDownList
        ComboBoxFrequency.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        ComboBoxFrequency.FormattingEnabled = True
        ComboBoxFrequency.IntegralHeight = False
        ComboBoxFrequency.Location = New Point(16, 38)
        ComboBoxFrequency.Margin = New Padding(2)
        ComboBoxFrequency.Name = "ComboBoxFrequency"
        ComboBoxFrequency.Size = New Size(120, 26)
        ComboBoxFrequency.TabIndex = 8
        ' 
        ' LabelFrequency
        ' 
        LabelFrequency.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        LabelFrequency.AutoSize = True
        LabelFrequency.BackColor = Color.Transparent
        LabelFrequency.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        LabelFrequency.Location = New Point(16, 12)
        LabelFrequency.Margin = New Padding(2, 0, 2, 0)
        LabelFrequency.Name = "LabelFrequency"
        LabelFrequency.Size = New Size(78, 17)
        LabelFrequency.TabIndex = 7
        LabelFrequency.Text = "TONE (Hz)"
        ' 
        ' CBPlayMessagesAsCW
        ' 
        CBPlayMessagesAsCW.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        CBPlayMessagesAsCW.AutoSize = True
        CBPlayMessagesAsCW.Checked = True
        CBPlayMessagesAsCW.CheckState = CheckState.Checked
        CBPlayMessagesAsCW.Font = New Font("Segoe UI", 8F)
        CBPlayMessagesAsCW.Location = New Point(382, 96)
        CBPlayMessagesAsCW.Margin = New Padding(0)
        CBPlayMessagesAsCW.Name = "CBPlayMessagesAsCW"
        CBPlayMessagesAsCW.Size = New Size(160, 37)
        CBPlayMessagesAsCW.TabIndex = 9
        CBPlayMessagesAsCW.Text = "Messages as CW"
        CBPlayMessagesAsCW.UseVisualStyleBackColor = True
        ' 
        ' CBNoMessageOutput
        ' 
        CBNoMessageOutput.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        CBNoMessageOutput.AutoSize = True
        CBNoMessageOutput.Font = New Font("Segoe UI", 8F)
        CBNoMessageOutput.Location = New Point(216, 96)
        CBNoMessageOutput.Margin = New Padding(0)
        CBNoMessageOutput.Name = "CBNoMessageOutput"
        CBNoMessageOutput.Size = New Size(148, 37)
        CBNoMessageOutput.TabIndex = 15
        CBNoMessageOutput.Text = "Don't show text "
        CBNoMessageOutput.UseVisualStyleBackColor = True
        ' 
        ' ComboBoxWPM
        ' 
        ComboBoxWPM.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        ComboBoxWPM.DropDownHeight = 100
        ComboBoxWPM.DropDownStyle = ComboBoxStyle.DropDownList
        ComboBoxWPM.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        ComboBoxWPM.FormattingEnabled = True
        ComboBoxWPM.IntegralHeight = False
        ComboBoxWPM.Location = New Point(152, 38)
        ComboBoxWPM.Margin = New Padding(2)
        ComboBoxWPM.Name = "ComboBoxWPM"
        ComboBoxWPM.Size = New Size(76, 26)
        ComboBoxWPM.TabIndex = 11
        ' 
        ' LabelWPM
        ' 
        LabelWPM.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        LabelWPM.AutoSize = True
        LabelWPM.BackColor = Color.Transparent
        LabelWPM.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        LabelWPM.Location = New Point(152, 12)
        LabelWPM.Name = "LabelWPM"
        LabelWPM.Size = New Size(38, 17)
        LabelWPM.TabIndex = 10
        LabelWPM.Text = "PLAYBACK WPM"
        ' 
        ' LblLogHeader
        ' 
        LblLogHeader.AutoSize = True
        LblLogHeader.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        LblLogHeader.Location = New Point(16, 12)
        LblLogHeader.Name = "LblLogHeader"
        LblLogHeader.Size = New Size(29, 17)
        LblLogHeader.TabIndex = 12
        LblLogHeader.Text = "ROOM TRAFFIC"
        LblLogHeader.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' BtnStop
        ' 
        BtnStop.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        BtnStop.Location = New Point(334, 32)
        BtnStop.Margin = New Padding(4, 6, 4, 6)
        BtnStop.Name = "BtnStop"
        BtnStop.Size = New Size(86, 38)
        BtnStop.TabIndex = 13
        BtnStop.Caption = "STOP"
        ' 
        ' BtnShare
        ' 
        BtnShare.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        BtnShare.Location = New Point(844, 32)
        BtnShare.Margin = New Padding(4, 6, 4, 6)
        BtnShare.Name = "BtnShare"
        BtnShare.Size = New Size(108, 38)
        BtnShare.TabIndex = 18
        BtnShare.Caption = "Share room"
        ' 
        ' BtnDisconnect
        ' 
        BtnDisconnect.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        BtnDisconnect.Location = New Point(724, 32)
        BtnDisconnect.Name = "BtnDisconnect"
        BtnDisconnect.Size = New Size(108, 38)
        BtnDisconnect.TabIndex = 19
        BtnDisconnect.Caption = "Disconnect"
        ' 
        ' CBAdminAllOthersListen
        ' 
        CBAdminAllOthersListen.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        CBAdminAllOthersListen.AutoSize = True
        CBAdminAllOthersListen.Location = New Point(16, 96)
        CBAdminAllOthersListen.Margin = New Padding(0)
        CBAdminAllOthersListen.Name = "CBAdminAllOthersListen"
        CBAdminAllOthersListen.Size = New Size(186, 37)
        CBAdminAllOthersListen.TabIndex = 14
        CBAdminAllOthersListen.Text = "All others listen only"
        CBAdminAllOthersListen.UseVisualStyleBackColor = True
        ' 
        ' CBUseBoxAudio
        ' 
        CBUseBoxAudio.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        CBUseBoxAudio.AutoSize = True
        CBUseBoxAudio.Font = New Font("Segoe UI", 8F)
        CBUseBoxAudio.Location = New Point(550, 32)
        CBUseBoxAudio.Margin = New Padding(0)
        CBUseBoxAudio.Name = "CBUseBoxAudio"
        CBUseBoxAudio.Size = New Size(160, 37)
        CBUseBoxAudio.TabIndex = 17
        CBUseBoxAudio.Text = "Box audio"
        CBUseBoxAudio.AccessibleDescription = "Plays messages and keyed CW through the Box. Unchecked uses PC audio."
        CBUseBoxAudio.UseVisualStyleBackColor = True
        ' 
        ' TextBoxMessage
        ' 
        TextBoxMessage.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        TextBoxMessage.CharacterCasing = CharacterCasing.Normal
        TextBoxMessage.HideSelection = True
        TextBoxMessage.Location = New Point(16, 414)
        TextBoxMessage.MaxLength = 500
        TextBoxMessage.Multiline = False
        TextBoxMessage.Name = "TextBoxMessage"
        TextBoxMessage.ReadOnly = False
        TextBoxMessage.ScrollBars = ScrollBars.None
        TextBoxMessage.ShortcutsEnabled = True
        TextBoxMessage.Size = New Size(528, 30)
        TextBoxMessage.TabIndex = 16
        TextBoxMessage.TabStop = True
        TextBoxMessage.TextAlign = HorizontalAlignment.Left
        ' 
        ' FormChat
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(ChatTrimCount, 708)
        ' 
        ' TrafficCard
        ' 
        TrafficCard.Name = "TrafficCard"
        TrafficCard.Location = New Point(16, 60)
        TrafficCard.Size = New Size(668, 470)
        TrafficCard.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        TrafficCard.Controls.Add(LblLogHeader)
        TrafficCard.Controls.Add(DataGridViewChat)
        TrafficCard.Controls.Add(TextBoxMessage)
        TrafficCard.Controls.Add(ButtonSend)
        Controls.Add(TrafficCard)
        ' 
        ' ParticipantsCard
        ' 
        ParticipantsCard.Name = "ParticipantsCard"
        ParticipantsCard.Location = New Point(696, 60)
        ParticipantsCard.Size = New Size(288, 470)
        ParticipantsCard.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        ParticipantsCard.Controls.Add(LabelParticipants)
        BtnRoomSettings.Name = "BtnRoomSettings"
        BtnRoomSettings.Caption = "Room settings"
        BtnRoomSettings.Location = New Point(144, 4)
        BtnRoomSettings.Size = New Size(128, 32)
        BtnRoomSettings.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        BtnRoomSettings.Visible = False
        ParticipantsCard.Controls.Add(BtnRoomSettings)
        ParticipantsCard.Controls.Add(DataGridViewParticipants)
        Controls.Add(ParticipantsCard)
        ' 
        ' ControlsCard
        ' 
        ControlsCard.Name = "ControlsCard"
        ControlsCard.Location = New Point(16, 542)
        ControlsCard.Size = New Size(968, 150)
        ControlsCard.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        BoxKeyerPanel.Name = "BoxKeyerPanel"
        BoxKeyerPanel.Location = New Point(682, 94)
        BoxKeyerPanel.Size = New Size(270, 34)
        BoxKeyerPanel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        ControlsCard.Controls.Add(BoxKeyerPanel)
        ControlsCard.Controls.Add(LabelFrequency)
        ControlsCard.Controls.Add(ComboBoxFrequency)
        ControlsCard.Controls.Add(LabelWPM)
        ControlsCard.Controls.Add(ComboBoxWPM)
        ControlsCard.Controls.Add(ComboBoxFarnsworth)
        ControlsCard.Controls.Add(LabelFarnsworth)
        ControlsCard.Controls.Add(BtnCQ)
        ControlsCard.Controls.Add(BtnStop)
        ControlsCard.Controls.Add(BtnShare)
        ControlsCard.Controls.Add(BtnDisconnect)
        ControlsCard.Controls.Add(CheckBoxPrivate)
        ControlsCard.Controls.Add(CBAdminAllOthersListen)
        ControlsCard.Controls.Add(CBNoMessageOutput)
        ControlsCard.Controls.Add(CBPlayMessagesAsCW)
        ControlsCard.Controls.Add(CBUseBoxAudio)
        Controls.Add(ControlsCard)
        MinimumSize = New Size(ChatTrimCount, 620)
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DoubleBuffered = True
        MaximizeBox = False
        Name = "FormChat"
        Padding = New Padding(3, 46, 3, 3)
        Text = "QRV"
        CType(DataGridViewParticipants, ComponentModel.ISupportInitialize).EndInit()
        CType(DataGridViewChat, ComponentModel.ISupportInitialize).EndInit()
        ChatContextMenu.ResumeLayout(False)
        TrafficCard.ResumeLayout(False)
        TrafficCard.PerformLayout()
        ParticipantsCard.ResumeLayout(False)
        ParticipantsCard.PerformLayout()
        ControlsCard.ResumeLayout(False)
        ControlsCard.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
End Namespace
