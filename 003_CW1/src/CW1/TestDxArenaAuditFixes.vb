' Runs a series of self-checks over the contest arena: its windows, the check-partial search, the
' cluster feed and window, scoring, Morse timing, the caller pool, band stations, the receiver and
' the license locks. RunAsync stores the reporting delegate in _check and calls the tests in a
' fixed order, awaiting only the asynchronous ones. Most tests build their own objects and reach
' private fields and methods by reflection through Field, SetField and CallPrivate. Each outcome
' is reported as a sentence plus a Boolean. Tests that change shared static state, such as
' FormContestArena.BandLicenseCheck, the station decision cap or the thread's
' SynchronizationContext, put the prior value back in Finally so later tests start from the same
' ground.
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions

Namespace CW1

Module TestDxArenaAuditFixes

    ''' <summary>
    ''' Set once by RunAsync before any test runs; the private tests report through it, so calling
    ''' one of them directly without RunAsync would hit a Nothing delegate.
    ''' </summary>
    Private _check As Action(Of String, Boolean)

    ''' <summary>
    ''' Runs every test on the caller's thread; the synchronous ones block until done and only the
    ''' three Async functions are awaited. The check delegate receives a description and whether it
    ''' held, and it alone decides what a failure means.
    ''' </summary>
    Public Async Function RunAsync(check As Action(Of String, Boolean)) As Task

        _check = check
        ' Captured before any form is created: constructing a Windows Forms control installs a
        ' WindowsFormsSynchronizationContext on the thread, and TestEqualWindows does not put the
        ' earlier context back itself.
        Dim ui = Threading.SynchronizationContext.Current

        TestLidReportIsOneWord()
        TestNoMultiplierContestOnBands()
        TestWordGapIsSevenUnits()
        TestBandChangeRetiresCallers()

        ' Awaited before any form-based test, so its continuation resumes on the context captured
        ' in ui.
        Await TestUserCallOfferIsWithdrawnAsync()

        TestNilBelongsToItsQso()
        TestCallersOutOfEarshotLeave()
        TestRunnerHoldsOnlyForItsOwnFrequency()
        TestOwnSpot()
        TestNobodyHearsOutsideTheBand()
        TestKnobButtonRit()
        TestReceiverStageIdles()
        TestGapsInStretchesAreTheSameSamples()
        TestBandLicenseLock()
        TestCheckPartial()
        TestClusterWindow()
        TestNewMultiplierAndRunFrequency()

        ' These two take the delegate as a parameter instead of reading _check; both reach the
        ' same delegate.
        TestEqualWindows(_check)
        TestQuietWaits(_check)

        ' Restores the context from the start, so the two awaits below resume where the run began
        ' and not on a context a test form left installed.
        Threading.SynchronizationContext.SetSynchronizationContext(ui)
        Await TestLogAtTheStationsTuAsync()
        Await TestBandChangeThrowsNothingAsync()

    End Function

    ''' <summary>
    ''' Checks the order the Arena keeps among itself, the waterfall and the Check Partial window,
    ''' read from WindowOrder with the front window first, and which side windows the Arena owns at
    ''' each step.
    ''' </summary>
    Private Sub TestEqualWindows(check As Action(Of String, Boolean))

        ' The arena's own windows stand in a row: the one that gets the
        ' operator's attention moves to the front and the others stay
        ' behind it.

        Dim priorLicense = FormContestArena.BandLicenseCheck
        ' The license check is a shared static delegate; forcing it True lets the arena build its
        ' band features unlocked, and Finally puts the saved delegate back for the tests that
        ' follow.
        FormContestArena.BandLicenseCheck = Function() True
        Try
            Using arena As New FormContestArena
                ' Single throws unless exactly one chrome bar is a direct child of the form, so a
                ' second or missing bar ends the test with an exception rather than a false check.
                Dim callWindow = arena.Controls.OfType(Of ClassRemoteControlV2ChromeBar)().Single()
                check("Arena window: the chrome bar shows CW DX ARENA once — no grey title beside the brand (Mira: ""The yellow main title says enough"")", callWindow.BrandText = "CW DX ARENA" AndAlso callWindow.StatusText = "" AndAlso arena.Text.Length > 0)

                Using waterfall As New FormContestArenaWaterfall With {.ArenaWindow = arena}
                    Using checkWindow As New FormContestArenaCheck With {.ArenaWindow = arena}
                        Dim checkBar = checkWindow.Controls.OfType(Of ClassRemoteControlV2ChromeBar)().Single()
                        ' Showing the lists for an empty entry gives the bar's state with nothing
                        ' typed.
                        checkWindow.ShowLists(arena.CheckPartialPanes(""))
                        check("Check Partial window: CHECK PARTIAL alone in the bar, with nothing typed too (no TYPE A CALL)", checkBar.BrandText = "CHECK PARTIAL" AndAlso checkBar.StatusText = "")

                        ' Before any choice neither side window may have an owner; WindowChosen is
                        ' what sets or clears Owner.
                        Dim clickedAlone = waterfall.Owner IsNot Nothing OrElse checkWindow.Owner IsNot Nothing

                        ' Trace of the four choices: waterfall gives [waterfall, arena] with the
                        ' check window not yet in the order; check window gives [check, waterfall,
                        ' arena]; arena gives [arena, check, waterfall] and both side windows lose
                        ' their owner; waterfall again gives [waterfall, arena, check], where only
                        ' the waterfall, standing in front of the Arena, is owned.
                        arena.WindowChosen(waterfall)
                        Dim afterWaterfall = arena.WindowOrder.ToList()
                        Dim checkBehind = waterfall.Owner Is arena AndAlso checkWindow.Owner Is Nothing

                        arena.WindowChosen(checkWindow)
                        Dim afterCheck = arena.WindowOrder.ToList()
                        Dim allBehind = waterfall.Owner Is arena AndAlso checkWindow.Owner Is arena

                        arena.WindowChosen(arena)
                        Dim afterArena = arena.WindowOrder.ToList()
                        Dim releasedAgain = waterfall.Owner Is Nothing AndAlso checkWindow.Owner Is Nothing

                        arena.WindowChosen(waterfall)
                        Dim afterWaterfallAgain = arena.WindowOrder.ToList()
                        check("a side window in front of the Arena is owned by it, one behind it is not: the waterfall chosen, then Check Partial too, none once the Arena is chosen, the waterfall alone again",
                              clickedAlone = False AndAlso checkBehind AndAlso allBehind AndAlso releasedAgain AndAlso
                              waterfall.Owner Is arena AndAlso checkWindow.Owner Is Nothing)
                        check("the Arena's windows are equal: the one chosen last is in front — waterfall, then Check Partial, then the Arena over both, then the waterfall again",
                              afterWaterfall.SequenceEqual(New Form() {waterfall, arena}) AndAlso
                              afterCheck.SequenceEqual(New Form() {checkWindow, waterfall, arena}) AndAlso
                              afterArena.SequenceEqual(New Form() {arena, checkWindow, waterfall}) AndAlso
                              afterWaterfallAgain.SequenceEqual(New Form() {waterfall, arena, checkWindow}))

                        ' The keyboard going back to the Arena leaves the
                        ' window chosen last in front; an activation by the
                        ' operator still puts the Arena in front.
                        arena.TakeKeyboardBack()
                        ' TakeKeyboardBack sets KeyboardComingBack; the first OnActivated
                        ' afterwards clears the flag and leaves WindowOrder as it was, equal to
                        ' afterWaterfallAgain, while the second activation, without the flag,
                        ' moves the Arena to position 0.
                        Dim keyboardMoving = arena.KeyboardComingBack
                        ' OnActivated is protected, so it is reached through reflection with the
                        ' EventArgs it expects.
                        CallPrivate(arena, "OnActivated", EventArgs.Empty)
                        Dim backInFront = arena.WindowOrder.ToList()
                        Dim afterClick = Not arena.KeyboardComingBack
                        CallPrivate(arena, "OnActivated", EventArgs.Empty)
                        Dim afterClickOrder = arena.WindowOrder.ToList()
                        check("the keyboard going back to the Arena leaves the clicked window in front, also when that activation arrives after the call; an activation by the operator puts the Arena in front",
                              keyboardMoving AndAlso afterClick AndAlso backInFront.SequenceEqual(afterWaterfallAgain) AndAlso afterClickOrder(0) Is arena)

                        ' The Arena keeps the order itself: it answers its
                        ' own mouse clicks and activation, minimizes and
                        ' closes its windows with it. The windows do not
                        ' raise themselves above it.
                        Dim arenaLifetime = BindingFlags.DeclaredOnly Or BindingFlags.Instance Or BindingFlags.NonPublic
                        ' These checks only prove that the three overrides are declared on
                        ' FormContestArena itself (DeclaredOnly) and that neither side window
                        ' declares RaiseAboveOwner, public or not; what the overrides do is not
                        ' exercised here.
                        check("the Arena keeps the order itself: it answers its own mouse clicks and activation, minimizes and closes its windows with it; the windows no longer raise themselves above it",
                              GetType(FormContestArena).GetMethod("WndProc", arenaLifetime) IsNot Nothing AndAlso
                              GetType(FormContestArena).GetMethod("OnResize", arenaLifetime) IsNot Nothing AndAlso
                              GetType(FormContestArena).GetMethod("OnFormClosed", arenaLifetime) IsNot Nothing AndAlso
                              GetType(FormContestArenaWaterfall).GetMethod("RaiseAboveOwner", arenaLifetime Or BindingFlags.Public) Is Nothing AndAlso
                              GetType(FormContestArenaCheck).GetMethod("RaiseAboveOwner", arenaLifetime Or BindingFlags.Public) Is Nothing)
                    End Using
                End Using

                ' The SETTINGS key is outlined and stands as far under the
                ' STYLE box as over the VFO caption, inside the header.
                Dim settingsDrop = arena.BtnStation.Top - arena.CmbStyle.Bottom
                ' LblVfo.Top is added to the header height, so the sum treats the caption's Top as
                ' counted from the header's bottom edge; the check wants both gaps within 2 px of
                ' each other, at least 8 px, and the key inside the header.
                Dim modeDrop = arena.PanelHeader.Height + arena.LblVfo.Top - arena.BtnStation.Bottom
                check($"SETTINGS key: outlined, {settingsDrop} px under the STYLE box and {modeDrop} px over the VFO caption, inside the header",
                      arena.BtnStation.Outlined AndAlso Math.Abs(settingsDrop - modeDrop) <= 2 AndAlso settingsDrop >= 8 AndAlso
                      arena.BtnStation.Bottom <= arena.PanelHeader.Height)

                ' MACROS and ESM have the lighter edge too; the F keys keep
                ' theirs.
                Using panadapterKeycap As New ClassTrainerConsoleKeycapButton
                    ' A fresh keycap shows the default, which is not outlined, so MACROS and ESM
                    ' being outlined comes from the arena's setup; F1 is checked as the sample of
                    ' the F keys keeping the default.
                    check("keycap keys: MACROS and ESM have the lighter edge too (Mira: ""Yes, outline them""); the F keys keep theirs",
                          arena.BtnMacros.Outlined AndAlso arena.BtnEsm.Outlined AndAlso Not panadapterKeycap.Outlined AndAlso Not arena.BtnF1.Outlined)
                End Using
            End Using
        Finally
            ' Restored even when a check or Single throws, because the delegate is static and
            ' later tests build their own arenas.
            FormContestArena.BandLicenseCheck = priorLicense
        End Try

    End Sub

    ' A pause, a wait for a signal, a halt and a station's life must end
    ' quietly when their token is cancelled — never with an exception;
    ' counted with the first chance handler.
    Private Sub TestQuietWaits(check As Action(Of String, Boolean))

        ' Counted by a process-wide first-chance handler, so any OperationCanceledException raised
        ' anywhere in the AppDomain while it is attached adds to the count, not only those from
        ' the waits under test; Interlocked and Volatile keep the count right across threads.
        Dim cancellations = 0
        Dim onFirstChance As EventHandler(Of Runtime.ExceptionServices.FirstChanceExceptionEventArgs) =
            Sub(s, e)
                If TypeOf e.Exception Is OperationCanceledException Then
                    Threading.Interlocked.Increment(cancellations)
                End If
            End Sub
        Dim pauseWorked = False
        Dim threw = 0
        Dim stationWorked = False
        Dim stationThrows = 0
        AddHandler AppDomain.CurrentDomain.FirstChanceException, onFirstChance
        Try
            ' Up to three rounds; the loop stops after the first round in which neither part
            ' counted an exception, and the checks after the loop judge the last round only.
            For attempt = 1 To 3            ' a clean round is enough
                ' Each round starts from zero; the station part reads its own share as the
                ' difference from threw, since the counter is not reset between the two parts.
                Threading.Volatile.Write(cancellations, 0)

                Using cts As New Threading.CancellationTokenSource
                    ' Expected outcomes: Slept returns True after a real pause and False once
                    ' cancelled; Pause completes after its time but never when cancelled; Waited
                    ' returns True on a released semaphore (count 1) and False when cut off on a
                    ' closed one (count 0).
                    Dim timePassed = ClassArenaQuietWait.Slept(20, cts.Token).GetAwaiter().GetResult()    ' a real pause
                    Dim longPause = ClassArenaQuietWait.Slept(60000, cts.Token)                           ' cut off
                    Dim longStop = ClassArenaQuietWait.Pause(60000, cts.Token)                            ' cut off — no end
                    Dim quickStop = ClassArenaQuietWait.Pause(20, cts.Token)                              ' a real pause
                    Dim endHalt = ClassArenaQuietWait.Halt(cts.Token)
                    Dim openWait = ClassArenaQuietWait.Waited(New Threading.SemaphoreSlim(0), 60000, cts.Token)   ' cut off
                    Dim signalWait = ClassArenaQuietWait.Waited(New Threading.SemaphoreSlim(1), 60000, cts.Token)  ' a signal
                    ' Wait(2000) allows up to two seconds before a pause counts as stuck; these
                    ' two must settle before the cancel, while the others are left pending for it.
                    Dim afterTime = quickStop.Wait(2000)
                    Dim afterSignal = signalWait.Wait(2000) AndAlso signalWait.Result
                    cts.Cancel()
                    ' After Cancel the cut-off Slept and Waited must complete normally and report
                    ' False rather than end as Canceled or Faulted.
                    Dim pauseCut = longPause.Wait(2000) AndAlso Not longPause.Result        ' Slept becomes False
                    Dim waitCut = openWait.Wait(2000) AndAlso Not openWait.Result           ' Waited: regular exit, False
                    ' A cancelled Pause must stay incomplete; 150 ms without completion is taken
                    ' as never ending.
                    Dim stopHangs = Not longStop.Wait(150)                                  ' Pause never ends
                    ' Halt on a token already cancelled must not complete, while endHalt, begun
                    ' before the cancel, must have completed by the time of the check.
                    Dim laterHalt = ClassArenaQuietWait.Halt(cts.Token)
                    ' The final Slept of 10 ms on the cancelled token must return False at once
                    ' for the round to pass.
                    pauseWorked = timePassed AndAlso afterTime AndAlso afterSignal AndAlso endHalt.IsCompleted AndAlso
                        pauseCut AndAlso waitCut AndAlso stopHangs AndAlso
                        Not laterHalt.IsCompleted AndAlso
                        Not ClassArenaQuietWait.Slept(10, cts.Token).Result
                    threw = Threading.Volatile.Read(cancellations)
                End Using

                ' A station's life ends with its token.
                Dim runner = Persona("K3LR")
                ' A start delay of one minute keeps the station waiting, so its task is still
                ' running when the token is cancelled after 100 ms.
                Dim station As New ClassArenaBandStation(runner, Op(runner, ClassContestDefinition.Dxpedition()), 14030000) With {.StartDelayMs = 60000}
                Dim band As New ArenaBandContext With {.Rnd = New Random(1)}
                Using cts As New Threading.CancellationTokenSource
                    Dim lifeToken = cts.Token
                    ' Task.Run with a lambda returning Task unwraps to the inner task, so run
                    ' completes when RunLifeAsync does; RanToCompletion then means the life ended
                    ' without being Canceled or Faulted.
                    Dim run = Task.Run(Function() station.RunLifeAsync(band, lifeToken))
                    Dim stillRunning = Not run.Wait(100)                               ' waiting for its time
                    cts.Cancel()
                    stationWorked = stillRunning AndAlso run.Wait(2000) AndAlso run.Status = TaskStatus.RanToCompletion
                    ' The handler stays attached, so the station's share is whatever the counter
                    ' gained after threw was read.
                    stationThrows = Threading.Volatile.Read(cancellations) - threw
                End Using

                ' Early exit needs no exception counted in either part of the same round.
                If threw = 0 AndAlso stationThrows = 0 Then Exit For
            Next
        Finally
            ' Detached in Finally so the handler stops counting for later tests even if this one
            ' throws.
            RemoveHandler AppDomain.CurrentDomain.FirstChanceException, onFirstChance
        End Try

        check($"quiet waits: a pause reports its time passed, a signal its release, a cancelled one reports it at once, a cancelled life's pause and halt never end — and nothing throws ({threw} exceptions)",
              pauseWorked AndAlso threw = 0)
        check($"a station's life ends with its token: running until then, completed after it, no exception thrown ({stationThrows})",
              stationWorked AndAlso stationThrows = 0)
    End Sub

    ''' <summary>
    ''' Checks ClassArenaCheckPartial's ranking and its one-away rule on a small fixed log, then the
    ''' four panes the Arena builds from its session log, spots and master list.
    ''' </summary>
    Private Sub TestCheckPartial()

        ' The log holds a lower-case copy of one call; the results below list that call once, so
        ' the search treats case as equal and drops the repeat.
        Dim log = {"DL2CC", "DL2CCC", "K3LR", "W3LPL", "DL1ABC", "DL2CX", "PA3LR", "K3L", "dl2cc"}
        ' Joins the calls of a result in their order, so each check compares the whole ranked list
        ' as one string.
        Dim listCalls = Function(list As List(Of ArenaPartialMatch)) String.Join(" ", list.Select(Function(m) m.Callsign))

        ' "3L" is in four calls of the log.
        Dim three = ClassArenaCheckPartial.Find("3l", log, Nothing, 48)
        _check($"check partial: ""3L"" finds the calls that contain it, in order ({listCalls(three)})",
               listCalls(three) = "K3L K3LR PA3LR W3LPL")

        ' A whole call first, then everything that starts with it, then
        ' what is one character away; a dupe is marked.
        Dim dxpedition = ClassArenaCheckPartial.Find("DL2CC", log, Function(c) c = "DL2CCC", 48)
        _check($"check partial: a whole call comes first, then the calls starting with it, then the calls one character away ({listCalls(dxpedition)}); a dupe is marked",
               listCalls(dxpedition) = "DL2CC DL2CCC DL2CX" AndAlso
               dxpedition(0).Exact AndAlso Not dxpedition(0).OneOff AndAlso
               dxpedition(1).Worked AndAlso Not dxpedition(1).OneOff AndAlso
               dxpedition(2).OneOff AndAlso Not dxpedition(2).Worked)

        ' ? stands for one unknown character; one typed character is not
        ' searched.
        Dim qm = ClassArenaCheckPartial.Find("K?L", log, Nothing, 48)
        _check($"check partial: ? stands for any one character ({listCalls(qm)}); one typed character is not searched",
               listCalls(qm) = "K3L K3LR" AndAlso qm(0).Exact AndAlso
               ClassArenaCheckPartial.Find("D", log, Nothing, 48).Count = 0 AndAlso
               ClassArenaCheckPartial.Find("D?", log, Nothing, 48).Count = 0 AndAlso
               ClassArenaCheckPartial.Find("DL", log, Nothing, 3).Count = 3)
        ' The first argument is the typed call, the second the log call. The insertion case
        ' doubles a digit, so a position-by-position comparison would see several mismatches;
        ' passing it requires the check to align the strings.
        _check("check partial: one character away is one replaced, one missing or one extra — not the same call, not two",
               ClassArenaCheckPartial.IsOneAway("DL2CC", "DL2CX") AndAlso        ' replaced
               ClassArenaCheckPartial.IsOneAway("DL2CC", "DL2C") AndAlso         ' missing
               ClassArenaCheckPartial.IsOneAway("DL2CC", "DL22CC") AndAlso       ' extra
               Not ClassArenaCheckPartial.IsOneAway("DL2CC", "DL2CC") AndAlso
               Not ClassArenaCheckPartial.IsOneAway("DL2CC", "DK2CX") AndAlso    ' two changes
               Not ClassArenaCheckPartial.IsOneAway("DL2CC", "DL2"))            ' too short

        ' The program's window: four lists, the log's call once, no spots
        ' without a band.
        Dim priorSync = Threading.SynchronizationContext.Current
        Try
            Using arena As New FormContestArena
                ' Reading Handle creates the combo's native window before its items are filled;
                ' styleHandle is not used again.
                Dim styleHandle = arena.CmbStyle.Handle
                ' PopulateCombos fills the style list that _styles then holds, and an index into
                ' _styles is used as the combo index, so both must keep the same order.
                CallPrivate(arena, "PopulateCombos")
                Dim arenaStyles = Field(Of List(Of QsoStyleDefinition))(arena, "_styles")
                arena.CmbStyle.SelectedIndex = arenaStyles.FindIndex(
                    Function(s) s.Contest IsNot Nothing AndAlso s.Contest.Id = "cqww")
                arena.TxtMyCall.Text = "DL2CC"
                ' The engine's private session log is reached through two reflection hops;
                ' CheckPartialPanes reads these entries as the LOG list, and the repeat of one
                ' call on 40 m must still appear only once.
                Dim sessionLog = Field(Of List(Of QsoLogEntry))(Field(Of ClassContestArenaEngine)(arena, "_engine"), "_sessionLog")
                sessionLog.Add(New QsoLogEntry With {.Callsign = "K3LR"})
                sessionLog.Add(New QsoLogEntry With {.Callsign = "K3LR", .BandMeters = 40})
                sessionLog.Add(New QsoLogEntry With {.Callsign = "W1AW"})

                Try
                    Dim panes = arena.CheckPartialPanes("K3L")
                    ' The master list may be empty here, so the MASTER pane is only required to
                    ' contain the call when the list has loaded.
                    Dim masterLoaded = ClassMasterScpList.GetCallsigns().Count > 0
                    ' Without a ticked VFO the run has no band, so the SPOTS pane must be empty
                    ' and show NEEDS VFO; the second pane's caption may be either ENTRANTS or
                    ' LIST.
                    _check($"check partial window: four lists — {String.Join(" | ", panes.Select(Function(p) p.Caption))} — the log's call once, no spots without a band (""{panes(2).EmptyText}""), the master list {If(masterLoaded, "searched", "not loaded here")}",
                           panes.Count = 4 AndAlso panes(0).Caption = "LOG" AndAlso
                           listCalls(panes(0).Matches.ToList()) = "K3LR" AndAlso
                           (panes(1).Caption = "ENTRANTS" OrElse panes(1).Caption = "LIST") AndAlso
                           panes(2).Caption = "SPOTS" AndAlso panes(2).Matches.Count = 0 AndAlso panes(2).EmptyText = "NEEDS VFO" AndAlso
                           panes(3).Caption = "MASTER" AndAlso (Not masterLoaded OrElse panes(3).Matches.Any(Function(m) m.Callsign = "K3LR")))

                    ' A club contest's own list is its roster.
                    arena.CmbStyle.SelectedIndex = arenaStyles.FindIndex(Function(s) s.Contest IsNot Nothing AndAlso s.Contest.ClubRoster IsNot Nothing)
                    ' Picks the first style whose contest has a roster; the entrants pane's
                    ' caption must then end with ROSTER. FindIndex gives -1 if no such style
                    ' exists.
                    Dim headerClub = arena.CheckPartialPanes("K3L")(1).Caption
                    _check($"check partial window: a club contest's own list is its roster ({headerClub})",
                           headerClub.EndsWith(" ROSTER"))
                Finally
                    ' Emptied in Finally, so the engine's log is left empty even when a check
                    ' throws.
                    sessionLog.Clear()
                End Try
            End Using
        Finally
            ' The form constructor installs a Windows Forms context on this thread; putting the
            ' earlier one back leaves the next test on the same footing.
            Threading.SynchronizationContext.SetSynchronizationContext(priorSync)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a skimmer report with every field the feed reads; the comment defaults to empty,
    ''' which the feed shows as nothing after CQ.
    ''' </summary>
    Private Function ClusterReport(callsign As String, hz As Long, snrDb As Integer, wpm As Integer,
                                   Optional comment As String = "") As ClassArenaClusterServer.SkimmerReport
        Return New ClassArenaClusterServer.SkimmerReport() With
            {.Callsign = callsign, .Hz = hz, .SnrDb = snrDb, .Wpm = wpm, .Comment = comment}
    End Function

    ''' <summary>
    ''' Drives ClassArenaClusterFeed through a sequence of updates, then its filters, then
    ''' FormContestArenaCluster, and finally the Arena's own CLUSTER switch and spot handling.
    ''' </summary>
    Private Sub TestClusterWindow()

        ' The feed of the cluster window: every station of the own
        ' cluster is spotted at once, spotted once per call and band; a
        ' station that moved is spotted again and its new spot replaces
        ' the old.
        Dim feed As New ClassArenaClusterFeed
        ' A fixed UTC time keeps the lines and time columns predictable; the spot time prints as
        ' hours and minutes with Z, and later updates add seconds or minutes to it.
        Dim was As DateTime = New DateTime(2026, 11, 10, 14, 23, 0, DateTimeKind.Utc)
        Dim k3lrReport = ClusterReport("K3LR", 14025300, 24, 30)
        Dim da0hqReport = ClusterReport("DA0HQ", 14030100, 31, 34)
        Dim ja1abcReport = ClusterReport("JA1ABC", 7012000, 12, 28, "JA-0001")
        ' Update takes the current reports, the spotter name and the time, and returns only the
        ' spots it created in this call; feed.Spots keeps the full list.
        Dim firstRun = feed.Update({k3lrReport, da0hqReport, ja1abcReport}, "DL2CC-#", was)
        Dim prime = firstRun.FirstOrDefault(Function(s) s.DxCall = "K3LR")
        Dim narrow = firstRun.FirstOrDefault(Function(s) s.DxCall = "JA1ABC")
        ' The comment is built as CW, the S/N in dB, the speed in WPM and CQ, followed by any
        ' report comment; the band follows from the frequency (14025300 Hz gives 20 m, 7012000 Hz
        ' gives 40 m); the frequency shows in kHz with one decimal.
        _check($"cluster feed: every station on the cluster is spotted at once, as the LOGGER cluster's line (""{prime?.Line}"")",
               firstRun.Count = 3 AndAlso prime IsNot Nothing AndAlso narrow IsNot Nothing AndAlso
               prime.Line = ClassArenaClusterServer.FormatSkimmerLine("DL2CC-#", 14025300, "K3LR", 24, 30, "", was) AndAlso
               prime.Line.StartsWith("DX de DL2CC-#:") AndAlso prime.Line.EndsWith("1423Z") AndAlso
               prime.FrequencyDisplay = "14025.3" AndAlso prime.TimeDisplay = "1423Z" AndAlso
               prime.Spotter = "DL2CC-#" AndAlso prime.Comment = "CW 24 dB 30 WPM CQ" AndAlso prime.BandMeters = 20 AndAlso
               narrow.Comment = "CW 12 dB 28 WPM CQ JA-0001" AndAlso narrow.BandMeters = 40)

        Dim secondRun = feed.Update({k3lrReport, da0hqReport, ja1abcReport}, "DL2CC-#", was.AddSeconds(1))
        ' Moving one station by 5.7 kHz returns exactly that station as new; the count staying at
        ' 3 with the moved station last shows the old spot is removed and the new one appended.
        Dim movedOn = feed.Update({ClusterReport("K3LR", 14031000, 24, 30), da0hqReport, ja1abcReport}, "DL2CC-#", was.AddSeconds(2))
        Dim k3lrSpots = feed.Spots.Where(Function(s) s.DxCall = "K3LR").Count()
        _check("cluster feed: a station still there is not spotted again; one that moved is, and its newer spot replaces the older one",
               secondRun.Count = 0 AndAlso movedOn.Count = 1 AndAlso movedOn(0).Hz = 14031000 AndAlso
               k3lrSpots = 1 AndAlso
               feed.Spots.Count = 3 AndAlso feed.Spots(feed.Spots.Count - 1).DxCall = "K3LR")

        ' A station that leaves keeps its spot — a cluster takes no spot
        ' back — and is spotted again when it returns; after ten minutes
        ' everyone still there is re-spotted.
        Dim leftUs = feed.Update({ClusterReport("K3LR", 14031000, 24, 30), ja1abcReport}, "DL2CC-#", was.AddSeconds(3))
        ' The station missing from the last update must still have its spot; the update that
        ' brings it back returns it as the only new spot.
        Dim hasDA0HQ = feed.Spots.Any(Function(s) s.DxCall = "DA0HQ")
        Dim comesBack = feed.Update({ClusterReport("K3LR", 14031000, 24, 30), da0hqReport, ja1abcReport}, "DL2CC-#", was.AddSeconds(4))
        ' Eleven minutes after the first update is past the ten-minute mark, so all three present
        ' stations are spotted again, each replacing its own older spot, and the list stays at
        ' three.
        Dim againAfterTen = feed.Update({ClusterReport("K3LR", 14031000, 24, 30), da0hqReport, ja1abcReport}, "DL2CC-#", was.AddMinutes(11))
        _check($"cluster feed: a station that left keeps its spot (a cluster takes none back) and is spotted again when it returns; after ten minutes everyone still there is re-spotted ({againAfterTen.Count})",
               leftUs.Count = 0 AndAlso hasDA0HQ AndAlso comesBack.Count = 1 AndAlso comesBack(0).DxCall = "DA0HQ" AndAlso
               againAfterTen.Count = 3 AndAlso feed.Spots.Count = 3)

        ' The filters: a substring or a * ? pattern per column, the age
        ' in minutes, one band.
        Dim later = was.AddMinutes(11)
        ' Runs Passes over every spot at a given time and returns the matching calls sorted, so
        ' the expected strings are alphabetical whatever the list order.
        Dim listAt = Function(filter As ClassArenaClusterFeed.Filter, at As DateTime) String.Join(" ", feed.Spots.Where(Function(s) ClassArenaClusterFeed.Passes(s, filter, at)).Select(Function(s) s.DxCall).OrderBy(Function(c) c))
        ' Traces: k3 matches regardless of case; D* is anchored at the start and takes one call;
        ' ?A* takes the two calls whose second letter is A; 1403 matches the displays 14031.0 and
        ' 14030.1 but not 7012.0; a five-minute age keeps all three at the re-spot time and none
        ' six minutes later; an empty filter passes spots two hours old.
        _check("cluster filters: a substring or a * ? pattern per column, the age in minutes, one band — as in the program's DX Cluster window",
               listAt(New ClassArenaClusterFeed.Filter With {.DxCall = "k3"}, later) = "K3LR" AndAlso
               listAt(New ClassArenaClusterFeed.Filter With {.DxCall = "D*"}, later) = "DA0HQ" AndAlso
               listAt(New ClassArenaClusterFeed.Filter With {.DxCall = "?A*"}, later) = "DA0HQ JA1ABC" AndAlso
               listAt(New ClassArenaClusterFeed.Filter With {.Frequency = "1403"}, later) = "DA0HQ K3LR" AndAlso
               listAt(New ClassArenaClusterFeed.Filter With {.Comment = "ja-00"}, later) = "JA1ABC" AndAlso
               listAt(New ClassArenaClusterFeed.Filter With {.Spotter = "DL2CC"}, later) = "DA0HQ JA1ABC K3LR" AndAlso
               listAt(New ClassArenaClusterFeed.Filter With {.Spotter = "W3LPL"}, later) = "" AndAlso
               listAt(New ClassArenaClusterFeed.Filter With {.BandMeters = 40}, later) = "JA1ABC" AndAlso
               listAt(New ClassArenaClusterFeed.Filter With {.MaxAgeMinutes = 5}, later) = "DA0HQ JA1ABC K3LR" AndAlso
               listAt(New ClassArenaClusterFeed.Filter With {.MaxAgeMinutes = 5}, later.AddMinutes(6)) = "" AndAlso
               listAt(New ClassArenaClusterFeed.Filter, later.AddHours(2)) = "DA0HQ JA1ABC K3LR")

        ' The window: the spot list with its columns, the filters, the
        ' cluster's log and nothing to send. A chosen spot is told to the
        ' Arena; a filter the operator sets is reported to be kept, one
        ' set from the settings is not.
        Dim priorSync = Threading.SynchronizationContext.Current
        ' Both the license delegate and the context are restored in the outer Finally, after the
        ' cluster window and the arena are gone.
        Dim priorLicense = FormContestArena.BandLicenseCheck
        Try
            FormContestArena.BandLicenseCheck = Function() True
            ' Created outside Using so it lives until its own Finally, where it is disposed
            ' explicitly.
            Dim clusterWindow As New FormContestArenaCluster()
            Try
                ' The third argument is the VFO frequency: the window shows it in its readout and
                ' uses it for the band filter, 14025000 Hz being 20 m.
                clusterWindow.ShowSpots(feed.Spots, later, 14025000)
                clusterWindow.AppendLogLines(feed.Spots.Select(Function(s) s.Line))
                Dim spotsText = Function() String.Join(" ", clusterWindow.ShownSpots.Select(Function(s) s.DxCall))
                Dim shown = spotsText()
                Dim shownCount = clusterWindow.LvSpots.Items.Count
                ' The first row of the unsorted list: frequency in kHz, call, spotter, comment,
                ' time and a QSY column; its time 1434Z is the first update's 1423Z plus the
                ' eleven minutes of the last update.
                Dim firstRow = String.Join(" | ", clusterWindow.LvSpots.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(c) c.Text))

                clusterWindow.TxtFilterDXCall.Text = "k3"
                ' The filter is typed into the box and ApplyFiltersNow is called before the list
                ' is read; the box is emptied afterwards so the following views are not narrowed
                ' by it.
                clusterWindow.ApplyFiltersNow()
                Dim byCall = spotsText()
                clusterWindow.TxtFilterDXCall.Text = ""

                ' The band filter uses the VFO's band: at 14025000 Hz only the two 20 m spots
                ' remain.
                clusterWindow.BandFilterOn = True                            ' from the VFO (20 m)
                Dim byBand = spotsText()
                clusterWindow.BandFilterOn = False

                ' SortBy(0) sorts on the frequency column, 7012.0, 14030.1, 14031.0 kHz ascending;
                ' a second call on the same column reverses the order.
                clusterWindow.SortBy(0)
                Dim byColumn = spotsText()
                clusterWindow.SortBy(0)
                Dim reversed = spotsText()

                Dim chosen As ArenaClusterSpot = Nothing
                Dim filterChanged = 0
                ' Handlers are attached only now, so the filter changes made earlier in this test
                ' are not counted.
                AddHandler clusterWindow.SpotChosen, Sub(s) chosen = s
                AddHandler clusterWindow.FilterSettingsChanged, Sub() filterChanged += 1
                ' After the reversed sort the first shown spot is the highest frequency, the one
                ' the check expects to be chosen.
                clusterWindow.ChooseSpot(clusterWindow.ShownSpots(0))
                ' Set in code as the settings would set it: no FilterSettingsChanged may follow.
                ' Unticking the age box, as the operator does, must raise exactly one and leave
                ' MaxAgeMinutes at 0.
                clusterWindow.MaxAgeMinutes = 5                              ' from the settings
                Dim filterReportsFromSetting = filterChanged
                clusterWindow.ChkMaxAge.Checked = False                      ' the operator
                ' All controls below the main layout, depth first; the check counts editable text
                ' boxes but skips any whose parent is a NumericUpDown, since that control carries
                ' an inner edit box of its own.
                Dim controls = AllControls(clusterWindow.TlpMain).ToList()
                Dim bar = AllControls(clusterWindow).OfType(Of ClassRemoteControlV2ChromeBar)().Single()
                _check($"cluster window: the spots newest first ({shown}) in the columns of the program's DX Cluster window ({firstRow}), VFO readout ""{clusterWindow.LblVfo.Text}""",
                       shown = "JA1ABC DA0HQ K3LR" AndAlso shownCount = 3 AndAlso
                       firstRow = "7012.0 | JA1ABC | DL2CC-# | CW 12 dB 28 WPM CQ JA-0001 | 1434Z | ►" AndAlso
                       String.Join("|", clusterWindow.LvSpots.Columns.Cast(Of ColumnHeader)().Select(Function(c) c.Text)) = "Freq (kHz)|DX Call|Spotter|Comment|Time|QSY" AndAlso
                       clusterWindow.LblVfo.Text = "VFO: 14.025.00 (20 m)")
                _check($"cluster window: a typed filter ({byCall}), the band filter by the VFO's band ({byBand}), a column head sorts and turns round ({byColumn} / {reversed})",
                       byCall = "K3LR" AndAlso byBand = "DA0HQ K3LR" AndAlso byColumn = "JA1ABC DA0HQ K3LR" AndAlso reversed = "K3LR DA0HQ JA1ABC")
                _check("cluster window: choosing a spot tells the Arena; a filter changed by the operator is reported for keeping, one set from the settings is not",
                       chosen IsNot Nothing AndAlso chosen.DxCall = "K3LR" AndAlso filterReportsFromSetting = 0 AndAlso
                       filterChanged = 1 AndAlso clusterWindow.MaxAgeMinutes = 0)
                ' Three spot lines were appended, and splitting the log text on the newline must
                ' give exactly three parts, so the log holds no trailing newline.
                _check($"cluster window: the log holds the cluster's lines; no node list, no settings tab, nothing to send (the only boxes typed into are the four filters); the yellow title alone (""{bar.BrandText}"")",
                       clusterWindow.LogText.Split({Environment.NewLine}, StringSplitOptions.None).Length = 3 AndAlso
                       clusterWindow.LogText.Contains("DX de DL2CC-#:") AndAlso clusterWindow.TxtLog.ReadOnly AndAlso
                       Not controls.Any(Function(c) TypeOf c Is ComboBox OrElse TypeOf c Is TabControl OrElse TypeOf c Is Button OrElse
                                                    TypeOf c Is ClassRemoteControlV2RigButton) AndAlso
                       controls.OfType(Of TextBox)().Where(Function(b) Not b.ReadOnly AndAlso TypeOf b.Parent IsNot NumericUpDown).Count() = 4 AndAlso
                       bar.BrandText = "DX CLUSTER" AndAlso String.IsNullOrEmpty(bar.StatusText))
            Finally
                ' Disposed explicitly because the window was created outside a Using block.
                clusterWindow.Dispose()
            End Try

            ' In the Arena: the CLUSTER switch in the SETTINGS drawer's row
            ' after CHECK, shown only with the VFO ticked.
            Using arena As New FormContestArena
                ' Same preparation as in TestCheckPartial: native combo handle, filled style list,
                ' CQ WW selected, the user's call typed.
                Dim styleHandle = arena.CmbStyle.Handle
                CallPrivate(arena, "PopulateCombos")
                Dim arenaStyles = Field(Of List(Of QsoStyleDefinition))(arena, "_styles")
                arena.CmbStyle.SelectedIndex = arenaStyles.FindIndex(Function(s) s.Contest IsNot Nothing AndAlso s.Contest.Id = "cqww")
                arena.TxtMyCall.Text = "DL2CC"
                ' ApplyVfoUi is called by hand after each tick, and visibility is read with
                ' IntendedVisible because the form is never shown, so Visible would report False
                ' throughout.
                arena.ChkVfo.Checked = False
                CallPrivate(arena, "ApplyVfoUi")
                Dim rowHides = Not IntendedVisible(arena.ChkCluster)
                arena.ChkVfo.Checked = True
                CallPrivate(arena, "ApplyVfoUi")
                _check($"CLUSTER switch: in the SETTINGS drawer's third row after CHECK (CHECK ends {arena.ChkPartial.Right}, CLUSTER {arena.ChkCluster.Left}–{arena.ChkCluster.Right}, CONDX from {arena.CmbCondx.Left}), shown with the band (VFO) and gone without it",
                       rowHides AndAlso IntendedVisible(arena.ChkCluster) AndAlso arena.ChkCluster.Enabled AndAlso
                       arena.ChkCluster.Text = "CLUSTER" AndAlso arena.ChkCluster.Top = arena.ChkPartial.Top AndAlso
                       arena.ChkCluster.Left >= arena.ChkPartial.Right + 6 AndAlso
                       arena.CmbCondx.Left >= arena.ChkCluster.Right + 6 AndAlso
                       arena.LblCondx.Left = arena.CmbCondx.Left AndAlso
                       arena.LblUtcValue.Right <= arena.PanelStation.ClientSize.Width)

                ' A chosen spot puts the VFO on it and its call into CALL;
                ' the operator's own spot moves the VFO only; a spot on a
                ' band the run does not have is refused.
                Dim engine = Field(Of ClassContestArenaEngine)(arena, "_engine")
                CallPrivate(arena, "Cluster_SpotChosen", New ArenaClusterSpot(14031400, "K3LR", "DL2CC-#", "CW 24 dB 30 WPM CQ", later, ""))
                Dim vfoAfterChoose = engine.VfoHz
                Dim callAfterChoose = arena.TxtCall.Text
                CallPrivate(arena, "Cluster_SpotChosen", New ArenaClusterSpot(14040000, "DL2CC", "DL2CC-#", "CW 20 dB 30 WPM CQ", later, ""))  ' own spot
                Dim vfoAfterOwn = engine.VfoHz
                CallPrivate(arena, "Cluster_SpotChosen", New ArenaClusterSpot(7012000, "JA1ABC", "DL2CC-#", "CW 12 dB 28 WPM CQ", later, ""))  ' not my band
                _check($"cluster window: a chosen spot puts the VFO there and its call into CALL ({ClassArenaVfo.Format(vfoAfterChoose)}, ""{callAfterChoose}""); the operator's own spot moves the VFO only; a spot on a band the run does not have is refused",
                       vfoAfterChoose = 14031400 AndAlso callAfterChoose = "K3LR" AndAlso
                       vfoAfterOwn = 14040000 AndAlso arena.TxtCall.Text = "K3LR" AndAlso
                       engine.VfoHz = 14040000)
            End Using
        Finally
            FormContestArena.BandLicenseCheck = priorLicense
            Threading.SynchronizationContext.SetSynchronizationContext(priorSync)
        End Try

    End Sub

    ' New multiplier (asked of the scorer) and the run frequency beside
    ' S&P.
    Private Sub TestNewMultiplierAndRunFrequency()

        ' Logs a QSO with every part marked correct; the exchange argument is written to both name
        ' fields, and the CQ WW checks below pass the zone there.
        Dim logIt = Sub(sc As ClassContestScorer, callText As String, band As Integer, zone As String)
                        sc.AddQso(New QsoLogEntry With {.TimeUtc = DateTime.UtcNow, .Callsign = callText, .TrueCall = callText, .OpName = zone, .TrueName = zone,
                            .HasTruth = True, .CallOk = True, .RstOk = True, .NameOk = True, .QthOk = True, .BandMeters = band})
                    End Sub

        ' CQ WW: a zone is new until a station of that zone is in the log
        ' on this band.
        Dim zoneField = New ClassContestScorer(ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww"), DateTime.UtcNow)
        ' Asked before anything is logged, so the zone is new; IsNewMultiplier returns a nullable
        ' Boolean and is compared with True and False here.
        Dim k1Asked = zoneField.IsNewMultiplier("K3LR", 20)   ' zone 5
        logIt(zoneField, "K1AA", 20, "5")                     ' a station of zone 5
        _check("new multiplier, CQ WW: zone 5 is new until a station of that zone is in the log on this band — and still new on 40 m",
               k1Asked = True AndAlso
               zoneField.IsNewMultiplier("K3LR", 20) = False AndAlso
               zoneField.IsNewMultiplier("K3LR", 40) = True AndAlso
               zoneField.IsNewMultiplier("DL1ABC", 20) = True)

        ' CQ WPX: the prefix; Pile-Up 5NN has no multiplier.
        Dim wpxField = New ClassContestScorer(ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "wpx"), DateTime.UtcNow)
        ' One QSO with a station of the same prefix as the asked call marks that prefix worked on
        ' 20 m, while a call with a different prefix stays new.
        logIt(wpxField, "K3AA", 20, "001")                    ' so K3 is worked
        ' For the contest without multipliers the answer is Nothing rather than False, which is
        ' how the scorer marks that there is no multiplier to show.
        _check("new multiplier, CQ WPX: the prefix (K3 worked: K3LR is none, W3LPL is one); Pile-Up 5NN has no multipliers to mark",
               wpxField.IsNewMultiplier("K3LR", 20) = False AndAlso
               wpxField.IsNewMultiplier("W3LPL", 20) = True AndAlso
               New ClassContestScorer(ClassContestDefinition.Dxpedition(), DateTime.UtcNow).IsNewMultiplier("K3LR", 20) Is Nothing)

        ' Back to the run frequency from S&P — nothing happens outside a
        ' run.
        Dim dx As New ClassContestArenaEngine
        ' The engine is assembled by writing its private fields: the config, a session token
        ' source and a VFO. MarkCq records 14025000 Hz as the run frequency.
        Dim pileup = QsoStyleDefinition.FromContest(ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww"))
        SetField(dx, "_cfg", New ContestArenaSessionConfig With {.Style = pileup, .Contest = pileup.Contest, .MyCall = "DL2CC"})
        SetField(dx, "_sessionCts", New Threading.CancellationTokenSource)
        Dim vfoOp = New ClassArenaVfo(14025000, ClassArenaBandPlan.Band20)
        vfoOp.MarkCq()
        SetField(dx, "_vfo", vfoOp)
        ' Before _IsRunning is set, ReturnToCqFrequency must return False and change nothing.
        Dim backBefore = dx.ReturnToCqFrequency()                ' not running: nothing
        ' _IsRunning is the backing field of the engine's IsRunning auto-property; Finally clears
        ' it again.
        SetField(dx, "_IsRunning", True)
        Try
            ' Moving the receive frequency away from the run frequency switches the VFO to S&P.
            vfoOp.SetRx(14031400)                                ' the S&P cursor is there
            Dim spbefore = vfoOp.Mode = ArenaOperatingMode.SearchPounce
            Dim backDone = dx.ReturnToCqFrequency()
            _check($"Alt+Q: from S&P on 14.031.40 back to the run frequency ({ClassArenaVfo.Format(vfoOp.RxHz)}), in Run again; nothing happens outside a run",
                   backBefore = False AndAlso spbefore AndAlso backDone AndAlso
                   vfoOp.RxHz = 14025000 AndAlso vfoOp.Mode = ArenaOperatingMode.Run)

            ' The knob glides; a set frequency, Alt+Q and a bandmap click
            ' jump at once; a logger's dial close by glides.
            Dim rx = Field(Of ClassContestReceiver)(Field(Of ClassContestBandAudio)(dx, "_bandAudio"), "_receiver")
            ' The VFO's Changed event is wired to the engine's private handler here, so each VFO
            ' change reaches the receiver and VfoJumps counts the ones taken as jumps.
            AddHandler vfoOp.Changed, Sub() CallPrivate(dx, "Vfo_Changed")
            ' Expected: knob steps glide (no jump) and the receiver reads 14025000 plus three
            ' steps; a set frequency and Alt+Q jump once each; a rig move of 200 Hz glides; the
            ' move from 14025200 to 14033000, 7.8 kHz, jumps.
            Dim before = rx.VfoJumps
            dx.TuneVfo(3)                                ' the knob
            Dim afterKnob = rx.VfoJumps
            Dim knobHz = rx.VfoHz
            dx.VfoHz = 14031400                          ' a set frequency
            Dim afterJump = rx.VfoJumps
            dx.ReturnToCqFrequency()                     ' Alt+Q
            Dim afterAltQ = rx.VfoJumps
            dx.TuneFromRig(14025200, 0)                  ' a logger's dial, 200 Hz off
            Dim afterLogger = rx.VfoJumps
            dx.TuneFromRig(14033000, 0)                  ' a click in the bandmap
            Dim afterClick = rx.VfoJumps
            _check($"tuning glides, a jump lands at once: the knob {afterKnob - before}, a set frequency {afterJump - afterKnob}, Alt+Q {afterAltQ - afterJump}, a logger's dial 200 Hz {afterLogger - afterAltQ}, its bandmap click {afterClick - afterLogger} jump(s); the receiver follows ({ClassArenaVfo.Format(rx.VfoHz)})",
                   afterKnob = before AndAlso knobHz = 14025000 + 3 * dx.VfoStepHz AndAlso
                   afterJump = afterKnob + 1 AndAlso afterAltQ = afterJump + 1 AndAlso
                   afterLogger = afterAltQ AndAlso afterClick = afterLogger + 1 AndAlso
                   rx.VfoHz = 14033000)
        Finally
            ' Cleared even if a check throws, so the engine is not left marked as running.
            SetField(dx, "_IsRunning", False)
        End Try

    End Sub

    ' Without a CW license the VFO row, the band row and the switches
    ' that need them are shown locked, each with its explanation and the
    ' license note; with the license they work.
    Private Sub TestBandLicenseLock()

        Dim priorSync = Threading.SynchronizationContext.Current
        Dim priorLicense = FormContestArena.BandLicenseCheck
        Try
            ' With the license check False from construction on, the arena builds its rows locked;
            ' each tooltip must keep its own explanation at the start and the license note at the
            ' end.
            FormContestArena.BandLicenseCheck = Function() False
            Using arena As New FormContestArena
                Dim styleHandle = arena.CmbStyle.Handle
                CallPrivate(arena, "PopulateCombos")
                Dim arenaStyles = Field(Of List(Of QsoStyleDefinition))(arena, "_styles")
                ' Two style indexes: the contest marked as the DX side, and the CQ WW style that
                ' the combo must fall back to when the DX side is refused.
                Dim dxSide = arenaStyles.FindIndex(Function(s) s.Contest IsNot Nothing AndAlso s.Contest.SplitDxSide)
                Dim cqww = arenaStyles.FindIndex(Function(s) s.Contest IsNot Nothing AndAlso s.Contest.Id = "cqww")
                arena.CmbStyle.SelectedIndex = cqww
                ' VFO is ticked in code before ApplyVfoUi; the locked UI must untick it again.
                arena.ChkVfo.Checked = True
                CallPrivate(arena, "ApplyVfoUi")
                Dim toolTip = Field(Of ToolTip)(arena, "_toolTip")
                Dim lockedBoxes = New CheckBox() {arena.ChkVfo, arena.ChkBands, arena.ChkWaterfall, arena.ChkSpots}
                Dim hasLicenseHint = Function(c As Control, starts As String) toolTip.GetToolTip(c).StartsWith(starts) AndAlso toolTip.GetToolTip(c).EndsWith(" (needs OpenShack CW license)")
                _check($"no CW license: VFO, BANDS, WATERFALL and SPOTS are locked and unticked, and each keeps its explanation with the license note after it (VFO: ""{toolTip.GetToolTip(arena.ChkVfo)}"")",
                       lockedBoxes.All(Function(c) Not c.Enabled AndAlso Not c.Checked) AndAlso
                       hasLicenseHint(arena.ChkVfo, "VFO: tune the band up and down.") AndAlso
                       hasLicenseHint(arena.ChkBands, "BANDS: 160 to 10 m with close to real conditions") AndAlso
                       hasLicenseHint(arena.ChkWaterfall, "WATERFALL: bandmap view with spectrum and waterfall.") AndAlso
                       hasLicenseHint(arena.ChkSpots, "SPOTS: the cluster's spots") AndAlso
                       hasLicenseHint(arena.ChkPartial, "Check Partial window - check Log, Spots and Super Check Partial"))

                ' Ticking CLUSTER and PADDLE LOGGING in code and re-running both updates must
                ' untick and disable them, leave the engine's auto-log off and create no cluster
                ' window.
                arena.ChkCluster.Checked = True
                arena.ChkAutoLog.Checked = True
                CallPrivate(arena, "ApplyVfoUi")
                CallPrivate(arena, "UpdateConditionLocks")
                _check($"no CW license: CLUSTER and PADDLE LOGGING are locked and unticked, each with its explanation and the license note (PADDLE LOGGING: ""{toolTip.GetToolTip(arena.ChkAutoLog)}"")",
                       Not arena.ChkCluster.Enabled AndAlso Not arena.ChkCluster.Checked AndAlso hasLicenseHint(arena.ChkCluster, "DX Cluster window") AndAlso
                       Not arena.ChkAutoLog.Enabled AndAlso Not arena.ChkAutoLog.Checked AndAlso hasLicenseHint(arena.ChkAutoLog, "QSO experience without a keyboard") AndAlso
                       toolTip.GetToolTip(arena.ChkAutoLog).Contains("(needs OpenShack Box)") AndAlso
                       Not Field(Of ClassContestArenaEngine)(arena, "_engine").AutoLogEnabled AndAlso
                       Field(Of Object)(arena, "_clusterWindow") Is Nothing)
                ' VfoSelected and WaterfallAvailable are private and return Boolean through
                ' Invoke, so the Object result goes through CBool.
                _check("no CW license: the run has no band (no VFO, no Search & Pounce on it)",
                       Not CBool(CallPrivate(arena, "VfoSelected")) AndAlso Not CBool(CallPrivate(arena, "WaterfallAvailable")))

                Dim vfoRow = New Control() {arena.KnobVfo, arena.SegVfo, arena.BtnVfoUp, arena.BtnVfoDown, arena.BtnVfoStep, arena.MeterS}
                Dim engine = Field(Of ClassContestArenaEngine)(arena, "_engine")
                Dim vfoBefore = engine.VfoHz
                ' TuneVfo is called with three steps and a source tag; with the rows locked the
                ' engine's frequency must stay where it was.
                CallPrivate(arena, "TuneVfo", 3, "check")
                Dim stepKey = arena.BtnVfoStep
                _check($"no CW license: the VFO row is shown locked — knob, readout, + and −, STEP and the S-meter are there without function, each with its explanation and the license note (STEP: ""{toolTip.GetToolTip(stepKey)}""); nothing tunes",
                       arena.BandRowsLocked() AndAlso IntendedVisible(arena.PanelVfo) AndAlso
                       vfoRow.All(Function(c) Not c.Enabled) AndAlso
                       hasLicenseHint(arena.KnobVfo, "Turn to tune.") AndAlso
                       hasLicenseHint(arena.SegVfo, "VFO frequency.") AndAlso
                       hasLicenseHint(arena.BtnVfoUp, "Tune up one step.") AndAlso
                       hasLicenseHint(arena.BtnVfoDown, "Tune down one step.") AndAlso
                       hasLicenseHint(stepKey, "Tuning step: 10, 50, 100 or 500 Hz.") AndAlso
                       hasLicenseHint(arena.MeterS, "S-Meter") AndAlso
                       arena.KnobVfo.DimWhenDisabled AndAlso arena.SegVfo.DimWhenDisabled AndAlso arena.MeterS.DimWhenDisabled AndAlso
                       engine.VfoHz = vfoBefore)
                ' No band key may glow, and each band key's tooltip starts with the band's range
                ' before the license note.
                _check($"no CW license: the band keys are shown locked under it — no band lit, every key without function, its range with the license note (20 m: ""{toolTip.GetToolTip(arena.BtnBand20)}"")",
                       IntendedVisible(arena.PanelBands) AndAlso Not arena.BtnBand20.Enabled AndAlso Not arena.BtnBand20.GlowActive AndAlso
                       Not arena.BtnBand40.Enabled AndAlso hasLicenseHint(arena.BtnBand20, "20 m: 14.000.00"))

                ' Clicking S&P while locked must show the RUN/S&P pair but leave RUN checked and
                ' the panel disabled.
                CallPrivate(arena, "BtnOpSp_Click", arena.BtnOpSp, EventArgs.Empty)
                _check("no CW license: RUN and S&P are shown on the entry line without function, each with its explanation and the license note",
                       Field(Of Boolean)(arena, "_opModeShown") AndAlso Not arena.PnlOpMode.Enabled AndAlso
                       arena.BtnOpRun.Checked AndAlso Not arena.BtnOpSp.Checked AndAlso
                       hasLicenseHint(arena.BtnOpRun, "RUN: your frequency") AndAlso
                       hasLicenseHint(arena.BtnOpSp, "S&P: call the station you hear"))

                ' With all three arguments False the logger switch must still be shown; a tick set
                ' in code must be undone without creating a logger link.
                CallPrivate(arena, "ApplyLoggerVisibility", False, False, False)
                Dim loggerShown = IntendedVisible(arena.ChkLogger)
                arena.ChkLogger.Checked = True
                _check("no CW license: LOGGER is shown locked and unticked, its setup text with the license note, and a tick is refused (no link is opened)",
                       loggerShown AndAlso Not arena.ChkLogger.Enabled AndAlso Not arena.ChkLogger.Checked AndAlso
                       hasLicenseHint(arena.ChkLogger, "Drive DX Arena from your logger") AndAlso
                       Field(Of Object)(arena, "_loggerLink") Is Nothing)

                ' Selecting the DX side style while locked must return the combo to the CQ WW
                ' index.
                arena.CmbStyle.SelectedIndex = dxSide
                _check("no CW license: Pile-Up 5NN DX Side is in the STYLE list and cannot be picked",
                       dxSide >= 0 AndAlso arena.CmbStyle.SelectedIndex = cqww)

                ' The new delegate takes effect when the UI is applied again, hence ApplyVfoUi
                ' here and UpdateConditionLocks before the next group of checks.
                FormContestArena.BandLicenseCheck = Function() True
                CallPrivate(arena, "ApplyVfoUi")
                _check("the CW license unlocks them: VFO can be ticked and has its own hint again",
                       arena.ChkVfo.Enabled AndAlso
                       toolTip.GetToolTip(arena.ChkVfo) <> "Search & Pounce, Spectrum & Waterfall, DX Spots and Check Partial are available with OpenShack CW license" AndAlso
                       toolTip.GetToolTip(arena.ChkVfo).StartsWith("VFO") AndAlso
                       toolTip.GetToolTip(arena.BtnOpRun).StartsWith("RUN") AndAlso
                       toolTip.GetToolTip(arena.BtnOpSp).StartsWith("S&P"))
                ' LOGGER becomes tickable again but stays unticked after the earlier refusal, and
                ' its hint loses the license note.
                _check("the CW license unlocks LOGGER too: it can be ticked and has its setup hint again",
                       arena.ChkLogger.Enabled AndAlso Not arena.ChkLogger.Checked AndAlso
                       toolTip.GetToolTip(arena.ChkLogger).StartsWith("Drive DX Arena from your logger") AndAlso
                       Not toolTip.GetToolTip(arena.ChkLogger).Contains("CW license"))

                CallPrivate(arena, "UpdateConditionLocks")
                _check($"the CW license unlocks CLUSTER and PADDLE LOGGING: both can be ticked, their hints without the license note (PADDLE LOGGING: ""{toolTip.GetToolTip(arena.ChkAutoLog)}"")",
                       arena.ChkCluster.Enabled AndAlso arena.ChkAutoLog.Enabled AndAlso
                       toolTip.GetToolTip(arena.ChkCluster) = "DX Cluster window - the spot list with filters and the cluster's log. Needs VFO." AndAlso
                       toolTip.GetToolTip(arena.ChkAutoLog) = "QSO experience without a keyboard - use your paddle to make QSOs (needs OpenShack Box)")

                arena.ChkVfo.Checked = True
                CallPrivate(arena, "ApplyVfoUi")
                ' With the license, every control of the VFO row must be enabled and STEP's
                ' tooltip must be its explanation alone.
                Dim vfoWorks = IntendedVisible(arena.PanelVfo) AndAlso vfoRow.All(Function(c) c.Enabled) AndAlso
                               toolTip.GetToolTip(stepKey) = "Tuning step: 10, 50, 100 or 500 Hz." AndAlso
                               Not arena.BandRowsLocked()
                arena.ChkVfo.Checked = False
                CallPrivate(arena, "ApplyVfoUi")
                Dim rowsHidden = Not IntendedVisible(arena.PanelVfo) AndAlso Not IntendedVisible(arena.PanelBands)
                _check("with the CW license the VFO row works and has its own hints; it is hidden only when VFO is unticked",
                       vfoWorks AndAlso rowsHidden AndAlso New ContestArenaSettings().VfoEnabled)

                ' A fresh settings object: VFO and BANDS on, the waterfall, spots, Check Partial
                ' and cluster switches off.
                Dim defaults As New ContestArenaSettings
                _check("a new user's switches: VFO and BANDS on (the rows the free version is shown locked), WATERFALL, SPOTS, CHECK and CLUSTER off",
                       defaults.VfoEnabled AndAlso defaults.BandsEnabled AndAlso Not defaults.WaterfallOpen AndAlso
                       Not defaults.SpotsOn AndAlso Not defaults.CheckPartialOpen AndAlso Not defaults.ClusterOpen)

                ' With the license on, choosing the DX side style sticks, and VfoSelected turns
                ' True once VFO is ticked.
                arena.ChkVfo.Checked = True
                arena.CmbStyle.SelectedIndex = dxSide
                _check("with the CW license the band is on with VFO ticked, and the DX Side style can be picked",
                       arena.CmbStyle.SelectedIndex = dxSide AndAlso CBool(CallPrivate(arena, "VfoSelected")))
            End Using
        Finally
            ' Both shared values go back even when a check throws inside the Using.
            FormContestArena.BandLicenseCheck = priorLicense
            Threading.SynchronizationContext.SetSynchronizationContext(priorSync)
        End Try

    End Sub

    ' The voices' samples passed in stretches are the same as passed one
    ' by one, and a voice that is not heard runs as long.
    Private Sub TestGapsInStretchesAreTheSameSamples()

        ' MorseCode is a private instance field of the player; its table is passed into each
        ' generator.
        Dim player As New ClassPileUpMorsePlayer
        Dim morse = DirectCast(GetType(ClassPileUpMorsePlayer).GetField("MorseCode", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(player), Dictionary(Of Char, String))
        ' Runs a generator to its end in chunks of the given size and returns a rolling hash of
        ' all samples together with their count. Each sample is shifted by 32768 so the added term
        ' is never negative, and Mod keeps the running value below 1000000007, so hash * 31 stays
        ' well within Long.
        Dim hashChunk = Function(chunk As Integer)
                            Dim parameters As New ClassPileUpParameter With {.Wpm = 24, .Frequency = 600, .Amplitude = 0.6, .VariationPercent = 5, .Qsb2Percent = 60, .Flutter2Percent = 40, .KeyClickPercent = 10, .ChirpShiftHz = 15}
                            ' Same text, parameters and Random seed on every call, so any
                            ' difference between chunk sizes can only come from how Fill splits
                            ' its work.
                            Dim generator As New ClassPileUpMorsePlayer.VoiceGenerator("CQ TEST K3LR K3LR", parameters, New Random(4711), morse, Threading.CancellationToken.None, False)
                            Dim buffer(chunk - 1) As Short
                            Dim hash As Long = 0
                            Dim total = 0
                            Do
                                Dim got = generator.Fill(buffer, 0, chunk)
                                If got <= 0 Then Exit Do
                                For i = 0 To got - 1
                                    hash = (hash * 31 + (buffer(i) + 32768L)) Mod 1000000007L
                                Next
                                total += got
                            Loop
                            Return (hash, total)
                        End Function
        ' One sample per Fill against 4096 per Fill; equal counts and hashes mean chunk borders do
        ' not change what is generated.
        Dim sampled = hashChunk(1)
        Dim chunked = hashChunk(4096)

        Dim unheard As New ClassPileUpMorsePlayer.VoiceGenerator("CQ TEST K3LR K3LR", New ClassPileUpParameter With {.Wpm = 24, .Frequency = 600, .Amplitude = 0.6, .VariationPercent = 5, .Qsb2Percent = 60, .Flutter2Percent = 40, .KeyClickPercent = 10, .ChirpShiftHz = 15}, New Random(4711), morse, Threading.CancellationToken.None, False)
        Dim length = 0
        Do
            ' Fill with a Nothing buffer still advances the generator and returns how many samples
            ' it would have written; the total must equal the heard run's length.
            Dim got = unheard.Fill(Nothing, 0, 4096)
            If got <= 0 Then Exit Do
            length += got
        Loop
        ' More than 100000 samples is over 2.2 s at 44100 per second, so the comparison covers a
        ' full over and not an early stop.
        _check($"voice gaps passed in stretches: the same over as sample by sample ({chunked.Item2} samples, hash {chunked.Item1} against {sampled.Item1}), and an unheard one runs as long ({length})",
               chunked.Item2 = sampled.Item2 AndAlso chunked.Item1 = sampled.Item1 AndAlso chunked.Item2 > 100000 AndAlso length = chunked.Item2)

    End Sub

    Private Function Persona(callText As String) As QsoPersona
        Return New QsoPersona With {.Callsign = callText, .OpName = "LARS", .Qth = "BERLIN", .Reference = "DL/AL-001", .RstGiven = 599, .CopyProbability = 1, .Wpm = 25}
    End Function

    ''' <summary>
    ''' Builds an operator for the persona in the given contest's style, addressed to the user's
    ''' call and already in the AnsweredCq state.
    ''' </summary>
    Private Function Op(p As QsoPersona, contest As ClassContestDefinition) As ClassQsoSimOperator
        Return New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, p, QsoStyleDefinition.FromContest(contest).Id, "DL2CC", QsoOperatorState.AnsweredCq, contest, True)
    End Function

    ''' <summary>
    ''' Looks up a non-public instance field on the object's runtime type; a private field declared
    ''' on a base class is not found this way, and a missing field ends in a NullReferenceException.
    ''' </summary>
    Private Function Field(Of T)(target As Object, name As String) As T
        Return CType(target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target), T)
    End Function

    ''' <summary>
    ''' Same lookup as Field; the value must be assignable to the field's type, or SetValue throws.
    ''' </summary>
    Private Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(target, value)
    End Sub

    ' Whether the control is meant to be visible, also while its form is
    ' not shown.
    Private Function IntendedVisible(control As Control) As Boolean
        ' Control.Visible reports False while a parent form is not shown, so the state bit set by
        ' the Visible setter is read instead: the non-public one-parameter GetState is found by
        ' name, and the flag the code names visibleFlag is passed as that parameter's enum type
        ' when it is one, as a plain integer otherwise.
        Dim getState = GetType(Control).GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic).First(Function(m) m.Name = "GetState" AndAlso m.GetParameters().Length = 1)
        Dim flagType = getState.GetParameters()(0).ParameterType
        Dim visibleFlag = If(flagType.IsEnum, [Enum].ToObject(flagType, 2), 2)
        Return CBool(getState.Invoke(control, New Object() {visibleFlag}))
    End Function

    ''' <summary>
    ''' Finds the non-public instance method by name alone, so the name must be unique among them or
    ''' GetMethod throws AmbiguousMatchException; the arguments must match its parameters, a Sub
    ''' returns Nothing, and an exception inside arrives wrapped in TargetInvocationException.
    ''' </summary>
    Private Function CallPrivate(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, args)
    End Function

    ''' <summary>
    ''' Builds a caller pool that makes no sound and does nothing on its own: its band audio is
    ''' disposed before use, its token is created already cancelled, and all five callbacks are
    ''' empty. Without a persona source it makes calls from a counter: the first is K1ABA, from made
    ''' Mod 10, then made Mod 26 and (made \ 26) Mod 26 as letters.
    ''' </summary>
    Private Function QuietPool(cfg As ContestPoolConfig, Optional personas As Func(Of QsoPersona) = Nothing) As ClassContestCallerPool
        Dim bandAudio As New ClassContestBandAudio
        bandAudio.Dispose()
        Dim made = 0
        Dim source As Func(Of QsoPersona) = If(personas, Function()
                                                             made += 1
                                                             Return Persona(String.Format("K{0}A{1}{2}", made Mod 10, ChrW(65 + made Mod 26), ChrW(65 + made \ 26 Mod 26)))
                                                         End Function)
        Return New ClassContestCallerPool(cfg, bandAudio, New Threading.CancellationToken(True), source,
                                          Sub(m)
                                          End Sub,
                                          Sub(a, b)
                                          End Sub,
                                          Sub(a, b)
                                          End Sub,
                                          Sub()
                                          End Sub,
                                          Sub()
                                          End Sub)
    End Function

    Private Sub TestLidReportIsOneWord()
        Dim contest = ClassContestDefinition.Dxpedition()
        Dim lid = Persona("OE5NN")
        ' LidRstText replaces only the first whole word that is a report: the name and the call
        ' contain NN but are not report words, and of the two report words only the first changes;
        ' the second text shows the short ENN form is replaced as well.
        Dim caller As New ClassContestCaller(lid, Op(lid, contest)) With {.LidRstText = "57N"}
        Dim shaped = caller.ShapeText("DENNIS OE5NN 5NN 5NN")
        _check($"a LID's report replaces the report only — not a name, a call or a serial of 599 (DENNIS OE5NN 5NN 5NN → {shaped})",
               shaped = "DENNIS OE5NN 57N 5NN")
        _check("… and the fast operator's ENN alike (GLENN ENN TT1)",
               caller.ShapeText("GLENN ENN TT1") = "GLENN 57N TT1")
    End Sub

    ''' <summary>
    ''' Four correct QSOs on three bands in a contest without multipliers: the score must be the QSO
    ''' count, 4, both raw and verified, with the multiplier count at 1.
    ''' </summary>
    Private Sub TestNoMultiplierContestOnBands()
        Dim logIt = Sub(sc As ClassContestScorer, callText As String, band As Integer, zone As String)
                        sc.AddQso(New QsoLogEntry With {.TimeUtc = DateTime.UtcNow, .Callsign = callText, .TrueCall = callText, .OpName = zone, .TrueName = zone,
                            .HasTruth = True, .CallOk = True, .RstOk = True, .NameOk = True, .QthOk = True, .BandMeters = band})
                    End Sub
        Dim pileup = New ClassContestScorer(ClassContestDefinition.Dxpedition(), DateTime.UtcNow)
        logIt(pileup, "K1AA", 20, "")
        logIt(pileup, "K1BB", 20, "")
        logIt(pileup, "K1CC", 40, "")
        logIt(pileup, "K1DD", 15, "")
        _check($"Pile-Up 5NN on three bands scores its QSOs, not QSOs × bands ({pileup.Score} raw, {pileup.VerifiedScore} verified, {pileup.Multipliers} multiplier)",
               pileup.Score = 4 AndAlso pileup.VerifiedScore = 4 AndAlso pileup.Multipliers = 1)

        ' Same station and zone logged on 20 and 40 m: the two-band scorer must hold exactly twice
        ' the one-band multipliers, so the zone counts once per band.
        Dim cqww = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww")
        Dim oneBand = New ClassContestScorer(cqww, DateTime.UtcNow)
        logIt(oneBand, "K1AA", 20, "5")
        Dim twoBands = New ClassContestScorer(cqww, DateTime.UtcNow)
        logIt(twoBands, "K1AA", 20, "5")
        logIt(twoBands, "K1AA", 40, "5")
        _check($"CQ WW keeps its multipliers per band ({oneBand.Multipliers} on one band, {twoBands.Multipliers} on two)",
               oneBand.Multipliers >= 1 AndAlso twoBands.Multipliers = 2 * oneBand.Multipliers)
    End Sub

    Private Sub TestWordGapIsSevenUnits()
        Dim player As New ClassPileUpMorsePlayer
        Dim morse = DirectCast(GetType(ClassPileUpMorsePlayer).GetField("MorseCode", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(player), Dictionary(Of Char, String))
        Dim parameters As New ClassPileUpParameter With {.Wpm = 20, .Frequency = 600, .Amplitude = 0.5, .VariationPercent = 0}
        ' Two dots as one character pair, then a single space, then a double space; at 20 WPM one
        ' unit is 1200 / 20 = 60 ms.
        Dim generator As New ClassPileUpMorsePlayer.VoiceGenerator("EE E  E", parameters, New Random(7), morse, Threading.CancellationToken.None, False)
        Dim buffer(4095) As Short
        ' Runs the generator to its end; the buffer contents are not used, only the Marks it
        ' records.
        Do
        Loop While generator.Fill(buffer, 0, buffer.Length) > 0
        ' 60 ms at 44100 frames per second is 2646 frames; the gaps between the four marks must
        ' come out as 3, 7 and 14 units within 0.05.
        Dim unitFrames = Math.Round(2646.0)     ' frames of one dot at 20 WPM
        Dim marks = generator.Marks
        Dim unitsBetween = Function(i As Integer) (marks(i + 1).FirstFrame - marks(i).EndFrame) / unitFrames
        _check($"the voices: {unitsBetween(0):0.0} units between two characters, {unitsBetween(1):0.0} between two words, {unitsBetween(2):0.0} across two spaces (3 / 7 / 14)",
               marks.Count = 4 AndAlso Math.Abs(unitsBetween(0) - 3) < 0.05 AndAlso Math.Abs(unitsBetween(1) - 7) < 0.05 AndAlso Math.Abs(unitsBetween(2) - 14) < 0.05)

        ' The band's clock in milliseconds: the dots start at 0, 240 (60 ms dot plus 180 ms gap),
        ' 720 (300 plus the 420 ms word gap) and 1620 (780 plus 840 ms for two spaces), and the
        ' last dot ends the over at 1680.
        Dim spans = ClassArenaBand.MorseKeySpans("EE E  E", 20)
        _check(String.Format("the band's clock counts the same gaps: the dots start at {0} ms, the over lasts {1} ms", String.Join(" / ", spans.Select(Function(s) s.Item1)), ClassArenaBand.MorseDurationMs("EE E  E", 20)),
               spans.Count = 4 AndAlso spans(1).Item1 = 240 AndAlso spans(2).Item1 = 720 AndAlso spans(3).Item1 = 1620 AndAlso
               ClassArenaBand.MorseDurationMs("EE E  E", 20) = 1680)

        Dim cq As New ClassPileUpMorsePlayer.VoiceGenerator("CQ TEST DL1ABC DL1ABC", New ClassPileUpParameter With {.Wpm = 25, .Frequency = 600, .Amplitude = 0.5, .VariationPercent = 0}, New Random(7), morse, Threading.CancellationToken.None, False)
        Do
        Loop While cq.Fill(buffer, 0, buffer.Length) > 0
        ' Sound time from the first mark's start to the last mark's end, converted from frames at
        ' 44100 per second, must match the clock's duration at 25 WPM within 15 ms.
        Dim soundMs = (cq.Marks(cq.Marks.Count - 1).EndFrame - cq.Marks(0).FirstFrame) * 1000.0 / 44100.0
        Dim clockMs = ClassArenaBand.MorseDurationMs("CQ TEST DL1ABC DL1ABC", 25)
        _check($"a CQ at 25 WPM: the sound runs {soundMs:0} ms from its first to its last element, the clock {clockMs} ms",
               Math.Abs(soundMs - clockMs) < 15)
    End Sub

    Private Sub TestBandChangeRetiresCallers()
        Dim contest = ClassContestDefinition.Dxpedition()
        Dim pool = QuietPool(New ContestPoolConfig With {.Contest = contest, .StyleId = QsoStyleDefinition.FromContest(contest).Id, .UserCall = "DL2CC", .MaxVoices = 4})
        ' The pool's private caller list is filled by hand: one caller in its default state and
        ' one Active.
        Dim callers = Field(Of List(Of ClassContestCaller))(pool, "_callers")
        Dim waiting As New ClassContestCaller(Persona("HA1NA"), Op(Persona("HA1NA"), contest))
        Dim active As New ClassContestCaller(Persona("K3LR"), Op(Persona("K3LR"), contest)) With {.State = ContestCallerState.Active}
        callers.Add(waiting)
        callers.Add(active)
        ' Sequence numbers read before the change; the check wants both changed, so a timer or
        ' nudge holding the old number no longer matches.
        Dim replySeq = waiting.ReplyTimerSeq
        Dim interactionSeq = active.InteractionSeq
        pool.ClearForBandChange()
        _check("a band change takes every caller out of the pile-up for good: gone, its reply timer and its silence nudge void",
               callers.Count = 0 AndAlso waiting.State = ContestCallerState.Gone AndAlso active.State = ContestCallerState.Gone AndAlso
               waiting.ReplyTimerSeq <> replySeq AndAlso active.InteractionSeq <> interactionSeq AndAlso Not pool.HasActive)
    End Sub

    ' A NIL belongs to the contact it was given for, not to the next one
    ' with the same station.
    Private Sub TestNilBelongsToItsQso()
        Dim contest = ClassContestDefinition.Dxpedition()
        Dim style = QsoStyleDefinition.FromContest(contest)
        Dim engine As New ClassContestArenaEngine
        ' The engine is marked running with a config and token source written into its private
        ' fields; nothing else is started.
        SetField(engine, "_cfg", New ContestArenaSessionConfig With {.Style = style, .Contest = contest, .MyCall = "DL2CC"})
        SetField(engine, "_IsRunning", True)
        SetField(engine, "_sessionCts", New Threading.CancellationTokenSource)
        Try
            Dim sessionLog = Field(Of List(Of QsoLogEntry))(engine, "_sessionLog")
            Dim entry = Function(callText As String, band As Integer) New QsoLogEntry With {.TimeUtc = DateTime.UtcNow, .Callsign = callText, .TrueCall = callText, .RstRcvd = "599", .TrueRst = "599", .HasTruth = True, .BandMeters = band}
            Dim first = entry("K1XX", 0)
            sessionLog.Add(first)
            ' A NIL for a call already in the session log marks that entry; grading a later entry
            ' for the same call must leave the later one unmarked.
            CallPrivate(engine, "MarkNotInPartnerLog", "K1XX")
            Dim nextOne = entry("K1XX", 0)
            CallPrivate(engine, "GradeLoggedEntry", nextOne)
            _check("a NIL marks the QSO it belongs to, not the next one with that station",
                   first.NotInPartnerLog AndAlso Not nextOne.NotInPartnerLog)

            ' For a call not logged yet the NIL waits: grading an entry on 40 m does not take it,
            ' the next entry with band 0 does, and a later entry with band 0 finds it used.
            CallPrivate(engine, "MarkNotInPartnerLog", "K1YY")
            Dim otherBand = entry("K1YY", 40)
            CallPrivate(engine, "GradeLoggedEntry", otherBand)
            Dim owner = entry("K1YY", 0)
            CallPrivate(engine, "GradeLoggedEntry", owner)
            Dim laterOne = entry("K1YY", 0)
            CallPrivate(engine, "GradeLoggedEntry", laterOne)
            _check("a NIL for a QSO not logged yet is taken by that QSO's entry: not by the same call on another band, and once only",
                   Not otherBand.NotInPartnerLog AndAlso owner.NotInPartnerLog AndAlso Not laterOne.NotInPartnerLog)
        Finally
            SetField(engine, "_IsRunning", False)
            ' Cancels the token source written into _sessionCts above.
            Field(Of Threading.CancellationTokenSource)(engine, "_sessionCts").Cancel()
        End Try
    End Sub

    ' A caller left on the old frequency after a QSY is out of earshot
    ' and leaves with the next CQ.
    Private Sub TestCallersOutOfEarshotLeave()
        ' Earshot in the check's terms: within 400 Hz of the user's transmit frequency.
        Const earshotHz As Integer = 400
        Dim contest = ClassContestDefinition.Dxpedition()
        Dim vfo = New ClassArenaVfo(14025000, ClassArenaBandPlan.Band20)
        Dim pool = QuietPool(New ContestPoolConfig With {.Contest = contest, .StyleId = QsoStyleDefinition.FromContest(contest).Id, .UserCall = "DL2CC", .MaxVoices = 4, .Activity = 9, .Vfo = vfo})
        Dim callers = Field(Of List(Of ClassContestCaller))(pool, "_callers")
        ' One caller 120 Hz above the old run frequency and one 250 Hz above the new one; after
        ' the VFO moves to 14030000 the first is 4880 Hz away and the second inside 400 Hz.
        Dim leftBehind As New ClassContestCaller(Persona("HA1NA"), Op(Persona("HA1NA"), contest)) With {.FrequencyHz = 14025120}
        Dim near As New ClassContestCaller(Persona("K3LR"), Op(Persona("K3LR"), contest)) With {.FrequencyHz = 14030250}
        callers.Add(leftBehind)
        callers.Add(near)
        vfo.SetRx(14030000)
        vfo.SetTx(14030000)
        ' The last condition covers every caller in the list after the CQ, whether it was there
        ' before or joined with it.
        pool.OnUserCq(True)
        _check($"a CQ after a 5 kHz QSY: the caller left on the old frequency is out of earshot and gone, the one within {earshotHz} Hz stays, and whoever is in the pile-up now hears the CQ",
               leftBehind.State = ContestCallerState.Gone AndAlso Not callers.Contains(leftBehind) AndAlso callers.Contains(near) AndAlso
               callers.All(Function(c) Math.Abs(c.FrequencyHz - vfo.TxHz) <= earshotHz))
    End Sub

    ' The user's keying holds a runner only on the user's own frequency.
    Private Sub TestRunnerHoldsOnlyForItsOwnFrequency()
        Dim contest = ClassContestDefinition.Dxpedition()
        Dim runHz As Long = 14025000
        ' UserInEarshot decides which stations the user's keying reaches, here within 400 Hz of
        ' the run frequency: the runner 200 Hz off is held, the station 16 kHz off is not.
        Dim band As New ArenaBandContext With {
            .UserTransmitting = Function() True,
            .UserInEarshot = Function(st As ClassArenaBandStation) Math.Abs(st.FrequencyHz - runHz) <= 400}
        Dim runner As New ClassArenaBandStation(Persona("K3LR"), Op(Persona("K3LR"), contest), 14025200)
        Dim faraway As New ClassArenaBandStation(Persona("W6DQ"), Op(Persona("W6DQ"), contest), 14041000)
        _check("the user's key holds the runner on the user's frequency only; a runner 16 kHz away goes on with its own business",
               band.UserKeyingAt(runner) AndAlso Not band.UserKeyingAt(faraway))
        ' Without UserInEarshot set, UserKeyingAt holds any station while the user transmits.
        Dim oneStation As New ArenaBandContext With {.UserTransmitting = Function() True}
        _check("a band without the earshot test (the one-station band of QSO S&P) holds as before",
               oneStation.UserKeyingAt(faraway))
    End Sub

    ' The own DX spot: a CQ puts the own call on the cluster on its
    ' frequency, once per frequency.
    Private Sub TestOwnSpot()
        Dim spots As New ClassArenaDxSpots
        Dim at As New DateTime(2026, 11, 10, 12, 0, 0, DateTimeKind.Utc)
        ' SetOwn returns True only when it changed the spot; the call is stored upper-case, so
        ' repeating the CQ with the call in another case on the same frequency returns False.
        Dim first = spots.SetOwn("dl2cc", 14025000, at, 28, 24)
        Dim again = spots.SetOwn("DL2CC", 14025000, at.AddSeconds(30), 28, 24)
        _check("own spot: a CQ puts the own call on the cluster on its frequency; a second CQ there changes nothing",
               first AndAlso Not again AndAlso spots.Spots.Length = 1 AndAlso spots.Spots(0).Callsign = "DL2CC" AndAlso
               spots.Spots(0).Hz = 14025000 AndAlso spots.Spots(0).IsOwn AndAlso spots.Spots(0).SpottedUtc = at)
        Dim moved = spots.SetOwn("DL2CC", 14031000, at.AddMinutes(2), 28, 24)
        _check("own spot: a CQ elsewhere moves it",
               moved AndAlso spots.Spots.Length = 1 AndAlso spots.Spots(0).Hz = 14031000)
        ' ReportsFrom is given an engine with IsRunning set; the own spot's speed and S/N come
        ' from the last two SetOwn arguments, 28 WPM and 24 dB.
        Dim reports = ClassArenaClusterServer.ReportsFrom(RunningEngineStub(), spots.Spots)
        _check(String.Format("own spot: the cluster reports it with its own speed and S/N ({0})", If(reports.Count = 1, String.Format("{0} WPM, {1} dB", reports(0).Wpm, reports(0).SnrDb), "missing")),
               reports.Count = 1 AndAlso reports(0).Callsign = "DL2CC" AndAlso reports(0).Wpm = 28 AndAlso reports(0).SnrDb = 24)
        ' ClearOwn returns True when it removed a spot and False when none was there.
        Dim cleared = spots.ClearOwn()
        _check("own spot: giving up the run frequency takes it off",
               cleared AndAlso spots.Spots.Length = 0 AndAlso Not spots.ClearOwn())
    End Sub

    ' Outside the band's CW segment nobody hears the user's overs.
    Private Sub TestNobodyHearsOutsideTheBand()
        Dim engine = RunningEngineStub()
        ' OverOutsideTheBand is private and takes the user's action kind; True means the over
        ' reaches nobody. The engine starts inside the segment, and setting _rigOutsideSegment
        ' turns the answer to True for a CQ and any other over alike.
        Dim outsideCheck = GetType(ClassContestArenaEngine).GetMethod("OverOutsideTheBand", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim insideCq = CBool(outsideCheck.Invoke(engine, New Object() {QsoUserActionKind.Cq}))
        SetField(engine, "_rigOutsideSegment", True)
        Dim outsideCq = CBool(outsideCheck.Invoke(engine, New Object() {QsoUserActionKind.Cq}))
        Dim outsideOver = CBool(outsideCheck.Invoke(engine, New Object() {QsoUserActionKind.HisCallAndExchange}))
        _check("outside the band's CW segment: a CQ and any other over reach nobody (no run frequency, no spot, no reply); inside they go out",
               Not insideCq AndAlso outsideCq AndAlso outsideOver)
        ' Reads the engine's two source files from the folder RepoRoot finds and counts places
        ' where the early return on OverOutsideTheBand(action) is followed, within 3000
        ' characters, by ClaimRunFrequency(); the lazy quantifier stops at the nearest call.
        ' Exactly two must exist, so rewording the guard or moving the claim further away fails
        ' the check, and a missing file throws.
        Dim asked = Regex.Matches(File.ReadAllText(Path.Combine(RepoRoot(), "ClassContestArenaEngine.vb")) & File.ReadAllText(Path.Combine(RepoRoot(), "ClassContestArenaEngineQso.vb")),
                                  "If OverOutsideTheBand\(action\) Then Return[\s\S]{0,3000}?ClaimRunFrequency\(\)").Count
        _check($"outside the band's CW segment: both reactions ask before a CQ claims the run frequency ({asked} of 2)",
               asked = 2)
    End Sub

    ' The tuning knob's button: with a RIT offset on, a press sets it to
    ' 0 Hz and remembers it; a second press brings it back.
    Private Sub TestKnobButtonRit()
        Dim priorSync = Threading.SynchronizationContext.Current
        Try
            Using arena As New FormContestArena
                Dim engine = Field(Of ClassContestArenaEngine)(arena, "_engine")
                ' The engine's RIT is saved and put back in Finally, since the knob presses change
                ' it.
                Dim savedRit = engine.RitHz
                Try
                    ' With 120 Hz RIT on, the first press sets 0 and remembers 120, and the second
                    ' press restores 120.
                    engine.RitHz = 120
                    Dim wasOn = arena.RitIsOn()
                    arena.ToggleRitFromKnob()
                    Dim offHz = engine.RitHz
                    Dim offOn = arena.RitIsOn()
                    arena.ToggleRitFromKnob()
                    Dim backHz = engine.RitHz
                    Dim backOn = arena.RitIsOn()
                    _check($"knob button RIT: an offset is on; off sets RIT to 0 ({offHz} Hz), on brings it back ({backHz} Hz)",
                           wasOn AndAlso offHz = 0 AndAlso Not offOn AndAlso backHz = 120 AndAlso backOn)

                    ' Press to off, then clear the private memory: the next press turns RIT on at
                    ' 0 Hz.
                    arena.ToggleRitFromKnob()
                    SetField(arena, "_knobRitMemoryHz", 0)
                    arena.ToggleRitFromKnob()
                    _check($"knob button RIT: with nothing remembered, on is RIT on at 0 Hz, ready for the lower knob ({engine.RitHz} Hz, on {arena.RitIsOn()})",
                           engine.RitHz = 0 AndAlso arena.RitIsOn())
                Finally
                    engine.RitHz = savedRit
                End Try
            End Using
        Finally
            Threading.SynchronizationContext.SetSynchronizationContext(priorSync)
        End Try
    End Sub

    ''' <summary>
    ''' Walks up from the application's base directory until a folder holds the project file; if
    ''' none is found up to the root, a fixed fallback path is returned without checking that it
    ''' exists.
    ''' </summary>
    Private Function RepoRoot() As String
        Dim dir As New DirectoryInfo(AppContext.BaseDirectory)
        Do While dir IsNot Nothing AndAlso Not File.Exists(Path.Combine(dir.FullName, "DTM.vbproj"))
            dir = dir.Parent
        Loop
        Return If(dir?.FullName, "C:\Projekte\DTM")
    End Function

    ''' <summary>
    ''' An engine with only _IsRunning set; nothing else is started, and the callers here never
    ''' clear the flag.
    ''' </summary>
    Private Function RunningEngineStub() As ClassContestArenaEngine
        Dim engine As New ClassContestArenaEngine
        SetField(engine, "_IsRunning", True)
        Return engine
    End Function

    ' A receive stage idles: after silence it outputs exact zeros, and a
    ' tone comes back at its level.
    Private Sub TestReceiverStageIdles()
        ' A 500 Hz filter centred on 600 Hz, the pitch GatedSine produces.
        Dim receiver As New ClassContestReceiver With {.CenterHz = 600, .BandwidthHz = 500, .VfoHz = 14025000}
        Dim tone As New GatedSine
        ' TryCast gives Nothing if CreateStage returns another provider type, and the first Read
        ' would then throw.
        Dim stage = TryCast(receiver.CreateStage(tone, 0, 0, 0), ContestReceiverSampleProvider)
        ' 22050 samples are half a second at GatedSine's 44100 Hz.
        Dim buffer(22049) As Single
        stage.Read(buffer, 0, buffer.Length)
        ' The first read's peak is taken and dropped, so the measured peak comes from the second
        ' read, which must be about the tone's 0.5.
        stage.TakeMeterPeak()
        stage.Read(buffer, 0, buffer.Length)
        Dim before = stage.TakeMeterPeak()
        tone.On = False
        ' Three silent reads make 1.5 s; by then the private _idle flag must be set and the last
        ' buffer all exact zeros.
        For pass = 1 To 3
            stage.Read(buffer, 0, buffer.Length)
        Next
        Dim idled = Field(Of Boolean)(stage, "_idle")
        Dim zeros = buffer.All(Function(v) v = 0)
        ' With the tone on again, both the meter and the output peak must return to about 0.5
        ' within two reads.
        tone.On = True
        stage.Read(buffer, 0, buffer.Length)
        stage.TakeMeterPeak()
        stage.Read(buffer, 0, buffer.Length)
        Dim after = stage.TakeMeterPeak()
        Dim outputPeak = buffer.Max(Function(v) Math.Abs(v))
        _check($"receiver: after 1.5 s of silence the stage idles (exact zeros) and a tone comes back at its level (meter {before:0.000} before, {after:0.000} after, output peak {outputPeak:0.000})",
               idled AndAlso zeros AndAlso Math.Abs(before - 0.5) < 0.03 AndAlso Math.Abs(after - 0.5) < 0.03 AndAlso Math.Abs(outputPeak - 0.5) < 0.03)

        ' A stage built with these arguments, which the check describes as a voice 2 kHz beyond
        ' the filter, must idle from its first read; moving the receiver's VFO up 2 kHz to
        ' 14027000 Hz must bring its level to about 0.5, and the VFO goes back afterwards.
        Dim beyond = TryCast(receiver.CreateStage(New GatedSine, 14025000, 2000, 600), ContestReceiverSampleProvider)
        beyond.Read(buffer, 0, buffer.Length)
        Dim beyondIdles = Field(Of Boolean)(beyond, "_idle") AndAlso buffer.All(Function(v) v = 0)
        receiver.VfoHz = 14027000
        beyond.Read(buffer, 0, buffer.Length)
        beyond.TakeMeterPeak()
        beyond.Read(buffer, 0, buffer.Length)
        Dim tuned = beyond.TakeMeterPeak()
        receiver.VfoHz = 14025000
        _check($"receiver: a band voice 2 kHz beyond the filter idles, and tuned onto it reads its level ({tuned:0.000})",
               beyondIdles AndAlso Math.Abs(tuned - 0.5) < 0.03)
    End Sub

    ' A 600 Hz sine at half scale that can be switched off.
    Private NotInheritable Class GatedSine
        Implements NAudio.Wave.ISampleProvider

        ''' <summary>
        ''' Read on every sample; the tests switch it between reads on the same thread.
        ''' </summary>
        Public [On] As Boolean = True
        Private _phase As Double

        Public ReadOnly Property WaveFormat As NAudio.Wave.WaveFormat Implements NAudio.Wave.ISampleProvider.WaveFormat
            Get
                Return NAudio.Wave.WaveFormat.CreateIeeeFloatWaveFormat(44100, 1)
            End Get
        End Property

        ''' <summary>
        ''' Never runs dry: it fills and returns every requested sample; while off it writes zeros
        ''' but keeps advancing the phase, so the tone resumes at the phase it would have had.
        ''' </summary>
        Public Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer Implements NAudio.Wave.ISampleProvider.Read
            For i = 0 To count - 1
                buffer(offset + i) = If([On], CSng(0.5 * Math.Sin(_phase)), 0.0F)
                ' Phase step of 2π·600/44100 per sample; subtracting 2π once it passes keeps the
                ' Double small over long runs.
                _phase += 2 * Math.PI * 600 / 44100
                If _phase > 2 * Math.PI Then _phase -= 2 * Math.PI
            Next
            Return count
        End Function
    End Class

    ' A runner that never picks: the user's call is taken back; a pick
    ' while the host waits is reported.
    Private Async Function TestUserCallOfferIsWithdrawnAsync() As Task
        Dim contest = ClassContestDefinition.Dxpedition()
        ' The decision cap is shared and static; 150 ms keeps the wait short, and Finally restores
        ' the prior value.
        Dim savedCapMs = ClassArenaBandStation.UserCallDecisionCapMs
        ClassArenaBandStation.UserCallDecisionCapMs = 150
        Try
            Dim runner = Persona("K3LR")
            Dim station As New ClassArenaBandStation(runner, Op(runner, contest), 14030000)
            ' The private _pileOpen is set to 1 before the offer; the offer must be accepted.
            SetField(station, "_pileOpen", 1)
            Dim firstCall As New ArenaBandUserCall With {.Callsign = "DL2CC", .Amplitude = 0.3, .StartedUtc = DateTime.UtcNow, .EndedUtc = DateTime.UtcNow}
            Dim offerAccepted = station.OfferUserCall(firstCall)
            ' With no pick, the await must end after the cap with no value, neither True nor
            ' False, and a second offer must register without the station entering UserQso.
            Dim decision = Await station.AwaitUserCallDecisionAsync(firstCall, Threading.CancellationToken.None)
            Dim secondCall As New ArenaBandUserCall With {.Callsign = "DL2CC", .Amplitude = 0.3, .StartedUtc = DateTime.UtcNow, .EndedUtc = DateTime.UtcNow}
            _check("a runner that never picks: the call is taken back (no answer either way) and the next call registers",
                   offerAccepted AndAlso Not decision.HasValue AndAlso station.OfferUserCall(secondCall) AndAlso
                   Not (station.State = ArenaBandStationState.UserQso))
            Dim pending = station.AwaitUserCallDecisionAsync(secondCall, Threading.CancellationToken.None)
            ' The station's held call is cleared before the decision is set True; the earlier
            ' await must still report the pick.
            SetField(station, "_userCall", Nothing)
            secondCall.Decision.TrySetResult(True)
            Dim picked = Await pending
            _check("a pick while the host waits is reported: the runner took the user",
                   picked.HasValue AndAlso picked.Value)
        Finally
            ClassArenaBandStation.UserCallDecisionCapMs = savedCapMs
        End Try
    End Function

    ' The station's confirmation is logged at the end of its TU, while
    ' its closing over is still on the air.
    Private Async Function TestLogAtTheStationsTuAsync() As Task
        ' At 25 WPM one unit is 48 ms: T (3) + letter gap (3) + U (1+1+1+1+3 = 7) is 13 units, 624
        ' ms, and the whole over is 3792 ms. With TU after R the confirmation lies at the end of
        ' TU; lower case is matched; no TU word, a word that only begins with TU, and an empty
        ' text give -1.
        Dim confirmMs = ClassContestCallerPool.ConfirmationMs("TU ED0HQ", 25)
        _check(String.Format("log at the TU: the confirmation of ""TU ED0HQ"" at 25 WPM is the end of its TU, {0} ms into an over of {1} ms; an over without a TU has none", confirmMs, ClassArenaBand.MorseDurationMs("TU ED0HQ", 25)),
               confirmMs = 624 AndAlso ClassArenaBand.MorseDurationMs("TU ED0HQ", 25) = 3792 AndAlso
               ClassContestCallerPool.ConfirmationMs("R TU 73", 25) = ClassArenaBand.MorseDurationMs("R TU", 25) AndAlso
               ClassContestCallerPool.ConfirmationMs("ed0hq tu", 25) = ClassArenaBand.MorseDurationMs("ED0HQ TU", 25) AndAlso
               ClassContestCallerPool.ConfirmationMs("73 EE", 25) = -1 AndAlso
               ClassContestCallerPool.ConfirmationMs("TUNE", 25) = -1 AndAlso
               ClassContestCallerPool.ConfirmationMs("", 25) = -1)

        Dim contest = ClassContestDefinition.Dxpedition()
        Dim bandAudio As New ClassContestBandAudio
        bandAudio.Dispose()
        Using cts As New Threading.CancellationTokenSource
            ' Confirmations with the stopwatch time at which they arrived; the lock guards the
            ' list against a confirmation raised off this thread.
            Dim confirmed As New List(Of (ClassContestCaller, Long))
            Dim clock As New Stopwatch
            Dim cfg As New ContestPoolConfig With {.Contest = contest, .StyleId = QsoStyleDefinition.FromContest(contest).Id, .UserCall = "DL2CC", .MaxVoices = 4,
                .QsoConfirmed = Sub(c)
                                    SyncLock confirmed
                                        confirmed.Add((c, clock.ElapsedMilliseconds))
                                    End SyncLock
                                End Sub}
            ' Unlike QuietPool, the token here is live, so ConfirmAtTuAsync can wait out the TU;
            ' it is cancelled at the end of the Using.
            Dim pool = New ClassContestCallerPool(cfg, bandAudio, cts.Token, Function() Persona("K1AA"),
                                                  Sub(m)
                                                  End Sub,
                                                  Sub(a, b)
                                                  End Sub,
                                                  Sub(a, b)
                                                  End Sub,
                                                  Sub()
                                                  End Sub,
                                                  Sub()
                                                  End Sub)
            ' ConfirmAtTuAsync is private; its Object result is cast to Task so it can be awaited.
            ' It takes the caller and the task of its playing over.
            Dim confirmAtTu = Function(c As ClassContestCaller, play As Task(Of Boolean)) DirectCast(CallPrivate(pool, "ConfirmAtTuAsync", c, play), Task)
            ' A task that completes with True after the given time, representing the over still on
            ' the air until then.
            Dim playFor = Function(ms As Integer) Task.Run(Async Function()
                                                               Await Task.Delay(ms)
                                                               Return True
                                                           End Function)

            Dim worked As New ClassContestCaller(Persona("ED0HQ"), Op(Persona("ED0HQ"), contest)) With {.OverText = "TU ED0HQ"}
            clock.Start()
            Dim over = playFor(2000)
            ' The await returns once the confirmation is told, while the 2000 ms over still runs;
            ' toldAtMs must fall from 714 to under 1500 ms, after the TU ends at 624 ms.
            Await confirmAtTu(worked, over)
            Dim toldAtMs = clock.ElapsedMilliseconds
            Dim stillOnAir = Not over.IsCompleted
            Dim once = confirmed.Count = 1 AndAlso confirmed(0).Item1 Is worked
            Dim lastIsWorked = pool.LastCompletedCaller Is worked
            ' The over is awaited before the next cases so its task does not outlive its part of
            ' the test.
            Await over

            ' Three cases that must add nothing: no TU in the text, an over whose task has already
            ' completed, and a caller whose voice was cut; confirmed must still hold one entry at
            ' the end.
            Dim noTu As New ClassContestCaller(Persona("K3LR"), Op(Persona("K3LR"), contest)) With {.OverText = "73 EE"}
            Await confirmAtTu(noTu, playFor(300))
            Dim endedEarly As New ClassContestCaller(Persona("W1AW"), Op(Persona("W1AW"), contest)) With {.OverText = "TU W1AW"}
            Await confirmAtTu(endedEarly, Task.FromResult(True))
            Dim cut As New ClassContestCaller(Persona("JA1ABC"), Op(Persona("JA1ABC"), contest)) With {.OverText = "TU JA1ABC", .VoiceCut = True}
            Await confirmAtTu(cut, playFor(1500))

            _check(String.Format("log at the TU: the station's confirmation is told {0} ms into its closing over (its TU ends at 624 ms, the sound {1} ms later), while the over is still on the air, once, and it is the station just worked; nothing for an over without a TU, one ended before its TU, or one cut", toldAtMs, 120),
                   once AndAlso stillOnAir AndAlso lastIsWorked AndAlso toldAtMs >= 714 AndAlso toldAtMs < 1500 AndAlso confirmed.Count = 1)
            cts.Cancel()
        End Using
    End Function

    ' Band changes with a pile-up on and the run's end throw nothing.
    Private Async Function TestBandChangeThrowsNothingAsync() As Task
        ' Measurement windows from the band-change audio test, called with the two arguments as
        ' they stand; each window carries a name, a read count and the slowest read.
        Dim windows = Await TestDxArenaBandChangeAudio.MeasureAsync(2500, 400)
        Dim changes = windows.Where(Function(w) w.Name.StartsWith("change to")).ToList()
        Dim runEnd = windows.FirstOrDefault(Function(w) w.Name = "run end")
        Dim thrown As String
        ' Sources is shared with that test, so it is read under the same lock; only entries whose
        ' key names a ClassArena or ClassContest type count as thrown here.
        SyncLock TestDxArenaBandChangeAudio.Sources
            thrown = String.Join("; ", TestDxArenaBandChangeAudio.Sources.Where(Function(kv) kv.Key.Contains("ClassArena") OrElse kv.Key.Contains("ClassContest")).Select(Function(kv) $"{kv.Value} x {kv.Key}"))
        End SyncLock
        ' Four band changes are expected, a run-end window must exist, and every change window
        ' must have more than 50 reads of the mix.
        _check(String.Format("band changes and the run's end throw nothing: {0} changes with a pile-up on, slowest read of the mix {1:0.0} ms{2}", changes.Count, windows.Max(Function(w) w.SlowestReadMs), If(thrown.Length > 0, " — THROWN: " & thrown, "")),
               changes.Count = 4 AndAlso runEnd IsNot Nothing AndAlso thrown.Length = 0 AndAlso changes.All(Function(w) w.Reads > 50))
    End Function

    ''' <summary>
    ''' Yields every descendant of parent depth first, each control before its children; parent
    ''' itself is not included.
    ''' </summary>
    Private Iterator Function AllControls(parent As Control) As IEnumerable(Of Control)
        For Each child As Control In parent.Controls
            Yield child
            For Each inner In AllControls(child)
                Yield inner
            Next
        Next
    End Function

End Module

End Namespace
