Imports System.Windows.Forms
Imports CW1

''' <summary>The Leaderboard: this PC's results and the world board of the backend stand-in.</summary>
Public Class LeaderboardTests

    ''' <summary>A finished run is kept on this PC, and the Leaderboard opened at it publishes it:
    ''' the world board then ranks it in its class. A local-only run cannot be published.</summary>
    <Fact>
    Public Sub FinishedRunIsKeptAndPublishedToTheWorldBoard()
        AdminTests.WithBackendStandIn(
            Sub()
                Dim savedCallsign = ClassGeneralSettingsStore.CompetitionCallsign
                Dim savedSuspend = ClassGeneralSettingsStore.SuspendDiskWritesForTests
                ClassGeneralSettingsStore.SuspendDiskWritesForTests = True
                Dim summit As New ClassLeaderboardSummaryLink()
                summit.RecordLocalEntry(New PersonalBestEntry With {.Mode = "CW Summit", .Category = "Words · 1 min · Type",
                    .Score = 31, .OnlineGameKey = "cwsummit", .OnlineEligible = True})
                Dim classic As New ClassLeaderboardSummaryLink With {.LocalOnly = True}
                classic.RecordLocalEntry(New PersonalBestEntry With {.Mode = "RufzXP Classic", .Category = "1 min · Type",
                    .Score = 900, .OnlineGameKey = "rufzxptx", .OnlineEligible = True})
                Dim grids As Func(Of Control, IEnumerable(Of DataGridView)) = Nothing
                grids = Function(parent) parent.Controls.Cast(Of Control)().SelectMany(
                    Function(c) If(TypeOf c Is DataGridView, {DirectCast(c, DataGridView)}, grids(c)))
                Try
                    Using board As New FormPersonalBest(summit.CompletedEntry)
                        board.Show()
                        Assert.True(Pump(Function() grids(board).Count() = 2, 20000))
                        Assert.Equal(summit.CompletedEntry.EntryId, DirectCast(board.DgvPersonal.CurrentRow.Tag, PersonalBestEntry).EntryId)
                        board.TxtCallsign.Text = "dl1abc"
                        board.BtnPublish.PerformClick()
                        Assert.True(Pump(Function() grids(board).First(Function(grid) grid IsNot board.DgvPersonal).Rows.Cast(Of DataGridViewRow)().Any(
                            Function(row) row.Cells(1).Value?.ToString() = "DL1ABC" AndAlso CDbl(row.Cells(2).Value) = 31), 20000))
                        board.DgvPersonal.CurrentCell = board.DgvPersonal.Rows.Cast(Of DataGridViewRow)().
                            First(Function(row) DirectCast(row.Tag, PersonalBestEntry).EntryId = classic.CompletedEntry.EntryId).Cells(0)
                        Assert.False(board.BtnPublish.Enabled)
                    End Using
                Finally
                    ClassGeneralSettingsStore.CompetitionCallsign = savedCallsign
                    ClassGeneralSettingsStore.SuspendDiskWritesForTests = savedSuspend
                End Try
            End Sub)
    End Sub

End Class
