' Rebuilds keyed characters with a timing unit taken from each character's own elements and totals
' the rebuilt characters into a session summary. Review feeds ClassTrainerKeyingAnalysis.Analyze
' with the original mark durations and pauses, and Summary runs Review on every keyed character of
' every item before adding it to the total.
Namespace CW1
''' <summary>Translates the accepted keying model into review-quality data for
''' presentation surfaces, centralising the tolerance that only review
''' surfaces apply.</summary>
Public NotInheritable Class ClassTrainerKeyingReviewModel
    Public Const ReadingToolTip As String = "Reading at this character's speed."
    Public Const UnevenToolTip As String = "Accepted, but the timing suggests a different reading."

    ''' <summary>Recalculates the character with the review-quality tolerance.
    ''' Empty and invalid input is returned unmodified.</summary>
    Public Shared Function Review(c As ClassTrainerKeyingAnalysis.KeyedCharacter) _
        As ClassTrainerKeyingAnalysis.KeyedCharacter
        If c Is Nothing OrElse c.Yours.Count = 0 Then Return c
        Dim marks = c.Yours.Where(Function(el) el.Kind <> ClassTrainerKeyingAnalysis.ElementKind.Pause).ToList()
        Dim anchor = marks.FirstOrDefault(Function(el) el.Kind = ClassTrainerKeyingAnalysis.ElementKind.Dot AndAlso
                                                       el.DurationUs > 0)
        If anchor Is Nothing Then
            anchor = marks.FirstOrDefault(Function(el) el.Kind = ClassTrainerKeyingAnalysis.ElementKind.Dash AndAlso
                                                       el.DurationUs > 0)
        End If
        ' The first positive dot sets the unit directly; failing that, a dash counts as three
        ' units, so a 360000 µs dash gives dotUs = 120000 and passes 240000 as the final Analyze
        ' argument.
        Dim dotUs = If(anchor Is Nothing, 0.0, anchor.DurationUs / If(anchor.Kind = ClassTrainerKeyingAnalysis.ElementKind.Dash, 3.0, 1.0))
        ' Any non-positive mark duration also returns the character unchanged.
        If dotUs <= 0 OrElse Not IsFinite(dotUs) OrElse marks.Any(Function(el) el.DurationUs <= 0) Then Return c
        Dim lastElement = c.Yours.Last()
        Dim dotFinish = c.Yours.FirstOrDefault(Function(el) el.Dots > 0 AndAlso el.DurationUs > 0)
        Dim pauseAfterDots = 0.0
        ' A trailing pause element is used as measured; otherwise PauseAfterDots is scaled by the
        ' first dotted element's per-dot duration, so 3 with an element of 240000 µs over 2 dots
        ' gives 360000 µs.
        If c.PauseAfterDots > 0 Then
            pauseAfterDots = If(lastElement.Kind = ClassTrainerKeyingAnalysis.ElementKind.Pause, lastElement.DurationUs,
                                If(dotFinish Is Nothing, 0.0, c.PauseAfterDots * dotFinish.DurationUs / dotFinish.Dots))
        End If
        ' Only the first marks.Count - 1 pauses are passed, the gaps between marks, while any
        ' trailing pause reaches Analyze through pauseAfterDots instead.
        Return ClassTrainerKeyingAnalysis.Analyze(c.Expected, marks.Select(Function(el) el.DurationUs).ToList(),
            c.Yours.Where(Function(el) el.Kind = ClassTrainerKeyingAnalysis.ElementKind.Pause).Take(marks.Count - 1).
                Select(Function(el) el.DurationUs).ToList(), pauseAfterDots, c.PauseAfterIsWord, "Words", c.Decoded, dotUs,
            2 * dotUs)
    End Function

    Public Shared Function Summary(items As IEnumerable(Of ClassTrainerSessionAggregate.SessionItem)) _
        As ClassTrainerKeyingAnalysis.KeyingSummary
        Dim total As New ClassTrainerKeyingAnalysis.KeyingSummary()
        ' A Nothing sequence yields an empty summary.
        If items Is Nothing Then Return total
        For Each item In items
            For Each ch In item.KeyedCharacters
                total.Add(Review(ch))
            Next
        Next
        Return total
    End Function
End Class
End Namespace
