' Regression checks for the contest arena: band-level switches that must reach a running caller
' pool, and the DARC contests where German stations send a DOK and everyone else a serial. Each
' test builds its own engines and configs with the module's shared helpers. It seeds an engine
' with SeedEngine, overwrites or reads private fields by name with SetField and GetField, asserts
' with Check, and calls EndFixture once that engine's checks are done. Random behaviour is judged
' by shares over thousands of draws against tolerance windows, not by exact counts.
Imports System.Threading

Namespace CW1
Partial Module TestDxArenaRegression

    Private Sub TestBandLevels()
        ' Band levels: the switches and their HEAVY bumps reach the live caller
        ' pile without a restart; NOISE HEAVY makes the pile weaker.
        Dim competition = New ContestArenaSessionConfig() With {.Mode = ContestArenaMode.Competition,
            .QrnHeavy = True, .LidsHeavy = True}
        ' The initializer sets both HEAVY flags on purpose, so this check proves the preset clears
        ' them as well as switching every effect on; the expected BandLevelsText is compared
        ' character for character, double spaces included.
        competition.ApplyCompetitionPreset()
        Check("Competition is REAL: every effect on, none HEAVY",
              Not competition.QrnHeavy AndAlso Not competition.LidsHeavy AndAlso
              competition.QrmEnabled AndAlso competition.LidsEnabled AndAlso
              competition.BandLevelsText() = "NOISE ON  QRN ON  QRM ON  QSB ON  FLUTTER ON  LIDS ON")
        ' Single throws if no built-in, or more than one, has this Id, so a duplicate or renamed
        ' contest definition fails here rather than at a Check.
        Dim eucw = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww")
        Dim cqww = QsoStyleDefinition.FromContest(eucw)
        Dim leveled = New ClassContestArenaEngine(New ControlledRouter())
        SeedEngine(leveled, New ContestArenaSessionConfig() With {.Style = cqww, .Contest = eucw,
            .MyCall = "DL2CC", .Mode = ContestArenaMode.PileUp, .QsbEnabled = True})
        Dim pile = New ContestPoolConfig()
        pile.Contest = eucw
        pile.StyleId = cqww.Id
        pile.UserCall = "DL2CC"
        pile.MaxVoices = 2
        ' The token is created already in the cancelled state, and the callbacks below are no-ops
        ' except the persona factory, so the pool object serves only as a holder for its config.
        Dim [stop] = New CancellationToken(True)
        Dim pool = New ClassContestCallerPool(pile, Nothing, [stop],
            Function() Persona("DL8LAS"), Sub(x) Return, Sub(x, y) Return, Sub(x, y) Return, Sub() Return, Sub() Return)
        ' The engine's private _pool is swapped for this pool, so the Set* calls below act on it.
        ' The checks then read the _cfg instance captured on the next line, so they pass only if
        ' the engine changes that same ContestPoolConfig in place rather than giving the pool a
        ' new one.
        SetField(leveled, "_pool", pool)
        Dim live = GetField(Of ContestPoolConfig)(pool, "_cfg")
        ' The calls here take (enabled, heavy). The QRM check below expects QrmHeavy alone to turn
        ' on, even though the seeded config has QsbEnabled set.
        leveled.SetQrm(True, True)
        Check("QRM HEAVY reaches the pile live, alone",
              live.QrmHeavy AndAlso Not live.QsbHeavy AndAlso Not live.LidsHeavy)
        leveled.SetNoiseFloor(True, True)
        Check("NOISE HEAVY makes the pile weaker", live.WeakPile)
        ' Heavy is requested with the effect switched off; the check requires LidsHeavy to stay
        ' false, so HEAVY is gated by the enable flag.
        leveled.SetLids(False, True)
        Check("a HEAVY flag on a switched-off effect does nothing", Not live.LidsHeavy)
        ' Dropping back from HEAVY to plain ON must clear QrmHeavy while leaving QrmEnabled set.
        leveled.SetQrm(True, False)
        Check("QRM back to ON reaches the pile live", Not live.QrmHeavy AndAlso live.QrmEnabled)
        ' The engine is released before the statistical part, which calls only the shared
        ' generator and needs no engine.
        EndFixture(leveled)
        ' ...and the pile really is weaker: count the draws of a fixed -26 dB
        ' station that fall below the weak threshold.
        Dim weakDiggers = Function(weakPile As Boolean) As Double
                              Dim weak = 0
                              For i = 1 To 20000
                                  ' The threshold 10 ^ -1.1 is about 0.0794 in linear amplitude.
                                  ' Each draw for the fixed -26 station either falls below it or
                                  ' not, so the lambda returns a fraction between 0 and 1.
                                  If ClassQsoContentGenerator.RollSignalStrengthArena(-26, weakPile) < 10 ^ -1.1 Then
                                      weak += 1
                                  End If
                              Next
                              Return weak / 20000.0
                          End Function
        Dim normalWeak = weakDiggers(False)
        Dim heavyWeak = weakDiggers(True)
        ' With 20000 draws the sampling spread of a share near 20 % is about 0.3 percentage
        ' points. The windows of 16 to 24 % for the normal pile and 31 to 39 % for NOISE HEAVY
        ' therefore catch a shifted distribution without flaking.
        Check($"NOISE HEAVY pile has more weak diggers ({normalWeak:P0} -> {heavyWeak:P0})",
              normalWeak > 0.16 AndAlso normalWeak < 0.24 AndAlso
              heavyWeak > 0.31 AndAlso heavyWeak < 0.39)
        ' Combined audio bed: even HEAVY QRN + QRM must stay finite and bounded
        Dim renderStats = ClassContestBandAudio.RenderNoiseStatsForTest(20.0, True, True, True)
        ' The check takes element 2 as needing to be exactly zero, element 0 at most 1.0 and
        ' element 3 below 0.01. Reordering the array RenderNoiseStatsForTest returns would break
        ' these indexes.
        Check("HEAVY QRN/QRM noise bed stays finite and bounded",
              renderStats(2) = 0 AndAlso renderStats(0) <= 1.0 AndAlso renderStats(3) < 0.01)
    End Sub

    ' ############## TestWag ##############
    Private Sub TestWag()
        ' IsEuropeanCall below also resolves calls through ClassCtyDat, so a failure here explains
        ' later failures in the caller-mix checks.
        Check("WAG test precondition: cty.dat is loaded", ClassCtyDat.Instance.Resolve("DL2CC").Resolved)
        ' parsing the wag_*.txt roster: calls + DOKs, #comments, skip rule
        Dim doc = New System.Text.StringBuilder("!!Order!!,Call,Exch1" & vbCrLf & "# DOK database file for DARC contests" & vbCrLf)
        For i = 1 To 1000
            ' Builds 1000 rows DL1AA through DL1000AA, each with a DOK of P followed by i Mod 100
            ' padded to two digits, for example i = 105 gives P05.
            doc.Append($"DL{i}AA,P{i Mod 100:00},").Append(vbCrLf)
        Next
        ' Of these three rows only DA0APOLLO is kept, because NM and an empty DOK are skipped, so
        ' the expected count is 1000 + 1 = 1001.
        doc.Append("DA0APOLLO,APOLLO,").Append(vbCrLf) _
            .Append("DL9XX,NM,").Append(vbCrLf) _
            .Append("DL8XX,,").Append(vbCrLf)
        Dim list = ClassDarcDokService.Parse(doc.ToString())
        Check("WAG list parses calls and DOKs, skipping NM and empty",
              list.IsValid AndAlso list.Stations.Count = 1001 AndAlso
              list.Stations.Any(Function(x) x.Callsign = "DA0APOLLO" AndAlso x.Dok = "APOLLO"))
        ' A list with one valid station must be rejected, so Parse enforces some minimum size on
        ' top of the format.
        Check("WAG list rejects a short list", Not ClassDarcDokService.Parse("!!Order!!,Call,Exch1" & vbCrLf & "DL2CC,P05,").IsValid)
        ' the bundled seed is the 2024-001 file under a date-free name
        Dim bundledText = IO.File.ReadAllText(ClassDarcDokService.BundledPath)
        Dim bundle = ClassDarcDokService.Parse(bundledText)
        Check("bundled WAG seed is the 2024-001 DOK file",
              bundle.IsValid AndAlso bundle.Stations.Count > 4000 AndAlso
              ClassN1mmCallHistoryFile.SourceSlug(bundledText) = "wag_2024-001-txt" AndAlso
              bundle.Stations.Any(Function(x) x.Callsign = "DA0C" AndAlso x.Dok = "F69"))
        ' district output: the first letter of a DOK; none for NM / no DOK
        Check("WAG districts: first letter of the DOK, none for NM",
              ClassDarcDokService.District("P05") = "P" AndAlso
              ClassDarcDokService.District("100FK") = "F" AndAlso
              ClassDarcDokService.District("APOLLO") = "A" AndAlso
              ClassDarcDokService.District("NM") = "")
        ' German stations are told apart by their call
        Check("German stations by call",
              ClassDarcDokService.IsGermanCall("DL2CC") AndAlso
              ClassDarcDokService.IsGermanCall("DA0HQ") AndAlso
              Not ClassDarcDokService.IsGermanCall("OE1ABC") AndAlso
              Not ClassDarcDokService.IsGermanCall("K1ZZ"))
        Check("WAG points: non-German 3 per QSO; German 1 DL / 3 EU / 5 DX",
              ClassDarcDokService.WagQsoPoints("G4ABC", "DL2CC") = 3 AndAlso   'non-German counts 3
              ClassDarcDokService.WagQsoPoints("K1ZZ", "DL2CC") = 3 AndAlso
              ClassDarcDokService.WagQsoPoints("DL2CC", "DK0HQ") = 1 AndAlso   'German / DL: 1
              ClassDarcDokService.WagQsoPoints("DL2CC", "G4ABC") = 3 AndAlso   'German / Europe: 3
              ClassDarcDokService.WagQsoPoints("DL2CC", "K1ZZ") = 5)           'German / DX: 5
        ' the spec: German caller sends its DOK, exchange verifies by DOK
        Dim wag = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "wag")
        ' CutNumberStyle 1 and SendsEnnRst False fix the exact exchange strings expected below, so
        ' changing either changes the text these checks require.
        Dim germanCaller = New QsoPersona() With {.Callsign = "DA0C", .Dok = "F69",
            .SerialGiven = 42, .CutNumberStyle = 1, .SendsEnnRst = False}
        Dim digger = New QsoPersona() With {.Callsign = "G4ABC", .SerialGiven = 42,
            .CutNumberStyle = 1, .SendsEnnRst = False}
        Check("WAG German caller sends its DOK, others a serial",
              ClassQsoContentGenerator.ContestExchangeText(germanCaller, wag, True) = "5NN F69" AndAlso
              ClassQsoContentGenerator.ContestExchangeText(digger, wag, True) = "5NN T42")
        ' The truth is the plain serial "42", not the cut-number form sent on air, so grading
        ' compares against digits.
        Check("WAG truth is the DOK or the serial",
              wag.ExpectedField1(germanCaller) = "F69" AndAlso wag.ExpectedField1(digger) = "42")
        ' "f69" matching "F69" shows the DOK is compared case-insensitively; "F96" failing shows
        ' character order still counts.
        Check("WAG DOK grades as letters",
              ClassContestDefinition.FieldMatches("f69", "F69", wag.Field1Numeric) AndAlso
              Not ClassContestDefinition.FieldMatches("F96", "F69", wag.Field1Numeric))
        ' the {MYDOKNR} macro: the DOK for a German station, the serial for a digger
        Dim germanUser = New QsoMacroContext() With {.ExchangeTemplate = wag.SentExchangeTemplate,
            .SentRst = "599", .SerialNumber = 7, .MyDok = "P05"}
        ' Without MyDok the same template falls back to the serial, and 599 and 7 come out in cut
        ' form as "5NN TT7".
        Dim serialUser = New QsoMacroContext() With {.ExchangeTemplate = wag.SentExchangeTemplate,
            .SentRst = "599", .SerialNumber = 7}
        Check("WAG {MYDOKNR}: DOK for a German station, serial for everyone else",
              ClassCwMessageMacros.ExpandMacros("{EXCH}", germanUser).Text = "5NN P05" AndAlso
              ClassCwMessageMacros.ExpandMacros("{EXCH}", serialUser).Text = "5NN TT7")
        ' the session config: the user's exchange word
        Check("WAG German user's DOK (or NM) counts as the delivered exchange",
              (New ContestArenaSessionConfig() With {.Contest = wag, .MyCall = "DL2CC", .MyDok = "NM"}).UserExchangeWord = "NM" AndAlso
              (New ContestArenaSessionConfig() With {.Contest = wag, .MyCall = "G4ABC", .MyDok = "P05"}).UserExchangeWord = "")
        Dim worked = Function(callText As String, exch As String) As QsoLogEntry
                         ' Every truth flag is set, so each entry counts as fully correct; the
                         ' exchange is stored in OpName and TrueName, which the scorer reads as
                         ' the DOK or serial.
                         Return New QsoLogEntry() With {.Callsign = callText, .TrueCall = callText,
                             .OpName = exch, .TrueName = exch, .TimeUtc = DateTime.UtcNow, .HasTruth = True,
                             .CallOk = True, .RstOk = True, .NameOk = True, .QthOk = True}
                     End Function
        ' a non-German user points every QSO 3 - and counts each distinct district
        Dim nonGermanScorer = New ClassContestScorer(wag, Nothing) With {.MyCall = "G4ABC"}
        ' Four QSOs at 3 points give 12. P05 and P13 share district P and F69 adds F, while NM
        ' adds none, so there are 2 multipliers and the score is 12 x 2 = 24.
        For Each qso In {("DL1AA", "P05"), ("DL2AA", "P13"), ("DL3AA", "F69"), ("DL4AA", "NM")}
            nonGermanScorer.AddQso(worked(qso.Item1, qso.Item2))
        Next
        Check("WAG non-German user: 3 points x German districts",
              nonGermanScorer.WagPoints = 12 AndAlso nonGermanScorer.Multipliers = 2 AndAlso nonGermanScorer.Score = 24)
        ' ...a German user 1/3/5 and its DXCC entities
        Dim germanScorer = New ClassContestScorer(wag, Nothing) With {.MyCall = "DL2CC"}
        ' The points are 1 (DK0HQ) + 3 (G4ABC) + 5 (K1ZZ) + 1 (DL4AA) = 10. DK0HQ and DL4AA share
        ' one entity, so the entities are Germany, England and the USA, 3 in all, giving 10 x 3 =
        ' 30.
        For Each qso In {("DK0HQ", "P05"), ("G4ABC", "7"), ("K1ZZ", "12"), ("DL4AA", "NM")}
            germanScorer.AddQso(worked(qso.Item1, qso.Item2))
        Next
        Check("WAG German user: 1/3/5 points x DXCC entities",
              germanScorer.WagPoints = 10 AndAlso germanScorer.Multipliers = 3 AndAlso germanScorer.Score = 30)
        ' caller mix: a German user hears about 30 % German stations, a
        ' non-German one only German stations
        For Each germanUse In {False, True}
            Dim arena = New ClassContestArenaEngine(New ControlledRouter())
            SeedEngine(arena, New ContestArenaSessionConfig() With {.Contest = wag,
                .MyCall = If(germanUse, "DL2CC", "G4ABC"), .Wpm = 28, .ToneHz = 600})
            ' The private _dokUserIsGerman flag is overwritten after seeding, so it decides the
            ' caller mix whatever SeedEngine derived from MyCall.
            SetField(arena, "_dokUserIsGerman", germanUse)
            Dim personas = Enumerable.Range(0, 1000).Select(Function(index) arena.NextPersona()).ToList()
            Check($"WAG {If(germanUse, "German", "non-German")} user: German callers send a DOK or NM",
                  personas.Where(Function(x) x.Dok.Length > 0).All(Function(x) ClassDarcDokService.IsGermanCall(x.Callsign)) AndAlso
                  personas.Where(Function(x) x.Dok.Length = 0).All(Function(x) Not ClassDarcDokService.IsGermanCall(x.Callsign)))
            ' VB's / operator returns a Double here, so no cast is needed; over 1000 draws the 23
            ' to 37 % window allows for sampling spread around 30 %.
            Dim germanShare = personas.Where(Function(x) x.Dok.Length > 0).Count() / personas.Count
            If germanUse Then
                Check($"WAG German user hears about 30 % German stations ({germanShare:P0})",
                      germanShare > 0.23 AndAlso germanShare < 0.37)
            Else
                Check("WAG non-German user hears German stations only", germanShare = 1.0)
            End If
            ' about 1 in 10 German callers is a non-member sending NM
            Dim nonMember = personas.Where(Function(x) x.Dok.Length > 0).Count(Function(x) x.Dok = "NM") /
                            CDbl(Math.Max(1, personas.Where(Function(x) x.Dok.Length > 0).Count()))
            Check($"WAG: about 1 in 10 German callers is a non-member sending NM ({nonMember:P0})",
                  nonMember > 0.05 AndAlso nonMember < 0.16)
            EndFixture(arena)
        Next
    End Sub

    Private Function IsEuropeanCall(ByVal callsign As String) As Boolean
        ' An unresolved call counts as non-European, which lowers the European share measured
        ' below.
        Dim cty = ClassCtyDat.Instance.Resolve(callsign)
        Return cty.Resolved AndAlso cty.Continent = "EU"
    End Function
    ' Draws several callers from an engine
    Private Function ArenaPersonas(ByVal engine As ClassContestArenaEngine, ByVal count As Integer) As List(Of QsoPersona)
        ' ToList forces evaluation once, so NextPersona runs exactly count times and the list is
        ' not redrawn when it is enumerated again.
        Return Enumerable.Range(0, count).Select(Function(index) engine.NextPersona()).ToList()
    End Function

    Private Sub TestDarcXmasEaster()
        ' the two DARC seasonal contests are one built-in that, like the WAG,
        ' takes a DOK from a German station and a serial from everyone else
        Dim seasonal = ClassContestDefinition.BuiltIns().Where(Function(c) c.Kind = ContestExchangeKind.DarcDok).ToList()
        Check("XMAS and Easter are one built-in named (no QSY)",
              seasonal.Count = 1 AndAlso seasonal(0).Id = "xmaseaster" AndAlso
              seasonal(0).DisplayName = "Contest: DARC XMAS/Easter (no QSY)" AndAlso
              seasonal(0).UsesDok AndAlso seasonal(0).Field1Label = "NR/DOK")
        Dim eastern = seasonal(0)
        Dim germanCaller = New QsoPersona() With {.Callsign = "DA0C", .Dok = "F69",
            .SerialGiven = 42, .CutNumberStyle = 1, .SendsEnnRst = False}
        Dim digger = New QsoPersona() With {.Callsign = "OK1ABC", .SerialGiven = 42,
            .CutNumberStyle = 1, .SendsEnnRst = False}
        Check("XMAS/Easter German caller sends its DOK, others a serial",
              ClassQsoContentGenerator.ContestExchangeText(germanCaller, eastern, True) = "5NN F69" AndAlso
              ClassQsoContentGenerator.ContestExchangeText(digger, eastern, True) = "5NN T42" AndAlso
              eastern.ExpectedField1(germanCaller) = "F69" AndAlso eastern.ExpectedField1(digger) = "42")
        ' the DOK / serial macro works the same
        Dim germanUser = New QsoMacroContext() With {.ExchangeTemplate = eastern.SentExchangeTemplate,
            .SentRst = "599", .SerialNumber = 7, .MyDok = "P05"}
        Dim serialUser = New QsoMacroContext() With {.ExchangeTemplate = eastern.SentExchangeTemplate,
            .SentRst = "599", .SerialNumber = 7}
        Check("XMAS/Easter {MYDOKNR}: DOK for a German station, serial otherwise; old {MYWAG} still works",
              ClassCwMessageMacros.ExpandMacros("{EXCH}", germanUser).Text = "5NN P05" AndAlso
              ClassCwMessageMacros.ExpandMacros("{EXCH}", serialUser).Text = "5NN TT7" AndAlso
              ClassCwMessageMacros.ExpandMacros("{MYWAG}", germanUser).Text = "P05" AndAlso
              ClassCwMessageMacros.ExpandMacros("{MYWAG}", serialUser).Text = "TT7")
        ' score: QSOs times (prefixes + DOK districts)
        Dim worked = Function(callText As String, exch As String) As QsoLogEntry
                         Return New QsoLogEntry() With {.Callsign = callText, .TrueCall = callText,
                             .OpName = exch, .TrueName = exch, .TimeUtc = DateTime.UtcNow, .HasTruth = True,
                             .CallOk = True, .RstOk = True, .NameOk = True, .QthOk = True}
                     End Function
        ' five QSOs: four German (two share the P-district), one non-German
        Dim scorer = New ClassContestScorer(eastern, Nothing) With {.MyCall = "DL2CC"}
        ' The prefixes are DL1 (DL1AA and DL1AB share it), DK2, DL4 and OK1. Every entry is built
        ' with all truth flags set, so VerifiedScore must equal Score.
        For Each qso In {("DL1AA", "P05"), ("DL1AB", "P05"), ("DK2AA", "F69"), ("DL4AA", "NM"), ("OK1ABC", "12")}
            scorer.AddQso(worked(qso.Item1, qso.Item2))
        Next
        ' mults = 4 prefixes + 2 DOK districts = 6 -> score 5 x 6 = 30
        Check($"XMAS/Easter: QSOs x (prefixes + DOKs) (mults {scorer.Multipliers}, DOKs {scorer.DokMultipliers}, score {scorer.Score})",
              scorer.Multipliers = 6 AndAlso scorer.DokMultipliers = 2 AndAlso scorer.Score = 30 AndAlso
              scorer.VerifiedScore = 30)
        ' the DOK network generator, for a German and a non-German user: about
        ' 80 % German callers, the others mostly European
        For Each germanUse In {False, True}
            Dim arena = New ClassContestArenaEngine(New ControlledRouter())
            SeedEngine(arena, New ContestArenaSessionConfig() With {.Contest = eastern,
                .MyCall = If(germanUse, "DL2CC", "OK1ABC"), .Wpm = 28, .ToneHz = 600})
            SetField(arena, "_dokUserIsGerman", germanUse)
            Dim personas = ArenaPersonas(arena, 1000)
            Dim germanStations = personas.Where(Function(x) x.Dok.Length > 0).ToList()
            Dim others = personas.Where(Function(x) x.Dok.Length = 0).ToList()
            Dim germanShare = germanStations.Count / CDbl(personas.Count)
            ' The share of European callers is taken only over non-German callers; Math.Max guards
            ' the case where every draw was German.
            Dim europeanShare = others.Count(Function(x) IsEuropeanCall(x.Callsign)) / CDbl(Math.Max(1, others.Count))
            ' Unlike the WAG, the same 74 to 86 % window holds for both kinds of user, so a
            ' non-German user here also hears non-German callers.
            Check($"XMAS/Easter {If(germanUse, "German", "non-German")} user: about 80 % German callers ({germanShare:P0})",
                  germanShare > 0.74 AndAlso germanShare < 0.86)
            Check($"XMAS/Easter: German callers send a DOK or NM, the others are mostly European ({europeanShare:P0})",
                  germanStations.All(Function(x) ClassDarcDokService.IsGermanCall(x.Callsign)) AndAlso
                  others.All(Function(x) Not ClassDarcDokService.IsGermanCall(x.Callsign)) AndAlso europeanShare > 0.8)
            EndFixture(arena)
        Next
    End Sub

End Module
End Namespace
