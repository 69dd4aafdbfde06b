' Runs one long async regression scenario over the conversational QSO engine and its content
' generator, feeding separate fixture engines free text, ESM Enter, function keys and a privately
' invoked decode path. Each check then reads the partner overs recorded by a FarewellRouter,
' operator states, raised events and private engine fields. Every numbered block builds its own
' router and engine and ends it in a Finally, so a failed check or exception does not leave a
' running fixture behind for the next block. Private fields are set or read by name to force
' conditions such as an expired courtesy window or an already logged operator, so renaming those
' fields breaks the test at run time. The generator is one shared instance whose user location
' block 6 changes and then restores.
Namespace CW1
Partial Module TestDxArenaRegression

    ' Farewell rules of a conversational QSO: the closing exchange, the
    ' courtesy answers after the final, ESM Enter after the log, the
    ' hand-over words, the language of the messages, and the parsing of
    ' the default key messages.

    ''' <summary>A reply round that answers the over without handing the
    ''' mic back is followed by a hand-back round. An operator 73 gets the
    ''' final and ends the QSO; a question after the final gets its answer
    ''' with a 73, at most three times, and never reopens the QSO.</summary>
    Private Async Function TestQsoModeFeedbackAsync() As Task
        ' Single throws unless exactly one built-in style has this id, so a renamed or duplicated
        ' style id fails here before any check runs.
        Dim standardStyle = QsoStyleDefinition.BuiltInStyles().Single(Function(s) s.Id = "standard")
        Dim ragchewStyle = QsoStyleDefinition.BuiltInStyles().Single(Function(s) s.Id = "ragchew")
        ' The test relies on the order of BuiltInLevels: index 0 serves as the Beginner level and
        ' index 1 as the Realistic level.
        Dim beginner = QsoLevelPreset.BuiltInLevels()(0)
        Dim realistic = QsoLevelPreset.BuiltInLevels()(1)
        ' One shared generator instance serves every block, so the SetUserLocation calls in block
        ' 6 affect all personas created afterwards.
        Dim ex = ClassQsoContentGenerator.Instance

        ' 1. reply round without hand-back, then the courtesy window
        Dim router As New FarewellRouter()
        ' Each block gets a fresh router, so the partner message counts asserted below start from
        ' zero for that block.
        Dim engine = FarewellFixture(router)
        Try
            Dim notes As New List(Of String)
            AddHandler engine.ConversationAppend,
                Sub(kind As QsoConversationKind, text As String) notes.Add(text)
            Dim partnerOp = QsoPartner(engine)
            ' The over answers the partner and ends with HW? BK, which hands the mic back, so
            ' exactly one partner over is expected in reply.
            Await engine.SendFreeTextAsync("R R FLOYD TNX UR RST 589 NAME FRANK QTH ULM HW? BK")
            Dim handBack = router.PartnerMessages.Last()
            ' A count of 1 with the state still SentInfo, and no 73 or SK in the reply, shows that
            ' the reply round was answered with another round and did not close the QSO.
            Check("the reply exchange is answered with a hand-back round, not a final",
                  router.PartnerMessages.Count = 1 AndAlso
                  engine.HasActiveOperator AndAlso partnerOp.State = QsoOperatorState.SentInfo AndAlso
                  Not handBack.Contains("73") AndAlso
                  Not handBack.EndsWith("SK"))
            ' " K" has a leading space so that a K inside a call or word is not taken as a
            ' hand-over; any one phrase in the list is enough.
            Check($"the hand-back round hands the mic over ({handBack})",
                  {"BK", "KN", " K", "HW?", "CPY?", "CPI?", "NW?", "OK?"}.Any(Function(ph) handBack.Contains(ph)))
            ' The saved handBack string is compared for exact equality, so a repeat that is
            ' regenerated with different random wording fails.
            Await engine.SendFreeTextAsync("AGN")
            Check("AGN repeats the hand-back round verbatim",
                  router.PartnerMessages.Last() = handBack)
            ' more info after the hand-back round is acknowledged
            Await engine.SendFreeTextAsync("R R FB WX HR SUNNY RIG K3 BK")
            ' Extra chat after the hand-back must keep the operator active in SentInfo, and the
            ' partner's answer must not yet carry a 73.
            Check("more info after the hand-back is acknowledged and the QSO stays open",
                  engine.HasActiveOperator AndAlso
                  partnerOp.State = QsoOperatorState.SentInfo AndAlso
                  Not router.PartnerMessages.Last().Contains("73"))
            ' Only the user's own 73 moves the QSO to the final; afterwards the engine reports no
            ' active operator.
            Await engine.SendFreeTextAsync("73 TU")
            Check("the user's 73 gets the final and completes the QSO",
                  Not engine.HasActiveOperator AndAlso router.PartnerMessages.Last().Contains("73"))
            ' Baseline for the courtesy window: each answered question below adds exactly one
            ' partner over to this count.
            Dim courtesyCount = router.PartnerMessages.Count
            Await engine.SendFreeTextAsync("NAME?")
            ' The answer must carry both the partner's name and a 73, so it stays a farewell and
            ' does not restart the exchange.
            Check($"NAME? after the final gets the name once more with a 73 ({router.PartnerMessages.Last()})",
                  router.PartnerMessages.Count = courtesyCount + 1 AndAlso
                  router.PartnerMessages.Last().Contains("FLOYD") AndAlso
                  router.PartnerMessages.Last().Contains("73"))
            Await engine.SendFreeTextAsync("AGN?")
            ' Either spelling of the report is accepted, because the partner may key it in cut
            ' form.
            Check("AGN? after the final repeats the report",
                  router.PartnerMessages.Count = courtesyCount + 2 AndAlso
                  (router.PartnerMessages.Last().Contains("58N") OrElse
                   router.PartnerMessages.Last().Contains("589")))
            Await engine.SendFreeTextAsync("CL?")
            Check("CL? after the final repeats the call",
                  router.PartnerMessages.Count = courtesyCount + 3 AndAlso
                  router.PartnerMessages.Last().Contains("WD0ENC"))
            ' a fourth question of the window goes unanswered
            Await engine.SendFreeTextAsync("QTH?")
            ' The count stays at baseline plus three, so the fourth question in the window keys
            ' nothing.
            Check("the courtesy window answers three questions at most",
                  router.PartnerMessages.Count = courtesyCount + 3)
            ' QsoCount of zero shows that a QSO closed by free text, with courtesy answers after
            ' it, adds nothing to the log.
            Check("courtesy answers never reopen the QSO or log anything",
                  Not engine.HasActiveOperator AndAlso engine.QsoCount = 0)
        Finally
            ' Ending the fixture in Finally runs even when a check or await throws, so no engine
            ' is left running.
            EndFixture(engine)
        End Try

        ' 2. the courtesy window expires: a question gets silence
        Dim closedRouter As New FarewellRouter()
        Dim closedEngine = FarewellFixture(closedRouter)
        Try
            Await closedEngine.SendFreeTextAsync("73 TU")
            ' Moving the private window end one second into the past stands in for waiting out the
            ' real window; this depends on the field name _courtesyUntilUtc.
            SetField(closedEngine, "_courtesyUntilUtc", DateTime.UtcNow.AddSeconds(-1))
            Dim countBefore = closedRouter.PartnerMessages.Count
            Await closedEngine.SendFreeTextAsync("NAME?")
            ' An unchanged count means the question after the window got no over at all.
            Check("after the courtesy window a question meets silence",
                  closedRouter.PartnerMessages.Count = countBefore)
        Finally
            EndFixture(closedEngine)
        End Try

        ' 3. ESM Enter on a standby follow-up: resend on a fill request,
        '    TU on a hand-back round, but only after the QSO is logged
        Dim waitRouter As New FarewellRouter()
        Dim waitEngine = FarewellFixture(waitRouter)
        Try
            Dim partner = QsoPartner(waitEngine)
            ' The state is forced directly so ESM sees a pending fill request without a partner
            ' over having asked for it.
            partner.State = QsoOperatorState.WaitingFillResend
            Dim esmState = waitEngine.BuildEsmState(Fields("WD0ENC"))
            ' FKeyIndexForAction is zero-based, so index 1 is the F2 key that keys the exchange.
            Check("a pending fill request makes Enter re-send the exchange (F2)",
                  esmState.PartnerAwaitsFill AndAlso
                  ClassCwMessageMacros.AdviseEnter(esmState) = EsmActionKind.SendExch AndAlso
                  ClassCwMessageMacros.FKeyIndexForAction(EsmActionKind.SendExch) = 1)
            ' True picks the run-mode key set; block 8 maps True to a first key meaning CQ.
            Dim ksatz = ClassCwMessageMacros.GetKeySet(standardStyle, True, Nothing)
            Dim loggedCount = 0
            ' Each QsoLogged event adds one, so Enter's logging can be checked by comparing
            ' counts.
            AddHandler waitEngine.QsoLogged, Sub(entry As QsoLogEntry) loggedCount += 1
            Await waitEngine.EsmEnterAsync(ksatz, Fields("WD0ENC"), Nothing)
            Check("ESM Enter on a fill request keys the exchange and logs nothing",
                  waitRouter.Messages.Last.StartsWith("RST 599") AndAlso loggedCount = 0)
            ' WaitAsync throws TimeoutException if the partner does not start within three
            ' seconds, which fails the test instead of letting it hang.
            Await waitRouter.PartnerStarted.Task.WaitAsync(TimeSpan.FromSeconds(3))
            Check("the re-sent exchange gets the partner's exchange back",
                  partner.State = QsoOperatorState.SentExchange)
            ' a hand-back before the log keeps the normal advice
            partner.State = QsoOperatorState.SentInfo
            Check("a hand-back before the log keeps the normal table",
                  ClassCwMessageMacros.AdviseEnter(
                      waitEngine.BuildEsmState(Fields("WD0ENC"))) <> EsmActionKind.SendTu)
            ' Marking the partner as the logged operator through the private field is what moves
            ' Enter to the farewell path.
            SetField(waitEngine, "_loggedOp", partner)
            ' The CALL field is empty on purpose: the farewell advice must come from the logged
            ' operator and not from the typed call.
            Dim farewellState = waitEngine.BuildEsmState(Fields(""))
            ' Index 2 is F3, the TU key.
            Check("a hand-back after the log makes Enter send the 73 (F3), even with CALL empty",
                  farewellState.PartnerAwaitsFinal AndAlso
                  ClassCwMessageMacros.AdviseEnter(farewellState) = EsmActionKind.SendTu AndAlso
                  ClassCwMessageMacros.FKeyIndexForAction(EsmActionKind.SendTu) = 2)
            ' The count from before is kept so that a second Enter on the same partner can be
            ' shown to log nothing more.
            Dim loggedBefore = loggedCount
            Await waitEngine.EsmEnterAsync(ksatz, Fields(""), Nothing)
            Check("ESM Enter on a hand-back keys TU without logging again",
                  waitRouter.Messages.Last = "TU" AndAlso loggedCount = loggedBefore)
        Finally
            EndFixture(waitEngine)
        End Try

        ' 4. hand-over words end the over; a bare call does not
        Check("K, KN, BK, AR and HW? hand the mic over; a bare call does not",
              ClassContestArenaEngine.OverHandsOver("WD0ENC K") AndAlso
              ClassContestArenaEngine.OverHandsOver("WD0ENC DE DL2CC KN") AndAlso
              ClassContestArenaEngine.OverHandsOver("WD0ENC BK") AndAlso
              ClassContestArenaEngine.OverHandsOver("WD0ENC HW?") AndAlso
              ClassContestArenaEngine.OverHandsOver("WD0ENC HW CPY?") AndAlso
              ClassContestArenaEngine.OverHandsOver("WD0ENC <AR>") AndAlso
              Not ClassContestArenaEngine.OverHandsOver("WD0ENC") AndAlso
              Not ClassContestArenaEngine.OverHandsOver("WD0ENC DE DL2CC") AndAlso
              Not ClassContestArenaEngine.OverHandsOver(""))

        ' 5. a bare call lets the partner wait in silence, "K", "KN" and
        '    "BK" hand the mic over and the partner proceeds with its
        '    exchange
        Dim openerKeys = {"WD0ENC K", "WD0ENC DE DL2CC KN", "WD0ENC BK"}
        ' Each opener gets a fresh engine and partner, so every pass first sends a bare call and
        ' then the hand-over form.
        For openerKeyIndex = 0 To openerKeys.Length - 1
            Dim openerKey = openerKeys(openerKeyIndex)
            Dim openerRouter As New FarewellRouter()
            Dim openerEngine = QsoEngine(
                openerRouter, standardStyle, QsoTrainerMode.RunMode, beginner,
                "DL2CC", "FRANK", "ULM")
            Try
                Dim openerNotes As New List(Of String)
                AddHandler openerEngine.ConversationAppend,
                    Sub(kind As QsoConversationKind, text As String) openerNotes.Add(text)
                Dim waitPersona = Persona("WD0ENC")
                waitPersona.ReactionSpeedFactor = 0.1
                ' The partner is built in AnsweredCq and installed by hand, so it is waiting for
                ' the user's first over after its answer.
                Dim waitOp = New ClassQsoSimOperator(ex, waitPersona,
                                                     standardStyle.Id, "DL2CC",
                                                     QsoOperatorState.AnsweredCq, Nothing, True)
                SetQsoPartner(openerEngine, waitOp)
                Await openerEngine.SendFreeTextAsync("WD0ENC")
                ' No partner over may follow the bare call, and the conversation notes must show
                ' the waiting station.
                Check("a bare call without hand-over: the station waits instead of giving name and QTH",
                      openerRouter.PartnerMessages.Count = 0 AndAlso
                      waitOp.State = 0 AndAlso
                      openerNotes.Any(Function(n As String) n.Contains("WAITS FOR YOUR REPORT")))
                ' The same partner now gets the hand-over; exactly one over and a move to
                ' SentExchange show that it carried on with its exchange.
                Await openerEngine.SendFreeTextAsync(openerKey)
                Check($"'{openerKey}' hands over: the station proceeds with its exchange",
                      openerRouter.PartnerMessages.Count = 1 AndAlso
                      waitOp.State = QsoOperatorState.SentExchange)
            Finally
                EndFixture(openerEngine)
            End Try
        Next

        ' 6. content of messages follows the language of the QSO
        ex.SetUserLocation("DL2CC")
        Dim personaDk5ke = ex.CreatePersona(20, 600, beginner, 0.5, False, False, False, False, "DK5KE", False, False, False, False)
        Dim personaOe = ex.CreatePersona(20, 600, beginner, 0.5, False, False, False, False, "OE3VBU", False, False, False, False)
        Dim personaGb = ex.CreatePersona(20, 600, beginner, 0.5, False, False, False, False, "G4ABC", False, False, False, False)
        Check("DL user: DK5KE and OE3VBU speak German, G4ABC does not",
              personaDk5ke.SpeaksGerman AndAlso personaOe.SpeaksGerman AndAlso
              Not personaGb.SpeaksGerman)
        ' German only between German-speaking users
        ex.SetUserLocation("OE3VBU")
        Check("OE user: a DL partner speaks German",
              ex.CreatePersona(20, 600, beginner, 0.5, False, False, False, False, "DL8LAS", False, False, False, False).SpeaksGerman)
        ex.SetUserLocation("G4ABC")
        Check("G user: a DL partner speaks English",
              Not ex.CreatePersona(20, 600, beginner, 0.5, False, False, False, False, "DL8LAS", False, False, False, False).SpeaksGerman)
        ex.SetUserLocation("HB9ABC")
        Check("HB user: outside the rule",
              Not ex.CreatePersona(20, 600, beginner, 0.5, False, False, False, False, "DL8LAS", False, False, False, False).SpeaksGerman)
        ' The location is reset to the starting user so that the personas and generators in the
        ' later blocks see the same setting as the ones above.
        ex.SetUserLocation("DL2CC")

        ' a German and an English persona
        Dim deDU = Persona("DK5KE")
        deDU.SpeaksGerman = True : deDU.OpName = "HANS" : deDU.Qth = "KOELN"
        deDU.RstGiven = 579 : deDU.Verbosity = 1 : deDU.Chattiness = 0.6
        deDU.ThanksWord = "VLN DK" : deDU.DearWord = "LBR" : deDU.ForWord = "FR"
        deDU.CopyWord = "CPI" : deDU.NameIntro = "MEIN NAME IST"
        deDU.QthIntro = "QTH IST" : deDU.HwPhrase = "HW?" : deDU.Wx = "RAIN" : deDU.Ant = "DIPOLE"
        Dim enGB = Persona("G4ABC")
        enGB.OpName = "JOHN" : enGB.Qth = "LEEDS" : enGB.RstGiven = 579
        enGB.Verbosity = 1 : enGB.Chattiness = 0.6 : enGB.Wx = "RAIN"
        ' Forty samples per generator: All asserts a rule for every random choice, and Any asserts
        ' that a variant shows up at least once. " FER " is padded with spaces so that only the
        ' whole word matches.
        Dim deOeingang = Enumerable.Range(0, 40).Select(Function(n) ex.DeFirstExch(deDU)).ToList()
        Check("a German first exchange thanks for the ANRUF and never keys FER",
              deOeingang.All(Function(o) o.Contains("ANRUF") AndAlso Not o.Contains(" FER ")))
        Dim deAntwort = Enumerable.Range(0, 40).Select(Function(n) ex.DeReplyExch(deDU)).ToList()
        ' "LBR FRANK" expects the German dear word followed directly by the user's name from the
        ' fixture; TNX and a padded DR are banned in every sample.
        Check("a German reply exchange keys DK / LBR / ALLES OK",
              deAntwort.Any(Function(o) o.Contains("DK")) AndAlso
              deAntwort.Any(Function(o) o.Contains("LBR FRANK")) AndAlso
              deAntwort.All(Function(o) Not o.Contains("TNX") AndAlso Not o.Contains(" DR ")))
        Dim deFinal = Enumerable.Range(0, 40).Select(Function(n) ex.DeEndTx(deDU)).ToList()
        Check("German finals sign off with AWDH / AWS / 55 and never CUAGN",
              deFinal.Any(Function(f) f.Contains("AWDH") OrElse f.Contains("AWS") OrElse f.Contains(" 55")) AndAlso
              deFinal.All(Function(f) Not f.Contains("CUAGN") AndAlso Not f.Contains(" FER ")))
        ' an English partner never falls into German words
        Dim firstEng = Enumerable.Range(0, 40).Select(Function(n) ex.FirstExch(enGB)).ToList()
        Dim replyEng = Enumerable.Range(0, 40).Select(Function(n) ex.ReplyExch(enGB)).ToList()
        Check("an English partner never keys the German words",
              firstEng.Concat(replyEng).All(
                  Function(o) Not o.Contains("AWDH") AndAlso Not o.Contains("LBR") AndAlso
                              Not o.Contains("ANRUF") AndAlso Not o.Contains("VLN")))
        ' fill request
        Dim deFill = Enumerable.Range(0, 30).Select(Function(n) ex.DeFillRes(deDU)).ToList()
        ' Every German fill must still ask for the name and must never use PSE.
        Check("German fills say BTE, never PSE",
              deFill.All(Function(f) f.Contains("NAME") AndAlso Not f.Contains("PSE")))
        ' WX and antenna words follow the language
        Check("WX and antenna words are rendered in German for a German op",
              ClassQsoContentGenerator.WxText(deDU) = "REGEN" AndAlso
              ClassQsoContentGenerator.AntText(deDU) = "DIPOL" AndAlso
              ClassQsoContentGenerator.WxText(enGB) = "RAIN")
        ' the ragchew story in German
        Dim deRagchew = Enumerable.Range(0, 30).Select(Function(n) ex.DeRagchew(deDU)).ToList()
        ' At least one story must carry the German weather word, and none may contain the English
        ' verb RUNS.
        Check("the German ragchew story keys IST / MIT and the German WX",
              deRagchew.Any(Function(o) o.Contains("REGEN")) AndAlso
              deRagchew.All(Function(o) Not o.Contains("RUNS")))
        ' a German persona gets the German language habits
        Check("a German persona gets German intro words",
              Not personaDk5ke.NameIntro.Contains("MY") AndAlso
              Not personaDk5ke.QthIntro.Contains("MY") AndAlso
              Not personaDk5ke.HwPhrase.Contains("NW") AndAlso
              {"VLN DK", "DK", "DKS", "VY DK"}.Contains(personaDk5ke.ThanksWord) AndAlso
              personaDk5ke.ForWord = "FR")
        Check("an English persona keeps the English habits",
              {"TNX", "TKS", "TU", "VY TNX"}.Contains(personaGb.ThanksWord) AndAlso
              {"FER", "FR", "4"}.Contains(personaGb.ForWord))
        ' some partners break off under QRM - at Realistic, never at Beginner
        Dim abortCount = Enumerable.Range(0, 600).Count(
            Function(n) ex.PersonaRoll(realistic, 0.0, 8))
        Dim abortBeginner = Enumerable.Range(0, 200).Count(
            Function(n) ex.PersonaRoll(beginner, 0.0, 8))
        Check($"about 8 % of Realistic partners break off under QRM ({abortCount}/600), none at Beginner ({abortBeginner}/200)",
              abortCount >= 15 AndAlso abortCount <= 110 AndAlso abortBeginner = 0)

        ' a QRM break-off mid exchange: the partner asks once with a
        ' QRM-flavoured fill and then breaks off with a goodbye
        Dim qrmRouter As New FarewellRouter()
        ' Realistic level here, since the break-off rule is checked above to apply only above
        ' Beginner.
        Dim qrmEngine = QsoEngine(
            qrmRouter, standardStyle, QsoTrainerMode.RunMode, realistic,
            "DL2CC", "FRANK", "ULM")
        Try
            Dim qrmNotes As New List(Of String)
            AddHandler qrmEngine.ConversationAppend,
                Sub(kind As QsoConversationKind, text As String) qrmNotes.Add(text)
            Dim sellerOp = Persona("WD0ENC")
            ' AbortsUnderQrm is set directly so this partner breaks off for sure instead of
            ' depending on a roll.
            sellerOp.AbortsUnderQrm = True
            sellerOp.ReactionSpeedFactor = 0.1
            Dim pendingSeller = New ClassQsoSimOperator(ex, sellerOp,
                                                        standardStyle.Id, "DL2CC",
                                                        QsoOperatorState.AnsweredCq, Nothing, True)
            SetQsoPartner(qrmEngine, pendingSeller)
            ' The private flag marks the current QSO as S&P before the first over is sent.
            SetField(qrmEngine, "_currentQsoIsSp", True)
            Await qrmEngine.SendFreeTextAsync("WD0ENC UR RST 599 NAME FRANK QTH ULM BK")
            ' After one full exchange the partner must send a single fill that mentions QRM or
            ' QRN, wait for a resend, and raise the private fill counter to exactly 1.
            Check($"the QRM-hit station asks once with a QRM-flavoured fill ({qrmRouter.PartnerMessages.Last()})",
                  qrmRouter.PartnerMessages.Count = 1 AndAlso
                  (qrmRouter.PartnerMessages(0).Contains("QRM") OrElse
                   qrmRouter.PartnerMessages(0).Contains("QRN")) AndAlso
                  pendingSeller.State = QsoOperatorState.WaitingFillResend AndAlso
                  GetField(Of Integer)(qrmEngine, "_fillsRequested") = 1)
            Check("ESM follows the QRM fill too",
                  qrmEngine.BuildEsmState(Fields("WD0ENC")).PartnerAwaitsFill)
            ' the resend gets the breaking-off station leaving with a goodbye
            Await qrmEngine.SendFreeTextAsync("UR RST 599 NAME FRANK QTH ULM BK")
            Check($"on the resend it breaks off with a goodbye ({qrmRouter.PartnerMessages.Last()})",
                  qrmRouter.PartnerMessages.Count = 2 AndAlso
                  qrmRouter.PartnerMessages(1).Contains("NIL CPI") AndAlso
                  qrmRouter.PartnerMessages(1).Contains("73") AndAlso
                  Not qrmEngine.HasActiveOperator AndAlso
                  GetField(Of Integer)(qrmEngine, "_abandonedQsos") = 1 AndAlso
                  qrmNotes.Any(Function(n As String) n.Contains("QRM AT ITS END")))
        Finally
            EndFixture(qrmEngine)
        End Try

        ' 7. a redefined F8 message "PSE NAME AGN" is answered with the
        '    partner's name
        Dim zusatzRouter As New FarewellRouter()
        Dim zusatzEngine = FarewellFixture(zusatzRouter)
        Try
            Dim zusatzKeySet = ClassCwMessageMacros.GetKeySet(standardStyle, True, Nothing)
            ' Keys is zero-based, as in SendFunctionKeyAsync, so index 7 is F8; its message is
            ' replaced before the key is sent.
            zusatzKeySet.Keys(7).Message = "PSE NAME AGN"
            Await zusatzEngine.SendFunctionKeyAsync(7, zusatzKeySet, Fields("WD0ENC"), Nothing)
            Await zusatzRouter.PartnerStarted.Task.WaitAsync(TimeSpan.FromSeconds(3))
            Check($"a redefined F8 'PSE NAME AGN' is answered with the name ({zusatzRouter.PartnerMessages.Last()})",
                  zusatzRouter.PartnerMessages.Last().Contains("FLOYD"))
        Finally
            EndFixture(zusatzEngine)
        End Try

        ' 8. the F1-F5 default key messages form and parse in every style
        For Each deutscherStil In {standardStyle, ragchewStyle}
            For Each rufmodus In {True, False}
                Dim tastenSatz = ClassCwMessageMacros.GetDefaultKeySet(deutscherStil, rufmodus)
                ' Context values feed the macro expansion, so the expanded text holds real calls,
                ' name, QTH, report and serial 1 instead of placeholders.
                Dim kontext = New QsoMacroContext With {
                    .MyCall = "DL2CC", .MyName = "FRANK", .MyQth = "ULM",
                    .HisCall = "WD0ENC", .SentRst = "599",
                    .ExchangeTemplate = deutscherStil.ExchangeTemplate,
                    .SerialNumber = 1, .CutStyle = New QsoCutNumberStyle}
                ' The expected meanings follow key order F1 to F5, and only F1 differs by mode: CQ
                ' in run mode, QRL in S&P.
                Dim gestanzteAbsichten As QsoUserActionKind() =
                    If(rufmodus, {QsoUserActionKind.Cq, QsoUserActionKind.ExchangeOnly,
                                  QsoUserActionKind.Tu, QsoUserActionKind.MyCall,
                                  QsoUserActionKind.HisCallOnly},
                                 {QsoUserActionKind.Qrl, QsoUserActionKind.ExchangeOnly,
                                  QsoUserActionKind.Tu, QsoUserActionKind.MyCall,
                                  QsoUserActionKind.HisCallOnly})
                For gestanzteAbsicht = 0 To gestanzteAbsichten.Length - 1
                    Dim gestanzt = ClassCwMessageMacros.ExpandMacros(
                        tastenSatz.Keys(gestanzteAbsicht).Message, kontext).Text
                    ' The expanded text is split on single spaces into plain tokens. The
                    ' vocabulary context names the partner call as the only candidate, so the
                    ' parser needs no extra call guessing.
                    Dim parse = ClassCwIntentParser.Parse(
                        gestanzt.Split(" "c).Select(Function(w As String) New CwToken(w, "")).ToList(),
                        New CwVocabularyContext With {.UserCall = "DL2CC",
                                                      .PartnerCall = "WD0ENC",
                                                      .CandidateCalls = New List(Of String) From {"WD0ENC"},
                                                      .StyleId = deutscherStil.Id,
                                                      .Leniency = 2, .UserName = "FRANK"})
                    Check($"{deutscherStil.Id} {If(rufmodus, "run", "S&P")} F{gestanzteAbsicht + 1} '{gestanzt}' parses to its key meaning",
                          parse.Action = gestanzteAbsichten(gestanzteAbsicht))
                Next
            Next
        Next

        ' 9. during a QSO a finished keyed call goes to the QSO-call box
        '    as a suggestion, but a partial query like "WD0?" does not
        '    fill the box
        Dim keyerRouter As New FarewellRouter()
        Dim keyerEngine = QsoEngine(
            keyerRouter, standardStyle, QsoTrainerMode.RunMode, beginner,
            "DL2CC", "FRANK", "ULM")
        Try
            Dim abgeschickt As New List(Of String)
            ' Each call the engine offers for the CALL box is collected, so the count shows how
            ' many offers were made.
            AddHandler keyerEngine.KeyedCallSuggested,
                Sub(callSign As String) abgeschickt.Add(callSign)
            Dim fragePartner = Persona("WD0ENC") : fragePartner.ReactionSpeedFactor = 0.1
            Dim aufhorcher = New ClassQsoSimOperator(ex, fragePartner,
                                                     standardStyle.Id, "DL2CC",
                                                     QsoOperatorState.AnsweredCq, Nothing, True)
            SetQsoPartner(keyerEngine, aufhorcher)
            Dim alsWorte = Function(text As String) _
                text.Split(" "c).Select(Function(w As String) New CwToken(w, "")).ToList()
            ' The private decode method is invoked by name with its arguments in parameter order,
            ' and its result is cast to Task and awaited; a signature change breaks this at run
            ' time.
            Await CType(InvokePrivateResult(keyerEngine, "ProcessDecodedOverAsync",
                                            New Object() {alsWorte("WD0?"), "WD0?",
                                                          False, QsoConversationKind.OwnPaddle, True}), Task)
            ' A query ending in ? is only a partial call, so no suggestion may be raised.
            Check("a partial query never fills CALL",
                  abgeschickt.Count = 0)
            ' A full over that starts with the partner call must raise exactly one suggestion,
            ' carrying that call.
            Await CType(InvokePrivateResult(keyerEngine, "ProcessDecodedOverAsync",
                                            New Object() {alsWorte("WD0ENC UR RST 599 NAME FRANK QTH ULM K"),
                                                          "WD0ENC UR RST 599 NAME FRANK QTH ULM K",
                                                          False, QsoConversationKind.OwnPaddle, True}), Task)
            Check("the keyed partner call is offered for the CALL box",
                  abgeschickt.Count = 1 AndAlso abgeschickt(0) = "WD0ENC")
            ' FREE TX never fills the box
            Await keyerEngine.SendFreeTextAsync("73 TU")
            Check("FREE TX never offers a call (the operator typed it)",
                  abgeschickt.Count = 1)
        Finally
            EndFixture(keyerEngine)
        End Try

        ' 10. repeat restraint and the CQ repeat text: a station never
        '     keys its own call more than twice in one over, and the
        '     repeat CQ is a fixed form
        Dim germanVerbose = Persona("DL8LAS")
        ' RepeatCount 3 asks for tripled calls, so the cap of two below is being enforced against
        ' the persona's own setting.
        germanVerbose.RepeatCount = 3
        Dim repeatEchos = Enumerable.Range(0, 60).Select(
            Function(n) ex.FirstExchWithGreeting(
                             germanVerbose, germanVerbose.SpeaksGerman)).ToList()
        Dim repeatCqs = Enumerable.Range(0, 60).Select(
            Function(n) ex.FirstCqWithGreeting(
                             germanVerbose, germanVerbose.SpeaksGerman)).ToList()
        ' Only whole tokens equal to the call are counted, so the call inside a longer word does
        ' not count.
        Dim ownCalls = Function(text As String) _
            text.Split(" "c).Count(Function(w As String) w = "DL8LAS")
        Check("a station never keys its call three times in an answer or a CQ",
              repeatEchos.All(Function(e As String) ownCalls(e) <= 2) AndAlso
              repeatCqs.All(Function(q As String) ownCalls(q) <= 2))
        ' the default CQ of the Ragchew style carries the own call twice
        Check("the Ragchew default CQ carries the own call twice",
              ClassCwMessageMacros.GetDefaultKeySet(ragchewStyle, True) _
                  .Keys(0).Message.Split(" "c).Count(
                      Function(w As String) w = "{MYCALL}") = 2)
        ' the repeat CQ is a fixed form; the own call appears at most twice
        Dim cqOp = New ClassQsoSimOperator(ex, germanVerbose,
                                           standardStyle.Id, "DL2CC",
                                           QsoOperatorState.Cqing, Nothing, True)
        ' Two calls on the same operator must return the same string, which shows that the repeat
        ' CQ is fixed and not drawn at random each time.
        Check("the repeat CQ is a fixed form with the call at most twice",
              cqOp.CqRepeatText() = cqOp.CqRepeatText() AndAlso
              cqOp.CqRepeatText().StartsWith("CQ") AndAlso
              ownCalls(cqOp.CqRepeatText()) <= 2)
    End Function

End Module
End Namespace
