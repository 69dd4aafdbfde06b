Namespace CW1

    ''' <summary>What a simulated band station is doing.</summary>
    Public Enum ArenaBandStationState
        Idle
        Tuning
        Ready
        Cqing
        ''' <summary>The same state as Cqing, under the name the caller pool reads.</summary>
        Cq = Cqing
        UserQso
        GhostQso
        Moving
    End Enum

End Namespace
