Namespace CW1
''' <summary>
''' Picks the characters of a trainer session. Plain picks deal the lesson's characters from
''' shuffled decks, so each comes equally often and none three times in a row. A drill takes
''' every second pick from the weak characters in turn and the others from the rest of the
''' lesson, so half of a drill is weak and the context stays varied.
''' </summary>
Public Class ClassTrainerSessionSelector

    Private ReadOnly _random As Func(Of Double)
    Private ReadOnly _deck As New List(Of Char)
    Private ReadOnly _contextDeck As New List(Of Char)
    Private _drillTurn As Integer
    Private _weakTurn As Integer

    ''' <summary>random gives numbers in [0, 1); Nothing uses a Random.</summary>
    Public Sub New(Optional random As Func(Of Double) = Nothing)
        If random Is Nothing Then
            Dim rnd As New Random()
            random = Function() rnd.NextDouble()
        End If
        _random = random
    End Sub

    ''' <summary>Forgets the decks and turns, for a new session.</summary>
    Public Sub Reset()
        _deck.Clear()
        _contextDeck.Clear()
        _drillTurn = 0
        _weakTurn = 0
    End Sub

    ''' <summary>The next character of the lesson; with drill characters, the next drill pick.</summary>
    Public Function SelectNext(profile As ClassTrainerProfile, drill As IList(Of Char)) As Char
        If drill IsNot Nothing AndAlso drill.Count > 0 Then Return SelectDrill(profile, drill)
        Return Deal(_deck, ClassTrainerKochLogic.GetActiveCharacters(profile).ToList())
    End Function

    ''' <summary>The next drill character: weak and context picks take turns.</summary>
    Public Function SelectDrill(profile As ClassTrainerProfile, weak As IList(Of Char)) As Char
        Dim active = ClassTrainerKochLogic.GetActiveCharacters(profile)
        Dim weakPool = If(weak, New List(Of Char)()).Select(AddressOf Char.ToUpperInvariant).
            Where(Function(c) active.Contains(c)).Distinct().ToList()
        Dim context = active.Where(Function(c) Not weakPool.Contains(c)).ToList()
        If weakPool.Count = 0 Then Return Deal(_deck, active.ToList())
        Dim weakTurn = context.Count = 0 OrElse _drillTurn Mod 2 = 0
        _drillTurn += 1
        If Not weakTurn Then Return Deal(_contextDeck, context)
        Dim pick = weakPool(_weakTurn Mod weakPool.Count)
        _weakTurn += 1
        Return pick
    End Function

    ''' <summary>The next card of the deck, shuffling a fresh one from the pool when it runs out
    ''' or holds characters no longer in the pool.</summary>
    Private Function Deal(deck As List(Of Char), pool As List(Of Char)) As Char
        If deck.Any(Function(c) Not pool.Contains(c)) Then deck.Clear()
        If deck.Count = 0 Then
            deck.AddRange(pool)
            For i = deck.Count - 1 To 1 Step -1
                Dim j = Math.Min(i, CInt(Math.Floor(_random() * (i + 1))))
                Dim t = deck(i) : deck(i) = deck(j) : deck(j) = t
            Next
        End If
        Dim card = deck(0)
        deck.RemoveAt(0)
        Return card
    End Function

End Class
End Namespace
