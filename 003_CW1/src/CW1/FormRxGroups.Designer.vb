Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormRxGroups
    Inherits ClassRemoteControlV2FormBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        LblCategory = New Label()
        CmbCategory = New ComboBox()
        LblSpeed = New Label()
        BtnSpeedDown = New ClassRemoteControlV2RigButton()
        CmbSpeed = New ComboBox()
        BtnSpeedUp = New ClassRemoteControlV2RigButton()
        LblFarnsworth = New Label()
        CmbFarnsworth = New ComboBox()
        LblTone = New Label()
        CmbTone = New ComboBox()
        ChkBoxAudio = New ClassRemoteControlV2CheckBox()
        LblSpeedNote = New Label()
        LblClock = New Label()
        BtnPlay = New ClassRemoteControlV2RigButton()
        BtnStop = New ClassRemoteControlV2RigButton()
        BtnCheck = New ClassRemoteControlV2RigButton()
        LblStatus = New Label()
        Sheet = New ClassRxGroupsSheet()
        LegendResult = New ClassRxGroupsLegend()
        LblResult = New Label()
        TxtDetails = New TextBox()
        LblComment = New Label()
        TxtComment = New TextBox()
        BtnOpenResults = New ClassRemoteControlV2RigButton()
        LnkLocalHighscores = New ClassLeaderboardSummaryLink()
        ClockTimer = New Timer(components)
        CommentSaveTimer = New Timer(components)
        TipHelp = New ToolTip(components)
        SuspendLayout()
        ' 
        ' LblCategory
        ' 
        LblCategory.BackColor = Color.Transparent
        LblCategory.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Point)
        LblCategory.Location = New Point(12, 52)
        LblCategory.Name = "LblCategory"
        LblCategory.Size = New Size(104, 18)
        LblCategory.TabIndex = 0
        LblCategory.Text = "Category"
        ' 
        ' CmbCategory
        ' 
        CmbCategory.DropDownStyle = ComboBoxStyle.DropDownList
        CmbCategory.Font = New Font("Segoe UI", 10F)
        CmbCategory.FormattingEnabled = True
        CmbCategory.IntegralHeight = False
        CmbCategory.Location = New Point(12, 72)
        CmbCategory.Name = "CmbCategory"
        CmbCategory.Size = New Size(104, 25)
        CmbCategory.TabIndex = 1
        TipHelp.SetToolTip(CmbCategory, "Letters A-Z, figures 0-9, or mixed with . , ? / =")
        ' 
        ' LblSpeed
        ' 
        LblSpeed.BackColor = Color.Transparent
        LblSpeed.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Point)
        LblSpeed.Location = New Point(128, 52)
        LblSpeed.Name = "LblSpeed"
        LblSpeed.Size = New Size(240, 18)
        LblSpeed.TabIndex = 2
        LblSpeed.Text = "Speed  (CpM / WPM)"
        ' 
        ' BtnSpeedDown
        ' 
        BtnSpeedDown.AccessibleName = "Slower"
        BtnSpeedDown.CaptionFontSize = 14F
        BtnSpeedDown.Location = New Point(128, 70)
        BtnSpeedDown.Name = "BtnSpeedDown"
        BtnSpeedDown.Size = New Size(34, 29)
        BtnSpeedDown.TabIndex = 3
        BtnSpeedDown.Caption = "−"
        TipHelp.SetToolTip(BtnSpeedDown, "10 CpM (2 WPM) slower")
        ' 
        ' CmbSpeed
        ' 
        CmbSpeed.DropDownHeight = 320
        CmbSpeed.DropDownStyle = ComboBoxStyle.DropDownList
        CmbSpeed.Font = New Font("Segoe UI", 10F)
        CmbSpeed.FormattingEnabled = True
        CmbSpeed.IntegralHeight = False
        CmbSpeed.Location = New Point(166, 72)
        CmbSpeed.Name = "CmbSpeed"
        CmbSpeed.Size = New Size(164, 25)
        CmbSpeed.TabIndex = 4
        TipHelp.SetToolTip(CmbSpeed, "Characters actually sent per minute (HST); WPM = CpM / 5")
        ' 
        ' BtnSpeedUp
        ' 
        BtnSpeedUp.AccessibleName = "Faster"
        BtnSpeedUp.CaptionFontSize = 14F
        BtnSpeedUp.Location = New Point(334, 70)
        BtnSpeedUp.Name = "BtnSpeedUp"
        BtnSpeedUp.Size = New Size(34, 29)
        BtnSpeedUp.TabIndex = 5
        BtnSpeedUp.Caption = "+"
        TipHelp.SetToolTip(BtnSpeedUp, "10 CpM (2 WPM) faster")
        ' 
        ' LblFarnsworth
        ' 
        LblFarnsworth.BackColor = Color.Transparent
        LblFarnsworth.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Point)
        LblFarnsworth.Location = New Point(380, 52)
        LblFarnsworth.Name = "LblFarnsworth"
        LblFarnsworth.Size = New Size(162, 18)
        LblFarnsworth.TabIndex = 6
        LblFarnsworth.Text = "Farnsworth"
        ' 
        ' CmbFarnsworth
        ' 
        CmbFarnsworth.DropDownHeight = 240
        CmbFarnsworth.DropDownStyle = ComboBoxStyle.DropDownList
        CmbFarnsworth.Font = New Font("Segoe UI", 10F)
        CmbFarnsworth.FormattingEnabled = True
        CmbFarnsworth.IntegralHeight = False
        CmbFarnsworth.Location = New Point(380, 72)
        CmbFarnsworth.Name = "CmbFarnsworth"
        CmbFarnsworth.Size = New Size(162, 25)
        CmbFarnsworth.TabIndex = 7
        TipHelp.SetToolTip(CmbFarnsworth, "Effective speed: wider gaps between characters, the characters keep their speed")
        ' 
        ' LblTone
        ' 
        LblTone.BackColor = Color.Transparent
        LblTone.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Point)
        LblTone.Location = New Point(554, 52)
        LblTone.Name = "LblTone"
        LblTone.Size = New Size(86, 18)
        LblTone.TabIndex = 8
        LblTone.Text = "Tone"
        ' 
        ' CmbTone
        ' 
        CmbTone.DropDownHeight = 240
        CmbTone.DropDownStyle = ComboBoxStyle.DropDownList
        CmbTone.Font = New Font("Segoe UI", 10F)
        CmbTone.FormattingEnabled = True
        CmbTone.IntegralHeight = False
        CmbTone.Location = New Point(554, 72)
        CmbTone.Name = "CmbTone"
        CmbTone.Size = New Size(86, 25)
        CmbTone.TabIndex = 9
        ' 
        ' ChkBoxAudio
        ' 
        ChkBoxAudio.AccessibleDescription = "Play the groups through the OpenShack Box"
        ChkBoxAudio.AccessibleName = "Box audio"
        ChkBoxAudio.AutoSize = True
        ChkBoxAudio.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Point)
        ChkBoxAudio.Location = New Point(654, 76)
        ChkBoxAudio.Name = "ChkBoxAudio"
        ChkBoxAudio.Size = New Size(90, 19)
        ChkBoxAudio.TabIndex = 10
        ChkBoxAudio.Text = "Box audio"
        TipHelp.SetToolTip(ChkBoxAudio, "Requires OpenShack Box")
        ' 
        ' LblSpeedNote
        ' 
        LblSpeedNote.AutoEllipsis = True
        LblSpeedNote.BackColor = Color.Transparent
        LblSpeedNote.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Point)
        LblSpeedNote.ForeColor = Color.FromArgb(CByte(110), CByte(110), CByte(118))
        LblSpeedNote.Location = New Point(12, 108)
        LblSpeedNote.Name = "LblSpeedNote"
        LblSpeedNote.Size = New Size(650, 22)
        LblSpeedNote.TabIndex = 12
        LblSpeedNote.TextAlign = ContentAlignment.MiddleLeft
        LblSpeedNote.UseMnemonic = False
        ' 
        ' LblClock
        ' 
        LblClock.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        LblClock.BackColor = Color.Transparent
        LblClock.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Point)
        LblClock.ForeColor = Color.FromArgb(CByte(170), CByte(170), CByte(175))
        LblClock.Location = New Point(668, 108)
        LblClock.Name = "LblClock"
        LblClock.Size = New Size(120, 22)
        LblClock.TabIndex = 13
        LblClock.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' BtnPlay
        ' 
        BtnPlay.Location = New Point(12, 138)
        BtnPlay.Name = "BtnPlay"
        BtnPlay.Size = New Size(96, 36)
        BtnPlay.TabIndex = 14
        BtnPlay.Caption = "START"
        TipHelp.SetToolTip(BtnPlay, "Sends VVV = and then one minute of new groups at this speed")
        ' 
        ' BtnStop
        ' 
        BtnStop.Location = New Point(114, 138)
        BtnStop.Name = "BtnStop"
        BtnStop.Size = New Size(96, 36)
        BtnStop.TabIndex = 15
        BtnStop.Caption = "STOP"
        TipHelp.SetToolTip(BtnStop, "Stops the message and checks your copy; the rest counts as missed")
        ' 
        ' BtnCheck
        ' 
        BtnCheck.Location = New Point(216, 138)
        BtnCheck.Name = "BtnCheck"
        BtnCheck.Size = New Size(96, 36)
        BtnCheck.TabIndex = 16
        BtnCheck.Caption = "CHECK"
        TipHelp.SetToolTip(BtnCheck, "Scores your copy (Ctrl+Enter)")
        ' 
        ' LblStatus
        ' 
        LblStatus.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        LblStatus.BackColor = Color.Transparent
        LblStatus.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Point)
        LblStatus.Location = New Point(322, 138)
        LblStatus.Name = "LblStatus"
        LblStatus.Size = New Size(466, 36)
        LblStatus.TabIndex = 17
        LblStatus.TextAlign = ContentAlignment.MiddleLeft
        LblStatus.UseMnemonic = False
        ' 
        ' Sheet
        ' 
        Sheet.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Sheet.AccessibleName = "Copy sheet"
        Sheet.Location = New Point(12, 184)
        Sheet.Name = "Sheet"
        Sheet.Placeholder = "Press START and type what you hear. Space ends a group early; arrows, Backspace an" &
    "d Delete edit; Ctrl+Enter checks."
        Sheet.Size = New Size(776, 326)
        Sheet.TabIndex = 18
        ' 
        ' LegendResult
        ' 
        LegendResult.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        LegendResult.Location = New Point(12, 514)
        LegendResult.Name = "LegendResult"
        LegendResult.Size = New Size(776, 20)
        LegendResult.TabIndex = 25
        LegendResult.Visible = False
        ' 
        ' LblResult
        ' 
        LblResult.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        LblResult.BackColor = Color.Transparent
        LblResult.Font = New Font("Segoe UI", 15F, FontStyle.Bold, GraphicsUnit.Point)
        LblResult.Location = New Point(12, 540)
        LblResult.Name = "LblResult"
        LblResult.Size = New Size(776, 24)
        LblResult.TabIndex = 19
        LblResult.UseMnemonic = False
        ' 
        ' TxtDetails
        ' 
        TxtDetails.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        TxtDetails.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Point)
        TxtDetails.Location = New Point(12, 568)
        TxtDetails.Multiline = True
        TxtDetails.Name = "TxtDetails"
        TxtDetails.ReadOnly = True
        TxtDetails.Size = New Size(776, 76)
        TxtDetails.TabIndex = 20
        TxtDetails.TabStop = False
        ' 
        ' LblComment
        ' 
        LblComment.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        LblComment.BackColor = Color.Transparent
        LblComment.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Point)
        LblComment.Location = New Point(12, 655)
        LblComment.Name = "LblComment"
        LblComment.Size = New Size(68, 20)
        LblComment.TabIndex = 21
        LblComment.Text = "Comment"
        ' 
        ' TxtComment
        ' 
        TxtComment.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        TxtComment.Font = New Font("Segoe UI", 10F)
        TxtComment.Location = New Point(84, 652)
        TxtComment.MaxLength = 200
        TxtComment.Name = "TxtComment"
        SetPlaceholderText(TxtComment, "Optional note, saved in this run's result file")
        TxtComment.Size = New Size(704, 25)
        TxtComment.TabIndex = 22
        ' 
        ' BtnOpenResults
        ' 
        BtnOpenResults.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        BtnOpenResults.Location = New Point(12, 686)
        BtnOpenResults.Name = "BtnOpenResults"
        BtnOpenResults.Size = New Size(136, 32)
        BtnOpenResults.TabIndex = 23
        BtnOpenResults.Caption = "Open Results"
        TipHelp.SetToolTip(BtnOpenResults, "Opens the folder with one file per run and the overview")
        ' 
        ' LnkLocalHighscores
        ' 
        LnkLocalHighscores.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        LnkLocalHighscores.LocalOnly = True
        LnkLocalHighscores.Location = New Point(156, 686)
        LnkLocalHighscores.Name = "LnkLocalHighscores"
        LnkLocalHighscores.Size = New Size(632, 32)
        LnkLocalHighscores.TabIndex = 24
        LnkLocalHighscores.Visible = False
        ' 
        ' ClockTimer
        ' 
        ClockTimer.Interval = 200
        ' 
        ' CommentSaveTimer
        ' 
        CommentSaveTimer.Interval = 800
        ' 
        ' FormRxGroups
        ' 
        ClientSize = New Size(800, 726)
        Controls.Add(LblCategory)
        Controls.Add(CmbCategory)
        Controls.Add(LblSpeed)
        Controls.Add(BtnSpeedDown)
        Controls.Add(CmbSpeed)
        Controls.Add(BtnSpeedUp)
        Controls.Add(LblFarnsworth)
        Controls.Add(CmbFarnsworth)
        Controls.Add(LblTone)
        Controls.Add(CmbTone)
        Controls.Add(ChkBoxAudio)
        Controls.Add(LblSpeedNote)
        Controls.Add(LblClock)
        Controls.Add(BtnPlay)
        Controls.Add(BtnStop)
        Controls.Add(BtnCheck)
        Controls.Add(LblStatus)
        Controls.Add(Sheet)
        Controls.Add(LegendResult)
        Controls.Add(LblResult)
        Controls.Add(TxtDetails)
        Controls.Add(LblComment)
        Controls.Add(TxtComment)
        Controls.Add(BtnOpenResults)
        Controls.Add(LnkLocalHighscores)
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DoubleBuffered = True
        KeyPreview = False
        MaximizeBox = False
        MinimizeBox = False
        Name = "FormRxGroups"
        Padding = New Padding(3, 46, 3, 3)
        Text = PersonalBestMode
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents LblCategory As Label
    Friend WithEvents CmbCategory As ComboBox
    Friend WithEvents LblSpeed As Label
    Friend WithEvents BtnSpeedDown As ClassRemoteControlV2RigButton
    Friend WithEvents CmbSpeed As ComboBox
    Friend WithEvents BtnSpeedUp As ClassRemoteControlV2RigButton
    Friend WithEvents LblFarnsworth As Label
    Friend WithEvents CmbFarnsworth As ComboBox
    Friend WithEvents LblTone As Label
    Friend WithEvents CmbTone As ComboBox
    Friend WithEvents ChkBoxAudio As ClassRemoteControlV2CheckBox
    Friend WithEvents LblSpeedNote As Label
    Friend WithEvents LblClock As Label
    Friend WithEvents BtnPlay As ClassRemoteControlV2RigButton
    Friend WithEvents BtnStop As ClassRemoteControlV2RigButton
    Friend WithEvents BtnCheck As ClassRemoteControlV2RigButton
    Friend WithEvents LblStatus As Label
    Friend WithEvents Sheet As ClassRxGroupsSheet
    Friend WithEvents LegendResult As ClassRxGroupsLegend
    Friend WithEvents LblResult As Label
    Friend WithEvents TxtDetails As TextBox
    Friend WithEvents LblComment As Label
    Friend WithEvents TxtComment As TextBox
    Friend WithEvents BtnOpenResults As ClassRemoteControlV2RigButton
    Friend WithEvents LnkLocalHighscores As ClassLeaderboardSummaryLink
    Friend WithEvents ClockTimer As Timer
    Friend WithEvents CommentSaveTimer As Timer
    Friend WithEvents TipHelp As ToolTip
End Class
End Namespace
