' Checks that a QSO partner remembers a signal report only once it has been fully sent, and that
' the Enter advice (AdviseEnter over BuildEsmState) then picks TU-and-log or log-only instead of
' resending the report. Three scenarios run in turn, each on its own FarewellFixture engine and
' FarewellRouter, and each is released by EndFixture in a Finally block. The first loops over
' macro, keyboard and paddle sends to a miscopied call. The second aborts a later over after a
' completed one, and the third aborts the first report itself. Reflection reaches private fields
' and the private decoded-over handler.
Imports System.Reflection

Namespace CW1
Partial Module TestDxArenaRegression

    Private Async Function TestStandardReportMemoryAsync() As Task
        Dim standardSources() As String = {"macro", "keyboard", "paddle"}
        For Each standardSource In standardSources
            Dim routerFirst As New FarewellRouter()
            Dim first As ClassContestArenaEngine = FarewellFixture(routerFirst)
            Try
                Dim partner As ClassQsoSimOperator = QsoPartner(first)
                partner.Persona.Callsign = "KB4FUW"
                partner.State = QsoOperatorState.AnsweredCq
                ' The last-sent call field is reset so that only the send below shapes the
                ' engine's state.
                SetField(first, "_lastSentHisCall", "")

                ' The report goes out through each standard source while the entry
                ' holds a miscopied call. The partner must remember the completed report.
                Dim correctionFields As QsoEntryFieldsSnapshot = Fields("KB4VUW?")
                correctionFields.RstRcvd = "549"
                Dim cfg As ContestArenaSessionConfig = GetField(Of ContestArenaSessionConfig)(first, "_cfg")
                Dim keySet = ClassCwMessageMacros.GetKeySet(cfg.Style, True, Nothing)
                Select Case standardSource
                    Case "macro"
                        Await first.SendHisCallAndExchAsync(keySet, correctionFields, Nothing)
                    Case "keyboard"
                        Await first.SendFreeTextAsync("KB4VUW? RST 599 NAME FRANK QTH ULM")
                    Case "paddle"
                        Dim tokens = "KB4VUW? RST 599 NAME FRANK QTH ULM".Split(" "c).Select(Function(w) New CwToken(w, "")).ToList()
                        ' Invoke returns Object, so the result is cast to Task before awaiting.
                        ' The argument array must match the private handler's parameter order; if
                        ' the method is renamed, GetMethod returns Nothing and the call throws.
                        Await CType(GetType(ClassContestArenaEngine).GetMethod("ProcessDecodedOverAsync", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(first, {tokens, "KB4VUW? RST 599 NAME FRANK QTH ULM", False, QsoConversationKind.OwnPaddle, True}), Task)
                End Select
                Check(standardSource & " remembers the completed report", partner.HasHeardUserReport)

                ' Correcting the call to the partner's real one must log with TU
                ' instead of sending the report again.
                correctionFields.Callsign = "KB4FUW"
                ' The entry now holds the partner's real call, so the check requires the advice to
                ' switch to TU-and-log rather than another report.
                Check(standardSource & " call correction offers TU+log, not another report",
                      ClassCwMessageMacros.AdviseEnter(first.BuildEsmState(correctionFields)) = EsmActionKind.SendTuAndLog)

                ' The count is taken first so the next check can require exactly one new message.
                Dim sentCountBeforeCorrection As Integer = routerFirst.Messages.Count
                Await first.EsmEnterAsync(keySet, correctionFields, Nothing)
                Check(standardSource & " Enter logs and sends only the corrected call/TU",
                      first.QsoCount = 1 AndAlso
                      routerFirst.Messages.Count = sentCountBeforeCorrection + 1 AndAlso
                      routerFirst.Messages.Last.EndsWith("TU") AndAlso
                      Not routerFirst.Messages.Last.Contains("RST"))

                ' A different call, G3KNU, must still get the full call and exchange, which shows
                ' the remembered report stays tied to the contact already logged.
                Check(standardSource & " logged report cannot arm the next contact",
                      ClassCwMessageMacros.AdviseEnter(first.BuildEsmState(Fields("G3KNU"))) = EsmActionKind.SendHisCallAndExch)
            Finally
                EndFixture(first)
            End Try
        Next

        ' The first report transmission finished and was heard, so an abortion
        ' during a later same-partner over cannot erase the completed exchange.
        ' That TU still may end the contact and must log; the remembered
        ' report also makes a later call correction log-only instead of sending
        ' the same RST again.
        Dim routerLater As New FarewellRouter()
        Dim later As ClassContestArenaEngine = FarewellFixture(routerLater)
        Try
            Dim keySet = ClassCwMessageMacros.GetKeySet(GetField(Of ContestArenaSessionConfig)(later, "_cfg").Style, True, Nothing)
            Dim partnerFields As QsoEntryFieldsSnapshot = Fields("WD0ENC")
            ' Index 1 is the report key: the later check calls it F2 and expects its text to start
            ' with RST 599. This first over completes, so the report counts as delivered.
            Await later.SendFunctionKeyAsync(1, keySet, partnerFields, Nothing)
            ' Holding the router keeps the next over in flight, so the abort lands
            ' mid-transmission.
            routerLater.Hold = True
            Dim secondOver As Task = later.SendFunctionKeyAsync(5, keySet, partnerFields, Nothing)
            later.AbortTransmissions()
            ' The two-second bound turns a send that ignores the abort into a timeout failure
            ' rather than a hung test.
            Await secondOver.WaitAsync(TimeSpan.FromSeconds(2))
            Check("aborting a later over retains the previously delivered report",
                  ClassCwMessageMacros.AdviseEnter(later.BuildEsmState(partnerFields)) = EsmActionKind.SendTuAndLog)

            routerLater.Hold = False
            ' Releasing the hold lets this explicit repeat finish and reach the router's message
            ' list.
            Await later.SendFunctionKeyAsync(1, keySet, partnerFields, Nothing)
            Check("an explicit F2 repeat still sends the report",
                  routerLater.Messages.Last.StartsWith("RST 599"))

            ' After the free-text 73 TU, the remembered report must leave log-only as the advised
            ' Enter action.
            Await later.SendFreeTextAsync("73 TU")
            Check("completed partner retains report memory for log-only after a call correction",
                  ClassCwMessageMacros.AdviseEnter(later.BuildEsmState(partnerFields)) = EsmActionKind.LogOnly)
        Finally
            EndFixture(later)
        End Try

        ' An interrupted first report is not remembered as heard.
        Dim routerAbort As New FarewellRouter() With {.Hold = True}
        Dim firstAbort As ClassContestArenaEngine = FarewellFixture(routerAbort)
        Try
            Dim partner As ClassQsoSimOperator = QsoPartner(firstAbort)
            Dim keySet = ClassCwMessageMacros.GetKeySet(GetField(Of ContestArenaSessionConfig)(firstAbort, "_cfg").Style, True, Nothing)
            Dim send As Task = firstAbort.SendFunctionKeyAsync(1, keySet, Fields("WD0ENC"), Nothing)
            firstAbort.AbortTransmissions()
            Await send.WaitAsync(TimeSpan.FromSeconds(2))
            ' The partner's flag and the Enter advice must both show the report as not delivered.
            Check("an aborted first report is never remembered as delivered",
                  Not partner.HasHeardUserReport AndAlso ClassCwMessageMacros.AdviseEnter(firstAbort.BuildEsmState(Fields("WD0ENC"))) = EsmActionKind.SendHisCallAndExch)
        Finally
            EndFixture(firstAbort)
        End Try
    End Function

End Module
End Namespace
