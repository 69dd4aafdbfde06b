' Regression checks for the contest arena's MY STATION auto-fill and for the RDXC and IOTA contest
' rules, each result passed as a boolean with a description to Check. Private members of
' FormContestArena are reached through reflection or InvokePrivate. The RDXC and IOTA tests follow
' the same path: confirm the country data is loaded, parse a sample and the bundled reference
' list, check per-call lookups, exchange text and grading, and score a small log. They end by
' drawing many callers from a seeded arena engine, checking the share of special callers and what
' each one carries, then closing the engine with EndFixture.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Threading

Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>
    ''' Calls into the form by name, so renaming MaybeFillMyStationField, SetStationPanelExpanded,
    ''' ApplyStyleUi or OwnCwtNonMemberExchange breaks this test at run time rather than at compile
    ''' time.
    ''' </summary>
    Private Sub TestMyStationAutoFill()
        ' the default contest exchange -- zone, member number, ... -- follows
        ' the call in MY STATION, next to any looked-up value, and never over
        ' what is typed
        Dim defs = ClassContestDefinition.BuiltIns()
        ' Single throws unless exactly one built-in definition has this id, so a missing or
        ' duplicated CWT entry fails here.
        Dim contest = defs.Single(Function(c) c.Id = "cwt")
        ' Only a non-member word counts as the delivered exchange, and it comes back upper-cased:
        ' "dl" gives "DL", while the numeric member number "1234" gives "".
        Check("CWT non-member word counts as the delivered exchange",
              New ContestArenaSessionConfig() With {.Contest = contest,
                                                    .MyNumber = "dl"}.UserExchangeWord = "DL" AndAlso
              New ContestArenaSessionConfig() With {.Contest = contest,
                                                    .MyNumber = "1234"}.UserExchangeWord = "")

        ' our own CWT non-member word: the main DXCC prefix of the call
        Dim cwtMethod = GetType(FormContestArena).GetMethod(
            "OwnCwtNonMemberExchange",
            Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
        ' OwnCwtNonMemberExchange is a private Shared method, so it is invoked with Nothing as the
        ' target and the result is converted with CStr.
        Dim nonMember As Func(Of String, String) =
            Function(c) CStr(cwtMethod.Invoke(Nothing, New Object() {c}))
        ' The word is the entity's main prefix, not the call's own leading letters: HQ9Y yields
        ' "HR", not "HQ".
        Check("own CWT non-member exchange is the main DXCC prefix",
              nonMember("DL2CC") = "DL" AndAlso
              nonMember("G4ABC") = "G" AndAlso
              nonMember("HQ9Y") = "HR")

        ' Constructing a Windows Forms form can install its own synchronization context on the
        ' test thread, so the current one is saved here and restored in Finally for the tests that
        ' follow.
        Dim oldContext = SynchronizationContext.Current
        Try
            Using arena As New FormContestArena()
                ' The arguments are the text box, the exchange key, the newly looked-up value, and
                ' the value the previous call supplied for that field.
                Dim typedFill As Action(Of TextBox, String, String, String) =
                    Sub(box, key, value, previous) InvokePrivate(arena, "MaybeFillMyStationField", box, key, value, previous)
                ' Sets up the case where the field still shows the value supplied earlier, 14, so
                ' the new default 15 is allowed to replace it.
                arena.TxtMyZone.Text = "14"
                typedFill(arena.TxtMyZone, "ZONE", "15", "14")
                Check("a default zone follows the call",
                       arena.TxtMyZone.Text = "15")
                ' The box now shows 15, put there by the fill, so the next call's value of 5
                ' replaces it even though the previous argument is still 14.
                typedFill(arena.TxtMyZone, "ZONE", "5", "14")
                Check("a looked-up zone follows the next call",
                       arena.TxtMyZone.Text = "5")
                ' Unlike 15, the value 16 is set directly rather than by a fill, so the following
                ' call must leave it alone.
                arena.TxtMyZone.Text = "16"
                typedFill(arena.TxtMyZone, "ZONE", "14", "14")
                Check("a typed zone is never overwritten",
                       arena.TxtMyZone.Text = "16")
                ' An empty box counts as untyped, so the member number is filled regardless of the
                ' previous value "1".
                arena.TxtMyNumber.Text = ""
                typedFill(arena.TxtMyNumber, "NR-CWOPS", "1234", "1")
                Check("an empty member number is filled",
                       arena.TxtMyNumber.Text = "1234")
                ' a collapsed MY STATION keeps exactly the fields it has shown:
                ' a header must never lose the field the style keeps visible
                InvokePrivate(arena, "SetStationPanelExpanded", False)
                ' Collapsing the panel first and then reapplying the style exercises the collapsed
                ' layout, where labels are most likely to drift out of step with their boxes.
                InvokePrivate(arena, "ApplyStyleUi")
                ' Each label is compared only with its own box, so the check passes both when a
                ' pair is shown and when it is hidden, but not when they differ.
                Check("MY STATION headers keep their fields' visibility",
                      IntendedVisible(arena.LblMyZone) = IntendedVisible(arena.TxtMyZone) AndAlso
                      IntendedVisible(arena.LblMyItu) = IntendedVisible(arena.TxtMyItu) AndAlso
                      IntendedVisible(arena.LblMyNumber) = IntendedVisible(arena.TxtMyNumber))
            End Using
        Finally
            ' Runs even if a Check call or the form constructor throws, so a failure here does not
            ' leave the form's context on the thread.
            SynchronizationContext.SetSynchronizationContext(oldContext)
        End Try
    End Sub

    ''' <summary>
    ''' The oblast, Russian-call and points checks below all expect results that depend on resolving
    ''' calls, so a missing country file is reported first as its own failure.
    ''' </summary>
    Private Sub TestRdxc()
        Check("RDXC test precondition: cty.dat is loaded",
              ClassCtyDat.Instance.Resolve("UA3AB").Resolved)

        ' the regions table comes from the RDXC info page, straight from the
        ' HTML
        Dim infoPage =
            "<div class=""t431__data-part1"" style=""display: none"">Name;Abbr;" &
            "Px;Sx;CQ;ITU;Cont;Lat;Lon;Sunrise;Sunset</div> " &
            "<div class=""t431__data-part2"" style=""display: none"">Saint " &
            "Petersburg;SP;R1;A,B,F,L,M;16;29;EU;59.6;30.3;4:23;15:53" & Chr(10) &
            "Moscow city;MA;R2,3,5;A,B,C;16;29;EU;55.5;38.2;3:49;15:23" & Chr(10) &
            "Moskovskaya obl.;MO;R3,5;F;16;29;EU;55.5;38.2;3:49;15:23</div>"
        ' The header sits in one hidden div and the rows in another; the check expects the
        ' extracted table to start with the header and also contain a row, so both parts are
        ' joined.
        Dim table = ClassRdxcService.ExtractTableFromPage(infoPage)
        Check("RDXC regions table is found in the info page",
              table.StartsWith("Name;Abbr;Px;Sx;") AndAlso
              table.Contains("Moscow city;MA;R2,3,5;A,B,C"))
        ' The sample holds only three regions, so it parses but is marked invalid; a table is
        ' accepted only when it is complete, as the 94-row bundled one is.
        Check("a short regions table is rejected",
              Not ClassRdxcService.ParseTable(table).IsValid)

        ' the bundled table is complete: 94 rows
        Dim region = ClassRdxcService.ParseTable(
            File.ReadAllText(ClassRdxcService.BundledPath))
        ' Codes must contain "MA", which the oblast lookups below rely on.
        Check("bundled RDXC regions table is complete",
              region.IsValid AndAlso region.Rows = 94 AndAlso
              region.Codes.Contains("MA"))

        ' the oblast from the call: it comes from the call's region digit and
        ' letters
        Dim oblastOf As Func(Of String, String) =
            Function(c) ClassRdxcService.OblastOf(c, region)
        ' Using the sample rows: R3FA has region digit 3 and first letter F, which matches the
        ' Moskovskaya obl. row (Px 3, Sx F), giving MO. A portable suffix such as /9 moves the
        ' lookup to that digit, so UA3AB/9 gives CB rather than MA.
        Check("RDXC oblast from the call",
              oblastOf("UA3AB") = "MA" AndAlso
              oblastOf("RA3DXX") = "MO" AndAlso
              oblastOf("R3FA") = "MO" AndAlso
              oblastOf("UA2FAA") = "KA" AndAlso
              oblastOf("RA2AA") = "MA" AndAlso
              oblastOf("RA9CXX") = "SV" AndAlso
              oblastOf("UA0LDE") = "PK" AndAlso
              oblastOf("RI1FJ") = "FJ" AndAlso
              oblastOf("RI1ANC") = "AN" AndAlso
              oblastOf("RK6YYA") = "AD" AndAlso
              oblastOf("UA3AB/9") = "CB")
        ' An unlisted digit and letter pair such as 1 and E gives "", and non-Russian calls give
        ' "" without any table match.
        Check("no oblast for unlisted letters or non-Russian calls",
              oblastOf("UA1EAA") = "" AndAlso oblastOf("DL2CC") = "" AndAlso
              oblastOf("UR5ABC") = "")
        ' 4L2M is included as a call whose shape is not a Russian prefix and must still be
        ' rejected.
        Check("Russian stations by call",
              ClassRdxcService.IsRussianCall("UA3AB") AndAlso
              ClassRdxcService.IsRussianCall("RA9CXX") AndAlso
              ClassRdxcService.IsRussianCall("UA2FAA") AndAlso
              ClassRdxcService.IsRussianCall("RI1ANC") AndAlso
              Not ClassRdxcService.IsRussianCall("UR5ABC") AndAlso
              Not ClassRdxcService.IsRussianCall("DL2CC") AndAlso
              Not ClassRdxcService.IsRussianCall("4L2M"))

        ' the QSO points by the pair of calls, for a non-Russian and for a
        ' Russian user
        Check("RDXC points: non-Russian user",
              ClassRdxcService.QsoPoints("DL2CC", "UA3AB") = 10 AndAlso
              ClassRdxcService.QsoPoints("DL2CC", "DK0HQ") = 2 AndAlso
              ClassRdxcService.QsoPoints("DL2CC", "G4ABC") = 3 AndAlso
              ClassRdxcService.QsoPoints("DL2CC", "W1AW") = 5)
        ' The same partner can score differently by user: W1AW is 5 for both, while DL2CC scores 3
        ' for a Russian user.
        Check("RDXC points: Russian user",
              ClassRdxcService.QsoPoints("UA3AB", "RA3DXX") = 2 AndAlso
              ClassRdxcService.QsoPoints("UA3AB", "RA9CXX") = 5 AndAlso
              ClassRdxcService.QsoPoints("UA3AB", "DL2CC") = 3 AndAlso
              ClassRdxcService.QsoPoints("UA3AB", "W1AW") = 5)

        ' the base exchange is RS and the oblast or the serial; a Russian
        ' caller sends its oblast, the others a serial
        Dim defs = ClassContestDefinition.BuiltIns()
        Dim def = defs.Single(Function(c) c.Id = "rdxc")
        ' Serial 42 with cut-number style 1 is sent as T42, which is the zero-padded 042 with the
        ' leading zero cut to T.
        Dim russianOp As New QsoPersona() With {.Callsign = "UA3AB", .RdxcOblast = "MA",
                                                .SerialGiven = 42,
                                                .CutNumberStyle = 1, .SendsEnnRst = False}
        Dim foreignOp As New QsoPersona() With {.Callsign = "G4ABC", .SerialGiven = 42,
                                                .CutNumberStyle = 1, .SendsEnnRst = False}
        ' The Russian persona carries an oblast and sends it instead of the serial; the foreign
        ' one has none and falls back to the cut serial. The RST appears as 5NN in both.
        Check("RDXC Russian caller sends its oblast, others a serial",
              ClassQsoContentGenerator.ContestExchangeText(russianOp, def, True) = "5NN MA" AndAlso
              ClassQsoContentGenerator.ContestExchangeText(foreignOp, def, True) = "5NN T42")
        ' The expected value is plain: the oblast text, or the serial as digits without cut
        ' letters, so grading must map T42 back to 42.
        Check("RDXC truth is the oblast or the serial",
              def.ExpectedField1(russianOp) = "MA" AndAlso
              def.ExpectedField1(foreignOp) = "42")

        ' the serial grades with the cut numbers
        Check("RDXC serial grades with cut numbers",
              ClassContestDefinition.FieldMatches("T42", "42", def.Field1Numeric))

        ' personalized macros: {MYRDX} -- the oblast for a Russian station,
        ' the serial for everyone else -- and the exchange after RST
        Dim rdxcMacros = New QsoMacroContext() With {.ExchangeTemplate = def.SentExchangeTemplate,
                                                     .SentRst = "599", .SerialNumber = 7,
                                                     .MyOblast = "SP"}
        ' Same context without MyOblast, so {MYRDX} falls back to the serial: 7 is padded to 007
        ' and cut to TT7.
        Dim rdxcStudent = New QsoMacroContext() With {.ExchangeTemplate = def.SentExchangeTemplate,
                                                      .SentRst = "599", .SerialNumber = 7}
        ' 599 becomes 5NN through the exchange template, giving "5NN SP" with an oblast and "5NN
        ' TT7" without one.
        Check("RDXC {MYRDX}: oblast for a Russian station, serial for everyone else",
              ClassCwMessageMacros.ExpandMacros("{EXCH}", rdxcMacros).Text = "5NN SP" AndAlso
              ClassCwMessageMacros.ExpandMacros("{EXCH}", rdxcStudent).Text = "5NN TT7")

        ' a Russian user's own oblast is the part of the exchange he
        ' delivers -- empty for everyone else
        Check("RDXC Russian user's oblast counts as the delivered exchange",
              New ContestArenaSessionConfig() With {.Contest = def, .MyCall = "UA3AB",
                                                    .MyOblast = "MA"}.UserExchangeWord = "MA" AndAlso
              New ContestArenaSessionConfig() With {.Contest = def, .MyCall = "DL2CC",
                                                    .MyOblast = "MA"}.UserExchangeWord = "")

        ' RDXC score is RDXC points x (countries + oblasts)
        Dim scorerRdxc As New ClassContestScorer(def) With {.MyCall = "DL2CC"}
        ' Each pair is a call and the exchange received from it, stored in OpName; the three
        ' Russian oblasts count as multipliers, and the remaining 4 of the 7 are countries.
        For Each entry In {("UA3AB", "MA"), ("RA3DXX", "MO"), ("UA2FAA", "KA"),
                           ("G4ABC", "42"), ("DK0HQ", "7")}
            ' Every OK flag is set and HasTruth is true, so no QSO is discounted and the verified
            ' score is expected to equal the raw score.
            scorerRdxc.AddQso(New QsoLogEntry With {.Callsign = entry.Item1,
                .TrueCall = entry.Item1, .OpName = entry.Item2, .TrueName = entry.Item2,
                .TimeUtc = Date.UtcNow, .HasTruth = True, .CallOk = True, .RstOk = True,
                .NameOk = True, .QthOk = True})
        Next
        ' points: 10 + 10 + 10 + 3 + 2 = 35, multipliers 7 of which 3 are
        ' oblasts (MA MO KA): 35 x 7 = 245
        Check("RDXC score = points x (countries + oblasts)",
              scorerRdxc.RdxcPoints = 35 AndAlso scorerRdxc.Multipliers = 7 AndAlso
              scorerRdxc.OblastMultipliers = 3 AndAlso
              scorerRdxc.Score = 245 AndAlso scorerRdxc.VerifiedScore = 245)

        ' arena run: the Russian station is about 1 in 3 callers and carries
        ' its own oblast
        Dim engine As New ClassContestArenaEngine(New ControlledRouter())
        ' The user is a non-Russian call, so the pile drawn below should mix Russian callers with
        ' others.
        SeedEngine(engine, New ContestArenaSessionConfig() With {.Contest = def,
                                                                 .MyCall = "DL2CC",
                                                                 .Wpm = 28, .ToneHz = 600.0})
        ' 1500 draws keep the share test stable: at one third the expected count is 500, and the
        ' accepted band of 0.28 to 0.39 allows 420 to 585.
        Dim pileRdxc = Enumerable.Range(0, 1500).Select(
            Function(i) engine.HandOffCallerCheat()).ToList()
        Dim rdxcCallers = pileRdxc.Where(Function(x) x.RdxcOblast.Length > 0).ToList()
        Dim shareRussian = CDbl(rdxcCallers.Count) / pileRdxc.Count
        Check(String.Format("RDXC pile is about 1 in 3 Russian ({0:P1})", shareRussian),
              shareRussian > 0.28 AndAlso shareRussian < 0.39)
        ' A caller whose oblast differs from its call's lookup passes only if ResourceSourceKnows
        ' confirms it against the caller's own source.
        Check("RDXC Russian callers are Russian with their call's oblast, or an entrant's own from its result",
              rdxcCallers.All(Function(c) ClassRdxcService.IsRussianCall(c.Callsign) AndAlso
                              (oblastOf(c.Callsign) = c.RdxcOblast OrElse ResourceSourceKnows(c, c.RdxcOblast))))
        ' Any caller without an oblast must be non-Russian, so a Russian call can never appear as
        ' a serial sender.
        Check("RDXC other callers are not Russian",
              pileRdxc.Where(Function(x) x.RdxcOblast.Length = 0).All(
                  Function(x) Not ClassRdxcService.IsRussianCall(x.Callsign)))
        ' Closes the engine fixture opened by SeedEngine before the next test seeds its own.
        EndFixture(engine)
    End Sub

    ''' <summary>
    ''' The check fails at once if the country data is not loaded, because the entity-based
    ''' reference lookups below depend on it.
    ''' </summary>
    Private Sub TestIota()
        Check("IOTA test precondition: cty.dat is loaded",
              ClassCtyDat.Instance.Resolve("G4ABC").Resolved)

        ' a 500-station file in the list's shape, with 50 island prefix rows
        Dim list As New StringBuilder("!!Order!!,Call,Name,Sect,UserText," &
                                      Chr(13) & Chr(10) & "# Last Edit,2026-07-24" & Chr(13) & Chr(10))
        ' Each row has a distinct call, an empty name and a reference, which the parser counts as
        ' a listed station, giving 500.
        For n = 1 To 500
            list.Append($"EA{n}AA,,EU004,Balearic Islands").Append(Chr(13) & Chr(10))
        Next
        ' These 50 rows carry a reference but no text after it, and the parser is expected to
        ' count them as island prefixes rather than stations.
        For i = 0 To 49
            list.Append($"Q{i:00},,AS007,").Append(Chr(13) & Chr(10))
        Next
        ' The first row has no reference and the second no trailing text, and the expected counts
        ' of 500 and 50 show that neither adds a station or a prefix.
        list.Append("CT9/HA8TA,,,").Append(Chr(13) & Chr(10)).Append("3D2/C,,OC112,").Append(Chr(13) & Chr(10))
        ' The header row and the comment row that starts with # are not counted in either total.
        Dim parsed = ClassIotaService.Parse(list.ToString())
        Check("IOTA list parses stations and island prefixes",
              parsed.IsValid AndAlso parsed.Stations.Count = 500 AndAlso
              parsed.Prefixes.Count = 50)
        ' A single station row is too short a list, so Parse marks it invalid rather than loading
        ' a near-empty list.
        Check("IOTA list rejects a short list",
              Not ClassIotaService.Parse("!!Order!!,Call,Name,Sect" & Chr(13) & Chr(10) &
                                         "G4ABC,,EU005").IsValid)

        ' the bundled list is the current 2026-017 file -- over 1,500 island
        ' stations
        Dim bundledFile = File.ReadAllText(ClassIotaService.BundledPath)
        Dim iotaBundled = ClassIotaService.Parse(bundledFile)
        ' The slug comes from the file's contents and must equal a fixed identifier, so replacing
        ' the bundled file without updating this check fails here.
        Check("bundled IOTA seed is the 2026-017 file",
              iotaBundled.IsValid AndAlso iotaBundled.Stations.Count > 1500 AndAlso
              iotaBundled.Prefixes.Count > 150 AndAlso
              ClassN1mmCallHistoryFile.SourceSlug(bundledFile) = "iota_2026-017-txt")

        ' references normalize to letters + three digits without the dash
        Check("IOTA references normalize",
              ClassIotaService.NormalizeReference(" eu-005 ") = "EU005" AndAlso
              ClassIotaService.NormalizeReference("XX123") = "" AndAlso
              ClassIotaService.NormalizeReference("EU05") = "")

        ' the service's own reference lookup
        Dim iotaRefOf As Func(Of String, String) =
            Function(c)
                ' The Boolean result is ignored; s starts empty and stays "" when no reference is
                ' found, which the World checks rely on.
                Dim s = ""
                ClassIotaService.TryGetReference(c, s)
                Return s
            End Function
        ' Covers the three lookup paths in order: a call listed by name, a prefix row (G4, M5,
        ' JH1), and a whole entity (KH6 gives OC019, EA8 gives AF004).
        Check("island stations by listed call, prefix and entity",
              iotaRefOf("2E0CVN") = "EU005" AndAlso
              iotaRefOf("G4ABC") = "EU005" AndAlso
              iotaRefOf("M5ABC") = "EU005" AndAlso
              iotaRefOf("JH1ABC") = "AS007" AndAlso
              iotaRefOf("KH6ABC") = "OC019" AndAlso
              iotaRefOf("EA8ABC") = "AF004")
        ' Mainland calls get "" rather than a reference, which marks them as World stations.
        Check("mainland stations are World stations",
              iotaRefOf("DL2CC") = "" AndAlso iotaRefOf("K1ABC") = "" AndAlso
              iotaRefOf("I1ABC") = "")

        ' Russia and Belarus do not count
        Check("Russia and Belarus do not count",
              ClassIotaService.IsExcludedCall("UA3AB") AndAlso
              ClassIotaService.IsExcludedCall("EW1AA") AndAlso
              Not ClassIotaService.IsExcludedCall("DL2CC"))

        ' definition: WPX exchange, always CQ TEST, unique references
        Dim defs = ClassContestDefinition.BuiltIns()
        ' The islander carries EU004 and the World operator carries no reference; both send serial
        ' 42.
        Dim iotaDef = defs.Single(Function(c) c.Id = "iota")
        Dim islander As New QsoPersona() With {.Callsign = "EA6AA", .SerialGiven = 42,
                                               .IotaRef = "EU004",
                                               .CutNumberStyle = 1, .SendsEnnRst = False}
        Dim worldOp As New QsoPersona() With {.Callsign = "DL1AA", .SerialGiven = 42,
                                              .CutNumberStyle = 1, .SendsEnnRst = False}
        ' The island reference is appended after the cut serial; a World station sends only RST
        ' and serial.
        Check("IOTA island station adds its reference",
              ClassQsoContentGenerator.ContestExchangeText(islander, iotaDef, True) =
                  "5NN T42 EU004" AndAlso
              ClassQsoContentGenerator.ContestExchangeText(worldOp, iotaDef, True) =
                  "5NN T42")
        ' Field 1 holds the serial as plain digits, and field 2 holds the reference, or "" for a
        ' World station.
        Check("IOTA truth: serial + reference (none for World)",
              iotaDef.ExpectedField1(islander) = "42" AndAlso
              iotaDef.ExpectedField2(islander) = "EU004" AndAlso
              iotaDef.ExpectedField2(worldOp) = "")
        ' Empty must match empty so that World QSOs are graded correct, while a different number
        ' in the same group must still fail.
        Check("IOTA reference grades with or without the dash",
              ClassContestDefinition.FieldMatches("EU-004", "EU004",
                  iotaDef.Field2Numeric) AndAlso
              ClassContestDefinition.FieldMatches("", "", iotaDef.Field2Numeric) AndAlso
              Not ClassContestDefinition.FieldMatches("EU005", "EU004",
                  iotaDef.Field2Numeric))
        ' Only the first key of the default set is checked, and its message must begin with CQ
        ' TEST.
        Check("IOTA default CQ is CQ TEST",
              ClassCwMessageMacros.GetDefaultKeySet(
                  QsoStyleDefinition.FromContest(iotaDef),
                  True).Keys(0).Message.StartsWith("CQ TEST"))

        ' the score: (15 per island + 2 per World) x references
        Dim scorerIota As New ClassContestScorer(iotaDef)
        ' points: 15 + 15 + 15 + 2 = 47 (Russia does not count), references
        ' EU004 AS007 = 2
        For Each entry In {("EA6AA", "EU004"), ("EA6BB", "EU004"), ("JA1AA", "AS007"),
                           ("DL1AA", ""), ("UA3AB", "")}
            ' The reference is logged as the Qth and the serial as the name; UA3AB, being
            ' excluded, adds neither points nor a reference.
            scorerIota.AddQso(New QsoLogEntry With {.Callsign = entry.Item1,
                .TrueCall = entry.Item1, .OpName = "1", .TrueName = "1",
                .Qth = entry.Item2, .TrueQth = entry.Item2,
                .TimeUtc = Date.UtcNow, .HasTruth = True, .CallOk = True, .RstOk = True,
                .NameOk = True, .QthOk = True})
        Next
        ' The two EU004 QSOs share one multiplier, so references are counted once each: 47 × 2 =
        ' 94.
        Check("IOTA score = (15 per island + 2 per World) x references",
              scorerIota.IotaPoints = 47 AndAlso scorerIota.Multipliers = 2 AndAlso
              scorerIota.Score = 94 AndAlso scorerIota.VerifiedScore = 94)

        ' arena run: about 1 in 4 island callers carries its reference, the
        ' others are World
        Dim engine As New ClassContestArenaEngine(New ControlledRouter())
        ' The session has a mainland user, so the pile mixes island callers with World callers.
        SeedEngine(engine, New ContestArenaSessionConfig() With {.Contest = iotaDef,
                                                                 .MyCall = "DL2CC",
                                                                 .Wpm = 28, .ToneHz = 600.0})
        ' At one in four the expected count is 300 of 1200, and the band 0.2 to 0.31 accepts 240
        ' to 372.
        Dim pileIota = Enumerable.Range(0, 1200).Select(
            Function(i) engine.HandOffCallerCheat()).ToList()
        Dim islanders = pileIota.Where(Function(c) c.IotaRef.Length > 0).ToList()
        Dim shareIsland = CDbl(islanders.Count) / pileIota.Count
        Check(String.Format("IOTA pile is about 1 in 4 island stations ({0:P1})", shareIsland),
              shareIsland > 0.2 AndAlso shareIsland < 0.31)
        ' An island caller passes when its call's own lookup gives the same reference, or when
        ' ResourceSourceKnows confirms the reference from the caller's source.
        Check("IOTA island callers carry their listed reference, or an unlisted entrant its result's",
              islanders.All(Function(c) iotaRefOf(c.Callsign) = c.IotaRef OrElse ResourceSourceKnows(c, c.IotaRef)))
        ' World callers must have no reference by lookup either, and the pile must never draw a
        ' Russian or Belarusian call.
        Check("IOTA World callers are neither island nor Russia/Belarus",
              pileIota.Where(Function(x) x.IotaRef.Length = 0).All(
                  Function(x) iotaRefOf(x.Callsign) = "" AndAlso
                              Not ClassIotaService.IsExcludedCall(x.Callsign)))
        ' Releases the IOTA engine fixture, mirroring the RDXC test's close.
        EndFixture(engine)
    End Sub

End Module
End Namespace
