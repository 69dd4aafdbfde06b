Namespace CW1
Partial Public Class ClassContestArenaEngine

    ''' <summary>Whether the band's voices are muted: the rig's dial is outside the band's CW segment.</summary>
    Friend ReadOnly Property CqMuted As Boolean
        Get
            Return _rigOutsideSegment
        End Get
    End Property

End Class
End Namespace
