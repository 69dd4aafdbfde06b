Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormTxReplayPlayer
    Inherits CW1.ClassRemoteControlV2FormBase

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                _generation += 1
                _player.StopPlayback()
                components?.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents BtnPlay As ClassRemoteControlV2RigButton
    Friend WithEvents BtnStop As ClassRemoteControlV2RigButton
    Friend WithEvents BtnSpeed1 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnSpeed2 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnSpeed3 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnSpeed4 As ClassRemoteControlV2RigButton
    Friend WithEvents LblPosition As System.Windows.Forms.Label
    Friend WithEvents TimerPosition As System.Windows.Forms.Timer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        BtnPlay = New ClassRemoteControlV2RigButton()
        BtnStop = New ClassRemoteControlV2RigButton()
        BtnSpeed1 = New ClassRemoteControlV2RigButton()
        BtnSpeed2 = New ClassRemoteControlV2RigButton()
        BtnSpeed3 = New ClassRemoteControlV2RigButton()
        BtnSpeed4 = New ClassRemoteControlV2RigButton()
        LblPosition = New System.Windows.Forms.Label()
        TimerPosition = New System.Windows.Forms.Timer(components)
        SuspendLayout()
        ' 
        ' BtnPlay
        ' 
        BtnPlay.Location = New System.Drawing.Point(10, 54)
        BtnPlay.Name = "BtnPlay"
        BtnPlay.Size = New System.Drawing.Size(86, 36)
        BtnPlay.TabIndex = 0
        BtnPlay.Caption = "Play"
        ' 
        ' BtnStop
        ' 
        BtnStop.Location = New System.Drawing.Point(100, 54)
        BtnStop.Name = "BtnStop"
        BtnStop.Size = New System.Drawing.Size(86, 36)
        BtnStop.TabIndex = 1
        BtnStop.Caption = "Stop"
        ' 
        ' BtnSpeed1
        ' 
        BtnSpeed1.Location = New System.Drawing.Point(206, 54)
        BtnSpeed1.Name = "BtnSpeed1"
        BtnSpeed1.Size = New System.Drawing.Size(48, 36)
        BtnSpeed1.TabIndex = 2
        BtnSpeed1.Caption = "1/1"
        ' 
        ' BtnSpeed2
        ' 
        BtnSpeed2.Location = New System.Drawing.Point(258, 54)
        BtnSpeed2.Name = "BtnSpeed2"
        BtnSpeed2.Size = New System.Drawing.Size(48, 36)
        BtnSpeed2.TabIndex = 3
        BtnSpeed2.Caption = "1/2"
        ' 
        ' BtnSpeed3
        ' 
        BtnSpeed3.Location = New System.Drawing.Point(310, 54)
        BtnSpeed3.Name = "BtnSpeed3"
        BtnSpeed3.Size = New System.Drawing.Size(48, 36)
        BtnSpeed3.TabIndex = 4
        BtnSpeed3.Caption = "1/3"
        ' 
        ' BtnSpeed4
        ' 
        BtnSpeed4.Location = New System.Drawing.Point(362, 54)
        BtnSpeed4.Name = "BtnSpeed4"
        BtnSpeed4.Size = New System.Drawing.Size(48, 36)
        BtnSpeed4.TabIndex = 5
        BtnSpeed4.Caption = "1/4"
        ' 
        ' LblPosition
        ' 
        LblPosition.Font = New System.Drawing.Font("Segoe UI", 13F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        LblPosition.ForeColor = System.Drawing.Color.FromArgb(CByte(170), CByte(170), CByte(175))
        LblPosition.Location = New System.Drawing.Point(10, 98)
        LblPosition.Name = "LblPosition"
        LblPosition.Size = New System.Drawing.Size(400, 24)
        LblPosition.TabIndex = 6
        LblPosition.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        ' 
        ' TimerPosition
        ' 
        TimerPosition.Interval = 40
        ' 
        ' FormTxReplayPlayer
        ' 
        AutoScaleDimensions = New System.Drawing.SizeF(7F, 15F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New System.Drawing.Size(420, 130)
        Controls.Add(BtnPlay)
        Controls.Add(BtnStop)
        Controls.Add(BtnSpeed1)
        Controls.Add(BtnSpeed2)
        Controls.Add(BtnSpeed3)
        Controls.Add(BtnSpeed4)
        Controls.Add(LblPosition)
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        BackColor = System.Drawing.Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DoubleBuffered = True
        MaximizeBox = False
        Name = "FormTxReplayPlayer"
        Padding = New System.Windows.Forms.Padding(3, 46, 3, 3)
        ShowInTaskbar = False
        StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Text = "Replay"
        ResumeLayout(False)
    End Sub
End Class
End Namespace
