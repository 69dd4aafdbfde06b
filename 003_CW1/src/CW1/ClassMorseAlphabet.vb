' Builds a case-insensitive table from characters to Morse codes (1 = dot, 2 = dash) once, when
' the type is first used. It also turns text into a flat list of ExpectedElement entries: signals,
' gaps inside a character, gaps between characters and gaps between words. TextToExpectedElements
' looks up each non-whitespace character through GetPattern and drops characters that have no
' pattern. Each entry is tagged with the index of the recognised character it came from.
Imports CW1

Namespace CW1
Public Class ClassMorseAlphabet

    Public Class MorsePattern
        Property Character As String
        Property Elements As Integer()

        Public Sub New(ch As String, ParamArray elems As Integer())
            Character = ch
            Elements = elems
        End Sub

        ''' <summary>The number of alternating signal/intra-gap entries this character
        ''' occupies in the ExpectedElements array after TextToExpectedElements() has run.</summary>
        Public ReadOnly Property TimingElementCount As Integer
            Get
                If Elements Is Nothing OrElse Elements.Length = 0 Then Return 0
                ' A character with n signals has n-1 gaps between them, so "A" (1, 2) occupies 3
                ' entries: signal, gap, signal.
                Return Elements.Length * 2 - 1
            End Get
        End Property
    End Class

    ' Letters / digits / punctuation.
    ' 1 = dot, 2 = dash.
    Private Shared ReadOnly _lookup As New Dictionary(Of String, MorsePattern)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Runs once, before the first access to _lookup. Because Add assigns through the indexer, a
    ''' repeated key would keep its last pattern instead of throwing.
    ''' </summary>
    Shared Sub New()
        ' ── Letters ────────────────────────────────────────────────────────────────
        Add("A", 1, 2)
        Add("B", 2, 1, 1, 1)
        Add("C", 2, 1, 2, 1)
        Add("D", 2, 1, 1)
        Add("E", 1)
        Add("F", 1, 1, 2, 1)
        Add("G", 2, 2, 1)
        Add("H", 1, 1, 1, 1)
        Add("I", 1, 1)
        Add("J", 1, 2, 2, 2)
        Add("K", 2, 1, 2)
        Add("L", 1, 2, 1, 1)
        Add("M", 2, 2)
        Add("N", 2, 1)
        Add("O", 2, 2, 2)
        Add("P", 1, 2, 2, 1)
        Add("Q", 2, 2, 1, 2)
        Add("R", 1, 2, 1)
        Add("S", 1, 1, 1)
        Add("T", 2)
        Add("U", 1, 1, 2)
        Add("V", 1, 1, 1, 2)
        Add("W", 1, 2, 2)
        Add("X", 2, 1, 1, 2)
        Add("Y", 2, 1, 2, 2)
        Add("Z", 2, 2, 1, 1)
        ' Umlauts
        Add("Ä", 1, 2, 1, 2)
        Add("Ö", 2, 2, 2, 1)
        Add("Ü", 1, 1, 2, 2)
        ' ── Digits ─────────────────────────────────────────────────────────────────
        Add("0", 2, 2, 2, 2, 2)
        Add("1", 1, 2, 2, 2, 2)
        Add("2", 1, 1, 2, 2, 2)
        Add("3", 1, 1, 1, 2, 2)
        Add("4", 1, 1, 1, 1, 2)
        Add("5", 1, 1, 1, 1, 1)
        Add("6", 2, 1, 1, 1, 1)
        Add("7", 2, 2, 1, 1, 1)
        Add("8", 2, 2, 2, 1, 1)
        Add("9", 2, 2, 2, 2, 1)
        ' ── Punctuation ────────────────────────────────────────────────────────────
        Add(".", 1, 2, 1, 2, 1, 2)
        Add(",", 2, 2, 1, 1, 2, 2)
        Add("?", 1, 1, 2, 2, 1, 1)
        Add("/", 2, 1, 1, 2, 1)
        Add("=", 2, 1, 1, 1, 2)
        Add("+", 1, 2, 1, 2, 1)
        Add("-", 2, 1, 1, 1, 1, 2)
        Add(":", 2, 2, 2, 1, 1, 1)
        Add(";", 2, 1, 2, 1, 2, 1)
        Add("!", 2, 1, 2, 1, 2, 2)
        Add("'", 1, 2, 2, 2, 2, 1)
        Add("@", 1, 2, 2, 1, 2, 1)
    End Sub

    Private Shared Sub Add(ch As String, ParamArray elems As Integer())
        _lookup(ch) = New MorsePattern(ch, elems)
    End Sub

    ''' <summary>Returns the MorsePattern for a character, or Nothing if not found.</summary>
    Public Shared Function GetPattern(ch As String) As MorsePattern
        Dim result As MorsePattern = Nothing
        ' On a miss TryGetValue leaves result as Nothing, and callers skip that character.
        _lookup.TryGetValue(ch, result)
        Return result
    End Function

    ''' <summary>
    ''' Converts arbitrary text to a flat list of ExpectedElements suitable for
    ''' direct comparison against the decoded Morse signal stream.
    ''' Word boundaries  -> ExpectedElementType.WordPause
    ''' Char gaps        -> ExpectedElementType.CharPause
    ''' Intra-char gaps  -> ExpectedElementType.IntraPause
    ''' </summary>
    Public Shared Function TextToExpectedElements(text As String) As List(Of ExpectedElement)
        Dim result As New List(Of ExpectedElement)
        If String.IsNullOrEmpty(text) Then Return result

        Dim upper As String = text.ToUpperInvariant()
        ' Only characters that produce a pattern advance this counter, so for "A B" the B gets
        ' index 1, not its string position 2.
        Dim charIdx As Integer = 0

        For i = 0 To upper.Length - 1
            Dim ch As Char = upper(i)

            If Char.IsWhiteSpace(ch) Then
                ' Traced for "E  T": E adds Signal(1) and CharPause. The first space swaps that
                ' CharPause for a WordPause, and the second space adds nothing because the last
                ' entry is already a WordPause. Leading whitespace adds nothing because the list
                ' is still empty.
                If result.Count > 0 AndAlso result(result.Count - 1).ElementType <> ExpectedElementType.WordPause Then
                    If result(result.Count - 1).ElementType = ExpectedElementType.CharPause Then
                        result.RemoveAt(result.Count - 1)
                    End If
                    ' The WordPause carries the index of the next recognised character, since
                    ' charIdx was already advanced past the previous one.
                    result.Add(New ExpectedElement(ExpectedElementType.WordPause, 0, charIdx))
                End If
                Continue For
            End If

            Dim pat = GetPattern(ch.ToString())
            ' An unknown character leaves the previous CharPause in place, so "A#B" yields the
            ' same list as "AB".
            If pat Is Nothing Then Continue For

            For j = 0 To pat.Elements.Length - 1
                result.Add(New ExpectedElement(ExpectedElementType.Signal, pat.Elements(j), charIdx))
                ' Gaps go only between signals, which matches TimingElementCount's 2n-1.
                If j < pat.Elements.Length - 1 Then
                    result.Add(New ExpectedElement(ExpectedElementType.IntraPause, 0, charIdx))
                End If
            Next
            result.Add(New ExpectedElement(ExpectedElementType.CharPause, 0, charIdx))
            charIdx += 1
        Next

        ' Removing a trailing CharPause or WordPause makes a non-empty list always end on a
        ' Signal, so "E " gives just Signal(1).
        If result.Count > 0 Then
            Dim last = result(result.Count - 1).ElementType
            If last = ExpectedElementType.CharPause OrElse last = ExpectedElementType.WordPause Then
                result.RemoveAt(result.Count - 1)
            End If
        End If

        Return result
    End Function

End Class

Public Class ExpectedElement

    Property ElementType As ExpectedElementType
    Property DotDash As Integer    ' 1 = dot, 2 = dash
    ''' <summary>
    ''' This holds the recognised-character counter from TextToExpectedElements, not a position in
    ''' the source text.
    ''' </summary>
    Property CharIndex As Integer

    Public Sub New(eType As ExpectedElementType, dotDash As Integer, charIdx As Integer)
        Me.ElementType = eType
        Me.DotDash = dotDash
        Me.CharIndex = charIdx
    End Sub

End Class

End Namespace
