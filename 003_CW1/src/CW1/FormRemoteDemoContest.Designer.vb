Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormRemoteDemoContest
    Inherits ClassRemoteControlV2FormBase

    'Form overrides dispose to clean up the component list.
    <Global.System.Diagnostics.DebuggerNonUserCode()> _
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
    <Global.System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.PnlCard = New System.Windows.Forms.Panel()
        Me.LblKicker = New System.Windows.Forms.Label()
        Me.LblHeadline = New System.Windows.Forms.Label()
        Me.LblIntro = New System.Windows.Forms.Label()
        Me.FlowContests = New ClassRemoteControlV2FlowPanel()
        Me.BtnUse = New ClassRemoteControlV2RigButton()
        Me.LblCountdown = New System.Windows.Forms.Label()
        Me.TmrSecond = New System.Windows.Forms.Timer(Me.components)
        Me.PnlCard.SuspendLayout()
        Me.SuspendLayout()
        '
        'PnlCard
        '
        Me.PnlCard.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PnlCard.Controls.Add(Me.LblKicker)
        Me.PnlCard.Controls.Add(Me.LblHeadline)
        Me.PnlCard.Controls.Add(Me.LblIntro)
        Me.PnlCard.Controls.Add(Me.FlowContests)
        Me.PnlCard.Controls.Add(Me.BtnUse)
        Me.PnlCard.Controls.Add(Me.LblCountdown)
        Me.PnlCard.Location = New System.Drawing.Point(14, 58)
        Me.PnlCard.Name = "PnlCard"
        Me.PnlCard.Size = New System.Drawing.Size(532, 452)
        Me.PnlCard.TabIndex = 0
        '
        'LblKicker
        '
        Me.LblKicker.AutoSize = True
        Me.LblKicker.Font = New System.Drawing.Font("Consolas", 8.0!, System.Drawing.FontStyle.Bold)
        Me.LblKicker.Location = New System.Drawing.Point(20, 14)
        Me.LblKicker.Name = "LblKicker"
        Me.LblKicker.Size = New System.Drawing.Size(200, 13)
        Me.LblKicker.TabIndex = 0
        Me.LblKicker.Text = "REMOTE CONNECT  ·  DEMO STATION"
        '
        'LblHeadline
        '
        Me.LblHeadline.AutoSize = False
        Me.LblHeadline.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold)
        Me.LblHeadline.Location = New System.Drawing.Point(18, 32)
        Me.LblHeadline.Name = "LblHeadline"
        Me.LblHeadline.Size = New System.Drawing.Size(496, 30)
        Me.LblHeadline.TabIndex = 1
        Me.LblHeadline.Text = "DXSIM is a DX Arena host"
        '
        'LblIntro
        '
        Me.LblIntro.AutoSize = False
        Me.LblIntro.Font = New System.Drawing.Font("Segoe UI", 9.5!)
        Me.LblIntro.Location = New System.Drawing.Point(20, 66)
        Me.LblIntro.Name = "LblIntro"
        Me.LblIntro.Size = New System.Drawing.Size(494, 56)
        Me.LblIntro.TabIndex = 2
        Me.LblIntro.UseMnemonic = False
        Me.LblIntro.Text = "Call CQ or do Search&Pounce like in a real contest. Choose a contest, use the Ope" & _
    "rator ID you entered as your callsign and use the correct exchange for the conte" & _
    "st."
        '
        'FlowContests
        '
        Me.FlowContests.AutoScroll = True
        Me.FlowContests.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.FlowContests.Location = New System.Drawing.Point(20, 128)
        Me.FlowContests.Name = "FlowContests"
        Me.FlowContests.Padding = New System.Windows.Forms.Padding(8, 6, 8, 6)
        Me.FlowContests.Size = New System.Drawing.Size(494, 220)
        Me.FlowContests.TabIndex = 3
        Me.FlowContests.WrapContents = False
        '
        'BtnUse
        '
        Me.BtnUse.Caption = "USE"
        Me.BtnUse.CaptionFontSize = 13.0!
        Me.BtnUse.Location = New System.Drawing.Point(20, 360)
        Me.BtnUse.Name = "BtnUse"
        Me.BtnUse.Size = New System.Drawing.Size(494, 54)
        Me.BtnUse.TabIndex = 5
        '
        'LblCountdown
        '
        Me.LblCountdown.AutoSize = False
        Me.LblCountdown.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.LblCountdown.Location = New System.Drawing.Point(20, 420)
        Me.LblCountdown.Name = "LblCountdown"
        Me.LblCountdown.Size = New System.Drawing.Size(494, 20)
        Me.LblCountdown.TabIndex = 6
        Me.LblCountdown.Text = "No choice: this window closes in 30 s and CQ WW keeps running."
        Me.LblCountdown.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.LblCountdown.UseMnemonic = False
        '
        'TmrSecond
        '
        Me.TmrSecond.Interval = 1000
        '
        'FormRemoteDemoContest
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(560, 524)
        Me.Controls.Add(Me.PnlCard)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(560, 524)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(560, 524)
        Me.Name = "FormRemoteDemoContest"
        Me.Padding = New System.Windows.Forms.Padding(3, 46, 3, 3)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Demo Station"
        Me.PnlCard.ResumeLayout(False)
        Me.PnlCard.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PnlCard As Panel
    Friend WithEvents LblKicker As Label
    Friend WithEvents LblHeadline As Label
    Friend WithEvents LblIntro As Label
    Friend WithEvents FlowContests As ClassRemoteControlV2FlowPanel
    Friend WithEvents BtnUse As ClassRemoteControlV2RigButton
    Friend WithEvents LblCountdown As Label
    Friend WithEvents TmrSecond As Timer
End Class
End Namespace
