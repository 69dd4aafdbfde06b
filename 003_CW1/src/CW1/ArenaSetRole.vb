Namespace CW1

    ''' <summary>What a station-set member is leased for.</summary>
    Public Enum ArenaSetRole
        Caller
        Runner
        Ghost
        Part
        Bystander
    End Enum

End Namespace
