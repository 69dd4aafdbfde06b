Namespace CW1
''' <summary>One band of a session's station set, as the configuration draws the stations that
''' join it: contest stations at the session's speed, tone and level with the contest's
''' exchange.</summary>
Public NotInheritable Class ContestArenaBandSet

    Private ReadOnly _cfg As ContestArenaSessionConfig

    ''' <summary>The band, in meters.</summary>
    Public ReadOnly Property Meters As Integer

    Friend Sub New(cfg As ContestArenaSessionConfig, meters As Integer)
        _cfg = cfg
        Me.Meters = meters
    End Sub

    ''' <summary>A new contest station for this band.</summary>
    Public Function StationPersona() As QsoPersona
        Dim cfg = _cfg
        Return ClassQsoContentGenerator.Instance.CreatePersona(cfg.Wpm, cfg.ToneHz, If(cfg.Level, QsoLevelPreset.BuiltInLevels()(0)), 0.5,
            cfg.QsbEnabled, cfg.FlutterEnabled, cfg.BandEnabled, True, Nothing, False,
            cfg.QsbEnabled AndAlso cfg.QsbHeavy, cfg.FlutterEnabled AndAlso cfg.FlutterHeavy, cfg.NoiseEnabled AndAlso cfg.NoiseHeavy)
    End Function

End Class
End Namespace
