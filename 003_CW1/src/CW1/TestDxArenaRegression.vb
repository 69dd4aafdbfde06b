' Regression checks for the contest arena, with each assertion passed to Check under a descriptive
' label. The CQ routine draws 400 samples per case from Random(0) to Random(399), so the counts
' and thresholds it asserts come out the same on every run. The band routine drives one VFO
' through a scripted series of tunes, marks and toggles, and each Check reads the state the
' previous step left behind, so the order of those steps matters. It then fills seeded bands to
' check spacing, free spots and the run frequency's clear window. Last come Morse timing, the
' audio render gates and the engine and settings defaults.
Option Strict Off
Option Explicit On

Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace CW1
Partial Module TestDxArenaRegression

    Private _count As Integer
    Private _output As Text.StringBuilder
    Private Const PinnedRenderSamples As Integer = 469362
    Private Const PinnedRenderHash As Long = 352804274L

    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>Engine-side count for <paramref name="Band"/>: the band's
    ''' station count, scaled by the fill of the band's conditions when the
    ''' engine has conditions.</summary>
    Private Function ExpectedBandCount(Engine As ClassContestArenaEngine,
                                            Cfg As ContestArenaSessionConfig,
                                            Band As ClassArenaBandPlan.BandEntry) As Integer
        ' The raw station count that the session config gives for this band.
        Dim BandCycle As Integer = ClassContestArenaEngine.BandStationCount(Cfg, Band)
        Dim Conditions As ClassArenaBandConditions = Engine.Conditions
        ' With no conditions model on the engine, the raw count is the expectation as it stands.
        If Conditions Is Nothing Then Return BandCycle
        ' The band's fill (Item2 of its stats) scales the raw count, and Math.Round rounds halves
        ' to even. A count of 90 at fill 0.5 gives 45, and 45 at 0.5 gives 22.5, which rounds to
        ' 22.
        Return CInt(Math.Round(BandCycle * ClassArenaBandConditions.FillFor(Conditions.BandStats(Band).Item2)))
    End Function

    ''' <summary>The contest CQ words: the Marathon calls CQ FOC, the BW
    ''' CQ BW or CQ FOC … BW, the CWT CQ CWT &lt;call&gt; [TEST] or
    ''' TEST &lt;call&gt;, WPX and IOTA CQ TEST. FOC 161 goes only between
    ''' members in the FOC events, and a busted copy of a call differs in
    ''' exactly one character.</summary>
    Private Sub TestContestCqWordsAndFoc161()
        ' The fixed bounds below are fractions of this sample. 20 to 120 is 5–30 %, and 60 to 160
        ' is 15–40 %.
        Const Sample As Integer = 400
        Dim Gen As ClassQsoContentGenerator = ClassQsoContentGenerator.Instance
        Dim Me75 As QsoPersona = Persona("G4XYZ")
        ' Builds Sample CQ texts for one built-in contest id, one Random seed per index, so a
        ' given id always yields the same list.
        Dim Cq As Func(Of String, List(Of String)) =
            Function(Id As String) Enumerable.Range(0, Sample).Select(Function(i) Gen.ContestCqText(
            ClassContestDefinition.Builtin(Id), Me75, New Random(i))).ToList()
        Dim MarathonCqs As List(Of String) = Cq("focm")
        Dim BwCqs As List(Of String) = Cq("focbw")
        Dim Cwt As List(Of String) = Cq("cwt")
        Dim WpxCqs As List(Of String) = Cq("wpx")
        ' Counts the CQs ending in a space and then the given word. It only feeds the BW figure in
        ' the label, not the pass condition.
        Dim WordsFrom As Func(Of List(Of String), String, Integer) =
            Function(Cqs As List(Of String), Word As String) Cqs.Where(Function(q) q.EndsWith(" " & Word)).Count()
        ' the Marathon calls CQ FOC, the BW CQ BW or CQ FOC … BW; the call
        ' never more than twice in a CQ
        Check($"contest CQ words: the Marathon calls CQ FOC, the BW CQ BW or CQ FOC … BW ({WordsFrom(BwCqs, "BW")}/{Sample}), never TEST",
              MarathonCqs.All(Function(t) t.StartsWith("CQ FOC G4XYZ")) AndAlso
              BwCqs.All(Function(t) t.StartsWith("CQ BW G4XYZ") OrElse
              (t.StartsWith("CQ FOC G4XYZ") AndAlso t.EndsWith(" BW"))) AndAlso
              BwCqs.Any(Function(t) t.StartsWith("CQ FOC ")) AndAlso
              MarathonCqs.Concat(BwCqs).Concat(Cwt).
              All(Function(t) t.Split(" "c).Where(Function(w) w = "G4XYZ").Count() <= 2))
        ' the CWT keys its long CQ CWT form most, the bare form or TEST <call>
        ' otherwise, nothing else
        Const CwtLong As String = "CQ CWT G4XYZ TEST"
        ' The exhaustive set of allowed CWT texts. Any other form fails the All test.
        Dim CwtForms As String() = {CwtLong, "CQ CWT G4XYZ", "TEST G4XYZ"}
        ' For the check to pass, the long form must outnumber the bare CQ CWT form, and TEST
        ' <call> must occur at least once.
        Dim CwtLongCount As Integer = Cwt.Where(Function(t) t = CwtLong).Count()
        Check($"contest CQ words: the CWT keys CQ CWT <call> TEST ({CwtLongCount}/{Sample}), CQ CWT <call> or TEST <call>, nothing else",
              Cwt.All(Function(t) CwtForms.Contains(t)) _
              AndAlso CwtLongCount > Cwt.Where(Function(t) t = "CQ CWT G4XYZ").Count() AndAlso Cwt.Contains("TEST G4XYZ"))
        ' WPX keeps CQ TEST, sometimes TEST <call>
        Check("contest CQ words: WPX stays CQ TEST, sometimes TEST <call>",
              WpxCqs.All(Function(t) t.Contains("TEST")) AndAlso
              WpxCqs.Contains("TEST G4XYZ"))
        ' the call twice now and then in the BW
        Dim Doubled As Integer = BwCqs.Where(Function(t) t.Contains("G4XYZ G4XYZ")).Count()
        ' Exclusive bounds, so 20 or 120 doubled calls fail. The IOTA list is generated fresh
        ' through the same seeded Cq lambda.
        Check($"contest CQ words: the call mostly once in an FOC CQ ({Doubled}/{Sample} doubled in the BW); IOTA calls CQ TEST",
              Doubled > 20 AndAlso Doubled < 120 AndAlso
              Cq("iota").All(Function(t) t.Contains("TEST")))

        ' FOC 161 goes only between club members, and only in the FOC events
        Dim FocM As ClassContestDefinition = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "focm")
        ' Single throws unless exactly one built-in carries each id, so a duplicate or missing
        ' definition stops the test here.
        Dim FocBw As ClassContestDefinition = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "focbw")
        Dim Wpx As ClassContestDefinition = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "wpx")
        ' Membership is set after the persona is built. The guest uses a different call so its
        ' texts can't be mistaken for the member's.
        Dim Me75Member As QsoPersona = Persona("G4XYZ") : Me75Member.ClubMember = True
        Dim Me75Guest As QsoPersona = Persona("G4ABC") : Me75Guest.ClubMember = False
        ' Produces Sample opening words for a persona, contest and ByDay flag, again with one seed
        ' per index.
        Dim Many As Func(Of QsoPersona, ClassContestDefinition, Boolean, List(Of String)) =
            Function(P As QsoPersona, Contest As ClassContestDefinition, ByDay As Boolean) Enumerable.Range(0, Sample).Select(
            Function(i) Gen.OpeningWord(Contest, P, New Random(i), ByDay)).ToList()
        ' Counts 161 only as a whole space-separated word, so a token such as 1610 is not counted.
        Dim With161 As Func(Of List(Of String), Integer) = Function(L As List(Of String)) L.Where(Function(t) t.Split(" "c).Contains("161")).Count()
        Dim FocByDay As List(Of String) = Many(Me75Member, FocM, True)
        Dim MarathonClub As List(Of String) = Many(Me75Member, FocBw, True)
        ' A member with ByDay False, the guest with ByDay True, and the member in WPX must all
        ' yield zero 161s. The first two lists are generated with the FOC BW definition.
        Dim BwNonMember As List(Of String) = Many(Me75Member, FocBw, False)
        Dim TrainClub As List(Of String) = Many(Me75Guest, FocBw, True)
        Dim WpxMember As List(Of String) = Many(Me75Member, Wpx, True)
        ' The Marathon rate must fall in 60..160 inclusive, the BW-by-day rate needs only the
        ' floor of 60, and every Marathon opening must contain TU.
        Check($"FOC 161: now and then with the TU between members (Marathon {With161(FocByDay)}/{Sample}, BW {With161(MarathonClub)}/{Sample}), never to or from a non-member in the BW, never outside FOC",
              With161(FocByDay) >= 60 AndAlso With161(FocByDay) <= 160 AndAlso
              With161(MarathonClub) >= 60 AndAlso
              FocByDay.All(Function(t) t.Contains("TU")) AndAlso
              With161(BwNonMember) = 0 AndAlso With161(TrainClub) = 0 AndAlso With161(WpxMember) = 0)

        ' a busted copy of the call is always a DIFFERENT call
        Dim MangleOneChar As MethodInfo = GetType(ClassContestCallerPool).GetMethod(
            "MangleOneChar", BindingFlags.Static Or BindingFlags.NonPublic)
        ' The method is non-public and static, so it is invoked by reflection with a null target
        ' and the arguments in call-then-Random order.
        Dim Busted As List(Of String) = Enumerable.Range(0, Sample).Select(Function(i) CStr(MangleOneChar.Invoke(Nothing, {"DL2CC", New Random(i)}))).ToList()
        Check("a busted copy of a call is always a different call, one character changed",
              Busted.All(Function(m) m <> "DL2CC" AndAlso m.Length = 5 AndAlso Enumerable.Range(0, 5).Where(Function(i) m(i) <> "DL2CC"(i)).Count() = 1))

    End Sub

    ''' <summary>The band model: the VFO readout, tuning, steps and the
    ''' Run/S&amp;P modes, station spacing and spread on the band, free
    ''' spots and the run frequency's clear window, Morse timing, the
    ''' render gates and the defaults of the engine and the settings.</summary>
    Private Sub TestArenaBandModel()
        ' The readout shows MHz.kHz.tens of Hz, so the last Hz digit is dropped. 14025300 reads
        ' 14.025.30.
        Check("VFO readout format", ClassArenaVfo.Format(14025300L) = "14.025.30" AndAlso ClassArenaVfo.Format(14000000L) = "14.000.00")
        ' The handler counts Changed events, and the checks below expect exactly one per Tune.
        Dim Vfo As New ClassArenaVfo(14025000L, Nothing) With {.StepHz = 50}
        Dim Changes As Integer = 0
        AddHandler Vfo.Changed, Sub() Changes += 1
        ' Three steps of 50 Hz move 14025000 to 14025150. Without split, TX follows RX.
        Vfo.Tune(3)
        Check("VFO tunes by step", Vfo.RxHz = 14025150L AndAlso Vfo.TxHz = 14025150L AndAlso Changes = 1)
        ' −100000 steps of 50 Hz would be −5 MHz, so the VFO stops at the segment's lower edge,
        ' 14000000.
        Vfo.Tune(-100000)
        Check("VFO clamps to the segment", Vfo.RxHz = 14000000L)
        ' Two cycles from 50 Hz pass through 100 and land on 500.
        Vfo.CycleStep()
        Vfo.CycleStep()
        Check("STEP cycles 50 → 100 → 500", Vfo.StepHz = 500)
        ' From here on the step is 10 Hz, so Tune(n) moves n × 10 Hz.
        Vfo.StepHz = 10
        Vfo.SetRx(14025000L)
        Vfo.MarkCq()
        Check("a CQ marks the run frequency, mode Run", Vfo.CqMarkerHz = 14025000L AndAlso Vfo.Mode = ArenaOperatingMode.Run)
        ' 25 × 10 = 250 Hz from the 14025000 mark, inside the 300 Hz tolerance.
        Vfo.Tune(25)
        Check("within the 300 Hz tolerance stays Run", Vfo.Mode = ArenaOperatingMode.Run)
        ' 250 + 100 = 350 Hz from the mark, past the tolerance.
        Vfo.Tune(10)
        Check("beyond the tolerance is S&P", Vfo.Mode = ArenaOperatingMode.SearchPounce)
        Vfo.Tune(-10)
        Check("back within the tolerance is Run again", Vfo.Mode = ArenaOperatingMode.Run)
        ' 250 + 1000 puts RX at 14026250, 1250 Hz from the mark.
        Vfo.Tune(100)
        Check("far away stays S&P", Vfo.Mode = ArenaOperatingMode.SearchPounce AndAlso Vfo.RxHz = 14026250L)
        ' Toggling from S&P to Run moves the marker to the current RX, which replaces the old
        ' mark.
        Vfo.ToggleMode()
        Check("Alt+U back to Run marks the frequency", Vfo.Mode = ArenaOperatingMode.Run AndAlso Vfo.CqMarkerHz = 14026250L)
        Vfo.ToggleMode()
        Check("Alt+U toggles to S&P", Vfo.Mode = ArenaOperatingMode.SearchPounce)
        Vfo.ToggleMode()
        Check("Alt+U back to Run re-marks the frequency", Vfo.Mode = ArenaOperatingMode.Run AndAlso Vfo.CqMarkerHz = 14026250L)
        ' Once split is on, SetRx moves only RX, and TX keeps the last run frequency.
        Vfo.Split = True
        Vfo.SetRx(14030000L)
        Check("split: B tunes, A (TX) stays", Vfo.RxHz = 14030000L AndAlso Vfo.TxHz = 14026250L)

        ' A fixed seed makes the station positions, and so every band check below, reproducible.
        Dim Band As New ClassArenaBand(New Random(42), Nothing)
        Dim StationCount As Integer = ClassArenaBand.StationCountFor(5)
        Check("band density by Activity: 18 at 1, 90 at 5, 180 at 9 (3 per kHz, no clear spot left)",
              StationCount = 90 AndAlso ClassArenaBand.StationCountFor(1) = 18 AndAlso ClassArenaBand.StationCountFor(9) = 180)
        For Number As Integer = 1 To StationCount
            Dim Station As QsoPersona = Persona($"DL{Number}AA")
            Band.Add(New ClassArenaBandStation(Station, Nothing, Band.PickFrequencyForNewStation(False)))
        Next
        Dim Freqs As List(Of Long) = Band.Stations.Select(Function(s) s.FrequencyHz).OrderBy(Function(f) f).ToList()
        ' The smallest gap between neighbours in sorted order. The check requires at least 250 Hz.
        Dim MinSpacing As Long = Enumerable.Range(1, Freqs.Count - 1).Min(Function(k) Freqs(k) - Freqs(k - 1))
        Check("band stations keep the minimum spacing", Band.Count = StationCount AndAlso MinSpacing >= 250L)
        Check("band stations stay inside the segment", Freqs.First() >= 14000000L AndAlso Freqs.Last() <= 14060000L)
        Dim FirstStation As ClassArenaBandStation = Band.Stations(0)
        ' A probe 100 Hz off, with a 400 Hz window, must find the first station. A 100 Hz window
        ' at its exact frequency must find it alone, which the 250 Hz minimum spacing makes
        ' possible.
        Check("nearest station within a window",
              Band.NearestStation(FirstStation.FrequencyHz + 100L, 400) Is FirstStation AndAlso
              Band.StationsWithin(FirstStation.FrequencyHz, 100).Single() Is FirstStation)
        ' 200 Hz from a station lies inside a 400 Hz clearance, so the spot is occupied.
        Check("a spot next to a station is not free", Not Band.IsFree(FirstStation.FrequencyHz + 200L, 400))
        Dim Spot As Long? = Band.FindFreeSpot(400, 0L)
        Check("a free spot has nobody within the clearance", Spot.HasValue AndAlso Band.IsFree(Spot.Value, 400))
        ' With a station's frequency as the second argument, the spot found must lie within 4100
        ' Hz of it.
        Dim Qsy As Long? = Band.FindFreeSpot(250, FirstStation.FrequencyHz)
        Check("a QSY spot is a few kHz away at most", Qsy.HasValue AndAlso Math.Abs(Qsy.Value - FirstStation.FrequencyHz) <= 4100L)

        ' a full band keeps the marked run frequency clear
        Dim FullBand As New ClassArenaBand(New Random(9), Nothing) With {.KeepClearHz = 14025000L}
        For Number As Integer = 1 To ClassArenaBand.StationCountFor(9)
            FullBand.Add(New ClassArenaBandStation(Persona($"DL{Number}AA"), Nothing, FullBand.PickFrequencyForNewStation(False)))
        Next
        ' An Integer.MaxValue window makes this the nearest station anywhere on the band.
        Dim Nearest As ClassArenaBandStation = FullBand.NearestStation(14025000L, Integer.MaxValue)
        Check($"a full band (activity 9, {FullBand.Count} stations) keeps 14.025.00 clear — the nearest station is {Math.Abs(Nearest.FrequencyHz - 14025000L)} Hz away",
              Math.Abs(Nearest.FrequencyHz - 14025000L) > 700L)
        ' 40 draws. A draw may find no spot, and Nothing passes the check.
        Dim Qsys As List(Of Long?) = Enumerable.Range(1, 40).Select(Function(k) FullBand.FindFreeSpot(250, 14025000L)).ToList()
        Check("a QSY near the run frequency never lands inside its clear window",
              Qsys.All(Function(m) Not m.HasValue OrElse Math.Abs(m.Value - 14025000L) > 700L))
        ' Moving KeepClearHz moves the window. 500 Hz off the new mark is inside it, and the old
        ' mark is outside.
        FullBand.KeepClearHz = 14040000L
        Check("the clear window follows the marked run frequency", Not FullBand.IsKeptClear(14025000L) AndAlso FullBand.IsKeptClear(14040500L))

        ' a dozen QSO-style stations spread over the whole segment
        Dim Sparse As New ClassArenaBand(New Random(7), Nothing)
        For Number As Integer = 1 To 12
            ' True selects placement for QSO-style stations, which the checks below expect to be
            ' spread over the whole segment.
            Sparse.Add(New ClassArenaBandStation(Persona($"G{Number}AA"), Nothing, Sparse.PickFrequencyForNewStation(True)))
        Next
        Dim Spread As List(Of Long) = Sparse.Stations.Select(Function(s) s.FrequencyHz).OrderBy(Function(f) f).ToList()
        ' The segment edges bracket the sorted frequencies, so empty stretches at either end count
        ' as gaps.
        Dim Edges As New List(Of Long) From {14000000L}
        Edges.AddRange(Spread)
        Edges.Add(14060000L)
        Dim WidestGap As Long = Enumerable.Range(1, Edges.Count - 1).Max(Function(k) Edges(k) - Edges(k - 1))
        Dim Third As Long = 20000L
        ' Three half-open 20 kHz slices, each of which must hold at least 2 of the 12 stations.
        Dim PerThird As List(Of Integer) = Enumerable.Range(0, 3).Select(Function(k) Enumerable.Count(Spread, 
            Function(f) f >= 14000000L + k * Third AndAlso f < 14000000L + (k + 1) * Third)).ToList()
        Check($"QSO styles and pile-ups: 12 stations spread over 14.000–14.060 — widest gap {WidestGap / 1000.0:0.0} kHz, per third {String.Join("/", PerThird)}",
              Sparse.Count = 12 AndAlso WidestGap <= 12000L AndAlso PerThird.All(Function(c) c >= 2))

        ' Removal comes after every check that relies on Band holding all StationCount stations.
        Band.Remove(FirstStation)
        Check("a removed station is gone", Band.Count = StationCount - 1 AndAlso Band.NearestStation(FirstStation.FrequencyHz, 100) Is Nothing)
        ' 2580 ms is 43 dot units of 60 ms (1200 / 20 WPM): the 50-unit PARIS less its trailing
        ' 7-unit word gap.
        Check("Morse timing: PARIS at 20 WPM ≈ 2.6 s", Math.Abs(ClassArenaBand.MorseDurationMs("PARIS", 20) - 2580) <= 60)
        Check("Morse timing: a word gap counts", ClassArenaBand.MorseDurationMs("CQ TEST", 30) > ClassArenaBand.MorseDurationMs("CQTEST", 30))
        ' Arguments are the offset in Hz, the RIT in Hz, the filter bandwidth and a 600 Hz pitch.
        Check("render gate: on frequency is audible", ClassContestBandAudio.IsAudibleOffset(0, 0, 500, 600.0))
        Check("render gate: 3 kHz off is silent", Not ClassContestBandAudio.IsAudibleOffset(3000, 0, 500, 600.0))
        Check("render gate: the passband still passes 300 Hz off at BW 500 (the stopband begins at 354 Hz)", ClassContestBandAudio.IsAudibleOffset(300, 0, 500, 600.0))
        Check("render gate: 400 Hz off at BW 500 is in the stopband and silent", Not ClassContestBandAudio.IsAudibleOffset(400, 0, 500, 600.0))
        Check("render gate: 900 Hz off at BW 500 is silent", Not ClassContestBandAudio.IsAudibleOffset(900, 0, 500, 600.0))
        Check("render gate: a wider filter passes it (650 Hz off at BW 1000, edge 708 Hz)", ClassContestBandAudio.IsAudibleOffset(650, 0, 1000, 600.0))
        Check("render gate: below zero beat is silent", Not ClassContestBandAudio.IsAudibleOffset(-700, 0, 500, 600.0))
        Check("render gate: RIT lifts it back into the passband", ClassContestBandAudio.IsAudibleOffset(-700, 400, 500, 600.0))
        ' The pre-render gate is much wider than the audible one. It must accept 2800 Hz above and
        ' 2000 Hz below the VFO but reject 3500 Hz, all at bandwidth 500.
        Check("pre-render: 3 kHz off at BW 500 streams, 3.5 kHz does not, 2 kHz below the VFO streams too",
              ClassContestBandAudio.IsRenderableOffset(2800, 0, 500) AndAlso
              Not ClassContestBandAudio.IsRenderableOffset(3500, 0, 500) AndAlso
              ClassContestBandAudio.IsRenderableOffset(-2000, 0, 500))

        ' the engine without a band, and the defaults
        Dim Cfg As New ContestArenaSessionConfig()
        ' An engine given only a router: the band switch is off, so no band or VFO object is
        ' created.
        Dim Engine As New ClassContestArenaEngine(New ControlledRouter())
        Check("VFO switch off by default: no band, no VFO, no frequency",
              Not Cfg.BandEnabled AndAlso Not Engine.BandActive AndAlso Engine.Band Is Nothing AndAlso Engine.Vfo Is Nothing AndAlso
              Engine.VfoHz = 14025000L AndAlso Engine.LoggedFrequencyHz(New QsoLogEntry()) = 0L)
        Engine.VfoHz = 14031230L
        ' The default 50 Hz step gives 14031230 − 100 = 14031130, and one cycle then moves the
        ' step from 50 to 100.
        Engine.TuneVfo(-2)
        Engine.CycleVfoStep()
        Check("before a run the readout tunes and steps (a run starts where it shows; 14.025.00 again after every run)",
              Engine.VfoHz = 14031130L AndAlso Engine.VfoStepHz = 100 AndAlso New ContestArenaSessionConfig().VfoStartHz = 14025000L)
        ' The property lookup by name returns Nothing only if settings has no VfoHz member, so no
        ' VFO frequency can be stored there.
        Check("the band is on by default for a new user, and no VFO frequency is persisted",
              New ContestArenaSettings().VfoEnabled AndAlso GetType(ContestArenaSettings).GetProperty("VfoHz") Is Nothing)
    End Sub

End Module
End Namespace
