Namespace CW1

''' <summary>
''' The link under a finished run: it holds the run's result, which is kept on this PC. A click
''' hands the result to the window's own action where it sets one (DX Arena publishes the run),
''' else opens the leaderboard at the run.
''' </summary>
Public Class ClassLeaderboardSummaryLink
    Inherits LinkLabel

    ''' <summary>The finished run the link stands for; Nothing hides nothing, it only clears the result.</summary>
    Public Property CompletedEntry As PersonalBestEntry

    ''' <summary>What a click does with the result, in place of opening the leaderboard.</summary>
    Public Property EntryAction As Action(Of PersonalBestEntry)

    ''' <summary>The result only counts on this PC (no online board for it).</summary>
    Public Property LocalOnly As Boolean

    ''' <summary>Takes the result of a run that has just finished and keeps it on this PC.</summary>
    Public Sub RecordLocalEntry(entry As PersonalBestEntry)
        If LocalOnly AndAlso entry IsNot Nothing Then entry.OnlineEligible = False
        CompletedEntry = entry
        ClassPersonalBestStore.AddEntry(entry)
    End Sub

    Protected Overrides Sub OnLinkClicked(e As LinkLabelLinkClickedEventArgs)
        MyBase.OnLinkClicked(e)
        If EntryAction IsNot Nothing AndAlso CompletedEntry IsNot Nothing Then
            EntryAction.Invoke(CompletedEntry)
        Else
            Dim board As New FormPersonalBest(CompletedEntry)
            board.Show(FindForm())
        End If
    End Sub

End Class

End Namespace
