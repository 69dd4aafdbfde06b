' Runs an IARU contest arena session and checks that about a quarter of its stations carry IARU HQ
' text: at the start, after two simulated hours, on each band and among freshly drawn callers. It
' also checks which HQ calls appear on several bands, and that band operators stay on their home
' band. Finally it samples where a station goes after leaving its run frequency. Each check
' reports a description and a pass flag through the caller's callback. The session is stopped in
' the Finally block, even when the wait or a check throws.
Namespace CW1
    Partial Module TestDxArenaStationSet

        ''' <summary>IARU HQ share of each band's running population, HQ stations on several bands at once,
        ''' and where a band operator goes when it leaves its frequency.</summary>
        Friend Async Function TestIaruHqPerBandAsync(check As Action(Of String, Boolean)) As Task
            ' Single throws unless exactly one built-in definition has this Id.
            Dim iaru As ClassContestDefinition = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "iaru")
            Dim host As New ClassContestArenaEngine(New QuietRouter())
            Dim cfg = BandsConfig(iaru, 20, 14)
            Try
                ' The session must be started before StationSet is read, and the same cfg is
                ' passed to every manual tick below.
                host.StartSession(cfg)
                Dim set_ = host.StationSet

                ' Wait (off the UI thread) until the 40 m and 15 m bands carry callers.
                Dim hqs As String = Await WaitForOtherBandsAsync(set_, New Integer() {40, 15})

                ' HQ stations among a group of members, and the group's size.
                Dim population As Func(Of IEnumerable(Of ArenaStationMember), (Runners As Integer, Total As Integer)) =
                    Function(group As IEnumerable(Of ArenaStationMember))
                        ' Materialising once lets both counts come from the same enumeration. For
                        ' example, 12 members with 3 HQ gives (3, 12).
                        Dim members = group.ToList()
                        Return (members.Where(Function(m) m.Persona.IaruHqText.Length > 0).Count(), members.Count)
                    End Function
                Dim shareOf As Func(Of (Runners As Integer, Total As Integer), String) =
                    Function(x) $"{x.Runners} of {x.Total} ({x.Runners / Math.Max(1, x.Total):P1})"
                ' The expected share: roughly a quarter.
                Dim withinQuarter As Func(Of (Runners As Integer, Total As Integer), Double, Double, Boolean) =
                    Function(x, lo, hi) x.Total > 0 AndAlso x.Runners / x.Total > lo AndAlso x.Runners / x.Total < hi

                ' Measured right after the wait, before any of the manual ticks.
                Dim atStart = population(set_.Snapshot().Where(Function(m) m.State = ArenaMemberState.Running))
                ' The factory reads the active session config on every call, not just once.
                Dim personaFactory As Func(Of QsoPersona) = Function() host.ActiveSessionConfig.BandSetFor(20).StationPersona()
                ' Run on for two hours; the callers drawn in the last 40 minutes are counted.
                Dim draws = 0, wiped = 0
                ' Each simulated minute is one tick and 30 draws. Only minutes 81 to 120 are
                ' counted, so draws ends at 40 × 30 = 1200.
                For minute As Integer = 1 To 120
                    host.StationSetTickOnce(cfg)
                    For member = 1 To 30
                        ' Calls the non-public DrawCallerPersona by name, with the Caller role and
                        ' the 20 m persona factory.
                        Dim picked = CType(InvokePrivate(host, "DrawCallerPersona", ArenaSetRole.Caller, personaFactory, Nothing, 40, 30.0), QsoPersona)
                        If minute > 80 Then
                            draws += 1
                            If picked.IaruHqText.Length > 0 Then wiped += 1
                        End If
                        ' Give the drawn station back to the set, as the live arena does.
                        If picked.SetMember IsNot Nothing Then set_.Release(picked.SetMember.CurrentLease)
                    Next
                Next

                ' allMembers still includes QRT members, which the band-operator checks below use.
                ' hqMember drops them.
                Dim allMembers = set_.Snapshot()
                Dim hqMember = allMembers.Where(Function(m) m.State <> ArenaMemberState.Qrt).ToList()
                Dim runnersNow = population(hqMember.Where(Function(m) m.State = ArenaMemberState.Running))
                Dim at20m = population(hqMember.Where(Function(m) m.BandMeters = 20))
                Dim twentyNowRunners = population(hqMember.Where(Function(m) m.BandMeters = 20 AndAlso m.State = ArenaMemberState.Running))
                ' Packs the counted draws into the same tuple shape, so shareOf and withinQuarter
                ' apply to them.
                Dim lastCallers As (Runners As Integer, Total As Integer) = (wiped, draws)

                Dim hqCallers As List(Of (Band As Integer, Pop As (Runners As Integer, Total As Integer))) = Nothing, removedFaster = False
                ' Takes up to six snapshots 20 ms apart and stops at the first in which every band
                ' passes. The last snapshot is reported either way.
                For attempt = 1 To 6
                    Dim members = set_.Snapshot()
                    hqCallers = members.Where(Function(m) m.State = ArenaMemberState.Running).GroupBy(Function(m) m.BandMeters).OrderByDescending(Function(g) g.Key).Select(Function(g) (Band:=g.Key, Pop:=population(g))).ToList()
                    ' The tolerance is floor(T/4) − 2 to T/4 + 2. For example, with T = 30 the
                    ' bound is 5 to 9.5, so 5 to 9 runners pass.
                    removedFaster = hqCallers.All(Function(x) x.Pop.Runners <= 0.25 * x.Pop.Total + 2 AndAlso x.Pop.Runners >= Math.Floor(x.Pop.Total * 0.25) - 2)
                    If removedFaster Then Exit For
                    Threading.Thread.Sleep(20)
                Next
                check($"each band's map 1 in 4 HQ: {String.Join(", ", hqCallers.Select(Function(x) $"{x.Band} m {x.Pop.Runners}/{x.Pop.Total}"))}; the set's counts match ({removedFaster})",
                      hqCallers.Count >= 3 AndAlso removedFaster AndAlso hqCallers.All(Function(x) x.Pop.Runners <= 0.25 * x.Pop.Total + 2 AndAlso x.Pop.Runners >= Math.Floor(x.Pop.Total * 0.25) - 2))
                check($"IARU HQ share at the start ({hqs}): runners {shareOf(atStart)} — 1 in 4 from the first minute",
                      withinQuarter(atStart, 0.2, 0.27))
                check($"IARU HQ share after two hours ({set_.Count} members): runners {shareOf(runnersNow)} (20 m's {shareOf(twentyNowRunners)}) — 1 in 4; on 20 m {shareOf(at20m)}, the last 40 minutes' callers {shareOf(lastCallers)}",
                      withinQuarter(runnersNow, 0.2, 0.28) AndAlso withinQuarter(at20m, 0.16, 0.3) AndAlso withinQuarter(lastCallers, 0.13, 0.27))

                ' HQ stations on two bands or more at once; a single-operator HQ call only once.
                Dim hqBands = hqMember.Where(Function(m) m.Persona.IaruHqText.Length > 0).GroupBy(Function(m) m.Callsign).Where(Function(g) g.Select(Function(m) m.BandMeters).Distinct().Count() >= 2).Select(Function(g) g.Key).ToList()
                ' Single-operator HQ callsigns that appear more than once among non-QRT members.
                ' The check needs zero.
                Dim oddBandStays = hqMember.Where(Function(m) m.Persona.IaruHqText.Length > 0 AndAlso Not ClassIaruHqService.IsMultiOperator(m.Persona.IaruHqText)).GroupBy(Function(m) m.Callsign).Where(Function(g) g.Count() > 1).Count()
                ' A band operator stays on its home band.
                Dim awaySince = allMembers.Where(Function(m) m.HomeBandMeters > 0 AndAlso m.BandMeters <> m.HomeBandMeters).Count()
                check($"multi/multi: {hqBands.Count} HQ stations on the air on two bands or more at once ({String.Join(", ", hqBands.Take(6))}); no official twice ({oddBandStays}); no band operator off its band ({awaySince})", hqBands.Count >= 5 AndAlso oddBandStays = 0 AndAlso awaySince = 0)

                Dim hqWeight = New Func(Of Integer, Double)(AddressOf HqStampWeight)
                ' First throws if no member has a home band other than 20.
                Dim twentyRowHq = allMembers.Where(Function(m) m.HomeBandMeters > 0 AndAlso m.HomeBandMeters <> 20).OrderByDescending(Function(m) hqWeight(m.HomeBandMeters)).First()
                Dim nonHqStation = allMembers.First(Function(m) m.HomeBandMeters = 0 AndAlso m.Persona.IaruHqText.Length = 0)

                ' The result chooses between the two expected splits in the check below.
                Dim hqAtRunnerFull = host.HqRunnersFull(twentyRowHq.HomeBandMeters, twentyRowHq.State = ArenaMemberState.Running AndAlso twentyRowHq.BandMeters = twentyRowHq.HomeBandMeters)
                Dim twentyRowStart = Function() host.NextPlaceAfterRun(twentyRowHq, twentyRowHq.HomeBandMeters)
                ' 2000 independent samples of the same member's next placement, kept so the S&P,
                ' CQ and QRT counts can be compared with the expected split.
                Dim allStarts = Enumerable.Range(0, 2000).Select(Function(q) twentyRowStart()).ToList()
                Dim nSp = allStarts.Where(Function(x) x.State = ArenaMemberState.Searching).Count()
                Dim nCq = allStarts.Where(Function(x) x.State = ArenaMemberState.Running).Count()
                Dim oddBandWont = Enumerable.Range(0, 2000).Count(Function(q) host.NextPlaceAfterRun(nonHqStation, nonHqStation.BandMeters).BandMeters <> nonHqStation.BandMeters)
                ' Full: 90 % S&P (1700–1900), no CQ. Otherwise: 65/25 (S&P 1200–1400, CQ 400–600).
                ' The rest is QRT, and no sample may be Late. The ordinary station must change
                ' band 800–1200 times, about half.
                check($"a band operator leaving its frequency stays on its band ({twentyRowHq.Key}, its map {If(hqAtRunnerFull, "full", "under its quarter")}: of 2000 {nSp} S&P there, {nCq} CQ at another spot there, {2000 - nSp - nCq} QRT — {If(hqAtRunnerFull, "90/0/10", "65/25/10")} %); an ordinary runner goes to another band {oddBandWont} times of 2000",
                      allStarts.All(Function(x) x.State <> ArenaMemberState.Late) AndAlso If(hqAtRunnerFull, nCq = 0 AndAlso nSp > 1700 AndAlso nSp < 1900, nSp > 1200 AndAlso nSp < 1400 AndAlso nCq > 400 AndAlso nCq < 600) AndAlso oddBandWont > 800 AndAlso oddBandWont < 1200)
            Finally
                ' Runs even when a check or the wait throws, so no session is left running.
                host.StopSession()
            End Try
        End Function

    End Module
End Namespace
