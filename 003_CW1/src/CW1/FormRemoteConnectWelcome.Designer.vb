Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormRemoteConnectWelcome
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
        Me.PnlCard = New System.Windows.Forms.Panel()
        Me.LblKicker = New System.Windows.Forms.Label()
        Me.PnlSetup = New System.Windows.Forms.Panel()
        Me.LblHeadline = New System.Windows.Forms.Label()
        Me.LblIntro = New System.Windows.Forms.Label()
        Me.LblCallsign = New System.Windows.Forms.Label()
        Me.TxtCallsign = New System.Windows.Forms.TextBox()
        Me.LblCallsignHint = New System.Windows.Forms.Label()
        Me.LblOutput = New System.Windows.Forms.Label()
        Me.CmbOutput = New System.Windows.Forms.ComboBox()
        Me.BtnTest = New ClassRemoteControlV2RigButton()
        Me.LblInput = New System.Windows.Forms.Label()
        Me.CmbInput = New System.Windows.Forms.ComboBox()
        Me.LblSetupStatus = New System.Windows.Forms.Label()
        Me.BtnLater = New ClassRemoteControlV2RigButton()
        Me.BtnNext = New ClassRemoteControlV2RigButton()
        Me.PnlDemo = New System.Windows.Forms.Panel()
        Me.LblDemoHeadline = New System.Windows.Forms.Label()
        Me.LblDemoIntro = New System.Windows.Forms.Label()
        Me.LblDemoStatus = New System.Windows.Forms.Label()
        Me.BtnDemoNo = New ClassRemoteControlV2RigButton()
        Me.BtnDemoConnect = New ClassRemoteControlV2RigButton()
        Me.PnlCard.SuspendLayout()
        Me.PnlSetup.SuspendLayout()
        Me.PnlDemo.SuspendLayout()
        Me.SuspendLayout()
        '
        'PnlCard
        '
        Me.PnlCard.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.PnlCard.Controls.Add(Me.LblKicker)
        Me.PnlCard.Controls.Add(Me.PnlSetup)
        Me.PnlCard.Controls.Add(Me.PnlDemo)
        Me.PnlCard.Location = New System.Drawing.Point(14, 58)
        Me.PnlCard.Name = "PnlCard"
        Me.PnlCard.Size = New System.Drawing.Size(632, 444)
        Me.PnlCard.TabIndex = 0
        '
        'LblKicker
        '
        Me.LblKicker.AutoSize = True
        Me.LblKicker.Font = New System.Drawing.Font("Consolas", 8.0!, System.Drawing.FontStyle.Bold)
        Me.LblKicker.Location = New System.Drawing.Point(20, 14)
        Me.LblKicker.Name = "LblKicker"
        Me.LblKicker.Size = New System.Drawing.Size(180, 13)
        Me.LblKicker.TabIndex = 0
        Me.LblKicker.Text = "REMOTE CONNECT  ·  WELCOME"
        '
        'PnlSetup
        '
        Me.PnlSetup.Controls.Add(Me.LblHeadline)
        Me.PnlSetup.Controls.Add(Me.LblIntro)
        Me.PnlSetup.Controls.Add(Me.LblCallsign)
        Me.PnlSetup.Controls.Add(Me.TxtCallsign)
        Me.PnlSetup.Controls.Add(Me.LblCallsignHint)
        Me.PnlSetup.Controls.Add(Me.LblOutput)
        Me.PnlSetup.Controls.Add(Me.CmbOutput)
        Me.PnlSetup.Controls.Add(Me.BtnTest)
        Me.PnlSetup.Controls.Add(Me.LblInput)
        Me.PnlSetup.Controls.Add(Me.CmbInput)
        Me.PnlSetup.Controls.Add(Me.LblSetupStatus)
        Me.PnlSetup.Controls.Add(Me.BtnLater)
        Me.PnlSetup.Controls.Add(Me.BtnNext)
        Me.PnlSetup.Location = New System.Drawing.Point(0, 30)
        Me.PnlSetup.Name = "PnlSetup"
        Me.PnlSetup.Size = New System.Drawing.Size(632, 414)
        Me.PnlSetup.TabIndex = 1
        '
        'LblHeadline
        '
        Me.LblHeadline.AutoSize = False
        Me.LblHeadline.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold)
        Me.LblHeadline.Location = New System.Drawing.Point(18, 2)
        Me.LblHeadline.Name = "LblHeadline"
        Me.LblHeadline.Size = New System.Drawing.Size(596, 30)
        Me.LblHeadline.TabIndex = 0
        Me.LblHeadline.Text = "Welcome to Remote World!"
        '
        'LblIntro
        '
        Me.LblIntro.AutoSize = False
        Me.LblIntro.Font = New System.Drawing.Font("Segoe UI", 9.5!)
        Me.LblIntro.Location = New System.Drawing.Point(20, 36)
        Me.LblIntro.Name = "LblIntro"
        Me.LblIntro.Size = New System.Drawing.Size(594, 40)
        Me.LblIntro.TabIndex = 1
        Me.LblIntro.UseMnemonic = False
        Me.LblIntro.Text = "Two quick steps: your callsign and your audio. You can change both later on the St" &
    "ations and Audio tabs."
        '
        'LblCallsign
        '
        Me.LblCallsign.AutoSize = True
        Me.LblCallsign.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.LblCallsign.Location = New System.Drawing.Point(20, 84)
        Me.LblCallsign.Name = "LblCallsign"
        Me.LblCallsign.Size = New System.Drawing.Size(170, 15)
        Me.LblCallsign.TabIndex = 2
        Me.LblCallsign.Text = "Your callsign (Operator-ID)"
        '
        'TxtCallsign
        '
        Me.TxtCallsign.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.TxtCallsign.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.TxtCallsign.Location = New System.Drawing.Point(20, 104)
        Me.TxtCallsign.MaxLength = 32
        Me.TxtCallsign.Name = "TxtCallsign"
        Me.TxtCallsign.Size = New System.Drawing.Size(200, 26)
        Me.TxtCallsign.TabIndex = 3
        '
        'LblCallsignHint
        '
        Me.LblCallsignHint.AutoSize = False
        Me.LblCallsignHint.Font = New System.Drawing.Font("Segoe UI", 8.5!)
        Me.LblCallsignHint.Location = New System.Drawing.Point(232, 102)
        Me.LblCallsignHint.Name = "LblCallsignHint"
        Me.LblCallsignHint.Size = New System.Drawing.Size(382, 32)
        Me.LblCallsignHint.TabIndex = 4
        Me.LblCallsignHint.UseMnemonic = False
        Me.LblCallsignHint.Text = "Stations show it while you are connected."
        '
        'LblOutput
        '
        Me.LblOutput.AutoSize = True
        Me.LblOutput.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.LblOutput.Location = New System.Drawing.Point(20, 146)
        Me.LblOutput.Name = "LblOutput"
        Me.LblOutput.Size = New System.Drawing.Size(230, 15)
        Me.LblOutput.TabIndex = 5
        Me.LblOutput.Text = "Receive audio: speakers or headphones"
        '
        'CmbOutput
        '
        Me.CmbOutput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbOutput.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CmbOutput.Font = New System.Drawing.Font("Segoe UI", 9.5!)
        Me.CmbOutput.Location = New System.Drawing.Point(20, 168)
        Me.CmbOutput.Name = "CmbOutput"
        Me.CmbOutput.Size = New System.Drawing.Size(480, 25)
        Me.CmbOutput.TabIndex = 6
        '
        'BtnTest
        '
        Me.BtnTest.Caption = "TEST"
        Me.BtnTest.Location = New System.Drawing.Point(510, 164)
        Me.BtnTest.Name = "BtnTest"
        Me.BtnTest.Size = New System.Drawing.Size(104, 32)
        Me.BtnTest.TabIndex = 7
        '
        'LblInput
        '
        Me.LblInput.AutoSize = True
        Me.LblInput.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.LblInput.Location = New System.Drawing.Point(20, 208)
        Me.LblInput.Name = "LblInput"
        Me.LblInput.Size = New System.Drawing.Size(250, 15)
        Me.LblInput.TabIndex = 8
        Me.LblInput.Text = "Microphone: for SSB and the voice keyer"
        '
        'CmbInput
        '
        Me.CmbInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbInput.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CmbInput.Font = New System.Drawing.Font("Segoe UI", 9.5!)
        Me.CmbInput.Location = New System.Drawing.Point(20, 230)
        Me.CmbInput.Name = "CmbInput"
        Me.CmbInput.Size = New System.Drawing.Size(594, 25)
        Me.CmbInput.TabIndex = 9
        '
        'LblSetupStatus
        '
        Me.LblSetupStatus.AutoSize = False
        Me.LblSetupStatus.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.LblSetupStatus.Location = New System.Drawing.Point(20, 266)
        Me.LblSetupStatus.Name = "LblSetupStatus"
        Me.LblSetupStatus.Size = New System.Drawing.Size(594, 40)
        Me.LblSetupStatus.TabIndex = 10
        Me.LblSetupStatus.UseMnemonic = False
        Me.LblSetupStatus.Text = ""
        '
        'BtnLater
        '
        Me.BtnLater.Caption = "LATER"
        Me.BtnLater.Location = New System.Drawing.Point(20, 358)
        Me.BtnLater.Name = "BtnLater"
        Me.BtnLater.Size = New System.Drawing.Size(120, 38)
        Me.BtnLater.TabIndex = 12
        '
        'BtnNext
        '
        Me.BtnNext.Caption = "NEXT  ›"
        Me.BtnNext.Location = New System.Drawing.Point(464, 358)
        Me.BtnNext.Name = "BtnNext"
        Me.BtnNext.Size = New System.Drawing.Size(150, 38)
        Me.BtnNext.TabIndex = 11
        '
        'PnlDemo
        '
        Me.PnlDemo.Controls.Add(Me.LblDemoHeadline)
        Me.PnlDemo.Controls.Add(Me.LblDemoIntro)
        Me.PnlDemo.Controls.Add(Me.LblDemoStatus)
        Me.PnlDemo.Controls.Add(Me.BtnDemoNo)
        Me.PnlDemo.Controls.Add(Me.BtnDemoConnect)
        Me.PnlDemo.Location = New System.Drawing.Point(0, 30)
        Me.PnlDemo.Name = "PnlDemo"
        Me.PnlDemo.Size = New System.Drawing.Size(632, 414)
        Me.PnlDemo.TabIndex = 2
        Me.PnlDemo.Visible = False
        '
        'LblDemoHeadline
        '
        Me.LblDemoHeadline.AutoSize = False
        Me.LblDemoHeadline.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold)
        Me.LblDemoHeadline.Location = New System.Drawing.Point(18, 2)
        Me.LblDemoHeadline.Name = "LblDemoHeadline"
        Me.LblDemoHeadline.Size = New System.Drawing.Size(596, 30)
        Me.LblDemoHeadline.TabIndex = 0
        Me.LblDemoHeadline.Text = "Try a DX Arena demo station?"
        '
        'LblDemoIntro
        '
        Me.LblDemoIntro.AutoSize = False
        Me.LblDemoIntro.Font = New System.Drawing.Font("Segoe UI", 9.5!)
        Me.LblDemoIntro.Location = New System.Drawing.Point(20, 36)
        Me.LblDemoIntro.Name = "LblDemoIntro"
        Me.LblDemoIntro.Size = New System.Drawing.Size(594, 240)
        Me.LblDemoIntro.TabIndex = 1
        Me.LblDemoIntro.UseMnemonic = False
        Me.LblDemoIntro.Text = "BrateNia demo stations use the BrateNia remote software with the BrateNia DX A" &
    "rena contest and QSO simulator in the background. And no, it's not AI: it's mont" &
    "hs of algorithm training by real contesters. You can try DX Arena itself in CW W" &
    "ORLD." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "You can try BrateNia Remote with your logging software, usi" &
    "ng the COM ports you saw when you installed BrateNia: set the radio port (usual" &
    "ly COM22) to a Kenwood TS-2000 and the WinKey port (usually COM24) to WinKey. Se" &
    "e https://bratenia.com/manual for how to set up your logger." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Testing your mi" &
    "crophone, voice keyer or data signal? Switch to SSB or a data mode and transmit:" &
    " the station plays back what it received, and the waterfall shows your signal." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Yo" &
    "ur station list includes DXARENA1. Connect when its light is green."
        '
        'LblDemoStatus
        '
        Me.LblDemoStatus.AutoSize = False
        Me.LblDemoStatus.Font = New System.Drawing.Font("Segoe UI", 9.5!, System.Drawing.FontStyle.Bold)
        Me.LblDemoStatus.Location = New System.Drawing.Point(20, 284)
        Me.LblDemoStatus.Name = "LblDemoStatus"
        Me.LblDemoStatus.Size = New System.Drawing.Size(594, 60)
        Me.LblDemoStatus.TabIndex = 2
        Me.LblDemoStatus.UseMnemonic = False
        Me.LblDemoStatus.Text = ""
        '
        'BtnDemoNo
        '
        Me.BtnDemoNo.Caption = "NOT NOW"
        Me.BtnDemoNo.Location = New System.Drawing.Point(20, 358)
        Me.BtnDemoNo.Name = "BtnDemoNo"
        Me.BtnDemoNo.Size = New System.Drawing.Size(120, 38)
        Me.BtnDemoNo.TabIndex = 4
        '
        'BtnDemoConnect
        '
        Me.BtnDemoConnect.Caption = "CONNECT  ›"
        Me.BtnDemoConnect.Location = New System.Drawing.Point(464, 358)
        Me.BtnDemoConnect.Name = "BtnDemoConnect"
        Me.BtnDemoConnect.Size = New System.Drawing.Size(150, 38)
        Me.BtnDemoConnect.TabIndex = 3
        '
        'FormRemoteConnectWelcome
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(660, 516)
        Me.Controls.Add(Me.PnlCard)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(660, 516)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(660, 516)
        Me.Name = "FormRemoteConnectWelcome"
        Me.Padding = New System.Windows.Forms.Padding(3, 46, 3, 3)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Welcome"
        Me.PnlCard.ResumeLayout(False)
        Me.PnlCard.PerformLayout()
        Me.PnlSetup.ResumeLayout(False)
        Me.PnlSetup.PerformLayout()
        Me.PnlDemo.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PnlCard As Panel
    Friend WithEvents LblKicker As Label
    Friend WithEvents PnlSetup As Panel
    Friend WithEvents LblHeadline As Label
    Friend WithEvents LblIntro As Label
    Friend WithEvents LblCallsign As Label
    Friend WithEvents TxtCallsign As TextBox
    Friend WithEvents LblCallsignHint As Label
    Friend WithEvents LblOutput As Label
    Friend WithEvents CmbOutput As ComboBox
    Friend WithEvents BtnTest As ClassRemoteControlV2RigButton
    Friend WithEvents LblInput As Label
    Friend WithEvents CmbInput As ComboBox
    Friend WithEvents LblSetupStatus As Label
    Friend WithEvents BtnLater As ClassRemoteControlV2RigButton
    Friend WithEvents BtnNext As ClassRemoteControlV2RigButton
    Friend WithEvents PnlDemo As Panel
    Friend WithEvents LblDemoHeadline As Label
    Friend WithEvents LblDemoIntro As Label
    Friend WithEvents LblDemoStatus As Label
    Friend WithEvents BtnDemoNo As ClassRemoteControlV2RigButton
    Friend WithEvents BtnDemoConnect As ClassRemoteControlV2RigButton
End Class
End Namespace
