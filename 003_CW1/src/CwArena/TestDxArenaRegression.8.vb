' Runs one end-to-end test of the arena engine across every QSO flow, each in its own engine built
' with its own router and torn down in a Finally block. The sections run in order: Search &
' Pounce, Auto, Run (at answer probabilities 0 and 1), a partner voiced through a Box router, the
' session summary, and the run-log names. Private fields and methods are reached through GetField,
' SetField and InvokePrivate. This lets the test force states such as a spawned CQ, past silence
' or a station leaving, instead of waiting for timers. Results are reported through Check, which
' takes a description and a Boolean.
Namespace CW1
Partial Module TestDxArenaRegression

    '=========================================================================
    '=== One engine, every QSO flow: S&P, Auto, Run, the Box partner voice,
    '=== the session summary and the run-log names.
    '=========================================================================
    Private Async Function TestOneEngineQsoSessionAsync() As Task
        Dim builtIn As List(Of QsoStyleDefinition) = QsoStyleDefinition.BuiltInStyles()
        Dim standardStyle As QsoStyleDefinition = builtIn.Single(Function(s) s.Id = "standard")
        Dim rstStyle As QsoStyleDefinition = builtIn.Single(Function(s) s.Id = "rst")
        Dim level As QsoLevelPreset = QsoLevelPreset.BuiltInLevels()(0)
        ' The content generator is a shared Instance, so this user location applies to every
        ' engine created below, not just the first.
        ClassQsoContentGenerator.Instance.SetUserLocation("RENREDEX")

        '=== S&P: a CQing station is the partner from its first CQ.
        Dim spRouter As New FarewellRouter()
        ' The Search & Pounce engine uses the RST style and the first built-in level, and passes
        ' empty strings for the two text arguments that the Auto and Run engines fill.
        Dim mainEngine As ClassContestArenaEngine = QsoEngine(spRouter, rstStyle, QsoTrainerMode.SearchPounce, level, "RENREDEX", "", "")
        Try
            Dim Notes As New List(Of String)()
            Dim HiddenNotes As New List(Of String)()
            ' Every conversation line is collected. Lines of kind Hidden are also kept apart, so
            ' the first check can prove the partner's opening CQ arrived only as a hidden entry.
            AddHandler mainEngine.ConversationAppend,
                Sub(kind, text)
                    Notes.Add(text)
                    If kind = QsoConversationKind.Hidden Then HiddenNotes.Add(text)
                End Sub
            ' Calls the private spawn directly with argument 0, so a CQing station exists at once
            ' instead of after the engine's own schedule. The await below then waits up to 3 s for
            ' the router to report that the partner started.
            InvokePrivate(mainEngine, "SpawnCqingOperator", New Object() {0})
            Await spRouter.PartnerStarted.Task.WaitAsync(TimeSpan.FromSeconds(3))
            Dim partner As ClassQsoSimOperator = QsoPartner(mainEngine)
            Dim spStation As ClassArenaBandStation = GetField(Of ClassArenaBandStation)(mainEngine, "_spStation")
            ' Several facts must hold at once. The partner is in Cqing, and the first partner
            ' message begins with "CQ". The engine is not in run mode. The S&P station's Op is
            ' this same partner. The QSO band holds exactly one station. Exactly one hidden note
            ' exists, and it matches that CQ.
            Check($"S&P: the CQing station is the partner from its first CQ, on the one-station band ({spRouter.PartnerMessages(0)})",
                  partner IsNot Nothing AndAlso partner.State = QsoOperatorState.Cqing AndAlso
                  spRouter.PartnerMessages(0).StartsWith("CQ") AndAlso mainEngine.HasActiveOperator AndAlso
                  Not mainEngine.EffectiveRunMode AndAlso spStation IsNot Nothing AndAlso spStation.Op Is partner AndAlso
                  GetField(Of ClassArenaBand)(mainEngine, "_qsoBand").Count = 1 AndAlso
                  HiddenNotes.Count = 1 AndAlso HiddenNotes(0) = spRouter.PartnerMessages(0))
            ' Sets the persona's ReactionSpeedFactor to 0.1 before the user's call is sent.
            partner.Persona.ReactionSpeedFactor = 0.1
            Await mainEngine.SendFreeTextAsync("RENREDEX")
            ' After the call, exactly one more partner message must exist, so the count is 2. The
            ' partner must be in SentExchange and the band station in UserQso. The ESM state built
            ' for the partner's call must show HisCallSent.
            Check($"S&P: my call gets the station's exchange and its CQ loop stands down ({spRouter.PartnerMessages.Last()})",
                  spRouter.PartnerMessages.Count = 2 AndAlso partner.State = QsoOperatorState.SentExchange AndAlso
                  spStation.State = ArenaBandStationState.UserQso AndAlso
                  mainEngine.BuildEsmState(Fields(partner.Persona.Callsign)).HisCallSent)

            Dim LastQso As QsoLogEntry = Nothing
            ' LastQso is replaced on each QsoLogged event, so it holds the entry from LogManually
            ' below.
            AddHandler mainEngine.QsoLogged, Sub(entry) LastQso = entry
            Dim logFields As QsoEntryFieldsSnapshot = Fields(partner.Persona.Callsign)
            ' The received RST is copied from what the persona actually gives. This keeps the
            ' logged fields matching the station's truth, so the check can require CallOk.
            logFields.RstRcvd = partner.Persona.RstGiven.ToString()
            mainEngine.LogManually(logFields)
            Check("S&P: the QSO logs against the station's truth",
                  LastQso IsNot Nothing AndAlso LastQso.HasTruth AndAlso
                  LastQso.TrueCall = partner.Persona.Callsign AndAlso LastQso.CallOk)

            ' The message count is taken before the 73 so the check can prove the partner answered
            ' it.
            Dim messagesBefore As Integer = spRouter.PartnerMessages.Count
            ' Sends the closing text at most three times and stops as soon as no operator is
            ' active. A partner that needs a repeat can still finish, and the loop stays bounded.
            For attempt As Integer = 1 To 3
                If Not mainEngine.HasActiveOperator Then Exit For
                Await mainEngine.SendFreeTextAsync("UR 599 TU 73")
            Next
            ' Once the QSO is finished, the _spStation field must be Nothing. An ESM state built
            ' with an empty call must no longer report HisCallSent.
            Check($"S&P: the 73 finishes the QSO and the station leaves the band ({spRouter.PartnerMessages.Last()})",
                  Not mainEngine.HasActiveOperator AndAlso spRouter.PartnerMessages.Count > messagesBefore AndAlso
                  GetField(Of ClassArenaBandStation)(mainEngine, "_spStation") Is Nothing AndAlso
                  Not mainEngine.BuildEsmState(Fields("")).HisCallSent)

            ' Polls every 50 ms for up to 6 s, which is past the 4.5 s upper end of the expected
            ' window, until a new partner appears.
            Dim cqClock As Stopwatch = Stopwatch.StartNew()
            Dim SimOperator As ClassQsoSimOperator = Nothing
            While cqClock.ElapsedMilliseconds < 6000
                SimOperator = QsoPartner(mainEngine)
                If SimOperator IsNot Nothing Then Exit While
                Await Task.Delay(50)
            End While
            ' The lower bound is 1800 ms rather than 2000 ms, leaving 200 ms slack. SimOperator
            ' must be a different object from the finished partner.
            Check($"S&P: a new station calls CQ 2–4.5 s later ({cqClock.ElapsedMilliseconds} ms)",
                  SimOperator IsNot Nothing AndAlso SimOperator IsNot partner AndAlso
                  SimOperator.State = QsoOperatorState.Cqing AndAlso cqClock.ElapsedMilliseconds >= 1800)

            Dim leavingStation As ClassArenaBandStation = GetField(Of ClassArenaBandStation)(mainEngine, "_spStation")
            Dim activeCaller As ClassContestCaller = GetField(Of ClassContestCallerPool)(mainEngine, "_pool").ActiveCaller
            ' Calls the private leave handler with the current station and the pool's active
            ' caller. This simulates a station whose CQs went unanswered, without waiting for it
            ' to give up.
            InvokePrivate(mainEngine, "SpStationLeft", New Object() {leavingStation, activeCaller})
            ' The left station's operator must end Gone with no active operator. Some conversation
            ' line must name its callsign together with "QSY".
            Check($"S&P: a station that called its CQs into the void QSYs, a new one is due ({String.Join(" | ", Notes)})",
                  SimOperator.State = QsoOperatorState.Gone AndAlso Not mainEngine.HasActiveOperator AndAlso
                  Notes.Any(Function(n) n.Contains(SimOperator.Persona.Callsign) AndAlso n.Contains("QSY")))
        Finally
            EndFixture(mainEngine)
        End Try

        '=== Auto: after the user's silence a station calls CQ.
        Dim autoRouter As New FarewellRouter()
        Dim autoEngine As ClassContestArenaEngine = QsoEngine(autoRouter, standardStyle, QsoTrainerMode.AutoMode, level, "RENREDEX", "HANS", "KIEL")
        Try
            Dim Notes As New List(Of String)()
            AddHandler autoEngine.ConversationAppend, Sub(kind, text) Notes.Add(text)
            Check("Auto without a station runs", autoEngine.EffectiveRunMode AndAlso Not autoEngine.HasActiveOperator)
            ' Backdates the last own transmission by 9 s so the idle watch started next already
            ' sees a silent user.
            SetField(autoEngine, "_lastOwnTxUtc", DateTime.UtcNow.AddSeconds(-9))
            InvokePrivate(autoEngine, "StartAutoIdleWatch", New Object() {})
            Await autoRouter.PartnerStarted.Task.WaitAsync(TimeSpan.FromSeconds(3))
            Dim cqOperator As ClassQsoSimOperator = QsoPartner(autoEngine)
            ' After the station calls CQ, the engine must have left run mode, because the user is
            ' now the caller. The announcement text must appear among the conversation lines.
            Check($"Auto: after the user's silence a station calls CQ and the user hears they are the caller now ({String.Join(" | ", Notes)})",
                  cqOperator IsNot Nothing AndAlso cqOperator.State = QsoOperatorState.Cqing AndAlso
                  Not autoEngine.EffectiveRunMode AndAlso
                  Notes.Any(Function(n) n.Contains("CALLS CQ — YOU ARE THE CALLER NOW")))
        Finally
            EndFixture(autoEngine)
        End Try

        '=== Run: my CQ is answered (or not) by the answer probability.
        For Each answerProbability As Double In New Double() {0, 1}
            Dim runRouter As New FarewellRouter()
            ' Copy probability 1, fuzzy leniency 1 and a forced 599 keep the answering pass from
            ' failing on copy errors.
            Dim testLevel As New QsoLevelPreset With {.Id = "test", .DisplayName = "test",
                                                      .AnswerProbability = answerProbability, .CopyProbability = 1,
                                                      .Patience = 5, .FuzzyLeniency = 1,
                                                      .AlwaysGive599 = True, .PoliteHalfDuplex = True}
            Dim runEngine As ClassContestArenaEngine = QsoEngine(runRouter, standardStyle, QsoTrainerMode.RunMode, testLevel, "RENREDEX", "HANS", "KIEL")
            Try
                Dim Notes As New List(Of String)()
                AddHandler runEngine.ConversationAppend, Sub(kind, text) Notes.Add(text)
                Dim answerStopwatch As Stopwatch = Stopwatch.StartNew()
                Await runEngine.SendFreeTextAsync("CQ CQ DE RENREDEX RENREDEX K")
                ' With probability 0 nobody answers, so the router must record no partner messages
                ' at all.
                If answerProbability = 0 Then
                    Check("Run: nobody answers at an answer probability of 0 — NO ANSWER, CALL AGN",
                          Notes.Contains("NO ANSWER — CALL AGN") AndAlso Not runEngine.HasActiveOperator AndAlso
                          runRouter.PartnerMessages.Count = 0)
                Else
                    ' The 280 ms bound leaves 20 ms slack under the 0.3 s minimum. The answering
                    ' station must be Waiting, and the engine must stay in run mode.
                    Check($"Run: a station answers 0.3–1.5 s after the CQ ({answerStopwatch.ElapsedMilliseconds} ms: {runRouter.PartnerMessages.LastOrDefault()})",
                          runEngine.HasActiveOperator AndAlso runRouter.PartnerMessages.Count = 1 AndAlso
                          QsoPartner(runEngine).State = QsoOperatorState.Waiting AndAlso
                          answerStopwatch.ElapsedMilliseconds >= 280 AndAlso runEngine.EffectiveRunMode)
                End If
            Finally
                EndFixture(runEngine)
            End Try
        Next

        '=== Box QSO: the partner goes out as the router's pitched announcement.
        Dim Commands As New List(Of String)()
        ' This router completes normally, sends to the Box sink with a 650 Hz sidetone, and
        ' records every command sent to the Box instead of transmitting it.
        Dim boxRouter As New ControlledRouter With {.CompleteNormally = True, .Sink = QsoAudioSink.Box, .BoxSidetoneHz = 650}
        boxRouter.BoxSendCommand = Function(command As String)
                                       Commands.Add(command)
                                       Return Task.CompletedTask
                                   End Function
        Dim boxSessionEngine As New ClassContestArenaEngine(boxRouter)
        Dim sessionConfig As New ContestArenaSessionConfig With {.Style = standardStyle, .Level = level,
                                                                 .MyCall = "RENREDEX", .ToneHz = 600, .Wpm = 60}
        SeedEngine(boxSessionEngine, sessionConfig)
        Dim sessionPool As ClassContestCallerPool = boxSessionEngine.CreateSessionPool(sessionConfig)
        ' Installs the created pool as the engine's _pool field, so the engine and the test hold
        ' the same pool instance.
        SetField(boxSessionEngine, "_pool", sessionPool)
        ' This second engine uses a router with default settings. Its pool serves as the
        ' comparison case, which must have no PartnerVoice.
        Dim pcEngine As New ClassContestArenaEngine(New ControlledRouter())
        SeedEngine(pcEngine, sessionConfig)
        Try
            Dim boxPersona As QsoPersona = Persona("K0TST")
            boxPersona.Wpm = 60
            boxPersona.ToneHz = 620
            ' The caller's operator starts directly in SentExchange, so playback can be tested
            ' without running the earlier QSO steps.
            Dim boxCaller As New ClassContestCaller(boxPersona,
                New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, boxPersona, standardStyle.Id, "RENREDEX",
                                        QsoOperatorState.SentExchange, Nothing, True))
            sessionPool.AddPartner(boxCaller)
            Dim played As Boolean
            played = Await sessionPool.PlayPartnerAsync(boxCaller, "EE")
            ' The command must carry the partner's 60 WPM and a 670 Hz pitch. That figure equals
            ' the 650 Hz sidetone plus the 20 Hz by which the partner's 620 Hz tone sits above the
            ' session's 600 Hz.
            Check($"Box QSO: the partner goes out as the router's pitched announcement ({String.Join(" | ", Commands)})",
                  played AndAlso Commands.Contains("ANNOUNCEWPMFREQ:60:670:EE") AndAlso
                  GetField(Of ContestPoolConfig)(sessionPool, "_cfg").PartnerVoice IsNot Nothing AndAlso
                  GetField(Of ContestPoolConfig)(pcEngine.CreateSessionPool(sessionConfig), "_cfg").PartnerVoice Is Nothing)
        Finally
            EndFixture(boxSessionEngine)
            EndFixture(pcEngine)
        End Try

        '=== QSO summary: the session, the clean count, no contest score.
        Dim summaryEngine As ClassContestArenaEngine = FarewellFixture(New FarewellRouter())
        Dim Blocks As New List(Of List(Of String))()
        AddHandler summaryEngine.SessionSummaryReady, Sub(lines) Blocks.Add(lines)
        Dim summaryFields As QsoEntryFieldsSnapshot = Fields("K0TST")
        summaryFields.RstRcvd = "589"
        summaryEngine.LogManually(summaryFields)
        summaryEngine.StopSession()
        ' StopSession must raise exactly one summary block. Its first line reports one QSO, some
        ' line starts with "CLEAN ", and no line mentions a score.
        Check($"QSO summary: the session, the clean count, no contest score ({String.Join(" | ", Blocks.FirstOrDefault())})",
              Blocks.Count = 1 AndAlso Blocks(0)(0).StartsWith("SESSION COMPLETE — 1 QSO IN") AndAlso
              Blocks(0).Any(Function(l) l.StartsWith("CLEAN ")) AndAlso
              Not Blocks(0).Any(Function(l) l.Contains("SCORE")))
        ' This fixture never goes through EndFixture, so its session cancellation source is
        ' disposed here directly after StopSession.
        GetField(Of Threading.CancellationTokenSource)(summaryEngine, "_sessionCts").Dispose()

        '=== run log: qso_trainer_ for the QSO styles, contest_arena_ for the contests.
        Dim runDate As New DateTime(2026, 10, 28, 14, 5, 9)
        ' Both file names combine a prefix with the run time formatted as yyyyMMdd_HHmmss. The
        ' config with a Contest set gets the contest_arena_ prefix; the plain style gets
        ' qso_trainer_. Only the first header line is checked, against a fixed title.
        Check("run log names: qso_trainer_ for the QSO styles, contest_arena_ for the contests",
              ClassContestArenaEngine.RunLogFileName(New ContestArenaSessionConfig With {.Style = standardStyle}, runDate) = "qso_trainer_20261028_140509.log" AndAlso
              ClassContestArenaEngine.RunLogFileName(
                  New ContestArenaSessionConfig With {.Style = QsoStyleDefinition.FromContest(ClassContestDefinition.Dxpedition()),
                                                      .Contest = ClassContestDefinition.Dxpedition()}, runDate) = "contest_arena_20261028_140509.log" AndAlso
              ClassContestArenaEngine.RunLogHeader(
                  New ContestArenaSessionConfig With {.Style = standardStyle, .Level = level, .QsoMode = QsoTrainerMode.AutoMode},
                  False)(0) = "=== OpenShack DX Arena QSO Run Log ===")
    End Function

End Module
End Namespace
