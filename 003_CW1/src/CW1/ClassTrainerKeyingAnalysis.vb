Namespace CW1
Public Class ClassTrainerKeyingAnalysis
    'In dits (not seconds). Inside a character, a pause between symbols of up to 1½ dits is normal. From here on the decoder splits the character.
    Private Const CharacterPauseDits As Double = 1.5
    'From this length on, a pause is a real pause between words.
    Private Const WordPauseDits As Double = 5.0
    'An inside pause this much longer than every other inside pause means a character was split in two.
    Private Const SplitPauseRatio As Double = 1.25

    'Tool tip texts for the three row colors of the diagram legend.
    'Relaxed decoding is on, so the character counts although the keying is uneven.
    Public Const BadgeToolTip As String = "Counts because Relaxed decoding is on."
    'Relaxed decoding is off, so this is how the raw keying reads.
    Public Const ReadingToolTip As String = "Your keying with Relaxed decoding off."
    'Your own durations and pauses.
    Public Const YoursToolTip As String = "Your keying."

    'Tile title for the ideal timing of a character.
    Public Shared Function IdealToolTip(c As Char) As String
        Return $"{c} at your speed."
    End Function

    'One decimal, culture independent: "2.5".
    Public Shared Function FormatDots(dots As Double) As String
        Return dots.ToString("0.0", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    'Kind of one element of your keying.
    Public Enum ElementKind
        Dot
        Dash
        Pause
    End Enum

    'What is wrong with a single element. None = fine.
    Public Enum KeyingFault
        None
        ShortDash
        LongDot
        LongPauseInside
        ShortPauseBetweenCharacters
        ShortPauseBetweenWords
    End Enum

    'One element of your keying with its real duration and its ideal duration, and at most one fault.
    Public Class TimedElement
        'Dot, Dash or Pause.
        Public Property Kind As ElementKind
        'What you did, in dits.
        Public Property Dots As Double
        'What it should be: 1 for a dot or a pause inside a character, 3 for a dash or a pause between characters, 7 between words.
        Public Property IdealDots As Double
        'What is wrong with this element.
        Public Property Fault As KeyingFault
        'The element's line with its length, and the fault if there is one.
        Public Property ToolTip As String = ""
        'How long it lasted.
        Public Property DurationUs As Double
    End Class

    'One character with real timing. Expected is what you should have keyed, Decoded and IsCorrect come from the decoder, Ideal is the timing of the right character at your speed, Yours is your own timing with your own faults, so both can be read together.
    Public Class KeyedCharacter
        Public Property Expected As Char
        Public Property Decoded As String = ""
        Public Property IsCorrect As Boolean
        Public Property Reading As String = ""
        Public Property Ideal As New List(Of TimedElement)
        Public Property Yours As New List(Of TimedElement)
        'One line explaining why the character was heard wrong, empty if there is no such explanation.
        Public Property Explanation As String = ""
        'The pause after the letter in dots, and whether that is a word gap or just to the next character.
        Public Property PauseAfterDots As Double
        Public Property PauseAfterIsWord As Boolean
        'The faults of this character in words, used to group the statistics by reason.
        Public Property FaultPhrases As New List(Of String)

        'The character counts as right, yet read without Relaxed decoding your keying gives something else.
        Public ReadOnly Property IsUneven As Boolean
            Get
                ' Spaces are removed so that a one-character reading compares directly with
                ' Expected.
                Return IsCorrect AndAlso Reading.Replace(" ", "") <> Expected.ToString()
            End Get
        End Property

        'Your timing left one or more faults.
        Public ReadOnly Property HasFaults As Boolean
            Get
                Return Yours.Any(Function(e) e.Fault <> KeyingFault.None)
            End Get
        End Property

        'Tool tip for a marker in the result (touch=true for touch).
        Public Function MarkerToolTip(Optional touch As Boolean = False) As String
            Return $"Also heard as {Reading}. {If(touch, "Tap", "Click")} to see why."
        End Function
    End Class

    'All keyed characters since the last reset, counted into one summary: dot and dash lengths, pauses inside characters, between characters and between words, faults, and the right characters keyed unevenly.
    Public Class KeyingSummary
        'Tool tip bases of the summary rows.
        Public Const DashToDotToolTipBase As String = "Dash length to dot. Should be 1 : 3."
        Public Const InsideToolTipBase As String = "Should be 1 dot."
        Public Const BetweenToolTipBase As String = "Should be 3 dots."
        Public Const WordsToolTipBase As String = "Should be 7 dots."
        'From the dot length:
        Public Const SpeedToolTip As String = "From your dot length."
        'Uneven characters count only with Relaxed decoding.
        Public Const UnevenToolTip As String = "Counted only because Relaxed decoding is on."

        Private ReadOnly _dotUs As New List(Of Double)
        Private ReadOnly _dashUs As New List(Of Double)
        Private ReadOnly _inside As New List(Of Double)
        Private ReadOnly _between As New List(Of Double)
        Private ReadOnly _words As New List(Of Double)
        Private ReadOnly _faults As New Dictionary(Of KeyingFault, Integer)
        Private ReadOnly _unevenTimes As New Dictionary(Of Char, Integer)
        Private ReadOnly _uneven As New Dictionary(Of Char, List(Of String))

        'Letters keyed correctly.
        Public Property CorrectKeyed As Integer
        'Of them heard uneven (only with Relaxed decoding on).
        Public Property CorrectUneven As Integer

        Public Sub Reset()
            _dotUs.Clear()
            _dashUs.Clear()
            _inside.Clear()
            _between.Clear()
            _words.Clear()
            _faults.Clear()
            _uneven.Clear()
            _unevenTimes.Clear()
            CorrectKeyed = 0
            CorrectUneven = 0
        End Sub

        'Any dash or dot counted yet.
        Public ReadOnly Property HasData As Boolean
            Get
                ' Only marks count as data; pauses alone do not.
                Return _dotUs.Count + _dashUs.Count > 0
            End Get
        End Property

        'Count one keyed letter. Wrong letters only add their timing and faults.
        Public Sub Add(c As KeyedCharacter)
            If c Is Nothing OrElse c.Yours.Count = 0 Then Return
            For Each e In c.Yours
                Select Case e.Kind
                    Case ElementKind.Dot : _dotUs.Add(e.DurationUs)
                    Case ElementKind.Dash : _dashUs.Add(e.DurationUs)
                    Case Else
                        Select Case e.Fault
                            ' Skipping this case is required. The same pause is added to _words or
                            ' _between from PauseAfterDots below, and counting it here as well
                            ' would count it twice.
                            Case KeyingFault.ShortPauseBetweenWords
                                'Already counted below as the pause after the letter.
                            Case KeyingFault.ShortPauseBetweenCharacters
                                _between.Add(e.Dots)
                            Case Else
                                ' Normal inside pauses and LongPauseInside both land here. A pause
                                ' marked as a split goes to _between instead, so it is judged
                                ' against 3 dots.
                                _inside.Add(e.Dots)
                        End Select
                End Select
                ' Faults are counted per element, including those of wrong characters.
                If e.Fault <> KeyingFault.None Then _faults(e.Fault) = If(_faults.ContainsKey(e.Fault), _faults(e.Fault), 0) + 1
            Next
            If c.PauseAfterDots > 0 Then
                If c.PauseAfterIsWord Then
                    _words.Add(c.PauseAfterDots)
                Else
                    _between.Add(c.PauseAfterDots)
                End If
            End If
            If c.IsCorrect Then
                CorrectKeyed += 1
                If c.IsUneven Then
                    CorrectUneven += 1
                    If Not _uneven.ContainsKey(c.Expected) Then _uneven(c.Expected) = New List(Of String)
                    'Count how often the letter was uneven and collect its fault phrases.
                    _unevenTimes(c.Expected) = If(_unevenTimes.ContainsKey(c.Expected), _unevenTimes(c.Expected), 0) + 1
                    ' The "uneven" fallback guarantees a non-empty phrase list, which First() in
                    ' MostOftenUneven relies on. _uneven and _unevenTimes always get the same keys
                    ' together, because MostOftenUneven looks up one by the keys of the other.
                    _uneven(c.Expected).AddRange(If(c.FaultPhrases.Count > 0, c.FaultPhrases, New List(Of String) From {"uneven"}))
                End If
            End If
        End Sub

        'Average dash length to average dot length, ideally 3.
        Public ReadOnly Property DashToDot As Double
            Get
                ' This is 0 when either dots or dashes are missing, which the text shows as "–"
                ' and the score shows as 0.
                Return If(_dotUs.Count = 0 OrElse _dashUs.Count = 0, 0.0,
                          _dashUs.Average() / _dotUs.Average())
            End Get
        End Property

        'Gaps inside characters, between characters and between words, 1, 3 and 7 dots ideal.
        Public ReadOnly Property InsideDots As Double
            Get
                Return If(_inside.Count = 0, 0.0, _inside.Average())
            End Get
        End Property

        Public ReadOnly Property BetweenDots As Double
            Get
                Return If(_between.Count = 0, 0.0, _between.Average())
            End Get
        End Property

        Public ReadOnly Property WordDots As Double
            Get
                Return If(_words.Count = 0, 0.0, _words.Average())
            End Get
        End Property

        Public ReadOnly Property Wpm As Integer
            Get
                ' 1,200,000 µs divided by the dot length gives words per minute. Example: a 60,000
                ' µs dot gives 20 WPM.
                Return If(_dotUs.Count = 0, 0, ClassTrainerKeyingAnalysis.RoundHalfUp(1200000.0 / _dotUs.Average()))
            End Get
        End Property

        'How near was your keying to the ideal ratio 1:3 and to 1, 3 and 7 dots? 100 points = ideal.
        Public ReadOnly Property DashToDotScore As Integer
            Get
                Return ClassTrainerKeyingAnalysis.Score(DashToDot, 3.0)
            End Get
        End Property

        Public ReadOnly Property InsideScore As Integer
            Get
                Return MeanScore(_inside, 1.0)
            End Get
        End Property

        Public ReadOnly Property BetweenScore As Integer
            Get
                Return MeanScore(_between, 3.0)
            End Get
        End Property

        Public ReadOnly Property WordScore As Integer
            Get
                Return MeanScore(_words, 7.0)
            End Get
        End Property

        Public ReadOnly Property HasBetween As Boolean
            Get
                Return _between.Count > 0
            End Get
        End Property

        Public ReadOnly Property HasWords As Boolean
            Get
                Return _words.Count > 0
            End Get
        End Property

        'Score of a row: the mean of the scores of each value against the ideal. 0 until there is a reading.
        Private Shared Function MeanScore(values As List(Of Double), ideal As Double) As Integer
            ' This is the mean of the per-value scores, not the score of the mean. Example, ideal
            ' 1: values 1.0 and 2.0 score 100 and 28, mean 64. Their mean of 1.5 alone would score
            ' 68.
            Return If(values.Count = 0, 0, ClassTrainerKeyingAnalysis.RoundHalfUp(values.Average(Function(v) ClassTrainerKeyingAnalysis.Score(v, ideal))))
        End Function

        Public ReadOnly Property DashToDotText As String
            Get
                ' Written as Not (x > 0), so 0, negatives and NaN all show as a dash.
                Return If(Not (DashToDot > 0), "–", "1 : " & ClassTrainerKeyingAnalysis.FormatDots(DashToDot))
            End Get
        End Property

        Public Shared Function DotsText(value As Double) As String
            Return If(Not (value > 0), "–", ClassTrainerKeyingAnalysis.FormatDots(value) & " dots")
        End Function

        Public ReadOnly Property WpmText As String
            Get
                Return If(Wpm <= 0, "–", $"{Wpm} WPM")
            End Get
        End Property

        'The uneven count as "8 of 13".
        Public ReadOnly Property UnevenText As String
            Get
                Return $"{CorrectUneven} of {CorrectKeyed}"
            End Get
        End Property

        'A row's score behind its tool tip: "Score 87/100.". With no reading there is no score, the tool tip stays as is.
        Public Shared Function WithScore(baseText As String, rowScore As Integer, hasValue As Boolean) As String
            Return If(hasValue, $"{baseText} Score {rowScore}/100.", baseText)
        End Function


        'The most common faults across your keying with how often they occurred.
        Public Function TopFaults(count As Integer) As List(Of (Phrase As String, Times As Integer))
            ' Equal counts are ordered by the enum order of the fault. A count larger than the
            ' number of faults just returns fewer entries.
            Return _faults.OrderByDescending(Function(kv) kv.Value) _
                   .ThenBy(Function(kv) kv.Key) _
                   .Take(count) _
                   .Select(Function(kv) (FaultName(kv.Key), kv.Value)) _
                   .ToList()
        End Function

        'The letters most often keyed uneven, one line each with the times and the most common fault, e.g. "K, 14×: long last dot.".
        Public Function MostOftenUneven(count As Integer) As List(Of String)
            ' Equal counts are ordered by character, and equal phrase counts are ordered
            ' ordinally.
            Return _uneven.OrderByDescending(Function(kv) _unevenTimes(kv.Key)) _
                   .ThenBy(Function(kv) kv.Key) _
                   .Take(count) _
                   .Select(Function(kv)
                               Return $"{kv.Key}, {_unevenTimes(kv.Key)}×: " &
                                      kv.Value.GroupBy(Function(p) p) _
                                      .OrderByDescending(Function(g) g.Count()) _
                                      .ThenBy(Function(g) g.Key, StringComparer.Ordinal) _
                                      .First().Key & "."
                           End Function) _
                   .ToList()
        End Function

        'The name of a fault in plain language.
        Public Shared Function FaultName(f As KeyingFault) As String
            Select Case f
                Case KeyingFault.ShortDash : Return "Short dashes"
                Case KeyingFault.LongDot : Return "Long dots"
                Case KeyingFault.LongPauseInside : Return "Long pauses inside characters"
                Case KeyingFault.ShortPauseBetweenCharacters : Return "Short pauses between characters"
                Case KeyingFault.ShortPauseBetweenWords : Return "Short pauses between words"
                Case Else : Return ""
            End Select
        End Function
    End Class

    'Reads your keying like the decoder would hear it: marks up to the cutoff are dots, longer ones dashes, and pauses of 1½ dits or more split characters.
    'When that reading differs from the character while Relaxed decoding heard it right (K→AN), the character is uneven.
    Public Shared Function Analyze(expected As Char,
                                   marksUs As IList(Of Double),
                                   insidePausesUs As IList(Of Double),
                                   pauseAfterUs As Double,
                                    pauseAfterIsWord As Boolean,
                                    wordPair As String,
                                    decoded As String,
                                    ditUs As Double,
                                    cutoffUs As Double) As KeyedCharacter
        Dim toDot = Function(us As Double) us / ditUs
        Dim result As New KeyedCharacter With {
            .Expected = expected,
            .Decoded = If(decoded, ""),
            .IsCorrect = Not String.IsNullOrEmpty(decoded) AndAlso decoded = expected.ToString(),
            .PauseAfterIsWord = pauseAfterIsWord
        }
        If ditUs <= 0 OrElse marksUs Is Nothing OrElse marksUs.Count = 0 Then Return result
        Dim insidePause = If(insidePausesUs, New List(Of Double)())
        Dim pauseAt = Function(i As Integer) As Double
                          ' A missing inside pause counts as 0. It therefore never splits a
                          ' character and never raises a pause fault.
                          Return If(i < insidePause.Count, insidePause(i), 0.0)
                      End Function
        ' A mark exactly at the cutoff still counts as a dot.
        Dim markMine As Char() = marksUs.Select(Function(m As Double) If(m <= cutoffUs, "."c, "-"c)).ToArray()

        'What you heard back by your grouping: marks into characters, split at pauses of 1½ dits or more.
        Dim bricks As New List(Of String)
        Dim brick As New System.Text.StringBuilder()
        For i As Integer = 0 To markMine.Length - 1
            ' Pause i − 1 lies between mark i − 1 and mark i.
            If i > 0 AndAlso toDot(pauseAt(i - 1)) >= CharacterPauseDits Then
                bricks.Add(brick.ToString())
                brick.Clear()
            End If
            brick.Append(markMine(i))
        Next
        bricks.Add(brick.ToString())
        result.Reading = String.Join(" ", bricks.Select(AddressOf CharacterOf))

        'Reference: your letter at your speed.
        Dim idealPattern = ClassTrainerTxDecoder.GetPattern(expected)
        ' When you key this character correctly compare it against what you should have keyed, so that a mis-shaped element (you keyed a dash as
        ' dots while Relaxed decoding heard the character right) is still checked. When you key it wrong compare against what you actually keyed:
        Dim markPattern = If(result.IsCorrect AndAlso idealPattern.Length = marksUs.Count, idealPattern.ToCharArray(), markMine)
        ' Ideal timeline: 1 for a dot, 3 for a dash, and a 1-dot pause only between marks.
        ' Example: dash, dot, dash gives 3, 1, 1, 1, 3.
        For i As Integer = 0 To idealPattern.Length - 1
            If i > 0 Then result.Ideal.Add(New TimedElement With {.Kind = ElementKind.Pause, .Dots = 1, .IdealDots = 1})
            Dim w = If(idealPattern(i) = "."c, 1.0, 3.0)
            result.Ideal.Add(New TimedElement With {.Kind = If(idealPattern(i) = "."c, ElementKind.Dot, ElementKind.Dash), .Dots = w, .IdealDots = w})
        Next

        'Then the inside pauses, assigned to the marks.
        'Two characters run together when one inside pause is clearly longer than all others but still shorter than a character pause: that pause should have been 3 dits.
        Dim splitAfter = -1
        Dim splitLeft = ""
        Dim splitRight = ""
        ' Split detection runs only for a wrong character with more marks than the ideal and at
        ' least one inside pause. Pauses past the last mark gap are ignored because the loop
        ' bounds use marks minus one.
        If Not result.IsCorrect AndAlso marksUs.Count > idealPattern.Length AndAlso insidePause.Count >= 1 Then
            Dim longest = 0
            ' Index 0 is the starting guess, so on equal lengths the earliest pause wins.
            For i As Integer = 1 To Math.Min(insidePause.Count, marksUs.Count - 1) - 1
                If insidePause(i) > insidePause(longest) Then longest = i
            Next
            Dim others = True
            For i As Integer = 0 To Math.Min(insidePause.Count, marksUs.Count - 1) - 1
                ' The longest pause must be at least 1.25 times every other pause. A tie fails
                ' this test, since x < x × 1.25. With a single pause there is nothing to compare,
                ' so it passes. Example: pauses of 1.0, 1.3 and 1.0 dits pass, because 1.3 ≥ 1.25.
                If i <> longest AndAlso insidePause(longest) < insidePause(i) * SplitPauseRatio Then others = False
            Next
            Dim lc = CharacterOf(New String(markMine, 0, longest + 1))
            Dim rc = CharacterOf(New String(markMine, longest + 1, markMine.Length - longest - 1))
            ' Pauses of 1½ dits or more already split the reading, so this only catches shorter
            ' ones. Both halves must be known characters; the right half is never empty, because
            ' longest is below marks minus one.
            If others AndAlso toDot(insidePause(longest)) < CharacterPauseDits AndAlso lc <> "*" AndAlso rc <> "*" Then
                splitAfter = longest
                splitLeft = lc
                splitRight = rc
                result.Explanation = $"{lc} and {rc} run together: pause {FormatDots(toDot(insidePause(longest)))} dots (should be 3)."
            End If
        End If
        For i As Integer = 0 To marksUs.Count - 1
            If i > 0 Then
                Dim pause = pauseAt(i - 1)
                Dim pauseDots = toDot(pause)
                Dim el As New TimedElement With {.Kind = ElementKind.Pause, .Dots = pauseDots, .IdealDots = 1, .DurationUs = pause}
                ' The pause chosen as the split is judged against 3 dots rather than 1, and it is
                ' counted as a short pause between characters.
                If i - 1 = splitAfter Then
                    el.IdealDots = 3.0
                    el.Fault = KeyingFault.ShortPauseBetweenCharacters
                    el.ToolTip = $"Pause {FormatDots(pauseDots)} dots (should be 3): {splitLeft} and {splitRight} run together."
                    result.FaultPhrases.Add("too short a pause before the next character")
                ElseIf pauseDots >= CharacterPauseDits Then
                    el.Fault = KeyingFault.LongPauseInside
                    el.ToolTip = $"Pause {FormatDots(pauseDots)} dots (should be 1): splits {expected} into {result.Reading}."
                    ' The ordinal names the mark that follows the pause.
                    result.FaultPhrases.Add($"long pause before the {Ordinal(i, marksUs.Count)} {KindName(markPattern(i))}")
                Else
                    el.ToolTip = $"Pause {FormatDots(pauseDots)} dots (should be 1)."
                End If
                result.Yours.Add(el)
            End If
            Dim markDots = toDot(marksUs(i))
            Dim isDash = markPattern(i) = "-"c
            Dim e As New TimedElement With {.Kind = If(isDash, ElementKind.Dash, ElementKind.Dot), .Dots = markDots, .IdealDots = If(isDash, 3.0, 1.0), .DurationUs = marksUs(i)}
            ' A dash was expected, but the mark is no longer than the cutoff, so the decoder hears
            ' a dot.
            If isDash AndAlso markMine(i) = "."c Then
                e.Fault = KeyingFault.ShortDash
                e.ToolTip = $"Dash {FormatDots(markDots)} dots (should be 3): {expected} becomes {result.Reading}."
                result.FaultPhrases.Add($"short {Ordinal(i, marksUs.Count)} dash")
            ElseIf Not isDash AndAlso markMine(i) = "-"c Then
                e.Fault = KeyingFault.LongDot
                e.ToolTip = $"Dot {FormatDots(markDots)} dots (should be 1): {expected} becomes {result.Reading}."
                result.FaultPhrases.Add($"long {Ordinal(i, marksUs.Count)} dot")
            Else
                e.ToolTip = $"{If(isDash, "Dash", "Dot")} {FormatDots(markDots)} dots (should be {If(isDash, 3, 1)})."
            End If
            result.Yours.Add(e)
        Next

        'Last, the pause after the letter: a word gap shorter than 5 dots is too short and runs the words together.
        If pauseAfterUs > 0 Then
            result.PauseAfterDots = toDot(pauseAfterUs)
            ' Only word gaps below 5 dits are flagged. A short pause before the next character of
            ' the same word gets no element here.
            If pauseAfterIsWord AndAlso result.PauseAfterDots < WordPauseDits Then
                result.Yours.Add(New TimedElement With {.Kind = ElementKind.Pause, .Dots = result.PauseAfterDots, .IdealDots = 7, .DurationUs = pauseAfterUs, .Fault = KeyingFault.ShortPauseBetweenWords, .ToolTip = $"Pause {FormatDots(result.PauseAfterDots)} dots (should be 7): {wordPair} run together."})
                result.FaultPhrases.Add("too short a pause before the next word")
            End If
        End If
        Return result
    End Function

    'Pattern to letter, "*" for unknown.
    Private Shared Function CharacterOf(pattern As String) As String
        Dim c As Char
        Return If(ClassTrainerTxDecoder.TryGetCharacterByPattern(pattern, c), c.ToString(), "*")
    End Function

    'Ordinal wording of a position among the marks: "first", ..., "last".
    Private Shared Function Ordinal(index As Integer, count As Integer) As String
        ' "last" takes precedence over the position name, while a single mark is "first".
        ' Positions past the eighth read "9th", "10th" and so on.
        If index = count - 1 AndAlso count > 1 Then Return "last"
        Dim names = {"first", "second", "third", "fourth", "fifth", "sixth", "seventh", "eighth"}
        Return If(index < names.Length, names(index), $"{index + 1}th")
    End Function

    'Kind to the word used in fault texts.
    Private Shared Function KindName(kind As Char) As String
        Return If(kind = "-"c, "dash", "dot")
    End Function

    'Half up: .5 always rounds up, never to the even number.
    Public Shared Function RoundHalfUp(value As Double) As Integer
        ' Example: 86.5 becomes 87. For negative values Floor still moves up, so −2.5 becomes −2.
        Return CInt(Math.Floor(value + 0.5))
    End Function

    'How was your keying against the ideal?
    'To a score 0 to 100, the ideal as 100: within 10% of the ideal nothing is deducted, more costs 80 points per 100% distance.
    Public Shared Function Score(actual As Double, ideal As Double) As Integer
        ' A missing reading comes in as 0, so an empty row or a 0 ratio scores 0.
        If ideal <= 0 OrElse actual <= 0 Then Return 0
        Dim distance = Math.Abs(actual - ideal) / ideal
        ' Example: actual 3.6 against ideal 3 gives distance 0.2, a deduction of (0.2 − 0.1) × 80
        ' = 8, so the score is 92. At a distance of 1.35 or more the score bottoms out at 0 and
        ' never goes negative.
        Return RoundHalfUp(Math.Max(0, 100 - Math.Max(0, distance - 0.1) * 80))
    End Function

    'Marks the correct columns of the copy whose keyed character was uneven.
    Public Shared Sub MarkUneven(columns As List(Of ClassTrainerCopyDiff.CopyDiffColumn), keyed As IList(Of KeyedCharacter))
        If columns Is Nothing OrElse keyed Is Nothing Then Return
        For i As Integer = 0 To columns.Count - 1
            Dim column = columns(i)
            ' Only correct columns whose AnswerIndex falls inside keyed are marked.
            If column.State <> ClassTrainerCopyDiff.CopyDiffState.Correct OrElse column.AnswerIndex < 0 OrElse column.AnswerIndex >= keyed.Count OrElse Not keyed(column.AnswerIndex).IsUneven Then Continue For
            ' Assigning back to columns(i) keeps the change in the list even if the column is a
            ' value type.
            column.Uneven = True : columns(i) = column
        Next
    End Sub
End Class
End Namespace
