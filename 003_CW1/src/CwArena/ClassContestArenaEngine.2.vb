Namespace CW1
Partial Public Class ClassContestArenaEngine
    Implements IQsoTrainingEngine

    Private _arrlUserIsWve As Boolean



    Private ReadOnly _bandStack As New Dictionary(Of Integer, Long)

    Friend Const UkCallerShareForUkUser As Double = 0.85
    Friend Const CourtesyWindowSeconds As Integer = 40
    Friend Const DupeCallerShare As Double = 0.02
    Private Const BystanderGraceSeconds As Double = 150.0

#Region "Station set"

    Private _setBandHandler As ClassArenaBand.StationRemovedEventHandler

    ''' <summary>
    ''' Detaches the station set from its band.
    ''' </summary>
    Private Sub StopStationSet()
        Dim b = _band
        If _setBandHandler IsNot Nothing AndAlso b IsNot Nothing Then RemoveHandler b.StationRemoved, _setBandHandler
        _setBandHandler = Nothing
        _set = Nothing
    End Sub

    Private Shared Function SetReuseScale(cfg As ContestArenaSessionConfig, seg As ClassArenaBandPlan.BandEntry) As Integer
        ' The floor of 10 keeps the reuse scale from shrinking on thin bands: a count of 4 gives
        ' 10, a count of 25 gives 25.
        Return Math.Max(10, BandStationCount(cfg, seg))
    End Function

    Private Shared Function ReferenceStyle(cfg As ContestArenaSessionConfig) As Boolean
        Return cfg IsNot Nothing AndAlso cfg.IsQsoStyle AndAlso cfg.Style IsNot Nothing _
            AndAlso cfg.Style.QthIsReference
    End Function

    ''' <summary>The callsigns in the user's log on the band just now.</summary>
    Private Function WorkedCallsOnBand() As HashSet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim band = CurrentLogBandMeters()
        ' An ArgumentException from copying the log clears the partial result and tries once more.
        ' If both tries fail, the empty set is returned, so no dupe caller can be drawn.
        For attempt = 1 To 2
            Try
                For Each e In _sessionLog.ToArray()
                    If e IsNot Nothing AndAlso e.BandMeters = band Then result.Add(e.Callsign)
                Next
                Exit For
            Catch ex As ArgumentException
                result.Clear()
            End Try
        Next
        Return result
    End Function

    ''' <summary>
    ''' Seats one drawn station in the set. A fresh one is tried up to six times; the
    ''' lease is Nothing when none seats.
    ''' </summary>
    Private Function JoinSetLease(factory As Func(Of QsoPersona), accept As Func(Of QsoPersona, Double),
                                  tries As Integer, place As ArenaMemberPlace, role As ArenaSetRole,
                                  compatible As Func(Of ArenaStationMember, Boolean),
                                  Optional graceSeconds As Double = ClassArenaStationSet.DefaultGraceSeconds,
                                  Optional activator As Boolean = False) As ArenaSetLease
        Dim s = _set
        If s Is Nothing Then Return Nothing
        ' Each of the six attempts draws one persona; a Nothing draw uses up an attempt without a
        ' join.
        For attempt = 1 To 6
            Dim p = If(accept Is Nothing, factory(), DrawByPath(factory, accept, tries))
            If p Is Nothing Then Continue For
            Dim joined = s.Join(p, place, role, compatible, graceSeconds, activator)
            If joined.Item2 IsNot Nothing Then Return joined.Item2
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws a runner lease — a running member of the set first, then a searching one,
    ''' else a fresh runner joins the set.
    ''' </summary>
    Private Function DrawRunnerLease(cfg As ContestArenaSessionConfig, seg As ClassArenaBandPlan.BandEntry,
                                     factory As Func(Of QsoPersona), accept As Func(Of QsoPersona, Double),
                                     tries As Integer,
                                     Optional sideFits As Func(Of ArenaStationMember, Boolean) = Nothing) As ArenaSetLease
        Dim s = _set
        If s Is Nothing Then Return Nothing
        ' In the reference style, searching members are never taken as runners, and fresh runners
        ' join as activators, so they never search after a run.
        Dim referenceOnly = ReferenceStyle(cfg)
        Dim c = _conditions
        Dim runnerFit As Func(Of ArenaStationMember, Boolean) =
           Function(m) m.HomeBandMeters <= 0 AndAlso m.State <> ArenaMemberState.Qrt AndAlso
                       (sideFits Is Nothing OrElse sideFits(m))
        Dim runnerWeight As Func(Of QsoPersona, Double) = Nothing
        If c IsNot Nothing Then
            runnerWeight = Function(p)
                               ' Personas outside the set weigh 1.0.
                               If p?.SetMember Is Nothing Then Return 1.0
                               ' The weight is the inverse of the member's share factor, floored
                               ' at 0.03 so it stays at most about 33.3: a factor of 0.5 gives
                               ' 2.0, and 0.01 is raised to 0.03, giving 33.3.
                               Return 1.0 / Math.Max(0.03, ClassArenaBandConditions.ShareFactor(c.ShareFor(seg, p.Callsign)))
                           End Function
        End If
        ' Members already running on this band are tried first.
        Dim lease As ArenaSetLease =
            s.Take(seg.Meters, ArenaSetRole.Runner, ArenaMemberState.Running,
                   Nothing, runnerWeight, 12, 0, KeptClearReleaseSeconds)
        If lease Is Nothing AndAlso Not referenceOnly Then
            Dim hq = HqRunnersFull(seg.Meters, False)
            ' Without HQ pressure and without a side rule, no filter applies here. Otherwise the
            ' member must be non-resident, not QRT, and fit the side.
            lease = s.Take(seg.Meters, ArenaSetRole.Runner, ArenaMemberState.Searching,
                           If(Not hq AndAlso sideFits Is Nothing, Nothing,
                              Function(m) runnerFit(m) AndAlso (hq OrElse sideFits Is Nothing OrElse sideFits(m))),
                           accept, 12, SetReuseScale(cfg, seg), KeptClearReleaseSeconds)
        End If
        If lease Is Nothing Then
            lease = JoinSetLease(factory, accept, tries,
                                 New ArenaMemberPlace(ArenaMemberState.Running, seg.Meters, 0), ArenaSetRole.Runner,
                                 Function(m) m.HomeBandMeters <= 0 AndAlso (sideFits Is Nothing OrElse sideFits(m)),
                                 KeptClearReleaseSeconds, referenceOnly)
        End If
        Return lease
    End Function

    ''' <summary>
    ''' The station set's free runners take their spots on the band, unless they are
    ''' heard too weakly there. None on the split-side DX contests.
    ''' </summary>
    Private Function MaterializeSetRunners(cfg As ContestArenaSessionConfig) As List(Of ClassArenaBandStation)
        Dim added As New List(Of ClassArenaBandStation)
        Dim s = _set
        Dim lb = _band
        ' The split-side DX contests get no runners from the set.
        If s Is Nothing OrElse lb Is Nothing OrElse (cfg.Contest IsNot Nothing AndAlso cfg.Contest.SplitDxSide) Then Return added
        Dim seg = lb.Segment
        Dim c = _conditions
        For Each free In s.FreeOn(seg.Meters, ArenaMemberState.Running)
            ' A runner heard below 0.05 stays free and is not placed. A callsign with no known
            ' level reads 0 and is skipped too.
            If c IsNot Nothing AndAlso HeardOnBand(c, seg, free.Callsign) < 0.05 Then Continue For
            Dim lease As ArenaSetLease = s.TryLease(free, ArenaSetRole.Runner, seg.Meters, ArenaMemberState.Running, KeptClearReleaseSeconds)
            If lease Is Nothing Then Continue For
            Dim st As ClassArenaBandStation = CreateBandStationFor(cfg, lease)
            lb.Add(st)
            added.Add(st)
        Next
        Return added
    End Function

    ''' <summary>The band's heard level for the callsign at the user, with the band's
    ''' scatter; zero when no level is known.</summary>
    Private Shared Function HeardOnBand(conditions As ClassArenaBandConditions, seg As ClassArenaBandPlan.BandEntry, callsign As String) As Double
        Dim st = conditions.BandStats(seg)
        Dim path As ClassArenaPropagation.PathResult = Nothing
        Dim pathFlag As Boolean = False
        Dim level As Double? = conditions.LevelAtUser(seg, callsign, path, pathFlag)
        ' Zero keeps the caller's 0.05 threshold from passing stations without a level.
        If Not level.HasValue Then Return 0
        Return ClassArenaBandConditions.HeardWithScatter(path, st.Item3, st.Item4, 0)
    End Function

    ''' <summary>
    ''' Draws a caller's persona. With a station set, the caller comes from the set —
    ''' at a small share one already in the user's log on the band (a dupe), else a free
    ''' member, else one joining the set. Without a set, or when none seats, the
    ''' factory draws a station outside the set.
    ''' </summary>
    Private Function DrawCallerPersona(role As ArenaSetRole, factory As Func(Of QsoPersona),
                                       accept As Func(Of QsoPersona, Double), tries As Integer,
                                       Optional graceSeconds As Double = ClassArenaStationSet.DefaultGraceSeconds) As QsoPersona
        Dim s = _set
        Dim band = _band
        Dim cfg = _cfg
        If s Is Nothing OrElse band Is Nothing OrElse cfg Is Nothing Then _
            Return If(accept Is Nothing, factory(), DrawByPath(factory, accept, tries))
        Dim seg = band.Segment
        Dim referenceOnly = ReferenceStyle(cfg)
        Dim workedHere = WorkedCallsOnBand()
        Dim sideFits = UserCallerSideFits(role)
        Dim lease As ArenaSetLease = Nothing
        ' The dupe path is only for callers in a contest with at least one call already logged on
        ' this band, at 2% of draws.
        If role = ArenaSetRole.Caller AndAlso cfg.Contest IsNot Nothing AndAlso
           workedHere.Count > 0 AndAlso _rnd.NextDouble() < DupeCallerShare Then
            ' A dupe must be non-resident, fit the user's side, and already be in the log here.
            ' The reuse scale is 0 on this pass.
            lease = s.Take(seg.Meters, role, ArenaMemberState.Searching,
                           Function(m) m.HomeBandMeters <= 0 AndAlso sideFits(m) AndAlso
                                       workedHere.Contains(m.Callsign),
                           accept, 12, 0, graceSeconds)
            If lease IsNot Nothing Then LogLine("··", $"{lease.Member.Callsign} CALLS AGAIN — ALREADY IN THE LOG ON {seg.Label} (A DUPE)")
        End If
        If lease Is Nothing Then _
            lease = s.Take(seg.Meters, role, ArenaMemberState.Searching,
                           Function(m) CallerFits(m, referenceOnly, sideFits) AndAlso Not workedHere.Contains(m.Callsign),
                           accept, 12, SetReuseScale(cfg, seg), graceSeconds)
        If lease Is Nothing Then
            lease = JoinSetLease(factory, accept, tries,
                                 New ArenaMemberPlace(ArenaMemberState.Searching, seg.Meters, 0), role,
                                 Function(m) CallerFits(m, referenceOnly, sideFits), graceSeconds, False)
        End If
        If lease IsNot Nothing Then Return lease.Member.Persona
        ' Reached when the set has no free call and none could join. The station drawn here has no
        ' set member.
        LogLine("··", "STATION SET: NO FREE CALL FOR A CALLER — ONE STATION OUTSIDE THE SET")
        Return If(accept Is Nothing, factory(), DrawByPath(factory, accept, tries))
    End Function

    ''' <summary>
    ''' A ghost lease for a runner's frequency — a searching member of the set that knows
    ''' the runner's call, else one joining the set as a ghost.
    ''' </summary>
    Private Function DrawGhostLease(runner As ClassArenaBandStation,
                                    factory As Func(Of QsoPersona),
                                    accept As Func(Of QsoPersona, Double),
                                    tries As Integer) As ArenaSetLease
        Dim s = _set
        Dim band = _band
        Dim cfg = _cfg
        If s Is Nothing OrElse band Is Nothing OrElse cfg Is Nothing Then Return Nothing
        Dim seg = band.Segment
        Dim liveCall = runner.Persona.Callsign
        Dim arrlDx = IsArrlDx
        Dim wve = ClassArrlDxService.IsWveCall(liveCall)
        ' In the ARRL DX, a ghost must share the runner's W/VE status. Elsewhere, knowing the
        ' runner's call is enough.
        Dim acceptFacts As Func(Of ArenaStationMember, Boolean) =
            Function(member) member.KnowsCall(liveCall) AndAlso
                             (Not arrlDx OrElse ClassArrlDxService.IsWveCall(member.Callsign) = wve)
        Dim lease As ArenaSetLease = s.Take(seg.Meters, ArenaSetRole.Ghost, ArenaMemberState.Searching,
                                            acceptFacts, accept, 12,
                                            SetReuseScale(cfg, seg), KeptClearReleaseSeconds)
        If lease Is Nothing Then _
            lease = JoinSetLease(factory, accept, tries,
                                 New ArenaMemberPlace(ArenaMemberState.Searching, seg.Meters, 0), ArenaSetRole.Ghost,
                                 Function(m) m.KnowsCall(liveCall) AndAlso
                                             (Not arrlDx OrElse ClassArrlDxService.IsWveCall(m.Callsign) = wve),
                                 KeptClearReleaseSeconds, False)
        Return lease
    End Function

    ''' <summary>
    ''' When the ARRL DX is charted, a caller keeps to the side facing the user. Inert
    ''' for other roles and contests.
    ''' </summary>
    Private Function UserCallerSideFits(role As ArenaSetRole) As Func(Of ArenaStationMember, Boolean)
        If role <> ArenaSetRole.Caller OrElse Not IsArrlDx Then
            Return Function(m) True
        End If
        Dim enCall = Not _arrlUserIsWve
        ' Members with a non-English language always pass. English or language-less members pass
        ' only when they are on the other side from the user: W/VE for a DX user, DX for W/VE.
        Return Function(m)
                   If m.Persona Is Nothing OrElse String.IsNullOrWhiteSpace(m.Persona.Language) OrElse
                      m.Persona.Language.StartsWith("EN", StringComparison.OrdinalIgnoreCase) Then _
                       Return ClassArrlDxService.IsWveCall(m.Callsign) = enCall
                   Return True
               End Function
    End Function

    ''' <summary>A bystander caller from the set, weighted by how loud it is heard at the
    ''' user, held for the bystander grace time.</summary>
    Private Function CreateBystanderPersonaFromSet() As QsoPersona
        Dim c = _conditions
        Dim band = _band
        Dim accept As Func(Of QsoPersona, Double) = Nothing
        If c IsNot Nothing AndAlso band IsNot Nothing Then
            Dim seg = band.Segment
            accept = Function(p)
                         Dim m = p?.SetMember
                         ' Personas outside the set weigh 0. A negative level is raised to 0
                         ' before HeardAt.
                         Return If(m Is Nothing, 0, ClassArenaBandConditions.HeardAt(Math.Max(0, If(c.LevelAtUser(seg, m.Callsign), 0.0))))
                     End Function
        End If
        ' The tries count takes CourtesyWindowSeconds, 40. The lease is held for
        ' BystanderGraceSeconds, 150.
        Return DrawCallerPersona(ArenaSetRole.Bystander, SetCallerFactory(), accept, CourtesyWindowSeconds, BystanderGraceSeconds)
    End Function

    ''' <summary>The set's caller source — QSO-style personas when a set is charted in
    ''' QSO style, else the band's own concurrent members.</summary>
    Private Function SetCallerFactory() As Func(Of QsoPersona)
        Dim cfg = _cfg
        If _set IsNot Nothing AndAlso cfg IsNot Nothing AndAlso cfg.IsQsoStyle Then _
            Return Function() CreateQsoPersonaRaw(False)
        ' The share is decided once when the factory is made, so every persona from one factory
        ' gets the same isUk.
        Dim isUk = EntrantShareDecided(0.3)
        Dim band = _band
        Dim meters = If(band Is Nothing, 0, band.Segment.Meters)
        Return Function() CreateConcurrentMemberPersona(isUk, meters)
    End Function

    ''' <summary>A set member's station level, else the computed one.</summary>
    Private Function MemberStationDb(persona As QsoPersona, cfg As ContestArenaSessionConfig, Optional portable As Boolean = False) As Double
        Dim noisy = cfg IsNot Nothing AndAlso cfg.NoiseEnabled AndAlso cfg.NoiseHeavy
        ' A portable station skips the entrant lookup for its level.
        Dim arrlEntrant = If(portable, Nothing, ClassArenaContestEntrants.Find(persona?.Callsign, cfg?.Contest?.Id))
        Dim fallback As Func(Of Double) = Function() StationDb(persona?.Callsign, noisy, arrlEntrant, portable)
        Dim m = persona?.SetMember
        If m Is Nothing Then Return fallback()
        Return m.StationDbOr(fallback)
    End Function

    ''' <summary>A set member's keying amplitude, else the computed one.</summary>
    Private Function MemberBaseAmplitude(persona As QsoPersona, cfg As ContestArenaSessionConfig) As Double
        Dim noisy = cfg IsNot Nothing AndAlso cfg.NoiseEnabled AndAlso cfg.NoiseHeavy
        Dim arrlEntrant = ClassArenaContestEntrants.Find(persona?.Callsign, cfg?.Contest?.Id)
        Dim fallback As Func(Of Double) = Function() BaseAmplitude(persona?.Callsign, noisy, arrlEntrant)
        Dim m = persona?.SetMember
        If m Is Nothing Then Return fallback()
        Return m.BaseAmplitudeOr(fallback)
    End Function

    ''' <summary>A member's static fading rolls, else a random roll off the set.</summary>
    Private Function FadingRolls(persona As QsoPersona) As (Double, Double, Double)
        Dim m = persona?.SetMember
        ' A member's rolls are fixed, so it fades the same way on every appearance. A station
        ' outside the set gets new rolls on each call.
        If m IsNot Nothing Then Return (m.FlutterRoll, m.QsbRoll, m.DepthRoll)
        Return (_rnd.NextDouble(), _rnd.NextDouble(), _rnd.NextDouble())
    End Function

    ''' <summary>Credits the member's own numbering as the live station's exchanges
    ''' roll.</summary>
    Private Sub CountSetQso(persona As QsoPersona)
        Dim s = _set
        If s IsNot Nothing Then s.CountQso(persona?.SetMember, 1, LiveSerials)
    End Sub

    ''' <summary>The next place of a set runner leaving the floor, fixed on its lease,
    ''' as text.</summary>
    Private Function StationLeavingFrequency(st As ClassArenaBandStation) As String
        Dim lease = st.SetLease
        ' Without a lease or a set there is no next place, and nothing is counted.
        If lease Is Nothing OrElse _set Is Nothing Then Return ""
        ' Computing the place also bumps the outcome counters, so each call counts one more
        ' outcome. The place stored on the lease is the one shown.
        Dim place = NextPlaceAfterRun(lease.Member, lease.BandMeters)
        lease.NextPlace = place
        Return PlaceText(place)
    End Function

    Private Shared Function PlaceText(place As ArenaMemberPlace) As String
        If place.State <> ArenaMemberState.Searching Then Return place.ToString()
        Return $"S&P ON {place.BandMeters} M"
    End Function

    ''' <summary>The first-leg outcome counts, in order searching here / searching on
    ''' another band / running / QRT.</summary>
    Friend ReadOnly Property FirstLegOutcomes As (Integer, Integer, Integer, Integer)
        Get
            ' Each counter is read on its own, so the four values need not come from the same
            ' moment while runs end.
            Return (Threading.Volatile.Read(_firstLegOutcomes(0)),
                    Threading.Volatile.Read(_firstLegOutcomes(1)),
                    Threading.Volatile.Read(_firstLegOutcomes(2)),
                    Threading.Volatile.Read(_firstLegOutcomes(3)))
        End Get
    End Property

    ''' <summary>
    ''' A runner's next place — searching on its band, searching or running on another
    ''' band (or running again on its home band), or QRT. An activator never searches.
    ''' </summary>
    Friend Function NextPlaceAfterRun(member As ArenaStationMember, meters As Integer) As ArenaMemberPlace
        Dim activator As Boolean = member IsNot Nothing AndAlso member.Activator
        Dim resident As Boolean = member IsNot Nothing AndAlso member.HomeBandMeters > 0
        ' The roll splits as follows: under 0.4 (40%) searching here; 0.4 to 0.65 (25%) searching
        ' on another band; 0.65 to 0.9 (25%) running elsewhere; 0.9 and up (10%) QRT.
        Dim roll = _rnd.NextDouble()
        Dim otherBand As Integer
        Dim place As ArenaMemberPlace
        If roll < 0.4 Then
            otherBand = 0
            place = New ArenaMemberPlace(ArenaMemberState.Searching, meters, 0)
        ElseIf roll < 0.65 Then
            otherBand = 1
            Dim target = OtherBandFor(member, meters)
            place = New ArenaMemberPlace(ArenaMemberState.Searching, If(target IsNot Nothing, target.Meters, meters), 0)
            ' With no other band, as for a resident, the move is counted as searching here.
            If target Is Nothing Then otherBand = 0
        ElseIf roll < 0.9 Then
            otherBand = 2
            Dim target = OtherBandFor(member, meters)
            ' Only a resident may fall back to running again on its own band. A non-resident with
            ' no other band searches here.
            Dim homeBand = If(resident, ClassArenaBandPlan.ByMeters(meters), Nothing)
            If target IsNot Nothing AndAlso MayStartRun(member, target.Meters, False) Then
                place = New ArenaMemberPlace(ArenaMemberState.Running, target.Meters, FreeSpotOn(target))
            ElseIf target IsNot Nothing Then
                otherBand = 1
                place = New ArenaMemberPlace(ArenaMemberState.Searching, target.Meters, 0)
            ElseIf homeBand IsNot Nothing AndAlso
                   MayStartRun(member, meters, member.State = ArenaMemberState.Qrt AndAlso member.BandMeters = meters) Then
                place = New ArenaMemberPlace(ArenaMemberState.Running, meters, FreeSpotOn(homeBand))
            Else
                otherBand = 0
                place = New ArenaMemberPlace(ArenaMemberState.Searching, meters, 0)
            End If
        Else
            otherBand = 3
            place = New ArenaMemberPlace(ArenaMemberState.Qrt, meters, 0)
        End If
        ' An activator never searches. Any searching outcome becomes QRT and is counted as such.
        If activator AndAlso place.State = ArenaMemberState.Searching Then
            otherBand = 3
            place = New ArenaMemberPlace(ArenaMemberState.Qrt, meters, 0)
        End If
        If resident Then
            ' The resident order differs from the other counters: 0 searching, 1 running, 2 QRT, 3
            ' other band.
            Dim outcome = If(place.BandMeters <> meters, 3,
                             If(place.State = ArenaMemberState.Qrt, 2,
                                If(place.State = ArenaMemberState.Running, 1, 0)))
            Threading.Interlocked.Increment(_bandOperatorOutcomes(outcome))
        Else
            Threading.Interlocked.Increment(_firstLegOutcomes(otherBand))
        End If
        Return place
    End Function

    ''' <summary>The band operators' outcome counts, in order searching / running /
    ''' QRT / other band.</summary>
    Friend ReadOnly Property BandOperatorOutcomes As (Integer, Integer, Integer, Integer)
        Get
            Return (Threading.Volatile.Read(_bandOperatorOutcomes(0)),
                    Threading.Volatile.Read(_bandOperatorOutcomes(1)),
                    Threading.Volatile.Read(_bandOperatorOutcomes(2)),
                    Threading.Volatile.Read(_bandOperatorOutcomes(3)))
        End Get
    End Property

    ''' <summary>Another band for a member to leave for — a draw weighted by each band's
    ''' activity (or everyday use without conditions); Nothing for a resident or when no
    ''' other band is left.</summary>
    Private Function OtherBandFor(member As ArenaStationMember, meters As Integer) As ClassArenaBandPlan.BandEntry
        Dim cfg = _cfg
        ' Residents never leave their band.
        If cfg Is Nothing OrElse (member IsNot Nothing AndAlso member.HomeBandMeters > 0) Then Return Nothing
        Dim c = _conditions
        Dim expected As New List(Of (Seg As ClassArenaBandPlan.BandEntry, Share As Double))
        For Each m In SetBands(cfg)
            If m = meters Then Continue For
            Dim seg = ClassArenaBandPlan.ByMeters(m)
            If seg Is Nothing Then Continue For
            Dim share As Double
            If c IsNot Nothing Then
                share = c.BandStats(seg).Item2
                If member IsNot Nothing Then share *= ClassArenaBandConditions.ShareFactor(c.ShareFor(seg, member.Callsign))
            Else
                share = seg.EverydayUse
            End If
            ' Negative shares count as 0. The added 0.0001 keeps every band drawable even with no
            ' activity; shares 0.6 and 0 give 0.6001 and 0.0001.
            expected.Add((seg, Math.Max(0, share) + 0.0001))
        Next
        If expected.Count = 0 Then Return Nothing
        Dim total = expected.Sum(Function(e) e.Share)
        Dim pick = _rnd.NextDouble() * total
        For Each e In expected
            pick -= e.Share
            If pick <= 0 Then Return e.Seg
        Next
        ' Rounding can leave a small positive remainder after the loop, so the last band takes it.
        Return expected.Last().Seg
    End Function

    ''' <summary>The set's bands — the allowed bands, with the session band always part
    ''' of them.</summary>
    Private Function SetBands(cfg As ContestArenaSessionConfig) As Integer()
        Dim bands = AllowedBands(cfg)
        ' With no session band, 20 m stands in as the session band.
        Dim sessionBand = If(_band Is Nothing, 20, _band.Segment.Meters)
        If bands.Length = 0 Then Return {sessionBand}
        If bands.Contains(sessionBand) Then Return bands
        Return bands.Concat({sessionBand}).ToArray()
    End Function

    ''' <summary>A frequency on the band clear of the run start, the remembered spot and,
    ''' on the session band, of busy and kept-clear spots, at least 250 Hz from the
    ''' set's runners; the farthest of the tries otherwise.</summary>
    Private Function FreeSpotOn(seg As ClassArenaBandPlan.BandEntry) As Long
        Dim s = _set
        Dim band = _band
        Dim runningFreqs As New List(Of Long)
        If s IsNot Nothing Then
            For Each st In s.RunningOn(seg.Meters)
                If st.FrequencyHz > 0 Then runningFreqs.Add(st.FrequencyHz)
            Next
        End If
        Dim onBand = band IsNot Nothing AndAlso ReferenceEquals(band.Segment, seg)
        Dim remembered As Long = 0
        SyncLock _bandStack
            If _bandStack.ContainsKey(seg.Meters) Then remembered = _bandStack(seg.Meters)
        End SyncLock
        Dim picked As Long = 0, farthest As Long = -1
        ' The loop makes CourtesyWindowSeconds, 40, tries.
        For i = 1 To CourtesyWindowSeconds
            ' The pick keeps 300 Hz inside each band edge and is rounded down to 10 Hz. For a band
            ' from 14,000,000 to 14,060,000 Hz, picks fall from 14,000,300 to 14,059,700 Hz.
            Dim f = seg.StartHz + 300 + CLng(_rnd.NextDouble() * (seg.EndHz - seg.StartHz - 600))
            f -= f Mod 10
            ' Picks within 700 Hz of the run start or of the remembered spot are skipped.
            If Math.Abs(f - seg.RunStartHz) <= 700 Then Continue For
            If remembered > 0 AndAlso Math.Abs(f - remembered) <= 700 Then Continue For
            ' Busy and kept-clear spots are known only for the session band, so other bands skip
            ' this test.
            If onBand AndAlso Not (band.IsFree(f, 250) AndAlso Not band.IsKeptClear(f)) Then Continue For
            Dim nearest As Long = Long.MaxValue
            For Each hz In runningFreqs
                nearest = Math.Min(nearest, Math.Abs(hz - f))
            Next
            ' With no set runners, nearest stays at Long.MaxValue, so the first try that passes is
            ' taken.
            If nearest >= 250 Then Return f
            If nearest > farthest Then picked = f : farthest = nearest
        Next
        ' When no try passed the filters, the spot is a third of the way up the band.
        Return If(picked > 0, picked, seg.StartHz + (seg.EndHz - seg.StartHz) \ 3)
    End Function

    Friend Shared Function TurnoverPerHour(cfg As ContestArenaSessionConfig) As Double
        Return If(cfg Is Nothing OrElse Not cfg.IsQsoStyle, 0.15, 0.3)
    End Function

    Private Shared Function QsoRatePerMinute(cfg As ContestArenaSessionConfig, running As Boolean, fill As Double) As Double
        ' Example: outside the QSO style, a runner at fill 0.5 makes 1.5 × 0.5 = 0.75 QSOs a
        ' minute, and a searcher 0.25. Fill is floored at 0.05.
        Return (If(cfg.IsQsoStyle, 0.12, 1.5)) * Math.Max(0.05, fill) * (If(running, 1.0, 0.33))
    End Function

    Private Shared Function PoissonCount(mean As Double) As Integer
        If mean <= 0 Then Return 0
        Dim l As Double = Math.Exp(-mean)
        Dim k As Integer = 0
        Dim p As Double = 1.0
        ' Uniform draws are multiplied until the product drops to e^-mean (0.135 for a mean of 2).
        ' The cap of 50 steps limits the count to 49.
        Do
            k += 1
            p *= _rnd.NextDouble()
        Loop While p > l AndAlso k < 50
        Return k - 1
    End Function

    ''' <summary>The station set's number of runners on the band, scaled by the band's
    ''' fill under the conditions.</summary>
    Private Function RunnerTarget(cfg As ContestArenaSessionConfig, seg As ClassArenaBandPlan.BandEntry) As Integer
        Dim c = _conditions
        ' Without conditions, only the session band has runners.
        If c Is Nothing Then Return If(_band IsNot Nothing AndAlso ReferenceEquals(_band.Segment, seg), BandStationCount(cfg, seg), 0)
        ' CInt rounds to the nearest whole number: 12 stations at fill 0.4 give 4.8, which becomes
        ' 5.
        Return CInt(BandStationCount(cfg, seg) * ClassArenaBandConditions.FillFor(c.BandStats(seg).Item2))
    End Function

    ''' <summary>Whether the other bands are populated too. False without conditions, on
    ''' the reference style and on the split-side DX contests.</summary>
    Private Function PopulatesOtherBands(cfg As ContestArenaSessionConfig) As Boolean
        Return _conditions IsNot Nothing AndAlso Not ReferenceStyle(cfg) AndAlso
               (cfg.Contest Is Nothing OrElse Not cfg.Contest.SplitDxSide)
    End Function

    Private Function DataRunnerFactory(cfg As ContestArenaSessionConfig, seg As ClassArenaBandPlan.BandEntry) As Func(Of QsoPersona)
        If cfg.IsQsoStyle Then Return Function() CreateQsoPersonaRaw(False)
        Dim isUk = EntrantShareDecided(UkCallerShareForUkUser)
        Return Function() CreateConcurrentMemberPersona(isUk, seg.Meters)
    End Function

    ''' <summary>The chance of an HQ runner on this band: none when the HQ runners' places
    ''' are taken.</summary>
    Friend Function HqRunnerChance(meters As Integer) As Double
        Return If(HqRunnersFull(meters, False), 0, 1)
    End Function

    ''' <summary>Whether the HQ station is on the air, by its key in the station set —
    ''' per band for a multi-operator society.</summary>
    Private Function HqOnAir(hq As ClassIaruHqService.HqStation, meters As Integer) As Boolean
        Dim s = _set
        If s Is Nothing OrElse hq Is Nothing Then Return False
        ' A single-operator HQ uses band 0 in its key, so it is on the air on one band at most.
        Return s.IsOnAir(ClassArenaStationSet.KeyFor(hq.Callsign, If(ClassIaruHqService.IsMultiOperator(hq.Society), meters, 0)))
    End Function

    ''' <summary>Whether the HQ runners on this band exceed a quarter of the band's
    ''' runners, counting the arriving runner unless it is counted already.</summary>
    Friend Function HqRunnersFull(meters As Integer, Optional countedThere As Boolean = False) As Boolean
        Dim s = IaruSet()
        If s Is Nothing Then Return False
        Dim r = s.HqCountsOn(meters)
        Dim extra = If(countedThere, 0, 1)
        ' Example: 2 HQ runners out of 7, plus an arriving one, gives 3 > 0.25 × 8 = 2, so the
        ' band is full.
        Return (r.Item4 + extra) > 0.25 * (r.Item3 + extra)
    End Function

    ''' <summary>Whether the HQ stations on this band, with the arriving one, exceed a
    ''' quarter of the band's stations.</summary>
    Friend Function HqStationsFull(meters As Integer) As Boolean
        Dim s = IaruSet()
        If s Is Nothing Then Return False
        Dim r = s.HqCountsOn(meters)
        ' This counts all of the band's stations (Item1, Item2), not only the runners.
        Return (r.Item2 + 1) > 0.25 * (r.Item1 + 1)
    End Function

    ''' <summary>The station set, when the session is the IARU contest.</summary>
    Private Function IaruSet() As ClassArenaStationSet
        Dim cfg = _cfg
        ' The IARU contest is recognised by its ITU-zone exchange.
        If cfg?.Contest Is Nothing OrElse cfg.Contest.Kind <> ContestExchangeKind.ItuZone Then Return Nothing
        Return _set
    End Function

#End Region

#Region "QSO-style day model"

    Private ReadOnly _firstLegOutcomes As Integer() = New Integer(3) {}
    Private ReadOnly _bandOperatorOutcomes As Integer() = New Integer(3) {}

#End Region

End Class
End Namespace
