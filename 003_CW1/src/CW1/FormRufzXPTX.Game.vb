Namespace CW1
''' <summary>
''' RufzXP: for the run's minutes, callsigns from the callsign list are sent one after the other
''' and answered by keying them back (TX!, through the decoder window) or by typing them
''' (Classic). A right call scores its length times the speed; right calls in a row raise the
''' speed, misses in a row lower it, and a missed call may be heard again a set number of times.
''' </summary>
Partial Public Class FormRufzXPTX

    ''' <summary>Room below the Actions box for the credit line.</summary>
    Private Const CreditLineReserve As Integer = 27
    ''' <summary>The window's height while no results are shown: the Actions box and the credit line.</summary>
    Private Const CompactClientHeight As Integer = 589 + CreditLineReserve
    ''' <summary>Where the results of a finished run (link and table) begin.</summary>
    Private Const ResultsAreaTop As Integer = CompactClientHeight
    Private Const PreferredResultsGridHeight As Integer = 220

    Private Shared ReadOnly ButtonRunningFace As Color = ClassRemoteControlV2Theme.LedGreenCalm

    Public Event AttemptCompleted As EventHandler(Of RufzXPAttemptCompletedEventArgs)

    Private components As System.ComponentModel.IContainer
    Private ReadOnly _useKeyboardInput As Boolean
    Private ReadOnly _competitionMode As Boolean
    Private ReadOnly _competitionCallsign As String
    Private ReadOnly Rnd As New Random()
    Private ReadOnly m_Results As New List(Of RufzRoundResult)
    Private ReadOnly _runClock As New Stopwatch()
    Private _startButtonFace As Color
    Private _startButtonText As String
    Private _boxConnection As ClassTrainerBoxConnection
    Private _useStraightKey As Boolean
    Private _viewLoaded As Boolean

    Friend ReadOnly MorsePlayer As New ClassMorsePlayer()
    Private MasterCallsigns As List(Of String)
    Private CurrentWPM As Integer
    Private BestWPM As Integer
    Private Score As Integer
    Private TimeLeftSeconds As Integer
    Private CorrectCallPlusWPM As Integer = 1
    Private WrongCallMinusWPM As Integer = 1
    Private ConsecutiveSuccessCount As Integer
    Private ConsecutiveMissCount As Integer
    Private CurrentCallsignFailureCount As Integer

    ''' <param name="useKeyboardInput">True for Classic: the calls are typed, no decoder window opens.</param>
    Public Sub New(useKeyboardInput As Boolean)
        _useKeyboardInput = useKeyboardInput
        InitializeComponent()
        InputTimeoutTimer = New Timer(components)
        _bluetoothKeepAlive = New ClassBluetoothCwKeepAlive("RufzXP")
        _competitionMode = ClassGeneralSettingsStore.CompetitionModeEnabled
        _competitionCallsign = ClassGeneralSettingsStore.CompetitionCallsign
        _startButtonFace = ButtonStart.FaceColor
        If useKeyboardInput Then Text = "RufzXP Classic"
        AddHandler Load, AddressOf FormRufzXPTX_Load
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then components?.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly Property InputBackActive As Color
        Get
            Return ClassRemoteControlV2Theme.ReadoutWell
        End Get
    End Property

    Private ReadOnly Property InputBackLocked As Color
        Get
            Return ClassRemoteControlV2Theme.PanelBase
        End Get
    End Property

    Private ReadOnly Property IsRunning As Boolean
        Get
            Return CurrentState <> GameState.Setup AndAlso CurrentState <> GameState.Finished
        End Get
    End Property

#Region "Rounds"

    ''' <summary>Remembers how many timings the decoder holds, so only later ones answer the round.</summary>
    Private Sub CaptureWaitingForInputBaseline()
        _waitingForInputTimingBaselineCount = 0
        If Not _useKeyboardInput AndAlso _decodingForm IsNot Nothing AndAlso Not _decodingForm.IsDisposed Then
            _waitingForInputTimingBaselineCount = _decodingForm.GetLocalTimingSnapshot().Count
        End If
    End Sub

    Private Sub RestartInputTimeout()
        InputTimeoutTimer.Stop()
        InputTimeoutTimer.Start()
    End Sub

    Private Sub InputTimeoutTimer_Tick(sender As Object, e As EventArgs) Handles InputTimeoutTimer.Tick
        StraightKeyCheckInput()
    End Sub

    Private Function SelectedCount(box As ComboBox) As Integer
        ' "never" (or no selection) gives 0.
        Dim value As Integer
        If box.SelectedItem IsNot Nothing AndAlso Integer.TryParse(box.SelectedItem.ToString(), value) Then Return value
        Return 0
    End Function

    Private Sub AddResult(userInput As String, points As Integer, correct As Boolean, status As String)
        m_Results.Add(New RufzRoundResult With {
            .Index = m_Results.Count + 1, .TimeOffset = _runClock.Elapsed.ToString("mm\:ss"), .SentCall = CurrentCallsign,
            .UserInput = userInput, .Wpm = CurrentWPM, .Points = points, .Correct = correct, .Status = status})
    End Sub

    ''' <summary>The next call after the wait time, unless the run ended meanwhile.</summary>
    Private Async Sub ContinueAfterWait(repeat As Boolean)
        Dim waitMs As Integer = If(cmbWaitTime.SelectedItem IsNot Nothing, CInt(cmbWaitTime.SelectedItem), 1000)
        Await Task.Delay(waitMs)
        If CurrentState <> GameState.Scoring Then Exit Sub
        If repeat Then RepeatRound() Else NextRound()
    End Sub

    ''' <summary>The call was answered right: it scores its length times the speed.</summary>
    Private Sub ProcessCorrectInput()
        InputTimeoutTimer.Stop()
        CurrentState = GameState.Scoring
        Dim points As Integer = CurrentCallsign.Length * CurrentWPM
        Score += points
        BestWPM = Math.Max(BestWPM, CurrentWPM)
        AddResult(_lastUserInput, points, True, "OK")
        ConsecutiveMissCount = 0
        ConsecutiveSuccessCount += 1
        Dim successesForPlus As Integer = SelectedCount(cmbSuccessConsecutivePlus)
        If successesForPlus > 0 AndAlso ConsecutiveSuccessCount >= successesForPlus Then
            CurrentWPM = Math.Min(200, CurrentWPM + CorrectCallPlusWPM)
            ConsecutiveSuccessCount = 0
        End If
        LabelMessage.Text = $"Correct: {CurrentCallsign} (+{points})"
        UpdateStatusLabels()
        ContinueAfterWait(False)
    End Sub

    ''' <summary>The call was answered wrong: it is heard again while repeats are left, else it is
    ''' a miss.</summary>
    Private Sub HandleWrongInput(expected As String)
        InputTimeoutTimer.Stop()
        CurrentState = GameState.Scoring
        CurrentCallsignFailureCount += 1
        AddResult(_lastUserInput, 0, False, "Wrong")
        If CurrentCallsignFailureCount <= SelectedCount(cmbCallRepeats) Then
            LabelMessage.Text = "Wrong. Listen again..."
            ContinueAfterWait(True)
            Exit Sub
        End If
        ConsecutiveSuccessCount = 0
        ConsecutiveMissCount += 1
        Dim missesForMinus As Integer = SelectedCount(cmbMissesConsecutiveMinus)
        If missesForMinus > 0 AndAlso ConsecutiveMissCount >= missesForMinus Then
            CurrentWPM = Math.Max(5, CurrentWPM - WrongCallMinusWPM)
            ConsecutiveMissCount = 0
        End If
        LabelMessage.Text = $"Wrong: it was {expected}"
        UpdateStatusLabels()
        ContinueAfterWait(False)
    End Sub

    ''' <summary>Checks a typed or decoded answer against the call.</summary>
    Private Sub CheckAnswer(answer As String)
        _lastUserInput = answer.Replace(" ", "").Trim().ToUpperInvariant()
        If _lastUserInput = CurrentCallsign Then ProcessCorrectInput() Else HandleWrongInput(CurrentCallsign)
    End Sub

    ''' <summary>Ends the run; a run that was not aborted shows its results and is offered for the leaderboard.</summary>
    Private Sub EndCompetition(Optional aborted As Boolean = False)
        If CurrentState = GameState.Finished Then Exit Sub
        CurrentState = GameState.Finished
        TimerCompetition.Enabled = False
        InputTimeoutTimer.Stop()
        _runClock.Stop()
        MorsePlayer.StopPlayback()
        _bluetoothKeepAlive.Stop()
        GroupBoxSettings.Enabled = MasterCallsigns IsNot Nothing AndAlso MasterCallsigns.Count > 0
        ButtonStart.Text = _startButtonText
        ButtonStart.FaceColor = _startButtonFace
        ButtonStop.Text = "Stop"
        LabelMessage.Text = If(aborted, "Aborted.", $"Finished! Score: {Score}")
        If aborted Then Exit Sub
        RaiseEvent AttemptCompleted(Me, New RufzXPAttemptCompletedEventArgs With {.Score = Score, .BestWPM = BestWPM})
        Dim eligibleReason As String = LeaderboardIneligibleReason()
        LnkRunLeaderboard.LocalOnly = _useKeyboardInput
        LnkRunLeaderboard.RecordLocalEntry(New PersonalBestEntry With {
            .Mode = Text, .Category = $"{SliderMinutes.Value} min · {If(_useKeyboardInput, "Type", If(_useStraightKey, "Straight key", "Paddle"))}",
            .Score = Score, .SecondaryValue = BestWPM, .TertiaryValue = m_Results.Where(Function(r) r.Correct).Count(),
            .FarnsworthWPM = SelectedFarnsworthWpm(), .DurationSeconds = SliderMinutes.Value * 60, .OnlineGameKey = "rufzxptx",
            .OnlineEligible = eligibleReason = "", .OnlineIneligibleReason = eligibleReason, .Timestamp = Date.Now})
        ShowResultsTable()
    End Sub

#End Region

#Region "Display"

    Private Sub UpdateStatusLabels()
        LabelTimeLeftVal.Text = $"{Math.Max(0, TimeLeftSeconds) \ 60}:{Math.Max(0, TimeLeftSeconds) Mod 60:00}"
        LabelScoreVal.Text = Score.ToString()
        LabelCurrentSpeedVal.Text = $"{CurrentWPM} WPM"
        LabelBestSpeedVal.Text = $"{BestWPM} WPM"
    End Sub

    Private Sub UpdateDecodedTextBox()
        If TextBoxDecoded.Text <> CurrentDecodedBuffer Then TextBoxDecoded.Text = CurrentDecodedBuffer
    End Sub

    Private Sub HideResultsTable()
        dgvResults.Rows.Clear()
        dgvResults.Visible = False
        LnkRunLeaderboard.Visible = False
        ClientSize = New Size(ClientSize.Width, CompactClientHeight)
    End Sub

    Private Sub ShowResultsTable()
        dgvResults.Rows.Clear()
        For Each r In m_Results
            dgvResults.Rows.Add(r.Index, r.TimeOffset, r.SentCall, r.UserInput, r.Wpm, r.Points)
        Next
        LnkRunLeaderboard.Text = $"Score {Score} · best {BestWPM} WPM · Leaderboard"
        LnkRunLeaderboard.Visible = True
        dgvResults.Top = LnkRunLeaderboard.Bottom + 4
        dgvResults.Visible = True
        ClientSize = New Size(ClientSize.Width, dgvResults.Bottom + CreditLineReserve)
    End Sub

    ''' <summary>"" when a TX! run with these settings may go to the online leaderboard, else why not.</summary>
    Private Function LeaderboardIneligibleReason() As String
        If _useKeyboardInput Then Return "RufzXP Classic results stay on this PC."
        If SelectedFarnsworthWpm() > 0 Then Return "Runs with Farnsworth spacing are not published."
        Return ""
    End Function

    Private Sub UpdateLeaderboardEligibility()
        Dim reason As String = LeaderboardIneligibleReason()
        LabelLeaderboardEligibility.Text = If(reason = "",
            $"LEADERBOARD ELIGIBLE  ·  RufzXP TX  ·  {SliderMinutes.Value} min",
            $"NOT ELIGIBLE  ·  {reason}")
    End Sub

    ''' <summary>Keeps the run settings for the next time the window opens.</summary>
    Private Sub SaveRunSettings()
        If Not _viewLoaded Then Exit Sub
        ClassGeneralSettingsStore.RufzXPTXLastDuration = CUInt(SliderMinutes.Value)
        If ComboBoxStartWPM.SelectedItem IsNot Nothing Then ClassGeneralSettingsStore.WPMStartSpeed = CUInt(ComboBoxStartWPM.SelectedItem)
        If ComboBoxFrequency.SelectedItem IsNot Nothing Then ClassGeneralSettingsStore.MorseFrequency = CUInt(ComboBoxFrequency.SelectedItem)
        If CmbTimeout.SelectedItem IsNot Nothing Then ClassGeneralSettingsStore.RufzXPTimeOut = CUInt(CmbTimeout.SelectedItem)
        If cmbWaitTime.SelectedItem IsNot Nothing Then ClassGeneralSettingsStore.RufzXPWaitTime = CUInt(cmbWaitTime.SelectedItem)
        ClassGeneralSettingsStore.RufzXPcmbWPMplus = SelectedCount(cmbWPMplus)
        ClassGeneralSettingsStore.RufzXPcmbWPMinus = SelectedCount(cmbWPMinus)
        ClassGeneralSettingsStore.RufzXPcmbSuccessConsecutivePlus = SelectedCount(cmbSuccessConsecutivePlus)
        ClassGeneralSettingsStore.RufzXPcmbMissesConsecutiveMinus = SelectedCount(cmbMissesConsecutiveMinus)
        ClassGeneralSettingsStore.RufzXPcmbCallRepeats = SelectedCount(cmbCallRepeats)
        ClassGeneralSettingsStore.Save()
    End Sub

#End Region

#Region "Controls"

    Private Sub ButtonStart_Click(sender As Object, e As EventArgs) Handles ButtonStart.Click
        BeginRun()
    End Sub

    ''' <summary>Starts a run from the Start button, Enter (Classic) or a keyed 'VVV=' (TX!).</summary>
    Private Sub BeginRun()
        If IsRunning Then Exit Sub
        _startButtonText = ButtonStart.Text
        SaveRunSettings()
        _runClock.Restart()
        StartCompetition()
    End Sub

    Private Sub ButtonStop_Click(sender As Object, e As EventArgs) Handles ButtonStop.Click
        If IsRunning Then EndCompetition(True)
    End Sub

    Private Sub TimerCompetition_Tick(sender As Object, e As EventArgs) Handles TimerCompetition.Tick
        TimeLeftSeconds -= 1
        UpdateStatusLabels()
        If TimeLeftSeconds > 0 Then Exit Sub
        TimerCompetition.Enabled = False
        ' A call being played or scored ends the run at its next round; one waiting for an
        ' answer ends it now.
        If CurrentState = GameState.WaitingForInput Then EndCompetition()
    End Sub

    Private Sub TextBoxDecoded_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBoxDecoded.KeyDown
        If Not _useKeyboardInput OrElse e.KeyCode <> Keys.Enter Then Exit Sub
        e.SuppressKeyPress = True
        If Not IsRunning Then
            BeginRun()
        ElseIf CurrentState = GameState.WaitingForInput Then
            CheckAnswer(TextBoxDecoded.Text)
        End If
    End Sub

    Private Sub TextBoxDecoded_TextChanged(sender As Object, e As EventArgs) Handles TextBoxDecoded.TextChanged
        If _useKeyboardInput Then CurrentDecodedBuffer = TextBoxDecoded.Text
    End Sub

    Private Sub SliderMinutes_ValueChanged(sender As Object, e As EventArgs) Handles SliderMinutes.ValueChanged
        SliderMinutes.ValueText = String.Format("{0} min", SliderMinutes.Value)
        If Not IsRunning Then
            TimeLeftSeconds = SliderMinutes.Value * 60
            UpdateStatusLabels()
        End If
        UpdateLeaderboardEligibility()
        SaveRunSettings()
    End Sub

    Private Sub chkStraightKey_CheckedChanged(sender As Object, e As EventArgs) Handles chkStraightKey.CheckedChanged
        _useStraightKey = chkStraightKey.Checked
    End Sub

    Private Sub cmbFarnsworth_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFarnsworth.SelectedIndexChanged
        UpdateLeaderboardEligibility()
    End Sub

    Private Sub SpeedStepSettings_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbWPMplus.SelectedIndexChanged,
            cmbWPMinus.SelectedIndexChanged, cmbSuccessConsecutivePlus.SelectedIndexChanged, cmbMissesConsecutiveMinus.SelectedIndexChanged
        SaveRunSettings()
    End Sub

    Private Sub FormRufzXPTX_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If IsRunning Then EndCompetition(True)
        ClassWindowStateManager.SaveWindowState(Me)
    End Sub

#End Region

#Region "Decoder window"

    ''' <summary>Keyed text: 'VVV=' starts a run, '?' repeats the call, else it answers the call
    ''' (with a straight key the answer is read from the timings once the key rests).</summary>
    Private Sub _decodingForm_TextDecoded(text As String, newSign As String) Handles _decodingForm.TextDecoded
        If InvokeRequired Then
            BeginInvoke(Sub() _decodingForm_TextDecoded(text, newSign))
            Exit Sub
        End If
        Dim keyed As String = text.Replace(" ", "").ToUpperInvariant()
        If Not IsRunning Then
            If keyed.EndsWith("VVV=") Then
                _decodingForm.ClearData(False)
                BeginRun()
            End If
            Exit Sub
        End If
        If CurrentState <> GameState.WaitingForInput Then Exit Sub
        If newSign = "?" Then
            RepeatRound()
            Exit Sub
        End If
        CurrentDecodedBuffer = text
        UpdateDecodedTextBox()
        If _useStraightKey Then Exit Sub
        If keyed = CurrentCallsign OrElse Not CurrentCallsign.StartsWith(keyed) OrElse (newSign = " " AndAlso keyed <> "") Then CheckAnswer(keyed)
    End Sub

    Private Sub _decodingForm_SignalDetected() Handles _decodingForm.SignalDetected
        If InvokeRequired Then
            BeginInvoke(Sub() _decodingForm_SignalDetected())
            Exit Sub
        End If
        ' With a straight key the answer is read once the key has rested for the timeout.
        If _useStraightKey AndAlso CurrentState = GameState.WaitingForInput Then RestartInputTimeout()
    End Sub

    Private Sub _decodingForm_BoxConnectionStatusChanged(connected As Boolean, message As String) Handles _decodingForm.BoxConnectionStatusChanged
        If InvokeRequired Then
            BeginInvoke(Sub() _decodingForm_BoxConnectionStatusChanged(connected, message))
            Exit Sub
        End If
        If Not connected AndAlso _useBoxAudio Then
            SwitchToPcAudioFallback("OpenShack Box disconnected. Continuing with sound card output.")
        ElseIf Not String.IsNullOrEmpty(message) Then
            LabelMessage.Text = message
        End If
    End Sub

#End Region

End Class
End Namespace
