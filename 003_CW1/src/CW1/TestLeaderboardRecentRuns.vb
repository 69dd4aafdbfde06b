' Tests the leaderboard snapshot's recent-run feed and latest-activity summary, then drives the
' personal-best form's world view to check what its grid shows. A shared snapshot is built first:
' five games, each with three runs by one callsign. It is round-tripped through JSON, and the
' round-tripped copy and a second snapshot that reuses its category list serve the later checks.
' Every check throws on failure, so the returned summary is reached only when all checks pass. The
' form is filled by setting its private fields through reflection and rebuilt by invoking its
' build method, and the grid and filter combos are looked up again after every rebuild.
Imports System.Text
Imports System.Text.Json
Imports System.Threading

Namespace CW1
Module TestLeaderboardRecentRuns

    ''' <summary>
    ''' Returns a report with one PASS line per check; a failing check ends the run with an
    ''' exception named after that check.
    ''' </summary>
    Public Function RunTests() As String
        Dim sb As New StringBuilder()
        Dim pass = 0
        ' Counts and logs a check only when it holds, so the fixed "0 failed" in the summary is
        ' accurate whenever the method returns.
        Dim check = Sub(name As String, condition As Boolean)
                        If Not condition Then Throw New InvalidOperationException(name)
                        pass += 1
                        sb.AppendLine($"PASS {name}")
                    End Sub

        Dim snapshot As New CwLeaderboardSnapshot With {
            .RecentRuns = New List(Of CwLeaderboardScore)()
        }
        ' The first three games get ruleset version 2 and the last two version 1, so both versions
        ' are represented in the feed.
        For Each game In {"cwsummit", "rufzxptx", "pileup", "morsegame", "dxarena"}
            snapshot.Categories.Add(New CwLeaderboardCategory With {
                .CategoryId = game,
                .GameKey = game,
                .RulesetVersion = If({"cwsummit", "rufzxptx", "pileup"}.Contains(game), 2, 1),
                .DisplayLabel = $"{game} class"
            })
            Dim gameRuns As New List(Of CwLeaderboardScore)()
            ' Scores 1, 3, 2 give values 100, 30, 20, submitted on days 1, 3 and 2, so the best
            ' run is the oldest.
            For Each score In {1, 3, 2}
                gameRuns.Add(New CwLeaderboardScore With {
                    .SubmissionId = $"{game}{score}",
                    .CategoryId = game,
                    .Callsign = "N0CALL",
                    .ScoreValue = If(score = 1, 100, score * 10),
                    .ResultData = JsonSerializer.SerializeToElement(New Dictionary(Of String, Object)()),
                    .SubmittedAt = New Date(2026, 10, score, 12, 0, 0, DateTimeKind.Utc)
                })
            Next
            ' Older app runs may contain best rows without corresponding history rows.
            snapshot.Scores.Add(gameRuns(0))
            ' Only the first run (value 100) is a best score, while all three go into the history.
            snapshot.RecentRuns.AddRange(gameRuns)
            ' Newest first gives day 3 (30), day 2 (20), then day 1 (100), which is the order the
            ' next check expects.
            Dim results = snapshot.RecentResults(game)
            check($"{game} preserves every repeated callsign", results.Count = 3 AndAlso results.All(Function(row) row.Callsign = "N0CALL"))
            check($"{game} shows lower recent scores before the PB", results.Select(Function(row) row.ScoreValue).SequenceEqual({30.0, 20.0, 100.0}))
        Next

        Dim roundTrip = JsonSerializer.Deserialize(Of CwLeaderboardSnapshot)(JsonSerializer.Serialize(snapshot))
        ' Five games times three runs gives 15 history rows against 5 best rows.
        check("recent_runs deserializes separately from best scores", roundTrip.RecentRuns.Count = 15 AndAlso roundTrip.Scores.Count = 5)
        Dim combined = roundTrip.RecentResults("all")
        ' Pairs each row with the next and requires non-increasing submit times across the whole
        ' feed.
        check("all competitions form one chronological feed", combined.Count = 15 AndAlso combined.Zip(combined.Skip(1), Function(a, b) a.SubmittedAt >= b.SubmittedAt).All(Function(value) value))
        check("reading recent runs leaves PB scores intact", roundTrip.Scores.Count = 5 AndAlso roundTrip.Scores.All(Function(row) row.ScoreValue = 100.0))

        ' Shares the same category list object as the first snapshot, with an empty history of its
        ' own.
        Dim overflow As New CwLeaderboardSnapshot With {
            .Categories = snapshot.Categories,
            .RecentRuns = New List(Of CwLeaderboardScore)()
        }
        ' Adds 60 runs per game at one-minute steps, 300 in all.
        For Each game In overflow.Categories
            For index = 0 To 59
                overflow.RecentRuns.Add(New CwLeaderboardScore With {
                    .CategoryId = game.CategoryId,
                    .SubmissionId = $"{game.CategoryId}{index}",
                    .Callsign = "N0CALL",
                    .SubmittedAt = New Date(2026, 10, 1, 12, 0, 0, DateTimeKind.Utc).AddMinutes(index)
                })
            Next
        Next
        ' The latest 25 of 300 are minutes 55 to 59 of each of the five games, five rows per game,
        ' so all five categories appear.
        check("combined feed is the latest 25 across all games", overflow.RecentResults("all").Count = 25 AndAlso overflow.RecentResults("all").All(Function(row) row.SubmittedAt >= New Date(2026, 10, 1, 12, 55, 0, DateTimeKind.Utc)) AndAlso overflow.RecentResults("all").Select(Function(row) row.CategoryId).Distinct().Count() = 5)
        check("individual recent feed is also capped at 25", overflow.RecentResults("dxarena").Count = 25)

        ' A missing history makes the feed use the five retained best scores.
        roundTrip.RecentRuns = Nothing
        check("older snapshots fall back to retained scores", roundTrip.RecentResults("all").Count = 5)
        ' An empty but present history does not fall back, so the feed is empty.
        roundTrip.RecentRuns = New List(Of CwLeaderboardScore)()
        check("empty history stays empty", roundTrip.RecentResults("all").Count = 0)
        ' Only the ruleset-99 run is in the history, so a count of 0 shows it is excluded.
        roundTrip.Categories.Add(New CwLeaderboardCategory With {.CategoryId = "old", .GameKey = "dxarena", .RulesetVersion = 99})
        roundTrip.RecentRuns.Add(New CwLeaderboardScore With {.CategoryId = "old", .Callsign = "OLD1", .SubmittedAt = Date.UtcNow})
        check("retired rulesets never enter the feed", roundTrip.RecentResults("all").Count = 0)
        check("activity groups all games for one operator", snapshot.LatestActivity("all").Count = 1 AndAlso snapshot.LatestActivity("all")(0).Games.Count = 5)
        check("activity ignores the recent 25-run cap", overflow.LatestActivity("all").Count = 1 AndAlso overflow.LatestActivity("all")(0).Games.Count = 5)
        ' A separate activity list now sits beside the 300-run history of the overflow snapshot.
        overflow.ActivityRuns = New List(Of CwLeaderboardScore)()
        For index = 0 To 59
            overflow.ActivityRuns.Add(New CwLeaderboardScore With {
                .CategoryId = "dxarena",
                .Callsign = $"OP{index}",
                .SubmittedAt = New Date(2026, 10, 1, 12, 0, 0, DateTimeKind.Utc).AddMinutes(index)
            })
        Next
        ' Adds one operator per minute (OP0 to OP59), then the earlier snapshot's runs for the
        ' repeated callsign.
        overflow.ActivityRuns.AddRange(snapshot.RecentRuns)
        ' That callsign's day-3 run is the newest, so it leads; 25 rows rather than one shows the
        ' activity list is used in place of the history.
        check("activity summary overrides the capped run feed", overflow.LatestActivity("all").Count = 25 AndAlso overflow.LatestActivity("all")(0).Callsign = "N0CALL")
        ' After that callsign, rows 1 to 24 are OP59 down to OP36.
        check("activity counts operators and combines competitions", overflow.LatestActivity("all")(0).Games.Count = 5 AndAlso overflow.LatestActivity("all")(24).Callsign = "OP36")
        check("filtered activity counts distinct operators", overflow.LatestActivity("dxarena").Count = 25)
        check("retired rulesets stay out of activity", roundTrip.LatestActivity("all").Count = 0)

        ' Creating a form can install a Windows Forms synchronization context on this thread; the
        ' Finally restores the caller's.
        Dim previous = SynchronizationContext.Current
        Try
            Using form As New FormPersonalBest()
                Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
                GetType(FormPersonalBest).GetField("_snapshot", flags).SetValue(form, snapshot)
                ' With the reset flag set, the opening build is expected to show the
                ' all-competitions latest-activity view and ignore the stored game and class.
                GetType(FormPersonalBest).GetField("_resetWorldFiltersOnBuild", flags).SetValue(form, True)
                GetType(FormPersonalBest).GetField("_worldGame", flags).SetValue(form, "dxarena")
                GetType(FormPersonalBest).GetField("_worldCategory", flags).SetValue(form, "dxarena")
                Dim build = GetType(FormPersonalBest).GetMethod("BuildWorldUI", flags)
                build.Invoke(form, Nothing)
                Dim content = DirectCast(GetType(FormPersonalBest).GetField("PnlScrollContent", flags).GetValue(form), Control)
                ' The layout has the filter row at cell (0,0) and the grid at (0,1); the first
                ' combo selects the competition and the second selects the feed or class.
                Dim dgv = DirectCast(DirectCast(content.Controls(0), TableLayoutPanel).GetControlFromPosition(0, 1), DataGridView)
                Dim combos = DirectCast(DirectCast(content.Controls(0), TableLayoutPanel).GetControlFromPosition(0, 0), FlowLayoutPanel).Controls.OfType(Of ComboBox)().ToList()
                check("opening ignores a saved class and selects Latest activity", combos(1).Text = "Latest activity · newest first")
                check("opening combines all competitions despite the previous game", combos(0).Text = "All competitions")
                check("desktop groups repeated attempts into one operator", dgv.Rows.Count = 1 AndAlso CStr(dgv.Rows(0).Cells("Competitions").Value).Contains("DX Arena"))
                check("recent feed has a leading date and no rank", Not dgv.Columns.Contains("Rank") AndAlso dgv.Columns("Date").DisplayIndex = 0)
                ' Leaves 28 pixels of margin for the dropdown button and padding.
                check("new choice fits existing filter width", TextRenderer.MeasureText(combos(1).Text, combos(1).Font).Width + 28 < combos(1).Width)
                ' The second build is expected to keep this class, so the reset affects only the
                ' opening build.
                GetType(FormPersonalBest).GetField("_worldCategory", flags).SetValue(form, "dxarena")
                build.Invoke(form, Nothing)
                dgv = DirectCast(DirectCast(content.Controls(0), TableLayoutPanel).GetControlFromPosition(0, 1), DataGridView)
                check("ranked class still shows its single PB", dgv.Rows.Count = 1 AndAlso CDbl(dgv.Rows(0).Cells("Score").Value) = 100.0)
                check("ranked class keeps rank column", dgv.Columns("Rank").Visible)
                ' Adds 40 best scores of 201 to 240, all above the existing 100.
                For index = 1 To 40
                    snapshot.Scores.Add(New CwLeaderboardScore With {.SubmissionId = $"crowd{index}", .CategoryId = "dxarena", .Callsign = $"CR{index}", .ScoreValue = 200 + index, .ResultData = JsonSerializer.SerializeToElement(New Dictionary(Of String, Object)()), .SubmittedAt = New Date(2026, 10, 5, 12, 0, 0, DateTimeKind.Utc)})
                Next
                build.Invoke(form, Nothing)
                dgv = DirectCast(DirectCast(content.Controls(0), TableLayoutPanel).GetControlFromPosition(0, 1), DataGridView)
                check("ranked class shows at most 25 rows", dgv.Rows.Count = 25 AndAlso CInt(dgv.Rows(24).Cells("Rank").Value) = 25)
                ' The top 25 run from CR40 (240) down to CR16 (216).
                check("ranked class keeps the best 25", CStr(dgv.Rows(0).Cells("Callsign").Value) = "CR40" AndAlso CStr(dgv.Rows(24).Cells("Callsign").Value) = "CR16")
                ' Removes the added scores so the later checks see the single operator again; the
                ' form holds this same snapshot object.
                snapshot.Scores.RemoveAll(Function(row) row.SubmissionId.StartsWith("crowd", StringComparison.Ordinal))
                GetType(FormPersonalBest).GetField("_worldCategory", flags).SetValue(form, "latest")
                build.Invoke(form, Nothing)
                dgv = DirectCast(DirectCast(content.Controls(0), TableLayoutPanel).GetControlFromPosition(0, 1), DataGridView)
                check("rebuild returns to selected feed", dgv.Rows.Count = 1 AndAlso Not dgv.Columns.Contains("Rank"))
                ' Rebuilding replaces the filter controls, so the combos are fetched again before
                ' the selection changes.
                combos = DirectCast(DirectCast(content.Controls(0), TableLayoutPanel).GetControlFromPosition(0, 0), FlowLayoutPanel).Controls.OfType(Of ComboBox)().ToList()
                combos(0).SelectedIndex = 1
                ' The next check expects the selection change to rebuild the grid at once.
                dgv = DirectCast(DirectCast(content.Controls(0), TableLayoutPanel).GetControlFromPosition(0, 1), DataGridView)
                check("changing competition keeps one operator activity", dgv.Rows.Count = 1 AndAlso Not dgv.Columns.Contains("Rank"))
                build.Invoke(form, Nothing)
                dgv = DirectCast(DirectCast(content.Controls(0), TableLayoutPanel).GetControlFromPosition(0, 1), DataGridView)
                check("refresh or resize preserves competition and feed", dgv.Rows.Count = 1 AndAlso Not dgv.Columns.Contains("Rank"))
            End Using
        Finally
            SynchronizationContext.SetSynchronizationContext(previous)
        End Try

        Return $"Recent leaderboard tests: {pass} passed, 0 failed.{vbCrLf}{sb}"
    End Function

End Module
End Namespace
