' Runs a full one-band contest session with the VFO on and checks how the engine's station set
' backs the band stations. One started session is shared by a chain of checks: set membership and
' unique calls, then a 20 s sampling loop against the same call on two frequencies, QSO counting
' on both sides, runners leaving and the tick refilling the band, worked members coming back as
' callers, and a worked member CQing as a dupe. Private pool and engine members are read or called
' by name through GetPrivate and InvokePrivate. The draw ratios for leaving runners are checked on
' a separate seeded set.
Namespace CW1
Partial Module TestDxArenaStationSet

    ' One band, the VFO case: when the VFO is on, the engine holds the
    ' band-station set, one ClassArenaBandStation with its own set
    ' member per band station.
    Friend Async Function TestOneBandRunAsync(check As Action(Of String, Boolean)) As Task

        ' Single throws unless exactly one built-in contest has the id "cqww".
        Dim contest = ClassContestDefinition.BuiltIns().Single(
                Function(c) c.Id = "cqww")
        Dim engine As New ClassContestArenaEngine(New QuietRouter())
        ' BandEnabled is what turns the VFO on; the set-related checks below depend on it.
        Dim cfg = New ContestArenaSessionConfig() With {
            .Contest = contest,
            .Style = QsoStyleDefinition.FromContest(contest),
            .MyCall = "N0CALL",
            .Wpm = 40, .ToneHz = 600, .Mode = ContestArenaMode.PileUp,
            .DurationMinutes = 0, .HeadlessAudio = True,
            .NoiseEnabled = False, .BandEnabled = True,
            .Crowd = 3, .Activity = 9, .MaxVoices = 4}

        ' Everything after StartSession sits in this Try so the session is stopped even when a
        ' check or an awaited step throws.
        Try
            ' === the VFO is on, the set is the path that plays ===
            engine.StartSession(cfg)
            Dim stationSet As ClassArenaStationSet = engine.StationSet
            Dim band As ClassArenaBand = engine.Band
            Dim bandStations = band.Stations
            ' The band must have at least one station and every station must carry a SetLease; an
            ' empty band fails rather than passing vacuously.
            Dim hasSet As Boolean =
                stationSet IsNot Nothing AndAlso
                bandStations.Count > 0 AndAlso bandStations.All(Function(s) s.SetLease IsNot Nothing)
            ' Distinct callsigns equal to the station count means no two band stations share a
            ' persona call.
            check($"one-band run: the set is on with the VFO, every one of the " &
                  $"{bandStations.Count} band stations holds its own member",
                  hasSet AndAlso
                  bandStations.Select(Function(x) x.Persona.Callsign).Distinct().Count() =
                  bandStations.Count)

            ' On the air a call never stands on two frequencies at once.
            Dim pool = GetPrivate(Of ClassContestCallerPool)(engine, "_pool")
            ' The lock object and caller list are the pool's own instances, so locking lk below
            ' excludes the pool's code that locks the same object.
            Dim lk = GetPrivate(Of Object)(pool, "_lock")
            Dim callers = GetPrivate(Of List(Of ClassContestCaller))(pool, "_callers")
            Dim doubles = New List(Of String)()
            Dim maxGhosts = 0
            Dim maxCallers = 0
            Dim samples = 0
            Dim sw = Stopwatch.StartNew()
            ' Each sample gathers every call heard at that instant: band stations, their on-air
            ' ghosts, and pile callers that are neither bound to a band station nor Gone.
            While sw.ElapsedMilliseconds < 20000
                ' OnUserCq is called on every 30th sample, about every 3 s at the 100 ms pause;
                ' the check below needs at least one pile caller to have been seen.
                If samples Mod 30 = 0 Then pool.OnUserCq(True)
                Dim onAir = New List(Of String)()
                Dim nGhost = 0
                For Each st As ClassArenaBandStation In band.Stations
                    onAir.Add(st.Persona.Callsign)
                    For Each g As ArenaBandGhost In st.OnAirGhosts
                        onAir.Add(g.Persona.Callsign)
                        nGhost += 1
                    Next
                Next
                Dim pileUp As List(Of ClassContestCaller)
                SyncLock lk
                    pileUp = callers.Where(
                        Function(c) c.BandStation Is Nothing AndAlso
                                    c.State <> ContestCallerState.Gone).ToList()
                End SyncLock
                onAir.AddRange(pileUp.Select(Function(c) c.Persona.Callsign))
                ' A call heard more than once in one sample is a double; for example onAir {A, B,
                ' A} gives one group A of count 2, so A is recorded.
                For Each dup In onAir.GroupBy(Function(c) c).
                        Where(Function(gr) gr.Count() > 1)
                    doubles.Add(dup.Key)
                Next
                maxGhosts = Math.Max(maxGhosts, nGhost)
                maxCallers = Math.Max(maxCallers, pileUp.Count)
                samples += 1
                Await Task.Delay(100)
            End While
            ' Besides no doubles, the run must have shown ghosts and pile callers, and more than
            ' 100 samples in 20 s means each pass with its 100 ms pause averaged under about 200
            ' ms.
            check($"one-band run: no call on two frequencies at once in {samples} samples " &
                  $"over 20 s (up to {maxGhosts} ghosts and {maxCallers} pile callers on the air " &
                  $"at once){If(doubles.Count > 0, " — TWICE: " & String.Join(",", doubles.Distinct()), "")}",
                  doubles.Count = 0 AndAlso maxGhosts > 0 AndAlso maxCallers > 0 AndAlso
                  samples > 100)

            ' The ghost QSOs are counted on both sides, worked and working.
            Dim afterCall = stationSet.Snapshot()
            ' Runners count through their own lease member, searchers through the set snapshot;
            ' the set must also hold more members than the band had stations at the start.
            Dim onTheAir = band.Stations.Where(Function(x) x.SetLease.Member.QsoCount > 0).Count()
            Dim versus = afterCall.Where(
                Function(m) m.State = ArenaMemberState.Searching AndAlso m.QsoCount > 0).Count()
            check($"one-band run: ghost QSOs counted on both sides — {onTheAir} runners " &
                  $"and {versus} searching members have QSOs; the set has {afterCall.Count} " &
                  $"members ({stationSet.Stats.Item1} joins, {stationSet.Stats.Item2} reuses)",
                  onTheAir > 0 AndAlso versus > 0 AndAlso afterCall.Count > bandStations.Count)

            ' --- Runners asked to leave leave their frequency, the ---
            ' --- tick tops the band up from the set.                    ---
            Dim leaving = band.Stations.Where(Function(x) x.State <> ArenaBandStationState.UserQso AndAlso
                                                  x.LastOverEndedUtc > DateTime.UtcNow.AddSeconds(-15)).
                                OrderByDescending(Function(x) x.LastOverEndedUtc).Take(5).ToList()
            ' Up to five stations not in a user QSO whose last over ended within 15 s, most recent
            ' first, are asked to leave.
            For Each talkative In leaving
                talkative.RequestLeaveFrequency()
            Next
            Dim sw2 = Stopwatch.StartNew()
            ' Polls every 100 ms until all have left or 30 s pass; the check tolerates one
            ' straggler.
            While leaving.Any(Function(x) Not x.HasLeft) AndAlso
                  sw2.ElapsedMilliseconds < 30000
                Await Task.Delay(100)
            End While
            Dim departed = leaving.Where(Function(x) x.HasLeft).ToList()
            ' For each departed runner records whether its member is still in a fresh snapshot and
            ' the place it holds at that moment.
            Dim unitsAwake = departed.Select(Function(x) x.SetLease.Member).
                Select(Function(m) (stationSet.Snapshot().Contains(m), m.Place)).ToList()

            Dim countBefore = band.Count
            ' The band count is taken right around one tick so any growth comes from that tick.
            engine.StationSetTickOnce(cfg)
            Dim countAfter = band.Count
            Dim stillThere = String.Join("; ", leaving.Where(Function(x) Not x.HasLeft).
                                         Select(Function(x) $"{x.Persona.Callsign} {x.State} " &
                                                $"'{x.LastText}' {(DateTime.UtcNow - x.LastOverEndedUtc).TotalSeconds:0}s"))
            ' A departed member still in the set must have a Searching place, and one running on
            ' 20 m must have 20 m as its home band.
            check($"Q2 on the band: {departed.Count} of 5 runners asked to leave left their " &
                  $"frequency ({String.Join(", ", unitsAwake.Select(Function(pl) pl.Item2.ToString()))}); " &
                  $"the tick tops the band up from the set ({countBefore} → {countAfter})" &
                  $"{If(stillThere.Length > 0, " — STAYED: " & stillThere, "")}",
                  leaving.Count = 5 AndAlso departed.Count >= 4 AndAlso
                  departed.All(Function(x) Not band.Stations.Contains(x)) AndAlso
                  unitsAwake.All(Function(pl) Not pl.Item1 OrElse pl.Item2.State = ArenaMemberState.Searching) AndAlso
                  departed.All(Function(x) x.SetLease.Member.Place.State <> ArenaMemberState.Running OrElse
                               x.SetLease.Member.Place.BandMeters <> 20 OrElse
                               x.SetLease.Member.HomeBandMeters = 20) AndAlso
                  countAfter > countBefore)

            ' Where leaving runners go: 40/25/25/10 %.
            Dim setOn20 = New ClassArenaStationSet(New Random(4), Nothing, False).
                Join(P("N1CALL"), New ArenaMemberPlace(ArenaMemberState.Running,
                     20, 14031700L), Nothing, Nothing, 30.0, False).Item1
            ' 4000 draws from a set seeded with Random(4) whose only joined member runs on 20 m at
            ' 14031700 Hz; 40/25/25/10 % expects 1600/1000/1000/400, and the windows allow ±120 on
            ' the first three and ±100 on QRT.
            Dim bandSet = Enumerable.Range(0, 4000).Select(
                Function(i) setOn20.DrawLeavePlace()).ToList()
            Dim bandSearch = Enumerable.Count(bandSet, Function(x) x.State = ArenaMemberState.Searching AndAlso
                                               x.BandMeters = 20)
            ' Counts searchers on any band other than 20 m, not just 15 m.
            Dim settleOn15 = Enumerable.Count(bandSet, Function(x) x.State = ArenaMemberState.Searching AndAlso
                                               x.BandMeters <> 20)
            ' A drawn CQ place must also lie inside its band's plan, not only name another band.
            Dim settleOnOther = Enumerable.Count(bandSet, Function(x) x.State = ArenaMemberState.Running AndAlso
                                               x.BandMeters <> 20 AndAlso
                                               ClassArenaBandPlan.ByMeters(x.BandMeters).Contains(x.FrequencyHz))
            Dim qrt = Enumerable.Count(bandSet, Function(x) x.State = ArenaMemberState.Qrt)
            check($"Q2 (no BANDS): of 4000 leaving runners {bandSearch} S&P on the band, " &
                  $"{settleOn15} S&P and {settleOnOther} CQ on the contest's other bands " &
                  $"(at a spot inside them), {qrt} QRT — 40/25/25/10 %",
                  bandSearch > 1480 AndAlso bandSearch < 1720 AndAlso
                  settleOn15 > 880 AndAlso settleOn15 < 1120 AndAlso
                  settleOnOther > 880 AndAlso settleOnOther < 1120 AndAlso
                  qrt > 300 AndAlso qrt < 500 AndAlso
                  bandSet.All(Function(x) x.State = ArenaMemberState.Qrt OrElse contest.Bands.Contains(x.BandMeters)))

            ' --- Worked stations still searching come back as callers ---
            Dim logBefore = GetPrivate(Of List(Of QsoLogEntry))(engine, "_sessionLog")
            ' Half of the free searchers on 20 m, at least one, are put in the session log on the
            ' current log band; for example 7 free members give 3 logged, and none gives none.
            Dim workedStations = stationSet.FreeOn(20, ArenaMemberState.Searching)
            Dim homeFellows = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each f In workedStations.Take(Math.Max(1, workedStations.Count \ 2))
                homeFellows.Add(f.Callsign)
                logBefore.Add(New QsoLogEntry() With {
                    .TimeUtc = DateTime.UtcNow, .Callsign = f.Callsign,
                    .RstSent = "599", .RstRcvd = "599",
                    .BandMeters = engine.CurrentLogBandMeters()})
            Next
            Dim draw As Func(Of QsoPersona) = AddressOf engine.DrawPersona
            Dim reran = 0
            ' Any set member a drawn persona holds is released before the next draw so leases do
            ' not build up over the 1500 draws.
            For i As Integer = 1 To 1500
                Dim asker = CType(InvokePrivate(engine, "DrawCallerPersona",
                                   ArenaSetRole.Caller, draw, Nothing, 40, 30.0),
                                  QsoPersona)
                If homeFellows.Contains(asker.Callsign) Then reran += 1
                If asker.SetMember IsNot Nothing _
                    Then stationSet.Release(asker.SetMember.CurrentLease, Nothing, 0L)
            Next
            ' 8 to 60 of 1500 is about 0.5 % to 4 %, a window around the expected 2 %, which is
            ' 30.
            check($"Q4: with {homeFellows.Count} worked stations searching, {reran} of 1500 " &
                  $"callers are already in the log (about 2 %)",
                  reran >= 8 AndAlso reran <= 60)

            ' A worked member that CQs later on the band is the same member, a dupe.
            Dim ghost = workedStations.First(Function(m) homeFellows.Contains(m.Callsign))
            Dim freeSpotHz = band.FindFreeSpot(250, 0L).Value
            ' The worked member is moved to run at a free 20 m spot, so the next band station
            ' created can be that member.
            stationSet.MoveFree(ghost, New ArenaMemberPlace(ArenaMemberState.Running, 20, freeSpotHz))
            Dim first = CType(InvokePrivate(engine, "CreateBandStation", cfg),
                              ClassArenaBandStation)
            ' Identity of the persona, not just an equal callsign, shows the band station reuses
            ' the member; it must be a dupe both to the engine and to the pool's config.
            check($"a worked caller CQing later on the band: the band station is the same " &
                  $"member ({first.Persona.Callsign} @ {ClassArenaVfo.Format(first.FrequencyHz)}), " &
                  $"a dupe for the spots and QSOB4",
                  first.Persona Is ghost.Persona AndAlso
                  first.FrequencyHz = freeSpotHz AndAlso
                  engine.IsDupe(first.Persona.Callsign) AndAlso
                  GetPrivate(Of ContestPoolConfig)(pool, "_cfg").IsWorked(first.Persona.Callsign))
        Finally
            ' Stopping here ends the session whether the checks passed, failed or threw.
            engine.StopSession()
        End Try

        ' VFO without a set: then there is no band-station either.
        check("without the VFO there is no set", WithoutVfoHasNoSet())
    End Function

End Module
End Namespace
