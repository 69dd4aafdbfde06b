Namespace CW1

    ''' <summary>What a simulated band station is doing.</summary>
    Public Enum ArenaBandStationState
        Idle
        Tuning
        Ready
        Cq
        Cqing
        UserQso
        GhostQso
        Moving
    End Enum

End Namespace
