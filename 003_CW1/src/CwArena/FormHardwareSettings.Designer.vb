Namespace CW1
Partial Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart4()
        'cmbKey5
        '
        Me.cmbKey5.DropDownHeight = 301
        Me.cmbKey5.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbKey5.DropDownWidth = 121
        Me.cmbKey5.Font = New Drawing.Font("Microsoft Sans Serif", 14!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.cmbKey5.FormattingEnabled = True
        Me.cmbKey5.IntegralHeight = False
        Me.cmbKey5.Location = New Drawing.Point(715, 15)
        Me.cmbKey5.MaxDropDownItems = 10
        Me.cmbKey5.Name = "cmbKey5"
        Me.cmbKey5.Size = New Drawing.Size(S3_RESTART_POLL_MS, 49)
        Me.cmbKey5.TabIndex = 103
        Me.cmbKey5.Visible = False
        '
        'lblKey6
        '
        Me.lblKey6.AutoSize = True
        Me.lblKey6.Font = New Drawing.Font("Segoe UI", 13.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.lblKey6.Location = New Drawing.Point(500, 82)
        Me.lblKey6.Name = "lblKey6"
        Me.lblKey6.Size = New Drawing.Size(195, 17)
        Me.lblKey6.TabIndex = 104
        Me.lblKey6.Text = "KEY6 (default: sidetone volume):"
        Me.lblKey6.Visible = False
        '
        'cmbKey6
        '
        Me.cmbKey6.DropDownHeight = 301
        Me.cmbKey6.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbKey6.DropDownWidth = 121
        Me.cmbKey6.Font = New Drawing.Font("Microsoft Sans Serif", 14!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.cmbKey6.FormattingEnabled = True
        Me.cmbKey6.IntegralHeight = False
        Me.cmbKey6.Location = New Drawing.Point(715, 75)
        Me.cmbKey6.MaxDropDownItems = 10
        Me.cmbKey6.Name = "cmbKey6"
        Me.cmbKey6.Size = New Drawing.Size(S3_RESTART_POLL_MS, 49)
        Me.cmbKey6.TabIndex = 105
        Me.cmbKey6.Visible = False
        '
        'txtMacro3
        '
        Me.txtMacro3.AutoCompleteMode = AutoCompleteMode.None
        Me.txtMacro3.AutoCompleteSource = AutoCompleteSource.None
        Me.txtMacro3.CharacterCasing = CharacterCasing.Normal
        Me.txtMacro3.Font = New Drawing.Font("Microsoft Sans Serif", 16.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.txtMacro3.HideSelection = True
        SetPlaceholderText(Me.txtMacro3, "Macro 3 text (max 50 chars)")
        Me.txtMacro3.Location = New Drawing.Point(15, 275)
        Me.txtMacro3.MaxLength = 50
        Me.txtMacro3.Name = "txtMacro3"
        Me.txtMacro3.PasswordChar = ChrW(0)
        Me.txtMacro3.ReadOnly = False
        Me.txtMacro3.RightToLeft = RightToLeft.No
        Me.txtMacro3.SelectedText = ""
        Me.txtMacro3.SelectionLength = 0
        Me.txtMacro3.SelectionStart = 0
        Me.txtMacro3.ShortcutsEnabled = True
        Me.txtMacro3.Size = New Drawing.Size(440, 48)
        Me.txtMacro3.TabIndex = 106
        Me.txtMacro3.TabStop = False
        Me.txtMacro3.TextAlign = HorizontalAlignment.Left
        Me.txtMacro3.UseSystemPasswordChar = False
        Me.txtMacro3.Visible = False
        '
        'btnMacro3Set
        '
        Me.btnMacro3Set.Location = New Drawing.Point(470, 280)
        Me.btnMacro3Set.Margin = New Padding(4, 6, 4, 6)
        Me.btnMacro3Set.Name = "btnMacro3Set"
        Me.btnMacro3Set.Size = New Drawing.Size(64, 36)
        Me.btnMacro3Set.TabIndex = 107
        Me.btnMacro3Set.Caption = "SET"
        Me.btnMacro3Set.Visible = False
        '
        'btnMacro3Clear
        '
        Me.btnMacro3Clear.Location = New Drawing.Point(SIDETONE_MIN_HZ_BOX, 280)
        Me.btnMacro3Clear.Margin = New Padding(4, 6, 4, 6)
        Me.btnMacro3Clear.Name = "btnMacro3Clear"
        Me.btnMacro3Clear.Size = New Drawing.Size(66, 36)
        Me.btnMacro3Clear.TabIndex = 108
        Me.btnMacro3Clear.Caption = "CLEAR"
        Me.btnMacro3Clear.Visible = False
        '
        'txtMacro4
        '
        Me.txtMacro4.AutoCompleteMode = AutoCompleteMode.None
        Me.txtMacro4.AutoCompleteSource = AutoCompleteSource.None
        Me.txtMacro4.CharacterCasing = CharacterCasing.Normal
        Me.txtMacro4.Font = New Drawing.Font("Microsoft Sans Serif", 16.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.txtMacro4.HideSelection = True
        SetPlaceholderText(Me.txtMacro4, "Macro 4 text (max 50 chars)")
        Me.txtMacro4.Location = New Drawing.Point(15, 340)
        Me.txtMacro4.MaxLength = 50
        Me.txtMacro4.Name = "txtMacro4"
        Me.txtMacro4.PasswordChar = ChrW(0)
        Me.txtMacro4.ReadOnly = False
        Me.txtMacro4.RightToLeft = RightToLeft.No
        Me.txtMacro4.SelectedText = ""
        Me.txtMacro4.SelectionLength = 0
        Me.txtMacro4.SelectionStart = 0
        Me.txtMacro4.ShortcutsEnabled = True
        Me.txtMacro4.Size = New Drawing.Size(440, 48)
        Me.txtMacro4.TabIndex = 109
        Me.txtMacro4.TabStop = False
        Me.txtMacro4.TextAlign = HorizontalAlignment.Left
        Me.txtMacro4.UseSystemPasswordChar = False
        Me.txtMacro4.Visible = False
        '
        'btnMacro4Set
        '
        Me.btnMacro4Set.Location = New Drawing.Point(470, 345)
        Me.btnMacro4Set.Margin = New Padding(4, 6, 4, 6)
        Me.btnMacro4Set.Name = "btnMacro4Set"
        Me.btnMacro4Set.Size = New Drawing.Size(64, 36)
        Me.btnMacro4Set.TabIndex = 110
        Me.btnMacro4Set.Caption = "SET"
        Me.btnMacro4Set.Visible = False
        '
        'btnMacro4Clear
        '
        Me.btnMacro4Clear.Location = New Drawing.Point(SIDETONE_MIN_HZ_BOX, 345)
        Me.btnMacro4Clear.Margin = New Padding(4, 6, 4, 6)
        Me.btnMacro4Clear.Name = "btnMacro4Clear"
        Me.btnMacro4Clear.Size = New Drawing.Size(66, 36)
        Me.btnMacro4Clear.TabIndex = 111
        Me.btnMacro4Clear.Caption = "CLEAR"
        Me.btnMacro4Clear.Visible = False
        '
        'tabS3Board
        '
        Me.tabS3Board.BackColor = Drawing.Color.FromArgb(28, 31, 38)
        Me.tabS3Board.Controls.Add(Me.lblS3BoardHeader)
        Me.tabS3Board.Controls.Add(Me.lblS3BoardInfo)
        Me.tabS3Board.Controls.Add(Me.lblS3UsbHeader)
        Me.tabS3Board.Controls.Add(Me.lblS3UsbInfo)
        Me.tabS3Board.Controls.Add(Me.lblS3ButtonsHeader)
        Me.tabS3Board.Controls.Add(Me.lblS3ButtonsInfo)
        Me.tabS3Board.Controls.Add(Me.lblS3LedHeader)
        Me.tabS3Board.Controls.Add(Me.lblS3LedInfo)
        Me.tabS3Board.Controls.Add(Me.btnS3LedRed)
        Me.tabS3Board.Controls.Add(Me.btnS3LedGreen)
        Me.tabS3Board.Controls.Add(Me.btnS3LedBlue)
        Me.tabS3Board.Controls.Add(Me.btnS3LedRestore)
        Me.tabS3Board.Controls.Add(Me.lblS3LedHint)
        Me.tabS3Board.Controls.Add(Me.lblS3UsbAudioHeader)
        Me.tabS3Board.Controls.Add(Me.lblS3UsbAudioInfo)
        Me.tabS3Board.Controls.Add(Me.lblS3UsbAudioNote)
        Me.tabS3Board.Controls.Add(Me.lblS3AudioFxInfo)
        Me.tabS3Board.Controls.Add(Me.lblS3BenchHeader)
        Me.tabS3Board.Controls.Add(Me.lblS3BenchInfo)
        Me.tabS3Board.Controls.Add(Me.lblS3BenchNote)
        Me.tabS3Board.Controls.Add(Me.lblS3Reply)
        Me.tabS3Board.Controls.Add(Me.btnS3Refresh)
        Me.tabS3Board.Location = New Drawing.Point(4, 24)
        Me.tabS3Board.Name = "tabS3Board"
        Me.tabS3Board.Padding = New Padding(3)
        Me.tabS3Board.Size = New Drawing.Size(986, 558)
        Me.tabS3Board.TabIndex = 13
        Me.tabS3Board.Text = "S3 Board"
        '
        ' lblS3BoardHeader
        '
        Me.lblS3BoardHeader.AutoSize = True
        Me.lblS3BoardHeader.Font = New Drawing.Font("Segoe UI", 13.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.lblS3BoardHeader.Location = New Drawing.Point(15, 8)
        Me.lblS3BoardHeader.Name = "lblS3BoardHeader"
        Me.lblS3BoardHeader.Size = New Drawing.Size(90, 19)
        Me.lblS3BoardHeader.TabIndex = 0
        Me.lblS3BoardHeader.Text = "━━ Board ━━"
        '
        ' lblS3BoardInfo
        '
        Me.lblS3BoardInfo.AutoSize = False
        Me.lblS3BoardInfo.Font = New Drawing.Font("Segoe UI", 13.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.lblS3BoardInfo.Location = New Drawing.Point(15, 32)
        Me.lblS3BoardInfo.Name = "lblS3BoardInfo"
        Me.lblS3BoardInfo.Size = New Drawing.Size(465, 130)
        Me.lblS3BoardInfo.TabIndex = 1
        '
        ' lblS3UsbHeader
        '
        Me.lblS3UsbHeader.AutoSize = True
        Me.lblS3UsbHeader.Font = New Drawing.Font("Segoe UI", 13.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.lblS3UsbHeader.Location = New Drawing.Point(15, 170)
        Me.lblS3UsbHeader.Name = "lblS3UsbHeader"
        Me.lblS3UsbHeader.Size = New Drawing.Size(80, 19)
        Me.lblS3UsbHeader.TabIndex = 2
        Me.lblS3UsbHeader.Text = "━━ USB ━━"
        '
        ' lblS3UsbInfo
        '
        Me.lblS3UsbInfo.AutoSize = False
        Me.lblS3UsbInfo.Font = New Drawing.Font("Segoe UI", 13.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.lblS3UsbInfo.Location = New Drawing.Point(15, 194)
        Me.lblS3UsbInfo.Name = "lblS3UsbInfo"
        Me.lblS3UsbInfo.Size = New Drawing.Size(465, LED_TEST_LEVEL)
        Me.lblS3UsbInfo.TabIndex = 3
        '
        ' lblS3ButtonsHeader
        '
        Me.lblS3ButtonsHeader.AutoSize = True
        Me.lblS3ButtonsHeader.Font = New Drawing.Font("Segoe UI", 13.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.lblS3ButtonsHeader.Location = New Drawing.Point(15, 246)
        Me.lblS3ButtonsHeader.Name = "lblS3ButtonsHeader"
        Me.lblS3ButtonsHeader.Size = New Drawing.Size(100, 19)
        Me.lblS3ButtonsHeader.TabIndex = 4
        Me.lblS3ButtonsHeader.Text = "━━ Buttons ━━"
        '
        ' lblS3ButtonsInfo
        '
        Me.lblS3ButtonsInfo.AutoSize = False
        Me.lblS3ButtonsInfo.Font = New Drawing.Font("Segoe UI", 13.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.lblS3ButtonsInfo.Location = New Drawing.Point(15, 270)
        Me.lblS3ButtonsInfo.Name = "lblS3ButtonsInfo"
        Me.lblS3ButtonsInfo.Size = New Drawing.Size(465, 130)
        Me.lblS3ButtonsInfo.TabIndex = 5
        '
        ' lblS3LedHeader
        '
        Me.lblS3LedHeader.AutoSize = True
        Me.lblS3LedHeader.Font = New Drawing.Font("Segoe UI", 13.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.lblS3LedHeader.Location = New Drawing.Point(15, 410)
        Me.lblS3LedHeader.Name = "lblS3LedHeader"
        Me.lblS3LedHeader.Size = New Drawing.Size(230, 19)
        Me.lblS3LedHeader.TabIndex = 6
        Me.lblS3LedHeader.Text = "━━ Status LED test (not saved) ━━"
        '
        ' lblS3LedInfo
        '
        Me.lblS3LedInfo.AutoSize = False
        Me.lblS3LedInfo.Font = New Drawing.Font("Segoe UI", 13.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.lblS3LedInfo.Location = New Drawing.Point(15, 434)
        Me.lblS3LedInfo.Name = "lblS3LedInfo"
        Me.lblS3LedInfo.Size = New Drawing.Size(465, 19)
        Me.lblS3LedInfo.TabIndex = 7
        '
        ' btnS3LedRed
        '
        Me.btnS3LedRed.Location = New Drawing.Point(15, 460)
        Me.btnS3LedRed.Margin = New Padding(4, 6, 4, 6)
        Me.btnS3LedRed.Name = "btnS3LedRed"
        Me.btnS3LedRed.Size = New Drawing.Size(70, 36)
        Me.btnS3LedRed.TabIndex = 8
        Me.btnS3LedRed.Caption = "RED"
        '
        ' btnS3LedGreen
        '
        Me.btnS3LedGreen.Location = New Drawing.Point(93, 460)
        Me.btnS3LedGreen.Margin = New Padding(4, 6, 4, 6)
        Me.btnS3LedGreen.Name = "btnS3LedGreen"
        Me.btnS3LedGreen.Size = New Drawing.Size(76, 36)
        Me.btnS3LedGreen.TabIndex = 9
        Me.btnS3LedGreen.Caption = "GREEN"
        '
        ' btnS3LedBlue
        '
        Me.btnS3LedBlue.Location = New Drawing.Point(177, 460)
        Me.btnS3LedBlue.Margin = New Padding(4, 6, 4, 6)
        Me.btnS3LedBlue.Name = "btnS3LedBlue"
        Me.btnS3LedBlue.Size = New Drawing.Size(70, 36)
        Me.btnS3LedBlue.TabIndex = 10
        Me.btnS3LedBlue.Caption = "BLUE"
        '
        ' btnS3LedRestore
        '
        Me.btnS3LedRestore.Location = New Drawing.Point(255, 460)
        Me.btnS3LedRestore.Margin = New Padding(4, 6, 4, 6)
        Me.btnS3LedRestore.Name = "btnS3LedRestore"
        Me.btnS3LedRestore.Size = New Drawing.Size(90, 36)
        Me.btnS3LedRestore.TabIndex = 11
        Me.btnS3LedRestore.Caption = "RESTORE"
        '
        ' lblS3LedHint
        '
        Me.lblS3LedHint.AutoSize = False
        Me.lblS3LedHint.Font = New Drawing.Font("Segoe UI", 11.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.lblS3LedHint.ForeColor = System.Drawing.Color.Gray
        Me.lblS3LedHint.Location = New Drawing.Point(15, 504)
        Me.lblS3LedHint.Name = "lblS3LedHint"
        Me.lblS3LedHint.Size = New Drawing.Size(465, 34)
        Me.lblS3LedHint.TabIndex = 12
        Me.lblS3LedHint.Text = "Test colours are not saved and are only accepted after the boot light show. RESTO" &
    "RE sets the normal green (0,12,0)."
        '
        ' lblS3UsbAudioHeader
        '
        Me.lblS3UsbAudioHeader.AutoSize = True
        Me.lblS3UsbAudioHeader.Font = New Drawing.Font("Segoe UI", 13.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.lblS3UsbAudioHeader.Location = New Drawing.Point(500, 8)
        Me.lblS3UsbAudioHeader.Name = "lblS3UsbAudioHeader"
        Me.lblS3UsbAudioHeader.Size = New Drawing.Size(150, 19)
        Me.lblS3UsbAudioHeader.TabIndex = 13
        Me.lblS3UsbAudioHeader.Text = "━━ USB sound card ━━"
        '
        ' lblS3UsbAudioInfo
        '
        Me.lblS3UsbAudioInfo.AutoSize = False
        Me.lblS3UsbAudioInfo.Font = New Drawing.Font("Segoe UI", 11.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.lblS3UsbAudioInfo.Location = New Drawing.Point(500, 32)
        Me.lblS3UsbAudioInfo.Name = "lblS3UsbAudioInfo"
        Me.lblS3UsbAudioInfo.Size = New Drawing.Size(470, 128)
        Me.lblS3UsbAudioInfo.TabIndex = 14
        '
        ' lblS3UsbAudioNote
        '
        Me.lblS3UsbAudioNote.AutoSize = False
        Me.lblS3UsbAudioNote.Font = New Drawing.Font("Segoe UI", 11.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.lblS3UsbAudioNote.ForeColor = System.Drawing.Color.Gray
        Me.lblS3UsbAudioNote.Location = New Drawing.Point(500, 164)
        Me.lblS3UsbAudioNote.Name = "lblS3UsbAudioNote"
        Me.lblS3UsbAudioNote.Size = New Drawing.Size(470, 34)
        Me.lblS3UsbAudioNote.TabIndex = 15
        Me.lblS3UsbAudioNote.Text = "Windows volume sliders change the USB stream level and the USB microphone gain. T" &
    "he box's speaker and headphone volume stay on the Audio tab."
        '
        ' lblS3AudioFxInfo
        '
        Me.lblS3AudioFxInfo.AutoSize = False
        Me.lblS3AudioFxInfo.Font = New Drawing.Font("Segoe UI", 11.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.lblS3AudioFxInfo.Location = New Drawing.Point(500, 202)
        Me.lblS3AudioFxInfo.Name = "lblS3AudioFxInfo"
        Me.lblS3AudioFxInfo.Size = New Drawing.Size(470, 32)
        Me.lblS3AudioFxInfo.TabIndex = 21
        Me.lblS3AudioFxInfo.Text = "Windows audio enhancements (USB sound card): checking…"
        '
        ' lblS3BenchHeader
        '
        Me.lblS3BenchHeader.AutoSize = True
        Me.lblS3BenchHeader.Font = New Drawing.Font("Segoe UI", 13.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.lblS3BenchHeader.Location = New Drawing.Point(500, 240)
        Me.lblS3BenchHeader.Name = "lblS3BenchHeader"
        Me.lblS3BenchHeader.Size = New Drawing.Size(210, 19)
        Me.lblS3BenchHeader.TabIndex = 16
        Me.lblS3BenchHeader.Text = "━━ Audio safety (read-only) ━━"
        '
        ' lblS3BenchInfo
        '
        Me.lblS3BenchInfo.AutoSize = False
        Me.lblS3BenchInfo.Font = New Drawing.Font("Segoe UI", 13.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.lblS3BenchInfo.Location = New Drawing.Point(500, 264)
        Me.lblS3BenchInfo.Name = "lblS3BenchInfo"
        Me.lblS3BenchInfo.Size = New Drawing.Size(470, 58)
        Me.lblS3BenchInfo.TabIndex = 17
        '
        ' lblS3BenchNote
        '
        Me.lblS3BenchNote.AutoSize = False
        Me.lblS3BenchNote.Font = New Drawing.Font("Segoe UI", 11.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.lblS3BenchNote.ForeColor = System.Drawing.Color.Gray
        Me.lblS3BenchNote.Location = New Drawing.Point(500, 328)
        Me.lblS3BenchNote.Name = "lblS3BenchNote"
        Me.lblS3BenchNote.Size = New Drawing.Size(470, 76)
        Me.lblS3BenchNote.TabIndex = 18
        Me.lblS3BenchNote.Text = "The S3 keeps its speaker amplifier off until the audio clocks are confirmed and a " &
    "listening check on both jacks has passed, and after an amplifier fault. These co" &
    "nfirmations are made by an operator at the bench (AUDIO:BENCH commands); this win" &
    "dow only reads them and never sends them."
        '
        ' lblS3Reply
        '
        Me.lblS3Reply.AutoSize = False
        Me.lblS3Reply.Font = New Drawing.Font("Segoe UI", 13.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.lblS3Reply.Location = New Drawing.Point(500, 416)
        Me.lblS3Reply.Name = "lblS3Reply"
        Me.lblS3Reply.Size = New Drawing.Size(470, LED_TEST_LEVEL)
        Me.lblS3Reply.TabIndex = 19
        '
        ' btnS3Refresh
        '
        Me.btnS3Refresh.Location = New Drawing.Point(500, 460)
        Me.btnS3Refresh.Margin = New Padding(4, 6, 4, 6)
        Me.btnS3Refresh.Name = "btnS3Refresh"
        Me.btnS3Refresh.Size = New Drawing.Size(110, 36)
        Me.btnS3Refresh.TabIndex = 20
        Me.btnS3Refresh.Caption = "REFRESH S3"
        '
        ' tabLog
        '
        Me.tabLog.BackColor = Drawing.Color.FromArgb(28, 31, 38)
        Me.tabLog.Controls.Add(Me.txtOutput)
        Me.tabLog.Controls.Add(Me.PanelLogBottom)
        Me.tabLog.Location = New Drawing.Point(4, 24)
        Me.tabLog.Name = "tabLog"
        Me.tabLog.Padding = New Padding(3)
        Me.tabLog.Size = New Drawing.Size(986, 558)
        Me.tabLog.TabIndex = 5
        Me.tabLog.Text = "Log"
        '
        'txtOutput
        '
        Me.txtOutput.BackColor = Drawing.Color.FromArgb(10, 13, 18)
        Me.txtOutput.ForeColor = Drawing.Color.FromArgb(255, 178, 48)
        Me.txtOutput.Dock = DockStyle.Fill
        Me.txtOutput.Font = New Drawing.Font("Consolas", 9.0!)
        Me.txtOutput.Location = New Drawing.Point(3, 3)
        Me.txtOutput.Multiline = True
        Me.txtOutput.Name = "txtOutput"
        Me.txtOutput.ReadOnly = True
        Me.txtOutput.ScrollBars = ScrollBars.Vertical
        Me.txtOutput.Size = New Drawing.Size(980, 496)
        Me.txtOutput.TabIndex = 110
        '
        'PanelLogBottom
        '
        Me.PanelLogBottom.Controls.Add(Me.txtLogInput)
        Me.PanelLogBottom.Controls.Add(Me.btnLogSend)
        Me.PanelLogBottom.Dock = DockStyle.Bottom
        Me.PanelLogBottom.Location = New Drawing.Point(3, 499)
        Me.PanelLogBottom.Name = "PanelLogBottom"
        Me.PanelLogBottom.Size = New Drawing.Size(980, 56)
        Me.PanelLogBottom.TabIndex = 113
        '
        'txtLogInput
        '
        Me.txtLogInput.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.txtLogInput.AutoCompleteMode = AutoCompleteMode.None
        Me.txtLogInput.AutoCompleteSource = AutoCompleteSource.None
        Me.txtLogInput.CharacterCasing = CharacterCasing.Normal
        Me.txtLogInput.Font = New Drawing.Font("Microsoft Sans Serif", 16.0!, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        Me.txtLogInput.HideSelection = True
        SetPlaceholderText(Me.txtLogInput, "Type RENREDEX command...")
        Me.txtLogInput.Location = New Drawing.Point(3, 3)
        Me.txtLogInput.MaxLength = 32767
        Me.txtLogInput.Name = "txtLogInput"
        Me.txtLogInput.PasswordChar = ChrW(0)
        Me.txtLogInput.ReadOnly = False
        Me.txtLogInput.RightToLeft = RightToLeft.No
        Me.txtLogInput.SelectedText = ""
        Me.txtLogInput.SelectionLength = 0
        Me.txtLogInput.SelectionStart = 0
        Me.txtLogInput.ShortcutsEnabled = True
        Me.txtLogInput.Size = New Drawing.Size(890, 48)
        Me.txtLogInput.TabIndex = 111
        Me.txtLogInput.TabStop = False
        Me.txtLogInput.TextAlign = HorizontalAlignment.Left
        Me.txtLogInput.UseSystemPasswordChar = False
        '
        'btnLogSend
        '
        Me.btnLogSend.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Me.btnLogSend.Location = New Drawing.Point(906, 8)
        Me.btnLogSend.Margin = New Padding(4, 6, 4, 6)
        Me.btnLogSend.Name = "btnLogSend"
        Me.btnLogSend.Size = New Drawing.Size(64, 36)
        Me.btnLogSend.TabIndex = 112
        Me.btnLogSend.Caption = "SEND"
        '
        'FormHardwareSettings
        '
        Me.AutoScaleDimensions = New Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Drawing.Size(AUDIO_KEY_POLL_MS, 722)
        Me.Controls.Add(Me.tabMain)
        Me.Controls.Add(Me.tabSelector)
        Me.Controls.Add(Me.PanelTop)
        Me.FormBorderStyle = FormBorderStyle.None
        Me.BackColor = Drawing.Color.FromArgb(28, 31, 38)
        Me.DoubleBuffered = True
        Me.MaximizeBox = False
        Me.Name = "FormHardwareSettings"
        Me.Padding = New Padding(3, 46, 3, 3)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = FORM_TITLE
        Me.PanelTop.ResumeLayout(False)
        Me.PanelTop.PerformLayout()
        Me.tabMain.ResumeLayout(False)
        Me.tabConnection.ResumeLayout(False)
        Me.TlpConnection.ResumeLayout(False)
        Me.TlpConnection.PerformLayout()
        Me.tabWifi.ResumeLayout(False)
        Me.tabWifi.PerformLayout()
        Me.tabEthernet.ResumeLayout(False)
        Me.tabEthernet.PerformLayout()
        Me.tabBluetooth.ResumeLayout(False)
        Me.tabBluetooth.PerformLayout()
        Me.tabAudio.ResumeLayout(False)
        Me.tabAudio.PerformLayout()
        CType(Me.nudSidetoneFreq, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSidetoneGain, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSidetoneMixHp, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSidetoneMixSpk, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSidetoneRamp, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudAudioKeyFreq, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudAudioKeyBw, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudAudioKeyWpm, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSpkVol, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudHpVol, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMixVol, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudFilterLowCut, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudFilterHighCut, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudBtGain, ComponentModel.ISupportInitialize).EndInit()
        Me.tabKeyer.ResumeLayout(False)
        Me.tabKeyer.PerformLayout()
        CType(Me.nudWpm, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSwitchpoint, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSwitchpointDash, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudFarnsworth, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudWeight, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudRatio, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudComp, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudWatchdog, ComponentModel.ISupportInitialize).EndInit()
        Me.tabPttCw.ResumeLayout(False)
        Me.tabPttCw.PerformLayout()
        CType(Me.nudPttDelay, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPttLead, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nud1stExtension, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPttDuration, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudTuneDuration, ComponentModel.ISupportInitialize).EndInit()
        Me.tabMacros.ResumeLayout(False)
        Me.tabMacros.PerformLayout()
        Me.tabS3Board.ResumeLayout(False)
        Me.tabS3Board.PerformLayout()
        Me.tabLog.ResumeLayout(False)
        Me.tabLog.PerformLayout()
        Me.PanelLogBottom.ResumeLayout(False)
        Me.PanelLogBottom.PerformLayout()
        Me.ttBluetooth.AutoPopDelay = S3_RESTART_TIMEOUT_MS
        Me.ttBluetooth.SetToolTip(Me.swCwWorldCwPttOut, "OFF (default): trainers, games, chat and the Paddle Analyzer use the Box for sidetone" & _
        " only — they switch PTT and CW Out off while they run and back on when they clos" & _
        "e." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "ON: they leave PTT and CW Out as they are, so " & _
        "their keying also reaches your rig or an external oscillator.")
        Me.ttBluetooth.SetToolTip(Me.swBluetoothAudio, "When enabled, the box appears as Bluetooth audio device ""OpenShack Box"". Pair your p" & _
        "hone or PC to it.")
        Me.ttBluetooth.SetToolTip(Me.btnBtPair, "Put the box into pairing mode, then select ""OpenShack Box"" on your phone or PC.")
        Me.ttBluetooth.SetToolTip(Me.btnBtApply, "Send the Bluetooth gain above to the box.")
        Me.ttBluetooth.SetToolTip(Me.swBle, "Bluetooth LE service for phones and tablets (saved on the box). Turns the box's W" & _
        "iFi off while on; switching it off restarts the box so WiFi comes back. USB conn" & _
        "ection only. Same as holding KEY2 on the box: hold 3 s = on + pairing window, ho" & _
        "ld another 3 s = off.")
        Me.ttBluetooth.SetToolTip(Me.swAudioKey, "ON: the Box takes your sending from a CW tone on LINE IN instead of the key or pa" & _
        "ddles, in every keyer mode." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Key and paddles still key your rig and the si" & _
        "detone. A remote session or Box-2-Box partner then keys from the tone." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Not saved: back " & _
        "to the key after every restart.")
        Me.ttBluetooth.SetToolTip(Me.nudAudioKeyFreq, "Tone frequency of the audio on LINE IN. Read the measured tone in the line below.")
        Me.ttBluetooth.SetToolTip(Me.rbSidetoneShapeSine, "Clean sine, the original sidetone. Click to switch at once, saved on the device.")
        Me.ttBluetooth.SetToolTip(Me.rbSidetoneShapeSinePlus, "Sine driven slightly into clipping, a bit brighter than the sine. Click to switch " & _
        "at once, saved on the device.")
        Me.ttBluetooth.SetToolTip(Me.rbSidetoneShapeCrisp, "Crisp and open, like the OpenShack Solo's speaker. Click to switch at once, saved " & _
        "on the device.")
        Me.ttBluetooth.SetToolTip(Me.rbSidetoneShapeSquare, "Square wave, the hardest tone. Click to switch at once, saved on the device.")
        Me.ttBluetooth.SetToolTip(Me.swAudioKeyAfc, "Follow the measured tone, starting from the frequency set here (capture range about" & _
        " half the bandwidth).")
        Me.ttBluetooth.SetToolTip(Me.nudAudioKeyBw, "Detector bandwidth. Narrow for noisy receiver audio, wide (1200 Hz) only to find an" & _
        " unknown tone.")
        Me.ttBluetooth.SetToolTip(Me.nudAudioKeyWpm, "Fastest speed you expect. Marks and gaps shorter than 70 % of a dot at this speed (" & _
        "8.4 ms at 100 WPM) are ignored as clicks and dropouts. Raise it for faster signal" & _
        "s.")
        Me.ttBluetooth.SetToolTip(Me.btnAudioKeyApply, "Send tone, AFC, bandwidth and maximum speed to the box. The squelch is automatic.")
        Me.ttBluetooth.SetToolTip(Me.btnAudioKeyCenter, "Make the tone the box measured the new tone frequency (the center AFC follows from)" & _
        ". AFC stays as it is.")
        Me.ttBluetooth.SetToolTip(Me.btnAudioKeyStatsReset, "Start the statistics (speed, dot:dash ratio, weight, clicks) from zero.")
        Me.ttBluetooth.SetToolTip(Me.btnBlePair, "Opens the pairing window for 60 s. Pair the phone within that time with PIN 737373 " & _
        "(the box also sends the PIN in Morse). The window closes after one successful pai" & _
        "ring.")
        Me.ttBluetooth.SetToolTip(Me.btnBleKick, "Drops the connected phone or tablet. If it was keying the rig, KEY and PTT are rele" & _
        "ased first.")
        Me.ttBluetooth.SetToolTip(Me.btnBleShow, "Re-reads the Bluetooth LE status from the box.")
        Me.ttBluetooth.SetToolTip(Me.lblBleStatus, "trusted = paired and encrypted, subscribed = receiving replies. An unpaired client i" & _
        "s dropped after 30 s.")
        Me.ttBluetooth.SetToolTip(Me.btnBleBondsClear, "Forgets all paired phones and tablets; each one must pair again with PIN 737373. Sam" & _
        "e as holding KEY2 for 8 s while the box boots.")
        Me.ttBluetooth.SetToolTip(Me.swEthOnOff, "Switches the box's Ethernet port on or off (saved on the box; off by default). Whil" & _
        "e Ethernet has a cable link and an address, the box's WiFi waits in standby as th" & _
        "e automatic fallback.")
        Me.ttBluetooth.SetToolTip(Me.swEthDhcp, "On: the box gets its Ethernet address from the router (DHCP). Off: enter a fixed IP " & _
        "address, netmask, gateway and DNS server.")
        Me.ttBluetooth.SetToolTip(Me.btnEthApply, "Sends DHCP or the fixed address to the box and saves it. When Ethernet is on, the b" & _
        "ox applies it right away (ETH:CONNECT).")
        Me.ttBluetooth.SetToolTip(Me.btnEthShow, "Re-reads the Ethernet status from the box.")
        Me.ttBluetooth.SetToolTip(Me.btnEthClear, "Erases the box's Ethernet settings (back to DHCP) and switches Ethernet off.")
        Me.ttBluetooth.SetToolTip(Me.btnS3LedRed, "Test colour for the status LED. Not saved: the box shows its normal colours again a" & _
        "fter a restart.")
        Me.ttBluetooth.SetToolTip(Me.btnS3LedGreen, "Test colour for the status LED. Not saved: the box shows its normal colours again a" & _
        "fter a restart.")
        Me.ttBluetooth.SetToolTip(Me.btnS3LedBlue, "Test colour for the status LED. Not saved: the box shows its normal colours again a" & _
        "fter a restart.")
        Me.ttBluetooth.SetToolTip(Me.btnS3LedRestore, "Sets the status LED back to the normal green (0,12,0).")
        Me.ttBluetooth.SetToolTip(Me.btnS3Refresh, "Re-reads board, USB, USB sound card, audio safety and status LED information from th" & _
        "e box.")
        Me.ttBluetooth.SetToolTip(Me.cmbKey5, "Function of the KEY5 button on the S3 box (saved on the box). Default: SPKONOFF = " & _
        "speaker on/off.")
        Me.ttBluetooth.SetToolTip(Me.cmbKey6, "Function of the KEY6 button on the S3 box (saved on the box). Default: SIDETONEVOL" & _
        " = sidetone volume.")
        Me.ResumeLayout(False)
    End Sub
End Class
End Namespace
