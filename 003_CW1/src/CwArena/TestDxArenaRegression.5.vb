Option Strict On
Option Explicit On

Imports System.Text

Namespace CW1

    Partial Module TestDxArenaRegression

        ''' <summary>
        ''' ARRL DX contest: station-list parsing (both sides, wrong-side rows,
        ''' the bundled seed), exchange text and grading, the over words that
        ''' count as the exchange on each side (also for RDXC, WAG and CWT),
        ''' scoring per side and the callers each side hears.
        ''' </summary>
        Private Sub TestArrlDx()
            ' Two DX-side configs that differ only in MY POWER; the over-word checks demand the
            ' same answer from both, so the word heard must not depend on the user's own power.
            Dim power1000Cfg As ContestArenaSessionConfig
            Dim powerKCfg As ContestArenaSessionConfig

            ' Later checks resolve calls to entities and prefixes, so this precondition is
            ' recorded first to make a missing cty.dat visible.
            Check("ARRL DX test precondition: cty.dat is loaded", ClassCtyDat.Instance.Resolve("DL5XYZ").Resolved)

            ' The list has two header blocks. Under the first, with a Power column, rows leave
            ' State empty and put the power last. Under the second, without Power, rows carry only
            ' a state.
            Dim sb As New StringBuilder("!!Order!!,Call,Name,State,Power,UserText," & vbCrLf & "# LastEdit,2025-03-14" & vbCrLf)
            For n As Integer = 1 To 500
                sb.Append($"DL{n}AA,,,100,").Append(vbCrLf)
            Next
            ' G1XX's power C is not a valid power and is dropped; 4O0XYZ with KW is kept, which
            ' makes the DX count 501.
            sb.Append("G1XX,,,C,").Append(vbCrLf).Append("4O0XYZ,,,KW,").Append(vbCrLf)
            sb.Append("!!Order!!,Call,Name,State,").Append(vbCrLf)
            For n As Integer = 1 To 500
                sb.Append($"K{n}AA,,MA,").Append(vbCrLf)
            Next
            ' W1XX carries the unknown state XX and DL9ZZ is a DX call with a state, so both are
            ' dropped and W/VE stays at 500.
            sb.Append("W1XX,,XX,").Append(vbCrLf)
            sb.Append("DL9ZZ,,MA,").Append(vbCrLf)

            Dim list = ClassArrlDxService.Parse(sb.ToString())
            ' Expected: 500 K rows on the W/VE side; 500 DL rows plus 4O0XYZ on the DX side.
            Check("ARRL DX list parses both sides", list.IsValid AndAlso list.Wve.Count = 500 AndAlso list.Dx.Count = 501)
            Check("ARRL DX list skips unknown states and powers",
                  Not list.Wve.Any(Function(x) x.Callsign = "W1XX") AndAlso
                  Not list.Dx.Any(Function(x) x.Callsign = "G1XX"))

            ' One header with both columns. W2ABC sends a power and DL9ZZ sends a state, so both
            ' land in WrongSide, leaving K1ZZ and G3XYZ.
            Dim sided = ClassArrlDxService.Parse("!!Order!!,Call,Name,State,Power" & vbCrLf &
                                                  "W2ABC,,,KW," & vbCrLf &
                                                  "DL9ZZ,,MA," & vbCrLf &
                                                  "K1ZZ,,MA," & vbCrLf &
                                                  "G3XYZ,,,100,")
            ' The last clause goes back to the first list, where DL9ZZ was listed under a
            ' State-only header.
            Check($"ARRL DX list: the side is the call's — a US call with a power and a DX call with a state are skipped ({sided.WrongSide} skipped)",
                  sided.WrongSide = 2 AndAlso
                  sided.Wve.Select(Function(x) x.Callsign).SequenceEqual(New String() {"K1ZZ"}) AndAlso
                  sided.Dx.Select(Function(x) x.Callsign).SequenceEqual(New String() {"G3XYZ"}) AndAlso
                  Not list.Wve.Any(Function(x) x.Callsign = "DL9ZZ"))

            ' Each kept row of the bundled file must sit on the side IsWveCall gives for its call.
            ' The skipped count appears only in the message.
            Dim bundled = ClassArrlDxService.Parse(IO.File.ReadAllText(ClassArrlDxService.BundledPath))
            Check($"ARRL DX bundled list: every W/VE station has a W/VE call and every DX station a DX call ({bundled.WrongSide} lines skipped)",
                  bundled.Wve.All(Function(x) ClassArrlDxService.IsWveCall(x.Callsign)) AndAlso
                  bundled.Dx.All(Function(x) Not ClassArrlDxService.IsWveCall(x.Callsign)))

            ' A list with only W/VE rows must be invalid, because a session needs callers from
            ' both sides.
            Check("ARRL DX list rejects a one-sided list",
                  Not ClassArrlDxService.Parse("!!Order!!,Call,Name,State,Power" & vbCrLf & "K1ZZ,,MA,").IsValid)

            ' The raw text is kept because SourceSlug reads the file text itself, not the parsed
            ' list.
            Dim seedText = IO.File.ReadAllText(ClassArrlDxService.BundledPath)
            Dim seed = ClassArrlDxService.Parse(seedText)
            Check("bundled ARRL DX seed is the 2026-001 file",
                  seed.IsValid AndAlso seed.Wve.Count > 4000 AndAlso seed.Dx.Count > 3000 AndAlso
                  ClassN1mmCallHistoryFile.SourceSlug(seedText) = "arrldxcw_usdx-2026-001-txt" AndAlso
                  seed.Wve.Any(Function(x) x.Callsign = "AA0XYZ" AndAlso x.Exchange = "MN") AndAlso
                  seed.Dx.Any(Function(x) x.Callsign = "4O0XYZ" AndAlso x.Exchange = "KW"))

            ' K and VE/VY calls count as W/VE; KL7 and KH6 calls fall on the DX side, as does DL.
            Check("ARRL DX side from the call",
                  ClassArrlDxService.IsWveCall("K1ZZ") AndAlso ClassArrlDxService.IsWveCall("VE3XYZ") AndAlso
                  ClassArrlDxService.IsWveCall("VY2XYZ") AndAlso Not ClassArrlDxService.IsWveCall("KL7XYZ") AndAlso
                  Not ClassArrlDxService.IsWveCall("KH6XYZ") AndAlso Not ClassArrlDxService.IsWveCall("DL5XYZ"))
            ' For W6XYZ and VE3ABC the fallback must be CA and ON; for a DX call it only has to
            ' pass IsValidPower.
            Check("ARRL DX fallback exchange fits the side",
                  ClassArrlDxService.FallbackExchange("W6XYZ", True) = "CA" AndAlso
                  ClassArrlDxService.FallbackExchange("VE3ABC", True) = "ON" AndAlso
                  ClassArrlDxService.IsValidPower(ClassArrlDxService.FallbackExchange("DL1AA", False)))

            Dim arrlDx = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "arrldx")
            ' SendsEnnRst is False in each persona, yet the expected report is 5NN, so the report
            ' form here does not come from that flag.
            Dim cutPower = New QsoPersona() With {.Callsign = "DL1AA", .ArrlDxText = "100", .CutNumberStyle = 1, .SendsEnnRst = False}
            Dim plainPower = New QsoPersona() With {.Callsign = "DL2AA", .ArrlDxText = "100", .CutNumberStyle = 0, .SendsEnnRst = False}
            Dim kwPower = New QsoPersona() With {.Callsign = "4O0XYZ", .ArrlDxText = "KW", .CutNumberStyle = 2, .SendsEnnRst = False}
            Dim wveState = New QsoPersona() With {.Callsign = "K1ZZ", .ArrlDxText = "MA", .CutNumberStyle = 1, .SendsEnnRst = False}
            ' Style 1 turns 100 into its cut form 1TT, style 0 sends plain digits, and KW is sent
            ' unchanged even under style 2.
            Check("ARRL DX power follows the cut habit",
                  ClassQsoContentGenerator.ContestExchangeText(cutPower, arrlDx, True) = "5NN 1TT" AndAlso
                  ClassQsoContentGenerator.ContestExchangeText(plainPower, arrlDx, True) = "5NN 100" AndAlso
                  ClassQsoContentGenerator.ContestExchangeText(kwPower, arrlDx, True) = "5NN KW")
            Check("ARRL DX W/VE station sends its state",
                  ClassQsoContentGenerator.ContestExchangeText(wveState, arrlDx, True) = "5NN MA")
            ' The grading truth is the persona's uncut ArrlDxText: 100 for the cut sender, MA for
            ' the state sender.
            Check("ARRL DX truth is the state or power",
                  arrlDx.ExpectedField1(cutPower) = "100" AndAlso arrlDx.ExpectedField1(wveState) = "MA")
            ' With Field1Numeric, the cut form 1TT must grade as 100.
            Check("ARRL DX cut power grades as the number", ClassContestDefinition.FieldMatches("1TT", "100", arrlDx.Field1Numeric))
            ' The power K must not match KW, so a partial copy of a power word is graded wrong.
            Check("ARRL DX K and KW stay distinct", Not ClassContestDefinition.FieldMatches("K", "KW", arrlDx.Field1Numeric))
            Check("ARRL DX state grades case-insensitively", ClassContestDefinition.FieldMatches("ma", "MA", arrlDx.Field1Numeric))

            ' SentRst 599 expands to 5NN, followed by whichever of MyState and MyPower is set.
            Dim stateExch = ClassCwMessageMacros.ExpandMacros("{EXCH}", New QsoMacroContext() With {
                .ExchangeTemplate = arrlDx.SentExchangeTemplate, .SentRst = "599", .MyState = "MA", .MyPower = ""})
            Dim powerExch = ClassCwMessageMacros.ExpandMacros("{EXCH}", New QsoMacroContext() With {
                .ExchangeTemplate = arrlDx.SentExchangeTemplate, .SentRst = "599", .MyState = "", .MyPower = "KW"})
            Check("ARRL DX sends state or power", stateExch.Text = "5NN MA" AndAlso powerExch.Text = "5NN KW")

            ' Both configs carry MyState MA, but only the W/VE call makes MA the user's own
            ' exchange word; the DX config gets an empty word despite MyPower 100.
            Dim wveCfg = New ContestArenaSessionConfig() With {.Contest = arrlDx, .MyCall = "K1ZZ", .MyState = "MA", .MyPower = "KW"}
            Dim dxCfg = New ContestArenaSessionConfig() With {.Contest = arrlDx, .MyCall = "DL5XYZ", .MyState = "MA", .MyPower = "100"}
            Check("ARRL DX own word exchange counts as sent",
                  wveCfg.ArrlDxUserIsWve AndAlso wveCfg.UserExchangeWord = "MA" AndAlso
                  Not dxCfg.ArrlDxUserIsWve AndAlso dxCfg.UserExchangeWord = "")

            power1000Cfg = New ContestArenaSessionConfig() With {.Contest = arrlDx, .MyCall = "DL5XYZ", .MyPower = "1000"}
            powerKCfg = New ContestArenaSessionConfig() With {.Contest = arrlDx, .MyCall = "DL5XYZ", .MyPower = "K"}
            ' Accepted forms include a power after the report, joined to it (5NNKW), after ENN,
            ' bare, after NR or R, and a K that follows the report inside "K1ZZ 5NN K TU".
            Check("ARRL DX DX side: KW, 1K, K and 100W arrive whatever MY POWER says, also as the bare answer to NR?",
                  New String() {"5NN KW", "5NN K", "5NNKW", "ENNK", "599 1K", "5NN 1KW", "5NN 100W", "K1ZZ 5NN K TU", "KW", "K", "NR 1K", "R KW"}.
                      All(Function(o) power1000Cfg.OverCarriesExchangeWord(o) AndAlso powerKCfg.OverCarriesExchangeWord(o)))
            ' A K right after a call is read as the over prosign. A report, TU or R alone holds no
            ' exchange.
            Check("ARRL DX DX side: a K after a call is the over prosign, not the power",
                  New String() {"K1ZZ K", "DL5XYZ K", "5NN", "TU", "R"}.
                      All(Function(o) Not power1000Cfg.OverCarriesExchangeWord(o) AndAlso Not powerKCfg.OverCarriesExchangeWord(o)))
            ' The W/VE side expects a state, so KW after the report does not count.
            Check("ARRL DX W/VE side: a power word is no state",
                  Not wveCfg.OverCarriesExchangeWord("5NN KW") AndAlso wveCfg.OverCarriesExchangeWord("5NN MA"))

            ' With MyState empty, any known state or province code counts. XX after the report is
            ' rejected, and so are a call alone and calls around DE.
            Dim anyStateCfg = New ContestArenaSessionConfig() With {.Contest = arrlDx, .MyCall = "K1ZZ", .MyState = ""}
            Check("ARRL DX W/VE side: any state or province arrives, behind the report or as the bare answer",
                  New String() {"DL1AA 5NN MA", "5NN TX", "5NNON", "TU 5NN DE", "MA", "NR OK", "BC BC"}.All(AddressOf anyStateCfg.OverCarriesExchangeWord) AndAlso
                  Not New String() {"DL1AA DE K1ZZ", "5NN", "TU", "5NN XX", "DL1AA"}.Any(AddressOf anyStateCfg.OverCarriesExchangeWord))

            ' MA must be a valid oblast code. With the Russian call UA3AB and an empty MY OBLAST,
            ' an oblast counts behind the report or bare. For the config with DL5XYZ the same over
            ' holds no exchange word.
            Dim rdxc = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "rdxc")
            Dim ruCfg = New ContestArenaSessionConfig() With {.Contest = rdxc, .MyCall = "UA3AB", .MyOblast = ""}
            Dim nonRuCfg = New ContestArenaSessionConfig() With {.Contest = rdxc, .MyCall = "DL5XYZ", .MyOblast = ""}
            Check("RDXC Russian side: any oblast arrives with MY OBLAST empty; a non-Russian sends a serial",
                  ClassRdxcService.IsOblastCode("MA") AndAlso ruCfg.OverCarriesExchangeWord("DL1AA 5NN MA") AndAlso
                  ruCfg.OverCarriesExchangeWord("SP") AndAlso Not ruCfg.OverCarriesExchangeWord("5NN") AndAlso
                  Not nonRuCfg.OverCarriesExchangeWord("5NN MA"))

            ' Accepted DOKs include P07, NM, B36, Z50 and 100FK, bare or behind the report. A
            ' call, a second report, QSL, TEST and TU 73 never count.
            Dim wag = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "wag")
            Dim wagCfg = New ContestArenaSessionConfig() With {.Contest = wag, .MyCall = "DL5XYZ", .MyDok = ""}
            Check("WAG German side: any DOK arrives with MY DOK empty, never a call, a CW word or a second report",
                  New String() {"DK1AB 5NN P07", "5NN NM", "5NNB36", "P07", "NR Z50", "5NN 100FK"}.All(AddressOf wagCfg.OverCarriesExchangeWord) AndAlso
                  Not New String() {"DK1AB", "DK1AB 5NN", "5NN 5NN", "QSL", "TEST", "5NN DK1AB", "TU 73"}.Any(AddressOf wagCfg.OverCarriesExchangeWord))

            ' The over's last word counts when it is a state, a province or a main DXCC prefix
            ' such as DL, G, 9A or KH6, but not HQ. The prosign K, a bare number, a call, and TU
            ' or R do not count.
            Dim cwt = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cwt")
            Dim cwtCfg = New ContestArenaSessionConfig() With {.Contest = cwt, .MyCall = "DL5XYZ", .MyNumber = "1"}
            Check("CWT: a non-member's state, province or country prefix as the over's last word arrives with MY NR unset",
                  ClassCtyDat.Instance.IsMainDxccPrefix("DL") AndAlso Not ClassCtyDat.Instance.IsMainDxccPrefix("HQ") AndAlso
                  New String() {"W1AW FRANK DL", "FRANK MA", "FRANK ON TU", "DL", "FRANK G BK", "FRANK 9A", "FRANK KH6"}.All(AddressOf cwtCfg.OverCarriesExchangeWord) AndAlso
                  Not New String() {"W1AW FRANK", "TU DL5XYZ", "CQ CWT DL5XYZ", "TU", "R", "FRANK K", "FRANK VE", "DL1AA", "FRANK 1234"}.Any(AddressOf cwtCfg.OverCarriesExchangeWord))

            ' In Competition mode the third tuple item says whether the paddle over counts as
            ' sending the exchange. A call plus K must not count.
            Dim engine = New ClassContestArenaEngine(New ControlledRouter())
            SeedEngine(engine, New ContestArenaSessionConfig() With {
                .Style = QsoStyleDefinition.FromContest(arrlDx), .Contest = arrlDx, .MyCall = "DL5XYZ",
                .MyPower = "1000", .Mode = ContestArenaMode.Competition})
            Check("ARRL DX DX side: a paddle 5NN KW is the exchange with MY POWER 1000",
                  engine.ApplyCompetitionOverRules(QsoUserActionKind.HisCallAndExchange, False, "K1ZZ 5NN KW", False).Item3 AndAlso
                  Not engine.ApplyCompetitionOverRules(QsoUserActionKind.HisCallOnly, False, "K1ZZ K", False).Item3)
            EndFixture(engine)

            ' Four DX QSOs at 3 points each make 12. DL1AA and DL2AA share one entity, and G4AAA
            ' and KL7XYZ add two more, giving 3 multipliers and 12 × 3 = 36. With all flags OK,
            ' the verified score matches.
            Dim wveScorer = New ClassContestScorer(arrlDx, Nothing) With {.ArrlDxUserIsWve = True}
            For Each qso In New (String, String)() {("DL1AA", "100"), ("DL2AA", "KW"), ("G4AAA", "100"), ("KL7XYZ", "KW")}
                wveScorer.AddQso(New QsoLogEntry() With {
                    .Callsign = qso.Item1, .TrueCall = qso.Item1, .OpName = qso.Item2, .TrueName = qso.Item2,
                    .TimeUtc = DateTime.UtcNow, .HasTruth = True, .CallOk = True, .RstOk = True, .NameOk = True, .QthOk = True})
            Next
            Check("ARRL DX W/VE side: 3 points x DXCC entities",
                  wveScorer.Multipliers = 3 AndAlso wveScorer.Score = 36 AndAlso wveScorer.VerifiedScore = 36)

            ' MA appears twice, plus CT and ON, giving 3 multipliers; 4 QSOs × 3 points × 3 = 36.
            Dim dxScorer = New ClassContestScorer(arrlDx, Nothing) With {.ArrlDxUserIsWve = False}
            For Each qso In New (String, String)() {("K1ZZ", "MA"), ("W1AW", "CT"), ("K1XYZ", "MA"), ("VE3XYZ", "ON")}
                dxScorer.AddQso(New QsoLogEntry() With {
                    .Callsign = qso.Item1, .TrueCall = qso.Item1, .OpName = qso.Item2, .TrueName = qso.Item2,
                    .TimeUtc = DateTime.UtcNow, .HasTruth = True, .CallOk = True, .RstOk = True, .NameOk = True, .QthOk = True})
            Next
            Check("ARRL DX DX side: 3 points x states/provinces", dxScorer.Multipliers = 3 AndAlso dxScorer.Score = 36)

            ' _arrlUserIsWve is set by reflection after seeding, so the 300 callers from
            ' CreatePersona are drawn for that side.
            For Each userIsWve In New Boolean() {True, False}
                Dim sideEngine = New ClassContestArenaEngine(New ControlledRouter())
                SeedEngine(sideEngine, New ContestArenaSessionConfig() With {
                    .Contest = arrlDx, .MyCall = If(userIsWve, "K1ZZ", "DL5XYZ"), .Wpm = 28, .ToneHz = 600})
                SetField(sideEngine, "_arrlUserIsWve", userIsWve)
                Dim callers = Enumerable.Range(0, 300).Select(Function(n) CreatePersona(sideEngine, n)).ToList()
                If userIsWve Then
                    ' A W/VE user must hear only DX calls with a valid power word.
                    Check("ARRL DX W/VE user hears only DX stations sending power",
                          callers.All(Function(x) Not ClassArrlDxService.IsWveCall(x.Callsign) AndAlso ClassArrlDxService.IsValidPower(x.ArrlDxText)))
                Else
                    ' A DX user's callers must all send a code from StateCodes; at least 290 of
                    ' the 300 must also have calls IsWveCall accepts.
                    Check("ARRL DX DX user hears only W/VE stations sending state/province",
                          callers.All(Function(x) ClassArrlDxService.StateCodes.Contains(x.ArrlDxText)))
                    Check("ARRL DX W/VE callers resolve to W/VE",
                          callers.Where(Function(x) ClassArrlDxService.IsWveCall(x.Callsign)).Count() >= 290)
                End If
                ' Each side's engine is released before the next side is seeded.
                EndFixture(sideEngine)
            Next
        End Sub

    End Module

End Namespace
