' Regression checks for band-aware contest play in one async test that runs synchronous scenarios
' one after another. It covers per-band scoring and dupes, band changes during a simulated run, CQ
' wording, auto-log suggestions, Enter advice, the clipped-over rule, reference keys, short
' portable-style overs, waterfall spot colours, typed-frequency parsing and the simulated clock
' shown on the form. Each scenario builds its own scorer, engine, operator or form and records the
' outcome through Check with a readable label. Engines are always stopped in Finally blocks so a
' failing check cannot leave a session running, and private state is read or driven through
' reflection helpers.
Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>
    ''' Scoring contract: a band of 0 means the log carries no band, so duplicates are detected per
    ''' call alone; any non-zero band makes call and multiplier both per band.
    ''' </summary>
    Private Async Function TestHfBandChangeAsync() As Task
        ' ----- CQ WW and WPX count per band: the same call on two bands is
        '       two QSOs, and a dupe is a dupe only on its own band. Without
        '       bands the log keeps one QSO per call, as before -----
        Dim cqWw As ClassContestDefinition =
            ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww")
        ' Ids are matched with Single, so a missing or duplicated built-in definition throws
        ' rather than silently scoring the wrong contest.
        Dim cqWpx As ClassContestDefinition =
            ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "wpx")
        ' Builds a minimal log entry; the exchange (zone or serial) travels in OpName, and band 0
        ' stands for a log without bands.
        Dim qsoAt = Function(callText As String, field As String, band As Integer) _
            New QsoLogEntry With {.TimeUtc = Date.UtcNow, .Callsign = callText,
                                  .RstSent = "599", .RstRcvd = "599",
                                  .OpName = field, .BandMeters = band}
        ' CQ WW: W1AW on 20 and on 40 m, on 40 m again → a dupe; zone 5
        ' counts per band.
        Dim wwScorer As New ClassContestScorer(cqWw)
        ' With no band, the second identical QSO must be refused, so this is True only if the
        ' first is accepted and the repeat rejected, leaving one zone multiplier.
        Dim wwAdded As Boolean = wwScorer.AddQso(qsoAt("W1AW", "5", 0)) AndAlso
                                 Not wwScorer.AddQso(qsoAt("W1AW", "5", 0))
        Dim wwBandScorer As New ClassContestScorer(cqWw)
        ' Expected results are True, True, False, True: 3 QSOs, zone 5 counted once on 20 and once
        ' on 40 gives 2 multipliers, so the score is 3 × PointsPerQso × 2.
        Dim wwBandAdded = {wwBandScorer.AddQso(qsoAt("W1AW", "5", 20)),
                           wwBandScorer.AddQso(qsoAt("W1AW", "5", 40)),
                           wwBandScorer.AddQso(qsoAt("W1AW", "5", 40)),
                           wwBandScorer.AddQso(qsoAt("K2AA", "5", 40))}
        ' The trailing wwScorer.Multipliers = 1 confirms the bandless path still counts the zone
        ' once.
        Check($"CQ WW per band: W1AW on 20 and 40 m is two QSOs, again on 40 m a dupe; zone 5 counts on both bands " &
              $"({wwBandScorer.QsoCount} QSOs, {wwBandScorer.Multipliers} mults, score {wwBandScorer.Score}); one band as before",
              wwAdded AndAlso wwBandAdded.SequenceEqual({True, True, False, True}) AndAlso
              wwBandScorer.QsoCount = 3 AndAlso wwBandScorer.Multipliers = 2 AndAlso
              wwBandScorer.Score = 3 * cqWw.PointsPerQso * 2 AndAlso wwScorer.Multipliers = 1)
        ' WPX: K1 three times = one prefix, whatever the band; the points
        ' double on 40 and 80 m.
        Dim wpxScorer As New ClassContestScorer(cqWpx)
        ' Prefix K1 is one multiplier across all bands; points are 1 on 20 m plus 2 each on 40 and
        ' 80 m, giving (1 + 2 + 2) × 1 = 5.
        wpxScorer.AddQso(qsoAt("K1ABC", "1", 20))
        ' Same call as the previous QSO but on another band, so it is accepted rather than
        ' rejected as a dupe.
        wpxScorer.AddQso(qsoAt("K1ABC", "2", 40))
        wpxScorer.AddQso(qsoAt("K1XYZ", "3", 80))
        Check($"WPX per band: K1 counts once ({wpxScorer.Multipliers} prefix), " &
              $"40 and 80 m points doubled: score {wpxScorer.Score} (= (3 + 2) × 1)",
              wpxScorer.QsoCount = 3 AndAlso wpxScorer.Multipliers = 1 AndAlso
              wpxScorer.Score = 5)
        ' Same prefix logged twice with band 0: 1 + 1 points × 1 prefix = 2, so no low-band
        ' doubling applies.
        Dim wpxOneBand As New ClassContestScorer(cqWpx)
        wpxOneBand.AddQso(qsoAt("K1ABC", "1", 0))
        wpxOneBand.AddQso(qsoAt("K1XYZ", "2", 0))
        Check("WPX without BANDS: no low-band doubling, as before", wpxOneBand.Score = 2)
        ' ----- A band change in a run: the new band's stations sound, the
        '       VFO goes to the new band, the log follows it, and going back
        '       restores the VFO where it was left -----
        Dim hfRouter As New ControlledRouter()
        ' ControlledRouter stands in for the audio/keying output so the engine runs headless in
        ' this test.
        Dim hfEngine As New ClassContestArenaEngine(hfRouter)
        ' BandsEnabled turns on band changes; the fixed hour and month pin propagation, so the
        ' station list on each band does not depend on the machine clock.
        Dim hfCfg As New ContestArenaSessionConfig With {
            .Contest = cqWw, .Style = QsoStyleDefinition.FromContest(cqWw),
            .MyCall = "DL9XYZ", .MyLocator = "JN48", .MyLocatorTyped = True,
            .Wpm = 28, .ToneHz = 600.0, .Mode = ContestArenaMode.PileUp,
            .DurationMinutes = 0, .HeadlessAudio = True,
            .NoiseEnabled = False, .BandEnabled = True, .BandsEnabled = True,
            .BandMeters = 80, .Crowd = 3, .Activity = 3,
            .SunSetting = ClassArenaSolarService.SunSetting.Mid,
            .TimeOverrideHour = 2, .TimeOverrideMonth = 1}
        ' Segments are later compared with Is, so ByMeters must hand back the same plan instance
        ' each time for those checks to hold.
        Dim hb80 = ClassArenaBandPlan.ByMeters(80)
        Dim hb40 = ClassArenaBandPlan.ByMeters(40)
        Try
            hfEngine.StartSession(hfCfg)
            ' Parks the VFO off the band's default so the band stack can later prove it restored
            ' this exact value.
            hfEngine.VfoHz = 3531000
            Dim hfLogBand0 As Integer = hfEngine.CurrentLogBandMeters()
            ' A second argument of 0 means no typed frequency; 30 m is not a CQ WW band, so the
            ' change must be refused and leave the engine on 80 m.
            Dim hfRefused As Boolean = Not hfEngine.ChangeBand(30, 0)
            ' With no typed frequency and no stacked value yet for 40 m, the VFO is expected at
            ' 7025000.
            Dim hfChanged = hfEngine.ChangeBand(40, 0)
            Dim hfStations = hfEngine.Band.Stations
            ' The band audio keeps running; its receiver stays on the old
            ' band until that band is silent, then moves.
            Dim hfClock As ClassContestBandAudio = GetField(Of ClassContestBandAudio)(hfEngine, "_bandAudio")
            ' Sampled immediately after the change, it must still show the old 80 m frequency.
            Dim hfClockVfo0 As Long = hfClock.VfoHz
            ' (Real waiting, capped at 3 s.)
            Dim hfWatch As Stopwatch = Stopwatch.StartNew()
            ' Polls every 10 ms for up to 3 s until the band audio's receiver reaches the new
            ' band; on timeout the check below fails instead of hanging.
            Do While hfClock.VfoHz <> 7025000 AndAlso hfWatch.ElapsedMilliseconds < 3000
                Threading.Thread.Sleep(10)
            Loop
            Check($"band change in a run: the band audio keeps running (the new band's stations sound " &
                  $"and draw on the waterfall), and its receiver stays on 80 m ({ClassArenaVfo.Format(hfClockVfo0)}) " &
                  $"until the band is silent, then moves to 40 m ({ClassArenaVfo.Format(hfClock.VfoHz)} after " &
                  $"{hfWatch.ElapsedMilliseconds} ms)",
                  Not hfClock.IsRunEnding AndAlso hfClockVfo0 = 3531000 AndAlso hfClock.VfoHz = 7025000)
            ' Checks engine band, VFO segment, every generated station and the log band all point
            ' at the 40 m plan, and that at least one station exists there.
            Check($"band change in a run: 80 → 40 m, the VFO on 7.025.00 ({ClassArenaVfo.Format(hfEngine.VfoHz)}), " &
                  $"{hfStations.Count} stations on 40 m, the log on 40; 30 m refused in CQ WW",
                  hfLogBand0 = 80 AndAlso hfRefused AndAlso hfChanged AndAlso
                  hfEngine.Band.Segment Is hb40 AndAlso hfEngine.Vfo.Segment Is hb40 AndAlso
                  hfEngine.VfoHz = 7025000 AndAlso hfStations.Count > 0 AndAlso
                  hfStations.All(Function(s) s.Segment Is hb40) AndAlso
                  hfEngine.CurrentLogBandMeters() = 40 AndAlso
                  hfEngine.CurrentBandPlan Is hb40)
            ' One step back restores: back on 80 m the VFO is where it was left.
            Dim hfCameBack = hfEngine.ChangeBand(80, 0)
            Check($"band stack: back on 80 m the VFO is where it was left " &
                  $"({ClassArenaVfo.Format(hfEngine.VfoHz)})",
                  hfCameBack AndAlso hfEngine.VfoHz = 3531000)
            ' A typed frequency on another band lands there, the band comes along.
            Dim hfCameQsy = hfEngine.ChangeBand(40, 7012500)
            Check("a typed frequency on another band lands there",
                  hfCameQsy AndAlso hfEngine.VfoHz = 7012500)
            ' Dupes are per band: a call worked on 80 m is no dupe on 40 m.
            GetField(Of List(Of QsoLogEntry))(hfEngine, "_sessionLog").Add(qsoAt("W1AW", "5", 80))
            ' AndAlso ordering matters: ChangeBand to 80 m runs only after the 40 m non-dupe
            ' check, so the second IsDupe is evaluated on 80 m.
            Check("dupes per band: W1AW worked on 80 m is no dupe on 40 m, " &
                  "and is on 80 m",
                  Not hfEngine.IsDupe("W1AW") AndAlso hfEngine.ChangeBand(80, 0) AndAlso
                  hfEngine.IsDupe("W1AW"))
        Finally
            ' Stop runs in Finally so the session ends even when a check above throws.
            hfEngine.StopSession()
        End Try
        ' On stop the receiver stays on the band while the stations fade.
        Dim hfClockAfterStop As ClassContestBandAudio =
            GetField(Of ClassContestBandAudio)(hfEngine, "_bandAudio")
        ' After stop, the band audio must report a run ending while its receiver keeps a non-zero
        ' frequency, so the fading stations stay audible on the last band.
        Check($"run end: the band audio's receiver stays on the band while the stations fade " &
              $"({ClassArenaVfo.Format(hfClockAfterStop.VfoHz)})",
              hfClockAfterStop.VfoHz > 0 AndAlso hfClockAfterStop.IsRunEnding)
        ' Without BANDS there is no band change: the log has no band,
        ' ChangeBand is refused.
        Dim flatEngine As New ClassContestArenaEngine(New ControlledRouter())
        Try
            flatEngine.StartSession(New ContestArenaSessionConfig With {
                .Contest = cqWw, .Style = QsoStyleDefinition.FromContest(cqWw),
                .MyCall = "DL9XYZ", .Wpm = 28, .ToneHz = 600.0,
                .Mode = ContestArenaMode.PileUp, .DurationMinutes = 0,
                .HeadlessAudio = True, .NoiseEnabled = False, .BandEnabled = True})
            ' CurrentLogBandMeters of 0 is the value the scorer treats as a bandless log.
            Check("without BANDS no band change, the log has no band",
                  Not flatEngine.ChangeBand(40, 0) AndAlso flatEngine.CurrentLogBandMeters() = 0)
        Finally
            flatEngine.StopSession()
        End Try
        ' ----- CQ: a pile-up station's CQ is no contest CQ (no TEST);
        '       a contest station's is -----
        Dim bandCqOp As New ClassQsoSimOperator(ClassQsoContentGenerator.Instance,
            Persona("EA8AA"), "contest", "DL9XYZ", QsoOperatorState.Cqing, ClassContestDefinition.Dxpedition(), True)
        Dim bandCqRepeatOp As New ClassQsoSimOperator(ClassQsoContentGenerator.Instance,
            Persona("EA8AB"), "contest", "DL9XYZ", QsoOperatorState.Cqing, ClassContestDefinition.DxpeditionDxSide(), True)
        Dim contestCqOp As New ClassQsoSimOperator(ClassQsoContentGenerator.Instance,
            Persona("EA8AC"), "contest", "DL9XYZ", QsoOperatorState.Cqing,
            ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww"), True)
        ' The repeat operator is checked on both CqText and CqRepeatText, since either could be
        ' the over it sends.
        Check($"CQ: a pile-up's band station '{bandCqOp.CqText()}' / '{bandCqRepeatOp.CqRepeatText()}', a contest's '{contestCqOp.CqText()}'",
              Not bandCqOp.CqText().Contains("TEST") AndAlso
              Not bandCqRepeatOp.CqText().Contains("TEST") AndAlso
              Not bandCqRepeatOp.CqRepeatText().Contains("TEST") AndAlso
              contestCqOp.CqText().Contains("TEST"))
        ' ----- AUTO LOG after a CQ that nobody answered yet: RST R keeps
        '       its typed 599 -----
        Dim autoLogDx As ClassContestDefinition = ClassContestDefinition.DxpeditionDxSide()
        Dim autoLogEngine As New ClassContestArenaEngine(New ControlledRouter())
        Try
            autoLogEngine.StartSession(New ContestArenaSessionConfig With {
                .Contest = autoLogDx, .Style = QsoStyleDefinition.FromContest(autoLogDx),
                .MyCall = "DL9XYZ", .Wpm = 28, .ToneHz = 600.0,
                .Mode = ContestArenaMode.PileUp, .DurationMinutes = 0,
                .HeadlessAudio = True, .NoiseEnabled = False, .BandEnabled = True})
            ' Auto log must be switched on after StartSession so the dispatch below produces a
            ' suggestion.
            autoLogEngine.AutoLogEnabled = True
            ' Stays Nothing if no suggestion event fires, and Nothing never equals "599", so a
            ' silent path fails the check.
            Dim suggestedRst As String = Nothing
            AddHandler autoLogEngine.AutoLogFieldsSuggested,
                Sub(suggestedCall, rstRcvd, exchange) suggestedRst = rstRcvd
            ' Simulates the engine's post-dispatch step for a CQ (first argument False) with no
            ' caller answering yet; the suggested RST R must keep the typed 599 rather than being
            ' cleared.
            InvokePrivate(autoLogEngine, "AutoLogAfterDispatch", New Object() {False, QsoUserActionKind.Cq})
            Check($"AUTO LOG after a CQ with nobody calling yet (Pile-Up DX Side): RST R stays 599 ('{suggestedRst}')",
                  suggestedRst = "599")
        Finally
            autoLogEngine.StopSession()
        End Try
        ' ----- ESM in Run: Enter advice depends on what was sent and on
        '       where the cursor stands -----
        Dim enterCallOnly As New EsmState With {
            .IsRunMode = True, .ExchangeValid = True, .HisCallSent = True,
            .ExchSent = False, .CursorInExchange = True}
        ' Same state but cursor in CALL: the exchange has not gone out, so Enter must send his
        ' call and the exchange.
        Dim enterCursorElsewhere As New EsmState With {
            .IsRunMode = True, .ExchangeValid = True, .HisCallSent = True,
            .ExchSent = False, .CursorInExchange = False}
        ' Nothing sent yet: Enter also sends his call and the exchange, regardless of cursor.
        Dim enterNothingYet As New EsmState With {
            .IsRunMode = True, .ExchangeValid = True, .HisCallSent = False,
            .ExchSent = False, .CursorInExchange = True}
        Check($"ESM Run: Enter in RST R after the call alone → {ClassCwMessageMacros.AdviseEnter(enterCallOnly)}; in CALL → {ClassCwMessageMacros.AdviseEnter(enterCursorElsewhere)}; nothing sent yet → {ClassCwMessageMacros.AdviseEnter(enterNothingYet)}",
              ClassCwMessageMacros.AdviseEnter(enterCallOnly) = EsmActionKind.SendTuAndLog AndAlso
              ClassCwMessageMacros.AdviseEnter(enterCursorElsewhere) = EsmActionKind.SendHisCallAndExch AndAlso
              ClassCwMessageMacros.AdviseEnter(enterNothingYet) = EsmActionKind.SendHisCallAndExch)
        ' ----- Clipped tail: how much of an over may be lost and the
        '       over still count as heard -----
        Check("clipped tail: 300 ms of a 3.5 s 'YL9XYZ 5NN 14' lost — heard; " &
              "900 ms of a 2.2 s bare 'RA9XYZ' — not heard; " &
              "1.2 s of a 6 s over — not heard; no overlap — heard",
              ClassContestCallerPool.HeardMostOfOver(300, 3500) AndAlso
              Not ClassContestCallerPool.HeardMostOfOver(900, 2200) AndAlso
              Not ClassContestCallerPool.HeardMostOfOver(1200, 6000) AndAlso
              ClassContestCallerPool.HeardMostOfOver(-50, 2000) AndAlso
              ClassContestCallerPool.HeardMostOfOver(500, 2400))
        ' ----- References: keyed without the hyphen, so every spelling
        '       logs as the same reference -----
        Dim shortRefOp As QsoPersona = Persona("G4ABC")
        ' A hyphenated short reference keys to "GB6611", while "G/LD-001" keys to "G/LD 001", so
        ' the two shapes are normalised differently.
        shortRefOp.Reference = "GB-6611"
        Dim longRefOp As QsoPersona = Persona("G4ABD")
        longRefOp.Reference = "G/LD-001"
        ' Spacing, missing hyphen and lower case must all collapse to one key, while a different
        ' number must still give a different key.
        Check($"references keyed without the hyphen: {shortRefOp.KeyedReference} / {longRefOp.KeyedReference}; " &
              $"GB 6611, GB6611 and gb-6611 log as GB-6611",
              shortRefOp.KeyedReference = "GB6611" AndAlso longRefOp.KeyedReference = "G/LD 001" AndAlso
              {"GB 6611", "GB6611", "gb-6611"}.All(Function(r) QsoPersona.ReferenceKey(r) = QsoPersona.ReferenceKey("GB-6611")) AndAlso
              QsoPersona.ReferenceKey("GB 6612") <> QsoPersona.ReferenceKey("GB-6611"))
        ' ----- SOTA/POTA: short overs -----
        Dim sotaStyle = ClassQsoContentGenerator.Instance
        Dim shortRefQso As QsoPersona = Persona("OE5ABC")
        shortRefQso.Reference = "OE/OO-123"
        ' Messages are randomised, so large samples are drawn: 400 first calls and exchanges, 200
        ' replies and no-exchange overs.
        Dim shortCallCqs = Enumerable.Range(0, 400).Select(
            Function(i) sotaStyle.CallMessage(Persona("G4XYZ"), shortRefQso, "DL9XYZ")).ToList()
        Dim shortCallReplies = Enumerable.Range(0, 200).Select(
            Function(i) sotaStyle.ReplyMessage(shortRefQso, Persona("G4XYZ"), "DL9XYZ", True)).ToList()
        Dim shortCallExch = Enumerable.Range(0, 400).Select(
            Function(i) sotaStyle.ExchangeMessage(shortRefQso, Persona("G4XYZ"), "DL9XYZ", 1, "DL9XYZ")).ToList()
        Dim shortCallNos = Enumerable.Range(0, 200).Select(
            Function(i) sotaStyle.NoShortExchangeMessage(shortRefQso, Persona("G4XYZ"))).ToList()
        Dim shortRefKey As String = QsoPersona.ReferenceKey(shortRefQso.Reference)
        ' Counts by substring; between 180 and 300 of 400 (45% to 75%) is the accepted range for
        ' how often the first over carries the reference.
        Dim shortWithRef As Integer =
            shortCallCqs.Count(Function(t) t.Contains(shortRefKey))
        ' Word-level counting is used where a substring test would also match a call or reference
        ' embedded in a longer token.
        Dim splitWords = Function(t As String) t.Split(" "c).ToList()
        Dim countWord = Function(t As String, word As String) Enumerable.Count(splitWords(t), Function(w) w = word)
        ' All four message kinds are pooled so the no "UR RST", no "DE" and one-call-per-over
        ' rules are checked on every sample.
        Dim shortAll As List(Of String) = shortCallCqs.Concat(shortCallReplies).Concat(shortCallExch).Concat(shortCallNos).ToList()
        Check($"SOTA/POTA: short overs — the reference in {shortWithRef} of 400 first exchanges, " &
              $"none in a follow-up; no UR RST, no DE call, each call at most once " &
              $"(e.g. '{shortCallCqs(0)}', '{shortCallExch(0)}', '{shortCallNos(0)}')",
              shortWithRef >= 180 AndAlso shortWithRef <= 300 AndAlso
                  shortCallReplies.All(Function(t) Not splitWords(t).Contains(shortRefKey)) AndAlso
                  shortAll.All(Function(t) Not t.Contains("UR RST") AndAlso Not t.Contains(" DE ") AndAlso Not t.StartsWith("DE ")) AndAlso
                  shortAll.All(Function(t) countWord(t, "DL9XYZ") <= 1 AndAlso countWord(t, "G4XYZ") <= 1) AndAlso
                  shortCallExch.All(Function(t) countWord(t, shortRefKey) <= 1))
        ' A chaser calls an activator with his bare callsign, without "K".
        Dim shortCallOp As New ClassQsoSimOperator(sotaStyle, Persona("G4XYZ"),
                                                   "sota", "DL9XYZ", QsoOperatorState.Cqing, Nothing, True)
        Check($"SOTA/POTA: a chaser calls the activator with its bare call ('{shortCallOp.AnswerText()}')",
              Not shortCallOp.AnswerText().Contains("DL9XYZ") AndAlso
              Not shortCallOp.AnswerText().EndsWith(" K"))
        ' ----- Waterfall spot colours: a dupe is grey, a new station amber -----
        Dim dupeSpotColor As Color = ClassRemoteControlV2BandWaterfall.SpotColor(True)
        Dim newSpotColor As Color = ClassRemoteControlV2BandWaterfall.SpotColor(False)
        Check($"spots: a dupe is grey ({dupeSpotColor.R},{dupeSpotColor.G},{dupeSpotColor.B}), " &
              $"a new station amber ({newSpotColor.R},{newSpotColor.G},{newSpotColor.B})",
              Math.Max(dupeSpotColor.R, Math.Max(dupeSpotColor.G, dupeSpotColor.B)) -
                  Math.Min(dupeSpotColor.R, Math.Min(dupeSpotColor.G, dupeSpotColor.B)) <= 12 AndAlso
              dupeSpotColor.R >= 100 AndAlso newSpotColor.R > newSpotColor.B + 60)
        ' ----- A typed frequency in kHz means a QSY; reports, zones and
        '       calls do not -----
        Check("typed frequency: 3525 / 7012.5 / 14025 kHz QSY; " &
              "599, 14, 144050 and a call do not",
              FormContestArena.ParseTypedFrequencyHz("3525") = 3525000 AndAlso
              FormContestArena.ParseTypedFrequencyHz("7012.5") = 7012500 AndAlso
              FormContestArena.ParseTypedFrequencyHz("14025") = 14025000 AndAlso
              FormContestArena.ParseTypedFrequencyHz("599") = 0 AndAlso
              FormContestArena.ParseTypedFrequencyHz("14") = 0 AndAlso
              FormContestArena.ParseTypedFrequencyHz("144050") = 0 AndAlso
              FormContestArena.ParseTypedFrequencyHz("DL9XYZ") = 0)
        Dim simulatedUtc As Date = New Date(2027, 6, 1, 12, 0, 0, DateTimeKind.Utc)
        ' The lambda captures simulatedUtc by reference, so moving the variable afterwards
        ' advances the clock; hour 2 and month 1 override the real values.
        Dim arenaClock As New ClassArenaClock(2, 1, Function() simulatedUtc)
        ' 30 minutes later the readout must be 02:30Z JAN; the second clock has no month override
        ' and so shows the simulated UTC's month.
        simulatedUtc = simulatedUtc.AddMinutes(30) ' Half an hour runs on the simulated clock
        Check($"TIME: the simulated clock runs on with the run ({arenaClock.Readout()})",
              arenaClock.Readout() = "02:30Z JAN" AndAlso
              New ClassArenaClock(5, Nothing, Function() simulatedUtc).Readout() = "05:00Z JUN")
        ' ----- TIME on the band row: an override shows in amber; a
        '       double-click returns to NOW -----
        Dim syncContext As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
        Try
            Using arena As New FormContestArena()
                ' Reading Handle forces the window handle into existence so the private handlers
                ' below act on a created form.
                Dim armed As IntPtr = arena.CmbStyle.Handle
                ' Sets the hour and month override fields directly, then refreshes the label as
                ' the form would.
                SetField(arena, "_timeHour", 3)
                SetField(arena, "_timeMonth", 1)
                InvokePrivate(arena, "ShowUtc", New Object() {})
                ' Captures text and whether the colour is TxText (the amber override colour)
                ' before the double-click resets them.
                Dim shownClock = (arena.LblUtcValue.Text,
                                  arena.LblUtcValue.ForeColor = ClassTrainerConsoleTheme.TxText)
                ' Calls the double-click handler directly with the label as sender; it must clear
                ' the hour override and return the label to EntryText.
                InvokePrivate(arena, "LblUtcValue_DoubleClick", New Object() {arena.LblUtcValue, EventArgs.Empty})
                Check($"TIME on the band row: {shownClock.Text} in amber; a double-click is NOW again " &
                      $"({arena.LblUtcValue.Text})",
                      shownClock.Text.StartsWith("03:00Z JAN") AndAlso shownClock.Item2 AndAlso
                          Not GetField(Of Integer?)(arena, "_timeHour").HasValue AndAlso
                          arena.LblUtcValue.ForeColor = ClassTrainerConsoleTheme.EntryText)
            End Using
        Finally
            ' Restores the saved context even if the form or a check throws.
            Threading.SynchronizationContext.SetSynchronizationContext(syncContext)
        End Try
        ' Gives the Async function an Await; everything above runs synchronously and the task
        ' completes at once.
        Await Task.CompletedTask
    End Function

End Module
End Namespace
