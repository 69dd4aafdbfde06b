Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormN1mmBridgeSetup
    Inherits ClassRemoteControlV2FormBase

    Private components As System.ComponentModel.IContainer

    Friend WithEvents PnlCard As Panel
    Friend WithEvents LblKicker As Label
    Friend WithEvents LblHeadline As Label
    Friend WithEvents LblIntro As Label
    Friend WithEvents LblFolder As Label
    Friend WithEvents TxtUserDir As TextBox
    Friend WithEvents BtnBrowse As ClassRemoteControlV2RigButton
    Friend WithEvents LblStepBridge As Label
    Friend WithEvents LblStatus As Label
    Friend WithEvents BtnInstall As ClassRemoteControlV2RigButton
    Friend WithEvents LblStepBroadcast As Label
    Friend WithEvents LblBroadcastStatus As Label
    Friend WithEvents BtnBroadcast As ClassRemoteControlV2RigButton
    Friend WithEvents LblStepMorseRunner As Label
    Friend WithEvents LblMorseRunnerHelp As Label
    Friend WithEvents BtnCancel As ClassRemoteControlV2RigButton

    ''' <summary>
    ''' Overrides Dispose to clean up the component list.
    ''' </summary>
    ''' <param name="disposing">true to release both managed and unmanaged resources; otherwise, false.</param>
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

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        PnlCard = New Panel()
        LblKicker = New Label()
        LblHeadline = New Label()
        LblIntro = New Label()
        LblFolder = New Label()
        TxtUserDir = New TextBox()
        BtnBrowse = New ClassRemoteControlV2RigButton()
        LblStepBridge = New Label()
        LblStatus = New Label()
        BtnInstall = New ClassRemoteControlV2RigButton()
        LblStepBroadcast = New Label()
        LblBroadcastStatus = New Label()
        BtnBroadcast = New ClassRemoteControlV2RigButton()
        LblStepMorseRunner = New Label()
        LblMorseRunnerHelp = New Label()
        BtnCancel = New ClassRemoteControlV2RigButton()
        PnlCard.SuspendLayout()
        SuspendLayout()
        ' 
        ' PnlCard
        ' 
        PnlCard.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        PnlCard.Controls.Add(LblKicker)
        PnlCard.Controls.Add(LblHeadline)
        PnlCard.Controls.Add(LblIntro)
        PnlCard.Controls.Add(LblFolder)
        PnlCard.Controls.Add(TxtUserDir)
        PnlCard.Controls.Add(BtnBrowse)
        PnlCard.Controls.Add(LblStepBridge)
        PnlCard.Controls.Add(LblStatus)
        PnlCard.Controls.Add(BtnInstall)
        PnlCard.Controls.Add(LblStepBroadcast)
        PnlCard.Controls.Add(LblBroadcastStatus)
        PnlCard.Controls.Add(BtnBroadcast)
        PnlCard.Controls.Add(LblStepMorseRunner)
        PnlCard.Controls.Add(LblMorseRunnerHelp)
        PnlCard.Controls.Add(BtnCancel)
        PnlCard.Location = New Point(14, 58)
        PnlCard.Name = "PnlCard"
        PnlCard.Size = New Size(672, 600)
        PnlCard.TabIndex = 0
        ' 
        ' LblKicker
        ' 
        LblKicker.AutoSize = True
        LblKicker.Font = New Font("Consolas", 8F, FontStyle.Bold)
        LblKicker.Location = New Point(20, 14)
        LblKicker.Name = "LblKicker"
        LblKicker.Size = New Size(180, 13)
        LblKicker.TabIndex = 0
        LblKicker.Text = "DX ARENA  ·  N1MM+ LINK"
        ' 
        ' LblHeadline
        ' 
        LblHeadline.AutoSize = True
        LblHeadline.Font = New Font("Segoe UI", 14F, FontStyle.Bold)
        LblHeadline.Location = New Point(18, 32)
        LblHeadline.Name = "LblHeadline"
        LblHeadline.Size = New Size(420, 25)
        LblHeadline.TabIndex = 1
        LblHeadline.Text = "Run DX Arena from N1MM+"
        ' 
        ' LblIntro
        ' 
        LblIntro.AutoSize = False
        LblIntro.Font = New Font("Segoe UI", 9F)
        LblIntro.Location = New Point(20, 66)
        LblIntro.Name = "LblIntro"
        LblIntro.Size = New Size(532, 54)
        LblIntro.TabIndex = 2
        LblIntro.Text = "Two settings in N1MM+ make the link work: DX Arena takes the place of Morse Runner in N1MM+'s MorseRunner Mode, and N1MM+ broadcasts every QSO you log so DX Arena's log matches yours."
        ' 
        ' LblFolder
        ' 
        LblFolder.AutoSize = True
        LblFolder.Font = New Font("Consolas", 8F, FontStyle.Bold)
        LblFolder.Location = New Point(20, 128)
        LblFolder.Name = "LblFolder"
        LblFolder.Size = New Size(380, 13)
        LblFolder.TabIndex = 3
        LblFolder.Text = "N1MM+ USER FOLDER  ·  HOLDS N1MM LOGGER.INI"
        ' 
        ' TxtUserDir
        ' 
        TxtUserDir.Font = New Font("Segoe UI", 10F)
        TxtUserDir.Location = New Point(20, 148)
        TxtUserDir.Name = "TxtUserDir"
        TxtUserDir.Size = New Size(420, 25)
        TxtUserDir.TabIndex = 4
        ' 
        ' BtnBrowse
        ' 
        BtnBrowse.Caption = "BROWSE"
        BtnBrowse.Location = New Point(452, 142)
        BtnBrowse.Name = "BtnBrowse"
        BtnBrowse.Size = New Size(100, 36)
        BtnBrowse.TabIndex = 5
        ' 
        ' LblStepBridge
        ' 
        LblStepBridge.AutoSize = True
        LblStepBridge.Font = New Font("Consolas", 8F, FontStyle.Bold)
        LblStepBridge.Location = New Point(20, 196)
        LblStepBridge.Name = "LblStepBridge"
        LblStepBridge.Size = New Size(300, 13)
        LblStepBridge.TabIndex = 6
        LblStepBridge.Text = "1  ·  DX ARENA AS MORSE RUNNER"
        ' 
        ' LblStatus
        ' 
        LblStatus.AutoSize = False
        LblStatus.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        LblStatus.Location = New Point(20, 214)
        LblStatus.Name = "LblStatus"
        LblStatus.Size = New Size(532, 36)
        LblStatus.TabIndex = 7
        ' 
        ' BtnInstall
        ' 
        BtnInstall.Caption = "INSTALL DX ARENA AS MORSE RUNNER IN N1MM+"
        BtnInstall.Location = New Point(196, 254)
        BtnInstall.Name = "BtnInstall"
        BtnInstall.Size = New Size(356, 38)
        BtnInstall.TabIndex = 8
        ' 
        ' LblStepBroadcast
        ' 
        LblStepBroadcast.AutoSize = True
        LblStepBroadcast.Font = New Font("Consolas", 8F, FontStyle.Bold)
        LblStepBroadcast.Location = New Point(20, 312)
        LblStepBroadcast.Name = "LblStepBroadcast"
        LblStepBroadcast.Size = New Size(380, 13)
        LblStepBroadcast.TabIndex = 9
        LblStepBroadcast.Text = "2  ·  CONTACT BROADCAST  ·  YOUR LOGGED QSOS"
        ' 
        ' LblBroadcastStatus
        ' 
        LblBroadcastStatus.AutoSize = False
        LblBroadcastStatus.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        LblBroadcastStatus.Location = New Point(20, 330)
        LblBroadcastStatus.Name = "LblBroadcastStatus"
        LblBroadcastStatus.Size = New Size(532, 52)
        LblBroadcastStatus.TabIndex = 10
        ' 
        ' BtnBroadcast
        ' 
        BtnBroadcast.Caption = "SWITCH ON CONTACT BROADCAST IN N1MM+"
        BtnBroadcast.Location = New Point(196, 386)
        BtnBroadcast.Name = "BtnBroadcast"
        BtnBroadcast.Size = New Size(356, 38)
        BtnBroadcast.TabIndex = 11
        ' 
        ' LblStepMorseRunner
        ' 
        LblStepMorseRunner.AutoSize = True
        LblStepMorseRunner.Font = New Font("Consolas", 8F, FontStyle.Bold)
        LblStepMorseRunner.Location = New Point(20, 442)
        LblStepMorseRunner.Name = "LblStepMorseRunner"
        LblStepMorseRunner.Size = New Size(380, 13)
        LblStepMorseRunner.TabIndex = 12
        LblStepMorseRunner.Text = "3  ·  MORSERUNNER MODE  ·  IN N1MM+, EACH TIME"
        ' 
        ' LblMorseRunnerHelp
        ' 
        LblMorseRunnerHelp.AutoSize = False
        LblMorseRunnerHelp.Font = New Font("Segoe UI", 9F)
        LblMorseRunnerHelp.Location = New Point(20, 460)
        LblMorseRunnerHelp.Name = "LblMorseRunnerHelp"
        LblMorseRunnerHelp.Size = New Size(532, 80)
        LblMorseRunnerHelp.TabIndex = 13
        LblMorseRunnerHelp.Text = "Open a new contest: File > New Log in Database, log type CQWWCW or CQWPXCW. Then Config > Configure Ports, Mode Control, Winkey, etc., the Other tab: tick MorseRunner Mode and click OK. In the MorseRunner dialog that follows, set the duration and click Start MorseRunner. Tick N1MM+ LINK in DX Arena first."
        ' 
        ' BtnCancel
        ' 
        BtnCancel.Caption = "CLOSE"
        BtnCancel.Location = New Point(20, 546)
        BtnCancel.Name = "BtnCancel"
        BtnCancel.Size = New Size(106, 38)
        BtnCancel.TabIndex = 14
        ' 
        ' FormN1mmBridgeSetup
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        ClientSize = New Size(700, 672)
        Controls.Add(PnlCard)
        DoubleBuffered = True
        FormBorderStyle = FormBorderStyle.None
        MaximizeBox = False
        MaximumSize = New Size(700, 672)
        MinimizeBox = False
        MinimumSize = New Size(700, 672)
        Name = "FormN1mmBridgeSetup"
        Padding = New Padding(3, 46, 3, 3)
        StartPosition = FormStartPosition.CenterParent
        Text = "N1MM+ link setup"
        PnlCard.ResumeLayout(False)
        PnlCard.PerformLayout()
        ResumeLayout(False)
    End Sub

End Class
End Namespace
