Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Namespace CW1
Partial Module TestDxArenaRegression

    Private Sub TestCompetitionStandards()
        Dim cwwDef = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "wpx")
        Dim engine As New ClassContestArenaEngine(New ControlledRouter())
        SeedEngine(engine, New ContestArenaSessionConfig() With {
            .Style = QsoStyleDefinition.FromContest(cwwDef),
            .Contest = cwwDef,
            .MyCall = "DL2CC",
            .Mode = ContestArenaMode.Competition})
        ' As the checks read the result, Item4 true means the over is ignored, Item1 is the
        ' resulting action, Item2 whether someone new is invited to call, and Item3 whether the
        ' over counts as the exchange.
        Dim over As Func(Of String, Boolean, (QsoUserActionKind, Boolean, Boolean, Boolean)) =
            Function(raw, isEditable) engine.ApplyCompetitionOverRules(QsoUserActionKind.Tu, False, raw, isEditable)

        Check("Competition: a CQ with the full own call is answered",
              Not over("CQ TEST DL2CC", False).Item4 AndAlso Not over("TEST DL2CC", False).Item4)
        Check("Competition: a CQ glued to the own call counts",
              Not over("CQDL2CC TEST", False).Item4)
        Check("Competition: a CQ without the own call is ignored",
              over("CQ CQ TEST", False).Item4 AndAlso over("CQ", False).Item4)
        Check("Competition: a CQ with a busted own call is ignored",
              over("CQ TEST DL2CX", False).Item4)

        Dim closedQrz = over("TU QRZ?", True)
        Check("TU QRZ? without the call closes the QSO and is answered (a QRZ is no CQ)",
              Not closedQrz.Item4 AndAlso closedQrz.Item1 = QsoUserActionKind.Tu AndAlso closedQrz.Item2)
        Check("a bare QRZ / QRZ? without the call is answered",
              Not over("QRZ?", False).Item4 AndAlso Not over("QRZ", False).Item4)
        Dim closedCq = over("TU CQ TEST", True)
        Check("TU CQ TEST without the call still closes the QSO, calls no one new",
              Not closedCq.Item4 AndAlso closedCq.Item1 = QsoUserActionKind.Tu AndAlso Not closedCq.Item2)
        Check("QRZ with a CQ word still needs the call",
              over("QRZ TEST", False).Item4)
        Check("a report is recognized (599, 5NN, ENN, 57N)",
              {"K1ABC 599 001", "5NN T01", "ENN 1", "57N 12"}.All(Function(t) ClassContestArenaEngine.OverCarriesReport(t)))
        Check("an exchange without a report carries none",
              Not ClassContestArenaEngine.OverCarriesReport("K1ABC 001"))

        ' A report keyed straight into the number has no space between; it
        ' must still be seen as a report rather than as part of the call.
        Check("a report with the number glued on is recognized (5NNA4, 599A4, 5NN14, ENN5, 57N12)",
              {"5NNA4", "PY2LR 599A4", "5NN14", "ENN5", "57N12"}.All(Function(t) ClassContestArenaEngine.OverCarriesReport(t)))
        Check("a call that starts like a report is no report (EN9ABC)",
              Not ClassContestArenaEngine.OverCarriesReport("EN9ABC"))

        ' A bare fragment typed in the entry field parses as a call-only over.
        ' The engine must hand back the partial query for it, while a full
        ' call stays as it was keyed.
        Dim keyIntent = New CwVocabularyContext() With {
            .UserCall = "DL2CC",
            .StyleId = "cqww",
            .CandidateCalls = New List(Of String) From {"EA3CS", "DF3MT", "N1NK"}}
        Dim fragmentEdited = ClassCwIntentParser.Parse(New List(Of CwToken) From {New CwToken("EA", "")}, keyIntent)
        Check("Competition keyboard: a bare 'EA' from the entry field is the partial query EA?",
              fragmentEdited.Action = QsoUserActionKind.HisCallOnly AndAlso
              ClassContestArenaEngine.CompetitionKeyboardCall("EA", fragmentEdited) = "EA?")
        Check("Competition keyboard: a call live-edited past the fragment stays the keyed call",
              ClassContestArenaEngine.CompetitionKeyboardCall("EA3CS", fragmentEdited) = "EA3CS")
        Dim fullCall = ClassCwIntentParser.Parse(New List(Of CwToken) From {New CwToken("EA3CS", "")}, keyIntent)
        Check("Competition keyboard: a full call stays a plain call, no query",
              fullCall.Action = QsoUserActionKind.HisCallOnly AndAlso
              ClassContestArenaEngine.CompetitionKeyboardCall("EA3CS", fullCall) = "EA3CS")

        Dim style = QsoStyleDefinition.FromContest(cwwDef)
        Dim poolCfg As New ContestPoolConfig With {.Contest = cwwDef, .StyleId = style.Id,
            .UserCall = "DL2CC", .MaxVoices = 2}
        Dim pool As New ClassContestCallerPool(poolCfg, Nothing, New Threading.CancellationToken(True),
            Function() Persona("DL8LAS"), Sub(x) Return, Sub(a, b) Return, Sub(a, b) Return, Sub() Return, Sub() Return)
        ' The pool is injected through its private field name, so renaming _pool fails at run
        ' time, not at compile time.
        SetField(engine, "_pool", pool)
        Dim dl8las = Persona("HA1NA")
        ' This is the pool's own list object, so callers added to it below are seen by the pool
        ' itself. A rename of _callers fails only at run time.
        Dim waiters = GetField(Of List(Of ClassContestCaller))(pool, "_callers")
        waiters.Add(New ClassContestCaller(dl8las, New ClassQsoSimOperator(
            ClassQsoContentGenerator.Instance, dl8las, style.Id, "DL2CC", QsoOperatorState.AnsweredCq, cwwDef, True)))
        ' The caller must be Active so each TU below has a QSO to close. The count drops to
        ' nothing once it is Waiting again.
        waiters(0).State = ContestCallerState.Active

        ' Two QSOs without the own call leave the pile calling; from the third
        ' on it thins out, and after eight nobody calls any more.
        engine.UpdateOwnCallDiscipline(QsoUserActionKind.Tu, False, "TU")
        engine.UpdateOwnCallDiscipline(QsoUserActionKind.Tu, False, "R")
        Check("two QSOs without the own call: the pile still calls",
              engine.QsosSinceOwnCall = 2 AndAlso Not pool.CallersSilenced)
        Dim newcomer = New ClassContestCaller(Persona("SM0LPO"), New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, Persona("SM0LPO"), style.Id, "DL2CC", QsoOperatorState.AnsweredCq, cwwDef, True))
        Dim answering1 As New HashSet(Of ClassContestCaller)
        ' A call query that misses by one character must still reach the
        ' station being worked.
        Check("a near-miss call query reaches the station being worked",
              CBool(InvokePrivateResult(pool, "IsActiveCallConfirm", New Object() {"IQ0DPO", newcomer, answering1})))
        Check("an unrelated call query does not",
              Not CBool(InvokePrivateResult(pool, "IsActiveCallConfirm", New Object() {"JA1XYZ", newcomer, answering1})))
        ' …but when a waiting caller matches the query, the pile keeps it.
        Dim waitingMatch = New ClassContestCaller(Persona("IQ0DPX"), New ClassQsoSimOperator(
            ClassQsoContentGenerator.Instance, Persona("IQ0DPX"), style.Id, "DL2CC", QsoOperatorState.AnsweredCq, cwwDef, True))
        waiters.Add(waitingMatch)
        Check("a waiting caller matching the query keeps it for the pile",
              Not CBool(InvokePrivateResult(pool, "IsActiveCallConfirm", New Object() {"IQ0DPO", newcomer, answering1})))
        ' Taking the match out again leaves only the one active caller for the discipline checks
        ' that follow.
        waiters.Remove(waitingMatch)
        ' Plain closings such as TU, R and EE all count toward the gap when they carry no own
        ' call.
        engine.UpdateOwnCallDiscipline(QsoUserActionKind.Tu, False, "EE")
        Check("the third QSO without the own call only thins the pile (gap 3 of 8)",
              engine.QsosSinceOwnCall = 3 AndAlso Not pool.CallersSilenced AndAlso pool.OwnCallGapQsos = 3)
        ' Five more closings bring the count from 3 to 8, the point where the pile goes silent.
        For i = 4 To 8
            engine.UpdateOwnCallDiscipline(QsoUserActionKind.Tu, False, "TU")
        Next
        Check("after 8 QSOs without the own call nobody calls",
              engine.QsosSinceOwnCall = 8 AndAlso pool.CallersSilenced)
        engine.UpdateOwnCallDiscipline(QsoUserActionKind.Tu, False, "TU DL2CC")
        Check("TU with the own call brings the pile back",
              engine.QsosSinceOwnCall = 0 AndAlso Not pool.CallersSilenced AndAlso pool.OwnCallGapQsos = 0)
        ' With the caller back to waiting there is no QSO for the TU to
        ' close, so it must not count.
        waiters(0).State = ContestCallerState.Waiting
        engine.UpdateOwnCallDiscipline(QsoUserActionKind.Tu, False, "TU")
        Check("a TU with no QSO being worked does not count", engine.QsosSinceOwnCall = 0)
        ' The fixture is ended before the next engine is set up.
        EndFixture(engine)

        ' MissingElementFor decides what a caller still asks for: where the
        ' contest requires a report, a missing report is asked with RST?,
        ' a missing number with NR?.
        Dim compCfg = New ContestPoolConfig With {.Contest = cwwDef, .RequireReport = True}
        ' As the checks read it, the second argument is whether the number has been received and
        ' the third whether a report has. The fill text is built 40 times in case its wording
        ' varies between calls, and every variant must contain RST?.
        Check("Competition: no report yet — the caller asks RST?",
              ClassContestCallerPool.MissingElementFor(compCfg, True, False,
                                                       QsoUserActionKind.HisCallAndExchange, True) = "RST" AndAlso
              Enumerable.Range(0, 40).All(Function(i) ClassQsoContentGenerator.Instance.BuildFillRequest(
                  "RST", True, False, False).Contains("RST?")))
        Check("Competition: report but no number — NR?",
              ClassContestCallerPool.MissingElementFor(compCfg, False, True,
                                                       QsoUserActionKind.ExchangeOnly, True) = "NR")
        Check("Competition: report and number — complete",
              ClassContestCallerPool.MissingElementFor(compCfg, True, True,
                                                       QsoUserActionKind.Tu, True) Is Nothing)
        ' In the Pile-Up a report is always wanted: a TU that closes the QSO
        ' without any report still gets the fill.
        Dim pileCfgA = New ContestPoolConfig With {
            .Contest = ClassContestDefinition.Dxpedition(), .RequireReport = True}
        Check("Competition Pile-Up 5NN: a TU without any report gets a fill (the station's call-confirm round)",
              ClassContestCallerPool.MissingElementFor(pileCfgA, False, False,
                                                       QsoUserActionKind.Tu, True) = "RST")
        ' Contests whose exchange is name and number carry no report: name +
        ' number completes the QSO, only a missing number is asked for.
        For Each guardId As String In {"cwt", "cwopen"}
            Dim guardCfg = New ContestPoolConfig With {
                .Contest = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = guardId), .RequireReport = True}
            Check($"{guardId}: name + number without a report is complete",
                  ClassContestCallerPool.MissingElementFor(guardCfg, True, False,
                                                           QsoUserActionKind.HisCallAndExchange, True) Is Nothing)
            Check($"{guardId}: a TU after name + number completes",
                  ClassContestCallerPool.MissingElementFor(guardCfg, True, False,
                                                           QsoUserActionKind.Tu, True) Is Nothing)
            Check($"{guardId}: without the number the caller still asks NR?",
                  ClassContestCallerPool.MissingElementFor(guardCfg, False, False,
                                                           QsoUserActionKind.ExchangeOnly, True) = "NR")
        Next
        ' When the user sends the number and the style expects a report, the
        ' caller asks for the report first — even from a non-member, even
        ' after the user's TU: the QSO is not complete without the report.
        For Each focId As String In {"focm", "focbw"}
            Dim focCfg = New ContestPoolConfig With {
                .Contest = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = focId),
                .UserSendsNumber = True, .RequireReport = True}
            Check($"{focId}: name + number without a report — the station asks RST?, also after a TU and from a non-member",
                  ClassContestCallerPool.MissingElementFor(focCfg, True, False,
                      QsoUserActionKind.HisCallAndExchange, True) = "RST" AndAlso
                  ClassContestCallerPool.MissingElementFor(focCfg, True, False,
                      QsoUserActionKind.Tu, True) = "RST" AndAlso
                  ClassContestCallerPool.MissingElementFor(focCfg, False, False,
                      QsoUserActionKind.HisCallAndExchange, False) = "RST")
            Check($"{focId}: report, name and number — complete",
                  ClassContestCallerPool.MissingElementFor(focCfg, True, True,
                      QsoUserActionKind.HisCallAndExchange, True) Is Nothing)
        Next
        ' Practice keeps the old, lenient rule.
        compCfg.RequireReport = False
        Check("practice keeps the old rule (no report needed)",
              ClassContestCallerPool.MissingElementFor(compCfg, True, False,
                                                       QsoUserActionKind.Tu, True) Is Nothing)

        ' WAG on the DL side: an over that carries the own DOK counts as the
        ' exchange.
        Dim wagDef = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "wag")
        Dim engineWag As New ClassContestArenaEngine(New ControlledRouter())
        SeedEngine(engineWag, New ContestArenaSessionConfig() With {
            .Style = QsoStyleDefinition.FromContest(wagDef),
            .Contest = wagDef,
            .MyCall = "DL2CC",
            .MyDok = "P07",
            .Mode = ContestArenaMode.Competition})
        ' The over carries the own DOK P07 rather than a number, and Item3 must still report it as
        ' the exchange.
        Check("WAG DL side: the own DOK counts as the exchange",
              engineWag.ApplyCompetitionOverRules(QsoUserActionKind.HisCallAndExchange,
                                                  False, "DK1AB 5NN P07", False).Item3)
        EndFixture(engineWag)
        Check("own DOK: P7 becomes P07, NM and A24 stay",
              ClassDarcDokService.NormalizeUserDok("p7") = "P07" AndAlso
              ClassDarcDokService.NormalizeUserDok("NM") = "NM" AndAlso
              ClassDarcDokService.NormalizeUserDok("A24") = "A24")
        ' P7 is rejected even though NormalizeUserDok makes it P07, so a keyed DOK only passes
        ' once it has been normalised.
        Check("own DOK needs three characters or NM",
              Not ClassDarcDokService.IsValidUserDok("P") AndAlso
              Not ClassDarcDokService.IsValidUserDok("P7") AndAlso
              ClassDarcDokService.IsValidUserDok("P07") AndAlso
              ClassDarcDokService.IsValidUserDok("NM"))
    End Sub


    Private Sub TestLiveReceiver()
        ' The tolerance is 10 % of the expected value, so every expected value used with it is
        ' positive.
        Dim nearlyEqual As Func(Of Double, Double, Boolean) =
            Function(measured, expected) Math.Abs(measured - expected) <= 0.1 * expected

        ' Unity: a station in the middle of the passband passes at full level,
        ' well below clipping.
        Dim rx As New ClassContestReceiver With {.CenterHz = 600, .BandwidthHz = 500}
        Dim centered = RunReceiver(rx, 600)
        Check($"RX: a station on the centre passes at unity ({ToneAmplitude(centered, 600):F3} of 0.500)",
              nearlyEqual(ToneAmplitude(centered, 600), 0.5) AndAlso
              centered.All(Function(v) IsFinite(v) AndAlso Math.Abs(v) <= 1))

        ' RIT: +200 Hz moves the sounding station up to 800 Hz in the passband.
        rx = New ClassContestReceiver With {.CenterHz = 600, .BandwidthHz = 500}
        Dim rit = RunReceiver(rx, 600, Sub() rx.RitHz = 200)
        ' The expected level is the gain at offset 0. The check treats the RIT-shifted tone as
        ' still centred in the filter, with only its pitch moved to 800 Hz.
        Dim ritGain = 0.5 * rx.PassbandGain(0, 44100)
        Check($"RX: RIT +200 shifts the sounding station to 800 Hz ({ToneAmplitude(rit, 800):F3} of {ritGain:F3}, " &
              $"600 Hz left {ToneAmplitude(rit, 600):F4})",
              nearlyEqual(ToneAmplitude(rit, 800), ritGain) AndAlso ToneAmplitude(rit, 600) < 0.005)

        ' A station 300 Hz off passes as the filter shapes it.
        rx = New ClassContestReceiver With {.CenterHz = 600, .BandwidthHz = 500}
        Dim offset = RunReceiver(rx, 900)
        Dim offsetGain = 0.5 * rx.PassbandGain(300, 44100)
        ' 300 Hz lies past the −6 dB point at BW/2 = 250 Hz, so the level must fall under half of
        ' 0.5.
        Check($"RX: 300 Hz off at BW 500 follows the filter ({ToneAmplitude(offset, 900):F3} of {offsetGain:F3})",
              nearlyEqual(ToneAmplitude(offset, 900), offsetGain) AndAlso offsetGain < 0.25)

        ' Setting a narrower bandwidth mid-stream takes effect on the next block.
        rx = New ClassContestReceiver With {.CenterHz = 600, .BandwidthHz = 500}
        ' At BW 200 the stopband starts near 142 Hz, so a caller 300 Hz off must vanish once the
        ' new bandwidth applies.
        Dim narrowed = RunReceiver(rx, 900, Sub() rx.BandwidthHz = 200)
        Check($"RX: BW 200 set mid-stream removes a caller 300 Hz off ({ToneAmplitude(narrowed, 900):F5})",
              ToneAmplitude(narrowed, 900) < 0.005)

        ' The rectifier mirrors a band across the oscillator; the stage does
        ' not — a CW receiver passes only its chosen side.
        rx = New ClassContestReceiver With {.CenterHz = 600, .BandwidthHz = 1000, .RitHz = 200}
        ' With RIT +200 the 300 Hz tone sounds at 500 Hz and is judged by the gain at −300 Hz,
        ' inside BW 1000. The 100 Hz product must stay 40 dB under it.
        Dim mirrored = RunReceiver(rx, 300)
        Dim image = ToneAmplitude(mirrored, 500)
        Dim leak = ToneAmplitude(mirrored, 100)
        Check($"RX: the mirror sideband stays out ({image:F3} at 500 Hz, {leak:F5} at 100 Hz)",
              nearlyEqual(image, 0.5 * rx.PassbandGain(-300, 44100)) AndAlso leak < 0.01 * image)

        ' A band station 1130 Hz from the VFO at a bandwidth of 300 Hz must
        ' not be heard at all.
        rx = New ClassContestReceiver With {.CenterHz = 600, .BandwidthHz = 300, .VfoHz = 14015920}
        ' The station sits 1130 Hz from the VFO and is rendered at a 600 Hz pitch, so it would
        ' sound at 1730 Hz. At BW 300 the stopband starts near 213 Hz. The 1e-6 limit is about 114
        ' dB under the 0.5 source.
        Dim farBand = RunReceiver(rx, 600, Nothing, 14015920, 1130, 600)
        Check($"RX: a band station 1130 Hz off at BW 300 is silent ({ToneAmplitude(farBand, 1730):E1})",
              ToneAmplitude(farBand, 1730) < 0.000001)

        ' 100 Hz away it lies inside the passband (Δ < BW/2): it passes —
        ' exactly as the filter shapes it.
        rx = New ClassContestReceiver With {.CenterHz = 600, .BandwidthHz = 300, .VfoHz = 14015920}
        ' 100 Hz is under BW/2 = 150 Hz, so the station stays inside the passband.
        Dim nearBand = RunReceiver(rx, 600, Nothing, 14015920, 100, 600)
        Dim nearBandGain = 0.5 * rx.PassbandGain(100, 44100)
        Check($"RX: a band station 100 Hz off at BW 300 passes as the filter shapes it ({ToneAmplitude(nearBand, 700):F3} of {nearBandGain:F3})",
              nearlyEqual(ToneAmplitude(nearBand, 700), nearBandGain))

        ' One filter curve for every bandwidth and sample rate: flat near the
        ' centre, −6 dB at BW/2, at least −60 dB from 0.71 × BW.
        Dim bandDb As Func(Of Double, Integer, Double) =
            Function(f, bw) 20 * Math.Log10(Math.Max(0.000000000001, RxLowPass.Gain(f, bw, 44100)))
        Check($"RX filter 500 Hz: flat to ±150 ({bandDb(150, 500):0.00} dB), −6 dB at ±250 ({bandDb(250, 500):0.0}), −60 dB from ±354 ({bandDb(354, 500):0.0}; {bandDb(500, 500):0.0} at ±500, {bandDb(1000, 500):0.0} at ±1000)",
              bandDb(0, 500) > -0.01 AndAlso bandDb(150, 500) > -0.1 AndAlso
              Math.Abs(bandDb(250, 500) + 6) < 0.3 AndAlso bandDb(354, 500) < -59.5 AndAlso
              bandDb(500, 500) < -59.5 AndAlso bandDb(1000, 500) < -59.5)
        ' 11025 is the noise bed's rate. The same bandwidth must give the same −6 dB point there
        ' as at 44100, or noise and stations would be shaped differently.
        Check($"RX filter 300 Hz: −6 dB at ±150 ({bandDb(150, 300):0.0}), −60 dB from ±212 ({bandDb(213, 300):0.0}); the noise bed's rate gives the same curve ({bandDb(150, 300):0.0} vs {20 * Math.Log10(RxLowPass.Gain(150, 300, 11025)):0.0})",
              Math.Abs(bandDb(150, 300) + 6) < 0.3 AndAlso bandDb(213, 300) < -59.5 AndAlso
              Math.Abs(20 * Math.Log10(RxLowPass.Gain(150, 300, 11025)) + 6) < 0.3)

        ' A band voice at the stopband edge: its share tapers down from the
        ' edge and vanishes at 1.2 × the edge. Within the edge (350 of 354 Hz
        ' at BW 500) it stays full.
        Check("RX filter: the stopband edge is 0.71 × BW; a band voice's share is 1 up to it and tapers to 0 at 1.2 × it",
              Math.Abs(ClassContestReceiver.StopbandEdgeHz(500) - 353.9) < 0.5 AndAlso
              ClassContestReceiver.StopbandShare(350, 500, 44100) = 1 AndAlso
              ClassContestReceiver.StopbandShare(390, 500, 44100) > 0 AndAlso
              ClassContestReceiver.StopbandShare(390, 500, 44100) < 1 AndAlso
              ClassContestReceiver.StopbandShare(430, 500, 44100) = 0)
    End Sub


    ''' <summary>
    ''' Runs a mono tone through the stage in chunks — an optional change is
    ''' applied mid-stream and must take effect with the very next block. The
    ''' first block lets the filter settle; only the second block is returned
    ''' for measuring.
    ''' </summary>
    Private Function RunReceiver(rx As ClassContestReceiver, toneHz As Double,
                                 Optional change As Action = Nothing,
                                 Optional vfoAtStartHz As Long = 0,
                                 Optional stationOffsetHz As Integer = 0,
                                 Optional renderPitchHz As Double = 0) As Single()
        Dim source As New SignalGenerator(44100, 1) With
            {.Type = SignalGeneratorType.Sin, .Frequency = toneHz, .Gain = 0.5}
        Dim stage = rx.CreateStage(source, vfoAtStartHz, stationOffsetHz, renderPitchHz)
        Dim feed = Sub(buffer() As Single, count As Integer)
                       Dim offset = 0
                       Do While offset < count
                           Dim read = stage.Read(buffer, offset, count - offset)
                           ' A stage that returns nothing would otherwise loop forever. The unread
                           ' rest of the buffer stays zero, which then shows up as a low measured
                           ' level.
                           If read <= 0 Then Exit Sub
                           offset += read
                       Loop
                   End Sub
        ' The block sizes are 22050 samples (0.5 s) to settle, 8820 (0.2 s) more after the change,
        ' then a full second measured. A settled filter is measured, and the change has been in
        ' force for a while before the measured block begins.
        Dim first(44099) As Single
        feed(first, 22050)
        If change IsNot Nothing Then
            change()
            feed(first, 8820)
        End If
        Dim second(44099) As Single
        feed(second, second.Length)
        Return second
    End Function

    ''' <summary>
    ''' Amplitude of a steady tone at the given frequency — by quadrature
    ''' correlation over the whole block.
    ''' </summary>
    Private Function ToneAmplitude(samples() As Single, hz As Double) As Double
        ' The sample rate is fixed at 44100 here and must match the generator in RunReceiver, or
        ' every measured level drifts.
        Dim omega = 2 * Math.PI * hz / 44100
        Dim sumCos As Double = 0
        Dim sumSin As Double = 0
        For i = 0 To samples.Length - 1
            sumCos += samples(i) * Math.Cos(omega * i)
            sumSin -= samples(i) * Math.Sin(omega * i)
        Next
        ' The correlation sums reach N·A/2 for a tone of amplitude A, so 2/N scales them back to
        ' A. With 44100 samples at 44100 Hz every integer test frequency fits whole cycles into
        ' the block, so there is no leakage: 600 Hz gives exactly 600 cycles, and a 0.5 sine
        ' measures 0.500.
        Return 2 * Math.Sqrt(sumCos * sumCos + sumSin * sumSin) / samples.Length
    End Function

    Private Sub TestFirstReplyWindow()
        ' The first re-call window covers the operator's reaction time: at
        ' 25 WPM it lies between 2.8 and 4.2 s, it shrinks with speed, and it
        ' never drops under 2.4 s.
        Dim windows25 = Enumerable.Range(0, 3000).
            Select(Function(i) ClassContestCallerPool.FirstReplyWindowMsFor(1 + i Mod 3, 1.0)).ToList()
        Check("first re-call window at 25 WPM stays within 2.8–4.2 s",
              windows25.All(Function(ms) ms >= 2800 AndAlso ms <= 4200))
        Check("first re-call window at 25 WPM averages ~3.4 s",
              Math.Abs(windows25.Average() - 3400) < 150)
        Dim windows35 = Enumerable.Range(0, 3000).
            Select(Function(i) ClassContestCallerPool.FirstReplyWindowMsFor(1 + i Mod 3, 0.7142857142857143)).ToList()
        Check("first re-call window shrinks with speed",
              windows35.Average() < windows25.Average())
        Dim windows55 = Enumerable.Range(0, 3000).
            Select(Function(i) ClassContestCallerPool.FirstReplyWindowMsFor(1 + i Mod 3, 0.55)).ToList()
        ' Scaling 2.8 s by 0.55 would give about 1.5 s. The check requires the 2.4 s floor to hold
        ' instead.
        Check("first re-call window never drops under 2.4 s at high WPM",
              windows55.All(Function(ms) ms >= 2400))
    End Sub


End Module
End Namespace
