Namespace CW1
Partial Module TestDxArenaStationSet

    ' --- Band changes keep the set-level identity: the member follows one frequency to another --

    Friend Async Function TestBandChangeFromSetAsync(check As Action(Of String, Boolean)) As Task
        Dim cqww = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww")
        Dim ce = New ClassContestArenaEngine(New QuietRouter())
        Dim cfg = BandsConfig(cqww, 20, 14)
        Try
            ce.StartSession(cfg)
            Dim stationSet = ce.StationSet

            ' 40/15 runners are on the air via the set level, and 20 m stations appear as band
            ' stations on their own frequencies
            Dim others = Await WaitForOtherBandsAsync(stationSet, {40, 15})
            check.Invoke($"START (CQ WW, 14 UTC in October): the other bands' runners are on " &
                         $"the air as data — {others}; 20 m's are band stations",
                         stationSet.RunningOn(15).Count > 0 AndAlso stationSet.RunningOn(40).Count > 0 AndAlso
                         stationSet.RunningOn(15).All(Function(m) m.BandMeters = 15 AndAlso stationSet.Snapshot().Contains(m)) AndAlso
                         ce.Band.Stations.All(Function(x) x.SetLease IsNot Nothing AndAlso
                                                          x.SetLease.Member.BandMeters = 20))

            ' Taken before ChangeBand, which replaces Band.Stations; callsigns and frequencies are
            ' matched again after the return.
            Dim arrived = ce.Band.Stations _
                .Select(Function(x) (callsign:=x.Persona.Callsign, hz:=x.FrequencyHz, who:=x.SetLease.Member)).ToList()
            ' Captured before the change so that the stations on 15 m can be traced back to the
            ' set's runners.
            Dim runnersOn15 = stationSet.RunningOn(15).Select(Function(m) m.Callsign).ToHashSet()

            ' 20 -> 15: 15 m's runners from the set come on the air at their frequencies, while
            ' the 20 m stations stay in the set as 20 m's runners.
            Dim toFifteen = ce.ChangeBand(15, 0L)
            Dim onFifteen = ce.Band.Stations
            Dim movedOver = onFifteen.Where(Function(x) runnersOn15.Contains(x.Persona.Callsign)).Count()
            Dim arrivedCalls = arrived.Select(Function(b) b.callsign).ToHashSet()
            check.Invoke($"20 → 15 m: {onFifteen.Count} stations on 15 m, {movedOver} of them " &
                         $"15 m's runners from the set at their frequencies, none of 20 m's " &
                         $"{arrived.Count}; 20 m's runners stay on 20 m as data",
                         toFifteen AndAlso onFifteen.Count > 0 AndAlso movedOver > 0 AndAlso
                         Not onFifteen.Any(Function(x) arrivedCalls.Contains(x.Persona.Callsign)) AndAlso
                         arrived.All(Function(b) stationSet.RunningOn(20).Any(
                             Function(m) m.Callsign = b.callsign AndAlso m.Place.FrequencyHz = b.hz)))

            ' ... and back within a minute: the returning 20 m stations are back on their own
            ' frequencies (the old-frequency-first rule), 15 m's runners are on the air as data
            Await Task.Delay(1500)
            Dim backToTwenty = ce.ChangeBand(20, 0L)
            Dim frequencyByCall = ce.Band.Stations.ToDictionary(Function(x) x.Persona.Callsign, Function(x) x.FrequencyHz)
            Dim returned = arrived.Where(Function(b)
                    Return frequencyByCall.ContainsKey(b.callsign) AndAlso frequencyByCall(b.callsign) = b.hz
                End Function).ToList()
            Dim stillInSet = arrived.Where(Function(b)
                    Return stationSet.RunningOn(15).Any(Function(m) m.Callsign = b.callsign)
                End Function).Select(Function(b) $"{b.callsign} {b.who.Place}").ToList()
            ' A tenth of the returning stations may miss their old frequency: with 25 arrived,
            ' Floor(22.5) = 22 must be back.
            check.Invoke($"20 → 15 → 20 within a minute: {returned.Count} of {arrived.Count} " &
                         $"of 20 m's runners back on their own frequencies" &
                         $"{If(stillInSet.Count > 0, " — the others: " & String.Join(", ", stillInSet), "")}; " &
                         "15 m's back on 15 m as data",
                         backToTwenty AndAlso returned.Count >= CInt(Math.Floor(arrived.Count * 0.9)) AndAlso
                         onFifteen.Where(Function(x) x.SetLease IsNot Nothing).All(
                             Function(x) stationSet.RunningOn(15).Any(Function(m) m.Callsign = x.Persona.Callsign)))
        Finally
            ' Stopped in Finally so that a failed await or check does not leave the session
            ' running.
            ce.StopSession()
        End Try
    End Function

    ' --- The long run: two hours of a contest, including the minute ticks at a size of the
    '     full set, and the bounded turnover (3000 multi-ops-sized set, CQ WW) ----

    Friend Async Function TestSetTickLongRunAsync(check As Action(Of String, Boolean)) As Task
        Dim cqww = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww")
        Dim ce = New ClassContestArenaEngine(New QuietRouter())
        Dim cfg = BandsConfig(cqww, 10, 22)
        Try
            ce.StartSession(cfg)
            Dim stationSet = ce.StationSet

            Dim others = Await WaitForOtherBandsAsync(stationSet, {40, 80})
            ' Only the differences from these values count, so outcomes from before the ticks are
            ' left out.
            Dim firstLegBefore = ce.FirstLegOutcomes, bandOpBefore = ce.BandOperatorOutcomes
            ' The third stat is read again after the ticks, so the difference counts only the QRTs
            ' during these 120 minutes.
            Dim first = stationSet.Stats.Item3
            ' a minute tick for each minute, 120 minutes, directly after the start; every ten
            ' minutes the members on the air and the set size are noted.
            Dim onAirCounts As New List(Of Integer), setCount As New List(Of Integer)
            Dim maxTickMs As Double = 0.0
            For m = 1 To 120
                ' The ticks run back to back with no real delay, each one standing for a simulated
                ' minute.
                ce.StationSetTickOnce(cfg)
                ' The slowest of the 120 ticks is only reported, not asserted.
                maxTickMs = Math.Max(maxTickMs, ce.LastSetTickMs)
                If m Mod 10 = 0 Then
                    Dim inset = stationSet.Snapshot()
                    onAirCounts.Add(inset.Where(Function(x) x.State <> ArenaMemberState.Qrt).Count())
                    setCount.Add(inset.Count)
                End If
            Next
            ' the operator split over the two hours: single operators, then band operators of multi-ops
            Dim firstLegNow = ce.FirstLegOutcomes
            Dim toBand As Integer = firstLegNow.Item1 - firstLegBefore.Item1
            Dim toSP As Integer = firstLegNow.Item2 - firstLegBefore.Item2
            Dim toCQ As Integer = firstLegNow.Item3 - firstLegBefore.Item3
            Dim toQRT As Integer = firstLegNow.Item4 - firstLegBefore.Item4
            Dim total As Integer = toBand + toSP + toCQ + toQRT
            ' Max(1, total) keeps the shares defined when nobody left.
            Dim shareOf As New Func(Of Integer, Double)(Function(n) n / Math.Max(1, total))
            ' The expected shares passed below are 0.4, 0.25, 0.25 and 0.1, which sum to 1.
            Dim bounds As New Func(Of Integer, Double, Boolean)(
                Function(n, hi) ClassContestGenerator.IsWithinBoundedDistribution(
                    n, total, ClassContestGenerator.StayOnBandFloor, hi))
            Dim bandOpNow = ce.BandOperatorOutcomes
            Dim opLeft As Integer = bandOpNow.Item1 - bandOpBefore.Item1 + (bandOpNow.Item2 - bandOpBefore.Item2) +
                (bandOpNow.Item3 - bandOpBefore.Item3) + (bandOpNow.Item4 - bandOpBefore.Item4)
            ' The fourth band-operator counter must not move: no band operator of a multi-op may
            ' leave its band.
            check.Invoke($"Q2 over two hours ({others} at the start): {total} single operators left " &
                $"their frequency — S&P on the band {shareOf(toBand):P0}, S&P elsewhere " &
                $"{shareOf(toSP):P0}, CQ elsewhere {shareOf(toCQ):P0}, QRT {shareOf(toQRT):P0}; " &
                $"{opLeft} " &
                $"band operators of multi-ops left theirs, none of them their band",
                total >= 100 AndAlso total + opLeft >= 150 AndAlso
                bounds(toBand, 0.4) AndAlso bounds(toSP, 0.25) AndAlso
                bounds(toCQ, 0.25) AndAlso bounds(toQRT, 0.1) AndAlso
                bandOpNow.Item4 = bandOpBefore.Item4)

            ' The turnover. The minutes run for two hours — turnover on a watch makes
            ' the key leave, others' change. Empirical contest-typical rate: ~15% an hour (of
            ' the average set membership). Bounded: not collapsing, not exploding.
            Dim turn2 = stationSet.Stats.Item3 - first
            ' QRTs per hour as a share of the average on-air count, e.g. 60 over two hours with
            ' 200 on the air gives 60 / 2 / 200 = 15 %.
            Dim hourly = turn2 / 2.0 / Math.Max(1.0, onAirCounts.Average())
            check.Invoke($"Q3 turnover: {turn2} members went QRT in two hours of {onAirCounts.Average():0} " &
                $"on the air — {hourly:P0} an hour (about 15 %)", hourly > 0.07 AndAlso hourly < 0.3)
            ' The growth from the minute-70 sample (index 6 of 12) to the last may not exceed the
            ' larger of 60 and the growth from the first sample to minute 70; e.g. 500, 700, 780
            ' passes since 80 ≤ 200.
            check.Invoke($"the set stays bounded: {String.Join(" → ", setCount)} members every ten minutes",
                setCount.Last() < 3000 AndAlso Not (setCount.Last() - setCount(setCount.Count \ 2) >
                                        Math.Max(60, setCount(setCount.Count \ 2) - setCount.First())))
            ' a minute tick at a multi-ops-sized set: pack the set up to 2000 members across
            ' the bands, a quarter of them running
            Dim packing As Func(Of QsoPersona) = Function() ce.TryNextPersona()
            Dim bandsOrder = {160, 80, 40, 20, 15, 10}
            Dim joinTries As Integer = 0
            ' The 20000 cap ends the loop if joins stop growing the set; the check after the ticks
            ' still demands 2000 members.
            Do While stationSet.Count < 2000 AndAlso joinTries < 20000
                ' Running on every fourth pass while the band index cycles through six, so running
                ' members land only on 160, 40 and 15 m (joinTries Mod 6 is 0, 4 or 2 when joinTries Mod 4 is
                ' 0); the other bands get only searchers.
                Dim place = If(joinTries Mod 4 = 0, New ArenaMemberPlace(ArenaMemberState.Running, bandsOrder(joinTries Mod bandsOrder.Length), 0L),
                               New ArenaMemberPlace(ArenaMemberState.Searching, bandsOrder(joinTries Mod bandsOrder.Length), 0L))
                stationSet.Join(packing.Invoke(), place, Nothing, Nothing, 30.0, False)
                joinTries += 1
            Loop
            Dim tms As New List(Of Double)
            For j = 1 To 3
                ce.StationSetTickOnce(cfg)
                tms.Add(ce.LastSetTickMs)
            Next
            check.Invoke($"the minute tick on a {stationSet.Count}-member set: {tms.Average():0} ms " &
                         $"(max {tms.Max():0} ms; the two hours' ticks at most {maxTickMs:0} ms)",
                         stationSet.Count >= 2000 AndAlso tms.Max() < 250)
        Finally
            ce.StopSession()
        End Try
    End Function

End Module
End Namespace
