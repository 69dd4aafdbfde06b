Namespace CW1

''' <summary>The session's live PITCH: the own sidetone and the centre for new callers follow it.</summary>
Partial Public Class ClassContestArenaEngine

    ''' <summary>Sets the own tone while a session runs: the sidetone and the centre new callers
    ''' are spread around move at once; callers already in the pile keep their audio pitch.</summary>
    Public Sub SetToneHz(hz As Double)
        Dim cfg = _cfg
        Dim oldHz = If(cfg Is Nothing, _router.OwnToneHz, cfg.ToneHz)
        If cfg IsNot Nothing Then cfg.ToneHz = hz
        _router.OwnToneHz = hz
        _pool?.RebasePitch(oldHz, hz)
    End Sub

End Class
End Namespace
