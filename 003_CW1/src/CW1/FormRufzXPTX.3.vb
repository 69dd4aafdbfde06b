' Runs the timed callsign-copying competition: starting a run, playing a random callsign each
' round, replaying the current one, and connecting the box used for audio output. StartCompetition
' reads the settings combo boxes, resets the counters and, after a two-second pause, enables the
' competition timer and calls NextRound. NextRound and RepeatRound follow the same sequence: stop
' the input timeout, check the remaining time, set PlayingCallsign, prepare the keyboard textbox
' or the decoder form, await playback, then switch to WaitingForInput unless the run ended
' meanwhile. EnsureBoxConnectedAsync reports whether box audio can be used, reusing the decoder's
' hardware link in keyer mode or opening a serial or network connection in keyboard mode.
Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports System
Imports System.ComponentModel
Imports System.Linq
Imports System.Text
Imports System.Windows.Forms
Imports System.Media

Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Threading.Channels

Namespace CW1
Partial Public Class FormRufzXPTX
    Inherits ClassRemoteControlV2FormBase


    '------------------ NEXT CORRECT CALLSIGN ------------------
    Private Async Sub StartCompetition()
        ' In competition mode a callsign is required; without one the method returns before any
        ' state or control is changed.
        If _competitionMode AndAlso String.IsNullOrWhiteSpace(_competitionCallsign) Then
            ClassThemedMessageBox.Show(Me, "Enter a callsign in the Competition window before starting.", "Competition", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' The checkbox is read once per run; _useBoxAudio is tested again below so training mode
        ' is only enabled if box audio is still selected after the fallback call.
        _useBoxAudio = chkUseBoxAudio.Checked
        If _useBoxAudio Then
            ' Do not stop Listen audio here; EnsureBoxConnected handles routing off to the Box.
            Dim boxOk = Await EnsureBoxConnectedAsync(True)
            ' The connection attempt is silent, so a missing box does not abort the run; playback
            ' falls back to the sound card instead.
            If Not boxOk Then
                SwitchToPcAudioFallback("BrateNia Box unavailable. Switched to sound card output.")
            End If
            ' Any failure while enabling training mode is swallowed so that the competition still
            ' starts.
            Try
                If _useBoxAudio Then
                    ' Enable training mode in the decoder form's interface so correct CW plays.
                    If Not _useKeyboardInput AndAlso _decodingForm IsNot Nothing AndAlso Not _decodingForm.IsDisposed Then
                        ' Keyer mode enables training mode through the decoder form; otherwise the
                        ' direct box connection is used if it is connected.
                        Await _decodingForm.EnableTrainingModeAsync()
                    ElseIf _boxConnection IsNot Nothing AndAlso _boxConnection.IsConnected Then
                        Await _boxConnection.EnableTrainingModeAsync()
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
        ' Without a selection the run starts at 30 WPM and uses a 2000 ms input timeout.
        If ComboBoxStartWPM.SelectedItem IsNot Nothing Then
            CurrentWPM = CInt(ComboBoxStartWPM.SelectedItem)
        Else
            CurrentWPM = 30
        End If
        If CmbTimeout.SelectedItem IsNot Nothing Then
            InputTimeoutTimer.Interval = CInt(CmbTimeout.SelectedItem)
        Else
            InputTimeoutTimer.Interval = 2000
        End If
        ' The WPM step sizes keep their previous values when nothing is selected.
        If cmbWPMplus.SelectedItem IsNot Nothing Then
            CorrectCallPlusWPM = CInt(cmbWPMplus.SelectedItem)
        End If
        If cmbWPMinus.SelectedItem IsNot Nothing Then
            WrongCallMinusWPM = CInt(cmbWPMinus.SelectedItem)
        End If

        ' Reset state for the new run
        ConsecutiveSuccessCount = 0
        ConsecutiveMissCount = 0
        BestWPM = 0
        m_Results.Clear()
        HideResultsTable()
        ' The slider gives minutes; for example, 3 becomes 180 seconds.
        TimeLeftSeconds = SliderMinutes.Value * 60
        Score = 0
        ' Settings stay locked until the run ends, so they cannot change mid-run.
        GroupBoxSettings.Enabled = False

        ButtonStart.Text = "Running"
        ButtonStart.FaceColor = ButtonRunningFace
        ButtonStop.Text = "Abort"
        If Not _useKeyboardInput Then
            ' Straight key mode: bypass Farnsworth decoder and timing checks
            If _useStraightKey Then
                _decodingForm.StraightKeyMode = True
            End If
            _decodingForm.StartCompetitionTimer()
        End If
        CurrentState = GameState.WaitingForRoundStart
        ' The keep-alive runs only when audio goes through the PC rather than the box.
        If Not _useBoxAudio Then _bluetoothKeepAlive.Start(1.0F)
        UpdateStatusLabels()
        LabelMessage.Text = "Get ready..."
        Await Task.Delay(2000)
        ' If the run was stopped during the two-second wait, the state is no longer
        ' WaitingForRoundStart, and neither the timer nor the first round starts.
        If CurrentState = GameState.WaitingForRoundStart Then
            TimerCompetition.Enabled = True
            NextRound()
        End If
    End Sub
    '------------------ NEXT ROUND LOGIC ------------------
    Private Async Sub NextRound()
        ' Stopping the timeout first keeps a pending expiry from the previous round from firing
        ' while the new callsign plays.
        InputTimeoutTimer.Stop()
        If CurrentState = GameState.Finished Then Exit Sub
        If TimeLeftSeconds <= 0 Then
            EndCompetition()
            Exit Sub
        End If

        ' Reset failure counter for new callsign
        CurrentCallsignFailureCount = 0

        If MasterCallsigns IsNot Nothing AndAlso MasterCallsigns.Count > 0 Then
            ' The pick is random with replacement, so a callsign can repeat; for a list of 500
            ' entries the index is 0 to 499.
            CurrentCallsign = MasterCallsigns(Rnd.Next(MasterCallsigns.Count))
        Else
            CurrentCallsign = "TEST"
        End If
        CurrentState = GameState.PlayingCallsign
        If _useKeyboardInput Then
            LabelMessage.Text = "Type it now!"
        Else
            LabelMessage.Text = "Listen..."
        End If
        ' The buffer is cleared before playback so the previous answer does not carry into this
        ' round.
        CurrentDecodedBuffer = ""
        UpdateDecodedTextBox()

        If Not _useKeyboardInput Then
            ' Decoding is stopped during playback and resumed afterwards with its buffers flushed,
            ' so nothing captured while the callsign plays counts as the answer.
            _decodingForm.StopDecoding()
            _decodingForm.ShowMessageInDecoder("")
        Else
            ' Ensure the keyboard buffer is ready before audio starts so preview shows
            ' the round audio even while it is still playing.
            TextBoxDecoded.ReadOnly = False
            TextBoxDecoded.BackColor = InputBackActive
            TextBoxDecoded.Focus()
            TextBoxDecoded.SelectionStart = TextBoxDecoded.TextLength
            TextBoxDecoded.SelectionLength = 0
        End If
        Await PlayMorseAsync(CurrentCallsign, CurrentWPM, False)
        ' The state is rechecked after the await because the run may have finished or been reset
        ' during playback; comparing with Nothing tests for the enum's default value.
        If CurrentState <> GameState.Finished AndAlso CurrentState <> Nothing Then
            If Not _useKeyboardInput Then
                _decodingForm.FlushInputBuffers()
                _decodingForm.ClearData(False)
                _decodingForm.ResumeDecoding()
                CurrentDecodedBuffer = ""
                UpdateDecodedTextBox()
            End If
            ' The baseline is captured before the state changes to WaitingForInput, so input
            ' checks start from this point.
            CaptureWaitingForInputBaseline()
            CurrentState = GameState.WaitingForInput
            If _useKeyboardInput Then
                LabelMessage.Text = "Type it now!"
                TextBoxDecoded.Focus()
            Else
                LabelMessage.Text = "Key it now!"
            End If
            ' Only straight-key mode arms the input timeout here.
            If _useStraightKey Then RestartInputTimeout()
            ' Farnsworth mode uses the CW ID timer for input monitoring - no additional timer needed
        End If
    End Sub
    '------------------ REPEAT LAST CALLSIGN ------------------
    Private Async Sub RepeatRound()
        ' Unlike NextRound, the callsign and its failure count are kept, and there is no Finished
        ' check before the time check.
        InputTimeoutTimer.Stop()
        If TimeLeftSeconds <= 0 Then
            EndCompetition()
            Exit Sub
        End If
        CurrentState = GameState.PlayingCallsign
        If _useKeyboardInput Then
            LabelMessage.Text = "Type it now!"
        Else
            LabelMessage.Text = "Listen Again..."
        End If
        CurrentDecodedBuffer = ""
        UpdateDecodedTextBox()

        If Not _useKeyboardInput Then
            _decodingForm.StopDecoding()
            _decodingForm.ShowMessageInDecoder("")
        Else
            ' Keep keyboard entry enabled while repeating the round audio,
            ' so the partial input remains visible as the player types.
            TextBoxDecoded.ReadOnly = False
            TextBoxDecoded.BackColor = InputBackActive
            TextBoxDecoded.Focus()
            TextBoxDecoded.SelectionStart = TextBoxDecoded.TextLength
            TextBoxDecoded.SelectionLength = 0
        End If
        Await PlayMorseAsync(CurrentCallsign, CurrentWPM, False)
        If CurrentState <> GameState.Finished AndAlso CurrentState <> Nothing Then
            If Not _useKeyboardInput Then
                _decodingForm.FlushInputBuffers()
                _decodingForm.ClearData(False)
                _decodingForm.ResumeDecoding()
                CurrentDecodedBuffer = ""
                UpdateDecodedTextBox()
            End If

            CaptureWaitingForInputBaseline()
            CurrentState = GameState.WaitingForInput
            If _useKeyboardInput Then
                LabelMessage.Text = "Type it now!"
                TextBoxDecoded.Focus()
            Else
                LabelMessage.Text = "Key it now!"
            End If
            If _useStraightKey Then RestartInputTimeout()
            ' Farnsworth mode uses the CW ID timer for input monitoring - no additional timer needed
        End If
    End Sub
    '------------------ KEYER CONNECTION HELPERS (Box serial + decoder network) ------------------
    Private Async Function EnsureBoxConnectedAsync(Optional silent As Boolean = False) As Task(Of Boolean)
        ' In keyer mode the decoder form's hardware connection decides the result; no new
        ' connection is opened.
        If Not _useKeyboardInput Then
            ' Keyer mode: delegate to decoding form's keyer connection
            If _decodingForm IsNot Nothing AndAlso Not _decodingForm.IsDisposed AndAlso _decodingForm.IsHardwareConnected Then
                Return True
            End If
            If Not silent Then
                ClassThemedMessageBox.Show(Me, "Decoder has no active hardware connection. Cannot use Box Audio.", "Box Audio", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Return False
        End If
        ' Keyboard mode: use the Bluetooth keyer connection
        If _boxConnection IsNot Nothing AndAlso _boxConnection.IsConnected Then
            Return True
        End If
        ' These defaults stay in place if reading the settings throws, and the empty strings then
        ' fail the check below.
        Dim useNetwork As Boolean = False
        Dim seriaccess As String = ""
        Dim ipadr As String = ""
        Try
            useNetwork = ClassGeneralSettingsStore.HardwareConnectThroughNetwork
            If useNetwork Then
                ipadr = ClassGeneralSettingsStore.HardwareIPAddress
            Else
                seriaccess = If(ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort, "").ToString
            End If
        Catch
        End Try
        ' For example, network selected with a blank IP address, or serial selected with no COM
        ' port, returns False without trying to connect.
        If (useNetwork AndAlso String.IsNullOrWhiteSpace(ipadr)) OrElse (Not useNetwork AndAlso String.IsNullOrWhiteSpace(seriaccess)) Then
            If Not silent Then
                ClassThemedMessageBox.Show(Me, "Box connection not configured. Please configure COM port or IP in Settings first.", "Box Audio", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Return False
        End If
        ' A stale connection that is no longer connected is disposed before a fresh one replaces
        ' it.
        If _boxConnection IsNot Nothing Then
            _boxConnection.Dispose()
            _boxConnection = Nothing
        End If
        _boxConnection = New ClassTrainerBoxConnection()
        Try
            If useNetwork Then
                Await _boxConnection.ConnectNetworkAsync(ipadr)
            Else
                _boxConnection.ConnectSerial(seriaccess)
            End If
            ' The half-second wait lets the link settle before IsConnected is checked; the serial
            ' connect is not awaited.
            Await Task.Delay(500)
            If _boxConnection IsNot Nothing AndAlso _boxConnection.IsConnected Then Return True
        Catch ex As Exception
        End Try
        ' Reached when connecting throws or the connection is still down after the wait.
        If Not silent Then
            ClassThemedMessageBox.Show(Me, "Could not connect to the BrateNia Box. Check hardware settings.", "Box Audio", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        Return False
    End Function

End Class
End Namespace
