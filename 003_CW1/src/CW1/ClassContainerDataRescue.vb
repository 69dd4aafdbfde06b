Namespace CW1
''' <summary>
''' One-off rescue of data left behind by a previous packaged install.
'''
''' This method:
'''   1. Locates the previous data directory by scanning
'''      %USERPROFILE%\AppData\Local\Packages for the known package directory
'''      with the most recent last-write timestamp.
'''   2. Copies any files the previous install has that are missing from the
'''      current data root, leaving already-present files untouched.
'''   3. Only writes the one-shot marker after a completely error-free pass.
'''      If ANY file fails to copy the marker is withheld so the next
'''      OpenShack start retries.
''' </summary>
Public Class ClassContainerDataRescue

    Private Const PackageIdentityName As String = "c187f62b-70ea-4883-a459-1b4edbf56462"
    Private Const CompletionMarkerName As String = ".container-rescue-complete"
    Private Const RescueLogName As String = "container-rescue.log"

    ''' <summary>
    ''' Every exception is swallowed so startup never fails here. A failure outside the per-file
    ''' loop writes no marker, so the next start retries.
    ''' </summary>
    Public Shared Sub RunOnce()
        Try
            Dim LocalRoot As String = ClassAppDataPaths.GetRoot()
            Dim MarkerPath As String = IO.Path.Combine(LocalRoot, CompletionMarkerName)

            If IO.File.Exists(MarkerPath) Then
                ' The rescue has already completed.
                Exit Sub
            End If

            Dim OldRoot As String = FindContainerDataFolder()

            If String.IsNullOrEmpty(OldRoot) Then
                ' Finding no old folder counts as done. The marker is written, and later starts
                ' never scan again, even if a folder appears.
                WriteMarker(MarkerPath, "No container data folder found.")
                Exit Sub
            End If

            ' When the old folder is the current root, this exits without a marker, so this check
            ' repeats on every start.
            If PathsAreEquivalent(OldRoot, LocalRoot) Then
                Exit Sub
            End If

            IO.Directory.CreateDirectory(LocalRoot)

            Dim CopiedFiles As Integer = 0
            Dim SkippedFiles As Integer = 0
            Dim FailedFiles As Integer = 0

            For Each FilePath In IO.Directory.EnumerateFiles(OldRoot, "*", IO.SearchOption.AllDirectories)
                Try
                    ' Example: old root C:\P\OpenShack and file C:\P\OpenShack\logs\a.txt give
                    ' logs\a.txt.
                    Dim RelativePath As String = FilePath.Substring(OldRoot.Length).TrimStart(IO.Path.DirectorySeparatorChar)
                    Dim DestinationPath As String = IO.Path.Combine(LocalRoot, RelativePath)

                    If IO.File.Exists(DestinationPath) Then
                        ' The current install already has this file, do not overwrite it.
                        SkippedFiles += 1
                    Else
                        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(DestinationPath))
                        ' A file created between the check and the copy throws here and counts as
                        ' failed rather than being overwritten.
                        IO.File.Copy(FilePath, DestinationPath, overwrite:=False)
                        CopiedFiles += 1
                    End If
                Catch ex As Exception
                    FailedFiles += 1
                End Try
            Next

            Dim Summary As String = $"Rescued from {OldRoot}: copied {CopiedFiles}, skipped {SkippedFiles} (already present), {FailedFiles} failed."

            ' An empty old folder gives zero failures and so writes the marker.
            If FailedFiles = 0 Then
                WriteMarker(MarkerPath, Summary)
            Else
                ' Incomplete: log the pass but withhold the marker so the next start retries.
                AppendRescueLog(LocalRoot, Summary & " Incomplete - retrying next start.")
            End If

        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function FindContainerDataFolder() As String
        Dim UserProfile As String = Environment.GetEnvironmentVariable("USERPROFILE")

        If String.IsNullOrEmpty(UserProfile) Then
            Return ""
        End If

        Dim PackagesRoot As String = IO.Path.Combine(UserProfile, "AppData", "Local", "Packages")

        If Not IO.Directory.Exists(PackagesRoot) Then
            Return ""
        End If

        Dim BestPath As String = ""
        Dim BestTimestamp As DateTime = DateTime.MinValue

        ' When several package folders have a cache, the most recently written one wins. Ties
        ' keep the first one enumerated.
        For Each PackageDir In IO.Directory.EnumerateDirectories(PackagesRoot, PackageIdentityName & "_*")
            Dim CacheDir As String = IO.Path.Combine(PackageDir, "LocalCache", "Local", "OpenShack")

            If IO.Directory.Exists(CacheDir) Then
                Dim Timestamp As DateTime = IO.Directory.GetLastWriteTimeUtc(CacheDir)

                If Timestamp > BestTimestamp Then
                    BestTimestamp = Timestamp
                    BestPath = CacheDir
                End If
            End If
        Next

        Return BestPath
    End Function

    Private Shared Function PathsAreEquivalent(a As String, b As String) As Boolean
        Try
            ' Full paths are compared without a trailing separator and ignoring case, so C:\Data\
            ' equals c:\data. A path that cannot be resolved compares unequal.
            Return String.Equals(
                IO.Path.GetFullPath(a).TrimEnd(IO.Path.DirectorySeparatorChar),
                IO.Path.GetFullPath(b).TrimEnd(IO.Path.DirectorySeparatorChar),
                StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    Private Shared Sub WriteMarker(markerPath As String, summary As String)
        Try
            Dim Root As String = IO.Path.GetDirectoryName(markerPath)

            IO.Directory.CreateDirectory(Root)
            ' Only the marker's existence is checked at startup. Its text is for reading.
            IO.File.WriteAllText(markerPath, $"{DateTime.UtcNow:o}  {summary}{Environment.NewLine}")
            AppendRescueLog(Root, summary & " Marker written - will not run again.")
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub AppendRescueLog(root As String, message As String)
        Try
            IO.Directory.CreateDirectory(root)
            IO.File.AppendAllText(IO.Path.Combine(root, RescueLogName), $"{DateTime.Now:yyyy-MM-dd HH:mm:ss}  {message}{Environment.NewLine}")
        Catch
        End Try
    End Sub

End Class
End Namespace
