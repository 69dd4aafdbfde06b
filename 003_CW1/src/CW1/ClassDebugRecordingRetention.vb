' Keeps a folder of recording files within an age limit and a total byte cap by deleting whole
' recordings, oldest first. On first use for a folder, the code scans the files that match the
' pattern and groups files sharing a base name into one recording. It sorts these recordings by
' newest write time and caches the result per folder. Later writes are appended to that cached
' list and its byte total is updated. All work runs under one shared lock, and Apply trims from
' the front of the list, first by age and then by size.
Imports System.IO

Namespace CW1
Public NotInheritable Class ClassDebugRecordingRetention
    Public Const MaxAgeDays As Double = 3
    ''' <summary>
    ''' 500 × 1024 × 1024 = 524,288,000 bytes.
    ''' </summary>
    Public Const MaxTotalBytes As Long = 500L * 1024 * 1024

    Private Sub New()
    End Sub

    Private Shared ReadOnly _sync As New Object
    ''' <summary>
    ''' Case-insensitive cache of per-folder state. Once built, a folder is not rescanned unless
    ''' EnforceForTest drops its entry first.
    ''' </summary>
    Private Shared ReadOnly _folders As New Dictionary(Of String, FolderState)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' When set, these override the limits used by RecordingWritten; Enforce always passes the
    ''' constants.
    ''' </summary>
    Private Shared _testMaxAgeDays As Double?
    Private Shared _testMaxBytes As Long?

    Friend Shared Sub EnforceForTest(directory As String, pattern As String, maxAgeDays As Double, maxBytes As Long)
        SyncLock _sync
            ' Dropping the cached entry forces GetState to rescan the folder, so the limits apply
            ' to the files currently on disk.
            _folders.Remove(directory)
            Dim state = GetState(directory, pattern)
            If state IsNot Nothing Then Apply(directory, state, maxAgeDays, maxBytes)
        End SyncLock
    End Sub

    Friend Shared Sub SetTestLimits(maxAgeDays As Double?, maxBytes As Long?)
        SyncLock _sync
            _testMaxAgeDays = maxAgeDays
            _testMaxBytes = maxBytes
        End SyncLock
    End Sub

    Public Shared Sub Enforce(directory As String, pattern As String)
        Try
            SyncLock _sync
                Dim state = GetState(directory, pattern)
                If state IsNot Nothing Then Apply(directory, state, MaxAgeDays, MaxTotalBytes)
            End SyncLock
        Catch ex As Exception
            ' Retention cleanup is best-effort and must not affect recording.
        End Try
    End Sub

    Public Shared Sub RecordingWritten(directory As String, pattern As String, ParamArray files As String())
        Try
            SyncLock _sync
                Dim state = GetState(directory, pattern)
                If state Is Nothing Then Return
                Dim recording As New Recording
                For Each path In files
                    Dim info As New FileInfo(path)
                    If info.Exists Then
                        recording.Files.Add(info.FullName)
                        recording.Bytes += info.Length
                        ' Newest starts at Date's default value, so any real write time replaces
                        ' it; it ends as the latest write time among the files.
                        If info.LastWriteTimeUtc > recording.Newest Then recording.Newest = info.LastWriteTimeUtc
                    End If
                Next
                ' Nothing is recorded when none of the given paths exist.
                If recording.Files.Count = 0 Then Return
                ' A recording whose first existing file is already tracked is not added again, so
                ' repeated notifications do not inflate Total; limits are still applied.
                If Not state.Recordings.Exists(Function(r) r.Files.Contains(recording.Files(0), StringComparer.OrdinalIgnoreCase)) Then
                    state.Recordings.Add(recording)
                    state.Total += recording.Bytes
                End If
                ' If(nullable, constant) uses the test limit when one is set and the constant
                ' otherwise.
                Apply(directory, state, If(_testMaxAgeDays, MaxAgeDays), If(_testMaxBytes, MaxTotalBytes))
            End SyncLock
        Catch ex As Exception
            ' Retention cleanup is best-effort and must not affect recording.
        End Try
    End Sub

    Private Shared Function GetState(folderPath As String, pattern As String) As FolderState
        ' A null or empty path yields Nothing, which every caller treats as nothing to do.
        If String.IsNullOrEmpty(folderPath) Then Return Nothing
        Dim state As FolderState = Nothing
        If _folders.TryGetValue(folderPath, state) Then Return state
        state = New FolderState
        If Directory.Exists(folderPath) Then
            ' Grouping by name without extension treats files such as "a.x" and "a.y" as one
            ' recording, so they are counted and deleted together.
            For Each group In New DirectoryInfo(folderPath).GetFiles(pattern).GroupBy(Function(f) Path.GetFileNameWithoutExtension(f.Name), StringComparer.OrdinalIgnoreCase)
                Dim recording As New Recording
                For Each file In group
                    recording.Files.Add(file.FullName)
                    recording.Bytes += file.Length
                    If file.LastWriteTimeUtc > recording.Newest Then recording.Newest = file.LastWriteTimeUtc
                Next
                state.Recordings.Add(recording)
                state.Total += recording.Bytes
            Next
            ' Ascending order puts the oldest recording at index 0, which Apply relies on when it
            ' removes from the front.
            state.Recordings.Sort(Function(a, b) a.Newest.CompareTo(b.Newest))
        End If
        ' A folder that doesn't exist is still cached, with an empty list and a zero total.
        _folders(folderPath) = state
        Return state
    End Function

    Private Shared Sub Apply(directory As String, state As FolderState, maxAge As Double, maxBytes As Long)
        ' With maxAge 3, a recording goes when its newest file is older than now minus three days.
        Dim cutoff = DateTime.UtcNow.AddDays(-maxAge)
        Dim removedByAge = 0
        Dim removedBySize = 0
        While state.Recordings.Count > 0 AndAlso state.Recordings(0).Newest < cutoff
            Remove(state, 0)
            removedByAge += 1
        End While
        ' The Count > 1 condition always keeps the newest recording, even if it alone exceeds
        ' maxBytes.
        While state.Recordings.Count > 1 AndAlso state.Total > maxBytes
            Remove(state, 0)
            removedBySize += 1
        End While
    End Sub

    Private Shared Sub Remove(state As FolderState, index As Integer)
        Dim recording = state.Recordings(index)
        For Each path In recording.Files
            Try
                ' Failed deletions are ignored, and the recording is still dropped from tracking.
                ' Total then reflects tracked recordings rather than the bytes on disk.
                File.Delete(path)
            Catch ex As Exception
            End Try
        Next
        state.Total -= recording.Bytes
        state.Recordings.RemoveAt(index)
    End Sub

    Private NotInheritable Class Recording
        Public Files As New List(Of String)
        Public Newest As Date
        Public Bytes As Long
    End Class

    Private NotInheritable Class FolderState
        Public ReadOnly Recordings As New List(Of Recording)
        Public Total As Long
    End Class
End Class
End Namespace
