' Regression checks for four built-in contests: DARC 10m, MWC, RSGB 80m CC and Commonwealth, each
' selected from ClassContestDefinition.BuiltIns by Id. Each test checks the definition's flags,
' then the sent exchange and the expected log fields where the contest has them. It then feeds
' hand-built log entries, all marked correct with truth, into a ClassContestScorer and compares
' the totals. Last, it seeds a ClassContestArenaEngine on a ControlledRouter, samples its caller
' personas and checks the statistical mix. Every SeedEngine call is closed with EndFixture before
' the next engine is built.
Namespace CW1
Partial Module TestDxArenaRegression

    Private Sub TestDarc10m()
        ' Single throws if the Id is missing or duplicated, so a renamed or doubled built-in
        ' contest fails the test here.
        Dim darc = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "darc10m")
        Check("DARC 10m: SERIAL plus an optional DOK box, MY DOK used",
              darc.Field1Label = "SERIAL" AndAlso darc.Field1Numeric AndAlso
              darc.Field2Label = "DOK" AndAlso darc.Field2Optional AndAlso
              Not darc.Field2Numeric AndAlso darc.UsesDok)

        ' Everyone sends a 5NN serial, a German calling station additionally
        ' its DOK; the international call can NIL the DOK.
        Dim german As New QsoPersona With {
            .Callsign = "DA0C", .Dok = "F69", .SerialGiven = 42, .CutNumberStyle = 1, .SendsEnnRst = False}
        Dim international As New QsoPersona With {
            .Callsign = "K1ZZ", .SerialGiven = 42, .CutNumberStyle = 1, .SendsEnnRst = False}
        ' With CutNumberStyle 1, the expected strings show the serial padded to three digits with
        ' leading zeros sent as T, so 42 becomes T42. The DOK is appended only when the persona
        ' has one.
        Check("DARC 10m: everyone sends a serial, German stations add their DOK",
              ClassQsoContentGenerator.ContestExchangeText(german, darc, True) = "5NN T42 F69" AndAlso
              ClassQsoContentGenerator.ContestExchangeText(international, darc, True) = "5NN T42")

        ' The log truth: field 1 serial for all, field 2 the DOK of a
        ' German station and nothing of an international call.
        Check("DARC 10m truth: the serial, plus the DOK of a German station",
              darc.ExpectedField1(german) = "42" AndAlso darc.ExpectedField2(german) = "F69" AndAlso
              darc.ExpectedField1(international) = "42" AndAlso darc.ExpectedField2(international) = "" AndAlso
              ClassContestDefinition.FieldMatches("", darc.ExpectedField2(international), darc.Field2Numeric) AndAlso
              ClassContestDefinition.FieldMatches("f69", darc.ExpectedField2(german), darc.Field2Numeric))

        ' {MYDOK} in the sent exchange.
        Dim darcCtxGerman As New QsoMacroContext With {
            .ExchangeTemplate = darc.SentExchangeTemplate, .SentRst = "599", .SerialNumber = 7, .MyDok = "P05"}
        Dim darcCtxOther As New QsoMacroContext With {
            .ExchangeTemplate = darc.SentExchangeTemplate, .SentRst = "599", .SerialNumber = 7}
        ' SentRst 599 comes out as 5NN, and serial 7 becomes TT7 by the same cut-zero padding;
        ' {MYDOK} adds nothing when MyDok is unset.
        Check("DARC 10m {MYDOK}: a German station sends serial + DOK, others the serial only",
              ClassCwMessageMacros.ExpandMacros("{EXCH}", darcCtxGerman).Text = "5NN TT7 P05" AndAlso
              ClassCwMessageMacros.ExpandMacros("{EXCH}", darcCtxOther).Text = "5NN TT7")

        ' Builds a log entry whose logged and true values are equal and whose every Ok flag is
        ' set, so only the scoring rules decide the totals; the DOK rides in the QTH fields.
        Dim darcLogQso =
            Function(callText As String, dok As String) New QsoLogEntry With {
                .Callsign = callText, .TrueCall = callText, .OpName = "1", .TrueName = "1",
                .Qth = dok, .TrueQth = dok, .TimeUtc = DateTime.UtcNow,
                .HasTruth = True, .CallOk = True, .RstOk = True, .NameOk = True, .QthOk = True}

        ' Scoring: QSOs x (entities + DOKs).
        Dim darcScorer As New ClassContestScorer(darc) With {.MyCall = "DL2CC"}
        ' Four German and two US calls with the DOK strings P05, P05, F69, NM and two blanks.
        For Each q In {("DL1AA", "P05"), ("DK2AA", "P05"), ("DL3AA", "F69"),
                       ("DL4AA", "NM"), ("K1ZZ", ""), ("W1AW", "")}
            darcScorer.AddQso(darcLogQso(q.Item1, q.Item2))
        Next
        ' The expected totals are four multipliers, two of them DOKs, so 6 QSOs × 4 = 24. Only two
        ' of the three distinct DOK strings count, and VerifiedScore must equal Score because
        ' every entry is correct.
        Check($"DARC 10m: QSOs x (entities + DOKs) (mults {darcScorer.Multipliers}, DOKs {darcScorer.DokMultipliers}, score {darcScorer.Score})",
              darcScorer.Multipliers = 4 AndAlso darcScorer.DokMultipliers = 2 AndAlso
              darcScorer.Score = 24 AndAlso darcScorer.VerifiedScore = 24)

        ' The pile follows the German activity share.
        Dim darcEngine As New ClassContestArenaEngine(New ControlledRouter)
        SeedEngine(darcEngine, New ContestArenaSessionConfig With {
            .Contest = darc, .MyCall = "DL2CC", .Wpm = 28, .ToneHz = 600.0})
        ' The private flag is forced on so the pile follows the German-user distribution whatever
        ' MyCall alone would give.
        SetField(darcEngine, "_dokUserIsGerman", True)
        Dim darcPersonas = ArenaPersonas(darcEngine, 1000)
        ' A persona counts as German when its Dok is non-empty. With 1000 samples the window of
        ' 0.74 to 0.86 allows for random spread around 80 %.
        Dim germanShare = CDbl(darcPersonas.Where(Function(x) x.Dok.Length > 0).Count) / darcPersonas.Count
        Check($"DARC 10m: about 80 % German callers ({germanShare:P0})",
              germanShare > 0.74 AndAlso germanShare < 0.86)
        EndFixture(darcEngine)

    End Sub

    Private Sub TestMwc()
        Dim mwc = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "mwc")
        Check("MWC: serial exchange, last-character multipliers",
              mwc.Kind = ClassContestDefinition.ContestKind.Serial AndAlso mwc.MultiplierKind = "lastchar")

        ' The suffix's last character ignores a trailing /P and a leading prefix such as OK/:
        ' DL2CC/P and OK/DL2CC both give C.
        Check("MWC multiplier: the last character of the suffix",
              ClassContestScorer.LastSuffixChar("OK1NE") = "E" AndAlso
              ClassContestScorer.LastSuffixChar("DL2CC/P") = "C" AndAlso
              ClassContestScorer.LastSuffixChar("OK/DL2CC") = "C" AndAlso
              ClassContestScorer.LastSuffixChar("S50A") = "A")

        Dim mwcLogQso =
            Function(callText As String) New QsoLogEntry With {
                .Callsign = callText, .TrueCall = callText, .OpName = "1", .TrueName = "1",
                .TimeUtc = DateTime.UtcNow, .HasTruth = True, .CallOk = True, .RstOk = True,
                .NameOk = True, .QthOk = True}
        Dim mwcScorer As New ClassContestScorer(mwc) With {.MyCall = "DL2CC"}
        ' Last characters E, E, C and A give three multipliers, and 4 × 3 = 12. The DL2CC QSO,
        ' equal to MyCall, must still count for 12 to hold.
        For Each callText In {"OK1NE", "OK2NE", "DL2CC", "S50A"}
            mwcScorer.AddQso(mwcLogQso(callText))
        Next
        Check($"MWC: 4 QSOs x 3 last characters (score {mwcScorer.Score})",
              mwcScorer.Multipliers = 3 AndAlso mwcScorer.Score = 12)

        ' Keys(0) is taken as the CQ key of the default set built from the contest's style.
        Check("MWC default CQ is CQ MWC",
              ClassCwMessageMacros.GetDefaultKeySet(
                  QsoStyleDefinition.FromContest(mwc), True).Keys(0).Message.StartsWith("CQ MWC"))

        Dim mwcEngine As New ClassContestArenaEngine(New ControlledRouter)
        SeedEngine(mwcEngine, New ContestArenaSessionConfig With {
            .Contest = mwc, .MyCall = "DL2CC", .Wpm = 28, .ToneHz = 600.0})
        Dim mwcPersonas = ArenaPersonas(mwcEngine, 600)
        Dim mwcAreaShare = CDbl(mwcPersonas.Where(Function(x) IsEuropeanCall(x.Callsign)).Count) /
                           mwcPersonas.Count
        Check($"MWC: callers are mostly European ({mwcAreaShare:P0})",
              mwcAreaShare > 0.85)
        EndFixture(mwcEngine)
    End Sub

    Private Sub TestRsgb80Cc()
        Dim ukc = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "rsgb80cc")
        Check("RSGB 80m CC: serial exchange, no multipliers, UK&CD rule",
              ukc.Kind = ClassContestDefinition.ContestKind.Serial AndAlso ukc.MultiplierKind = "none" AndAlso
              ukc.RequiresUkStation)

        ' The nine calls cover the G, M and 2 prefixes across England and the regional prefixes;
        ' EI and DL must be rejected.
        Check("UK&CD calls: G/M/2 in all seven entities, not EI or DL",
              {"G4ABC", "M0ABC", "2E0ABC", "GM3ABC", "MW0ABC",
               "GI4ABC", "GD4ABC", "GJ4ABC", "GU4ABC"}.All(AddressOf ClassContestArenaEngine.IsUkCdCall) AndAlso
              Not ClassContestArenaEngine.IsUkCdCall("EI2ABC") AndAlso
              Not ClassContestArenaEngine.IsUkCdCall("DL2CC"))

        Dim ukcLogQso =
            Function(callText As String) New QsoLogEntry With {
                .Callsign = callText, .TrueCall = callText, .OpName = "1", .TrueName = "1",
                .TimeUtc = DateTime.UtcNow, .HasTruth = True, .CallOk = True, .RstOk = True,
                .NameOk = True, .QthOk = True}
        Dim ukcScorer As New ClassContestScorer(ukc) With {.MyCall = "G4ABC"}
        ' With no multipliers each valid QSO is worth one point, so three QSOs give 3.
        For Each q In {"G3ABC", "GM4ABC", "M0XYZ"}
            ukcScorer.AddQso(ukcLogQso(q))
        Next
        Check($"RSGB 80m CC: the score is the QSO count ({ukcScorer.Score})",
              ukcScorer.Score = 3)

        ' Runs the pile check once as a non-UK and once as a UK station. MyCall and the forced
        ' _ukUserIsUk flag are kept consistent.
        For Each isUkUser In {False, True}
            Dim ukcEngine As New ClassContestArenaEngine(New ControlledRouter)
            SeedEngine(ukcEngine, New ContestArenaSessionConfig With {
                .Contest = ukc, .MyCall = If(isUkUser, "G4ABC", "DL2CC"), .Wpm = 28, .ToneHz = 600.0})
            SetField(ukcEngine, "_ukUserIsUk", isUkUser)
            Dim pile = ArenaPersonas(ukcEngine, 1000)
            Dim ukShare = CDbl(pile.Where(Function(x) ClassContestArenaEngine.IsUkCdCall(x.Callsign)).ToList.Count) /
                          pile.Count
            If isUkUser Then
                Dim europeans = pile.Where(Function(x) Not ClassContestArenaEngine.IsUkCdCall(x.Callsign)).ToList
                ' Math.Max(1, …) avoids dividing by zero, which would give NaN, when every sampled
                ' caller is UK&CD.
                Dim europeanShare = CDbl(europeans.Where(Function(x) IsEuropeanCall(x.Callsign)).Count) /
                                    Math.Max(1, europeans.Count)
                Check($"RSGB 80m CC, UK user: about 85 % UK&CD callers ({ukShare:P0}), the rest European ({europeanShare:P0})",
                      ukShare > 0.78 AndAlso ukShare < 0.92 AndAlso europeanShare > 0.9)
            Else
                ' A non-UK user may only work UK&CD stations under this rule, so any other caller
                ' in the pile fails.
                Check($"RSGB 80m CC, non-UK user: UK&CD callers only ({ukShare:P0})",
                      ukShare = 1.0)
            End If
            EndFixture(ukcEngine)
        Next

    End Sub

    Private Sub TestCommonwealth()
        Dim list = ClassCommonwealthService.ParseList(System.IO.File.ReadAllText(ClassCommonwealthService.BundledPath))
        ' The bundled list must parse to 143 areas with exactly seven UK areas. "3B6/7" must
        ' expand to the prefixes 3B6 and 3B7, and the reciprocal area must match by the ZL suffix.
        Check($"bundled Commonwealth list: the 143 official call areas ({list.Areas.Count})",
              list.IsValid AndAlso list.Areas.Count = 143 AndAlso
              list.Areas.Any(Function(a) a.Name = "Agalega and St Brandon" AndAlso
                                          a.Prefixes.SequenceEqual({"3B6", "3B7"})) AndAlso
              list.Areas.Any(Function(a) a.Name = "New Zealand Reciprocal" AndAlso a.Suffixes.Contains("ZL")) AndAlso
              list.Areas.Where(Function(a) a.IsUk).Count = 7)

        ' A plain line feed inside a cell is folded into a space, and only <br /> and cell ends
        ' split entries. Text outside the table is dropped, and each entry ends with CRLF.
        Dim synthetic = "<p>x</p><table border=""0"" width=""100%""><tr><td valign=""top"">3B6/7" & vbLf &
                        "Agalega and St Brandon<br />" & vbLf &
                        "9V Singapore<br />9X Rwanda<br />" & vbLf &
                        "G, M, 2E England</td></tr></table>"
        Check("Commonwealth page extraction: one entry per line break or cell",
              ClassCommonwealthService.ExtractListFromPage(synthetic) =
              "3B6/7 Agalega and St Brandon" & vbCrLf & "9V Singapore" & vbCrLf &
              "9X Rwanda" & vbCrLf & "G, M, 2E England" & vbCrLf)

        Check("Commonwealth list rejects a short list",
              Not ClassCommonwealthService.ParseList("VE3 Ontario" & vbLf & "G England").IsValid)

        ' An unmatched call maps to the empty string instead of Nothing, so misses compare cleanly
        ' against "".
        Dim areaByCall = Function(callText As String) If(list.FindArea(callText)?.Name, "")
        ' Pairs of call and expected area; only the wrong ones are kept as "call=actual" and shown
        ' in the check label. A prefix before the slash (M/DL2CC) or a ZL suffix sets the area,
        ' while /P and /M do not. VE0 falls outside every area.
        Dim mismatches = {("M/DL2CC", "England"), ("G4ABC", "England"), ("2E0ABC", "England"),
                          ("MW0ABC", "Wales"), ("GM3ABC", "Scotland"),
                          ("VE3ABC", "Ontario"), ("VA3ABC", "Ontario"), ("VO1ABC", "Newfoundland"),
                          ("VY2ABC", "Prince Edward Island"),
                          ("ZM4A", "New Zealand - Area 4"), ("ZR1AB", "Western Cape Province"),
                          ("VK0EK", "Heard Island"), ("VK9NA", "Norfolk Island"),
                          ("C4A", "Cyprus (all one area)"), ("ZC4A", "Cyprus (UK Bases)"),
                          ("VU4AN", "Andaman & Nicobar Is"), ("9M6AB", "E Malaysia"),
                          ("DL2CC/ZL", "New Zealand Reciprocal"), ("G4ABC/P", "England"),
                          ("DL2CC", ""), ("DL2CC/M", ""), ("K1ZZ", ""), ("VE0ABC", "")}.
            Where(Function(q) areaByCall(q.Item1) <> q.Item2).
            Select(Function(q) q.Item1 & "=" & areaByCall(q.Item1)).ToList()
        Check($"Commonwealth call areas by call ({String.Join(", ", mismatches)})",
              mismatches.Count = 0)

        ' These cases pin the point rules: G4ABC to VE3 crosses continents for 10, and G4ABC to
        ' 9H1A stays on one continent for 5. The same area (VE3/VA3), UK to UK (including
        ' M/DL2CC), or any station outside the list gives 0.
        Check("Commonwealth points: 5 own continent, 10 across, 0 own area / UK-UK / outside",
              ClassCommonwealthService.QsoPoints("G4ABC", "VE3ABC") = 10 AndAlso
              ClassCommonwealthService.QsoPoints("G4ABC", "9H1A") = 5 AndAlso
              ClassCommonwealthService.QsoPoints("VE3ABC", "VE2ABC") = 5 AndAlso
              ClassCommonwealthService.QsoPoints("VE3ABC", "VA3XYZ") = 0 AndAlso
              ClassCommonwealthService.QsoPoints("G4ABC", "GM3ABC") = 0 AndAlso
              ClassCommonwealthService.QsoPoints("M/DL2CC", "MW0ABC") = 0 AndAlso
              ClassCommonwealthService.QsoPoints("G4ABC", "K1ZZ") = 0 AndAlso
              ClassCommonwealthService.QsoPoints("DL2CC", "VE3ABC") = 0)

        Dim cwz = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "commonwealth")
        Check("Commonwealth: serial exchange, Commonwealth only",
              cwz.Kind = ClassContestDefinition.ContestKind.Serial AndAlso cwz.CommonwealthOnly)
        Dim cwzLogQso =
            Function(callText As String) New QsoLogEntry With {
                .Callsign = callText, .TrueCall = callText, .OpName = "1", .TrueName = "1",
                .TimeUtc = DateTime.UtcNow, .HasTruth = True, .CallOk = True, .RstOk = True,
                .NameOk = True, .QthOk = True}
        Dim cwzScorer As New ClassContestScorer(cwz) With {.MyCall = "M/DL2CC"}
        ' From M/DL2CC (England), the four Ontario calls score 10 each and 9H1A scores 5, so 40 +
        ' 5 = 45 points. GM3ABC is UK to UK and scores 0.
        For Each q In {"VE3AAA", "VE3BBB", "VA3CCC", "VE3DDD", "9H1A", "GM3ABC"}
            cwzScorer.AddQso(cwzLogQso(q))
        Next
        ' Score is points plus bonus, 45 + 80 = 125. The two multipliers equal the distinct areas
        ' among the scoring QSOs: Ontario and the area of 9H1A.
        Check($"Commonwealth: points + area bonus (points {cwzScorer.CommonwealthQsoPoints}, bonus {cwzScorer.CommonwealthBonus}, score {cwzScorer.Score})",
              cwzScorer.CommonwealthQsoPoints = 45 AndAlso cwzScorer.CommonwealthBonus = 80 AndAlso
              cwzScorer.Score = 125 AndAlso cwzScorer.VerifiedScore = 125 AndAlso cwzScorer.Multipliers = 2)

        For Each myCall In {"M/DL2CC", "VE3ABC"}
            Dim cwzEngine As New ClassContestArenaEngine(New ControlledRouter)
            SeedEngine(cwzEngine, New ContestArenaSessionConfig With {
                .Contest = cwz, .MyCall = myCall, .Wpm = 28, .ToneHz = 600.0})
            Dim cwzPersonas = ArenaPersonas(cwzEngine, 400)
            ' Collects up to five callers that would score nothing for myCall. The pile must hold
            ' none, and the names are printed if it does.
            Dim lineup = cwzPersonas.Where(Function(p) ClassCommonwealthService.QsoPoints(myCall, p.Callsign) = 0).
                Select(Function(x) x.Callsign).Take(5).ToList()
            ' Distinct area names are counted through the bundled list, so at least 15 areas must
            ' turn up among 400 callers.
            Dim cwzAreas = cwzPersonas.Select(Function(p) areaByCall(p.Callsign)).Distinct().Count
            Check($"Commonwealth pile for {myCall}: only scoring callers ({String.Join(", ", lineup)}), many areas ({cwzAreas})",
                  lineup.Count = 0 AndAlso cwzAreas >= 15)
            EndFixture(cwzEngine)
        Next

    End Sub

End Module
End Namespace
