Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormAudioGenerator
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
    Friend WithEvents LblWpm As System.Windows.Forms.Label
    Friend WithEvents NudWpm As System.Windows.Forms.NumericUpDown
    Friend WithEvents LblTone As System.Windows.Forms.Label
    Friend WithEvents NudTone As System.Windows.Forms.NumericUpDown
    Friend WithEvents LblVolume As System.Windows.Forms.Label
    Friend WithEvents TrkVolume As System.Windows.Forms.TrackBar
    Friend WithEvents BtnPlay As System.Windows.Forms.Button
    Friend WithEvents BtnStop As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        TxtText = New System.Windows.Forms.TextBox()
        LblWpm = New System.Windows.Forms.Label()
        NudWpm = New System.Windows.Forms.NumericUpDown()
        LblTone = New System.Windows.Forms.Label()
        NudTone = New System.Windows.Forms.NumericUpDown()
        LblVolume = New System.Windows.Forms.Label()
        TrkVolume = New System.Windows.Forms.TrackBar()
        BtnPlay = New System.Windows.Forms.Button()
        BtnStop = New System.Windows.Forms.Button()
        CType(NudWpm, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(NudTone, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(TrkVolume, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        '
        'TxtText
        '
        TxtText.Location = New System.Drawing.Point(16, 56)
        TxtText.Multiline = True
        TxtText.Name = "TxtText"
        TxtText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        TxtText.Size = New System.Drawing.Size(448, 120)
        TxtText.TabIndex = 0
        TxtText.Text = "CQ CQ DE OPENSHACK"
        '
        'LblWpm
        '
        LblWpm.AutoSize = True
        LblWpm.Location = New System.Drawing.Point(16, 192)
        LblWpm.Name = "LblWpm"
        LblWpm.Text = "WPM"
        '
        'NudWpm
        '
        NudWpm.Location = New System.Drawing.Point(64, 188)
        NudWpm.Maximum = New Decimal(New Integer() {60, 0, 0, 0})
        NudWpm.Minimum = New Decimal(New Integer() {5, 0, 0, 0})
        NudWpm.Name = "NudWpm"
        NudWpm.Size = New System.Drawing.Size(56, 23)
        NudWpm.TabIndex = 1
        NudWpm.Value = New Decimal(New Integer() {20, 0, 0, 0})
        '
        'LblTone
        '
        LblTone.AutoSize = True
        LblTone.Location = New System.Drawing.Point(136, 192)
        LblTone.Name = "LblTone"
        LblTone.Text = "Tone Hz"
        '
        'NudTone
        '
        NudTone.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        NudTone.Location = New System.Drawing.Point(200, 188)
        NudTone.Maximum = New Decimal(New Integer() {1200, 0, 0, 0})
        NudTone.Minimum = New Decimal(New Integer() {300, 0, 0, 0})
        NudTone.Name = "NudTone"
        NudTone.Size = New System.Drawing.Size(64, 23)
        NudTone.TabIndex = 2
        NudTone.Value = New Decimal(New Integer() {600, 0, 0, 0})
        '
        'LblVolume
        '
        LblVolume.AutoSize = True
        LblVolume.Location = New System.Drawing.Point(280, 192)
        LblVolume.Name = "LblVolume"
        LblVolume.Text = "Volume"
        '
        'TrkVolume
        '
        TrkVolume.Location = New System.Drawing.Point(336, 184)
        TrkVolume.Maximum = 100
        TrkVolume.Name = "TrkVolume"
        TrkVolume.Size = New System.Drawing.Size(128, 45)
        TrkVolume.TabIndex = 3
        TrkVolume.TickFrequency = 10
        TrkVolume.Value = 50
        '
        'BtnPlay
        '
        BtnPlay.Location = New System.Drawing.Point(16, 236)
        BtnPlay.Name = "BtnPlay"
        BtnPlay.Size = New System.Drawing.Size(96, 32)
        BtnPlay.TabIndex = 4
        BtnPlay.Text = "Play"
        '
        'BtnStop
        '
        BtnStop.Location = New System.Drawing.Point(120, 236)
        BtnStop.Name = "BtnStop"
        BtnStop.Size = New System.Drawing.Size(96, 32)
        BtnStop.TabIndex = 5
        BtnStop.Text = "Stop"
        '
        'FormAudioGenerator
        '
        ClientSize = New System.Drawing.Size(480, 284)
        Controls.Add(TxtText)
        Controls.Add(LblWpm)
        Controls.Add(NudWpm)
        Controls.Add(LblTone)
        Controls.Add(NudTone)
        Controls.Add(LblVolume)
        Controls.Add(TrkVolume)
        Controls.Add(BtnPlay)
        Controls.Add(BtnStop)
        Name = "FormAudioGenerator"
        Text = "CW Audio Generator"
        CType(NudWpm, System.ComponentModel.ISupportInitialize).EndInit()
        CType(NudTone, System.ComponentModel.ISupportInitialize).EndInit()
        CType(TrkVolume, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub
End Class
End Namespace
