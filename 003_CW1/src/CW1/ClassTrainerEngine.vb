Namespace CW1
''' <summary>
''' The session engine of the Morse Trainer and the Advanced Trainer: it draws the prompts
''' (character groups of the lesson, drill characters or words of a text file), plays them,
''' reads the answer typed or keyed on the paddle, scores it against the prompt, keeps the
''' learner's profile and ends the session after its items.
''' </summary>
Public Class ClassTrainerEngine

    ''' <summary>One prompt: its text and its Morse elements (".- -..." for "AB").</summary>
    Public Class TrainerPrompt
        Public Property Text As String = ""
        Public Property MorsePattern As String = ""
    End Class

    Public Event PromptReady(sender As Object, prompt As TrainerPrompt)
    Public Event EvaluationComplete(sender As Object, evaluation As TrainerEvaluation)
    Public Event SessionComplete(sender As Object, itemsCompleted As Integer)
    Public Event AudioPlaybackStarted(sender As Object)
    Public Event AudioPlaybackEnded(sender As Object)
    Public Event KeyingElementReceived(sender As Object, elementCount As Integer, expectedCount As Integer)

    ''' <summary>Sessions shorter than this never count as passed.</summary>
    Private Const MinItemsForPass As Integer = 10

    Private _profile As ClassTrainerProfile
    Private ReadOnly _selector As New ClassTrainerSessionSelector()
    Private ReadOnly _aggregate As New ClassTrainerSessionAggregate()
    Private _player As New ClassMorsePlayer()
    Private _isRunning As Boolean
    Private _prompt As TrainerPrompt
    Private _promptAnswered As Boolean
    Private _promptStartTime As Date = Date.UtcNow
    Private _sessionStartUtc As Date
    Private _itemsInSession As Integer
    Private _correctItems As Integer
    Private _sessionChars As Integer
    Private _textWords As List(Of String)
    Private ReadOnly _random As New Random()

    ' Keying: the marks and inside pauses of the character being keyed, the characters so far.
    Private _seededDitUs As Double
    Private ReadOnly _marksUs As New List(Of Double)
    Private ReadOnly _insidePausesUs As New List(Of Double)
    Private ReadOnly _keyedText As New Text.StringBuilder()
    Private ReadOnly _keyed As New List(Of ClassTrainerKeyingAnalysis.KeyedCharacter)
    Private _keyedElements As Integer

    ''' <summary>The characters a drill session practises; Nothing for the lesson.</summary>
    Public Property DrillCharacters As List(Of Char)
    ''' <summary>The text file whose words the Advanced Trainer asks; "" for character groups.</summary>
    Public Property TextFileName As String = ""

    Public ReadOnly Property Profile As ClassTrainerProfile
        Get
            Return _profile
        End Get
    End Property

    Public ReadOnly Property MorsePlayer As ClassMorsePlayer
        Get
            Return _player
        End Get
    End Property

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _isRunning
        End Get
    End Property

    Public ReadOnly Property CurrentPrompt As TrainerPrompt
        Get
            Return _prompt
        End Get
    End Property

    ''' <summary>The answers scored in this session.</summary>
    Public ReadOnly Property ItemsInSession As Integer
        Get
            Return _itemsInSession
        End Get
    End Property

    Public ReadOnly Property SessionAggregate As ClassTrainerSessionAggregate
        Get
            Return _aggregate
        End Get
    End Property

    ''' <summary>The characters read from the paddle for the current prompt.</summary>
    Public ReadOnly Property KeyingDecodedText As String
        Get
            Return _keyedText.ToString()
        End Get
    End Property

    ''' <summary>The keying review of the session's keyed characters.</summary>
    Public ReadOnly Property KeyingSummary As ClassTrainerKeyingAnalysis.KeyingSummary
        Get
            Return ClassTrainerKeyingReviewModel.Summary(_aggregate.Items)
        End Get
    End Property

    Public Sub Initialize(profile As ClassTrainerProfile)
        _profile = If(profile, New ClassTrainerProfile())
        RefreshAudioSource()
    End Sub

    ''' <summary>Takes the tone and volume of the profile's settings.</summary>
    Public Sub RefreshAudioSource()
        If _profile Is Nothing Then Return
        _player.Frequency = _profile.Settings.ToneHz
        _player.Volume = _profile.Settings.PcVolume
    End Sub

    ''' <summary>Reads keyed marks at the keyer's speed.</summary>
    Public Function SeedDecoderFromWpm(wpm As Integer) As Double
        If wpm > 0 Then _seededDitUs = 1200000.0 / wpm
        Return _seededDitUs
    End Function

    Public Sub ClearKeyerWpmSeed()
        _seededDitUs = 0
    End Sub

    Private ReadOnly Property DitUs As Double
        Get
            If _seededDitUs > 0 Then Return _seededDitUs
            Return 1200000.0 / Math.Max(5, If(_profile?.Settings.WpmChar, 20))
        End Get
    End Property

    Public Sub StartSession()
        If _profile Is Nothing Then Initialize(Nothing)
        _selector.Reset()
        _aggregate.Reset()
        _itemsInSession = 0
        _correctItems = 0
        _sessionChars = 0
        _sessionStartUtc = Date.UtcNow
        _textWords = LoadTextWords()
        _isRunning = True
        NewPrompt()
    End Sub

    ''' <summary>Ends the session now; a session with answers is recorded as it stands.</summary>
    Public Sub StopSession()
        If Not _isRunning Then Return
        FinishSession()
    End Sub

    ''' <summary>The next prompt, or the end of the session once its items are answered. The
    ''' Advanced Trainer hands in the prompt it built (words, callsigns, drill groups).</summary>
    Public Sub NextItem(Optional promptText As String = Nothing)
        If Not _isRunning Then Return
        If _itemsInSession >= Math.Max(1, _profile.Settings.ItemsPerSession) Then
            FinishSession()
        Else
            NewPrompt(promptText)
        End If
    End Sub

    ''' <summary>Shows the answer to the current prompt: it counts as an item, unscored.</summary>
    Public Sub RevealAnswer()
        If Not _isRunning OrElse _prompt Is Nothing OrElse _promptAnswered Then Return
        _promptAnswered = True
        Dim evaluation As New TrainerEvaluation With {
            .ExpectedText = _prompt.Text, .WasRevealed = True,
            .DiffColumns = ClassTrainerCopyDiff.Compute(_prompt.Text, _prompt.Text)}
        _itemsInSession += 1
        _aggregate.Add(evaluation)
        RaiseEvent EvaluationComplete(Me, evaluation)
    End Sub

    Public Sub MarkPromptStartNow()
        _promptStartTime = Date.UtcNow
    End Sub

    Public Async Function PlayCurrentPromptAsync(prepareBluetooth As Boolean) As Task
        Dim prompt = _prompt
        If prompt Is Nothing Then Return
        RaiseEvent AudioPlaybackStarted(Me)
        Try
            Await _player.PlayTextAsync(prompt.Text, _profile.Settings.WpmChar, _profile.Settings.WpmEffective, prepareBluetooth)
        Finally
            If prompt Is _prompt Then MarkPromptStartNow()
            RaiseEvent AudioPlaybackEnded(Me)
        End Try
    End Function

    ''' <summary>Scores an answer to the current prompt, once per prompt.</summary>
    Public Sub SubmitAnswer(answer As String, Optional inputMethod As String = "Typing")
        If Not _isRunning OrElse _prompt Is Nothing OrElse _promptAnswered Then Return
        _promptAnswered = True
        Dim expected = _prompt.Text
        Dim actual = If(answer, "").Trim().ToUpperInvariant()
        Dim columns = ClassTrainerCopyDiff.Compute(expected, actual)
        Dim evaluation As New TrainerEvaluation With {
            .ExpectedText = expected, .ActualText = actual, .InputMethod = inputMethod,
            .DiffColumns = columns, .IsCorrect = ClassTrainerCopyDiff.ErrorCount(columns) = 0,
            .KeyedCharacters = If(inputMethod = "Keying", New List(Of ClassTrainerKeyingAnalysis.KeyedCharacter)(_keyed), Nothing)}
        Dim responseMs = Math.Max(0.0, (Date.UtcNow - _promptStartTime).TotalMilliseconds)
        For Each column In columns
            If column.State = ClassTrainerCopyDiff.CopyDiffState.Extra Then Continue For
            _profile.GetOrCreateSymbol(column.SentChar.ToString()).Record(column.State = ClassTrainerCopyDiff.CopyDiffState.Correct, responseMs)
            If column.State = ClassTrainerCopyDiff.CopyDiffState.Substituted Then
                _profile.RecordConfusion(column.SentChar.ToString(), column.AnswerChar.ToString())
            End If
        Next
        _itemsInSession += 1
        If evaluation.IsCorrect Then _correctItems += 1
        _aggregate.Add(evaluation)
        RaiseEvent EvaluationComplete(Me, evaluation)
    End Sub

    ''' <summary>
    ''' One edge from the paddle: timingType 0 ends a mark of durationUs, 1 ends a pause (the
    ''' key goes down again). A pause of 1½ dots or more ends the character; the answer is
    ''' scored once it holds as many characters as the prompt.
    ''' </summary>
    Public Sub FeedTxEdge(timingType As Integer, durationUs As Double)
        If Not _isRunning OrElse _prompt Is Nothing OrElse durationUs <= 0 Then Return
        If timingType = 0 Then
            _marksUs.Add(durationUs)
            _keyedElements += 1
            RaiseEvent KeyingElementReceived(Me, _keyedElements, _prompt.MorsePattern.Replace(" ", "").Length)
        ElseIf _marksUs.Count > 0 Then
            If durationUs >= DitUs * 1.5 Then
                EndKeyedCharacter(durationUs, durationUs >= DitUs * 5)
            Else
                _insidePausesUs.Add(durationUs)
            End If
        End If
    End Sub

    ''' <summary>Ends the keyed answer after the keying timeout: the last character counts and the
    ''' answer is scored.</summary>
    Public Sub FinishKeyedAnswer()
        If _marksUs.Count > 0 Then EndKeyedCharacter(0, True)
        If _keyedText.Length > 0 Then SubmitAnswer(_keyedText.ToString(), "Keying")
    End Sub

    Private Sub EndKeyedCharacter(pauseAfterUs As Double, isWord As Boolean)
        Dim pattern = String.Concat(_marksUs.Select(Function(m) If(m <= DitUs * 2, "."c, "-"c)))
        Dim c As Char
        Dim decoded = If(ClassTrainerTxDecoder.TryGetCharacterByPattern(pattern, c), c.ToString(), "*")
        Dim index = _keyedText.Length
        Dim expected = If(index < _prompt.Text.Length, _prompt.Text(index), " "c)
        _keyed.Add(ClassTrainerKeyingAnalysis.Analyze(expected, _marksUs.ToList(), _insidePausesUs.ToList(), pauseAfterUs, isWord,
                                                       "", decoded, DitUs, DitUs * 2))
        _keyedText.Append(decoded)
        _marksUs.Clear()
        _insidePausesUs.Clear()
        If _keyedText.Length >= _prompt.Text.Length Then SubmitAnswer(_keyedText.ToString(), "Keying")
    End Sub

    ''' <summary>Stops the sound; the engine stays usable.</summary>
    Public Sub Cleanup()
        _isRunning = False
        Try
            _player.StopPlayback()
        Catch
        End Try
    End Sub

    Private Sub NewPrompt(Optional promptText As String = Nothing)
        Dim text As String
        If Not String.IsNullOrWhiteSpace(promptText) Then
            text = promptText.Trim().ToUpperInvariant()
        ElseIf _textWords IsNot Nothing AndAlso _textWords.Count > 0 Then
            text = _textWords(_random.Next(_textWords.Count))
        Else
            Dim chars As New Text.StringBuilder()
            Dim drill = DrillCharacters
            For i = 1 To Math.Max(1, _profile.Settings.NumberOfCharacters)
                If _sessionChars = 0 AndAlso drill IsNot Nothing AndAlso drill.Count > 0 Then
                    chars.Append(CalibrationCharacter(drill))
                Else
                    chars.Append(_selector.SelectNext(_profile, drill))
                End If
                _sessionChars += 1
            Next
            text = chars.ToString()
        End If
        _prompt = New TrainerPrompt With {.Text = text, .MorsePattern = ClassCwIntentParser.ElementsForText(text)}
        _promptAnswered = False
        _promptStartTime = Date.UtcNow
        _marksUs.Clear()
        _insidePausesUs.Clear()
        _keyedText.Clear()
        _keyed.Clear()
        _keyedElements = 0
        RaiseEvent PromptReady(Me, _prompt)
    End Sub

    ''' <summary>A drill opens with a character of the lesson that is not drilled, so the first
    ''' answer calibrates the reading before the weak characters come.</summary>
    Private Function CalibrationCharacter(drill As IList(Of Char)) As Char
        Dim active = ClassTrainerKochLogic.GetActiveCharacters(_profile)
        Dim known = active.Where(Function(c) Not drill.Contains(c)).ToList()
        Return If(known.Count > 0, known(0), active(0))
    End Function

    ''' <summary>The words of the chosen text file (upper case, known characters only); Nothing
    ''' without one.</summary>
    Private Function LoadTextWords() As List(Of String)
        Dim name = If(TextFileName, "").Trim()
        If name.Length = 0 Then Return Nothing
        Dim path = If(IO.Path.IsPathRooted(name), name, IO.Path.Combine(ClassAppDataPaths.GetRoot(), "Texts", name))
        If Not IO.File.Exists(path) Then Return Nothing
        Dim lettersOnly = _profile.Settings.AdvancedLettersOnly
        Return IO.File.ReadAllText(path).ToUpperInvariant().
            Split(New Char() {" "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(w) New String(w.Where(Function(c) If(lettersOnly, c >= "A"c AndAlso c <= "Z"c, ClassTrainerTxDecoder.IsKnownCharacter(c))).ToArray())).
            Where(Function(w) w.Length > 0).ToList()
    End Function

    ''' <summary>Records the session in the profile (when it scored anything), keeps a passed
    ''' session as the Next Lesson offer, moves a qualified profile on, and reports the end.</summary>
    Private Sub FinishSession()
        _isRunning = False
        Dim items = _itemsInSession
        If items > 0 Then
            Dim settings = _profile.Settings
            Dim minutes = (Date.UtcNow - _sessionStartUtc).TotalMinutes
            Dim isDrill = DrillCharacters IsNot Nothing AndAlso DrillCharacters.Count > 0
            _profile.SessionHistory.Add(New TrainerSessionEntry With {
                .EndedUtc = Date.UtcNow, .ItemsCompleted = items, .CorrectItems = _correctItems,
                .Accuracy = _correctItems / CDbl(items), .WpmChar = settings.WpmChar, .WpmEffective = settings.WpmEffective,
                .NumberOfCharacters = settings.NumberOfCharacters, .DurationMinutes = minutes, .TextFileName = If(TextFileName, ""),
                .IsDrill = isDrill, .TotalCharacters = _aggregate.TotalTargetChars, .CorrectCharacters = _aggregate.CorrectTargetChars,
                .BestStreak = _aggregate.BestStreak, .CharStats = _aggregate.BuildSessionCharStats(), .ErrorPairs = _aggregate.BuildErrorPairs()})
            _profile.LastSessionUtc = Date.UtcNow
            _profile.Stats.TotalTrainingTimeMinutes += minutes
            If Not isDrill AndAlso items >= MinItemsForPass AndAlso _aggregate.CharacterAccuracy >= settings.MinAccuracyToAdvance Then
                _profile.ReadyToAdvance = True
                ClassTrainerKochLogic.TryAdvance(_profile)
            End If
            ClassTrainerProfileStore.Save(_profile)
        End If
        RaiseEvent SessionComplete(Me, items)
    End Sub

End Class
End Namespace
