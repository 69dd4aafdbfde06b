Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormArenaLoggerLink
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

    Friend WithEvents PnlCard As Panel
    Friend WithEvents LblKicker As Label
    Friend WithEvents LblHeadline As Label
    Friend WithEvents LblSetup As Label
    Friend WithEvents LblCatPort As Label
    Friend WithEvents CmbCatPort As ComboBox
    Friend WithEvents LblWinkeyPort As Label
    Friend WithEvents CmbWinkeyPort As ComboBox
    Friend WithEvents LblClusterPort As Label
    Friend WithEvents NudClusterPort As NumericUpDown
    Friend WithEvents LblProblems As Label
    Friend WithEvents LblLinkStatus As Label
    Friend WithEvents BtnConnect As ClassRemoteControlV2RigButton
    Friend WithEvents BtnCancel As ClassRemoteControlV2RigButton

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.PnlCard = New System.Windows.Forms.Panel()
        Me.LblKicker = New System.Windows.Forms.Label()
        Me.LblHeadline = New System.Windows.Forms.Label()
        Me.LblSetup = New System.Windows.Forms.Label()
        Me.LblCatPort = New System.Windows.Forms.Label()
        Me.CmbCatPort = New System.Windows.Forms.ComboBox()
        Me.LblWinkeyPort = New System.Windows.Forms.Label()
        Me.CmbWinkeyPort = New System.Windows.Forms.ComboBox()
        Me.LblClusterPort = New System.Windows.Forms.Label()
        Me.NudClusterPort = New System.Windows.Forms.NumericUpDown()
        Me.LblProblems = New System.Windows.Forms.Label()
        Me.LblLinkStatus = New System.Windows.Forms.Label()
        Me.BtnConnect = New CW1.ClassRemoteControlV2RigButton()
        Me.BtnCancel = New CW1.ClassRemoteControlV2RigButton()
        Me.PnlCard.SuspendLayout()
        CType(Me.NudClusterPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PnlCard
        '
        Me.PnlCard.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PnlCard.Controls.Add(Me.LblKicker)
        Me.PnlCard.Controls.Add(Me.LblHeadline)
        Me.PnlCard.Controls.Add(Me.LblSetup)
        Me.PnlCard.Controls.Add(Me.LblCatPort)
        Me.PnlCard.Controls.Add(Me.CmbCatPort)
        Me.PnlCard.Controls.Add(Me.LblWinkeyPort)
        Me.PnlCard.Controls.Add(Me.CmbWinkeyPort)
        Me.PnlCard.Controls.Add(Me.LblClusterPort)
        Me.PnlCard.Controls.Add(Me.NudClusterPort)
        Me.PnlCard.Controls.Add(Me.LblProblems)
        Me.PnlCard.Controls.Add(Me.LblLinkStatus)
        Me.PnlCard.Controls.Add(Me.BtnConnect)
        Me.PnlCard.Controls.Add(Me.BtnCancel)
        Me.PnlCard.Location = New System.Drawing.Point(14, 58)
        Me.PnlCard.Name = "PnlCard"
        Me.PnlCard.Size = New System.Drawing.Size(532, 394)
        Me.PnlCard.TabIndex = 0
        '
        'LblKicker
        '
        Me.LblKicker.AutoSize = True
        Me.LblKicker.Font = New System.Drawing.Font("Consolas", 8.0!, System.Drawing.FontStyle.Bold)
        Me.LblKicker.Location = New System.Drawing.Point(20, 14)
        Me.LblKicker.Name = "LblKicker"
        Me.LblKicker.Size = New System.Drawing.Size(160, 13)
        Me.LblKicker.TabIndex = 0
        Me.LblKicker.Text = "DX ARENA  ·  LOGGER LINK"
        '
        'LblHeadline
        '
        Me.LblHeadline.AutoSize = False
        Me.LblHeadline.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold)
        Me.LblHeadline.Location = New System.Drawing.Point(18, 32)
        Me.LblHeadline.Name = "LblHeadline"
        Me.LblHeadline.Size = New System.Drawing.Size(496, 30)
        Me.LblHeadline.TabIndex = 1
        Me.LblHeadline.Text = "Drive DX Arena from your logger"
        '
        'LblSetup
        '
        Me.LblSetup.AutoSize = False
        Me.LblSetup.Font = New System.Drawing.Font("Segoe UI", 9.5!)
        Me.LblSetup.Location = New System.Drawing.Point(20, 66)
        Me.LblSetup.Name = "LblSetup"
        Me.LblSetup.Size = New System.Drawing.Size(494, 76)
        Me.LblSetup.TabIndex = 2
        Me.LblSetup.Text = "In your logger: radio Kenwood TS-2000 on COM22." & Global.Microsoft.VisualBasic.ChrW(10) & "WinKeyer on COM24." & Global.Microsoft.VisualBasic.ChrW(10) & "DX cl" &
    "uster (telnet): 127.0.0.1, port 7373."
        '
        'LblCatPort
        '
        Me.LblCatPort.AutoSize = True
        Me.LblCatPort.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold)
        Me.LblCatPort.Location = New System.Drawing.Point(20, 150)
        Me.LblCatPort.Name = "LblCatPort"
        Me.LblCatPort.Size = New System.Drawing.Size(100, 13)
        Me.LblCatPort.TabIndex = 3
        Me.LblCatPort.Text = "DX ARENA CAT"
        '
        'CmbCatPort
        '
        Me.CmbCatPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbCatPort.Font = New System.Drawing.Font("Segoe UI", 9.5!)
        Me.CmbCatPort.FormattingEnabled = True
        Me.CmbCatPort.Location = New System.Drawing.Point(20, 168)
        Me.CmbCatPort.Name = "CmbCatPort"
        Me.CmbCatPort.Size = New System.Drawing.Size(140, 25)
        Me.CmbCatPort.TabIndex = 4
        '
        'LblWinkeyPort
        '
        Me.LblWinkeyPort.AutoSize = True
        Me.LblWinkeyPort.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold)
        Me.LblWinkeyPort.Location = New System.Drawing.Point(180, 150)
        Me.LblWinkeyPort.Name = "LblWinkeyPort"
        Me.LblWinkeyPort.Size = New System.Drawing.Size(110, 13)
        Me.LblWinkeyPort.TabIndex = 5
        Me.LblWinkeyPort.Text = "DX ARENA WINKEY"
        '
        'CmbWinkeyPort
        '
        Me.CmbWinkeyPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbWinkeyPort.Font = New System.Drawing.Font("Segoe UI", 9.5!)
        Me.CmbWinkeyPort.FormattingEnabled = True
        Me.CmbWinkeyPort.Location = New System.Drawing.Point(180, 168)
        Me.CmbWinkeyPort.Name = "CmbWinkeyPort"
        Me.CmbWinkeyPort.Size = New System.Drawing.Size(140, 25)
        Me.CmbWinkeyPort.TabIndex = 6
        '
        'LblClusterPort
        '
        Me.LblClusterPort.AutoSize = True
        Me.LblClusterPort.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold)
        Me.LblClusterPort.Location = New System.Drawing.Point(340, 150)
        Me.LblClusterPort.Name = "LblClusterPort"
        Me.LblClusterPort.Size = New System.Drawing.Size(90, 13)
        Me.LblClusterPort.TabIndex = 7
        Me.LblClusterPort.Text = "CLUSTER PORT"
        '
        'NudClusterPort
        '
        Me.NudClusterPort.Font = New System.Drawing.Font("Segoe UI", 9.5!)
        Me.NudClusterPort.Location = New System.Drawing.Point(340, 168)
        Me.NudClusterPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.NudClusterPort.Minimum = New Decimal(New Integer() {1024, 0, 0, 0})
        Me.NudClusterPort.Name = "NudClusterPort"
        Me.NudClusterPort.Size = New System.Drawing.Size(100, 24)
        Me.NudClusterPort.TabIndex = 8
        Me.NudClusterPort.Value = New Decimal(New Integer() {7373, 0, 0, 0})
        '
        'LblProblems
        '
        Me.LblProblems.AutoSize = False
        Me.LblProblems.Font = New System.Drawing.Font("Segoe UI", 9.5!)
        Me.LblProblems.Location = New System.Drawing.Point(20, 206)
        Me.LblProblems.Name = "LblProblems"
        Me.LblProblems.Size = New System.Drawing.Size(494, 76)
        Me.LblProblems.TabIndex = 9
        Me.LblProblems.Text = ""
        '
        'LblLinkStatus
        '
        Me.LblLinkStatus.AutoSize = False
        Me.LblLinkStatus.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.LblLinkStatus.Location = New System.Drawing.Point(20, 288)
        Me.LblLinkStatus.Name = "LblLinkStatus"
        Me.LblLinkStatus.Size = New System.Drawing.Size(494, 36)
        Me.LblLinkStatus.TabIndex = 10
        Me.LblLinkStatus.Text = ""
        '
        'BtnConnect
        '
        Me.BtnConnect.Caption = "CONNECT"
        Me.BtnConnect.Location = New System.Drawing.Point(20, 338)
        Me.BtnConnect.Name = "BtnConnect"
        Me.BtnConnect.Size = New System.Drawing.Size(150, 38)
        Me.BtnConnect.TabIndex = 11
        '
        'BtnCancel
        '
        Me.BtnCancel.Caption = "CANCEL"
        Me.BtnCancel.Location = New System.Drawing.Point(182, 338)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(150, 38)
        Me.BtnCancel.TabIndex = 12
        '
        'FormArenaLoggerLink
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(38, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(560, 466)
        Me.Controls.Add(Me.PnlCard)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(560, 466)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(560, 466)
        Me.Name = "FormArenaLoggerLink"
        Me.Padding = New System.Windows.Forms.Padding(3, 46, 3, 3)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Logger Link"
        Me.PnlCard.ResumeLayout(False)
        Me.PnlCard.PerformLayout()
        CType(Me.NudClusterPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
