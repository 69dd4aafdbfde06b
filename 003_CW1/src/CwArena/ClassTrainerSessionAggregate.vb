' Collects the results of one copy-practice session. Add stores each evaluation as an item and,
' unless the answer was revealed, adds its diff columns to running totals, a streak counter and
' per-sent-character tallies. A tally holds how often each character was seen, how often it was
' copied correctly, and what it was wrongly copied as. The report methods only read this state.
' BuildSessionCharStats and GetCharacterRows pick each character's most frequent wrong answer,
' GetTopConfusions ranks sent/answer pairs, GetWeakCharacters filters characters by accuracy, and
' BuildErrorPairs lists failed or revealed items. Reset returns every counter and collection to
' its starting state.
Namespace CW1
Public Class ClassTrainerSessionAggregate
    Public Sub New()

    End Sub

    Public Class SessionItem
        Public Property ExpectedText As String = ""
        Public Property ActualText As String = ""
        Public Property IsCorrect As Boolean = False
        Public Property WasRevealed As Boolean = False

        Public Property KeyedCharacters As List(Of ClassTrainerKeyingAnalysis.KeyedCharacter) = New List(Of ClassTrainerKeyingAnalysis.KeyedCharacter)()
        Public Property Columns As List(Of ClassTrainerCopyDiff.CopyDiffColumn)
    End Class

    ''' <summary>
    ''' Per-sent-character tally. Seen counts Correct, Substituted and Missed columns, and Correct
    ''' counts only Correct ones. Confusions maps each wrong answer character to how many times it
    ''' was given.
    ''' </summary>
    Private Class CharAccumulator
        Public Seen As Integer = 0
        Public Correct As Integer = 0
        Public ReadOnly Confusions As New Dictionary(Of Char, Integer)
    End Class

    Private ReadOnly _items As New List(Of SessionItem)
    Private ReadOnly _charStats As New Dictionary(Of Char, CharAccumulator)

    ''' <summary>
    ''' Counts only sent characters from non-revealed items. Extra columns never add to this total.
    ''' </summary>
    Private _totalTargetChars As Integer = 0
    Private _correctTargetChars As Integer = 0
    Private _currentStreak As Integer = 0
    Private _bestStreak As Integer = 0

    Public ReadOnly Property Items As IReadOnlyList(Of SessionItem)
        Get
            Return _items
        End Get
    End Property

    Public ReadOnly Property TotalTargetChars As Integer
        Get
            Return _totalTargetChars
        End Get
    End Property

    Public ReadOnly Property CorrectTargetChars As Integer
        Get
            Return _correctTargetChars
        End Get
    End Property

    Public ReadOnly Property CharacterAccuracy As Double
        Get
            ' The zero guard covers an empty session or one where every item was revealed. For
            ' example, 9 correct out of 12 gives 0.75.
            If _totalTargetChars = 0 Then Return 0.0
            Return _correctTargetChars / CDbl(_totalTargetChars)
        End Get
    End Property

    Public ReadOnly Property BestStreak As Integer
        Get
            Return _bestStreak
        End Get
    End Property

    Public ReadOnly Property CurrentStreak As Integer
        Get
            Return _currentStreak
        End Get
    End Property

    Public Sub Reset()
        _items.Clear()
        _charStats.Clear()

        _totalTargetChars = 0
        _correctTargetChars = 0
        _currentStreak = 0
        _bestStreak = 0
    End Sub

    Public Sub Add(evaluation As TrainerEvaluation)
        If evaluation Is Nothing Then Exit Sub

        ' Prefers the diff columns the evaluation already carries and only computes them from the
        ' expected and actual text when none are supplied.
        Dim columns As List(Of ClassTrainerCopyDiff.CopyDiffColumn) =
            If(evaluation.DiffColumns, ClassTrainerCopyDiff.Compute(evaluation.ExpectedText, evaluation.ActualText))

        ' Keyed characters go into a new list, so later changes to the evaluation's list do not
        ' reach the stored item. A null list becomes an empty one.
        _items.Add(New SessionItem With {
            .ExpectedText = evaluation.ExpectedText,
            .ActualText = evaluation.ActualText,
            .IsCorrect = evaluation.IsCorrect,
            .WasRevealed = evaluation.WasRevealed,
            .Columns = columns,
            .KeyedCharacters = New List(Of ClassTrainerKeyingAnalysis.KeyedCharacter)(If(evaluation.KeyedCharacters, New List(Of ClassTrainerKeyingAnalysis.KeyedCharacter)()))
        })

        ' A revealed item is still stored, so it appears in BuildErrorPairs, but it breaks the
        ' streak and adds nothing to the character totals.
        If evaluation.WasRevealed Then
            _currentStreak = 0
            Exit Sub
        End If

        For Each column In columns
            Select Case column.State
                ' A correct column raises both Seen and Correct for the sent character.
                Case ClassTrainerCopyDiff.CopyDiffState.Correct
                    _totalTargetChars += 1
                    _correctTargetChars += 1

                    GetOrCreate(column.SentChar).Seen += 1
                    GetOrCreate(column.SentChar).Correct += 1

                ' A substitution counts against the sent character and records the character
                ' actually copied as a confusion.
                Case ClassTrainerCopyDiff.CopyDiffState.Substituted
                    _totalTargetChars += 1

                    Dim stat = GetOrCreate(column.SentChar)
                    stat.Seen += 1
                    If stat.Confusions.ContainsKey(column.AnswerChar) Then
                        stat.Confusions(column.AnswerChar) += 1
                    Else
                        stat.Confusions(column.AnswerChar) = 1
                    End If

                ' A missed character lowers accuracy without creating a confusion entry, so it
                ' never shows in the top confusions.
                Case ClassTrainerCopyDiff.CopyDiffState.Missed
                    _totalTargetChars += 1
                    GetOrCreate(column.SentChar).Seen += 1

                ' Extra columns are copied characters with no sent counterpart, so they are
                ' ignored.
                Case ClassTrainerCopyDiff.CopyDiffState.Extra
            End Select
        Next

        ' The streak counts consecutive correct, non-revealed items. For correct, correct, wrong,
        ' correct, the best streak is 2 and the current streak is 1.
        If evaluation.IsCorrect Then
            _currentStreak += 1
            If _currentStreak > _bestStreak Then
                _bestStreak = _currentStreak
            End If
        Else
            _currentStreak = 0
        End If
    End Sub

    ''' <summary>
    ''' Creates the tally on first use. Every call from Add then raises Seen, so each tracked
    ''' character has Seen of at least 1.
    ''' </summary>
    Private Function GetOrCreate(c As Char) As CharAccumulator
        Dim acc As CharAccumulator = Nothing
        If Not _charStats.TryGetValue(c, acc) Then
            acc = New CharAccumulator()
            _charStats(c) = acc
        End If
        Return acc
    End Function

    Public Function BuildSessionCharStats() As Dictionary(Of String, TrainerSessionCharStat)
        Dim result As New Dictionary(Of String, TrainerSessionCharStat)

        For Each kv In _charStats
            Dim row As New TrainerSessionCharStat With {
                .Seen = kv.Value.Seen,
                .Correct = kv.Value.Correct
            }

            ' Strict greater-than keeps the first confusion enumerated when counts tie. A count of
            ' 0 means no substitutions, and TopConfusion is then left unset.
            Dim topConfusion As Char = Nothing
            Dim topConfusionCount As Integer = 0

            For Each conf In kv.Value.Confusions
                If conf.Value > topConfusionCount Then
                    topConfusion = conf.Key
                    topConfusionCount = conf.Value
                End If
            Next

            If topConfusionCount > 0 Then
                row.TopConfusion = topConfusion.ToString()
                row.TopConfusionCount = topConfusionCount
            End If

            ' Keys are the one-character string form of the sent character.
            result(kv.Key.ToString()) = row
        Next

        Return result
    End Function

    ''' <summary>
    ''' Walks items in the order they were added and stops once maxPairs entries are collected.
    ''' </summary>
    Public Function BuildErrorPairs(Optional maxPairs As Integer = 100) As List(Of TrainerSessionErrorPair)
        Dim result As New List(Of TrainerSessionErrorPair)

        For Each item In _items
            ' An item is an error if it was marked incorrect or was revealed, whatever text it
            ' ended with.
            If Not item.IsCorrect OrElse item.WasRevealed Then
                result.Add(New TrainerSessionErrorPair With {
                    .Sent = item.ExpectedText,
                    .Answer = item.ActualText,
                    .Revealed = item.WasRevealed
                })

                If result.Count >= maxPairs Then Exit For
            End If
        Next

        Return result
    End Function

    Public Function GetTopConfusions(Optional topN As Integer = 3) As List(Of (sent As Char, answer As Char, count As Integer))
        Dim allConfusions As New List(Of (sent As Char, answer As Char, count As Integer))

        For Each kv In _charStats
            For Each conf In kv.Value.Confusions
                ' Flattens the tallies into (sent, answer, count) triples, one for each distinct
                ' wrong answer given for each sent character.
                allConfusions.Add((kv.Key, conf.Key, conf.Value))
            Next
        Next

        ' Sorts by count, highest first. List.Sort is not stable, so the order among equal counts
        ' is not fixed.
        allConfusions.Sort(Function(a, b) b.count.CompareTo(a.count))

        If allConfusions.Count > topN Then
            allConfusions = allConfusions.GetRange(0, topN)
        End If

        Return allConfusions
    End Function

    ''' <summary>
    ''' Returns the characters seen at least minSeen times whose accuracy is strictly below
    ''' accuracyBelow. With the defaults, a character seen 5 times with 3 correct (0.6) qualifies,
    ''' and one seen once never does.
    ''' </summary>
    Public Function GetWeakCharacters(Optional maxCount As Integer = 3,
                                      Optional accuracyBelow As Double = 0.9,
                                      Optional minSeen As Integer = 2) As List(Of Char)
        Dim candidates As New List(Of (ch As Char, acc As Double, seen As Integer))

        For Each kv In _charStats
            If kv.Value.Seen >= minSeen Then
                Dim acc = kv.Value.Correct / CDbl(kv.Value.Seen)
                If acc < accuracyBelow Then
                    candidates.Add((kv.Key, acc, kv.Value.Seen))
                End If
            End If
        Next

        ' Lowest accuracy comes first. On equal accuracy, the more often seen character wins,
        ' since it is the stronger evidence.
        candidates.Sort(Function(a, b)
                            Dim cmp = a.acc.CompareTo(b.acc)
                            If cmp <> 0 Then Return cmp
                            Return b.seen.CompareTo(a.seen)
                        End Function)

        Dim result As New List(Of Char)
        For Each item In candidates
            result.Add(item.ch)
            If result.Count >= maxCount Then Exit For
        Next

        Return result
    End Function

    ''' <summary>
    ''' One row for every tracked character. A character with no substitutions gets the default Char
    ''' as its top confusion and a count of 0.
    ''' </summary>
    Public Function GetCharacterRows() As List(Of (sent As Char, seen As Integer, correct As Integer, topConfusion As Char, topConfusionCount As Integer))
        Dim rows As New List(Of (sent As Char, seen As Integer, correct As Integer, topConfusion As Char, topConfusionCount As Integer))

        For Each kv In _charStats
            Dim topConfusion As Char = Nothing
            Dim topCount As Integer = 0

            For Each conf In kv.Value.Confusions
                If conf.Value > topCount Then
                    topConfusion = conf.Key
                    topCount = conf.Value
                End If
            Next

            rows.Add((kv.Key, kv.Value.Seen, kv.Value.Correct, topConfusion, topCount))
        Next

        ' Orders rows worst accuracy first, breaking ties by higher Seen. The seen-zero guard only
        ' protects the division.
        rows.Sort(Function(a, b)
                      Dim accA = If(a.seen > 0, a.correct / CDbl(a.seen), 0.0)
                      Dim accB = If(b.seen > 0, b.correct / CDbl(b.seen), 0.0)
                      Dim cmp = accA.CompareTo(accB)
                      If cmp <> 0 Then Return cmp
                      Return b.seen.CompareTo(a.seen)
                  End Function)

        Return rows
    End Function


End Class
End Namespace
