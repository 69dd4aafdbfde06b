Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormRemoteConnectUrlSwitcher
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
        components = New System.ComponentModel.Container()
        cardButtons = New ClassRemoteControlV2CardPanel()
        btnSwitch1 = New ClassRemoteControlV2RigButton()
        btnSwitch2 = New ClassRemoteControlV2RigButton()
        btnSwitch3 = New ClassRemoteControlV2RigButton()
        btnSwitch4 = New ClassRemoteControlV2RigButton()
        btnSwitch5 = New ClassRemoteControlV2RigButton()
        btnSwitch6 = New ClassRemoteControlV2RigButton()
        btnSwitch7 = New ClassRemoteControlV2RigButton()
        btnSwitch8 = New ClassRemoteControlV2RigButton()
        btnSwitch9 = New ClassRemoteControlV2RigButton()
        btnSwitch10 = New ClassRemoteControlV2RigButton()
        lblStatus = New Label()
        tmrStatusFade = New Timer(components)
        cardButtons.SuspendLayout()
        SuspendLayout()
        ' 
        ' cardButtons
        ' 
        cardButtons.Controls.Add(btnSwitch1)
        cardButtons.Controls.Add(btnSwitch2)
        cardButtons.Controls.Add(btnSwitch3)
        cardButtons.Controls.Add(btnSwitch4)
        cardButtons.Controls.Add(btnSwitch5)
        cardButtons.Controls.Add(btnSwitch6)
        cardButtons.Controls.Add(btnSwitch7)
        cardButtons.Controls.Add(btnSwitch8)
        cardButtons.Controls.Add(btnSwitch9)
        cardButtons.Controls.Add(btnSwitch10)
        cardButtons.Location = New Point(12, 46)
        cardButtons.Margin = New Padding(14)
        cardButtons.Name = "cardButtons"
        cardButtons.Size = New Size(290, 290)
        cardButtons.TabIndex = 0
        ' 
        ' btnSwitch1
        ' 
        btnSwitch1.Location = New Point(18, 18)
        btnSwitch1.Margin = New Padding(4, 6, 4, 6)
        btnSwitch1.Name = "btnSwitch1"
        btnSwitch1.Size = New Size(254, 36)
        btnSwitch1.TabIndex = 0
        btnSwitch1.Caption = "Switch 1"
        ' 
        ' btnSwitch2
        ' 
        btnSwitch2.Location = New Point(18, 66)
        btnSwitch2.Margin = New Padding(4, 6, 4, 6)
        btnSwitch2.Name = "btnSwitch2"
        btnSwitch2.Size = New Size(254, 36)
        btnSwitch2.TabIndex = 1
        btnSwitch2.Caption = "Switch 2"
        ' 
        ' btnSwitch3
        ' 
        btnSwitch3.Location = New Point(18, 114)
        btnSwitch3.Margin = New Padding(4, 6, 4, 6)
        btnSwitch3.Name = "btnSwitch3"
        btnSwitch3.Size = New Size(254, 36)
        btnSwitch3.TabIndex = 2
        btnSwitch3.Caption = "Switch 3"
        ' 
        ' btnSwitch4
        ' 
        btnSwitch4.Location = New Point(18, 162)
        btnSwitch4.Margin = New Padding(4, 6, 4, 6)
        btnSwitch4.Name = "btnSwitch4"
        btnSwitch4.Size = New Size(254, 36)
        btnSwitch4.TabIndex = 3
        btnSwitch4.Caption = "Switch 4"
        ' 
        ' btnSwitch5
        ' 
        btnSwitch5.Location = New Point(18, 210)
        btnSwitch5.Margin = New Padding(4, 6, 4, 6)
        btnSwitch5.Name = "btnSwitch5"
        btnSwitch5.Size = New Size(254, 36)
        btnSwitch5.TabIndex = 4
        btnSwitch5.Caption = "Switch 5"
        ' 
        ' btnSwitch6
        ' 
        btnSwitch6.Location = New Point(18, 258)
        btnSwitch6.Margin = New Padding(4, 6, 4, 6)
        btnSwitch6.Name = "btnSwitch6"
        btnSwitch6.Size = New Size(254, 36)
        btnSwitch6.TabIndex = 5
        btnSwitch6.Caption = "Switch 6"
        ' 
        ' btnSwitch7
        ' 
        btnSwitch7.Location = New Point(18, 306)
        btnSwitch7.Margin = New Padding(4, 6, 4, 6)
        btnSwitch7.Name = "btnSwitch7"
        btnSwitch7.Size = New Size(254, 36)
        btnSwitch7.TabIndex = 6
        btnSwitch7.Caption = "Switch 7"
        ' 
        ' btnSwitch8
        ' 
        btnSwitch8.Location = New Point(18, 354)
        btnSwitch8.Margin = New Padding(4, 6, 4, 6)
        btnSwitch8.Name = "btnSwitch8"
        btnSwitch8.Size = New Size(254, 36)
        btnSwitch8.TabIndex = 7
        btnSwitch8.Caption = "Switch 8"
        ' 
        ' btnSwitch9
        ' 
        btnSwitch9.Location = New Point(18, 402)
        btnSwitch9.Margin = New Padding(4, 6, 4, 6)
        btnSwitch9.Name = "btnSwitch9"
        btnSwitch9.Size = New Size(254, 36)
        btnSwitch9.TabIndex = 8
        btnSwitch9.Caption = "Switch 9"
        ' 
        ' btnSwitch10
        ' 
        btnSwitch10.Location = New Point(18, 450)
        btnSwitch10.Margin = New Padding(4, 6, 4, 6)
        btnSwitch10.Name = "btnSwitch10"
        btnSwitch10.Size = New Size(254, 36)
        btnSwitch10.TabIndex = 9
        btnSwitch10.Caption = "Switch 10"
        ' 
        ' lblStatus
        ' 
        lblStatus.AutoSize = False
        lblStatus.BackColor = Color.Transparent
        lblStatus.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblStatus.ForeColor = Color.FromArgb(CByte(170), CByte(170), CByte(175))
        lblStatus.Location = New Point(12, 342)
        lblStatus.Name = "lblStatus"
        lblStatus.Size = New Size(290, 22)
        lblStatus.TabIndex = 1
        lblStatus.TextAlign = ContentAlignment.MiddleCenter
        lblStatus.Text = ""
        ' 
        ' tmrStatusFade
        ' 
        tmrStatusFade.Interval = 3000
        ' 
        ' FormRemoteConnectUrlSwitcher
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(314, 373)
        Controls.Add(cardButtons)
        Controls.Add(lblStatus)
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DoubleBuffered = True
        MaximizeBox = False
        Name = "FormRemoteConnectUrlSwitcher"
        Padding = New Padding(3, 46, 3, 3)
        Text = "URL Switcher"
        cardButtons.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents cardButtons As ClassRemoteControlV2CardPanel
    Friend WithEvents btnSwitch1 As ClassRemoteControlV2RigButton
    Friend WithEvents btnSwitch2 As ClassRemoteControlV2RigButton
    Friend WithEvents btnSwitch3 As ClassRemoteControlV2RigButton
    Friend WithEvents btnSwitch4 As ClassRemoteControlV2RigButton
    Friend WithEvents btnSwitch5 As ClassRemoteControlV2RigButton
    Friend WithEvents btnSwitch6 As ClassRemoteControlV2RigButton
    Friend WithEvents btnSwitch7 As ClassRemoteControlV2RigButton
    Friend WithEvents btnSwitch8 As ClassRemoteControlV2RigButton
    Friend WithEvents btnSwitch9 As ClassRemoteControlV2RigButton
    Friend WithEvents btnSwitch10 As ClassRemoteControlV2RigButton
    Friend WithEvents lblStatus As Label
    Friend WithEvents tmrStatusFade As Timer
End Class
End Namespace
