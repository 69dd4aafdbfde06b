Namespace CW1
''' <summary>
''' The operator's own transmissions in the QSO programs, keyed as WinKeyer symbols: the text is
''' split into characters, prosign joins ("&lt;AR&gt;" keys A and R without a letter gap) and
''' buffered speed changes.
''' </summary>
Public Class ClassQsoOwnTxKeyer

    Public Enum WkTokenKind
        Character
        ProsignJoin
        BufferedSpeed
    End Enum

    ''' <summary>Own-TX keyers now keying on the Box (a QSO Trainer or DX Arena session).</summary>
    Private Shared _boxSessions As Integer

    ''' <summary>
    ''' True while a QSO Trainer or DX Arena session keys on the Box; the Box settings then send
    ''' their values without saving them on the Box.
    ''' </summary>
    Public Shared ReadOnly Property AnyBoxSessionActive As Boolean
        Get
            Return Threading.Volatile.Read(_boxSessions) > 0
        End Get
    End Property

    ''' <summary>One WinKeyer symbol of a text.</summary>
    Public NotInheritable Class WkToken
        Public Property Kind As WkTokenKind
        Public Property Ch As Char
        ''' <summary>The absolute speed of a <see cref="WkTokenKind.BufferedSpeed"/> token.</summary>
        Public Property WpmAbs As Integer
    End Class

    ''' <summary>
    ''' The WinKeyer symbols of <paramref name="text"/>: a prosign in angle brackets gives its
    ''' letters with a join before each but the first; every other character stands for itself.
    ''' </summary>
    Public Shared Function TokenizeWinkeySymbols(text As String, wpm As Integer) As List(Of WkToken)
        Dim tokens As New List(Of WkToken)()
        Dim source As String = If(text, "")
        Dim i As Integer = 0
        While i < source.Length
            Dim close As Integer = If(source(i) = "<"c, source.IndexOf(">"c, i + 1), -1)
            If close > i + 1 Then
                For k As Integer = i + 1 To close - 1
                    If k > i + 1 Then tokens.Add(New WkToken With {.Kind = WkTokenKind.ProsignJoin})
                    tokens.Add(New WkToken With {.Kind = WkTokenKind.Character, .Ch = source(k)})
                Next
                i = close + 1
            Else
                tokens.Add(New WkToken With {.Kind = WkTokenKind.Character, .Ch = source(i)})
                i += 1
            End If
        End While
        Return tokens
    End Function

    ''' <summary>
    ''' The words of <paramref name="keyed"/> that went out whole: the last word counts only when
    ''' a space follows it or <paramref name="lastWordComplete"/> says so. "~" parts words too.
    ''' </summary>
    Public Shared Function CompleteWords(keyed As String, lastWordComplete As Boolean) As String
        Dim text As String = If(keyed, "").Replace("~"c, " "c)
        Dim words = text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).ToList()
        If words.Count > 0 AndAlso Not lastWordComplete AndAlso Not text.EndsWith(" ") Then words.RemoveAt(words.Count - 1)
        Return String.Join(" ", words)
    End Function

End Class
End Namespace
