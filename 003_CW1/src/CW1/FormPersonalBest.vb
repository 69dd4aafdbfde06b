Imports System.Net.Http
Imports System.Text.Json

Namespace CW1
''' <summary>
''' The Leaderboard: the results of this PC's finished runs, ranked by game and class, of which a
''' selected run is published under a callsign, and the world board of the games' published
''' results, as the latest activity of the operators or as the ranked best scores of one class.
''' The board comes from the backend's leaderboard function; without a reachable backend the
''' window says so.
''' </summary>
Public Class FormPersonalBest
    Inherits ClassRemoteControlV2FormBase

    Private Const LatestKey As String = "latest"
    Private Const AllGames As String = "all"
    Private Const MaxRows As Integer = 25

    Private Shared ReadOnly GameNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"dxarena", "DX Arena"}, {"cwsummit", "CW Summit"}, {"rufzxptx", "RufzXP TX!"}, {"pileup", "PileUp"}, {"morsegame", "Balloon Burst"}}

    Private ReadOnly PnlScrollContent As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True}
    Private ReadOnly LblStatus As New Label With {.Dock = DockStyle.Bottom, .Height = 24, .ForeColor = ClassRemoteControlV2Theme.TextPrimary}
    Private ReadOnly PnlPersonal As New Panel With {.Dock = DockStyle.Top, .Height = 250}
    Friend ReadOnly DgvPersonal As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
        .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .MultiSelect = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Friend ReadOnly TxtCallsign As New TextBox With {.Width = 140, .CharacterCasing = CharacterCasing.Upper}
    Friend ReadOnly BtnPublish As New Button With {.Text = "Publish selected run", .AutoSize = True, .Enabled = False}
    ''' <summary>The run the window opens at, from a finished run's link.</summary>
    Private ReadOnly _openAt As PersonalBestEntry
    Private _publishing As Boolean
    Private _snapshot As CwLeaderboardSnapshot
    Private _resetWorldFiltersOnBuild As Boolean = True
    Private _worldGame As String = AllGames
    Private _worldCategory As String = LatestKey

    Public Sub New()
        Text = "Leaderboard"
        ClientSize = New Size(820, 850)
        BackColor = ClassRemoteControlV2Theme.Surface
        Padding = New Padding(8, 44, 8, 8)
        Controls.Add(PnlScrollContent)
        Controls.Add(LblStatus)
        Dim publishRow As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36}
        publishRow.Controls.AddRange({New Label With {.Text = "Callsign", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0), .ForeColor = ClassRemoteControlV2Theme.TextPrimary}, TxtCallsign, BtnPublish})
        PnlPersonal.Controls.Add(DgvPersonal)
        PnlPersonal.Controls.Add(publishRow)
        PnlPersonal.Controls.Add(New Label With {.Dock = DockStyle.Top, .Height = 24, .Text = "Your results on this PC", .ForeColor = ClassRemoteControlV2Theme.TextPrimary})
        Controls.Add(PnlPersonal)
        ' Made now: Mono's grids go back to their first row when the form's binding context is made.
        BindingContext = New BindingContext()
        For Each column In {"Game", "Class", "Rank", "Score", "Date", "Online"}
            DgvPersonal.Columns.Add(column, column)
        Next
        AddHandler DgvPersonal.SelectionChanged, Sub() UpdatePublishButton()
        AddHandler TxtCallsign.TextChanged, Sub() UpdatePublishButton()
        AddHandler BtnPublish.Click, Async Sub() Await PublishSelectedAsync()
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            Dim chromeBar As New ClassRemoteControlV2ChromeBar With {
                .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "LEADERBOARD"}
            Controls.Add(chromeBar)
            chromeBar.BringToFront()
        End If
    End Sub

    ''' <summary>The Leaderboard with a run of this PC selected (Nothing: the first).</summary>
    Public Sub New(openAt As PersonalBestEntry)
        Me.New()
        _openAt = openAt
    End Sub

    Private Async Sub FormPersonalBest_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ShowPersonalBests()
        If _snapshot IsNot Nothing Then Return
        LblStatus.Text = "Loading the world leaderboard…"
        _snapshot = Await LoadSnapshotAsync()
        If IsDisposed Then Return
        LblStatus.Text = If(_snapshot Is Nothing, "The world leaderboard cannot be reached right now.", "")
        BuildWorldUI()
    End Sub

    ''' <summary>The board from the backend's leaderboard function; Nothing when it cannot be had.</summary>
    Private Shared Async Function LoadSnapshotAsync() As Task(Of CwLeaderboardSnapshot)
        Dim baseUrl = If(ClassBackendProfileProvider.GetEffectiveProfile()?.SupabaseUrl, "").TrimEnd("/"c)
        If baseUrl.Length = 0 Then Return Nothing
        Try
            Using client As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(15)}
                Return JsonSerializer.Deserialize(Of CwLeaderboardSnapshot)(Await client.GetStringAsync(baseUrl & "/functions/v1/leaderboard"))
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>This PC's results, best first in each game and class, with their rank there.</summary>
    Private Sub ShowPersonalBests()
        TxtCallsign.Text = ClassCwOnlineScores.NormalizeCallsign(ClassGeneralSettingsStore.CompetitionCallsign)
        Dim entries = ClassPersonalBestStore.LoadEntries().OrderBy(Function(entry) entry.Mode).ThenBy(Function(entry) entry.Category).
            ThenByDescending(Function(entry) entry.Score).ThenBy(Function(entry) entry.Timestamp).ToList()
        DgvPersonal.Rows.Clear()
        Dim rank = 0
        For i = 0 To entries.Count - 1
            Dim entry = entries(i)
            rank = If(i > 0 AndAlso entries(i - 1).Mode = entry.Mode AndAlso entries(i - 1).Category = entry.Category, rank + 1, 1)
            Dim row = DgvPersonal.Rows(DgvPersonal.Rows.Add(entry.Mode, ClassPersonalBestStore.DisplayCategory(entry.Category), rank,
                entry.Score.ToString("0.#"), entry.Timestamp.ToString("yyyy-MM-dd HH:mm"),
                If(entry.OnlineEligible, "can be published", If(entry.OnlineIneligibleReason = "", "this PC only", entry.OnlineIneligibleReason))))
            row.Tag = entry
        Next
        Dim openRow = DgvPersonal.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(row) CType(row.Tag, PersonalBestEntry).EntryId = _openAt?.EntryId)
        If openRow IsNot Nothing Then DgvPersonal.CurrentCell = openRow.Cells(0)
        UpdatePublishButton()
    End Sub

    Private Function SelectedEntry() As PersonalBestEntry
        Return TryCast(DgvPersonal.CurrentRow?.Tag, PersonalBestEntry)
    End Function

    Private Sub UpdatePublishButton()
        Dim entry = SelectedEntry()
        BtnPublish.Enabled = Not _publishing AndAlso entry IsNot Nothing AndAlso entry.OnlineEligible AndAlso
            ClassCwOnlineScores.IsValidCallsign(TxtCallsign.Text)
    End Sub

    ''' <summary>Publishes the selected run under the callsign, which is kept for the next time; the
    ''' world board then shows the run's class.</summary>
    Private Async Function PublishSelectedAsync() As Task
        If Not BtnPublish.Enabled Then Return
        Dim entry = SelectedEntry()
        Dim callsign = ClassCwOnlineScores.NormalizeCallsign(TxtCallsign.Text)
        ClassGeneralSettingsStore.CompetitionCallsign = callsign
        ClassGeneralSettingsStore.Save()
        _publishing = True
        UpdatePublishButton()
        LblStatus.Text = $"Publishing {callsign}'s score…"
        Dim result = Await ClassCwOnlineScores.PublishAsync(entry, callsign, "class")
        If result.Success Then _snapshot = Await LoadSnapshotAsync()
        _publishing = False
        If IsDisposed Then Return
        UpdatePublishButton()
        If Not result.Success Then
            LblStatus.Text = "Not published: " & result.ErrorMessage
            Return
        End If
        LblStatus.Text = $"Published for {callsign}: {result.CategoryLabel}" & If(result.Duplicate, " (published before)", "")
        _worldGame = entry.OnlineGameKey
        _worldCategory = result.CategoryId
        BuildWorldUI()
    End Function

    Private Shared Function GameName(gameKey As String) As String
        Dim name As String = Nothing
        Return If(GameNames.TryGetValue(If(gameKey, ""), name), name, gameKey)
    End Function

    Private Function CurrentCategories() As List(Of CwLeaderboardCategory)
        If _snapshot Is Nothing Then Return New List(Of CwLeaderboardCategory)
        Return _snapshot.Categories.Where(AddressOf ClassCwOnlineScores.IsCurrentRuleset).ToList()
    End Function

    ''' <summary>The filters (competition and class or feed) above the board.</summary>
    Private Sub BuildWorldUI()
        If _resetWorldFiltersOnBuild Then
            _worldGame = AllGames
            _worldCategory = LatestKey
            _resetWorldFiltersOnBuild = False
        End If
        PnlScrollContent.Controls.Clear()
        Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Dim filters As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        Dim games = CurrentCategories().Select(Function(c) c.GameKey).Distinct().ToList()
        Dim gameBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
        gameBox.Items.Add("All competitions")
        For Each game In games
            gameBox.Items.Add(GameName(game))
        Next
        gameBox.SelectedIndex = Math.Max(0, games.IndexOf(_worldGame) + 1)
        Dim classBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 300}
        filters.Controls.Add(gameBox)
        filters.Controls.Add(classBox)
        layout.Controls.Add(filters, 0, 0)
        PnlScrollContent.Controls.Add(layout)
        FillClassBox(classBox)
        AddHandler gameBox.SelectedIndexChanged,
            Sub()
                _worldGame = If(gameBox.SelectedIndex <= 0, AllGames, games(gameBox.SelectedIndex - 1))
                FillClassBox(classBox)
            End Sub
        AddHandler classBox.SelectedIndexChanged,
            Sub()
                Dim keys = ClassKeys()
                If classBox.SelectedIndex >= 0 Then _worldCategory = keys(classBox.SelectedIndex)
                ShowBoard(layout)
            End Sub
        ShowBoard(layout)
    End Sub

    ''' <summary>The latest activity, then the classes of the chosen competition.</summary>
    Private Function ClassKeys() As List(Of String)
        Dim keys As New List(Of String) From {LatestKey}
        keys.AddRange(CurrentCategories().Where(Function(c) _worldGame = AllGames OrElse c.GameKey = _worldGame).Select(Function(c) c.CategoryId))
        Return keys
    End Function

    Private Sub FillClassBox(classBox As ComboBox)
        Dim keys = ClassKeys()
        If Not keys.Contains(_worldCategory) Then _worldCategory = LatestKey
        Dim labels = CurrentCategories().ToDictionary(Function(c) c.CategoryId, Function(c) c.DisplayLabel)
        classBox.BeginUpdate()
        classBox.Items.Clear()
        For Each key In keys
            classBox.Items.Add(If(key = LatestKey, "Latest activity · newest first", labels(key)))
        Next
        classBox.EndUpdate()
        classBox.SelectedIndex = keys.IndexOf(_worldCategory)
    End Sub

    ''' <summary>The board below the filters: operators by their latest run, or the class's best
    ''' 25 scores, one a callsign, with their rank.</summary>
    Private Sub ShowBoard(layout As TableLayoutPanel)
        Dim old = layout.GetControlFromPosition(0, 1)
        If old IsNot Nothing Then
            layout.Controls.Remove(old)
            old.Dispose()
        End If
        Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        If _snapshot IsNot Nothing AndAlso _worldCategory = LatestKey Then
            grid.Columns.Add("Date", "Date")
            grid.Columns.Add("Callsign", "Callsign")
            grid.Columns.Add("Competitions", "Competitions")
            For Each activity In _snapshot.LatestActivity(_worldGame)
                grid.Rows.Add(activity.LastActiveAt.ToLocalTime().ToString("yyyy-MM-dd HH:mm"), activity.Callsign,
                              String.Join(", ", activity.Games.Select(AddressOf GameName)))
            Next
        ElseIf _snapshot IsNot Nothing Then
            grid.Columns.Add("Rank", "Rank")
            grid.Columns.Add("Callsign", "Callsign")
            grid.Columns.Add("Score", "Score")
            grid.Columns.Add("Date", "Date")
            Dim best = _snapshot.Scores.Where(Function(s) s.CategoryId = _worldCategory AndAlso Not String.IsNullOrWhiteSpace(s.Callsign)).
                GroupBy(Function(s) s.Callsign.Trim().ToUpperInvariant()).
                Select(Function(g) g.OrderByDescending(Function(s) s.ScoreValue).First()).
                OrderByDescending(Function(s) s.ScoreValue).ThenBy(Function(s) s.SubmittedAt).Take(MaxRows).ToList()
            For i = 0 To best.Count - 1
                grid.Rows.Add(i + 1, best(i).Callsign, best(i).ScoreValue, best(i).SubmittedAt.ToLocalTime().ToString("yyyy-MM-dd"))
            Next
        End If
        layout.Controls.Add(grid, 0, 1)
    End Sub

End Class
End Namespace
