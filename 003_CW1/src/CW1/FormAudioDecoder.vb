' Lays out, styles and starts up a Morse audio decoder window, and supplies the colors and fonts
' its transcript uses. The window has a text-only mode and panel modes, which show a spectrum
' picture, an info strip and settings rows. RelayoutContent is the one place where controls get
' their positions. The view mode, the collapsed state of the settings, remote-audio availability
' and the AFC checkbox all feed into LayoutPanel, and each toggle that changes them lays the
' window out again. Form load builds the device, frequency and bandwidth inputs, starts the timers
' and the transcript, and then picks the saved view mode. The transcript's own-call set comes from
' the My Call box when it holds a valid callsign, and otherwise from the station callsigns loaded
' in the background.
Namespace CW1
Partial Public Class FormAudioDecoder
    Inherits ClassRemoteControlV2FormBase

#Region "Controls"

    Friend WithEvents cmbDevices As ComboBox
    Friend WithEvents btnStart As ClassRemoteControlV2RigButton
    Friend WithEvents btnStop As ClassRemoteControlV2RigButton
    Friend WithEvents picSpectrum As PictureBox
    Friend WithEvents lblFreq As Label
    Friend WithEvents cmbFrequency As ComboBox
    Friend WithEvents lblBw As Label
    Friend WithEvents nudBandwidth As NumericUpDown
    Friend WithEvents infoStrip As ClassAudioDecoderInfoStrip
    Friend WithEvents txtDecoded As ClassFlickerFreeRichTextBox
    Friend WithEvents btnMetrics As ClassRemoteControlV2RigButton
    Friend WithEvents btnTimeline As ClassRemoteControlV2RigButton
    Friend WithEvents lblSpeedMin As Label
    Friend WithEvents cmbSpeedMin As ComboBox
    Friend WithEvents lblSpeedMax As Label
    Friend WithEvents cmbSpeedMax As ComboBox
    Friend WithEvents lblInputGain As Label
    Friend WithEvents cmbInputGain As ComboBox
    Friend WithEvents BtnTrain As ClassRemoteControlV2RigButton
    Friend WithEvents BtnClear As ClassRemoteControlV2RigButton
    Friend WithEvents BtnAnalysis As ClassRemoteControlV2RigButton
    Friend WithEvents CBAFC As ClassRemoteControlV2CheckBox
    Friend WithEvents cbRemoteAudio As ClassRemoteControlV2CheckBox
    Friend WithEvents btnSettings As ClassRemoteControlV2RigButton
    Friend WithEvents lblSettingsSummary As Label
    Friend WithEvents lblScpStatus As Label
    Friend WithEvents btnScpUpdate As ClassRemoteControlV2RigButton
    Friend WithEvents lblMyCall As Label
    Friend WithEvents txtMyCall As TextBox
    Friend WithEvents DecoderToolTip As ToolTip

#End Region

#Region "Chrome"

    ''' <summary>
    ''' Top strip that spans the full width and is always 40 px tall. ContentControls leaves it out,
    ''' so view modes never hide it or re-anchor it, and RelayoutContent does nothing while it is
    ''' Nothing.
    ''' </summary>
    Private _chromeBar As ClassRemoteControlV2ChromeBar

#End Region

#Region "Decoder Layout"

    ''' <summary>
    ''' Picks between LayoutTextOnly and LayoutPanel. It also decides whether WndProc blocks edge
    ''' resizing and whether ResizeEnd saves the window size.
    ''' </summary>
    Private _viewMode As DecoderViewMode
    ''' <summary>
    ''' RelayoutContent returns at once while this is False, so resize events that fire during
    ''' construction do not position half-built controls.
    ''' </summary>
    Private _layoutReady As Boolean
    ''' <summary>
    ''' When True, LayoutPanel hides the three settings rows and the spectrum moves up by three
    ''' ButtonHeight steps. The value is saved on every toggle.
    ''' </summary>
    Private _settingsCollapsed As Boolean
    Private _remoteAudioAvailable As Boolean
    Private _settingsToolTip As ToolTip
    ''' <summary>
    ''' Holds the last collapse state and summary that were applied, so UpdateSettingsSummary skips
    ''' label and tooltip updates that would change nothing.
    ''' </summary>
    Private _lastSettingsSummaryKey As String
    ''' <summary>
    ''' Pixel metrics for LayoutPanel. A source row takes 32 px plus a 6 px gap (the step of 38),
    ''' and each settings row and the bottom button row take 36 px.
    ''' </summary>
    Private Const EdgeMargin = 13
    Private Const SourceRowHeight = 32
    Private Const StripHeight = 46
    Private Const ButtonHeight = 36
    Private Const SettingsButtonWidth = 92
    Private Const StartStopWidth = 64
    Private Const FrequencyComboWidth = 80
    Private Const SmallComboWidth = 70
    ''' <summary>
    ''' X positions of the third settings column's label and input, recorded on each expanded
    ''' layout. They keep their last values while the settings are collapsed.
    ''' </summary>
    Private _settingsCol3 As Integer
    Private _settingsField3 As Integer
    Private Const FullSpectrumHeight = 170
    Private Const CompactSpectrumHeight = 140

    Private Sub RelayoutContent()
        If Not _layoutReady OrElse _chromeBar Is Nothing Then Return
        Dim s = Me.Size
        ' Read before anything moves, because resizing txtDecoded can change whether its last line
        ' is on screen. The transcript is scrolled back to the end only if it was already
        ' following the newest text.
        Dim followNewest = TranscriptShowsNewest()
        SuspendLayout()
        _chromeBar.SetBounds(0, 0, s.Width, 40)

        If _viewMode = DecoderViewMode.TextOnly Then
            LayoutTextOnly(s)
        Else
            ' The Spectrum mode gets the 140 px picture, and any other panel mode gets the 170 px
            ' one.
            LayoutPanel(s, If(_viewMode = DecoderViewMode.Spectrum,
                              CompactSpectrumHeight, FullSpectrumHeight))
        End If

        ResumeLayout()
        ' Runs after the layout, because the summary label's text depends on the same collapse
        ' state that LayoutPanel just applied.
        UpdateSettingsSummary()
        If followNewest Then ScrollTranscriptToNewest()
    End Sub

    ''' <summary>
    ''' Takes a snapshot of the top-level children other than the chrome bar. Because it is a new
    ''' list, callers can change visibility while they loop. Controls nested inside containers are
    ''' not included.
    ''' </summary>
    Private Function ContentControls() As List(Of Control)
        Dim result As New List(Of Control)
        For Each c As Control In Controls
            If c IsNot _chromeBar Then result.Add(c)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Hides every content control except the transcript. A 600×400 form gives a transcript at
    ''' (10,48) that is 580×342, which leaves 8 px below the 40 px chrome bar.
    ''' </summary>
    Private Sub LayoutTextOnly(viewSize As Size)
        For Each c In ContentControls()
            c.Visible = (c Is txtDecoded)
        Next

        Dim transcriptTop = 48
        ' With all four anchors, the transcript follows later form resizes without another
        ' relayout.
        txtDecoded.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or
                            AnchorStyles.Right Or AnchorStyles.Bottom
        txtDecoded.SetBounds(10, transcriptTop, viewSize.Width - 20,
                             viewSize.Height - transcriptTop - 10)
    End Sub

    ''' <summary>
    ''' Stacks rows downward from y=48 between 13 px margins, placing right-aligned buttons first so
    ''' that the left-side inputs can fill the space up to them. The second column starts 6 px past
    ''' the wider of lblDevice and lblSpeedMin, so the device combo and the min-speed combo line up.
    ''' </summary>
    Private Sub LayoutPanel(viewSize As Size, spectrumHeight As Integer)
        Dim left = EdgeMargin
        Dim right = viewSize.Width - EdgeMargin
        Dim width = right - left

        For Each c In ContentControls()
            ' Every control is first reset to top-left anchoring and made visible, and the steps
            ' below then hide what the current mode does not show.
            c.Anchor = AnchorStyles.Top Or AnchorStyles.Left
            c.Visible = True
        Next

        ' Audio source + STOP RX live on the trailing edge of the device
        ' row (STOP being the disconnect for a live remote stream).
        Dim col2X = left + MaxWidth(lblDevice, lblSpeedMin) + 6
        Dim top = 48
        ' In remote audio mode the local device selector and Start/Stop give way to the summary
        ' label in the same row.
        Dim sourceVisible = Not _isRemoteAudioMode
        btnSettings.SetBounds(right - SettingsButtonWidth, top, SettingsButtonWidth, SourceRowHeight)
        lblDevice.Visible = sourceVisible
        cmbDevices.Visible = sourceVisible
        btnStart.Visible = sourceVisible
        btnStop.Visible = sourceVisible
        lblSettingsSummary.Visible = Not sourceVisible
        If sourceVisible Then
            ' Example with a width of 700: right is 687, Settings sits at 595, Stop at 517 (14 px
            ' gap) and Start at 447 (6 px gap).
            btnStop.SetBounds(btnSettings.Left - 14 - StartStopWidth, top, StartStopWidth, SourceRowHeight)
            btnStart.SetBounds(btnStop.Left - 6 - StartStopWidth, top, StartStopWidth, SourceRowHeight)
            PlaceInRow(lblDevice, left, top, SourceRowHeight)
            ' The device combo stretches to 14 px short of Start, but is never narrower than 80
            ' px.
            cmbDevices.Width = Math.Max(FrequencyComboWidth, btnStart.Left - 14 - col2X)
            PlaceInRow(cmbDevices, col2X, top, SourceRowHeight)
        Else
            ' Math.Max keeps the width from going negative on a very narrow form.
            lblSettingsSummary.SetBounds(left, top, Math.Max(0, btnSettings.Left - 14 - left), SourceRowHeight)
        End If
        top += 38

        Dim showRemote = _remoteAudioAvailable OrElse _isRemoteAudioMode
        For Each c In New Control() {cbRemoteAudio, CBAFC, lblFreq, cmbFrequency, lblBw,
                nudBandwidth, lblSpeedMin, cmbSpeedMin, lblSpeedMax, cmbSpeedMax,
                lblInputGain, cmbInputGain, lblScpStatus, btnScpUpdate, lblMyCall, txtMyCall}
            ' All settings controls follow the collapse flag first, and the expanded branch below
            ' then hides individual ones.
            c.Visible = Not _settingsCollapsed
        Next

        If Not _settingsCollapsed Then
            cbRemoteAudio.Visible = showRemote
            ' When AFC is on, the manual frequency label and combo are hidden, but their column
            ' slot stays reserved.
            lblFreq.Visible = Not CBAFC.Checked
            cmbFrequency.Visible = Not CBAFC.Checked
            cmbFrequency.Width = FrequencyComboWidth
            nudBandwidth.Width = SmallComboWidth
            cmbSpeedMin.Width = SmallComboWidth
            cmbSpeedMax.Width = SmallComboWidth
            cmbInputGain.Width = SmallComboWidth

            Dim labelW = MaxWidth(lblFreq, lblSpeedMax)
            Dim numLabelW = MaxWidth(lblBw, lblInputGain)
            ' The first column must fit either both checkboxes side by side or the min-speed label
            ' plus its combo.
            Dim col1W = Math.Max(CBAFC.Width + If(showRemote, cbRemoteAudio.Width + 14, 0),
                                 col2X - left + SmallComboWidth)
            Dim col2W = labelW + 6 + Math.Max(FrequencyComboWidth, SmallComboWidth)
            Dim col3W = numLabelW + 6 + Math.Max(BandwidthWidth, SmallComboWidth)
            ' The leftover width is split into two gutters and clamped to 14..48 px. For example,
            ' width 674 with columns of 200, 160 and 180 gives 67, which becomes 48.
            Dim gutter = Math.Max(14, Math.Min(48, (width - col1W - col2W - col3W) \ 2))
            Dim threeX = left + col1W + gutter
            Dim extraX = threeX + col2W + gutter
            Dim freqInputX = threeX + labelW + 6
            Dim numInputX = extraX + numLabelW + 6
            _settingsCol3 = extraX
            _settingsField3 = numInputX

            Dim x1 = left
            ' When the remote checkbox is shown it comes first, and AFC follows 14 px after it.
            If showRemote Then
                PlaceInRow(cbRemoteAudio, x1, top, 30)
                x1 = cbRemoteAudio.Right + 14
            End If
            PlaceInRow(CBAFC, x1, top, 30)
            PlaceInRow(lblFreq, threeX, top, 30)
            PlaceInRow(cmbFrequency, freqInputX, top, 30)
            PlaceInRow(lblBw, extraX, top, 30)
            PlaceInRow(nudBandwidth, numInputX, top, 30)
            top += ButtonHeight

            PlaceInRow(lblSpeedMin, left, top, 30)
            PlaceInRow(cmbSpeedMin, col2X, top, 30)
            PlaceInRow(lblSpeedMax, threeX, top, 30)
            PlaceInRow(cmbSpeedMax, freqInputX, top, 30)
            PlaceInRow(lblInputGain, extraX, top, 30)
            PlaceInRow(cmbInputGain, numInputX, top, 30)
            top += ButtonHeight

            PlaceScpRow(left, right, top)
            top += ButtonHeight
        End If

        top += 2
        picSpectrum.SetBounds(left, top, width, spectrumHeight)
        top = picSpectrum.Bottom + 8
        infoStrip.SetBounds(left, top, width, StripHeight)
        top = infoStrip.Bottom + 8

        Dim buttonTop = viewSize.Height - EdgeMargin - ButtonHeight
        ' The transcript fills the space down to 8 px above the button row, but keeps at least 40
        ' px even when that means overlapping the buttons on a short form.
        txtDecoded.SetBounds(left, top, width, Math.Max(40, buttonTop - 8 - top))

        Dim bx = left
        ' The left buttons keep their own widths and are spaced 8 px apart. Clear is
        ' right-aligned, with Train 8 px to its left.
        For Each b In New Control() {BtnAnalysis, btnMetrics, btnTimeline}
            b.SetBounds(bx, buttonTop, b.Width, ButtonHeight)
            bx = b.Right + 8
        Next
        BtnClear.SetBounds(right - BtnClear.Width, buttonTop, BtnClear.Width, ButtonHeight)
        BtnTrain.SetBounds(BtnClear.Left - 8 - BtnTrain.Width, buttonTop,
                           BtnTrain.Width, ButtonHeight)
    End Sub

    ''' <summary>
    ''' Centers a control vertically in its row by setting only its Location. For example, a 23 px
    ''' control in a 30 px row lands 3 px down (integer division).
    ''' </summary>
    Private Shared Sub PlaceInRow(c As Control, x As Integer, rowTop As Integer, rowHeight As Integer)
        c.Location = New Point(x, rowTop + (rowHeight - c.Height) \ 2)
    End Sub

    ''' <summary>
    ''' Returns 0 when given no controls.
    ''' </summary>
    Private Shared Function MaxWidth(ParamArray controls As Control()) As Integer
        Dim w = 0
        For Each c In controls
            w = Math.Max(w, c.Width)
        Next
        Return w
    End Function

    ''' <summary>
    ''' The order matters: the caption flips first, the relayout uses the new flag, and then the
    ''' state is saved for the next session.
    ''' </summary>
    Private Sub btnSettings_Click(sender As Object, e As EventArgs)
        _settingsCollapsed = Not _settingsCollapsed
        UpdateSettingsButton()
        RelayoutContent()
        ClassAudioDecoderViewSettingsStore.SaveSettingsCollapsed(_settingsCollapsed)
    End Sub

    Private Sub UpdateSettingsButton()
        btnSettings.Caption = If(_settingsCollapsed, "Settings ▼", "Settings ▲")
    End Sub

    Private Sub UpdateSettingsSummary()
        ' Guards against calls made before the controls exist.
        If btnSettings Is Nothing OrElse lblSettingsSummary Is Nothing Then Return
        ' Example: with AFC off at 600 Hz, BW 250, and speeds 15 and 38, this builds "600 Hz · BW
        ' 250 Hz · 15–38 WPM · Gain …", with My Call appended when it is valid.
        Dim tune = If(_afcEnabled, "AFC", $"{CInt(_cachedFrequency)} Hz")
        Dim summary = $"{tune} · BW {CInt(_cachedBandwidth)} Hz · " &
                      $"{_filterMinWpm}–{_filterMaxWpm} WPM · Gain {GainSummaryText()}"
        Dim myCall = If(txtMyCall IsNot Nothing, MyCallBody(txtMyCall.Text), Nothing)
        If myCall IsNot Nothing Then summary &= $" · {myCall}"

        ' The button tooltip only changes together with the summary;
        ' rebuilding it on every periodic remote event would flicker.
        Dim summaryKey = If(_settingsCollapsed, "C:", "E:") & summary
        If summaryKey = _lastSettingsSummaryKey Then Return
        _lastSettingsSummaryKey = summaryKey

        ' LayoutPanel only shows this label in remote audio mode, so its text has a fixed "Remote
        ' audio" prefix.
        lblSettingsSummary.Text = If(_settingsCollapsed,
                                     "Remote audio · " & summary,
                                     "Remote audio")
        ' The tooltip is created on first use.
        If _settingsToolTip Is Nothing Then _settingsToolTip = New ToolTip()
        _settingsToolTip.SetToolTip(btnSettings,
            If(_settingsCollapsed,
               $"Show the settings rows ({summary})",
               "Hide the settings rows"))
    End Sub

    Private Sub SetRemoteAudioAvailable(available As Boolean)
        ' Relayout happens only when availability actually changes, so repeated calls with the
        ' same value cost nothing.
        If _remoteAudioAvailable = available Then Return
        _remoteAudioAvailable = available
        RelayoutContent()
    End Sub

    Private Const WM_NCHITTEST = &H84

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        If m.Msg = WM_NCHITTEST AndAlso _viewMode <> DecoderViewMode.TextOnly Then
            Dim hit = m.Result.ToInt32()
            ' Hit codes 10–17 are the Win32 border and corner areas. Turning them into HTCLIENT
            ' (1) stops edge resizing in the panel modes, while text-only mode stays resizable.
            If hit >= 10 AndAlso hit <= 17 Then m.Result = New IntPtr(1)
        End If
    End Sub

    Private Sub FormAudioDecoder_ResizeEnd(sender As Object, e As EventArgs)
        ' Only text-only mode saves its size, matching the fact that WndProc allows resizing only
        ' in that mode.
        If _viewMode = DecoderViewMode.TextOnly Then
            ClassAudioDecoderViewSettingsStore.SaveTextSize(Width, Height)
        End If
    End Sub

    ''' <summary>
    ''' Select Case True applies the first case that matches. Labels keep any custom color and only
    ''' lose the default color. txtMyCall's text color is left to UpdateMyCallField, which marks
    ''' invalid entries. The method recurses into container controls.
    ''' </summary>
    Private Sub StyleControlsRecursive(parent As Control)
        For Each child As Control In parent.Controls
            Select Case True
                Case TypeOf child Is Label
                    Dim l = CType(child, Label)
                    l.BackColor = Color.Transparent
                    If l.ForeColor = SystemColors.ControlText OrElse l.ForeColor = Control.DefaultForeColor Then
                        l.ForeColor = ClassRemoteControlV2Theme.EngravedLight
                    End If
                Case TypeOf child Is CheckBox
                    Dim chk = CType(child, CheckBox)
                    chk.BackColor = Color.Transparent
                    chk.ForeColor = ClassRemoteControlV2Theme.TextPrimary
                    chk.FlatStyle = FlatStyle.Flat
                    chk.FlatAppearance.BorderColor = ClassRemoteControlV2Theme.WindowBorder
                Case TypeOf child Is ComboBox
                    Dim cbx = CType(child, ComboBox)
                    cbx.FlatStyle = FlatStyle.Flat
                    cbx.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    cbx.ForeColor = ClassRemoteControlV2Theme.ButtonText
                Case TypeOf child Is NumericUpDown
                    child.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    child.ForeColor = ClassRemoteControlV2Theme.DigitActive
                Case child Is txtMyCall
                    child.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    UpdateMyCallField()
            End Select
            If child.HasChildren Then StyleControlsRecursive(child)
        Next
    End Sub

#End Region

#Region "TX Sent Stream"

    ''' <summary>
    ''' Decodes the locally sent transmit stream. Its CurrentWpm supplies the speed for sent
    ''' transcript lines.
    ''' </summary>
    Private WithEvents _sentTxDecoder As ClassRemoteTxStreamDecoder
    Private WithEvents _sentFlushTimer As Timer

#End Region

#Region "Properties"

    Private WithEvents _decodingTimer As Timer
    Private _filterMinWpm As Integer
    Private _filterMaxWpm As Integer
    ''' <summary>
    ''' Kept current by the frequency and bandwidth change handlers, so the summary and the getters
    ''' never parse control text.
    ''' </summary>
    Private _cachedFrequency As Double
    Private _cachedBandwidth As Double
    Private _isRemoteAudioMode As Boolean
    ''' <summary>
    ''' Polls every 2 seconds once Load starts it.
    ''' </summary>
    Private _remoteAvailabilityTimer As Timer
    Private _afcEnabled As Boolean
    Private ReadOnly _diagLog As ClassAudioDecoderLog
    ''' <summary>
    ''' Created only when capture is enabled; otherwise it stays Nothing.
    ''' </summary>
    Private _inputRecorder As ClassAudioDecoderCapture

    Private Function GetSelectedFrequency() As Double
        Return _cachedFrequency
    End Function

    Private Function GetSelectedBandwidth() As Double
        Return _cachedBandwidth
    End Function

#End Region

#Region " Constants "

    Private Const DEFAULT_SPEED_MAX_WPM = 38

#End Region

#Region " CW timing constants "

    Private Const DEEP_DROP_SPAN_MS = 40
    ''' <summary>
    ''' The dot length that ReceivedWpm turns into a received speed.
    ''' </summary>
    Private LastDotLength As Long

#End Region

#Region "Form Load"

    Private Sub FormAudioDecoder_Load(sender As Object, e As EventArgs)
        ' Skips all setup in the designer.
        If ClassDesignerHelper.IsInDesignerHost() Then Return

        ClassWindowStateManager.RestoreWindowState(Me, Nothing, True)
        EnumerateDevices()
        ' The device list must be filled before the saved device can be selected again.
        RestoreSavedDevice()
        AddHandler picSpectrum.MouseDown, AddressOf picSpectrum_MouseDown
        InitSpeedDropDowns()
        InitInputGainDropDown()
        UpdateSignalLed(False)
        InitTranscript()
        If ClassAudioDecoderCapture.IsEnabled Then
            _inputRecorder = New ClassAudioDecoderCapture(
                Sub(path As String, seconds As Double) _diagLog.LogCaptureChunk(path, seconds))
        End If

        picSpectrum.SizeMode = PictureBoxSizeMode.StretchImage
        ' Enforces a bandwidth floor of 150 Hz on both the minimum and the current value.
        If nudBandwidth.Minimum < 150D Then nudBandwidth.Minimum = 150D
        If nudBandwidth.Value < 150D Then nudBandwidth.Value = 150D

        cmbFrequency.DropDownStyle = ComboBoxStyle.DropDown
        cmbFrequency.Items.Clear()
        ' Offers five presets from 500 to 900 Hz. The DropDown style also accepts typed values,
        ' which the TextChanged handler picks up.
        For freq = 500 To 900 Step 100
            cmbFrequency.Items.Add(freq.ToString())
        Next
        cmbFrequency.SelectedItem = "600"
        AddHandler cmbFrequency.SelectedIndexChanged, AddressOf UpdateFrequencyCache
        AddHandler cmbFrequency.TextChanged, AddressOf UpdateFrequencyCache
        AddHandler _retuneDebounceTimer.Tick, AddressOf RetuneDebounceTimer_Tick
        ' Called once directly, because setting SelectedItem happened before the handlers were
        ' attached.
        UpdateFrequencyCache(Nothing, Nothing)

        AddHandler nudBandwidth.ValueChanged, AddressOf UpdateBandwidthCache
        UpdateBandwidthCache(Nothing, Nothing)

        ' Cleared before its handler is attached, so startup does not trigger a switch of the
        ' audio source.
        cbRemoteAudio.Checked = False
        AddHandler cbRemoteAudio.CheckedChanged, AddressOf cbRemoteAudio_CheckedChanged
        ApplyRemoteAudioAvailability()
        RestoreSavedAfcState()

        _remoteAvailabilityTimer = New Timer()
        _remoteAvailabilityTimer.Interval = 2000
        AddHandler _remoteAvailabilityTimer.Tick, AddressOf RemoteAvailabilityTimer_Tick
        _remoteAvailabilityTimer.Start()

        _sentTxDecoder.KeyerSettingsQuery = New Func(Of Boolean)(AddressOf FormRemoteConnect.TryRequestLocalKeyerSettings)
        _sentFlushTimer.Start()

        ' Loaded before SetViewMode so that the first layout already uses the saved collapse
        ' state.
        _settingsCollapsed = ClassAudioDecoderViewSettingsStore.LoadSettingsCollapsed()
        UpdateSettingsButton()
        SetViewMode(CType(ClassAudioDecoderViewSettingsStore.LoadMode(0), DecoderViewMode), False)
        UpdateReadouts(True)
    End Sub

#End Region

#Region "Transcript Content"

    Private ReadOnly _transcript As ClassAudioDecoderTranscript
    Private _transcriptBoldFont As Font
    Private _transcriptRepairedFont As Font

    Private _settingsOwnCalls As HashSet(Of String)

    Private Shared ReadOnly StampTextColor As Color
    Private Shared ReadOnly ProsignTextColor As Color
    Private Shared ReadOnly GarbleTextColor As Color
    Private Shared ReadOnly ScpCallTextColor As Color
    Private Shared ReadOnly RepeatCallTextColor As Color
    Private Shared ReadOnly OwnCallTextColor As Color

    Private ReadOnly _statusFlashTimer As Timer
    Private ReadOnly _retuneDebounceTimer As Timer

    ''' <summary>
    ''' Both fonts are copies based on txtDecoded's font at this moment, so a later font change on
    ''' the transcript does not update them.
    ''' </summary>
    Private Sub InitTranscript()
        _transcriptBoldFont = New Font(txtDecoded.Font, FontStyle.Bold)
        _transcriptRepairedFont = New Font(txtDecoded.Font, FontStyle.Bold Or FontStyle.Underline)
        _transcript.IsKnownCall = AddressOf ClassMasterScpList.ContainsFull
        ' The transcript asks for a speed per line: the sent-stream decoder's speed for sent text,
        ' and ReceivedWpm otherwise.
        _transcript.CurrentWpm = Function(isSent As Boolean) If(isSent, _sentTxDecoder.CurrentWpm, ReceivedWpm())

        ClassMasterScpList.BeginLoad()
        AddHandler ClassMasterScpList.ListChanged, AddressOf OnScpListChanged
        ShowScpStatusAsync("", False)
        ClassCallsignNameService.StartBackgroundRefresh()
        ' Callsign lookups load on the thread pool so the window opens without waiting for them.
        Task.Run(Sub() LoadCallsignLookups())

        ' Filled before the TextChanged handler is attached, so loading the value does not write
        ' it straight back to the settings store.
        txtMyCall.Text = ClassGeneralSettingsStore.AudioDecoderMyCall
        UpdateMyCallField()
        AddHandler txtMyCall.TextChanged, AddressOf TxtMyCall_TextChanged
        AddHandler txtMyCall.Leave, AddressOf TxtMyCall_Leave
        AddHandler txtDecoded.MouseDoubleClick, AddressOf TxtDecoded_MouseDoubleClick
        AddHandler infoStrip.CallsignDoubleClicked, AddressOf InfoStrip_CallsignDoubleClicked
        BuildTranscriptMenu()

        ' The status flash ends 2.5 s after it starts.
        _statusFlashTimer.Interval = 2500
        AddHandler _statusFlashTimer.Tick, AddressOf StatusFlashTimer_Tick
    End Sub

    ''' <summary>
    ''' Runs off the UI thread. The N0CALL lookups throw their results away, so they matter only for
    ''' any loading they trigger, and their failures are swallowed so the own-call set is still
    ''' delivered.
    ''' </summary>
    Private Sub LoadCallsignLookups()
        Dim ownCalls = ClassStationCallsigns.LoadOwnBaseCalls()
        Try
            ClassCtyDat.Instance.Resolve("N0CALL")
            Dim name As String = ""
            Dim details As String = ""
            ClassCallsignNameService.TryGet("N0CALL", name, details)
        Catch ex As Exception
        End Try

        Try
            If IsHandleCreated AndAlso Not IsDisposed Then
                ' The set is handed to the UI thread, so _settingsOwnCalls and the tooltip are
                ' only touched there. The catch covers a handle that is destroyed between the
                ' check and the call.
                BeginInvoke(New Action(Sub()
                                           _settingsOwnCalls = ownCalls
                                           UpdateMyCallField()
                                       End Sub))
            End If
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for blank input. Otherwise it trims the entry and upper-cases it in an
    ''' invariant way before extracting the callsign body, which UpdateMyCallField treats as invalid
    ''' when that extraction returns Nothing.
    ''' </summary>
    Friend Shared Function MyCallBody(entry As String) As String
        If String.IsNullOrWhiteSpace(entry) Then Return Nothing
        Return ClassCwMorseCode.ExtractCallsignBody(entry.Trim().ToUpperInvariant())
    End Function

    ''' <summary>
    ''' A valid entry replaces the settings calls with a one-item ordinal set. Otherwise the
    ''' settings set itself is returned, which may be Nothing before the background load finishes.
    ''' </summary>
    Friend Shared Function EffectiveOwnCalls(entry As String, settingsCalls As HashSet(Of String)) As HashSet(Of String)
        Dim body = MyCallBody(entry)
        If body IsNot Nothing Then
            Return New HashSet(Of String)(StringComparer.Ordinal) From {body}
        End If
        Return settingsCalls
    End Function

    Private Sub UpdateMyCallField()
        If txtMyCall Is Nothing OrElse txtMyCall.IsDisposed Then Return
        Dim entry = txtMyCall.Text
        _transcript.OwnCalls = EffectiveOwnCalls(entry, _settingsOwnCalls)
        ' Invalid means the box is not blank but holds no callsign body. Such an entry is shown in
        ' red and falls back to the settings calls.
        Dim invalid = Not String.IsNullOrWhiteSpace(entry) AndAlso MyCallBody(entry) Is Nothing
        txtMyCall.ForeColor = If(invalid, Color.Firebrick, ClassRemoteControlV2Theme.ButtonText)

        Dim settingsText = If(_settingsOwnCalls IsNot Nothing AndAlso _settingsOwnCalls.Count <> 0,
                              String.Join(", ", _settingsOwnCalls.OrderBy(Function(c) c, StringComparer.Ordinal)),
                              "none entered")
        Dim tip = "Your callsign: heard in the transcript, it is shown in red." & Environment.NewLine &
                  $"While empty: the operator callsign of the Remote Station window ({settingsText})."
        If invalid Then tip &= Environment.NewLine & "This entry is not a callsign and is not used."
        DecoderToolTip.SetToolTip(txtMyCall, tip)
    End Sub

    Private Sub TxtMyCall_TextChanged(sender As Object, e As EventArgs)
        ' Each keystroke updates the in-memory setting, and writing it to storage waits for Leave.
        ClassGeneralSettingsStore.AudioDecoderMyCall = txtMyCall.Text.Trim()
        UpdateMyCallField()
    End Sub

    Private Sub TxtMyCall_Leave(sender As Object, e As EventArgs)
        Try
            ' Save errors are ignored so leaving the field never fails.
            ClassGeneralSettingsStore.Save()
        Catch ex As Exception
        End Try
    End Sub

    Private Function ReceivedWpm() As Integer
        Dim unitUs = ElementUnitUs(LastDotLength, UnitBiasUs(), UnitBiasShare())
        If unitUs <= 0.0 Then Return 0
        ' A dot lasts 1.2 s divided by the WPM, so a 60,000 µs unit gives 20 WPM. A unit that is
        ' zero or negative returns 0 instead of dividing.
        Return CInt(1200000.0 / unitUs)
    End Function

    Private Function TranscriptColor(style As ClassAudioDecoderTranscript.TranscriptStyle) As Color
        Select Case style
            Case ClassAudioDecoderTranscript.TranscriptStyle.Sent
                Return Color.Yellow
            Case ClassAudioDecoderTranscript.TranscriptStyle.Stamp
                Return StampTextColor
            Case ClassAudioDecoderTranscript.TranscriptStyle.Prosign
                Return ProsignTextColor
            Case ClassAudioDecoderTranscript.TranscriptStyle.Garble
                Return GarbleTextColor
            ' Repaired calls share the SCP color and differ only by their underlined font. Unknown
            ' styles fall back to lime.
            Case ClassAudioDecoderTranscript.TranscriptStyle.ScpCall,
                 ClassAudioDecoderTranscript.TranscriptStyle.RepairedCall
                Return ScpCallTextColor
            Case ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall
                Return RepeatCallTextColor
            Case ClassAudioDecoderTranscript.TranscriptStyle.OwnCall
                Return OwnCallTextColor
            Case Else
                Return Color.Lime
        End Select
    End Function

    Private Function TranscriptFont(style As ClassAudioDecoderTranscript.TranscriptStyle) As Font
        Select Case style
            Case ClassAudioDecoderTranscript.TranscriptStyle.ScpCall,
                 ClassAudioDecoderTranscript.TranscriptStyle.RepeatCall,
                 ClassAudioDecoderTranscript.TranscriptStyle.OwnCall
                ' Falls back to the plain font if this runs before InitTranscript has created the
                ' styled fonts.
                Return If(_transcriptBoldFont, txtDecoded.Font)
            Case ClassAudioDecoderTranscript.TranscriptStyle.RepairedCall
                Return If(_transcriptRepairedFont, If(_transcriptBoldFont, txtDecoded.Font))
            Case Else
                Return txtDecoded.Font
        End Select
    End Function

#End Region

End Class
End Namespace
