Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>
    ''' QSO styles per band: a QSO style runs with its own level on any freely placeable band.
    ''' On the band the VFO decides which station is worked: S&amp;P answers the station on the
    ''' user's frequency (bandstation-bound caller), a Run calls it first. Tuning off a staying
    ''' band station ends its QSO as "CQ again", tuning back continues it. The QSO-style band
    ''' owns the table's contest prefill (Activity station counts, no CQ step-aside), and
    ''' MODE/BOX AUDIO step aside when the VFO switch is on.
    ''' </summary>
    Private Async Function TestQsoStylesOnTheBandAsync() As Task
        Dim styles = QsoStyleDefinition.BuiltInStyles()
        Dim standard = styles.Single(Function(s) s.Id = "standard")
        Dim sota = styles.Single(Function(s) s.Id = "sota")
        ' Levels are taken by position, so these lines depend on the order of BuiltInLevels: index
        ' 0, then index 1.
        Dim standardLevel = QsoLevelPreset.BuiltInLevels()(0)
        Dim beginnerLevel = QsoLevelPreset.BuiltInLevels()(1)
        ' This sets the location on the shared singleton, so it also holds for every later use of
        ' the content generator.
        ClassQsoContentGenerator.Instance.SetUserLocation("DL2CC")

        Dim createEngine =
            Function(router As ControlledRouter, style As QsoStyleDefinition, level As QsoLevelPreset,
                     arenaBand As ClassArenaBand, vfo As ClassArenaVfo) As ClassContestArenaEngine
                Dim e = QsoEngine(router, style, QsoTrainerMode.RunMode, level, "DL2CC", "FRANK", "ULM")
                ' The engine is built as a Run engine, and band, VFO and pool are then swapped in
                ' by reflection. Case 1 therefore proves that the VFO, not the configured mode,
                ' decides Run or S&P.
                Dim cfg = GetField(Of ContestArenaSessionConfig)(e, "_cfg")
                cfg.BandEnabled = True
                SetField(e, "_band", arenaBand)
                SetField(e, "_vfo", vfo)
                ' The pool is built last, from the config after BandEnabled has been set to True.
                SetField(e, "_pool", e.CreateSessionPool(cfg))
                Return e
            End Function
        Dim createStation =
            Function(callsign As String, style As QsoStyleDefinition, frequencyHz As Long) As ClassArenaBandStation
                Return New ClassArenaBandStation(Fields(callsign), style.DefaultContext, frequencyHz)
            End Function

        ' 1. S&P on the band: the VFO is on the station's frequency → the bandstation-bound
        ' caller answers. The station's exchange comes at its frequency, and the 73 ends the
        ' QSO on it (logged with the frequency, the station calls CQ again).
        Dim band = New ClassArenaBand(New Random(11))
        Dim stationA = createStation("WD0ENC", standard, 14030000L)
        band.Add(stationA)
        Dim vfoA = New ClassArenaVfo(14025000L)
        ' The CQ is marked at 14.025 MHz while RX listens 5 kHz up, on the station's 14.030 MHz.
        ' That split makes the VFO count as S&P.
        vfoA.MarkCq()
        vfoA.SetRx(14030000L)
        Dim routerA As New FarewellRouter
        Dim engineA = createEngine(routerA, standard, standardLevel, band, vfoA)
        Try
            ' The operator is captured before the QSO. After the 73 the station must carry a
            ' different Op, which shows it started a fresh CQ.
            Dim opA = stationA.Op
            Check("on the band the VFO decides: S&P on a station's frequency",
                  engineA.EffectiveRunMode = False)
            Await engineA.SendFreeTextAsync("DL2CC")
            Dim callerA = GetField(Of ClassContestCallerPool)(engineA, "_pool").ActiveCaller
            Check($"S&P on the band: my call engages the station, its exchange comes at its frequency ({routerA.PartnerMessages.LastOrDefault})",
                  callerA IsNot Nothing AndAlso callerA.Op Is opA AndAlso
                  callerA.FrequencyHz = 14030000L AndAlso callerA.BandStation Is stationA AndAlso
                  stationA.State = ArenaBandStationState.UserQso AndAlso
                  opA.State = QsoOperatorState.SentExchange AndAlso
                  routerA.PartnerMessages.Count = 1)
            Await engineA.SendFreeTextAsync("R R FLOYD TNX UR RST 599 NAME FRANK QTH ULM HW? BK")
            Dim truth As QsoLogEntry = Nothing
            ' The handler is attached only after the exchange, so truth holds only an entry logged
            ' from here on.
            AddHandler engineA.QsoLogged, Sub(entry) truth = entry
            Dim manualFields = Fields("WD0ENC")
            manualFields.RstRcvd = "589" : manualFields.OpName = "FLOYD" : manualFields.Qth = "ALLENTOWN"
            engineA.LogManually(manualFields)
            ' Up to three 73s are sent, stopping as soon as no operator is active. This bounds the
            ' test even if the station needs more than one farewell.
            For i = 1 To 3
                If Not engineA.HasActiveOperator Then Exit For
                Await engineA.SendFreeTextAsync("73 TU")
            Next
            ' All observables are checked right after the last 73, with no delay in between.
            Check($"S&P on the band: the 73 ends the QSO, logged with the station's frequency, the station calls CQ again ({routerA.PartnerMessages.Last})",
                  truth IsNot Nothing AndAlso truth.HasTruth AndAlso truth.CallOk AndAlso
                  engineA.LoggedFrequencyHz(truth) = 14030000L AndAlso
                  Not engineA.HasActiveOperator AndAlso
                  stationA.State = ArenaBandStationState.Idle AndAlso Not (stationA.Op Is opA))
        Finally
            ' EndFixture runs in Finally, so a failed check does not leave the engine running into
            ' the next case.
            EndFixture(engineA)
        End Try

        ' 2. Tuning off a staying band station ends its QSO as "CQ again": the engine leaves
        ' it behind and the CQ belongs to the new frequency; tuning back onto the call lets
        ' the same QSO continue.
        Dim band2 = New ClassArenaBand(New Random(12))
        Dim stationB = createStation("G3KNU", standard, 14030000L)
        band2.Add(stationB)
        Dim vfoB = New ClassArenaVfo(14025000L)
        vfoB.MarkCq()
        vfoB.SetRx(14030000L)
        ' AnswerProbability 0.0 guarantees that the CQ after tuning away gets no answer. Only then
        ' does "NO ANSWER — CALL AGN" appear.
        Dim silentLevel As New QsoLevelPreset With {
            .Id = "beginner", .DisplayName = "silent", .AnswerProbability = 0.0, .CopyProbability = 1.0,
            .Patience = 5, .FuzzyLeniency = 1, .AlwaysGive599 = True, .PoliteHalfDuplex = True}
        Dim routerB As New FarewellRouter
        Dim engineB = createEngine(routerB, standard, silentLevel, band2, vfoB)
        Try
            Dim answered As New List(Of String)
            AddHandler engineB.ConversationAppend, Sub(kind, text) answered.Add(text)
            Await engineB.SendFreeTextAsync("DL2CC")
            Dim opB = stationB.Op
            ' RX moves 3 kHz off while the QSO is still open. TX stays where MarkCq put it.
            vfoB.SetRx(14033000L)                ' off the call — even mid-QSO
            Await engineB.SendFreeTextAsync("CQ CQ DE DL2CC DL2CC K")
            Check($"tuned away: the station is left behind, the CQ is the new frequency's ({String.Join(" | ", answered)})",
                  answered.Any(Function(n) n = "G3KNU CANNOT HEAR YOU — YOU TUNED AWAY FROM ITS FREQUENCY") AndAlso
                  answered.Contains("NO ANSWER — CALL AGN") AndAlso
                  Not engineB.HasActiveOperator AndAlso
                  GetField(Of ClassContestCallerPool)(engineB, "_pool").LeftBehind?.Op Is opB AndAlso
                  stationB.State = ArenaBandStationState.UserQso AndAlso
                  engineB.EffectiveRunMode)
            ' Returning exactly to 14.030 MHz lets the left-behind caller be picked up again by
            ' its call.
            vfoB.SetRx(14030000L)                ' back on the call
            Await engineB.SendFreeTextAsync("G3KNU")
            Check("tuned back: the QSO goes on with the same station",
                  QsoPartner(engineB) Is opB AndAlso
                  GetField(Of ClassContestCallerPool)(engineB, "_pool").LeftBehind Is Nothing AndAlso
                  Not engineB.EffectiveRunMode)
        Finally
            EndFixture(engineB)
        End Try

        ' 3. Run on a clear spot with always-answer: after the CQ a station answers around
        ' the TX frequency.
        Dim beginnerLevel2 As New QsoLevelPreset With {
            .Id = "always", .DisplayName = "always", .AnswerProbability = 1.0, .CopyProbability = 1.0,
            .Patience = 5, .FuzzyLeniency = 1, .AlwaysGive599 = True, .PoliteHalfDuplex = True}
        ' No station is added to this band, so any caller can only come from the CQ.
        ' AnswerProbability 1.0 guarantees one, within ±300 Hz of TX.
        Dim vfoD = New ClassArenaVfo(14040000L)
        vfoD.MarkCq()
        Dim routerD As New FarewellRouter
        Dim engineD = createEngine(routerD, standard, beginnerLevel2, New ClassArenaBand(New Random(13)), vfoD)
        Try
            Await engineD.SendFreeTextAsync("CQ CQ DE DL2CC DL2CC K")
            Dim callerD = GetField(Of ClassContestCallerPool)(engineD, "_pool").ActiveCaller
            Check($"Run on a clear spot: a station answers around the TX frequency ({callerD?.FrequencyHz})",
                  callerD IsNot Nothing AndAlso Math.Abs(callerD.FrequencyHz - vfoD.TxHz) <= 300L AndAlso
                  callerD.Op.State = QsoOperatorState.SentCall AndAlso
                  engineD.EffectiveRunMode AndAlso
                  routerD.PartnerMessages.Count = 1)
        Finally
            EndFixture(engineD)
        End Try

        ' 4. SOTA on the band: the station is a reference activator — its spot comment on
        ' the band is the reference, the engine's own band station takes the persona's
        ' reference as spot comment and stays, and the activator answers short without
        ' keying the reference.
        Dim bandF = New ClassArenaBand(New Random(14))
        Dim stationF = createStation("OE5ABC", sota, 14021000L)
        stationF.Persona.Reference = "OE/OO-123"
        ' The spot comment is set by hand to the reference. The snapshot taken by Update on the
        ' next lines is what the check reads.
        stationF.SpotComment = stationF.Persona.Reference
        bandF.Add(stationF)
        Dim spots As New ClassArenaDxSpots
        spots.Update(bandF, DateTime.UtcNow)
        Dim vfoF = New ClassArenaVfo(14025000L)
        vfoF.MarkCq()
        vfoF.SetRx(14021000L)
        Dim routerF As New FarewellRouter
        Dim engineF = createEngine(routerF, sota, standardLevel, bandF, vfoF)
        Try
            ' This is the engine's own band station, built from its config. In SOTA it must copy
            ' the persona's reference and never leave after its CQs.
            Dim bandStationF = CType(InvokePrivateResult(engineF, "CreateBandStation",
                                                         GetField(Of ContestArenaSessionConfig)(engineF, "_cfg")),
                                     ClassArenaBandStation)
            Await engineF.SendFreeTextAsync("DL2CC")
            Check($"SOTA on the band: the spot shows the reference, the activator answers short and keys it without the hyphen if at all ({routerF.PartnerMessages.LastOrDefault})",
                  spots.Spots.Length = 1 AndAlso spots.Spots(0).Callsign = "OE5ABC" AndAlso
                  spots.Spots(0).Comment = "OE/OO-123" AndAlso
                  bandStationF.SpotComment.Length > 0 AndAlso bandStationF.SpotComment = bandStationF.Persona.Reference AndAlso
                  bandStationF.LeaveAfterCqs = 0 AndAlso
                  routerF.PartnerMessages.Count = 1 AndAlso
                  routerF.PartnerMessages(0).StartsWith("DL2CC") AndAlso
                  Not routerF.PartnerMessages(0).Contains("OE/OO-123"))
        Finally
            EndFixture(engineF)
        End Try

        ' 5. The band carries the contest table: the QSO-style band owns the table's Activity
        ' → station count (48 at Activity 3, no station leaving after its CQs), and its
        ' own Standard band station carries no spot comment. The unheard share depends on
        ' the level.
        Dim engineG = createEngine(New ControlledRouter, standard, standardLevel,
                                   New ClassArenaBand(New Random(15)), New ClassArenaVfo(14025000L))
        Try
            Dim cfgG = GetField(Of ContestArenaSessionConfig)(engineG, "_cfg")
            ' Activity 3 must map to 48 stations, both through StationCountFor and as a literal. A
            ' change to either side of the table shows up here.
            cfgG.Activity = 3
            InvokePrivate(engineG, "PopulateBand", cfgG)
            Dim bandG = GetField(Of ClassArenaBand)(engineG, "_band").Stations
            Check($"a QSO style's band carries the contest table: 48 stations at Activity 3 ({bandG.Count}), none leaving after its CQs",
                  bandG.Count = ClassArenaBand.StationCountFor(3) AndAlso bandG.Count = 48 AndAlso
                  bandG.All(Function(b) b.LeaveAfterCqs = 0))
            Dim bandStationG = CType(InvokePrivateResult(engineG, "CreateBandStation",
                                                         GetField(Of ContestArenaSessionConfig)(engineG, "_cfg")),
                                     ClassArenaBandStation)
            ' Built-in level 0 must give exactly 0.0 and level 1 exactly 0.15. The comparison is
            ' exact Double equality.
            Check("a Standard band station carries no spot comment; Beginner hears every call, Realistic misses 15 %",
                  bandStationG.SpotComment = "" AndAlso
                  engineG.QsoBandUnheardShare() = 0.0 AndAlso
                  QsoEngine(New ControlledRouter, standard, QsoTrainerMode.RunMode, beginnerLevel, "DL2CC", "", "").QsoBandUnheardShare() = 0.15)
        Finally
            EndFixture(engineG)
        End Try

        ' 6. FormContestArena: a QSO style offers the VFO switch; with it on, MODE and BOX
        ' AUDIO step aside on the band and the keys start in Run. The form is not shown:
        ' only the style combo gets its handle and the combos are filled directly.
        Dim savedSync = System.Threading.SynchronizationContext.Current
        Try
            Using form As New FormContestArena
                ' Reading Handle creates the native handle of the style combo only. The form
                ' itself is never shown.
                Dim styleHandle = form.CmbStyle.Handle
                InvokePrivate(form, "PopulateCombos")
                Dim formStyles = GetField(Of List(Of QsoStyleDefinition))(form, "_styles")
                form.CmbStyle.SelectedIndex = formStyles.FindIndex(Function(st) st.Id = "standard")
                form.ChkWaterfall.Checked = False
                ' The switch state is saved here and put back before the check, so the form is
                ' left as it was found.
                Dim savedVfo = form.ChkVfo.Checked
                ' Switching off first gives the baseline in which MODE must be visible. The later
                ' reading with the switch on is compared against it.
                form.ChkVfo.Checked = False                                   ' VFO switch off
                Dim modeVisibleWithoutVfo = IntendedVisible(form.CmbMode)
                form.ChkVfo.Checked = True
                Dim standardCanChoose = CBool(InvokePrivateResult(form, "StyleAllowsBand"))
                Dim modeVisibleWithVfo = IntendedVisible(form.CmbMode)
                Dim boxAudioUsable = CBool(InvokePrivateResult(form, "CanUseBoxAudio"))
                Dim runOperation = CBool(InvokePrivateResult(form, "IsRunOperation"))
                form.ChkVfo.Checked = savedVfo
                Check("a QSO style offers the VFO switch; with it on MODE and BOX AUDIO step aside and the keys start in Run",
                      standardCanChoose AndAlso modeVisibleWithoutVfo AndAlso Not modeVisibleWithVfo AndAlso
                      Not boxAudioUsable AndAlso runOperation)
            End Using
        Finally
            ' Creating WinForms controls installs a WindowsFormsSynchronizationContext on this
            ' thread. Restoring the saved context keeps later awaits in the test run from posting
            ' to a message loop that nobody pumps.
            System.Threading.SynchronizationContext.SetSynchronizationContext(savedSync)
        End Try
    End Function

End Module
End Namespace
