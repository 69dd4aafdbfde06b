Namespace CW1
''' <summary>
''' Counts the word boundaries (runs of spaces) in a detected text against the
''' true sent text, using the alignment between the two, and lists the
''' boundaries that were lost or added.
''' </summary>
Public NotInheritable Class ClassTxSpacing

    Private Sub New()
    End Sub

    Public Shared Function Measure(reference As String,
                                   decoded As String,
                                   alignment As List(Of TxAlignmentStep)) As TxSpaceMeasurements
        Dim result As New TxSpaceMeasurements()
        ' Max throws on an empty sequence, so DefaultIfEmpty makes an empty alignment count 0
        ' letters and yield no boundaries. The count keeps boundaries within the part of each text
        ' that the alignment covers.
        Dim refCount As Integer = (From item In alignment Where item.ReferenceIndex >= 0 Select item.ReferenceIndex + 1).DefaultIfEmpty(0).Max()
        Dim outCount As Integer = (From item In alignment Where item.SentIndex >= 0 Select item.SentIndex + 1).DefaultIfEmpty(0).Max()
        Dim refBoundaries As Dictionary(Of Integer, String) = Boundaries(reference, refCount)
        Dim outBoundaries As Dictionary(Of Integer, String) = Boundaries(decoded, outCount)
        result.Expected = refBoundaries.Count
        result.Detected = outBoundaries.Count

        ' Boundaries are compared run by run between aligned letter pairs.
        ' Expected boundaries beyond the run's paired count are missing, and
        ' detected boundaries beyond it are extra.
        Dim refRun As New List(Of String)()
        Dim outRun As New List(Of String)()

        Dim flushRun As Action =
            Sub()
                Dim paired As Integer = Math.Min(refRun.Count, outRun.Count)
                ' For example, 2 expected and 1 detected boundary in one run give 1 missing and 0
                ' extra.
                result.Missing.AddRange(refRun.Take(refRun.Count - paired))
                result.Extra.AddRange(outRun.Take(outRun.Count - paired))
                refRun.Clear()
                outRun.Clear()
            End Sub

        For Each [step] In alignment
            ' Keys start at 1, so an unpaired side's index of -1 never matches. A boundary is
            ' added before the flush below, so it joins the run that ends at the letter following
            ' it.
            If refBoundaries.ContainsKey([step].ReferenceIndex) Then refRun.Add(refBoundaries([step].ReferenceIndex))
            If outBoundaries.ContainsKey([step].SentIndex) Then outRun.Add(outBoundaries([step].SentIndex))
            ' Only a step that pairs two letters closes a run. Boundaries met across inserted or
            ' deleted letters pile up until then.
            If [step].ReferenceIndex >= 0 AndAlso [step].SentIndex >= 0 Then flushRun()
        Next
        ' Settles boundaries that come after the last paired letter.
        flushRun()

        Return result
    End Function

    ' Maps each boundary (a run of white space between two of the first
    ' nonSpaceCount non-space characters) to a label keyed by the index of the
    ' non-space character that follows it. The label is up to 5 letters before
    ' the run, " | ", then up to 5 letters after it. Upper-cased.
    Public Shared Function Boundaries(value As String, nonSpaceCount As Integer) As Dictionary(Of Integer, String)
        Dim result As New Dictionary(Of Integer, String)()
        ' Nothing is treated as empty text.
        Dim t As String = (If(value, "")).ToUpperInvariant()
        Dim nonSpace As Integer = 0
        Dim runStart As Integer = -1
        For i As Integer = 0 To t.Length - 1
            ' Text past the counted letters, and a trailing run with no letter after it, adds no
            ' boundary.
            If nonSpace >= nonSpaceCount Then Exit For
            If Char.IsWhiteSpace(t(i)) Then
                ' Leading whitespace starts no boundary; a run counts once a
                ' letter follows it.
                If nonSpace > 0 AndAlso runStart < 0 Then runStart = i
            Else
                If runStart >= 0 Then
                    Dim before As Integer = runStart
                    Do While before > 0 AndAlso runStart - before < 5 AndAlso
                       Not Char.IsWhiteSpace(t(before - 1))
                        before -= 1
                    Loop
                    ' Keep the group after the run within 5 letters and the counted text.
                    Dim after As Integer = i
                    Do While after < t.Length AndAlso after - i < 5 AndAlso
                       nonSpace + (after - i) < nonSpaceCount AndAlso
                       Not Char.IsWhiteSpace(t(after))
                        after += 1
                    Loop
                    ' Keys never repeat, since nonSpace grows after every Add. For example, "ab
                    ' cde fg" with a count of 7 gives 2 = "AB | CDE" and 5 = "CDE | FG". With a
                    ' count of 6, key 5 is "CDE | F".
                    result.Add(nonSpace, t.Substring(before, runStart - before) & " | " & t.Substring(i, after - i))
                    runStart = -1
                End If
                nonSpace += 1
            End If
        Next
        Return result
    End Function

End Class
End Namespace
