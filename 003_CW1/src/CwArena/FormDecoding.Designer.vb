Namespace CW1
Partial Class FormDecoding
    Inherits ClassRemoteControlV2FormBase

    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        SerialPortLocal = New IO.Ports.SerialPort(components)
        TimerLocalTimingDetect = New Timer(components)
        TxtDecodedText = New TextBox()
        PanelBottom = New Panel()
        TlpButtons = New TableLayoutPanel()
        BtnClearData = New ClassRemoteControlV2RigButton()
        BtnAnalysis = New ClassRemoteControlV2RigButton()
        BtnWinkey = New ClassRemoteControlV2RigButton()
        FlpWinkeyStatus = New FlowLayoutPanel()
        LedWinkey = New ClassRemoteControlV2Led()
        LabelWinkeyStatus = New Label()
        BtnMetrics = New ClassRemoteControlV2RigButton()
        BtnTimeline = New ClassRemoteControlV2RigButton()
        TlpStatus = New TableLayoutPanel()
        LabelMessage = New Label()
        FlpCounts = New FlowLayoutPanel()
        LabelDecodedCount = New Label()
        LabelLocalCount = New Label()
        PanelBottom.SuspendLayout()
        TlpButtons.SuspendLayout()
        FlpWinkeyStatus.SuspendLayout()
        TlpStatus.SuspendLayout()
        FlpCounts.SuspendLayout()
        SuspendLayout()
        ' 
        ' SerialPortLocal
        ' 
        SerialPortLocal.BaudRate = RENREDEX_BAUD_RATE
        SerialPortLocal.DataBits = 8
        SerialPortLocal.DtrEnable = False
        SerialPortLocal.Handshake = IO.Ports.Handshake.None
        SerialPortLocal.NewLine = vbLf
        SerialPortLocal.Parity = IO.Ports.Parity.None
        SerialPortLocal.PortName = "COM9"
        SerialPortLocal.ReadBufferSize = 8000
        SerialPortLocal.ReadTimeout = 5000
        SerialPortLocal.RtsEnable = False
        SerialPortLocal.StopBits = IO.Ports.StopBits.One
        SerialPortLocal.WriteBufferSize = 2048
        SerialPortLocal.WriteTimeout = 5000
        ' 
        ' TimerLocalTimingDetect
        ' 
        TimerLocalTimingDetect.Enabled = True
        TimerLocalTimingDetect.Interval = 50
        ' 
        ' TxtDecodedText
        ' 
        TxtDecodedText.Dock = DockStyle.Fill
        TxtDecodedText.Font = New Font("Consolas", 16F)
        TxtDecodedText.Location = New Point(3, 46)
        TxtDecodedText.Margin = New Padding(0, 4, 0, 4)
        TxtDecodedText.Multiline = True
        TxtDecodedText.Name = "TxtDecodedText"
        TxtDecodedText.ReadOnly = True
        TxtDecodedText.ScrollBars = ScrollBars.Vertical
        TxtDecodedText.Size = New Size(647, 391)
        TxtDecodedText.TabIndex = 0
        TxtDecodedText.TabStop = False
        ' 
        ' PanelBottom
        ' 
        PanelBottom.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        PanelBottom.Controls.Add(TlpButtons)
        PanelBottom.Controls.Add(TlpStatus)
        PanelBottom.Dock = DockStyle.Bottom
        PanelBottom.Location = New Point(3, 437)
        PanelBottom.Margin = New Padding(0)
        PanelBottom.Name = "PanelBottom"
        PanelBottom.Padding = New Padding(3, 4, 3, 2)
        PanelBottom.Size = New Size(647, 82)
        PanelBottom.TabIndex = 1
        ' 
        ' TlpButtons
        ' 
        TlpButtons.BackColor = Color.Transparent
        TlpButtons.ColumnCount = 7
        TlpButtons.ColumnStyles.Add(New ColumnStyle())
        TlpButtons.ColumnStyles.Add(New ColumnStyle())
        TlpButtons.ColumnStyles.Add(New ColumnStyle())
        TlpButtons.ColumnStyles.Add(New ColumnStyle())
        TlpButtons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TlpButtons.ColumnStyles.Add(New ColumnStyle())
        TlpButtons.ColumnStyles.Add(New ColumnStyle())
        TlpButtons.Controls.Add(BtnClearData, 0, 0)
        TlpButtons.Controls.Add(BtnAnalysis, 1, 0)
        TlpButtons.Controls.Add(BtnWinkey, 2, 0)
        TlpButtons.Controls.Add(FlpWinkeyStatus, 3, 0)
        TlpButtons.Controls.Add(BtnMetrics, 5, 0)
        TlpButtons.Controls.Add(BtnTimeline, 6, 0)
        TlpButtons.Dock = DockStyle.Fill
        TlpButtons.Location = New Point(3, 32)
        TlpButtons.Margin = New Padding(0)
        TlpButtons.Name = "TlpButtons"
        TlpButtons.RowCount = 1
        TlpButtons.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TlpButtons.Size = New Size(641, 48)
        TlpButtons.TabIndex = 1
        ' 
        ' BtnClearData
        ' 
        BtnClearData.Anchor = AnchorStyles.Left
        BtnClearData.Location = New Point(3, 6)
        BtnClearData.Margin = New Padding(3)
        BtnClearData.Name = "BtnClearData"
        BtnClearData.Size = New Size(90, 36)
        BtnClearData.TabIndex = 0
        BtnClearData.Caption = "Clear"
        ' 
        ' BtnAnalysis
        ' 
        BtnAnalysis.Anchor = AnchorStyles.Left
        BtnAnalysis.Location = New Point(99, 6)
        BtnAnalysis.Margin = New Padding(3)
        BtnAnalysis.Name = "BtnAnalysis"
        BtnAnalysis.Size = New Size(90, 36)
        BtnAnalysis.TabIndex = 1
        BtnAnalysis.Caption = "Analysis"
        ' 
        ' BtnWinkey
        ' 
        BtnWinkey.Anchor = AnchorStyles.Left
        BtnWinkey.Location = New Point(195, 6)
        BtnWinkey.Margin = New Padding(3)
        BtnWinkey.Name = "BtnWinkey"
        BtnWinkey.Size = New Size(90, 36)
        BtnWinkey.TabIndex = 2
        BtnWinkey.Caption = "Winkey"
        BtnWinkey.Visible = False
        ' 
        ' FlpWinkeyStatus
        ' 
        FlpWinkeyStatus.Anchor = AnchorStyles.Left
        FlpWinkeyStatus.AutoSize = True
        FlpWinkeyStatus.AutoSizeMode = AutoSizeMode.GrowAndShrink
        FlpWinkeyStatus.BackColor = Color.Transparent
        FlpWinkeyStatus.Controls.Add(LedWinkey)
        FlpWinkeyStatus.Controls.Add(LabelWinkeyStatus)
        FlpWinkeyStatus.Location = New Point(291, 14)
        FlpWinkeyStatus.Margin = New Padding(6, 3, 3, 3)
        FlpWinkeyStatus.Name = "FlpWinkeyStatus"
        FlpWinkeyStatus.Size = New Size(87, 20)
        FlpWinkeyStatus.TabIndex = 3
        FlpWinkeyStatus.WrapContents = False
        ' 
        ' LedWinkey
        ' 
        LedWinkey.Location = New Point(0, 3)
        LedWinkey.Margin = New Padding(0, 3, 6, 0)
        LedWinkey.Name = "LedWinkey"
        LedWinkey.Size = New Size(14, 14)
        LedWinkey.TabIndex = 0
        LedWinkey.Visible = False
        ' 
        ' LabelWinkeyStatus
        ' 
        LabelWinkeyStatus.AutoSize = True
        LabelWinkeyStatus.BackColor = Color.Transparent
        LabelWinkeyStatus.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        LabelWinkeyStatus.Location = New Point(20, 1)
        LabelWinkeyStatus.Margin = New Padding(0, 1, 0, 0)
        LabelWinkeyStatus.MinimumSize = New Size(126, 0)
        LabelWinkeyStatus.Name = "LabelWinkeyStatus"
        LabelWinkeyStatus.Size = New Size(67, 17)
        LabelWinkeyStatus.TabIndex = 1
        LabelWinkeyStatus.Text = "Winkey off"
        LabelWinkeyStatus.Visible = False
        ' 
        ' BtnMetrics
        ' 
        BtnMetrics.Anchor = AnchorStyles.Right
        BtnMetrics.Location = New Point(452, 6)
        BtnMetrics.Margin = New Padding(3)
        BtnMetrics.Name = "BtnMetrics"
        BtnMetrics.Size = New Size(90, 36)
        BtnMetrics.TabIndex = 4
        BtnMetrics.Caption = "Metrics"
        ' 
        ' BtnTimeline
        ' 
        BtnTimeline.Anchor = AnchorStyles.Right
        BtnTimeline.Location = New Point(548, 6)
        BtnTimeline.Margin = New Padding(3)
        BtnTimeline.Name = "BtnTimeline"
        BtnTimeline.Size = New Size(90, 36)
        BtnTimeline.TabIndex = 5
        BtnTimeline.Caption = "Timeline"
        ' 
        ' TlpStatus
        ' 
        TlpStatus.BackColor = Color.Transparent
        TlpStatus.ColumnCount = 2
        TlpStatus.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TlpStatus.ColumnStyles.Add(New ColumnStyle())
        TlpStatus.Controls.Add(LabelMessage, 0, 0)
        TlpStatus.Controls.Add(FlpCounts, 1, 0)
        TlpStatus.Dock = DockStyle.Top
        TlpStatus.Location = New Point(3, 4)
        TlpStatus.Margin = New Padding(0)
        TlpStatus.Name = "TlpStatus"
        TlpStatus.RowCount = 1
        TlpStatus.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TlpStatus.Size = New Size(641, 28)
        TlpStatus.TabIndex = 0
        ' 
        ' LabelMessage
        ' 
        LabelMessage.AutoEllipsis = True
        LabelMessage.Dock = DockStyle.Fill
        LabelMessage.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        LabelMessage.Location = New Point(3, 0)
        LabelMessage.Margin = New Padding(3, 0, 3, 0)
        LabelMessage.Name = "LabelMessage"
        LabelMessage.Size = New Size(383, 28)
        LabelMessage.TabIndex = 0
        LabelMessage.Text = "-"
        LabelMessage.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' FlpCounts
        ' 
        FlpCounts.Anchor = AnchorStyles.Right
        FlpCounts.AutoSize = True
        FlpCounts.AutoSizeMode = AutoSizeMode.GrowAndShrink
        FlpCounts.BackColor = Color.Transparent
        FlpCounts.Controls.Add(LabelDecodedCount)
        FlpCounts.Controls.Add(LabelLocalCount)
        FlpCounts.Location = New Point(392, 4)
        FlpCounts.Margin = New Padding(3, 0, 0, 0)
        FlpCounts.Name = "FlpCounts"
        FlpCounts.Size = New Size(249, 19)
        FlpCounts.TabIndex = 1
        FlpCounts.WrapContents = False
        ' 
        ' LabelDecodedCount
        ' 
        LabelDecodedCount.AutoSize = True
        LabelDecodedCount.BackColor = Color.Transparent
        LabelDecodedCount.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        LabelDecodedCount.Location = New Point(0, 0)
        LabelDecodedCount.Margin = New Padding(0, 0, 18, 0)
        LabelDecodedCount.MinimumSize = New Size(110, 0)
        LabelDecodedCount.Name = "LabelDecodedCount"
        LabelDecodedCount.Size = New Size(110, 17)
        LabelDecodedCount.TabIndex = 0
        LabelDecodedCount.Text = "Decoded: 0"
        LabelDecodedCount.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' LabelLocalCount
        ' 
        LabelLocalCount.AutoSize = True
        LabelLocalCount.BackColor = Color.Transparent
        LabelLocalCount.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        LabelLocalCount.Location = New Point(128, 0)
        LabelLocalCount.Margin = New Padding(0, 0, 3, 0)
        LabelLocalCount.MinimumSize = New Size(110, 0)
        LabelLocalCount.Name = "LabelLocalCount"
        LabelLocalCount.Size = New Size(110, 17)
        LabelLocalCount.TabIndex = 1
        LabelLocalCount.Text = "Items: 0"
        LabelLocalCount.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' FormDecoding
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        ClientSize = New Size(653, 522)
        Controls.Add(TxtDecodedText)
        Controls.Add(PanelBottom)
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DoubleBuffered = True
        Margin = New Padding(3, 4, 3, 4)
        MaximizeBox = False
        Name = "FormDecoding"
        Padding = New Padding(3, 46, 3, 3)
        StartPosition = FormStartPosition.WindowsDefaultLocation
        Text = "Decoding"
        PanelBottom.ResumeLayout(False)
        PanelBottom.PerformLayout()
        TlpButtons.ResumeLayout(False)
        TlpButtons.PerformLayout()
        FlpWinkeyStatus.ResumeLayout(False)
        FlpWinkeyStatus.PerformLayout()
        TlpStatus.ResumeLayout(False)
        TlpStatus.PerformLayout()
        FlpCounts.ResumeLayout(False)
        FlpCounts.PerformLayout()
        ResumeLayout(False)
        PerformLayout()

    End Sub

    Friend WithEvents SerialPortLocal As System.IO.Ports.SerialPort
    Friend WithEvents TimerLocalTimingDetect As Timer
    Friend WithEvents TxtDecodedText As TextBox
    Friend WithEvents LabelLocalCount As Label
    Friend WithEvents LabelDecodedCount As Label
    Friend WithEvents LabelMessage As Label
    Friend WithEvents BtnMetrics As ClassRemoteControlV2RigButton
    Friend WithEvents BtnTimeline As ClassRemoteControlV2RigButton
    Friend WithEvents BtnAnalysis As ClassRemoteControlV2RigButton
    Friend WithEvents BtnClearData As ClassRemoteControlV2RigButton
    Friend WithEvents BtnWinkey As ClassRemoteControlV2RigButton
    Friend WithEvents LedWinkey As ClassRemoteControlV2Led
    Friend WithEvents LabelWinkeyStatus As Label
    Friend WithEvents PanelBottom As Panel
    Friend WithEvents TlpStatus As TableLayoutPanel
    Friend WithEvents FlpCounts As FlowLayoutPanel
    Friend WithEvents TlpButtons As TableLayoutPanel
    Friend WithEvents FlpWinkeyStatus As FlowLayoutPanel
End Class
End Namespace
