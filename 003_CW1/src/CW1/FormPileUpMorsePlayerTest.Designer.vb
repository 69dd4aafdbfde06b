Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormPileUpMorsePlayerTest
    Inherits CW1.ClassRemoteControlV2FormBase

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                _player.StopPlayback()
                components?.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents TxtText As System.Windows.Forms.TextBox
    Friend WithEvents TblParameters As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents BtnPlay As System.Windows.Forms.Button
    Friend WithEvents BtnStop As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        TxtText = New System.Windows.Forms.TextBox()
        TblParameters = New System.Windows.Forms.TableLayoutPanel()
        BtnPlay = New System.Windows.Forms.Button()
        BtnStop = New System.Windows.Forms.Button()
        SuspendLayout()
        '
        'TxtText
        '
        TxtText.Location = New System.Drawing.Point(16, 56)
        TxtText.Name = "TxtText"
        TxtText.Size = New System.Drawing.Size(448, 23)
        TxtText.TabIndex = 0
        TxtText.Text = "DL1ABC DL1ABC"
        '
        'TblParameters
        '
        TblParameters.AutoScroll = True
        TblParameters.ColumnCount = 2
        TblParameters.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 240.0!))
        TblParameters.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 120.0!))
        TblParameters.Location = New System.Drawing.Point(16, 88)
        TblParameters.Name = "TblParameters"
        TblParameters.Size = New System.Drawing.Size(448, 440)
        TblParameters.TabIndex = 1
        '
        'BtnPlay
        '
        BtnPlay.Location = New System.Drawing.Point(16, 540)
        BtnPlay.Name = "BtnPlay"
        BtnPlay.Size = New System.Drawing.Size(96, 32)
        BtnPlay.TabIndex = 2
        BtnPlay.Text = "Play"
        '
        'BtnStop
        '
        BtnStop.Location = New System.Drawing.Point(120, 540)
        BtnStop.Name = "BtnStop"
        BtnStop.Size = New System.Drawing.Size(96, 32)
        BtnStop.TabIndex = 3
        BtnStop.Text = "Stop"
        '
        'FormPileUpMorsePlayerTest
        '
        ClientSize = New System.Drawing.Size(480, 588)
        Controls.Add(TxtText)
        Controls.Add(TblParameters)
        Controls.Add(BtnPlay)
        Controls.Add(BtnStop)
        Name = "FormPileUpMorsePlayerTest"
        Text = "PileUp Sound Config"
        ResumeLayout(False)
        PerformLayout()
    End Sub
End Class
End Namespace
