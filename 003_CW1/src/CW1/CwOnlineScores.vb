Imports System.Text.Json
Imports CW1

Namespace CW1
''' <summary>
''' Data shapes for an online score service: a submission result and a leaderboard snapshot read
''' from JSON through System.Text.Json property names, plus locally kept competition profiles and
''' their owned submissions. The snapshot's two query methods each build a lookup of categories that
''' pass ClassCwOnlineScores.IsCurrentRuleset. They then keep only runs whose category is in that
''' lookup and matches the game key, where "all" means no game filter. LatestActivity folds runs
''' into one row per callsign, and RecentResults returns the runs themselves, newest first; both cap
''' their output at 25 items.
''' </summary>
Public Class CwScoreApiResult
    ''' <summary>
    ''' Never read from or written to JSON, so it stays False until code sets it after
    ''' deserializing.
    ''' </summary>
    <Text.Json.Serialization.JsonIgnore>
    Public Property Success As Boolean
    ''' <summary>
    ''' Defaults to an empty string, so a response without an "error" field reads as empty rather
    ''' than Nothing.
    ''' </summary>
    <Text.Json.Serialization.JsonPropertyName("error")>
    Public Property ErrorMessage As String = ""
    <Text.Json.Serialization.JsonPropertyName("submission_id")>
    Public Property SubmissionId As String = ""
    <Text.Json.Serialization.JsonPropertyName("category_id")>
    Public Property CategoryId As String = ""
    <Text.Json.Serialization.JsonPropertyName("category_label")>
    Public Property CategoryLabel As String = ""
    ''' <summary>
    ''' Stays False when the response omits the field.
    ''' </summary>
    <Text.Json.Serialization.JsonPropertyName("duplicate")>
    Public Property Duplicate As Boolean
End Class

Public Class CwLeaderboardSnapshot
    <Text.Json.Serialization.JsonPropertyName("revision")>
    Public Property Revision As Long
    <Text.Json.Serialization.JsonPropertyName("generated_at")>
    Public Property GeneratedAt As Date
    <Text.Json.Serialization.JsonPropertyName("categories")>
    Public Property Categories As New List(Of CwLeaderboardCategory)
    <Text.Json.Serialization.JsonPropertyName("scores")>
    Public Property Scores As New List(Of CwLeaderboardScore)
    <Text.Json.Serialization.JsonPropertyName("recent_runs")>
    Public Property RecentRuns As List(Of CwLeaderboardScore)
    <Text.Json.Serialization.JsonPropertyName("activity_runs")>
    Public Property ActivityRuns As List(Of CwLeaderboardScore)

    ''' <summary>
    ''' Returns up to 25 players ordered by their newest run, with ties broken by ordinal callsign
    ''' order, each listing the games they played.
    ''' </summary>
    Public Function LatestActivity(Optional gameKey As String = "all") As List(Of CwLeaderboardActivity)
        ' ToDictionary throws if two current-ruleset categories share a CategoryId. Runs whose
        ' category is dropped here are filtered out below.
        Dim categoriesById = Categories.
            Where(AddressOf ClassCwOnlineScores.IsCurrentRuleset).
            ToDictionary(Function(category) category.CategoryId)
        ' Falls back from ActivityRuns to RecentRuns to Scores. Only Scores has an initializer, so
        ' the other two stay Nothing when the JSON omits them.
        Dim visibleRuns = If(ActivityRuns, If(RecentRuns, Scores)).
            Where(Function(score)
                      ' TryGetValue fills this with the matching current-ruleset category so the
                      ' game key can be checked.
                      Dim category As CwLeaderboardCategory = Nothing
                      ' Blank callsigns are dropped here because the grouping below calls Trim on
                      ' each callsign.
                      Return Not String.IsNullOrWhiteSpace(score.Callsign) AndAlso
                          categoriesById.TryGetValue(score.CategoryId, category) AndAlso
                          (gameKey = "all" OrElse category.GameKey = gameKey)
                  End Function)

        ' Callsigns are trimmed and upper-cased before grouping, so " k1abc" and "K1ABC" count as
        ' one player. Games lists each game key once, ordered by that game's newest run. For
        ' example, runs in game A at 10:00 and in game B at 11:00 give ["B", "A"]. Two games with
        ' the same newest time fall back to ordinal key order.
        Return visibleRuns.
            GroupBy(Function(score) score.Callsign.Trim().ToUpperInvariant()).
            Select(Function(group) New CwLeaderboardActivity With {
                .Callsign = group.Key,
                .LastActiveAt = group.Max(Function(score) score.SubmittedAt),
                .Games = group.GroupBy(Function(score) categoriesById(score.CategoryId).GameKey).
                    OrderByDescending(Function(game) game.Max(Function(score) score.SubmittedAt)).
                    ThenBy(Function(game) game.Key, StringComparer.Ordinal).
                    Select(Function(game) game.Key).
                    ToList()}).
            OrderByDescending(Function(item) item.LastActiveAt).
            ThenBy(Function(item) item.Callsign, StringComparer.Ordinal).
            Take(25).
            ToList()
    End Function

    ''' <summary>
    ''' Returns up to 25 runs, newest first, with equal times ordered by ordinal SubmissionId so the
    ''' order is repeatable.
    ''' </summary>
    Public Function RecentResults(Optional gameKey As String = "all") As List(Of CwLeaderboardScore)
        ' Builds the same current-ruleset lookup as LatestActivity and shares its duplicate-id
        ' behaviour.
        Dim categoriesById = Categories.
            Where(AddressOf ClassCwOnlineScores.IsCurrentRuleset).
            ToDictionary(Function(category) category.CategoryId)
        ' Unlike LatestActivity, this ignores ActivityRuns and keeps runs with blank callsigns.
        Return (If(RecentRuns, Scores)).
            Where(Function(score)
                      Dim category As CwLeaderboardCategory = Nothing
                      ' Drops a run whose category is absent from the lookup, whether it is
                      ' unknown or on an older ruleset.
                      Return categoriesById.TryGetValue(score.CategoryId, category) AndAlso (gameKey = "all" OrElse category.GameKey = gameKey)
                  End Function).
            OrderByDescending(Function(score) score.SubmittedAt).
            ThenBy(Function(score) score.SubmissionId, StringComparer.Ordinal).
            Take(25).
            ToList()
    End Function
End Class

''' <summary>
''' A row built by LatestActivity: the normalized callsign, the time of its newest visible run and
''' its distinct game keys.
''' </summary>
Public Class CwLeaderboardActivity
    Public Property Callsign As String
    Public Property LastActiveAt As Date
    Public Property Games As List(Of String)
End Class

Public Class CwLeaderboardCategory
    <Text.Json.Serialization.JsonPropertyName("category_id")>
    Public Property CategoryId As String = ""
    <Text.Json.Serialization.JsonPropertyName("game_key")>
    Public Property GameKey As String = ""
    <Text.Json.Serialization.JsonPropertyName("ruleset_version")>
    Public Property RulesetVersion As Integer
    <Text.Json.Serialization.JsonPropertyName("display_label")>
    Public Property DisplayLabel As String = ""
End Class

Public Class CwLeaderboardScore
    <Text.Json.Serialization.JsonPropertyName("submission_id")>
    Public Property SubmissionId As String = ""
    <Text.Json.Serialization.JsonPropertyName("category_id")>
    Public Property CategoryId As String = ""
    <Text.Json.Serialization.JsonPropertyName("callsign")>
    Public Property Callsign As String = ""
    <Text.Json.Serialization.JsonPropertyName("score_value")>
    Public Property ScoreValue As Double
    <Text.Json.Serialization.JsonPropertyName("secondary_value")>
    Public Property SecondaryValue As Double?
    <Text.Json.Serialization.JsonPropertyName("tertiary_value")>
    Public Property TertiaryValue As Double?
    <Text.Json.Serialization.JsonPropertyName("result_data")>
    Public Property ResultData As JsonElement
    <Text.Json.Serialization.JsonPropertyName("submitted_at")>
    Public Property SubmittedAt As Date
End Class

''' <summary>
''' Holds the saved profiles together with the last world-view selections.
''' </summary>
Public Class CwCompetitionProfileStore
    Public Property Profiles As New List(Of CwCompetitionProfile)
    ''' <summary>
    ''' "all" matches the gameKey default that means no game filter.
    ''' </summary>
    Public Property LastWorldGame As String = "all"
    ''' <summary>
    ''' Starts at "all", like LastWorldGame.
    ''' </summary>
    Public Property LastWorldCategory As String = "all"
End Class

''' <summary>
''' Pairs a callsign and its management token with the submissions recorded under that profile.
''' </summary>
Public Class CwCompetitionProfile
    Public Property Callsign As String = ""
    Public Property ManagementToken As String = ""
    Public Property Submissions As New List(Of CwOwnedSubmission)
End Class

Public Class CwOwnedSubmission
    Public Property EntryId As String = ""
    Public Property SubmissionId As String = ""
    Public Property CategoryId As String = ""
    Public Property CategoryLabel As String = ""
    Public Property Callsign As String = ""
    Public Property Removed As Boolean
    Public Property TokenOverride As String = ""
    ''' <summary>
    ''' The default is the construction time. Deserialization replaces it only when the value is
    ''' present.
    ''' </summary>
    Public Property PublishedAt As Date = Date.UtcNow
End Class

End Namespace
