Namespace CW1

    ''' <summary>A station-set member's state in the contest.</summary>
    Public Enum ArenaMemberState
        Searching
        Running
        Late
        Qrt
    End Enum

End Namespace
