Namespace CW1
Partial Class FormAudioDecoder
    Inherits ClassRemoteControlV2FormBase

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        DecoderToolTip = New ToolTip(components)
        lblDevice = New Label()
        cmbDevices = New ComboBox()
        btnStart = New ClassRemoteControlV2RigButton()
        btnStop = New ClassRemoteControlV2RigButton()
        picSpectrum = New PictureBox()
        lblFreq = New Label()
        cmbFrequency = New ComboBox()
        lblBw = New Label()
        nudBandwidth = New NumericUpDown()
        infoStrip = New ClassAudioDecoderInfoStrip()
        txtDecoded = New ClassFlickerFreeRichTextBox()
        btnMetrics = New ClassRemoteControlV2RigButton()
        btnTimeline = New ClassRemoteControlV2RigButton()
        lblSpeedMin = New Label()
        cmbSpeedMin = New ComboBox()
        lblSpeedMax = New Label()
        cmbSpeedMax = New ComboBox()
        lblInputGain = New Label()
        cmbInputGain = New ComboBox()
        BtnTrain = New ClassRemoteControlV2RigButton()
        BtnClear = New ClassRemoteControlV2RigButton()
        BtnAnalysis = New ClassRemoteControlV2RigButton()
        CBAFC = New ClassRemoteControlV2CheckBox()
        cbRemoteAudio = New ClassRemoteControlV2CheckBox()
        btnSettings = New ClassRemoteControlV2RigButton()
        lblSettingsSummary = New Label()
        lblScpStatus = New Label()
        btnScpUpdate = New ClassRemoteControlV2RigButton()
        lblMyCall = New Label()
        txtMyCall = New TextBox()
        CType(picSpectrum, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudBandwidth, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' DecoderToolTip
        ' 
        DecoderToolTip.AutoPopDelay = 15000
        DecoderToolTip.InitialDelay = 400
        DecoderToolTip.ReshowDelay = 100
        ' 
        ' lblDevice
        ' 
        lblDevice.AutoSize = True
        lblDevice.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblDevice.Location = New Point(EdgeMargin, 57)
        lblDevice.Name = "lblDevice"
        lblDevice.Size = New Size(52, 19)
        lblDevice.TabIndex = 0
        DecoderToolTip.SetToolTip(lblDevice, "Audio to decode: a sound card input (e.g. your rig's USB audio) or a PC playback device via loopback.")
        lblDevice.Text = "Device:"
        ' 
        ' cmbDevices
        ' 
        cmbDevices.DropDownHeight = 118
        cmbDevices.DropDownStyle = ComboBoxStyle.DropDownList
        cmbDevices.DropDownWidth = 121
        cmbDevices.Font = New Font("Segoe UI", 10F, FontStyle.Bold, GraphicsUnit.Pixel)
        cmbDevices.FormattingEnabled = True
        cmbDevices.IntegralHeight = False
        cmbDevices.Location = New Point(97, 54)
        cmbDevices.MaxDropDownItems = 4
        cmbDevices.Name = "cmbDevices"
        cmbDevices.Size = New Size(631, 35)
        cmbDevices.TabIndex = 1
        DecoderToolTip.SetToolTip(cmbDevices, "Audio to decode: a sound card input (e.g. your rig's USB audio) or a PC playback device via loopback.")
        ' 
        ' btnStart
        ' 
        btnStart.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnStart.Location = New Point(571, 113)
        btnStart.Margin = New Padding(4, 6, 4, 6)
        btnStart.Name = "btnStart"
        btnStart.Size = New Size(67, ButtonHeight)
        btnStart.TabIndex = 2
        DecoderToolTip.SetToolTip(btnStart, "Start decoding the selected audio device. Switches remote audio off.")
        btnStart.Caption = "Start"
        ' 
        ' btnStop
        ' 
        btnStop.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnStop.Enabled = False
        btnStop.Location = New Point(649, 113)
        btnStop.Margin = New Padding(4, 6, 4, 6)
        btnStop.Name = "btnStop"
        btnStop.Size = New Size(StartStopWidth, ButtonHeight)
        btnStop.TabIndex = 3
        DecoderToolTip.SetToolTip(btnStop, "Stop decoding.")
        btnStop.Caption = "Stop"
        ' 
        ' picSpectrum
        ' 
        picSpectrum.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        picSpectrum.BackColor = Color.Black
        picSpectrum.Location = New Point(EdgeMargin, 175)
        picSpectrum.Name = "picSpectrum"
        picSpectrum.Size = New Size(498, 232)
        picSpectrum.TabIndex = 5
        DecoderToolTip.SetToolTip(picSpectrum, "Spectrum and waterfall. Click a signal to tune the decoder to it." & vbCrLf & "A jump to another station restarts speed training.")
        picSpectrum.TabStop = False
        ' 
        ' lblFreq
        ' 
        lblFreq.AutoSize = True
        lblFreq.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblFreq.Location = New Point(EdgeMargin, 120)
        lblFreq.Name = "lblFreq"
        lblFreq.Size = New Size(78, 19)
        lblFreq.TabIndex = 6
        DecoderToolTip.SetToolTip(lblFreq, "Decoder pitch in Hz. Set it to the CW tone, or click the signal in the waterfall.")
        lblFreq.Text = "Frequency:"
        ' 
        ' cmbFrequency
        ' 
        cmbFrequency.DropDownHeight = 118
        cmbFrequency.DropDownStyle = ComboBoxStyle.DropDownList
        cmbFrequency.DropDownWidth = 121
        cmbFrequency.Font = New Font("Segoe UI", 13F, FontStyle.Bold, GraphicsUnit.Pixel)
        cmbFrequency.FormattingEnabled = True
        cmbFrequency.IntegralHeight = False
        cmbFrequency.Location = New Point(97, 114)
        cmbFrequency.MaxDropDownItems = 4
        cmbFrequency.Name = "cmbFrequency"
        cmbFrequency.Size = New Size(153, 35)
        cmbFrequency.TabIndex = 7
        DecoderToolTip.SetToolTip(cmbFrequency, "Decoder pitch in Hz. Set it to the CW tone, or click the signal in the waterfall.")
        ' 
        ' lblBw
        ' 
        lblBw.AutoSize = True
        lblBw.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblBw.Location = New Point(340, 121)
        lblBw.Name = "lblBw"
        lblBw.Size = New Size(81, 19)
        lblBw.TabIndex = 8
        DecoderToolTip.SetToolTip(lblBw, "Detector bandwidth in Hz. Narrow for QRM and QRN, wider for drifting signals. Also sets how far AFC may follow.")
        lblBw.Text = "Bandwidth:"
        ' 
        ' nudBandwidth
        ' 
        nudBandwidth.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        nudBandwidth.Location = New Point(442, 123)
        nudBandwidth.Maximum = New Decimal(New Integer() {LEARNED_DASH_SCAN, 0, 0, 0})
        nudBandwidth.Minimum = New Decimal(New Integer() {150, 0, 0, 0})
        nudBandwidth.Name = "nudBandwidth"
        nudBandwidth.Size = New Size(BandwidthWidth, 23)
        nudBandwidth.TabIndex = 9
        DecoderToolTip.SetToolTip(nudBandwidth, "Detector bandwidth in Hz. Narrow for QRM and QRN, wider for drifting signals. Also sets how far AFC may follow.")
        nudBandwidth.Value = New Decimal(New Integer() {150, 0, 0, 0})
        ' 
        ' infoStrip
        ' 
        infoStrip.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        infoStrip.Location = New Point(EdgeMargin, 415)
        infoStrip.Name = "infoStrip"
        infoStrip.Size = New Size(715, 30)
        infoStrip.TabIndex = 14
        infoStrip.TabStop = False
        ' 
        ' txtDecoded
        ' 
        txtDecoded.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        txtDecoded.BackColor = Color.Black
        txtDecoded.Font = New Font("Consolas", 12F, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        txtDecoded.ForeColor = Color.Lime
        txtDecoded.Location = New Point(EdgeMargin, 453)
        txtDecoded.Margin = New Padding(2, 3, 2, 3)
        txtDecoded.Name = "txtDecoded"
        txtDecoded.DetectUrls = False
        txtDecoded.ReadOnly = True
        txtDecoded.ScrollBars = RichTextBoxScrollBars.ForcedVertical
        txtDecoded.Size = New Size(715, 187)
        txtDecoded.TabIndex = 17
        ' 
        ' btnMetrics
        ' 
        btnMetrics.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        btnMetrics.Location = New Point(129, 649)
        btnMetrics.Margin = New Padding(2, 3, 2, 3)
        btnMetrics.Name = "btnMetrics"
        btnMetrics.Size = New Size(83, ButtonHeight)
        btnMetrics.TabIndex = 18
        DecoderToolTip.SetToolTip(btnMetrics, "Speed and timing figures: dot and dash length, dash/dot ratio, WPM.")
        btnMetrics.Caption = "Metrics"
        ' 
        ' btnTimeline
        ' 
        btnTimeline.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        btnTimeline.Location = New Point(216, 649)
        btnTimeline.Margin = New Padding(2, 3, 2, 3)
        btnTimeline.Name = "btnTimeline"
        btnTimeline.Size = New Size(87, ButtonHeight)
        btnTimeline.TabIndex = 19
        DecoderToolTip.SetToolTip(btnTimeline, "Live graph of the received key-down and key-up timing.")
        btnTimeline.Caption = "Timeline"
        ' 
        ' lblSpeedMin
        ' 
        lblSpeedMin.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblSpeedMin.AutoSize = True
        lblSpeedMin.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblSpeedMin.Location = New Point(523, 175)
        lblSpeedMin.Name = "lblSpeedMin"
        lblSpeedMin.Size = New Size(74, 19)
        lblSpeedMin.TabIndex = 20
        DecoderToolTip.SetToolTip(lblSpeedMin, "Slowest speed you expect. Speed readings below it are ignored.")
        lblSpeedMin.Text = "Min WPM:"
        ' 
        ' cmbSpeedMin
        ' 
        cmbSpeedMin.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        cmbSpeedMin.DropDownHeight = 118
        cmbSpeedMin.DropDownStyle = ComboBoxStyle.DropDownList
        cmbSpeedMin.DropDownWidth = 121
        cmbSpeedMin.Font = New Font("Segoe UI", 10F, FontStyle.Bold, GraphicsUnit.Pixel)
        cmbSpeedMin.FormattingEnabled = True
        cmbSpeedMin.IntegralHeight = False
        cmbSpeedMin.Location = New Point(523, 196)
        cmbSpeedMin.MaxDropDownItems = 4
        cmbSpeedMin.Name = "cmbSpeedMin"
        cmbSpeedMin.Size = New Size(205, 35)
        cmbSpeedMin.TabIndex = 21
        DecoderToolTip.SetToolTip(cmbSpeedMin, "Slowest speed you expect. Speed readings below it are ignored.")
        ' 
        ' lblSpeedMax
        ' 
        lblSpeedMax.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblSpeedMax.AutoSize = True
        lblSpeedMax.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblSpeedMax.Location = New Point(523, 243)
        lblSpeedMax.Name = "lblSpeedMax"
        lblSpeedMax.Size = New Size(78, 19)
        lblSpeedMax.TabIndex = 22
        DecoderToolTip.SetToolTip(lblSpeedMax, "Fastest speed you expect. Speed readings above it are ignored.")
        lblSpeedMax.Text = "Max WPM:"
        ' 
        ' cmbSpeedMax
        ' 
        cmbSpeedMax.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        cmbSpeedMax.DropDownHeight = 118
        cmbSpeedMax.DropDownStyle = ComboBoxStyle.DropDownList
        cmbSpeedMax.DropDownWidth = 121
        cmbSpeedMax.Font = New Font("Segoe UI", 10F, FontStyle.Bold, GraphicsUnit.Pixel)
        cmbSpeedMax.FormattingEnabled = True
        cmbSpeedMax.IntegralHeight = False
        cmbSpeedMax.Location = New Point(523, 265)
        cmbSpeedMax.MaxDropDownItems = 4
        cmbSpeedMax.Name = "cmbSpeedMax"
        cmbSpeedMax.Size = New Size(205, 35)
        cmbSpeedMax.TabIndex = 23
        DecoderToolTip.SetToolTip(cmbSpeedMax, "Fastest speed you expect. Speed readings above it are ignored.")
        ' 
        ' lblInputGain
        ' 
        lblInputGain.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblInputGain.AutoSize = True
        lblInputGain.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblInputGain.Location = New Point(523, 308)
        lblInputGain.Name = "lblInputGain"
        lblInputGain.Size = New Size(78, 19)
        lblInputGain.TabIndex = 29
        DecoderToolTip.SetToolTip(lblInputGain, "Boost for weak audio (1x–20x). Too much gain clips the signal.")
        lblInputGain.Text = "Input Gain:"
        ' 
        ' cmbInputGain
        ' 
        cmbInputGain.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        cmbInputGain.DropDownHeight = 118
        cmbInputGain.DropDownStyle = ComboBoxStyle.DropDownList
        cmbInputGain.DropDownWidth = 121
        cmbInputGain.Font = New Font("Segoe UI", 10F, FontStyle.Bold, GraphicsUnit.Pixel)
        cmbInputGain.FormattingEnabled = True
        cmbInputGain.IntegralHeight = False
        cmbInputGain.Location = New Point(523, 329)
        cmbInputGain.MaxDropDownItems = 4
        cmbInputGain.Name = "cmbInputGain"
        cmbInputGain.Size = New Size(MyCallFieldWidth, 35)
        cmbInputGain.TabIndex = 30
        DecoderToolTip.SetToolTip(cmbInputGain, "Boost for weak audio (1x–20x). Too much gain clips the signal.")
        ' 
        ' BtnTrain
        ' 
        BtnTrain.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        BtnTrain.Location = New Point(399, 649)
        BtnTrain.Margin = New Padding(4, 6, 4, 6)
        BtnTrain.Name = "BtnTrain"
        BtnTrain.Size = New Size(StartStopWidth, ButtonHeight)
        BtnTrain.TabIndex = 24
        DecoderToolTip.SetToolTip(BtnTrain, "Restart speed training. Use it when the station changed speed or you tuned to another one.")
        BtnTrain.Caption = "Train"
        ' 
        ' BtnClear
        ' 
        BtnClear.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        BtnClear.Location = New Point(561, 649)
        BtnClear.Margin = New Padding(4, 6, 4, 6)
        BtnClear.Name = "BtnClear"
        BtnClear.Size = New Size(66, ButtonHeight)
        BtnClear.TabIndex = 25
        DecoderToolTip.SetToolTip(BtnClear, "Clear the text and restart speed training.")
        BtnClear.Caption = "Clear"
        ' 
        ' BtnAnalysis
        ' 
        BtnAnalysis.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        BtnAnalysis.Location = New Point(EdgeMargin, 649)
        BtnAnalysis.Margin = New Padding(4, 6, 4, 6)
        BtnAnalysis.Name = "BtnAnalysis"
        BtnAnalysis.Size = New Size(90, ButtonHeight)
        BtnAnalysis.TabIndex = 26
        DecoderToolTip.SetToolTip(BtnAnalysis, "Table of the received dots, dashes and gaps, with replay.")
        BtnAnalysis.Caption = "Analysis"
        ' 
        ' CBAFC
        ' 
        CBAFC.AutoSize = True
        CBAFC.Location = New Point(266, 123)
        CBAFC.Margin = New Padding(2)
        CBAFC.Name = "CBAFC"
        CBAFC.Size = New Size(48, 19)
        CBAFC.TabIndex = 27
        DecoderToolTip.SetToolTip(CBAFC, "AFC: follow the signal's pitch (up to about two thirds of the bandwidth either side)." & vbCrLf & "Off: the decoder stays on the set frequency.")
        CBAFC.Text = "AFC"
        CBAFC.UseVisualStyleBackColor = True
        ' 
        ' cbRemoteAudio
        ' 
        cbRemoteAudio.AutoSize = True
        cbRemoteAudio.Location = New Point(EdgeMargin, SettingsButtonWidth)
        cbRemoteAudio.Margin = New Padding(2)
        cbRemoteAudio.Name = "cbRemoteAudio"
        cbRemoteAudio.Size = New Size(122, 19)
        cbRemoteAudio.TabIndex = 28
        DecoderToolTip.SetToolTip(cbRemoteAudio, "Decode the RX audio of the open remote session instead of a local device.")
        cbRemoteAudio.Text = "Use remote audio"
        cbRemoteAudio.UseVisualStyleBackColor = True
        ' 
        ' btnSettings
        ' 
        btnSettings.Location = New Point(636, 85)
        btnSettings.Margin = New Padding(4, 6, 4, 6)
        btnSettings.Name = "btnSettings"
        btnSettings.Size = New Size(SettingsButtonWidth, SourceRowHeight)
        btnSettings.TabIndex = 31
        btnSettings.Caption = "Settings ▲"
        ' 
        ' lblSettingsSummary
        ' 
        lblSettingsSummary.AutoEllipsis = True
        lblSettingsSummary.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblSettingsSummary.Location = New Point(150, SettingsButtonWidth)
        lblSettingsSummary.Name = "lblSettingsSummary"
        lblSettingsSummary.Size = New Size(470, 19)
        lblSettingsSummary.TabIndex = SourceRowHeight
        DecoderToolTip.SetToolTip(lblSettingsSummary, "Decoding the remote session's audio. With the settings rows folded, their values show here.")
        lblSettingsSummary.TextAlign = ContentAlignment.MiddleLeft
        lblSettingsSummary.Visible = False
        ' 
        ' lblScpStatus
        ' 
        lblScpStatus.AutoEllipsis = True
        lblScpStatus.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblScpStatus.Location = New Point(EdgeMargin, 380)
        lblScpStatus.Name = "lblScpStatus"
        lblScpStatus.Size = New Size(500, 19)
        lblScpStatus.TabIndex = 34
        lblScpStatus.Text = "MASTER.SCP"
        lblScpStatus.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' btnScpUpdate
        ' 
        btnScpUpdate.Location = New Point(648, 376)
        btnScpUpdate.Margin = New Padding(4, 6, 4, 6)
        btnScpUpdate.Name = "btnScpUpdate"
        btnScpUpdate.Size = New Size(FrequencyComboWidth, 28)
        btnScpUpdate.TabIndex = 35
        btnScpUpdate.Caption = "Update"
        ' 
        ' lblMyCall
        ' 
        lblMyCall.AutoSize = True
        lblMyCall.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        lblMyCall.Location = New Point(440, 380)
        lblMyCall.Name = "lblMyCall"
        lblMyCall.Size = New Size(56, 19)
        lblMyCall.TabIndex = ButtonHeight
        DecoderToolTip.SetToolTip(lblMyCall, "Your callsign: heard in the transcript, it is shown in red.")
        lblMyCall.Text = "My call:"
        ' 
        ' txtMyCall
        ' 
        txtMyCall.BorderStyle = BorderStyle.FixedSingle
        txtMyCall.CharacterCasing = CharacterCasing.Upper
        txtMyCall.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Pixel)
        txtMyCall.Location = New Point(502, 377)
        txtMyCall.MaxLength = 16
        txtMyCall.Name = "txtMyCall"
        txtMyCall.Size = New Size(130, 25)
        txtMyCall.TabIndex = 37
        DecoderToolTip.SetToolTip(txtMyCall, "Your callsign: heard in the transcript, it is shown in red. Leave empty to use the operator callsign of the Remote Station window.")
        ' 
        ' FormAudioDecoder
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(738, 694)
        Controls.Add(txtMyCall)
        Controls.Add(lblMyCall)
        Controls.Add(btnScpUpdate)
        Controls.Add(lblScpStatus)
        Controls.Add(lblSettingsSummary)
        Controls.Add(btnSettings)
        Controls.Add(cbRemoteAudio)
        Controls.Add(CBAFC)
        Controls.Add(cmbInputGain)
        Controls.Add(lblInputGain)
        Controls.Add(BtnAnalysis)
        Controls.Add(BtnClear)
        Controls.Add(BtnTrain)
        Controls.Add(cmbSpeedMax)
        Controls.Add(lblSpeedMax)
        Controls.Add(cmbSpeedMin)
        Controls.Add(lblSpeedMin)
        Controls.Add(btnTimeline)
        Controls.Add(btnMetrics)
        Controls.Add(txtDecoded)
        Controls.Add(infoStrip)
        Controls.Add(nudBandwidth)
        Controls.Add(lblBw)
        Controls.Add(cmbFrequency)
        Controls.Add(lblFreq)
        Controls.Add(picSpectrum)
        Controls.Add(btnStop)
        Controls.Add(btnStart)
        Controls.Add(cmbDevices)
        Controls.Add(lblDevice)
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.FromArgb(28, 31, DEFAULT_SPEED_MAX_WPM)
        DoubleBuffered = True
        MaximizeBox = False
        MinimumSize = New Size(629, 324)
        Name = "FormAudioDecoder"
        Padding = New Padding(3, StripHeight, 3, 3)
        Text = "Audio Decoder"
        CType(picSpectrum, ComponentModel.ISupportInitialize).EndInit()
        CType(nudBandwidth, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lblDevice As Label
End Class
End Namespace
