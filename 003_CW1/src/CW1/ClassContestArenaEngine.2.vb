' Runs the background station set: a once-a-minute loop follows band conditions and ticks the set,
' which simulates members on bands other than the user's. Each tick books their QSOs, ends runs,
' sends members QRT or to other bands, tops bands up toward their runner targets and keeps HQ
' stations present. New runners on the user's band are launched as background tasks. The running
' members on other allowed bands are then published as spots. The methods share _set, _band,
' _conditions, _spots and _IsRunning, copy them into locals first, and stop early when the set is
' gone, replaced or the session has stopped.
Imports CW1.ClassArenaTrace

Namespace CW1
Partial Public Class ClassContestArenaEngine
    Implements IQsoTrainingEngine

#Region "Fields and types"

    Private _cfg As ContestArenaSessionConfig
    Private _sessionCts As Threading.CancellationTokenSource
    ''' <summary>
    ''' Queue of the user's own pending transmissions; IsOwnTxQueueEmpty only checks its count.
    ''' </summary>
    Private ReadOnly _ownTxQueue As New Queue(Of PendingOwnTx)

    ''' <summary>
    ''' Checked by the tick, by PopulateOtherBands between joins and by PlayBandStationAsync, so
    ''' work stops soon after the session ends.
    ''' </summary>
    Private _IsRunning As Boolean

    Private _band As ClassArenaBand
    Private _conditions As ClassArenaBandConditions
    ''' <summary>
    ''' Its token, when set, is given to the life tasks of new band stations; otherwise the session
    ''' token is used.
    ''' </summary>
    Private _bandCts As Threading.CancellationTokenSource
    Private _spots As ClassArenaDxSpots

    ''' <summary>
    ''' Passed to every set Join call made here for a new running persona.
    ''' </summary>
    Friend Const KeptClearReleaseSeconds As Double = 30.0

    ' The station set that lives for the whole session.
    Private _set As ClassArenaStationSet

    ' Diagnostic — the measured cost of the last set tick, in milliseconds.
    Private _lastSetTickMs As Double

#End Region

#Region "Band follow + rig"

    Public NotInheritable Class RigTuneResult
        Public Property Running As Boolean
        Public Property BandChangedTo As ClassArenaBandPlan.BandEntry
        Public Property RefusedBand As ClassArenaBandPlan.BandEntry
        Public Property OutsideSegment As Boolean
    End Class

    ''' <summary>
    ''' One shared source for every chance draw in the tick and for the run and move decisions.
    ''' </summary>
    Private Shared ReadOnly _rnd As New Random()

    ' How often the band is followed and the station set ticks.
    Friend Shared ReadOnly BandFollowInterval As TimeSpan = TimeSpan.FromMinutes(1)

    ' The mean length of one search before a searching member moves on.
    Friend Shared ReadOnly MeanSearchLength As TimeSpan = TimeSpan.FromMinutes(10)

    ''' <summary>
    ''' Sleeps one BandFollowInterval, then follows the sun only when conditions exist, and ticks
    ''' the set on every pass. A false result from Slept ends the loop. Cancellation also ends it.
    ''' Any other failure is logged and the loop keeps going, so one bad tick does not stop the
    ''' session.
    ''' </summary>
    Private Async Function FollowSunAsync(cfg As ContestArenaSessionConfig, ct As Threading.CancellationToken) As Task
        Do While Not ct.IsCancellationRequested
            If Not Await ClassArenaQuietWait.Slept(CInt(BandFollowInterval.TotalMilliseconds), ct) Then Exit Do
            Try
                If _conditions IsNot Nothing Then
                    FollowSunOnce(cfg)
                End If
                StationSetTickOnce(cfg)
            Catch ex As OperationCanceledException
                Exit Do
            Catch ex As Exception
                LogDiagnostic($"Band follow failed: {ex.Message}")
            End Try
        Loop
    End Function

    ''' <summary>
    ''' Returns false without playing when the session is not running. The text is logged and posted
    ''' only when the station's frequency is audible, but playback is requested either way. The
    ''' result is whatever PlayStationAsync returns. The persona's fist, timing and key settings go
    ''' with the station's amplitude, fading and flutter, and LogJoin is handed over as the integer
    ''' callback.
    ''' </summary>
    Private Async Function PlayBandStationAsync(st As ClassArenaBandStation, text As String) As Task(Of Boolean)
        Dim joinLog As New StationJoinLogger()
        joinLog.Engine = Me
        joinLog.BandStation = st
        joinLog.Text = text
        If Not _IsRunning Then Return False

        FollowPath(joinLog.BandStation)
        If _bandAudio.IsAudible(joinLog.BandStation.FrequencyHz) Then
            LogLine("RXb", $"{joinLog.BandStation.Persona.Callsign} @ {ClassArenaVfo.Format(joinLog.BandStation.FrequencyHz)}: {joinLog.Text}")
            PostStationText(joinLog.BandStation.Persona.Callsign, joinLog.Text)
        End If
        joinLog.Persona = joinLog.BandStation.Persona
        Return Await _bandAudio.PlayStationAsync(joinLog.BandStation, joinLog.Text, joinLog.Persona.Wpm, 0,
                joinLog.BandStation.Amplitude, joinLog.Persona.FistVariationPercent,
                joinLog.BandStation.QsbPercent, joinLog.BandStation.FlutterPercent,
                joinLog.Persona.DotDashRatio, joinLog.Persona.KeyClickPercent,
                joinLog.Persona.ChirpShiftHz, joinLog.Persona.HumPercent,
                joinLog.Persona.KeyEnvelopeMs, joinLog.BandStation.FrequencyHz,
                New Action(Of Integer)(AddressOf joinLog.LogJoin))
    End Function

#End Region

#Region "Station set — tick, other bands"

    ' Keeps up to two HQ stations running on every set band, taken from the
    ' free members first and joined as new personas otherwise.
    Private Function KeepHqOnEveryBand(cfg As ContestArenaSessionConfig, s As ClassArenaStationSet) As Integer
        Dim conditionsCtx As New ConditionsContext(Nothing)
        conditionsCtx.Engine = Me
        ' Without an IARU set, no HQ stations are placed and the count is 0.
        If IaruSet() Is Nothing Then Return 0

        conditionsCtx.Conditions = _conditions
        Dim added As Integer = 0
        Dim loopCtx As BandLoopContext = Nothing
        Dim memberCtx As BandMemberContext = Nothing
        For Each meters In SetBands(cfg)
            ' Each band gets new context objects, so delegates bound in this pass keep this band's
            ' meters after the loop moves on.
            loopCtx = New BandLoopContext(loopCtx)
            loopCtx.Context = conditionsCtx
            loopCtx.HomeMeters = meters
            memberCtx = New BandMemberContext(memberCtx)
            memberCtx.MeterContext = loopCtx
            memberCtx.Segment = ClassArenaBandPlan.ByMeters(memberCtx.MeterContext.HomeMeters)
            If memberCtx.Segment IsNot Nothing Then
                ' Weight stays Nothing without conditions; personas then come straight from the
                ' factory instead of through DrawByPath.
                memberCtx.Weight = Nothing
                If memberCtx.MeterContext.Context.Conditions IsNot Nothing Then
                    memberCtx.Weight = New Func(Of QsoPersona, Double)(AddressOf memberCtx.Acceptance)
                End If
                Dim matchesHome As Func(Of ArenaStationMember, Boolean) = AddressOf memberCtx.MatchesHomeBand
                Dim createPersona As Func(Of QsoPersona) = AddressOf memberCtx.MeterContext.CreateMeterPersona
                ' At most two HQ runners are added per band per call, and the loop stops early
                ' once HqRunnersFull reports the band full.
                For attempt = 1 To 2
                    If HqRunnersFull(memberCtx.MeterContext.HomeMeters, False) Then Exit For

                    ' A free searching member whose home band matches is preferred, then a QRT
                    ' one; a new persona is joined only when neither exists.
                    Dim member = s.FreeOn(memberCtx.MeterContext.HomeMeters, ArenaMemberState.Searching).FirstOrDefault(matchesHome)
                    If member Is Nothing Then
                        member = s.FreeOn(memberCtx.MeterContext.HomeMeters, ArenaMemberState.Qrt).FirstOrDefault(matchesHome)
                    End If
                    If member IsNot Nothing Then
                        ' A refused move ends the attempts for this band instead of trying another
                        ' member.
                        If Not s.MoveFree(member, New ArenaMemberPlace(ArenaMemberState.Running, memberCtx.MeterContext.HomeMeters, FreeSpotOn(memberCtx.Segment))) Then Exit For
                    Else
                        Dim persona = If(memberCtx.Weight Is Nothing, createPersona(), DrawByPath(createPersona, memberCtx.Weight, 12))
                        ' A persona with no IARU HQ text cannot serve as an HQ station, so the
                        ' band is given up.
                        If persona Is Nothing OrElse persona.IaruHqText.Length = 0 Then Exit For
                        ' A Nothing first item from Join means the join failed, and the band gets
                        ' no further attempts.
                        If s.Join(persona,
                                  New ArenaMemberPlace(ArenaMemberState.Running, memberCtx.MeterContext.HomeMeters, FreeSpotOn(memberCtx.Segment)),
                                  Nothing,
                                  Function(m) m.State <> ArenaMemberState.Running,
                                  KeptClearReleaseSeconds, False).Item1 Is Nothing Then Exit For
                    End If
                    ' Counts both moved and newly joined members; the total is reported in the
                    ' tick's log line.
                    added += 1
                Next
            End If
        Next
        Return added
    End Function

    Private Function MayStartRun(member As ArenaStationMember, meters As Integer, Optional countedThere As Boolean = False) As Boolean
        ' True for no member or a non-HQ member. An HQ member may start a run only while
        ' HqRunnersFull is false for that band.
        Return member Is Nothing OrElse Not member.IsIaruHq OrElse Not HqRunnersFull(meters, countedThere)
    End Function

    Friend Sub PopulateOtherBands(cfg As ContestArenaSessionConfig)
        Dim s = _set
        Dim band = _band
        ' Does nothing without a set or band, or when the config does not populate other bands.
        If s Is Nothing OrElse band Is Nothing OrElse Not PopulatesOtherBands(cfg) Then Return

        Dim sw = Stopwatch.StartNew()
        Dim joined As New List(Of String)
        For Each meters In SetBands(cfg)
            ' Stops mid-way, without logging, if the set was replaced or the session stopped while
            ' joins were running.
            If s IsNot _set OrElse Not _IsRunning Then Return
            Dim seg = ClassArenaBandPlan.ByMeters(meters)
            If seg IsNot Nothing AndAlso seg IsNot band.Segment Then
                Dim count As Integer = 0
                ' The number of attempts is the shortfall against the runner target. For example,
                ' a target of 5 with 2 running gives 3 attempts, and a band at or over target gets
                ' none. Failed joins are simply not counted.
                For i = 1 To RunnerTarget(cfg, seg) - s.RunningOn(meters).Count
                    If s IsNot _set OrElse Not _IsRunning Then Return
                    If JoinDataRunner(s, cfg, seg) Then
                        count += 1
                    End If
                Next
                If count > 0 Then
                    joined.Add($"{seg.Label} {count}")
                End If
            End If
        Next
        LogLine("··", $"STATION SET: THE OTHER BANDS ON THE AIR — {If(joined.Count = 0, "NONE", String.Join(", ", joined))} ({s.Count} MEMBERS, {sw.ElapsedMilliseconds} MS)")
        ' Publishes the new runners as spots right away instead of waiting for the next tick.
        RefreshOtherBandSpots()
    End Sub

    Private Function JoinDataRunner(s As ClassArenaStationSet, cfg As ContestArenaSessionConfig, seg As ClassArenaBandPlan.BandEntry) As Boolean
        Dim ctx As New ConditionsAcceptanceContext(Nothing)
        ctx.Segment = seg
        ' The factory is built for this segment. With conditions present, draws are weighted by
        ' ctx.Acceptance through DrawByPath.
        Dim factory As Func(Of QsoPersona) = DataRunnerFactory(cfg, ctx.Segment)
        ctx.Conditions = _conditions
        Dim weight As Func(Of QsoPersona, Double) = Nothing
        If ctx.Conditions IsNot Nothing Then
            weight = AddressOf ctx.Acceptance
        End If
        ' Up to four personas are tried. The first that joins as a runner at a free spot returns
        ' true, and a Nothing persona just uses up an attempt.
        For attempt = 1 To 4
            Dim persona = If(weight Is Nothing, factory(), DrawByPath(factory, weight, 12))
            If persona IsNot Nothing Then
                If s.Join(persona,
                          New ArenaMemberPlace(ArenaMemberState.Running, ctx.Segment.Meters, FreeSpotOn(ctx.Segment)),
                          Nothing,
                          Function(m) m.State <> ArenaMemberState.Running,
                          KeptClearReleaseSeconds, False).Item1 IsNot Nothing Then Return True
            End If
        Next
        Return False
    End Function

    Friend Sub StationSetTickOnce(cfg As ContestArenaSessionConfig)
        Dim tracker As New MeterTracker(Nothing)
        tracker.Engine = Me
        Dim s = _set
        Dim band = _band
        ' A tick needs a running session, a set, a band and a config; otherwise it does nothing.
        If Not _IsRunning OrElse s Is Nothing OrElse band Is Nothing OrElse cfg Is Nothing Then Return

        Dim sw = Stopwatch.StartNew()
        ' Holds the tick length in minutes, 1 with the current interval. Per-minute rates are
        ' multiplied by it, and per-hour rates are scaled by it over 60.
        tracker.RunsPerHour = BandFollowInterval.TotalMinutes
        Dim seg = band.Segment
        Dim splitDx = cfg.Contest IsNot Nothing AndAlso cfg.Contest.SplitDxSide
        tracker.MeterLevels = New Dictionary(Of Integer, Double)
        tracker.RunMinutes = AddressOf tracker.GetMeterLevel
        Dim endChance As Func(Of Integer, Double) = AddressOf tracker.RunRate

        ' Stations on the user's band that end their run.
        Dim leaving As Integer = 0
        Dim stations = band.Stations
        Dim target = RunnerTarget(cfg, seg)
        ' Extra end chance for an overcrowded user band. For example, a target of 10 with 20
        ' stations exceeds 10*1.25+2 = 14.5, which adds (20-10)/20*0.25 = 0.125.
        Dim crowding = If(target > 0 AndAlso stations.Count > target * 1.25 + 2.0, (stations.Count - target) / stations.Count * 0.25, 0.0)
        For Each st In stations
            ' Only set-leased stations that are not already leaving and not in a QSO with the user
            ' may be asked to end their run.
            If st.SetLease IsNot Nothing AndAlso Not st.LeaveFrequencyRequested AndAlso
               st.State <> ArenaBandStationState.UserQso AndAlso
               _rnd.NextDouble() < endChance(seg.Meters) + crowding Then
                st.RequestLeaveFrequency()
                leaving += 1
            End If
        Next

        Dim members = s.Snapshot()
        tracker.MeterCounts = New Dictionary(Of Integer, Integer)
        Dim addCount As Action(Of Integer, Integer) = AddressOf tracker.AddMeterCount
        ' Running counts per band are taken from one snapshot. Later steps adjust them as members
        ' move, so later decisions in this tick see the changes.
        For Each member In members
            If member.State = ArenaMemberState.Running Then
                addCount(member.BandMeters, 1)
            End If
        Next

        Dim targets As New Dictionary(Of Integer, Integer)
        For Each meters In SetBands(cfg)
            Dim entry = ClassArenaBandPlan.ByMeters(meters)
            If entry IsNot Nothing Then
                targets(meters) = RunnerTarget(cfg, entry)
            End If
        Next

        ' Per-tick chances. QRT is the hourly turnover times 1/60. A move is 1/10 with a 10-minute
        ' mean search, which gives searches averaging about ten ticks.
        Dim qrtChance = TurnoverPerHour(cfg) * tracker.RunsPerHour / 60.0
        Dim moveChance = tracker.RunsPerHour / MeanSearchLength.TotalMinutes
        Dim liveSerial = LiveSerials
        Dim referenceOnly = ReferenceStyle(cfg)
        Dim qsos As Integer = 0
        Dim leftFreq As Integer = 0
        Dim wentQrt As Integer = 0
        Dim moved As Integer = 0

        ' Members off the user's band: book their QSOs and move them on.
        For Each member In members
            ' QRT members and members the set reports as held are left untouched this tick.
            If member.State <> ArenaMemberState.Qrt AndAlso Not s.IsHeld(member) Then
                Select Case member.State
                    Case ArenaMemberState.Running
                        ' QSOs booked this tick are drawn from a Poisson count whose mean is the
                        ' run rate per minute times the tick minutes.
                        Dim runQsos = PoissonCount(QsoRatePerMinute(cfg, True, tracker.RunMinutes(member.BandMeters)) * tracker.RunsPerHour)
                        s.CountQso(member, runQsos, liveSerial)
                        qsos += runQsos
                        Dim runningThere As Integer
                        Dim wanted As Integer
                        tracker.MeterCounts.TryGetValue(member.BandMeters, runningThere)
                        targets.TryGetValue(member.BandMeters, wanted)
                        ' Same overcrowding rule as on the user's band. For example, 10 running
                        ' against a target of 4 exceeds 7, which adds 6/10*0.25 = 0.15.
                        Dim surplus = If(runningThere > wanted * 1.25 + 2.0, (runningThere - wanted) / Math.Max(1, runningThere) * 0.25, 0.0)
                        If _rnd.NextDouble() < endChance(member.BandMeters) + surplus Then
                            Dim fromMeters = member.BandMeters
                            Dim nextPlace = NextPlaceAfterRun(member, fromMeters)
                            ' Counts are adjusted only if the move succeeds. The old band loses
                            ' one, and the new band gains one only when the next place is another
                            ' run.
                            If s.MoveFree(member, nextPlace) Then
                                leftFreq += 1
                                addCount(fromMeters, -1)
                                If nextPlace.State = ArenaMemberState.Running Then
                                    addCount(nextPlace.BandMeters, 1)
                                End If
                            End If
                        End If

                    Case ArenaMemberState.Searching
                        Dim searchQsos = PoissonCount(QsoRatePerMinute(cfg, False, tracker.RunMinutes(member.BandMeters)) * tracker.RunsPerHour)
                        s.CountQso(member, searchQsos, liveSerial)
                        qsos += searchQsos
                        ' QRT is checked first, so a member that goes QRT never also moves this
                        ' tick.
                        If _rnd.NextDouble() < qrtChance Then
                            If s.MoveFree(member, New ArenaMemberPlace(ArenaMemberState.Qrt, member.BandMeters, 0L)) Then
                                wentQrt += 1
                            End If
                        ElseIf _rnd.NextDouble() < moveChance Then
                            Dim other = OtherBandFor(member, member.BandMeters)
                            ' Without another band, a member with a home band may instead start
                            ' running on its current band.
                            Dim fallback = If(member.HomeBandMeters > 0, ClassArenaBandPlan.ByMeters(member.BandMeters), Nothing)
                            If other IsNot Nothing Then
                                ' A 30% chance to start a run on the other band, never in
                                ' reference style, and only when MayStartRun allows it; otherwise
                                ' the member keeps searching there.
                                Dim startRun = _rnd.NextDouble() < 0.3 AndAlso Not referenceOnly AndAlso MayStartRun(member, other.Meters, False)
                                Dim place = If(startRun,
                                               New ArenaMemberPlace(ArenaMemberState.Running, other.Meters, FreeSpotOn(other)),
                                               New ArenaMemberPlace(ArenaMemberState.Searching, other.Meters, 0L))
                                If s.MoveFree(member, place) Then
                                    moved += 1
                                    If startRun Then
                                        addCount(other.Meters, 1)
                                    End If
                                End If
                            ElseIf fallback IsNot Nothing AndAlso _rnd.NextDouble() < 0.3 AndAlso
                                   MayStartRun(member, fallback.Meters, False) AndAlso
                                   s.MoveFree(member, New ArenaMemberPlace(ArenaMemberState.Running, fallback.Meters, FreeSpotOn(fallback))) Then
                                moved += 1
                                addCount(fallback.Meters, 1)
                            End If
                        End If
                End Select
            End If
        Next

        ' Other bands short of their runner target get up to three new runners.
        Dim started As Integer = 0
        ' Each other band short of its target gets at most three new runners per tick. A band at
        ' or over target gets none.
        If PopulatesOtherBands(cfg) Then
            Dim populate As New PopulateContext(Nothing)
            populate.Tracker = tracker
            populate.Conditions = _conditions
            Dim entryCtx As BandEntryContext = Nothing
            Dim otherCtx As OtherBandContext = Nothing
            For Each pair In targets
                entryCtx = New BandEntryContext(entryCtx)
                entryCtx.Tracker = populate
                entryCtx.MeterEntry = pair
                otherCtx = New OtherBandContext(otherCtx)
                otherCtx.Context = entryCtx
                otherCtx.Segment = ClassArenaBandPlan.ByMeters(otherCtx.Context.MeterEntry.Key)
                If otherCtx.Segment IsNot Nothing AndAlso otherCtx.Segment IsNot seg Then
                    Dim runningNow As Integer
                    otherCtx.Context.Tracker.Tracker.MeterCounts.TryGetValue(otherCtx.Context.MeterEntry.Key, runningNow)
                    For i = 1 To Math.Min(3, otherCtx.Context.MeterEntry.Value - runningNow)
                        Dim searching = s.FreeOn(otherCtx.Context.MeterEntry.Key, ArenaMemberState.Searching)
                        ' The run-start filter is bound once per band context and reused for each
                        ' of its attempts.
                        If otherCtx.Filter Is Nothing Then
                            otherCtx.Filter = New Func(Of ArenaStationMember, Boolean)(AddressOf otherCtx.PassesRunStart)
                        End If
                        Dim candidate = searching.FirstOrDefault(otherCtx.Filter)
                        ' A searching member that passes the filter is preferred; only when none
                        ' moves is a new data runner joined.
                        If candidate IsNot Nothing AndAlso
                           s.MoveFree(candidate, New ArenaMemberPlace(ArenaMemberState.Running, otherCtx.Context.MeterEntry.Key, FreeSpotOn(otherCtx.Segment))) Then
                            started += 1
                        ElseIf JoinDataRunner(s, cfg, otherCtx.Segment) Then
                            started += 1
                        End If
                    Next
                End If
            Next
        End If

        Dim hqOn = KeepHqOnEveryBand(cfg, s)

        ' New set runners on the user's band come on and run their lives.
        Dim cameOn As Integer = 0
        ' With a split DX side, no new runners are brought onto the user's band.
        If Not splitDx Then
            Dim newStations = MaterializeSetRunners(cfg)
            ' Without band conditions, up to three stations per tick are created directly toward
            ' BandStationCount.
            If _conditions Is Nothing Then
                For i = 1 To Math.Min(3, BandStationCount(cfg, seg) - band.Count)
                    Dim created = CreateBandStation(cfg)
                    band.Add(created)
                    newStations.Add(created)
                Next
            End If
            If newStations.Count > 0 Then
                Dim launch As New BandLaunchContext(Nothing)
                launch.BandContext = BuildBandContext(cfg)
                ' Falls back to the session token when there is no band token source.
                launch.Token = If(_bandCts IsNot Nothing, _bandCts.Token, _sessionCts.Token)
                Dim life As RunLifeContext = Nothing
                For Each newStation In newStations
                    life = New RunLifeContext(life)
                    life.Context = launch
                    life.Station = newStation
                    ' Each station's life runs as its own task and is not awaited, so the tick
                    ' returns at once. Each task gets its own context object, so it keeps its own
                    ' station.
                    Task.Run(New Func(Of Task)(AddressOf life.RunLife), life.Context.Token)
                Next
            End If
            cameOn = newStations.Count
        End If

        RefreshOtherBandSpots()
        ' Kept for LastSetTickMs. It covers the whole tick, including spot refresh, but not the
        ' log line.
        _lastSetTickMs = sw.Elapsed.TotalMilliseconds
        LogLine("··", String.Format("STATION SET: {0} MEMBERS — {1} RUN(S) ENDING ON {2}, {3} CAME ON; ", s.Count, leaving, seg.Label, cameOn) &
                      String.Format("OFF THE BAND {0} LEFT A FREQUENCY, {1} MOVED ON, {2} QRT, {3} STARTED CALLING, {4} QSOS BOOKED", leftFreq, moved, wentQrt, started, qsos) &
                      String.Format("{0} ({1:0} MS)", If(hqOn > 0, String.Format(", {0} HQ STATION(S) ON FOR THE BANDS' 1 IN 4", hqOn), ""), _lastSetTickMs))
    End Sub

    Friend ReadOnly Property LastSetTickMs As Double
        Get
            Return _lastSetTickMs
        End Get
    End Property

    Private ReadOnly Property LiveSerials As Boolean
        Get
            ' Serials are live whenever a set exists; the flag is passed to each CountQso call.
            Return _set IsNot Nothing
        End Get
    End Property

    Friend Function SentPersona(caller As ClassContestCaller) As QsoPersona
        Dim p = If(caller IsNot Nothing, caller.Persona, Nothing)
        ' The persona is returned as it is unless it is a set member whose positive sent serial
        ' differs from the serial it gave. In that case the result of WithSerial carries the
        ' serial actually sent.
        If p Is Nothing OrElse p.SetMember Is Nothing OrElse caller.SerialSent <= 0 OrElse p.SerialGiven = caller.SerialSent Then
            Return p
        End If
        Return p.WithSerial(caller.SerialSent)
    End Function

    ' Publishes the members running on the other allowed bands as spots.
    Private Sub RefreshOtherBandSpots()
        Dim spots = _spots
        If spots Is Nothing Then Return

        Dim s = _set
        Dim band = _band
        Dim cfg = _cfg
        Dim conditions = _conditions
        ' When any needed piece is missing, the other-band spots are cleared instead of left
        ' stale.
        If s Is Nothing OrElse band Is Nothing OrElse cfg Is Nothing OrElse conditions Is Nothing Then
            spots.SetOtherBands(Nothing)
            Return
        End If

        Dim ownMeters = band.Segment.Meters
        Dim allowed = AllowedBands(cfg)
        Dim list As New List(Of ArenaDxSpot)
        For Each member In s.Snapshot()
            ' Only running members on another allowed band with a frequency that lies inside that
            ' band's segment become spots.
            If member.State = ArenaMemberState.Running AndAlso member.BandMeters <> ownMeters AndAlso
               member.FrequencyHz > 0L AndAlso allowed.Contains(member.BandMeters) Then
                Dim entry = ClassArenaBandPlan.ByMeters(member.BandMeters)
                If entry IsNot Nothing AndAlso entry.Contains(member.FrequencyHz) Then
                    Dim path As ClassArenaPropagation.PathResult = Nothing
                    Dim flag As Boolean = False
                    Dim level = conditions.LevelAtUser(entry, member.Callsign, path, flag)
                    ' SNR comes from the signal level at the user plus the member's station dB. It
                    ' defaults to 10 when no level is known, and the spot never shows less than 3.
                    Dim snr = If(level.HasValue,
                                 ClassArenaClusterServer.SnrDbFor(ClassArenaPropagation.AmplitudeFor(level.Value + MemberStationDb(member.Persona, cfg, False))),
                                 10)
                    list.Add(New ArenaDxSpot(member.Callsign, member.FrequencyHz, member.SinceUtc, "", member.BandMeters,
                                             Math.Max(3, snr), member.Persona.Wpm, False))
                End If
            End If
        Next
        spots.SetOtherBands(list)
    End Sub

    Private Function IsOwnTxQueueEmpty() As Boolean
        Return _ownTxQueue.Count = 0
    End Function

#End Region

End Class
End Namespace
