' Runs one callsign-copying session: the form sends a callsign, and the user keys or types it
' back. On load, the form sets up either the keyer path (a FormDecoding window whose timing buffer
' is decoded) or keyboard entry, checks for the Box and falls back to PC sound if none answers,
' loads the callsign list, fills the setting combos and restores saved values. During a round,
' StraightKeyCheckInput decodes only the timing entries recorded since
' `_waitingForInputTimingBaselineCount`. It compares them with `CurrentCallsign` and passes the
' outcome to ProcessCorrectInput or HandleWrongInput, with `_lastUserInput` set beforehand. The
' combo handlers play a TEST sample only once `_viewLoaded` is set at the end of loading.
Namespace CW1
Partial Public Class FormRufzXPTX
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>
    ''' The interval comes from the saved timeout, or 1000 ms when none is saved;
    ''' StraightKeyCheckInput stops this timer before it decodes anything.
    ''' </summary>
    Private WithEvents InputTimeoutTimer As System.Windows.Forms.Timer

    Private CurrentState As GameState
    Private CurrentCallsign As String
    ''' <summary>
    ''' Set to the compacted decoded text, or to "(no input)" when nothing was keyed, before the
    ''' correct or wrong handler runs.
    ''' </summary>
    Private _lastUserInput As String ' For silent scoring
    ''' <summary>
    ''' Started at level 1.0 by SwitchToPcAudioFallback, but only while a game is between Setup and
    ''' Finished.
    ''' </summary>
    Private ReadOnly _bluetoothKeepAlive As ClassBluetoothCwKeepAlive
    Private _useBoxAudio As Boolean ' True = Box hardware audio (default); False = PC sound fallback
    Private CurrentDecodedBuffer As String
    ''' <summary>
    ''' Number of timing entries already in the decoding form's buffer when the round started.
    ''' Entries at or after this index belong to the current round: with a baseline of 40 and a
    ''' snapshot of 55, entries 40 to 54 are decoded.
    ''' </summary>
    Private _waitingForInputTimingBaselineCount As Integer

    ''' <summary>
    ''' Plain per-round record holding the sent and entered text, speed, points, correctness, a time
    ''' offset and a status string.
    ''' </summary>
    Private Class RufzRoundResult
        Public Index As Integer
        Public TimeOffset As String
        Public SentCall As String
        Public UserInput As String
        Public Wpm As Integer
        Public Points As Integer
        Public Correct As Boolean
        Public Status As String
    End Class

    ''' <summary>
    ''' The steps run in a set order: the UI mode first, then the awaited Box probe, the callsign
    ''' list, the combo fills and the saved values. `_viewLoaded` is set last, so the
    ''' SelectedIndexChanged handlers fired while the combos are filled do not play TEST.
    ''' </summary>
    Private Async Sub FormRufzXPTX_Load(sender As Object, e As EventArgs)
        ' Skips all device, file and settings work when the form is only being shown in the
        ' designer.
        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub

        ' Restore Window State
        ClassWindowStateManager.RestoreWindowState(Me)

        If Not _useKeyboardInput Then
            ' Keyer UI: reuse existing FormDecoding instance if present
            If _decodingForm Is Nothing OrElse _decodingForm.IsDisposed Then
                _decodingForm = New FormDecoding()
                _decodingForm.Show()
                _decodingForm.Location = New Point(Me.Location.X, Me.Location.Y + Me.Height)
            Else
                _decodingForm.Show()
            End If
            TextBoxDecoded.TabStop = False
            ' The decoder stays running but minimized; in this mode the text box only displays
            ' decoded output and cannot be typed in.
            _decodingForm.WindowState = FormWindowState.Minimized
            TextBoxDecoded.ReadOnly = True
            TextBoxDecoded.BackColor = InputBackLocked
            LabelInstructions.Text = "Adjust decoder. To start, send 'VVV='. Send ? to repeat. Key back what you've heard."

            chkUseBoxAudio.Checked = True
            BtnMetrics.Visible = True
            BtnTimeline.Visible = True

        Else
            ' Keyboard input mode (no decoder, no straight key — all inputs come from TextBoxDecoded)
            TextBoxDecoded.ReadOnly = False
            TextBoxDecoded.BackColor = InputBackActive
            TextBoxDecoded.TabStop = True
            TextBoxDecoded.CharacterCasing = CharacterCasing.Upper

            ' Set instructions
            LabelInstructions.Text = "Press Enter to start. Listen and type what you've heard then and press Enter."
            ButtonStart.Text = "Start (Enter)"
            ButtonStart.Enabled = True

            ' Hide elements not needed when keyboard input is used as straight key replacement
            BtnMetrics.Visible = False
            BtnTimeline.Visible = False
            chkStraightKey.Visible = False
            ' Hide timeout dropdown not needed when using keyboard input
            CmbTimeout.Visible = False
            Label2.Visible = False

            ' Focus on TextBoxDecoded
            ActiveControl = TextBoxDecoded
        End If

        ' The Box option starts checked; SwitchToPcAudioFallback unchecks it when
        ' EnsureBoxConnectedAsync reports no Box.
        chkUseBoxAudio.Checked = True
        ' Async Box Check
        If Not Await EnsureBoxConnectedAsync(True) Then
            ' At load the state is normally Setup, so the fallback only switches the flag, the
            ' checkbox and the message, without starting the keep-alive.
            SwitchToPcAudioFallback("No BrateNia Box detected. Using sound card output.")
        End If

        ' Load Callsigns
        Dim debugTexts As New ClassTexts
        MasterCallsigns = debugTexts.LoadMasterCallsigns()
        ' With an empty list no callsigns can be drawn, so the settings group is disabled after
        ' the error message.
        If MasterCallsigns.Count = 0 Then
            ClassThemedMessageBox.Show(Me, "The callsign list (MASTER.SCP) is missing or incomplete: " &
                ClassMasterScpList.DescribeActive() & Environment.NewLine &
                "Update it in Settings > Advanced, then reopen RufzXP.",
                "Callsign list", MessageBoxButtons.OK, MessageBoxIcon.Error)
            GroupBoxSettings.Enabled = False
        End If

        ' Initialize UI defaults
        CmbTimeout.Items.Clear()
        ' The items are UInteger, which is why the fallback below uses 1000UI: a boxed Integer
        ' 1000 would not equal a boxed UInteger and would select nothing.
        For ms As UInteger = 300 To 5000 Step 100
            CmbTimeout.Items.Add(ms)
        Next
        If ClassGeneralSettingsStore.RufzXPTimeOut > 0 Then
            InputTimeoutTimer.Interval = Int(ClassGeneralSettingsStore.RufzXPTimeOut)
            CmbTimeout.SelectedItem = ClassGeneralSettingsStore.RufzXPTimeOut
        Else
            CmbTimeout.SelectedItem = 1000UI ' Default fallback
            InputTimeoutTimer.Interval = 1000
        End If

        cmbWaitTime.Items.Clear()
        For ms As UInteger = 100 To 5000 Step 100
            cmbWaitTime.Items.Add(ms)
        Next
        If ClassGeneralSettingsStore.RufzXPWaitTime > 0 Then
            cmbWaitTime.SelectedItem = ClassGeneralSettingsStore.RufzXPWaitTime
        Else
            cmbWaitTime.SelectedItem = 1000UI ' Default fallback
        End If

        ' Populate ComboBoxFrequency (550-750 Hz, step 10)
        ComboBoxFrequency.Items.Clear()
        ' 21 entries from 550 to 750 Hz. A saved 800 Hz passes the 500 to 1000 check later on but
        ' matches no item, so the code falls back to 600.
        For f As Integer = 550 To 750 Step 10
            ComboBoxFrequency.Items.Add(f)
        Next

        ' Populate ComboBoxStartWPM (5-200 WPM, step 1)
        ComboBoxStartWPM.Items.Clear()
        ' Covers exactly the 5 to 200 range enforced on the saved start speed, so any speed that
        ' passes the check can be selected.
        For wpm As Integer = 5 To 200 Step 1
            ComboBoxStartWPM.Items.Add(wpm)
        Next

        ' Populate Farnsworth speed (off, 5-60 WPM)
        cmbFarnsworth.Items.Clear()
        ' "off" is the first item as a String; the speeds after it are Integer items.
        cmbFarnsworth.Items.Add("off")
        For farnsworth_wpm As Integer = 5 To 60 Step 1
            cmbFarnsworth.Items.Add(farnsworth_wpm)
        Next
        cmbFarnsworth.SelectedItem = "off"

        ' New controls initialization
        ' Populate cmbWPMplus (1-4)
        cmbWPMplus.Items.Clear()
        For i As Integer = 1 To 4
            cmbWPMplus.Items.Add(i)
        Next

        ' Populate cmbWPMinus (1-4)
        cmbWPMinus.Items.Clear()
        For i As Integer = 1 To 4
            cmbWPMinus.Items.Add(i)
        Next

        ' Populate cmbSuccessConsecutivePlus (never, 1-20)
        cmbSuccessConsecutivePlus.Items.Clear()
        ' "never" corresponds to a stored value of 0 in the restore block below.
        cmbSuccessConsecutivePlus.Items.Add("never")
        For i As Integer = 1 To 20
            cmbSuccessConsecutivePlus.Items.Add(i)
        Next

        ' Populate cmbMissesConsecutiveMinus (never, 1-20)
        cmbMissesConsecutiveMinus.Items.Clear()
        cmbMissesConsecutiveMinus.Items.Add("never")
        For i As Integer = 1 To 20
            cmbMissesConsecutiveMinus.Items.Add(i)
        Next

        ' Populate cmbCallRepeats (0-10)
        cmbCallRepeats.Items.Clear()
        For i As Integer = 0 To 10
            cmbCallRepeats.Items.Add(i)
        Next

        ' Defaults are assigned before any setting is read, so a failure partway through still
        ' leaves usable values. The outer Catch swallows the error and leaves the rest of the UI
        ' as it stands.
        Dim startWpmLoaded, startMinutesLoaded, startFreqLoaded As Integer
        Try
            ' Defaults
            startWpmLoaded = 30
            startMinutesLoaded = 3
            startFreqLoaded = 600
            ' START
            Try
                ' Try to load from
                If ClassGeneralSettingsStore.WPMStartSpeed > 0 Then _
                    startWpmLoaded = CInt(ClassGeneralSettingsStore.WPMStartSpeed)
                If ClassGeneralSettingsStore.RufzXPTXLastDuration > 0 Then _
                    startMinutesLoaded = CInt(ClassGeneralSettingsStore.RufzXPTXLastDuration)

                ' Only the frequency is reset by the inner Catch; the speed and minutes already
                ' read are kept.
                startFreqLoaded = CInt(ClassGeneralSettingsStore.MorseFrequency)
                If startFreqLoaded < 500 OrElse startFreqLoaded > 1000 Then startFreqLoaded = 600
            Catch
                ' Fallback on bad value
                startFreqLoaded = 600
            End Try
            ' Sanity
            If startWpmLoaded < 5 OrElse startWpmLoaded > 200 Then startWpmLoaded = 30

            ' APPLY UI
            ' ComboBoxStartWPM
            ComboBoxStartWPM.SelectedItem = startWpmLoaded
            ' A saved speed outside 5 to 200 was already replaced with 30; this catches any other
            ' value that matches no item.
            If ComboBoxStartWPM.SelectedIndex = -1 Then ComboBoxStartWPM.SelectedItem = 30
            CurrentWPM = startWpmLoaded
            BestWPM = 0  ' Reset best score for new session

            ' SliderMinutes
            SliderMinutes.Value = startMinutesLoaded
            ' TimeLeftSeconds follows from the minutes: 3 minutes gives 180 seconds.
            SliderMinutes.ValueText = String.Format("{0} min", SliderMinutes.Value)
            TimeLeftSeconds = startMinutesLoaded * 60

            ' ComboBoxFrequency
            ComboBoxFrequency.SelectedItem = startFreqLoaded
            If ComboBoxFrequency.SelectedIndex = -1 Then ComboBoxFrequency.SelectedItem = 600

            ' Sync Player
            MorsePlayer.Frequency = CDbl(ComboBoxFrequency.SelectedItem)

        Catch ex As Exception
        End Try

        ' If reading these settings throws, the Catch gives any combo still left without a
        ' selection its default: 1 for the step sizes and 2 for the counts.
        Try
            ' Load positive amounts from ClassSettingsStore and show, if valid
            If ClassGeneralSettingsStore.RufzXPcmbWPMplus >= 1 AndAlso ClassGeneralSettingsStore.RufzXPcmbWPMplus <= 4 Then
                cmbWPMplus.SelectedItem = CInt(ClassGeneralSettingsStore.RufzXPcmbWPMplus)
            Else
                cmbWPMplus.SelectedItem = 1
            End If

            ' Load positive amounts from ClassSettingsStore and show, if valid
            If ClassGeneralSettingsStore.RufzXPcmbWPMinus >= 1 AndAlso ClassGeneralSettingsStore.RufzXPcmbWPMinus <= 4 Then
                cmbWPMinus.SelectedItem = CInt(ClassGeneralSettingsStore.RufzXPcmbWPMinus)
            Else
                cmbWPMinus.SelectedItem = 1
            End If

            ' Load positive amounts from ClassSettingsStore and show, if valid
            If ClassGeneralSettingsStore.RufzXPcmbSuccessConsecutivePlus = 0 Then
                cmbSuccessConsecutivePlus.SelectedItem = "never"
            ElseIf ClassGeneralSettingsStore.RufzXPcmbSuccessConsecutivePlus <= 20 Then
                cmbSuccessConsecutivePlus.SelectedItem = CInt(ClassGeneralSettingsStore.RufzXPcmbSuccessConsecutivePlus)
            Else
                cmbSuccessConsecutivePlus.SelectedItem = 2
            End If

            ' Load positive amounts from ClassSettingsStore and show, if valid
            If ClassGeneralSettingsStore.RufzXPcmbMissesConsecutiveMinus = 0 Then
                cmbMissesConsecutiveMinus.SelectedItem = "never"
            ElseIf ClassGeneralSettingsStore.RufzXPcmbMissesConsecutiveMinus <= 20 Then
                cmbMissesConsecutiveMinus.SelectedItem = CInt(ClassGeneralSettingsStore.RufzXPcmbMissesConsecutiveMinus)
            Else
                cmbMissesConsecutiveMinus.SelectedItem = 2
            End If

            ' Load positive amounts from ClassSettingsStore and show, if valid
            If ClassGeneralSettingsStore.RufzXPcmbCallRepeats <= 10 Then
                cmbCallRepeats.SelectedItem = CInt(ClassGeneralSettingsStore.RufzXPcmbCallRepeats)
            Else
                cmbCallRepeats.SelectedItem = 2
            End If
        Catch ex As Exception
            If cmbWPMplus.SelectedIndex = -1 Then cmbWPMplus.SelectedItem = 1
            If cmbWPMinus.SelectedIndex = -1 Then cmbWPMinus.SelectedItem = 1
            If cmbSuccessConsecutivePlus.SelectedIndex = -1 Then cmbSuccessConsecutivePlus.SelectedItem = 2
            If cmbMissesConsecutiveMinus.SelectedIndex = -1 Then cmbMissesConsecutiveMinus.SelectedItem = 2
            If cmbCallRepeats.SelectedIndex = -1 Then cmbCallRepeats.SelectedItem = 2
        End Try

        ' `_viewLoaded` is set after this call.
        UpdateStatusLabels()

        ' Mark view as LOADED - control events now functional
        _viewLoaded = True

        ' Reflect any already-filled slider/combo values in toggle enabled state
        UpdateLeaderboardEligibility()
    End Sub

    ''' <summary>
    ''' The player frequency is updated on every change, including during loading. The TEST sample
    ''' plays only after loading, at the currently selected start speed.
    ''' </summary>
    Private Async Sub ComboBoxFrequency_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxFrequency.SelectedIndexChanged
        Dim frequency As Double
        If ComboBoxFrequency.SelectedItem IsNot Nothing AndAlso Double.TryParse(ComboBoxFrequency.SelectedItem.ToString(), frequency) Then
            MorsePlayer.Frequency = frequency
            If _viewLoaded AndAlso ComboBoxStartWPM.SelectedItem IsNot Nothing Then
                Await PlayMorseAsync("TEST", CInt(ComboBoxStartWPM.SelectedItem), True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Leaderboard eligibility is rechecked on every change, even while loading; the audible TEST
    ''' waits for `_viewLoaded`.
    ''' </summary>
    Private Async Sub ComboBoxStartWPM_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxStartWPM.SelectedIndexChanged
        UpdateLeaderboardEligibility()
        If _viewLoaded AndAlso ComboBoxStartWPM.SelectedItem IsNot Nothing Then
            Await PlayMorseAsync("TEST", CInt(ComboBoxStartWPM.SelectedItem), True)
        End If
    End Sub

    ''' <summary>
    ''' The keep-alive is started only mid-game, not in Setup or Finished. The Checked guard avoids
    ''' re-setting a checkbox that is already off.
    ''' </summary>
    Private Sub SwitchToPcAudioFallback(statusText As String)
        _useBoxAudio = False
        If CurrentState <> GameState.Setup AndAlso CurrentState <> GameState.Finished Then
            _bluetoothKeepAlive.Start(1.0F)
        End If
        If chkUseBoxAudio IsNot Nothing AndAlso chkUseBoxAudio.Checked Then
            chkUseBoxAudio.Checked = False
        End If
        LabelMessage.Text = statusText
    End Sub

    ''' <summary>
    ''' GetClipboardContent yields Nothing when there is nothing to copy. Passing True keeps the
    ''' data on the clipboard after the application exits.
    ''' </summary>
    Private Sub CopyResultsToClipboard()
        Dim content As DataObject = dgvResults.GetClipboardContent()
        If content IsNot Nothing Then
            Clipboard.SetDataObject(content, True)
        End If
    End Sub

    ''' <summary>
    ''' Stopping the timer first prevents another timeout from starting a second check of the same
    ''' round.
    ''' </summary>
    Private Sub StraightKeyCheckInput()
        InputTimeoutTimer.Stop()

        ' Only check if we are in the middle of a round and using the decoder
        If CurrentState <> GameState.WaitingForInput OrElse _decodingForm Is Nothing OrElse _decodingForm.IsDisposed Then Exit Sub

        ' Decode the local timing buffer of the decoding form.
        Dim snapshot As List(Of ClassTiming) = _decodingForm.GetLocalTimingSnapshot()
        Dim currentRoundSnapshot As New List(Of ClassTiming)
        ' Copies only this round's entries. If the baseline is at or past the end of the snapshot,
        ' the loop adds nothing and the round counts as no input.
        For i = _waitingForInputTimingBaselineCount To snapshot.Count - 1
            currentRoundSnapshot.Add(snapshot(i))
        Next

        If currentRoundSnapshot.Count = 0 Then
            ' No input detected at all
            _lastUserInput = "(no input)"
            HandleWrongInput(CurrentCallsign)
            Exit Sub
        End If

        ' Use the new Straight Key Decoder with duration-based logic
        Dim decoder As New ClassStraightKeyDecoder()
        ' The decoder receives only this round's timings, the expected callsign and True.
        Dim result As ClassStraightKeyResult = decoder.Decode(currentRoundSnapshot, CurrentCallsign, True)

        ' Successfully decoded (or at least attempted)
        Dim decodedText = result.DecodedText.Replace(" ", "").Trim().ToUpper()

        ' Update UI to show what was decoded
        CurrentDecodedBuffer = result.DecodedText
        UpdateDecodedTextBox()
        ' The match is an exact string comparison with CurrentCallsign; any extra, missing or
        ' wrong character goes to HandleWrongInput.
        _lastUserInput = decodedText

        ' Check for Match
        If decodedText = CurrentCallsign Then
            ProcessCorrectInput()
        Else
            HandleWrongInput(CurrentCallsign)
        End If
    End Sub

    Private Sub BtnMetrics_Click(sender As Object, e As EventArgs) Handles BtnMetrics.Click
        ' Does nothing in keyboard mode, where no decoding window was created; the button is
        ' hidden in that mode anyway.
        If Not _decodingForm Is Nothing Then _decodingForm.OpenFormMetrics()
    End Sub

    Private Sub BtnTimeline_Click(sender As Object, e As EventArgs) Handles BtnTimeline.Click
        If Not _decodingForm Is Nothing Then _decodingForm.OpenTimelineForm()
    End Sub

End Class
End Namespace
