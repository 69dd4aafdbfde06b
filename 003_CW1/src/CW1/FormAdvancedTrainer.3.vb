Imports System.Collections.Concurrent

Namespace CW1
Partial Public Class FormAdvancedTrainer
    Inherits ClassRemoteControlV2FormBase

#Region "Session control"

    ''' <summary>
    ''' Starts session or stops session
    ''' </summary>
    ''' <param name="sender">needed for button handler</param>
    ''' <param name="e">needed for button handler</param>
    Private Async Sub BtnStartStop_Click(sender As Object, e As EventArgs) Handles BtnStartStop.Click

        If _engine.IsRunning Then

            'So = stop session button

            _reviewStoppedSession = True
            ' Both flags are set before StopSession so they are already in place for anything the
            ' stop triggers.
            _manualStopRequested = True

            ' Stop engine 
            _engine.StopSession()

            'Change button state(session starts now)
            BtnStartStop.Text = "Start Session"

            SetTrainingControlsEnabled(False)

            ' Revert landing controls
            LblLandingInfo.Visible = Not _isTextMode
            ' Text mode shows the file list; audio modes show the landing info and audio controls.
            LstTextFiles.Visible = _isTextMode
            BtnOpenTextsDir.Visible = _isTextMode
            FlpAudioControls.Visible = Not _isTextMode

            PnlSessionComplete.Visible = False

        Else

            'Else = starts session

            ' ─ validate that we have something to practise ─────────
            ' Text mode requires a selected file; easy mode requires a known
            ' session class; call signs never starts without a prompt pool.

            If Not ValidateAndPreparePromptSource() Then Exit Sub

            ' Box is the default normal-audio path when available. If it cannot be
            ' connected, fall back to the PC sound card for this session instead of
            ' blocking training. Manual user-selected PC remains unaffected.
            If _engine.Profile.Settings.AudioSource = "Box" Then
                ' A missing configuration or failed connect returns False here; the session then
                ' continues on the sound card instead of stopping.
                If Not Await EnsureBoxConnectedAsync() Then
                    SwitchToPcAudioFallback("OpenShack Box unavailable. Switched to sound card output.")
                End If

                ' Errors while enabling training mode are ignored so the session still starts.
                Try
                    ' AudioSource is read again instead of reusing the earlier check, so if the
                    ' fallback above moved this session off the box, training mode is not
                    ' requested.
                    If _engine.Profile.Settings.AudioSource = "Box" AndAlso
                            _boxConnection IsNot Nothing AndAlso
                            _boxConnection.IsConnected Then
                        Await _boxConnection.EnableTrainingModeAsync()
                    End If
                Catch ex As Exception
                    ' Training mode is optional per firmware; old boxes without
                    ' QSK SHXP support just won't cancel the listen-window guard.
                End Try
            End If

            ' ─ configure and start engine ─────────────────────────
            _isDrillSession = False
            ' Drill state is cleared so a normal session never reuses characters from a previous
            ' drill.
            _drillChars = Nothing
            _engine.DrillCharacters = Nothing
            ResetSessionDisplays()

            ' Hide text file list/load button once session starts (show again on Stop)
            LstTextFiles.Visible = False
            BtnOpenTextsDir.Visible = False
            LblLandingInfo.Visible = False
            FlpAudioControls.Visible = True

            ' Tell the engine which file to use BEFORE starting, otherwise
            ' LoadSessionItems caches an empty selection for text mode sessions
            _engine.TextFileName = If(_isTextMode AndAlso LstTextFiles.SelectedItem IsNot Nothing,
                                           LstTextFiles.SelectedItem.ToString(), "")
            _engine.StartSession()


            ' The manual-stop flag is cleared only after the engine has started.
            _manualStopRequested = False

            'Change button state (session stops now)
            BtnStartStop.Text = "Stop Session"
            SetTrainingControlsEnabled(True)
            ' Hide session complete panel in case a previous session just finished
            PnlSessionComplete.Visible = False

            ' ─ play the first item ────────────────────────────────
            AdvanceToNextPrompt()
            ' A playback error is shown in the feedback line; the session stays running.
            Try
                Await PlayCurrentItemAsync(False)
            Catch ex As Exception
                LblFeedback.Text = $"Audio error: {ex.Message}"
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Handler for repeat button:
    ''' Just repeats current prompt
    ''' </summary>
    ''' <param name="sender">needed for button handler</param>
    ''' <param name="e">needed for button handler</param>
    Private Async Sub BtnRepeat_Click(sender As Object, e As EventArgs) Handles BtnRepeat.Click
        ' Refocus TxtInput so the Enter handler for repeat fires correctly
        ' (focus may have drifted to a numeric field or other control after
        ' the previous answer was submitted and the control got restored).
        TxtInput.Focus()
        Try

            ' Repeat only replays the current prompt.
            Await PlayCurrentItemAsync(True)

        Catch ex As Exception

            LblFeedback.Text = $"Audio error: {ex.Message}"

        End Try

    End Sub


    ''' <summary>
    ''' Connects or disconnects hardware
    ''' </summary>
    ''' <param name="sender">needed for button handler</param>
    ''' <param name="e">needed for button handler</param>
    Private Async Sub BtnConnect_Click(sender As Object, e As EventArgs) Handles BtnConnect.Click
        If _boxConnection IsNot Nothing AndAlso _boxConnection.IsConnected Then
            ' Avoid closing the UI thread while the keyer connection is still
            ' streaming or dispatching final box events.
            Dim connection = _boxConnection
            Try
                ' Disconnect errors are swallowed so detaching, disposing and clearing the field
                ' always run.
                Await connection.DisconnectExplicitAsync()
            Catch ex As Exception
            End Try
            DetachAlphabetBox()
            connection.Dispose()
            _boxConnection = Nothing

            ' Update UI
            BtnConnect.Text = "Connect"
            LblConnectionStatus.Text = "not connected"
        Else
            ' Connect - use the standard connection method
            Await EnsureBoxConnectedAsync()
        End If
    End Sub


    Private Async Function EnsureBoxConnectedAsync() As Task(Of Boolean)

        If _boxConnection IsNot Nothing AndAlso _boxConnection.IsConnected Then Return True

        ' Read the settings that apply to the box
        Dim UseNetwork As Boolean = False
        Dim ComPort As String = ""
        Dim IPAddress As String = ""
        ' A settings read error leaves the address or port empty, which the check below reports as
        ' "not configured".
        Try
            UseNetwork = ClassGeneralSettingsStore.HardwareConnectThroughNetwork
            If UseNetwork Then
                IPAddress = ClassGeneralSettingsStore.HardwareIPAddress
            Else
                ComPort = If(ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort, "").ToString()
            End If
        Catch
        End Try

        ' Only the setting for the chosen transport is required: an IP address for network, a COM
        ' port for serial.
        If (UseNetwork AndAlso String.IsNullOrWhiteSpace(IPAddress)) OrElse
       (Not UseNetwork AndAlso String.IsNullOrWhiteSpace(ComPort)) Then
            LblConnectionStatus.Text = "not configured"
            BtnConnect.Text = "ERROR"
            Return False
        End If

        ' Fresh connection object if there isn't one (or a previous one is dead)
        If _boxConnection IsNot Nothing Then
            ' A connection still present here is not connected, because a live one returned above;
            ' it is replaced rather than reused.
            _boxConnection.Dispose()
            _boxConnection = Nothing
        End If
        _boxConnection = New ClassTrainerBoxConnection()
        ' Handlers are attached before connecting so status and Ready events raised during the
        ' connect are not missed.
        AddHandler _boxConnection.ConnectionStatusChanged, AddressOf Box_ConnectionStatusChanged
        AddHandler _boxConnection.TxEdgeReceived, AddressOf Box_TxEdgeReceived
        AddHandler _boxConnection.DiagnosticReceived, AddressOf Box_DiagnosticReceived
        AddHandler _boxConnection.KeyerStatusReported, AddressOf Box_KeyerStatusReported

        Try
            If UseNetwork Then
                ' NETWORK mode (TCP) — no COM port involved at all
                Await _boxConnection.ConnectNetworkAsync(IPAddress)
            Else
                ' SERIAL mode (COM5 etc.)
                _boxConnection.ConnectSerial(ComPort)
            End If

            ' Give the reader a brief moment to start and the Ready signal to come in
            Await Task.Delay(500)

            ' The null check matters because the Connect button can dispose and clear
            ' _boxConnection while this method is awaiting.
            If _boxConnection IsNot Nothing AndAlso _boxConnection.IsConnected Then
                Return True
            End If

        Catch ex As Exception
            LblConnectionStatus.Text = ex.Message
        End Try

        ' Connection attempt failed
        BtnConnect.Text = "ERROR"
        ' A failed connection object stays in _boxConnection; the next call disposes and replaces
        ' it.
        Return False
    End Function

#End Region

#Region "Answer window"

    Private Async Sub Engine_EvaluationComplete(sender As Object, evaluation As TrainerEvaluation)
        ' The keyer is finished with this item. Re-enable the main TxtInput
        ' so the next prompt can be answered (or Repeat/Enter-for-Repeat fires).
        If InvokeRequired Then
            ' Evaluation can arrive off the UI thread; the handler re-queues itself on the UI
            ' thread and returns, because every step below touches controls.
            BeginInvoke(CType(Sub() Engine_EvaluationComplete(sender, evaluation), System.Action))
            Exit Sub
        End If
        _waitingForInput = False

        ' Evaluation complete — show result feedback.
        ' Score banner, code group, diff panel and feedback — all in one place.
        Dim revealed = evaluation.WasRevealed

        ' Hide relic "press Enter to continue" line
        LblKeyingStatus.Text = ""

        _sessionTotal += 1
        ' Revealed answers count toward the total but never toward correct ones.
        If evaluation.IsCorrect AndAlso Not revealed Then _sessionCorrect += 1

        ' In read mode the input box shows what the keying decoded.
        If _isReadMode Then TxtInput.Text = _engine.KeyingDecodedText

        ' Hide the prompt during feedback; correct/wrong state is conveyed by
        ' the diff rail below and the feedback line.
        LblPrompt.Visible = False

        ' Show the per-column diff in the floating PnlCopyDiff — anchored
        ' to the right of TxtInput so the answer box stays put. The same
        ' cells the panel would normally render live with the growing
        ' answer move into the history rail below as a completed row.
        FitCopyDiff()
        PnlCopyDiff.SetDiff(evaluation.DiffColumns, revealed, Nothing)
        PnlCopyDiff.Location = New Point(TxtInput.Right + 24, CopyDiffTop())
        PnlCopyDiff.Visible = True

        If revealed Then
            LblFeedback.Text = "👁 revealed — not scored"
            LblFeedback.ForeColor = ClassRemoteControlV2Theme.LedAmberOn
        ElseIf evaluation.IsCorrect Then
            LblFeedback.Text = $"✅ correct · streak {_engine.SessionAggregate.CurrentStreak}"
            LblFeedback.ForeColor = ClassRemoteControlV2Theme.LedGreenOn
        Else
            Dim errs = ClassTrainerCopyDiff.ErrorCount(evaluation.DiffColumns)
            Dim total = ClassTrainerCopyDiff.TargetLength(evaluation.DiffColumns)
            ' A single-character target shows a plain "wrong"; longer ones show a count, for
            ' example "2 of 5 wrong".
            LblFeedback.Text = If(total > 1,
                $"❌ {errs} of {total} wrong",
                "❌ wrong")
            LblFeedback.ForeColor = ClassRemoteControlV2Theme.LedRedOn
        End If

        PnlHistoryRail.AddEntry(evaluation.DiffColumns, revealed, Nothing)


        ' Keeping accurate timing history
        UpdateKeyingTimingPanel()

        UpdateSessionStats()

        UpdateProgressDisplay()

        ' give feedback time (with optional delay)
        Dim delay = _engine.Profile.Settings.FeedbackDelayMs
        ' For incorrect answers with keying audio, extend the delay to allow
        ' a correct replay to finish playing before advancing
        If Not evaluation.IsCorrect Then
            ' Only wrong answers given by keying get the longer pause, so a 1000 ms feedback delay
            ' becomes 1500 ms; typed answers and correct answers keep the configured delay.
            delay = If(String.Equals(evaluation.InputMethod, "Keying", StringComparison.OrdinalIgnoreCase),
            CInt(delay * 1.5),
            delay)
        End If

        Try
            ' The session can be stopped, restarted or skipped on while this delay runs, so
            ' IsRunning and the prompt are checked before advancing.
            Dim prompt = _engine.CurrentPrompt
            Await Task.Delay(delay)

            ' Advance to next prompt and play
            ' If IsRunning is false the session was just stopped (by us or by an
            ' auto-stop driven by a session limit) -- do not start a new prompt or
            ' summary-and-advance chain.
            If Not _engine.IsRunning OrElse _engine.CurrentPrompt IsNot prompt Then Exit Sub

            AdvanceToNextPrompt()

            ' Auto-stop can fire inside AdvanceToNextPrompt when a limit has just been
            ' crossed; check again before kicking off the next playback.
            If Not _engine.IsRunning Then Exit Sub

            Await PlayCurrentItemAsync(False)
        Catch ex As Exception
            LblFeedback.Text = $"Audio error: {ex.Message}"
        End Try

    End Sub

#End Region

End Class


End Namespace
