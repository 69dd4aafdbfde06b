Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' The online leaderboard: which rulesets are current, the callsign a score is published
''' under, and publishing a Personal Best to the backend's score function. Without a reachable
''' backend a publication fails with its reason, and the caller offers a retry.
''' </summary>
Public Module ClassCwOnlineScores

    ''' <summary>The ruleset each game's board currently ranks by; older boards are retired.</summary>
    Private ReadOnly CurrentRulesets As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
        {"cwsummit", 2}, {"rufzxptx", 2}, {"pileup", 2}, {"morsegame", 1}, {"dxarena", 1}}

    Public Function IsCurrentRuleset(category As CwLeaderboardCategory) As Boolean
        Dim version As Integer
        Return category IsNot Nothing AndAlso CurrentRulesets.TryGetValue(If(category.GameKey, ""), version) AndAlso
               category.RulesetVersion = version
    End Function

    Public Function NormalizeCallsign(callsign As String) As String
        Return If(callsign, "").Trim().ToUpperInvariant()
    End Function

    ''' <summary>Letters, digits and "/", three to fifteen of them, with at least one letter.</summary>
    Public Function IsValidCallsign(callsign As String) As Boolean
        Dim c = NormalizeCallsign(callsign)
        Return Regex.IsMatch(c, "^[A-Z0-9/]{3,15}$") AndAlso c.Any(AddressOf Char.IsLetter)
    End Function

    ''' <summary>Sends the entry under the callsign; the answer says whether it was taken.</summary>
    Public Async Function PublishAsync(entry As PersonalBestEntry, callsign As String, source As String) As Task(Of CwScoreApiResult)
        Dim profile = ClassBackendProfileProvider.GetEffectiveProfile()
        Dim baseUrl = If(profile?.SupabaseUrl, "").TrimEnd("/"c)
        If entry Is Nothing OrElse baseUrl.Length = 0 Then Return New CwScoreApiResult With {.ErrorMessage = "No score server is configured."}
        Dim body = JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
            {"entry_id", entry.EntryId}, {"game_key", entry.OnlineGameKey}, {"category", entry.Category},
            {"callsign", NormalizeCallsign(callsign)}, {"score_value", entry.Score},
            {"secondary_value", entry.SecondaryValue}, {"tertiary_value", entry.TertiaryValue},
            {"settings", entry.OnlineSettingsJson}, {"source", source}})
        Try
            Using client As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(15)}
                Using request As New HttpRequestMessage(HttpMethod.Post, baseUrl & "/functions/v1/submit-score")
                    request.Headers.TryAddWithoutValidation("apikey", profile.SupabaseAnonKey)
                    request.Content = New StringContent(body, Encoding.UTF8, "application/json")
                    Using response = Await client.SendAsync(request)
                        Dim text = Await response.Content.ReadAsStringAsync()
                        Dim result As CwScoreApiResult = Nothing
                        Try
                            result = JsonSerializer.Deserialize(Of CwScoreApiResult)(text)
                        Catch ex As JsonException
                        End Try
                        result = If(result, New CwScoreApiResult())
                        result.Success = response.IsSuccessStatusCode AndAlso String.IsNullOrEmpty(result.ErrorMessage)
                        If Not result.Success AndAlso String.IsNullOrEmpty(result.ErrorMessage) Then result.ErrorMessage = $"The score server answered {CInt(response.StatusCode)}."
                        Return result
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Return New CwScoreApiResult With {.ErrorMessage = "The score server cannot be reached: " & ex.Message}
        End Try
    End Function

End Module
End Namespace
