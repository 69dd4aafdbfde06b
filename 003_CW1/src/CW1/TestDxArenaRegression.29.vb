Imports System.Threading

Namespace CW1

Partial Module TestDxArenaRegression

#Region "V05 — one engine, two stations"


    ''' <summary>The station policies of contests and of QSO styles, the pool's
    ''' voice sink, the session config of both kinds, a band station's life on the
    ''' Arena line, and how one engine posts a station's text.</summary>
    Private Async Function TestOneEngineSeamsAsync() As Task

        ' --- the contest nudge policy ---------------------------------------------
        ' 6 s before the first nudge of a station that has the log, 3.5 s more for
        ' every nudge already sent, ±1.2 s. Three nudges, then the station leaves
        ' without a word.
        Dim rng = New Random(17)
        Dim contestPolicy = ClassArenaStationPolicy.Contest
        Dim conversationalPolicy = ClassArenaStationPolicy.ConversationalStyle
        ' The draws share one Random seeded with 17, so the results are repeatable. Adding or
        ' reordering a draw shifts every later sample.
        Dim draws = Function(f As Func(Of Integer)) Enumerable.Range(0, 400).Select(Function(i) f()).ToList()
        Dim allWithin = Function(values As List(Of Integer), lo As Integer, hi As Integer) values.All(Function(v) v >= lo AndAlso v <= hi)

        ' Worked numbers: the first nudge is 6000 ± 1200 = 4800–7200 ms. After two nudges it is
        ' 6000 + 2 × 3500 = 13000 ± 1200 = 11800–14200 ms. allWithin includes both bounds.
        Check("contest policy: silence nudges at 6 s + 3.5 s per nudge (±1.2 s), three, then it leaves without a word",
              allWithin(draws(Function() contestPolicy.NextSilenceNudgeDelayMs(rng, True)), 4800, 7200) AndAlso
              allWithin(draws(Function() contestPolicy.NextSilenceNudgeDelayMs(rng, True, 2)), 11800, 14200) AndAlso
              contestPolicy.SilenceNudges = 3 AndAlso Not contestPolicy.GoodbyeOnAir AndAlso
              contestPolicy.GiveUpDelayMs(rng) = 0)

        ' The upper bound of 599 requires that 600 itself never comes up. A TailEndShare of 0
        ' means contests get no tail-enders.
        Check("contest policy: 100–600 ms think time and first reply, band runner re-sends after 1.2–2.2 s, the 8–15 CQ rule, report required",
              allWithin(draws(Function() contestPolicy.PreReplyDelayMs(rng)), 100, 599) AndAlso
              allWithin(draws(Function() contestPolicy.FirstReplyDelayMs(rng)), 100, 599) AndAlso
              allWithin(draws(Function() contestPolicy.FastResendNudgeDelayMs(rng)), 1200, 2199) AndAlso
              contestPolicy.LeaveAfterCqs = 0 AndAlso contestPolicy.RequireReport AndAlso
              contestPolicy.TailEndShare(True) = 0)

        ' --- the conversational nudge policy --------------------------------------
        ' 12–18 s to the first nudge, 6–9 s after a bare call ("and?"), 12–18 s to
        ' the rest; three nudges, then a goodbye on the air 20–30 s later.
        Check("conversational policy: nudges at 12–18 s, 6–9 s after a bare call, three, then a goodbye on the air 20–30 s later",
              allWithin(draws(Function() conversationalPolicy.NextSilenceNudgeDelayMs(rng, True)), 12000, 17999) AndAlso
              allWithin(draws(Function() conversationalPolicy.NextSilenceNudgeDelayMs(rng, False)), 6000, 8999) AndAlso
              allWithin(draws(Function() conversationalPolicy.NextSilenceNudgeDelayMs(rng, False, 1)), 12000, 17999) AndAlso
              conversationalPolicy.SilenceNudges = 3 AndAlso conversationalPolicy.GoodbyeOnAir AndAlso
              allWithin(draws(Function() conversationalPolicy.GiveUpDelayMs(rng)), 20000, 29999))

        ' --- the conversational timing --------------------------------------------
        ' 400–1300 ms think time, scaled by pace, 0.3–1.5 s to answer a CQ,
        ' 2.2–4 s before a re-send, five CQs before leaving, no report rule,
        ' tail-ends 12 % polite / 22 %, the newcomer appears 2–4.5 s later.
        Check("conversational policy: 400–1300 ms × pace, 0.3–1.5 s to answer a CQ, recovery after 2.2–4 s, five CQs, no report rule",
              allWithin(draws(Function() conversationalPolicy.PreReplyDelayMs(rng)), 400, 1299) AndAlso
              allWithin(draws(Function() conversationalPolicy.PreReplyDelayMs(rng, 2)), 40, 130) AndAlso
              allWithin(draws(Function() conversationalPolicy.FirstReplyDelayMs(rng)), 300, 1500) AndAlso
              allWithin(draws(Function() conversationalPolicy.FastResendNudgeDelayMs(rng)), 2200, 3999) AndAlso
              conversationalPolicy.LeaveAfterCqs = 5 AndAlso Not conversationalPolicy.RequireReport)

        Check("conversational policy: tail-enders 12 % polite / 22 %, 0.9–2.5 s; respawn 2–4.5 s",
              conversationalPolicy.TailEndShare(True) = 0.12 AndAlso conversationalPolicy.TailEndShare(False) = 0.22 AndAlso
              allWithin(draws(Function() conversationalPolicy.TailEndDelayMs(rng)), 900, 2499) AndAlso
              allWithin(draws(Function() conversationalPolicy.RespawnDelayMs(rng)), 2000, 4499))

        ' --- the policy follows the style -----------------------------------------
        Dim builtInStyles = QsoStyleDefinition.BuiltInStyles()
        ' Policies are compared with Is, so every style must hand out the same shared instance,
        ' not an equal copy.
        Check("the policy follows the style: the four QSO styles converse, every contest runs",
              builtInStyles.Where(Function(s) Not s.IsContest).All(
                  Function(s) s.StationPolicy Is conversationalPolicy) AndAlso
              builtInStyles.Where(Function(s) s.IsContest).All(
                  Function(s) s.StationPolicy Is contestPolicy) AndAlso
              New ContestPoolConfig().Policy Is contestPolicy)

        ' --- the pool asks the policy for a worked station's next nudge -----------
        Dim contest = ClassContestDefinition.Dxpedition()
        Dim poolConfig = New ContestPoolConfig() With {.Contest = contest, .MaxVoices = 2}
        ' The token is created already cancelled and every callback is a no-op, so this pool is
        ' only exercised through direct calls.
        Dim callerPool As New ClassContestCallerPool(poolConfig,
                                                     Nothing, New CancellationToken(True),
                                                     Function() Persona("DL4ZZZ"), Sub(s) Return, Sub(a, b) Return,
                                                     Sub(a, b) Return, Sub() Return, Sub() Return)
        Dim playedCaller = New ClassContestCaller(Persona("HA5XYZ"),
            New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, Persona("HA5XYZ"),
                                    contest.Id, "DL5XYZ", QsoOperatorState.SentExchange, contest, True)) With {.QuietNudges = 1}

        ' The caller already has QuietNudges = 1, so the delay is 6000 + 3500 = 9500 ± 1200,
        ' giving 8300–10700 ms.
        Check("the contest pool nudges a worked station at 9.5 s ± 1.2 s after its first nudge (policy, as before)",
              allWithin(Enumerable.Range(0, 200).Select(Function(i) callerPool.NextNudgeDelayMs(playedCaller)).ToList(), 8300, 10700))

        ' --- the pool sends the over through a voice sink -------------------------
        ' PlayCallerAsync voices the over through the sink; the sink's answer is
        ' what PlayCallerAsync reports.
        Dim sunk As New List(Of String)
        Dim cutSink = True
        ' The sink lambda captures cutSink by reference, so the flip on the next call changes what
        ' the second over reports. The first over must therefore go out while it is still True.
        Dim sinkConfig = New ContestPoolConfig() With {.Contest = contest, .MaxVoices = 2,
            .PartnerVoice = Function(caller As ClassContestCaller, text As String)
                                sunk.Add($"{caller.Persona.Callsign}|{text}")
                                Return Task.FromResult(cutSink)
                            End Function}
        Dim sinkPool As New ClassContestCallerPool(sinkConfig, Nothing, New CancellationToken(True),
                                                   Function() Persona("DL4ZZZ"), Sub(s) Return, Sub(a, b) Return, Sub(a, b) Return,
                                                   Sub() Return, Sub() Return)

        ' PlayCallerAsync is private and reached by name through reflection, so renaming it or
        ' changing its parameters breaks this check at run time, not at compile time.
        Dim firstSent = Await CType(InvokePrivateResult(sinkPool, "PlayCallerAsync", playedCaller, "TU 5NN"), Task(Of Boolean))
        cutSink = False
        Dim secondSent = Await CType(InvokePrivateResult(sinkPool, "PlayCallerAsync", playedCaller, "AGN"), Task(Of Boolean))

        Check("voice sink seam: the over goes through it, whole or cut as the sink reports",
              firstSent AndAlso Not secondSent AndAlso
              sunk.SequenceEqual({"HA5XYZ|TU 5NN", "HA5XYZ|AGN"}))

        ' --- one engine, two stations ---------------------------------------------
        ' A contest style (Arena pool) ...
        Dim contestConfig = New ContestArenaSessionConfig With {.Contest = contest, .Style = QsoStyleDefinition.FromContest(contest)}
        ' Single throws if "standard" is missing or appears twice among the built-in styles.
        Dim qsoStyle = builtInStyles.Single(Function(s) s.Id = "standard")
        ' ... a QSO style (partner track) — at Beginner level.
        Dim qsoLevel = QsoLevelPreset.BuiltInLevels()(0)

        ' A contest has no Level, no QTH and runs in Run mode; a QSO style carries
        ' Level, mode and QTH.
        Dim qsoStyleConfig = New ContestArenaSessionConfig With {.Style = qsoStyle, .Level = qsoLevel, .QsoMode = QsoTrainerMode.SearchPounce, .MyCall = "DL5XYZ", .MyQth = "ULM", .Wpm = 22, .ToneHz = 600}
        ' A fresh config must also default to RunMode.
        Check("session config: a contest keeps no Level, Run and no QTH; a QSO style carries Level, mode and QTH",
              contestConfig.Level Is Nothing AndAlso contestConfig.QsoMode = QsoTrainerMode.RunMode AndAlso
              contestConfig.MyQth = "" AndAlso Not contestConfig.IsQsoStyle AndAlso
              qsoStyleConfig.IsQsoStyle AndAlso
              New ContestArenaSessionConfig().QsoMode = QsoTrainerMode.RunMode)

        ' This sets state on the shared content generator before any partner is generated. It
        ' stays set for the code that runs after this function.
        ClassQsoContentGenerator.Instance.SetUserLocation("DL5XYZ")

        ' (a) QSO style: the partner track. The partner speaks the conversational
        ' style; the bystander comes along as a plain persona in the Level's voice.
        Dim qsoStyleEngine = New ClassContestArenaEngine(New ControlledRouter())
        SeedEngine(qsoStyleEngine, qsoStyleConfig)

        ' An honest 599 station at the user's speed, from a country with its own
        ' names and cities.
        Dim partners = Enumerable.Range(0, 30).Select(Function(i) qsoStyleEngine.GeneratePartnerCaller()).ToList()
        ' Thirty partners are generated. Every one must match the user's 22 wpm, give 599 and come
        ' from a call with locale pools.
        Check("a Beginner Standard partner: the user's speed, an honest 599, a country with its own names and cities",
              partners.All(Function(p) p.Wpm = 22 AndAlso p.RstGiven = 599 AndAlso
                                        ClassQsoContentGenerator.Instance.HasLocalePools(p.Callsign)))
        Check("the engine's QSO policy is conversational, the bystander a plain Level persona",
              qsoStyleEngine.StationPolicy Is conversationalPolicy AndAlso qsoStyleEngine.IsQsoStyleSession AndAlso
              DirectCast(InvokePrivateResult(qsoStyleEngine, "CreateArenaPersona"), QsoPersona).Wpm = 22)
        ' Each engine is released before the next one is built, so the fixtures do not overlap.
        EndFixture(qsoStyleEngine)

        ' (b) Contest style: the Arena pool remains its opponent. The callers' speed
        ' rides the run speed (80–120 %), and the call goes out once or twice.
        Dim contestEngine = New ClassContestArenaEngine(New ControlledRouter())
        SeedEngine(contestEngine, New ContestArenaSessionConfig() With {
            .Contest = contest,
            .Style = QsoStyleDefinition.FromContest(contest),
            .MyCall = "DL5XYZ",
            .Wpm = 30})

        Dim callers = Enumerable.Range(0, 30).Select(Function(i) contestEngine.GeneratePartnerCaller()).ToList()
        ' Worked numbers: 80–120 % of the 30 wpm run speed is 24–36 wpm.
        Check("contest callers keep the Arena rules: 80–120 % of the run speed, the call once or twice",
              callers.All(Function(p) p.Wpm >= 24 AndAlso p.Wpm <= 36 AndAlso
                                       (p.RepeatCount = 1 OrElse p.RepeatCount = 2)) AndAlso
              contestEngine.StationPolicy Is contestPolicy AndAlso Not contestEngine.IsQsoStyleSession)
        EndFixture(contestEngine)

        ' --- a partner leaves the runner --- end-to-end ----------------------------
        ' A CQer on the Arena line with LeaveAfterCqs = 5: the first CQ goes out in
        ' full, the repeats in the short form, and after five CQs it leaves the band.
        Dim band = New ClassArenaBand(New Random(3), Nothing)
        Dim partner = Persona("OK1XYZ")
        Dim partnerOperator = New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, partner,
                                                      qsoStyle.Id, "DL5XYZ", QsoOperatorState.Cqing, Nothing, True)
        Dim station = New ClassArenaBandStation(partner, partnerOperator, 14025000) With {
            .LeaveAfterCqs = 5, .StartDelayMs = 0}
        band.Add(station)

        Dim played As New List(Of String)
        Dim left As ClassArenaBandStation = Nothing
        ' CqPauseMs returns 0 and StartDelayMs is 0, so all five CQs go out without waiting.
        ' PlayStation records each over and reports it as sent whole.
        Dim context = New ArenaBandContext() With {
            .Band = band, .StyleId = qsoStyle.Id, .CqPauseMs = Function() 0,
            .PlayStation = Function(playing As ClassArenaBandStation, text As String)
                               played.Add(text)
                               Return Task.FromResult(True)
                           End Function,
            .StationLeft = Sub(gone As ClassArenaBandStation) left = gone}

        ' The 10 s cap keeps a station that never leaves from stalling the whole run.
        Using beatCancel = New CancellationTokenSource(TimeSpan.FromSeconds(10))
            Await station.RunLifeAsync(context, beatCancel.Token)
        End Using

        ' The first CQ must equal the full CqText. Each repeat must be strictly shorter, and the
        ' band must end up empty.
        Check($"a conversational station leaves after five CQs, the repeats in the short form ({String.Join(" | ", played)})",
              played.Count = 5 AndAlso played(0) = partnerOperator.CqText() AndAlso
              played.Skip(1).All(Function(t) t.Length < partnerOperator.CqText().Length) AndAlso
              left Is station AndAlso station.HasLeft AndAlso band.Count = 0)

        ' --- the partner's line as text — without the label ----------------------
        ' In a QSO style a partner's PostStationText carries the bare text, a
        ' stranger's QRM keeps its label; once the engine runs a contest config, a
        ' caller from the pool keeps its call: "CALL: ...".
        Dim pairEngine = New ClassContestArenaEngine(New ControlledRouter())
        SeedEngine(pairEngine, qsoStyleConfig)
        Dim partnerPool As New ClassContestCallerPool(New ContestPoolConfig() With {.StyleId = qsoStyle.Id, .UserCall = "DL5XYZ"},
                                                      Nothing, New CancellationToken(True),
                                                      Function() Persona("DL4ZZZ"), Sub(s) Return, Sub(a, b) Return, Sub(a, b) Return,
                                                      Sub() Return, Sub() Return)
        ' The private _callers list is filled directly so that an Active WD0XYZ exists without the
        ' pool running. PostStationText can then recognise it as the partner.
        GetField(Of List(Of ClassContestCaller))(partnerPool, "_callers").Add(
            New ClassContestCaller(Persona("WD0XYZ"),
                                   New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, Persona("WD0XYZ"),
                                                           qsoStyle.Id, "DL5XYZ", QsoOperatorState.AnsweredCq, Nothing, True)) With {
                .State = ContestCallerState.Active})
        ' The engine is pointed at the hand-built pool through its private _pool field, so that
        ' field's name must stay as it is.
        SetField(pairEngine, "_pool", partnerPool)
        Dim log As New List(Of String)
        AddHandler pairEngine.ConversationAppend,
            Sub(sender, text) log.Add(ClassQsoContentGenerator.Instance.DisplayText(text, ""))
        ' The partner's text is expected bare. The next post uses a caller that is not in the
        ' pool, so its label stays.
        InvokePrivate(pairEngine, "PostStationText", "WD0XYZ", "R R HANK")
        InvokePrivate(pairEngine, "PostStationText", "QRM DL1ABC", "QRL?")
        ' Swapping only _cfg keeps the same pool and the same WD0XYZ caller. The label then comes
        ' back because of the contest config alone. This must follow the two QSO-style posts, or
        ' the log order no longer matches.
        SetField(pairEngine, "_cfg", contestConfig)
        InvokePrivate(pairEngine, "PostStationText", "WD0XYZ", "5NN")
        Check($"the QSO partner's text is bare, a stranger keeps its label, a contest caller its call ({String.Join(" | ", log)})",
              log.SequenceEqual({"R R HANK", "QRM DL1ABC: QRL?", "WD0XYZ: 5NN"}))

        EndFixture(pairEngine)
    End Function

#End Region

End Module

End Namespace
