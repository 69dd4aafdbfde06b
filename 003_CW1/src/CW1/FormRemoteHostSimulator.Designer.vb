Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormRemoteHostSimulator
    Inherits ClassRemoteControlV2FormBase

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

        PnlCard = New Panel()
        LblKicker = New Label()
        LblHeadline = New Label()
        LblIntro = New Label()
        LblStationIdCaption = New Label()
        TxtStationId = New TextBox()
        LblSecretCaption = New Label()
        TxtSecret = New TextBox()
        BtnShowSecret = New ClassRemoteControlV2RigButton()
        BtnNewSecret = New ClassRemoteControlV2RigButton()
        BtnCopy = New ClassRemoteControlV2RigButton()
        LblPresetCaption = New Label()
        LblActivity = New Label()
        NumActivity = New NumericUpDown()
        LblVoices = New Label()
        NumVoices = New NumericUpDown()
        LblWpm = New Label()
        NumWpm = New NumericUpDown()
        ChkNoise = New ClassRemoteControlV2CheckBox()
        ChkQrn = New ClassRemoteControlV2CheckBox()
        ChkQrm = New ClassRemoteControlV2CheckBox()
        ChkQsb = New ClassRemoteControlV2CheckBox()
        ChkFlutter = New ClassRemoteControlV2CheckBox()
        ChkLids = New ClassRemoteControlV2CheckBox()
        BtnStart = New ClassRemoteControlV2RigButton()
        BtnStop = New ClassRemoteControlV2RigButton()
        LblStatusCaption = New Label()
        LblStatus = New Label()
        LblHint = New Label()
        BtnClose = New ClassRemoteControlV2RigButton()
        PnlCard.SuspendLayout()
        CType(NumActivity, ComponentModel.ISupportInitialize).BeginInit()
        CType(NumVoices, ComponentModel.ISupportInitialize).BeginInit()
        CType(NumWpm, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' PnlCard
        ' 
        PnlCard.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        PnlCard.Controls.Add(LblKicker)
        PnlCard.Controls.Add(LblHeadline)
        PnlCard.Controls.Add(LblIntro)
        PnlCard.Controls.Add(LblStationIdCaption)
        PnlCard.Controls.Add(TxtStationId)
        PnlCard.Controls.Add(LblSecretCaption)
        PnlCard.Controls.Add(TxtSecret)
        PnlCard.Controls.Add(BtnShowSecret)
        PnlCard.Controls.Add(BtnNewSecret)
        PnlCard.Controls.Add(BtnCopy)
        PnlCard.Controls.Add(LblPresetCaption)
        PnlCard.Controls.Add(LblActivity)
        PnlCard.Controls.Add(NumActivity)
        PnlCard.Controls.Add(LblVoices)
        PnlCard.Controls.Add(NumVoices)
        PnlCard.Controls.Add(LblWpm)
        PnlCard.Controls.Add(NumWpm)
        PnlCard.Controls.Add(ChkNoise)
        PnlCard.Controls.Add(ChkQrn)
        PnlCard.Controls.Add(ChkQrm)
        PnlCard.Controls.Add(ChkQsb)
        PnlCard.Controls.Add(ChkFlutter)
        PnlCard.Controls.Add(ChkLids)
        PnlCard.Controls.Add(BtnStart)
        PnlCard.Controls.Add(BtnStop)
        PnlCard.Controls.Add(LblStatusCaption)
        PnlCard.Controls.Add(LblStatus)
        PnlCard.Controls.Add(LblHint)
        PnlCard.Controls.Add(BtnClose)
        PnlCard.Location = New Point(14, 58)
        PnlCard.Name = "PnlCard"
        PnlCard.Size = New Size(632, 588)
        PnlCard.TabIndex = 0
        ' 
        ' LblKicker
        ' 
        LblKicker.AutoSize = True
        LblKicker.Font = New Font("Consolas", 8F, FontStyle.Bold)
        LblKicker.Location = New Point(20, 14)
        LblKicker.Name = "LblKicker"
        LblKicker.Size = New Size(220, 13)
        LblKicker.TabIndex = 0
        LblKicker.Text = "REMOTE WORLD  ·  HOST SIMULATOR  ·  BETA"
        ' 
        ' LblHeadline
        ' 
        LblHeadline.AutoSize = True
        LblHeadline.Font = New Font("Segoe UI", 14F, FontStyle.Bold)
        LblHeadline.Location = New Point(18, 32)
        LblHeadline.Name = "LblHeadline"
        LblHeadline.Size = New Size(300, 25)
        LblHeadline.TabIndex = 1
        LblHeadline.Text = "DX Arena demo station"
        ' 
        ' LblIntro
        ' 
        LblIntro.AutoSize = False
        LblIntro.Font = New Font("Segoe UI", 9F)
        LblIntro.Location = New Point(20, 66)
        LblIntro.Name = "LblIntro"
        LblIntro.Size = New Size(592, 54)
        LblIntro.TabIndex = 2
        LblIntro.Text = "A simulated CQ WW on 20 m behind your Remote Station host. Operators connect with the Station-ID and secret below, hear the band, see it on an IC-7760 waterfall and work the pile with their logger. Nothing ends."
        ' 
        ' LblStationIdCaption
        ' 
        LblStationIdCaption.AutoSize = True
        LblStationIdCaption.Font = New Font("Consolas", 8F, FontStyle.Bold)
        LblStationIdCaption.Location = New Point(20, 130)
        LblStationIdCaption.Name = "LblStationIdCaption"
        LblStationIdCaption.Size = New Size(80, 13)
        LblStationIdCaption.TabIndex = 3
        LblStationIdCaption.Text = "STATION-ID"
        ' 
        ' TxtStationId
        ' 
        TxtStationId.CharacterCasing = CharacterCasing.Upper
        TxtStationId.Font = New Font("Segoe UI", 10F)
        TxtStationId.Location = New Point(20, 148)
        TxtStationId.MaxLength = 16
        TxtStationId.Name = "TxtStationId"
        TxtStationId.Size = New Size(140, 25)
        TxtStationId.TabIndex = 4
        ' 
        ' LblSecretCaption
        ' 
        LblSecretCaption.AutoSize = True
        LblSecretCaption.Font = New Font("Consolas", 8F, FontStyle.Bold)
        LblSecretCaption.Location = New Point(176, 130)
        LblSecretCaption.Name = "LblSecretCaption"
        LblSecretCaption.Size = New Size(60, 13)
        LblSecretCaption.TabIndex = 5
        LblSecretCaption.Text = "SECRET"
        ' 
        ' TxtSecret
        ' 
        TxtSecret.Font = New Font("Consolas", 10F)
        TxtSecret.Location = New Point(176, 148)
        TxtSecret.MaxLength = 64
        TxtSecret.Name = "TxtSecret"
        TxtSecret.Size = New Size(200, 25)
        TxtSecret.TabIndex = 6
        TxtSecret.UseSystemPasswordChar = True
        ' 
        ' BtnShowSecret
        ' 
        BtnShowSecret.Caption = "SHOW"
        BtnShowSecret.Location = New Point(386, 142)
        BtnShowSecret.Name = "BtnShowSecret"
        BtnShowSecret.Size = New Size(68, 36)
        BtnShowSecret.TabIndex = 7
        ' 
        ' BtnNewSecret
        ' 
        BtnNewSecret.Caption = "NEW"
        BtnNewSecret.Location = New Point(462, 142)
        BtnNewSecret.Name = "BtnNewSecret"
        BtnNewSecret.Size = New Size(68, 36)
        BtnNewSecret.TabIndex = 8
        ' 
        ' BtnCopy
        ' 
        BtnCopy.Caption = "COPY"
        BtnCopy.Location = New Point(538, 142)
        BtnCopy.Name = "BtnCopy"
        BtnCopy.Size = New Size(74, 36)
        BtnCopy.TabIndex = 9
        ' 
        ' LblPresetCaption
        ' 
        LblPresetCaption.AutoSize = True
        LblPresetCaption.Font = New Font("Consolas", 8F, FontStyle.Bold)
        LblPresetCaption.Location = New Point(20, 196)
        LblPresetCaption.Name = "LblPresetCaption"
        LblPresetCaption.Size = New Size(260, 13)
        LblPresetCaption.TabIndex = 10
        LblPresetCaption.Text = "BAND PRESET  ·  CQ WW CW ON 14.000–14.060 MHZ"
        ' 
        ' LblActivity
        ' 
        LblActivity.AutoSize = True
        LblActivity.Font = New Font("Segoe UI", 9F)
        LblActivity.Location = New Point(20, 220)
        LblActivity.Name = "LblActivity"
        LblActivity.Size = New Size(60, 15)
        LblActivity.TabIndex = 11
        LblActivity.Text = "ACTIVITY"
        ' 
        ' NumActivity
        ' 
        NumActivity.Font = New Font("Segoe UI", 10F)
        NumActivity.Location = New Point(90, 216)
        NumActivity.Maximum = New Decimal(New Integer() {9, 0, 0, 0})
        NumActivity.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        NumActivity.Name = "NumActivity"
        NumActivity.Size = New Size(52, 25)
        NumActivity.TabIndex = 12
        NumActivity.Value = New Decimal(New Integer() {6, 0, 0, 0})
        ' 
        ' LblVoices
        ' 
        LblVoices.AutoSize = True
        LblVoices.Font = New Font("Segoe UI", 9F)
        LblVoices.Location = New Point(166, 220)
        LblVoices.Name = "LblVoices"
        LblVoices.Size = New Size(60, 15)
        LblVoices.TabIndex = 13
        LblVoices.Text = "STATIONS"
        ' 
        ' NumVoices
        ' 
        NumVoices.Font = New Font("Segoe UI", 10F)
        NumVoices.Location = New Point(238, 216)
        NumVoices.Maximum = New Decimal(New Integer() {6, 0, 0, 0})
        NumVoices.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        NumVoices.Name = "NumVoices"
        NumVoices.Size = New Size(52, 25)
        NumVoices.TabIndex = 14
        NumVoices.Value = New Decimal(New Integer() {6, 0, 0, 0})
        ' 
        ' LblWpm
        ' 
        LblWpm.AutoSize = True
        LblWpm.Font = New Font("Segoe UI", 9F)
        LblWpm.Location = New Point(314, 220)
        LblWpm.Name = "LblWpm"
        LblWpm.Size = New Size(80, 15)
        LblWpm.TabIndex = 15
        LblWpm.Text = "START WPM"
        ' 
        ' NumWpm
        ' 
        NumWpm.Font = New Font("Segoe UI", 10F)
        NumWpm.Location = New Point(400, 216)
        NumWpm.Maximum = New Decimal(New Integer() {45, 0, 0, 0})
        NumWpm.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        NumWpm.Name = "NumWpm"
        NumWpm.Size = New Size(52, 25)
        NumWpm.TabIndex = 16
        NumWpm.Value = New Decimal(New Integer() {28, 0, 0, 0})
        ' 
        ' ChkNoise
        ' 
        ChkNoise.AutoSize = True
        ChkNoise.Location = New Point(20, 254)
        ChkNoise.Name = "ChkNoise"
        ChkNoise.Size = New Size(70, 19)
        ChkNoise.TabIndex = 17
        ChkNoise.Text = "NOISE"
        ' 
        ' ChkQrn
        ' 
        ChkQrn.AutoSize = True
        ChkQrn.Location = New Point(110, 254)
        ChkQrn.Name = "ChkQrn"
        ChkQrn.Size = New Size(60, 19)
        ChkQrn.TabIndex = 18
        ChkQrn.Text = "QRN"
        ' 
        ' ChkQrm
        ' 
        ChkQrm.AutoSize = True
        ChkQrm.Location = New Point(190, 254)
        ChkQrm.Name = "ChkQrm"
        ChkQrm.Size = New Size(60, 19)
        ChkQrm.TabIndex = 19
        ChkQrm.Text = "QRM"
        ' 
        ' ChkQsb
        ' 
        ChkQsb.AutoSize = True
        ChkQsb.Location = New Point(270, 254)
        ChkQsb.Name = "ChkQsb"
        ChkQsb.Size = New Size(60, 19)
        ChkQsb.TabIndex = 20
        ChkQsb.Text = "QSB"
        ' 
        ' ChkFlutter
        ' 
        ChkFlutter.AutoSize = True
        ChkFlutter.Location = New Point(350, 254)
        ChkFlutter.Name = "ChkFlutter"
        ChkFlutter.Size = New Size(80, 19)
        ChkFlutter.TabIndex = 21
        ChkFlutter.Text = "FLUTTER"
        ' 
        ' ChkLids
        ' 
        ChkLids.AutoSize = True
        ChkLids.Location = New Point(450, 254)
        ChkLids.Name = "ChkLids"
        ChkLids.Size = New Size(60, 19)
        ChkLids.TabIndex = 22
        ChkLids.Text = "LIDS"
        ' 
        ' BtnStart
        ' 
        BtnStart.Caption = "START"
        BtnStart.Location = New Point(20, 298)
        BtnStart.Name = "BtnStart"
        BtnStart.Size = New Size(130, 40)
        BtnStart.TabIndex = 23
        ' 
        ' BtnStop
        ' 
        BtnStop.Caption = "STOP"
        BtnStop.Location = New Point(160, 298)
        BtnStop.Name = "BtnStop"
        BtnStop.Size = New Size(130, 40)
        BtnStop.TabIndex = 24
        ' 
        ' LblStatusCaption
        ' 
        LblStatusCaption.AutoSize = True
        LblStatusCaption.Font = New Font("Consolas", 8F, FontStyle.Bold)
        LblStatusCaption.Location = New Point(20, 358)
        LblStatusCaption.Name = "LblStatusCaption"
        LblStatusCaption.Size = New Size(60, 13)
        LblStatusCaption.TabIndex = 25
        LblStatusCaption.Text = "STATUS"
        ' 
        ' LblStatus
        ' 
        LblStatus.AutoSize = False
        LblStatus.Font = New Font("Segoe UI", 9F)
        LblStatus.Location = New Point(20, 376)
        LblStatus.Name = "LblStatus"
        LblStatus.Size = New Size(592, 110)
        LblStatus.TabIndex = 26
        ' 
        ' LblHint
        ' 
        LblHint.AutoSize = False
        LblHint.Font = New Font("Segoe UI", 9F)
        LblHint.Location = New Point(20, 492)
        LblHint.Name = "LblHint"
        LblHint.Size = New Size(592, 38)
        LblHint.TabIndex = 27
        LblHint.Text = "Give testers the Station-ID and the secret. Remote Connect runs as the demo host while the simulator is on; its own station settings come back when you stop. No Box is keyed."
        ' 
        ' BtnClose
        ' 
        BtnClose.Caption = "CLOSE"
        BtnClose.Location = New Point(20, 536)
        BtnClose.Name = "BtnClose"
        BtnClose.Size = New Size(106, 38)
        BtnClose.TabIndex = 28
        ' 
        ' FormRemoteHostSimulator
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        ClientSize = New Size(660, 660)
        Controls.Add(PnlCard)
        DoubleBuffered = True
        FormBorderStyle = FormBorderStyle.None
        MaximizeBox = False
        MaximumSize = New Size(660, 660)
        MinimizeBox = False
        MinimumSize = New Size(660, 660)
        Name = "FormRemoteHostSimulator"
        Padding = New Padding(3, 46, 3, 3)
        StartPosition = FormStartPosition.CenterScreen
        Text = "Host Simulator"
        PnlCard.ResumeLayout(False)
        PnlCard.PerformLayout()
        CType(NumActivity, ComponentModel.ISupportInitialize).EndInit()
        CType(NumVoices, ComponentModel.ISupportInitialize).EndInit()
        CType(NumWpm, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents PnlCard As Panel
    Friend WithEvents LblKicker As Label
    Friend WithEvents LblHeadline As Label
    Friend WithEvents LblIntro As Label
    Friend WithEvents LblStationIdCaption As Label
    Friend WithEvents TxtStationId As TextBox
    Friend WithEvents LblSecretCaption As Label
    Friend WithEvents TxtSecret As TextBox
    Friend WithEvents BtnShowSecret As ClassRemoteControlV2RigButton
    Friend WithEvents BtnNewSecret As ClassRemoteControlV2RigButton
    Friend WithEvents BtnCopy As ClassRemoteControlV2RigButton
    Friend WithEvents LblPresetCaption As Label
    Friend WithEvents LblActivity As Label
    Friend WithEvents NumActivity As NumericUpDown
    Friend WithEvents LblVoices As Label
    Friend WithEvents NumVoices As NumericUpDown
    Friend WithEvents LblWpm As Label
    Friend WithEvents NumWpm As NumericUpDown
    Friend WithEvents ChkNoise As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkQrn As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkQrm As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkQsb As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkFlutter As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkLids As ClassRemoteControlV2CheckBox
    Friend WithEvents BtnStart As ClassRemoteControlV2RigButton
    Friend WithEvents BtnStop As ClassRemoteControlV2RigButton
    Friend WithEvents LblStatusCaption As Label
    Friend WithEvents LblStatus As Label
    Friend WithEvents LblHint As Label
    Friend WithEvents BtnClose As ClassRemoteControlV2RigButton
End Class
End Namespace
