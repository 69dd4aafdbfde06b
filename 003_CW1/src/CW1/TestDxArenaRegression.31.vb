' Regression checks for two trainer behaviours, each written as an async test that builds a
' fixture, drives it and records outcomes through Check. The first expands the Standard style's
' function-key macros for Run and S&P, sends them through a QsoEngine over a ControlledRouter, and
' compares the last routed message and the engine's recorded action. It then round-trips custom
' macros through Newtonsoft JSON. The second seeds an arena engine for ARRL DX as a non-W/VE user
' and, through helpers that reach private members by name, checks which side runners, callers and
' pile members come from. Each engine fixture is closed with EndFixture.
Imports Newtonsoft.Json

Namespace CW1
Partial Module TestDxArenaRegression

    ' F1/F2 and F6/F7 follow the immutable style defaults. Repeat/? remains
    ' behaviourally fixed by the style, but the saved macro strings remain
    ' unchanged and display accurately for each style family.
    Private Async Function TestStandardQsoMacrosAsync() As Task
        ' The same list is reused later to loop over every other style; Single throws unless
        ' exactly one style has Id "standard".
        Dim standardCandidates = QsoStyleDefinition.BuiltInStyles()
        Dim standard = standardCandidates.Single(Function(s) s.Id = "standard")
        ' The expected strings below, such as "RST 579 NAME HANS QTH OLD TOWN", are built from
        ' these exact values, so changing one means changing those texts too.
        Dim ctx As New QsoMacroContext With {
            .MyName = "HANS",
            .MyQth = "OLD TOWN",
            .MyCall = "RENREDEX",
            .SentRst = "579",
            .ExchangeTemplate = standard.ExchangeTemplate}

        ' Only the expanded Text is compared, so both token forms must give identical output for
        ' the same context.
        Check("own NAME/QTH aliases match the existing MY tokens",
              ClassCwMessageMacros.ExpandMacros("{NAME} {QTH}", ctx).Text =
              ClassCwMessageMacros.ExpandMacros("{MYNAME} {MYQTH}", ctx).Text)

        ' True exercises Run (calling CQ) and False exercises S&P; each pass builds its own router
        ' and engine, so messages from one mode never reach the other's checks.
        For Each callingCq In {True, False}
            Dim prefix = If(callingCq, "Run", "S&P")
            ' Nothing means no saved macros, so the style defaults apply; the later GetKeySet call
            ' passes a saved list instead.
            Dim keys = ClassCwMessageMacros.GetKeySet(standard, callingCq, Nothing)
            Check(prefix & " Standard F1 uses one callsign repeat when calling CQ",
                  ClassCwMessageMacros.ExpandMacros(keys.Keys(0).Message, ctx).Text =
                  If(callingCq, "CQ CQ DE RENREDEX RENREDEX K", "QRL? DE RENREDEX"))

            ' CompleteNormally lets each send finish at once, and router.Messages records sent
            ' texts, so Last is the most recent send.
            Dim router As New ControlledRouter With {.CompleteNormally = True}
            Dim engine = QsoEngine(router, standard, If(callingCq, QsoTrainerMode.Run, QsoTrainerMode.S_P),
                QsoLevelPreset.BuiltInLevels()(0), "RENREDEX", ctx.MyName, ctx.MyQth)
            Dim entryFields = Fields("TORBERIA")
            entryFields.RstSent = "579"
            entryFields.OpName = "OTTO"
            entryFields.Qth = "BERLIN"
            ' Key numbers are indexes into keys.Keys: 1 is F2, 5 is F6 and 6 is F7, matching the
            ' Keys(5) and Keys(6) label checks. The entry fields describe the other station, yet
            ' the expected text contains only own values.
            Await engine.SendFunctionKeyAsync(1, keys, entryFields, Nothing)
            Check(prefix & " Standard F2 sends own RST, name and full QTH",
                  router.Messages.Last = "RST 579 NAME HANS QTH OLD TOWN")
            Await engine.SendFunctionKeyAsync(5, keys, entryFields, Nothing)
            Check(prefix & " F6 sends NAME and own name once",
                  keys.Keys(5).Label = "Name" AndAlso router.Messages.Last = "NAME HANS")
            ' _lastOwnAction is read by name; ExchangeOnly marks a fill, unlike the QuestionMark
            ' expected after the saved "?" key.
            Check(prefix & " F6 is an exchange fill",
                  GetField(Of QsoUserActionKind)(engine, "_lastOwnAction") = QsoUserActionKind.ExchangeOnly)
            Await engine.SendFunctionKeyAsync(6, keys, entryFields, Nothing)
            Check(prefix & " F7 sends QTH and own QTH once",
                  keys.Keys(6).Label = "Qth" AndAlso router.Messages.Last = "QTH OLD TOWN")
            Check(prefix & " F7 is a fill rather than a repeat request",
                  GetField(Of QsoUserActionKind)(engine, "_lastOwnAction") = QsoUserActionKind.ExchangeOnly)

            Dim repeatQKeys = keys.Keys.Select(Function(k) k.Message).ToList()
            ' F6 and F7 are overridden and a thirteenth entry is appended, giving a saved list
            ' that differs from the style defaults.
            repeatQKeys(5) = "{EXCH}"
            repeatQKeys(6) = "?"
            repeatQKeys.Add("{SENTRST}")
            Dim savedKeys = ClassCwMessageMacros.GetKeySet(standard, callingCq, repeatQKeys)
            Check(prefix & " saved Repeat/? captions stay accurate",
                  savedKeys.Keys(5).Label = "Repeat" AndAlso savedKeys.Keys(6).Label = "?")
            Await engine.SendFunctionKeyAsync(5, savedKeys, entryFields, Nothing)
            ' With SentRst "579", the {EXCH} override expands to the bare report, without the name
            ' or QTH text.
            Check(prefix & " saved EXCH override stays report-only",
                  router.Messages.Last = "579")
            Await engine.SendFunctionKeyAsync(6, savedKeys, entryFields, Nothing)
            Check(prefix & " saved F7 still asks who called",
                  router.Messages.Last = "?" AndAlso
                  GetField(Of QsoUserActionKind)(engine, "_lastOwnAction") = QsoUserActionKind.QuestionMark)
            ' Confirms GetKeySet left the passed list untouched; index 12 holding {SENTRST} shows
            ' the default set had twelve messages.
            Check(prefix & " loading macros does not change saved data",
                  repeatQKeys(5) = "{EXCH}" AndAlso repeatQKeys(6) = "?" AndAlso repeatQKeys(12) = "{SENTRST}")
            EndFixture(engine)
        Next

        For Each style In standardCandidates.Where(Function(s) s.Id <> "standard")
            Dim defaults = ClassCwMessageMacros.GetDefaultKeySet(style, True)
            ' Contest styles default F6 to the exchange twice and others to once, while F7 stays
            ' "?" in every case.
            Check(style.Id & " retains Repeat/? defaults",
                  defaults.Keys(5).Message = If(style.IsContest, "{EXCH} {EXCH}", "{EXCH}") AndAlso defaults.Keys(6).Message = "?")
        Next

        Dim source As New QsoTrainerSettings
        source.CustomMacros(QsoTrainerSettings.MacroKey(standard.Id, True)) = New List(Of String) From {"CQ RUN"}
        source.CustomMacros(QsoTrainerSettings.MacroKey(standard.Id, False)) = New List(Of String) From {"QRL?"}
        ' Serializing then deserializing proves the per-style, per-role dictionary keys survive
        ' JSON; no ragchew key may appear because only Standard entries were set.
        Dim settings = JsonConvert.DeserializeObject(Of QsoTrainerSettings)(JsonConvert.SerializeObject(source))
        Check("macro persistence separates Run, S&P and other styles",
              settings.CustomMacros("standard|run")(0) = "CQ RUN" AndAlso
              settings.CustomMacros("standard|sp")(0) = "QRL?" AndAlso Not settings.CustomMacros.ContainsKey("ragchew|run"))
    End Function

    ' The ARRL DX band plan splits the runners across both roles: for a DX
    ' user about half the runners are DX stations, which never work the user,
    ' while the W/VE runners do.
    Private Async Function TestArrlDxBandSidesAsync() As Task
        Dim def = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "arrldx")
        Dim style = QsoStyleDefinition.FromContest(def)
        Dim config As New ContestArenaSessionConfig With {.Style = style, .Contest = def, .MyCall = "RENREDEX", .MyPower = "1000"}
        Dim engine As New ClassContestArenaEngine(New ControlledRouter With {.CompleteNormally = True})
        SeedEngine(engine, config)
        ' Forces the user onto the DX side regardless of the callsign given in config.
        SetField(engine, "_arrlUserIsWve", False)
        Dim band As New ClassArenaBand(New Random(7), ClassArenaBandPlan.Band20)
        ' 14025000 is both the VFO frequency and the keep-clear frequency; the pool check below
        ' requires that no runner sits on it.
        band.KeepClearHz = 14025000L
        SetField(engine, "_band", band)
        SetField(engine, "_vfo", New ClassArenaVfo(14025000L, ClassArenaBandPlan.Band20))
        Dim isWveCall = Function(c As String) ClassArrlDxService.IsWveCall(c)

        ' Build a large pool and check the band-plan split: about half the
        ' runners are DX and never work the user; the W/VE runners do.
        Dim built = Enumerable.Range(0, 200).Select(Function(i) DirectCast(InvokePrivateResult(engine, "CreateBandStation", band, config, New Random(i)), ClassArenaBandStation)).ToList()
        ' Each build uses its own Random(i), so the 200 stations are reproducible; the 70 to 130
        ' window allows spread around an even split of 100.
        Dim dxRunners = built.Where(Function(r) Not isWveCall(r.Persona.Callsign)).ToList()
        Check($"ARRL DX band, DX user: about half the runners are DX ({dxRunners.Count} of 200) and never work the user; the W/VE runners do",
              dxRunners.Count >= 70 AndAlso dxRunners.Count <= 130 AndAlso dxRunners.All(Function(r) Not r.WorksUser) AndAlso
              built.Where(Function(r) isWveCall(r.Persona.Callsign)).All(Function(r) r.WorksUser) AndAlso
              built.All(Function(r) r.FrequencyHz <> band.KeepClearHz))

        Dim wveRunner = built.First(Function(r) isWveCall(r.Persona.Callsign))
        Dim dxRunner = dxRunners.First()
        ' Seeding with the callsign length keeps each caller lookup repeatable for a given runner.
        Dim callersOf = Function(station As ClassArenaBandStation) DirectCast(InvokePrivateResult(engine, "GetArrlUserCallers", station, New Random(station.Persona.Callsign.Length), 1), List(Of String))
        ' Callers of a W/VE runner are expected to be DX, hence the crossed names: dxCallers comes
        ' from the W/VE runner and wveCallers from the DX runner.
        Dim dxCallers = callersOf(wveRunner)
        Dim wveCallers = callersOf(dxRunner)
        Check($"ARRL DX band: DX calls a W/VE runner ({wveRunner.Persona.Callsign}: {String.Join(" ", dxCallers.Take(4))}), W/VE calls a DX runner ({dxRunner.Persona.Callsign}: {String.Join(" ", wveCallers.Take(4))})",
              dxCallers.All(Function(c) Not isWveCall(c)) AndAlso
              wveCallers.All(Function(c) isWveCall(c)))

        ' The station set serving the user's call pile gives the pile only
        ' the side the user actually works - the W/VE runners for a DX user.
        ' The single QRM stranger, though, can be either.
        Dim userCallerSideFits = DirectCast(InvokePrivateResult(engine, "UserCallerSideFits", ArenaSetRole.Caller), Func(Of ArenaStationMember, Boolean))
        ' The same private method returns a different filter per role: Caller must match the
        ' worked side, Bystander accepts either.
        Dim strangerSideFits = DirectCast(InvokePrivateResult(engine, "UserCallerSideFits", ArenaSetRole.Bystander), Func(Of ArenaStationMember, Boolean))
        ' Wraps a bare callsign in a searching member so the filters are tested on the callsign
        ' alone.
        Dim member = Function(c As String) New ArenaStationMember(Persona(c), New ArenaMemberPlace(ArenaMemberState.Searching, 20, 0L), DateTime.UtcNow, New Random(1))
        Check("ARRL DX: the station set gives the user's pile only the side the user works (W/VE for a DX user); the QRM stranger may be either",
              userCallerSideFits(member("K0QQQ")) AndAlso Not userCallerSideFits(member("OH9QQQ")) AndAlso
              strangerSideFits(member("K0QQQ")) AndAlso strangerSideFits(member("OH9QQQ")))

        ' Through the band pool, calling a runner of the user's own side gets
        ' no answer and no QSO.
        Dim notes As New List(Of String)
        Using cts As New Threading.CancellationTokenSource
            Using audio As New ClassContestBandAudio
                Dim dxVfo As New ClassArenaVfo(dxRunner.FrequencyHz, ClassArenaBandPlan.Band20)
                ' The band holds only the DX runner and the VFO sits on its frequency, so the
                ' engagement can only reach that runner.
                Dim runnerBand As New ClassArenaBand(New Random(3), ClassArenaBandPlan.Band20)
                runnerBand.Add(dxRunner)
                Dim pool As New ClassContestCallerPool(New ContestPoolConfig With
                    {.Contest = def, .StyleId = style.Id, .UserCall = "RENREDEX", .MaxVoices = 2, .RequireReport = True, .UserSendsNumber = True,
                     .Band = runnerBand, .Vfo = dxVfo},
                    audio, cts.Token, Function() Persona("K1ABC"), Sub(x) Return, Sub(x, y) Return, Sub(x, y) Return, Sub() Return, Sub() Return)
                ' Replacing _note captures the pool's notes so the check can look for the refusal
                ' text.
                SetField(pool, "_note", New Action(Of String)(Sub(n) notes.Add(n)))
                ' The result is a nullable Boolean; the check requires a value of False, not
                ' Nothing.
                Dim answered = Await CType(InvokePrivateResult(pool, "TryEngageBandStationAsync", QsoUserActionKind.MyCall, "RENREDEX", False, False, False),
                                           Task(Of Boolean?))
                Check($"ARRL DX: calling a DX runner as DX gets no answer and no QSO ({String.Join(" | ", notes)})",
                      answered.HasValue AndAlso Not answered.Value AndAlso dxRunner.State <> ArenaBandStationState.UserQso AndAlso
                      notes.Any(Function(n) n.Contains("WORKS ONLY THE OTHER SIDE")))
                ' The pool is stopped and the token cancelled before the Using blocks dispose the
                ' audio and the token source.
                pool.StopAll()
                cts.Cancel()
            End Using
        End Using
        EndFixture(engine)
    End Function

End Module
End Namespace
