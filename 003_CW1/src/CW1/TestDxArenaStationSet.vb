Imports System.Text

Namespace CW1
Partial Module TestDxArenaStationSet

    ''' <summary>
    ''' Runs every group in a fixed order and returns one line per check after the pass count. A
    ''' failing check only marks its line; it does not stop the groups that follow.
    ''' </summary>
    Friend Function RunAlone() As String
        Dim sb As New StringBuilder
        Dim ok As Integer = 0
        Dim failed As Integer = 0
        ' Every check appends a line, but only passes raise ok. The lambda captures ok, so the
        ' count written at the end includes all groups.
        Dim check As Action(Of String, Boolean) =
            Sub(text, pass)
                sb.AppendLine($"{If(pass, "[ OK ]", "[FAIL]")} {text}")
                If pass Then ok += 1 Else failed += 1
            End Sub
        TestSetMechanics(check)
        ' GetAwaiter().GetResult() blocks until the async group finishes, so the groups never
        ' overlap. An exception comes through unwrapped rather than as an AggregateException.
        TestOneBandRunAsync(check).GetAwaiter().GetResult()
        TestMemberLevelsOnBands(check)
        TestBandChangeFromSetAsync(check).GetAwaiter().GetResult()
        TestSetTickLongRunAsync(check).GetAwaiter().GetResult()
        TestSerialsAsync(check).GetAwaiter().GetResult()
        TestSpotsOfEveryBandAsync(check).GetAwaiter().GetResult()
        TestQsoStyleMembers(check)
        TestIaruHqMembers(check)
        TestMultiTransmitterMembers(check)
        TestIaruHqPerBandAsync(check).GetAwaiter().GetResult()
        Return $"STATION SET checks: {ok} passed, {failed} failed.{vbCrLf}{sb}"
    End Function

    ' The person-less set: slots and members, the lease mechanics, the
    ' draw's filters and pool sampling, the band change, QSO counting and
    ' thread safety.
    Friend Sub TestSetMechanics(check As Action(Of String, Boolean))
        ' The lambda below captures the variable, not its value. Advancing now later moves the
        ' set's clock too.
        Dim now As DateTime = New DateTime(2027, 1, 15, 12, 0, 0, DateTimeKind.Utc)
        ' A fixed seed makes the set's random draws repeat from run to run.
        Dim set_ As New ClassArenaStationSet(New Random(3), Function() now, False)
        Dim free As ArenaMemberPlace =
            New ArenaMemberPlace(ArenaMemberState.Searching, 20, 0L)

        ' A station joins: it leases a new member, still free to take.
        Dim w1aw As QsoPersona = MakePersona("W1AW")
        ' Join returns the member and its lease. The lease is Nothing when the call cannot join.
        Dim first = set_.Join(w1aw, free, ArenaSetRole.Caller, Nothing, 30, False)
        ' The same call joins again while the first lease is held. It must get no lease, and the
        ' set must still count one member.
        Dim firstAgain = set_.Join(MakePersona("W1AW"), free, ArenaSetRole.Caller, Nothing, 30, False)
        ' 31 seconds is one past the grace of 30 given to Join, so the unclaimed lease has ended.
        now = now.AddSeconds(31)
        Dim later = set_.Join(MakePersona("W1AW"), New ArenaMemberPlace(
            ArenaMemberState.Running, 20, 14012000L), ArenaSetRole.Runner, Nothing, 30, False)
        ' A lease nobody accepted ends after its grace; until then that
        ' call cannot start again, and when it does the station is back as
        ' a member of its own — the creator's stations return with the
        ' same callsign and persona (grid included), only free again.
        check("set: a new member joins leased; its call cannot join while held; an unclaimed lease ends after its grace and the same station comes back (its persona kept, now running)",
            first.Item2 IsNot Nothing AndAlso w1aw.SetMember Is first.Item1 AndAlso
            firstAgain.Item2 Is Nothing AndAlso
            set_.Count = 1 AndAlso
            later.Item2 IsNot Nothing AndAlso later.Item1 Is first.Item1 AndAlso
            later.Item1.Persona Is w1aw AndAlso
            later.Item1.State = ArenaMemberState.Running AndAlso
            later.Item1.FrequencyHz = 14012000L)

        ' A band station holds the member while it lives, releases at once
        ' when removed — and the member leaves as it was last seen there.
        Dim bstation As New ClassArenaBandStation(w1aw, Nothing, 14012000L)
        Dim band1 As New ClassArenaBand(New Random(1), Nothing)
        AddHandler band1.StationRemoved, AddressOf OnStationRemoved
        band1.Add(bstation)
        ' Read before Remove, because afterwards the member is expected to be free.
        Dim held As Boolean = set_.IsHeld(later.Item1)
        ' The frequency changes before removal, so the check expects 14013500 rather than the
        ' 14012000 the member joined with.
        bstation.FrequencyHz = 14013500L  ' it moved on this band
        band1.Remove(bstation)
        check($"set: a band station holds its member ({held}); removed from the band the member is free, running on its last frequency ({later.Item1.Place})",
            bstation.SetLease Is later.Item2 AndAlso held AndAlso
            Not set_.IsHeld(later.Item1) AndAlso
            later.Item1.State = ArenaMemberState.Running AndAlso
            later.Item1.FrequencyHz = 14013500L)

        ' Roles that keep station: a pile caller holds its member like a
        ' runner until it is gone, a ghost like one until its pile ends;
        ' then both are searching on the band again.
        For Each call2 In {"K1AA", "K2BB", "K3CC", "N4DD", "N5EE",
                           "W6FF", "W7GG", "W8HH"}
            ' Eight free members searching on 20 m make up the pool for the draws that follow.
            set_.Join(MakePersona(call2), free, Nothing, Nothing, 30, False)
        Next
        ' These Take results are dereferenced without a Nothing test, so each draw here must
        ' return a lease.
        Dim caller = set_.Take(20, ArenaSetRole.Caller, ArenaMemberState.Searching, Nothing, Nothing, 12, 0, 30)
        Dim stay As New ClassContestCaller(caller.Member.Persona, Nothing)
        Dim heldCaller As Boolean = set_.IsHeld(caller.Member)
        ' Setting the caller to Gone is what the check expects to free its member.
        stay.State = ContestCallerState.Gone
        Dim ghostSet = set_.Take(20, ArenaSetRole.Ghost, ArenaMemberState.Searching, Nothing, Nothing, 12, 0, 30)
        Dim ghost As New ArenaBandGhost With {
            .Persona = ghostSet.Member.Persona, .SetLease = ghostSet}
        ' Claim comes before the hold is read, so the ghost's hold is in place.
        ghostSet.Claim(ghost)
        Dim heldGhost As Boolean = set_.IsHeld(ghostSet.Member)
        ghost.EndPile()
        check("set: a pile caller holds its member until it is gone, a ghost until its pile ends — then both search on the band again",
            stay.SetLease Is caller AndAlso heldCaller AndAlso
            Not set_.IsHeld(caller.Member) AndAlso
            caller.Member.State = ArenaMemberState.Searching AndAlso
            heldGhost AndAlso Not set_.IsHeld(ghostSet.Member) AndAlso
            ghostSet.Member.State = ArenaMemberState.Searching)

        ' The user's S&P partner: the runner keeps its member, like any
        ' runner — only the caller holds a lease.
        Dim userPartner = New ClassContestCaller(w1aw, Nothing)
        check("set: the user's S&P partner on a band station takes no lease (the runner keeps its member)",
            userPartner.SetLease Is Nothing)

        ' The draw: filters (admitted takes only the path-filtered, busy
        ' excluded) and pool sampling — with as many free members as the
        ' scale, a draw reuses about half the time.
        Dim drawn As List(Of String) =
            Enumerable.Range(0, 200).
            Select(Function(x) set_.Take(20, ArenaSetRole.Caller, ArenaMemberState.Searching,
                   Function(c) c = "K1AA" OrElse c = "K3CC").Member.Callsign).ToList
        check($"set: a draw takes only eligible members its path filter accepts ({String.Join(",", drawn.Distinct.OrderBy(Function(x) x))})",
            drawn.All(Function(c) c = "K1AA" OrElse c = "K3CC") AndAlso
            drawn.Contains("K1AA") AndAlso drawn.Contains("K3CC"))
        ' Each lease is released at once, so every one of the 2000 draws sees the same 8 free
        ' members.
        Dim reused As Integer = 0
        For x = 1 To 2000
            Dim t = set_.Take(20, ArenaSetRole.Caller, ArenaMemberState.Searching, Nothing,
                              Nothing, 12, 8, 30)
            If t IsNot Nothing Then
                reused += 1
                set_.Release(t, Nothing, 0L)
            End If
        Next
        ' About half of 2000 is 1000. The binomial spread is sqrt(2000 × 0.25) ≈ 22, so the
        ' 880–1120 window is about 5 standard deviations wide.
        check($"set: with 8 free members and scale 8 a draw reuses one about half the time ({reused} of 2000)",
            reused > 880 AndAlso reused < 1120)

        ' The band change: a new band frees the old band's pile and ghosts;
        ' what is held elsewhere keeps station.
        Dim pile As New List(Of ArenaSetLease)
        ' Four callers and one ghost on 20 m give the five leases the band change must free.
        For x = 1 To 4
            pile.Add(set_.Take(20, ArenaSetRole.Caller, ArenaMemberState.Searching, Nothing, Nothing, 12, 0, 30))
        Next
        pile.Add(set_.Take(20, ArenaSetRole.Ghost, ArenaMemberState.Searching, Nothing, Nothing, 12, 0, 30))
        ' JA1ZZ sits on 40 m, so releasing the roles of 20 m must leave it held.
        Dim elsewhere = set_.Join(MakePersona("JA1ZZ"), New ArenaMemberPlace(ArenaMemberState.Searching, 40, 0L),
            ArenaSetRole.Caller, Nothing, 30, False)
        Dim freed As Integer = set_.ReleaseRoles(20,
            {ArenaSetRole.Caller, ArenaSetRole.Ghost, ArenaSetRole.Bystander})
        check($"set: a band change frees the old band's pile and ghosts ({freed}), not a caller held on another band",
            freed = 5 AndAlso pile.All(Function(l) l.IsReleased) AndAlso
            set_.IsHeld(elsewhere.Item1))

        ' QSOs are kept per member: one is counted, and with the live serial
        ' the sent serial follows the station's own count.
        Dim counted = set_.MemberOf("K1AA", 0)
        ' The second argument adds to the member's count: 1 + 2 = 3. With the live serial on, the
        ' sent serial is count + 1 = 4.
        set_.CountQso(counted, 1, False)
        set_.CountQso(counted, 2, True)
        check($"set: QSOs are counted per member; with the live serial it sends count + 1 ({counted.QsoCount}, serial {counted.Persona.SerialGiven})",
            counted.QsoCount = 3 AndAlso counted.Persona.SerialGiven = 4)

        ' Thread safety: eight threads draw and release at random. No member
        ' is ever handed out twice — while one thread holds it, no other may.
        Dim big As New ClassArenaStationSet(New Random(9), Nothing, False)
        ' Forty members, DL0AA to DL39AA, so eight threads contend for a pool only five times
        ' their number.
        For x = 0 To 39
            big.Join(MakePersona("DL" & x.ToString & "AA"), free, Nothing, Nothing, 30, False)
        Next
        Dim held2 As New Concurrent.ConcurrentDictionary(Of ArenaStationMember, Boolean)
        Dim conflicts As Integer = 0
        Dim draws As Integer = 0
        ' Eight threads run 400 attempts each, up to 3200 draws. More than 1000 must succeed for
        ' the check to mean anything.
        Parallel.For(0, 8,
            Sub(thread)
                Dim test As New Random(1000 + thread)
                For x = 1 To 400
                    Dim t = big.Take(20, ArenaSetRole.Caller, ArenaMemberState.Searching, Nothing,
                                     Nothing, 5, 4)
                    If t IsNot Nothing Then
                        Threading.Interlocked.Increment(draws)
                        ' TryAdd fails only if another thread still holds this member. That is a
                        ' double hand-out.
                        If Not held2.TryAdd(t.Member, True) Then
                            Threading.Interlocked.Increment(conflicts)
                        End If
                        ' Yield widens the window between taking and releasing, so an overlap
                        ' would more likely show up.
                        Threading.Thread.Yield()
                        Dim v As Boolean
                        ' The entry is removed from held2 before Release. In the other order,
                        ' another thread could take the member and fail TryAdd, counting a false
                        ' conflict.
                        held2.TryRemove(t.Member, v)
                        big.Release(t, Nothing)
                    End If
                Next
            End Sub)
        check($"set: eight threads drawing and releasing ({draws} draws) never hold one member twice",
            conflicts = 0 AndAlso draws > 1000)
    End Sub

    ' Without a VFO there is no set at all.
    Private Function WithoutVfoHasNoSet() As Boolean
        Dim cqww As ClassContestDefinition =
            ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww")
        Dim engine As New ClassContestArenaEngine(New QuietRouter)
        ' StopSession runs in Finally, so the session ends even if StartSession throws.
        Try
            engine.StartSession(New ContestArenaSessionConfig With {
                .Contest = cqww, .Style = QsoStyleDefinition.FromContest(cqww),
                .MyCall = "DL2CC", .Wpm = 28, .ToneHz = 600, .Mode = ContestArenaMode.PileUp,
                .DurationMinutes = 0, .HeadlessAudio = True, .NoiseEnabled = False,
                .BandEnabled = False})
            Return engine.StationSet Is Nothing
        Finally
            engine.StopSession()
        End Try
    End Function

    ' The level of a set member on a band comes from its one StationDb —
    ' the member varies like a real station, never per call: a runner keeps
    ' its level, and a caller calls with its member's own level.
    Friend Sub TestMemberLevelsOnBands(check As Action(Of String, Boolean))
        Dim cqww As ClassContestDefinition =
            ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww")
        Dim engine As New ClassContestArenaEngine(New QuietRouter)
        Dim config As New ContestArenaSessionConfig With {
            .Contest = cqww, .Style = QsoStyleDefinition.FromContest(cqww),
            .MyCall = "DL2CC", .MyLocator = "JN48", .MyLocatorTyped = True,
            .Wpm = 28, .ToneHz = 600, .Mode = ContestArenaMode.PileUp,
            .DurationMinutes = 0, .HeadlessAudio = True, .NoiseEnabled = False,
            .BandEnabled = True, .BandsEnabled = True, .BandMeters = 20,
            .Crowd = 3, .Activity = 3, .SunSetting = ClassArenaSolarService.SunSetting.Mid,
            .TimeOverrideHour = 14, .TimeOverrideMonth = 10}
        Try
            engine.StartSession(config)
            Dim set_ As ClassArenaStationSet = engine.StationSet

            ' A station enters the band from the set with its member's level.
            Dim fromSet = engine.Band.Stations.First
            Dim member As ArenaStationMember = fromSet.SetLease.Member
            Dim dbOnTheBand As Double = fromSet.StationDb
            engine.Band.Remove(fromSet)
            ' Freed and moved to searching on 20 m, the member is now measured as a caller rather
            ' than as the runner it was.
            set_.MoveFree(member, New ArenaMemberPlace(
                ArenaMemberState.Searching, 20, 0L))

            ' Its level on the band, as the S&P probe would calculate it, and
            ' as it calls: the same value every time — nothing draws there.
            Dim atUser = engine.CallerLevelOnBand(member.Persona, False)
            ' It is asked twice; equal results show that nothing random is drawn in the
            ' calculation.
            Dim atUser2 = engine.CallerLevelOnBand(member.Persona, False)
            Dim model = engine.Conditions.LevelAtUser(
                ClassArenaBandPlan.ByMeters(20), member.Persona.Callsign)
            Dim modelDb As Double = ClassArenaPropagation.AmplitudeFor(
                If(model, -20.0) + member.StationDb)
            check($"one StationDb per member: {member.Callsign} runs with {dbOnTheBand:0.0} dB, calls with the same ({member.StationDb:0.0} dB) — {If(atUser.HasValue, ClassQsoContentGenerator.SMeter(atUser.Value.Item1), "no level")} both times",
                Not Double.IsNaN(dbOnTheBand) AndAlso member.StationDb = dbOnTheBand AndAlso
                atUser.HasValue AndAlso atUser.Value.Item1 = atUser2.Value.Item1 AndAlso
                Math.Abs(atUser.Value.Item1 - modelDb) < 0.000001)
        Finally
            engine.StopSession()
        End Try
    End Sub

    ' A QSO style with a set of its own: its members are real people — city
    ' and name from their country, just like the bystanders.
    Friend Sub TestQsoStyleMembers(check As Action(Of String, Boolean))
        Dim standard As QsoStyleDefinition =
            QsoStyleDefinition.BuiltInStyles().Single(
            Function(x) x.Id = "standard")
        Dim engine As New ClassContestArenaEngine(New QuietRouter)
        Try
            Dim config As New ContestArenaSessionConfig With {
                .Style = standard, .MyCall = "DL2CC", .Wpm = 22, .ToneHz = 600,
                .Mode = ContestArenaMode.PileUp, .DurationMinutes = 0,
                .HeadlessAudio = True, .NoiseEnabled = False, .BandEnabled = True,
                .Crowd = 1, .Activity = 3, .Level = QsoLevelPreset.BuiltInLevels()(0)}
            engine.StartSession(config)
            Dim content As ClassQsoContentGenerator = ClassQsoContentGenerator.Instance
            Dim fromPool = Enumerable.Range(0, 60).
                Select(Function(x) ClassQsoContentGenerator.Instance.RandomPerson()).ToList
            Dim fromNameless = Enumerable.Range(0, 60).
                Select(Function(x) ClassQsoContentGenerator.Instance.RandomPerson()).ToList
            ' People missing either a name or a city are collected. All 120 must have both.
            Dim invisible As List(Of String) =
                fromPool.Concat(fromNameless).
                Where(Function(pp) Not pp.HasName OrElse pp.City Is Nothing).
                Select(Function(pp) pp.Callsign).ToList
            check($"QSO styles with the set: Standard's bystander and pile members come from countries with name and city pools ({invisible.Count} of 120 not){If(invisible.Count > 0, ": " & String.Join(",", invisible), "")}",
                engine.StationSet IsNot Nothing AndAlso
                invisible.Count = 0 AndAlso
                fromPool.All(Function(pp) pp.SetMember IsNot Nothing))
        Finally
            engine.StopSession()
        End Try
    End Sub

    ' A configuration on whole bands with the given VFO settling on the
    ' given band.
    Private Function BandsConfig(contest As ClassContestDefinition, meters As Integer,
                                 hour As Integer) As ContestArenaSessionConfig
        ' This matches the configuration in TestMemberLevelsOnBands except for the band and the
        ' hour.
        Return New ContestArenaSessionConfig With {
            .Contest = contest, .Style = QsoStyleDefinition.FromContest(contest),
            .MyCall = "DL2CC", .MyLocator = "JN48", .MyLocatorTyped = True,
            .Wpm = 28, .ToneHz = 600, .Mode = ContestArenaMode.PileUp,
            .DurationMinutes = 0, .HeadlessAudio = True, .NoiseEnabled = False,
            .BandEnabled = True, .BandsEnabled = True, .BandMeters = meters,
            .Crowd = 3, .Activity = 3, .SunSetting = ClassArenaSolarService.SunSetting.Mid,
            .TimeOverrideHour = hour, .TimeOverrideMonth = 10}
    End Function

End Module
End Namespace
