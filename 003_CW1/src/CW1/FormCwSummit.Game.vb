Namespace CW1
''' <summary>
''' CW Summit: for the run's minutes, targets (characters, groups, words or callsigns) are sent
''' one after the other and answered by typing or on the paddle. Right answers in a row raise
''' the speed, misses in a row lower it; a miss may be heard again a set number of times. The
''' score is the highest speed reached, the summit.
''' </summary>
Partial Public Class FormCwSummit

    Private Const GetReadyMs As Integer = 3000
    Private Const ListenFreqMin As Integer = 300
    Private Const ListenFreqMax As Integer = 1200

    Friend WithEvents SplitMain As SplitContainer
    Friend WithEvents BoxKeyerPanel As ClassBoxKeyerPanel
    Friend WithEvents PnlInputMode As Panel
    Friend WithEvents LblInputMode As Label
    Friend WithEvents InputModeTip As ToolTip
    Friend WithEvents PnlLeft As Panel
    Friend WithEvents BtnStartStop As Button
    Friend WithEvents BtnStartWpmMinus As Button
    Friend WithEvents LblStartWpmValue As Label
    Friend WithEvents BtnStartWpmPlus As Button
    Friend WithEvents BtnDurationMinus As Button
    Friend WithEvents LblDurationValue As Label
    Friend WithEvents BtnDurationPlus As Button
    Friend WithEvents TrkVolume As TrackBar
    Friend WithEvents BtnOpenSettings As Button
    Friend WithEvents PnlCanvas As ClassDoubleBufferedPanel
    Friend WithEvents LnkRunLeaderboard As ClassLeaderboardSummaryLink
    Friend WithEvents PnlSettings As Panel
    Friend WithEvents ChkLettersOnly As ClassRemoteControlV2CheckBox
    Friend WithEvents BtnSettingsClose As Button
    Friend WithEvents BtnInputPaddle As ClassRemoteControlV2SegmentedRadioButton
    Friend WithEvents BtnInputKeyboard As ClassRemoteControlV2SegmentedRadioButton
    Friend WithEvents BtnTargetCharacters As Button
    Friend WithEvents BtnTargetGroups As Button
    Friend WithEvents BtnTargetWords As Button
    Friend WithEvents BtnTargetCallsigns As Button
    Friend WithEvents BtnWordFilePrev As Button
    Friend WithEvents LblWordFileValue As Label
    Friend WithEvents BtnWordFileNext As Button
    Friend WithEvents BtnGroupLengthMinus As Button
    Friend WithEvents LblGroupLengthValue As Label
    Friend WithEvents BtnGroupLengthPlus As Button
    Friend WithEvents BtnAudioBox As Button
    Friend WithEvents BtnAudioPc As Button
    Friend WithEvents BtnFreqMinus As Button
    Friend WithEvents LblFreqValue As Label
    Friend WithEvents BtnFreqPlus As Button
    Friend WithEvents BtnFarnsMinus As Button
    Friend WithEvents LblFarnsValue As Label
    Friend WithEvents BtnFarnsPlus As Button
    Friend WithEvents BtnTimeoutMinus As ClassRemoteControlV2RigButton
    Friend WithEvents LblTimeoutValue As Label
    Friend WithEvents BtnTimeoutPlus As ClassRemoteControlV2RigButton
    Friend WithEvents BtnPauseMinus As ClassRemoteControlV2RigButton
    Friend WithEvents LblPauseValue As Label
    Friend WithEvents BtnPausePlus As ClassRemoteControlV2RigButton
    Friend WithEvents BtnStepUpMinus As Button
    Friend WithEvents LblStepUpValue As Label
    Friend WithEvents BtnStepUpPlus As Button
    Friend WithEvents BtnStepDownMinus As Button
    Friend WithEvents LblStepDownValue As Label
    Friend WithEvents BtnStepDownPlus As Button
    Friend WithEvents BtnPlusAfterMinus As Button
    Friend WithEvents LblPlusAfterValue As Label
    Friend WithEvents BtnPlusAfterPlus As Button
    Friend WithEvents BtnMinusAfterMinus As Button
    Friend WithEvents LblMinusAfterValue As Label
    Friend WithEvents BtnMinusAfterPlus As Button
    Friend WithEvents BtnRepeatsMinus As Button
    Friend WithEvents LblRepeatsValue As Label
    Friend WithEvents BtnRepeatsPlus As Button
    Friend WithEvents TimerGame As Timer
    Friend WithEvents TimerKeying As Timer
    Private components As ComponentModel.IContainer

    ''' <summary>One answered attempt on the canvas.</summary>
    Friend Class Segment
        Public Token As String = ""
        Public Answer As String = ""
        Public Correct As Boolean
        Public Revealed As Boolean
        Public Wpm As Integer
    End Class

    Private ReadOnly _decoder As New ClassPaddleReader()
    Private ReadOnly _rng As New Random()
    Private ReadOnly _bluetoothKeepAlive As New ClassBluetoothCwKeepAlive("CW Summit")
    Private ReadOnly _sharedBoxConnection As ClassTrainerBoxConnection
    Friend ReadOnly Segments As New List(Of Segment)
    Private _boxConnection As ClassTrainerBoxConnection
    Private _ownsBoxConnection As Boolean
    Private _player As ClassMorsePlayer
    Private _phase As GamePhase = GamePhase.Idle
    Private _tokenPhase As TokenPhase = TokenPhase.None
    Private _targetSource As TargetSourceMode = TargetSourceMode.Characters
    Private _runCts As Threading.CancellationTokenSource
    Private _runStartedAt As Long
    Private _answerWindowStart As Long
    Private _decodeStartedAt As Long
    Friend _currentToken As String = ""
    Friend _answerBuffer As String = ""
    Private _answerCaret As Integer
    Friend _answerSubmitted As Boolean
    Private _feedbackIsRepeat As Boolean
    Private _revealMatches As List(Of Boolean)
    Private _keyAnswers As Boolean
    Private _audioBox As Boolean
    Private _startWpm As Integer = 20
    Private _currentWpm As Integer = 20
    Private _summitWpm As Integer
    Private _durationMinutes As Integer = 3
    Private _groupLength As Integer = 3
    Private _baseFreq As Integer = 600
    Private _farnsworthWpm As Integer
    Private _answerTimeoutMs As Integer = 3000
    Private _answerPauseMs As Integer = 900
    Private _stepUp As Integer = 1
    Private _stepDown As Integer = 1
    Private _plusAfter As Integer = 1
    Private _minusAfter As Integer = 1
    Private _repeats As Integer
    Private _rightInRow As Integer
    Private _missesInRow As Integer
    Private _correct As Integer
    Private _wordFiles As New List(Of String)
    Private _wordFileIndex As Integer
    Private _words As New List(Of String)
    Private _connStatus As String = ""

    Public Sub New()
        Me.New(Nothing)
    End Sub

    ''' <summary>A summit opened from a trainer plays through the trainer's Box connection.</summary>
    Public Sub New(sharedBoxConnection As ClassTrainerBoxConnection)
        InitializeComponent()
        _sharedBoxConnection = sharedBoxConnection
        KeyPreview = True
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        Dim wordsFolder = IO.Path.Combine(ClassAppDataPaths.GetRoot(), "Texts", "Words")
        If IO.Directory.Exists(wordsFolder) Then _wordFiles = IO.Directory.GetFiles(wordsFolder, "*.txt").OrderBy(Function(f) f).ToList()
        BtnInputKeyboard.Checked = True
        UpdateSettingsLabels()
    End Sub

#Region "Run"

    Private Shared Function ElapsedMs(startTimestamp As Long) As Integer
        If startTimestamp = 0 Then Return 0
        Return CInt((Stopwatch.GetTimestamp() - startTimestamp) * 1000L \ Stopwatch.Frequency)
    End Function

    ''' <summary>The seconds left of the run (all of them before it starts).</summary>
    Private Function RemainingSeconds() As Double
        Return _durationMinutes * 60.0 - ElapsedMs(_runStartedAt) / 1000.0
    End Function

    Friend Sub StartRun()
        If _phase = GamePhase.Playing Then Return
        Segments.Clear()
        _currentWpm = _startWpm
        _summitWpm = _startWpm
        _rightInRow = 0
        _missesInRow = 0
        _correct = 0
        _runStartedAt = 0
        _words = LoadWords()
        _phase = GamePhase.Playing
        _tokenPhase = TokenPhase.GetReady
        BtnStartStop.Text = "Stop Game"
        LnkRunLeaderboard.Visible = False
        PnlSettings.Visible = False
        _runCts = New Threading.CancellationTokenSource()
        TimerGame.Start()
        PnlCanvas.Focus()
        Dim run = RunSummitLoopAsync(_runCts.Token)
    End Sub

    ''' <summary>Ends the run; a finished run (not aborted) is offered for the leaderboard.</summary>
    Private Sub EndRun(aborted As Boolean)
        If _phase <> GamePhase.Playing Then Return
        _phase = GamePhase.RunOver
        _tokenPhase = TokenPhase.None
        _runCts?.Cancel()
        TimerGame.Stop()
        TimerKeying.Stop()
        _player?.StopPlayback()
        _bluetoothKeepAlive.Stop()
        BtnStartStop.Text = "Start Game"
        If Not aborted Then
            LnkRunLeaderboard.RecordLocalEntry(New PersonalBestEntry With {
                .Mode = "CW Summit", .Category = $"{_targetSource} · {_durationMinutes} min · {If(_keyAnswers, "Key", "Type")}",
                .Score = _summitWpm, .SecondaryValue = _correct, .TertiaryValue = Segments.Count, .NumberOfCharacters = _groupLength,
                .FarnsworthWPM = _farnsworthWpm, .DurationSeconds = _durationMinutes * 60, .OnlineGameKey = "cwsummit",
                .OnlineEligible = True, .Timestamp = Date.Now})
            LnkRunLeaderboard.Visible = True
        End If
        PnlCanvas.Invalidate()
    End Sub

    Private Function LoadWords() As List(Of String)
        Return ClassGameTargets.LoadWords(_targetSource.ToString(), _wordFiles, _wordFileIndex)
    End Function

    Private Function CreateTargetToken() As String
        Return ClassGameTargets.NextTarget(_words, _rng, ChkLettersOnly.Checked, If(_targetSource = TargetSourceMode.Groups, _groupLength, 1))
    End Function

    ''' <summary>A missed attempt that is heard again: kept hidden until the token is done.</summary>
    Private Sub AppendRepeatMissSegment(token As String, answer As String, answerMs As Integer)
        Segments.Add(New Segment With {.Token = token, .Answer = answer, .Wpm = _currentWpm})
    End Sub

    Private Sub RevealPendingSegments()
        For Each segment In Segments
            segment.Revealed = True
        Next
    End Sub

    ''' <summary>Scores the token's final attempt and moves the speed; returns the feedback sound.</summary>
    Private Function ApplyTokenResult(token As String, answer As String, correct As Boolean, attempts As Integer, answerMs As Integer,
                                      ct As Threading.CancellationToken) As Task
        Segments.Add(New Segment With {.Token = token, .Answer = answer, .Correct = correct, .Revealed = True, .Wpm = _currentWpm})
        _revealMatches = token.Select(Function(c, i) i < answer.Length AndAlso Char.ToUpperInvariant(answer(i)) = c).ToList()
        If correct Then
            _correct += 1
            _missesInRow = 0
            _rightInRow += 1
            If _rightInRow >= _plusAfter Then
                _rightInRow = 0
                _currentWpm = Math.Min(99, _currentWpm + _stepUp)
                _summitWpm = Math.Max(_summitWpm, _currentWpm)
            End If
            Return Task.CompletedTask
        End If
        _rightInRow = 0
        _missesInRow += 1
        If _missesInRow >= _minusAfter Then
            _missesInRow = 0
            _currentWpm = Math.Max(5, _currentWpm - _stepDown)
        End If
        Return ClassGameSoundPlayer.PlayFeedbackAsync(ClassGameSoundPlayer.FeedbackSound.Miss, ct)
    End Function

    Private Sub TimerGame_Tick(sender As Object, e As EventArgs) Handles TimerGame.Tick
        PnlCanvas.Invalidate()
    End Sub

#End Region

#Region "Answers"

    Private Sub FormCwSummit_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If _tokenPhase <> TokenPhase.Awaiting OrElse _keyAnswers Then Return
        Select Case e.KeyCode
            Case Keys.Enter
                If _answerBuffer.Length > 0 Then _answerSubmitted = True
            Case Keys.Back, Keys.Delete, Keys.Left, Keys.Right, Keys.Home, Keys.End
                Dim state = ClassBalloonAnswerEntry.EditAtCaret(_answerBuffer, _answerCaret, e.KeyCode)
                _answerBuffer = state.Text
                _answerCaret = state.Caret
            Case Else
                Return
        End Select
        e.Handled = True
        PnlCanvas.Invalidate()
    End Sub

    Private Sub FormCwSummit_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        If _keyAnswers Then Return
        Dim c = Char.ToUpperInvariant(e.KeyChar)
        If Not ClassTrainerTxDecoder.IsKnownCharacter(c) Then Return
        e.Handled = True
        TypeCharacter(c)
    End Sub

    ''' <summary>One answered character; characters and groups answer at their length, words and
    ''' callsigns with Enter.</summary>
    Friend Sub TypeCharacter(c As Char)
        If _tokenPhase <> TokenPhase.Awaiting Then Return
        Dim state = ClassBalloonAnswerEntry.InsertAtCaret(_answerBuffer, _answerCaret, c.ToString())
        _answerBuffer = state.Text
        _answerCaret = state.Caret
        Dim submitAt = ClassBalloonAnswerEntry.ExpectedSubmitLength(_targetSource.ToString(), _groupLength)
        If submitAt > 0 AndAlso _answerBuffer.Length >= submitAt Then _answerSubmitted = True
        PnlCanvas.Invalidate()
    End Sub

    Private Sub Box_TxEdgeReceived(timingType As Integer, durationUs As Double)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Box_TxEdgeReceived(timingType, durationUs)))
            Return
        End If
        If Not _keyAnswers OrElse _tokenPhase <> TokenPhase.Awaiting OrElse durationUs <= 0 Then Return
        TimerKeying.Stop()
        If timingType = 0 Then
            If _decodeStartedAt = 0 Then _decodeStartedAt = Stopwatch.GetTimestamp()
            _decoder.AddMark(durationUs)
            TimerKeying.Start()
        ElseIf durationUs >= 2400000.0 / _currentWpm Then
            AppendKeyed()
        End If
    End Sub

    Private Sub TimerKeying_Tick(sender As Object, e As EventArgs) Handles TimerKeying.Tick
        TimerKeying.Stop()
        AppendKeyed()
        If _answerBuffer.Length > 0 AndAlso ClassBalloonAnswerEntry.ExpectedSubmitLength(_targetSource.ToString(), _groupLength) = 0 Then _answerSubmitted = True
    End Sub

    Private Sub AppendKeyed()
        Dim read = _decoder.EndCharacter(1200000.0 / _currentWpm)
        If read.Length > 0 Then TypeCharacter(read(0))
    End Sub

    Private Sub Box_ConnectionStatusChanged(isConnected As Boolean, statusMessage As String)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Box_ConnectionStatusChanged(isConnected, statusMessage)))
            Return
        End If
        SetConnStatus(If(isConnected, "CONNECTED", statusMessage), isConnected, False)
    End Sub

    Private Sub Box_KeyerStatusReported(wpm As Integer, paddleMode As Integer)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Box_KeyerStatusReported(wpm, paddleMode)))
            Return
        End If
        BoxKeyerPanel.RefreshBoxState()
    End Sub

    Private Sub SetConnStatus(text As String, connected As Boolean, isError As Boolean)
        _connStatus = If(isError, "Box: " & text, text)
        BoxKeyerPanel.Visible = connected
        PnlCanvas.Invalidate()
    End Sub

#End Region

#Region "Settings"

    Private Sub UpdateSettingsLabels()
        LblStartWpmValue.Text = _startWpm.ToString()
        LblDurationValue.Text = $"{_durationMinutes}m"
        LblGroupLengthValue.Text = _groupLength.ToString()
        LblFreqValue.Text = $"{_baseFreq} Hz"
        LblFarnsValue.Text = If(_farnsworthWpm > 0, _farnsworthWpm.ToString(), "OFF")
        LblTimeoutValue.Text = $"{_answerTimeoutMs} ms"
        LblPauseValue.Text = $"{_answerPauseMs} ms"
        LblStepUpValue.Text = _stepUp.ToString()
        LblStepDownValue.Text = _stepDown.ToString()
        LblPlusAfterValue.Text = _plusAfter.ToString()
        LblMinusAfterValue.Text = _minusAfter.ToString()
        LblRepeatsValue.Text = _repeats.ToString()
        LblWordFileValue.Text = If(_wordFiles.Count = 0, "(none)", IO.Path.GetFileNameWithoutExtension(_wordFiles(_wordFileIndex)).ToUpperInvariant())
        For Each pair In {(BtnTargetCharacters, TargetSourceMode.Characters), (BtnTargetGroups, TargetSourceMode.Groups),
                          (BtnTargetWords, TargetSourceMode.Words), (BtnTargetCallsigns, TargetSourceMode.Callsigns)}
            pair.Item1.BackColor = If(pair.Item2 = _targetSource, ClassRemoteControlV2Theme.SurfaceSelected, ClassRemoteControlV2Theme.SurfaceControl)
        Next
        BtnAudioBox.BackColor = If(_audioBox, ClassRemoteControlV2Theme.SurfaceSelected, ClassRemoteControlV2Theme.SurfaceControl)
        BtnAudioPc.BackColor = If(_audioBox, ClassRemoteControlV2Theme.SurfaceControl, ClassRemoteControlV2Theme.SurfaceSelected)
    End Sub

    Private Sub Stepper_Click(sender As Object, e As EventArgs) Handles BtnStartWpmMinus.Click, BtnStartWpmPlus.Click, BtnDurationMinus.Click, BtnDurationPlus.Click,
        BtnGroupLengthMinus.Click, BtnGroupLengthPlus.Click, BtnFreqMinus.Click, BtnFreqPlus.Click, BtnFarnsMinus.Click, BtnFarnsPlus.Click,
        BtnTimeoutMinus.Click, BtnTimeoutPlus.Click, BtnPauseMinus.Click, BtnPausePlus.Click, BtnStepUpMinus.Click, BtnStepUpPlus.Click,
        BtnStepDownMinus.Click, BtnStepDownPlus.Click, BtnPlusAfterMinus.Click, BtnPlusAfterPlus.Click, BtnMinusAfterMinus.Click,
        BtnMinusAfterPlus.Click, BtnRepeatsMinus.Click, BtnRepeatsPlus.Click, BtnWordFilePrev.Click, BtnWordFileNext.Click
        If _phase = GamePhase.Playing Then Return
        Dim name = DirectCast(sender, Control).Name
        Dim delta = If(name.EndsWith("Plus") OrElse name.EndsWith("Next"), 1, -1)
        Select Case name.Replace("Minus", "").Replace("Plus", "")
            Case "BtnStartWpm" : _startWpm = Clamp(_startWpm + delta, 5, 60)
            Case "BtnDuration" : _durationMinutes = Clamp(_durationMinutes + delta, 1, 10)
            Case "BtnGroupLength" : _groupLength = Clamp(_groupLength + delta, 2, 5)
            Case "BtnFreq" : _baseFreq = Clamp(_baseFreq + delta * 50, ListenFreqMin, ListenFreqMax)
            Case "BtnFarns" : _farnsworthWpm = If(_farnsworthWpm + delta < 5, If(delta > 0, 5, 0), Math.Min(_startWpm, _farnsworthWpm + delta))
            Case "BtnTimeout" : _answerTimeoutMs = Clamp(_answerTimeoutMs + delta * 500, 1000, 15000)
            Case "BtnPause" : _answerPauseMs = Clamp(_answerPauseMs + delta * 100, 200, 3000)
            Case "BtnStepUp" : _stepUp = Clamp(_stepUp + delta, 1, 5)
            Case "BtnStepDown" : _stepDown = Clamp(_stepDown + delta, 1, 5)
            Case "BtnPlusAfter" : _plusAfter = Clamp(_plusAfter + delta, 1, 10)
            Case "BtnMinusAfter" : _minusAfter = Clamp(_minusAfter + delta, 1, 10)
            Case "BtnRepeats" : _repeats = Clamp(_repeats + delta, 0, 3)
            Case Else
                If _wordFiles.Count > 0 Then _wordFileIndex = (_wordFileIndex + delta + _wordFiles.Count) Mod _wordFiles.Count
        End Select
        UpdateSettingsLabels()
    End Sub

    Private Sub Target_Click(sender As Object, e As EventArgs) Handles BtnTargetCharacters.Click, BtnTargetGroups.Click, BtnTargetWords.Click, BtnTargetCallsigns.Click
        If _phase = GamePhase.Playing Then Return
        _targetSource = If(sender Is BtnTargetGroups, TargetSourceMode.Groups, If(sender Is BtnTargetWords, TargetSourceMode.Words,
                        If(sender Is BtnTargetCallsigns, TargetSourceMode.Callsigns, TargetSourceMode.Characters)))
        UpdateSettingsLabels()
    End Sub

    Private Sub Input_CheckedChanged(sender As Object, e As EventArgs) Handles BtnInputPaddle.CheckedChanged, BtnInputKeyboard.CheckedChanged
        If _phase <> GamePhase.Playing Then _keyAnswers = BtnInputPaddle.Checked
        If _keyAnswers AndAlso (_boxConnection Is Nothing OrElse Not _boxConnection.IsConnected) Then
            Dim connecting = ConnectBoxAsync()
        End If
    End Sub

    Private Async Sub Audio_Click(sender As Object, e As EventArgs) Handles BtnAudioBox.Click, BtnAudioPc.Click
        _audioBox = sender Is BtnAudioBox
        UpdateSettingsLabels()
        If _audioBox AndAlso (_boxConnection Is Nothing OrElse Not _boxConnection.IsConnected) Then Await ConnectBoxAsync()
    End Sub

    Private Sub BtnStartStop_Click(sender As Object, e As EventArgs) Handles BtnStartStop.Click
        If _phase = GamePhase.Playing Then EndRun(True) Else StartRun()
    End Sub

    Private Sub BtnOpenSettings_Click(sender As Object, e As EventArgs) Handles BtnOpenSettings.Click, BtnSettingsClose.Click
        PnlSettings.Visible = sender Is BtnOpenSettings AndAlso _phase <> GamePhase.Playing
        PnlSettings.BringToFront()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        EndRun(True)
        _bluetoothKeepAlive.Dispose()
        If _boxConnection IsNot _sharedBoxConnection Then _boxConnection?.Dispose()
        MyBase.OnFormClosing(e)
    End Sub

#End Region

#Region "Drawing"

    Private Sub PnlCanvas_Paint(sender As Object, e As PaintEventArgs) Handles PnlCanvas.Paint
        Dim g = e.Graphics
        Using big As New Font(FontFamily.GenericMonospace, 20.0F, FontStyle.Bold), small As New Font(FontFamily.GenericMonospace, 11.0F)
            Dim status = $"{_currentWpm} WpM   summit {_summitWpm} WpM   {_correct}/{Segments.Count} right   " &
                         $"{Math.Max(0, Math.Ceiling(RemainingSeconds())):0} s   {_connStatus}"
            TextRenderer.DrawText(g, status, small, New Point(8, 8), Color.White)
            Dim y = 40
            For Each segment In Segments.Where(Function(s) s.Revealed).Reverse().Take(12)
                TextRenderer.DrawText(g, $"{segment.Token,-10} {segment.Answer,-10} {segment.Wpm} WpM", small, New Point(8, y),
                                      If(segment.Correct, ClassRemoteControlV2Theme.LedGreenOn, ClassRemoteControlV2Theme.LedRedOn))
                y += 20
            Next
            Dim prompt = PromptText()
            TextRenderer.DrawText(g, prompt, big, New Rectangle(0, PnlCanvas.Height \ 2, PnlCanvas.Width, 40), Color.White, TextFormatFlags.HorizontalCenter)
        End Using
    End Sub

    ''' <summary>The line in the middle of the canvas for the token's phase.</summary>
    Private Function PromptText() As String
        If _phase = GamePhase.RunOver Then Return $"SUMMIT {_summitWpm} WpM"
        Select Case _tokenPhase
            Case TokenPhase.GetReady : Return "GET READY"
            Case TokenPhase.Sending : Return "♪"
            Case TokenPhase.Awaiting : Return "> " & _answerBuffer
            Case TokenPhase.Feedback : Return If(_feedbackIsRepeat, "AGAIN", _currentToken)
        End Select
        Return ""
    End Function

#End Region

End Class
End Namespace
