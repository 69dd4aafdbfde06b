Namespace CW1
''' <summary>
''' The copy of a prompt set against what was sent, column by column: correct, wrong
''' (substituted), missed or extra, aligned by the least edits.
''' </summary>
Public Class ClassTrainerCopyDiff

    Public Enum CopyDiffState
        Correct
        Substituted
        Missed
        Extra
    End Enum

    ''' <summary>One column: the sent and the typed character (Chr(0) where there is none).</summary>
    Public Structure CopyDiffColumn
        Public Property SentChar As Char
        Public Property AnswerChar As Char
        Public Property State As CopyDiffState
        ''' <summary>The sent character begins a word.</summary>
        Public Property WordStart As Boolean
        ''' <summary>The index of the typed character, -1 for a missed one.</summary>
        Public Property AnswerIndex As Integer
        ''' <summary>The character was keyed unevenly.</summary>
        Public Property Uneven As Boolean
    End Structure

    ''' <summary>The columns of the copy against the sent text; blanks in the copy are not scored.</summary>
    Public Shared Function Compute(expected As String, actual As String) As List(Of CopyDiffColumn)
        Dim sent As New List(Of Char), wordStarts As New List(Of Boolean)
        Dim preWord = False
        For Each ch In If(expected, "")
            If Char.IsWhiteSpace(ch) Then
                preWord = sent.Count > 0
            Else
                sent.Add(Char.ToUpperInvariant(ch))
                wordStarts.Add(preWord)
                preWord = False
            End If
        Next
        Dim copy = New String(If(actual, "").ToUpperInvariant().Where(Function(c) Not Char.IsWhiteSpace(c)).ToArray())
        Dim m = sent.Count, n = copy.Length
        ' cost(i, j): the least edits between the sent text from i on and the copy from j on.
        Dim cost(m, n) As Integer
        For i = m To 0 Step -1
            For j = n To 0 Step -1
                If i = m Then
                    cost(i, j) = n - j
                ElseIf j = n Then
                    cost(i, j) = m - i
                Else
                    cost(i, j) = Math.Min(cost(i + 1, j + 1) + If(sent(i) = copy(j), 0, 1), Math.Min(cost(i + 1, j), cost(i, j + 1)) + 1)
                End If
            Next
        Next
        ' Ties prefer correct, then wrong, then missed, then extra.
        Dim result As New List(Of CopyDiffColumn)
        Dim si = 0, aj = 0
        While si < m OrElse aj < n
            If si < m AndAlso aj < n AndAlso cost(si, aj) = cost(si + 1, aj + 1) + If(sent(si) = copy(aj), 0, 1) Then
                result.Add(New CopyDiffColumn With {.SentChar = sent(si), .AnswerChar = copy(aj), .WordStart = wordStarts(si), .AnswerIndex = aj,
                           .State = If(sent(si) = copy(aj), CopyDiffState.Correct, CopyDiffState.Substituted)})
                si += 1 : aj += 1
            ElseIf si < m AndAlso cost(si, aj) = cost(si + 1, aj) + 1 Then
                result.Add(New CopyDiffColumn With {.SentChar = sent(si), .AnswerChar = Chr(0), .WordStart = wordStarts(si), .AnswerIndex = -1, .State = CopyDiffState.Missed})
                si += 1
            Else
                result.Add(New CopyDiffColumn With {.SentChar = Chr(0), .AnswerChar = copy(aj), .AnswerIndex = aj, .State = CopyDiffState.Extra})
                aj += 1
            End If
        End While
        Return result
    End Function

    ''' <summary>The columns that are not correct.</summary>
    Public Shared Function ErrorCount(columns As IEnumerable(Of CopyDiffColumn)) As Integer
        If columns Is Nothing Then Return 0
        Return columns.Count(Function(c) c.State <> CopyDiffState.Correct)
    End Function

    ''' <summary>The number of sent characters (the columns that are not extra).</summary>
    Public Shared Function TargetLength(columns As IEnumerable(Of CopyDiffColumn)) As Integer
        If columns Is Nothing Then Return 0
        Return columns.Count(Function(c) c.State <> CopyDiffState.Extra)
    End Function

End Class
End Namespace
