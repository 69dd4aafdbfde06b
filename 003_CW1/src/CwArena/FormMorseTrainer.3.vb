Namespace CW1
Partial Public Class FormMorseTrainer
    Inherits ClassRemoteControlV2FormBase

    Private Async Sub Engine_EvaluationComplete(sender As Object, evaluation As TrainerEvaluation)
        If Me.InvokeRequired Then
            ' Re-enters on the UI thread with the same arguments and returns, so the body below
            ' only ever touches controls from the UI thread.
            Me.BeginInvoke(New Action(Sub() Engine_EvaluationComplete(sender, evaluation)))
            Return
        End If

        ' Disable input while waiting for timing
        _waitingForInput = False
        Me.LblKeyingStatus.Text = ""

        ' Update session stats
        _sessionTotal += 1
        If evaluation.IsCorrect Then
            _sessionCorrect += 1
        End If

        ' The tokens prompt echoes chars on keydown.
        ' The diff panel shows only the rendered
        ' diff (Got swapped for a count banner) — but we keep the
        ' label hidden here so a stale value from the last cycle
        ' can't ghost behind the panel.
        Me.LblPrompt.Visible = False

        ' Show diff + banner to the right of the input row.
        Me.FitCopyDiff()

        Me.PnlCopyDiff.SetDiff(evaluation.DiffColumns, False, Nothing)
        ' Placed 24 px right of the input box. The height is read after SetDiff, so the diff must
        ' be set before positioning.
        Me.PnlCopyDiff.Location = New Point(Me.TxtInput.Right + 24, Me.CopyDiffTop(Me.PnlCopyDiff.Height))
        Me.PnlCopyDiff.Visible = True

        If evaluation.IsCorrect Then
            Me.LblFeedback.Text = $"✅ correct · streak {_engine.SessionAggregate.CurrentStreak}"
            Me.LblFeedback.ForeColor = ClassRemoteControlV2Theme.LedGreenOn
        Else
            Dim wrong As Integer = ClassTrainerCopyDiff.ErrorCount(evaluation.DiffColumns)
            Dim total As Integer = ClassTrainerCopyDiff.TargetLength(evaluation.DiffColumns)
            ' A count only means something for multi-character targets; a single character just
            ' shows "wrong".
            Me.LblFeedback.Text = If(total > 1,
                                     $"❌ {wrong} of {total} wrong",
                                     "❌ wrong")
            Me.LblFeedback.ForeColor = ClassRemoteControlV2Theme.LedRedOn
        End If

        ' Feed the right-hand history rail so past
        ' diffs stay visible across prompts.
        Me.PnlHistoryRail.AddEntry(evaluation.DiffColumns,
                                   evaluation.WasRevealed,
                                   Nothing)

        ' Speed-mode keying timing feedback — avg + σ + per-symbol
        ' efficiency vs. the target WPM, refreshed after every cycle.
        Me.UpdateKeyingTimingPanel()

        Me.UpdateSessionStats()

        Me.UpdateProgressDisplay()

        ' Wait for feedback delay before proceeding.
        ' Keying mode gives a longer pause after an error so the
        ' diff has time to be read before the next prompt plays.
        Dim feedbackDelay As Integer = Me._engine.Profile.Settings.FeedbackDelayMs
        ' Wrong keyed answers get 1.5 times the delay, e.g. 1000 ms becomes 1500 ms.
        If Not evaluation.IsCorrect AndAlso String.Equals(evaluation.InputMethod, "Keying", StringComparison.OrdinalIgnoreCase) Then
            feedbackDelay = CInt(feedbackDelay * 1.5)
        End If
        Dim prompt = Me._engine.CurrentPrompt
        Await Task.Delay(feedbackDelay)

        ' The session can be stopped, restarted or skipped on during the delay, so the engine and
        ' its prompt are checked again before moving on.
        If Me._engine.IsRunning AndAlso Me._engine.CurrentPrompt Is prompt Then
            Me._engine.NextItem()
            ' NextItem can end the session, so the next prompt plays only if it is still running.
            If Me._engine.IsRunning Then
                Await PlayCurrentItemAsync()
            End If
        End If
    End Sub

    Private Async Sub BtnDrill_Click(sender As Object, e As EventArgs) Handles BtnDrill.Click
        Dim weakChars As List(Of Char) = PnlSessionReport.WeakCharacters
        ' With no weak characters there is nothing to drill.
        If weakChars.Count = 0 Then Return

        ' Start a drill session
        PnlSessionComplete.Visible = False
        BtnNextLesson.Visible = False
        _engine.DrillCharacters = weakChars
        _isDrillSession = True

        ResetSessionDisplays()
        _engine.StartSession()
        _manualStopRequested = False
        BtnStartStop.Text = "Stop Session"
        SetTrainingControlsEnabled(True)
        Await PlayCurrentItemAsync()
    End Sub

    Private Async Sub BtnSessionContinue_Click(sender As Object, e As EventArgs) Handles BtnSessionContinue.Click
        PnlSessionComplete.Visible = False
        BtnNextLesson.Visible = False
        ' Clears drill characters so continuing returns to the normal lesson.
        _engine.DrillCharacters = Nothing
        _isDrillSession = False

        ResetSessionDisplays()
        _engine.StartSession()
        BtnStartStop.Text = "Stop Session"
        SetTrainingControlsEnabled(True)
        Await PlayCurrentItemAsync()
    End Sub

    Private Async Sub BtnNextLesson_Click(sender As Object, e As EventArgs) Handles BtnNextLesson.Click
        PnlSessionComplete.Visible = False
        BtnNextLesson.Visible = False

        ' Advance to next character
        Dim currentKochOrder As String = ClassTrainerKochLogic.GetLessonOrder(_engine.Profile.Settings)
        ' The level is an index into the lesson order, so it only advances below the last index.
        ' At the last lesson the same level restarts.
        If _engine.Profile.CurrentKochLevel < currentKochOrder.Length - 1 Then
            _engine.Profile.CurrentKochLevel += 1
            ' The highest level only ever rises.
            If _engine.Profile.CurrentKochLevel > _engine.Profile.Stats.HighestKochLevel Then
                _engine.Profile.Stats.HighestKochLevel = _engine.Profile.CurrentKochLevel
            End If
            _engine.Profile.ReadyToAdvance = False
            ' Saved before the new session starts.
            ClassTrainerProfileStore.Save(_engine.Profile)
            ClassTrainerKochLogic.GetCharacterAtLevel(_engine.Profile.Settings, _engine.Profile.CurrentKochLevel)
        End If

        Me.UpdateLessonDisplay()
        Me.UpdateProgressDisplay()
        ' Start next session with new character
        _engine.DrillCharacters = Nothing
        _isDrillSession = False
        ResetSessionDisplays()
        _engine.StartSession()
        BtnStartStop.Text = "Stop Session"
        SetTrainingControlsEnabled(True)
        Await PlayCurrentItemAsync()
    End Sub

    Private Async Sub PnlSessionReport_ReplayRequested(sentText As String) Handles PnlSessionReport.ReplayRequested
        ' Replay is ignored while a session runs or when there is no text.
        If _engine.IsRunning OrElse String.IsNullOrWhiteSpace(sentText) Then Return
        PnlSessionReport.ReplayEnabled = False
        Try
            If Me._engine.Profile.Settings.AudioSource = "Box" AndAlso Me._boxConnection IsNot Nothing AndAlso Me._boxConnection.IsConnected Then
                Await Me._boxConnection.AnnounceAsync(sentText, Me._engine.Profile.Settings.WpmChar, Me._engine.Profile.Settings.WpmEffective, Me._engine.Profile.Settings.ToneHz)
                ' Replay stays disabled for the estimated playback time.
                Await Task.Delay(EstimatePlaybackMs(sentText))
            Else
                Await _engine.MorsePlayer.PlayTextAsync(sentText, _engine.Profile.Settings.WpmChar, _engine.Profile.Settings.WpmEffective, True)
            End If
        Catch ex As Exception

        Finally
            ' Re-enabled in Finally, so replay comes back even when playback throws.
            PnlSessionReport.ReplayEnabled = True
        End Try
    End Sub

    Private Async Function PlayCurrentItemAsync(Optional prepareBluetooth As Boolean = False) As Task
        If _engine.CurrentPrompt Is Nothing Then Return

        If _isReadMode Then
            ' For Read Mode, show and play the pattern
            Me.LblPrompt.Text = _engine.CurrentPrompt.Text
            Me.LblInputInstruction.Text = "Key what you see:"
            ' Disable input while audio is playing
            Me.TxtInput.Enabled = False
            ' Read mode plays nothing here, so timing starts as soon as the pattern is shown.
            _engine.MarkPromptStartNow()
        Else
            ' For Hear It mode, set dynamic instruction based on pattern length
            Dim patternLength As Integer = _engine.CurrentPrompt.Text.Length
            If patternLength > 1 Then
                Me.LblInputInstruction.Text = $"Type the {patternLength} characters you hear:"
            Else
                Me.LblInputInstruction.Text = "Type the character you hear:"
            End If

            If Me._engine.Profile.Settings.AudioSource = "Box" _
                AndAlso (Me._boxConnection Is Nothing OrElse Not Me._boxConnection.IsConnected) Then
                Dim connected As Boolean = Await Me.EnsureBoxConnectedAsync()
                If Not connected Then
                    Me.SwitchToPcAudioFallback("OpenShack Box disconnected. Continuing with sound card output.")
                End If
            End If

            ' Tested again because the reconnect attempt above may have failed.
            If Me._engine.Profile.Settings.AudioSource = "Box" _
                AndAlso Me._boxConnection IsNot Nothing _
                AndAlso Me._boxConnection.IsConnected Then
                Me.RaiseEvent_AudioStarted()
                Await Me._boxConnection.AnnounceAsync(Me._engine.CurrentPrompt.Text, Me._engine.Profile.Settings.WpmChar, Me._engine.Profile.Settings.WpmEffective, Me._engine.Profile.Settings.ToneHz)
                Dim dotsCount As Integer = _engine.CurrentPrompt.MorsePattern.Length
                ' 1200 / WPM is the dot length in ms, so at 20 WPM a dot is 60 ms. A 5-symbol
                ' pattern gives 60 × 5 × 1.5 = 450 ms.
                Dim playbackDurationMs As Integer = CInt((1200 / _engine.Profile.Settings.WpmChar) * dotsCount * 1.5)
                ' Short patterns still wait at least 500 ms, so the 450 ms case above waits 500.
                Await Task.Delay(Math.Max(500, playbackDurationMs))
                ' Prompt timing starts only after the estimated box playback ends.
                Me._engine.MarkPromptStartNow()
                Me.RaiseEvent_AudioEnded()
            Else
                Await _engine.PlayCurrentPromptAsync(prepareBluetooth)
            End If
        End If
    End Function

End Class
End Namespace
