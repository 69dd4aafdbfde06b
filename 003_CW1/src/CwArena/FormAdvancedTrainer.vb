' Restarts training sessions from the session-complete panel and plays prompts and replays. The
' Drill and Continue handlers follow the same order: hide the panel, set the drill state shared
' with the engine, reset the displays, start the engine session, advance to a prompt, then await
' PlayCurrentItemAsync. That method either shows the prompt for keying in read mode, or plays it
' through the box or the PC player. Replay plays already-sent text only while no session is
' running.
Imports System.Media
Imports System.Text.Json
Imports CW1.RadioOps

Namespace CW1
Partial Public Class FormAdvancedTrainer
    Inherits ClassRemoteControlV2FormBase

#Region "Enums"

    Private Enum AdvancedPromptSourceMode
        WordFile = 0
        Groups = 1
        Callsigns = 2
    End Enum

#End Region

#Region "XY pad"

#Region "Training Page Events"

    Private Async Sub BtnDrill_Click(sender As System.Object, e As System.EventArgs) Handles BtnDrill.Click
        Dim weakChars = PnlSessionReport.WeakCharacters
        ' A drill needs weak characters from the report; with none, the click does nothing and the
        ' panel stays visible.
        If weakChars.Count = 0 Then Return

        PnlSessionComplete.Visible = False

        _isDrillSession = True
        _drillChars = weakChars
        ' The prompt builder is reset before the engine receives the weak characters, so earlier
        ' drill state is dropped.
        _drillPromptBuilder.Reset()
        _engine.DrillCharacters = weakChars

        ResetSessionDisplays()

        LstTextFiles.Visible = False
        BtnOpenTextsDir.Visible = False
        LblLandingInfo.Visible = False
        FlpAudioControls.Visible = True

        ' An empty file name is set because a drill does not read prompts from a text file.
        _engine.TextFileName = ""
        _engine.StartSession()
        _manualStopRequested = False
        BtnStartStop.Text = "Stop Session"
        SetTrainingControlsEnabled(True)

        ' A prompt must be advanced before playing, because PlayCurrentItemAsync returns at once
        ' when CurrentPrompt is Nothing.
        AdvanceToNextPrompt()

        Try
            Await PlayCurrentItemAsync()
        Catch ex As Exception
            LblFeedback.Text = $"Audio error: {ex.Message}"
        End Try
    End Sub

    Private Async Sub PnlSessionReport_ReplayRequested(sentText As String) Handles PnlSessionReport.ReplayRequested
        ' Replay is refused while a session runs, so it cannot overlap prompt audio.
        If _engine.IsRunning Then Return
        If String.IsNullOrWhiteSpace(sentText) Then Return

        PnlSessionReport.ReplayEnabled = False

        Try
            If _engine.Profile.Settings.AudioSource = "Box" AndAlso
               _boxConnection IsNot Nothing AndAlso
               _boxConnection.IsConnected Then

                Await _boxConnection.AnnounceAsync(
                    sentText,
                    _engine.Profile.Settings.WpmChar,
                    _engine.Profile.Settings.WpmEffective,
                    _engine.Profile.Settings.ToneHz)

                ' Waits the estimated playback time so the replay button stays disabled while the
                ' box sounds the text.
                Await Task.Delay(EstimatePlaybackMs(sentText))

            Else
                Await _engine.MorsePlayer.PlayTextAsync(
                    sentText,
                    _engine.Profile.Settings.WpmChar,
                    _engine.Profile.Settings.WpmEffective,
                    True)
            End If
        Catch ex As Exception
        Finally
            ' Runs even when playback throws, so the button is never left disabled.
            PnlSessionReport.ReplayEnabled = True
        End Try
    End Sub

    Private Async Sub BtnSessionContinue_Click(sender As Object, e As EventArgs) Handles BtnSessionContinue.Click
        PnlSessionComplete.Visible = False

        _isDrillSession = False
        _drillChars = Nothing
        _engine.DrillCharacters = Nothing

        ResetSessionDisplays()

        ' In text mode the word list is reshuffled and restarted; the file name is passed only
        ' when text mode has a selected file.
        If _isTextMode Then
            ShuffleWordList()
            _wordIndex = 0
        End If

        _engine.TextFileName =
            If(_isTextMode AndAlso LstTextFiles.SelectedItem IsNot Nothing,
               LstTextFiles.SelectedItem.ToString(),
               "")

        _engine.StartSession()
        BtnStartStop.Text = "Stop Session"
        SetTrainingControlsEnabled(True)
        AdvanceToNextPrompt()

        Try
            Await PlayCurrentItemAsync()
        Catch ex As Exception
            LblFeedback.Text = $"Audio error: {ex.Message}"
        End Try
    End Sub

#End Region


#Region "Audio"
    ''' <summary>
    ''' Plays the current prompt via the box when audio source is "Box", otherwise
    ''' falls back to PC audio. Handles all boilerplate: box connection check,
    ''' AudioStarted/AudioEnded events, and pre-prompt timing gap.
    ''' </summary>
    Private Async Function PlayCurrentItemAsync(Optional prepareBluetooth As Boolean = False) As Task

        If _engine.CurrentPrompt Is Nothing Then Return

        ' Read mode plays no audio: the prompt is shown and the timer starts immediately, then the
        ' method returns.
        If _isReadMode Then
            'Show prompt text for reference but hide it from the input display
            'The user watches TxtInput as the engine decodes their keying live.
            LblPrompt.Text = _engine.CurrentPrompt.Text
            LblPrompt.BringToFront()
            LblInputInstruction.Text = "Keying — decoded so far:"
            TxtInput.ReadOnly = True
            TxtInput.Text = ""
            'Start the clock now: this is the moment the user's prompt begins.
            _engine.MarkPromptStartNow()
            Return
        End If

        If _engine.Profile.Settings.AudioSource = "Box" AndAlso
           (_boxConnection Is Nothing OrElse Not _boxConnection.IsConnected) Then

            Dim connected = Await EnsureBoxConnectedAsync()

            If Not connected Then
                SwitchToPcAudioFallback("BrateNia Box disconnected. Continuing with sound card output.")
            End If
        End If

        ' Checked again after the reconnect attempt, so a successful reconnect uses the box and
        ' any other outcome takes the PC path.
        If _engine.Profile.Settings.AudioSource = "Box" AndAlso
           _boxConnection IsNot Nothing AndAlso _boxConnection.IsConnected Then

            RaiseEvent_AudioStarted()

            Await _boxConnection.AnnounceAsync(
                _engine.CurrentPrompt.Text,
                _engine.Profile.Settings.WpmChar,
                _engine.Profile.Settings.WpmEffective,
                _engine.Profile.Settings.ToneHz)

            Dim charCount = _engine.CurrentPrompt.MorsePattern.Length
            ' 1200 / WpmChar is the dot length in ms; at 20 WPM with a 10-character pattern this
            ' gives 60 × 10 × 1.5 = 900 ms, never less than 500.
            Dim estimatedMs = CInt((1200.0 / _engine.Profile.Settings.WpmChar) * charCount * 1.5)

            Await Task.Delay(Math.Max(500, estimatedMs))

            ' The prompt clock starts only after the estimated audio end, so the user's response
            ' time excludes playback.
            _engine.MarkPromptStartNow()

            RaiseEvent_AudioEnded()

        Else
            Await _engine.PlayCurrentPromptAsync(prepareBluetooth)
        End If

    End Function

#End Region

#End Region


End Class
End Namespace
