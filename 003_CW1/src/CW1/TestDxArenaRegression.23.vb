' Regression checks for the contest arena, reaching private state through reflection helpers, so
' renaming those private members breaks the tests. The first test follows the Pile-Up 5NN band
' variant through board naming, personal-best sort rank, logged frequency, competition entry,
' caller placement on the VFO and the form's band switch. The second test keys an own call live
' and checks, for both audio sinks, that appending a suffix during playback delays completion. The
' engine fixture is torn down in Finally and the synchronization context is restored after the
' form is built.
Imports System.Reflection
Imports System.Threading

Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>
    ''' The band run of the Pile-Up 5NN: its own board, the VFO switch at every
    ''' contest, and the caller pool on the VFO frequency.
    ''' </summary>
    Private Async Function TestPileUp5nnBandAsync() As Task
        Dim style = ClassContestDefinition.Dxpedition()
        Check("Pile-Up 5NN boards: zero-beat as before, the band run its own board",
            ClassContestArenaEngine.BoardName(style, "", False) = "Pile-Up 5NN" AndAlso
            ClassContestArenaEngine.BoardName(style, "", True) = "Pile-Up 5NN · Band" AndAlso
            ClassContestArenaEngine.OnlineContestId(style, False) = "dxped" AndAlso
            ClassContestArenaEngine.OnlineContestId(style, True) = "dxped-band" AndAlso
            ClassContestArenaEngine.RankedContestIds.Contains("dxped-band"))

        ' GetMethod returns Nothing if the name or binding flags stop matching, and the Invoke in
        ' boardOf then throws.
        Dim rankMethod = GetType(ClassPersonalBestStore).GetMethod(
            "ArenaBoardSortRank", BindingFlags.Static Or BindingFlags.NonPublic)
        ' Each rank is converted to Long so the check below can compare boards with a strict
        ' chain: dxpeddx and wag, then dxped-band, cqww-band, wpx-band, wag-band.
        Dim boardOf As Func(Of String, Long) =
            Function(contestId As String) CLng(rankMethod.Invoke(Nothing, New Object() {contestId}))
        Check("Personal Best lists Pile-Up 5NN · Band after the zero-beat boards, " &
              "first of the band boards",
            boardOf("dxpeddx") < boardOf("dxped-band") AndAlso
            boardOf("wag") < boardOf("dxped-band") AndAlso
            boardOf("dxped-band") < boardOf("cqww-band") AndAlso
            boardOf("cqww-band") < boardOf("wpx-band") AndAlso
            boardOf("wpx-band") < boardOf("wag-band"))

        Dim engine = ContestExchangeFixture(
            New ControlledRouter() With {.CompleteNormally = True}, style)
        Try
            ' The engine's own config object is edited in place. ApplyCompetitionPreset runs last
            ' so it sees the mode, duration and band switch already set.
            Dim cfg = GetField(Of ContestArenaSessionConfig)(engine, "_cfg")
            cfg.Mode = ContestArenaMode.Competition
            cfg.DurationMinutes = 5
            cfg.BandEnabled = True
            cfg.ApplyCompetitionPreset()
            ' The 14,025,000 Hz VFO is the exact value the logged-frequency check compares
            ' against.
            Dim vfo = New ClassArenaVfo(14_025_000L, Nothing)
            SetField(engine, "_vfo", vfo)
            SetField(engine, "_scorer", New ClassContestScorer(style, Nothing))
            ' Index 0 assumes the fixture's pool already holds a caller. An empty list makes this
            ' throw.
            GetField(Of List(Of ClassContestCaller))(
                GetField(Of ClassContestCallerPool)(engine, "_pool"),
                "_callers")(0).State = ContestCallerState.Active

            Dim logged As QsoLogEntry = Nothing
            ' If LogManually never raises QsoLogged, logged stays Nothing and the check fails.
            AddHandler engine.QsoLogged,
                Sub(record) logged = record
            engine.LogManually(New QsoEntryFieldsSnapshot With {
                .Callsign = "HA1NA", .RstSent = "599", .RstRcvd = "589"})
            Check("Pile-Up 5NN on the band: the QSO is logged with the run frequency",
                logged IsNot Nothing AndAlso engine.LoggedFrequencyHz(logged) = 14_025_000L)

            Dim entry = engine.BuildCompetitionEntry(True)
            ' Category must match exactly, middle dots included. The JSON is checked by substring,
            ' with doubled quotes standing for literal quotes.
            Check($"Pile-Up 5NN on the band: its own board, beta, not published " &
                  $"({entry.Category})",
                entry.Category = "Pile-Up 5NN · Band · 5 min · Keyboard" AndAlso
                Not entry.OnlineEligible AndAlso
                entry.OnlineSettingsJson.Contains("""contest"":""dxped-band""") AndAlso
                entry.OnlineSettingsJson.Contains("""vfo"":true"))

            ' Clearing both the switch and the VFO gives the zero-beat entry from the same engine.
            cfg.BandEnabled = False
            SetField(engine, "_vfo", Nothing)
            Dim zeroBeat = engine.BuildCompetitionEntry(True)
            Check("switch off: the zero-beat Pile-Up 5NN board as before",
                zeroBeat.Category = "Pile-Up 5NN · 5 min · Keyboard" AndAlso
                zeroBeat.OnlineSettingsJson.Contains("""contest"":""dxped"""))
        Finally
            ' Runs even when a check or reflective call throws, so the fixture is always released.
            EndFixture(engine)
        End Try

        ' The extra contest caller: on the band run the caller calls the run
        ' station on the VFO frequency.
        Using bandAudio As New ClassContestBandAudio()
            Dim vfo = New ClassArenaVfo(14_031_500L, Nothing)
            Dim poolConfig As New ContestPoolConfig With {
                .Contest = style, .StyleId = style.Id, .UserCall = "DL2CC",
                .MaxVoices = 4, .SingleCalls = True,
                .Band = New ClassArenaBand(New Random(5), Nothing),
                .Vfo = vfo}
            ' The token is already cancelled, the callbacks do nothing, and every new caller gets
            ' the K1ABC persona.
            Dim pool = New ClassContestCallerPool(poolConfig, bandAudio, New CancellationToken(True),
                Function() Persona("K1ABC"),
                Sub(x) Return, Sub(x, y) Return, Sub(x, y) Return,
                Sub() Return, Sub() Return)
            pool.OnUserCq(True)
            Dim callers = GetField(Of List(Of ClassContestCaller))(pool, "_callers")
            ' The allowed spread is 300 Hz. A caller at 14,031,700 Hz (200 off) passes, while one
            ' at 14,031,900 Hz (400 off) fails.
            Check("Pile-Up 5NN on the band: a CQ brings the caller onto the VFO frequency",
                callers.Count = 1 AndAlso
                Math.Abs(callers(0).FrequencyHz - vfo.TxHz) <= 300L)
            pool.StopAll()
        End Using

        ' The switch: a FormContestArena offers it for Pile-Up 5NN.
        Dim previousContext = SynchronizationContext.Current
        Try
            Using cArena As New FormContestArena()
                ' Reading Handle creates the native combo box, so the SelectedIndex assignments
                ' below act on a live control.
                Dim unused = cArena.CmbStyle.Handle
                InvokePrivate(cArena, "PopulateCombos")
                Dim styles = GetField(Of List(Of QsoStyleDefinition))(cArena, "_styles")
                ' FindIndex gives -1 for a missing id, which clears the selection instead of
                ' failing here.
                cArena.CmbStyle.SelectedIndex = styles.FindIndex(
                    Function(st) st.Id = "dxped")
                Dim dxped = CBool(InvokePrivateResult(cArena, "StyleAllowsBand"))
                cArena.CmbStyle.SelectedIndex = styles.FindIndex(
                    Function(st) st.Id = "cqww")
                Dim cqww = CBool(InvokePrivateResult(cArena, "StyleAllowsBand"))
                Check("the VFO switch belongs to Pile-Up 5NN as to every contest",
                    dxped AndAlso cqww)
            End Using
        Finally
            ' The form can install its own context, so the caller's context is put back
            ' afterwards.
            SynchronizationContext.SetSynchronizationContext(previousContext)
        End Try
    End Function

    ''' <summary>The own call goes out char by char, live: typing extends the
    ''' marked end while the keyer plays (no flush before the suffix).</summary>
    Private Async Function TestLiveSuffixCompletionAsync() As Task
        For Each sink As QsoAudioSink In {QsoAudioSink.Pc, QsoAudioSink.Box}
            ' With a 30 WPM speed and a 50 ms turnaround, the timing in the delays below stays
            ' short.
            Dim keyer = New ClassQsoOwnTxKeyer() With {
                .Sink = sink, .Wpm = 30, .TurnaroundMsOverride = 50}
            ' A fake wave player and a no-op box command keep the test free of real audio and
            ' hardware.
            keyer.PcOutputFactory = Function() New ControlledWavePlayer()
            keyer.BoxSendCommand = Function(command) Task.CompletedTask
            Await keyer.StartAsync()
            ' Not awaited, so the call can be extended while "DL1" is still playing.
            Dim play = keyer.PlayMessageAsync("DL1", "DL1", Function() False)
            ' The 40 ms pause lets playback start before the suffix is added.
            Await Task.Delay(40)
            Check($"{sink} suffix appended while CALL is live",
                keyer.UpdateLiveCall("DL1ABC"))
            ' This waits the estimated length of "DL1" plus 80 ms. Without the appended suffix,
            ' play would already be complete.
            Await Task.Delay(ClassMorsePlayer.EstimatePlaybackDurationMs("DL1", 30, -1, False, False, True, False) + 80)
            Check($"{sink} appended suffix postpones send completion",
                Not play.IsCompleted)
            Dim label = $"{sink} full extended call completes normally"
            ' WaitAsync throws after 5 seconds. Its Boolean result must also be True.
            Check(label, Await play.WaitAsync(TimeSpan.FromSeconds(5)))
            ' The keyer is stopped before the loop starts the next sink.
            Await keyer.StopAsync()
        Next

    End Function

End Module

End Namespace
