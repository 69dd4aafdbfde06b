Namespace CW1
''' <summary>The DX Arena's station set as the service reports it, band by band.</summary>
Friend NotInheritable Class ClassDxArenaService

    Private Sub New()
    End Sub

    ''' <summary>Of the set's working stations (<see cref="ClassArenaStationSet.AllActiveQsos"/>),
    ''' those on a band: running there, and in QSO (with QSOs made).</summary>
    Friend Shared Function BandState(activeQsos As IEnumerable(Of ArenaStationMember), meters As Integer) As (Running As Integer, InQso As Integer)
        Dim onBand = If(activeQsos, Enumerable.Empty(Of ArenaStationMember)()).
            Where(Function(m) m IsNot Nothing AndAlso m.BandMeters = meters AndAlso m.State = ArenaMemberState.Running).ToList()
        Return (onBand.Count, onBand.Where(Function(m) m.QsoCount > 0).Count())
    End Function

End Class
End Namespace
