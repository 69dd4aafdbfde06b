Namespace CW1
''' <summary>
''' The Morse Trainer's session side: the learner's profile and engine, the lesson and progress
''' displays, typed and keyed answers, the OpenShack Box's keying and the end-of-session report.
''' </summary>
Partial Public Class FormMorseTrainer

    Private Const ListeningInfo As String = "Press Start Session to begin. Use Repeat/Skip as needed and type what you hear."
    Private Const ReadModeInfo As String = "Read Mode: press Start Session, then key what you see on the paddle."

    Public Sub New()
        InitializeComponent()
        _engine = New ClassTrainerEngine()
        _keyingToolTip = New ToolTip()
        _newCharHints = New List(Of Char)
        AddHandler _engine.AudioPlaybackStarted, AddressOf Engine_AudioPlaybackStarted
        AddHandler _engine.AudioPlaybackEnded, AddressOf Engine_AudioPlaybackEnded
        AddHandler _engine.KeyingElementReceived, AddressOf Engine_KeyingElementReceived
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        _chromeBar = New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "MORSE TRAINER"}
        Controls.Add(_chromeBar)
        _chromeBar.BringToFront()
        LblLandingInfo.Text = ListeningInfo
        SwReadMode.Enabled = False
        SetTrainingControlsEnabled(False)
    End Sub

    ''' <summary>Loads the learner's profile and joins the engine's prompts, answers and session end.</summary>
    Private Sub FormMorseTrainer_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        _engine.Initialize(ClassTrainerProfileStore.Load("default"))
        AddHandler _engine.PromptReady, AddressOf Engine_PromptReady
        AddHandler _engine.EvaluationComplete, AddressOf Engine_EvaluationComplete
        AddHandler _engine.SessionComplete, AddressOf Engine_SessionComplete
        SyncWpmControlsFromProfile()
        UpdateLessonDisplay()
        UpdateProgressDisplay()
        BindBoxKeyerPanel()
    End Sub

    Private Sub FormMorseTrainer_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        _manualStopRequested = True
        _engine.StopSession()
        _engine.Cleanup()
        _boxConnection?.Dispose()
        _boxConnection = Nothing
    End Sub

#Region "Engine"

    Private Sub Engine_PromptReady(sender As Object, prompt As ClassTrainerEngine.TrainerPrompt)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Engine_PromptReady(sender, prompt)))
            Return
        End If
        TxtInput.Clear()
        TxtInput.MaxLength = Math.Max(1, prompt.Text.Length)
        LblKeyingStatus.Text = ""
        _hasKeyingStartedForPrompt = False
        _waitingForInput = True
        PnlCopyDiff.Visible = False
        LblPrompt.Text = If(_isReadMode, prompt.Text, "")
        LblPrompt.Visible = True
    End Sub

    Private Sub Engine_SessionComplete(sender As Object, itemsCompleted As Integer)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Engine_SessionComplete(sender, itemsCompleted)))
            Return
        End If
        LblFeedback.Text = ""
        BtnStartStop.Text = "Start Session"
        SetTrainingControlsEnabled(False)
        _engine.Profile.PracticeLevelOverride = Nothing
        UpdateLessonDisplay()
        UpdateProgressDisplay()
        If _manualStopRequested OrElse itemsCompleted = 0 Then
            _manualStopRequested = False
            PnlSessionComplete.Visible = False
            LblLandingInfo.Visible = True
            Return
        End If
        Dim aggregate = _engine.SessionAggregate
        Dim pct = aggregate.CharacterAccuracy * 100
        LblSessionCompleteTitle.Text = If(_isDrillSession, "Drill Complete ✓", "Session Complete ✓")
        LblSessionCompleteSummary.Text = $"{If(pct >= 90, "⭐ Great session!", If(pct >= 70, "👍 Good work — keep going.", "🔄 Keep at it."))}  " &
            $"{aggregate.CorrectTargetChars} of {aggregate.TotalTargetChars} characters ({pct:F0}%)"
        Dim duration = If(_engine.Profile.SessionHistory.Count > 0, _engine.Profile.SessionHistory.Last().DurationMinutes, 0.0)
        PnlSessionReport.SetData(aggregate, _sessionTotal, _sessionCorrect, duration, If(_sessionHadKeying, _engine.KeyingSummary, Nothing))
        Dim weak = PnlSessionReport.WeakCharacters
        BtnDrill.Text = $"Drill {String.Join(" ", weak)}"
        BtnDrill.Visible = weak.Count > 0
        BtnNextLesson.Visible = _engine.Profile.ReadyToAdvance
        PnlSessionComplete.Visible = True
        PnlSessionComplete.BringToFront()
        CenterSessionPanel()
    End Sub

    Private Sub Engine_AudioPlaybackStarted(sender As Object)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Engine_AudioPlaybackStarted(sender)))
            Return
        End If
        RaiseEvent_AudioStarted()
    End Sub

    Private Sub Engine_AudioPlaybackEnded(sender As Object)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Engine_AudioPlaybackEnded(sender)))
            Return
        End If
        RaiseEvent_AudioEnded()
    End Sub

    Private Sub Engine_KeyingElementReceived(sender As Object, elementCount As Integer, expectedCount As Integer)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Engine_KeyingElementReceived(sender, elementCount, expectedCount)))
            Return
        End If
        LblKeyingStatus.Text = $"Keying: {elementCount} of {expectedCount} elements"
        TxtInput.Text = _engine.KeyingDecodedText
        ' The answer is scored after the keying timeout once the key stays up.
        TimerKeyingTimeout.Stop()
        If Not _keyDown Then
            _hasKeyingStartedForPrompt = True
            TimerKeyingTimeout.Interval = Math.Max(100, _engine.Profile.Settings.KeyingTimeoutMs)
            TimerKeyingTimeout.Start()
        End If
    End Sub

    Private Sub TimerKeyingTimeout_Tick(sender As Object, e As EventArgs) Handles TimerKeyingTimeout.Tick
        TimerKeyingTimeout.Stop()
        If _engine.IsRunning AndAlso _waitingForInput Then _engine.FinishKeyedAnswer()
    End Sub

    ''' <summary>Scores a typed answer; it stays in the box while the result shows.</summary>
    Private Sub SubmitTypedAnswer(answer As String)
        If Not _waitingForInput OrElse Not _engine.IsRunning Then Return
        TxtInput.Text = answer.ToUpperInvariant()
        TxtInput.SelectionStart = TxtInput.TextLength
        _engine.SubmitAnswer(answer, "Typing")
    End Sub

    Private Sub RaiseEvent_AudioStarted()
        BtnRepeat.Enabled = False
    End Sub

    Private Sub RaiseEvent_AudioEnded()
        BtnRepeat.Enabled = _engine.IsRunning
        If TxtInput.Enabled Then TxtInput.Focus()
    End Sub

    Private Function EstimatePlaybackMs(text As String) As Integer
        Dim elements = If(text, "").Sum(Function(c) ClassTrainerTxDecoder.GetPattern(c).Length)
        Return Math.Max(500, CInt(1200.0 / Math.Max(5, _engine.Profile.Settings.WpmChar) * elements * 1.5))
    End Function

#End Region

#Region "Displays"

    Private Sub UpdateLessonDisplay()
        Dim profile = _engine.Profile
        If profile Is Nothing Then Return
        Dim order = ClassTrainerKochLogic.GetLessonOrder(profile.Settings)
        Dim active = ClassTrainerKochLogic.GetActiveCharacters(profile)
        Dim level = If(profile.PracticeLevelOverride, profile.CurrentKochLevel)
        LblLessonTitle.Text = $"LESSON {ClassTrainerKochLogic.GetLessonNumber(level)} OF {ClassTrainerKochLogic.GetLessonCount(profile.Settings)}" &
                              If(profile.PracticeLevelOverride.HasValue, " · PRACTICE", "")
        LblLessonChars.Text = $"Lesson {ClassTrainerKochLogic.GetLessonNumber(level)}: {String.Join(", ", active.ToCharArray())}"
        _newCharHints.Clear()
        If active.Length > 1 Then _newCharHints.Add(active(active.Length - 1))
        _keyingToolTip.SetToolTip(LblLessonChars, If(_newCharHints.Count > 0,
            $"New: {_newCharHints(0)} {ClassTrainerTxDecoder.GetPattern(_newCharHints(0))}", ""))
    End Sub

    Private Sub UpdateProgressDisplay()
        Dim profile = _engine.Profile
        If profile Is Nothing Then Return
        PnlProgress.SetData(ClassTrainerKochLogic.GetProgressSummary(profile).Select(Function(row) New ClassCharacterProgressPanel.ProgressItem With {
            .Character = row.Item1, .Accuracy = row.Item2, .Seen = row.Item3, .IsNew = row.Item4}).ToList(),
            ClassTrainerScoring.GetTopConfusions(profile, 3).Select(Function(c) $"{c.Item1.Replace("|", " ↔ ")} ({c.Item2}x)").ToList())
        PnlProgressSummary.Summary = ClassMorseTrainerProgressSummary.Build(profile, Date.Now)
    End Sub

    Private Sub UpdateSessionStats()
        LblSessionStats.Text = $"Session: {_sessionTotal}/{_engine.Profile.Settings.ItemsPerSession}  Correct: {_sessionCorrect}  " &
                               $"Accuracy: {_engine.SessionAggregate.CharacterAccuracy * 100:F0}%"
    End Sub

    ''' <summary>The keying timing of the session so far, shown once something was keyed.</summary>
    Private Sub UpdateKeyingTimingPanel()
        Dim summary = _engine.KeyingSummary
        GrpKeyingTiming.Visible = _sessionHadKeying AndAlso summary.HasData
        If Not GrpKeyingTiming.Visible Then Return
        LblKeyDashes.Text = $"Dash : dot  1 : {summary.DashToDot:0.0}"
        PbKeyDashes.Value = Clamp(CInt(Math.Round(100 - Math.Abs(summary.DashToDot - 3) * 50)), 0, 100)
        LblKeyUneven.Text = $"Uneven: {summary.CorrectUneven} of {summary.CorrectKeyed}"
    End Sub

    Private Sub ResetSessionDisplays()
        PnlSessionReport.ClearData()
        _reviewStoppedSession = False
        _sessionCorrect = 0
        _sessionTotal = 0
        _sessionHadKeying = False
        _levelAdvancedThisSession = False
        PnlHistoryRail.ClearEntries()
        PnlCopyDiff.ClearDiff()
        PnlCopyDiff.Visible = False
        GrpKeyingTiming.Visible = False
        LblPrompt.Visible = True
        LblFeedback.Text = ""
        LblSessionStats.Text = ""
        LblLandingInfo.Visible = False
    End Sub

    Private Sub SetTrainingControlsEnabled(enabled As Boolean)
        BtnRepeat.Enabled = enabled
        BtnSkip.Enabled = enabled
        TxtInput.Enabled = enabled
        NumGroupLength.Enabled = Not enabled
        BtnLessons.Enabled = Not enabled
        If Not enabled Then
            _waitingForInput = False
            TimerKeyingTimeout.Stop()
        End If
    End Sub

    ''' <summary>Leaves the copy diff as much room beside the answer box as the panel has.</summary>
    Private Sub FitCopyDiff()
        Dim room = PnlRight.ClientSize.Width - (TxtInput.Right + 24) - 8
        PnlCopyDiff.MaximumSize = New Size(Math.Max(1, room), 0)
    End Sub

    ''' <summary>The top that centres a diff of this height on the answer box.</summary>
    Private Function CopyDiffTop(diffHeight As Integer) As Integer
        Return Math.Max(0, TxtInput.Top + (TxtInput.Height - diffHeight) \ 2)
    End Function

    Private Sub CenterSessionPanel()
        PnlSessionComplete.Location = New Point(Math.Max(8, (PnlRight.ClientSize.Width - PnlSessionComplete.Width) \ 2),
                                                Math.Max(8, (PnlRight.ClientSize.Height - PnlSessionComplete.Height) \ 2))
    End Sub

    Private Sub PnlRight_Resize(sender As Object, e As EventArgs) Handles PnlRight.Resize
        If PnlSessionComplete.Visible Then CenterSessionPanel()
        FitCopyDiff()
    End Sub

#End Region

#Region "Controls"

    Private Sub SyncWpmControlsFromProfile()
        Dim settings = _engine.Profile?.Settings
        If settings Is Nothing Then Return
        _suppressWpmEvents = True
        NumCharWpm.Value = settings.WpmChar
        NumEffWpm.Value = settings.WpmEffective
        NumGroupLength.Value = settings.NumberOfCharacters
        _suppressWpmEvents = False
        _isReadMode = settings.ReadModeEnabled AndAlso SwReadMode.Enabled
        SwReadMode.Checked = _isReadMode
    End Sub

    ''' <summary>Character speed never drops below the effective (Farnsworth) speed.</summary>
    Private Sub NumCharWpm_ValueChanged(newValue As Integer) Handles NumCharWpm.ValueChanged
        If _suppressWpmEvents Then Return
        If NumEffWpm.Value > NumCharWpm.Value Then NumEffWpm.Value = NumCharWpm.Value
        ApplyWpmFromControls()
    End Sub

    Private Sub NumEffWpm_ValueChanged(newValue As Integer) Handles NumEffWpm.ValueChanged
        If _suppressWpmEvents Then Return
        If NumEffWpm.Value > NumCharWpm.Value Then NumCharWpm.Value = NumEffWpm.Value
        ApplyWpmFromControls()
    End Sub

    Private Sub ApplyWpmFromControls()
        Dim profile = _engine.Profile
        If profile Is Nothing Then Return
        profile.Settings.WpmChar = NumCharWpm.Value
        profile.Settings.WpmEffective = NumEffWpm.Value
        ClassTrainerProfileStore.Save(profile)
    End Sub

    Private Sub NumGroupLength_ValueChanged(newValue As Integer) Handles NumGroupLength.ValueChanged
        If _suppressWpmEvents OrElse _engine.Profile Is Nothing OrElse _engine.IsRunning Then Return
        _engine.Profile.Settings.NumberOfCharacters = newValue
        ClassTrainerProfileStore.Save(_engine.Profile)
    End Sub

    Private Sub SwReadMode_CheckedChanged(sender As Object, e As EventArgs) Handles SwReadMode.CheckedChanged
        _isReadMode = SwReadMode.Checked
        If _engine.Profile IsNot Nothing AndAlso SwReadMode.Enabled Then _engine.Profile.Settings.ReadModeEnabled = _isReadMode
        LblLandingInfo.Text = If(_isReadMode, ReadModeInfo, ListeningInfo)
        BtnRepeat.Visible = Not _isReadMode
    End Sub

    Private Async Sub BtnStartStop_Click(sender As Object, e As EventArgs) Handles BtnStartStop.Click
        If _engine.IsRunning Then
            _manualStopRequested = True
            _engine.StopSession()
            Return
        End If
        If _engine.Profile.Settings.AudioSource = "Box" AndAlso Not Await EnsureBoxConnectedAsync() Then
            SwitchToPcAudioFallback("OpenShack Box unavailable. Switched to sound card output.")
        End If
        PnlSessionComplete.Visible = False
        BtnNextLesson.Visible = False
        _engine.DrillCharacters = Nothing
        _isDrillSession = False
        ResetSessionDisplays()
        _engine.StartSession()
        _manualStopRequested = False
        BtnStartStop.Text = "Stop Session"
        SetTrainingControlsEnabled(True)
        Await PlayCurrentItemAsync(False)
    End Sub

    ''' <summary>Skips the prompt unscored and plays the next one.</summary>
    Private Async Sub BtnSkip_Click(sender As Object, e As EventArgs) Handles BtnSkip.Click
        If Not _engine.IsRunning Then Return
        _engine.MorsePlayer.StopPlayback()
        _engine.NextItem()
        If _engine.IsRunning Then Await PlayCurrentItemAsync(False)
    End Sub

    Private Sub BtnSessionEnd_Click(sender As Object, e As EventArgs) Handles BtnSessionEnd.Click
        PnlSessionComplete.Visible = False
        BtnNextLesson.Visible = False
        LblLandingInfo.Visible = True
    End Sub

    ''' <summary>The trainer's settings (audio, tone, session length, feedback, keying) in a grid;
    ''' saved when the dialog closes.</summary>
    Private Sub BtnSettings_Click(sender As Object, e As EventArgs) Handles BtnSettings.Click
        If ClassTrainerSettingsDialog.Edit(Me, _engine) Then SyncWpmControlsFromProfile()
    End Sub

    Private Sub BtnAlphabet_Click(sender As Object, e As EventArgs) Handles BtnAlphabet.Click
        If _alphabetForm Is Nothing OrElse _alphabetForm.IsDisposed Then _alphabetForm = New FormMorseAlphabet()
        _alphabetForm.Show()
        _alphabetForm.BringToFront()
    End Sub

#End Region

#Region "OpenShack Box"

    Private Sub SwitchToPcAudioFallback(statusText As String)
        If _engine.Profile Is Nothing Then Return
        _engine.Profile.Settings.AudioSource = "PC"
        _engine.RefreshAudioSource()
        _engine.Profile.Settings.KeyingEnabled = False
        ClassTrainerProfileStore.Save(_engine.Profile)
        LblConnectionStatus.Text = statusText
        BtnConnect.Text = "Connect"
    End Sub

    Private Sub Box_ConnectionStatusChanged(isConnected As Boolean, statusMessage As String)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Box_ConnectionStatusChanged(isConnected, statusMessage)))
            Return
        End If
        LblConnectionStatus.Text = If(isConnected, "CONNECTED", statusMessage)
        BtnConnect.Text = If(isConnected, "Disconnect", "Connect")
        If Not isConnected Then
            _keyDown = False
            TimerKeyingTimeout.Stop()
        End If
        _engine.Profile.Settings.KeyingEnabled = isConnected
        ' Read Mode is keyed on the paddle, so it needs the Box.
        SwReadMode.Enabled = isConnected
        SwReadMode.Checked = isConnected AndAlso _engine.Profile.Settings.ReadModeEnabled
        BindBoxKeyerPanel()
    End Sub

    Private Sub Box_TxEdgeReceived(timingType As Integer, durationUs As Double)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Box_TxEdgeReceived(timingType, durationUs)))
            Return
        End If
        _keyDown = timingType = 1
        If _keyDown Then TimerKeyingTimeout.Stop()
        If durationUs > 0 AndAlso _engine.IsRunning Then _sessionHadKeying = True
        If _engine.IsRunning AndAlso _waitingForInput Then _engine.FeedTxEdge(timingType, durationUs)
    End Sub

    Private Sub Box_DiagnosticReceived(message As String)
    End Sub

    Private Sub Box_KeyerStatusReported(wpm As Integer, paddleMode As Integer)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Box_KeyerStatusReported(wpm, paddleMode)))
            Return
        End If
        _boxKeyerWpm = wpm
        _boxKeyerPaddleMode = paddleMode
        If paddleMode < 2 OrElse paddleMode > 4 OrElse wpm < 5 OrElse wpm > 100 Then
            _engine.ClearKeyerWpmSeed()
        Else
            _engine.SeedDecoderFromWpm(wpm)
        End If
        BoxKeyerPanel.RefreshBoxState()
    End Sub

    ''' <summary>The Alphabet plays on the sound card and holds no Box connection, so a
    ''' disconnect leaves nothing of it to detach.</summary>
    Private Sub DetachAlphabetBox()
    End Sub

    Private Sub BindBoxKeyerPanel()
        BoxKeyerPanel.BindState(
            Function() _boxConnection IsNot Nothing AndAlso _boxConnection.IsConnected,
            Function() If(_boxConnection IsNot Nothing AndAlso _boxConnection.IsConnected, _boxConnection.LastKnownKeyerWpm, 0),
            Function(wpm As Integer)
                Dim connection = _boxConnection
                If connection Is Nothing OrElse Not connection.IsConnected Then
                    Return Task.FromException(Of Integer)(New InvalidOperationException("The OpenShack Box is disconnected."))
                End If
                Return connection.SetKeyerWpmAsync(wpm)
            End Function)
        Dim connected = _boxConnection IsNot Nothing AndAlso _boxConnection.IsConnected
        BoxKeyerPanel.Visible = connected
        LblConnectionTitle.Visible = Not connected
        LblConnectionStatus.Visible = Not connected
        BoxKeyerPanel.RefreshBoxState()
    End Sub

#End Region

End Class
End Namespace
