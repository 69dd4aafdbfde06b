' Runs the Arena engine and its caller pool through a scripted series of search-and-pounce
' situations and records each outcome with Check. An engine seeded for WPX gets a VFO through a
' private field. A one-station band and a caller pool are then wired to that VFO, and the pool's
' callbacks append station notes and sent texts to two lists whose last entries most checks read.
' Private fields are read, set and invoked by reflection throughout, so the order of steps
' matters. Each scenario resets the shares and fields it changed, and the checks rely on edits to
' _poolConfig reaching the live pool.
Imports System.Reflection
Imports System.Threading

Namespace CW1
Partial Module TestDxArenaRegression

    '''<summary>The Arena band in search and pounce: the switch between Run
    ''' and S&amp;P, a band station answering my call, leaving it behind by
    ''' tuning away, the pile, partial and busted calls, AGN? and the dupe
    ''' already in the log.</summary>
    Private Async Function TestArenaBandSearchPounceAsync() As Task
        ' Single throws unless exactly one built-in contest has the Id "wpx", so a missing or
        ' duplicated definition stops the test here.
        Dim contest As ClassContestDefinition = ClassContestDefinition.BuiltIns().Single(
            Function(c As ClassContestDefinition) c.Id = "wpx")
        ' The same style goes to the engine session, the station's operators and the pool, so all
        ' three run one exchange format.
        Dim style As QsoStyleDefinition = QsoStyleDefinition.FromContest(contest)
        Dim _engine As New ClassContestArenaEngine(New ControlledRouter())
        ' DL2CC is the call that later checks look for in the texts the band station sends back.
        SeedEngine(_engine, New ContestArenaSessionConfig With {
            .Contest = contest, .Style = style, .MyCall = "DL2CC", .Wpm = 28,
            .ToneHz = 600})
        ' No VFO is attached yet, so the engine has nothing that could put it in S&P.
        Check("without the band the Arena always runs", _engine.EffectiveRunMode)
        ' The receive frequency matches the band station's 14025000 Hz, so calls land on it until
        ' a scenario tunes away.
        Dim _vfo As New ClassArenaVfo(14025000L, Nothing)
        ' The VFO is set on the private field directly; from here the engine's run mode follows
        ' the VFO's mode.
        SetField(_engine, "_vfo", _vfo)
        ' Key index 0 is F1; its semantic 0 is taken as CQ here, and 11 in S&P as QRL?.
        Check("band on, no CQ yet: Run, F1 = CQ",
              _engine.EffectiveRunMode AndAlso
              CInt(InvokePrivateResult(_engine, "SemanticForKey", New Object() {0})) = 0)
        ' The first toggle puts the VFO in S&P; a later toggle flips it once more before the band
        ' scenarios begin.
        _vfo.ToggleMode()
        '' In S&P, F1 is QRL? and ESM Enter with an empty call sends my call.
        Check("S&P: F1 = QRL?, ESM Enter with an empty call sends my call",
              Not _engine.EffectiveRunMode AndAlso
              CInt(InvokePrivateResult(_engine, "SemanticForKey", New Object() {0})) = 11 AndAlso
              ClassCwMessageMacros.AdviseEnter(
                  _engine.BuildEsmState(Fields(""))) = EsmActionKind.SendMyCall)
        '' The switch back to Run is the second F1, right after a QRL?.
        SetField(_engine, "_lastOwnAction", QsoUserActionKind.Other)
        ' Whether the second F1 switches to Run depends only on the last own action; the three
        ' values below are tried in order to show that only Qrl arms it.
        Check("S&P: F1 is QRL? while nothing was sent",
              Not _engine.SecondF1SwitchesToRun)
        SetField(_engine, "_lastOwnAction", QsoUserActionKind.Qrl)
        Check("S&P: the F1 after a QRL? is due to switch to Run",
              _engine.SecondF1SwitchesToRun)
        ' Sending my call after the QRL? overwrites the last action, so the armed switch is lost.
        SetField(_engine, "_lastOwnAction", QsoUserActionKind.MyCall)
        Check("S&P: a call sent after the QRL? cancels the switch",
              Not _engine.SecondF1SwitchesToRun)
        ' The switch is re-armed before it is carried out, because SwitchToRunForCq is tested from
        ' the armed state.
        SetField(_engine, "_lastOwnAction", QsoUserActionKind.Qrl)
        ' After the switch the engine must be in Run with the switch disarmed, so a third F1 stays
        ' a plain CQ.
        _engine.SwitchToRunForCq()
        Check("S&P → Run: the second F1 sends the Run CQ",
              _engine.EffectiveRunMode AndAlso Not _engine.SecondF1SwitchesToRun AndAlso
              CInt(InvokePrivateResult(_engine, "SemanticForKey", New Object() {0})) = 0)
        ' Flips the VFO mode again so the band scenarios that follow run in S&P.
        _vfo.ToggleMode()

        '' A 60-wpm contest station on the band.
        Dim band As New ClassArenaBand(New Random(3), Nothing)
        Dim stationPersona As QsoPersona = Persona("OK1XYZ")
        stationPersona.Wpm = 60
        ' The factory builds a new operator for the station on every call; as OpFactory it lets
        ' the station replace its operator after a QSO, which the completion check detects by
        ' reference.
        Dim makeOp = Function() ContestSimOp(stationPersona, style, contest)
        ' The station sits on 14025000 Hz, the VFO's receive frequency, and starts with its own
        ' operator.
        Dim _bandStation As New ClassArenaBandStation(
            stationPersona, makeOp(), 14025000L) With {.OpFactory = makeOp}
        band.Add(_bandStation)
        ' Collects the pool's notes to the user (DOUBLED, NOBODY ANSWERS, GAVE UP …); checks
        ' mostly read the last one.
        Dim stationMessages As New List(Of String)

        ' The token goes to the pool and is cancelled only after StopAll, before both Using blocks
        ' dispose.
        Using _cancelSource As New CancellationTokenSource()
            Using _contestAudio As New ClassContestBandAudio()
                ' All three shares start at 0 so the station's answers are fixed until a scenario
                ' raises one to 1; the band and VFO tie the pool to the S&P station.
                Dim _poolConfig As New ContestPoolConfig With {
                    .Contest = contest,
                    .StyleId = style.Id,
                    .UserCall = "DL2CC",
                    .MaxVoices = 2,
                    .Band = band,
                    .Vfo = _vfo,
                    .UnheardCallShare = 0,
                    .MyCallQueryShare = 0,
                    .MyCallBustShare = 0,
                    .RequireReport = True}
                ' Receives each text sent toward me (the callback's second argument); checks match
                ' my call, partials and TU against its last entry.
                Dim sentTexts As New List(Of String)
                Dim callerPool As ClassContestCallerPool = Nothing
                ' Callbacks in order: persona factory, user note sink, an ignored two-string
                ' callback, sent-text sink, and two no-op actions.
                callerPool = New ClassContestCallerPool(
                    _poolConfig, _contestAudio, _cancelSource.Token,
                    Function() Persona("K1ABC"),
                    Sub(message As String) stationMessages.Add(message),
                    Sub(x As String, y As String)
                    End Sub,
                    Sub(callsign As String, text As String) sentTexts.Add(text),
                    Sub()
                    End Sub,
                    Sub()
                    End Sub)
                ' Placing the pool in the engine's private field lets the engine's over handling
                ' and the direct pool calls below share one pool.
                SetField(_engine, "_pool", callerPool)

                '' The waterfall's callers: a band station's own transmission
                '' is drawn by the band, the list shows the other voices.
                Dim sounding As Object = GetType(ClassContestBandAudio).GetField("_sounding", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(_contestAudio)
                ' A bare object works as a voice key that is neither a band station nor a caller.
                Dim oneShot As Object = New Object()
                sounding.GetType().GetMethod("set_Item").Invoke(sounding, New Object() {oneShot, (300, 0.6F, 14025300L)})
                ' The band station's entry is added as well, so the first check shows it is
                ' skipped while the bare object, not yet registered, is also skipped.
                sounding.GetType().GetMethod("set_Item").Invoke(sounding, New Object() {_bandStation, (0, 0.5F, 14025000L)})
                Check("waterfall callers: a band station's own voice is not listed (the band draws it)",
                      callerPool.SoundingCallers().Count = 0)
                ' Registering the bare object in the pool's one-shot set is what makes
                ' SoundingCallers list it.
                Dim oneShotVoices As HashSet(Of Object) = GetField(Of HashSet(Of Object))(callerPool, "_oneShotVoices")
                oneShotVoices.Add(oneShot)
                ' Each listed item pairs a frequency with an amplitude, e.g. (14025300, 0.6) for
                ' the one-shot entry; the Single 0.6 is compared with a 0.001 tolerance.
                Dim oneShotListed As List(Of (Long, Double)) = callerPool.SoundingCallers()
                Check("waterfall callers: a one-shot voice (QRM stranger, occupant, tuner, cop) is listed at its frequency while it sounds",
                      oneShotListed.Count = 1 AndAlso oneShotListed(0).Item1 = 14025300L AndAlso
                      Math.Abs(oneShotListed(0).Item2 - 0.6) < 0.001)
                ' The entries are removed again so later listings and rendering start from an
                ' empty table; Remove is looked up with an explicit Object parameter to pick that
                ' overload.
                oneShotVoices.Remove(oneShot)
                sounding.GetType().GetMethod("Remove", New Type() {GetType(Object)}).Invoke(sounding, New Object() {oneShot})
                sounding.GetType().GetMethod("Remove", New Type() {GetType(Object)}).Invoke(sounding, New Object() {_bandStation})

                ' A waiting, sounding caller at 14025050 Hz that has no entry in the audio's
                ' table, so its listing has to come from its key spans.
                Dim caller As New ClassContestCaller(Persona("K1ABC"), makeOp()) With {
                    .State = ContestCallerState.Waiting, .FrequencyHz = 14025050L,
                    .Amplitude = 0.5, .Sounding = True}
                Dim callers As List(Of ClassContestCaller) = GetField(Of List(Of ClassContestCaller))(callerPool, "_callers")
                callers.Add(caller)
                ' The span 0–60000 starts when the over starts now, so the current moment falls
                ' inside a keyed element and the caller is listed.
                caller.KeySpans = New (Integer, Integer)() {(0, 60000)}
                caller.OverStartedUtc = Date.UtcNow
                Dim inElement As List(Of (Long, Double)) = callerPool.SoundingCallers()
                ' The span 0–10 ended long before an over begun five seconds ago, so the current
                ' moment falls in a gap and the caller is not listed.
                caller.KeySpans = New (Integer, Integer)() {(0, 10)}
                caller.OverStartedUtc = Date.UtcNow.AddSeconds(-5)
                Dim inGap As List(Of (Long, Double)) = callerPool.SoundingCallers()
                ' The caller is taken out of the pool's list so it cannot answer any of the overs
                ' below.
                callers.Remove(caller)
                Check("waterfall callers: a caller not rendered draws from its Morse clock — listed in an element, not in a gap",
                      inElement.Count = 1 AndAlso inElement(0).Item1 = 14025050L AndAlso inGap.Count = 0)

                ' With nine voices sounding and five of them in the margin, MayRender(0) still
                ' passes while MayRender(2000) is refused; the margin count is then zeroed, so the
                ' third call is refused by the nine sounding voices alone.
                SetField(_contestAudio, "_soundingCount", 9)
                SetField(_contestAudio, "_marginCount", 5)
                Dim passbandHasSlots As Boolean = CBool(InvokePrivateResult(_contestAudio, "MayRender", New Object() {0}))
                Dim marginFull As Boolean = Not CBool(InvokePrivateResult(_contestAudio, "MayRender", New Object() {2000}))
                SetField(_contestAudio, "_marginCount", 0)
                Dim passbandFull As Boolean = Not CBool(InvokePrivateResult(_contestAudio, "MayRender", New Object() {0}))
                ' The sounding count is zeroed so the rendering limit cannot affect the overs that
                ' follow.
                SetField(_contestAudio, "_soundingCount", 0)
                Check("voice slots: nine sounding, five of them pre-rendered — the passband still has slots, the margin none; nine in the passband fill it",
                      passbandHasSlots AndAlso marginFull AndAlso passbandFull)

                ' A station marked as transmitting turns my call into a double, and no caller
                ' becomes active.
                _bandStation.IsTransmitting = True
                ' The over calls pass nine arguments; a plain MyCall over uses an empty text and
                ' False or Nothing for everything else.
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.MyCall, "", False, False, Nothing, False, False, Nothing, False)
                Check("S&P: calling while the station sends is a double",
                      stationMessages.Last().StartsWith("DOUBLED") AndAlso callerPool.ActiveCaller Is Nothing)
                _bandStation.IsTransmitting = False
                ' Receiving 1 kHz above the station (14026000 vs 14025000) puts the call off its
                ' frequency, so nobody answers.
                _vfo.SetRx(14026000L)
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.MyCall, "", False, False, Nothing, False, False, Nothing, False)
                Check("S&P: a call off the station's frequency gets no answer",
                      stationMessages.Last().StartsWith("NOBODY ANSWERS") AndAlso callerPool.ActiveCaller Is Nothing)
                _vfo.SetRx(14025000L)
                ' A share of 1 forces the unheard-call branch. The check accepts either outcome, a
                ' ghost QSO request or a CQ interjection, since which one occurs isn't fixed here.
                _poolConfig.UnheardCallShare = 1
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.MyCall, "", False, False, Nothing, False, False, Nothing, False)
                Check("S&P: not heard — somebody louder (a ghost QSO) or the station simply CQs again",
                      callerPool.ActiveCaller Is Nothing AndAlso
                      ((stationMessages.Last().Contains("LOUDER") AndAlso GetField(Of Boolean)(_bandStation, "_ghostRequested")) OrElse
                       (stationMessages.Last().Contains("DID NOT HEAR YOU") AndAlso GetField(Of String)(_bandStation, "_interjection") IsNot Nothing)))
                ' Both station flags are cleared and the share zeroed so the next call is heard
                ' and engaged.
                SetField(_bandStation, "_ghostRequested", False)
                SetField(_bandStation, "_interjection", Nothing)
                _poolConfig.UnheardCallShare = 0

                ' On frequency, with the station idle and all shares zero, my call is answered.
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.MyCall, "", False, False, Nothing, False, False, Nothing, False)
                Dim activeCaller As ClassContestCaller = callerPool.ActiveCaller
                Check("S&P: my call engages the band station, which answers with MY call and its exchange",
                      activeCaller IsNot Nothing AndAlso activeCaller.BandStation Is _bandStation AndAlso
                      _bandStation.State = ArenaBandStationState.UserQso AndAlso
                      _bandStation.Op.State = QsoOperatorState.SentExchange AndAlso
                      sentTexts.Last().Contains("DL2CC"))
                ' Marks the engine as having already sent his call, so filled call, RST and number
                ' fields make ESM Enter advise sending the exchange and logging at once.
                SetField(_engine, "_HisCallSent", True)
                Check("ESM after my call: the exchange and the log in one go",
                      ClassCwMessageMacros.AdviseEnter(_engine.BuildEsmState(New QsoEntryFieldsSnapshot With {
                          .Callsign = "OK1XYZ", .RstRcvd = "599", .OpName = "014"})) = EsmActionKind.SendExchAndLog)

                ' The text count and interaction sequence are taken before the over so the
                ' reaction can be detected afterwards.
                Dim textCountBefore As Integer = sentTexts.Count
                Dim _callerInteractionBefore As Integer = activeCaller.InteractionSeq
                ' NN1V is not the station's call; the over should still count for the active
                ' caller and bring another answer.
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.HisCallAndExchange, "NN1V", True, False, Nothing, True, False, Nothing, False)
                ' A higher InteractionSeq shows the over was applied to this caller and did not
                ' start a new one.
                Dim _nudgeCallerUnchanged As Boolean = callerPool.ActiveCaller Is activeCaller AndAlso
                    activeCaller.InteractionSeq > _callerInteractionBefore
                Dim _nudgeAnswered As Boolean = False
                ' The repeat is sent asynchronously, so up to 150 × 100 ms (15 s) is polled for a
                ' new sent text.
                For _nudgeLoopCount As Integer = 1 To 150
                    If sentTexts.Count > textCountBefore Then
                        _nudgeAnswered = True
                        Exit For
                    End If
                    Await Task.Delay(100)
                Next
                Check(String.Format("S&P: an over for a call that is nobody's keeps the runner with me, and it asks again ({0})",
                                    If(_nudgeAnswered, sentTexts.Last(), "silent")),
                      _nudgeCallerUnchanged AndAlso _nudgeAnswered AndAlso callerPool.ActiveCaller Is activeCaller AndAlso
                      sentTexts.Last().Contains("DL2CC"))

                ' The operator is captured so the check can prove the factory replaced it after
                ' the QSO.
                Dim opBefore As ClassQsoSimOperator = _bandStation.Op
                ' HandleUserOverAsync returns True here when the over completes the QSO.
                Dim completed As Boolean = Await callerPool.HandleUserOverAsync(QsoUserActionKind.ExchangeOnly, "", True, False, Nothing, True, False, Nothing, False)
                Check("S&P: the exchange completes the QSO, the station gets a fresh operator and CQs again",
                      completed AndAlso callerPool.ActiveCaller Is Nothing AndAlso
                      callerPool.LastCompletedCaller?.BandStation Is _bandStation AndAlso
                      _bandStation.State = ArenaBandStationState.Cqing AndAlso
                      _bandStation.Op IsNot opBefore AndAlso
                      _bandStation.Op.State = QsoOperatorState.Cqing)
                ' NR? with no active caller is answered by the station as a repeat of its
                ' exchange, stored as its interjection.
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.NrQuery, "", False, False, Nothing, False, False, Nothing, False)
                Check("S&P: NR? after the QSO makes the station repeat its exchange",
                      GetField(Of String)(_bandStation, "_interjection") IsNot Nothing)
                ' IsWorked is not set yet, so calling the same station again engages it like any
                ' other call.
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.MyCall, "", False, False, Nothing, False, False, Nothing, False)
                Check("S&P: the station can be called again (a dupe for the log)",
                      callerPool.ActiveCaller IsNot Nothing AndAlso _bandStation.State = ArenaBandStationState.UserQso)

                '' Tuning away in the middle of the QSO.
                _vfo.SetRx(14030000L)
                ' The exchange goes out while receiving 5 kHz away (14030000), so the pool drops
                ' the active caller and keeps it as LeftBehind while the station stays in its user
                ' QSO.
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.ExchangeOnly, "", True, False, Nothing, True, False, Nothing, False)
                Dim _leftBehindCaller As ClassContestCaller = callerPool.LeftBehind
                Check(String.Format("S&P: tuning away leaves the station behind on its frequency ({0})", stationMessages.Last()),
                      stationMessages.Last() = "OK1XYZ CANNOT HEAR YOU — YOU TUNED AWAY FROM ITS FREQUENCY" AndAlso
                      callerPool.ActiveCaller Is Nothing AndAlso _leftBehindCaller IsNot Nothing AndAlso
                      _leftBehindCaller.BandStation Is _bandStation AndAlso
                      _bandStation.State = ArenaBandStationState.UserQso)
                ' Tuning back and sending the exchange resumes the left-behind QSO: the over
                ' reports completion and LastCompletedCaller is that same caller.
                _vfo.SetRx(14025000L)
                Dim resumed As Boolean = Await callerPool.HandleUserOverAsync(QsoUserActionKind.ExchangeOnly, "", True, False, Nothing, True, False, Nothing, False)
                Check("S&P: tuned back, the QSO goes on with the same station and completes",
                      resumed AndAlso callerPool.LeftBehind Is Nothing AndAlso callerPool.ActiveCaller Is Nothing AndAlso
                      callerPool.LastCompletedCaller Is _leftBehindCaller AndAlso
                      _bandStation.State = ArenaBandStationState.Cqing)
                ' A new QSO is started and abandoned the same way, this time with no return to the
                ' frequency.
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.MyCall, "", False, False, Nothing, False, False, Nothing, False)
                _vfo.SetRx(14030000L)
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.ExchangeOnly, "", True, False, Nothing, True, False, Nothing, False)
                Dim _leftBehindElapsedMs As Integer = 0
                ' Waits up to 9000 ms in 100 ms steps; the check demands at least 4000 ms, so the
                ' station's single call and its giving up must not come at once.
                Do While (callerPool.LeftBehind IsNot Nothing OrElse _bandStation.State <> ArenaBandStationState.Cqing) AndAlso _leftBehindElapsedMs < 9000
                    Await Task.Delay(100)
                    _leftBehindElapsedMs += 100
                Loop
                Check(String.Format("S&P: left behind, the contest station calls me once and gives up, back to CQ ({0} ms; texts {1}; notes {2})",
                                    _leftBehindElapsedMs,
                                    String.Join(" | ", sentTexts.Skip(Math.Max(0, sentTexts.Count - 4))),
                                    String.Join(" | ", stationMessages.Skip(Math.Max(0, stationMessages.Count - 3)))),
                      callerPool.LeftBehind Is Nothing AndAlso sentTexts.Last() = "DL2CC?" AndAlso
                      stationMessages.Last() = "OK1XYZ GAVE UP — YOU TUNED AWAY" AndAlso
                      _bandStation.State = ArenaBandStationState.Cqing AndAlso _leftBehindElapsedMs >= 4000)
                ' Returns to the station's frequency so the pile scenario starts from it.
                _vfo.SetRx(14025000L)

                '' The pile: my call goes in with my signal and my offset.
                _vfo.SetRx(14025200L)
                ' GhostQso plus an open pile make the station take my call into a pile. Receiving
                ' at 14025200 gives an offset of 14025200 − 14025000 = +200 Hz.
                _bandStation.State = ArenaBandStationState.GhostQso
                SetField(_bandStation, "_pileOpen", 1)
                _poolConfig.UserSignalAmplitude = 0.7
                ' Not awaited: the over waits on the pile's decision, so the loop below polls up
                ' to 3000 ms in 20 ms steps for my call to appear in the station.
                Dim _pileUserOverTask As Task(Of Boolean) = callerPool.HandleUserOverAsync(QsoUserActionKind.MyCall, "", False, False, Nothing, False, False, Nothing, False)
                Dim _pileElapsedMs As Integer = 0
                Do While GetField(Of ArenaBandUserCall)(_bandStation, "_userCall") Is Nothing AndAlso _pileElapsedMs < 3000
                    Await Task.Delay(20)
                    _pileElapsedMs += 20
                Loop
                Dim _pileUserCall As ArenaBandUserCall = GetField(Of ArenaBandUserCall)(_bandStation, "_userCall")
                Check("S&P pile: my call is in the pile with my signal and +200 Hz, the pool waits for the pick",
                      _pileUserCall IsNot Nothing AndAlso _pileUserCall.Amplitude = 0.7 AndAlso
                      _pileUserCall.OffsetHz = 200 AndAlso Not _pileUserOverTask.IsCompleted)
                ' Closes the pile and clears my entry before resolving the decision, as a pick
                ' would, so no second pick can take my call.
                SetField(_bandStation, "_pileOpen", 0)
                SetField(_bandStation, "_userCall", Nothing)
                _bandStation.LastPileWinner = "W9XYZ"
                ' Resolving the decision with False lets the waiting over finish as a lost pile
                ' naming the last winner.
                _pileUserCall.Decision.TrySetResult(False)
                Await _pileUserOverTask
                Check("S&P pile: lost — W9XYZ got in, call again after his TU",
                      stationMessages.Last().StartsWith("W9XYZ GOT IN") AndAlso callerPool.ActiveCaller Is Nothing)
                ' The station is still in its ghost QSO with the pile closed, so a new call is
                ' told to wait.
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.MyCall, "", False, False, Nothing, False, False, Nothing, False)
                Check("S&P pile: during his QSO — wait for his TU",
                      stationMessages.Last().Contains("WAIT FOR HIS TU") AndAlso callerPool.ActiveCaller Is Nothing)
                ' With NaN the amplitude is not taken from the config; the next check expects my
                ' call's amplitude to equal the station's.
                _poolConfig.UserSignalAmplitude = Double.NaN
                SetField(_bandStation, "_pileOpen", 1)
                _pileUserOverTask = callerPool.HandleUserOverAsync(QsoUserActionKind.MyCall, "", False, False, Nothing, False, False, Nothing, False)
                _pileElapsedMs = 0
                Do While GetField(Of ArenaBandUserCall)(_bandStation, "_userCall") Is Nothing AndAlso _pileElapsedMs < 3000
                    Await Task.Delay(20)
                    _pileElapsedMs += 20
                Loop
                _pileUserCall = GetField(Of ArenaBandUserCall)(_bandStation, "_userCall")
                SetField(_bandStation, "_pileOpen", 0)
                SetField(_bandStation, "_userCall", Nothing)
                ' Sets the state and winner a won pick would leave before resolving the decision
                ' with True.
                _bandStation.State = ArenaBandStationState.UserQso
                _bandStation.LastPileWinner = "YOU"
                _pileUserCall.Decision.TrySetResult(True)
                Await _pileUserOverTask
                Check("S&P pile: my signal at him is his at me, my call and my over's timing go with it",
                      _pileUserCall.Amplitude = _bandStation.Amplitude AndAlso _pileUserCall.Callsign = "DL2CC" AndAlso
                      _pileUserCall.EndedUtc > _pileUserCall.StartedUtc)
                Check("S&P pile: won — the runner answers with MY call and its exchange",
                      callerPool.ActiveCaller IsNot Nothing AndAlso callerPool.ActiveCaller.BandStation Is _bandStation AndAlso
                      _bandStation.Op.State = QsoOperatorState.SentExchange AndAlso
                      sentTexts.Last().Contains("DL2CC"))
                ' The repeat for silence must start with "DL2CC " and be longer than 7 characters,
                ' so it carries more than my call.
                Dim nudgeText As String = callerPool.SilenceNudgeText(callerPool.ActiveCaller)
                Check(String.Format("S&P: I stay silent after his answer — the runner repeats its whole over with my call ({0})", nudgeText),
                      nudgeText IsNot Nothing AndAlso nudgeText.StartsWith("DL2CC ") AndAlso nudgeText.Length > 7)
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.ExchangeOnly, "", True, False, Nothing, True, False, Nothing, False)
                Check("S&P pile: my exchange completes the QSO won out of the pile, the station is free",
                      callerPool.ActiveCaller Is Nothing AndAlso callerPool.LeftBehind Is Nothing AndAlso
                      _bandStation.State = ArenaBandStationState.Cqing)
                ' NaN is restored so later calls do not carry a fixed user amplitude.
                _poolConfig.UserSignalAmplitude = Double.NaN

                '' My call caught only in part: a question.
                _vfo.SetRx(14025000L)
                ' Query share 1 with partial share 0 makes the runner ask for my call instead of
                ' answering it.
                _poolConfig.MyCallQueryShare = 1
                _poolConfig.PartialAnswerShare = 0
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.MyCall, "", False, False, Nothing, False, False, Nothing, False)
                Check("S&P: the runner caught only part of my call and asks",
                      callerPool.ActiveCaller IsNot Nothing AndAlso callerPool.ActiveCaller.NeedsMyCallAgain AndAlso
                      sentTexts.Last().EndsWith("?"))
                ' Sixty question samples: each must end in "?" and never hold the full call, and
                ' at least 20 must start with a two-character piece of DL2CC.
                Dim questions As List(Of String) = Enumerable.Range(0, 60).Select(Function(i As Integer) callerPool.MyCallQueryText()).ToList()
                Check("S&P: the question is mostly a partial of my call (DL2?, 2CC?), never the whole call",
                      questions.All(Function(q As String) q.EndsWith("?") AndAlso Not q.Contains("DL2CC")) AndAlso
                      questions.Where(Function(q As String) q.StartsWith("DL") OrElse q.StartsWith("L2") OrElse q.StartsWith("2C") OrElse q.StartsWith("CC")).Count() >= 20)
                ' Sending the exchange while my call is still wanted does not complete the QSO; it
                ' draws another question.
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.ExchangeOnly, "", True, False, Nothing, True, False, Nothing, False)
                Check("S&P: an exchange instead of the call draws another question",
                      callerPool.ActiveCaller IsNot Nothing AndAlso callerPool.ActiveCaller.NeedsMyCallAgain AndAlso
                      sentTexts.Last().EndsWith("?"))
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.MyCall, "", False, False, Nothing, False, False, Nothing, False)
                Check("S&P: my call again brings my call and its exchange",
                      Not callerPool.ActiveCaller.NeedsMyCallAgain AndAlso
                      _bandStation.Op.State = QsoOperatorState.SentExchange AndAlso
                      sentTexts.Last().Contains("DL2CC"))
                ' With the call settled, my exchange completes the QSO and frees the station.
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.ExchangeOnly, "", True, False, Nothing, True, False, Nothing, False)
                Check("S&P: that QSO completes",
                      callerPool.ActiveCaller Is Nothing AndAlso _bandStation.State = ArenaBandStationState.Cqing)

                '' My call sent back busted.
                _poolConfig.MyCallQueryShare = 0
                ' Bust share 1 (with query share now 0) makes the runner send back a wrong version
                ' of my call.
                _poolConfig.MyCallBustShare = 1
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.MyCall, "", False, False, Nothing, False, False, Nothing, False)
                ' The null-conditional gives Nothing when no caller is active, which the check
                ' then rejects.
                Dim bustedCall As String = callerPool.ActiveCaller?.BustedMyCall
                Check("S&P: the runner sends my call back busted",
                      bustedCall IsNot Nothing AndAlso bustedCall <> "DL2CC" AndAlso
                      sentTexts.Last().Contains(bustedCall) AndAlso Not sentTexts.Last().Contains("DL2CC"))
                ' The silence repeat keeps the busted call, so answering with my call can still
                ' correct it.
                Dim bustedNudge As String = callerPool.SilenceNudgeText(callerPool.ActiveCaller)
                Check(String.Format("S&P: silent after the busted answer — the repeat carries the busted call again, so I can still correct it ({0})", bustedNudge),
                      bustedNudge IsNot Nothing AndAlso bustedNudge.StartsWith(bustedCall & " ") AndAlso Not bustedNudge.Contains("DL2CC"))
                ' Repeating my call clears BustedMyCall, and the next answer carries DL2CC.
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.MyCall, "", False, False, Nothing, False, False, Nothing, False)
                Check("S&P: my call again makes the runner correct itself",
                      callerPool.ActiveCaller IsNot Nothing AndAlso callerPool.ActiveCaller.BustedMyCall Is Nothing AndAlso
                      sentTexts.Last().Contains("DL2CC"))
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.ExchangeOnly, "", True, False, Nothing, True, False, Nothing, False)
                Check("S&P: the corrected QSO completes",
                      callerPool.ActiveCaller Is Nothing AndAlso _bandStation.State = ArenaBandStationState.Cqing)

                '' The runner answers with the part of my call it caught.
                _poolConfig.MyCallBustShare = 0
                ' Both shares at 1 make the runner answer with a fragment of my call and its
                ' exchange instead of a question.
                _poolConfig.MyCallQueryShare = 1
                _poolConfig.PartialAnswerShare = 1
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.MyCall, "", False, False, Nothing, False, False, Nothing, False)
                Dim partialCall As String = callerPool.ActiveCaller?.PartialMyCall
                ' The fragment must be 2 or 3 characters of DL2CC, e.g. "2CC", and the answer must
                ' start with it and hold no "?".
                Check("S&P partial: the runner answers with the part it caught and its exchange, no question",
                      partialCall IsNot Nothing AndAlso partialCall.Length >= 2 AndAlso partialCall.Length <= 3 AndAlso
                      "DL2CC".Contains(partialCall) AndAlso callerPool.ActiveCaller.NeedsMyCallAgain AndAlso
                      sentTexts.Last().StartsWith(partialCall & " ") AndAlso
                      Not sentTexts.Last().Contains("DL2CC") AndAlso Not sentTexts.Last().Contains("?"))
                ' His call with my exchange settles both at once: the QSO completes and the
                ' station confirms with exactly "DL2CC TU".
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.HisCallAndExchange, "OK1XYZ", True, False, Nothing, True, True, Nothing, False)
                Check("S&P partial: my full call with my exchange completes it — he confirms with DL2CC TU",
                      callerPool.ActiveCaller Is Nothing AndAlso _bandStation.State = ArenaBandStationState.Cqing AndAlso
                      sentTexts.Last() = "DL2CC TU")
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.MyCall, "", False, False, Nothing, False, False, Nothing, False)
                Check("S&P partial: again the part and the exchange",
                      callerPool.ActiveCaller IsNot Nothing AndAlso callerPool.ActiveCaller.PartialMyCall IsNot Nothing AndAlso
                      Not sentTexts.Last().Contains("?"))
                ' My exchange alone, after a partial answer, draws a question that starts with the
                ' fragment followed by "?".
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.ExchangeOnly, "", True, False, Nothing, True, False, Nothing, False)
                Check("S&P partial: my exchange without my call draws a question with the part he has",
                      callerPool.ActiveCaller IsNot Nothing AndAlso callerPool.ActiveCaller.NeedsMyCallAgain AndAlso
                      sentTexts.Last().StartsWith(callerPool.ActiveCaller.PartialMyCall & "?"))
                ' My call alone brings the full call with his exchange again but no TU, since my
                ' exchange is still due.
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.MyCall, "", False, False, Nothing, False, False, Nothing, False)
                Check("S&P partial: my call alone brings my full call and his exchange again",
                      callerPool.ActiveCaller IsNot Nothing AndAlso Not callerPool.ActiveCaller.NeedsMyCallAgain AndAlso
                      callerPool.ActiveCaller.PartialMyCall Is Nothing AndAlso
                      sentTexts.Last().StartsWith("DL2CC ") AndAlso Not sentTexts.Last().Contains("TU"))
                ' Now the exchange completes it; the final TU goes with his call, not mine.
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.ExchangeOnly, "", True, False, Nothing, True, False, Nothing, False)
                Check("S&P partial: my exchange completes it — TU with his call",
                      callerPool.ActiveCaller Is Nothing AndAlso sentTexts.Last().Contains("TU") AndAlso
                      Not sentTexts.Last().StartsWith("DL2CC"))

                '' AGN? after the QSO, then the dupe.
                _poolConfig.MyCallQueryShare = 0
                _poolConfig.PartialAnswerShare = 0.4
                _vfo.SetRx(14025000L)
                ' AGN? with no active caller makes the station repeat its exchange with my call in
                ' front, without starting a new QSO.
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.Agn, "AGN?", False, False, Nothing, False, False, Nothing, False)
                Dim agnRepeat As String = GetField(Of String)(_bandStation, "_interjection")
                Check(String.Format("S&P: AGN? after the QSO makes the station repeat its exchange with my call in front ({0})", agnRepeat),
                      agnRepeat IsNot Nothing AndAlso agnRepeat.StartsWith("DL2CC ") AndAlso
                      agnRepeat.Length > "DL2CC ".Length AndAlso callerPool.ActiveCaller Is Nothing)
                ' The interjection is cleared so the dupe check reads only the answer to the next
                ' call.
                SetField(_bandStation, "_interjection", Nothing)
                ' Every call now counts as worked and the QSOB4 share is 1, so the station answers
                ' with QSOB4 and does not engage; the check also rejects the spaced form "QSO B4".
                _poolConfig.IsWorked = Function(c As String) True
                _poolConfig.QsoB4Share = 1
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.MyCall, "", False, False, Nothing, False, False, Nothing, False)
                Dim qsoB4Answer As String = GetField(Of String)(_bandStation, "_interjection")
                Check(String.Format("S&P: a station already in the log answers DL2CC QSOB4 ({0})", qsoB4Answer),
                      stationMessages.Last().Contains("QSOB4") AndAlso qsoB4Answer IsNot Nothing AndAlso
                      qsoB4Answer.StartsWith("DL2CC QSOB4") AndAlso Not qsoB4Answer.Contains("QSO B4") AndAlso
                      callerPool.ActiveCaller Is Nothing)
                ' With the share back at 0, a worked station is engaged again as a normal QSO.
                _poolConfig.QsoB4Share = 0
                Await callerPool.HandleUserOverAsync(QsoUserActionKind.MyCall, "", False, False, Nothing, False, False, Nothing, False)
                Check("S&P: otherwise the dupe is worked again", callerPool.ActiveCaller IsNot Nothing)
                ' The pool is stopped and the token cancelled before the Using blocks dispose the
                ' audio and the token source.
                callerPool.StopAll()
                _cancelSource.Cancel()
            End Using
        End Using
        ' The fixture is ended after both Using blocks, once the pool's audio is disposed.
        EndFixture(_engine)
    End Function

End Module
End Namespace
