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

    ''' <summary>How long a station stays under the noise before it fades out for good.</summary>
    Friend Shared ReadOnly ClosedPathFadeOut As TimeSpan = TimeSpan.FromMinutes(10)

    ''' <summary>The band's stations follow the sun: a station under the noise is marked closed,
    ''' and one closed for <see cref="ClosedPathFadeOut"/> fades out unless the user works it; as
    ''' the band opens, at most three more come on per step, toward the count its liveliness
    ''' carries (none on the split-side DX contests).</summary>
    Private Sub FollowBandStations(cfg As ContestArenaSessionConfig, c As ClassArenaBandConditions, band As ClassArenaBand)
        Dim seg = band.Segment
        Dim stats = c.BandStats(seg)
        Dim nowUtc = c.Clock.UtcNow
        For Each st In band.Stations
            If st.Persona Is Nothing Then Continue For
            Dim level = c.LevelAtUser(seg, st.Persona.Callsign)
            If Not level.HasValue Then Continue For
            If ClassArenaPropagation.SUnitsFor(level.Value + MemberStationDb(st.Persona, cfg)) >= stats.NoiseS Then
                st.ClosedSinceUtc = Date.MinValue
            ElseIf st.ClosedSinceUtc = Date.MinValue Then
                st.ClosedSinceUtc = nowUtc
            ElseIf nowUtc - st.ClosedSinceUtc >= ClosedPathFadeOut AndAlso st.State <> ArenaBandStationState.UserQso Then
                st.RequestLeave()
            End If
        Next
        If cfg.Contest IsNot Nothing AndAlso cfg.Contest.SplitDxSide Then Return
        Dim comeOn = Math.Min(3, CInt(BandStationCount(cfg, seg) * ClassArenaBandConditions.FillFor(stats.Activity)) - band.Count)
        If comeOn <= 0 Then Return
        Dim launch As New BandLaunchContext(Nothing) With {.BandContext = BuildBandContext(cfg),
            .Token = If(_bandCts IsNot Nothing, _bandCts.Token, _sessionCts.Token)}
        For i = 1 To comeOn
            Dim life As New RunLifeContext(Nothing) With {.Context = launch, .Station = CreateBandStation(cfg)}
            band.Add(life.Station)
            Task.Run(New Func(Of Task)(AddressOf life.RunLife), launch.Token)
        Next
    End Sub

End Class
End Namespace
