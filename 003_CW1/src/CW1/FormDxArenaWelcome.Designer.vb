Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormDxArenaWelcome
    Inherits ClassRemoteControlV2FormBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        PnlCard = New Panel()
        PnlIdentity = New Panel()
        LblWelcome = New Label()
        LblIntro = New Label()
        LblCall = New Label()
        TxtCall = New TextBox()
        LblName = New Label()
        TxtName = New TextBox()
        LblZonesCaption = New Label()
        LblZones = New Label()
        LblHint = New Label()
        BtnNext = New ClassRemoteControlV2RigButton()
        PnlChoice = New Panel()
        LblChoose = New Label()
        BtnQso = New ClassRemoteControlV2RigButton()
        LblQso = New Label()
        BtnPileUp = New ClassRemoteControlV2RigButton()
        LblPileUp = New Label()
        BtnContest = New ClassRemoteControlV2RigButton()
        LblContest = New Label()
        BtnBackChoice = New ClassRemoteControlV2RigButton()
        PnlReady = New Panel()
        LblReady = New Label()
        LblSetup = New Label()
        LblPressF1 = New Label()
        LblF1Note = New Label()
        BtnBackReady = New ClassRemoteControlV2RigButton()
        BtnCallCq = New ClassRemoteControlV2RigButton()
        PnlCard.SuspendLayout()
        PnlIdentity.SuspendLayout()
        PnlChoice.SuspendLayout()
        PnlReady.SuspendLayout()
        SuspendLayout()
        ' 
        ' PnlCard
        ' 
        PnlCard.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        PnlCard.Controls.Add(PnlIdentity)
        PnlCard.Controls.Add(PnlChoice)
        PnlCard.Controls.Add(PnlReady)
        PnlCard.Location = New Point(14, 58)
        PnlCard.Name = "PnlCard"
        PnlCard.Size = New Size(552, 300)
        PnlCard.TabIndex = 0
        ' 
        ' PnlIdentity
        ' 
        PnlIdentity.Controls.Add(LblWelcome)
        PnlIdentity.Controls.Add(LblIntro)
        PnlIdentity.Controls.Add(LblCall)
        PnlIdentity.Controls.Add(TxtCall)
        PnlIdentity.Controls.Add(LblName)
        PnlIdentity.Controls.Add(TxtName)
        PnlIdentity.Controls.Add(LblZonesCaption)
        PnlIdentity.Controls.Add(LblZones)
        PnlIdentity.Controls.Add(LblHint)
        PnlIdentity.Controls.Add(BtnNext)
        PnlIdentity.Dock = DockStyle.Fill
        PnlIdentity.Location = New Point(0, 0)
        PnlIdentity.Name = "PnlIdentity"
        PnlIdentity.Size = New Size(552, 300)
        PnlIdentity.TabIndex = 0
        ' 
        ' LblWelcome
        ' 
        LblWelcome.AutoSize = True
        LblWelcome.Font = New Font("Segoe UI", 13F, FontStyle.Bold)
        LblWelcome.Location = New Point(16, 14)
        LblWelcome.Name = "LblWelcome"
        LblWelcome.Size = New Size(240, 25)
        LblWelcome.TabIndex = 0
        LblWelcome.Text = "WELCOME TO CW DX ARENA"
        ' 
        ' LblIntro
        ' 
        LblIntro.Font = New Font("Segoe UI", 9F)
        LblIntro.Location = New Point(17, 48)
        LblIntro.Name = "LblIntro"
        LblIntro.Size = New Size(518, 36)
        LblIntro.TabIndex = 1
        LblIntro.Text = "Your station first. DX Arena fills in your CQ and ITU zones from your callsign."
        ' 
        ' LblCall
        ' 
        LblCall.AutoSize = True
        LblCall.Font = New Font("Segoe UI", 8F, FontStyle.Bold)
        LblCall.Location = New Point(17, 104)
        LblCall.Name = "LblCall"
        LblCall.Size = New Size(91, 13)
        LblCall.TabIndex = 2
        LblCall.Text = "YOUR CALLSIGN"
        ' 
        ' TxtCall
        ' 
        TxtCall.CharacterCasing = CharacterCasing.Upper
        TxtCall.Font = New Font("Segoe UI", 11F, FontStyle.Bold)
        TxtCall.Location = New Point(150, 98)
        TxtCall.MaxLength = 16
        TxtCall.Name = "TxtCall"
        TxtCall.Size = New Size(190, 27)
        TxtCall.TabIndex = 3
        ' 
        ' LblName
        ' 
        LblName.AutoSize = True
        LblName.Font = New Font("Segoe UI", 8F, FontStyle.Bold)
        LblName.Location = New Point(17, 144)
        LblName.Name = "LblName"
        LblName.Size = New Size(70, 13)
        LblName.TabIndex = 4
        LblName.Text = "YOUR NAME"
        ' 
        ' TxtName
        ' 
        TxtName.CharacterCasing = CharacterCasing.Upper
        TxtName.Font = New Font("Segoe UI", 11F, FontStyle.Bold)
        TxtName.Location = New Point(150, 138)
        TxtName.MaxLength = 12
        TxtName.Name = "TxtName"
        TxtName.Size = New Size(190, 27)
        TxtName.TabIndex = 5
        ' 
        ' LblZonesCaption
        ' 
        LblZonesCaption.AutoSize = True
        LblZonesCaption.Font = New Font("Segoe UI", 8F, FontStyle.Bold)
        LblZonesCaption.Location = New Point(17, 184)
        LblZonesCaption.Name = "LblZonesCaption"
        LblZonesCaption.Size = New Size(46, 13)
        LblZonesCaption.TabIndex = 6
        LblZonesCaption.Text = "ZONES"
        ' 
        ' LblZones
        ' 
        LblZones.Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)
        LblZones.Location = New Point(150, 179)
        LblZones.Name = "LblZones"
        LblZones.Size = New Size(385, 22)
        LblZones.TabIndex = 7
        LblZones.Text = "—"
        LblZones.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' LblHint
        ' 
        LblHint.AutoEllipsis = True
        LblHint.Font = New Font("Segoe UI", 8.5F, FontStyle.Bold)
        LblHint.Location = New Point(17, 252)
        LblHint.Name = "LblHint"
        LblHint.Size = New Size(400, 24)
        LblHint.TabIndex = 8
        LblHint.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' BtnNext
        ' 
        BtnNext.Caption = "NEXT"
        BtnNext.Location = New Point(431, 246)
        BtnNext.Name = "BtnNext"
        BtnNext.Size = New Size(104, 36)
        BtnNext.TabIndex = 9
        ' 
        ' PnlChoice
        ' 
        PnlChoice.Controls.Add(LblChoose)
        PnlChoice.Controls.Add(BtnQso)
        PnlChoice.Controls.Add(LblQso)
        PnlChoice.Controls.Add(BtnPileUp)
        PnlChoice.Controls.Add(LblPileUp)
        PnlChoice.Controls.Add(BtnContest)
        PnlChoice.Controls.Add(LblContest)
        PnlChoice.Controls.Add(BtnBackChoice)
        PnlChoice.Dock = DockStyle.Fill
        PnlChoice.Location = New Point(0, 0)
        PnlChoice.Name = "PnlChoice"
        PnlChoice.Size = New Size(552, 300)
        PnlChoice.TabIndex = 1
        PnlChoice.Visible = False
        ' 
        ' LblChoose
        ' 
        LblChoose.AutoSize = True
        LblChoose.Font = New Font("Segoe UI", 13F, FontStyle.Bold)
        LblChoose.Location = New Point(16, 14)
        LblChoose.Name = "LblChoose"
        LblChoose.Size = New Size(318, 25)
        LblChoose.TabIndex = 0
        LblChoose.Text = "WHAT DO YOU WANT TO PRACTICE?"
        ' 
        ' BtnQso
        ' 
        BtnQso.Caption = "QSO TRAINER"
        BtnQso.CaptionFontSize = 10.5F
        BtnQso.Location = New Point(17, 60)
        BtnQso.Name = "BtnQso"
        BtnQso.Size = New Size(162, 52)
        BtnQso.TabIndex = 1
        ' 
        ' LblQso
        ' 
        LblQso.Font = New Font("Segoe UI", 9F)
        LblQso.Location = New Point(17, 120)
        LblQso.Name = "LblQso"
        LblQso.Size = New Size(162, 92)
        LblQso.TabIndex = 2
        LblQso.Text = "One station at a time: call CQ, copy its call and report, say 73."
        ' 
        ' BtnPileUp
        ' 
        BtnPileUp.Caption = "PILE-UP 599"
        BtnPileUp.CaptionFontSize = 10.5F
        BtnPileUp.Location = New Point(195, 60)
        BtnPileUp.Name = "BtnPileUp"
        BtnPileUp.Size = New Size(162, 52)
        BtnPileUp.TabIndex = 3
        ' 
        ' LblPileUp
        ' 
        LblPileUp.Font = New Font("Segoe UI", 9F)
        LblPileUp.Location = New Point(195, 120)
        LblPileUp.Name = "LblPileUp"
        LblPileUp.Size = New Size(162, 92)
        LblPileUp.TabIndex = 4
        LblPileUp.Text = "You are the DX. A pile-up calls you."
        ' 
        ' BtnContest
        ' 
        BtnContest.Caption = "CONTEST"
        BtnContest.CaptionFontSize = 10.5F
        BtnContest.Location = New Point(373, 60)
        BtnContest.Name = "BtnContest"
        BtnContest.Size = New Size(162, 52)
        BtnContest.TabIndex = 5
        ' 
        ' LblContest
        ' 
        LblContest.Font = New Font("Segoe UI", 9F)
        LblContest.Location = New Point(373, 120)
        LblContest.Name = "LblContest"
        LblContest.Size = New Size(162, 92)
        LblContest.TabIndex = 6
        LblContest.Text = "CQ WW: callers send 599 and their CQ zone."
        ' 
        ' BtnBackChoice
        ' 
        BtnBackChoice.Caption = "BACK"
        BtnBackChoice.Location = New Point(17, 246)
        BtnBackChoice.Name = "BtnBackChoice"
        BtnBackChoice.Size = New Size(92, 36)
        BtnBackChoice.TabIndex = 7
        ' 
        ' PnlReady
        ' 
        PnlReady.Controls.Add(LblReady)
        PnlReady.Controls.Add(LblSetup)
        PnlReady.Controls.Add(LblPressF1)
        PnlReady.Controls.Add(LblF1Note)
        PnlReady.Controls.Add(BtnBackReady)
        PnlReady.Controls.Add(BtnCallCq)
        PnlReady.Dock = DockStyle.Fill
        PnlReady.Location = New Point(0, 0)
        PnlReady.Name = "PnlReady"
        PnlReady.Size = New Size(552, 300)
        PnlReady.TabIndex = 2
        PnlReady.Visible = False
        ' 
        ' LblReady
        ' 
        LblReady.AutoSize = True
        LblReady.Font = New Font("Segoe UI", 13F, FontStyle.Bold)
        LblReady.Location = New Point(16, 14)
        LblReady.Name = "LblReady"
        LblReady.Size = New Size(143, 25)
        LblReady.TabIndex = 0
        LblReady.Text = "YOU ARE READY"
        ' 
        ' LblSetup
        ' 
        LblSetup.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        LblSetup.Location = New Point(17, 50)
        LblSetup.Name = "LblSetup"
        LblSetup.Size = New Size(518, 40)
        LblSetup.TabIndex = 1
        ' 
        ' LblPressF1
        ' 
        LblPressF1.Font = New Font("Segoe UI", 17F, FontStyle.Bold)
        LblPressF1.Location = New Point(17, 104)
        LblPressF1.Name = "LblPressF1"
        LblPressF1.Size = New Size(518, 44)
        LblPressF1.TabIndex = 2
        LblPressF1.Text = "PRESS F1 TO START AND CALL CQ"
        LblPressF1.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' LblF1Note
        ' 
        LblF1Note.Font = New Font("Segoe UI", 9F)
        LblF1Note.Location = New Point(17, 156)
        LblF1Note.Name = "LblF1Note"
        LblF1Note.Size = New Size(518, 54)
        LblF1Note.TabIndex = 3
        LblF1Note.Text = "The run starts and your CQ goes out. Type the call you hear into CALL, then press Enter — Enter steps through the QSO."
        LblF1Note.TextAlign = ContentAlignment.TopCenter
        ' 
        ' BtnBackReady
        ' 
        BtnBackReady.Caption = "BACK"
        BtnBackReady.Location = New Point(17, 246)
        BtnBackReady.Name = "BtnBackReady"
        BtnBackReady.Size = New Size(92, 36)
        BtnBackReady.TabIndex = 4
        ' 
        ' BtnCallCq
        ' 
        BtnCallCq.Caption = "F1   CALL CQ"
        BtnCallCq.Location = New Point(395, 246)
        BtnCallCq.Name = "BtnCallCq"
        BtnCallCq.Size = New Size(140, 36)
        BtnCallCq.TabIndex = 5
        ' 
        ' FormDxArenaWelcome
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        ClientSize = New Size(580, 372)
        Controls.Add(PnlCard)
        DoubleBuffered = True
        FormBorderStyle = FormBorderStyle.None
        MaximizeBox = False
        MaximumSize = New Size(580, 372)
        MinimizeBox = False
        MinimumSize = New Size(580, 372)
        Name = "FormDxArenaWelcome"
        Padding = New Padding(3, 46, 3, 3)
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Welcome"
        PnlCard.ResumeLayout(False)
        PnlIdentity.ResumeLayout(False)
        PnlIdentity.PerformLayout()
        PnlChoice.ResumeLayout(False)
        PnlChoice.PerformLayout()
        PnlReady.ResumeLayout(False)
        PnlReady.PerformLayout()
        ResumeLayout(False)
    End Sub

    Friend WithEvents PnlCard As Panel
    Friend WithEvents PnlIdentity As Panel
    Friend WithEvents LblWelcome As Label
    Friend WithEvents LblIntro As Label
    Friend WithEvents LblCall As Label
    Friend WithEvents TxtCall As TextBox
    Friend WithEvents LblName As Label
    Friend WithEvents TxtName As TextBox
    Friend WithEvents LblZonesCaption As Label
    Friend WithEvents LblZones As Label
    Friend WithEvents LblHint As Label
    Friend WithEvents BtnNext As ClassRemoteControlV2RigButton
    Friend WithEvents PnlChoice As Panel
    Friend WithEvents LblChoose As Label
    Friend WithEvents BtnQso As ClassRemoteControlV2RigButton
    Friend WithEvents LblQso As Label
    Friend WithEvents BtnPileUp As ClassRemoteControlV2RigButton
    Friend WithEvents LblPileUp As Label
    Friend WithEvents BtnContest As ClassRemoteControlV2RigButton
    Friend WithEvents LblContest As Label
    Friend WithEvents BtnBackChoice As ClassRemoteControlV2RigButton
    Friend WithEvents PnlReady As Panel
    Friend WithEvents LblReady As Label
    Friend WithEvents LblSetup As Label
    Friend WithEvents LblPressF1 As Label
    Friend WithEvents LblF1Note As Label
    Friend WithEvents BtnBackReady As ClassRemoteControlV2RigButton
    Friend WithEvents BtnCallCq As ClassRemoteControlV2RigButton
End Class
End Namespace
