Namespace CW1

''' <summary>The band of a QSO style: it carries the contest table, sized by ACTIVITY, and its
''' runners stay on their frequencies (none steps aside after its CQs); a runner with a reference
''' (SOTA summit, POTA park) spots it.</summary>
Partial Public Class ClassContestArenaEngine

    ''' <summary>The level the station-count table is read at without the band conditions: a QSO
    ''' style's ACTIVITY, else the CROWD.</summary>
    Friend Shared Function BandTableLevel(cfg As ContestArenaSessionConfig) As Integer
        Return If(cfg.IsQsoStyle, cfg.Activity, cfg.Crowd)
    End Function

    ''' <summary>A QSO style's runner spots its reference; a contest runner spots nothing.</summary>
    Private Shared Function BandSpotComment(persona As QsoPersona, cfg As ContestArenaSessionConfig) As String
        Return If(cfg.IsQsoStyle, If(persona.Reference, ""), "")
    End Function

End Class

End Namespace
