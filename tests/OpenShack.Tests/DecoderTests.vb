Imports CW1

''' <summary>The Audio Decoder and the TX Decoder: turning keyed timings into text; the CW Lab Decoder's window.</summary>
Public Class DecoderTests

    ''' <summary>A 20 WPM buffer of "CQ DE DL1ABC" (marks and the pauses after them, as the capture
    ''' writes them) decodes to that text once the decoder has read the marks and the pauses.</summary>
    <Fact>
    Public Sub DecodesAGeneratedCwBuffer()
        Const dotUs As Long = 60000
        Dim timings As New List(Of ClassTiming)
        For Each word In "CQ DE DL1ABC".Split(" "c)
            For Each ch In word
                Dim pattern = ClassCwMorseCode.PatternForChar(ch.ToString())
                For i = 0 To pattern.Length - 1
                    timings.Add(New ClassTiming With {.TimingType = TimingType.Signal, .TimingMicroSeconds = If(pattern(i) = "-"c, 3, 1) * dotUs})
                    timings.Add(New ClassTiming With {.TimingType = TimingType.Pause, .TimingMicroSeconds = If(i < pattern.Length - 1, 1, 3) * dotUs})
                Next
            Next
            timings(timings.Count - 1).TimingMicroSeconds = 7 * dotUs
        Next
        Dim lock As New Object
        Dim decoder As New MorseDecoder(New MorseTimingAnalyzer())
        decoder.AssignDotDash(timings, lock, 0, 0)
        decoder.AssignPauseTypes(timings, lock, New List(Of Double) From {dotUs, dotUs * 1.5, dotUs * 5}, dotUs, 3 * dotUs)
        Dim table As New MorseTable()
        Dim text = String.Concat(decoder.DecodePauseCharacters(timings, lock,
            Function(elements)
                For Each element In elements
                    If element = EnumMorseElement.Dit Then table.RecordDit() Else table.RecordDah()
                Next
                Return table.RetrieveSymbol()
            End Function))
        Assert.Equal("CQ DE DL1ABC ", text)
        ' Decoded characters are not decoded again.
        Assert.Empty(decoder.DecodePauseCharacters(timings, lock, Function(elements) "?"))
    End Sub

    ''' <summary>28 WPM, no decode tick between the word gap's border and the next key-down: the
    ''' Audio Decoder's silence decode closed "E" as a character, and the key-down's pause of seven
    ''' dots still writes the word space before "T".</summary>
    <Fact>
    Public Sub WordGapHeardOnlyAtTheKeyDownWritesItsSpace()
        Const dotUs As Long = 43000
        Dim lock As New Object
        Dim timings As New List(Of ClassTiming) From {New ClassTiming With {.TimingType = TimingType.Signal, .TimingMicroSeconds = dotUs, .DotDash = DotDash.Dot}}
        Dim decoder = FormAudioDecoder.CreateMorseDecoder(New MorseTimingAnalyzer())
        Dim table As New MorseTable()
        Dim decode = Function(elements As List(Of Integer)) FormAudioDecoder.DecodeElements(table, elements)
        Dim thresholds As New List(Of Double) From {dotUs, 1.5 * dotUs, 4.5 * dotUs}
        Dim text = String.Concat(decoder.DecodeTrailingSignalsOnSilence(timings, lock, DateTime.UtcNow.AddMilliseconds(-100), Nothing, thresholds, decode, 500000, 1.5, 5, 2.2, False))
        timings.Add(New ClassTiming With {.TimingType = TimingType.Pause, .TimingMicroSeconds = 7 * dotUs})
        timings.Add(New ClassTiming With {.TimingType = TimingType.Signal, .TimingMicroSeconds = 3 * dotUs})
        timings.Add(New ClassTiming With {.TimingType = TimingType.Pause, .TimingMicroSeconds = 3 * dotUs})
        decoder.AssignDotDash(timings, lock, dotUs, 3 * dotUs)
        decoder.AssignPauseTypes(timings, lock, thresholds, dotUs, 3 * dotUs)
        Assert.Equal("E T", text & String.Concat(decoder.DecodePauseCharacters(timings, lock, decode)))
    End Sub

    ''' <summary>A 20 WPM 600 Hz WAV of "CQ DE DL1ABC" replayed at live pace through the Audio
    ''' Decoder (the detector, the speed model and the transcript) reads as that text.</summary>
    <Fact>
    Public Sub AudioDecoderReplaysAGeneratedCwWav()
        Assert.Contains(" 20wpm CQ DE DL1ABC"" ->", ReplayCq(600, False))
    End Sub

    ''' <summary>With AFC on, a station keying 50 Hz above the tuned 600 Hz is followed and read.</summary>
    <Fact>
    Public Sub AudioDecoderAfcFollowsAStationBesideTheTunedFrequency()
        Assert.Contains(" 20wpm CQ DE DL1ABC"" ->", ReplayCq(650, True))
    End Sub

    ''' <summary>The Audio Decoder's report on a 20 WPM WAV of "CQ DE DL1ABC" keyed at toneHz,
    ''' replayed at live pace with the decoder tuned to 600 Hz, AFC on or off.</summary>
    Private Shared Function ReplayCq(toneHz As Double, afc As Boolean) As String
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "OpenShackDecoderTest-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Try
            Dim wav = IO.Path.Combine(folder, "cq.wav")
            WriteCwWav(wav, "CQ DE DL1ABC", 20, toneHz)
            Return TestAudioDecoderReplay.ReplayCapture({wav, "0", "0", afc.ToString(), "600", "150", "AUTO", "10", "38", IO.Path.Combine(folder, "out")})
        Finally
            IO.Directory.Delete(folder, True)
        End Try
    End Function

    ''' <summary>Audio Decoder: Start opens the sound card's input and offers Stop; Stop ends the
    ''' session (END in its log) and offers Start again.</summary>
    <Fact>
    Public Sub AudioDecoderStopEndsTheSession()
        SelfTestReport.OnOwnUiThread(
            Sub()
                Using form As New FormAudioDecoder()
                    form.Show()
                    form.btnStart.PerformClick()
                    Assert.True(form.btnStop.Enabled AndAlso Not form.btnStart.Enabled, "Stop is offered during the session")
                    form.btnStop.PerformClick()
                    Assert.True(form.btnStart.Enabled AndAlso Not form.btnStop.Enabled, "Start is offered again")
                    Assert.EndsWith(" END", IO.File.ReadAllText(form.ReplayLogPath()).TrimEnd())
                End Using
            End Sub)
    End Sub

    ''' <summary>CW Lab Decoder: two stations keying at once, CQ at 28 WPM on 550 Hz and TEST at 20 WPM
    ''' on 750 Hz, handed on as its capture does when the window is busy (200 ms at a time), are found
    ''' in the spectrum and each read under its own tone.</summary>
    <Fact>
    Public Sub LabDecoderReadsTwoStationsAtOnce()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "OpenShackLabTest-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Dim rate As Integer
        Dim wav = IO.Path.Combine(folder, "cw.wav")
        WriteCwWav(wav, "CQ DE DL1ABC", 28, 550)
        Dim cq = TestAudioDecoderReplay.ReadPcm16Mono(wav, rate)
        WriteCwWav(wav, "TEST OE3XYZ", 20, 750)
        Dim test = TestAudioDecoderReplay.ReadPcm16Mono(wav, rate)
        IO.Directory.Delete(folder, True)
        Dim text As String = Nothing
        SelfTestReport.OnOwnUiThread(
            Sub()
                Using lab As New FormCwPileupDecoder()
                    Dim clock = Stopwatch.StartNew()
                    Dim blocks As New List(Of Byte())
                    For block = 0 To (test.Length + 2 * rate) \ 960
                        Dim pcm(1919) As Byte
                        For i = 0 To 959
                            Dim n = block * 960 + i
                            BitConverter.GetBytes(CShort((If(n < cq.Length, CInt(cq(n)), 0) + If(n < test.Length, test(n), 0)) \ 2)).CopyTo(pcm, 2 * i)
                        Next
                        blocks.Add(pcm)
                        If blocks.Count < 10 Then Continue For
                        lab.Feed(blocks.ToArray())
                        blocks.Clear()
                        Dim ahead = (block + 1) * 20 - clock.ElapsedMilliseconds
                        If ahead > 0 Then Threading.Thread.Sleep(CInt(ahead))
                    Next
                    text = CType(GetType(FormCwPileupDecoder).GetField("TxtSignals", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(lab), Windows.Forms.TextBox).Text
                End Using
            End Sub)
        Assert.Matches("^551 Hz\s+\S+ \d+wpm CQ DE DL1ABC\s+750 Hz\s+\S+ \d+wpm TEST OE3XYZ\s*$", text)
    End Sub

    ' A mono 16-bit 48 kHz WAV of the text keyed at wpm, half a second of silence either side.
    Private Shared Sub WriteCwWav(path As String, text As String, wpm As Integer, toneHz As Double)
        Const rate As Integer = 48000
        Dim unit As Integer = rate * 12 \ (10 * wpm)
        Dim samples As New List(Of Short)
        Dim add = Sub(units As Integer, tone As Boolean)
                      For i = 0 To units * unit - 1
                          samples.Add(If(tone, CShort(16384 * Math.Sin(2 * Math.PI * toneHz * samples.Count / rate)), 0S))
                      Next
                  End Sub
        add(8, False)
        For Each word In text.Split(" "c)
            If samples.Count > 8 * unit Then add(7, False)
            For c = 0 To word.Length - 1
                If c > 0 Then add(3, False)
                Dim pattern = ClassCwMorseCode.PatternForChar(word(c).ToString())
                For e = 0 To pattern.Length - 1
                    If e > 0 Then add(1, False)
                    add(If(pattern(e) = "-"c, 3, 1), True)
                Next
            Next
        Next
        add(8, False)
        Using w As New IO.BinaryWriter(IO.File.Create(path))
            w.Write(System.Text.Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + samples.Count * 2) : w.Write(System.Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            w.Write(16) : w.Write(1S) : w.Write(1S) : w.Write(rate) : w.Write(rate * 2) : w.Write(2S) : w.Write(16S)
            w.Write(System.Text.Encoding.ASCII.GetBytes("data")) : w.Write(samples.Count * 2)
            For Each v In samples
                w.Write(v)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AudioDecoderClock()
        SelfTestReport.AssertPassed(TestAudioDecoderClock.RunTests())
    End Sub

    <Fact>
    Public Sub AudioDecoderNoiseLead()
        SelfTestReport.AssertPassed(TestAudioDecoderNoiseLead.RunTests())
    End Sub

    <Fact>
    Public Sub AudioDecoderStaleModel()
        SelfTestReport.AssertPassed(TestAudioDecoderStaleModel.RunTests())
    End Sub

    <Fact>
    Public Sub AudioDecoderWaterfall()
        SelfTestReport.AssertPassed(TestAudioDecoderWaterfall.RunTests())
    End Sub

    <Fact>
    Public Sub DecoderTrailingSilence()
        SelfTestReport.AssertPassed(TestDecoderTrailingSilence.RunTests())
    End Sub

    <Fact>
    Public Sub RemoteTxStreamPretraining()
        SelfTestReport.AssertPassed(TestRemoteTxStreamPretraining.RunTests())
    End Sub

    ''' <summary>The full SCP.DB that the module also checks is served by no registry here.</summary>
    <SkippableFact>
    Public Sub MasterScpList()
        Skip.IfNot(IO.File.Exists(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ClassMasterScpList).Assembly.Location), "Resources", "SCP.DB")),
                   "Resources/SCP.DB (the full Super Check Partial database) is not shipped")
        SelfTestReport.AssertPassed(TestMasterScpList.RunTests())
    End Sub

    ''' <summary>CW Lab Decoder, opened from its home card and closed with the close box at its top right,
    ''' keeps its input settings from one opening to the next.</summary>
    <Fact>
    Public Sub LabDecoderKeepsItsInputSettings()
        SelfTestReport.OnOwnUiThread(
            Sub()
                Using home As New FormMain()
                    Dim field = GetType(FormMain).GetField("formCwPileupDecoder", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                    Dim open = Function()
                                   GetType(FormMain).GetMethod("OpenFormCwPileupDecoder", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(home, Nothing)
                                   Return CType(field.GetValue(home), FormCwPileupDecoder)
                               End Function
                    Dim control = Function(lab As FormCwPileupDecoder, name As String) GetType(FormCwPileupDecoder).GetField(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(lab)
                    Dim first = open()
                    CType(control(first, "NudGain"), Windows.Forms.NumericUpDown).Value = 7.5D
                    CType(control(first, "CmbBandMode"), Windows.Forms.ComboBox).SelectedItem = "Narrow"
                    Dim bar = first.GetChildAtPoint(New Drawing.Point(first.ClientSize.Width - 20, 20))
                    Assert.IsType(Of ClassRemoteControlV2ChromeBar)(bar)
                    GetType(Windows.Forms.Control).GetMethod("OnMouseUp", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(bar,
                        {New Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 1, first.ClientSize.Width - 20 - bar.Left, 20, 0)})
                    Dim second = open()
                    Assert.NotSame(first, second)
                    Assert.Equal(7.5D, CType(control(second, "NudGain"), Windows.Forms.NumericUpDown).Value)
                    Assert.Equal("Narrow", CType(control(second, "CmbBandMode"), Windows.Forms.ComboBox).SelectedItem)
                    second.Close()
                End Using
            End Sub)
    End Sub

    ''' <summary>Job: text that a logger writes to the TX Decoder's WinKeyer port (COM45 of a com0com
    ''' stand-in pair, the logger on COM46) reaches the Box stand-in of stubs/box (on the pair
    ''' COM47/COM48), which keys it at the WinKeyer speed; the window decodes the keying at the
    ''' logger's speed (15 WPM, the Box keyer at 25), also after the Keyer's 30 WPM text.</summary>
    <SkippableFact>
    Public Sub TxDecoderDecodesALoggersWinkeyText()
        Skip.IfNot(If(Environment.GetEnvironmentVariable("LD_PRELOAD"), "").Contains("ptymodem"), "stubs/ptymodem is not preloaded")
        Dim stubs = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs"))
        Dim pairs = Process.Start(New ProcessStartInfo("sh", $"""{stubs}/com0com/com0com-pairs.sh"" ""{Environment.CurrentDirectory}"" ""{Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")}"" 45:46 47:48") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim holders = Enumerable.Range(0, 2).Select(Function(i) CInt(pairs.StandardOutput.ReadLine().Split(" "c)(1))).ToList()
        Dim saved = (ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort, ClassGeneralSettingsStore.CwWinkeyProxyEnabled, ClassGeneralSettingsStore.CwWinkeyProxyComPort)
        Dim box As Process = Nothing
        Try
            Assert.True(SelfTestReport.Pump(Function() IO.File.Exists("COM46") AndAlso IO.File.Exists("COM48"), 5000), "no COM pairs")
            box = Process.Start(New ProcessStartInfo("python3", $"""{stubs}/box/box_standin.py"" COM48") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort = "47"
            ClassGeneralSettingsStore.CwWinkeyProxyEnabled = True
            ClassGeneralSettingsStore.CwWinkeyProxyComPort = "COM45"
            SelfTestReport.OnOwnUiThread(
                Sub()
                    Using form As New FormDecoding With {.AllowClose = True}, logger As New IO.Ports.SerialPort("COM46", 1200)
                        form.Show()
                        Assert.True(SelfTestReport.Pump(Function() form.LabelWinkeyStatus.Text = "Winkey on COM45", 5000), form.LabelWinkeyStatus.Text)
                        logger.Open()
                        ' Host open, 15 WpM, the text.
                        logger.Write(New Byte() {0, 2, 2, 15, 80, 65, 82, 73, 83}, 0, 9)
                        Assert.True(SelfTestReport.Pump(Function() form.CurrentDecodedText.Contains("PARIS"), 10000), form.CurrentDecodedText)
                        Dim unused = form.SendCommandAsync("SENDWPM:30:CQ")
                        Assert.True(SelfTestReport.Pump(Function() form.CurrentDecodedText.Contains("CQ"), 10000), form.CurrentDecodedText)
                        logger.Write("TU")
                        Assert.True(SelfTestReport.Pump(Function() form.CurrentDecodedText.EndsWith("TU"), 10000), form.CurrentDecodedText)
                        form.Close()
                    End Using
                End Sub)
        Finally
            box?.Kill()
            ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort = saved.Item1
            ClassGeneralSettingsStore.CwWinkeyProxyEnabled = saved.Item2
            ClassGeneralSettingsStore.CwWinkeyProxyComPort = saved.Item3
            For Each holder In holders
                Process.Start("kill", holder.ToString()).WaitForExit()
            Next
        End Try
    End Sub

End Class
