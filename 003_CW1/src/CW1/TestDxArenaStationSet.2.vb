' Tests how the DX station set splits multi-band entrants into members and counts them. IARU
' headquarters stations of multi-operator societies and multi-transmitter entrants become one
' member per band, keyed "CALL@band". Officials and single stations stay one member under their
' plain call. Each test builds its own ClassArenaStationSet with a seeded Random and a frozen
' clock, joins and moves members, and reports each outcome to the caller's check delegate as a
' message and a pass flag. The helpers below build personas, reach private members by reflection,
' stub audio playback and wait for bands to settle.
Namespace CW1
Partial Module TestDxArenaStationSet

    ''' <summary>The IARU headquarters layer of the DX station set: HQ stations one member per band of a
    ''' society (each its own persona), the on-air/running/searching counts per band, and the per-band HQ
    ''' rotation.</summary>
    Friend Sub TestIaruHqMembers(check As Action(Of String, Boolean))
        ' --- multi-band station: one member per band, each its own persona of the one society ---
        Dim now0 As Date = New Date(2027, 7, 10, 12, 0, 0, DateTimeKind.Utc)
        ' The fixed seed and a clock that always returns now0 make draws and timestamps the same
        ' on every run, so the expected keys and counts below hold.
        Dim s As New ClassArenaStationSet(New Random(5), Function() now0, False)
        ' Each call builds a fresh persona through P, so every Join gets its own object; the check
        ' relies on this when it expects the 20 m and 40 m members to hold different personas.
        Dim headQ = Function(callText As String, society As String)
                        Dim q0 = P(callText)
                        q0.IaruHqText = society
                        Return q0
                    End Function
        ' Passed with the Caller role as a member predicate; it accepts any member that is not in
        ' QRT state.
        Dim notQrt = Function(m As ArenaStationMember) m.State <> ArenaMemberState.Qrt
        ' Join returns a tuple whose Item1 is the new or existing member, or Nothing when refused;
        ' the check expects this one keyed "DA0HQ@20" and the 40 m one with HomeBandMeters 40.
        Dim hq20 = s.Join(headQ("DA0HQ", "DARC"),
                          New ArenaMemberPlace(ArenaMemberState.Running, 20, 14012000), Nothing, Nothing, 30, False)
        Dim hq40 = s.Join(headQ("DA0HQ", "DARC"),
                          New ArenaMemberPlace(ArenaMemberState.Running, 40, 7012000), Nothing, Nothing, 30, False)
        ' DA0HQ already runs on 20 m, so this caller draw must come back Nothing and leave Count
        ' at 2.
        Dim hq20Again = s.Join(headQ("DA0HQ", "DARC"),
                          New ArenaMemberPlace(ArenaMemberState.Searching, 20, 0), ArenaSetRole.Caller, notQrt, 30, False)
        check($"a society's HQ station is one member per band ({hq20.Item1?.Key}, {hq40.Item1?.Key}), each its own persona; drawn again on 20 m while it runs there: refused",
              hq20.Item1 IsNot Nothing AndAlso hq40.Item1 IsNot Nothing AndAlso
              hq20.Item1 IsNot hq40.Item1 AndAlso
              hq20.Item1.Key = "DA0HQ@20" AndAlso hq40.Item1.HomeBandMeters = 40 AndAlso
              hq20.Item1.Persona IsNot hq40.Item1.Persona AndAlso
              hq20Again.Item1 Is Nothing AndAlso s.Count = 2 AndAlso
              s.MemberOf("DA0HQ", 40) Is hq40.Item1 AndAlso
              s.MemberOf("DA0HQ", 20) Is hq20.Item1)

        ' --- an official is one station: it cannot call on two bands at once as an ordinary caller ---
        Dim official20 = s.Join(headQ("LA9OF", "AC"),
                          New ArenaMemberPlace(ArenaMemberState.Running, 20, 14020000), Nothing, Nothing, 30, False)
        ' "AC" is not a multi-operator society (IsMultiOperator is False), so LA9OF stays one
        ' member with HomeBandMeters 0; while it runs on 20 m, a caller draw on 40 m is refused.
        Dim official40 = s.Join(headQ("LA9OF", "AC"),
                          New ArenaMemberPlace(ArenaMemberState.Searching, 40, 0), ArenaSetRole.Caller, notQrt, 30, False)
        ' An ordinary persona without HQ text keeps the plain key "DL1AA" and later serves as the
        ' member that gets leased.
        Dim ordinary20 = s.Join(P("DL1AA"), New ArenaMemberPlace(ArenaMemberState.Searching, 20, 0), Nothing, Nothing, 30, False)
        ' The check also pins IsMultiOperator for four society texts and for the empty text, which
        ' decides whether an HQ call is split per band.
        check($"an official is one station ({official20.Item1?.Key}): running on 20 m it cannot call on 40 m; ordinary calls keep their plain key ({ordinary20.Item1?.Key})",
              official20.Item1 IsNot Nothing AndAlso official20.Item1.HomeBandMeters = 0 AndAlso
              official40.Item1 Is Nothing AndAlso
              ordinary20.Item1 IsNot Nothing AndAlso ordinary20.Item1.Key = "DL1AA" AndAlso
              Not ClassIaruHqService.IsMultiOperator("AC") AndAlso
              Not ClassIaruHqService.IsMultiOperator("R3") AndAlso
              ClassIaruHqService.IsMultiOperator("DARC") AndAlso
              ClassIaruHqService.IsMultiOperator("IARU") AndAlso
              Not ClassIaruHqService.IsMultiOperator(""))

        ' --- on-air: running or held are on the air, free members are searchers ---
        check("on the air: running or held is True, a free searcher and an unknown call False",
              s.IsOnAir("DA0HQ@20") AndAlso s.IsOnAir("LA9OF") AndAlso
              Not s.IsOnAir("DL1AA") AndAlso Not s.IsOnAir("DA0HQ@15") AndAlso
              Not s.IsOnAir("DA0HQ"))

        ' --- per band: stations, on the air, running, with the HQ stations among them ---
        Dim on20 = s.HqCountsOn(20)
        ' The expected tuples read as (stations, HQ stations, on the air, HQ on the air) for the
        ' band. Before this join, 20 m holds DA0HQ@20, LA9OF and DL1AA, giving (3, 2, 2, 2).
        Dim runnerOn20 = s.Join(P("DL2AA"),
                            New ArenaMemberPlace(ArenaMemberState.Running, 20, 14030000), Nothing, Nothing, 30, False)
        ' Leasing the searching DL1AA as a runner puts it on the air; with the new runner DL2AA
        ' the on-air count goes from 2 to 4, giving (4, 2, 4, 2).
        Dim lease20 = s.TryLease(ordinary20.Item1, ArenaSetRole.Runner, 20, ArenaMemberState.Searching, 30)
        Dim onAir20 = s.HqCountsOn(20)
        ' DA0HQ@20 drops to searching: it still counts as a station but leaves the air, so on the
        ' air falls to 3 and HQ on the air to 1.
        s.MoveFree(hq20.Item1, New ArenaMemberPlace(ArenaMemberState.Searching, 20, 0))
        Dim searchOn20 = s.HqCountsOn(20)
        ' A QRT member no longer counts as a station at all, so 20 m drops to (3, 2, 2, 1), while
        ' 40 m keeps only DA0HQ@40 at (1, 1, 1, 1).
        s.MoveFree(runnerOn20.Item1, New ArenaMemberPlace(ArenaMemberState.Qrt, 20, 0))
        Dim onAir9OK = s.HqCountsOn(20)
        check($"each band counts its stations on the air and its runners with the HQ stations among them: 20 m {on20} → {onAir20} with two ordinary runners → {searchOn20} after DA0HQ@20 stops → {onAir9OK} after DL2AA's QRT; 40 m {s.HqCountsOn(40)}",
              on20.Equals((3, 2, 2, 2)) AndAlso
              runnerOn20.Item1 IsNot Nothing AndAlso lease20 IsNot Nothing AndAlso
              onAir20.Equals((4, 2, 4, 2)) AndAlso searchOn20.Equals((4, 2, 3, 1)) AndAlso
              onAir9OK.Equals((3, 2, 2, 1)) AndAlso
              s.HqCountsOn(40).Equals((1, 1, 1, 1)) AndAlso
              s.HqCountsOn(15).Equals((0, 0, 0, 0)))

        ' --- the per-band HQ rotation: independent per band, holding every society once ---
        Dim societyCount = ClassIaruHqService.SocietyCount
        ' Calling NextStation SocietyCount times with no filter must yield that many distinct
        ' societies, meaning one pass of the rotation draws no society twice; the 998 list checks
        ' that a different first argument runs its own full pass.
        Dim rot20 = Enumerable.Range(0, societyCount).Select(Function(i) ClassIaruHqService.NextStation(999, Nothing)).ToList
        Dim rot40 = Enumerable.Range(0, societyCount).Select(Function(i) ClassIaruHqService.NextStation(998, Nothing)).ToList
        check($"each band's HQ rotation holds every society once ({societyCount}), independent of the other bands",
              (societyCount >= 100) AndAlso
              rot20.All(Function(x) x IsNot Nothing) AndAlso rot20.Select(Function(x) x.Society).Distinct.Count = societyCount AndAlso
              rot40.All(Function(x) x IsNot Nothing) AndAlso rot40.Select(Function(x) x.Society).Distinct.Count = societyCount)

        ' --- a draw passes over HQ stations on the air ---
        Dim freeSociety = rot20(0).Society
        ' The filter returns True for every station but freeSociety, and the draw is expected to
        ' return freeSociety, so a True result marks a station to pass over; a filter that is
        ' always True must give Nothing.
        Dim skipping = ClassIaruHqService.NextStation(997,
                CType(Function(h) h.Society <> freeSociety, Func(Of ClassIaruHqService.HqStation, Boolean)))
        check($"a draw passes over HQ stations on the air ({freeSociety} the only one free: {If(skipping?.Society, "none")}); all on the air: none",
              skipping IsNot Nothing AndAlso skipping.Society = freeSociety AndAlso
              ClassIaruHqService.NextStation(996, Function(h) True) Is Nothing)

    End Sub

    ''' <summary>Multi-transmitter station members: several bands at once, one member per band, each band
    ''' its own operator in the joint ensemble; multi-two is two signals at most.</summary>
    Friend Sub TestMultiTransmitterMembers(check As Action(Of String, Boolean))
        Dim now0 As Date = New Date(2027, 11, 27, 12, 0, 0, DateTimeKind.Utc)
        ' A different fixed seed from the HQ test, with the same frozen-clock pattern.
        Dim s As New ClassArenaStationSet(New Random(9), Function() now0, False)
        ' Transmitters sets how many signals the entrant may have on the air at once; six covers
        ' every band used below, two makes a multi-two.
        Dim headQ = Function(callText As String, n As Integer)
                        Dim q1 = P(callText)
                        q1.Transmitters = n
                        Return q1
                    End Function
        Dim transmitterCount = 6
        ' Frequency is derived from the band, for example 20 gives 20 × 700000 + 12000 = 14012000,
        ' so each band's runner gets its own frequency.
        Dim runningOn = Function(meters As Integer) New ArenaMemberPlace(ArenaMemberState.Running, meters, meters * 700000L + 12000)

        ' --- multi-multi: one member per band, each band its own operator ---
        Dim entry = (New Integer() {160, 80, 40, 20, 15, 10}).Select(
            Function(meters) s.Join(headQ("K9MM", transmitterCount), runningOn(meters), Nothing, Nothing, 30, False).Item1).ToList
        ' With K9MM already running on 20 m, a caller draw there is refused, just as for the HQ
        ' station.
        Dim hq20Again = s.Join(headQ("K9MM", transmitterCount),
                          New ArenaMemberPlace(ArenaMemberState.Searching, 20, 0), ArenaSetRole.Caller,
                          Function(m) m.State <> ArenaMemberState.Qrt, 30, False)
        check($"a multi-multi entrant runs on all six bands at once ({String.Join(", ", entry.Select(Function(m) m?.Key))}), each its own band operator; drawn again on 20 m while it runs there: refused",
             entry.All(Function(m) m IsNot Nothing AndAlso m.HomeBandMeters > 0) AndAlso
             entry.Select(Function(m) m.Key).Distinct.Count = 6 AndAlso
             s.OnAirWithCall("K9MM") = 6 AndAlso hq20Again.Item1 Is Nothing)

        ' --- multi-two: two signals at most ---
        Dim mt20 = s.Join(headQ("W9MT", 2), runningOn(20), Nothing, Nothing, 30, False).Item1
        Dim mt15 = s.Join(headQ("W9MT", 2),
            New ArenaMemberPlace(ArenaMemberState.Searching, 15, 0), Nothing, Nothing, 30, False).Item1
        Dim mt40Blocked = s.Join(headQ("W9MT", 2), runningOn(40), Nothing, Nothing, 30, False).Item1
        Dim onAir2 = s.OnAirWithCall("W9MT")
        ' Putting 15 m in QRT frees one signal, so the following 40 m join succeeds as "W9MT@40".
        s.MoveFree(mt15, New ArenaMemberPlace(ArenaMemberState.Qrt, 15, 0))
        Dim mt40After = s.Join(headQ("W9MT", 2), runningOn(40), Nothing, Nothing, 30, False).Item1
        ' 15 m searching again, but the bank carries only two signals while 40 m runs
        Dim mt15Back = s.MoveFree(mt15, New ArenaMemberPlace(ArenaMemberState.Searching, 15, 0))
        ' Once 20 m is QRT, 15 m may come back, leaving 40 m and 15 m as the two signals.
        s.MoveFree(mt20, New ArenaMemberPlace(ArenaMemberState.Qrt, 20, 0))
        Dim mt15After20 = s.MoveFree(mt15, New ArenaMemberPlace(ArenaMemberState.Searching, 15, 0))
        check($"a multi-two entrant has two signals at most: 20 m CQ and 15 m S&P on, 40 m refused ({onAir2} on the air); 15 m QRT → 40 m comes on, 15 m cannot come back ({mt15Back}) until 20 m is QRT ({mt15After20})",
              mt20 IsNot Nothing AndAlso mt15 IsNot Nothing AndAlso mt40Blocked Is Nothing AndAlso onAir2 = 2 AndAlso
              mt40After IsNot Nothing AndAlso mt40After.Key = "W9MT@40" AndAlso
              Not mt15Back AndAlso mt15After20 AndAlso
              s.OnAirWithCall("W9MT") = 2)

        ' --- a single-transmitter station stays one member: band switching moves, never adds a signal ---
        Dim before = s.Count
        Dim si20 = s.Join(P("DL1AA"), runningOn(20), Nothing, Nothing, 30, False).Item1
        ' Joining the same single-transmitter call on another band returns the same member, now on
        ' 40 m, instead of adding a second signal.
        Dim si40 = s.Join(P("DL1AA"), runningOn(40), Nothing, Nothing, 30, False).Item1
        check($"a single-transmitter station stays one member ({si20?.Key}): drawn for 40 m while on 20 m it moves there, never a second signal",
              si20 IsNot Nothing AndAlso si20.HomeBandMeters = 0 AndAlso si20.Key = "DL1AA" AndAlso
              si40 Is si20 AndAlso si20.BandMeters = 40 AndAlso
              s.Count = before + 1 AndAlso s.OnAirWithCall("DL1AA") = 1)

    End Sub

    ''' <summary>A plausible decoded persona for the ordinary tests.</summary>
    Private Function P(callText As String) As QsoPersona
        ' Every call returns a new persona with fixed fields, which the tests' headQ helpers rely
        ' on to give each band member its own persona.
        Return New QsoPersona With {.Callsign = callText, .OpName = "OP",
            .Qth = "QTH", .CqZone = 5, .RstGiven = 599, .CopyProbability = 1}
    End Function

    ''' <summary>
    ''' Reads an instance field that is not public, found by name on the target's runtime type;
    ''' private fields declared only on a base class are not found, and an unknown name makes
    ''' GetField return Nothing, so the call throws.
    ''' </summary>
    Private Function GetPrivate(Of T)(target As Object, name As String) As T
        Return CType(target.GetType.GetField(name,
                Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                GetValue(target), T)
    End Function

    ''' <summary>
    ''' Invokes a non-public instance method by name and returns its boxed result, or Nothing for a
    ''' Sub; an exception thrown inside arrives wrapped in a TargetInvocationException.
    ''' </summary>
    Private Function InvokePrivate(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType.GetMethod(name,
                Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(target, args)
    End Function

    ''' <summary>An audio router that reports its own playback as done at once.</summary>
    Private NotInheritable Class QuietRouter
        Inherits ClassQsoAudioRouter

        ''' <summary>Answers playback immediately.</summary>
        Public Overrides Function PlayOwnAsync(text As String,
                                                Optional turnaroundGate As Func(Of Boolean) = Nothing,
                                                Optional callToken As String = "") As Task(Of Boolean)
            ' Playback ends at once with success: the text, gate and token are ignored, and the
            ' task is already complete when returned.
            Return Task.FromResult(True)
        End Function

    End Class

    ''' <summary>Waits until the DX station set has settled on the given bands, at most 20 seconds.
    ''' Returns the bands still without a QSO (empty when done).</summary>
    Private Async Function WaitForOtherBandsAsync(s As ClassArenaStationSet, ParamArray bands As Integer()) As Task(Of String)
        ' Starting at -1 makes the first poll always count as a change and restart the quiet
        ' timer.
        Dim lastCount = -1
        Dim lastChange = Stopwatch.StartNew()
        Dim sw = Stopwatch.StartNew()
        ' Polls every 100 ms for at most 20 seconds; settled means Count has not changed for over
        ' 800 ms and every requested band has at least one active QSO.
        While sw.ElapsedMilliseconds < 20000
            Dim count = s.Count
            If count <> lastCount Then
                lastCount = count
                lastChange.Restart()
            ElseIf lastChange.ElapsedMilliseconds > 800 AndAlso bands.All(
                    Function(m) ClassDxArenaService.BandState(s.AllActiveQsos, m).InQso > 0) Then
                Exit While
            End If
            Await Task.Delay(100)
        End While
        ' Lists every band in the band plan with no active QSO, not only the requested bands, for
        ' example "15 m, 10 m"; an empty string means every band has a QSO.
        Return String.Join(", ", ClassArenaBandPlan.AllMeters.
                Where(Function(m) ClassDxArenaService.BandState(s.AllActiveQsos, m).InQso = 0).
                Select(Function(m) $"{m} m"))
    End Function

End Module
End Namespace
