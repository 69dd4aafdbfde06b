' Builds space-separated drill groups from a charset so that about half of all characters drawn
' are weak ones, counted across successive Build calls. Build splits the charset into weak and
' normal pools and sets each group's weak share from running totals. It draws characters through
' TakeCharacter from two shuffle bags that persist between calls until the pool key changes or
' Reset runs.
Namespace CW1
''' <summary>
''' Stateful builder that produces half-frequency weighted drill prompts.
''' Stateful so callers can call <see cref="Reset"/> when a pool changes,
''' allowing shuffle bags to mix across groups and prompt boundaries.
''' </summary>
Friend NotInheritable Class ClassAdvancedDrillPromptBuilder
    Private ReadOnly _random As Random

    Private _poolKey As String
    Private _total As Integer
    Private _weakTotal As Integer
    Private ReadOnly _weakBag As New List(Of Char)
    Private ReadOnly _normalBag As New List(Of Char)

    Public Sub New(Optional random As Random = Nothing)
        _random = If(random, New Random())
    End Sub

    Public Sub Reset()
        _poolKey = Nothing
        _total = 0
        _weakTotal = 0
        _weakBag.Clear()
        _normalBag.Clear()
    End Sub

    Public Function Build(weakCharacters As IEnumerable(Of Char), charset As String, groupsPerPrompt As Integer, groupLength As Integer) As String
        If weakCharacters Is Nothing Then Return String.Empty

        Dim weakSet = weakCharacters.ToArray()
        If weakSet.Length = 0 Then Return String.Empty

        Dim weakHash As New HashSet(Of Char)(weakSet)
        Dim weakPool = charset.Where(Function(ch) weakHash.Contains(ch)).ToList()
        Dim normalPool = charset.Where(Function(ch) Not weakHash.Contains(ch)).ToList()
        ' Only weak characters present in the charset, in charset order, form the key.
        Dim poolKey = charset & ":" & New String(weakPool.ToArray())

        ' Reset bags when the effective pool changes.
        If _poolKey <> poolKey Then
            Reset()
            _poolKey = poolKey
        End If

        Dim actualGroupLength = Math.Min(groupLength, charset.Length)
        Dim groups As New List(Of String)

        For groupIndex As Integer = 1 To groupsPerPrompt
            ' Ceiling of half the running total including this group, minus weak already emitted;
            ' with group length 5 from fresh state this is 3, then (5+5+1)\2-3 = 2, giving 5 of
            ' 10.
            Dim desiredWeak = (_total + actualGroupLength + 1) \ 2 - _weakTotal
            ' Forces extra weak characters when the normal pool cannot fill the group, otherwise
            ' caps the target by weak pool size and group length, never below zero.
            Dim weakCount = Math.Max(
                Math.Max(actualGroupLength - normalPool.Count,
                         Math.Min(desiredWeak, Math.Min(weakPool.Count, actualGroupLength))),
                0
            )
            ' Keeps characters from repeating within one group.
            Dim used As New HashSet(Of Char)()
            Dim characters As New List(Of Char)()

            For i As Integer = 1 To weakCount
                Dim ch = TakeCharacter(weakPool, _weakBag, used)
                used.Add(ch)
                characters.Add(ch)
            Next

            For i As Integer = weakCount + 1 To actualGroupLength
                Dim ch = TakeCharacter(normalPool, _normalBag, used)
                used.Add(ch)
                characters.Add(ch)
            Next

            ' Mixes the group so weak characters do not always lead it.
            Shuffle(characters)
            groups.Add(New String(characters.ToArray()))
            _total += actualGroupLength
            _weakTotal += weakCount
        Next

        Return String.Join(" ", groups)
    End Function

    ''' <summary>
    ''' Takes the first bag entry not used in this group; if none qualifies, the bag is refilled
    ''' from the full pool and reshuffled, so each character is drawn at most once per refill.
    ''' </summary>
    Private Function TakeCharacter(pool As List(Of Char), bag As List(Of Char), used As HashSet(Of Char)) As Char
        Dim index = bag.FindIndex(Function(ch) Not used.Contains(ch))
        If index < 0 Then
            bag.Clear()
            bag.AddRange(pool)
            Shuffle(bag)
            index = bag.FindIndex(Function(ch) Not used.Contains(ch))
        End If

        Dim character = bag(index)
        bag.RemoveAt(index)
        Return character
    End Function

    ''' <summary>
    ''' Fisher–Yates shuffle in place.
    ''' </summary>
    Private Sub Shuffle(values As List(Of Char))
        For i As Integer = values.Count - 1 To 1 Step -1
            Dim j = _random.Next(i + 1)
            Dim temp = values(i)
            values(i) = values(j)
            values(j) = temp
        Next
    End Sub
End Class
End Namespace
