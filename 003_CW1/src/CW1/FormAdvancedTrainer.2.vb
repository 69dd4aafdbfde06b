' Runs the trainer form's session lifecycle and its settings controls. Engine and box events may
' arrive off the UI thread, so each handler re-posts itself with BeginInvoke before touching
' controls. At session end the form either returns to the landing view or shows a summary card,
' and both paths feed PnlSessionReport from the engine's aggregate and from the counters
' _sessionTotal, _sessionCorrect and _sessionHadKeying, which ResetSessionDisplays zeroes. Key
' edges from the box go through Box_TxEdgeReceived into the engine, and
' Engine_KeyingElementReceived re-arms TimerKeyingTimeout using _keyDown,
' _hasKeyingStartedForPrompt and _waitingForInput. Prompt-source, group-length and WPM controls
' write into the profile settings and save through ClassTrainerProfileStore, and the
' _suppressPromptSourceEvents and _suppressWpmEvents flags stop programmatic updates from
' re-entering their own handlers.
Namespace CW1
    Partial Public Class FormAdvancedTrainer
        Inherits ClassRemoteControlV2FormBase

        ''' <summary>
        ''' Chooses between two endings. A manual stop, or a session with zero completed items,
        ''' returns to the landing view and shows a "Session stopped" card only when
        ''' _reviewStoppedSession is set and at least one item was done. Any other completion builds
        ''' the full card with an accuracy headline.
        ''' </summary>
        Private Sub Engine_SessionComplete(sender As Object, itemsCompleted As Integer)
            If InvokeRequired Then
                ' BeginInvoke queues the same call with the same arguments on the UI thread and
                ' does not wait, so the off-thread call returns at once.
                BeginInvoke(New Action(Sub() Engine_SessionComplete(sender, itemsCompleted)))
                Return
            End If

            LblFeedback.Text = ""
            ' A session with itemsCompleted = 0 takes this path even without a manual stop, so an
            ' empty session never shows a report.
            If _manualStopRequested OrElse itemsCompleted = 0 Then
                _manualStopRequested = False
                PnlSessionComplete.Visible = False
                BtnStartStop.Text = "Start Session"
                SetTrainingControlsEnabled(False)
                ' Landing widgets depend on mode: text mode shows the file list and the folder
                ' button, and every other mode shows the info label and the audio controls.
                LblLandingInfo.Visible = Not _isTextMode
                LstTextFiles.Visible = _isTextMode
                BtnOpenTextsDir.Visible = _isTextMode
                FlpAudioControls.Visible = Not _isTextMode
                If _reviewStoppedSession AndAlso itemsCompleted > 0 Then
                    LblSessionCompleteTitle.Text = "Session stopped"
                    LblSessionCompleteSummary.Text = "Review your completed answers."
                    ' Duration comes from the newest session history entry and falls back to 0.0
                    ' when the history is empty.
                    Dim dur = If(_engine.Profile.SessionHistory.Count > 0, _engine.Profile.SessionHistory.Last().DurationMinutes, 0.0)
                    ' The keying summary is passed only when box edges were seen during this
                    ' session; otherwise the report gets Nothing for it.
                    PnlSessionReport.SetData(_engine.SessionAggregate, _sessionTotal, _sessionCorrect, dur, If(_sessionHadKeying, _engine.KeyingSummary, Nothing))
                    UpdateDrillButton()
                    SetSessionCardSize()
                    ' The landing label was made visible a few lines above and is hidden again so
                    ' it does not sit behind the card.
                    LblLandingInfo.Visible = False
                    PnlSessionComplete.Visible = True
                    PnlSessionComplete.BringToFront()
                End If
                ' Cleared on both sub-branches so the next stop starts without the review request.
                _reviewStoppedSession = False
                Return
            End If

            BtnStartStop.Text = "Start Session"
            SetTrainingControlsEnabled(False)

            ' Accuracy as a percentage: 18 correct of 20 gives 90 and the "Excellent" headline, 15
            ' of 20 gives 75 and "Good", and no items gives 0 rather than dividing by zero.
            Dim pct = If(_sessionTotal > 0, CType(_sessionCorrect, Double) / _sessionTotal * 100, 0)
            LblSessionCompleteTitle.Text = If(_isDrillSession, "Drill Complete ✓", "Session Complete ✓")
            Dim headline = If(pct >= 90, "⭐ Excellent! Top-level copy speed.",
                If(pct >= 70, "👍 Good — keep pushing the WPM.",
                "🔄 Keep at it — consistency is the key."))
            ' The uneven-keying text is appended only when the session had keying and at least one
            ' item was keyed correctly.
            Dim keyingSummary = ClassTrainerKeyingReviewModel.Summary(_engine.SessionAggregate.Items)
            If _sessionHadKeying AndAlso keyingSummary.CorrectKeyed > 0 Then
                LblSessionCompleteSummary.Text = $"{headline}   ·   uneven: {keyingSummary.UnevenText}"
            Else
                LblSessionCompleteSummary.Text = headline
            End If

            ' Same newest-history lookup as the stopped path, written with an index instead of
            ' Last().
            Dim duration = 0.0
            If _engine.Profile.SessionHistory.Count > 0 Then
                duration = _engine.Profile.SessionHistory(_engine.Profile.SessionHistory.Count - 1).DurationMinutes
            End If
            PnlSessionReport.SetData(_engine.SessionAggregate, _sessionTotal, _sessionCorrect, duration, If(_sessionHadKeying, _engine.KeyingSummary, Nothing))
            UpdateDrillButton()

            ' The card is sized before it is centred, because the centring uses the new size.
            SetSessionCardSize()
            PnlSessionComplete.Visible = True
            PnlSessionComplete.BringToFront()
            ' Focus goes to the continue button so the keyboard can move on straight from the
            ' card.
            BtnSessionContinue.Focus()
        End Sub

        ''' <summary>
        ''' GroupBox1 is hidden on every call. Timing figures are shown in the report panel only
        ''' when a profile exists and advanced timing analytics are enabled. The method does nothing
        ''' while GroupBox1 is Nothing.
        ''' </summary>
        Private Sub UpdateTimingPanelVisibility()
            If GroupBox1 Is Nothing Then Return
            GroupBox1.Visible = False
            PnlSessionReport.SetTimingVisible(_engine.Profile IsNot Nothing AndAlso _engine.Profile.Settings.AdvancedTimingAnalyticsEnabled)
            FitCopyDiff()
        End Sub

        ''' <summary>
        ''' Counters and the keying flag are zeroed before UpdateTimingPanelVisibility runs.
        ''' ShowKeyedCharacter(Nothing, -1) clears the keyed-character display.
        ''' </summary>
        Private Sub ResetSessionDisplays()
            PnlSessionReport.ClearData()
            _reviewStoppedSession = False
            _sessionCorrect = 0
            _sessionTotal = 0
            _sessionHadKeying = False
            UpdateTimingPanelVisibility()
            PnlHistoryRail.ClearEntries()
            PnlCopyDiff.ClearDiff()
            PnlCopyDiff.Visible = False
            ShowKeyedCharacter(Nothing, -1)
            ResetKeyingTimingPanel()
            LblPrompt.Visible = True
            LblFeedback.Text = ""
        End Sub

        ''' <summary>
        ''' Reads the weak characters that PnlSessionReport holds, so it must run after SetData. For
        ''' example, weak characters K and R give "Drill K R", and an empty list hides the button.
        ''' </summary>
        Private Sub UpdateDrillButton()
            Dim weak = PnlSessionReport.WeakCharacters
            If weak.Count > 0 Then
                BtnDrill.Text = $"Drill {String.Join(" ", weak)}"
                BtnDrill.Visible = True
            Else
                BtnDrill.Visible = False
            End If
        End Sub

        Private Sub SetSessionCardSize()
            ' Card width is the panel width minus 16, clamped to 340..620: a 500 px panel gives
            ' 484, a 1000 px panel gives 620, and a 300 px panel still gives 340. Height is
            ' clamped the same way to 280..600.
            Dim cardW = Math.Min(620, Math.Max(340, PnlRight.ClientSize.Width - 16))
            Dim cardH = Math.Min(600, Math.Max(280, PnlRight.ClientSize.Height - 16))
            PnlSessionComplete.Size = New Size(cardW, cardH)
            CenterSessionPanel()
        End Sub

        Private Sub CenterSessionPanel()
            ' Integer division centres the card. Math.Max(8, ...) keeps its top-left corner at
            ' least 8 px inside even when the 340 px minimum makes the card wider than the panel.
            PnlSessionComplete.Location = New Point(
                Math.Max(8, (PnlRight.ClientSize.Width - PnlSessionComplete.Width) \ 2),
                Math.Max(8, (PnlRight.ClientSize.Height - PnlSessionComplete.Height) \ 2))
        End Sub

        ''' <summary>
        ''' The card is re-sized only while it is visible, but the copy diff is refitted on every
        ''' resize.
        ''' </summary>
        Private Sub PnlRight_Resize(sender As Object, e As EventArgs) Handles PnlRight.Resize
            If PnlSessionComplete.Visible Then
                SetSessionCardSize()
            End If
            FitCopyDiff()
        End Sub

        Private Function BuildDrillPromptText() As String
            ' Group length is raised to at least 2, so a drill started in Characters mode (length
            ' 1) still builds 2-character groups.
            Return _drillPromptBuilder.Build(_drillChars, SelectedGroupCharset(), GetSelectedItemsPerPrompt(), Math.Max(2, GetSelectedCharacterCount()))
        End Function

        ''' <summary>
        ''' Sums the decoder pattern lengths of every character and multiplies by 1200 / WPM ms, the
        ''' standard dot length. WPM is floored at 5 and a 1.5 margin is added, with 500 ms as the
        ''' minimum. For example, 6 pattern symbols at 20 WPM give 60 ms × 6 × 1.5 = 540 ms.
        ''' </summary>
        Private Function EstimatePlaybackMs(text As String) As Integer
            Dim totalElements = 0
            For Each c In text
                totalElements += ClassTrainerTxDecoder.GetPattern(c).Length
            Next
            Return Math.Max(500, CInt(1200.0 / Math.Max(5, _engine.Profile.Settings.WpmChar) * totalElements * 1.5))
        End Function

        Private Sub Engine_AudioPlaybackStarted(sender As Object)
            If InvokeRequired Then
                BeginInvoke(New Action(Sub() Engine_AudioPlaybackStarted(sender)))
                Return
            End If

            ' While audio plays, repeat is disabled and alphabet decoding is suspended; the ended
            ' handler below undoes both and returns focus to the input box.
            BtnRepeat.Enabled = False
            SetAlphabetDecodeSuspended(True)
        End Sub

        Private Sub Engine_AudioPlaybackEnded(sender As Object)
            If InvokeRequired Then
                BeginInvoke(New Action(Sub() Engine_AudioPlaybackEnded(sender)))
                Return
            End If

            BtnRepeat.Enabled = True
            TxtInput.Focus()
            SetAlphabetDecodeSuspended(False)
        End Sub

        Private Sub Engine_KeyingElementReceived(sender As Object, elementCount As Integer, expectedCount As Integer)
            If InvokeRequired Then
                BeginInvoke(New Action(Sub() Engine_KeyingElementReceived(sender, elementCount, expectedCount)))
                Return
            End If
            ' Three status texts: progress against an expected element count, extra elements when
            ' no count is expected, and a waiting prompt when nothing has been keyed.
            If expectedCount > 0 Then
                LblKeyingStatus.Text = $"Keying: {elementCount} of {expectedCount} elements"
            ElseIf elementCount > 0 Then
                LblKeyingStatus.Text = "Keying extra characters…"
            Else
                LblKeyingStatus.Text = "Keep keying or wait to submit…"
            End If
            ' In read mode the input box mirrors the engine's decoded keying text instead of typed
            ' input.
            If _isReadMode Then
                TxtInput.Text = _engine.KeyingDecodedText
            End If
            ' Mid-character gaps while the key is up re-arm the keying timeout.
            ' Without new elements we also require _waitingForInput so the timer
            ' cannot be re-armed once the current item has finished.
            TimerKeyingTimeout.Stop()
            ' Key-down edges stop the timer in Box_TxEdgeReceived, so the timer only runs while
            ' the key is up. _hasKeyingStartedForPrompt is set by the first element, which lets
            ' later zero-count notifications re-arm it.
            If Not _keyDown Then
                If elementCount > 0 Then
                    _hasKeyingStartedForPrompt = True
                    ' The interval is read from settings on every arm, so a changed timeout
                    ' applies from the next arm.
                    TimerKeyingTimeout.Interval = _engine.Profile.Settings.KeyingTimeoutMs
                    TimerKeyingTimeout.Start()
                ElseIf _hasKeyingStartedForPrompt AndAlso _waitingForInput Then
                    TimerKeyingTimeout.Interval = _engine.Profile.Settings.KeyingTimeoutMs
                    TimerKeyingTimeout.Start()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Rebinds the keyer panel and updates the labels. On disconnect it clears _keyDown and
        ''' stops the timeout, so a key left down cannot hold the timer off. KeyingEnabled in
        ''' settings follows the connection state.
        ''' </summary>
        Private Sub Box_ConnectionStatusChanged(isConnected As Boolean, statusMessage As String)
            If InvokeRequired Then
                BeginInvoke(New Action(Sub() Box_ConnectionStatusChanged(isConnected, statusMessage)))
                Return
            End If
            BindBoxKeyerPanel()
            LblConnectionStatus.Text = If(isConnected, "CONNECTED", statusMessage)
            BtnConnect.Text = If(isConnected, "Disconnect", "Connect")
            If Not isConnected Then
                _keyDown = False
                TimerKeyingTimeout.Stop()
            End If
            If _engine.Profile IsNot Nothing Then
                _engine.Profile.Settings.KeyingEnabled = isConnected
            End If
            ' Read mode needs the box: disable the switch and force read mode
            ' off while it is disconnected.
            SwReadMode.Enabled = isConnected
            If isConnected Then
                ' Restore the persisted read-mode setting now that the switch is live again.
                _isReadMode = _engine.Profile IsNot Nothing AndAlso _engine.Profile.Settings.ReadModeEnabled
                SwReadMode.Checked = _isReadMode
            Else
                ' Force read mode off but leave the persisted setting untouched so we
                ' restore it the next time the box reconnects.
                _isReadMode = False
                SwReadMode.Checked = False
            End If
            ' Reveal/repeat are hidden in read mode
            BtnReveal.Visible = Not _isReadMode
            BtnRepeat.Visible = Not _isReadMode
            SyncAlphabetBox()
        End Sub

        Private Sub BindBoxKeyerPanel()
            ' Three delegates: a connected test, the last known keyer WPM (0 when disconnected),
            ' and a WPM setter that returns a faulted task instead of throwing when the form is
            ' closing or disconnected. Each delegate reads _boxConnection into a local when it
            ' runs, so it follows later reassignments of the field.
            BoxKeyerPanel.BindState(
                Function() IsBoxKeyerPanelConnected(),
                Function()
                    Dim connection = _boxConnection
                    If connection Is Nothing OrElse Not connection.IsConnected Then Return 0
                    Return connection.LastKnownKeyerWpm
                End Function,
                Function(wpm As Integer)
                    Dim connection = _boxConnection
                    If IsDisposed OrElse Disposing OrElse connection Is Nothing OrElse Not connection.IsConnected Then
                        Return Task.FromException(Of Integer)(New InvalidOperationException("The BrateNia Box is disconnected."))
                    End If
                    Return connection.SetKeyerWpmAsync(wpm)
                End Function)
            ' Refreshes straight after binding so the panel reflects the current state without
            ' waiting for another event.
            RefreshBoxKeyerPanel()
        End Sub

        Private Function IsBoxKeyerPanelConnected() As Boolean
            Dim connection = _boxConnection
            ' Also returns false while the form is disposing, so the keyer panel stops using the
            ' connection during shutdown.
            Return Not IsDisposed AndAlso Not Disposing AndAlso connection IsNot Nothing AndAlso connection.IsConnected
        End Function

        Private Sub RefreshBoxKeyerPanel()
            Dim connected = IsBoxKeyerPanelConnected()
            ' The keyer panel and the connection labels are shown alternately: one set is visible
            ' only while the other is hidden.
            BoxKeyerPanel.Visible = connected
            LblConnectionTitle.Visible = Not connected
            LblConnectionStatus.Visible = Not connected
            BoxKeyerPanel.RefreshBoxState()
        End Sub

        Private Sub Box_KeyerStatusReported(wpm As Integer, paddleMode As Integer)
            If InvokeRequired Then
                BeginInvoke(New Action(Sub() Box_KeyerStatusReported(wpm, paddleMode)))
                Return
            End If

            ' The raw values are stored even when they fail the range check below.
            _boxKeyerWpm = wpm
            _boxKeyerPaddleMode = paddleMode
            ' Seed the decoder only from a valid paddle mode and WPM reading.
            If paddleMode < 2 OrElse paddleMode > 4 OrElse wpm < 5 OrElse wpm > 100 Then
                _engine.ClearKeyerWpmSeed()
                Return
            End If
            _engine.SeedDecoderFromWpm(wpm)
        End Sub

        Private Sub Box_TxEdgeReceived(timingType As Integer, durationUs As Double)
            If InvokeRequired Then
                BeginInvoke(New Action(Sub() Box_TxEdgeReceived(timingType, durationUs)))
                Return
            End If

            ' A timingType of 1 marks the key as down. Stopping the timeout then prevents a submit
            ' during a long press.
            _keyDown = (timingType = 1)
            If _keyDown Then
                TimerKeyingTimeout.Stop()
            End If

            ' The first edge with a positive duration in a running session marks the session as
            ' keyed and updates the timing panel once; the flag stops repeat updates.
            If durationUs > 0.0 AndAlso _engine.IsRunning AndAlso Not _sessionHadKeying Then
                _sessionHadKeying = True
                UpdateTimingPanelVisibility()
            End If

            ' Edges are passed to the engine only while a session runs and an answer is awaited;
            ' all other edges are dropped.
            If _engine.IsRunning AndAlso _waitingForInput Then
                _engine.FeedTxEdge(timingType, durationUs)
            End If
        End Sub

        Private Sub Box_DiagnosticReceived(message As String)
        End Sub

        ''' <summary>
        ''' Same effect as the engine playback handlers but without thread marshalling, so it must
        ''' be called on the UI thread.
        ''' </summary>
        Private Sub RaiseEvent_AudioStarted()
            BtnRepeat.Enabled = False
            SetAlphabetDecodeSuspended(True)
        End Sub

        Private Sub RaiseEvent_AudioEnded()
            BtnRepeat.Enabled = True
            TxtInput.Focus()
            SetAlphabetDecodeSuspended(False)
        End Sub

        ''' <summary>
        ''' Switches the audio source to "PC", refreshes the engine, turns keying off and saves.
        ''' With no profile loaded it changes nothing, the status text included.
        ''' </summary>
        Private Sub SwitchToPcAudioFallback(statusText As String)
            If _engine.Profile IsNot Nothing Then
                _engine.Profile.Settings.AudioSource = "PC"
                _engine.RefreshAudioSource()
                _engine.Profile.Settings.KeyingEnabled = False
                ClassTrainerProfileStore.Save(_engine.Profile)
                LblConnectionStatus.Text = statusText
                BtnConnect.Text = "Connect"
            End If
        End Sub

        Private Sub UpdateProgressDisplay()
            If _engine.Profile Is Nothing Then Return
            ' Each summary row is a tuple of character, accuracy, seen count and new flag, copied
            ' into a panel item.
            Dim summary = ClassTrainerKochLogic.GetProgressSummary(_engine.Profile)
            Dim items = New List(Of ClassCharacterProgressPanel.ProgressItem)
            For Each row In summary
                items.Add(New ClassCharacterProgressPanel.ProgressItem() With {
                    .Character = row.Item1,
                    .Accuracy = row.Item2,
                    .Seen = row.Item3,
                    .IsNew = row.Item4
                })
            Next
            Dim topConfusions = New List(Of String)
            ' Only the top 3 confusions are shown. A pair key joined by "|" is shown with an
            ' arrow, so "E|T" seen 4 times becomes "E ↔ T (4x)".
            For Each confusion In ClassTrainerScoring.GetTopConfusions(_engine.Profile, 3)
                topConfusions.Add($"{confusion.Item1.Replace("|", " ↔ ")} ({confusion.Item2}x)")
            Next
            PnlProgress.SetData(items, topConfusions)
        End Sub

        Private Sub UpdateSessionStats()
            ' Accuracy is rounded by F0: 7 of 9 is 77.8 and shows as 78%, and no items shows 0%.
            Dim acc = If(_sessionTotal > 0, CType(_sessionCorrect, Double) / _sessionTotal * 100, 0)
            LblSessionStats.Text = $"Session: {_sessionTotal}/{_engine.Profile.Settings.ItemsPerSession}  " &
                $"Correct: {_sessionCorrect}  Accuracy: {acc:F0}%"
        End Sub

        ''' <summary>
        ''' True means a session is running: the answer controls are enabled and the prompt-source
        ''' settings are locked, and false reverses both.
        ''' </summary>
        Private Sub SetTrainingControlsEnabled(enabled As Boolean)
            BtnRepeat.Enabled = enabled
            BtnSkip.Enabled = enabled
            BtnReveal.Enabled = enabled
            TxtInput.Enabled = enabled
            ' Prompt-source settings are locked while a session is running.
            CmbPromptSource.Enabled = Not enabled
            CmbItemsPerPrompt.Enabled = Not enabled
            NumGroupLength.Enabled = Not enabled
            ' The letters-only toggle applies to groups only.
            ChkLettersOnly.Enabled = Not enabled AndAlso GetCurrentPromptSource() = AdvancedPromptSourceMode.Groups
            If Not enabled Then
                ' Turning the controls off also stops waiting for input and stops the timer, so no
                ' keying timeout fires after the session ends.
                _waitingForInput = False
                TimerKeyingTimeout.Stop()
            End If
        End Sub

        Private Sub SyncWpmControlsFromProfile()
            If _engine.Profile Is Nothing Then Return
            ' The suppress flag keeps the two ValueChanged handlers from clamping and saving while
            ' values are loaded from the profile.
            _suppressWpmEvents = True
            NumCharWpm.Value = _engine.Profile.Settings.WpmChar
            NumEffWpm.Value = _engine.Profile.Settings.WpmEffective
            _suppressWpmEvents = False
            ' Effective spacing is always tunable live (any session type,
            ' any prompt source). The event handler persists on every
            ' change, so we just refresh the caption here.
            NumEffWpm.Enabled = True
            ' This call also writes the group length back to NumberOfCharacters and saves the
            ' profile.
            UpdateEffectiveSpeedControlState()
        End Sub

        Private Sub SyncCharacterCountControlsFromProfile()
            If _engine.Profile Is Nothing Then Return
            ' Loads the group length; the following call saves it back unchanged.
            NumGroupLength.Value = _engine.Profile.Settings.NumberOfCharacters
            UpdateEffectiveSpeedControlState()
        End Sub

        Private Sub ApplyWpmFromControls()
            If _engine.Profile Is Nothing Then Return
            ' Both speeds are written and saved together, so the pair stays consistent in the
            ' stored profile.
            _engine.Profile.Settings.WpmChar = NumCharWpm.Value
            _engine.Profile.Settings.WpmEffective = NumEffWpm.Value
            ClassTrainerProfileStore.Save(_engine.Profile)
        End Sub

        ''' <summary>
        ''' Besides enabling NumEffWpm, saves the current group length as NumberOfCharacters on
        ''' every call.
        ''' </summary>
        Private Sub UpdateEffectiveSpeedControlState()
            ' Effective spacing is user-controlled in every session
            ' type and source so the user can dial in the gap they are
            ' most comfortable with.
            Dim numChars = GetSelectedCharacterCount()
            NumEffWpm.Enabled = True
            If _engine.Profile IsNot Nothing Then
                _engine.Profile.Settings.NumberOfCharacters = numChars
                ClassTrainerProfileStore.Save(_engine.Profile)
            End If
        End Sub

        Private Function GetSelectedCharacterCount() As Integer
            Return NumGroupLength.Value
        End Function

        ''' <summary>
        ''' Returns the number of keyed characters that completes an answer. A missing or blank
        ''' prompt gives 1. Text mode or a prompt with spaces counts only the keyable characters, so
        ''' "CQ DX" gives 4. Any other prompt uses its length capped at 10, so a 12-letter group
        ''' gives 10.
        ''' </summary>
        Private Function GetExpectedInputLength() As Integer
            ' Debounce response-input completion on real keyed characters.
            ' Ignore separators and expected terminal spaces so fast keyers
            ' are not advanced into the next item mid-character.
            If _engine.CurrentPrompt Is Nothing OrElse String.IsNullOrWhiteSpace(_engine.CurrentPrompt.Text) Then
                Return 1
            End If
            If _isTextMode OrElse _engine.CurrentPrompt.Text.Contains(" "c) Then
                Return Math.Max(1, CountKeyableCharacters(_engine.CurrentPrompt.Text))
            End If
            Return Math.Max(1, Math.Min(10, _engine.CurrentPrompt.Text.Length))
        End Function

        ''' <summary>
        ''' Counts only non-whitespace characters the decoder knows; blank text gives 0, and callers
        ''' raise that to 1.
        ''' </summary>
        Private Shared Function CountKeyableCharacters(text As String) As Integer
            If String.IsNullOrWhiteSpace(text) Then Return 0
            Dim count = 0
            For Each c In text
                If Not Char.IsWhiteSpace(c) AndAlso ClassTrainerTxDecoder.IsKnownCharacter(c) Then count += 1
            Next
            Return count
        End Function

        Private Sub NumCharWpm_ValueChanged(newValue As Integer) Handles NumCharWpm.ValueChanged
            If _suppressWpmEvents Then Return
            ' Keeps effective WPM at or below character WPM. For example, with char 20 and eff 18,
            ' lowering char to 15 pulls eff down to 15.
            If NumEffWpm.Value > NumCharWpm.Value Then
                NumEffWpm.Value = NumCharWpm.Value
            End If
            ApplyWpmFromControls()
        End Sub

        Private Sub NumEffWpm_ValueChanged(newValue As Integer) Handles NumEffWpm.ValueChanged
            If _suppressWpmEvents Then Return
            ' The mirror rule: raising effective above character WPM pushes character WPM up to
            ' match.
            If NumEffWpm.Value > NumCharWpm.Value Then
                NumCharWpm.Value = NumEffWpm.Value
            End If
            ApplyWpmFromControls()
        End Sub

        Private Sub NumGroupLength_ValueChanged(newValue As Integer) Handles NumGroupLength.ValueChanged
            ' Group-length edits are ignored while a session runs or no profile is loaded.
            If _engine Is Nothing OrElse _engine.Profile Is Nothing OrElse _engine.IsRunning Then Return
            UpdateEffectiveSpeedControlState()
            ' Keep the Characters/Groups entry in step with the group length.
            If GetCurrentPromptSource() = AdvancedPromptSourceMode.Groups Then
                _suppressPromptSourceEvents = True
                CmbPromptSource.SelectedItem = If(GetSelectedCharacterCount() = 1, "Characters", AdvancedPromptSourceMode.Groups.ToString())
                _suppressPromptSourceEvents = False
            End If
            UpdateItemsPerPromptCaption()
            ApplyTextModeUI()
            UpdateTimingMetricVisibility()
        End Sub

        Private Function SelectedGroupCharset() As String
            ' The letters-only alphabet is used only for the Groups source with the setting on;
            ' every other case uses AdvancedCharset.
            If GetCurrentPromptSource() <> AdvancedPromptSourceMode.Groups OrElse _engine.Profile Is Nothing OrElse Not _engine.Profile.Settings.AdvancedLettersOnly Then
                Return AdvancedCharset
            End If
            Return "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        End Function

        ''' <summary>
        ''' Runs on Click rather than on CheckedChanged, so programmatic Checked changes elsewhere
        ''' do not save the setting.
        ''' </summary>
        Private Sub ChkLettersOnly_Click(sender As Object, e As EventArgs) Handles ChkLettersOnly.Click
            If _engine.Profile Is Nothing Then Return

            ' The toggle only applies to Groups outside a running session;
            ' otherwise restore the checkbox to the persisted setting.
            If _engine.IsRunning OrElse GetCurrentPromptSource() <> AdvancedPromptSourceMode.Groups Then
                ChkLettersOnly.Checked = _engine.Profile.Settings.AdvancedLettersOnly
                Return
            End If

            ' Capture the persistent setting directly from the checkbox and
            ' save immediately.
            _engine.Profile.Settings.AdvancedLettersOnly = ChkLettersOnly.Checked
            ClassTrainerProfileStore.Save(_engine.Profile)

            ApplyTextModeUI()
        End Sub

        Private Sub SwTextMode_CheckedChanged(sender As Object, e As EventArgs) Handles SwTextMode.CheckedChanged
            If _suppressPromptSourceEvents Then Return
            ' Disabled while running; re-suppress the echo back.
            If _engine.IsRunning Then
                _suppressPromptSourceEvents = True
                SwTextMode.Checked = _isTextMode
                _suppressPromptSourceEvents = False
                Return
            End If
            ' Route through the unified pipeline and re-sync both controls with
            ' the authoritative source.
            Dim newSource = If(SwTextMode.Checked, AdvancedPromptSourceMode.WordFile, AdvancedPromptSourceMode.Groups)
            _suppressPromptSourceEvents = True
            CmbPromptSource.SelectedItem = newSource.ToString()
            _suppressPromptSourceEvents = False
            ApplyPromptSourceSelectionFromControls()
            ApplyTextModeUI()
            PopulateTextFileList()
            RestoreSelectedTextFile()
        End Sub

        Private Sub CmbPromptSource_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbPromptSource.SelectedIndexChanged
            If _suppressPromptSourceEvents OrElse _engine Is Nothing OrElse _engine.Profile Is Nothing OrElse _engine.IsRunning Then Return
            ' "Characters" is a synthetic selection: Groups with 1-char groups.
            ' Sync the group length spinner so GroupCharSet/Pattern is consistent.
            If CStr(CmbPromptSource.SelectedItem) = "Characters" Then
                NumGroupLength.Value = 1
            ElseIf CStr(CmbPromptSource.SelectedItem) = AdvancedPromptSourceMode.Groups.ToString() AndAlso GetSelectedCharacterCount() = 1 Then
                ' Returning to Groups from Characters should default to 2-char groups.
                NumGroupLength.Value = 2
            End If
            UpdateEffectiveSpeedControlState()
            ApplyPromptSourceSelectionFromControls()
            ApplyTextModeUI()
            UpdateTimingMetricVisibility()
            PopulateTextFileList()
            RestoreSelectedTextFile()
        End Sub

        ''' <summary>
        ''' Unlike the prompt-source handler, this one does not check IsRunning; it saves the new
        ''' count straight away.
        ''' </summary>
        Private Sub CmbItemsPerPrompt_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbItemsPerPrompt.SelectedIndexChanged
            If _suppressPromptSourceEvents OrElse _engine Is Nothing OrElse _engine.Profile Is Nothing Then Return
            _engine.Profile.Settings.AdvancedItemsPerPrompt = GetSelectedItemsPerPrompt()
            ClassTrainerProfileStore.Save(_engine.Profile)
            UpdateItemsPerPromptCaption()
            ApplyTextModeUI()
            UpdateTimingMetricVisibility()
        End Sub

        Private Sub SyncPromptSourceControlsFromProfile()
            If _engine Is Nothing OrElse _engine.Profile Is Nothing Then Return
            _suppressPromptSourceEvents = True
            ' Both combos are filled only once, on the first sync.
            If CmbPromptSource.Items.Count = 0 Then
                CmbPromptSource.Items.Add(AdvancedPromptSourceMode.WordFile.ToString())
                CmbPromptSource.Items.Add("Characters")
                CmbPromptSource.Items.Add(AdvancedPromptSourceMode.Groups.ToString())
                CmbPromptSource.Items.Add(AdvancedPromptSourceMode.Callsigns.ToString())
            End If
            If CmbItemsPerPrompt.Items.Count = 0 Then
                For i = 1 To 10
                    CmbItemsPerPrompt.Items.Add(i.ToString())
                Next
            End If
            Dim source = _engine.Profile.Settings.AdvancedPromptSource
            ' A blank or unknown stored source falls back to WordFile.
            If String.IsNullOrWhiteSpace(source) OrElse Not CmbPromptSource.Items.Contains(source) Then
                source = AdvancedPromptSourceMode.WordFile.ToString()
            End If
            CmbPromptSource.SelectedItem = source
            ' Keep the Characters combo entry in sync when Groups with 1-char groups persisted.
            If source = AdvancedPromptSourceMode.Groups.ToString() AndAlso GetSelectedCharacterCount() = 1 Then
                CmbPromptSource.SelectedItem = "Characters"
            End If
            ChkLettersOnly.Checked = _engine.Profile.Settings.AdvancedLettersOnly
            Dim items = _engine.Profile.Settings.AdvancedItemsPerPrompt
            ' A stored count outside 1..10 is replaced by 1 before selection.
            If items < 1 OrElse items > 10 Then items = 1
            CmbItemsPerPrompt.SelectedItem = items.ToString()
            ' All selections above ran with events suppressed, so the selection is applied once,
            ' explicitly, below.
            _suppressPromptSourceEvents = False
            ApplyPromptSourceSelectionFromControls()
            UpdateItemsPerPromptCaption()
            UpdateTimingMetricVisibility()
        End Sub

        Private Sub UpdateTimingMetricVisibility()
            Dim source = GetCurrentPromptSource()
            Dim itemsPerPrompt = GetSelectedItemsPerPrompt()
            Dim charsPerGroup = GetSelectedCharacterCount()
            ' Inter-item gap is useless when charsPerGroup=1 and itemsPerPrompt>1
            ' because the whole prompt is already one actively-played prompt — no
            ' element-to-element silence exists within the actively-played prompt.
            ' For all other combinations that measurement is meaningful. Elements
            ' and intra-element are always valid.
            Dim hideInter = source = AdvancedPromptSourceMode.Groups AndAlso charsPerGroup = 1 AndAlso itemsPerPrompt > 1
            ' Word spacing only exists between items, so it is hidden when a
            ' single item is played per prompt.
            Dim hideWord = itemsPerPrompt = 1
            LblTimingInter.Visible = Not hideInter
            PbTimingInter.Visible = Not hideInter
            LblTimingWord.Visible = Not hideWord
            PbTimingWord.Visible = Not hideWord
            ' Collapse hidden rows vertically so visible ones pack tight.
            Dim cursorY = 18
            For Each pair In {(LblTimingElements, PbTimingElements), (LblTimingIntra, PbTimingIntra), (LblTimingInter, PbTimingInter), (LblTimingWord, PbTimingWord)}
                If pair.Item1.Visible Then
                    pair.Item1.Top = cursorY
                    pair.Item2.Top = cursorY + 18
                    cursorY += 32
                End If
            Next
            LblTimingDotWpm.Top = cursorY
            LblTimingOverall.Top = cursorY + 20
        End Sub

        Private Sub ApplyPromptSourceSelectionFromControls()
            If _engine Is Nothing OrElse _engine.Profile Is Nothing Then Return
            Dim source = GetCurrentPromptSource()
            ' WordFile is authoritative for text-file navigation.
            _isTextMode = source = AdvancedPromptSourceMode.WordFile
            _engine.Profile.Settings.AdvancedPromptSource = source.ToString()
            _engine.Profile.Settings.AdvancedItemsPerPrompt = GetSelectedItemsPerPrompt()
            _suppressPromptSourceEvents = True
            SwTextMode.Checked = _isTextMode
            _suppressPromptSourceEvents = False
            ClassTrainerProfileStore.Save(_engine.Profile)
            UpdateItemsPerPromptCaption()
        End Sub

        Private Function GetCurrentPromptSource() As AdvancedPromptSourceMode
            Dim selected = TryCast(CmbPromptSource.SelectedItem, String)
            ' Both "Groups" and "Characters" map to Groups; a null or unknown selection maps to
            ' WordFile, matching the sync fallback.
            If selected = AdvancedPromptSourceMode.Groups.ToString() OrElse selected = "Characters" Then
                Return AdvancedPromptSourceMode.Groups
            ElseIf selected = AdvancedPromptSourceMode.Callsigns.ToString() Then
                Return AdvancedPromptSourceMode.Callsigns
            Else
                Return AdvancedPromptSourceMode.WordFile
            End If
        End Function

        Private Function GetSelectedItemsPerPrompt() As Integer
            Dim count As Integer
            ' A non-numeric or empty selection gives 1, and parsed values are clamped to 1..10.
            If CmbItemsPerPrompt.SelectedItem IsNot Nothing AndAlso Integer.TryParse(CmbItemsPerPrompt.SelectedItem.ToString(), count) Then
                count = Math.Max(1, Math.Min(10, count))
            Else
                count = 1
            End If
            Return count
        End Function

        Private Sub UpdateItemsPerPromptCaption()
            Select Case GetCurrentPromptSource()
                Case AdvancedPromptSourceMode.Groups
                    ' The caption follows the source, with "Chars" rather than "Groups" when the
                    ' group length is 1.
                    LblItemsPerPromptCaption.Text = If(GetSelectedCharacterCount() = 1, "Chars per prompt", "Groups per prompt")
                Case AdvancedPromptSourceMode.Callsigns
                    LblItemsPerPromptCaption.Text = "Callsigns per prompt"
                Case Else
                    LblItemsPerPromptCaption.Text = "Words per prompt"
            End Select
        End Sub

    End Class
End Namespace
