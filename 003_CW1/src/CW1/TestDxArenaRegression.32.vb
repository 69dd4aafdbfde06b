' Runs regression checks on the arena's HF propagation model, from sun position and the arena
' clock through station locations, single paths, noise, band openness, scatter and START-band
' choice, to full contest sessions, SWPC and spot parsing, and timing. A fixed point from a typed
' locator and the MID sun feed most checks, and small lambdas (pathTo, noiseAt, heardAt, levelAt,
' conditionsAt) combine ClassArenaPropagation and ClassArenaBandConditions calls so that each
' check only names band, month, hour and station. Each Check gets a message that prints the
' measured values and the Boolean condition to test. Engine sessions are started and stopped
' inside Try/Finally.
Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>
    ''' Every check runs synchronously in a fixed order, and later sections reuse values built
    ''' earlier (renredex, midSun, noise20, noise10, nightGear, pcNow), so moving or deleting an
    ''' early section breaks the ones after it.
    ''' </summary>
    Private Async Function TestHfPropagationAsync() As Task

        '-----------------------------------------------------------------
        ' Sun and clock: the sun rises in Munich on Jan 15 at 06:56 ±5, the
        ' equinox noon at 48° N stands 42°, and 80° N is polar night all
        ' day in January; the arena's clock starts at a set TIME or runs
        ' on the PC's NOW.
        '-----------------------------------------------------------------
        Dim sunAtMunich = Function(h As Integer, m As Integer) ClassSolarPosition.ElevationDeg(48.14, 11.58, New Date(2027, 1, 15, h, m, 0, DateTimeKind.Utc))
        ' Searches minutes 390 to 449 after midnight UTC (06:30 to 07:29) for the first one with
        ' the sun at or above the horizon. First throws if the sun stays below it through that
        ' whole window.
        Dim munichRise = Enumerable.Range(390, 60).First(Function(m) sunAtMunich(m \ 60, m Mod 60) >= 0)
        ' Samples every minute from 11:00 to 12:59 UTC at 48° N, 0° E and keeps the highest
        ' elevation as the noon value.
        Dim equinoxNoon = Enumerable.Range(660, 120).Max(
            Function(m) ClassSolarPosition.ElevationDeg(48, 0, New Date(2027, 3, 21, m \ 60, m Mod 60, 0, DateTimeKind.Utc)))
        ' The bounds 411 to 421 minutes are 06:51 to 07:01 UTC, which is 06:56 ±5. Polar night
        ' holds only if all 24 whole hours at 80° N read below zero.
        Check($"sun: Munich rises on 15 Jan at {munichRise \ 60:00}:{munichRise Mod 60:00} UTC (06:56 ±5 min); the equinox noon at 48° N stands {equinoxNoon:0.0}° (42 ±1); polar night at 80° N in January",
            munichRise >= 411 AndAlso munichRise <= 421 AndAlso Math.Abs(equinoxNoon - 42) <= 1 AndAlso
            Enumerable.Range(0, 24).All(Function(h) ClassSolarPosition.ElevationDeg(80, 15, New Date(2027, 1, 15, h, 0, 0, DateTimeKind.Utc)) < 0))

        ' A fixed "PC time" in June, so that the NOW cases can be compared exactly and the test
        ' never reads the real clock.
        Dim pcNow = New Date(2027, 6, 1, 12, 0, 0, DateTimeKind.Utc)
        ' The arguments are hour 2 and month 1. The check below shows the clock starting on the
        ' 15th of that month at that hour, and conditionsAt depends on that order.
        Dim clock As New ClassArenaClock(2, 1, Function() pcNow)
        ' Two clocks built with Nothing for hour and month must not report an override and must
        ' return the injected time unchanged.
        Check($"clock: TIME 02 UTC in January starts at {clock.Readout()} on the 15th and runs on; NOW is the PC's time",
            clock.UtcNow = New Date(2027, 1, 15, 2, 0, 0, DateTimeKind.Utc) AndAlso clock.Readout() = "02:00Z JAN" AndAlso clock.IsOverridden AndAlso
            Not New ClassArenaClock(Nothing, Nothing, Function() pcNow).IsOverridden AndAlso
            New ClassArenaClock(Nothing, Nothing, Function() pcNow).UtcNow = pcNow)

        ' The shipped MID setting.
        Dim midSun = ClassArenaSolarService.Current(ClassArenaSolarService.SunSetting.Mid)

        '-----------------------------------------------------------------
        ' Locations: a typed JN48 places the station there; an untyped
        ' JN58TD falls back to the callsign's DL centroid; W6 is California.
        '-----------------------------------------------------------------
        Dim renredex = ClassArenaBandConditions.UserPoint("RENREDEX", "JN48", True)
        ' JN48 is checked against 48.5 and 9.0, the centre of that grid square. The same callsign
        ' with an untyped JN58TD must not use the locator and reports FROM RENREDEX instead.
        Check($"location: a typed JN48 places the station there ({renredex.Item2:0.0}, {renredex.Item3:0.0}); JN58TD untyped does not — RENREDEX's DL centroid; W6 is California",
            renredex.Item1 AndAlso renredex.Item5 = "TYPED" AndAlso Math.Abs(renredex.Item2 - 48.5) < 0.1 AndAlso Math.Abs(renredex.Item3 - 9.0) < 0.1 AndAlso
            ClassArenaBandConditions.UserPoint("RENREDEX", "JN58TD", False).Item5 = "FROM RENREDEX" AndAlso
            ClassArenaBandConditions.Locate("W6ABC").Item4 < -110)

        '-----------------------------------------------------------------
        ' Paths from the user's point, by band, month and hour (the 15th of
        ' the month), measured against the noise there.
        '-----------------------------------------------------------------
        Dim utcAt = Function(month As Integer, hour As Integer) New Date(2027, month, 15, hour, 0, 0, DateTimeKind.Utc)
        ' The arguments 120 and 2 match the MID setting's SFI and Kp (checked near the end), so
        ' single-path checks line up with midSun. Each call resolves the callsign twice and
        ' evaluates afresh; nothing is cached.
        Dim pathTo = Function(meters As Integer, month As Integer, hour As Integer, callsign As String) ClassArenaPropagation.Evaluate(ClassArenaBandPlan.ByMeters(meters), utcAt(month, hour), renredex.Item2, renredex.Item3, ClassArenaBandConditions.Locate(callsign).Item3, ClassArenaBandConditions.Locate(callsign).Item4, 120, 2)
        ' Noise at the user's point for that band and time. The last argument 1 is used
        ' throughout, except in one dead-10 m check below that passes 0.
        Dim noiseAt = Function(meters As Integer, month As Integer, hour As Integer) ClassArenaPropagation.NoiseSUnits(ClassArenaBandPlan.ByMeters(meters), utcAt(month, hour), renredex.Item2, renredex.Item3, 1)
        ' Combines a fresh path and a fresh noise value into a heard figure. The checks read it
        ' against thresholds such as 0.2 and 0.5, so it is treated as a 0-to-1 scale.
        Dim heardAt = Function(meters As Integer, month As Integer, hour As Integer, callsign As String) ClassArenaPropagation.Heard(pathTo(meters, month, hour, callsign), noiseAt(meters, month, hour), 0)
        ' Turns the path's dB level into S-units so it can be compared directly with noiseAt.
        Dim levelAt = Function(meters As Integer, month As Integer, hour As Integer, callsign As String) ClassArenaPropagation.SUnitsFor(pathTo(meters, month, hour, callsign).LevelDb)
        ' Only builds message text, but each call re-evaluates the path three times: twice for the
        ' level and heard figure, with a third inside heardAt.
        Dim describe = Function(meters As Integer, month As Integer, hour As Integer, callsign As String) $"{callsign} S{levelAt(meters, month, hour, callsign):0.0} ({heardAt(meters, month, hour, callsign):0.00})"

        ' 80 m, 15 Jan 02 UTC: the Americas heard, Asia and VK not, Europe loud.
        Dim noise80 = noiseAt(80, 1, 2)
        ' The noise must be S5 within 0.6. The Americas must clear the heard thresholds while
        ' Japan and Australia stay under 0.2. The European stations are judged by level (S9 or
        ' more) rather than heard.
        Check($"80 m, 15 Jan 02 UTC (noise S{noise80:0.0}): {describe(80, 1, 2, "W1AW")}, {describe(80, 1, 2, "KP4AA")}, {describe(80, 1, 2, "PY1AA")} heard; {describe(80, 1, 2, "JA1AA")}, {describe(80, 1, 2, "VK2AA")} not; {describe(80, 1, 2, "G4AAA")}, {describe(80, 1, 2, "OK1AA")} loud",
            Math.Abs(noise80 - 5) < 0.6 AndAlso
            {"W1AW", "KP4AA"}.All(Function(c) heardAt(80, 1, 2, c) > 0.5) AndAlso
            heardAt(80, 1, 2, "PY1AA") > 0.3 AndAlso
            {"JA1AA", "VK2AA"}.All(Function(c) heardAt(80, 1, 2, c) < 0.2) AndAlso
            {"G4AAA", "OK1AA"}.All(Function(c) levelAt(80, 1, 2, c) >= 9))

        ' 160 m at the same hour: W1 at the noise, PY under it, Europe loud.
        Check($"160 m, 15 Jan 02 UTC (noise S{noiseAt(160, 1, 2):0.0}): {describe(160, 1, 2, "W1AW")} at the noise, {describe(160, 1, 2, "PY1AA")} under it, Europe loud",
            Math.Abs(levelAt(160, 1, 2, "W1AW") - noiseAt(160, 1, 2)) <= 1.2 AndAlso
            levelAt(160, 1, 2, "PY1AA") < noiseAt(160, 1, 2) AndAlso
            levelAt(160, 1, 2, "G4AAA") >= 9)

        ' 80 m at 12 UTC: every path over 2000 km at or under the noise,
        ' Europe by NVIS.
        Check($"80 m, 15 Jan 12 UTC (noise S{noiseAt(80, 1, 12):0.0}): every path over 2000 km at or under the noise ({describe(80, 1, 12, "W1AW")}, {describe(80, 1, 12, "UA9AA")}, {describe(80, 1, 12, "4X4AA")}), Europe by NVIS ({describe(80, 1, 12, "OK1AA")}, {describe(80, 1, 12, "G4AAA")})",
            {"W1AW", "KP4AA", "PY1AA", "JA1AA", "UA9AA", "4X4AA"}.All(Function(c) levelAt(80, 1, 12, c) <= noiseAt(80, 1, 12)) AndAlso
            {"OK1AA", "G4AAA"}.All(Function(c) heardAt(80, 1, 12, c) > 0.5))

        ' 40 m has a skip zone: G is in it, W is open.
        Check($"40 m, 15 Jan 02 UTC: G in the skip zone ({describe(40, 1, 2, "G4AAA")}), W open ({describe(40, 1, 2, "W1AW")})",
            pathTo(40, 1, 2, "G4AAA").Open < 0.2 AndAlso heardAt(40, 1, 2, "W1AW") > 0.6)

        ' 20 m: closed in the January night, open in the July night and in
        ' the January afternoon.
        Check($"20 m: closed at 02 UTC in January ({describe(20, 1, 2, "W1AW")}, {describe(20, 1, 2, "JA1AA")}); open at 02 UTC in July ({describe(20, 7, 2, "W1AW")}, {describe(20, 7, 2, "JA1AA")}); 14 UTC in January {describe(20, 1, 14, "W1AW")}",
            {"W1AW", "JA1AA", "PY1AA"}.All(Function(c) heardAt(20, 1, 2, c) < 0.2) AndAlso
            {"W1AW", "JA1AA"}.All(Function(c) heardAt(20, 7, 2, c) > 0.6) AndAlso
            heardAt(20, 1, 14, "W1AW") > 0.6)

        ' 10 m in the day: KP4 and PY open at 14 UTC, KP4 gone at 22 UTC.
        Check($"10 m, 15 Jan 14 UTC: {describe(10, 1, 14, "KP4AA")} and {describe(10, 1, 14, "PY1AA")} open; at 22 UTC {describe(10, 1, 22, "KP4AA")} gone",
            heardAt(10, 1, 14, "KP4AA") > 0.5 AndAlso heardAt(10, 1, 14, "PY1AA") > 0.3 AndAlso
            pathTo(10, 1, 22, "KP4AA").Open < 0.1)

        ' W6 crosses the auroral zone.
        Dim wStatic = pathTo(80, 1, 2, "W6ABC")
        ' Checks only the polar-loss part of the path result, with no heard threshold. At least 15
        ' dB of polar loss is required for a West Coast path at this hour.
        Check($"W6 on 80 m crosses the auroral zone: {wStatic.PolarDb:0} dB polar loss",
            wStatic.PolarDb >= 15)

        ' Reciprocity: G→W1 and W1→G read the same.
        Dim gUser = ClassArenaBandConditions.Locate("G4AAA")
        ' Locate returns a tuple whose Item3 and Item4 are used as latitude and longitude
        ' throughout, unlike UserPoint, whose Item2 and Item3 hold the point.
        Dim wUser = ClassArenaBandConditions.Locate("W1AW")
        ' Same band, time, SFI and Kp in both directions. Only the two endpoints swap places.
        Dim gToW = ClassArenaPropagation.Evaluate(ClassArenaBandPlan.ByMeters(20), utcAt(1, 16), gUser.Item3, gUser.Item4, wUser.Item3, wUser.Item4, 120, 2)
        ' This call and the one above must agree within 0.01 dB and 0.0001 openness, so any
        ' direction-dependent term in Evaluate fails this check.
        Dim wToG = ClassArenaPropagation.Evaluate(ClassArenaBandPlan.ByMeters(20), utcAt(1, 16), wUser.Item3, wUser.Item4, gUser.Item3, gUser.Item4, 120, 2)
        ' The level comparison is on LevelDb (dB), not S-units, so small differences cannot hide
        ' in S-unit rounding.
        Check($"reciprocity: G→W1 {gToW.LevelDb:0.00} dB = W1→G {wToG.LevelDb:0.00} dB",
            Math.Abs(gToW.LevelDb - wToG.LevelDb) < 0.01 AndAlso Math.Abs(gToW.Open - wToG.Open) < 0.0001)

        '-----------------------------------------------------------------
        ' The noise bed: 160 m winter and summer nights, 20 m by day, a
        ' dead 10 m, and the bed's gain against the S-meter.
        '-----------------------------------------------------------------
        Dim bed160 = ClassArenaBandPlan.ByMeters(160)
        ' Despite its name, this holds the 20 m band segment, not a noise value. The BANDS-off
        ' check compares a session's segment to it with Is, so it must be the same instance the
        ' engine uses.
        Dim noise20 = ClassArenaBandPlan.Band20
        ' Likewise the 10 m band segment, reused later for openness, scatter and CONDX checks.
        Dim noise10 = ClassArenaBandPlan.ByMeters(10)
        ' Winter night (January, 02 UTC) noise at the user's point, expected near S6.
        Dim noise160Static = ClassArenaPropagation.NoiseSUnits(bed160, utcAt(1, 2), renredex.Item2, renredex.Item3, 1)
        ' Summer night (July, 01 UTC), expected near S7, one S-unit above winter.
        Dim noise160Summer = ClassArenaPropagation.NoiseSUnits(bed160, utcAt(7, 1), renredex.Item2, renredex.Item3, 1)
        ' The last line fixes the bed gain's meaning: an S1 amplitude scaled by BedGainFor(6) must
        ' meter as S6 within 0.01, and BedGainFor(1) must be 1.0. The dead-10 m case passes 0 as
        ' the last argument and expects exactly 0.5.
        Check($"noise: 160 m winter night S{noise160Static:0.0} (6), summer night S{noise160Summer:0.0} (7), 20 m by day S{ClassArenaPropagation.NoiseSUnits(noise20, utcAt(1, 12), renredex.Item2, renredex.Item3, 1):0.0} (1), a dead 10 m S0.5; the bed's gain 1.0 at S1",
            Math.Abs(noise160Static - 6) < 0.3 AndAlso Math.Abs(noise160Summer - 7) < 0.3 AndAlso
            Math.Abs(ClassArenaPropagation.NoiseSUnits(noise20, utcAt(1, 12), renredex.Item2, renredex.Item3, 1) - 1) < 0.01 AndAlso
            ClassArenaPropagation.NoiseSUnits(noise10, utcAt(1, 22), renredex.Item2, renredex.Item3, 0) = 0.5 AndAlso
            Math.Abs(ClassArenaPropagation.BedGainFor(1) - 1.0F) < 0.0001 AndAlso
            Math.Abs(ClassQsoContentGenerator.MeterSUnits(ClassArenaPropagation.BedGainFor(6) * ClassQsoContentGenerator.AmplitudeForSUnits(1)) - 6) < 0.01)

        ' Man-made noise (QRN) by band, season and hour.
        Check($"QRN: 80 m on a summer night {ClassArenaPropagation.QrnScale(ClassArenaBandPlan.ByMeters(80), utcAt(7, 1), renredex.Item2, renredex.Item3):0.00}, a winter day {ClassArenaPropagation.QrnScale(ClassArenaBandPlan.ByMeters(80), utcAt(1, 12), renredex.Item2, renredex.Item3):0.00}, 10 m 0.1",
            Math.Abs(ClassArenaPropagation.QrnScale(ClassArenaBandPlan.ByMeters(80), utcAt(7, 1), renredex.Item2, renredex.Item3) - 1.5) < 0.15 AndAlso
            Math.Abs(ClassArenaPropagation.QrnScale(ClassArenaBandPlan.ByMeters(80), utcAt(1, 12), renredex.Item2, renredex.Item3) - 0.3) < 0.05 AndAlso
            Math.Abs(ClassArenaPropagation.QrnScale(noise10, utcAt(1, 2), renredex.Item2, renredex.Item3) - 0.1) < 0.01)

        '-----------------------------------------------------------------
        ' Openness: which bands are open over the station mix at which time.
        '-----------------------------------------------------------------
        Dim conditionsAt = Function(month As Integer, hour As Integer, sun As ClassArenaSolarService.SunState, forContest As Boolean) ClassArenaBandConditions.FromState(sun, New ClassArenaClock(hour, month, Function() pcNow), renredex.Item2, renredex.Item3, forContest)
        ' conditionsAt builds a fresh clock from hour and month each time, so each conditions
        ' object holds its own fixed time.
        Dim nightGear = conditionsAt(1, 22, midSun, False)
        ' Called dawnGear, but it is 02 UTC in January, the same hour as the single-path 80 m
        ' checks above.
        Dim dawnGear = conditionsAt(1, 2, midSun, False)
        ' The mix must hold more than 100 locations, or the openness figures would rest on too few
        ' paths.
        Dim mixCount = ClassArenaBandConditions.StationMix.Count
        ' BandStats returns a tuple whose Item1 is openness, Item2 the band's share, Item3 an
        ' optional scatter value and Item4 the noise in S-units, as the later checks use it.
        Check($"openness, 15 Jan: 10 m at 22 UTC {nightGear.BandStats(noise10).Item1:0.000}, 80 m at 02 UTC {dawnGear.BandStats(ClassArenaBandPlan.ByMeters(80)).Item1:0.00}, 20 m at 02 UTC {dawnGear.BandStats(noise20).Item1:0.00} ({mixCount} locations in the mix)",
            mixCount > 100 AndAlso
            nightGear.BandStats(noise10).Item1 < 0.02 AndAlso
            dawnGear.BandStats(ClassArenaBandPlan.ByMeters(80)).Item1 > 0.5 AndAlso
            dawnGear.BandStats(noise20).Item1 < 0.1)

        '-----------------------------------------------------------------
        ' Scatter: at 16 UTC in January on 20 m, G is in the skip zone for
        ' the user yet heard by scatter, so the band's draw takes it.
        '-----------------------------------------------------------------
        Dim pileup20 = conditionsAt(1, 16, midSun, True)
        ' Filled through the ByRef argument of LevelAtUser with the direct path from the user to
        ' the station.
        Dim gAtUser As ClassArenaPropagation.PathResult
        ' Also an out argument; it is reused below for the dead-10 m case.
        Dim gAudible As Boolean
        ' Returns a nullable level. The message reads .Value, so a Nothing here throws before the
        ' check can report.
        Dim gScatter = pileup20.LevelAtUser(noise20, "G4AAA", gAtUser, gAudible)
        ' Returns a nullable path result between two stations, not involving the user; its .Value
        ' is read unguarded too.
        Dim gLevelAtUser = pileup20.PathBetween(noise20, "W1AW", "G4AAA")
        ' Item3 and Item4 of this tuple feed the scatter and direct-heard checks below.
        Dim gNoise = pileup20.BandStats(noise20)
        ' With the skip-zone path open under 0.2, this direct figure must stay below 0.2 while
        ' scatter pushes HeardWithScatter above 0.9.
        Dim gDirect = ClassArenaPropagation.Heard(gAtUser, gNoise.Item4, 0)
        ' Acceptance above 0.2 is what lets the station into the band's draw despite the closed
        ' direct path.
        Check($"scatter, 20 m 15 Jan 16 UTC: G is in the skip zone (open {gAtUser.Open:0.00}, heard directly {gDirect:0.00}) and heard by scatter at S{ClassArenaPropagation.SUnitsFor(gScatter.Value):0.0} (S4.4 ±1.5) over S{gNoise.Item4:0.0}, so the band's draw takes it (acceptance {pileup20.Acceptance(noise20, "G4AAA"):0.00}); W1 hears G (open {gLevelAtUser.Value.Open:0.00})",
            gAudible AndAlso
            Math.Abs(ClassArenaPropagation.SUnitsFor(gScatter.Value) - 4.4) <= 1.5 AndAlso
            gLevelAtUser.Value.Open > 0.5 AndAlso
            gDirect < 0.2 AndAlso
            ClassArenaBandConditions.HeardWithScatter(gAtUser, gNoise.Item3, gNoise.Item4, 0) > 0.9 AndAlso
            pileup20.Acceptance(noise20, "G4AAA") > 0.2)

        ' A dead 10 m has no one-hop path, so no scatter either.
        nightGear.LevelAtUser(noise10, "G4AAA", Nothing, gAudible)
        ' Nothing is passed for the path argument because only the audible flag is needed.
        ' Together with a missing Item3 scatter value, it shows that a band with no one-hop path
        ' yields no scatter.
        Check("scatter: a dead 10 m has no one-hop path, so no scatter either",
            Not gAudible AndAlso Not nightGear.BandStats(noise10).Item3.HasValue)

        '-----------------------------------------------------------------
        ' Solar MIN/MID/MAX: 10 m at 14 UTC in January opens with the sun.
        '-----------------------------------------------------------------
        Dim sunMax = conditionsAt(1, 14, New ClassArenaSolarService.SunState(180, 2, "MAX"), False).BandStats(noise10).Item1
        ' The sun setting is the only thing that changes between these three lines. MIN and MAX
        ' use SFI 70 and 180 at Kp 2, matching the settings checked near the end.
        Dim sunMid = conditionsAt(1, 14, midSun, False).BandStats(noise10).Item1
        ' The "MIN" string is only a label; the numbers given to SunState drive the result.
        Dim sunMin = conditionsAt(1, 14, New ClassArenaSolarService.SunState(70, 2, "MIN"), False).BandStats(noise10).Item1
        ' The three openings must rise strictly with the sun, and MAX must pass 0.3.
        Check($"CONDX: 10 m at 14 UTC in January opens with the sun — MIN {sunMin:0.00}, MID {sunMid:0.00}, MAX {sunMax:0.00}",
            sunMin < sunMid AndAlso sunMid < sunMax AndAlso sunMax > 0.3)

        '-----------------------------------------------------------------
        ' The START band over the day (every two hours): 80 or 40 m at
        ' night, 20 or 40 m by day, never an empty band.
        '-----------------------------------------------------------------
        Dim startBand = Function(month As Integer, hour As Integer, forContest As Boolean) conditionsAt(month, hour, midSun, forContest).BusiestBand(ClassArenaBandPlan.AllMeters, forContest)
        ' Samples every second hour: h*2 gives 00, 02, … 22 UTC, twelve starts per line.
        Dim januaryStarts = String.Join(" ", Enumerable.Range(0, 12).Select(Function(h) startBand(1, h * 2, False)))
        ' Same with July, for the summer daytime 20 m case.
        Dim julyStarts = String.Join(" ", Enumerable.Range(0, 12).Select(Function(h) startBand(7, h * 2, False)))
        ' Same for January with forContest True, which also changes the conditions object's
        ' station mix.
        Dim contestStarts = String.Join(" ", Enumerable.Range(0, 12).Select(Function(h) startBand(1, h * 2, True)))
        ' Re-runs the START-band choice, then reads that band's share (Item2) under the same
        ' conditions.
        Dim startShare = Function(month As Integer, hour As Integer, forContest As Boolean) conditionsAt(month, hour, midSun, forContest).BandStats(ClassArenaBandPlan.ByMeters(startBand(month, hour, forContest))).Item2
        ' Besides the named hours, the band list is split on spaces and no entry may be 10, 160,
        ' 30, 17 or 12 m. Every January start needs a share above zero.
        Check($"START band (00 … 22 UTC), QSO styles: January {januaryStarts}; July {julyStarts}; contests in January {contestStarts} — never an empty band",
            {80, 40}.Contains(startBand(1, 2, False)) AndAlso {80, 40}.Contains(startBand(1, 22, False)) AndAlso
            {20, 40}.Contains(startBand(1, 12, False)) AndAlso startBand(7, 12, False) = 20 AndAlso
            {80, 40}.Contains(startBand(1, 2, True)) AndAlso
            Not (januaryStarts & " " & julyStarts & " " & contestStarts).Split(" "c).Any(Function(m) m = "10" OrElse m = "160" OrElse m = "30" OrElse m = "17" OrElse m = "12") AndAlso
            Enumerable.Range(0, 12).All(Function(h) startShare(1, h * 2, False) > 0))

        ' Lowest share among all 36 STARTs: twelve January, twelve July and twelve contest.
        Dim emptiestStart = Enumerable.Range(0, 12).SelectMany(Function(h) {startShare(1, h * 2, False), startShare(7, h * 2, False), startShare(1, h * 2, True)}).Min()
        ' FillFor turns a share into a fill fraction, and even the emptiest START must be at least
        ' 40 % full.
        Check($"START band: never an empty band — the emptiest START of the day is {ClassArenaBandConditions.FillFor(emptiestStart):P0} full",
            ClassArenaBandConditions.FillFor(emptiestStart) >= 0.4)

        '-----------------------------------------------------------------
        ' By day, 15 Oct at SFI 93: where the operators are and where a
        ' contest is heard, at noon and at 22 UTC.
        '-----------------------------------------------------------------
        Dim octoberSun As New ClassArenaSolarService.SunState(93, 2, "TEST")
        ' The sun state is SFI 93, Kp 2, and the same SFI is passed to BandShares below, so the
        ' operator and contest figures describe the same sun.
        Dim octoberNoon = conditionsAt(10, 12, octoberSun, True)
        Dim octoberNight = conditionsAt(10, 22, octoberSun, True)
        ' Operator shares come straight from ClassArenaPropagation for the user's point and hour,
        ' without a conditions object, and are indexed by band in meters.
        Dim dayShares = ClassArenaPropagation.BandShares(renredex.Item2, renredex.Item3, utcAt(10, 12), 93)
        Dim operatorShare = Function(meters As Integer) dayShares(meters)
        Dim contestShare = Function(c As ClassArenaBandConditions, meters As Integer) c.BandStats(ClassArenaBandPlan.ByMeters(meters)).Item2
        Dim operatorsLine = String.Join(" ", ClassArenaBandPlan.AllMeters.Select(Function(m) $"{m}:{operatorShare(m):P0}"))
        ' Contest shares use ContestMeters, a separate list from AllMeters, so the WARC-band keys
        ' used for operators may not appear here.
        Dim contestNoonLine = String.Join(" ", ClassArenaBandPlan.ContestMeters.Select(Function(m) $"{m}:{contestShare(octoberNoon, m):P0}"))
        Dim contestNightLine = String.Join(" ", ClassArenaBandPlan.ContestMeters.Select(Function(m) $"{m}:{contestShare(octoberNight, m):P0}"))
        ' Sorts all bands by operator share and keeps the first two. Ties keep the AllMeters order
        ' because OrderByDescending is stable.
        Dim busiestTwo = ClassArenaBandPlan.AllMeters.OrderByDescending(Function(m) operatorShare(m)).Take(2).ToList()
        ' The noon contest figures compare every contest band against 20 m, and 15 m must be more
        ' than twice 40 m. At 22 UTC, 80 and 40 m must each beat 20 m and 15 m must be nearly
        ' empty.
        Check($"by day, 15 Oct 12 UTC, SFI 93: DL's operators {operatorsLine} (20 and 15 m the most, 10 m open, 160 and 80 m empty); a contest heard {contestNoonLine} (20 m busiest, 15 m next and at least twice 40 m, nobody on 160, practically nobody on 80 m); at 22 UTC {contestNightLine}",
            busiestTwo.Contains(20) AndAlso busiestTwo.Contains(15) AndAlso
            operatorShare(10) > 0.05 AndAlso operatorShare(160) < 0.01 AndAlso operatorShare(80) < 0.03 AndAlso
            contestShare(octoberNoon, 160) < 0.002 AndAlso contestShare(octoberNoon, 80) < 0.005 AndAlso
            ClassArenaBandPlan.ContestMeters.All(Function(m) contestShare(octoberNoon, 20) >= contestShare(octoberNoon, m)) AndAlso
            contestShare(octoberNoon, 15) > 2 * contestShare(octoberNoon, 40) AndAlso
            contestShare(octoberNight, 80) > contestShare(octoberNight, 20) AndAlso
            contestShare(octoberNight, 40) > contestShare(octoberNight, 20) AndAlso
            contestShare(octoberNight, 15) < 0.002)

        ' 40 m at a European noon carries no DX, only Europe.
        Check($"40 m at a European noon carries no DX (15 Oct 12 UTC): {describe(40, 10, 12, "W1AW")}, {describe(40, 10, 12, "PY1AA")} under the noise S{noiseAt(40, 10, 12):0.0}; Europe there ({describe(40, 10, 12, "G4AAA")}, {describe(40, 10, 12, "I1AAA")})",
            heardAt(40, 10, 12, "W1AW") < 0.2 AndAlso heardAt(40, 10, 12, "PY1AA") < 0.2 AndAlso
            heardAt(40, 10, 12, "G4AAA") > 0.8 AndAlso heardAt(40, 10, 12, "I1AAA") > 0.8)

        ' A single-band contest starts on its one band, open or not.
        Check("START band: DARC 10m starts on its one band, closed or not",
              conditionsAt(1, 2, midSun, True).BusiestBand({10}, True) = 10)

        '-----------------------------------------------------------------
        ' A CQ-WW run on 80 m at 02 UTC in January: the Americas and Africa
        ' outside Europe, no JA, no VK.
        '-----------------------------------------------------------------
        Dim cqwwAccurate = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww")
        ' Each engine in this file gets its own ControlledRouter instance.
        Dim pointed As New ClassContestArenaEngine(New ControlledRouter)
        ' MyLocatorTyped is True so that the session sits on JN48, as renredex does.
        ' TimeOverrideHour and TimeOverrideMonth pin the clock to 02 UTC in January.
        Dim pointed160 As New ContestArenaSessionConfig With {.Contest = cqwwAccurate, .Style = QsoStyleDefinition.FromContest(cqwwAccurate), .MyCall = "RENREDEX", .MyLocator = "JN48", .MyLocatorTyped = True, .Wpm = 28, .ToneHz = 600, .Mode = ContestArenaMode.PileUp, .DurationMinutes = 0, .HeadlessAudio = True, .NoiseEnabled = False, .BandEnabled = True, .BandsEnabled = True, .BandMeters = 80, .Crowd = 9, .Activity = 3, .SunSetting = ClassArenaSolarService.SunSetting.Mid, .TimeOverrideHour = 2, .TimeOverrideMonth = 1}
        ' StopSession runs in Finally, so a throwing check or start does not leave a session
        ' running for the checks after it.
        Try
            ' With TimeOverrideHour 2 and TimeOverrideMonth 1, the session's clock should match
            ' conditionsAt(1, 2, …), and the check confirms it through IsOverridden.
            pointed.StartSession(pointed160)
            ' Conditions holds the session's propagation state; it is Nothing when BANDS is off,
            ' as the later check shows.
            Dim field = pointed.Conditions
            Dim reachable = pointed.Band.Stations
            ' Each station's callsign is resolved once here, and continent and prefix are read
            ' from the result.
            Dim allCty = reachable.Select(Function(s) ClassCtyDat.Instance.Resolve(s.Persona.Callsign)).ToList()
            Dim outsideEurope = allCty.Where(Function(m) m.Continent <> "EU").ToList()
            Dim continents = String.Join(" ", outsideEurope.GroupBy(Function(m) m.Continent).OrderBy(Function(g) g.Key).Select(Function(g) $"{g.Key} {g.Count()}"))
            ' Converts each station's amplitude back to S-units so that the loudest can be checked
            ' above S9.
            Dim levels = reachable.Select(Function(s) ClassQsoContentGenerator.MeterSUnits(s.Amplitude)).ToList()
            ' "Americas" also counts Africa. At least 80 % of the stations outside Europe must be
            ' in NA, SA or AF.
            Dim americas = outsideEurope.Where(Function(m) m.Continent = "NA" OrElse m.Continent = "SA" OrElse m.Continent = "AF").Count()
            ' Japan and Australia are checked by DXCC prefix on every station, Europe included.
            Check($"80 m run at 02 UTC in January: {reachable.Count} stations, {outsideEurope.Count} outside Europe ({continents}), {americas} of them in the Americas and Africa, no JA, no VK (China at the noise: {describe(80, 1, 2, "BG5AAA")}); levels S{levels.Min():0} … S{levels.Max():0}",
                field IsNot Nothing AndAlso field.Clock.IsOverridden AndAlso reachable.Count > 30 AndAlso
                Not allCty.Any(Function(m) m.DxccPrefix = "JA" OrElse m.DxccPrefix = "VK") AndAlso
                americas >= outsideEurope.Count * 0.8 AndAlso
                levels.Max() > 9)

            ' A closed partner still reads two S-units over the noise.
            Dim heardVK = pointed.CallerLevelOnBand(Persona("VK2AA"), True)
            ' Item4 of the 80 m stats is the noise in S-units, the floor the beginner rule is
            ' measured against.
            Dim field80 = field.BandStats(ClassArenaBandPlan.ByMeters(80)).Item4
            ' Two S-units over the noise is checked with a margin of 0.01 (field80 + 1.99). The
            ' level is read from Item1 of the nullable result, and a Nothing would throw.
            Check($"Beginner floor: a closed VK partner still reads {ClassQsoContentGenerator.SMeter(heardVK.Value.Item1)} over S{field80:0.0} (two S-units over the noise at least)",
                ClassQsoContentGenerator.MeterSUnits(heardVK.Value.Item1) >= field80 + 1.99)
        Finally
            ' Stops this engine before the next one starts.
            pointed.StopSession()
        End Try

        ' 10 m at 22 UTC in January: nobody there, and the user's CQ draws
        ' next to nobody.
        Dim toTen As New ContestArenaSessionConfig With {.Contest = cqwwAccurate, .Style = QsoStyleDefinition.FromContest(cqwwAccurate), .MyCall = "RENREDEX", .MyLocator = "JN48", .MyLocatorTyped = True, .Wpm = 28, .ToneHz = 600, .Mode = ContestArenaMode.PileUp, .DurationMinutes = 0, .HeadlessAudio = True, .NoiseEnabled = False, .BandEnabled = True, .BandsEnabled = True, .BandMeters = 10, .Crowd = 9, .Activity = 9, .SunSetting = ClassArenaSolarService.SunSetting.Mid, .TimeOverrideHour = 22, .TimeOverrideMonth = 1}
        ' A second, independent engine. Nothing carries over from the 80 m session except the
        ' contest definition.
        Dim tenInNight As New ClassContestArenaEngine(New ControlledRouter)
        Try
            tenInNight.StartSession(toTen)
            ' Reads a private member by name through InvokePrivateResult. Renaming
            ' ArrivalScaleOnBand breaks this check only when it runs, and CDbl needs a numeric
            ' result.
            Dim night = CDbl(InvokePrivateResult(tenInNight, "ArrivalScaleOnBand"))
            ' The band must hold zero stations and the CQ arrival scale must be under 0.02 at
            ' Activity 9, the highest used here.
            Check($"10 m at 22 UTC: {tenInNight.Band.Count} stations, the user's CQ draws ×{night:0.000} — nobody, and no note says why (the operator finds out by listening)",
                tenInNight.Band.Count = 0 AndAlso night < 0.02)
        Finally
            tenInNight.StopSession()
        End Try

        ' BANDS disabled: no propagation, today's 20 m band and rolls.
        Dim off20 As New ContestArenaSessionConfig With {.Contest = cqwwAccurate, .Style = QsoStyleDefinition.FromContest(cqwwAccurate), .MyCall = "RENREDEX", .Wpm = 28, .ToneHz = 600, .Mode = ContestArenaMode.PileUp, .DurationMinutes = 0, .HeadlessAudio = True, .NoiseEnabled = False, .BandEnabled = True, .BandsEnabled = False}
        ' This config sets no locator and no time override, so the result must not depend on
        ' either.
        Dim singleBand As New ClassContestArenaEngine(New ControlledRouter)
        Try
            singleBand.StartSession(off20)
            ' With BandsEnabled False there must be no Conditions object. The segment must be the
            ' very Band20 instance, and the band must hold exactly 48 stations.
            Check("BANDS off: no propagation, today's 20 m band and rolls",
                  singleBand.Conditions Is Nothing AndAlso singleBand.Band.Segment Is noise20 AndAlso singleBand.Band.Count = 48)
        Finally
            singleBand.StopSession()
        End Try

        '-----------------------------------------------------------------
        ' SWPC data: the newest Kp in both array and object format, the
        ' newest noon flux; garbage reads nothing.
        '-----------------------------------------------------------------
        Dim fluxJson = "[{""time_tag"":""2026-10-28T22:00:00"",""frequency"":2800,""flux"":9.2e+001,""reporting_schedule"":""Afternoon""}," &
            "{""time_tag"":""2026-10-28T20:00:00"",""frequency"":2800,""flux"":9.3e+001,""reporting_schedule"":""Noon"",""ninety_day_mean"":1.11e+002}," &
            "{""time_tag"":""2026-10-27T20:00:00"",""frequency"":2800,""flux"":9.9e+001,""reporting_schedule"":""Noon""}]"
        ' Object format: two readings, and the later one (3.00) is expected.
        Dim kpJson = "[{""time_tag"":""2026-10-22T00:00:00"",""Kp"":2.33,""a_running"":9,""station_count"":6}," &
            "{""time_tag"":""2026-10-22T03:00:00"",""Kp"":3.00,""a_running"":15,""station_count"":6}]"
        ' Table format: the first row holds column names and values are strings. The newer row's
        ' "4.67" must come back as 4.67.
        Dim kpTable = "[[""time_tag"",""Kp"",""a_running"",""station_count""]," &
            "[""2026-10-22 00:00:00.000"",""2.33"",""9"",""6""]," &
            "[""2026-10-22 03:00:00.000"",""4.67"",""15"",""6""]]"
        ' Of three entries, the later Noon one (93) must win over both the newer Afternoon one
        ' (92) and the older Noon one (99), and its time must come back as UTC.
        Dim parsedFlux = ClassArenaSolarService.ParseFlux(fluxJson)
        ' Both parsers return nullable values: an HTML string for flux and an empty JSON object
        ' for Kp must give Nothing, not an exception.
        Check($"SWPC: the newest noon flux ({parsedFlux.Value.Item1:0} on {parsedFlux.Value.Item2:yyyy-MM-dd HH}Z), the newest Kp in both formats ({ClassArenaSolarService.ParseKp(kpJson)}, {ClassArenaSolarService.ParseKp(kpTable)}); garbage reads nothing",
            parsedFlux IsNot Nothing AndAlso parsedFlux.Value.Item1 = 93 AndAlso parsedFlux.Value.Item2 = New Date(2026, 10, 28, 20, 0, 0, DateTimeKind.Utc) AndAlso
            ClassArenaSolarService.ParseKp(kpJson) = 3 AndAlso ClassArenaSolarService.ParseKp(kpTable) = 4.67 AndAlso
            ClassArenaSolarService.ParseFlux("<html>") Is Nothing AndAlso ClassArenaSolarService.ParseKp("{}") Is Nothing)

        ' Spots: SOTAwatch speaks MHz, POTA kHz; both read as Hz, nonsense
        ' reads nothing.
        Check("spots: SOTAwatch's MHz and POTA's kHz both read as Hz; nonsense reads 0",
            ClassActivationSpotService.ParseSpotFrequencyHz(New Newtonsoft.Json.Linq.JValue("14.062")) = 14062000 AndAlso
            ClassActivationSpotService.ParseSpotFrequencyHz(New Newtonsoft.Json.Linq.JValue(7032.5)) = 7032500 AndAlso
            ClassActivationSpotService.ParseSpotFrequencyHz(New Newtonsoft.Json.Linq.JValue("")) = 0 AndAlso
            ClassActivationSpotService.ParseSpotFrequencyHz(New Newtonsoft.Json.Linq.JValue("144.050")) = 0)

        ' Casting ParseSetting("??") to Integer checks that an unknown text falls back to the
        ' enum's zero value, which the message calls LIVE. "max" in lower case must still map to
        ' Max.
        Check("CONDX MIN / MID / MAX = SFI 70 / 120 / 180 at Kp 2; an unknown setting reads LIVE",
              ClassArenaSolarService.Current(ClassArenaSolarService.SunSetting.Min).Sfi = 70 AndAlso
              midSun.Sfi = 120 AndAlso ClassArenaSolarService.Current(ClassArenaSolarService.SunSetting.Max).Sfi = 180 AndAlso
              midSun.Kp = 2 AndAlso
              CInt(ClassArenaSolarService.ParseSetting("??")) = 0 AndAlso ClassArenaSolarService.ParseSetting("max") = ClassArenaSolarService.SunSetting.Max)

        '-----------------------------------------------------------------
        ' Cost: 400 path evaluations must stay under 100 ms.
        '-----------------------------------------------------------------
        Dim costWatch = Stopwatch.StartNew()
        ' Takes up to 400 stations. If the mix is smaller, fewer paths are timed, and the message
        ' prints the real count.
        Dim costSet = ClassArenaBandConditions.StationMix.Take(400).ToList()
        ' Results are discarded; only the time taken matters. The timing includes the first call's
        ' warm-up on this machine.
        For Each forCost In costSet
            ClassArenaPropagation.Evaluate(noise20, utcAt(1, 14), renredex.Item2, renredex.Item3, forCost.LatDeg, forCost.LonDeg, 120, 2)
        Next
        ' The stopwatch covers only the loop, not the list built just above.
        costWatch.Stop()
        ' Milliseconds are whole numbers, so anything up to 99 ms passes.
        Check($"cost: {costSet.Count} path evaluations in {costWatch.ElapsedMilliseconds} ms (under 100)",
            costWatch.ElapsedMilliseconds < 100)

        ' Everything above runs synchronously, and awaiting the already completed task only keeps
        ' the Async Function signature.
        Await Task.CompletedTask
    End Function

End Module
End Namespace
