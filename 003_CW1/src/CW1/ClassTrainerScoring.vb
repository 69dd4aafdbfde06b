Namespace CW1
''' <summary>Scores drawn from a trainer profile.</summary>
Public Module ClassTrainerScoring

    ''' <summary>The most frequent confusions ("E|I", count), most frequent first.</summary>
    Public Function GetTopConfusions(profile As ClassTrainerProfile, count As Integer) As List(Of Tuple(Of String, Integer))
        If profile Is Nothing Then Return New List(Of Tuple(Of String, Integer))
        Return profile.Confusions.Where(Function(kv) kv.Value IsNot Nothing AndAlso kv.Value.Count > 0).
            OrderByDescending(Function(kv) kv.Value.Count).ThenBy(Function(kv) kv.Key, StringComparer.Ordinal).
            Take(count).Select(Function(kv) Tuple.Create(kv.Key, kv.Value.Count)).ToList()
    End Function

End Module
End Namespace
