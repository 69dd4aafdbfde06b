Imports System.Threading

Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>
    ''' Search &amp; pounce over the real state machine (<c>ClassContestArenaEngine</c> and the QSO
    ''' trainer engine, not string templates): F4 sends my call, Esc keeps it sent, Enter keys the
    ''' exchange and logs once, and a serial contest's serial goes into the log as sent. Then the
    ''' contest data: which contests carry a serial, the N1MM+ record's serial field, the contest
    ''' repeats and the runner's finals, and a band station holding its CQ while the user keys.
    ''' </summary>
    Private Async Function TestSearchPounceEscAndTailEndAsync() As Task
        Dim contest = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "wpx")
        Dim style = QsoStyleDefinition.FromContest(contest)
        Dim router As New ControlledRouter() With {.CompleteNormally = True}
        Dim engine As New ClassContestArenaEngine(router)
        SeedEngine(engine, New ContestArenaSessionConfig() With {
            .Contest = contest, .Style = style, .MyCall = "DL2CC", .Wpm = 28, .ToneHz = 600})
        Try
            Dim vfo As New ClassArenaVfo(14025000L, Nothing)
            SetField(engine, "_vfo", vfo)
            ' The first toggle puts the VFO in the mode the S&P checks expect; the toggles around
            ' the run check switch to run and back.
            vfo.ToggleMode()
            Dim keys = ClassCwMessageMacros.GetKeySet(style, False, Nothing)

            ' S&P: F4 sends my call and remembers it.
            Await engine.SendFunctionKeyAsync(3, keys, Fields(""), Nothing)
            Check("S&P: F4 sends my call and remembers it as delivered",
                  router.Messages.Last() = "DL2CC" AndAlso GetField(Of Boolean)(engine, "_myCallDelivered"))
            ' AbortTransmissions plays Esc; my call must still count as sent afterwards.
            engine.AbortTransmissions()

            ' S&P: Esc after a second call keeps 'my call sent': Enter sends the exchange and logs.
            Dim unsentExchange = Fields("K9JE")
            ' OpName is the exchange box here: filled, Enter advises exchange-and-log; the bare
            ' Fields("K9JE") below leaves it empty, and Enter advises my call.
            unsentExchange.OpName = "4"
            Check("S&P: Esc after a second call keeps 'my call sent' — Enter sends the exchange and logs",
                  GetField(Of Boolean)(engine, "_HisCallSent") AndAlso
                  ClassCwMessageMacros.AdviseEnter(engine.BuildEsmState(unsentExchange)) = EsmActionKind.SendExchAndLog)
            Check("S&P: with the exchange box still empty Enter still sends my call",
                  ClassCwMessageMacros.AdviseEnter(engine.BuildEsmState(Fields("K9JE"))) = EsmActionKind.SendMyCall)

            ' S&P: that Enter keys the exchange, and the QSO logs once.
            Dim loggedCount As Integer = 0
            ' The handler is never removed, so the count builds up across later Enters: 1 after
            ' this one, 2 after the next QSO.
            AddHandler engine.QsoLogged, Sub(entry As QsoLogEntry) loggedCount += 1
            Await engine.EsmEnterAsync(keys, unsentExchange, Nothing)
            Check("S&P: that Enter keys the exchange and logs once",
                  router.Messages.Last().StartsWith("5NN") AndAlso loggedCount = 1 AndAlso Not GetField(Of Boolean)(engine, "_myCallDelivered"))

            ' S&P: the exchange keyed after the log carries the logged QSO's serial.
            Dim cut = GetField(Of QsoCutNumberStyle)(engine, "_cutStyle")
            Check($"S&P: the exchange keyed after the log carries the logged QSO's serial 1 ('{router.Messages.Last()}', next {engine.NextSerial})",
                  router.Messages.Last().EndsWith(" " & cut.FormatSerial(1)) AndAlso engine.NextSerial = 2)

            ' S&P: a fill between the attempts is a repeat too, and the repeat keeps the serial.
            Await engine.SendFunctionKeyAsync(1, keys, unsentExchange, Nothing)
            Check($"S&P: a fill (F2) before the next attempt repeats serial 1 ('{router.Messages.Last()}')",
                  router.Messages.Last().EndsWith(" " & cut.FormatSerial(1)))

            ' S&P: my call to the next station forgets the exchange of the logged QSO.
            SetField(engine, "_exchangeDelivered", True)
            Check("S&P: the exchange keyed after the log is remembered as sent (the field run's state)",
                  GetField(Of Boolean)(engine, "_ExchSent"))

            Dim entered As Integer = 0
            Await engine.EsmEnterAsync(keys, Fields("W1AW"), Sub() entered += 1)
            Check("S&P: Enter sends my call and reports the completion for the cursor move",
                  router.Messages.Last() = "DL2CC" AndAlso entered = 1)

            Dim nextStation = Fields("W1AW")
            nextStation.OpName = "7"
            Dim after = engine.BuildEsmState(nextStation)
            Check("S&P: my call to the next station forgets the exchange of the logged QSO — " +
                  "Enter sends the report and logs",
                  Not after.ExchSent AndAlso ClassCwMessageMacros.AdviseEnter(after) = EsmActionKind.SendExchAndLog)

            Await engine.EsmEnterAsync(keys, nextStation, Nothing)
            Check($"S&P: that Enter keys the report and logs the second QSO with serial 2 ('{router.Messages.Last()}')",
                  router.Messages.Last().StartsWith("5NN") AndAlso loggedCount = 2 AndAlso
                  router.Messages.Last().EndsWith(" " & cut.FormatSerial(2)))

            ' S&P: the exchange with serial 599 must read back as report 599, serial 599.
            SetField(engine, "_serial", 599)
            ' With the exchange box empty this Enter only sends my call; the next Enter, with "12"
            ' in the box, keys the exchange.
            Await engine.EsmEnterAsync(keys, Fields("IT9PZM"), Nothing)
            Dim serialStation = Fields("IT9PZM")
            serialStation.OpName = "12"
            Await engine.EsmEnterAsync(keys, serialStation, Nothing)
            Dim serialKeyed = router.Messages.Last()
            Dim serialReading = serialKeyed.Split(" "c)
            ' The read-back uses the engine's own vocabulary context, so it is parsed the way the
            ' arena parses the user's keying.
            Dim readBack = ClassCwIntentParser.Parse(serialReading.Select(Function(w) New CwToken(w, "")).ToList(),
                                                     DirectCast(InvokePrivateResult(engine, "BuildVocabularyContext", New Object() {}), CwVocabularyContext))
            Check($"S&P: serial 599 keyed after the log as '{serialKeyed}' reads as report 599 and serial 599 (RST '{readBack.Rst}' NR '{readBack.NumericExchangeValue}')",
                  serialKeyed = "5NN 5NN" AndAlso readBack.Rst = "599" AndAlso
                  readBack.NumericExchangeValue = "599" AndAlso engine.NextSerial = 600)

            ' WPX: the log keeps each QSO's serial as sent.
            Dim loggedSerials = String.Join(",", engine.LoggedQsos.Select(Function(e) e.SerialSent))
            ' Expected: serial 1, serial 2 and the forced 599. The F2 fill logged nothing.
            Check($"WPX: the log keeps each QSO's serial sent ({loggedSerials})",
                  engine.SendsSerial AndAlso loggedSerials = "1,2,599")

            ' Run: Esc still re-arms His Call + Exchange.
            vfo.ToggleMode()
            Await engine.SendFunctionKeyAsync(4, ClassCwMessageMacros.GetKeySet(style, True, Nothing), Fields("K9JE"), Nothing)
            engine.AbortTransmissions()
            Check("Run: Esc still re-arms His Call + Exchange",
                  Not GetField(Of Boolean)(engine, "_HisCallSent"))
            vfo.ToggleMode()

            ' S&P: a TU never counts as a QSO without the own call.
            engine.UpdateOwnCallDiscipline(QsoUserActionKind.Tu, False, "TU")
            Check("S&P: a TU never counts as a QSO without the own call", engine.QsosSinceOwnCall = 0)
        Finally
            ' In Finally, so the engine is torn down even when an await throws.
            EndFixture(engine)
        End Try

        ' Contest data: which contests carry a serial in the sent exchange.
        Dim contests = ClassContestDefinition.BuiltIns()
        ' The flags mark a Russian or a German station; RDXC and WAG drop the serial only for that
        ' home station.
        Dim serial = Function(id As String, russianStation As Boolean, germanStation As Boolean) As Boolean
                         Return contests.First(Function(c) c.Id = id).SentExchangeHasSerial(russianStation, germanStation)
                     End Function
        Check("serial contests: WPX, CW Open, IOTA, VHF, RDXC and WAG for others; not CQ WW, CWT, FOC, " +
              "a Russian / German station",
              serial("wpx", False, False) AndAlso serial("cwopen", False, False) AndAlso
                  serial("iota", False, False) AndAlso serial("marconi", False, False) AndAlso
                  serial("rdxc", False, False) AndAlso serial("wag", False, False) AndAlso
                  Not serial("cqww", False, False) AndAlso Not serial("cwt", False, False) AndAlso
                  Not serial("focm", False, False) AndAlso
                  Not serial("rdxc", True, False) AndAlso Not serial("wag", False, True) AndAlso
                  Not ClassContestDefinition.Dxpedition().SentExchangeHasSerial(False, False))

        ' The field reconciler: the logger's sntnr is the serial sent.
        Check("N1MM+ record: the logger's sntnr is the serial sent (none: 0)",
              ClassArenaContactReconciler.FieldsFor(
                  New N1mmContact() With {.CallSign = "W1AW", .SntNr = "57"}, "wpx").SerialSent = 57 AndAlso
              ClassArenaContactReconciler.FieldsFor(
                  New N1mmContact() With {.CallSign = "W1AW"}, "wpx").SerialSent = 0)

        ' QSO trainer S&P: ESM Enter with a tuned persona as partner.
        Dim rst = QsoStyleDefinition.BuiltInStyles().Single(Function(s) s.Id = "rst")
        Dim repeatRouter As New FarewellRouter()
        Dim repeater = QsoEngine(repeatRouter, rst, QsoTrainerMode.SearchPounce,
                                 QsoLevelPreset.BuiltInLevels()(0), "DL2CC", "", "")
        Try
            Dim tunedPersona = Persona("OK1XYZ")
            tunedPersona.ReactionSpeedFactor = 0.1
            Dim setterStation = New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, tunedPersona,
                                                        rst.Id, "", QsoOperatorState.Cqing, Nothing, True)
            SetQsoPartner(repeater, setterStation)
            SetField(repeater, "_currentQsoIsSp", True)
            Dim repeatKeys = ClassCwMessageMacros.GetKeySet(rst, False, Nothing)
            Dim repeated As Integer = 0
            Await repeater.EsmEnterAsync(repeatKeys, Fields("OK1XYZ"), Sub() repeated += 1)
            Check("QSO S&P: ESM Enter sends my call and reports the completion for the cursor move",
                  repeatRouter.Messages.Last() = "DL2CC" AndAlso repeated = 1)
            repeater.AbortTransmissions()
            Check("QSO S&P: Esc after my call keeps it sent — Enter sends the exchange and logs",
                  GetField(Of Boolean)(repeater, "_HisCallSent") AndAlso
                  ClassCwMessageMacros.AdviseEnter(repeater.BuildEsmState(Fields("OK1XYZ"))) = EsmActionKind.SendExchAndLog)
            ' With the exchange sent before it, my call opens a new attempt.
            SetField(repeater, "_ExchSent", True)
            Await repeater.SendFunctionKeyAsync(3, repeatKeys, Fields("OK1XYZ"), Nothing)
            Check("QSO S&P: my call opens a new attempt — an exchange sent before it no longer counts",
                  repeatRouter.Messages.Last() = "DL2CC" AndAlso Not repeater.BuildEsmState(Fields("OK1XYZ")).ExchSent)
        Finally
            EndFixture(repeater)
        End Try

        ' Contest messages: a repeat carries the report and never starts with R; a runner's final is
        ' mostly TU and the call, never a CQ.
        Dim cqww = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww")
        Dim generator = ClassQsoContentGenerator.Instance
        ' Each n picks a variant; all 120 must carry the report and none may open with "R ".
        Dim repeats = Enumerable.Range(0, 120).Select(Function(n) generator.ContestRepeat(cqww, "K9JE", n)).ToList()
        Check("a contest repeat (NR?/AGN) never starts with R",
              repeats.All(Function(r) Not r.StartsWith("R ") AndAlso r.Contains("5NN")))
        Dim finals = Enumerable.Range(0, 400).Select(Function(n) generator.RunnerFinal(cqww, "K9JE", n)).ToList()
        ' 220 of 400 draws is a 55% floor for plain "TU <call>".
        Dim tuFinals = finals.Where(Function(f) f = "TU K9JE").Count()
        Check($"a runner's final is TU <call> most of the time ({tuFinals}/400) and never a CQ",
              tuFinals >= 220 AndAlso finals.All(Function(f) Not f.Contains("CQ")))

        ' The arena band: a station holds its CQ while the user keys.
        Dim station = New ClassArenaBandStation(Persona("9W2DI"), Nothing, 14032350L)
        station.State = ArenaBandStationState.Cqing
        Dim userKeying As Boolean = False
        ' The delegate reads the local flag on each call, so flipping userKeying steers the
        ' station while it waits.
        Dim holdContext As New ArenaBandContext() With {.UserTransmitting = Function() userKeying}
        Dim holdWatch = Stopwatch.StartNew()
        ' With nobody keying the hold returns False, well under 150 ms.
        Dim held = Await station.HoldForUserCallAsync(holdContext, CancellationToken.None)
        Check("band station: nobody keying — the CQ goes out at once",
              Not held AndAlso holdWatch.ElapsedMilliseconds < 150)
        userKeying = True
        Dim throughWatch = Stopwatch.StartNew()
        Dim attempt = station.HoldForUserCallAsync(holdContext, CancellationToken.None)
        Await Task.Delay(300)
        userKeying = False
        ' Keying stops at about 300 ms, so 650 ms in total means the CQ waited at least about 350
        ' ms after the release.
        Dim throughWaited = Not Await attempt AndAlso throughWatch.ElapsedMilliseconds >= 650
        Check("band station: the CQ waits for the user's call to end, then a beat", throughWaited)
        userKeying = True
        Dim fromAttempt = station.HoldForUserCallAsync(holdContext, CancellationToken.None)
        Await Task.Delay(200)
        userKeying = False
        ' The state changes inside that beat, so the hold must return True and send no CQ.
        station.State = ArenaBandStationState.UserQso
        Check("band station: engaged by the pool during the hold — no CQ", Await fromAttempt)
    End Function

End Module
End Namespace
