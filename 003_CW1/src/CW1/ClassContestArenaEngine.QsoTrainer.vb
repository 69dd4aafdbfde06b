Imports System.Threading

Namespace CW1
Partial Public Class ClassContestArenaEngine

    ''' <summary>True while a station sounds on the band, as BandSoundingChanged last told it.</summary>
    Public ReadOnly Property BandSounding As Boolean
        Get
            Return Volatile.Read(_bandSoundingShown) = 1
        End Get
    End Property

End Class
End Namespace
