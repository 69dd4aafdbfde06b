Imports NAudio.Wave

Namespace CW1
''' <summary>
''' CW Lab Decoder: captures the chosen input (WinMM wave-in, as the Audio Decoder does), shows the
''' spectrum of the CW band, and decodes each signal heard in it with an Audio Decoder of its own,
''' tuned to the signal's tone and fed the same audio. A signal quiet for a while is parked with its
''' text. The input settings (device, gain, band mode, spectrum and parked heights, the live line)
''' are loaded from and saved to its own settings store.
''' </summary>
Public Class FormCwPileupDecoder
    Inherits ClassRemoteControlV2FormBase

    Private Const SampleRate As Integer = 48000
    ' A signal is a spectrum peak this many times the band's median bin.
    Private Const PeakOverFloor As Double = 20
    ' A new signal's decoder first hears the last 0.3 s, from before the peak showed.
    Private Const HistoryBlocks As Integer = 15
    ' A signal not heard for this long is parked.
    Private Shared ReadOnly QuietToPark As TimeSpan = TimeSpan.FromSeconds(15)

    Private ReadOnly CmbDevice As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220}
    Private ReadOnly NudGain As New NumericUpDown With {.Minimum = 1D, .Maximum = 20D, .DecimalPlaces = 1, .Increment = 0.5D, .Width = 70}
    Private ReadOnly CmbBandMode As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 90}
    Private ReadOnly NudSpectrumHeight As New NumericUpDown With {.Minimum = 60D, .Maximum = 600D, .Width = 70}
    Private ReadOnly ChkLiveLine As New CheckBox With {.Text = "Live line", .AutoSize = True}
    Private ReadOnly BtnStart As New ClassRemoteControlV2RigButton With {.Caption = "Start", .Width = 70, .Height = 26}
    Private ReadOnly PicSpectrum As New PictureBox With {.Dock = DockStyle.Top, .BackColor = Color.Black, .SizeMode = PictureBoxSizeMode.StretchImage}
    Private ReadOnly LblLive As New Label With {.Dock = DockStyle.Top, .Height = 24, .ForeColor = Color.Gainsboro, .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly TxtSignals As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
                                                     .BackColor = Color.Black, .ForeColor = Color.Gainsboro, .Font = New Font(FontFamily.GenericMonospace, 10)}
    Private ReadOnly TxtParked As New TextBox With {.Dock = DockStyle.Bottom, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
                                                    .BackColor = Color.Black, .ForeColor = Color.Gray, .Font = TxtSignals.Font}
    Private ReadOnly _settings As CwPileupDecoderSettings
    Private ReadOnly _waterfall As New ClassAudioDecoderWaterfall()
    Private ReadOnly _fftBuffer(4095) As Single
    Private _fftFill As Integer
    Private ReadOnly _pending As New Concurrent.ConcurrentQueue(Of Byte())
    Private ReadOnly _history As New Queue(Of Byte())
    Private ReadOnly _signals As New List(Of HeardSignal)
    Private _waveIn As WaveInEvent

    ''' <summary>A signal of the band and the Audio Decoder that reads it.</summary>
    Private Class HeardSignal
        Public ToneHz As Double
        Public Decoder As FormAudioDecoder
        Public HeardUtc As DateTime
        Public Text As String = ""
    End Class

    Public Sub New()
        Text = "CW Lab Decoder"
        BackColor = ClassRemoteControlV2Theme.Surface
        Padding = New Padding(8, 44, 8, 8)
        CmbBandMode.Items.AddRange({"Auto", "Narrow", "Wide"})
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        For Each pair In {("Input", CType(CmbDevice, Control)), ("Gain", NudGain), ("Band", CmbBandMode), ("Spectrum", NudSpectrumHeight)}
            bar.Controls.Add(New Label With {.Text = pair.Item1, .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)})
            bar.Controls.Add(pair.Item2)
        Next
        bar.Controls.Add(ChkLiveLine)
        bar.Controls.Add(BtnStart)
        ' Docked in reverse order of adding: the bar on top, then the spectrum and the live line; the
        ' parked signals at the bottom, below their splitter; the signals heard fill the rest.
        Controls.AddRange({TxtSignals, New Splitter With {.Dock = DockStyle.Bottom}, TxtParked, LblLive, PicSpectrum, bar})
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            Dim chromeBar As New ClassRemoteControlV2ChromeBar With {
                .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "CW LAB DECODER"}
            Controls.Add(chromeBar)
            chromeBar.BringToFront()
        End If
        _settings = ClassCwPileupDecoderSettingsStore.LoadSettings()
        Try
            For i As Integer = 0 To WaveInEvent.DeviceCount - 1
                CmbDevice.Items.Add(WaveInEvent.GetCapabilities(i).ProductName)
            Next
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is NAudio.MmException
            LblLive.Text = "No sound card: " & ex.Message
        End Try
        ' The saved device, else the first recording device.
        CmbDevice.SelectedIndex = Math.Max(CmbDevice.Items.IndexOf(_settings.DeviceName), If(CmbDevice.Items.Count > 0, 0, -1))
        NudGain.Value = CDec(_settings.InputGain)
        CmbBandMode.SelectedItem = If(CmbBandMode.Items.Contains(_settings.BandMode), _settings.BandMode, "Auto")
        NudSpectrumHeight.Value = Math.Max(NudSpectrumHeight.Minimum, Math.Min(NudSpectrumHeight.Maximum, CDec(_settings.SpectrumHeight)))
        ChkLiveLine.Checked = _settings.ShowLiveLine
        PicSpectrum.Height = CInt(NudSpectrumHeight.Value)
        TxtParked.Height = Math.Max(40, _settings.ParkedHeight)
        LblLive.Visible = ChkLiveLine.Checked
        ClientSize = New Size(760, 240 + PicSpectrum.Height + LblLive.Height + TxtParked.Height)
        AddHandler NudSpectrumHeight.ValueChanged, Sub() PicSpectrum.Height = CInt(NudSpectrumHeight.Value)
        AddHandler ChkLiveLine.CheckedChanged, Sub() LblLive.Visible = ChkLiveLine.Checked
        AddHandler BtnStart.Click, AddressOf BtnStart_Click
        AddHandler FormClosing, AddressOf SaveOnClose
    End Sub

    Private Sub SaveOnClose(sender As Object, e As FormClosingEventArgs)
        StopCapture()
        If CmbDevice.SelectedIndex >= 0 Then _settings.DeviceName = CmbDevice.Text
        _settings.InputGain = CDbl(NudGain.Value)
        _settings.BandMode = CStr(CmbBandMode.SelectedItem)
        _settings.SpectrumHeight = CInt(NudSpectrumHeight.Value)
        _settings.ParkedHeight = TxtParked.Height
        _settings.ShowLiveLine = ChkLiveLine.Checked
        ClassCwPileupDecoderSettingsStore.SaveSettings(_settings)
    End Sub

#Region "Capture"

    ''' <summary>Start opens the chosen input; Stop closes it and parks every signal.</summary>
    Private Sub BtnStart_Click(sender As Object, e As EventArgs)
        If _waveIn IsNot Nothing Then
            StopCapture()
            Return
        End If
        If CmbDevice.SelectedIndex < 0 Then Return
        Try
            _waveIn = New WaveInEvent With {.DeviceNumber = CmbDevice.SelectedIndex, .WaveFormat = New WaveFormat(SampleRate, 16, 1), .BufferMilliseconds = 20}
            AddHandler _waveIn.DataAvailable, Sub(s, a)
                                                  _pending.Enqueue(a.Buffer.Take(a.BytesRecorded).ToArray())
                                                  If IsHandleCreated AndAlso Not IsDisposed Then BeginInvoke(New MethodInvoker(AddressOf FeedPending))
                                              End Sub
            _waveIn.StartRecording()
        Catch ex As Exception When TypeOf ex Is NAudio.MmException OrElse TypeOf ex Is DllNotFoundException
            _waveIn?.Dispose()
            _waveIn = Nothing
            LblLive.Text = "The device could not be opened: " & ex.Message
            Return
        End Try
        BtnStart.Caption = "Stop"
    End Sub

    ''' <summary>The blocks the capture has handed on since the last call.</summary>
    Private Sub FeedPending()
        Dim blocks As New List(Of Byte())
        Dim block As Byte() = Nothing
        While _pending.TryDequeue(block)
            blocks.Add(block)
        End While
        If _waveIn IsNot Nothing AndAlso blocks.Count > 0 Then Feed(blocks)
    End Sub

    Private Sub StopCapture()
        FormAudioDecoder.CloseCapture(_waveIn)
        For Each signal In _signals.ToList()
            Park(signal)
        Next
        _history.Clear()
        _fftFill = 0
        ShowSignals()
        BtnStart.Caption = "Start"
    End Sub

#End Region

#Region "Signals"

    ''' <summary>Blocks of 16-bit mono input, as the capture hands them on: to each signal's decoder,
    ''' which reads its keying once the last block is in (as the Audio Decoder's tick does after the
    ''' capture), and into the spectrum, whose every frame looks for the signals of the band.</summary>
    Friend Sub Feed(blocks As IList(Of Byte()))
        For b As Integer = 0 To blocks.Count - 1
            Dim pcm16 = blocks(b)
            _history.Enqueue(pcm16)
            If _history.Count > HistoryBlocks Then _history.Dequeue()
            For Each signal In _signals
                If b = blocks.Count - 1 Then signal.Decoder.ReplayFeed(pcm16, SampleRate) Else signal.Decoder.InjectRemotePcmAudio(pcm16, SampleRate, 1)
            Next
            For i As Integer = 0 To pcm16.Length \ 2 - 1
                _fftBuffer(_fftFill) = BitConverter.ToInt16(pcm16, 2 * i) / 32768.0F
                _fftFill += 1
                If _fftFill < _fftBuffer.Length Then Continue For
                _fftFill = 0
                ScanSpectrum(FormAudioDecoder.MagnitudeFrame(_fftBuffer))
            Next
        Next
    End Sub

    ''' <summary>The signals of one spectrum frame: each peak of the band clearly over its median is
    ''' heard, by the signal within half the bandwidth of it or by a new one.</summary>
    Private Sub ScanSpectrum(mags As Double())
        _waterfall.PushRow(mags, SampleRate)
        Dim binHz As Double = SampleRate / (2.0 * mags.Length)
        Dim power = mags.Select(Function(m) m * m).ToArray()
        Dim floor As Double = FormAudioDecoder.AfcNoiseFloor(power, (ClassAudioDecoderWaterfall.LowHz + ClassAudioDecoderWaterfall.HighHz) / 2, binHz)
        Dim low As Integer = CInt(ClassAudioDecoderWaterfall.LowHz / binHz)
        Dim peaks = Enumerable.Range(low, CInt(ClassAudioDecoderWaterfall.HighHz / binHz) - low + 1).
            Where(Function(b) power(b) > PeakOverFloor * floor AndAlso power(b) >= power(b - 1) AndAlso power(b) >= power(b + 1))
        Dim now = DateTime.UtcNow
        For Each b In peaks.OrderByDescending(Function(k) power(k))
            Dim heard = _signals.FirstOrDefault(Function(s) Math.Abs(s.ToneHz - b * binHz) <= BandwidthHz() / 2)
            If heard Is Nothing Then heard = StartSignal(b * binHz)
            heard.HeardUtc = now
        Next
        For Each signal In _signals.Where(Function(s) now - s.HeardUtc > QuietToPark).ToList()
            Park(signal)
        Next
        ShowSignals()
    End Sub

    ''' <summary>The band mode sets each decoder's bandwidth, which also parts two signals: Narrow
    ''' the Audio Decoder's narrowest, 150 Hz.</summary>
    Private Function BandwidthHz() As Double
        Select Case CStr(CmbBandMode.SelectedItem)
            Case "Narrow"
                Return 150
            Case "Wide"
                Return 300
            Case Else
                Return 200
        End Select
    End Function

    ''' <summary>A decoder for a new signal: the Audio Decoder's speed range (10 to 38 WPM), the gain
    ''' set here, and the last blocks heard.</summary>
    Private Function StartSignal(toneHz As Double) As HeardSignal
        Dim signal As New HeardSignal With {.ToneHz = Math.Round(toneHz), .Decoder = New FormAudioDecoder()}
        signal.Decoder.ReplayConfigure(False, signal.ToneHz, BandwidthHz(), NudGain.Value.ToString(Globalization.CultureInfo.InvariantCulture) & "x",
                                       10, 38, SampleRate, $"CW Lab Decoder {signal.ToneHz:0} Hz")
        For Each block In _history
            signal.Decoder.InjectRemotePcmAudio(block, SampleRate, 1)
        Next
        _signals.Add(signal)
        Return signal
    End Function

    ''' <summary>Ends the signal's decoder session; its text goes to the parked list.</summary>
    Private Sub Park(signal As HeardSignal)
        signal.Decoder.ReplayEnd()
        Dim text = signal.Decoder.ReplayDecodedText().Trim()
        signal.Decoder.Dispose()
        _signals.Remove(signal)
        If text.Length > 0 Then TxtParked.AppendText($"{signal.ToneHz:0} Hz  {text.Replace(vbLf, "  ").Replace(vbCr, "")}" & Environment.NewLine)
    End Sub

    ''' <summary>Each signal's text under its tone, and its line on the spectrum; the live line shows
    ''' the line that grew last.</summary>
    Private Sub ShowSignals()
        Dim shown As New Text.StringBuilder()
        For Each signal In _signals.OrderBy(Function(s) s.ToneHz)
            Dim text = signal.Decoder.ReplayDecodedText().Trim()
            If text <> signal.Text Then
                signal.Text = text
                LblLive.Text = $"{signal.ToneHz:0} Hz  {text.Split(ChrW(10)).Last().Trim()}"
            End If
            shown.AppendLine($"{signal.ToneHz:0} Hz").AppendLine(text.Replace(vbLf, Environment.NewLine & "  ").Insert(0, "  "))
        Next
        If TxtSignals.Text <> shown.ToString() Then TxtSignals.Text = shown.ToString()
        If PicSpectrum.IsHandleCreated Then FormAudioDecoder.ShowWaterfall(PicSpectrum, _waterfall, _signals.Select(Function(s) s.ToneHz))
    End Sub

#End Region

End Class
End Namespace
