Namespace CW1
''' <summary>
''' Fixture members of the DX Arena regression pieces of the engine that the pieces use and no
''' piece declares.
''' </summary>
Partial Module TestDxArenaRegression

    Partial Friend NotInheritable Class PcOutputProbe
        Public Players As New List(Of ControlledWavePlayer)
    End Class

    ''' <summary>A contest engine seeded for RENREDEX whose pool holds HA1NA, waiting with his
    ''' answer to the CQ.</summary>
    Private Function ContestExchangeFixture(router As ControlledRouter, contest As ClassContestDefinition) As ClassContestArenaEngine
        Dim style = QsoStyleDefinition.FromContest(contest)
        Dim engine As New ClassContestArenaEngine(router)
        Dim cfg As New ContestArenaSessionConfig With {.Style = style, .Contest = contest, .MyCall = "RENREDEX"}
        SeedEngine(engine, cfg)
        Dim pool = engine.CreateSessionPool(cfg)
        Dim station = Persona("HA1NA")
        GetField(Of List(Of ClassContestCaller))(pool, "_callers").Add(New ClassContestCaller(station,
            New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, station, style.Id, "RENREDEX",
                                    QsoOperatorState.AnsweredCq, contest, True)) With {
            .State = ContestCallerState.Waiting, .Patience = 10})
        SetField(engine, "_pool", pool)
        Return engine
    End Function

End Module
End Namespace
