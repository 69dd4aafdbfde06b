Namespace CW1
    Partial Module TestDxArenaRegression

        Private Sub TestVhfPoolAndDistance()
            Dim fixture As New ArenaFixture3()

            '-----------------------------
            '1. The pool near the home locator comes from the published robot logs:
            '   any contest edition that has published results, the newest one on top -
            '   and one whose results were not published yet does not end up in the pool
            '   (otherwise I could never work that station).
            Dim top = ClassVhfLocatorService.ParseRobotContestList(
                "<table><tr><td>2026 Marconi VHF Contest</td>" &
                "<td><a href=""../v_part/prg_list.php?reset=1&start=1&master_v_part_cont_id=88&master_v_part_vw=v_upld"">Participants</a></td></tr>" &
                "<tr><td>2025 Marconi VHF Contest</td>" &
                "<td><a href=""prg_xcsv.php?cont_id=77"">CSV Export</a></td>" &
                "<td><a href=""prg_resultstable.php?cont_id=77"">Results Table</a></td></tr>" &
                "<tr><td>2025 IARU Reg. 1 145 MHz Contest</td>" &
                "<td><a href=""prg_resultstable.php?cont_id=75"">Results Table</a></td></tr>" &
                "<tr><td>2024 Marconi VHF Contest</td>" &
                "<td><a href=""prg_resultstable.php?cont_id=66"">Results Table</a></td></tr></table>")
            ' The 2026 row has only a Participants link, so it has no published results and is
            ' skipped. The IARU row is a different contest. Of the Marconi rows, 77 (2025) is
            ' newer than 66 (2024).
            Check($"VHF pool, robot contest list: the newest Marconi with published results, " &
                  $"not the September contest ({top})",
                  top.HasValue AndAlso top.Value.Item1 = 77 AndAlso top.Value.Item2 = 2025)

            '-----------------------------
            '2. From the stations table the pool takes the call, the WWL locator, the
            '   cross-checked QSO count and the part_id of the QSO list; a participant
            '   without a published QSO list is negligible.
            Dim qsosCell = Function(p As Integer) String.Format(
                "<td><a href=""../v_qsos/prg_list.php?reset=1&start=1&master_v_qsos_part_id=" &
                "{0}&master_v_qsos_vw=v_part"">QSOs</a></td>", p)
            ' The DR7Q cell holds line breaks inside the tag, and the locator jn77wm is lower
            ' case. Both must still parse. The CHECKLOG row has no QSOs link and must be dropped.
            Dim logs = ClassVhfLocatorService.ParseRobotParticipants(
                "<table><tr><th>Section</th><th>Rank</th><th>Call</th><th>WWL</th>" &
                "<th>Claimed score</th><th>Claimed QSOs</th><th>Cross checked score</th>" &
                "<th>Cross checked QSOs</th><th>QSOs</th></tr>" &
                "<tr><td>MO 145 MHz</td><td>1</td><td" & vbLf &
                "   >" & vbLf &
                "   DR7Q</td><td>JN48EQ</td><td>567098</td><td>1251</td><td>550841</td><td>1217</td>" &
                qsosCell(83796) & "</tr>" &
                "<tr><td></td><td>2</td><td>OE/HA9QZX</td><td>jn77wm</td><td>1</td><td>338</td><td>1</td><td>338</td>" &
                qsosCell(84000) & "</tr>" &
                "<tr><td>CHECKLOG</td><td></td><td>DL0XX</td><td>JO40AA</td><td>0</td><td>10</td><td></td><td></td><td></td></tr></table>")
            ' Qsos has to be the cross-checked 1217, not the claimed 1251.
            Check($"VHF pool, robot participants: call, WWL, cross-checked QSOs, part_id; " &
                  $"an entry without a published QSO list left out ({String.Join("; ", logs.Select(Function(p) $"{p.Callsign} {p.Locator} {p.Qsos} {p.PartId}"))})",
                  logs.Count = 2 AndAlso logs(0).Callsign = "DR7Q" AndAlso logs(0).Locator = "JN48EQ" AndAlso
                  logs(0).Qsos = 1217 AndAlso logs(0).PartId = 83796 AndAlso
                  logs(1).Callsign = "OE/HA9QZX" AndAlso logs(1).Locator = "JN77WM")

            '-----------------------------
            '3. The call and the locator are extracted from the QSO table (the RX Call
            '   and RX WWL columns), everything else - TX/RX number, mode - has to
            '   crumble away.
            Dim qsoTable As List(Of ClassVhfLocatorService.VhfStation) =
                ClassVhfLocatorService.ParseRobotQsos(
                "<table><tr><th>Timestamp</th><th>RX Call</th><th>TX RST</th><th>TX Nr.</th>" &
                "<th>RX RST</th><th>RX Nr.</th><th>RX WWL</th><th>Mode</th></tr>" &
                "<tr><td>2025-09-06 14:00</td><td" & vbLf &
                "   >" & vbLf &
                "   DL9QK</td><td>59</td><td>1</td><td>59</td><td>1</td><td>JO31MC</td><td>SSB/SSB</td></tr>" &
                "<tr><td>2025-09-06 14:01</td><td>PA9QY</td><td>59</td><td>3</td><td>59</td><td>1</td><td>JO32LR</td><td>CW/CW</td></tr></table>")
            ' RX Call and RX WWL are picked by header. The RST, serial and mode columns sit
            ' between them and must not leak into the result.
            Check($"VHF pool, a robot QSO list: the worked calls with their locators " &
                  $"({String.Join("; ", qsoTable.Select(Function(w) $"{w.Callsign} {w.Locator}"))})",
                  qsoTable.Count = 2 AndAlso qsoTable(0).Callsign = "DL9QK" AndAlso qsoTable(0).Locator = "JO31MC" AndAlso
                  qsoTable(1).Callsign = "PA9QY")

            '-----------------------------
            '4. A logger is chosen by distance, not by weighted draw: the biggest log
            '   covering the MY LOC wins, geographically far stations fall out before a
            '   smaller station can be picked (whose weighted draw would land on them by
            '   some percentage).
            fixture.Logs = New List(Of ClassVhfLocatorService.RobotLog) From {
                New ClassVhfLocatorService.RobotLog With {.Callsign = "DR7Q", .Locator = "JN48EQ", .Qsos = 1217, .PartId = 1},
                New ClassVhfLocatorService.RobotLog With {.Callsign = "DK0QZ", .Locator = "JN48RN", .Qsos = 380, .PartId = 2},
                New ClassVhfLocatorService.RobotLog With {.Callsign = "G9Q", .Locator = "JO01JA", .Qsos = 536, .PartId = 3},
                New ClassVhfLocatorService.RobotLog With {.Callsign = "OM9QZZ", .Locator = "JN88NG", .Qsos = 533, .PartId = 4},
                New ClassVhfLocatorService.RobotLog With {.Callsign = "DL1SMALL", .Locator = "JN48WM", .Qsos = 150, .PartId = 5}}
            Dim callFor As Func(Of String, String) = AddressOf fixture.ChooseCall
            ' An empty locator falls back to the biggest log, DR7Q. With only logs under 200 QSOs
            ' left, ChooseLog returns Nothing rather than picking DL1SMALL, even though it is
            ' nearest.
            Check($"VHF pool, the big log near MY LOC: JN48WM {callFor("JN48WM")}, " &
                  $"IO91WM {callFor("IO91WM")}, JN88EF {callFor("JN88EF")}, " &
                  $"no locator {callFor("")}; a small log never",
                  callFor("JN48WM") = "DR7Q" AndAlso callFor("IO91WM") = "G9Q" AndAlso
                  callFor("JN88EF") = "OM9QZZ" AndAlso callFor("") = "DR7Q" AndAlso
                  ClassVhfLocatorService.ChooseLog(fixture.Logs.Where(Function(l) l.Qsos < 200), "JN48WM") Is Nothing)

            '-----------------------------
            '5. The signal by distance is linear: full strength to 50 km, half way 13 dB,
            '   S3 floor from 1000 km; a level shift moves the middle of the range by
            '   that many dB, never past full strength or the floor.
            Dim level = Function(km As Double, st As Double) ClassArenaPropagation.VhfLevelDb(km, st)
            ' Linear from 0 dB at 50 km to -26 dB at 1000 km, so the midpoint (50 + 1000) / 2 =
            ' 525 km gives -13 dB. A +5 shift there gives -8 dB. At 30 km or 1400 km the shift
            ' cannot leave the 0 / -26 clamp.
            Check($"VHF signal by distance: full strength to 50 km, S3 floor at 1000 km, " &
                  $"half way -13 dB ({level(30.0, 0.0):0.0} / " &
                  $"{level(525.0, 0.0):0.0} / {level(1000.0, 0.0):0.0} / " &
                  $"{level(1400.0, 0.0):0.0} dB)",
                  level(30.0, 0.0) = 0.0 AndAlso
                  Math.Abs(level(525.0, 0.0) + 13.0) < 0.01 AndAlso
                  level(1000.0, 0.0) = -26.0 AndAlso
                  level(1400.0, 0.0) = -26.0 AndAlso
                  level(30.0, 5.0) = 0.0 AndAlso
                  level(1000.0, -5.0) = -26.0 AndAlso
                  Math.Abs(level(525.0, 5.0) + 8.0) < 0.01)

            '-----------------------------
            '6. The caller level: strongest at first, then attenuation by distance, the
            '   right to a call follows by distance as well; with no locator the old roll
            '   decides.
            Dim vhf = ClassContestDefinition.BuiltIns().Single(Function(c) c.Kind = ContestExchangeKind.VhfLocator)
            ' The router completes every exchange normally, so any difference between callers
            ' comes from the level and the pool, not from the exchange.
            fixture.Engine = New ClassContestArenaEngine(New ControlledRouter() With {.CompleteNormally = True})
            Dim cfg As New ContestArenaSessionConfig With {.Contest = vhf, .Style = QsoStyleDefinition.FromContest(vhf),
                                                           .MyCall = "DL9QQ", .MyLocator = "JN48WM"}
            ' The engine is seeded before the Try, so EndFixture in the Finally always has a
            ' seeded engine to end.
            SeedEngine(fixture.Engine, cfg)
            Try
                Dim driver As New ArenaSessionDriver()
                driver.Fixture = fixture
                driver.NearPersona = New QsoPersona With {.Callsign = "DK0QZ", .Locator = "JN48RN"}
                driver.FarPersona = New QsoPersona With {.Callsign = "SP9QZX", .Locator = "JO90PP"}
                ' The level is rolled, so 50 samples are taken on each side. Comparing the
                ' quietest near sample with the loudest far sample proves the two ranges never
                ' overlap.
                Dim nearLevels = Enumerable.Range(0, 50).Select(New Func(Of Integer, Double)(AddressOf driver.NearLevel)).ToList()
                ' .Value assumes a result, so the far persona must carry a locator. Only personas
                ' without a locator get no result.
                Dim omax = driver.Fixture.Engine.VhfCallerLevel(driver.FarPersona, False).Value
                Dim farLevels = Enumerable.Range(0, 50).Select(New Func(Of Integer, Double)(AddressOf driver.FarLevel)).ToList()
                Check($"VHF caller level: 31 km is louder than {omax.Item3} " &
                      $"({ClassQsoContentGenerator.SMeter(nearLevels.Min())} vs {ClassQsoContentGenerator.SMeter(farLevels.Max())}); " &
                      $"no locator, the usual roll",
                      nearLevels.Min() > farLevels.Max() AndAlso omax.Item3.EndsWith(" KM") AndAlso
                      Not driver.Fixture.Engine.VhfCallerLevel(New QsoPersona With {.Callsign = "DL1ABC", .Locator = ""}, False).HasValue)

                ClassVhfLocatorService.UseStationsForTests(New ClassVhfLocatorService.VhfStation() {
                    New ClassVhfLocatorService.VhfStation With {.Callsign = "UA3XYZ", .Locator = "KO85UR"},
                    New ClassVhfLocatorService.VhfStation With {.Callsign = "DL1NEAR", .Locator = "JN49AA"}})
                Dim ocalled = Enumerable.Range(0, 20).Select(New Func(Of Integer, String)(AddressOf driver.Fixture.DrawNearCaller)).ToList()
                ' With 20 draws, any single call from the out-of-range UA3XYZ fails the check.
                Check($"VHF pool: a station beyond {1000.0:0} km never calls " &
                      $"(UA3 at {ClassMaidenhead.DistanceKm("JN48WM", "KO85UR")} km)",
                      ocalled.All(Function(c) c = "DL1NEAR"))

                '-----------------------------
                '7. "Already worked": in the session log, else the rare dupe.
                ClassVhfLocatorService.UseStationsForTests(New ClassVhfLocatorService.VhfStation() {
                    New ClassVhfLocatorService.VhfStation With {.Callsign = "DL1WRK", .Locator = "JN49AA"},
                    New ClassVhfLocatorService.VhfStation With {.Callsign = "DL1NEW", .Locator = "JN49BB"}})
                ' Writing straight into the private session log marks DL1WRK as worked without
                ' running a QSO.
                GetField(Of List(Of QsoLogEntry))(driver.Fixture.Engine, "_sessionLog").Add(
                    New QsoLogEntry With {.Callsign = "DL1WRK"})
                Dim drawsAfterLog = Enumerable.Range(0, 400).Select(New Func(Of Integer, String)(AddressOf driver.Fixture.DrawCaller)).ToList()
                Dim workedDraws = drawsAfterLog.Where(Function(c) c = "DL1WRK").Count()
                ' Both stations are in range, so only the dupe rule separates them. DL1WRK must
                ' stay under 10% of draws and DL1NEW must win over 75%.
                Check($"VHF pool: a station already in the log calls again only as the rare dupe " &
                      $"({workedDraws} of 400 draws)",
                      workedDraws < 40 AndAlso drawsAfterLog.Where(Function(c) c = "DL1NEW").Count() > 300)
            Finally
                ' Nothing restores the normal pool. This runs even when a check throws.
                ClassVhfLocatorService.UseStationsForTests(Nothing)
                EndFixture(fixture.Engine)
            End Try
        End Sub

    End Module
End Namespace
