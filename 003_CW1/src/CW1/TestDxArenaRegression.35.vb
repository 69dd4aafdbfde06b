' Regression checks for the arena's QSO styles, run as one async test that builds engines and the
' arena form directly and reads or changes their private members through the reflection helpers
' GetField, SetField, InvokePrivate and InvokePrivateResult. Each engine section builds its own
' fixture with QsoEngine, drives it with function keys, free text or partner state, asserts one
' combined condition through Check, and releases it with EndFixture. The form section then works
' through combo selections on a live FormContestArena. Creating WinForms controls can install a
' WinForms SynchronizationContext, so the caller's context is restored in the Finally block.
Imports System.Reflection
Imports System.Threading

Namespace CW1
Partial Friend Module TestDxArenaRegression

    ''' <summary>
    ''' The QSO style decides what the own QTH/REF sends, the activator
    ''' exchange carries the reference only when there is one, a CQing station in
    ''' S&amp;P / AUTO starts with clean ESM flags, an unanswered CQ keeps Auto running,
    ''' and a glued answer token is never sent back. The arena form keeps one band
    ''' profile and one ACTIVITY/STATIONS pair per style family, and Competition
    ''' narrows styles, modes, durations and input.
    ''' </summary>
    Private Async Function TestQsoModeAuditAsync() As Task

        ' --- 1) The QSO style's QTH/REF switches EXACTLY what a KST macro says:
        ' {MYQTH} resolves through the active STYLE's own rules.
        Dim builtIn = QsoStyleDefinition.BuiltInStyles()
        ' Single throws if an id is missing or appears twice, so a change to the built-in style
        ' set stops the test here instead of passing with the wrong style.
        Dim sota = builtIn.Single(Function(st) st.Id = "sota")
        Dim standard = builtIn.Single(Function(st) st.Id = "standard")
        Dim rst = builtIn.Single(Function(st) st.Id = "rst")
        ' The first built-in level is enough here; the later sections build their own presets
        ' where answer behaviour matters.
        Dim qso As QsoLevelPreset = QsoLevelPreset.BuiltInLevels()(0)
        ' Worked cases: a QTH style turns a whitespace-only entry into the literal "MY QTH", the
        ' SOTA style upper-cases "dm/bw-001" to "DM/BW-001", and a blank entry stays blank in both
        ' SOTA and RST.
        Check("a blank MY QTH still goes out as MY QTH in a QTH style, a blank MY REF stays blank",
              FormContestArena.QsoOwnQth(standard, "  ") = "MY QTH" AndAlso
              FormContestArena.QsoOwnQth(sota, "") = "" AndAlso
              FormContestArena.QsoOwnQth(sota, "dm/bw-001") = "DM/BW-001" AndAlso
              FormContestArena.QsoOwnQth(rst, "") = "")

        ' --- 1b) The Activator template as the engine EVALUATES it: the exchange
        ' carries the reference when MY REF is set, and only the report when it is
        ' blank. The resolved F1 text is observable in the transcript.
        For Each refIn In {"", "DM/BW-001"}
            ' A fresh router per loop pass keeps Messages.Last() limited to what this pass's
            ' engine keyed.
            Dim routerAct As New ControlledRouter() With {.CompleteNormally = True}
            ' The last argument is the MY REF value the loop varies; own call and level stay
            ' fixed, so only the reference can change the outcome.
            Dim engAct = QsoEngine(routerAct, sota, QsoTrainerMode.RunMode, qso, "RENREDEX", "", refIn)
            ' The template is read before F1 is sent, so the check can compare the evaluated
            ' template with the text that was actually keyed.
            Dim activatorTemplate As String =
                CStr(InvokePrivateResult(engAct, "EffectiveExchangeTemplate"))
            ' F1 uses the SOTA key set with "G4ABC" in the entry field, so the exchange message is
            ' the one resolved.
            Await engAct.SendFunctionKeyAsync(1, ClassCwMessageMacros.GetKeySet(sota,
                True, Nothing), Fields("G4ABC"), Nothing)
            ' Worked cases: an empty MY REF must give template "{SENTRST}" and keyed "599";
            ' "DM/BW-001" must give "{SENTRST} {MYQTH}" and keyed "599 DM/BW-001".
            Check($"activator exchange with MY REF '{refIn}': the report plus the reference only when there is one",
                  activatorTemplate = If(refIn.Length = 0, "{SENTRST}", "{SENTRST} {MYQTH}") AndAlso
                  routerAct.Messages.Last() = If(refIn.Length = 0, "599", "599 DM/BW-001"))
            EndFixture(engAct)
        Next

        ' --- 2) S&P / AUTO with a CQing station: after the previous station is gone,
        ' the next CQing station starts with clean ESM flags and Enter is "my call",
        ' never a backfire exchange.
        For Each m In {QsoTrainerMode.AutoMode, QsoTrainerMode.SearchPounce}
            ' Both Auto and S&P are run with the same setup, so any difference in the ESM flags
            ' comes from the mode alone.
            Dim engCq As ClassContestArenaEngine = QsoEngine(New FarewellRouter(), rst, m, qso, "RENREDEX", "", "")
            Dim callerCq As New ClassQsoSimOperator(Nothing, Persona("OK1XYZ"), rst.Id, "RENREDEX",
                    QsoOperatorState.Cqing, Nothing, True)
            SetQsoPartner(engCq, callerCq)
            SetField(engCq, "_currentQsoIsSp", True)
            ' The previous station was worked through and is gone.
            SetField(engCq, "_HisCallSent", True)
            SetField(engCq, "_ExchSent", True)
            callerCq.State = QsoOperatorState.Gone
            ' The previous partner is marked Gone before ClearOperator, matching the order of a
            ' station that has already left.
            InvokePrivate(engCq, "ClearOperator")
            ' The next station CQs.
            Dim cqer As New ClassQsoSimOperator(Nothing, Persona("OK2ABC"), rst.Id, "RENREDEX",
                    QsoOperatorState.Cqing, Nothing, True)
            SetQsoPartner(engCq, cqer)
            ' The S&P marker is set again for the new partner, so the state matches a fresh S&P
            ' contact with a CQing station.
            SetField(engCq, "_currentQsoIsSp", True)
            ' The ESM state is built from an entry field holding the new station's call, the input
            ' Enter would act on.
            Dim cqSt = engCq.BuildEsmState(Fields("OK2ABC"))
            ' With both flags clear and no run mode, Enter must advise sending my call, not the
            ' exchange.
            Check($"{m}: a new CQing station starts with clean ESM flags — Enter sends my call",
                  Not cqSt.HisCallSent AndAlso Not cqSt.ExchSent AndAlso Not cqSt.IsRunMode AndAlso
                  ClassCwMessageMacros.AdviseEnter(cqSt) = EsmActionKind.SendMyCall)
            EndFixture(engCq)
        Next

        ' --- 2b) Auto with no reply: the unanswered-CQ path must keep Auto RUNNING
        ' (a STOPPED Auto is no Auto, and the idle watch must be re-armed for the next
        ' CQ).
        Dim qsoFast As New QsoLevelPreset() With {.Id = "none", .DisplayName = "none", .AnswerProbability = 0.0, .CopyProbability = 1.0, .Patience = 5, .FuzzyLeniency = 1}
        ' This router is handed to the engine; the section itself only watches ConversationAppend.
        Dim farewellPartner As New FarewellRouter()
        Dim engAuto As ClassContestArenaEngine = QsoEngine(farewellPartner, standard, QsoTrainerMode.AutoMode, qsoFast, "RENREDEX", "", "")
        Dim idleCaller As New ClassQsoSimOperator(Nothing, Persona("OK1XYZ"), standard.Id, "RENREDEX",
                QsoOperatorState.Cqing, Nothing, True)
        SetQsoPartner(engAuto, idleCaller)
        SetField(engAuto, "_currentQsoIsSp", True)
        ' Every conversation line is collected so the check label can show the full sequence when
        ' it fails.
        Dim spawnWatch = New List(Of String)
        AddHandler engAuto.ConversationAppend,
            Sub(kind As QsoConversationKind, text As String) spawnWatch.Add(text)
        ' The idle-watch generation is taken before the CQ; the later check only needs it to have
        ' grown, not to reach a set value.
        Dim idleGen = GetField(Of Integer)(engAuto, "_autoIdleWatchGen")
        ' Before the CQ, a CQing partner makes Auto behave as S&P for the F-keys.
        Check("Auto with a CQing station is S&P for the F-keys", Not engAuto.EffectiveRunMode)
        ' With AnswerProbability 0.0 in qsoFast, nobody can reply to this CQ, so the unanswered-CQ
        ' path is the only one taken.
        Await engAuto.SendFreeTextAsync("CQ CQ DE RENREDEX RENREDEX K")
        ' Expected outcome: the spawned station reports a QSY and leaves, a "NO ANSWER" line
        ' appears, no operator is active, and Auto has switched to running the frequency with the
        ' S&P marker cleared.
        Check($"CQing over the spawned station dismisses it and runs the frequency ({String.Join(" | ", spawnWatch)})",
              spawnWatch.Any(Function(n) n.StartsWith("OK1XYZ QSYED")) AndAlso
              spawnWatch.Contains("NO ANSWER — CALL AGN") AndAlso
              idleCaller.State = QsoOperatorState.Gone AndAlso Not engAuto.HasActiveOperator AndAlso
              engAuto.EffectiveRunMode AndAlso Not GetField(Of Boolean)(engAuto, "_currentQsoIsSp"))
        Check("the Auto idle watch is re-armed after the unanswered CQ",
              GetField(Of Integer)(engAuto, "_autoIdleWatchGen") > idleGen)
        EndFixture(engAuto)

        ' --- 2c) The answer token: when the operator sends "CQ" glued to his call,
        ' a station answers with the bare call only — never with the glued token
        ' and never with a CQ.
        Dim alwaysFix As New QsoLevelPreset()
        ' AnswerProbability 1.0 and CopyProbability 1.0 make a station answer and copy every time,
        ' so the checks below do not depend on chance.
        alwaysFix.Id = "always" : alwaysFix.DisplayName = "always"
        alwaysFix.AnswerProbability = 1.0 : alwaysFix.CopyProbability = 1.0
        alwaysFix.Patience = 5 : alwaysFix.FuzzyLeniency = 1
        alwaysFix.AlwaysGive599 = True : alwaysFix.PoliteHalfDuplex = True
        ' Both inputs glue CQ to a call with no space before it, once alone and once inside a CQ
        ' call.
        For Each wrongTxt In {"CQDL2CC", "CQ CQDEDL2CC K"}
            Dim farewellAuto As New FarewellRouter()
            Dim engWrongCq As ClassContestArenaEngine = QsoEngine(farewellAuto, rst, QsoTrainerMode.RunMode, alwaysFix, "RENREDEX", "", "")
            Await engWrongCq.SendFreeTextAsync(wrongTxt)
            ' The engine's partner after the CQ is the answering station; Nothing would mean
            ' nobody answered.
            Dim answerer = QsoPartner(engWrongCq)
            ' Each word of the single partner message must not be CQ, and must either be exactly
            ' RENREDEX or not contain it, so a glued form such as "CQRENREDEX" fails.
            Check($"'{wrongTxt}': a station answers RENREDEX, never the glued token ({String.Join(" | ", farewellAuto.PartnerMessages)})",
                  answerer IsNot Nothing AndAlso GetField(Of String)(answerer, "_addressCall") = "RENREDEX" AndAlso
                  farewellAuto.PartnerMessages.Count = 1 AndAlso
                  farewellAuto.PartnerMessages(0).Split(" "c).All(
                      Function(w) w <> "CQ" AndAlso (w = "RENREDEX" OrElse Not w.Contains("RENREDEX"))))
            EndFixture(engWrongCq)
        Next

        ' --- 3) The arena form: contest and QSO styles keep separate band profiles
        ' and ACTIVITY/STATIONS; Competition narrows styles, modes, durations and input.
        Dim savedContext As SynchronizationContext = SynchronizationContext.Current
        Try
            Using arena As New FormContestArena()
                ' Reading Handle creates the native windows for the two combos, so later
                ' selections behave as they would on a shown form.
                Dim styleHandle = arena.CmbStyle.Handle
                Dim modeHandle = arena.CmbMode.Handle
                ' The combos are filled explicitly, and the style list is then read back so the
                ' indexes below match the form's own order.
                InvokePrivate(arena, "PopulateCombos")
                Dim styles = GetField(Of List(Of QsoStyleDefinition))(arena, "_styles")
                Dim contestIdx As Integer = styles.FindIndex(Function(st) st.Id = "cqww")
                Dim firstQsoIdx As Integer = styles.FindIndex(Function(st) st.Id = "rst")
                Dim sotaIdx As Integer = styles.FindIndex(Function(st) st.Id = "sota")
                Dim selectBand = Sub(name As String) arena.CmbBand.SelectedItem = name
                Dim isBand = Function(name As String) arena.CmbBand.Text = name
                Dim boxes As ClassRemoteControlV2CheckBox() =
                    {arena.ChkNoise, arena.ChkQrn, arena.ChkQrm, arena.ChkQsb, arena.ChkFlutter, arena.ChkLids}
                Dim allOn = Function() boxes.All(Function(c) c.Checked)
                Dim allOff = Function() boxes.All(Function(c) Not c.Checked)

                ' WILD is set while the contest style is selected, then CUSTOM on First QSO, so
                ' each family starts from a different profile.
                arena.CmbStyle.SelectedIndex = contestIdx
                selectBand("WILD")
                arena.CmbStyle.SelectedIndex = firstQsoIdx
                selectBand("CUSTOM")
                ' Visibility is captured while CUSTOM is selected, before CLEAN is chosen.
                Dim allVisible As Boolean = boxes.All(Function(c) IntendedVisible(c))
                selectBand("CLEAN")
                Check("First QSO: all six switches with three levels and WILD offered; the QSO profile, here CLEAN",
                      allVisible AndAlso boxes.All(Function(c) c.ThreeState) AndAlso
                      arena.CmbBand.Items.Contains("WILD") AndAlso allOff() AndAlso isBand("CLEAN"))
                ' Coming back to the contest must bring back WILD with every switch on, which
                ' shows that First QSO's CLEAN did not overwrite it.
                arena.CmbStyle.SelectedIndex = contestIdx
                Check("back from First QSO the contest is still WILD", allOn() AndAlso isBand("WILD"))
                arena.CmbStyle.SelectedIndex = sotaIdx
                Check("SOTA/POTA shares the QSO styles' profile (CLEAN as First QSO left it), three levels",
                      allOff() AndAlso isBand("CLEAN") AndAlso arena.ChkQrn.ThreeState)
                ' WILD is set from SOTA and then looked at from First QSO below, which proves that
                ' the two QSO styles share one profile.
                selectBand("WILD")
                arena.CmbStyle.SelectedIndex = contestIdx
                Check("back from SOTA the contest is still WILD", allOn() AndAlso isBand("WILD"))
                arena.CmbStyle.SelectedIndex = firstQsoIdx
                Check("WILD set in SOTA/POTA is the QSO profile's: First QSO shows it", allOn() AndAlso isBand("WILD"))
                ' The QSO profile is put back to CLEAN for the sections that follow.
                selectBand("CLEAN")
                Check("the QSO styles' profile defaults: every switch off; SOTA/POTA belongs to it",
                      Not ContestArenaBandConditionProfile.CreateQsoDefaults().NoiseEnabled AndAlso
                      Not ContestArenaBandConditionProfile.CreateQsoDefaults().LidsEnabled AndAlso
                      ContestArenaBandConditionProfile.UsesCalmProfile("sota"))
                Check("a QSO style shows ACTIVITY and STATIONS, enabled",
                      IntendedVisible(arena.NudActivity) AndAlso IntendedVisible(arena.NudVoices) AndAlso
                      arena.NudActivity.Enabled AndAlso arena.NudVoices.Enabled)
                Check("new settings: the QSO styles start at ACTIVITY 1 and STATIONS 1",
                      New ContestArenaSettings().QsoActivity = 1 AndAlso New ContestArenaSettings().QsoMaxVoices = 1)

                ' The current counts are saved so they can be restored once the family check is
                ' done.
                Dim oldActivity As Decimal = arena.NudActivity.Value
                Dim oldVoices As Decimal = arena.NudVoices.Value
                arena.NudActivity.Value = 5
                arena.NudVoices.Value = 3
                ' With STATIONS at 3, box audio must be refused.
                Check("BOX AUDIO needs STATIONS 1 (a pile-up needs the PC's mixer)",
                      Not CBool(InvokePrivateResult(arena, "CanUseBoxAudio")))
                arena.CmbStyle.SelectedIndex = contestIdx
                ' The contest counts are shown only in the label; the check is that First QSO
                ' still shows 5 and 3 after the round trip.
                Dim contestCounts = (arena.NudActivity.Value, arena.NudVoices.Value)
                arena.CmbStyle.SelectedIndex = firstQsoIdx
                Check($"each family keeps its own ACTIVITY/STATIONS (contest {contestCounts.Item1}/{contestCounts.Item2})",
                      arena.NudActivity.Value = 5 AndAlso arena.NudVoices.Value = 3)
                arena.NudActivity.Value = oldActivity
                arena.NudVoices.Value = oldVoices

                arena.CmbStyle.SelectedIndex = sotaIdx
                arena.CmbMode.SelectedIndex = 0
                arena.TxtMyCall.Text = "RENREDEX"
                ' A blank MY QTH under SOTA means no MY REF, so the start below must fail and
                ' leave a hint in the transcript.
                arena.TxtMyQth.Text = ""
                Dim started As Boolean = CBool(InvokePrivateResult(arena, "StartQsoSession", "RENREDEX", False))
                Check("an Activator without MY REF is refused with a hint",
                      Not started AndAlso Not GetField(Of ClassContestArenaEngine)(arena, "_engine").IsRunning AndAlso
                      arena.RtbConversation.Text.Contains("MY REF"))

                Dim arenaEngine = GetField(Of ClassContestArenaEngine)(arena, "_engine")
                ' A Competition config is set and the engine made log owner, so LogEditAllowed
                ' sees a Competition session.
                SetField(arenaEngine, "_cfg", New ContestArenaSessionConfig() With {.Mode = ContestArenaMode.Competition})
                SetField(arena, "_logOwner", arenaEngine)
                arena.CmbStyle.SelectedIndex = firstQsoIdx
                Check("a Competition log stays locked while a QSO style is selected",
                      Not CBool(InvokePrivateResult(arena, "LogEditAllowed")))
                ' The config is replaced by a non-Competition one on the First QSO style, so the
                ' later log check runs with a QSO log in place.
                SetField(arenaEngine, "_cfg", New ContestArenaSessionConfig() With {.Style = styles(firstQsoIdx)})
                SetField(arena, "_logOwner", arenaEngine)
                arena.CmbStyle.SelectedIndex = contestIdx
                Check("contest MODE offers Training and Competition only",
                      arena.CmbMode.Items.Cast(Of Object)().Select(Function(o) CStr(o)).SequenceEqual(
                          New String() {"Training", "Competition"}))
                ' Stored mode "single" and a cleared last-style flag make PopulateModeCombo
                ' rebuild the list from stored settings.
                GetField(Of ContestArenaSettings)(arena, "_settings").Mode = "single"
                SetField(arena, "_lastStyleWasQso", Nothing)
                InvokePrivate(arena, "PopulateModeCombo")
                Check("a stored Single Calls mode opens as Training", arena.CmbMode.Text = "Training")
                ' Index 1 is Competition in the two-item contest list.
                arena.CmbMode.SelectedIndex = 1
                Check("a QSO log stays editable with a Competition contest selected",
                      CBool(InvokePrivateResult(arena, "LogEditAllowed")))
                arena.CmbStyle.SelectedIndex = firstQsoIdx
                ' The selection must snap back to the contest index, because First QSO is refused
                ' while Competition is active.
                Check("Competition refuses a style it does not rank", arena.CmbStyle.SelectedIndex = contestIdx)

                arena.CmbMode.SelectedIndex = 0
                arena.CmbStyle.SelectedIndex = styles.FindIndex(Function(st) st.Id = "iota")
                ' Index 4 in the practice list "OFF,3,5,10,15,..." is 15 MIN, the length expected
                ' back after Competition ends.
                arena.CmbDuration.SelectedIndex = 4
                arena.CmbMode.SelectedIndex = 1
                ' Switching to Competition on the unranked "iota" style must move the style to
                ' "dxped" and keep Competition selected.
                Check("Competition on an unranked contest moves to Pile-Up 5NN",
                      styles(arena.CmbStyle.SelectedIndex).Id = "dxped" AndAlso arena.CmbMode.SelectedIndex = 1)
                Check("Competition switches PREFILL off and hides the N1MM+ link",
                      Not arena.ChkPrefill.Checked AndAlso Not arena.ChkPrefill.Enabled AndAlso
                      Not arena.ChkN1MMBridge.Visible)
                Check("Competition shows INPUT with PADDLE and KEYBOARD",
                      IntendedVisible(arena.LblInput) AndAlso IntendedVisible(arena.PnlInput) AndAlso
                      IntendedVisible(arena.BtnInputPaddle) AndAlso IntendedVisible(arena.BtnInputKeyboard))
                ' Replacing the box check with one that returns False makes PADDLE unavailable
                ' without any hardware.
                SetField(arena, "_boxAvailableForPaddle", New Func(Of Boolean)(Function() False))
                ' OnClick is protected, so it is called through reflection to act like a real
                ' click on PADDLE.
                GetType(RadioButton).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(
                    arena.BtnInputPaddle, New Object() {EventArgs.Empty})
                Check("PADDLE without a Box stays on KEYBOARD",
                      arena.BtnInputKeyboard.Checked AndAlso Not arena.BtnInputPaddle.Checked AndAlso
                      Not GetField(Of Boolean)(arena, "_competitionPaddle"))
                Dim durationsText = Function() String.Join(",", arena.CmbDuration.Items.Cast(Of Object)())
                Check("Competition lists only 3, 5 and 10 min", durationsText() = "3 MIN,5 MIN,10 MIN")
                arena.CmbMode.SelectedIndex = 0
                ' Leaving Competition must restore the full list and the 15 MIN chosen before
                ' Competition.
                Check("leaving Competition restores the practice list and length",
                      durationsText() = "OFF,3 MIN,5 MIN,10 MIN,15 MIN,20 MIN,30 MIN" AndAlso
                      arena.CmbDuration.Text = "15 MIN")

                ' The transcript is cleared first, so finding the report text there would mean it
                ' was routed to the wrong box.
                arena.RtbConversation.Clear()
                InvokePrivate(arena, "Engine_SessionSummaryReady",
                              New List(Of String) From {"RUN COMPLETE — CONTEST TEST REPORT"})
                Check("a contest report fills SESSION SUMMARY and stays out of the transcript",
                      arena.RtbSessionSummary.Text.Contains("CONTEST TEST REPORT") AndAlso
                      Not arena.RtbConversation.Text.Contains("CONTEST TEST REPORT"))
                ' The session config is cleared before the grid is rebuilt, so the column headers
                ' depend only on the selected style.
                SetField(arenaEngine, "_cfg", Nothing)
                InvokePrivate(arena, "SetupLogGrid")
                arena.CmbStyle.SelectedIndex = firstQsoIdx
                Check("First QSO has no NAME log column header", arena.DgvLog.Columns("ColName").HeaderText = "—")
                InvokePrivate(arena, "Engine_SessionSummaryReady", New List(Of String) From {"QSO TEST REPORT"})
                Check("a QSO style keeps its report in the transcript (it has no summary view)",
                      arena.RtbConversation.Text.Contains("QSO TEST REPORT"))
                arena.CmbStyle.SelectedIndex = styles.FindIndex(Function(st) st.Id = "standard")
                Check("Standard QSO keeps its NAME log column header", arena.DgvLog.Columns("ColName").HeaderText = "NAME")
            End Using
        Finally
            ' The saved context is restored even when a check throws, so later tests do not run
            ' under a context left by the form.
            SynchronizationContext.SetSynchronizationContext(savedContext)
        End Try
    End Function

End Module
End Namespace
