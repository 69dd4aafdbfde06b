Namespace CW1
''' <summary>
''' Reads a straight key by the durations alone, with no fixed speed: marks split into dots and
''' dashes at the widest step between their sorted lengths, gaps split into the gap inside a
''' character, between characters (two dots and more) and between words (five dots and more).
''' Relaxed, an uneven hand is helped: when the reading misses the expected text, the character
''' gap that splits the marks into the expected characters is tried.
''' </summary>
Public Class ClassStraightKeyDecoder

    Public Function Decode(timings As List(Of ClassTiming), expected As String, relaxed As Boolean) As ClassStraightKeyResult
        Dim marks = If(timings, New List(Of ClassTiming)).Where(Function(t) t.TimingType = TimingType.Signal AndAlso Not t.IsDebounced AndAlso t.TimingMicroSeconds > 0).
            Select(Function(t) CDbl(t.TimingMicroSeconds)).ToList()
        If marks.Count = 0 Then Return New ClassStraightKeyResult()
        Dim cut = SplitPoint(marks)
        Dim dot = If(marks.Any(Function(m) m <= cut), marks.Where(Function(m) m <= cut).Average(), marks.Average() / 3)
        Dim result As New ClassStraightKeyResult With {.DotMicroseconds = dot, .DecodedText = Read(timings, cut, dot * 2)}
        Dim target = If(expected, "").Replace(" ", "").ToUpperInvariant()
        If relaxed AndAlso target.Length > 0 AndAlso result.DecodedText.Replace(" ", "") <> target Then
            For Each gap In timings.Where(Function(t) t.TimingType = TimingType.Pause).Select(Function(t) CDbl(t.TimingMicroSeconds)).Distinct().OrderBy(Function(g) g)
                Dim reading = Read(timings, cut, gap + 1)
                If reading.Replace(" ", "") = target Then
                    result.DecodedText = reading
                    Exit For
                End If
            Next
        End If
        Return result
    End Function

    ''' <summary>The mark length between dots and dashes: the middle of the widest step between the
    ''' sorted lengths; all dots when no step reaches half the shorter length.</summary>
    Private Shared Function SplitPoint(marks As List(Of Double)) As Double
        Dim sorted = marks.OrderBy(Function(m) m).ToList()
        Dim bestStep = 0.0, cut = sorted.Last()
        For i = 1 To sorted.Count - 1
            Dim stepSize = sorted(i) - sorted(i - 1)
            If stepSize > bestStep AndAlso stepSize >= sorted(i - 1) * 0.5 Then
                bestStep = stepSize
                cut = (sorted(i) + sorted(i - 1)) / 2
            End If
        Next
        Return cut
    End Function

    ''' <summary>The text, with characters ended by gaps of charGap and more and words by 2.5 times that.</summary>
    Private Shared Function Read(timings As List(Of ClassTiming), cut As Double, charGap As Double) As String
        Dim text As New Text.StringBuilder(), pattern As New Text.StringBuilder()
        Dim flush = Sub()
                        If pattern.Length = 0 Then Return
                        Dim c As Char
                        text.Append(If(ClassTrainerTxDecoder.TryGetCharacterByPattern(pattern.ToString(), c), c, "*"c))
                        pattern.Clear()
                    End Sub
        For Each t In timings
            If t.IsDebounced OrElse t.TimingMicroSeconds <= 0 Then Continue For
            If t.TimingType = TimingType.Signal Then
                pattern.Append(If(t.TimingMicroSeconds <= cut, "."c, "-"c))
            ElseIf t.TimingMicroSeconds >= charGap Then
                flush()
                If t.TimingMicroSeconds >= charGap * 2.5 AndAlso text.Length > 0 Then text.Append(" "c)
            End If
        Next
        flush()
        Return text.ToString().Trim()
    End Function

End Class
End Namespace
