Namespace CW1
''' <summary>
''' Balloon Burst: balloons rise from the floor, each carrying a character, a group, a word or a
''' callsign. Answered by TYPE, a balloon shows its Morse and plays it, and typing what it says
''' pops it; answered by KEY, a balloon shows its text and keying it on the paddle pops it. A
''' balloon that reaches the ceiling bursts; when the bursts are used up the game ends. Every
''' ten pops the level rises: the balloons rise faster and the Morse gets quicker.
''' </summary>
Partial Public Class FormMorseGame

    Friend Const CeilingY As Integer = 70
    Friend Const BalloonRadius As Integer = 32
    Friend Const BalloonStringLen As Integer = 20
    Friend Const EntryStripH As Integer = 24
    Friend Const EntryStripBottomGap As Integer = 22
    Friend Const ReferenceCanvasHeight As Integer = 633
    Friend Const DefaultDitMs As Integer = 60
    Friend Const AnswerEchoMs As Integer = 600
    ''' <summary>The runway, ceiling to floor, of the reference canvas.</summary>
    Private Const ReferenceRunway As Double = 563
    Private Const PopsPerLevel As Integer = 10

    Friend WithEvents SplitMain As SplitContainer
    Friend WithEvents BoxKeyerPanel As ClassBoxKeyerPanel
    Friend WithEvents PnlInputMode As Panel
    Friend WithEvents LblInputMode As Label
    Friend WithEvents InputModeTip As ToolTip
    Friend WithEvents PnlLeft As Panel
    Friend WithEvents BtnStartStop As Button
    Friend WithEvents BtnStartLevelMinus As Button
    Friend WithEvents LblStartLevelValue As Label
    Friend WithEvents BtnStartLevelPlus As Button
    Friend WithEvents BtnBurstsMinus As Button
    Friend WithEvents LblBurstsValue As Label
    Friend WithEvents BtnBurstsPlus As Button
    Friend WithEvents BtnResetLevel As Button
    Friend WithEvents TrkVolume As TrackBar
    Friend WithEvents BtnOpenSettings As Button
    Friend WithEvents PnlSettings As Panel
    Friend WithEvents PnlLettersOnly As Panel
    Friend WithEvents ChkLettersOnly As ClassRemoteControlV2CheckBox
    Friend WithEvents BtnSettingsClose As Button
    Friend WithEvents BtnModeShow As ClassRemoteControlV2SegmentedRadioButton
    Friend WithEvents BtnModeListen As ClassRemoteControlV2SegmentedRadioButton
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
    Friend WithEvents BtnWpmMinus As Button
    Friend WithEvents LblWpmValue As Label
    Friend WithEvents BtnWpmPlus As Button
    Friend WithEvents BtnWpmRampMinus As Button
    Friend WithEvents LblWpmRampValue As Label
    Friend WithEvents BtnWpmRampPlus As Button
    Friend WithEvents PnlCanvas As ClassDoubleBufferedPanel
    Friend WithEvents LnkRunLeaderboard As ClassLeaderboardSummaryLink
    Friend WithEvents TimerGame As Timer
    Friend WithEvents TimerSpawn As Timer
    Friend WithEvents TimerKeying As Timer
    Private components As ComponentModel.IContainer

    ''' <summary>One balloon: its target, where it floats and its colour.</summary>
    Friend Class Balloon
        Public Target As String = ""
        Public X As Double
        Public Y As Double
        Public Color As Color
    End Class

    Private Shared ReadOnly Colors As Color() = {Color.Tomato, Color.Gold, Color.MediumSeaGreen, Color.DeepSkyBlue, Color.Orchid, Color.Orange}
    Private ReadOnly _player As New ClassMorsePlayer()
    Private ReadOnly _rng As New Random()
    Friend ReadOnly Balloons As New List(Of Balloon)
    Private _answer As New ClassBalloonAnswerEntry.AnswerState("", 0)
    Private _targetSource As String = "Characters"
    Private _keyAnswers As Boolean
    Private _useBox As Boolean
    Private _startLevel As Integer = 1
    Private _burstsAllowed As Integer = 10
    Private _groupLength As Integer = 2
    Private _toneHz As Integer = 600
    Private _wpm As Integer = 12
    Private _wpmRamp As Integer = 2
    Private _wordFiles As New List(Of String)
    Private _wordFileIndex As Integer
    Private _words As New List(Of String)
    Private _level As Integer
    Private _pops As Integer
    Private _bursts As Integer
    Private _score As Integer
    Private _running As Boolean
    Private _lastTickUtc As Date
    Private _box As ClassTrainerBoxConnection
    Private ReadOnly _keyedMarks As New ClassPaddleReader()

    Public Sub New()
        InitializeComponent()
        KeyPreview = True
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        Dim chromeBar As New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, EntryStripH),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "BALLOON BURST"}
        Controls.Add(chromeBar)
        Dim wordsFolder = IO.Path.Combine(ClassAppDataPaths.GetRoot(), "Texts", "Words")
        If IO.Directory.Exists(wordsFolder) Then _wordFiles = IO.Directory.GetFiles(wordsFolder, "*.txt").OrderBy(Function(f) f).ToList()
        BtnModeListen.Checked = True
        UpdateSettingsLabels()
    End Sub

#Region "Geometry"

    ''' <summary>Where a balloon's centre starts: above the entry strip, never above the first row.</summary>
    Friend Shared Function CalculatePlayFloorY(canvasHeight As Integer) As Integer
        Return Math.Max(CeilingY + BalloonRadius, canvasHeight - EntryStripH - EntryStripBottomGap - BalloonRadius)
    End Function

    ''' <summary>How much faster balloons rise on a runway longer than the reference one, so a
    ''' level takes the same time to cross on every canvas.</summary>
    Friend Shared Function CalculateRiseScale(floorY As Integer) As Double
        Return Math.Max(1, floorY - CeilingY) / ReferenceRunway
    End Function

    ''' <summary>The scale that stretches the band below the ceiling down to the floor.</summary>
    Friend Shared Function CalculateCeilingBandScale(floorY As Integer) As Double
        Return If(floorY > CeilingY, floorY / CDbl(floorY - CeilingY), 1.0)
    End Function

    ''' <summary>The rise in pixels a second at a level, on this canvas.</summary>
    Private Function RiseSpeed() As Double
        Return (55 + (_level - 1) * 12.0) * CalculateRiseScale(CalculatePlayFloorY(PnlCanvas.ClientSize.Height))
    End Function

#End Region

#Region "Game"

    Friend Sub StartGame()
        Balloons.Clear()
        _level = _startLevel
        _pops = 0
        _bursts = 0
        _score = 0
        _answer = New ClassBalloonAnswerEntry.AnswerState("", 0)
        _words = ClassGameTargets.LoadWords(_targetSource, _wordFiles, _wordFileIndex)
        _running = True
        _lastTickUtc = Date.UtcNow
        BtnStartStop.Text = "Stop Game"
        LnkRunLeaderboard.Visible = False
        PnlSettings.Visible = False
        SpawnBalloon()
        TimerSpawn.Start()
        TimerGame.Start()
        PnlCanvas.Focus()
    End Sub

    Friend Sub StopGame()
        If Not _running Then Return
        _running = False
        TimerGame.Stop()
        TimerSpawn.Stop()
        _player.StopPlayback()
        BtnStartStop.Text = "Start Game"
        LnkRunLeaderboard.RecordLocalEntry(New PersonalBestEntry With {
            .Mode = "Balloon Burst", .Category = $"{_targetSource} · {If(_keyAnswers, "Key", "Type")}", .Score = _score,
            .SecondaryValue = _level, .TertiaryValue = _pops, .NumberOfCharacters = _groupLength, .OnlineGameKey = "morsegame",
            .OnlineEligible = True, .Timestamp = Date.Now})
        LnkRunLeaderboard.Visible = True
        PnlCanvas.Invalidate()
    End Sub

    Friend Sub SpawnBalloon()
        Dim width = Math.Max(BalloonRadius * 4, PnlCanvas.ClientSize.Width)
        Dim balloon As New Balloon With {
            .Target = ClassGameTargets.NextTarget(_words, _rng, ChkLettersOnly.Checked, If(_targetSource = "Groups", _groupLength, 1)), .Color = Colors(_rng.Next(Colors.Length)),
            .X = BalloonRadius + _rng.NextDouble() * (width - 2 * BalloonRadius),
            .Y = CalculatePlayFloorY(PnlCanvas.ClientSize.Height)}
        Balloons.Add(balloon)
        If Not _keyAnswers Then PlayTarget(balloon.Target)
    End Sub

    Private Async Sub PlayTarget(target As String)
        Dim wpm = CurrentWpm()
        Try
            If _useBox AndAlso _box IsNot Nothing AndAlso _box.IsConnected Then
                Await _box.AnnounceAsync(target, wpm, wpm, _toneHz)
            Else
                _player.Frequency = _toneHz
                _player.Volume = TrkVolume.Value / 100.0F
                Await _player.PlayTextAsync(target, wpm, -1, False)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Function CurrentWpm() As Integer
        Return _wpm + (_level - _startLevel) * _wpmRamp
    End Function

    Private Sub TimerGame_Tick(sender As Object, e As EventArgs) Handles TimerGame.Tick
        Dim now = Date.UtcNow
        Dim seconds = (now - _lastTickUtc).TotalSeconds
        _lastTickUtc = now
        Advance(seconds)
    End Sub

    ''' <summary>Moves the balloons up; one that reaches the ceiling bursts.</summary>
    Friend Sub Advance(seconds As Double)
        If Not _running Then Return
        Dim rise = RiseSpeed() * seconds
        For Each balloon In Balloons.ToList()
            balloon.Y -= rise
            If balloon.Y <= CeilingY + BalloonRadius Then
                Balloons.Remove(balloon)
                _bursts += 1
                ClassGameSoundPlayer.PlayFeedbackAsync(ClassGameSoundPlayer.FeedbackSound.Miss, Threading.CancellationToken.None)
            End If
        Next
        If _bursts >= _burstsAllowed Then StopGame()
        PnlCanvas.Invalidate()
    End Sub

    Private Sub TimerSpawn_Tick(sender As Object, e As EventArgs) Handles TimerSpawn.Tick
        SpawnBalloon()
    End Sub

    ''' <summary>An answer pops the lowest balloon that carries it; True when one popped.</summary>
    Friend Function SubmitAnswer(answer As String) As Boolean
        Dim text = If(answer, "").Trim().ToUpperInvariant()
        _answer = New ClassBalloonAnswerEntry.AnswerState("", 0)
        Dim hit = Balloons.Where(Function(b) b.Target = text).OrderByDescending(Function(b) b.Y).FirstOrDefault()
        If hit Is Nothing Then
            ClassGameSoundPlayer.PlayFeedbackAsync(ClassGameSoundPlayer.FeedbackSound.Miss, Threading.CancellationToken.None)
            PnlCanvas.Invalidate()
            Return False
        End If
        Balloons.Remove(hit)
        _pops += 1
        _score += _level * hit.Target.Length
        If _pops Mod PopsPerLevel = 0 Then _level += 1
        PnlCanvas.Invalidate()
        Return True
    End Function

#End Region

#Region "Answers"

    Private Sub FormMorseGame_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If Not _running OrElse _keyAnswers Then Return
        Select Case e.KeyCode
            Case Keys.Enter
                If _answer.Text.Length > 0 Then SubmitAnswer(_answer.Text)
            Case Keys.Back, Keys.Delete, Keys.Left, Keys.Right, Keys.Home, Keys.End
                _answer = ClassBalloonAnswerEntry.EditAtCaret(_answer.Text, _answer.Caret, e.KeyCode)
            Case Else
                Return
        End Select
        e.Handled = True
        PnlCanvas.Invalidate()
    End Sub

    Private Sub FormMorseGame_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        If Not _running OrElse _keyAnswers Then Return
        Dim c = Char.ToUpperInvariant(e.KeyChar)
        If Not ClassTrainerTxDecoder.IsKnownCharacter(c) Then Return
        e.Handled = True
        TypeCharacter(c)
    End Sub

    ''' <summary>One typed character; a character or a full group answers at once, words and
    ''' callsigns wait for Enter.</summary>
    Friend Sub TypeCharacter(c As Char)
        _answer = ClassBalloonAnswerEntry.InsertAtCaret(_answer.Text, _answer.Caret, c.ToString())
        Dim submitAt = ClassBalloonAnswerEntry.ExpectedSubmitLength(_targetSource, _groupLength)
        If submitAt > 0 AndAlso _answer.Text.Length >= submitAt Then SubmitAnswer(_answer.Text)
        PnlCanvas.Invalidate()
    End Sub

    ''' <summary>A paddle edge from the Box: marks build a character, a gap of two dots ends it.</summary>
    Private Sub Box_TxEdgeReceived(timingType As Integer, durationUs As Double)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Box_TxEdgeReceived(timingType, durationUs)))
            Return
        End If
        If Not _running OrElse Not _keyAnswers OrElse durationUs <= 0 Then Return
        TimerKeying.Stop()
        Dim dotUs = 1200000.0 / CurrentWpm()
        If timingType = 0 Then
            _keyedMarks.AddMark(durationUs)
            TimerKeying.Start()
        ElseIf durationUs >= dotUs * 2 Then
            EndKeyedCharacter()
        End If
    End Sub

    Private Sub TimerKeying_Tick(sender As Object, e As EventArgs) Handles TimerKeying.Tick
        TimerKeying.Stop()
        EndKeyedCharacter()
        If _answer.Text.Length > 0 AndAlso ClassBalloonAnswerEntry.ExpectedSubmitLength(_targetSource, _groupLength) = 0 Then SubmitAnswer(_answer.Text)
    End Sub

    Private Sub EndKeyedCharacter()
        Dim c As Char
        If _keyedMarks.TryEndCharacter(1200000.0 / CurrentWpm(), c) Then TypeCharacter(c)
    End Sub

#End Region

#Region "Drawing"

    Private Sub PnlCanvas_Paint(sender As Object, e As PaintEventArgs) Handles PnlCanvas.Paint
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Using ceiling As New Pen(Color.FromArgb(90, 90, 140), 2)
            g.DrawLine(ceiling, 0, CeilingY, PnlCanvas.Width, CeilingY)
        End Using
        Using font As New Font(FontFamily.GenericMonospace, 12.0F, FontStyle.Bold), stringPen As New Pen(Color.Silver)
            For Each balloon In Balloons
                Dim x = CSng(balloon.X), y = CSng(balloon.Y)
                g.DrawLine(stringPen, x, y + BalloonRadius, x, y + BalloonRadius + BalloonStringLen)
                Using fill As New SolidBrush(balloon.Color)
                    g.FillEllipse(fill, x - BalloonRadius, y - BalloonRadius, BalloonRadius * 2, BalloonRadius * 2)
                End Using
                ' Typed answers read the Morse; keyed answers read the text.
                Dim label = If(_keyAnswers, balloon.Target, String.Join(" ", balloon.Target.Select(Function(ch) ClassTrainerTxDecoder.GetPattern(ch))))
                TextRenderer.DrawText(g, label, font, New Rectangle(CInt(x) - BalloonRadius * 2, CInt(y) - 10, BalloonRadius * 4, 20), Color.Black,
                                      TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            Next
            Dim status = $"Level {_level}   Score {_score}   Pops {_pops}   Bursts {_bursts}/{_burstsAllowed}   {CurrentWpm()} WpM"
            TextRenderer.DrawText(g, status, font, New Point(8, 8), Color.White)
            Dim entryTop = PnlCanvas.ClientSize.Height - EntryStripBottomGap - EntryStripH
            Dim slice = ClassBalloonAnswerEntry.VisibleCaretSlice(_answer.Text, _answer.Caret, 30)
            TextRenderer.DrawText(g, "> " & slice.Text, font, New Rectangle(8, entryTop, PnlCanvas.Width - 16, EntryStripH), Color.White, TextFormatFlags.VerticalCenter)
        End Using
    End Sub

#End Region

#Region "Settings"

    Private Sub UpdateSettingsLabels()
        LblStartLevelValue.Text = _startLevel.ToString()
        LblBurstsValue.Text = _burstsAllowed.ToString()
        LblGroupLengthValue.Text = _groupLength.ToString()
        LblFreqValue.Text = $"{_toneHz} Hz"
        LblWpmValue.Text = _wpm.ToString()
        LblWpmRampValue.Text = $"+{_wpmRamp}"
        LblWordFileValue.Text = If(_wordFiles.Count = 0, "(none)", IO.Path.GetFileNameWithoutExtension(_wordFiles(_wordFileIndex)).ToUpperInvariant())
        For Each pair In {(BtnTargetCharacters, "Characters"), (BtnTargetGroups, "Groups"), (BtnTargetWords, "Words"), (BtnTargetCallsigns, "Callsigns")}
            pair.Item1.BackColor = If(pair.Item2 = _targetSource, ClassRemoteControlV2Theme.SurfaceSelected, ClassRemoteControlV2Theme.SurfaceControl)
        Next
        BtnAudioBox.BackColor = If(_useBox, ClassRemoteControlV2Theme.SurfaceSelected, ClassRemoteControlV2Theme.SurfaceControl)
        BtnAudioPc.BackColor = If(_useBox, ClassRemoteControlV2Theme.SurfaceControl, ClassRemoteControlV2Theme.SurfaceSelected)
    End Sub

    Private Sub Stepper_Click(sender As Object, e As EventArgs) Handles BtnStartLevelMinus.Click, BtnStartLevelPlus.Click, BtnBurstsMinus.Click, BtnBurstsPlus.Click,
        BtnGroupLengthMinus.Click, BtnGroupLengthPlus.Click, BtnFreqMinus.Click, BtnFreqPlus.Click, BtnWpmMinus.Click, BtnWpmPlus.Click,
        BtnWpmRampMinus.Click, BtnWpmRampPlus.Click, BtnWordFilePrev.Click, BtnWordFileNext.Click
        If _running Then Return
        Dim up = sender Is BtnStartLevelPlus OrElse sender Is BtnBurstsPlus OrElse sender Is BtnGroupLengthPlus OrElse sender Is BtnFreqPlus OrElse
                 sender Is BtnWpmPlus OrElse sender Is BtnWpmRampPlus OrElse sender Is BtnWordFileNext
        Dim delta = If(up, 1, -1)
        Select Case True
            Case sender Is BtnStartLevelMinus OrElse sender Is BtnStartLevelPlus : _startLevel = Clamp(_startLevel + delta, 1, 50)
            Case sender Is BtnBurstsMinus OrElse sender Is BtnBurstsPlus : _burstsAllowed = Clamp(_burstsAllowed + delta, 1, 50)
            Case sender Is BtnGroupLengthMinus OrElse sender Is BtnGroupLengthPlus : _groupLength = Clamp(_groupLength + delta, 2, 5)
            Case sender Is BtnFreqMinus OrElse sender Is BtnFreqPlus : _toneHz = Clamp(_toneHz + delta * 50, 300, 1200)
            Case sender Is BtnWpmMinus OrElse sender Is BtnWpmPlus : _wpm = Clamp(_wpm + delta, 5, 50)
            Case sender Is BtnWpmRampMinus OrElse sender Is BtnWpmRampPlus : _wpmRamp = Clamp(_wpmRamp + delta, 0, 10)
            Case _wordFiles.Count > 0 : _wordFileIndex = (_wordFileIndex + delta + _wordFiles.Count) Mod _wordFiles.Count
        End Select
        UpdateSettingsLabels()
    End Sub

    Private Sub Target_Click(sender As Object, e As EventArgs) Handles BtnTargetCharacters.Click, BtnTargetGroups.Click, BtnTargetWords.Click, BtnTargetCallsigns.Click
        If _running Then Return
        _targetSource = If(sender Is BtnTargetGroups, "Groups", If(sender Is BtnTargetWords, "Words", If(sender Is BtnTargetCallsigns, "Callsigns", "Characters")))
        UpdateSettingsLabels()
    End Sub

    Private Sub Mode_CheckedChanged(sender As Object, e As EventArgs) Handles BtnModeShow.CheckedChanged, BtnModeListen.CheckedChanged
        If Not _running Then _keyAnswers = BtnModeShow.Checked
    End Sub

    Private Async Sub Audio_Click(sender As Object, e As EventArgs) Handles BtnAudioBox.Click, BtnAudioPc.Click
        _useBox = sender Is BtnAudioBox
        UpdateSettingsLabels()
        If Not _useBox OrElse (_box IsNot Nothing AndAlso _box.IsConnected) Then Return
        _box?.Dispose()
        _box = New ClassTrainerBoxConnection()
        AddHandler _box.TxEdgeReceived, AddressOf Box_TxEdgeReceived
        Try
            If ClassGeneralSettingsStore.HardwareConnectThroughNetwork Then
                Await _box.ConnectNetworkAsync(ClassGeneralSettingsStore.HardwareIPAddress)
            Else
                _box.ConnectSerial(CStr(ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort))
            End If
            Await _box.EnableTrainingModeAsync()
        Catch ex As Exception
            _useBox = False
            UpdateSettingsLabels()
        End Try
    End Sub

    Private Sub BtnStartStop_Click(sender As Object, e As EventArgs) Handles BtnStartStop.Click
        If _running Then StopGame() Else StartGame()
    End Sub

    Private Sub BtnResetLevel_Click(sender As Object, e As EventArgs) Handles BtnResetLevel.Click
        If _running Then Return
        _startLevel = 1
        UpdateSettingsLabels()
    End Sub

    Private Sub BtnOpenSettings_Click(sender As Object, e As EventArgs) Handles BtnOpenSettings.Click, BtnSettingsClose.Click
        PnlSettings.Visible = sender Is BtnOpenSettings AndAlso Not _running
        PnlSettings.BringToFront()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        _running = False
        TimerGame.Stop()
        TimerSpawn.Stop()
        TimerKeying.Stop()
        _player.StopPlayback()
        _box?.Dispose()
        MyBase.OnFormClosing(e)
    End Sub

#End Region

End Class
End Namespace
