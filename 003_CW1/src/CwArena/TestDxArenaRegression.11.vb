Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>The plain answer, end to end: a W/VE caller in ARRL DX asks NR?, PWR?
    ''' or AGN, and other fill requests never ask PWR?. The user answers the question
    ''' with the bare power he keys ('KW', 'K'), and that numeric answer alone
    ''' completes the ARRL DX exchange.</summary>
    Private Async Function TestBarePowerAnswerAsync() As Task
        Dim arrl = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "arrldx")
        Dim arrlStyle = QsoStyleDefinition.FromContest(arrl)
        Dim asked As New List(Of String)
        ' BuildFillRequest varies its output, so 80 draws are taken. That makes it very likely
        ' that both NR? and PWR? turn up.
        For i = 0 To 79
            asked.Add(ClassQsoContentGenerator.Instance.BuildFillRequest("NR", True, False, True))
        Next
        Dim volunteered As New List(Of String)
        ' Only the last argument differs from the draws above. With it False, PWR? must never
        ' appear.
        For i = 0 To 79
            volunteered.Add(ClassQsoContentGenerator.Instance.BuildFillRequest("NR", True, False, False))
        Next
        Check("ARRL DX: a W/VE caller asks NR?, PWR? or AGN for the power; other contests never PWR?",
              asked.Contains("PWR?") AndAlso asked.Contains("NR?") AndAlso asked.All(Function(t) {"NR?", "PWR?", "AGN", "AGN?"}.Contains(t)) AndAlso Not volunteered.Contains("PWR?"))

        ' Each answer gets a fresh engine, pool and caller, so the first answer cannot leave the
        ' exchange already completed for the second.
        For Each answer In {"KW", "K"}
            Dim router = New ControlledRouter With {.CompleteNormally = True}
            Dim engine = New ClassContestArenaEngine(router)
            SeedEngine(engine, New ContestArenaSessionConfig With
                       {.Style = arrlStyle, .Contest = arrl, .MyCall = "RENREDEX", .MyPower = "1000"})
            Dim hears As New List(Of String)
            Using cts As New Threading.CancellationTokenSource
                Using band As New ClassContestBandAudio
                    Dim pool As New ClassContestCallerPool(
                        New ContestPoolConfig With {.Contest = arrl, .StyleId = arrlStyle.Id,
                            .UserCall = "RENREDEX", .MaxVoices = 2, .RequireReport = True,
                            .UserSendsNumber = True},
                        band, cts.Token, Function() Persona("K1ABC"), Sub(f) Return,
                        Sub(f, t) Return, Sub(c1, c2) hears.Add($"{c1} | {c2}"),
                        Sub() Return, Sub() Return)
                    ' This replaces the engine's own pool, so the caller list filled below is the
                    ' one the engine reads.
                    SetField(engine, "_pool", pool)
                    Dim arrlCaller = Persona("K1ZZ")
                    arrlCaller.ArrlDxText = "MA"
                    arrlCaller.Wpm = 60
                    Dim caller = New ClassContestCaller(arrlCaller,
                            New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, arrlCaller,
                                                    arrlStyle.Id, "RENREDEX", QsoOperatorState.AnsweredCq,
                                                    arrl, isCaller:=True)) With {
                            .State = ContestCallerState.Active, .FrequencyHz = 14025000L, .Patience = 10}
                    GetField(Of List(Of ClassContestCaller))(pool, "_callers").Add(caller)
                    Await engine.StationSpeaksInOver(QsoUserActionKind.HisCallAndExchange, "K1ZZ", "K1ZZ 5NN")
                    ' This is captured before the answer goes out, so the check proves two things.
                    ' The caller was still asking for NR with no number yet, and the bare answer
                    ' alone completed the exchange.
                    Dim needed = caller.Op.LastFillElement = "NR" AndAlso Not caller.UserSentNumeric
                    Await engine.StationSpeaksInOver(QsoUserActionKind.Other, "", answer)
                    Check($"ARRL DX: NR?/PWR? answered with a bare {answer} (MY POWER 1000) — the station takes it ({String.Join(" | ", hears)})",
                          needed AndAlso caller.UserSentNumeric AndAlso caller.Op.HasSentExchange)
                    pool.StopAll()
                    cts.Cancel()
                End Using
            End Using
            EndFixture(engine)
        Next
    End Function

    ''' <summary>A report glued straight onto the caller's call in an own paddle over
    ''' ('LZ5KW5NN') counts as the sent report: the station does not ask for it, and
    ''' the caller becomes the active one.</summary>
    Private Async Function TestGluedPaddleReportAsync() As Task
        Dim cqww = ClassContestDefinition.Dxpedition()
        Dim cqwwStyle = QsoStyleDefinition.FromContest(cqww)
        Dim router = New ControlledRouter With {.CompleteNormally = True}
        Dim engine = New ClassContestArenaEngine(router)
        SeedEngine(engine, New ContestArenaSessionConfig With
                   {.Style = cqwwStyle, .Contest = cqww, .MyCall = "RENREDEX"})
        Using cts As New Threading.CancellationTokenSource
            Using band As New ClassContestBandAudio
                Dim pool As New ClassContestCallerPool(
                    New ContestPoolConfig With {.Contest = cqww, .StyleId = cqwwStyle.Id,
                        .UserCall = "RENREDEX", .MaxVoices = 2, .RequireReport = True},
                    band, cts.Token, Function() Persona("K1ABC"), Sub(f) Return,
                    Sub(f, t) Return, Sub(c1, c2) Return, Sub() Return, Sub() Return)
                SetField(engine, "_pool", pool)
                Dim callerPersona = Persona("LZ5KW")
                callerPersona.Wpm = 60
                Dim caller = New ClassContestCaller(callerPersona,
                        New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, callerPersona,
                                                cqwwStyle.Id, "RENREDEX", QsoOperatorState.AnsweredCq,
                                                cqww, isCaller:=True)) With {
                        .State = ContestCallerState.Waiting, .FrequencyHz = 14025000L, .Patience = 10}
                GetField(Of List(Of ClassContestCaller))(pool, "_callers").Add(caller)
                ' The own key: the caller's call with the report glued on after it.
                Await DirectCast(InvokePrivateResult(engine, "ProcessDecodedOverAsync",
                                          New List(Of CwToken) From {New CwToken("LZ5KW5NN", "")},
                                          "LZ5KW5NN", False, QsoConversationKind.OwnPaddle, False), Task)
                Check("a glued paddle over 'LZ5KW5NN' carries its report — the station does not ask for it",
                      caller.UserSentReport AndAlso pool.ActiveCaller Is caller)
                pool.StopAll()
                cts.Cancel()
            End Using
        End Using
        EndFixture(engine)
    End Function

    ''' <summary>'QRS' (also 'PSE QRS') slows the conversation by 25 % (minimum 10 WPM):
    ''' with nobody active the whole pile, otherwise just the working station. A QRS
    ''' holds for the QSO only: afterwards a band station and a set member are back
    ''' at their own speed.</summary>
    Private Async Function TestContestQrsAsync() As Task
        Dim cqww = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww")
        Dim r = ContestExchangeFixture(New ControlledRouter With {.CompleteNormally = True}, cqww)
        Dim callers = GetField(Of List(Of ClassContestCaller))(GetField(Of ClassContestCallerPool)(r, "_pool"), "_callers")
        Dim active = callers(0)
        active.Persona.Wpm = 28
        Dim waiting = Persona("W1AW")
        waiting.Wpm = 32
        callers.Add(New ClassContestCaller(waiting,
                New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, waiting,
                    "cqww", "RENREDEX", QsoOperatorState.AnsweredCq, cqww, isCaller:=True)) With {
                .State = ContestCallerState.Waiting})

        ' A query form ('QRS?') and an ordinary exchange over must both yield no request.
        Check("QRS: the plea is read from the over ('PSE QRS', 'QRS'), QRQ apart, nothing else",
              ClassContestArenaEngine.SpeedRequestIn("PSE QRS") = "QRS" AndAlso
              ClassContestArenaEngine.SpeedRequestIn("qrs") = "QRS" AndAlso
              ClassContestArenaEngine.SpeedRequestIn("QRQ") = "QRQ" AndAlso
              ClassContestArenaEngine.SpeedRequestIn("QRS? 599") = "" AndAlso
              ClassContestArenaEngine.SpeedRequestIn("W1AW 5NN 05") = "")

        ' With nobody active the whole pile slows: 28 and 32 WPM.
        Await r.StationSpeaksInOver(QsoUserActionKind.Other, "QRS")
        ' QRS takes 25 % off each speed: 28 × 0.75 = 21 and 32 × 0.75 = 24. The fixture's first
        ' caller must start out non-active for this case to hold.
        Check($"QRS with nobody active: the pile slows 25 % ({active.Persona.Wpm}, {waiting.Wpm} WPM from 28, 32)",
              active.Persona.Wpm = 21 AndAlso waiting.Wpm = 24)

        ' With a station being worked only that one slows.
        active.State = ContestCallerState.Active
        Await r.StationSpeaksInOver(QsoUserActionKind.Agn, "PSE QRS")
        ' A second cut compounds on the first: 21 × 0.75 = 15.75, expected as 16. The waiting
        ' caller keeps the 24 from the earlier QRS.
        Check($"PSE QRS while working a station: it alone slows ({active.Persona.Wpm} WPM; the pile stays at {waiting.Wpm})",
              active.Persona.Wpm = 16 AndAlso waiting.Wpm = 24)

        ' 25 % under the floor: 10 WPM and not lower; at the floor, a later QRS
        ' slows nobody any more.
        active.Persona.Wpm = 12
        Await r.StationSpeaksInOver(QsoUserActionKind.Other, "QRS")
        Dim nowWpm = active.Persona.Wpm
        Await r.StationSpeaksInOver(QsoUserActionKind.Other, "QRS")
        ' 12 × 0.75 = 9 falls under the floor, so the speed is held at 10. A second QRS at the
        ' floor must leave it at 10.
        Check($"QRS never goes under 10 WPM (12 → {nowWpm} → {active.Persona.Wpm})",
              nowWpm = 10 AndAlso active.Persona.Wpm = 10)

        ' The shared slowdown (ClassQsoSimOperator.QrsWpm) for a band station and a
        ' set caller: it holds inside the QSO only.
        Dim ghost = Persona("OK1XYZ")
        ghost.Wpm = 30
        Dim stn = New ClassArenaBandStation(ghost, Nothing, 14025000L)
        ' This models the user keying QRS inside the QSO: the slowdown is applied between
        ' BeginUserQso and EndUserQso.
        stn.BeginUserQso()                           ' the user keys QRS
        ghost.Wpm = ClassQsoSimOperator.QrsWpm(ghost.Wpm)
        Dim slowed = ghost.Wpm
        stn.EndUserQso()
        ' The fixed seed keeps the set's random draws the same on every run.
        Dim [set] = New ClassArenaStationSet(New Random(4), Nothing, False)
        Dim joined = [set].Join(Persona("SP9XYZ"), New ArenaMemberPlace(ArenaMemberState.Searching, 20, 0L),
                                ArenaSetRole.Caller, Nothing, 30, False)
        joined.Item1.Persona.Wpm = 33
        ' HomeWpm is read after the speed is set to 33 and before QrsWpm slows it. It is the speed
        ' the member must come back to in its next role.
        Dim homeWpm = joined.Item1.HomeWpm
        joined.Item1.Persona.Wpm = ClassQsoSimOperator.QrsWpm(joined.Item1.Persona.Wpm)
        [set].Release(joined.Item2, Nothing, 0L)     ' the caller passes out of the QSO
        ' This takes from the same place (20) the member was joined at, now as a Ghost. It picks
        ' up the released member, and passed may be Nothing.
        Dim passed = [set].Take(20, ArenaSetRole.Ghost, ArenaMemberState.Searching, Nothing, Nothing, 12, 0, 30)
        ' 30 × 0.75 = 22.5, and the check expects 22. After EndUserQso the ghost's speed must be
        ' its own 30 again.
        Check($"QRS holds for the QSO: a band station keys {slowed} WPM in it and its own 30 after; a set member is back at its own speed in its next role ({passed?.Member.Persona.Wpm})",
              slowed = 22 AndAlso ghost.Wpm = 30 AndAlso
              passed IsNot Nothing AndAlso passed.Member.Persona.Wpm = homeWpm)
    End Function

End Module
End Namespace
