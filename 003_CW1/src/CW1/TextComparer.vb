Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' Compares a sent (decoded) TX text with its reference. Corrections come first: an error
''' signal &lt;ERR&gt; takes back the group it ends (the group before, when it follows a space);
''' under HST rules an error signal of fewer than eight dits is no correction but a badly formed
''' character. What remains is aligned with the reference character by character, a mark
''' matching where it has the reference character's Morse code: M a match, S a wrong character,
''' D a skipped reference character, I an extra one, F and J a character keyed with a pause
''' inside (two marks that together make its code; counted once, as correct). The reference
''' after the last sent character is not yet sent and costs nothing; in receive scoring all of
''' it was sent, and each reference character not copied is missing.
''' </summary>
Public Class TextComparer
    Private Const MarkPattern As String = "<[^>]+>|\S"
    Private Const ErrorSignal As String = "<ERR>"
    Private Const MinErrorSignalDits As Integer = 8

    ''' <summary>The marks of a decoded text (characters and &lt;..&gt; signs) as (start, length).</summary>
    Public Shared Function SourceMarkSpans(decoded As String, hst As Boolean) As List(Of (Begin As Integer, Length As Integer))
        Return Regex.Matches(If(decoded, ""), MarkPattern).Cast(Of Match).Select(Function(m) (m.Index, m.Length)).ToList()
    End Function

    Public Function Compare(reference As String, sent As String, hst As Boolean, errorSignalDits As List(Of Integer), Optional receive As Boolean = False) As CompareResult
        Dim result As New CompareResult()
        Dim refChars = If(reference, "").ToUpperInvariant().Where(Function(c) Not Char.IsWhiteSpace(c)).ToArray()
        result.ReferenceNonSpaceCount = refChars.Length

        ' Corrections: the marks kept, each with its mark index, and where the spaces were.
        Dim decoded = If(sent, "")
        Dim spans = SourceMarkSpans(decoded, hst)
        Dim kept As New List(Of (Text As String, Source As Integer, SpaceBefore As Boolean))
        Dim spaceBefore = False, signal = 0
        For k = 0 To spans.Count - 1
            Dim text = decoded.Substring(spans(k).Begin, spans(k).Length).ToUpperInvariant()
            spaceBefore = spaceBefore OrElse (k > 0 AndAlso spans(k).Begin > spans(k - 1).Begin + spans(k - 1).Length)
            If text = ErrorSignal Then
                Dim dits = If(errorSignalDits IsNot Nothing AndAlso signal < errorSignalDits.Count, errorSignalDits(signal), MinErrorSignalDits)
                signal += 1
                If hst AndAlso dits < MinErrorSignalDits Then
                    result.ErrorSignalsReadAsCharacters(k) = dits
                Else
                    ' Back to the start of the group of the last kept mark: the group the
                    ' signal ends, or the one before it when the signal follows a space.
                    Dim start = Math.Max(0, kept.Count - 1)
                    While start > 0 AndAlso Not kept(start).SpaceBefore
                        start -= 1
                    End While
                    Dim withdrawn = String.Concat(kept.Skip(start).Select(Function(m) m.Text))
                    result.WithdrawnSpans.Add(New TxWithdrawnSpan With {.ComparedIndex = start, .Text = withdrawn})
                    result.WithdrawnSpans.Add(New TxWithdrawnSpan With {.ComparedIndex = start, .Text = ErrorSignal, .IsSignal = True})
                    result.Corrections += 1
                    result.Repeats += kept.Count - start
                    kept.RemoveRange(start, kept.Count - start)
                    ' The group sent again stands where the withdrawn one stood.
                    spaceBefore = start > 0
                    Continue For
                End If
            End If
            kept.Add((text, k, spaceBefore AndAlso kept.Count > 0))
            spaceBefore = False
        Next
        result.ComparedText = String.Concat(kept.Select(Function(m) If(m.SpaceBefore, " ", "") & If(m.Text.Length = 1, m.Text, "*")))
        result.ComparedSourcePositions = kept.Select(Function(m) m.Source).ToList()
        result.SentNonSpaceCount = kept.Count

        Align(result, refChars, kept.Select(Function(m) m.Text).ToArray(), receive)
        Dim aligned = result.Alignment
        Dim lastRef = aligned.Where(Function(s) s.ReferenceIndex >= 0).Select(Function(s) s.ReferenceIndex + 1).DefaultIfEmpty(0).Max()
        result.MatchedCount = aligned.Where(Function(s) s.Operation = "M"c OrElse s.Operation = "F"c).Count()
        result.Malformed = aligned.Where(Function(s) s.Operation = "F"c).Count()
        result.Mismatches = aligned.Where(Function(s) s.Operation = "S"c).Count()
        result.Missing = aligned.Where(Function(s) s.Operation = "D"c).Count()
        result.Extra = aligned.Where(Function(s) s.Operation = "I"c).Count()
        result.Errors = result.Mismatches + result.Missing + result.Extra
        result.LastCorrectPosition = aligned.Where(Function(s) s.Operation = "M"c OrElse s.Operation = "F"c).Select(Function(s) s.ReferenceIndex + 1).DefaultIfEmpty(0).Max()
        result.AdditionalSentCount = If(refChars.Length > 0 AndAlso lastRef = refChars.Length,
            aligned.Count - 1 - aligned.FindLastIndex(Function(s) s.ReferenceIndex >= 0), 0)
        result.SentProgress = If(refChars.Length = 0, 0, lastRef / CDbl(refChars.Length))
        result.CoveredRatio = If(lastRef = 0, 0, result.MatchedCount / CDbl(lastRef))
        ' Spaces: the reference's group boundaries up to the last aligned character, the sent ones.
        result.FirstLength = Regex.Matches(If(reference, "").Trim(), "\S\s+(?=\S)").Cast(Of Match).
            Count(Function(m) If(reference, "").Trim().Substring(0, m.Index + 1).Count(Function(c) Not Char.IsWhiteSpace(c)) < lastRef)
        result.SecondLength = kept.Where(Function(m) m.SpaceBefore).Count()
        result.AlignmentDetails = Details(aligned, refChars, kept.Select(Function(m) m.Text).ToList())
        Return result
    End Function

    ''' <summary>
    ''' The reference position where an HST sender resumes after the correction that ends the
    ''' decoded text; Nothing when the text does not end in one.
    ''' </summary>
    Public Function HstLiveCorrectionPosition(reference As String, decoded As String) As Integer?
        Dim marks = SourceMarkSpans(decoded, True)
        If marks.Count = 0 OrElse Not String.Equals(decoded.Substring(marks.Last().Begin, marks.Last().Length), ErrorSignal, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return Compare(reference, decoded, True, Nothing).Alignment.
            Where(Function(s) s.ReferenceIndex >= 0 AndAlso s.SentIndex >= 0).Select(Function(s) s.ReferenceIndex + 1).DefaultIfEmpty(0).Max()
    End Function

    Private Shared Function Same(mark As String, reference As Char) As Boolean
        Dim pattern = ClassCwMorseCode.PatternForChar(mark)
        Return If(pattern = "", mark = reference.ToString(), pattern = ClassCwMorseCode.PatternForChar(reference.ToString()))
    End Function

    ''' <summary>Aligns the kept marks with the reference at the least number of errors.</summary>
    Private Shared Sub Align(result As CompareResult, reference As Char(), marks As String(), receive As Boolean)
        Dim n = marks.Length, m = reference.Length
        Dim cost(n, m) As Integer, move(n, m) As Char
        For j = 1 To m
            cost(0, j) = j : move(0, j) = "D"c
        Next
        For i = 1 To n
            cost(i, 0) = i : move(i, 0) = "I"c
            For j = 1 To m
                Dim isSame = Same(marks(i - 1), reference(j - 1))
                Dim best = cost(i - 1, j - 1) + If(isSame, 0, 1), op = If(isSame, "M"c, "S"c)
                If i >= 2 AndAlso cost(i - 2, j - 1) < best AndAlso
                    ClassCwMorseCode.PatternForChar(marks(i - 2)) <> "" AndAlso
                    ClassCwMorseCode.PatternForChar(marks(i - 2)) & ClassCwMorseCode.PatternForChar(marks(i - 1)) = ClassCwMorseCode.PatternForChar(reference(j - 1).ToString()) Then
                    best = cost(i - 2, j - 1) : op = "F"c
                End If
                If cost(i, j - 1) + 1 < best Then best = cost(i, j - 1) + 1 : op = "D"c
                If cost(i - 1, j) + 1 < best Then best = cost(i - 1, j) + 1 : op = "I"c
                cost(i, j) = best : move(i, j) = op
            Next
        Next
        ' The reference after the last sent character is not sent yet: the cheapest end wins.
        ' A copy ends with the reference: what it lacks there is missing.
        Dim endJ = If(receive, m, 0)
        For j = endJ + 1 To m
            If cost(n, j) < cost(n, endJ) Then endJ = j
        Next
        Dim steps As New List(Of TxAlignmentStep)
        Dim si = n, rj = endJ
        While si > 0 OrElse rj > 0
            Select Case move(si, rj)
                Case "M"c, "S"c
                    steps.Add(New TxAlignmentStep With {.Operation = move(si, rj), .ReferenceIndex = rj - 1, .SentIndex = si - 1})
                    si -= 1 : rj -= 1
                Case "F"c
                    steps.Add(New TxAlignmentStep With {.Operation = "J"c, .ReferenceIndex = -1, .SentIndex = si - 1})
                    steps.Add(New TxAlignmentStep With {.Operation = "F"c, .ReferenceIndex = rj - 1, .SentIndex = si - 2})
                    si -= 2 : rj -= 1
                Case "D"c
                    steps.Add(New TxAlignmentStep With {.Operation = "D"c, .ReferenceIndex = rj - 1, .SentIndex = -1})
                    rj -= 1
                Case Else
                    steps.Add(New TxAlignmentStep With {.Operation = "I"c, .ReferenceIndex = -1, .SentIndex = si - 1})
                    si -= 1
            End Select
        End While
        steps.Reverse()
        result.Alignment = steps
    End Sub

    ''' <summary>The alignment as two rows, the reference over the sent marks ("-" where one side has none).</summary>
    Private Shared Function Details(steps As List(Of TxAlignmentStep), reference As Char(), marks As List(Of String)) As String
        Dim top As New Text.StringBuilder(), bottom As New Text.StringBuilder()
        For Each s In steps
            Dim sentText = If(s.SentIndex >= 0, marks(s.SentIndex), "-")
            Dim refText = If(s.ReferenceIndex >= 0, reference(s.ReferenceIndex).ToString(), "-")
            Dim width = Math.Max(sentText.Length, refText.Length)
            top.Append(refText.PadRight(width))
            bottom.Append(sentText.PadRight(width))
        Next
        Return top.ToString() & Environment.NewLine & bottom.ToString()
    End Function
End Class
End Namespace
