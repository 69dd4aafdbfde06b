' Runs regression scenarios against the contest-arena engine, mostly on the Dxpedition contest and
' once on the built-in CQ-zone contest. Each scenario builds an engine with ContestExchangeFixture
' around a ControlledRouter and ends it with EndFixture in a Finally block. Reflection helpers
' (GetField, SetField, InvokePrivate and GetMethod) read or replace private state such as the
' caller pool, config, session log, scorer and auto-logging call. Each scenario sends overs by
' function key, free text or a simulated paddle decode. It then checks the active caller's
' operator state, the AdviseEnter advice built from BuildEsmState, the session log and the
' router's sent messages. Setting the router's Hold keeps a send pending, so that
' AbortTransmissions interrupts it partway through.
Imports System.Reflection

Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>
    ''' The scenarios run one after another, and each gets a fresh fixture, so no caller pool, log
    ''' or score carries over from one check to the next.
    ''' </summary>
    Private Async Function TestContestExchangeMemoryAsync() As Task
        ' The same delivery-memory checks run for all three input paths, so every way of sending
        ' call plus report must leave the station marked as having heard the exchange.
        For Each path In {"macro", "keyboard", "paddle"}
            Dim routerAgain As New ControlledRouter() With {.CompleteNormally = True}
            Dim engineAgain = ContestExchangeFixture(routerAgain, ClassContestDefinition.Dxpedition())
            Try
                Dim poolAgain = GetField(Of ClassContestCallerPool)(engineAgain, "_pool")
                Dim cfgAgain = GetField(Of ContestArenaSessionConfig)(engineAgain, "_cfg")
                ' This one key set serves every F-key and Enter call in this iteration, so the
                ' macros used are the style's defaults.
                Dim keysAgain = ClassCwMessageMacros.GetDefaultKeySet(cfgAgain.Style, True)
                Dim fieldsAgain = Fields("HA1NA")
                ' A non-empty received report counts as copied, which is what lets the later
                ' advice reach TU and log.
                fieldsAgain.RstRcvd = "589"

                Select Case path
                    Case "macro"
                        Await engineAgain.SendFunctionKeyAsync(QsoMacroType.mcrHisCall, keysAgain, fieldsAgain, Nothing)
                        Await engineAgain.SendFunctionKeyAsync(QsoMacroType.mcrExchange, keysAgain, fieldsAgain, Nothing)
                    Case "keyboard"
                        Await engineAgain.SendFreeTextAsync("HA1NA 5NN")
                    Case "paddle"
                        ' For the paddle path, each word becomes a CwToken and the private decode
                        ' handler is called by reflection as an OwnPaddle over. Its Task is
                        ' awaited, so the pool has taken the over before the check reads
                        ' ActiveCaller.
                        Dim words = "HA1NA 5NN".Split(" "c).Select(Function(w) New CwToken(w, "")).ToList()
                        Await CType(GetType(ClassContestArenaEngine).GetMethod("ProcessDecodedOverAsync",
                            BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(engineAgain,
                            New Object() {words, "HA1NA 5NN", False, QsoConversationKind.OwnPaddle, True}), Task)
                End Select

                ' The caller reference is captured here and reused, so later checks look at the
                ' same station object even after further overs.
                Dim addressed = poolAgain.ActiveCaller
                Check(path & " contest caller remembers delivered exchange", addressed IsNot Nothing AndAlso addressed.Op.HasHeardUserExchange)
                ' Hold keeps the repeat-exchange send pending, so the abort on the next lines
                ' lands mid-transmission rather than after it has finished.
                routerAgain.Hold = True
                Dim stoppedExch = engineAgain.SendFunctionKeyAsync(QsoMacroType.mcrRepeatExchange, keysAgain, fieldsAgain, Nothing)
                engineAgain.AbortTransmissions()
                ' WaitAsync caps the wait at two seconds, so a send that ignores the abort makes
                ' the test fail with a timeout instead of hanging.
                Await stoppedExch.WaitAsync(TimeSpan.FromSeconds(2))
                Check(path & " aborting AGN retains TU+log advice",
                      ClassCwMessageMacros.AdviseEnter(engineAgain.BuildEsmState(fieldsAgain)) = EsmActionKind.SendTuAndLog)

                ' A fresh Fields("ZW8T") is compared with a copy whose report is cleared. The
                ' advice must be TU and log with the report and a resend of call plus exchange
                ' without it, so a change of call keeps the delivered-exchange memory.
                Dim corrected = Fields("ZW8T")
                corrected.RstRcvd = ""
                Check(path & " a corrected call stays at TU once the report is copied",
                      ClassCwMessageMacros.AdviseEnter(engineAgain.BuildEsmState(Fields("ZW8T"))) = EsmActionKind.SendTuAndLog AndAlso
                      ClassCwMessageMacros.AdviseEnter(engineAgain.BuildEsmState(corrected)) = EsmActionKind.SendHisCallAndExch)

                ' Hold is released so the Enter transmission completes; the count taken just
                ' before lets the check demand exactly one new message.
                routerAgain.Hold = False
                Dim sentBefore = routerAgain.Messages.Count
                Await engineAgain.EsmEnterAsync(keysAgain, fieldsAgain, Nothing)
                Check(path & " Enter sends only TU (with the own call) and logs HA1NA",
                      engineAgain.QsoCount = 1 AndAlso
                      routerAgain.Messages.Count = sentBefore + 1 AndAlso
                      routerAgain.Messages.Last = "TU RENREDEX")
                ' Logging the QSO consumes the delivered memory, so the same fields no longer
                ' report ExchSent.
                Check(path & " logged contact no longer supplies delivered memory",
                      Not engineAgain.BuildEsmState(fieldsAgain).ExchSent)
            Finally
                ' Teardown sits in Finally, so a fault partway through one path still ends its
                ' engine before the next path builds a new one.
                EndFixture(engineAgain)
            End Try
        Next

        ' A busted call still delivers the report to the station; the ESM
        ' advice follows the copied report for the real call and a wrong
        ' correction alike.
        Dim xrBusted = New ControlledRouter() With {.CompleteNormally = True}
        ' The report goes out after HA1NX, a busted form of the station's call, and the pool still
        ' takes it as addressed to the station.
        Dim enBusted = ContestExchangeFixture(xrBusted, ClassContestDefinition.Dxpedition())
        Try
            Dim busted = GetField(Of ClassContestCallerPool)(enBusted, "_pool")
            Await enBusted.SendFreeTextAsync("HA1NX 5NN")
            Check("a busted call + report still reaches the station", busted.ActiveCaller IsNot Nothing AndAlso busted.ActiveCaller.Op.HasHeardUserExchange)
            ' The advise lambda probes the ESM advice for any callsign with a chosen received
            ' report, without touching the engine's own fields.
            Dim advise = Function(callsign As String, rst As String)
                             Dim probe = Fields(callsign)
                             probe.RstRcvd = rst
                             Return ClassCwMessageMacros.AdviseEnter(enBusted.BuildEsmState(probe))
                         End Function
            Check("ESM: the real call and a wrong correction both go to TU once the report is copied",
                  advise("HA1NA", "599") = EsmActionKind.SendTuAndLog AndAlso
                  advise("HA1NB", "599") = EsmActionKind.SendTuAndLog AndAlso
                  advise("HA1NX", "599") = EsmActionKind.SendTuAndLog)
            ' With nothing copied, a call that differs from the one sent (the real HA1NA or the
            ' wrong HA1NB) is treated as a correction and gets a resend of call plus exchange.
            Check("ESM: the real call and a wrong correction both re-send call + exchange with nothing copied",
                  advise("HA1NA", "") = EsmActionKind.SendHisCallAndExch AndAlso
                  advise("HA1NB", "") = EsmActionKind.SendHisCallAndExch)
            ' Only the call exactly as sent, HA1NX, with an empty report gets AGN?, which is what
            ' separates it from the two cases above.
            Check("ESM: the call as sent with nothing copied asks AGN?",
                  advise("HA1NX", "") = EsmActionKind.SendAgn)
        Finally
            EndFixture(enBusted)
        End Try

        ' The repeated report is the closing element: the station keeps its
        ' exchange until it sends TU, so a report re-sent with TU finishes the
        ' QSO instead of starting a repeat on silence.
        Dim xrClose = New ControlledRouter() With {.CompleteNormally = True}
        Dim enClose = ContestExchangeFixture(xrClose, ClassContestDefinition.Dxpedition())
        Try
            Dim poolClose = GetField(Of ClassContestCallerPool)(enClose, "_pool")
            ' After this over the station has sent its exchange but is not done, which is the
            ' precondition for the closing check.
            Await enClose.SendFreeTextAsync("HA1NA 5NN")
            Dim addressed = poolClose.ActiveCaller
            Check("call + report reaches the station, which sends its exchange",
                  addressed IsNot Nothing AndAlso addressed.Op.HasSentExchange AndAlso
                  addressed.Op.State <> QsoOperatorState.Done)
            ' The report is repeated together with TU; the check reads the caller captured before,
            ' so the state change is seen on the same station.
            Await enClose.SendFreeTextAsync("5NN TU")
            Check("a report re-sent with TU finishes the QSO instead of a repeat",
                  addressed.Op.State = QsoOperatorState.Done)
        Finally
            EndFixture(enClose)
        End Try

        ' A TU sent over the partner's transmission is not heard: the station
        ' asks again, and a TU in the clear completes the QSO.
        Dim xrTuLost = New ControlledRouter() With {.CompleteNormally = True}
        Dim enTuLost = ContestExchangeFixture(xrTuLost, ClassContestDefinition.Dxpedition())
        Try
            Dim poolTuLost = GetField(Of ClassContestCallerPool)(enTuLost, "_pool")
            ' A fresh band audio object is placed in the pool before the over, so this scenario's
            ' sounding and timing do not depend on the fixture's audio.
            SetField(poolTuLost, "_audio", New ClassContestBandAudio())
            Await enTuLost.SendFreeTextAsync("HA1NA 5NN")
            Dim addressed = poolTuLost.ActiveCaller
            ' This simulates doubling. The caller is sounding when the user keys up, then it stops
            ' with SoundingEndedUtc two seconds in the future while the user un-keys, so the TU
            ' that follows overlaps the partner. The lambda is run at once, and its result is
            ' whether that TU closed the QSO.
            Dim firstTuClosed As Boolean = Await (Async Function()
                                                      addressed.Sounding = True
                                                      poolTuLost.OnUserTxStateChanged(True)
                                                      addressed.Sounding = False
                                                      addressed.SoundingEndedUtc = DateTime.UtcNow.AddSeconds(2)
                                                      poolTuLost.OnUserTxStateChanged(False)
                                                      Return Await poolTuLost.HandleUserOverAsync(QsoUserActionKind.Tu, "", False, False, Nothing, False, False, Nothing, False)
                                                  End Function)()
            Check("a TU over the partner's exchange: it did not hear it and asks (OK? / ? / its exchange again) instead of completing",
                  Not firstTuClosed AndAlso addressed.AwaitingTuConfirm AndAlso
                  addressed.Op.State <> QsoOperatorState.Done)
            ' The second TU comes with no sounding toggles around it, so nothing overlaps and the
            ' pending confirmation can close the QSO.
            Dim secondTuClosed As Boolean = Await poolTuLost.HandleUserOverAsync(QsoUserActionKind.Tu, "", False, False, Nothing, False, False, Nothing, False)
            Check("the TU again, in the clear, completes the QSO",
                  secondTuClosed AndAlso Not addressed.AwaitingTuConfirm)
        Finally
            EndFixture(enTuLost)
        End Try

        Dim xrQrz = New ControlledRouter() With {.CompleteNormally = True}
        Dim enQrz = ContestExchangeFixture(xrQrz, ClassContestDefinition.Dxpedition())
        Try
            Dim poolQrz = GetField(Of ClassContestCallerPool)(enQrz, "_pool")
            SetField(poolQrz, "_audio", New ClassContestBandAudio())
            ' The QsoNotConfirmed callback is replaced so that it marks every session-log entry
            ' with that callsign as NotInPartnerLog; the loop covers duplicate entries as well.
            GetField(Of ContestPoolConfig)(poolQrz, "_cfg").QsoNotConfirmed =
                Sub(callsign As String)
                    For Each entry In GetField(Of List(Of QsoLogEntry))(enQrz, "_sessionLog")
                        If entry.Callsign = callsign Then entry.NotInPartnerLog = True
                    Next
                End Sub
            Await enQrz.SendFreeTextAsync("HA1NA 5NN")
            Dim addressed = poolQrz.ActiveCaller

            ' You leave (moving on / CQ) and the station stays — unconfirmed:
            ' it is not in the station's log, scored no point, yet still logged
            ' for the debrief.
            enQrz.LogManually(Fields("HA1NA"))
            ' The QSO is logged by hand first. The same overlap sequence as in the previous
            ' scenario then makes the TU go unheard, so the station never confirms.
            addressed.Sounding = True
            poolQrz.OnUserTxStateChanged(True)
            addressed.Sounding = False
            addressed.SoundingEndedUtc = DateTime.UtcNow.AddSeconds(2)
            poolQrz.OnUserTxStateChanged(False)
            Await poolQrz.HandleUserOverAsync(QsoUserActionKind.Tu, "", False, False, Nothing, False, False, Nothing, False)
            ' Removing the caller through the private RemoveCaller stands for moving on. The check
            ' below expects the logged entry to be marked NIL as a result.
            InvokePrivate(poolQrz, "RemoveCaller", New Object() {addressed})
            Dim sessionLog = GetField(Of List(Of QsoLogEntry))(enQrz, "_sessionLog")
            ' The scoring rule behind it: not-confirmed leaves the entry in the
            ' log (marked NIL) but no point.
            Dim confirmScore = Function(nil As Boolean)
                                   ' Each call builds a standalone scorer with one fully correct
                                   ' entry and returns (raw count, verified count). The check
                                   ' expects (1, 0) when NotInPartnerLog is set and a verified
                                   ' count of 1 when it is not.
                                   Dim s As New ClassContestScorer(ClassContestDefinition.Dxpedition(), DateTime.UtcNow)
                                   s.AddQso(New QsoLogEntry() With {.TimeUtc = DateTime.UtcNow, .Callsign = "HA1NA", .TrueCall = "HA1NA", .HasTruth = True, .CallOk = True, .RstOk = True, .NameOk = True, .QthOk = True, .NotInPartnerLog = nil})
                                   Return (s.QsoCount, s.VerifiedQsoCount)
                               End Function
            ' The interpolated message prints both tuples, and the debrief must carry a line
            ' beginning NOT IN THEIR LOG for the marked entry.
            Check($"moving on without confirming: the QSO is not in the station's log (NIL) — raw/verified {confirmScore(True)} against {confirmScore(False)} for a confirmed one; the debrief lists it",
                  sessionLog.Count = 1 AndAlso sessionLog(0).NotInPartnerLog AndAlso
                  confirmScore(True).Item2 = 0 AndAlso
                  confirmScore(True).Item1 = 1 AndAlso
                  confirmScore(False).Item2 = 1 AndAlso
                  New ClassArenaDebrief().BuildLines(sessionLog).Any(
                      Function(l) l.StartsWith("NOT IN THEIR LOG")))
        Finally
            EndFixture(enQrz)
        End Try

        ' Keyed words only: Esc stops the CW on the air, but a SEND counts once
        ' it is done — the same TU key either tathers (the whole word went
        ' out) or is retracted (less than a word). No fragment reaches the
        ' station.
        For Each oneCase In {("TU", True), ("", False)}
            Dim xrCase = New ControlledRouter() With {.CompleteNormally = True}
            Dim engineCase = ContestExchangeFixture(xrCase, ClassContestDefinition.Dxpedition())
            Try
                Dim poolCase = GetField(Of ClassContestCallerPool)(engineCase, "_pool")
                Dim cfgCase = GetField(Of ContestArenaSessionConfig)(engineCase, "_cfg")
                Dim keysCase = ClassCwMessageMacros.GetDefaultKeySet(cfgCase.Style, True)
                Await engineCase.SendFreeTextAsync("HA1NA 5NN")
                Dim addressed = poolCase.ActiveCaller
                xrCase.Hold = True
                xrCase.KeyedOnAbort = oneCase.Item1
                ' The TU macro is held pending and then aborted, so only what KeyedOnAbort says
                ' went out can count.
                Dim stopped = engineCase.SendFunctionKeyAsync(QsoMacroType.mcrTu, keysCase, Fields("HA1NA"), Nothing)
                engineCase.AbortTransmissions()
                Await stopped.WaitAsync(TimeSpan.FromSeconds(2))
                If oneCase.Item2 Then
                    Check("Esc after the keyed 'TU' of 'TU RENREDEX': the station got its TU and the QSO ends",
                          addressed IsNot Nothing AndAlso addressed.Op.State = QsoOperatorState.Done)
                Else
                    Check("Esc before a whole word went out: nothing reaches the station",
                          addressed IsNot Nothing AndAlso addressed.Op.State <> QsoOperatorState.Done)
                End If
            Finally
                EndFixture(engineCase)
            End Try
        Next
        ' Worked cases: "TU D" drops the trailing fragment, leaving "TU". "TU" with False has no
        ' closing space and yields "", but with True the last word counts. "5NN~A24 T" yields "5NN
        ' A24", so the tilde splits words and the trailing T is dropped.
        Check("keyed words: only whole words count",
              ClassQsoOwnTxKeyer.CompleteWords("TU D", False) = "TU" AndAlso
              ClassQsoOwnTxKeyer.CompleteWords("TU", False) = "" AndAlso
              ClassQsoOwnTxKeyer.CompleteWords("TU ", False) = "TU" AndAlso
              ClassQsoOwnTxKeyer.CompleteWords("TU", True) = "TU" AndAlso
              ClassQsoOwnTxKeyer.CompleteWords("DL1ABC 5NN A", False) = "DL1ABC 5NN" AndAlso
              ClassQsoOwnTxKeyer.CompleteWords("5NN~A24 T", False) = "5NN A24")

        Dim xrDefault = New ControlledRouter() With {.CompleteNormally = True}
        Dim enDefault = ContestExchangeFixture(xrDefault, ClassContestDefinition.Dxpedition())
        Try
            Dim cfgDefault = GetField(Of ContestArenaSessionConfig)(enDefault, "_cfg")
            Dim keysDefault = ClassCwMessageMacros.GetDefaultKeySet(cfgDefault.Style, True)
            enDefault.EsmEnabled = True
            enDefault.AutoLogEnabled = True
            ' Both the auto-logging call and the last sent call are forced to the busted HA1NX,
            ' while the F3 fields carry the corrected HA1NA.
            SetField(enDefault, "_autoCall", "HA1NX")
            SetField(enDefault, "_lastSentHisCall", "HA1NX")
            Await enDefault.SendFunctionKeyAsync(QsoMacroType.mcrTu, keysDefault, Fields("HA1NA"), Nothing)
            ' The expected message is the corrected call, then TU, then the configured own call.
            Check("F3 sends the corrected call before the TU (and the own call after it)",
                  xrDefault.Messages.LastOrDefault = ("HA1NA TU " & cfgDefault.MyCall))

            ' F-key overs (the ESM/F1/F2/F3 row) leave PADDLE LOGGING alone.
            Await Task.Delay(200)
            ' The 200 ms pause before this read gives any follow-up work from the F-key over a
            ' chance to run, so an unchanged _autoCall and an empty log are meaningful.
            Dim defaultLog = GetField(Of List(Of QsoLogEntry))(enDefault, "_sessionLog")
            Check("F-key/ESM overs leave PADDLE LOGGING alone",
                  GetField(Of String)(enDefault, "_autoCall") = "HA1NX" AndAlso defaultLog.Count = 0)

            ' FREE TX overs leave PADDLE LOGGING alone too.
            Await enDefault.SendFreeTextAsync("HA1NA 5NN")
            ' A free-text over gets the same pause before the check, and _autoCall must still hold
            ' the busted value set earlier.
            Await Task.Delay(200)
            Check("FREE TX overs leave PADDLE LOGGING alone",
                  GetField(Of String)(enDefault, "_autoCall") = "HA1NX")
        Finally
            EndFixture(enDefault)
        End Try

        ' PADDLE LOGGING follows the decoded paddle over.
        Dim xrPaddle = New ControlledRouter() With {.CompleteNormally = True}
        Dim enPaddle = ContestExchangeFixture(xrPaddle, ClassContestDefinition.Dxpedition())
        Try
            ' Auto-logging is switched on, and only the decoded paddle over below is expected to
            ' write the call it heard into _autoCall.
            enPaddle.AutoLogEnabled = True
            Dim words = "HA1NA 5NN".Split(" "c).Select(Function(w) New CwToken(w, "")).ToList()
            Await CType(GetType(ClassContestArenaEngine).GetMethod("ProcessDecodedOverAsync",
                BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(enPaddle,
                New Object() {words, "HA1NA 5NN", False, QsoConversationKind.OwnPaddle, True}), Task)
            Check("a paddle over feeds PADDLE LOGGING",
                  GetField(Of String)(enPaddle, "_autoCall") = "HA1NA")
        Finally
            EndFixture(enPaddle)
        End Try

        ' Manual logging of a busted call: it is logged busted and stays
        ' editable afterwards; editing re-grades the entry against its truth.
        Dim enBust = ContestExchangeFixture(New ControlledRouter() With {.CompleteNormally = True}, ClassContestDefinition.Dxpedition())
        Try
            ' The first caller in the pool is forced to Active before the manual log.
            GetField(Of List(Of ClassContestCaller))(GetField(Of ClassContestCallerPool)(enBust, "_pool"), "_callers")(0).State = ContestCallerState.Active
            ' A fixture owns its own score.
            SetField(enBust, "_scorer", New ClassContestScorer(ClassContestDefinition.Dxpedition(), Nothing))
            enBust.LogManually(Fields("HA1NX"))
            Dim sessionLog = GetField(Of List(Of QsoLogEntry))(enBust, "_sessionLog")
            ' HA1NX does not match the truth, so the entry is graded with a wrong call and the
            ' verified score stays 0.
            Check("a busted call is logged busted", sessionLog.Count = 1 AndAlso Not sessionLog(0).CallOk AndAlso enBust.VerifiedScore = 0)
            ' The edit supplies a lower-case call. The check expects it stored upper-case as
            ' HA1NA, with CallOk and TrueCall recomputed.
            Dim edited = enBust.EditLoggedQso(0, New QsoEntryFieldsSnapshot() With {.Callsign = "ha1na", .RstSent = "599", .RstRcvd = "589"})
            Check("editing the call re-grades the QSO against its truth",
                  edited IsNot Nothing AndAlso edited.Callsign = "HA1NA" AndAlso edited.CallOk AndAlso edited.TrueCall = "HA1NA")
            Check("the score and clean count follow the edit",
                  enBust.VerifiedScore = 1 AndAlso enBust.CleanQsoCount = 1)
            ' Index 5 lies past the single logged row, so the edit must return Nothing rather than
            ' change anything.
            Check("an invalid log row is refused", enBust.EditLoggedQso(5, Fields("K1A")) Is Nothing)
        Finally
            EndFixture(enBust)
        End Try

        ' Hold is on from the start, so the first pile-up exchange stays pending until the abort
        ' cuts it off.
        Dim xrExch = New ControlledRouter() With {.CompleteNormally = True, .Hold = True}
        Dim enExch = ContestExchangeFixture(xrExch, ClassContestDefinition.Dxpedition())
        Try
            Dim keysExch = ClassCwMessageMacros.GetDefaultKeySet(GetField(Of ContestArenaSessionConfig)(enExch, "_cfg").Style, True)
            Dim stoppedExch = enExch.SendHisCallAndExchAsync(keysExch, Fields("HA1NA"), Nothing)
            enExch.AbortTransmissions()
            Await stoppedExch.WaitAsync(TimeSpan.FromSeconds(2))
            ' Because the aborted first exchange never completed, the advice must still ask for
            ' call plus exchange rather than treat it as delivered.
            Check("aborted first pile-up exchange still needs to be sent",
                  ClassCwMessageMacros.AdviseEnter(enExch.BuildEsmState(Fields("HA1NA"))) = EsmActionKind.SendHisCallAndExch)
        Finally
            EndFixture(enExch)
        End Try

        ' A CQ-zone contest: the report alone does not deliver the exchange,
        ' the zone number does.
        Dim xrCqz = New ControlledRouter() With {.CompleteNormally = True}
        ' Single requires exactly one built-in contest of the CqZone kind; none or several would
        ' throw here.
        Dim enCqz = ContestExchangeFixture(xrCqz,
            ClassContestDefinition.BuiltIns().Single(Function(c) c.Kind = ContestExchangeKind.CqZone))
        Try
            Dim cfgCqz = GetField(Of ContestArenaSessionConfig)(enCqz, "_cfg")
            Dim poolCqz = Fields("HA1NA")
            poolCqz.OpName = "15"
            Await enCqz.SendFreeTextAsync("HA1NA 5NN")
            enCqz.AbortTransmissions()
            ' The probe carries 15 in OpName. After call plus report alone, ExchSent stays false
            ' because no zone number went out.
            Check("a report alone cannot satisfy a required contest number",
                  Not enCqz.BuildEsmState(poolCqz).ExchSent)
            ' Once a zone number is sent, ExchSent is true even though 14 differs from the probe's
            ' 15, and the following Esc does not clear it.
            Await enCqz.SendFreeTextAsync("HA1NA 5NN 14")
            enCqz.AbortTransmissions()
            Check("a delivered contest number also survives later Esc",
                  enCqz.BuildEsmState(poolCqz).ExchSent)
        Finally
            EndFixture(enCqz)
        End Try

        ' A completed pile-up QSO stays log-only after Esc.
        Dim xrComplete = New ControlledRouter() With {.CompleteNormally = True}
        Dim enComplete = ContestExchangeFixture(xrComplete, ClassContestDefinition.Dxpedition())
        Try
            Dim stationFields = Fields("HA1NA")
            Await enComplete.SendFreeTextAsync("HA1NA 5NN")
            ' A TU after call plus report completes the QSO. The Esc that follows must not reopen
            ' it, so the advice stays log-only.
            Await enComplete.SendFreeTextAsync("TU")
            enComplete.AbortTransmissions()
            Check("completed pile-up QSO remains log-only after Esc",
                  ClassCwMessageMacros.AdviseEnter(enComplete.BuildEsmState(stationFields)) = EsmActionKind.LogOnly)
        Finally
            EndFixture(enComplete)
        End Try
    End Function

End Module
End Namespace
