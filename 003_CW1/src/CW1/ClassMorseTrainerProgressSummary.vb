Option Strict On
Option Explicit On

Imports System.Collections.Generic

Namespace CW1

    ''' <summary>
    ''' Immutable snapshot of the data the Morse Trainer's "Your progress" card draws
    ''' in its preview state -- the lesson the learner has reached, how much of the
    ''' course is finished, the stats row, and every character learned so far as a
    ''' dashboard tile carrying its accuracy. It is the seam between the card control
    ''' and the page: the page builds it from the trainer profile with
    ''' <see cref="Build"/>, and the control paints it. Every string is pre-formatted
    ''' so the control does no data work, and <see cref="Build"/> returns nothing when
    ''' there is no history so the control is never handed empty progress.
    ''' </summary>
    Public Class ClassMorseTrainerProgressSummary

        ''' <summary>Where a character's accuracy sits -- each band maps to one colour in the card.</summary>
        Public Enum AccuracyBand
            Unseen
            ''' <summary>The same band as Unseen: no answer to read.</summary>
            None = Unseen
            Weak
            Fair
            Good
        End Enum

        ''' <summary>One dashboard tile: a learned character, its accuracy band, and its
        ''' rounded accuracy percentage (nothing while the character is unseen).</summary>
        Public Structure CharacterTile
            Public Character As Char
            Public Band As AccuracyBand
            Public Percent As Integer?
        End Structure

        ''' <summary>1-based ordinal of the current lesson within the full sequence (ring centre).</summary>
        Public Property Lesson As Integer
        ''' <summary>Total number of lessons (the "of N" under the ring number).</summary>
        Public Property LessonCount As Integer
        ''' <summary>How much of the course is finished, 0-1 -- lessons already passed (Lesson - 1) over the total; the ring sweeps this.</summary>
        Public Property PassedFraction As Double
        ''' <summary>Total practiced time, pre-formatted, e.g. "4 h 2 min". Never empty.</summary>
        Public Property PracticeTime As String = ""
        ''' <summary>The days-practised figure, pre-formatted, e.g. "Yesterday" or "2 days".</summary>
        Public Property DaysValue As String = ""
        ''' <summary>The short caption beside it, e.g. "last practiced" or "in a row".</summary>
        Public Property DaysLabel As String = ""
        ''' <summary>The most recent completed session's percentage, pre-formatted, e.g. "95 %".</summary>
        Public Property LastAccuracy As String = ""
        ''' <summary>Every learned character as a tile, in learning order, each with its accuracy band.</summary>
        Public Property Characters As New List(Of CharacterTile)
        ''' <summary>The most recently learned character (for the current-lesson outline, if it is learned).</summary>
        Public Property NewestCharacter As Char?

        ''' <summary>
        ''' Builds the progress summary from a trainer profile, or returns nothing when
        ''' there is no practiced history yet. <paramref name="nowLocal"/> is the local
        ''' "today" used to compute how long ago the last practice session ran and
        ''' whether it was a streak.
        ''' </summary>
        Public Shared Function Build(profile As ClassTrainerProfile, nowLocal As Date) As ClassMorseTrainerProgressSummary
            ' Returning Nothing leaves the card blank at its 104 px no-summary height.
            If profile Is Nothing OrElse profile.SessionHistory Is Nothing OrElse profile.SessionHistory.Count = 0 Then Return Nothing

            ' Lesson: the current lesson level, clamped into the sequence, as a 1-based
            ' ordinal and as a 0-based index into the learned-character prefix.
            Dim order As String = ClassTrainerKochLogic.GetLessonOrder(profile.Settings)
            ' The level is clamped into the order's index range. order(0) is always read below, so
            ' the order must hold at least one character.
            Dim levelIndex As Integer = Math.Max(0, Math.Min(profile.CurrentKochLevel, order.Length - 1))
            Dim lessonCount As Integer = ClassTrainerKochLogic.GetLessonCount(profile.Settings)
            Dim lesson As Integer = Math.Min(ClassTrainerKochLogic.GetLessonNumber(levelIndex), lessonCount)

            Dim summary As New ClassMorseTrainerProgressSummary With {
                .Lesson = lesson,
                .LessonCount = lessonCount,
                .PassedFraction = Math.Max(0.0, Math.Min(1.0, (lesson - 1) / CDbl(lessonCount))),
                .PracticeTime = FormatPracticeTime(profile.Stats.TotalTrainingTimeMinutes),
                .LastAccuracy = $"{Math.Round(SessionCharacterAccuracy(profile.SessionHistory(profile.SessionHistory.Count - 1)) * 100.0, MidpointRounding.AwayFromZero):0} %",
                .NewestCharacter = If(levelIndex > 0,
                    CType(order(levelIndex), Char?),
                    New Char?)
            }

            Dim days = GetPracticeDays(profile.SessionHistory, nowLocal)
            summary.DaysValue = days.Item1
            summary.DaysLabel = days.Item2

            ' The bound is inclusive, so level index 4 yields 5 tiles.
            For i As Integer = 0 To levelIndex
                Dim c As Char = order(i)
                Dim state As SymbolState = Nothing
                ' Symbols are keyed by the upper-cased character. A missing key leaves state
                ' Nothing, giving Unseen with no percent.
                profile.Symbols.TryGetValue(c.ToString().ToUpperInvariant(), state)
                summary.Characters.Add(New CharacterTile With {
                    .Character = c,
                    .Band = GetBand(state),
                    .Percent = If(state IsNot Nothing AndAlso state.Seen > 0,
                        CType(CInt(Math.Round(state.Accuracy * 100.0, MidpointRounding.AwayFromZero)), Integer?),
                        New Integer?)
                })
            Next
            Return summary
        End Function

        ''' <summary>
        ''' Formats an accumulated-practice figure in minutes into a short, readable
        ''' string: "&lt; 1 min" for tiny amounts, "45 min" under an hour, "1 h" or
        ''' "4 h 2 min" for an hour or more.
        ''' </summary>
        Public Shared Function FormatPracticeTime(minutes As Double) As String
            ' Minutes are floored, so 59.9 reads "59 min", 242 reads "4 h 2 min" and 120 reads "2
            ' h". Negative input reads "< 1 min".
            Dim total As Integer = CInt(Math.Floor(Math.Max(0.0, minutes)))
            If total < 1 Then Return "< 1 min"
            If total < 60 Then Return $"{total} min"
            Dim m As Integer = total Mod 60
            Return If(m > 0, $"{total \ 60} h {m} min", $"{total \ 60} h")
        End Function

        ''' <summary>
        ''' Derives the days-practised phrase from the session history: the figure (e.g.
        ''' "Yesterday", "3 days") and its caption ("last practiced", or "in a row" when
        ''' the last run of practice is consecutive days). Both empty when there is no
        ''' history.
        ''' </summary>
        Public Shared Function GetPracticeDays(history As IEnumerable(Of TrainerSessionEntry), nowLocal As Date) As (String, String)
            Dim days As New HashSet(Of Date)
            For Each entry As TrainerSessionEntry In history
                ' Sessions are reduced to local calendar dates, so several sessions on one day
                ' count once.
                days.Add(entry.EndedUtc.ToLocalTime().Date)
            Next
            If days.Count = 0 Then Return ("", "")

            ' How long ago the last practice day was, and how many consecutive days end on it.
            Dim lastDay As Date = days.Max()
            ' A last day later than nowLocal reads as 0 days ago ("Today") rather than a negative
            ' count.
            Dim ago As Integer = Math.Max(0, CInt(Math.Round((nowLocal.Date - lastDay).TotalDays)))
            Dim runLength As Integer = 0
            Dim d As Date = lastDay
            ' The run counts back day by day from the last practice day. Sessions yesterday and
            ' the two days before give 3.
            While days.Contains(d)
                runLength += 1
                d = d.AddDays(-1)
            End While

            ' A streak is shown only if it ends today or yesterday and spans at least two days.
            ' Otherwise the figure is "N days ago".
            If ago <= 1 AndAlso runLength >= 2 Then Return ($"{runLength} days", "in a row")

            Dim phrase As String
            Select Case ago
                Case 1 : phrase = "Yesterday"
                Case 0 : phrase = "Today"
                Case Else : phrase = $"{ago} days ago"
            End Select
            Return (phrase, "last practiced")
        End Function

        ''' <summary>One completed session's character accuracy (correct over total). Falls
        ''' back to the stored fraction for an old entry, so a partial session never reads 100%.</summary>
        Public Shared Function SessionCharacterAccuracy(entry As TrainerSessionEntry) As Double
            ' When no character counts are stored, the saved fraction is used instead.
            If entry.TotalCharacters > 0 Then Return entry.CorrectCharacters / CDbl(entry.TotalCharacters)
            Return entry.Accuracy
        End Function

        ''' <summary>Maps one character's <see cref="SymbolState"/> to its accuracy band --
        ''' a character never sent is <see cref="AccuracyBand.Unseen"/>, otherwise the band
        ''' follows the accuracy recorded for it.</summary>
        Public Shared Function GetBand(state As SymbolState) As AccuracyBand
            If state Is Nothing OrElse state.Seen = 0 Then Return AccuracyBand.Unseen
            ' These floors are the legend labels in the card ("≥ 90 %", "≥ 70 %"); change both
            ' together.
            If state.Accuracy >= 0.9 Then Return AccuracyBand.Good
            If state.Accuracy >= 0.7 Then Return AccuracyBand.Fair
            Return AccuracyBand.Weak
        End Function

    End Class

End Namespace
