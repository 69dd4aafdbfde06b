Namespace CW1
Partial Module TestDxArenaRegression

    Private Async Function TestHfBandFollowsSunAsync() As Task
        Dim def = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww")
        Dim bands = ClassArenaBandPlan.ByMeters(10)
        Dim engine As New ClassContestArenaEngine(New ControlledRouter())
        Dim cfg As New ContestArenaSessionConfig With {
            .Contest = def,
            .Style = QsoStyleDefinition.FromContest(def),
            .MyCall = "RENREDEX", .MyLocator = "JN48", .MyLocatorTyped = True,
            .Wpm = 28, .ToneHz = 600, .Mode = ContestArenaMode.PileUp,
            .DurationMinutes = 0, .HeadlessAudio = True, .NoiseEnabled = False,
            .BandEnabled = True, .BandsEnabled = True, .BandMeters = 10,
            .Crowd = 9, .Activity = 3, .SunSetting = ClassArenaSolarService.SunSetting.Max,
            .TimeOverrideHour = 7, .TimeOverrideMonth = 1
        }
        Try
            Dim simNow As Date
            engine.StartSession(cfg)
            simNow = New Date(2027, 1, 15, 7, 0, 0, DateTimeKind.Utc)
            Dim uc = ClassArenaBandConditions.UserPoint("RENREDEX", "JN48", True)
            ' The lambda captures simNow itself, not its current value, so later assignments move
            ' this clock.
            Dim bc As New ClassArenaBandConditions(uc.Item2, uc.Item3,
                New ClassArenaClock(Nothing, Nothing, Function() simNow),
                ClassArenaSolarService.Current(ClassArenaSolarService.SunSetting.Max), True)
            ' Swaps in band conditions whose clock reads simNow, so each later assignment to
            ' simNow moves the propagation time the engine sees.
            TestDxArenaRegression.SetField(engine, "_conditions", bc)
            Dim preOpen = engine.Band.Count
            simNow = New Date(2027, 1, 15, 13, 0, 0, DateTimeKind.Utc)
            ' The band opening rate lets only a few new stations come on per follow
            ' step, so the band builds a little at a time instead of filling in at once.
            ' At MAX sun 10 m is open: a few per step for three steps
            engine.FollowSunOnce(cfg)
            Dim after1 = engine.Band.Count
            engine.FollowSunOnce(cfg)
            engine.FollowSunOnce(cfg)
            Dim after3 = engine.Band.Count
            ' Item1 above 0.15 also confirms the conditions report 10 m as open.
            Check($"10 m opens (MAX sun): {preOpen} stations at 07 UTC, {after1} after the first step at 13 UTC, {after3} after three (a few per step)",
                after1 > preOpen AndAlso
                (after1 - preOpen) <= 3 AndAlso
                after3 > after1 AndAlso
                bc.BandStats(bands).Item1 > 0.15)
            ' Sets every station's amplitude for 13 UTC first, so the strongest station is picked
            ' from levels on the open path.
            For Each s In engine.Band.Stations
                TestDxArenaRegression.InvokePrivate(engine, "FollowPath", New Object() {s})
            Next
            ' A station's level follows its path: strong at 13 UTC, weaker at 23 UTC
            Dim top = engine.Band.Stations.OrderByDescending(Function(st) st.Amplitude).First()
            Dim levelOpen = top.Amplitude
            simNow = New Date(2027, 1, 15, 23, 0, 0, DateTimeKind.Utc)
            TestDxArenaRegression.InvokePrivate(engine, "FollowPath", New Object() {top})
            Dim levelClosed = top.Amplitude
            Check($"a station's level follows its path: {ClassQsoContentGenerator.SMeter(levelOpen)} at 13 UTC, {ClassQsoContentGenerator.SMeter(levelClosed)} at 23 UTC",
                levelClosed < levelOpen)
            ' At 23 UTC the 10 m stations drop under the noise and leave after the
            ' next follow steps. Not every one: what the user works stays
            engine.FollowSunOnce(cfg)
            ' Date.MinValue means the station has not gone under the noise, so this counts only
            ' those that have.
            Dim belowNoise = engine.Band.Stations.Count(Function(s) s.ClosedSinceUtc <> Date.MinValue)
            ' Moves the clock on from 23:00 so time has passed since ClosedSinceUtc before the
            ' next step.
            simNow = simNow.AddMinutes(11)
            engine.FollowSunOnce(cfg)
            Dim leaving = engine.Band.Stations.Where(Function(s) TestDxArenaRegression.GetField(Of Boolean)(s, "_leaveRequested")).ToList()
            Check($"10 m closes at night: {belowNoise} of {engine.Band.Count} stations under the noise at 23:00, {leaving.Count} leaving at 23:11, none of them in a QSO",
                belowNoise > 0 AndAlso leaving.Count > 0 AndAlso leaving.All(Function(s) s.State <> ArenaBandStationState.UserQso))
        Finally
            ' Runs even when a step throws, so the session is always stopped.
            engine.StopSession()
        End Try
        Await Task.CompletedTask
    End Function

End Module
End Namespace
