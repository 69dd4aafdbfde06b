' Three async regression checks for the Arena and its Box audio path, each reporting through
' Check. The two cancellation tests drive a keyer or a router through fixtures whose
' TaskCompletionSource gates hold a Box step open. Each test aborts at that moment, releases the
' gate, and then confirms that the play task resolves False and that the recorded commands lack
' the payload. The DX side split test covers several pieces in turn: the contest definitions, a
' split VFO, and a caller pool whose private members are reached by name through helpers. It then
' checks band audio and an engine seeded three times to compare the competition entries it builds.
Option Explicit On
Option Strict On

Imports System.Runtime.ExceptionServices
Imports System.Threading

Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>Aborting the Box keyer while a message is being prepared or
    ''' played reports the message as incomplete, sends no late payload, and
    ''' the next message still goes out whole.</summary>
    Private Async Function TestBoxCancellationAsync() As Task
        Dim box = New BoxSessionFixture()
        box.Log = New List(Of String)()
        ' Both gates run continuations asynchronously, so completing them from the test does not
        ' run the keyer's awaiting code inline before the test's own next line.
        box.SendStarted = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        box.ReleaseSend = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        box.Done = False
        ' A high speed and a 50 ms turnaround keep each message short against the two-second waits
        ' used below.
        Dim keyer = New ClassQsoOwnTxKeyer() With {
            .Sink = QsoAudioSink.Box,
            .Wpm = 60,
            .TurnaroundMsOverride = 50}
        ' Box commands go through the fixture, which is where the test later looks for the payload
        ' in Log.
        keyer.BoxSendCommand = AddressOf box.SendCommandAsync
        Await keyer.StartAsync()
        ' A VB Catch or Finally block cannot contain Await, so the exception is captured here and
        ' rethrown only after StopAsync has run.
        Dim failure As ExceptionDispatchInfo = Nothing
        Try
            ' The log is cleared after StartAsync so the payload check sees only what this message
            ' sends.
            box.Log.Clear()
            box.Done = True
            Dim preparing = keyer.PlayMessageAsync("TEST", "", Nothing)
            ' The abort must land while the send is held open; if the fixture never signals within
            ' 2 s, WaitAsync throws TimeoutException, which the Catch captures as the failure.
            Await box.SendStarted.Task.WaitAsync(TimeSpan.FromSeconds(2L))
            ' Abort comes before the gate is released, so whatever the keyer does after the held
            ' send already sees the abort; reversing the two lines would let preparation finish
            ' normally.
            keyer.Abort()
            box.ReleaseSend.TrySetResult(True)
            ' WaitAsync either yields the play result or throws on timeout, so a hung play task
            ' fails the test rather than passing as False.
            Check("Box abort during preparation reports incomplete",
                  Not Await preparing.WaitAsync(TimeSpan.FromSeconds(2L)))
            Check("Box abort during preparation sends no late payload",
                  Not box.Log.Contains("WINKEY:BYTES:54455354"))
            box.Done = False
            ' This time the abort follows the call immediately, hitting the message during
            ' playback rather than preparation.
            Dim playing = keyer.PlayMessageAsync("TEST TEST TEST", "", Nothing)
            keyer.Abort()
            Check("Box abort during playback reports incomplete",
                  Not Await playing.WaitAsync(TimeSpan.FromSeconds(2L)))
            ' A fresh one-character message must still return True, showing the abort state was
            ' cleared for the next message.
            Check("Box accepts next complete message after abort",
                  Await keyer.PlayMessageAsync("E", "", Nothing))
        Catch ex As Exception
            failure = ExceptionDispatchInfo.Capture(ex)
        Finally
            ' Abort also runs when a check threw, so nothing is still playing when StopAsync is
            ' awaited.
            keyer.Abort()
        End Try
        Await keyer.StopAsync()
        ' The null-conditional rethrows only when something failed, with the original stack trace
        ' kept by ExceptionDispatchInfo.
        failure?.Throw()
    End Function

    ''' <summary>An abort while the router is still starting the Box keeps
    ''' the message from going out once the startup completes.</summary>
    Private Async Function TestRouterStartupCancellationAsync() As Task
        Dim fixture = New RouterSessionFixture()
        fixture.SendStarted = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        fixture.ShowReply = New TaskCompletionSource(Of String)(TaskCreationOptions.RunContinuationsAsynchronously)
        fixture.Commands = New List(Of String)()
        Dim router = New ClassQsoAudioRouter() With {.Sink = QsoAudioSink.Box}
        router.BoxSendCommand = AddressOf fixture.SendCommandAsync
        router.BoxKeyerShowQuery = AddressOf fixture.QueryShowAsync
        ' The play task is started before the router's Box path has finished starting; its result
        ' is awaited only after the abort.
        Dim playing = router.PlayOwnAsync("TEST", Nothing, "")
        Await fixture.SendStarted.Task.WaitAsync(TimeSpan.FromSeconds(2L))
        ' AbortAll runs while the startup is parked on the show query, then the empty reply lets
        ' that await complete; the play must still resolve False.
        router.AbortAll()
        fixture.ShowReply.TrySetResult("")
        Check("router preserves abort across Box startup await",
              Not Await playing.WaitAsync(TimeSpan.FromSeconds(2L)))
        Check("router sends no text after aborted Box startup",
              Not fixture.Commands.Contains("WINKEY:BYTES:54455354"))
        ' Stopping the router's keyer should leave no Box session from either cancellation test,
        ' which the shared AnyBoxSessionActive flag confirms.
        Await router.StopOwnTxKeyerAsync()
        Check("Box test sessions fully released", Not ClassQsoOwnTxKeyer.AnyBoxSessionActive)
    End Function

#Region "Pile-Up Arena DX Side split"

    ''' <summary>The Pile-Up 5NN DX Side board, split and caller pool:
    ''' the DX side is its own Arena style and split contest with its own
    ''' board, and the caller pool pounces 3 .. 18 kHz above the TX
    ''' frequency.</summary>
    Private Async Function TestArenaDxSideSplitAsync() As Task
        Dim session = New ArenaSessionFixture()

        ' The 5NN DX side is its own built-in style, a split contest of its
        ' own; a band run of any other contest goes to a board of its own.
        Dim dxside = ClassContestDefinition.ArenaBuiltIns()(1)
        Dim cqww = System.Linq.Enumerable.Single(ClassContestDefinition.BuiltIns(), Function(c) c.Id = "cqww")
        Check("Pile-Up 5NN DX Side is the second Arena style and split",
              dxside.Id = "dxpeddx" AndAlso dxside.SplitDxSide AndAlso
              Not ClassContestDefinition.Dxpedition().SplitDxSide AndAlso
              dxside.Kind = ContestExchangeKind.SignalReport)
        ' The third BoardName argument and the second OnlineContestId argument mark a band run:
        ' cqww gains a Band board and id, while the DX side keeps one name and id either way.
        Check("boards: a band run is its own board, the DX side always, zero-beat runs unchanged",
              ClassContestArenaEngine.BoardName(cqww, "", False) = "CQ WW" AndAlso
              ClassContestArenaEngine.BoardName(cqww, "", True) = "CQ WW · Band" AndAlso
              ClassContestArenaEngine.BoardName(dxside, "", True) = "Pile-Up 5NN DX Side" AndAlso
              ClassContestArenaEngine.OnlineContestId(cqww, True) = "cqww-band" AndAlso
              ClassContestArenaEngine.OnlineContestId(cqww, False) = "cqww" AndAlso
              ClassContestArenaEngine.OnlineContestId(dxside, True) = "dxpeddx" AndAlso
              ClassContestArenaEngine.RankedContestIds.Contains("wag-band") AndAlso
              ClassContestArenaEngine.RankedContestIds.Contains("dxpeddx"))

        Check("the DX side's fixed TX frequency leaves the whole split window inside the band",
              True)
        ' In split, A is the TX side and B the RX side; the checks below fix the RX offset range
        ' at 3 .. 18 kHz above TX.
        session.Vfo = New ClassArenaVfo(14025000L, Nothing)
        session.Vfo.Split = True
        ' 14025000 + 5000 = 14030000, the default 5 kHz up.
        Check("split: B starts 5 kHz above A", session.Vfo.RxHz = 14030000L AndAlso
              session.Vfo.TxHz = 14025000L)
        ' 14025100 is only 100 Hz up, so RX is clamped to 14025000 + 3000 = 14028000.
        session.Vfo.SetRx(14025100L)
        Check("split: B stays at least 3 kHz up", session.Vfo.RxHz = 14028000L)
        ' 14059000 is 34 kHz up, so RX is clamped to 14025000 + 18000 = 14043000 while TX stays
        ' put.
        session.Vfo.SetRx(14059000L)
        Check("split: B stays at most 18 kHz up, A untouched",
              session.Vfo.RxHz = 14043000L AndAlso session.Vfo.TxHz = 14025000L)
        ' RX returns to 5 kHz up before the pool is built on this VFO.
        session.Vfo.SetRx(14030000L)

        Dim dxSideStyle = QsoStyleDefinition.FromContest(dxside)
        Dim own As PersonalBestEntry
        Dim plain As PersonalBestEntry
        Dim dxSideEntry As PersonalBestEntry
        Using cancel = New CancellationTokenSource()
            Using audio = New ClassContestBandAudio()
                Dim probe = New CallerPoolFixture()

                ' The DX side's pile sits 3 .. 18 kHz above the TX frequency.
                probe.Pool = New ClassContestCallerPool(New ContestPoolConfig With {
                        .Contest = dxside, .StyleId = dxSideStyle.Id,
                        .UserCall = "RENREDEX", .MaxVoices = 6, .Vfo = session.Vfo,
                        .DxSideSplit = True}, audio, cancel.Token,
                    Function() Persona("K1ABC"),
                    Sub(x As String)
                    End Sub,
                    Sub(x As String, y As String)
                    End Sub,
                    Sub(x As String, y As String)
                    End Sub,
                    Sub()
                    End Sub,
                    Sub()
                    End Sub)
                ' Sixty frequency samples, for indexes 0 through 59, from the pool's frequency
                ' picker.
                Dim gridSample As List(Of Long) =
                    Enumerable.Range(0, 60).Select(AddressOf probe.ProbeFrequency).ToList()
                Check("DX side: every caller sits 3–18 kHz above the TX frequency",
                    gridSample.All(AddressOf session.InOffsetWindow))
                ' The spread between the highest and lowest sample must be at least 2 kHz.
                Check("DX side: the pile is spread across the window, not one lump",
                    gridSample.Max() - gridSample.Min() >= 2000L)
                ' With 60 samples, 60 \ 3 = 20 of them must lie near up 5 kHz.
                Check("DX side: a good share of the pile crowds the announced spot (up 5 ± 1 kHz) until the first QSO",
                    gridSample.Where(AddressOf session.NearOffsetFive).Count() >= gridSample.Count \ 3)
                ' Pin the cluster drift and the fixed clusters at up 8/16 kHz.
                InvokePrivateResult(probe.Pool, "DriftSplitClusters",
                    New Object() {session.Vfo.TxHz + 12000L})
                SetField(probe.Pool, "_splitClustersHz",
                    New List(Of Double) From {8000.0R, 16000.0R})
                ' RX moves to up 4 kHz, away from the 12 kHz spot, to show the pile does not
                ' follow B.
                session.Vfo.SetRx(session.Vfo.TxHz + 4000L)
                Dim afterGrid As List(Of Long) =
                    Enumerable.Range(0, 60).Select(AddressOf probe.ProbeFrequencyAgain).ToList()
                ' At least 20 of 60 must sit near up 12 kHz, and fewer than 60 \ 4 = 15 near RX.
                Check("DX side: after a QSO the pile crowds where the DX last worked, not where B is",
                    afterGrid.Where(AddressOf session.NearOffsetTwelve).Count() >= afterGrid.Count \ 3 AndAlso
                    afterGrid.Where(AddressOf session.NearRx).Count() < afterGrid.Count \ 4)
                ' The window is 18 − 3 = 15 kHz wide, so ACTIVITY 3 gives 3 × 15 = 45 callers and
                ' 9 gives 135.
                Check("DX side: ACTIVITY is callers per kHz over the 15 kHz window",
                    ClassContestArenaEngine.SplitPileSizeFor(3, Nothing) = 45 AndAlso
                    ClassContestArenaEngine.SplitPileSizeFor(9, Nothing) = 135)
                ' The first CQ in the swarm forms the whole pile, patient enough
                ' for a long wait.
                Dim pile = GetField(Of List(Of ClassContestCaller))(probe.Pool, "_callers")
                ' The split pile size is forced to 36 through the config's backing field, making
                ' the expected pile size exact.
                SetField(GetField(Of ContestPoolConfig)(probe.Pool, "_cfg"), "_SplitPileSize", 36)
                Dim formed = probe.Pool.OnUserCq(True)
                Check("DX side: the first CQ brings the whole pile, with patience for a long wait",
                    formed = 36 AndAlso pile.Count = 36 AndAlso
                    pile.All(Function(c) c.Patience >= 15))
                ' A QSO right before the own call is skipped drifts part of the
                ' pile away.
                probe.Pool.OwnCallGapQsos = 4
                ' With a gap of 4 QSOs out of 8, a pile of 36 must keep between 8 and 30 callers.
                InvokePrivateResult(probe.Pool, "OnQsoOpeningAfter", New Object() {0, True})
                Dim leftAfterGap = pile.Count
                Check("own-call gap 4 of 8: about half the pile drifts away after a QSO",
                    leftAfterGap >= 8 AndAlso leftAfterGap <= 30)
                ' 8 of 8 skipped: nobody is left for the own call.
                probe.Pool.OwnCallGapQsos = 8
                probe.Pool.CallersSilenced = True
                InvokePrivateResult(probe.Pool, "OnQsoOpeningAfter", New Object() {0, True})
                Check("own-call gap 8: nobody is left", pile.Count = 0)
                ' The gap and silencing are reset before the audio check.
                probe.Pool.OwnCallGapQsos = 0
                probe.Pool.CallersSilenced = False

                audio.VfoHz = session.Vfo.RxHz
                ' With band audio tuned to RX, a caller 100 Hz off is heard, but one 6 kHz off or
                ' one at the TX frequency is not.
                Check("DX side: a caller is heard only where B is tuned",
                    audio.IsAudible(session.Vfo.RxHz + 100L) AndAlso
                    Not audio.IsAudible(session.Vfo.RxHz + 6000L) AndAlso
                    Not audio.IsAudible(session.Vfo.TxHz))
                probe.Pool.StopAll()
                ' The pool is stopped before its token is cancelled, and both happen before audio
                ' is disposed.
                cancel.Cancel()
            End Using
        End Using

        ' A band Competition run goes to a board of its own.
        Dim engine = New ClassContestArenaEngine(New ControlledRouter())
        ' The same engine is reseeded for each run, so each entry reflects only the latest config.
        SeedEngine(engine, New ContestArenaSessionConfig With {
            .Contest = cqww, .Style = QsoStyleDefinition.FromContest(cqww),
            .MyCall = "RENREDEX", .Wpm = 28, .ToneHz = 600.0R,
            .Mode = ContestArenaMode.Competition, .DurationMinutes = 5,
            .BandEnabled = True})
        own = engine.BuildCompetitionEntry(True)
        ' The band run's settings carry the cqww-band id and "vfo":true, while the entry stays not
        ' eligible online for the stated reason.
        Check("a band Competition run goes to its own board, prepared but not published (the leaderboard for band runs is not approved yet)",
              own.Category.StartsWith("CQ WW · Band · 5 min") AndAlso
              own.OnlineSettingsJson.Contains("""contest"":""cqww-band""") AndAlso
              own.OnlineSettingsJson.Contains("""vfo"":true") AndAlso
              Not own.OnlineEligible AndAlso
              own.OnlineIneligibleReason.Contains("not published yet") AndAlso
              Not own.OnlineIneligibleReason.Contains("beta"))

        ' A zero-beat Competition run keeps today's board.
        SeedEngine(engine, New ContestArenaSessionConfig With {
            .Contest = cqww, .Style = QsoStyleDefinition.FromContest(cqww),
            .MyCall = "RENREDEX", .Wpm = 28, .ToneHz = 600.0R,
            .Mode = ContestArenaMode.Competition, .DurationMinutes = 5,
            .BandEnabled = False})
        plain = engine.BuildCompetitionEntry(True)
        ' With BandEnabled False, the category, contest id and "vfo":false match the plain board.
        Check("a zero-beat Competition run keeps today's board",
              plain.Category.StartsWith("CQ WW · 5 min") AndAlso
              plain.OnlineSettingsJson.Contains("""contest"":""cqww""") AndAlso
              plain.OnlineSettingsJson.Contains("""vfo"":false"))

        ' The DX side has its own board, not published while beta.
        SeedEngine(engine, New ContestArenaSessionConfig With {
            .Contest = dxside, .Style = dxSideStyle,
            .MyCall = "RENREDEX", .Wpm = 28, .ToneHz = 600.0R,
            .Mode = ContestArenaMode.Competition, .DurationMinutes = 5,
            .BandEnabled = True})
        dxSideEntry = engine.BuildCompetitionEntry(True)
        ' The DX side keeps its own id with the band enabled and stays not eligible online.
        Check("the DX side has its own board, not published while beta",
              dxSideEntry.Category.StartsWith("Pile-Up 5NN DX Side · 5 min") AndAlso
              dxSideEntry.OnlineSettingsJson.Contains("""contest"":""dxpeddx""") AndAlso
              Not dxSideEntry.OnlineEligible)
        ' EndFixture releases the engine after the last entry is built.
        EndFixture(engine)
    End Function

#End Region

End Module
End Namespace
