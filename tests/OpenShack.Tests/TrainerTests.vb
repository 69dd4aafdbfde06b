Imports CW1
Imports System.Windows.Forms
Imports NAudio.Wave

''' <summary>The CW trainers and games, each through one scored round of its own engine.</summary>
Public Class TrainerTests

    ''' <summary>Stands in for the sound device: counts the samples that carry tone.</summary>
    Private NotInheritable Class ToneCounter
        Inherits SoundCardStandIn
        Friend ToneSamples, AllSamples As Integer
        Protected Overrides Sub Take(source As IWaveProvider)
            Dim samples = source.ToSampleProvider(), block(4095) As Single
            Dim read = samples.Read(block, 0, block.Length)
            While read > 0
                ToneSamples += block.Take(read).Count(Function(s) Math.Abs(s) > 0.01)
                AllSamples += read
                read = samples.Read(block, 0, block.Length)
            End While
        End Sub
    End Class

    ''' <summary>Keys one character on the paddle at 20 WpM (60 ms a dot).</summary>
    Private Shared Sub Key(engine As ClassTrainerEngine, c As Char)
        Dim pattern = ClassTrainerTxDecoder.GetPattern(c)
        For i = 0 To pattern.Length - 1
            If i > 0 Then engine.FeedTxEdge(1, 60000)
            engine.FeedTxEdge(0, If(pattern(i) = "."c, 60000, 180000))
        Next
    End Sub

    <Fact>
    Public Sub KochLessonScoresTypedAndKeyedCopy()
        Dim profile As New ClassTrainerProfile With {.Id = "trainer-test-" & Guid.NewGuid().ToString("N")}
        profile.Settings.ItemsPerSession = 2
        Dim engine As New ClassTrainerEngine()
        Dim results As New List(Of TrainerEvaluation)
        AddHandler engine.EvaluationComplete, Sub(sender, evaluation) results.Add(evaluation)
        engine.Initialize(profile)
        engine.SeedDecoderFromWpm(20)
        engine.StartSession()
        Dim first = engine.CurrentPrompt.Text
        Assert.Contains(first, "KM")
        engine.SubmitAnswer(first.ToLowerInvariant())

        engine.NextItem()
        Dim wrong = If(engine.CurrentPrompt.Text = "K", "M"c, "K"c)
        Key(engine, wrong)
        engine.FinishKeyedAnswer()

        Assert.Equal(2, results.Count)
        Assert.True(results(0).IsCorrect)
        Assert.False(results(1).IsCorrect)
        Assert.Equal("Keying", results(1).InputMethod)
        Assert.Equal(wrong.ToString(), results(1).ActualText)
        engine.NextItem()
        Assert.False(engine.IsRunning)
        Dim session = profile.SessionHistory.Single()
        Assert.Equal(2, session.ItemsCompleted)
        Assert.Equal(1, session.CorrectItems)
        Assert.Equal(1, profile.Confusions.Values.Single().Count)
    End Sub

    ''' <summary>Types one key into the Morse Trainer's answer box as the keyboard would.</summary>
    Private Shared Sub TypeKey(form As FormMorseTrainer, c As Char)
        Dim handler = GetType(FormMorseTrainer).GetMethod("TxtInput_KeyPress", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Dim e As New KeyPressEventArgs(c)
        handler.Invoke(form, New Object() {form.TxtInput, e})
        If Not e.Handled Then form.TxtInput.AppendText(c.ToString())
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub MorseTrainerScoresATypedCopy()
        Using form As New FormMorseTrainer()
            form.Show()
            Dim engine = DirectCast(GetType(FormMorseTrainer).GetField("_engine", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(form), ClassTrainerEngine)
            engine.Profile.Settings.AudioSource = "PC"
            engine.Profile.Settings.FeedbackDelayMs = 60000
            engine.MorsePlayer.PlaybackFactory = Function() New ToneCounter()
            engine.Profile.Settings.NumberOfCharacters = 2
            form.BtnStartStop.PerformClick()
            Assert.True(engine.IsRunning)

            Dim sent = engine.CurrentPrompt.Text
            Assert.Equal(2, sent.Length)
            For Each c In sent.ToLowerInvariant()
                TypeKey(form, c)
            Next
            Assert.Contains("correct", form.LblFeedback.Text)

            engine.NextItem()
            sent = engine.CurrentPrompt.Text
            TypeKey(form, sent(0))
            TypeKey(form, If(sent(1) = "K"c, "M"c, "K"c))
            Assert.Contains("1 of 2 wrong", form.LblFeedback.Text)
            Assert.Contains("Correct: 1", form.LblSessionStats.Text)
            Assert.Contains("Accuracy: 75%", form.LblSessionStats.Text)
            form.BtnStartStop.PerformClick()
            Assert.False(engine.IsRunning)
        End Using
    End Sub

    <Fact>
    Public Sub AdvancedTrainerScoresATypedGroup()
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Using form As New FormAdvancedTrainer()
            form.Show()
            Dim engine = DirectCast(GetType(FormAdvancedTrainer).GetField("_engine", flags).GetValue(form), ClassTrainerEngine)
            engine.Profile.Settings.AudioSource = "PC"
            engine.Profile.Settings.FeedbackDelayMs = 60000
            engine.MorsePlayer.PlaybackFactory = Function() New ToneCounter()
            form.CmbPromptSource.SelectedItem = "Groups"
            Dim keyPress = GetType(FormAdvancedTrainer).GetMethod("TxtInput_KeyPress", flags)
            Dim type = Sub(text As String)
                           For Each c In text
                               keyPress.Invoke(form, New Object() {form.TxtInput, New KeyPressEventArgs(c)})
                           Next
                           Application.DoEvents()
                       End Sub
            form.BtnStartStop.PerformClick()
            Assert.True(engine.IsRunning)

            Dim sent = engine.CurrentPrompt.Text
            Assert.Equal(form.NumGroupLength.Value, sent.Length)
            type(sent.ToLowerInvariant())
            Assert.Contains("correct", form.LblFeedback.Text)

            form.BtnSkip.PerformClick()
            sent = engine.CurrentPrompt.Text
            type(If(sent(0) = "E"c, "T", "E") & sent.Substring(1))
            Assert.Contains("1 of " & sent.Length & " wrong", form.LblFeedback.Text)
            Assert.Equal(2, engine.ItemsInSession)
            form.BtnStartStop.PerformClick()
            Assert.False(engine.IsRunning)
        End Using
    End Sub

    <Fact>
    Public Sub AdvancedTrainerRestartedDuringTheFeedbackKeepsItsFirstPrompt()
        SelfTestReport.OnOwnUiThread(
            Sub()
                Using form As New FormAdvancedTrainer()
                    form.Show()
                    Dim engine = DirectCast(GetType(FormAdvancedTrainer).GetField("_engine", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(form), ClassTrainerEngine)
                    engine.Profile.Settings.AudioSource = "PC"
                    engine.Profile.Settings.FeedbackDelayMs = 200
                    engine.MorsePlayer.PlaybackFactory = Function() New ToneCounter()
                    form.CmbPromptSource.SelectedItem = "Groups"
                    form.BtnStartStop.PerformClick()
                    engine.SubmitAnswer(engine.CurrentPrompt.Text)
                    ' Stopped and started again while the feedback delay runs.
                    form.BtnStartStop.PerformClick()
                    form.BtnStartStop.PerformClick()
                    Dim first = engine.CurrentPrompt
                    Assert.False(SelfTestReport.Pump(Function() engine.CurrentPrompt IsNot first, 1000))
                    form.BtnStartStop.PerformClick()
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub QualityRxScoresTheCopy()
        Using form As New FormQualitaetshoeren(True)
            Dim sent = form.CurrentText()
            Assert.NotEqual("", sent)
            form.TxtCopy.Text = sent
            form.BtnEvaluate_Click(form.BtnEvaluate, EventArgs.Empty)
            Assert.StartsWith("Errors: 0 of", form.LblResult.Text)
            ' The first two characters not copied.
            form.TxtCopy.Text = sent.Substring(2)
            form.BtnEvaluate_Click(form.BtnEvaluate, EventArgs.Empty)
            Assert.StartsWith("Errors: 2 of", form.LblResult.Text)
            ' The second half not copied: each of its characters is missing.
            form.TxtCopy.Text = sent.Substring(0, sent.Length \ 2)
            form.BtnEvaluate_Click(form.BtnEvaluate, EventArgs.Empty)
            Assert.StartsWith($"Errors: {sent.Substring(sent.Length \ 2).Count(Function(c) c <> " "c)} of", form.LblResult.Text)
        End Using
    End Sub

    <Fact>
    Public Sub PaddleAnalyzerMeasuresTheKeying()
        Using form As New FormPaddleAnalyzer()
            ' K (-.-) and M (--) at 20 WpM: 60 ms dots, 180 ms dashes, 60 ms gaps inside, 180 ms between.
            For Each character In {"-.-", "--"}
                For i = 0 To character.Length - 1
                    If i > 0 Then form.AddEdge(1, 60000)
                    form.AddEdge(0, If(character(i) = "."c, 60000, 180000))
                Next
                If character = "-.-" Then form.AddEdge(1, 180000)
            Next
            form.FlushCharacter()
            Assert.Contains("ratio 1 : 3.00", form.LblAnalysis.Text)
            Assert.Contains("20 WpM", form.LblAnalysis.Text)
            Assert.Contains("Read:   KM", form.LblAnalysis.Text)
        End Using
    End Sub

    ''' <summary>A start with a dash-only letter: the Box's speed gives the dot, so T's letter gap ends T.</summary>
    <Fact>
    Public Sub PaddleAnalyzerReadsADashFirstStartAtTheBoxSpeed()
        Using form As New FormPaddleAnalyzer With {.BoxWpm = 20}
            For Each character In {"-", ".", "...", "-"}
                For i = 0 To character.Length - 1
                    If i > 0 Then form.AddEdge(1, 60000)
                    form.AddEdge(0, If(character(i) = "."c, 60000, 180000))
                Next
                form.AddEdge(1, 180000)
            Next
            Assert.Contains("Read:   TEST", form.LblAnalysis.Text)
        End Using
    End Sub

    <Fact>
    Public Sub KeyboardSimulatorKeysTypedWords()
        Using form As New FormKeyboardSimulator()
            form.Show()
            Dim outputs As New List(Of ToneCounter)
            Dim player = DirectCast(GetType(FormKeyboardSimulator).GetField("_player", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(form), ClassMorsePlayer)
            player.PlaybackFactory = Function()
                                         outputs.Add(New ToneCounter())
                                         Return outputs.Last()
                                     End Function
            form.TxtType.Text = "CQ E"
            Dim keyPress = GetType(FormKeyboardSimulator).GetMethod("TxtType_KeyPress", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            keyPress.Invoke(form, New Object() {form.TxtType, New KeyPressEventArgs(ChrW(Keys.Enter))})
            form.TxtType.Text = "CQ"
            keyPress.Invoke(form, New Object() {form.TxtType, New KeyPressEventArgs(" "c)})
            ' A second space sends nothing again.
            form.TxtType.Text = "CQ "
            keyPress.Invoke(form, New Object() {form.TxtType, New KeyPressEventArgs(" "c)})
            Dim waited = Stopwatch.StartNew()
            While (outputs.Count < 2 OrElse outputs.Last().ToneSamples = 0) AndAlso waited.ElapsedMilliseconds < 5000
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
            SelfTestReport.Pump(Function() outputs.Count > 2, 300)
            ' E is one dot of tone; CQ (-.-. --.-) eighteen.
            Assert.Equal("E CQ", form.LblSent.Text)
            Assert.InRange(outputs(1).ToneSamples / CDbl(outputs(0).ToneSamples), 17.0, 19.0)
            ' E at 20 WpM with its word space: 50 ms lead-in, a 60 ms dot, 420 ms.
            Assert.InRange(outputs(0).AllSamples / 44.1, 525, 540)
        End Using
    End Sub

    <Fact>
    Public Sub TxAttemptIsScoredSavedAndImported()
        Using form As New FormTX()
            form.Show()
            form.BtnStart.PerformClick()
            Dim reference = form.TxtReference.Text
            Dim keyed = reference.Substring(0, 5) & " " & If(reference(6) = "E"c, "T", "E") & reference.Substring(7, 4)
            form.OnDecodedTextReceived(keyed, keyed.Substring(keyed.Length - 1))
            form.BtnStart.PerformClick()
            Assert.Contains("1 errors", form.LblScore.Text)
            Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
            Dim saved = CStr(GetType(FormTX).GetField("_savedResultFile", flags).GetValue(form))
            Dim score = form.LblScore.Text
            form.ImportAttempt(saved)
            Assert.Equal(score, form.LblScore.Text)
            Assert.Equal(keyed, form.TxtDecoded.Text)
            IO.File.Delete(saved)
        End Using
    End Sub

    <Fact>
    Public Sub TxLiveResultsShowTheSendingSpeed()
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Using form As New FormTX()
            form.Show()
            form.ChkShowLiveResults.Checked = True
            form.BtnStart.PerformClick()
            ' E E keyed with 48 ms dots (25 WpM) on a keyer set to 20 WpM.
            Dim decoding = DirectCast(GetType(FormTX).GetProperty("_decodingForm", flags).GetValue(form), FormDecoding)
            decoding.InjectRawData("<KEYER WPM=20 PADDLE=2>" & vbLf & "TX:1 0 48000" & vbLf & "TX:2 1 420000" & vbLf & "TX:3 0 48000" & vbLf & "TX:4 1 420000" & vbLf)
            Dim live = Application.OpenForms.OfType(Of FormTxLiveResults)().Single()
            Dim wpm = GetType(ClassTxLiveResultsHeader).GetField("_wpm", flags)
            Assert.True(SelfTestReport.Pump(Function() CInt(wpm.GetValue(live.LiveHeader)) > 0, 5000), form.TxtDecoded.Text)
            Assert.Equal(25, CInt(wpm.GetValue(live.LiveHeader)))
            live.Close()
        End Using
    End Sub

    ''' <summary>A group menu left open while a new run clears the replay source plays nothing.</summary>
    <Fact>
    Public Sub TxReplayMenuLeftOpenOverANewRunPlaysNothing()
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Using live As New FormTxLiveResults()
            live.Show()
            live.ShowResults(New TxLiveResults() With {.IsFinal = True})
            live.SetReplaySource(New List(Of ClassTiming) From {New ClassTiming With {.TimingType = 0, .TimingMicroSeconds = 60000}}, "E")
            GetType(FormTxLiveResults).GetMethod("ShowGroupMenu", flags).Invoke(live, New Object() {0, New Drawing.Point(5, 5)})
            Dim menu = DirectCast(GetType(FormTxLiveResults).GetField("_groupMenu", flags).GetValue(live), ContextMenuStrip)
            live.ShowWaiting("Waiting for the run")
            menu.Items.Cast(Of ToolStripItem)().Last().PerformClick()
            Assert.Empty(Application.OpenForms.OfType(Of FormTxReplayPlayer)())
        End Using
    End Sub

    ''' <summary>A replay speed chosen while the replay is still being prepared is the speed it plays at.</summary>
    <Fact>
    Public Sub TxReplaySpeedChosenWhilePreparingIsPlayed()
        SelfTestReport.OnOwnUiThread(
            Sub()
                Dim timings As New List(Of ClassTiming) From {New ClassTiming With {.TimingType = 0, .TimingMicroSeconds = 60000}}
                Using player As New FormTxReplayPlayer()
                    player.Show()
                    Dim output As ToneCounter = Nothing
                    Dim morse = DirectCast(GetType(FormTxReplayPlayer).GetField("_player", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(player), ClassMorsePlayer)
                    morse.PlaybackFactory = Function()
                                                output = New ToneCounter()
                                                Return output
                                            End Function
                    player.SetRange(timings, 0, 0, "E")
                    player.BtnSpeed1.PerformClick()
                    player.StartReplay(0)
                    Assert.True(SelfTestReport.Pump(Function() output IsNot Nothing AndAlso Not player.IsPlaying, 5000))
                    Dim atFullSpeed = output.ToneSamples
                    output = Nothing
                    player.StartReplay(0)
                    player.BtnSpeed4.PerformClick()
                    Assert.True(SelfTestReport.Pump(Function() output IsNot Nothing AndAlso Not player.IsPlaying, 5000))
                    Assert.InRange(output.ToneSamples / CDbl(atFullSpeed), 3.5, 4.5)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub StraightKeyReadsAnUnevenHand()
        ' D L 1 on a straight key: dots 50-75 ms, dashes 170-230 ms, the gap between L and 1 short (110 ms).
        Dim timings As New List(Of ClassTiming)
        Dim add = Sub(kind As TimingType, ms As Integer) timings.Add(New ClassTiming With {.TimingType = kind, .TimingMicroSeconds = ms * 1000L})
        For Each element In {(200, 60), (55, 70), (75, 180), (60, 60), (230, 50), (65, 80), (50, 110), (70, 60), (190, 70), (210, 65), (170, 55), (220, 0)}
            add(TimingType.Signal, element.Item1)
            If element.Item2 > 0 Then add(TimingType.Pause, element.Item2)
        Next
        Dim decoder As New ClassStraightKeyDecoder()
        Assert.NotEqual("DL1", decoder.Decode(timings, "DL1", False).DecodedText)
        Assert.Equal("DL1", decoder.Decode(timings, "DL1", True).DecodedText)
    End Sub

    ''' <summary>Clicks a card of The Alphabet and returns the samples of tone it played.</summary>
    Private Shared Function ClickCard(form As FormMorseAlphabet, c As Char) As Integer
        Dim output As New ToneCounter()
        form.Player.PlaybackFactory = Function() output
        Dim card = form.PnlCards.Controls.OfType(Of Button)().Single(Function(b) CChar(b.Tag) = c)
        card.PerformClick()
        Dim waited = Stopwatch.StartNew()
        While output.ToneSamples = 0 AndAlso waited.ElapsedMilliseconds < 5000
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Return output.ToneSamples
    End Function

    <Fact>
    Public Sub AlphabetPlaysTheClickedLetter()
        Using form As New FormMorseAlphabet()
            form.Show()
            ' A (.-) keys four dots of tone, E (.) one.
            Dim a = ClickCard(form, "A"c)
            Dim e = ClickCard(form, "E"c)
            Assert.InRange(a / CDbl(e), 3.6, 4.4)
        End Using
    End Sub

End Class
