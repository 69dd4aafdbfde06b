Namespace CW1

    ''' <summary>Whatever keeps a station-set member leased while it is on the air.</summary>
    Friend Interface IArenaSetHolder
        Sub EndPile()
        ReadOnly Property HoldsSetMember As Boolean
        ReadOnly Property SetLease As ArenaSetLease
    End Interface

End Namespace
