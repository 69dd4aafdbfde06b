Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports CW1.ClassScpDatabase

Namespace CW1
''' <summary>
''' Source of the callsign list, kept in the N1MM supercheck formats:
''' <c>MASTER.SCP</c> (a text file, one callsign per line, '#'-prefixed header
''' lines) and <c>SCP.DB</c> (the full database, bundled or downloaded).
'''
''' Reads never open files. They use the parsed in-memory copies, loaded at
''' startup and replaced only after a successful update. An update downloads
''' <c>SCP.DB</c> to a temp file, validates it and only then replaces the
''' downloaded copy and promotes it. A failed update never costs a working list.
''' </summary>
Public NotInheritable Class ClassMasterScpList

    ''' <summary>Minimum number of callsigns a trusted list must contain.</summary>
    Public Const MinimumCallCount As Integer = 45000

    ''' <summary>The N1MM supercheck partial database.</summary>
    Public Const DatabaseDownloadUrl As String = "https://www.supercheckpartial.com/downloads/SCP.DB"

    ''' <summary>Sanity cap on the downloaded database size.</summary>
    Private Const MaxDatabaseDownloadBytes As Integer = 32 * 1024 * 1024

    ''' <summary>Default cadence for the automatic database update.</summary>
    Public Const AutoUpdateIntervalDays As Integer = 7

    Private Shared ReadOnly _loadLock As New Object()

    ''' <summary>The active list. Published with a volatile write once parsed and
    ''' never mutated afterwards, so a lock-free fast path is race-free.</summary>
    Private Shared _active As ScpListInfo

    ''' <summary>Fast uppercase lookup set matching <see cref="_active"/>; replaced
    ''' wholesale as an immutable snapshot, never mutated in place.</summary>
    Private Shared _set As HashSet(Of String)

    ''' <summary>The full supercheck database, or Nothing while unloaded. Published
    ''' with volatile writes, like the MASTER.SCP list above.</summary>
    Private Shared _full As ScpDatabaseInfo

    ''' <summary>Uppercase lookup set matching <see cref="_full"/>; swapped
    ''' wholesale as an immutable snapshot on refresh, like <see cref="_set"/>, so
    ''' readers always see a coherent list.</summary>
    Private Shared _fullSet As HashSet(Of String)

    Private Shared ReadOnly DownloadTimeout As TimeSpan = TimeSpan.FromMinutes(2)

    ''' <summary>Keeps two refreshes from racing the same temp file.</summary>
    Private Shared _downloadRunning As Integer = 0

    ''' <summary>
    ''' All members are Shared, so no instances are made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>The list shipped with the app; always present and never moved.</summary>
    Public Shared ReadOnly Property BundledPath As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "MASTER.SCP")
        End Get
    End Property

    ''' <summary>The pre-database-cutover download target, now obsolete.</summary>
    Private Shared ReadOnly Property LegacyDownloadedPath As String
        Get
            Return Path.Combine(ClassAppDataPaths.GetRoot(), "SCP", "MASTER.SCP")
        End Get
    End Property

    Public Shared ReadOnly Property BundledDatabasePath As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "SCP.DB")
        End Get
    End Property

    Public Shared ReadOnly Property DownloadedDatabasePath As String
        Get
            Return Path.Combine(ClassAppDataPaths.GetRoot(), "SCP", "SCP.DB")
        End Get
    End Property

    ''' <summary>True once the list has been loaded. Never blocks
    ''' and never loads.</summary>
    Public Shared ReadOnly Property IsLoaded As Boolean
        Get
            Return Volatile.Read(_active) IsNot Nothing
        End Get
    End Property

    ''' <summary>Number of callsigns in the active list, or 0 before loading.</summary>
    Public Shared ReadOnly Property Count As Integer
        Get
            Dim info = Volatile.Read(_active)
            ' This counts parsed entries even when the list was rejected.
            Return If(info IsNot Nothing, info.Calls.Count, 0)
        End Get
    End Property

    ''' <summary>Begin loading the callsign list and the full database off-thread
    ''' at startup. Idempotent and never throws.</summary>
    Public Shared Sub BeginLoad()
        ' This is only a shortcut. Repeated or concurrent calls are harmless because each load is
        ' guarded by _loadLock.
        If IsLoaded AndAlso Volatile.Read(_full) IsNot Nothing Then Exit Sub
        Task.Run(Sub()
                     GetActive()
                     GetActiveFull()
                 End Sub)
    End Sub

    ''' <summary>The active full database (SCP.DB), loading it on first access.
    ''' Returns the valid bundled/downloaded copy that has the highest
    ''' GeneratedUtc (the downloaded one on a tie).</summary>
    Public Shared Function GetActiveFull() As ScpDatabaseInfo
        Dim info = Volatile.Read(_full)
        If info IsNot Nothing Then Return info
        SyncLock _loadLock
            If _full Is Nothing Then ActivateFull(ResolveActiveFull())
            Return _full
        End SyncLock
    End Function

    ''' <summary>Full supercheck callsign list; falls back to MASTER.SCP when
    ''' SCP.DB is not valid.</summary>
    Public Shared Function GetFullCallsigns() As IReadOnlyList(Of String)
        Dim info = GetActiveFull()
        ' If SCP.DB is invalid, this returns the MASTER.SCP list instead, which is itself empty
        ' when that list is invalid.
        If Not info.IsValid Then Return GetCallsigns()
        Return info.Calls
    End Function

    ''' <summary>True when <paramref name="callsign"/> appears in SCP.DB.</summary>
    Public Shared Function ContainsFull(ByVal callsign As String) As Boolean
        If String.IsNullOrEmpty(callsign) Then Return False
        Dim snapshot = Volatile.Read(_fullSet)
        ' An empty or missing set means SCP.DB is unloaded or invalid, so the answer comes from
        ' MASTER.SCP instead.
        If snapshot Is Nothing OrElse snapshot.Count = 0 Then Return Contains(callsign)
        Return snapshot.Contains(callsign.ToUpperInvariant())
    End Function

    ''' <summary>The active list, loading it on first access if
    ''' <see cref="BeginLoad"/> has not already run. Never throws: an
    ''' unreadable file yields an invalid instance.</summary>
    Public Shared Function GetActive() As ScpListInfo
        Dim info = Volatile.Read(_active)
        If info IsNot Nothing Then Return info
        SyncLock _loadLock
            ' Loads and activations of both lists share _loadLock. A concurrent BeginLoad waits
            ' here and then returns the same instance.
            If _active Is Nothing Then Activate(ResolveActive())
            Return _active
        End SyncLock
    End Function

    ''' <summary>All callsigns of the active list.</summary>
    Public Shared Function GetCallsigns() As IReadOnlyList(Of String)
        Dim info = GetActive()
        ' A rejected list yields no callsigns here, even though its Calls still holds the parsed
        ' entries.
        If Not info.IsValid Then Return Array.Empty(Of String)()
        Return info.Calls
    End Function

    ''' <summary>True when <paramref name="callsign"/> appears in the active list.</summary>
    Public Shared Function Contains(ByVal callsign As String) As Boolean
        If String.IsNullOrEmpty(callsign) Then Return False
        Dim snapshot = Volatile.Read(_set)
        If snapshot Is Nothing Then Return False
        Return snapshot.Contains(callsign.ToUpperInvariant())
    End Function

    ''' <summary>One line for the settings source section.</summary>
    Public Shared Function DescribeActive() As String
        Dim info = GetActive()
        Dim db = GetActiveFull()
        If db.IsValid Then
            Dim supercheck = If(info.IsValid,
                FormatCount(info.Calls.Count),
                "invalid")
            Return $"{FormatCount(db.Calls.Count)} calls · full database {db.ReleaseText} · {Origin(db.IsDownloaded, db.FileTimeUtc)} · MASTER.SCP {supercheck}"
        End If

        If Not info.IsValid Then Return "No valid callsign list: " & info.RejectReason
        Return $"Release {info.ReleaseText} · {FormatCount(info.Calls.Count)} calls · {Origin(info.IsDownloaded, info.FileTimeUtc)} · no full database ({db.RejectReason})"
    End Function

    ''' <summary>One compact status line: the database in use with its call
    ''' count, e.g. "54,655 calls · SCP.DB 2026.05.15". Falls back to
    ''' MASTER.SCP when the full database is not valid.</summary>
    Public Shared Function DescribeActiveShort() As String
        Dim db = GetActiveFull()
        If db.IsValid Then Return $"{FormatCount(db.Calls.Count)} calls · SCP.DB {db.ReleaseText}"
        Dim info = GetActive()
        If Not info.IsValid Then Return "No valid callsign list"
        Return $"{FormatCount(info.Calls.Count)} calls · MASTER.SCP {info.ReleaseText}"
    End Function

    ''' <summary>Where a loaded list comes from, in plain words.</summary>
    Private Shared Function Origin(ByVal isDownloaded As Boolean, ByVal fileTimeUtc As DateTime?) As String
        If Not isDownloaded Then Return "included with the app"
        ' The file time is stored in UTC and shown as a local date.
        Return If(fileTimeUtc.HasValue, "downloaded " & fileTimeUtc.Value.ToLocalTime().ToString("yyyy-MM-dd"), "downloaded")
    End Function

    ''' <summary>True when automatic updates are on and the last successful
    ''' download is at least <see cref="AutoUpdateIntervalDays"/> old (or has
    ''' never happened). Never throws.</summary>
    Public Shared Function IsAutoUpdateDue() As Boolean
        Try
            If Not ClassGeneralSettingsStore.ScpAutoUpdate Then Return False
            Dim last As DateTime
            ' An empty or unreadable timestamp means no download has happened yet, so the update
            ' is due.
            If Not DateTime.TryParse(ClassGeneralSettingsStore.ScpLastDownloadUtc, CultureInfo.InvariantCulture,
                                     DateTimeStyles.RoundtripKind, last) Then Return True
            ' The "o" format written after a download round-trips as UTC. Example: a last download
            ' 6.5 days ago is not due, while one 7.0 days ago is.
            Return (DateTime.UtcNow - last.ToUniversalTime()).TotalDays >= AutoUpdateIntervalDays
        Catch ex As Exception
            ' Any failure reading the settings counts as not due, so startup never triggers a
            ' download by mistake.
            Return False
        End Try
    End Function

    Private Shared Function Fail(ByVal message As String) As ScpUpdateResult
        Return New ScpUpdateResult With {.Success = False, .Message = message}
    End Function

    Private Shared Sub Activate(ByVal info As ScpListInfo)
        Dim callSet = New HashSet(Of String)(info.Calls, StringComparer.Ordinal)
        If Not info.IsValid Then callSet.Clear()
        ' The set is published before the list so that any reader who sees IsLoaded true also
        ' finds the matching lookup set. Reversing the two writes would let Contains briefly
        ' answer from a stale or missing set. A rejected list gets an empty set, so Contains
        ' answers False even though Calls still holds the parsed entries.
        Volatile.Write(_set, callSet)
        Volatile.Write(_active, info)
    End Sub

    Private Shared Function ResolveActive() As ScpListInfo
        Try
            ' This runs on the first load of each process and removes the file left at the old
            ' download target.
            If File.Exists(LegacyDownloadedPath) Then File.Delete(LegacyDownloadedPath)
        Catch ex As Exception
            ' Deleting the old payload is cleanup only.
        End Try

        ' MASTER.SCP always comes from the bundled file. Newer data reaches lookups only through
        ' SCP.DB.
        Dim bundled = ReadFile(BundledPath, isDownloaded:=False)
        Return bundled
    End Function

    Private Shared Function ReadFile(ByVal filePath As String, ByVal isDownloaded As Boolean) As ScpListInfo
        Try
            If Not File.Exists(filePath) Then
                Return New ScpListInfo With {.SourcePath = filePath, .IsDownloaded = isDownloaded,
                                             .RejectReason = "file not found"}
            End If

            ' ASCII decoding turns any non-ASCII byte into '?', which the callsign-shape check
            ' then presumably rejects. FileTimeUtc is set only when the file was actually read.
            Dim info = Parse(File.ReadAllLines(filePath, Encoding.ASCII), filePath, isDownloaded)
            info.FileTimeUtc = File.GetLastWriteTimeUtc(filePath)
            Return info
        Catch ex As Exception
            Return New ScpListInfo With {.SourcePath = filePath, .IsDownloaded = isDownloaded,
                                         .RejectReason = "read error: " & ex.Message}
        End Try
    End Function

    ''' <summary>Parse MASTER.SCP text: a '#' header line may carry the release
    ''' date, lines starting with "!!" are skipped, and entries of 3 to 12
    ''' characters that look like callsigns are collected. A list with fewer than
    ''' <see cref="MinimumCallCount"/> valid entries is rejected.</summary>
    Friend Shared Function Parse(ByVal lines As IEnumerable(Of String), ByVal sourcePath As String,
                                 ByVal isDownloaded As Boolean) As ScpListInfo
        Dim info As New ScpListInfo With {.SourcePath = sourcePath, .IsDownloaded = isDownloaded}
        Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
        Dim calls As New List(Of String)(52000)

        For Each rawLine In lines
            Dim line = rawLine.Trim()
            If line.Length = 0 Then Continue For

            If line.StartsWith("#", StringComparison.Ordinal) Then
                ' Header line: only "# Release yyyy.MM.dd" is interesting.
                Dim text = line.TrimStart("#"c).Trim()
                Dim parsed As DateTime
                ' Only the first "Release" header counts. Substring(8) skips exactly "Release ".
                If info.ReleaseDate Is Nothing AndAlso text.StartsWith("Release ", StringComparison.OrdinalIgnoreCase) _
                        AndAlso DateTime.TryParseExact(text.Substring(8).Trim(), "yyyy.MM.dd",
                            CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then
                    info.ReleaseDate = parsed
                End If
            ElseIf line.StartsWith("!!", StringComparison.Ordinal) Then
                ' Lines starting with "!!" are skipped.
            ElseIf line.Length >= 3 AndAlso line.Length <= 12 Then
                line = line.ToUpperInvariant()
                ' Entries are uppercased before the shape check and deduplication, so "k1abc" and
                ' "K1ABC" collapse to the first one seen, in file order.
                If IsCallsignShaped(line) AndAlso seen.Add(line) Then calls.Add(line)
            End If
        Next

        info.Calls = calls
        ' Calls is kept even on rejection. Example: 44,999 entries give "only 44,999 callsigns (at
        ' least 45,000 required)".
        If calls.Count < MinimumCallCount Then
            info.RejectReason =
                $"only {FormatCount(calls.Count)} callsigns (at least {FormatCount(MinimumCallCount)} required)"
        Else
            info.IsValid = True
        End If
        Return info
    End Function

    Private Shared Function FormatCount(ByVal n As Integer) As String
        ' The invariant "N0" format always gives comma grouping, e.g. 54,655, whatever the user's
        ' culture.
        Return n.ToString("N0", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function IsCallsignShaped(ByVal entry As String) As Boolean
        Return ClassScpDatabase.IsCallsignShaped(entry)
    End Function

    ' ----- Full database (SCP.DB) ------------------------------------------------
    Private Shared Sub ActivateFull(ByVal info As ScpDatabaseInfo)
        Dim callSet = New HashSet(Of String)(If(info.IsValid, info.Calls, Array.Empty(Of String)()),
                                             StringComparer.Ordinal)
        ' The set is written before the database, matching the order in Activate. An invalid
        ' database gets an empty set, which makes ContainsFull fall back to the MASTER.SCP list.
        Volatile.Write(_fullSet, callSet)
        Volatile.Write(_full, info)
    End Sub

    ''' <summary>Pick the newer of the bundled and downloaded databases by
    ''' GeneratedUtc; when only one is valid, that one, else the bundled copy.</summary>
    Private Shared Function ResolveActiveFull() As ScpDatabaseInfo
        Dim downloaded = ClassScpDatabase.ReadFile(DownloadedDatabasePath, isDownloaded:=True)
        Dim bundled = ClassScpDatabase.ReadFile(BundledDatabasePath, isDownloaded:=False)

        ' A missing GeneratedUtc counts as DateTime.MinValue, so a dated copy wins over an undated
        ' one. A tie, including both undated, picks the downloaded copy.
        If downloaded.IsValid AndAlso bundled.IsValid Then Return If(
            DateTime.Compare(downloaded.GeneratedUtc.GetValueOrDefault(DateTime.MinValue),
                             bundled.GeneratedUtc.GetValueOrDefault(DateTime.MinValue)) >= 0,
            downloaded, bundled)
        ' When neither copy is valid, the bundled one is returned so its RejectReason is what gets
        ' reported.
        Return If(downloaded.IsValid, downloaded, bundled)
    End Function

    Public NotInheritable Class ScpListInfo
        Public Property SourcePath As String = ""
        Public Property IsDownloaded As Boolean
        Public Property ReleaseDate As DateTime?
        Public Property Calls As IReadOnlyList(Of String) = Array.Empty(Of String)()
        Public Property IsValid As Boolean
        Public Property RejectReason As String = ""
        Public Property FileTimeUtc As DateTime?

        Public ReadOnly Property ReleaseText As String
            Get
                If Not ReleaseDate.HasValue Then Return "unknown release"
                Return ReleaseDate.Value.ToString("yyyy.MM.dd")
            End Get
        End Property
    End Class

    '--------------------------------------------------------------------------------
    ' Updates: user-triggered downloads and the automatic cadence.
    '--------------------------------------------------------------------------------

    Public NotInheritable Class ScpUpdateResult
        Public Property Success As Boolean
        Public Property Message As String = ""
    End Class

    ''' <summary>Raised on the thread that changed the active database once a
    ''' newly downloaded one is active. Consumers must marshal onto the UI
    ''' thread themselves.</summary>
    Public Shared Event ListChanged As EventHandler

    ''' <summary>Run the automatic SCP update: refresh the full database when
    ''' automatic updates are on and the last update is at least
    ''' <see cref="AutoUpdateIntervalDays"/> days old, otherwise just begin
    ''' loading. A failed download keeps the current list. Never throws;
    ''' cancel via <paramref name="cancel"/> to abort a running update.</summary>
    Public Shared Async Function RefreshIfDueAsync(Optional ByVal cancel As CancellationToken = Nothing,
                                                   Optional ByVal progress As Action(Of Long) = Nothing) As Task
        Try
            If IsAutoUpdateDue() Then
                Await DownloadUpdateAsync(cancel, progress)
            Else
                BeginLoad()
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>Download SCP.DB. Only a complete download that yields a valid
    ''' database replaces the downloaded copy and is activated. Reports the
    ''' outcome as a message.</summary>
    Public Shared Async Function DownloadUpdateAsync(Optional ByVal cancel As CancellationToken = Nothing,
                                                    Optional ByVal progress As Action(Of Long) = Nothing) _
            As Task(Of ScpUpdateResult)
        ' Only the caller that flips the flag from 0 to 1 proceeds. A second caller gets Success
        ' False and does not reset the flag, because this return sits outside the Try whose
        ' Finally clears it.
        If Interlocked.Exchange(_downloadRunning, 1) = 1 Then
            Return New ScpUpdateResult With {.Message = "An update is already running."}
        End If
        Try
            ' The first access may parse SCP.DB from disk, so it runs off the caller's thread.
            Dim previous = Await Task.Run(Function() GetActiveFull())
            Dim outcome = Await UpdateDatabaseAsync(previous, cancel, progress)

            If outcome.Success Then
                Try
                    Dim now = DateTime.UtcNow
                    ' Failing to store the timestamp is swallowed. The download still counts, but
                    ' IsAutoUpdateDue may ask for it again.
                    ClassGeneralSettingsStore.ScpLastDownloadUtc = now.ToString("o", CultureInfo.InvariantCulture)
                    ClassGeneralSettingsStore.Save()
                Catch intentional As Exception
                End Try

                ' The copies are resolved again rather than the fresh download being activated
                ' directly. If the bundled copy has a newer GeneratedUtc, it stays active even
                ' after a successful download.
                Dim resolvedDb = Await Task.Run(Function() ResolveActiveFull())
                ' Activation is serialized with first-time loads, so GetActiveFull never
                ' interleaves with this swap.
                SyncLock _loadLock
                    ActivateFull(resolvedDb)
                End SyncLock
                ' This is raised after every successful download, including "Up to date", and on
                ' the downloading thread.
                RaiseEvent ListChanged(Nothing, EventArgs.Empty)
            End If

            Dim message = outcome.Message
            ' A cancelled run reports one uniform message whichever step noticed the cancellation.
            If cancel.IsCancellationRequested AndAlso Not outcome.Success Then
                message = "Update cancelled; the current list stays."
            End If
            Return New ScpUpdateResult With {.Success = outcome.Success, .Message = message}
        Finally
            Volatile.Write(_downloadRunning, 0)
        End Try
    End Function

    Private Shared Async Function UpdateDatabaseAsync(ByVal previous As ScpDatabaseInfo,
            ByVal cancel As CancellationToken, ByVal progress As Action(Of Long)) As Task(Of ScpUpdateResult)
        Dim download = Await DownloadBytesAsync(DatabaseDownloadUrl, MaxDatabaseDownloadBytes, cancel, progress)
        ' A non-Nothing error text means Item1 is Nothing.
        If download.Item2 IsNot Nothing Then Return Fail($"Full database: {download.Item2} Keeping release {previous.ReleaseText}.")
        Dim databasePath = DownloadedDatabasePath
        ' This fixed temp name is why _downloadRunning allows only one download at a time.
        Dim temp = databasePath & ".tmp"
        Dim database As ScpDatabaseInfo
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(databasePath))
            File.WriteAllBytes(temp, download.Item1)
            database = Await Task.Run(Function() ClassScpDatabase.ReadFile(temp, isDownloaded:=True))
            If Not database.IsValid Then
                ' The rejected temp file is removed, leaving only the previous copy on disk.
                File.Delete(temp)
                Return Fail($"Full database rejected: {database.RejectReason}. Keeping release {previous.ReleaseText}.")
            End If
            ' The existing downloaded copy is replaced only after the temp file parsed as valid. A
            ' rejected or partial download therefore never overwrites it.
            MoveFile(temp, databasePath, True)
        Catch ex As Exception
            Try
                If File.Exists(temp) Then File.Delete(temp)
            Catch
            End Try
            Return Fail($"Could not save the full database ({ex.Message}). Keeping release {previous.ReleaseText}.")
        End Try

        ' "Up to date" requires the same GeneratedUtc as a valid previous database. Both being
        ' Nothing also counts as equal, but only when the previous copy was valid.
        Dim message = If(Nullable.Equals(database.GeneratedUtc, previous.GeneratedUtc) AndAlso previous.IsValid,
            $"Up to date: {FormatCount(database.Calls.Count)} calls (full database {database.ReleaseText}).",
            $"Updated: {FormatCount(database.Calls.Count)} calls (full database {database.ReleaseText}).")
        Return New ScpUpdateResult With {.Success = True, .Message = message}
    End Function

    ''' <summary>Plain HTTP GET. Returns the body, or an error description.</summary>
    Private Shared Async Function DownloadBytesAsync(ByVal url As String, ByVal maxBytes As Integer,
            ByVal cancel As CancellationToken, ByVal progress As Action(Of Long)) As Task(Of (Byte(), String))
        Try
            Using http As New HttpClient()
                http.Timeout = DownloadTimeout
                http.DefaultRequestHeaders.UserAgent.ParseAdd("OpenShack/" & ClassAppVersion.GetInstalledVersion())
                Using response = Await http.GetAsync(url, HttpCompletionOption.ResponseHeadersRead, cancel)
                    If Not response.IsSuccessStatusCode Then
                        Return (Nothing, $"Download failed (HTTP {CInt(response.StatusCode)}).")
                    End If
                    ' A missing Content-Length reads as 0 and passes this check. Oversized bodies
                    ' are then caught while streaming, after at most one 16 KiB chunk past the 32
                    ' MiB (33,554,432 byte) cap.
                    If response.Content.Headers.ContentLength.GetValueOrDefault() > maxBytes Then
                        Return (Nothing, "Download rejected: file too large.")
                    End If

                    ' HttpClient.Timeout only covers the wait for headers because of
                    ' ResponseHeadersRead. The body read gets its own two-minute budget, so a
                    ' whole download can take up to about four minutes.
                    Using timeoutCancel As New CancellationTokenSource(DownloadTimeout)
                        Using linkedCancel = CancellationTokenSource.CreateLinkedTokenSource(cancel, timeoutCancel.Token)
                            Using body = Await response.Content.ReadAsStreamAsync(linkedCancel.Token)
                                Using buffer As New MemoryStream()
                                    Dim chunk(16383) As Byte
                                    Dim lastReport = Date.MinValue
                                    Dim read = Await body.ReadAsync(chunk, 0, chunk.Length, linkedCancel.Token)
                                    While read > 0
                                        buffer.Write(chunk, 0, read)
                                        If buffer.Length > maxBytes Then Return (Nothing, "Download rejected: file too large.")
                                        ' Progress is throttled to one report every 250 ms. Since
                                        ' lastReport starts at MinValue, the first chunk always
                                        ' reports. The final byte count may go unreported.
                                        If progress IsNot Nothing AndAlso (DateTime.UtcNow - lastReport).TotalMilliseconds >= 250 Then
                                            lastReport = DateTime.UtcNow : progress(buffer.Length)
                                        End If
                                        read = Await body.ReadAsync(chunk, 0, chunk.Length, linkedCancel.Token)
                                    End While
                                    Return (buffer.ToArray(), Nothing)
                                End Using
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As OperationCanceledException When cancel.IsCancellationRequested
            Return (Nothing, "Update cancelled.")
        Catch ex As OperationCanceledException
            Return (Nothing, $"Download timed out after {DownloadTimeout.TotalMinutes:0} minutes.")
        Catch ex As Exception
            Return (Nothing, $"Download failed ({ex.Message}).")
        End Try
    End Function
End Class
End Namespace
