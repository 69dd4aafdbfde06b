Imports System.Runtime.InteropServices

Namespace CW1
' The Audio Decoder's detector: the received audio in 10 ms windows, the tone power at the
' tuned frequency against the off-target bins and the in-band floor, the key-down and key-up
' decisions that fill LocalTimingList, the input gain, and the local speed readings the
' decoding uses.
Partial Public Class FormAudioDecoder

    ' One detector window is 10 ms; a change of state must hold for two windows.
    Private Const DETECTOR_WINDOW_MS As Integer = 10
    Private Const DETECTOR_HOLD_WINDOWS As Integer = 2
    ' The band level a strong station is brought to, and the peak ceiling of the AUTO gain.
    Private Const AUTO_GAIN_BAND_TARGET As Double = 2.0
    Private Const AUTO_GAIN_PEAK_CEILING As Double = 0.5
    Private Const AUTO_GAIN_MAX As Single = 20.0F
    ' A pause this long starts a new line.
    Private Const NEWLINE_PAUSE_US As Long = 2500000

    Private _detectorRate As Integer
    Private _detectorWindow As Single()
    Private _detectorFill As Integer
    Private _holdCount As Integer
    Private _noiseEma As Double
    Private _inBandFloor As Double
    Private _autoGain As Boolean = True
    Private _manualGain As Single = 1.0F
    Private _inputGain As Single = 1.0F
    Private _peakEnvelope As Single
    Private _inputPeakDisplay As Single
    Private _clipShare As Double
    Private _ceilingSinceUtc As DateTime
    Private _lastMarkUtc As DateTime
    Private _stationBandEma As Double
    Private ReadOnly _waterfall As New ClassAudioDecoderWaterfall()
    Private ReadOnly _fftBuffer(4095) As Single
    Private _fftFill As Integer

    ''' <summary>Receives each detector window's readings (the replay writes them out).</summary>
    Friend Property DetectorProbe As Action(Of DetectorWindowProbe)

#Region "Spectrum helpers"

    ''' <summary>The power of one frequency over the samples (Goertzel, rectangular window),
    ''' scaled so a sine of amplitude A at a bin centre reads 8·A².</summary>
    Friend Shared Function GoertzelPower(samples As Single(), sampleRate As Integer, freqHz As Double) As Double
        If samples Is Nothing OrElse samples.Length = 0 OrElse sampleRate <= 0 Then Return 0
        Dim n As Integer = samples.Length
        Dim coeff As Double = 2.0 * Math.Cos(2.0 * Math.PI * freqHz / sampleRate)
        Dim s1 As Double = 0, s2 As Double = 0
        For i As Integer = 0 To n - 1
            Dim s0 As Double = samples(i) + coeff * s1 - s2
            s2 = s1
            s1 = s0
        Next
        Return Math.Max(0, s1 * s1 + s2 * s2 - coeff * s1 * s2) * 32.0 / (CDbl(n) * n)
    End Function

    ''' <summary>The noise reference beside the tuned frequency: the median power of the bins two
    ''' to five bin widths either side, scaled to the mean of noise (÷ ln 2).</summary>
    Friend Shared Function OffTargetBinMedian(samples As Single(), sampleRate As Integer, centerHz As Double) As Double
        If samples Is Nothing OrElse samples.Length = 0 Then Return 0
        Dim binHz As Double = sampleRate / CDbl(samples.Length)
        Dim powers As New List(Of Double)
        For Each k In {-5, -4, -3, -2, 2, 3, 4, 5}
            Dim f As Double = centerHz + k * binHz
            If f > 0 AndAlso f < sampleRate / 2.0 Then powers.Add(GoertzelPower(samples, sampleRate, f))
        Next
        If powers.Count = 0 Then Return 0
        powers.Sort()
        Dim median As Double = If(powers.Count Mod 2 = 0, (powers(powers.Count \ 2 - 1) + powers(powers.Count \ 2)) / 2, powers(powers.Count \ 2))
        Return median / Math.Log(2)
    End Function

    ''' <summary>The strongest bin between lowHz and highHz.</summary>
    Friend Shared Function PeakBin(spectrum As Double(), binHz As Double, lowHz As Double, highHz As Double) As Integer
        Dim lo As Integer = Math.Max(0, CInt(lowHz / binHz))
        Dim hi As Integer = Math.Min(spectrum.Length - 1, CInt(highHz / binHz))
        Dim best As Integer = lo
        For b As Integer = lo To hi
            If spectrum(b) > spectrum(best) Then best = b
        Next
        Return best
    End Function

    ''' <summary>The AFC's noise floor: the median bin within ±250 Hz of the centre.</summary>
    Friend Shared Function AfcNoiseFloor(spectrum As Double(), centerHz As Double, binHz As Double) As Double
        Dim lo As Integer = Math.Max(0, CInt((centerHz - 250) / binHz))
        Dim hi As Integer = Math.Min(spectrum.Length - 1, CInt((centerHz + 250) / binHz))
        If hi < lo Then Return 0
        Dim window = spectrum.Skip(lo).Take(hi - lo + 1).OrderBy(Function(v) v).ToList()
        Return window(window.Count \ 2)
    End Function

    ''' <summary>A peak more than two bins from the tracked frequency is a new signal once the
    ''' tracked one has fallen 20 dB (amplitude) below it.</summary>
    Friend Shared Function IsAfcNewSignal(peakBin As Integer, peakPower As Double, trackedPower As Double, trackedBin As Double) As Boolean
        Return Math.Abs(peakBin - trackedBin) > 2 AndAlso peakPower > 0 AndAlso trackedPower < 0.1 * peakPower
    End Function

    ''' <summary>An AFC candidate more than 20 dB (amplitude) under the tracked level is weak.</summary>
    Friend Shared Function AfcCandidateIsWeak(candidatePower As Double, trackedPower As Double) As Boolean
        Return trackedPower > 0 AndAlso candidatePower < 0.1 * trackedPower
    End Function

    ''' <summary>A retune by more than half the bandwidth is another station.</summary>
    Friend Shared Function IsStationChangeRetune(previousHz As Double, newHz As Double, bandwidthHz As Double) As Boolean
        If Double.IsNaN(previousHz) OrElse Double.IsNaN(newHz) Then Return False
        Return Math.Abs(newHz - previousHz) > bandwidthHz / 2
    End Function

    ''' <summary>On the return to the home frequency, a mark still sounding more than limitHz from
    ''' home belongs to the other station.</summary>
    Friend Shared Function SoundingMarkIsForeign(sounding As Boolean, soundingHz As Double, homeHz As Double, limitHz As Double) As Boolean
        Return sounding AndAlso soundingHz > 0 AndAlso Math.Abs(soundingHz - homeHz) > limitHz
    End Function

#End Region

#Region "Input gain"

    ''' <summary>One step of the AUTO gain: the peak envelope (instant attack, 5 s release) sets a
    ''' ceiling that lifts quiet input to half scale, at most 20x; a station whose band level is
    ''' over twice the target is brought down to it.</summary>
    Friend Shared Sub AutoGainStep(peak As Single, bandLevel As Single, dtSec As Double, ByRef peakEnvelope As Single, ByRef gain As Single)
        If peak >= peakEnvelope Then
            peakEnvelope = peak
        Else
            peakEnvelope += CSng((peak - peakEnvelope) * (1.0 - Math.Exp(-dtSec / 5.0)))
        End If
        Dim ceiling As Single = If(peakEnvelope > 0, CSng(Math.Min(AUTO_GAIN_MAX, Math.Max(1.0, AUTO_GAIN_PEAK_CEILING / peakEnvelope))), AUTO_GAIN_MAX)
        Dim bandGain As Single = Single.MaxValue
        If bandLevel > 2 * AUTO_GAIN_BAND_TARGET Then bandGain = CSng(Math.Sqrt(AUTO_GAIN_BAND_TARGET / bandLevel))
        gain = Math.Min(ceiling, bandGain)
    End Sub

    ''' <summary>The input hint: clipping (0.5 % of the samples at full scale) before a quiet
    ''' input (AUTO at its ceiling for 3 s while marks are heard).</summary>
    Friend Shared Function InputLevelWarning(clipShare As Double, secondsAtCeiling As Double, marksHeard As Boolean) As String
        If clipShare >= 0.005 Then Return "input clipping"
        If secondsAtCeiling >= 3 AndAlso marksHeard Then Return "input too quiet"
        Return ""
    End Function

    Friend Shared Function InputLevelToolTip(hint As String) As String
        Select Case hint
            Case "input clipping"
                Return "The audio input reaches full scale: lower the sound card's recording level or choose a smaller gain."
            Case "input too quiet"
                Return "The AUTO gain is at its 20x ceiling: raise the sound card's recording level."
            Case Else
                Return ""
        End Select
    End Function

    Friend Shared Function IsAutoGainChoice(choice As String) As Boolean
        Return String.Equals(If(choice, "").Trim(), "AUTO", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function InputLevelHint(nowUtc As DateTime, recentMark As Boolean) As String
        Dim atCeiling As Double = If(_autoGain AndAlso _ceilingSinceUtc <> Nothing, (nowUtc - _ceilingSinceUtc).TotalSeconds, 0)
        Return InputLevelWarning(_clipShare, atCeiling, recentMark)
    End Function

    Private Sub InitInputGainDropDown()
        cmbInputGain.DropDownStyle = ComboBoxStyle.DropDownList
        cmbInputGain.Items.Clear()
        cmbInputGain.Items.AddRange(New Object() {"AUTO", "1x", "2x", "5x", "10x", "20x"})
        cmbInputGain.SelectedIndex = 0
        AddHandler cmbInputGain.SelectedIndexChanged, Sub() ApplyInputGainChoice(CStr(cmbInputGain.SelectedItem))
    End Sub

    ''' <summary>"AUTO" or a factor such as "10x".</summary>
    Private Sub ApplyInputGainChoice(choice As String)
        _autoGain = IsAutoGainChoice(choice)
        Dim factor As Single
        If Not _autoGain AndAlso Single.TryParse(If(choice, "").Trim().TrimEnd("x"c, "X"c), Globalization.NumberStyles.Float,
                                                 Globalization.CultureInfo.InvariantCulture, factor) AndAlso factor > 0 Then
            _manualGain = factor
            _inputGain = factor
        ElseIf Not _autoGain Then
            _manualGain = 1.0F
            _inputGain = 1.0F
        End If
        UpdateSettingsSummary()
    End Sub

    Private Function GainSummaryText() As String
        Return If(_autoGain, "AUTO", $"{_manualGain:0.#}x")
    End Function

#End Region

#Region "Local speed readings"

    ''' <summary>The unit bias from the keying: with the in-letter gap between minRatio and 1.2 of
    ''' the dot, half the difference of dot and gap.</summary>
    Friend Shared Function BiasFromKeyingUs(dotUs As Double, gapUs As Double, minRatio As Double) As Double
        If dotUs <= 0 OrElse gapUs <= 0 Then Return 0
        Dim ratio As Double = gapUs / dotUs
        If ratio < minRatio OrElse ratio > 1.2 Then Return 0
        Return (dotUs - gapUs) / 2
    End Function

    ''' <summary>The unit a run of keying shows: its shortest mark taken as a dot, the marks read as
    ''' dots and dashes around it. dotOk needs two marks and the dot confirmed by a dash or by the
    ''' shortest gap, dashOk a mark of about three units as well.</summary>
    Friend Shared Function FitUnitUs(elements As List(Of FitElement), currentUnitUs As Double, ByRef dotOk As Boolean, ByRef dashOk As Boolean) As Double
        dotOk = False
        dashOk = False
        Dim marks = elements.Where(Function(e) e.IsMark AndAlso e.LengthUs > 0).Select(Function(e) e.LengthUs).ToList()
        If marks.Count = 0 Then Return currentUnitUs
        Dim shortest As Double = marks.Min()
        Dim unitSum As Double = 0
        Dim dots As Integer = 0, dashes As Integer = 0
        For Each m In marks
            If m < 2 * shortest Then
                unitSum += m
                dots += 1
            Else
                unitSum += m / 3
                dashes += 1
            End If
        Next
        Dim unitUs As Double = unitSum / marks.Count
        ' The shortest gap confirms the unit as an element gap; a longer one may be a character gap.
        Dim gaps = elements.Where(Function(e) Not e.IsMark AndAlso e.LengthUs > 0).Select(Function(e) e.LengthUs).ToList()
        Dim gapConfirms As Boolean = gaps.Count > 0 AndAlso gaps.Min() >= 0.6 * unitUs AndAlso gaps.Min() <= 1.6 * unitUs
        dotOk = dots > 0 AndAlso marks.Count >= 2 AndAlso (dashes > 0 OrElse gapConfirms)
        dashOk = dashes > 0 AndAlso dotOk
        Return unitUs
    End Function

    ''' <summary>The unit to judge a gap by: the burst's own unit when both sides are clearly
    ''' faster, a slower station's unit when one side shows it, else the current unit.</summary>
    Friend Shared Function GapUnitUs(before As List(Of FitElement), after As List(Of FitElement), currentUnitUs As Double, ByRef source As String) As Double
        Dim dotBefore, dashBefore, dotAfter, dashAfter As Boolean
        Dim unitBefore As Double = FitUnitUs(before, currentUnitUs, dotBefore, dashBefore)
        Dim unitAfter As Double = FitUnitUs(after, currentUnitUs, dotAfter, dashAfter)
        If dotBefore AndAlso dotAfter AndAlso unitBefore < 0.8 * currentUnitUs AndAlso unitAfter < 0.8 * currentUnitUs Then
            source = "fast burst"
            Return (unitBefore + unitAfter) / 2
        End If
        Dim slower As Double = 0
        If dotBefore AndAlso unitBefore > 1.25 * currentUnitUs Then slower = unitBefore
        If dotAfter AndAlso unitAfter > 1.25 * currentUnitUs Then slower = Math.Max(slower, unitAfter)
        If slower > 0 Then
            source = "slower station"
            Return slower
        End If
        source = "current"
        Return currentUnitUs
    End Function

    ''' <summary>The unit to read a mark by: of the keying before it (ending with it) and after it
    ''' (starting with it), the side whose unit the mark fits best as a dot or a dash.</summary>
    Friend Shared Function MarkUnitUs(element As FitElement, before As List(Of FitElement), after As List(Of FitElement), currentUnitUs As Double) As Double
        Dim best As Double = currentUnitUs
        Dim bestError As Double = Double.MaxValue
        For Each side In {before, after}
            Dim dotOk, dashOk As Boolean
            Dim unitUs As Double = FitUnitUs(side, currentUnitUs, dotOk, dashOk)
            If Not dotOk OrElse unitUs <= 0 Then Continue For
            Dim units As Double = element.LengthUs / unitUs
            Dim fitError As Double = Math.Min(Math.Abs(units - 1), Math.Abs(units - 3) / 3)
            If fitError < bestError Then
                bestError = fitError
                best = unitUs
            End If
        Next
        Return best
    End Function

    ''' <summary>A mark shorter than this is a glitch: 30 % of the dot, or 15 ms before one is known.</summary>
    Private Function GlitchThresholdUs() As Long
        Return If(LastDotLength > 0, CLng(0.3 * LastDotLength), DETECTOR_HOLD_OFF_MS * 1000L)
    End Function

#End Region

#Region "Detector"

    ''' <summary>Sizes the window buffers for the sample rate (10 ms windows, 0.5 s of raw audio
    ''' for the mark measurements).</summary>
    Private Sub EnsureDetectorBuffers(sampleRate As Integer)
        If sampleRate = _detectorRate AndAlso _detectorWindow IsNot Nothing Then Return
        _detectorRate = sampleRate
        _detectorWindow = New Single(sampleRate * DETECTOR_WINDOW_MS \ 1000 - 1) {}
        _detectorFill = 0
        _markAudio = New Single(sampleRate \ 2 - 1) {}
        _markAudioPos = 0
        _markAudioRate = sampleRate
    End Sub

    ''' <summary>Clears the detector and the timings: a new station or a new source.</summary>
    Private Sub ResetSignalDetector()
        SyncLock LocalTimingLock
            LocalTimingList.Clear()
            _signalIsOn = False
            _holdCount = 0
            _lastStateChangeTime = Nothing
            _previousStateChangeTime = Nothing
            _currentAudioTime = Nothing
            _lastDetectorUtc = Nothing
            _noiseEma = 0
            _inBandFloor = 0
            _metricEma = 0
            _adaptiveNoiseEma = 0
            _adaptiveSignalEma = 0
            _adaptiveTransitionCount = 0
            _adaptiveOnThreshold = 8.0
            _adaptiveOffThreshold = 4.0
            _onStateBands.Clear()
            _onStateGapUs = Long.MaxValue
            _detectorFill = 0
            _ignoreFirstPause = True
            ForgetKeptStep()
        End SyncLock
        _waterfall.Clear()
    End Sub

    ''' <summary>Audio of the remote station (or the replay): 16-bit PCM, interleaved channels, of
    ''' which the first is decoded.</summary>
    Friend Sub InjectRemotePcmAudio(pcm16 As Byte(), sampleRate As Integer, channels As Integer)
        If pcm16 Is Nothing OrElse sampleRate <= 0 OrElse channels <= 0 Then Return
        Dim frames As Integer = pcm16.Length \ (2 * channels)
        Dim samples(frames - 1) As Single
        For i As Integer = 0 To frames - 1
            samples(i) = BitConverter.ToInt16(pcm16, i * 2 * channels) / 32768.0F
        Next
        ProcessInput(samples, sampleRate)
    End Sub

    ''' <summary>One block of input: the gain, the capture recording, the waterfall and the
    ''' detector.</summary>
    Private Sub ProcessInput(samples As Single(), sampleRate As Integer)
        Dim peak As Single = 0
        Dim clipped As Integer = 0
        For Each s In samples
            Dim a As Single = Math.Abs(s)
            If a > peak Then peak = a
            If a >= 0.999F Then clipped += 1
        Next
        _clipShare = If(samples.Length > 0, clipped / CDbl(samples.Length), 0)
        Dim dt As Double = samples.Length / CDbl(sampleRate)
        If _autoGain Then
            Dim rawBand As Single = If(_inputGain > 0, CSng(_stationBandEma / (_inputGain * _inputGain)), 0)
            AutoGainStep(peak, rawBand, dt, _peakEnvelope, _inputGain)
            If _inputGain >= AUTO_GAIN_MAX Then
                If _ceilingSinceUtc = Nothing Then _ceilingSinceUtc = DateTime.UtcNow
            Else
                _ceilingSinceUtc = Nothing
            End If
        End If
        _inputPeakDisplay = peak
        Dim gained(samples.Length - 1) As Single
        For i As Integer = 0 To samples.Length - 1
            gained(i) = samples(i) * _inputGain
        Next
        _inputRecorder?.Append(samples, samples.Length, sampleRate)
        PushSpectrum(gained, sampleRate)
        ProcessSignalDetector(gained, sampleRate)
    End Sub

    ''' <summary>Runs the detector over the samples, 10 ms at a time; the audio clock advances by
    ''' each window.</summary>
    Private Sub ProcessSignalDetector(samples As Single(), sampleRate As Integer)
        EnsureDetectorBuffers(sampleRate)
        Dim windowTicks As Long = TimeSpan.TicksPerMillisecond * DETECTOR_WINDOW_MS
        If _currentAudioTime = Nothing OrElse Math.Abs((DateTime.UtcNow - _currentAudioTime).TotalSeconds) > 1 Then
            _currentAudioTime = DateTime.UtcNow.AddTicks(-CLng(samples.Length * TimeSpan.TicksPerSecond / sampleRate))
        End If
        For Each s In samples
            _detectorWindow(_detectorFill) = s
            _detectorFill += 1
            If _detectorFill = _detectorWindow.Length Then
                _detectorFill = 0
                _currentAudioTime = _currentAudioTime.AddTicks(windowTicks)
                AppendMarkAudio(_detectorWindow, _detectorWindow.Length)
                DetectWindow(_detectorWindow, sampleRate, _currentAudioTime)
            End If
        Next
    End Sub

    ' One window: the tone against the noise reference, the hysteresis and the hold-off.
    Private Sub DetectWindow(window As Single(), sampleRate As Integer, windowEndUtc As DateTime)
        Dim dtSec As Double = DETECTOR_WINDOW_MS / 1000.0
        Dim centerHz As Double = _cachedFrequency
        Dim bandPower As Double = GoertzelPower(window, sampleRate, centerHz)
        Dim offRaw As Double = OffTargetBinMedian(window, sampleRate, centerHz)
        _noiseEma = If(_noiseEma <= 0, offRaw, _noiseEma + NoiseEmaAlpha(dtSec, offRaw, _noiseEma, bandPower) * (offRaw - _noiseEma))
        If Not _signalIsOn Then _inBandFloor = InBandFloorStep(_inBandFloor, bandPower, dtSec)
        Dim offEffective As Double = Math.Max(offRaw, 0.8 * _noiseEma)
        Dim ratio As Double = bandPower / Math.Max(offEffective, 1.0E-12)
        Dim metric As Double = bandPower / Math.Max(offEffective, Math.Max(_inBandFloor, 0.005))
        _metricEma += 0.2 * (metric - _metricEma)
        If _adaptiveOnThreshold <= 0 Then
            _adaptiveOnThreshold = 8.0
            _adaptiveOffThreshold = 4.0
        End If
        If _signalIsOn Then
            _adaptiveSignalEma = If(_adaptiveSignalEma <= 0, metric, _adaptiveSignalEma + 0.05 * (metric - _adaptiveSignalEma))
            _onStateBands.Add(bandPower)
            _stationBandEma = If(_stationBandEma <= 0, bandPower, _stationBandEma + 0.1 * (bandPower - _stationBandEma))
        Else
            _adaptiveNoiseEma += 0.05 * (metric - _adaptiveNoiseEma)
        End If
        Dim wantOn As Boolean = If(_signalIsOn, metric >= _adaptiveOffThreshold, metric >= _adaptiveOnThreshold)
        _holdCount = If(wantOn <> _signalIsOn, _holdCount + 1, 0)
        If _holdCount >= DETECTOR_HOLD_WINDOWS Then
            _holdCount = 0
            If wantOn Then KeyDown(windowEndUtc, bandPower) Else KeyUp(windowEndUtc, centerHz, offRaw)
        End If
        _lastDetectorUtc = windowEndUtc
        DetectorProbe?.Invoke(New DetectorWindowProbe With {
            .AudioUtc = windowEndUtc, .CenterHz = centerHz, .BandPower = bandPower, .OffPowerRaw = offRaw,
            .NoiseEma = _noiseEma, .OffPowerEffective = offEffective, .Ratio = ratio, .Metric = metric,
            .OnThreshold = _adaptiveOnThreshold, .OffThreshold = _adaptiveOffThreshold, .SignalOn = _signalIsOn,
            .InputGain = _inputGain, .InBandFloor = _inBandFloor})
    End Sub

    ' A key-down: the pause since the last key-up goes to the list and a mark opens.
    Private Sub KeyDown(nowUtc As DateTime, bandPower As Double)
        SyncLock LocalTimingLock
            _signalIsOn = True
            If _lastStateChangeTime <> Nothing Then
                Dim pauseUs As Long = CLng((nowUtc - _lastStateChangeTime).TotalMilliseconds * 1000)
                LocalTimingList.Add(New ClassTiming With {.TimingType = TimingType.Pause, .TimingMicroSeconds = pauseUs,
                                                          .TimeStamp = nowUtc.TimeOfDay})
                _onStateGapUs = pauseUs
            Else
                _onStateGapUs = Long.MaxValue
            End If
            _previousStateChangeTime = _lastStateChangeTime
            _lastStateChangeTime = nowUtc
            _markOnBand = bandPower
            _onStateBands.Clear()
            _onStateStart = nowUtc
            _adaptiveTransitionCount += 1
            RecalculateAdaptiveThresholds()
        End SyncLock
        UpdateSignalLed(True)
    End Sub

    ' A key-up: the mark goes to the list, unless it is a glitch, whose time joins the pause
    ' before it.
    Private Sub KeyUp(nowUtc As DateTime, centerHz As Double, offBand As Double)
        SyncLock LocalTimingLock
            _signalIsOn = False
            Dim markUs As Long = CLng((nowUtc - _lastStateChangeTime).TotalMilliseconds * 1000)
            If markUs < GlitchThresholdUs() AndAlso _previousStateChangeTime <> Nothing AndAlso LocalTimingList.Count > 0 AndAlso
                    LocalTimingList(LocalTimingList.Count - 1).TimingType = TimingType.Pause Then
                LocalTimingList.RemoveAt(LocalTimingList.Count - 1)
                _lastStateChangeTime = _previousStateChangeTime
            Else
                Dim mark As New ClassTiming With {.TimingType = TimingType.Signal, .TimingMicroSeconds = markUs, .TimeStamp = nowUtc.TimeOfDay}
                LocalTimingList.Add(mark)
                RecordMarkInfo(mark, markUs, centerHz, offBand)
                _lastMarkUtc = nowUtc
                _lastStateChangeTime = nowUtc
                _diagLog.LogSignalChange(False, markUs, _metricEma, _markOnBand, _noiseEma, _adaptiveSignalEma,
                                         _adaptiveOnThreshold, _adaptiveOffThreshold, LastDotLength, LastDashLength)
            End If
            _adaptiveTransitionCount += 1
            RecalculateAdaptiveThresholds()
        End SyncLock
        UpdateSignalLed(False)
    End Sub

    ' The waterfall takes a 4096-point magnitude frame of the gained input.
    Private Sub PushSpectrum(samples As Single(), sampleRate As Integer)
        For Each s In samples
            _fftBuffer(_fftFill) = s
            _fftFill += 1
            If _fftFill < _fftBuffer.Length Then Continue For
            _fftFill = 0
            Dim mags = MagnitudeFrame(_fftBuffer)
            _waterfall.PushRow(mags, sampleRate)
            If _afcEnabled Then FollowSignal(mags, sampleRate)
            If picSpectrum IsNot Nothing AndAlso picSpectrum.IsHandleCreated AndAlso Not picSpectrum.IsDisposed Then
                picSpectrum.BeginInvoke(New Action(AddressOf RenderSpectrum))
            End If
        Next
    End Sub

    ''' <summary>The magnitudes, 0 Hz to Nyquist, of a Hann-windowed 4096-point frame.</summary>
    Friend Shared Function MagnitudeFrame(frame As Single()) As Double()
        Dim bins(frame.Length - 1) As NAudio.Dsp.Complex
        For i As Integer = 0 To bins.Length - 1
            bins(i).X = CSng(frame(i) * NAudio.Dsp.FastFourierTransform.HannWindow(i, bins.Length))
        Next
        NAudio.Dsp.FastFourierTransform.FFT(True, 12, bins)
        Dim mags(bins.Length \ 2 - 1) As Double
        For i As Integer = 0 To mags.Length - 1
            mags(i) = Math.Sqrt(bins(i).X * bins(i).X + bins(i).Y * bins(i).Y)
        Next
        Return mags
    End Function

    ''' <summary>AFC: eases toward the peak within ±100 Hz of the tuned frequency, and jumps to a
    ''' new station within ±250 Hz of home once the followed one has gone quiet, unless the
    ''' newcomer is 20 dB weaker than the followed level.</summary>
    Private Sub FollowSignal(mags As Double(), sampleRate As Integer)
        Dim binHz As Double = sampleRate / (2.0 * mags.Length)
        Dim power = mags.Select(Function(m) m * m).ToArray()
        Dim floor As Double = AfcNoiseFloor(power, _cachedFrequency, binHz)
        Dim trackedBin As Double = _cachedFrequency / binHz
        Dim trackedPower As Double = power(Math.Min(power.Length - 1, CInt(trackedBin)))
        If trackedPower > 5 * floor Then _afcHomeMag = If(_afcHomeMag <= 0, trackedPower, _afcHomeMag + 0.2 * (trackedPower - _afcHomeMag))
        Dim jump As Integer = PeakBin(power, binHz, _afcHomeHz - 250, _afcHomeHz + 250)
        Dim ease As Integer = PeakBin(power, binHz, _cachedFrequency - 100, _cachedFrequency + 100)
        Dim target As Double
        If power(jump) > 5 * floor AndAlso IsAfcNewSignal(jump, power(jump), trackedPower, trackedBin) AndAlso
                Not AfcCandidateIsWeak(power(jump), _afcHomeMag) Then
            target = jump * binHz
            _afcHomeMag = power(jump)
        ElseIf power(ease) > 5 * floor Then
            target = _cachedFrequency + 0.3 * (ease * binHz - _cachedFrequency)
        Else
            Return
        End If
        If Math.Abs(target - _cachedFrequency) < 1 Then Return
        Dim stationChange As Boolean = IsStationChangeRetune(_cachedFrequency, target, _cachedBandwidth)
        _cachedFrequency = target
        If cmbFrequency Is Nothing OrElse Not cmbFrequency.IsHandleCreated Then Return
        cmbFrequency.BeginInvoke(New Action(Sub()
                                                 SetFrequencyGui(CInt(target))
                                                 If stationChange Then
                                                     _retuneDebounceTimer.Stop()
                                                     _retuneDebounceTimer.Start()
                                                 End If
                                             End Sub))
    End Sub

    Private Sub RenderSpectrum()
        If picSpectrum.IsDisposed OrElse picSpectrum.Height <= 0 Then Return
        ShowWaterfall(picSpectrum, _waterfall, {_cachedFrequency})
    End Sub

    ''' <summary>The waterfall into the picture box, with a line at each tuned frequency.</summary>
    Friend Shared Sub ShowWaterfall(picture As PictureBox, waterfall As ClassAudioDecoderWaterfall, tunedHz As IEnumerable(Of Double))
        Dim bmp As New Bitmap(176, Math.Max(1, picture.Height))
        Using g As Graphics = Graphics.FromImage(bmp)
            waterfall.Render(g, New Rectangle(0, 0, bmp.Width, bmp.Height))
            Using pen As New Pen(Color.FromArgb(160, Color.OrangeRed))
                For Each hz In tunedHz
                    Dim x As Single = CSng((hz - ClassAudioDecoderWaterfall.LowHz) / 2)
                    g.DrawLine(pen, x, 0, x, bmp.Height)
                Next
            End Using
        End Using
        Dim old = picture.Image
        picture.Image = bmp
        old?.Dispose()
    End Sub

    ''' <summary>A click on the waterfall tunes the decoder to that frequency.</summary>
    Private Sub picSpectrum_MouseDown(sender As Object, e As MouseEventArgs)
        If picSpectrum.Width <= 0 Then Return
        Dim hz As Double = ClassAudioDecoderWaterfall.LowHz + e.X / CDbl(picSpectrum.Width) * (ClassAudioDecoderWaterfall.HighHz - ClassAudioDecoderWaterfall.LowHz)
        SetFrequencyGui(CInt(Math.Round(hz / 10) * 10))
        UpdateFrequencyCache(Nothing, Nothing)
    End Sub

#End Region

#Region "Win32 text-box calls"

    Private Const WM_SETREDRAW As Integer = &HB
    Private Const WM_VSCROLL As Integer = &H115
    Private Const SB_BOTTOM As Integer = 7
    Private Const EM_GETSCROLLPOS As Integer = &H4DD
    Private Const EM_SETSCROLLPOS As Integer = &H4DE

    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function NativeSendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function NativeSendMessagePoint(hWnd As IntPtr, msg As Integer, wParam As IntPtr, ByRef lParam As NativePoint) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="GetScrollInfo")>
    Private Shared Function NativeGetScrollInfo(hWnd As IntPtr, bar As Integer, ByRef info As NativeScrollInfo) As Boolean
    End Function

    ' Off Windows there is no user32: the calls do nothing and the view counts as pinned.
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        Try
            Return NativeSendMessage(hWnd, msg, wParam, lParam)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return IntPtr.Zero
        End Try
    End Function

    Private Shared Function SendMessagePoint(hWnd As IntPtr, msg As Integer, wParam As IntPtr, ByRef point As NativePoint) As IntPtr
        Try
            Return NativeSendMessagePoint(hWnd, msg, wParam, point)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return IntPtr.Zero
        End Try
    End Function

    Private Shared Function GetScrollInfo(hWnd As IntPtr, bar As Integer, ByRef info As NativeScrollInfo) As Boolean
        Try
            Return NativeGetScrollInfo(hWnd, bar, info)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return False
        End Try
    End Function

#End Region

End Class
End Namespace
