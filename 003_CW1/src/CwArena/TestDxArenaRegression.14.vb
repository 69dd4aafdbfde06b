' These regression tests drive the contest arena's caller pool, band stations and engine, reaching
' private members through the GetField, SetField, InvokePrivate and InvokePrivateResult helpers
' and reporting each expectation through Check. The first test renders a report to measure the
' voice's trailing silence, then checks that a caller's SoundingEndedUtc and a band station's
' LastOverEndedUtc are stamped that far before the audio ends. The second checks which standing-by
' station a TU completes, and when the auto-log call is replaced or cleared. The third sends the
' partial call CC by ESM and by paddle, with one or two matching callers. Each test builds its own
' pool or engine, and none shares state with another.
Imports System.Threading

Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>
    ''' A caller's voice is rendered with trailing silence after its last element. The
    ''' caller's <see cref="ClassContestCaller.SoundingEndedUtc"/> and a band station's last
    ''' over must both mark the last element, not the end of that silence.
    ''' </summary>
    Private Async Function TestOverEndsAtLastElementAsync() As Task
        ' Render the report directly and measure how far the voice runs past its last element.
        Dim player As ClassPileUpMorsePlayer = New ClassPileUpMorsePlayer()
        ' The player's private MorseCode table is read by reflection, so the generator below keys
        ' exactly the characters the player would; if the field were renamed, GetField would
        ' return Nothing and GetValue would throw.
        Dim codeField = GetType(ClassPileUpMorsePlayer).GetField("MorseCode",
            Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Dim code = CType(codeField.GetValue(player), Dictionary(Of Char, String))
        ' VariationPercent = 0 and the fixed seed Random(7) keep element timing repeatable, so the
        ' measured tail can be compared with a tolerance of a few milliseconds.
        Dim param = New ClassPileUpParameter() With {.Wpm = 28, .Frequency = 600, .Amplitude = 0.5, .VariationPercent = 0}
        Dim voice = New ClassPileUpMorsePlayer.VoiceGenerator("5NN5", param, New Random(7), code, CancellationToken.None, False)
        Dim fbuf(4095) As Short
        ' Fill is called until it returns 0, so the whole report, trailing silence included, has
        ' been rendered before TailMs is read.
        Do
        Loop While voice.Fill(fbuf, 0, fbuf.Length) > 0
        ' At 28 WPM a dot lasts 1200/28 ≈ 42.857 ms, so the three-dot character gap is 128.571 ms;
        ' the remaining 50 ms is the pad, for 178.571 ms in all.
        Dim expectedTailMs As Double = 178.57142857142858
        Check($"the voice runs {voice.TailMs:0} ms past the report's last element (a character gap and the pad: {expectedTailMs:0} ms at 28 WPM)",
            Math.Abs(voice.TailMs - expectedTailMs) < 3)

        ' A caller's voice must expose the same instant as the report's last element.
        Dim style As QsoStyleDefinition = QsoStyleDefinition.FromContest(ClassContestDefinition.Dxpedition())
        Dim audio As ClassContestBandAudio = New ClassContestBandAudio()
        ' The band audio is disposed at once; the only part used below is its private _lastTailMs
        ' map, which is seeded by hand.
        audio.Dispose()
        Dim cfg As ContestPoolConfig = New ContestPoolConfig() With {.Contest = style.Contest, .MaxVoices = 2}
        ' The token is already cancelled and every callback is a no-op, so the pool has nothing to
        ' report back to during PlayCallerAsync.
        Dim pool As ClassContestCallerPool = New ClassContestCallerPool(cfg, audio, New CancellationToken(True),
            Function() Persona("DL8LAS"), Sub(m) Return, Sub(a, b) Return, Sub(a, b) Return, Sub() Return, Sub() Return)
        ' The caller's voice ran the expected tail past its last element.
        Dim callerPersona As QsoPersona = Persona("K1TT")
        Dim caller As ClassContestCaller = New ClassContestCaller(callerPersona, New ClassQsoSimOperator(
            ClassQsoContentGenerator.Instance, callerPersona, style.Id, "DL2CC", QsoOperatorState.SentExchange, style.Contest, True))
        ' The tail is stored against this caller object, so PlayCallerAsync finds exactly 178.57
        ' ms for it without any real audio being rendered.
        GetField(Of Dictionary(Of Object, Double))(audio, "_lastTailMs")(caller) = expectedTailMs
        Dim callerOverEndedMsAgo As Double
        Dim bandContext As ArenaBandContext
        Dim stationOverEndedMsAgo As Double
        Await CType(InvokePrivateResult(pool, "PlayCallerAsync", caller, "5NN5"), Task(Of Boolean))
        ' If SoundingEndedUtc were stamped when playback returned, the elapsed time would be near
        ' 0 and fail the lower bound of tail − 5 ms; the upper bound of tail + 200 ms allows for
        ' scheduling delay.
        callerOverEndedMsAgo = (DateTime.UtcNow - caller.SoundingEndedUtc).TotalMilliseconds
        Check($"the caller's over ends at its last element, {callerOverEndedMsAgo:0} ms before its voice did — a TU started then is not over it",
            callerOverEndedMsAgo >= expectedTailMs - 5 AndAlso callerOverEndedMsAgo < expectedTailMs + 200)

        ' A band station's over is measured from its last element as well.
        Dim station As ClassArenaBandStation = New ClassArenaBandStation(Persona("K3DI"), Nothing, 14025000)
        ' PlayStation completes at once with True, and OverTailMs gives the same tail for any
        ' station, so KeyAsync must back-date LastOverEndedUtc by that amount.
        bandContext = New ArenaBandContext() With {
            .PlayStation = Function(s, text) Task.FromResult(True),
            .OverTailMs = Function(s As ClassArenaBandStation) expectedTailMs}
        ' KeyAsync is awaited as a plain Task, and the station's timestamp is read straight
        ' afterwards, as with the caller.
        Await CType(InvokePrivateResult(station, "KeyAsync", bandContext, "CQ TEST K3DI", CancellationToken.None), Task)
        stationOverEndedMsAgo = (DateTime.UtcNow - station.LastOverEndedUtc).TotalMilliseconds
        Check($"a band station's CQ ends at its last element, {stationOverEndedMsAgo:0} ms before its voice did",
            stationOverEndedMsAgo >= expectedTailMs - 5 AndAlso stationOverEndedMsAgo < expectedTailMs + 200)
    End Function

    ''' <summary>
    ''' A TU completes the QSO of a station standing by that sent its exchange, and only
    ''' that one. Auto-log takes the call keyed with a TU, and a CQ keeps that call until
    ''' the dispatch has logged the completed QSO.
    ''' </summary>
    Private Async Function TestAutoLogFieldLogAsync() As Task
        Dim fixture As New ContestFixture2()
        fixture.Style = QsoStyleDefinition.FromContest(ClassContestDefinition.Dxpedition())
        ' Both fixture methods are wrapped in delegates; each createPool call yields a fresh pool,
        ' and addCaller adds one caller in the given operator state.
        Dim createPool As New Func(Of ClassContestCallerPool)(AddressOf fixture.CreatePool)
        Dim addCaller As New Func(Of ClassContestCallerPool, String, QsoOperatorState, ClassContestCaller)(AddressOf fixture.AddCaller)
        Dim pool As ClassContestCallerPool = createPool.Invoke()
        Dim caller As ClassContestCaller = addCaller.Invoke(pool, "K7XC", QsoOperatorState.SentExchange)
        ' A TU over with the text 73 and every other option off or Nothing, so only the
        ' standing-by caller's state decides the outcome.
        Await pool.HandleUserOverAsync(QsoUserActionKind.Tu, "73", False, False, Nothing, False, False, Nothing, False)
        Check("TU completes the QSO of the station standing by after a double",
            caller.Op.State = QsoOperatorState.Done AndAlso GetField(Of ClassContestCaller)(pool, "_standingBy") Is Nothing)
        ' A separate pool keeps the first scenario's completed QSO from affecting this one.
        Dim idlePool As ClassContestCallerPool = createPool.Invoke()
        Dim idleCaller As ClassContestCaller = addCaller.Invoke(idlePool, "W1AW", QsoOperatorState.AnsweredCq)
        Await idlePool.HandleUserOverAsync(QsoUserActionKind.Tu, "TU", False, False, Nothing, False, False, Nothing, False)
        ' A caller added as AnsweredCq is expected to end in operator state Idle and still be
        ' Waiting, not Done.
        Check("TU does not complete a standing-by station that never sent its exchange",
            idleCaller.Op.State = QsoOperatorState.Idle AndAlso idleCaller.State = ContestCallerState.Waiting)

        Dim router As ControlledRouter = New ControlledRouter() With {.CompleteNormally = True}
        Dim engine As ClassContestArenaEngine = New ClassContestArenaEngine(router)
        SeedEngine(engine, New ContestArenaSessionConfig() With {
            .Style = fixture.Style, .Contest = fixture.Style.Contest, .MyCall = "DL2CC"})
        ' A fresh pool is injected so the engine starts with no callers, and AutoLogCaptureCall is
        ' then invoked directly.
        SetField(engine, "_pool", createPool.Invoke())
        engine.AutoLogEnabled = True
        ' YF4LSL stands for the call copied wrongly before the user corrected it with a TU.
        SetField(engine, "_autoCall", "YF4LSL")

        ' Busting into a call with a TU: the call keyed with the TU is the one in the log.
        InvokePrivate(engine, "AutoLogCaptureCall", QsoUserActionKind.Tu, "YF4LSP TU", "YF4LSP")
        Check("the call keyed with TU replaces the busted auto-log call", GetField(Of String)(engine, "_autoCall") = "YF4LSP")
        ' A CQ keeps the busted TU's call live until the dispatch logged the completed QSO.
        InvokePrivate(engine, "AutoLogCaptureCall", QsoUserActionKind.Cq, "TU QRZ", "")
        Check("a CQ keeps the auto-log call until the dispatch logged the completed QSO", GetField(Of String)(engine, "_autoCall") = "YF4LSP")
        ' Only after AutoLogAfterDispatch runs for the CQ is the call cleared to an empty string.
        InvokePrivate(engine, "AutoLogAfterDispatch", False, QsoUserActionKind.Cq)
        Check("after the dispatch the CQ starts a fresh auto-log call", GetField(Of String)(engine, "_autoCall") = "")
        EndFixture(engine)
    End Function

    Private Async Function TestLetterPartialAddressAsync() As Task
        ' ESM and paddle both send the partial call CC with the WAG exchange.  With one
        ' caller ending in CC that caller is selected; with two, none is.
        For Each paddleMode As Boolean In {False, True}
            ' The loop variable only chooses which call list is built; _dokUserIsGerman is set to
            ' True on the engine in every pass.
            For Each dokUserIsGerman As Boolean In {False, True}
                Dim contest As ClassContestDefinition =
                    ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "wag")
                Dim style As QsoStyleDefinition = QsoStyleDefinition.FromContest(contest)
                ' Hold starts true, so the ESM send cannot finish until the test releases the
                ' router.
                Dim router As ControlledRouter = New ControlledRouter() With {.CompleteNormally = True, .Hold = True}
                Dim engine As ClassContestArenaEngine = New ClassContestArenaEngine(router)
                SeedEngine(engine, New ContestArenaSessionConfig() With {
                    .Style = style, .Contest = contest, .MyCall = "DL2CC",
                    .MyDok = "A24", .Mode = ContestArenaMode.Competition,
                    .CompetitionPaddle = paddleMode})
                SetField(engine, "_dokUserIsGerman", True)

                Dim poolCfg As ContestPoolConfig = New ContestPoolConfig() With {
                    .Contest = contest, .StyleId = style.Id, .UserCall = "DL2CC",
                    .RequireReport = True, .MaxVoices = 4}
                ' No audio object and an already-cancelled token, so selecting callers never plays
                ' anything.
                Dim pool As ClassContestCallerPool = New ClassContestCallerPool(poolCfg, Nothing, New CancellationToken(True),
                    Function() Persona("DL8LAS"), Sub(s) Return, Sub(a, b) Return, Sub(a, b) Return, Sub() Return, Sub() Return)
                SetField(engine, "_pool", pool)
                ' Callers are added straight to the pool's private list, so all three are present
                ' and Waiting before the user sends.
                Dim callers As List(Of ClassContestCaller) = GetField(Of List(Of ClassContestCaller))(pool, "_callers")
                ' With the first list both IU1HCC and DL1CC end in CC, which makes CC ambiguous;
                ' with the second, only IU1HCC matches.
                Dim calls As String() = If(dokUserIsGerman, {"IU1HCC", "DL1CC", "PR5J"}, {"IU1HCC", "PR5J", "EA4OY"})
                For Each callSign As String In calls
                    Dim callerPersona As QsoPersona = Persona(callSign)
                    callerPersona.SerialGiven = 238
                    callers.Add(New ClassContestCaller(callerPersona,
                        New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, callerPersona, style.Id, "DL2CC",
                            QsoOperatorState.AnsweredCq, contest, True)) With {
                        .State = ContestCallerState.Waiting, .Patience = 10})
                Next

                Try
                    If paddleMode Then
                        ' Each word becomes a CwToken with the elements it would be keyed as,
                        ' standing in for a decoded paddle over.
                        Dim words() As String = "CC 5NN A24".Split(" "c)
                        Dim partialTokens As List(Of CwToken) = words.Select(
                            Function(w As String) New CwToken(w, ClassCwIntentParser.ElementsForText(w))).ToList()
                        Await CType(InvokePrivateResult(engine, "ProcessDecodedOverAsync",
                            partialTokens, "CC 5NN A24", False, QsoConversationKind.OwnPaddle, False), Task)
                    Else
                        Dim esmMacros As QsoFunctionKeySet = ClassCwMessageMacros.GetDefaultKeySet(style, True)
                        ' EsmEnterAsync starts with only CC in the call field, and its sends wait
                        ' on the held router.
                        Dim sendTask As Task = engine.EsmEnterAsync(esmMacros, Fields("CC"), Nothing)
                        router.Hold = False
                        router.FinishSend(True)
                        ' WaitAsync throws a TimeoutException if the ESM sequence is not done
                        ' within two seconds, which ends the pass through Finally.
                        Await sendTask.WaitAsync(TimeSpan.FromSeconds(2))
                        ' The partial must go out as typed, followed by the report and the DOK, as
                        ' two separate sends.
                        Check("ESM sends the actual partial and WAG exchange: " & String.Join(" / ", router.Messages),
                            router.Messages.SequenceEqual({"CC", "5NN A24"}))
                    End If

                    Dim modeName As String = If(paddleMode, "Paddle", "ESM")
                    If dokUserIsGerman Then
                        Check(modeName & " ambiguous CC does not select an arbitrary caller", pool.ActiveCaller Is Nothing)
                        ' Callers 0 and 1 both end in CC and stay unparked so either may repeat;
                        ' PR5J at index 2 matches nothing and is parked.
                        Check(modeName & " both CC callers may repeat, unrelated PR5J stands by",
                            Not callers(0).Parked AndAlso Not callers(1).Parked AndAlso callers(2).Parked)
                    Else
                        Check(modeName & " partial CC selects IU1HCC", pool.ActiveCaller Is callers(0))
                        Check(modeName & " IU1HCC receives both report and DOK and generates its exchange",
                            callers(0).UserSentReport AndAlso callers(0).UserSentNumeric AndAlso callers(0).Op.HasSentExchange)
                        ' The user's partial copy must stay as it was sent.
                        Check(modeName & " partial copy is not silently completed for the user",
                            GetField(Of String)(engine, "_lastSentHisCall") = "CC")
                    End If
                Finally
                    ' Finally runs EndFixture even when a send times out or throws, so each of the
                    ' four passes cleans up its engine.
                    EndFixture(engine)
                End Try
            Next
        Next
    End Function

End Module
End Namespace
