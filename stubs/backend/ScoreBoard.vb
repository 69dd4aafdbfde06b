' Stand-in for the backend's online scores: the edge functions submit-score and leaderboard. Each
' published result is kept in memory while the stand-in runs, once an entry_id (a second
' submission of the same entry answers duplicate); leaderboard answers with what the app's
' Leaderboard reads: the classes, each callsign's best score a class, and every run newest first.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Public Class ScoreBoard
    ''' <summary>The ruleset each game's board ranks by now.</summary>
    Private Shared ReadOnly Rulesets As New Dictionary(Of String, Integer) From {
        {"cwsummit", 2}, {"rufzxptx", 2}, {"pileup", 2}, {"morsegame", 1}, {"dxarena", 1}}

    Private ReadOnly _sync As New Object
    Private ReadOnly _categories As New Dictionary(Of String, JObject)
    Private ReadOnly _runs As New List(Of JObject)
    ' entry_id -> its run
    Private ReadOnly _entries As New Dictionary(Of String, JObject)
    Private _revision As Long

    ''' <summary>submit-score: keeps the result under its game's class; the answer names the class.</summary>
    Public Function Submit(request As JObject) As JObject
        Dim game = CStr(request("game_key"))
        Dim category = CStr(request("category"))
        Dim callsign = CStr(request("callsign"))
        Dim ruleset As Integer
        If game Is Nothing OrElse Not Rulesets.TryGetValue(game, ruleset) Then Throw New RoomDirectory.FunctionError(400, "unknown_game", "No leaderboard for this game.")
        If String.IsNullOrWhiteSpace(category) Then Throw New RoomDirectory.FunctionError(400, "category_required", "The result has no class.")
        If Not Regex.IsMatch(If(callsign, ""), "^[A-Z0-9/]{3,15}$") Then Throw New RoomDirectory.FunctionError(400, "invalid_callsign", "Not a valid callsign.")
        Dim entryId = If(CStr(request("entry_id")), "")
        SyncLock _sync
            Dim run As JObject = Nothing
            If entryId.Length > 0 AndAlso _entries.TryGetValue(entryId, run) Then Return Answer(run, True)
            Dim categoryId = $"{game}:{ruleset}:{category}"
            If Not _categories.ContainsKey(categoryId) Then
                _categories(categoryId) = New JObject From {{"category_id", categoryId}, {"game_key", game}, {"ruleset_version", ruleset}, {"display_label", category}}
            End If
            run = New JObject From {
                {"submission_id", Guid.NewGuid().ToString("N")}, {"category_id", categoryId}, {"callsign", callsign},
                {"score_value", CDbl(request("score_value"))}, {"secondary_value", request("secondary_value")},
                {"tertiary_value", request("tertiary_value")}, {"submitted_at", DateTime.UtcNow.ToString("o")}}
            _runs.Add(run)
            If entryId.Length > 0 Then _entries(entryId) = run
            _revision += 1
            Return Answer(run, False)
        End SyncLock
    End Function

    Private Function Answer(run As JObject, duplicate As Boolean) As JObject
        Dim categoryId = CStr(run("category_id"))
        Return New JObject From {{"submission_id", run("submission_id")}, {"category_id", categoryId},
            {"category_label", _categories(categoryId)("display_label")}, {"duplicate", duplicate}}
    End Function

    ''' <summary>leaderboard: the classes, the best run of each callsign a class, and all runs.</summary>
    Public Function Snapshot() As JObject
        SyncLock _sync
            Dim best = _runs.GroupBy(Function(r) CStr(r("category_id")) & " " & CStr(r("callsign"))).
                Select(Function(g) g.OrderByDescending(Function(r) CDbl(r("score_value"))).First())
            Return New JObject From {
                {"revision", _revision}, {"generated_at", DateTime.UtcNow.ToString("o")},
                {"categories", New JArray(_categories.Values)}, {"scores", New JArray(best)},
                {"recent_runs", New JArray(Enumerable.Reverse(_runs))}}
        End SyncLock
    End Function

End Class
