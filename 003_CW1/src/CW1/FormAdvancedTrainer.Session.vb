Namespace CW1
''' <summary>
''' The Advanced Trainer's session side: its profile and engine, the prompts it builds from a
''' word file, letter groups, callsigns or the weak characters of a drill, typed and keyed
''' answers, reveal and skip, and the keying timing.
''' </summary>
Partial Public Class FormAdvancedTrainer

    Public Sub New()
        InitializeComponent()
        _engine = New ClassTrainerEngine()
        _drillPromptBuilder = New ClassAdvancedDrillPromptBuilder()
        _rng = New Random()
        _keyingToolTip = New ToolTip()
        _openTextsDirToolTip = New ToolTip()
        _wordList = New List(Of String)
        AddHandler _engine.AudioPlaybackStarted, AddressOf Engine_AudioPlaybackStarted
        AddHandler _engine.AudioPlaybackEnded, AddressOf Engine_AudioPlaybackEnded
        AddHandler _engine.KeyingElementReceived, AddressOf Engine_KeyingElementReceived
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        _chromeBar = New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "ADVANCED TRAINER"}
        Controls.Add(_chromeBar)
        _chromeBar.BringToFront()
        _openTextsDirToolTip.SetToolTip(BtnOpenTextsDir, TextsFolder())
        SwReadMode.Enabled = False
        SetTrainingControlsEnabled(False)
    End Sub

    Private Sub FormAdvancedTrainer_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        _engine.Initialize(ClassTrainerProfileStore.Load(AdvancedProfileId))
        AddHandler _engine.EvaluationComplete, AddressOf Engine_EvaluationComplete
        AddHandler _engine.SessionComplete, AddressOf Engine_SessionComplete
        SyncWpmControlsFromProfile()
        SyncCharacterCountControlsFromProfile()
        SyncPromptSourceControlsFromProfile()
        PopulateTextFileList()
        RestoreSelectedTextFile()
        ApplyTextModeUI()
        UpdateProgressDisplay()
        BindBoxKeyerPanel()
    End Sub

    Private Sub FormAdvancedTrainer_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        _manualStopRequested = True
        _engine.StopSession()
        _engine.Cleanup()
        _boxConnection?.Dispose()
        _boxConnection = Nothing
    End Sub

#Region "Prompts"

    Private Shared Function TextsFolder() As String
        Return IO.Path.Combine(ClassAppDataPaths.GetRoot(), "Texts")
    End Function

    ''' <summary>The text files of the texts folder, by name.</summary>
    Private Sub PopulateTextFileList()
        LstTextFiles.BeginUpdate()
        LstTextFiles.Items.Clear()
        If IO.Directory.Exists(TextsFolder()) Then
            For Each file In IO.Directory.GetFiles(TextsFolder(), "*.txt").OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase)
                LstTextFiles.Items.Add(IO.Path.GetFileName(file))
            Next
        End If
        LstTextFiles.EndUpdate()
    End Sub

    Private Sub RestoreSelectedTextFile()
        Dim saved = _engine.Profile?.Settings.AdvancedSelectedTextFile
        Dim index = If(String.IsNullOrEmpty(saved), -1, LstTextFiles.Items.IndexOf(saved))
        If index < 0 AndAlso LstTextFiles.Items.Count > 0 Then index = 0
        LstTextFiles.SelectedIndex = index
    End Sub

    Private Sub LstTextFiles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstTextFiles.SelectedIndexChanged
        If _engine.Profile Is Nothing OrElse LstTextFiles.SelectedItem Is Nothing Then Return
        _engine.Profile.Settings.AdvancedSelectedTextFile = LstTextFiles.SelectedItem.ToString()
        LblSelectedTextFile.Text = LstTextFiles.SelectedItem.ToString()
    End Sub

    Private Sub BtnOpenTextsDir_Click(sender As Object, e As EventArgs) Handles BtnOpenTextsDir.Click
        IO.Directory.CreateDirectory(TextsFolder())
        Try
            Process.Start(TextsFolder())
        Catch ex As Exception
            LblFeedback.Text = "Put .txt files into " & TextsFolder()
        End Try
        PopulateTextFileList()
        RestoreSelectedTextFile()
    End Sub

    ''' <summary>Shows the file list in word-file mode and the landing text otherwise, outside a session.</summary>
    Private Sub ApplyTextModeUI()
        Dim idle = Not _engine.IsRunning AndAlso Not PnlSessionComplete.Visible
        LstTextFiles.Visible = idle AndAlso _isTextMode
        BtnOpenTextsDir.Visible = idle AndAlso _isTextMode
        LblSelectedTextFile.Visible = _isTextMode
        LblLandingInfo.Visible = idle AndAlso Not _isTextMode
        ChkLettersOnly.Enabled = Not _engine.IsRunning AndAlso GetCurrentPromptSource() = AdvancedPromptSourceMode.Groups
    End Sub

    ''' <summary>Readies the chosen source; False, with the reason shown, when it has nothing to ask.</summary>
    Private Function ValidateAndPreparePromptSource() As Boolean
        Select Case GetCurrentPromptSource()
            Case AdvancedPromptSourceMode.WordFile
                Dim file = If(LstTextFiles.SelectedItem?.ToString(), "")
                Dim path = IO.Path.Combine(TextsFolder(), file)
                If file.Length = 0 OrElse Not IO.File.Exists(path) Then
                    LblFeedback.Text = "Choose a text file first (put .txt files into the texts folder)."
                    Return False
                End If
                _wordList = IO.File.ReadAllText(path).ToUpperInvariant().
                    Split(New Char() {" "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries).
                    Select(Function(w) New String(w.Where(AddressOf ClassTrainerTxDecoder.IsKnownCharacter).ToArray())).
                    Where(Function(w) w.Length > 0).ToList()
                If _wordList.Count = 0 Then
                    LblFeedback.Text = $"{file} holds no words to practise."
                    Return False
                End If
                ShuffleWordList()
                _wordIndex = 0
            Case AdvancedPromptSourceMode.Callsigns
                If _masterCallsignList Is Nothing OrElse _masterCallsignList.Count = 0 Then
                    LblFeedback.Text = "No callsign list (MASTER.SCP) is loaded."
                    Return False
                End If
        End Select
        Return True
    End Function

    Private Sub ShuffleWordList()
        For i = _wordList.Count - 1 To 1 Step -1
            Dim j = _rng.Next(i + 1)
            Dim t = _wordList(i) : _wordList(i) = _wordList(j) : _wordList(j) = t
        Next
    End Sub

    Private Function NextWord() As String
        If _wordIndex >= _wordList.Count Then
            ShuffleWordList()
            _wordIndex = 0
        End If
        _wordIndex += 1
        Return _wordList(_wordIndex - 1)
    End Function

    ''' <summary>Builds the next prompt from the session's source and hands it to the engine.</summary>
    Private Sub AdvanceToNextPrompt()
        Dim items = GetSelectedItemsPerPrompt()
        Dim parts As New List(Of String)
        If _isDrillSession AndAlso _drillChars IsNot Nothing AndAlso _drillChars.Count > 0 Then
            parts.Add(BuildDrillPromptText())
        ElseIf _isTextMode AndAlso _wordList.Count > 0 Then
            For i = 1 To items
                parts.Add(NextWord())
            Next
        ElseIf GetCurrentPromptSource() = AdvancedPromptSourceMode.Callsigns AndAlso _masterCallsignList?.Count > 0 Then
            For i = 1 To items
                parts.Add(_masterCallsignList(_rng.Next(_masterCallsignList.Count)))
            Next
        Else
            Dim charset = SelectedGroupCharset()
            For i = 1 To items
                parts.Add(New String(Enumerable.Range(0, GetSelectedCharacterCount()).Select(Function(n) charset(_rng.Next(charset.Length))).ToArray()))
            Next
        End If
        _engine.NextItem(String.Join(" ", parts))
        If Not _engine.IsRunning Then Return
        TxtInput.Clear()
        TxtInput.ReadOnly = _isReadMode
        LblPrompt.Text = If(_isReadMode, _engine.CurrentPrompt.Text, "")
        LblPrompt.Visible = True
        LblKeyingStatus.Text = ""
        PnlCopyDiff.Visible = False
        ShowKeyedCharacter(Nothing, -1)
        _hasKeyingStartedForPrompt = False
        _waitingForInput = True
    End Sub

#End Region

#Region "Answers"

    Private Async Sub TxtInput_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TxtInput.KeyPress
        If Not _waitingForInput OrElse Not _engine.IsRunning OrElse _isReadMode Then
            e.Handled = True
            Return
        End If
        If e.KeyChar = ChrW(Keys.Back) Then Return
        If e.KeyChar = ChrW(Keys.Enter) Then
            e.Handled = True
            If TxtInput.TextLength > 0 Then
                _engine.SubmitAnswer(TxtInput.Text, "Typing")
            ElseIf BtnRepeat.Enabled Then
                Await PlayCurrentItemAsync(False)
            End If
            Return
        End If
        Dim c = Char.ToUpperInvariant(e.KeyChar)
        If c <> " "c AndAlso Not ClassTrainerTxDecoder.IsKnownCharacter(c) Then
            e.Handled = True
            Return
        End If
        ' A group is scored once all its keyable characters are typed; words wait for Enter.
        Dim newText = TxtInput.Text.Remove(TxtInput.SelectionStart, TxtInput.SelectionLength).Insert(TxtInput.SelectionStart, c.ToString())
        e.Handled = True
        TxtInput.Text = newText
        TxtInput.SelectionStart = newText.Length
        If Not _isTextMode AndAlso CountKeyableCharacters(newText) >= GetExpectedInputLength() Then
            _engine.SubmitAnswer(newText, "Typing")
        End If
    End Sub

    Private Sub BtnReveal_Click(sender As Object, e As EventArgs) Handles BtnReveal.Click
        If _engine.IsRunning AndAlso _waitingForInput Then _engine.RevealAnswer()
    End Sub

    Private Async Sub BtnSkip_Click(sender As Object, e As EventArgs) Handles BtnSkip.Click
        If Not _engine.IsRunning Then Return
        _engine.MorsePlayer.StopPlayback()
        AdvanceToNextPrompt()
        If _engine.IsRunning Then Await PlayCurrentItemAsync(False)
    End Sub

    Private Sub BtnSessionEnd_Click(sender As Object, e As EventArgs) Handles BtnSessionEnd.Click
        PnlSessionComplete.Visible = False
        ApplyTextModeUI()
    End Sub

    ''' <summary>The trainer's settings (audio, tone, session length, feedback, keying) in a grid;
    ''' saved when the dialog closes.</summary>
    Private Sub BtnSettings_Click(sender As Object, e As EventArgs) Handles BtnSettings.Click
        If ClassTrainerSettingsDialog.Edit(Me, _engine) Then SyncWpmControlsFromProfile()
    End Sub

    ''' <summary>The sessions of the profile, newest first.</summary>
    Private Sub BtnSessions_Click(sender As Object, e As EventArgs) Handles BtnSessions.Click
        If _engine.Profile Is Nothing Then Return
        Using dialog As New Form With {.Text = "Sessions", .ClientSize = New Size(760, 420), .StartPosition = FormStartPosition.CenterParent}
            dialog.Controls.Add(New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
                .DataSource = _engine.Profile.SessionHistory.AsEnumerable().Reverse().ToList()})
            dialog.ShowDialog(Me)
        End Using
    End Sub

    Private Sub BtnAlphabet_Click(sender As Object, e As EventArgs) Handles BtnAlphabet.Click
        If _alphabetForm Is Nothing OrElse _alphabetForm.IsDisposed Then _alphabetForm = New FormMorseAlphabet()
        _alphabetForm.Show()
        _alphabetForm.BringToFront()
    End Sub

    Private Sub TimerKeyingTimeout_Tick(sender As Object, e As EventArgs) Handles TimerKeyingTimeout.Tick
        TimerKeyingTimeout.Stop()
        If _engine.IsRunning AndAlso _waitingForInput Then _engine.FinishKeyedAnswer()
    End Sub

    ''' <summary>The Alphabet plays on the sound card, so Box decoding never has to pause for
    ''' it, and a Box disconnect leaves nothing of it to detach.</summary>
    Private Sub SetAlphabetDecodeSuspended(suspended As Boolean)
    End Sub

    Private Sub SyncAlphabetBox()
    End Sub

    Private Sub DetachAlphabetBox()
    End Sub

#End Region

#Region "Displays"

    ''' <summary>The keyed character under review in the keying strip; Nothing clears it.</summary>
    Private Sub ShowKeyedCharacter(character As ClassTrainerKeyingAnalysis.KeyedCharacter, index As Integer)
        PnlKeyingStrip.Character = character
        PnlKeyingStrip.Visible = character IsNot Nothing
    End Sub

    Private Sub ResetKeyingTimingPanel()
        For Each bar In {PbTimingElements, PbTimingIntra, PbTimingInter, PbTimingWord}
            bar.Value = 0
        Next
        LblTimingDotWpm.Text = ""
        LblTimingOverall.Text = ""
    End Sub

    ''' <summary>The session's keying timing: dash to dot, the pauses inside and between
    ''' characters, as scores out of 100.</summary>
    Private Sub UpdateKeyingTimingPanel()
        Dim summary = _engine.KeyingSummary
        If Not summary.HasData Then
            ResetKeyingTimingPanel()
            Return
        End If
        PbTimingElements.Value = Clamp(CInt(Math.Round(100 - Math.Abs(summary.DashToDot - 3) * 50)), 0, 100)
        LblTimingOverall.Text = $"Dash : dot 1 : {summary.DashToDot:0.0} · {summary.CorrectUneven} of {summary.CorrectKeyed} uneven"
        Dim last = _engine.SessionAggregate.Items.LastOrDefault()?.KeyedCharacters.LastOrDefault()
        If last IsNot Nothing Then ShowKeyedCharacter(last, _engine.SessionAggregate.Items.Count - 1)
    End Sub

    Private Sub FitCopyDiff()
        PnlCopyDiff.MaximumSize = New Size(Math.Max(1, PnlRight.ClientSize.Width - (TxtInput.Right + 24) - 8), 0)
    End Sub

    Private Function CopyDiffTop() As Integer
        Return Math.Max(0, TxtInput.Top + (TxtInput.Height - PnlCopyDiff.Height) \ 2)
    End Function

#End Region

End Class
End Namespace
