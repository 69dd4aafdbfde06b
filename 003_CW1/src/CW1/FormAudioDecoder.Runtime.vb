Imports NAudio.Wave

Namespace CW1
' The Audio Decoder at run time: its construction, the sound-card capture (WinMM wave-in), the
' decode tick, the decoding of the timing list into the transcript, and the settings row.
Partial Public Class FormAudioDecoder

    Private components As System.ComponentModel.IContainer
    ' The widest detector bandwidth the settings row offers, in Hz.
    Private Const LEARNED_DASH_SCAN As Integer = 1000
    ' The learned borders look at this many recent gaps and marks.
    Private Const LEARN_WINDOW As Integer = 40

    Private ReadOnly DecodedLock As New Object()
    Private ReadOnly _decodedStyles As New List(Of ClassAudioDecoderTranscript.TranscriptStyle)
    Private ReadOnly _lineStamps As New List(Of (start As Integer, length As Integer))
    Private _lineStampsHidden As Boolean
    Private _menuCopy As ToolStripMenuItem
    Private _statusFlashText As String = ""
    Private _statusFlashUntilUtc As DateTime
    Private _rejectedWpm As Double
    Private _rejectedWpmUtc As DateTime
    Private _rejectedLastSignalStamp As TimeSpan
    Private _lastReadoutUtc As DateTime
    Private _lastChromeStatus As String
    Private ReadOnly _morseTable As New MorseTable()
    Private _learnedCharBorderUs As Double
    Private _learnedMarkBorderUs As Double
    Private _waveIn As WaveInEvent

    Shared Sub New()
        StampTextColor = Color.Gray
        ProsignTextColor = Color.Violet
        GarbleTextColor = Color.IndianRed
        ScpCallTextColor = Color.Orange
        RepeatCallTextColor = Color.DeepSkyBlue
        OwnCallTextColor = Color.Red
    End Sub

    Public Sub New()
        LocalTimingLock = New Object()
        LocalTimingList = New List(Of ClassTiming)
        _onStateBands = New List(Of Double)
        _markInfo = New Runtime.CompilerServices.ConditionalWeakTable(Of ClassTiming, MarkInfo)
        _fadeGapJudged = New Runtime.CompilerServices.ConditionalWeakTable(Of ClassTiming, Object)
        _diagLog = New ClassAudioDecoderLog()
        _transcript = New ClassAudioDecoderTranscript()
        timingAnalyzer = New MorseTimingAnalyzer()
        decoder = CreateMorseDecoder(timingAnalyzer)
        decodedBuffer = New System.Text.StringBuilder()
        _statusFlashTimer = New Timer()
        _retuneDebounceTimer = New Timer() With {.Interval = 400}
        _decodingTimer = New Timer() With {.Interval = 100}
        _sentFlushTimer = New Timer() With {.Interval = 100}
        _sentTxDecoder = New ClassRemoteTxStreamDecoder()
        _filterMinWpm = 10
        _filterMaxWpm = DEFAULT_SPEED_MAX_WPM
        _cachedFrequency = 600
        _cachedBandwidth = 150
        InitializeComponent()
        ResetSignalDetector()
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {.BrandText = "AUDIO DECODER"}
        Controls.Add(_chromeBar)
        _chromeBar.BringToFront()
        StyleControlsRecursive(Me)
        AddHandler Load, AddressOf FormAudioDecoder_Load
        AddHandler FormClosing, AddressOf FormAudioDecoder_FormClosing
        AddHandler FormClosing, Sub() StopCapture()
        AddHandler FormClosed, AddressOf FormAudioDecoder_FormClosed
        AddHandler ResizeEnd, AddressOf FormAudioDecoder_ResizeEnd
        AddHandler btnSettings.Click, AddressOf btnSettings_Click
        AddHandler btnScpUpdate.Click, AddressOf btnScpUpdate_Click
        _layoutReady = True
    End Sub

#Region "Capture"

    ''' <summary>The sound card's recording devices (WinMM wave-in).</summary>
    Private Sub EnumerateDevices()
        cmbDevices.Items.Clear()
        Try
            For i As Integer = 0 To WaveInEvent.DeviceCount - 1
                cmbDevices.Items.Add(New DeviceInfo With {.DisplayName = WaveInEvent.GetCapabilities(i).ProductName})
            Next
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is NAudio.MmException
            FlashStatus("No sound card: " & ex.Message)
        End Try
    End Sub

    ''' <summary>No device is stored: the first recording device is taken.</summary>
    Private Sub RestoreSavedDevice()
        If cmbDevices.Items.Count > 0 Then cmbDevices.SelectedIndex = 0
    End Sub

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        If _waveIn IsNot Nothing OrElse cmbDevices.SelectedIndex < 0 Then Return
        ResetSignalDetector()
        Try
            _waveIn = New WaveInEvent With {.DeviceNumber = cmbDevices.SelectedIndex, .WaveFormat = New WaveFormat(48000, 16, 1), .BufferMilliseconds = 20}
            AddHandler _waveIn.DataAvailable, Sub(s, a) InjectRemotePcmAudio(a.Buffer.Take(a.BytesRecorded).ToArray(), 48000, 1)
            _waveIn.StartRecording()
        Catch ex As Exception When TypeOf ex Is NAudio.MmException OrElse TypeOf ex Is DllNotFoundException
            _waveIn?.Dispose()
            _waveIn = Nothing
            FlashStatus("The device could not be opened: " & ex.Message)
            Return
        End Try
        _diagLog.StartSession(cmbDevices.Text, 48000, _cachedFrequency, _cachedBandwidth)
        _decodingTimer.Start()
        btnStart.Enabled = False
        btnStop.Enabled = True
        UpdateReadouts(True)
    End Sub

    Private Sub btnStop_Click(sender As Object, e As EventArgs) Handles btnStop.Click
        StopCapture()
    End Sub

    Private Sub StopCapture()
        CloseCapture(_waveIn)
        _decodingTimer.Stop()
        _diagLog.EndSession()
        btnStart.Enabled = True
        btnStop.Enabled = False
        UpdateSignalLed(False)
        UpdateReadouts(True)
    End Sub

    ''' <summary>Stops and closes the capture, if one is open, and forgets it.</summary>
    Friend Shared Sub CloseCapture(ByRef waveIn As WaveInEvent)
        Dim open = waveIn
        waveIn = Nothing
        If open IsNot Nothing Then
            open.StopRecording()
            open.Dispose()
        End If
    End Sub

    Private Sub BtnClear_Click(sender As Object, e As EventArgs) Handles BtnClear.Click
        SyncLock DecodedLock
            decodedBuffer.Clear()
            _decodedStyles.Clear()
            _lineStamps.Clear()
        End SyncLock
        txtDecoded.Clear()
        _transcript.Reset()
        infoStrip.ClearCall()
    End Sub

#End Region

#Region "Ticks"

    Private Sub _decodingTimer_Tick(sender As Object, e As EventArgs) Handles _decodingTimer.Tick
        DecodePendingTimings()
        ApplyTranscriptUpdate(_transcript.Tick(DateTime.UtcNow))
        UpdateReadouts()
    End Sub

    ' The sent keying: the stream decoder's silence tick, and received text flushed before it.
    Private Sub _sentFlushTimer_Tick(sender As Object, e As EventArgs) Handles _sentFlushTimer.Tick
        _sentTxDecoder.Tick()
    End Sub

    Private Sub _sentTxDecoder_SignDecoded(sign As String) Handles _sentTxDecoder.SignDecoded
        If InvokeRequired Then
            If IsHandleCreated Then BeginInvoke(New Action(Of String)(AddressOf _sentTxDecoder_SignDecoded), sign)
            Return
        End If
        FlushReceivedBeforeSent()
        AppendDecodedSign(sign, "Sent", True)
    End Sub

    Private Sub RemoteAvailabilityTimer_Tick(sender As Object, e As EventArgs)
        ApplyRemoteAudioAvailability()
    End Sub

    ''' <summary>The remote-audio choice is offered while a Remote Station window is open.</summary>
    Private Sub ApplyRemoteAudioAvailability()
        SetRemoteAudioAvailable(Application.OpenForms.OfType(Of FormRemoteConnect)().Any())
    End Sub

    Private Sub cbRemoteAudio_CheckedChanged(sender As Object, e As EventArgs)
        If cbRemoteAudio.Checked Then StopCapture()
        _isRemoteAudioMode = cbRemoteAudio.Checked
        ResetSignalDetector()
        If _isRemoteAudioMode Then
            _sentTxDecoder.RequestKeyerSettings()
            _decodingTimer.Start()
        Else
            _sentTxDecoder.CancelKeyerSettingsRequest()
            _decodingTimer.Stop()
        End If
        RelayoutContent()
    End Sub

#End Region

#Region "Settings row"

    Private Sub InitSpeedDropDowns()
        For Each box In {cmbSpeedMin, cmbSpeedMax}
            box.DropDownStyle = ComboBoxStyle.DropDownList
            box.Items.Clear()
            For wpm As Integer = 5 To 60 Step 1
                box.Items.Add(wpm.ToString())
            Next
        Next
        cmbSpeedMin.SelectedItem = _filterMinWpm.ToString()
        cmbSpeedMax.SelectedItem = _filterMaxWpm.ToString()
        AddHandler cmbSpeedMin.SelectedIndexChanged, Sub() _filterMinWpm = Math.Min(CInt(cmbSpeedMin.SelectedItem), _filterMaxWpm)
        AddHandler cmbSpeedMax.SelectedIndexChanged, Sub() _filterMaxWpm = Math.Max(CInt(cmbSpeedMax.SelectedItem), _filterMinWpm)
    End Sub

    Private Sub UpdateFrequencyCache(sender As Object, e As EventArgs)
        Dim hz As Double
        If Not Double.TryParse(cmbFrequency.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, hz) OrElse hz < 100 OrElse hz > 3000 Then Return
        Dim previous As Double = _cachedFrequency
        _cachedFrequency = hz
        _afcHomeHz = hz
        ' A jump to another station starts the speed model afresh once the typing settles.
        If IsStationChangeRetune(previous, hz, _cachedBandwidth) Then
            _retuneDebounceTimer.Stop()
            _retuneDebounceTimer.Start()
        End If
        UpdateSettingsSummary()
    End Sub

    Private Sub RetuneDebounceTimer_Tick(sender As Object, e As EventArgs)
        _retuneDebounceTimer.Stop()
        ResetSignalDetector()
        LastDotLength = 0
        LastDashLength = 0
    End Sub

    Private Sub UpdateBandwidthCache(sender As Object, e As EventArgs)
        _cachedBandwidth = CDbl(nudBandwidth.Value)
        UpdateSettingsSummary()
    End Sub

    Private Sub RestoreSavedAfcState()
        CBAFC.Checked = _afcEnabled
        AddHandler CBAFC.CheckedChanged, Sub()
                                             _afcEnabled = CBAFC.Checked
                                             RelayoutContent()
                                         End Sub
    End Sub

    Private Sub SetViewMode(mode As DecoderViewMode, flash As Boolean)
        _viewMode = mode
        RelayoutContent()
        If flash Then FlashStatus(ViewModeLabel(mode))
        UpdateChromeStatus()
    End Sub

    Private Shared Function ViewModeLabel(mode As DecoderViewMode) As String
        Select Case mode
            Case DecoderViewMode.Spectrum
                Return "Spectrum"
            Case DecoderViewMode.TextOnly
                Return "Text only"
            Case Else
                Return "Full panel"
        End Select
    End Function

    Private Sub UpdateSignalLed(isOn As Boolean)
        If infoStrip Is Nothing OrElse infoStrip.IsDisposed Then Return
        If infoStrip.InvokeRequired Then
            If infoStrip.IsHandleCreated Then infoStrip.BeginInvoke(New Action(Of Boolean)(AddressOf UpdateSignalLed), isOn)
            Return
        End If
        infoStrip.SetSignalOn(isOn)
    End Sub

    Private Sub SpeedDisplay()
        UpdateReadouts()
    End Sub

    ''' <summary>The speed and pause model of the last pass, in the settings tooltip of the
    ''' transcript.</summary>
    Private Sub UpdateAnalysisGrid(markClusters As List(Of (Double, Double, Integer)), pauseClusters As List(Of (Double, Double, Integer)),
                                   usedDefaults As Boolean, pauseThresholds As List(Of Double))
        Dim lines As New List(Of String)
        If markClusters IsNot Nothing AndAlso markClusters.Count >= 2 Then
            lines.Add($"marks: {markClusters(0).Item1 / 1000:F0} / {markClusters(1).Item1 / 1000:F0} ms")
        End If
        If pauseThresholds IsNot Nothing AndAlso pauseThresholds.Count > 0 Then
            lines.Add($"pauses ({If(usedDefaults, "defaults", "clustered")}): {String.Join(" / ", pauseThresholds.Select(Function(t) (t / 1000).ToString("F0")))} ms")
        End If
        If lines.Count > 0 AndAlso DecoderToolTip IsNot Nothing Then DecoderToolTip.SetToolTip(txtDecoded, String.Join(Environment.NewLine, lines))
    End Sub

#End Region

#Region "Decoding"

    ''' <summary>The audio decoder splits an unknown run only at a gap 1.5 times the others: its
    ''' edges come from 10 ms windows.</summary>
    Friend Shared Function CreateMorseDecoder(analyzer As MorseTimingAnalyzer) As MorseDecoder
        Return New MorseDecoder(analyzer) With {.UnknownSplitGapRatio = 1.5}
    End Function

    Friend Shared Function DecodeElements(table As MorseTable, elements As List(Of Integer)) As String
        For Each element In elements
            If element = EnumMorseElement.Dit Then table.RecordDit() Else table.RecordDah()
        Next
        Return table.RetrieveSymbol()
    End Function

    Private Function DecodeSequenceUsingMtShared(elements As List(Of Integer)) As String
        Return DecodeElements(_morseTable, elements)
    End Function

    ''' <summary>A decoded sign (received, or sent when isSent) into the transcript.</summary>
    Private Sub AppendDecodedSign(sign As String, source As String, isSent As Boolean)
        If String.IsNullOrEmpty(sign) Then Return
        ApplyTranscriptUpdate(_transcript.AddSign(sign, isSent, DateTime.UtcNow))
    End Sub

    ''' <summary>The index of the newest pause that carries a decoded sign, or -1.</summary>
    Private Function DecodeFrontier() As Integer
        For i As Integer = LocalTimingList.Count - 1 To 0 Step -1
            Dim t = LocalTimingList(i)
            If t.TimingType = TimingType.Pause AndAlso Not String.IsNullOrEmpty(t.DecodedSign) Then Return i
        Next
        Return -1
    End Function

    ' The character border: the learned one when it lies clearly below the dot-based one.
    Private Function CharBorderUs() As Double
        Return ChooseCharBorderUs(CharGapThresholdUs(LastDotLength, CharBiasUs(), CharBiasShare()), _learnedCharBorderUs)
    End Function

    ''' <summary>Classifies the pauses not yet typed: by the character border and the word gap of
    ''' the speed model, or by the clustered thresholds while no dot is known.</summary>
    Private Sub AssignAudioPauseTypes(thresholds As List(Of Double))
        Dim charBorder As Double = If(LastDotLength > 0, CharBorderUs(), thresholds(1))
        Dim wordBorder As Double = If(LastDotLength > 0, WordGapThresholdUs(LastDotLength, WordBiasUs(), WordBiasShare()),
                                      If(thresholds.Count >= 3, thresholds(2), thresholds(1) * 3))
        SyncLock LocalTimingLock
            For Each t In LocalTimingList
                If t.TimingType <> TimingType.Pause OrElse t.PauseType <> PauseType.Audio OrElse t.IsVirtual OrElse t.Checked Then Continue For
                If t.TimingMicroSeconds >= NEWLINE_PAUSE_US Then
                    t.PauseType = PauseType.Newline
                ElseIf t.TimingMicroSeconds >= wordBorder Then
                    t.PauseType = PauseType.InterWord
                ElseIf t.TimingMicroSeconds >= charBorder Then
                    t.PauseType = PauseType.InterCharacter
                Else
                    t.PauseType = 1
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>The thresholds of the silence decode: the dot, the character border and the word
    ''' gap of the speed model; the pause thresholds while no dot is known.</summary>
    Private Function TrailingPauseThresholds(pauseThresholds As List(Of Double)) As List(Of Double)
        If LastDotLength <= 0 Then Return pauseThresholds
        Return New List(Of Double) From {LastDotLength, CharBorderUs(), WordGapThresholdUs(LastDotLength, WordBiasUs(), WordBiasShare())}
    End Function

    ''' <summary>Learns the character border and the in-letter gap from the recent gaps, and the
    ''' mark border from the recent marks.</summary>
    Private Sub UpdateLearnedCharBorder()
        Dim gaps As New List(Of Double)
        Dim marks As New List(Of Double)
        SyncLock LocalTimingLock
            For i As Integer = LocalTimingList.Count - 1 To 0 Step -1
                Dim t = LocalTimingList(i)
                If t.IsVirtual Then Continue For
                If t.TimingType = TimingType.Pause Then
                    If gaps.Count < LEARN_WINDOW AndAlso t.TimingMicroSeconds < 2 * Math.Max(LastDashLength, 3 * LastDotLength) Then gaps.Add(t.TimingMicroSeconds)
                ElseIf marks.Count < LEARN_WINDOW Then
                    marks.Add(t.TimingMicroSeconds)
                End If
                If gaps.Count >= LEARN_WINDOW AndAlso marks.Count >= LEARN_WINDOW Then Exit For
            Next
        End SyncLock
        Dim lower, upper, inLetter As Double
        Dim border As Double = LearnCharGapBorderUs(gaps, LastDotLength, lower, upper, inLetter)
        _learnedCharBorderUs = border
        If border > 0 Then _learnedInLetterGapUs = inLetter
        Dim dotUs, dashUs, longestDot As Double
        _learnedMarkBorderUs = LearnMarkBorderUs(marks, dotUs, dashUs, longestDot)
    End Sub

    ''' <summary>Reads the marks after the decode frontier again as dots or dashes: by the learned
    ''' mark border, and by the unit of the keying around each mark where the speed changes.</summary>
    Private Sub RefineDotDashLocally()
        If LastDotLength <= 0 OrElse LastDashLength <= LastDotLength Then Return
        Dim border As Double = ChooseMarkBorderUs((LastDotLength + LastDashLength) / 2.0, _learnedMarkBorderUs)
        SyncLock LocalTimingLock
            Dim first As Integer = DecodeFrontier() + 1
            Dim elements = LocalTimingList.Skip(first).Select(Function(t) New FitElement(t.TimingType = TimingType.Signal, t.TimingMicroSeconds)).ToList()
            For i As Integer = 0 To elements.Count - 1
                Dim t = LocalTimingList(first + i)
                If t.TimingType <> TimingType.Signal Then Continue For
                Dim unitUs As Double = MarkUnitUs(elements(i), elements.GetRange(0, i + 1), elements.GetRange(i, elements.Count - i), LastDotLength)
                Dim markBorder As Double = If(Math.Abs(unitUs - LastDotLength) > 0.25 * LastDotLength, 2 * unitUs, border)
                t.DotDash = If(t.TimingMicroSeconds < markBorder, DotDash.Dot, DotDash.Dash)
            Next
        End SyncLock
    End Sub

#End Region

End Class
End Namespace
