Namespace CW1

    ''' <summary>How the arena runs a session: single callers, a pile-up, or a contest.</summary>
    Public Enum ContestArenaMode
        SingleCalls
        PileUp
        Competition
        NearCompetition
    End Enum

End Namespace
