Namespace CW1
''' <summary>
''' The QSO-mode fixtures of the DX Arena regression pieces: the engine's partner read and set,
''' and a standard-style QSO whose partner has sent its exchange.
''' </summary>
Partial Module TestDxArenaRegression

    ''' <summary>The engine's QSO partner, or Nothing.</summary>
    Private Function QsoPartner(engine As ClassContestArenaEngine) As ClassQsoSimOperator
        Dim pool = GetField(Of ClassContestCallerPool)(engine, "_pool")
        Return pool?.ActiveCaller?.Op
    End Function

    ''' <summary>Makes op the engine's QSO partner, in place of any partner before it.</summary>
    Private Sub SetQsoPartner(engine As ClassContestArenaEngine, op As ClassQsoSimOperator)
        InvokePrivate(engine, "PutPartner", op)
    End Sub

    ''' <summary>A standard-style run QSO of RENREDEX (FRANK, ULM) with WD0ENC (FLOYD, ALLENTOWN PA,
    ''' gives 589), who answered the CQ and has sent its exchange; its replies reach the router.</summary>
    Private Function FarewellFixture(router As FarewellRouter) As ClassContestArenaEngine
        Dim standard = QsoStyleDefinition.BuiltInStyles().Single(Function(s) s.Id = "standard")
        Dim engine = QsoEngine(router, standard, QsoTrainerMode.RunMode, QsoLevelPreset.BuiltInLevels()(0), "RENREDEX", "FRANK", "ULM")
        Dim partner = Persona("WD0ENC")
        partner.OpName = "FLOYD"
        partner.Qth = "ALLENTOWN PA"
        partner.RstGiven = 589
        SetQsoPartner(engine, New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, partner, standard.Id, "RENREDEX",
                                                      QsoOperatorState.SentExchange, Nothing, True))
        Return engine
    End Function

End Module
End Namespace
