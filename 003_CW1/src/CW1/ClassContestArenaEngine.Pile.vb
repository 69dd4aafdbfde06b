Namespace CW1

''' <summary>The band's runners built one by one, and the ARRL DX sides: who runs and who calls
''' whom.</summary>
Partial Public Class ClassContestArenaEngine

    ''' <summary>A runner for the band, its own roll deciding where it sits and, in the ARRL DX,
    ''' which side it is on: about half the runners are W/VE, and only the other side's runners
    ''' work the user.</summary>
    Private Function CreateBandStation(band As ClassArenaBand, cfg As ContestArenaSessionConfig, rnd As Random) As ClassArenaBandStation
        Dim persona As QsoPersona
        If IsArrlDx Then
            persona = ArrlSidePersona(cfg, rnd.NextDouble() < 0.5, rnd)
        Else
            persona = CreateCallerPersona()
        End If
        Dim newOp As Func(Of ClassQsoSimOperator) =
            Function() New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, persona, cfg.Style.Id, cfg.MyCall,
                                               QsoOperatorState.Cqing, cfg.Contest, False)
        Dim st As New ClassArenaBandStation(persona, newOp(), band.PickFrequencyForNewStation(False)) With {
            .OpFactory = newOp, .Amplitude = MemberBaseAmplitude(persona, cfg), .StationDb = MemberStationDb(persona, cfg),
            .LeaveAfterCqs = StationPolicy.LeaveAfterCqs}
        If IsArrlDx Then st.WorksUser = ClassArrlDxService.IsWveCall(persona.Callsign) <> _arrlUserIsWve
        Return st
    End Function

    ''' <summary>The calls that answer an ARRL DX runner: all from the other side (DX calls a W/VE
    ''' runner, W/VE a DX runner).</summary>
    Private Function GetArrlUserCallers(runner As ClassArenaBandStation, rnd As Random, count As Integer) As List(Of String)
        Dim wve = Not ClassArrlDxService.IsWveCall(runner.Persona.Callsign)
        Return Enumerable.Range(0, Math.Max(1, count)).Select(Function(i) ArrlSidePersona(_cfg, wve, rnd).Callsign).ToList()
    End Function

    ''' <summary>A station of one ARRL DX side: a W/VE call of the roll's making, or a caller
    ''' drawn until it is from outside W/VE.</summary>
    Private Function ArrlSidePersona(cfg As ContestArenaSessionConfig, wve As Boolean, rnd As Random) As QsoPersona
        If wve Then
            Dim prefix = {"K", "W", "N", "AA", "KD", "VE"}(rnd.Next(6))
            Dim suffix = New String(Enumerable.Range(0, 2 + rnd.Next(2)).Select(Function(i) ChrW(65 + rnd.Next(26))).ToArray())
            Return ClassQsoContentGenerator.Instance.CreatePersona(cfg.Wpm, cfg.ToneHz, If(cfg.Level, QsoLevelPreset.BuiltInLevels()(0)), 0.5,
                False, False, _conditions IsNot Nothing, True, prefix & rnd.Next(10).ToString() & suffix, False, False, False, False)
        End If
        Dim persona As QsoPersona = Nothing
        For i = 1 To 40
            persona = CreateCallerPersona()
            If Not ClassArrlDxService.IsWveCall(persona.Callsign) Then Return persona
        Next
        Return persona
    End Function

End Class

End Namespace
