' Regression checks for headquarters-station support in the "iaru" contest, from parsing the
' call-history list through exchange text, grading, scoring and the caller pile. Parse turns list
' text into a result with IsValid and Stations, which feeds the later checks. The slug helpers
' pick which hosted file revision to fetch, and ParseDownloadForm extracts the fields needed to
' post for it. The last block shares the gFixtureEngine field: it is seeded per contest, personas
' are drawn from it, and EndFixture closes it after the final check.
Namespace CW1
Partial Module TestDxArenaRegression

    Private Sub TestIaruHq()
        ' IARU headquarters list parsing: the N1MM+ "!!Order!!" layout, and
        ' the access-denied / truncated-list guards.
        Dim oListBody = New System.Text.StringBuilder()
        ' Eighty synthetic rows give the list enough bulk to pass the size guard that rejects the
        ' short list further down.
        For iCount As Integer = 1 To 80
            oListBody.Append($"K{iCount}HQ,S{iCount:000},").Append(vbCrLf)
        Next
        ' The rows are the header, two comment rows starting with "#", 80 generated rows, three
        ' real rows and a lowercase repeat of an earlier call: 84 station rows in all.
        Dim oHqList = ClassIaruHqService.Parse(
            "!!Order!!,Call,Sect,UserText" & vbCrLf &
            "#" & vbCrLf &
            "# Generated 2026-07-10" & vbCrLf &
            oListBody.ToString() &
            "DA0HQ,DARC," & vbCrLf &
            "NU1AW/0,IARU," & vbCrLf &
            "LA2RR,AC," & vbCrLf &
            "da0hq,DARC," & vbCrLf, "IARU_2026-007.txt")
        ' 84 station rows minus the lowercase repeat gives 83, so Parse must drop duplicate calls
        ' case-insensitively and skip the "#" rows.
        Check("IARU HQ list parses the N1MM+ layout", oHqList.IsValid AndAlso oHqList.Stations.Count = 83)
        Check("IARU HQ list reads the Generated date", oHqList.Generated = New DateTime(2026, 7, 10))
        ' The slash suffix must survive parsing, so a portable call is stored as written rather
        ' than reduced to its base call.
        Check("IARU HQ list keeps portable HQ calls",
            oHqList.Stations.Any(Function(s) s.Callsign = "NU1AW/0" AndAlso s.Society = "IARU"))
        ' List columns in a different order: the !!Order!! header names them.
        Dim oSwapped = ClassIaruHqService.Parse(
            "!!Order!!,Sect,Call" & vbCrLf &
            String.Join(vbCrLf, oHqList.Stations.Select(Function(s) $"{s.Society},{s.Callsign}")), "")
        Check("IARU HQ list follows the !!Order!! columns",
            oSwapped.IsValid AndAlso oSwapped.Stations.Any(Function(s) s.Callsign = "DA0HQ" AndAlso
                s.Society = "DARC"))
        ' An HTML error page has no header row, so IsValid must be False and callers keep their
        ' previous list.
        Check("IARU HQ list rejects an access-denied page",
            Not ClassIaruHqService.Parse("<!DOCTYPE html><title>Access denied</title>", "").IsValid)
        ' Two stations under a valid header is still rejected, while the 83-station list above
        ' passes, so Parse applies a minimum station count.
        Check("IARU HQ list rejects a truncated list",
            Not ClassIaruHqService.Parse("!!Order!!,Call,Sect" & vbCrLf & "DA0HQ,DARC," & vbCrLf &
            "W1AW,ARRL,", "").IsValid)
        ' The bundled seed stays the control-operator list, not the WRTC file.
        Dim oSeedText As String = IO.File.ReadAllText(ClassIaruHqService.BundledPath)
        Dim oSeed = ClassIaruHqService.Parse(oSeedText, "")
        Check("bundled IARU HQ seed skips the WRTC entries", Not oSeed.Stations.Any(Function(s) s.Callsign = "MB1A"))
        ' At least 150 stations, a known society pairing and a regional-office code "R1" together
        ' pin the seed to the expected list. SourceSlug must derive the revision slug from the
        ' text itself.
        Check("bundled IARU HQ seed is the 2026-007 file",
            oSeed.IsValid AndAlso
            oSeed.Stations.Count >= 150 AndAlso
            ClassN1mmCallHistoryFile.SourceSlug(oSeedText) = "iaru_2026-007-txt" AndAlso
            oSeed.Stations.Any(Function(s) s.Callsign = "DA0HQ" AndAlso s.Society = "DARC") AndAlso
            oSeed.Stations.Any(Function(s) s.Callsign = "W1AW" AndAlso s.Society = "ARRL") AndAlso
            oSeed.Stations.Any(Function(s) s.Society = "R1"))
        ' The n1mmwp file index picks the right year and newest revision.
        Dim oIndexHtml As String =
            "<a href=""https://n1mmwp.hamdocs.com/mmfiles/iaru_2026-005-txt/"">IARU_2026-005.txt</a>" &
            "<a href=""https://n1mmwp.hamdocs.com/mmfiles/iaru_2026-007-txt/"">IARU_2026-007.txt</a>" &
            "<a href=""https://n1mmwp.hamdocs.com/mmfiles/iaru_2025-012-txt/"">IARU_2025-012.txt</a>"
        ' Among the 2026-005, 2026-007 and 2025-012 links, the year is compared first and then the
        ' revision, so 2026-007 wins.
        Check("newest IARU file revision is picked",
            ClassN1mmCallHistoryFile.FindNewestSlug(oIndexHtml, "iaru") = "iaru_2026-007-txt")
        ' The added link is relative and has the lowest revision, 001, yet wins on year 2027.
        ' Slugs are therefore found in any href form, not only absolute links.
        Check("next year's IARU file wins over this year's",
            ClassN1mmCallHistoryFile.FindNewestSlug(oIndexHtml &
                "<a href=""/mmfiles/iaru_2027-001-txt/"">x</a>", "iaru") = "iaru_2027-001-txt")
        ' An empty string, not Nothing, signals that no file matched, so callers can test the
        ' length.
        Check("no IARU file listed yields no slug",
            ClassN1mmCallHistoryFile.FindNewestSlug("<html>nothing</html>", "iaru") = "")
        ' SlugVersion returns a (year, revision) tuple, e.g. "2025-012" gives (2025, 12). A slug
        ' without that pattern gives (-1, -1), which sorts below every real version.
        Check("N1MM+ slug versions order by year, then revision",
            ClassN1mmCallHistoryFile.SlugVersion("arrldxcw_usdx-2026-001-txt").Equals((2026, 1)) AndAlso
            ClassN1mmCallHistoryFile.SlugVersion("iaru_2025-012-txt").Equals((2025, 12)) AndAlso
            ClassN1mmCallHistoryFile.SlugVersion("arrldxssb_usdx-txt-3").Equals((-1, -1)))
        ' The other family's 009 outranks 001 but carries a different prefix, so it must be
        ' ignored. Matching is on the exact family prefix.
        Check("a file family only matches its own slugs",
            ClassN1mmCallHistoryFile.FindNewestSlug(
                "/mmfiles/arrldxssb_usdx-2026-009-txt/ /mmfiles/arrldxcw_usdx-2026-001-txt/",
                "arrldxcw_usdx") = "arrldxcw_usdx-2026-001-txt")
        ' The per-file download form: the action URL plus every hidden field.
        Dim oFormHtml As String =
            "<form method=""post"" class=""CMDM-downloadForm"" action=""https://n1mmwp.hamdocs.com/" &
            "mmfile/get/file/IARU_2026-007.txt"">" &
            "<input type=""hidden"" name=""cmdm_nonce"" value=""0f8e16e316"" />" &
            "<input type=""hidden"" name=""id"" value=""240810"" />" &
            "<input type=""hidden"" name=""shortcodeId"" value=""2bd9b8aa"" />" &
            "<input type=""hidden"" name=""backurl"" value=""/mmfiles/iaru_2026-007-txt/#cmdm-shortcode-2bd9b8aa"" />" &
            "<input type=""submit"" value=""Download"" style=""display:none"" />" &
            "</form>"
        Dim oFormPage As New Uri("https://n1mmwp.hamdocs.com/mmfiles/iaru_2026-007-txt/")
        Dim oForm = ClassN1mmCallHistoryFile.ParseDownloadForm(oFormHtml, oFormPage)
        ' Four hidden inputs are expected; the submit input has no name and must not become a
        ' field. The action stays the absolute URL from the form.
        Check("N1MM+ download form yields action and hidden fields",
            oForm IsNot Nothing AndAlso
            oForm.Action = "https://n1mmwp.hamdocs.com/mmfile/get/file/IARU_2026-007.txt" AndAlso
            oForm.Fields.Count = 4 AndAlso oForm.Fields("cmdm_nonce") = "0f8e16e316" AndAlso
            oForm.Fields("backurl") = "/mmfiles/iaru_2026-007-txt/#cmdm-shortcode-2bd9b8aa")
        ' Renaming the nonce field makes the form unusable, so ParseDownloadForm returns Nothing
        ' rather than a form that would fail on post.
        Check("N1MM+ download form without a nonce is unusable",
            ClassN1mmCallHistoryFile.ParseDownloadForm(oFormHtml.Replace("cmdm_nonce", "other"), oFormPage) Is Nothing)
        ' HQ stations have no zone: their exchange is the society, their truth
        ' the society too.
        Dim oIaruContest = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "iaru")
        ' A non-empty IaruHqText marks the HQ persona. CutNumberStyle 0 and SendsEnnRst False keep
        ' the report a plain "5NN" with no number cuts.
        Dim oHqOp As New QsoPersona With {.Callsign = "DA0HQ", .ItuZone = 28, .IaruHqText = "DARC", .CutNumberStyle = 0, .SendsEnnRst = False}
        Dim oZoneOp As New QsoPersona With {.Callsign = "DL1AA", .ItuZone = 28, .CutNumberStyle = 0, .SendsEnnRst = False}
        Check("IARU HQ station sends its society",
            ClassQsoContentGenerator.ContestExchangeText(oHqOp, oIaruContest, True) = "5NN DARC")
        Check("ordinary IARU station still sends its zone",
            ClassQsoContentGenerator.ContestExchangeText(oZoneOp, oIaruContest, True) = "5NN 28")
        ' ExpectedField1 is the truth used for grading: the society text for HQ personas,
        ' otherwise the zone as a decimal string.
        Check("IARU HQ truth is the society",
            oIaruContest.ExpectedField1(oHqOp) = "DARC" AndAlso oIaruContest.ExpectedField1(oZoneOp) = "28")
        Check("IARU society grades case-insensitively",
            ClassContestDefinition.FieldMatches("darc", "DARC", oIaruContest.Field1Numeric))

        ' CQ WW zone cutting: a two-digit zone goes out cut; a single-digit
        ' zone stays whole unless the operator's own habit sends the leading
        ' zero.
        Dim oCqwwContest = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww")
        ' wFmt builds a fresh persona per call from zone, cut style and leading-zero habit, so
        ' each case below varies only those three inputs.
        Dim wFmt = Function(pZone As Integer, pCut As Integer, pHabit As Boolean) _
            ClassQsoContentGenerator.ContestExchangeText(
                New QsoPersona With {.Callsign = "K1ZZ", .ItuZone = pZone, .CutNumberStyle = pCut,
                    .ZoneLeadingZero = pHabit, .SendsEnnRst = False}, oCqwwContest, True)
        Check("zone 8 goes out bare in every cut habit",
            wFmt(8, 0, False) = "5NN 8" AndAlso wFmt(8, 1, False) = "5NN 8" AndAlso wFmt(8, 2, False) = "5NN 8")
        ' With the habit, zone 8 becomes "08"; cut style 1 then turns the 0 into T, giving "T8".
        Check("zone 8 with the leading-zero habit: 08 plain, T8 with cuts",
            wFmt(8, 0, True) = "5NN 08" AndAlso wFmt(8, 1, True) = "5NN T8")
        ' Cut style 1 maps 9 to N, but a lone N is never sent. So 9 stays a digit unless the habit
        ' adds a leading T.
        Check("a bare zone 9 stays a digit (a lone N is no number), with the habit it is TN",
            wFmt(9, 1, False) = "5NN 9" AndAlso wFmt(9, 2, False) = "5NN 9" AndAlso
            wFmt(9, 1, True) = "5NN TN")
        ' Worked cuts: 20 under style 1 becomes "2T" (0→T); 14 under style 2 becomes "A4" (1→A);
        ' style 0 sends "14" unchanged.
        Check("two-digit zones keep their cuts, habit or not",
            wFmt(20, 1, False) = "5NN 2T" AndAlso wFmt(20, 1, True) = "5NN 2T" AndAlso
            wFmt(14, 2, False) = "5NN A4" AndAlso wFmt(14, 0, False) = "5NN 14")
        Check("IARU zone follows the same habit",
            ClassQsoContentGenerator.ContestExchangeText(
                New QsoPersona With {.Callsign = "W1AW", .ItuZone = 8, .CutNumberStyle = 1, .SendsEnnRst = False},
                oIaruContest, True) = "5NN 8" AndAlso
            ClassQsoContentGenerator.ContestExchangeText(
                New QsoPersona With {.Callsign = "W1AW", .ItuZone = 8, .CutNumberStyle = 1, .ZoneLeadingZero = True,
                    .SendsEnnRst = False}, oIaruContest, True) = "5NN T8")
        ' Serial 42 goes out as "T42", so serials are zero-padded to three digits ("042") before
        ' the leading 0 is cut to T.
        Check("serial numbers keep their leading zeros",
            ClassQsoContentGenerator.ContestExchangeText(
                New QsoPersona With {.Callsign = "K1ZZ", .SerialGiven = 42, .CutNumberStyle = 1, .SendsEnnRst = False},
                ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "wpx"), True) = "5NN T42")
        ' The leading-zero habit: a share of operators put the 0 in front of a
        ' single-digit zone, by tier. RollZoneLeadingZero rolls it seeded.
        Check("leading-zero shares by tier: 5 / 10 / 20 %",
            ClassQsoContentGenerator.ZoneLeadingZeroShare(1) = 0.05 AndAlso
            ClassQsoContentGenerator.ZoneLeadingZeroShare(2) = 0.1 AndAlso
            ClassQsoContentGenerator.ZoneLeadingZeroShare(0) = 0.2)
        ' One hit counter per tier, indexed 0 to 2 to match the loop below.
        Dim oZeroHits(2) As Integer
        For iCount As Integer = 0 To 19999
            ' Builds 20000 distinct calls: the digit is iCount Mod 10, and three letters come from
            ' iCount \ 10 read in base 26 (\ binds tighter than Mod).
            Dim sCall As String = $"K{iCount Mod 10}{ChrW(65 + iCount \ 10 Mod 26)}{ChrW(65 + iCount \ 260 Mod 26)}{ChrW(65 + iCount \ 6760 Mod 26)}"
            For iTier As Integer = 0 To 2
                If ClassQsoContentGenerator.RollZoneLeadingZero(sCall, iTier) Then oZeroHits(iTier) += 1
            Next
        Next
        ' Dividing hits by 200 gives a percentage of 20000 rolls. The tolerances are 1.5, 1.0 and
        ' 1.2 points around the shares of 20, 5 and 10 %.
        Check($"leading-zero roll hits its share (tier 0 {oZeroHits(0) / 200:0.0} %, tier 1 {oZeroHits(1) / 200:0.0} %, tier 2 {oZeroHits(2) / 200:0.0} %)",
            Math.Abs(oZeroHits(0) / 20000 - 0.2) < 0.015 AndAlso
            Math.Abs(oZeroHits(1) / 20000 - 0.05) < 0.01 AndAlso
            Math.Abs(oZeroHits(2) / 20000 - 0.1) < 0.012)
        ' Fifty repeats with upper and lower case of one call must agree, so the roll is seeded
        ' from the call case-insensitively, not from a shared random source.
        Check("the leading-zero habit is the op's own (same call, same habit)",
            Enumerable.Range(0, 50).All(Function(n) ClassQsoContentGenerator.RollZoneLeadingZero("V47T", 1) =
                ClassQsoContentGenerator.RollZoneLeadingZero("v47t", 1)))
        ' A zone sent where an HQ society belongs is an exchange error, and
        ' zone entries never count as headquarters multipliers.
        Check("a zone logged for an HQ station is an exchange error",
            Not ClassContestDefinition.FieldMatches("28", "DARC", oIaruContest.Field1Numeric))
        ' HqMultiplierKey returns an empty key for zones, including cut forms such as "A4" and
        ' "TA4", so they never enter the HQ count.
        Check("IARU zone entries are no HQ multiplier",
            ClassIaruHqService.HqMultiplierKey("A4") = "" AndAlso
            ClassIaruHqService.HqMultiplierKey("TA4") = "" AndAlso
            ClassIaruHqService.HqMultiplierKey("28") = "")
        ' Keys are trimmed and upper-cased, so " darc " and "DARC" count as one multiplier.
        Check("IARU society and office codes are HQ multipliers",
            ClassIaruHqService.HqMultiplierKey(" darc ") = "DARC" AndAlso
            ClassIaruHqService.HqMultiplierKey("R1") = "R1")
        ' An IARU log counts zones and HQ codes alike as multipliers; the
        ' distinct headquarters are also reported on their own.
        Dim oScorer As New ClassContestScorer(oIaruContest)
        ' Five QSOs with exchanges 28, 28, DARC, AC and DARC give three distinct multipliers (28,
        ' DARC, AC), two of them HQ codes.
        For Each oHqLog In {("DL1AA", "28"), ("DL2AA", "28"), ("DA0HQ", "DARC"), ("LA2RR", "AC"), ("DK0HQ", "DARC")}
            ' Every Ok flag is True and HasTruth is set, so verified totals must equal raw ones.
            ' The score 15 equals five QSOs times three multipliers.
            oScorer.AddQso(New QsoLogEntry With {.Callsign = oHqLog.Item1, .TrueCall = oHqLog.Item1,
                .OpName = oHqLog.Item2, .TrueName = oHqLog.Item2, .TimeUtc = DateTime.UtcNow, .HasTruth = True,
                .CallOk = True, .RstOk = True, .NameOk = True, .QthOk = True})
        Next
        Check("IARU counts zones and HQ codes as separate multipliers",
            oScorer.Multipliers = 3 AndAlso oScorer.HqMultipliers = 2 AndAlso
            oScorer.VerifiedHqMultipliers = 2 AndAlso oScorer.Score = 15 AndAlso oScorer.VerifiedScore = 15)
        Dim oZoneScorer As New ClassContestScorer(ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww"))
        Check("CQ WW reports no HQ multipliers", oZoneScorer.HqMultipliers = 0)
        ' HQ caller pile: in a live IARU session roughly one caller in six is
        ' an HQ station, with its real call and society; no other contest has
        ' such a pile.
        gFixtureEngine = New ClassContestArenaEngine(New ControlledRouter())
        SeedEngine(gFixtureEngine, New ContestArenaSessionConfig With {.Contest = oIaruContest,
            .Wpm = 28, .ToneHz = 600.0})
        Dim oIaruPile = Enumerable.Range(0, 3000).Select(AddressOf CreatePersona).ToList()
        Dim oHqCallers = oIaruPile.Where(Function(p) p.IaruHqText.Length > 0).ToList()
        Dim dHqShare As Double = oHqCallers.Count / oIaruPile.Count
        ' The bounds 13 % to 20.5 % bracket 1/6 (about 16.7 %) over 3000 draws.
        Check($"IARU pile is about 1 in 6 HQ callers ({dHqShare:P1})", dHqShare > 0.13 AndAlso dHqShare < 0.205)
        gFixtureFail = ""
        Check("IARU HQ callers carry their real call and society", oHqCallers.All(AddressOf MatchesSociety))
        ' The same engine is re-seeded with the "cqww" contest, so the pile check below runs
        ' against that session, not the earlier one.
        SeedEngine(gFixtureEngine, New ContestArenaSessionConfig With {
            .Contest = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww"), .Wpm = 28,
            .ToneHz = 600.0})
        Check("CQ WW pile has no HQ callers", Enumerable.Range(0, 300).All(AddressOf HasEmptyIaruHq))
        ' EndFixture runs only after both seedings, closing the single engine shared by the two
        ' pile checks.
        EndFixture(gFixtureEngine)
    End Sub

End Module
End Namespace
