Option Strict On
Option Explicit On

Namespace CW1
    ''' <summary>
    ''' The pure logic behind the partial-callsign candidate list: for typed letters, which known
    ''' calls they could belong to. The drawing of the lists is kept in
    ''' <see cref="ClassArenaCheckPartialView"/>.
    ''' 
    ''' Given a typed string the function returns, in order, the exact match
    ''' (<see cref="ArenaPartialMatch.Exact"/>), the calls that begin with the typed letters, the
    ''' calls that contain them elsewhere (<c>?</c> matches any single character), and the "one off"
    ''' calls that are within one insertion, deletion or substitution of the typed letters. The
    ''' result is capped at <see cref="MaxPerList"/> entries by default.
    ''' </summary>
    Public NotInheritable Class ClassArenaCheckPartial
        ''' <summary>Fewer than this many non-wildcard characters never produces a list.</summary>
        Public Const MinimumCharacters As Integer = 2
        ''' <summary>The "one off" list only kicks in once the typed string is this long, so that it
        ''' does not drown out the exact and contained matches.</summary>
        Public Const OneOffFromLength As Integer = 4
        ''' <summary>Default cap on the number of matches returned.</summary>
        Public Const MaxPerList As Integer = 48

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Best interpretation of free text as call letters: trimmed, upper cased and with all
        ''' spaces removed. <c>?</c> survives as a single character wildcard. Returns the empty
        ''' string when there are fewer than <see cref="MinimumCharacters"/> non-wildcard characters.
        ''' </summary>
        Public Shared Function Normalize(typed As String) As String
            ' Inner spaces are removed as well as outer ones, so "w1 aw" becomes "W1AW"; a null
            ' input counts as empty.
            Dim letters = If(typed, "").Trim().ToUpperInvariant().Replace(" ", "")
            Dim count = 0
            For Each c As Char In letters
                ' Wildcards do not count towards the minimum, so "A?" gives "" but "A?B" is kept
                ' with its wildcard.
                If c <> "?"c Then count += 1
            Next
            Return If(count < MinimumCharacters, "", letters)
        End Function

        ''' <summary>
        ''' The partial matches for typed text against a list of callsigns. Exact first, then calls
        ''' beginning with the typed letters, then calls containing them elsewhere, then "one off"
        ''' candidates; a worked call is flagged rather than removed from the list.
        ''' </summary>
        Public Shared Function Find(typed As String, calls As IEnumerable(Of String),
                                    Optional isWorked As Func(Of String, Boolean) = Nothing,
                                    Optional max As Integer = MaxPerList) As List(Of ArenaPartialMatch)
            Dim result As New List(Of ArenaPartialMatch)
            Dim pattern = Normalize(typed)
            ' An empty pattern means too few characters; the caller always gets a list, never
            ' Nothing.
            If pattern.Length = 0 OrElse calls Is Nothing Then Return result
            Dim hasWildcard = (pattern.IndexOf("?"c) >= 0)
            ' One-off candidates need at least four characters and no wildcard, e.g. "W1AW" but
            ' not "W1A" or "W1A?".
            Dim oneOffAllowed = Not hasWildcard AndAlso Not (pattern.Length < OneOffFromLength)
            Dim beginsWith As New List(Of String)
            Dim contains As New List(Of String)
            Dim oneAway As New List(Of String)
            Dim exact As String = Nothing
            ' Duplicates are judged after upper casing, so "w1aw" and "W1AW" give one entry and
            ' the first occurrence wins.
            Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
            For Each raw In calls
                If String.IsNullOrEmpty(raw) Then Continue For
                Dim call1 = raw.ToUpperInvariant()
                If Not seen.Add(call1) Then Continue For
                ' This is the first matching window, so a call that holds the pattern both at its
                ' start and later counts as begins-with.
                Dim position = If(hasWildcard, IndexOfWithWildcards(call1, pattern), call1.IndexOf(pattern, StringComparison.Ordinal))
                If position >= 0 Then
                    ' Only one exact call is kept; with a wildcard pattern a later full-length
                    ' match replaces an earlier one.
                    If call1.Length = pattern.Length Then
                        exact = call1
                    ElseIf position = 0 Then
                        beginsWith.Add(call1)
                    Else
                        contains.Add(call1)
                    End If
                ElseIf oneOffAllowed AndAlso IsOneAway(call1, pattern) Then
                    oneAway.Add(call1)
                End If
            Next
            ' Without an isWorked callback every call is reported as not worked.
            Dim isWorkedOrNot = Function(c As String) isWorked IsNot Nothing AndAlso isWorked(c)
            ' The exact call is added before any cap check, so even with max 0 the result holds
            ' it.
            If exact IsNot Nothing Then result.Add(New ArenaPartialMatch(exact, True, False, isWorkedOrNot(exact)))
            beginsWith.Sort(StringComparer.Ordinal)
            contains.Sort(StringComparer.Ordinal)
            oneAway.Sort(StringComparer.Ordinal)
            ' Begins-with calls come before contained ones and share one cap; once the cap is
            ' reached nothing else is added.
            For Each group As List(Of String) In {beginsWith, contains}
                For Each call1 In group
                    If result.Count >= max Then Return result
                    result.Add(New ArenaPartialMatch(call1, False, False, isWorkedOrNot(call1)))
                Next
            Next
            For Each call1 In oneAway
                ' One-off calls only fill whatever room the earlier groups left.
                If result.Count >= max Then Exit For
                result.Add(New ArenaPartialMatch(call1, False, True, isWorkedOrNot(call1)))
            Next
            Return result
        End Function

        ''' <summary>
        ''' Index of <paramref name="pattern"/> (whose <c>?</c> each match any one character) within
        ''' <paramref name="callsign"/>, or -1 if no window of the callsign matches.
        ''' </summary>
        Private Shared Function IndexOfWithWildcards(callsign As String, pattern As String) As Integer
            ' When the pattern is longer than the call the range is empty and the result is -1.
            For start As Integer = 0 To callsign.Length - pattern.Length
                Dim match = True
                For i As Integer = 0 To pattern.Length - 1
                    If pattern(i) <> "?"c AndAlso pattern(i) <> callsign(start + i) Then
                        match = False
                        Exit For
                    End If
                Next
                If match Then Return start
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Is <paramref name="a"/> within one insertion, deletion or substitution of
        ''' <paramref name="b"/>? Strings of the same length must differ in exactly one place;
        ''' strings whose lengths differ by one must match once a single character is skipped in the
        ''' longer one.
        ''' </summary>
        Public Shared Function IsOneAway(a As String, b As String) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return False
            Dim difference = a.Length - b.Length
            If difference < -1 OrElse difference > 1 Then Return False
            If difference = 0 Then
                Dim diffs = 0
                For i As Integer = 0 To a.Length - 1
                    If a(i) <> b(i) Then
                        diffs += 1
                        If diffs > 1 Then Return False
                    End If
                Next
                ' Identical strings are not one away: zero differences give False.
                Return diffs = 1
            End If
            Dim longer = If(difference > 0, a, b)
            Dim shorter = If(difference > 0, b, a)
            Dim i2 = 0
            Dim j = 0
            Dim gapUsed = False
            ' The longer string may skip at most one character; a second mismatch fails.
            Do While i2 < longer.Length AndAlso j < shorter.Length
                If longer(i2) = shorter(j) Then
                    i2 += 1
                    j += 1
                Else
                    If gapUsed Then Return False
                    gapUsed = True
                    i2 += 1
                End If
            Loop
            ' The lengths differ by one, so at most one trailing character of the longer string is
            ' left over, and it counts as the insertion.
            Return True
        End Function
    End Class

    ''' <summary>
    ''' A value type; Find never sets Exact and OneOff on the same entry.
    ''' </summary>
    Public Structure ArenaPartialMatch
        ''' <summary>The callsign as it appeared in the source list, upper cased.</summary>
        Public Callsign As String
        ''' <summary>True when the typed letters equal the whole callsign.</summary>
        Public Exact As Boolean
        ''' <summary>True for "one off" candidates, false for exact and contained ones.</summary>
        Public OneOff As Boolean
        ''' <summary>True when this callsign has already been worked.</summary>
        Public Worked As Boolean
        Public Sub New(callsign As String, exact As Boolean, oneOff As Boolean, worked As Boolean)
            Me.Callsign = callsign
            Me.Exact = exact
            Me.OneOff = oneOff
            Me.Worked = worked
        End Sub
    End Structure
End Namespace
