Imports System.Threading

Namespace CW1
Partial Module TestDxArenaRegression

    Private Async Function TestQsoBandTrafficAsync() As Task
        '--- A band station works a caller on its own frequency. The two stations
        '    of an on-band QSO address each other; a DL/OE pair uses the German
        '    habit words while the station's own English persona stays untouched.
        '    A ragchew style adds a round of station details on both sides. The
        '    user's call on top of the station's pile wins it and the QSO runs
        '    with the user.
        Dim ContentGenerator = ClassQsoContentGenerator.Instance
        ' The user location is a US call, so German keying in the band QSO can only come from the
        ' DL/OE pair itself.
        ContentGenerator.SetUserLocation("W1AW")

        '--- a band station ----------------------------------------------------
        Dim uxStyles As List(Of QsoStyleDefinition) = QsoStyleDefinition.BuiltInStyles()
        Dim uxStandard As QsoStyleDefinition = uxStyles.Single(Function(x As QsoStyleDefinition) x.Id = "standard")
        Dim uxRagchew As QsoStyleDefinition = uxStyles.Single(Function(x As QsoStyleDefinition) x.Id = "ragchew")
        Dim uxOvers As New List(Of (FromCall2 As String, ToCall2 As String))()
        Dim uxPile As New List(Of String)
        ' Both callbacks append under this one lock, so uxPile and uxOvers are never added to at
        ' the same time.
        Dim SyncRoot As Object = New Object()
        Dim uxCtx As New Func(Of QsoStyleDefinition, ArenaBandContext)(
            Function(x As QsoStyleDefinition)
                Return New ArenaBandContext() With {
                    .ToneTargetHz = 1500, .BandMinHz = 300, .BandMaxHz = 3000, .WorkingRxHz = 1750, .SlotMode = SessionSlotMode.Tx,
                    .SlotTimingMs = x.SlotMs, .SlideRounds = 2, .MaxStations = 30, .WrongCallRate = 0,
                    .PostLog = Sub(o As String)
                                   SyncLock SyncRoot
                                       uxPile.Add(o)
                                   End SyncLock
                               End Sub,
                    .PostOver = Sub(o As String, r As String)
                                    SyncLock SyncRoot
                                        uxOvers.Add((o, r))
                                    End SyncLock
                                End Sub}
            End Function)
        Dim uxStationOf As New Func(Of QsoStyleDefinition, ClassArenaBandStation)(
            Function(x As QsoStyleDefinition) New ClassArenaBandStation(Persona("DL1ABC"), x, ContentGenerator))
        Dim uxCaller As New Func(Of ArenaBandGhost)(
            Function()
                Dim uxPersona As QsoPersona = Persona("OE3XYZ")
                uxPersona.DxccPrefix = "OE"
                uxPersona.OpName = "HANS"
                uxPersona.Qth = "WIEN"
                uxPersona.Verbosity = 2
                Return New ArenaBandGhost() With {.Persona = uxPersona, .Amplitude = 0.5, .OffsetHz = 20}
            End Function)

        '--- the station works the caller and stays on the frequency -----------
        Dim uxBand As ClassArenaBandStation = uxStationOf.Invoke(uxStandard)
        ' PileAsync is private and is called by reflection; its arguments are the context, the
        ' callers, False and a token, and its result is awaited as a Task.
        Await CType(InvokePrivateResult(uxBand, "PileAsync", New Object() {uxCtx.Invoke(uxStandard), New List(Of ArenaBandGhost) From {uxCaller.Invoke()}, False, CancellationToken.None}), Task)

        '--- the on-band QSO runs between the two stations ---------------------
        Dim uxFromDl As List(Of (FromCall2 As String, ToCall2 As String)) = uxOvers.Where(Function(o As (FromCall2 As String, ToCall2 As String)) o.FromCall2 = "DL1ABC").ToList()
        Dim uxFromOe As List(Of (FromCall2 As String, ToCall2 As String)) = uxOvers.Where(Function(o As (FromCall2 As String, ToCall2 As String)) o.FromCall2 = "OE3XYZ").ToList()
        ' Passes only if the caller's first over carries its own call, the station's answer is
        ' addressed to OE3XYZ, and the station ends in GhostQso with _tuJustSent set.
        Check($"QSO band: a CQ's caller is worked with the conversation on the frequency ({String.Join(" | ", uxOvers.Select(Function(o As (FromCall2 As String, ToCall2 As String)) $"{o.FromCall2}: {o.ToCall2}"))})",
            uxOvers.Count >= 4 AndAlso uxOvers(0).FromCall2 = "OE3XYZ" AndAlso uxOvers(0).ToCall2.Contains("OE3XYZ") AndAlso uxOvers(1).FromCall2 = "DL1ABC" AndAlso uxOvers(1).ToCall2.Contains("OE3XYZ") AndAlso uxFromOe.Count >= 2 AndAlso uxFromDl.Count >= 1 AndAlso uxBand.State = ArenaBandStationState.GhostQso AndAlso GetField(Of Boolean)(uxBand, "_tuJustSent"))

        '--- the pair shows on the heard list as a German QSO --------------------
        Check($"QSO band: a DL/OE pair keys German whatever the user's call; the station's own persona stays English ({uxPile.LastOrDefault()})",
            uxPile.Any(Function(l As String) l = "BAND QSO DL1ABC ↔ OE3XYZ (DE) @ 14.030.00") AndAlso Not uxBand.Persona.SpeaksGerman AndAlso uxBand.Persona.ThanksWord = "TNX")

        '--- the German copy carries the German words; without the German flag
        '    the station's own persona is returned unchanged
        Dim uxPartner As QsoPersona = ContentGenerator.PersonaSpeaking(uxBand.Persona, True)
        ' With True, PersonaSpeaking must return a new object with the same callsign; with False,
        ' the very same instance. ThanksWord may be any one of the four German forms.
        Check("QSO band: the German copy has the German habit words; a persona already speaking the language is itself",
            (Not uxPartner Is uxBand.Persona) AndAlso uxPartner.SpeaksGerman AndAlso uxPartner.Callsign = "DL1ABC" AndAlso {"VLN DK", "DK", "DKS", "VY DK"}.Contains(uxPartner.ThanksWord) AndAlso uxPartner.ForWord = "FR" AndAlso ContentGenerator.PersonaSpeaking(uxBand.Persona, False) Is uxBand.Persona)

        '--- the ragchew style adds a round of station details on both sides ----
        uxOvers.Clear()
        ' A fresh station and context are built for the ragchew style, so these overs come from
        ' this run alone.
        Await CType(InvokePrivateResult(uxStationOf.Invoke(uxRagchew), "PileAsync", New Object() {uxCtx.Invoke(uxRagchew), New List(Of ArenaBandGhost) From {uxCaller.Invoke()}, False, CancellationToken.None}), Task)
        ' Ragchew needs three overs from each side, against two and one in the standard run.
        Check($"QSO band: a Ragchew QSO adds a round of station details ({uxOvers.Count} overs)",
            uxOvers.Where(Function(o As (FromCall2 As String, ToCall2 As String)) o.FromCall2 = "DL1ABC").Count() >= 3 AndAlso uxOvers.Where(Function(o As (FromCall2 As String, ToCall2 As String)) o.FromCall2 = "OE3XYZ").Count() >= 3)

        '--- the user's call on top of the station's pile ----------------------
        Dim uxLevel As QsoLevelPreset = QsoLevelPreset.BuiltInLevels()(0)
        ' A fixed seed makes the band's random choices repeat from run to run.
        Dim uxBandS As New ClassArenaBand(New Random(22), Nothing)
        Dim uxStationS As ClassArenaBandStation = uxStationOf.Invoke(uxStandard)
        uxStationS.Amplitude = 0.5
        uxBandS.Add(uxStationS)
        Dim uxVfoS As New ClassArenaVfo(14025000L, Nothing)
        uxVfoS.MarkCq()
        ' RX is set to 14030000 Hz, the frequency the heard-list line above shows as 14.030.00.
        uxVfoS.SetRx(14030000L)
        Dim uxRouterS As New FarewellRouter()
        Dim uxEngineS As ClassContestArenaEngine = QsoEngine(uxRouterS, uxStandard, QsoTrainerMode.RunMode, uxLevel, "DL2CC", "FRANK", "ULM")
        Dim uxCfgS As ContestArenaSessionConfig = GetField(Of ContestArenaSessionConfig)(uxEngineS, "_cfg")
        uxCfgS.BandEnabled = True
        SetField(uxEngineS, "_band", uxBandS)
        SetField(uxEngineS, "_vfo", uxVfoS)
        ' The pool is built only after BandEnabled is set, so it comes from a config with the band
        ' on.
        SetField(uxEngineS, "_pool", uxEngineS.CreateSessionPool(uxCfgS))
        Try
            '--- a weak caller calls the station --------------------------------
            Dim uxGhostS As ArenaBandGhost = uxCaller.Invoke()
            ' 0.05 is well below the 0.5 that uxCaller normally gives, which makes this caller the
            ' weak one in the pile.
            uxGhostS.Amplitude = 0.05
            ' Not awaited here, so the pile is still open while the user sends a call into it; it
            ' is awaited only after that send.
            Dim uxPileTaskS As Task = CType(InvokePrivateResult(uxStationS, "PileAsync", New Object() {uxCtx.Invoke(uxStandard), New List(Of ArenaBandGhost) From {uxGhostS}, False, CancellationToken.None}), Task)
            Check("QSO band: the station's pile is open while its caller calls", uxStationS.PileOpen)

            '--- the user calls into the open pile and wins it --------------------
            Await uxEngineS.SendFreeTextAsync("DL2CC")
            Await uxPileTaskS
            Dim uxGiveS As ClassContestCaller = GetField(Of ClassContestCallerPool)(uxEngineS, "_pool").ActiveCaller
            Check($"QSO band: my call on top of the pile wins it and the QSO runs with me ({uxRouterS.PartnerMessages.LastOrDefault()})",
                  (uxGiveS IsNot Nothing) AndAlso (uxGiveS.BandStation Is uxStationS) AndAlso (uxStationS.State = ArenaBandStationState.UserQso) AndAlso (uxStationS.LastPileWinner = "YOU") AndAlso (uxRouterS.PartnerMessages.Count >= 1))
        Finally
            ' Runs in Finally, so the engine is torn down even when a check or an await throws.
            EndFixture(uxEngineS)
        End Try
    End Function

End Module
End Namespace
