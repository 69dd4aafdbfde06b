Namespace CW1
''' <summary>Personal Best: how trainer categories and DX Arena boards are named and ordered.</summary>
Public Class ClassPersonalBestStore

    ''' <summary>One DX Arena leaderboard: contest, run length and input (keyboard or paddle).</summary>
    Public Class ArenaBoard
        Public Property ContestId As String = ""
        Public Property DurationSeconds As Integer
        Public Property Input As String = ""
    End Class

    ''' <summary>The band boards in the order Personal Best lists them, after all zero-beat boards.</summary>
    Private Shared ReadOnly BandBoardOrder() As String = {"dxped-band", "cqww-band", "wpx-band", "wag-band"}

    ''' <summary>A stored trainer category as shown: the Koch lesson sets read "Lesson".</summary>
    Public Shared Function DisplayCategory(category As String) As String
        Dim text As String = If(category, "")
        If text.StartsWith("Koch ", StringComparison.Ordinal) Then Return "Lesson " & text.Substring(5)
        Return text
    End Function

    ''' <summary>Sort key of a board: zero-beat boards (0) first, then the band boards in BandBoardOrder, unknown band boards last.</summary>
    Private Shared Function ArenaBoardSortRank(contestId As String) As Long
        Dim id As String = If(contestId, "").Trim().ToLowerInvariant()
        If Not id.EndsWith("-band", StringComparison.Ordinal) Then Return 0
        Dim index As Integer = Array.IndexOf(BandBoardOrder, id)
        Return 1 + If(index < 0, BandBoardOrder.Length, index)
    End Function

End Class
End Namespace
