Namespace CW1

''' <summary>The band levels of the running session as the caller pile takes them.</summary>
Partial Public Class ClassContestArenaEngine

    ''' <summary>The running pile takes the band levels at once: a HEAVY flag only where its effect
    ''' is on, and NOISE HEAVY thins the pile to weaker callers.</summary>
    Private Sub ApplyLevelsToPile()
        Dim cfg = _cfg
        Dim live = _pool?.Config
        If cfg Is Nothing OrElse live Is Nothing Then Return
        live.QrmEnabled = cfg.QrmEnabled : live.QrmHeavy = cfg.QrmEnabled AndAlso cfg.QrmHeavy
        live.QsbEnabled = cfg.QsbEnabled : live.QsbHeavy = cfg.QsbEnabled AndAlso cfg.QsbHeavy
        live.FlutterEnabled = cfg.FlutterEnabled : live.FlutterHeavy = cfg.FlutterEnabled AndAlso cfg.FlutterHeavy
        live.LidsEnabled = cfg.LidsEnabled : live.LidsHeavy = cfg.LidsEnabled AndAlso cfg.LidsHeavy
        live.WeakPile = cfg.NoiseEnabled AndAlso cfg.NoiseHeavy
    End Sub

End Class

End Namespace
