Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormRemoteConnectShutdown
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
        components = New ComponentModel.Container()
        cardShutdown = New ClassRemoteControlV2CardPanel()
        btnShutdown = New ClassRemoteControlV2RigButton()
        btnAbort = New ClassRemoteControlV2RigButton()
        lblCountdown = New Label()
        lblStatus = New Label()
        tmrStatusFade = New Timer(components)
        tmrCountdown = New Timer(components)
        cardShutdown.SuspendLayout()
        SuspendLayout()
        ' 
        ' cardShutdown
        ' 
        cardShutdown.Controls.Add(btnShutdown)
        cardShutdown.Controls.Add(btnAbort)
        cardShutdown.Controls.Add(lblCountdown)
        cardShutdown.Location = New Point(12, 60)
        cardShutdown.Margin = New Padding(14)
        cardShutdown.Name = "cardShutdown"
        cardShutdown.Size = New Size(300, 120)
        cardShutdown.TabIndex = 0
        ' 
        ' btnShutdown
        ' 
        btnShutdown.Location = New Point(18, 18)
        btnShutdown.Margin = New Padding(4, 6, 4, 6)
        btnShutdown.Name = "btnShutdown"
        btnShutdown.TabStop = False
        btnShutdown.Size = New Size(264, 40)
        btnShutdown.TabIndex = 0
        btnShutdown.Caption = "Shutdown Host PC"
        ' 
        ' btnAbort
        ' 
        btnAbort.Location = New Point(18, 18)
        btnAbort.Margin = New Padding(4, 6, 4, 6)
        btnAbort.Name = "btnAbort"
        btnAbort.TabStop = False
        btnAbort.Size = New Size(264, 40)
        btnAbort.TabIndex = 1
        btnAbort.Caption = "Abort pending shutdown"
        btnAbort.Visible = False
        ' 
        ' lblCountdown
        ' 
        lblCountdown.AutoSize = False
        lblCountdown.BackColor = Color.Transparent
        lblCountdown.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblCountdown.ForeColor = Color.FromArgb(CByte(170), CByte(170), CByte(175))
        lblCountdown.Location = New Point(18, 64)
        lblCountdown.Name = "lblCountdown"
        lblCountdown.Size = New Size(264, 40)
        lblCountdown.TabIndex = 2
        lblCountdown.TextAlign = ContentAlignment.MiddleCenter
        lblCountdown.Text = ""
        ' 
        ' lblStatus
        ' 
        lblStatus.AutoSize = False
        lblStatus.BackColor = Color.Transparent
        lblStatus.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblStatus.ForeColor = Color.FromArgb(CByte(170), CByte(170), CByte(175))
        lblStatus.Location = New Point(12, 186)
        lblStatus.Name = "lblStatus"
        lblStatus.Size = New Size(300, 22)
        lblStatus.TabIndex = 1
        lblStatus.TextAlign = ContentAlignment.MiddleCenter
        lblStatus.Text = ""
        ' 
        ' tmrStatusFade
        ' 
        tmrStatusFade.Interval = 4000
        ' 
        ' tmrCountdown
        ' 
        tmrCountdown.Interval = 1000
        ' 
        ' FormRemoteConnectShutdown
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(324, 217)
        Controls.Add(cardShutdown)
        Controls.Add(lblStatus)
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DoubleBuffered = True
        MaximizeBox = False
        Name = "FormRemoteConnectShutdown"
        Padding = New Padding(3, 46, 3, 3)
        Text = "Shutdown Host PC"
        cardShutdown.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents cardShutdown As ClassRemoteControlV2CardPanel
    Friend WithEvents btnShutdown As ClassRemoteControlV2RigButton
    Friend WithEvents btnAbort As ClassRemoteControlV2RigButton
    Friend WithEvents lblCountdown As Label
    Friend WithEvents lblStatus As Label
    Friend WithEvents tmrStatusFade As Timer
    Friend WithEvents tmrCountdown As Timer

End Class
End Namespace
