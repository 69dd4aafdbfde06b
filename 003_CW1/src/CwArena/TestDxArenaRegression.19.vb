Namespace CW1

    Partial Module TestDxArenaRegression

        ' ===== Standard QSO logging ==========================================================================
        ' A standard QSO is merely a contact with no scored exchange payload, not a status on every received
        ' field. At Enter it therefore logs regardless of NAME/QTH details and sends only TU; it no longer
        ' sends AGN because a detail was weak or missing.
        Private Async Function TestStandardQsoLoggingAsync() As Task
            For Each leaveNameEmpty In {True, False}
                For Each leaveQthEmpty In {True, False}
                    ' A fresh router and engine for each combination keep QsoCount and the message
                    ' list at zero, which the exactly-one-QSO and only-TU checks depend on.
                    Dim router = New FarewellRouter()
                    Dim engine = FarewellFixture(router)
                    Try
                        ' The partner's own NAME and QTH give the logged entry truth to grade
                        ' against, so HasTruth holds and blank fields can be graded as wrong.
                        QsoPartner(engine).ObserveTransmittedText("NAME FLOYD QTH ALLENTOWN PA")
                        ' Marking our exchange as already sent puts the QSO at the farewell stage;
                        ' without it Enter would advise sending the call and exchange, as the
                        ' requirement check below shows.
                        SetField(engine, "_ExchSent", True)
                        Dim cfg = GetField(Of ContestArenaSessionConfig)(engine, "_cfg")
                        Dim f = Fields("WD0ENC")
                        f.RstRcvd = "589"
                        f.OpName = If(leaveNameEmpty, "", "FLOYD")
                        f.Qth = If(leaveQthEmpty, "", "ALLENTOWN PA")
                        Dim label = $"Standard (blank name={leaveNameEmpty}, QTH={leaveQthEmpty})"
                        Check(label & " offers TU+log instead of AGN",
                              ClassCwMessageMacros.AdviseEnter(engine.BuildEsmState(f)) = EsmActionKind.SendTuAndLog)
                        Dim loggedQso As QsoLogEntry = Nothing
                        ' The handler is attached before Enter so that the logged entry raised
                        ' during EsmEnterAsync is captured.
                        AddHandler engine.QsoLogged,
                            Sub(entry As QsoLogEntry)
                                loggedQso = entry
                            End Sub
                        Await engine.EsmEnterAsync(ClassCwMessageMacros.GetKeySet(cfg.Style, True, Nothing), f, Nothing)
                        Check(label & " logs on Enter and sends TU",
                              engine.QsoCount = 1 AndAlso router.Messages.SequenceEqual({"TU"}))
                        ' Logging no longer needs the details, but grading still scores them: a
                        ' blank field gives false and the matching value gives true.
                        Check(label & " keeps missing-field grading",
                              loggedQso.HasTruth AndAlso loggedQso.NameOk = (Not leaveNameEmpty) AndAlso
                              loggedQso.QthOk = (Not leaveQthEmpty))
                    Finally
                        ' Teardown runs in Finally so that an exception in one combination still
                        ' ends that engine.
                        EndFixture(engine)
                    End Try
                Next
            Next

            ' Once TU has been sent, the QSO is concluded and its returned exchange need not be retained.
            ' Keying TU before any details are known moves Enter to log-only; this path must not send AGN.
            Dim tuRouter = New FarewellRouter()
            Dim tuEngine = FarewellFixture(tuRouter)
            Try
                QsoPartner(tuEngine).ObserveTransmittedText("NAME FLOYD QTH ALLENTOWN PA")
                SetField(tuEngine, "_ExchSent", True)
                Dim tuFields = Fields("WD0ENC")
                tuFields.RstRcvd = "589"
                ' Free text containing TU counts as this QSO's TU, so Enter afterwards must add
                ' nothing to the router's messages.
                Await tuEngine.SendFreeTextAsync("73 TU")
                Check("after keyed TU, blank Standard details offer log-only",
                      ClassCwMessageMacros.AdviseEnter(tuEngine.BuildEsmState(tuFields)) = EsmActionKind.LogOnly)
                Dim tuKeys = ClassCwMessageMacros.GetKeySet(GetField(Of ContestArenaSessionConfig)(tuEngine, "_cfg").Style, True, Nothing)
                Await tuEngine.EsmEnterAsync(tuKeys, tuFields, Nothing)
                Check("Enter after TU logs once without another transmission",
                      tuEngine.QsoCount = 1 AndAlso tuRouter.Messages.SequenceEqual({"73 TU"}))
            Finally
                EndFixture(tuEngine)
            End Try

            ' This fixture never sets _ExchSent, so with a valid report Enter still has to send
            ' our exchange first.
            Dim requirementEngine = FarewellFixture(New FarewellRouter())
            Try
                Dim requirementFields = Fields("WD0ENC")
                requirementFields.RstRcvd = ""
                Check("Standard still requires a received report", Not requirementEngine.IsExchangeValid(requirementFields))
                requirementFields.RstRcvd = "589"
                Check("Standard does not skip sending its own exchange",
                      ClassCwMessageMacros.AdviseEnter(requirementEngine.BuildEsmState(requirementFields)) = EsmActionKind.SendHisCallAndExch)
                QsoPartner(requirementEngine).ObserveTransmittedText("NAME FLOYD QTH ALLENTOWN PA")
                Dim requirementCfg = GetField(Of ContestArenaSessionConfig)(requirementEngine, "_cfg")
                With requirementCfg
                    .Style = QsoStyleDefinition.BuiltInStyles().Single(Function(candidate) candidate.Id = "ragchew")
                End With
                ' These fields hold only a report, so Ragchew must reject them for the missing
                ' name and QTH.
                Check("Ragchew retains its received-detail requirements", Not requirementEngine.IsExchangeValid(requirementFields))
                With requirementCfg
                    .Style = QsoStyleDefinition.BuiltInStyles().First(Function(candidate) candidate.IsContest)
                End With
                ' Contest is set to the style's contest so that both settings describe the same
                ' contest.
                requirementCfg.Contest = requirementCfg.Style.Contest
                Check("contest exchanges retain their required fields", Not requirementEngine.IsExchangeValid(requirementFields))
            Finally
                EndFixture(requirementEngine)
            End Try
        End Function

        ' ===== A spare F3 before the call is not this QSO's TU ==============================================
        ' The per-QSO TU state comes from BuildEsmState.TuSent. A spare F3 pressed before the DX call is known
        ' must not count as this QSO's TU, even after the call and exchange were sent; F3 pressed inside the
        ' QSO does. Arena and trainer behave alike.
        Private Async Function TestSpareTuFlagAsync() As Task
            ' ARENA ======================================================================================
            Dim orgDef = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww")
            Dim style = QsoStyleDefinition.FromContest(orgDef)
            Dim router = New ControlledRouter() With {.CompleteNormally = True}
            Dim engine As New ClassContestArenaEngine(router)
            SeedEngine(engine, New ContestArenaSessionConfig() With {.Style = style, .Contest = orgDef, .MyCall = "DL2CC"})
            Try
                Dim keyset = ClassCwMessageMacros.GetKeySet(style, True, Nothing)
                ' Key index 2 is F3, and an empty call means the DX station is not yet known.
                Await engine.SendFunctionKeyAsync(2, keyset, Fields(""), Nothing)      ' spare F3 before we know the DX
                Await engine.SendHisCallAndExchAsync(keyset, Fields("OZ2B"), Nothing)
                Check("Arena: a spare F3 before the call does not count as this QSO's TU",
                      Not engine.BuildEsmState(Fields("OZ2B")).TuSent)
                ' The same key pressed once the call is known is counted as this QSO's TU.
                Await engine.SendFunctionKeyAsync(2, keyset, Fields("OZ2B"), Nothing)  ' F3 inside the QSO itself
                Check("Arena: F3 inside the QSO still makes Enter log only",
                      engine.BuildEsmState(Fields("OZ2B")).TuSent)
            Finally
                EndFixture(engine)
            End Try

            ' TRAINER ====================================================================================
            Dim trainer = FarewellFixture(New FarewellRouter())
            Try
                Dim keyset = ClassCwMessageMacros.GetKeySet(GetField(Of ContestArenaSessionConfig)(trainer, "_cfg").Style, True, Nothing)
                Await trainer.SendFunctionKeyAsync(2, keyset, Fields(""), Nothing)
                Await trainer.SendHisCallAndExchAsync(keyset, Fields("WD0ENC"), Nothing)
                Check("Trainer: a spare F3 before the call does not count as this QSO's TU",
                      Not trainer.BuildEsmState(Fields("WD0ENC")).TuSent)
            Finally
                EndFixture(trainer)
            End Try
        End Function
    End Module
End Namespace
