Imports System.Text.Json

Namespace CW1
''' <summary>Personal Best: the results of finished runs kept on this PC, in
''' %LOCALAPPDATA%\OpenShack\personal-bests.json, and how trainer categories and DX Arena boards
''' are named and ordered.</summary>
Public Class ClassPersonalBestStore

    Private Shared ReadOnly _sync As New Object()

    Private Shared ReadOnly Property FilePath As String
        Get
            Return IO.Path.Combine(ClassAppDataPaths.GetRoot(), "personal-bests.json")
        End Get
    End Property

    ''' <summary>Every result kept on this PC; none when the file is missing or unreadable.</summary>
    Public Shared Function LoadEntries() As List(Of PersonalBestEntry)
        Try
            If IO.File.Exists(FilePath) Then
                Dim entries = JsonSerializer.Deserialize(Of List(Of PersonalBestEntry))(IO.File.ReadAllText(FilePath))
                If entries IsNot Nothing Then Return entries
            End If
        Catch
        End Try
        Return New List(Of PersonalBestEntry)
    End Function

    ''' <summary>Keeps a finished run's result with the others.</summary>
    Public Shared Sub AddEntry(entry As PersonalBestEntry)
        If entry Is Nothing Then Return
        SyncLock _sync
            Dim entries = LoadEntries()
            entries.Add(entry)
            Try
                IO.Directory.CreateDirectory(ClassAppDataPaths.GetRoot())
                IO.File.WriteAllText(FilePath, JsonSerializer.Serialize(entries, New JsonSerializerOptions With {.WriteIndented = True}))
            Catch
            End Try
        End SyncLock
    End Sub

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
