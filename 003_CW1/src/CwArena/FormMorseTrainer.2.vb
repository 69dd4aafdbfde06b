' Handles part of the Morse trainer form's user actions: replaying an item, picking a lesson
' level, connecting the external keyer box, and turning typed keys into answers. Starting a
' practice session stops any running session and applies the chosen level as an override. It then
' prepares box audio, falling back to the sound card if the box is unavailable, and starts the
' engine and plays the first item. EnsureBoxConnectedAsync is shared by the connect button and
' session start; it reuses a live connection or builds a new one from the general settings. Key
' presses are filtered so only known characters enter the answer, which is submitted on Enter or
' once its length reaches the prompt's.
Namespace CW1
Partial Public Class FormMorseTrainer
    Inherits ClassRemoteControlV2FormBase

    Private Async Sub BtnRepeat_Click(sender As Object, e As EventArgs) Handles BtnRepeat.Click
        Await PlayCurrentItemAsync(True)
    End Sub

    Private Async Sub BtnLessons_Click(sender As Object, e As EventArgs) Handles BtnLessons.Click
        Dim selectedLevel As Integer?

        ' When the lessons dialog returns True, the lesson, progress and WPM displays are
        ' refreshed from the profile; separately, any level it puts in selectedLevel starts a
        ' practice session.
        If FormMorseTrainerLessons.ShowLessons(_engine.Profile, Me, selectedLevel) Then
            UpdateLessonDisplay()
            UpdateProgressDisplay()
            SyncWpmControlsFromProfile()
        End If

        If selectedLevel.HasValue Then
            Await StartPracticeSessionAsync(selectedLevel.Value)
        End If
    End Sub

    Private Async Function StartPracticeSessionAsync(level As Integer) As Task
        If _engine.IsRunning Then
            ' The stop-requested flag is raised before stopping the old session and is cleared
            ' only after the new session has started.
            _manualStopRequested = True
            _engine.StopSession()
        End If

        PnlSessionComplete.Visible = False
        BtnNextLesson.Visible = False
        LblLandingInfo.Visible = False

        _engine.Profile.PracticeLevelOverride = level
        UpdateLessonDisplay()
        UpdateProgressDisplay()

        ' If the box cannot be connected, the source is switched to the sound card, so AudioSource
        ' is read again before enabling training mode; errors from enabling it are ignored.
        If _engine.Profile.Settings.AudioSource = "Box" Then
            Dim boxReady = Await EnsureBoxConnectedAsync()
            If Not boxReady Then SwitchToPcAudioFallback("OpenShack Box unavailable. Switched to sound card output.")

            Try
                If _engine.Profile.Settings.AudioSource = "Box" AndAlso _boxConnection IsNot Nothing AndAlso _boxConnection.IsConnected Then
                    Await _boxConnection.EnableTrainingModeAsync()
                End If
            Catch
            End Try
        End If

        ' Clearing the drill characters and drill flag makes this a regular level session rather
        ' than a drill.
        _engine.DrillCharacters = Nothing
        _isDrillSession = False
        ResetSessionDisplays()
        _engine.StartSession()
        _manualStopRequested = False
        BtnStartStop.Text = "Stop Session"
        SetTrainingControlsEnabled(True)
        Await PlayCurrentItemAsync(False)
    End Function

    Private Async Sub BtnConnect_Click(sender As Object, e As EventArgs) Handles BtnConnect.Click
        ' On a live connection the button disconnects instead: the old reference is kept so it can
        ' be detached and disposed after the awaited disconnect, whose errors are ignored.
        If _boxConnection IsNot Nothing AndAlso _boxConnection.IsConnected Then
            Dim oldConn = _boxConnection
            Try
                Await oldConn.DisconnectExplicitAsync()
            Catch
            End Try
            DetachAlphabetBox()
            oldConn.Dispose()
            _boxConnection = Nothing
            BtnConnect.Text = "Connect"
            LblConnectionStatus.Text = "not connected"
            Return
        End If

        Dim ok As Boolean = Await EnsureBoxConnectedAsync()
    End Sub

    Private Async Function EnsureBoxConnectedAsync() As Task(Of Boolean)

        ' A live connection is reused as is; otherwise the settings choose network or serial, and
        ' a settings read error leaves both targets empty, which ends as "not configured".
        If _boxConnection IsNot Nothing AndAlso _boxConnection.IsConnected Then
            Return True
        End If

        Dim useNetwork As Boolean = False
        Dim comPort As String = ""
        Dim ipAddress As String = ""

        Try
            useNetwork = ClassGeneralSettingsStore.HardwareConnectThroughNetwork
            If useNetwork Then
                ipAddress = ClassGeneralSettingsStore.HardwareIPAddress
            Else
                ' A null port setting becomes an empty string.
                comPort = If(ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort, "").ToString()
            End If
        Catch
        End Try

        If (useNetwork AndAlso String.IsNullOrWhiteSpace(ipAddress)) OrElse
   (Not useNetwork AndAlso String.IsNullOrWhiteSpace(comPort)) Then
            LblConnectionStatus.Text = "not configured"
            BtnConnect.Text = "ERROR"
            Return False
        End If

        ' A stale, unconnected instance is disposed before a fresh one is created and its four
        ' events are wired.
        If _boxConnection IsNot Nothing Then
            _boxConnection.Dispose()
            _boxConnection = Nothing
        End If
        _boxConnection = New ClassTrainerBoxConnection()

        AddHandler _boxConnection.ConnectionStatusChanged, AddressOf Box_ConnectionStatusChanged
        AddHandler _boxConnection.TxEdgeReceived, AddressOf Box_TxEdgeReceived
        AddHandler _boxConnection.DiagnosticReceived, AddressOf Box_DiagnosticReceived
        AddHandler _boxConnection.KeyerStatusReported, AddressOf Box_KeyerStatusReported

        Try
            If useNetwork Then
                Await _boxConnection.ConnectNetworkAsync(ipAddress)
            Else
                _boxConnection.ConnectSerial(comPort)
            End If
            ' Success is reported only if the connection is still up half a second after
            ' connecting; an exception's message goes to the status label and the button shows
            ' ERROR.
            Await Task.Delay(500)
            If _boxConnection IsNot Nothing AndAlso _boxConnection.IsConnected Then
                Return True
            End If
        Catch ex As Exception
            LblConnectionStatus.Text = ex.Message
        End Try
        BtnConnect.Text = "ERROR"
        Return False

    End Function

    Private Async Sub TxtInput_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TxtInput.KeyPress
        ' While no answer is expected or no session runs, every key is swallowed.
        If Not _waitingForInput OrElse Not _engine.IsRunning Then
            e.Handled = True
            Return
        End If

        ' Backspace is left unhandled so the text box deletes normally.
        If e.KeyChar = ChrW(Keys.Back) Then
            Return
        End If

        If e.KeyChar = ChrW(Keys.Enter) Then
            e.Handled = True  ' Prevent the Enter keypress from being added to the text
            If TxtInput.TextLength > 0 Then
                SubmitTypedAnswer(TxtInput.Text)
            End If
            Return
        End If

        Dim c As Char = Char.ToUpper(e.KeyChar)

        ' Outside read mode, Space replays the current item
        If c = " "c Then
            e.Handled = True
            If Not _isReadMode AndAlso BtnRepeat.Enabled Then
                Await PlayCurrentItemAsync(False)
            End If
            Return
        End If

        ' Block unknown characters
        If Not ClassTrainerTxDecoder.IsKnownCharacter(c) Then
            e.Handled = True
            Return
        End If

        ' The text that would result is built by replacing the selection with the uppercased key.
        ' Example: prompt "ABC", text "AB", caret at end gives "ABC", length 3, so it is submitted
        ' rather than typed; with no prompt, any known character submits.
        Dim newText As String = TxtInput.Text.Remove(TxtInput.SelectionStart, TxtInput.SelectionLength)
        newText = newText.Insert(TxtInput.SelectionStart, c.ToString())

        Dim currentPrompt = _engine.CurrentPrompt
        If currentPrompt Is Nothing OrElse newText.Length >= currentPrompt.Text.Length Then
            e.Handled = True
            SubmitTypedAnswer(newText)
        End If
    End Sub

End Class
End Namespace
