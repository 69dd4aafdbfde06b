Imports Newtonsoft.Json.Linq

Namespace CW1
''' <summary>The contest run's entry for Personal Best and the online boards.</summary>
Partial Public Class ClassContestArenaEngine

    ''' <summary>
    ''' The run as a Personal Best entry: its board (the contest, a band run on its own board, the
    ''' length and the input), the score, and whether it may go online. Only a Competition run that
    ''' reached its time with a logged QSO does; band runs and the DX side are not published yet.
    ''' </summary>
    Public Function BuildCompetitionEntry(completed As Boolean) As PersonalBestEntry
        Dim cfg = _cfg
        Dim contest = cfg?.Contest
        Dim bandRun = cfg IsNot Nothing AndAlso cfg.BandEnabled
        Dim input = If(cfg IsNot Nothing AndAlso cfg.CompetitionPaddle, "Paddle", "Keyboard")
        Dim minutes = If(cfg Is Nothing, 0, cfg.DurationMinutes)
        Dim endUtc = If(IsRunning OrElse _lastSessionEndUtc < _sessionStartUtc, DateTime.UtcNow, _lastSessionEndUtc)
        Dim reason = ""
        If contest IsNot Nothing AndAlso contest.SplitDxSide Then
            reason = $"{contest.DisplayName} is in beta: its board is not published yet."
        ElseIf bandRun Then
            reason = "Band runs are not published yet: their leaderboard is still to be approved."
        ElseIf cfg Is Nothing OrElse cfg.Mode <> ContestArenaMode.Competition Then
            reason = "Only Competition runs can be published."
        ElseIf Not completed Then
            reason = "Only runs that reach their time can be published."
        ElseIf QsoCount = 0 OrElse Score <= 0 Then
            reason = "Only runs with at least one correctly logged QSO can be published."
        End If
        Dim settings As New JObject From {
            {"contest", OnlineContestId(contest, bandRun)}, {"minutes", minutes},
            {"input", input.ToLowerInvariant()}, {"vfo", bandRun}}
        Return New PersonalBestEntry With {
            .Mode = "DX Arena", .Category = BoardName(contest, $"{minutes} min · {input}", bandRun),
            .Score = Score, .SecondaryValue = QsoCount,
            .DurationSeconds = CInt(Math.Max(0, (endUtc - _sessionStartUtc).TotalSeconds)),
            .OnlineGameKey = "dxarena", .OnlineEligible = reason = "", .OnlineIneligibleReason = reason,
            .OnlineSettingsJson = settings.ToString(Newtonsoft.Json.Formatting.None), .Timestamp = Date.Now}
    End Function

End Class
End Namespace
