Option Strict On

Imports System.Globalization
Imports System.Text

Namespace CW1

    ''' <summary>
    ''' Scores a received copy of letter groups (Rx-groups).  Each sent character is aligned
    ''' with the typed characters, and every column is counted as correct, wrong, missed
    ''' (nothing typed) or extra (typed but not sent), using the CW-Trainer copy diff columns.
    ''' </summary>
    Public NotInheritable Class ClassRxGroupsScoring

        ''' <summary>
        ''' The largest number of errors that still earns a score.
        ''' </summary>
        Public Const MaxErrors As Integer = 5

        ''' <summary>
        ''' The class has only shared members, so it is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Uppercases the copy and throws away everything that is not a character to compare:
        ''' spaces, tabs, newlines and underscores.  Group sizes do not matter for the score,
        ''' only the characters do, and the copy's groups do not have to be all complete.
        ''' </summary>
        ''' <param name="copyText">Your copy as typed or pasted.</param>
        ''' <returns>The characters of the copy as one string, uppercase.</returns>
        Public Shared Function StripForScoring(ByVal copyText As String) As String
            Dim result As New StringBuilder()
            ' A null copy is scored as empty.
            For Each ch As Char In If(copyText, "")
                ' Char.IsWhiteSpace covers spaces, tabs and newlines alike.
                If Not Char.IsWhiteSpace(ch) AndAlso ch <> "_"c Then
                    result.Append(Char.ToUpperInvariant(ch))
                End If
            Next
            Return result.ToString()
        End Function

        ''' <summary>
        ''' Aligns the sent characters with the copied characters by the edit distance and
        ''' returns one <see cref="ClassTrainerCopyDiff.CopyDiffColumn"/> per column, to be
        ''' drawn exactly like the CW-Trainer row.
        ''' </summary>
        ''' <param name="sentText">The text that was sent (whitespace is ignored and only
        ''' marks the word starts).</param>
        ''' <param name="copyStripped">The copy, stripped by <see cref="StripForScoring"/>.</param>
        ''' <returns>The columns, from left to right.</returns>
        Public Shared Function Align(ByVal sentText As String,
                                     ByVal copyStripped As String) As List(Of ClassTrainerCopyDiff.CopyDiffColumn)

            Dim sentChars As New List(Of Char)()
            Dim wordStarts As New List(Of Boolean)()
            Dim preWord As Boolean = False
            For Each ch As Char In If(sentText, "")
                If Char.IsWhiteSpace(ch) Then
                    ' Whitespace before the first character sets no word start, so "  AB CD" gives
                    ' False, False, True, False.
                    preWord = sentChars.Count > 0
                Else
                    sentChars.Add(Char.ToUpperInvariant(ch))
                    wordStarts.Add(preWord)
                    preWord = False
                End If
            Next

            ' The copy is uppercased again so an unstripped copy still compares without regard to
            ' case.
            Dim ans As String = If(copyStripped, "").ToUpperInvariant()
            Dim m As Integer = sentChars.Count
            Dim n As Integer = ans.Length

            ' table(i, j) is the edit distance between the sent characters from i on and the copy
            ' from j on. It is filled from the end, so table(0, 0) is the total error count and
            ' the forward walk below can read each step from it. It holds (m + 1) * (n + 1)
            ' integers.
            Dim table(,) As Integer = New Integer(m, n) {}
            For i As Integer = m To 0 Step -1
                For j As Integer = n To 0 Step -1
                    ' Past the end of the sent text every remaining copy character is extra; past
                    ' the end of the copy every remaining sent character is missed.
                    If i = m Then
                        table(i, j) = n - j
                    ElseIf j = n Then
                        table(i, j) = m - i
                    Else
                        Dim cost As Integer = If(sentChars(i) = ans(j), 0, 1)
                        ' The diagonal is a correct or wrong character, down is a missed sent
                        ' character and right is an extra typed character, each costing one.
                        table(i, j) = Math.Min(table(i + 1, j + 1) + cost,
                                               Math.Min(table(i + 1, j) + 1, table(i, j + 1) + 1))
                    End If
                Next
            Next

            Dim result As New List(Of ClassTrainerCopyDiff.CopyDiffColumn)()
            Dim si As Integer = 0
            Dim aj As Integer = 0
            ' Every step follows a move that keeps the table value optimal, so the non-correct
            ' columns add up to table(0, 0). Ties prefer correct, then wrong, then missed, then
            ' extra, and the Else branch is only reached with aj < n.
            While si < m OrElse aj < n
                If si < m AndAlso aj < n AndAlso sentChars(si) = ans(aj) AndAlso
                   table(si, aj) = table(si + 1, aj + 1) Then
                    result.Add(New ClassTrainerCopyDiff.CopyDiffColumn() With {
                        .SentChar = sentChars(si),
                        .AnswerChar = ans(aj),
                        .State = ClassTrainerCopyDiff.CopyDiffState.Correct,
                        .WordStart = wordStarts(si),
                        .AnswerIndex = aj})
                    si += 1
                    aj += 1
                ElseIf si < m AndAlso aj < n AndAlso table(si, aj) = table(si + 1, aj + 1) + 1 Then
                    result.Add(New ClassTrainerCopyDiff.CopyDiffColumn() With {
                        .SentChar = sentChars(si),
                        .AnswerChar = ans(aj),
                        .State = ClassTrainerCopyDiff.CopyDiffState.Substituted,
                        .WordStart = wordStarts(si),
                        .AnswerIndex = aj})
                    si += 1
                    aj += 1
                ElseIf si < m AndAlso table(si, aj) = table(si + 1, aj) + 1 Then
                    ' Missed columns carry Chr(0) as the answer and AnswerIndex -1. The extra
                    ' columns below carry Chr(0) as the sent character and never start a word.
                    result.Add(New ClassTrainerCopyDiff.CopyDiffColumn() With {
                        .SentChar = sentChars(si),
                        .AnswerChar = Chr(0),
                        .State = ClassTrainerCopyDiff.CopyDiffState.Missed,
                        .WordStart = wordStarts(si),
                        .AnswerIndex = -1})
                    si += 1
                Else
                    result.Add(New ClassTrainerCopyDiff.CopyDiffColumn() With {
                        .SentChar = Chr(0),
                        .AnswerChar = ans(aj),
                        .State = ClassTrainerCopyDiff.CopyDiffState.Extra,
                        .WordStart = False,
                        .AnswerIndex = aj})
                    aj += 1
                End If
            End While

            Return result
        End Function

        ''' <summary>
        ''' The whole scoring: aligns the copy and tallies the four states into the result.
        ''' </summary>
        ''' <param name="category">The Rx-groups category.</param>
        ''' <param name="speedMarks">The speed in marks per minute.</param>
        ''' <param name="sentText">The text that was sent.</param>
        ''' <param name="copyText">Your copy.</param>
        ''' <returns>The result with columns and error counts.</returns>
        Public Shared Function Score(ByVal category As String,
                                     ByVal speedMarks As Integer,
                                     ByVal sentText As String,
                                     ByVal copyText As String) As ClassRxGroupsResult

            Dim result As New ClassRxGroupsResult() With {
                .Category = ClassRxGroupsText.NormalizeCategory(category),
                .SpeedMarks = speedMarks,
                .SentText = If(sentText, "").Trim(),
                .CopyText = If(copyText, "").Trim()}
            result.Columns = Align(result.SentText, StripForScoring(result.CopyText))

            ' The errors are also counted per five-letter group of the sent text.
            Dim groupNumber As Integer = 0
            ' Every non-extra column stands for one sent character, so this is the count of sent
            ' characters without whitespace.
            Dim sentCount As Integer = result.Columns.Where(
                Function(c) c.State <> ClassTrainerCopyDiff.CopyDiffState.Extra).Count()
            ' The group size is taken from MaxErrors, so changing MaxErrors also changes the
            ' grouping. For 23 sent characters this gives 5 groups.
            Dim groupCount As Integer = CInt(Math.Ceiling(sentCount / CDbl(MaxErrors)))
            ' There is at least one group, so extras typed against an empty sent text still have a
            ' slot.
            Dim groupErrors As List(Of Integer) = Enumerable.ToList(Enumerable.Repeat(0, Math.Max(1, groupCount)))
            For Each c As ClassTrainerCopyDiff.CopyDiffColumn In result.Columns
                Dim group As Integer
                If c.State = ClassTrainerCopyDiff.CopyDiffState.Extra Then
                    ' The extra column is located after the previous sent column, so it belongs
                    ' to the same group.
                    group = Math.Max(0, groupNumber - 1) \ MaxErrors
                Else
                    group = groupNumber \ MaxErrors
                    groupNumber += 1
                End If
                Select Case c.State
                    Case ClassTrainerCopyDiff.CopyDiffState.Correct : result.Correct += 1
                    Case ClassTrainerCopyDiff.CopyDiffState.Substituted : result.Wrong += 1
                    Case ClassTrainerCopyDiff.CopyDiffState.Missed : result.Missed += 1
                    Case ClassTrainerCopyDiff.CopyDiffState.Extra : result.Extra += 1
                End Select
                If c.State <> ClassTrainerCopyDiff.CopyDiffState.Correct AndAlso
                   group < groupErrors.Count Then
                    groupErrors(group) = groupErrors(group) + 1
                End If
            Next

            result.SentMarks = sentCount
            ' This equals the edit distance, table(0, 0) in Align.
            result.Errors = result.Wrong + result.Missed + result.Extra
            result.GroupErrors = groupErrors
            Return result
        End Function

        ''' <summary>
        ''' The hint text of one column for the copy table, one sentence.
        ''' </summary>
        ''' <param name="column">The column.</param>
        ''' <param name="groupNumber">The letter group number.</param>
        ''' <returns>For instance "Group 3: sent E, you typed X (wrong)".</returns>
        Public Shared Function ColumnHint(ByVal column As ClassTrainerCopyDiff.CopyDiffColumn,
                                          ByVal groupNumber As Integer) As String
            ' Each branch formats only the character that is set, because the other one is Chr(0)
            ' for missed and extra columns. Case Else covers Extra.
            Select Case column.State
                Case ClassTrainerCopyDiff.CopyDiffState.Correct
                    Return String.Format("Group {0}: {1}, correct", groupNumber, column.SentChar)
                Case ClassTrainerCopyDiff.CopyDiffState.Substituted
                    Return String.Format("Group {0}: sent {1}, you typed {2} (wrong)",
                                         groupNumber, column.SentChar, column.AnswerChar)
                Case ClassTrainerCopyDiff.CopyDiffState.Missed
                    Return String.Format("Group {0}: sent {1}, nothing typed (missed)",
                                         groupNumber, column.SentChar)
                Case Else
                    Return String.Format("Group {0}: you typed {1}, not sent (extra)",
                                         groupNumber, column.AnswerChar)
            End Select
        End Function

        ''' <summary>
        ''' The score header above the copy table, "Amateur 70 CpM: 3 errors, score 74 CpM".
        ''' </summary>
        ''' <param name="result">The result.</param>
        ''' <returns>One line.</returns>
        Public Shared Function ResultLine(ByVal result As ClassRxGroupsResult) As String
            If result Is Nothing Then Return ""
            ' The singular form is used for exactly one error.
            Dim errorText As String = If(result.Errors = 1, "1 error",
                                         String.Format("{0} errors", result.Errors))
            If result.Valid Then
                Return String.Format("{0} {1} CpM: {2}, score {3} CpM",
                                     result.Category, result.SpeedMarks, errorText, result.Score)
            End If
            Return String.Format("{0} {1} CpM: {2}, not scored (more than {3})",
                                 result.Category, result.SpeedMarks, errorText, MaxErrors)
        End Function

        ''' <summary>
        ''' The detail lines below the table, the error distribution over the groups.
        ''' </summary>
        ''' <param name="result">The result.</param>
        ''' <returns>Several lines.</returns>
        Public Shared Function DetailLines(ByVal result As ClassRxGroupsResult) As String
            If result Is Nothing Then Return ""
            Dim detailText As New StringBuilder()
            ' The invariant culture keeps the period as the decimal separator, for instance "87.5
            ' %".
            detailText.AppendLine(String.Format(CultureInfo.InvariantCulture,
                "Sent {0} marks in {1} groups, {2} copied correctly ({3:0.0} %)",
                result.SentMarks, result.GroupErrors.Count, result.Correct, result.AccuracyPercent))
            detailText.AppendLine(String.Format(
                "Wrong {0}, missed {1}, additional {2} = {3} errors (at most {4} for a score)",
                result.Wrong, result.Missed, result.Extra, result.Errors, MaxErrors))

            ' Group numbers are shown from 1.
            Dim problemGroups As List(Of (ErrorCount As Integer, GroupNumber As Integer)) =
                Enumerable.Where(Enumerable.Select(result.GroupErrors,
                                                   Function(e, i) (ErrorCount:=e, GroupNumber:=i + 1)),
                                 Function(g) g.ErrorCount > 0).ToList()
            ' Aggregate without a seed throws on an empty sequence, so the list is only joined
            ' when it has entries. With 12 groups, 10 are listed and " and 2 more" is added.
            If problemGroups.Count > 0 Then
                Dim groupNumbers As String = Enumerable.Select(Enumerable.Take(problemGroups, 10),
                    Function(g) String.Format("{0} ({1})", g.GroupNumber, g.ErrorCount)) _
                    .Aggregate(Function(a, b) a & ", " & b)
                If problemGroups.Count > 10 Then
                    groupNumbers &= String.Format(" and {0} more", problemGroups.Count - 10)
                End If
                detailText.AppendLine("Groups with errors: " & groupNumbers)
            End If
            ' This drops the line break left by the last AppendLine.
            Return detailText.ToString().TrimEnd()
        End Function

    End Class

End Namespace
