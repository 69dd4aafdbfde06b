' Regression tests for how the contest arena engine ends a run and keeps its clock. Each test
' builds an engine around a ControlledRouter and seeds it with a session config. Reflection
' helpers (SetField, GetField, InvokePrivate) then backdate the start and deadline fields or
' inject a pool or scorer, so timing cases finish at once instead of waiting out real minutes.
' Results are read through public properties and the SessionSummaryReady event, each passed to
' Check with a description. Each test releases the engine at its end through EndFixture or by
' disposing the session cancellation source.
Option Strict On

Imports System.Reflection

Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>
    ''' Covers every pairing of 3, 5 and 10 minutes with the Competition, PileUp and SingleCalls
    ''' modes, nine runs in all. Each run forces the deadline to pass while a caller is active and a
    ''' send is in progress. A second loop then checks that StopSession decides completion from the
    ''' deadline alone.
    ''' </summary>
    Private Async Function TestHardDeadlineAsync() As Task
        For Each minutes As Integer In New Integer() {3, 5, 10}
            For Each mode As ContestArenaMode In New ContestArenaMode() {ContestArenaMode.Competition,
                                                                       ContestArenaMode.PileUp,
                                                                       ContestArenaMode.SingleCalls}
                ' Hold is set so the router keeps queued sends waiting. This leaves the AnswerCq
                ' send unfinished when the deadline fires.
                Dim router As New ControlledRouter With {.Hold = True, .CompleteNormally = True}
                Dim engine As New ClassContestArenaEngine(router)
                Dim contest As ClassContestDefinition = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "wag")
                Dim style As QsoStyleDefinition = QsoStyleDefinition.FromContest(contest)
                SeedEngine(engine, New ContestArenaSessionConfig With {
                    .Style = style,
                    .Contest = contest,
                    .Mode = mode,
                    .DurationMinutes = minutes,
                    .MyCall = "DL2CC",
                    .MyDok = "A24"})

                ' The pool gets an already-cancelled token and no-op callbacks, so it does nothing
                ' by itself. It is swapped into the engine, and one Active caller is then pushed
                ' straight into its private list. After expiry that list must be empty.
                Dim pool As New ClassContestCallerPool(
                    New ContestPoolConfig With {.Contest = contest},
                    GetField(Of ClassContestBandAudio)(engine, "_bandAudio"),
                    New Threading.CancellationToken(True),
                    Function() Persona("DL8LAS"), Sub(s) Return, Sub(a, b) Return, Sub(a, b) Return, Sub() Return, Sub() Return)
                SetField(engine, "_pool", pool)
                Dim callerPersona As QsoPersona = Persona("DV4JX")
                Dim callers As List(Of ClassContestCaller) = GetField(Of List(Of ClassContestCaller))(pool, "_callers")
                callers.Add(New ClassContestCaller(callerPersona,
                    New ClassQsoSimOperator(Nothing, callerPersona, style.Id, "DL2CC", QsoOperatorState.AnsweredCq, contest, True)) With {
                        .State = ContestCallerState.Active})

                Dim keys As QsoFunctionKeySet = ClassCwMessageMacros.GetDefaultKeySet(style, True)
                ' The AnswerCq task is deliberately not awaited, so it stays pending. Only the Tu
                ' send is awaited. Later checks expect exactly one abort and only "DV4JX" sent,
                ' meaning the exchange queued behind the call is dropped.
                Dim answer As Task = engine.SendFunctionKeyAsync(QsoStartActions.AnswerCq, keys, Fields("DV4JX"), Nothing)
                Await engine.SendFunctionKeyAsync(QsoStartActions.Tu, keys, Fields("DV4JX"), Nothing)

                ' Marks the router's own transmitter as busy, so the engine sees a transmission in
                ' progress when the deadline is hit.
                GetType(ClassQsoAudioRouter).GetField("_ownBusy",
                    BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(router, True)
                ' For 5 minutes, the deadline is 20 ms in the past and the start is 5 min 20 ms in
                ' the past. Start to deadline is then exactly the selected duration, which is the
                ' value SessionElapsed must freeze at.
                Dim expiredStart As DateTime = DateTime.UtcNow.AddMilliseconds(-20)
                SetField(engine, "_sessionStartUtc", expiredStart.AddMinutes(-minutes))
                SetField(engine, "_sessionDeadlineUtc", expiredStart)

                ' RunContinuationsAsynchronously stops the awaiting test code from running on the
                ' thread that raises the event. The counter catches a duplicate summary.
                Dim summaryTask As New TaskCompletionSource(Of List(Of String))(TaskCreationOptions.RunContinuationsAsynchronously)
                Dim summaries As Integer = 0

                AddHandler engine.SessionSummaryReady, Sub(lines)
                                                           summaries += 1
                                                           summaryTask.TrySetResult(lines)
                                                       End Sub

                Try
                    ' Both the public manual log and the private LogQso are tried before the
                    ' watcher runs. Past the deadline, neither may add to _sessionLog.
                    engine.LogManually(Fields("DV4JX"))
                    InvokePrivate(engine, "LogQso", New Object() {Fields("DV4JX")})
                    Check("expired run refuses manual and delayed log before watcher",
                          GetField(Of List(Of QsoLogEntry))(engine, "_sessionLog").Count = 0)

                    ' Starting the watch is what detects the expiry. The summary and the pending
                    ' answer task must each finish within two seconds, or WaitAsync throws a
                    ' TimeoutException and the Finally still runs.
                    InvokePrivate(engine, "StartRunWatch", New Object() {})
                    Dim summary As List(Of String) = Await summaryTask.Task.WaitAsync(TimeSpan.FromSeconds(2))
                    Await answer.WaitAsync(TimeSpan.FromSeconds(2))

                    Check($"{mode} {minutes} min stops with active caller and TX",
                          Not engine.IsRunning AndAlso engine.LastRunCompleted AndAlso callers.Count = 0)
                    Check("deadline cuts TX and discards the queued exchange",
                          router.AbortCount = 1 AndAlso
                          router.Messages.SequenceEqual({"DV4JX"}))
                    Check("completed run freezes at selected duration",
                          engine.SessionElapsed = TimeSpan.FromMinutes(minutes))
                    Check("expiry report is complete, never stopped early",
                          summary(0).StartsWith("RUN COMPLETE") AndAlso
                          Not summary.Any(Function(s) s.Contains("STOPPED BEFORE")))

                    ' A Stop that arrives after expiry must not raise a second summary or turn the
                    ' completed run into an early stop.
                    engine.StopSession()
                    Check("late Stop cannot duplicate or reclassify expiry",
                          summaries = 1 AndAlso engine.LastRunCompleted)
                Finally
                    EndFixture(engine)
                End Try
            Next
        Next
        ' With False the deadline is 30 s ahead, so Stop counts as early. With True it is 1 s
        ' behind, so Stop counts as completed.
        For Each expected As Boolean In {False, True}
            Dim engine As New ClassContestArenaEngine(New ControlledRouter())
            Dim contest As ClassContestDefinition = ClassContestDefinition.Dxpedition()
            SeedEngine(engine, New ContestArenaSessionConfig With {.Contest = contest, .Style = QsoStyleDefinition.FromContest(contest)})
            SetField(engine, "_sessionDeadlineUtc", DateTime.UtcNow.AddSeconds(If(expected, -1, 30)))
            engine.StopSession()
            Check("STOP classification follows actual deadline", engine.LastRunCompleted = expected)
            EndFixture(engine)
        Next
    End Function

    ''' <summary>
    ''' Checks the stop summary's duplicate, accuracy and rate lines for a contest backdated six
    ''' minutes. Entries are logged at 30 s and at 5 min.
    ''' </summary>
    Private Async Function TestContestRateSummaryAsync() As Task
        Dim engine As New ClassContestArenaEngine(New ControlledRouter())
        Check("contest clock is zero before starting", engine.SessionElapsed = TimeSpan.Zero)
        Dim contest As ClassContestDefinition = ClassContestDefinition.Dxpedition()
        SeedEngine(engine, New ContestArenaSessionConfig With {.Contest = contest, .Style = QsoStyleDefinition.FromContest(contest)})
        Dim start As DateTime = DateTime.UtcNow.AddMinutes(-6)
        SetField(engine, "_sessionStartUtc", start)
        ' The scorer shares the engine's start time, so its rate periods line up with the session
        ' clock.
        Dim scorer As New ClassContestScorer(contest, start)
        SetField(engine, "_scorer", scorer)
        Dim clean As New QsoLogEntry With {.Callsign = "DL2CC", .TrueCall = "DL2CC",
                                           .TimeUtc = start.AddSeconds(30), .HasTruth = True, .CallOk = True,
                                           .RstOk = True, .NameOk = True, .QthOk = True}
        Dim dirty As New QsoLogEntry With {.Callsign = "K1ABC", .TrueCall = "K1ABD",
                                           .TimeUtc = start.AddMinutes(5), .HasTruth = True, .CallOk = False,
                                           .RstOk = True, .NameOk = True, .QthOk = True}
        Dim log As List(Of QsoLogEntry) = GetField(Of List(Of QsoLogEntry))(engine, "_sessionLog")
        ' The clean entry is added twice, which makes one duplicate. That leaves two unique calls,
        ' and the dirty one has CallOk False. So the summary must show DUPES 1 and CLEAN 1/2
        ' (50%).
        For Each entry In {clean, clean, dirty}
            log.Add(entry)
            scorer.AddQso(entry)
        Next
        Dim summaries As New List(Of List(Of String))()
        AddHandler engine.SessionSummaryReady, Sub(lines) summaries.Add(lines)

        engine.StopSession()
        Dim rates As ClassContestRateStatistics = engine.RateStatistics
        Dim sessionElapsed As TimeSpan = engine.SessionElapsed
        Check("contest duration freezes at the actual Stop time",
              sessionElapsed = engine.LastSessionEndUtc - start)
        Check("summary reports unique clean accuracy and duplicates",
              summaries(0).Any(Function(line) line.Contains("DUPES 1") AndAlso line.Contains("CLEAN 1/2 (50")))
        Check("summary shows raw and clean averages and peak periods",
              summaries(0).Any(Function(line) line.Contains("CLEAN AVERAGE")) AndAlso
              summaries(0).Any(Function(line) line.Contains("BEST FULL MINUTE")))

        ' After 30 ms a second Stop must leave elapsed time, rate elapsed time and the summary
        ' count unchanged.
        Await Task.Delay(30)
        engine.StopSession()
        Check("repeated Stop cannot age rates or emit another summary",
              engine.SessionElapsed = sessionElapsed AndAlso engine.RateStatistics.Elapsed = rates.Elapsed AndAlso
              summaries.Count = 1)
        ' Disposes the cancellation source created when the engine was seeded.
        GetField(Of Threading.CancellationTokenSource)(engine, "_sessionCts").Dispose()
    End Function

    ''' <summary>
    ''' The same clock rules are checked for a plain QSO session using the "standard" style,
    ''' including reseeding the same engine.
    ''' </summary>
    Private Async Function TestSessionDurationAsync() As Task
        Dim engine As New ClassContestArenaEngine(New ControlledRouter())
        Check("QSO duration is zero before the first session", engine.SessionElapsed = TimeSpan.Zero)

        ' Before any seed, LastSessionEndUtc must still equal Nothing, which for a DateTime is its
        ' default value.
        engine.StopSession()
        Check("Stop before any session leaves duration and stop time unset",
              engine.SessionElapsed = TimeSpan.Zero AndAlso engine.LastSessionEndUtc = Nothing)

        SeedEngine(engine, New ContestArenaSessionConfig With {
            .Style = QsoStyleDefinition.BuiltInStyles().Single(Function(s) s.Id = "standard")})
        ' Backdating by 12 minutes means elapsed time must fall at 12 minutes or more and under 13
        ' while the session runs.
        Dim start As DateTime = DateTime.UtcNow.AddMinutes(-12)
        SetField(engine, "_sessionStartUtc", start)
        Check("running QSO duration reflects time spent training",
              engine.SessionElapsed >= TimeSpan.FromMinutes(12) AndAlso
              engine.SessionElapsed < TimeSpan.FromMinutes(13))

        Dim summaries As New List(Of List(Of String))()
        AddHandler engine.SessionSummaryReady, Sub(lines) summaries.Add(lines)
        engine.StopSession()
        Dim stopped As DateTime = engine.LastSessionEndUtc
        Dim sessionElapsed As TimeSpan = engine.SessionElapsed

        Check("stopped QSO duration uses the recorded stop time",
              sessionElapsed = stopped - start AndAlso sessionElapsed >= TimeSpan.FromMinutes(12))
        ' For an elapsed time of 12 min 7.4 s, Floor of TotalMinutes gives 12 and Seconds gives 7.
        ' The first summary line must then end with "IN 12M 07S".
        Dim expected As String = $"IN {CInt(Math.Floor(sessionElapsed.TotalMinutes))}M " &
            $"{sessionElapsed.Seconds:00}S"
        Check("QSO summary publishes the actual session duration",
              summaries.Count = 1 AndAlso summaries(0)(0).EndsWith(expected))

        Await Task.Delay(30)
        Check("stopped QSO clock stays frozen", engine.SessionElapsed = sessionElapsed)
        engine.StopSession()
        Check("repeated Stop preserves duration and emits no duplicate summary",
              engine.LastSessionEndUtc = stopped AndAlso engine.SessionElapsed = sessionElapsed AndAlso
              summaries.Count = 1)
        GetField(Of Threading.CancellationTokenSource)(engine, "_sessionCts").Dispose()

        ' Reseeding resets the start time, so the new session reads under one second and its Stop
        ' emits a second summary.
        SeedEngine(engine, New ContestArenaSessionConfig With {
            .Style = QsoStyleDefinition.BuiltInStyles().Single(Function(s) s.Id = "standard")})
        Check("a new QSO session starts a fresh duration", engine.SessionElapsed < TimeSpan.FromSeconds(1))
        engine.StopSession()
        Check("new QSO summary uses only the new session time",
              summaries.Count = 2 AndAlso engine.SessionElapsed < TimeSpan.FromSeconds(1))
        GetField(Of Threading.CancellationTokenSource)(engine, "_sessionCts").Dispose()
    End Function

End Module
End Namespace
