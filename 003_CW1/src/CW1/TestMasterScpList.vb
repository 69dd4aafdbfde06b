' Runs self-checks on the MASTER.SCP list parser and the SCP.DB offline database reader, and
' returns a plain-text report of PASS and FAIL lines. Each check goes through Check, which appends
' one line to a shared StringBuilder and bumps pass or fail counters passed ByRef, so
' RunFullDatabaseTests adds to the same totals. Inputs are the files shipped under Resources next
' to the assembly, lists made in memory, and a throwaway SQLite file in a temp folder. The summary
' line is inserted at the top only after every check has run.
Imports System.Text
Imports System.Threading

Namespace CW1
''' <summary>
''' Verifies the MASTER.SCP shipping, filtering and download rules in <see cref="ClassMasterScpList"/>,
''' and the offline database in <see cref="ClassScpDatabase"/>.
''' Returns a text report.
''' </summary>
Module TestMasterScpList

    ''' <summary>
    ''' Runs every check in order and returns the report; the bundled list parsed here is passed on
    ''' to the database checks for the subset comparisons.
    ''' </summary>
    Public Function RunTests() As String
        Dim sb As New StringBuilder
        Dim passed As Integer = 0
        Dim failed As Integer = 0

        ' --- The copy shipped with the app ----------------------------------
        Dim bundledPath As String = System.IO.Path.Combine(
            System.IO.Path.GetDirectoryName(GetType(ClassMasterScpList).Assembly.Location),
            "Resources", "MASTER.SCP")
        ' The bundled list sits in a Resources folder beside the running assembly;
        ' File.ReadAllLines throws if it is absent, so a missing copy aborts the run rather than
        ' recording a FAIL.
        Dim shipped = ClassMasterScpList.Parse(System.IO.File.ReadAllLines(bundledPath), bundledPath, False)
        Check(sb, passed, failed, "shipped MASTER.SCP is valid", shipped.IsValid, shipped.RejectReason)
        Check(sb, passed, failed, "shipped MASTER.SCP has a release date", shipped.ReleaseDate.HasValue, shipped.ReleaseText)
        Check(sb, passed, failed, "shipped list skips the !!Order directive",
            Not shipped.Calls.Any(Function(c) c.StartsWith("!")), $"{shipped.Calls.Count} calls")
        ' The bundled copy drops the VER release stamp.
        Dim verStamped = shipped.Calls.Where(Function(c) c.StartsWith("VER2", StringComparison.Ordinal)).ToList()
        ' The detail lists any surviving VER2 entries, so a failure shows exactly which stamps
        ' slipped through.
        Check(sb, passed, failed, "shipped list drops the VER release stamp",
            verStamped.Count = 0, String.Join(",", verStamped))
        ' VER20261111 and its lower-case form must both go, while VE3ABC shares only the first two
        ' letters and must stay, so the expected result is VE3ABC, DL2CC in input order.
        Dim verInline = ClassMasterScpList.Parse({"VER20261111", "ver20261111", "VE3ABC", "DL2CC"}, "", False)
        Check(sb, passed, failed, "the VER stamp is dropped in any case; VE3ABC stays",
            verInline.Calls.SequenceEqual({"VE3ABC", "DL2CC"}), String.Join(",", verInline.Calls))
        ' Calls where any slash part shows three letters before the first digit
        ' (rare calls such as SSP3HLM) are dropped. 3DA0RS, /QRP and portable
        ' prefixes (KH6/, VP2M, 4U1I) are kept.
        Dim rare = shipped.Calls.Where(Function(c) {"SSP3HLM", "PIA3DHR", "YYR7J", "USN55SWL"}.Contains(c)).ToList()
        ' Only these four known rare calls are looked up, rather than every entry in the bundled
        ' list.
        Check(sb, passed, failed, "shipped list drops calls with three letters before the digit",
            rare.Count = 0, String.Join(",", rare))
        ' Traced: SSP3HLM has three letters before its digit; DL/SSP3HLM fails on its second part
        ' and SP3HLM/AAA1 on AAA1. SP3HLM has two letters, 3DA0RS starts with a digit, and QRP has
        ' no digit, so all three stay.
        Dim rareKept = ClassMasterScpList.Parse({"SSP3HLM", "DL/SSP3HLM", "SP3HLM/AAA1", "SP3HLM",
            "3DA0RS", "DL/W1ABC", "W1ABC/QRP", "KH6/K1ABC", "VP2MXX", "4U1ITU"}, "", False)
        Check(sb, passed, failed, "three letters before a digit is dropped in any slash part; 3DA0RS, /QRP and portable prefixes stay",
            rareKept.Calls.SequenceEqual({"SP3HLM", "3DA0RS", "DL/W1ABC", "W1ABC/QRP", "KH6/K1ABC", "VP2MXX", "4U1ITU"}),
            String.Join(",", rareKept.Calls))

        ' --- Validity threshold ---------------------------------------------
        Dim full = Synthetic(45000)
        Check(sb, passed, failed, "exactly 45,000 calls is valid", ClassMasterScpList.Parse(full, "", False).IsValid, "")
        Dim small = Synthetic(44999)
        Dim tooSmall = ClassMasterScpList.Parse(small, "", False)
        Check(sb, passed, failed, "44,999 calls is rejected", Not tooSmall.IsValid, tooSmall.RejectReason)

        ' --- Filtering, de-duplication and the floor -------------------------
        ' 44,999 good calls plus duplicates, junk and a comment must reduce to
        ' 44,999 distinct entries and so still fail the threshold.
        Dim noisy As New List(Of String)(small)
        ' Lower-case copies such as dl0x must collapse onto DL0X, so the 500 extra lines must not
        ' raise the count.
        noisy.AddRange(small.Take(500).Select(Function(c) c.ToLowerInvariant()))
        ' Comment, blank, directive and malformed lines must all be discarded; if any survived,
        ' the count would pass 44,999.
        noisy.AddRange({"!!Order,1,1", "# comment", "", "CQ", "TEST", "ABCDEF", "<html>",
            "DL1ABC-XYZ", "ABCDEFGHIJK1234"})
        Dim dedup = ClassMasterScpList.Parse(noisy, "", False)
        Check(sb, passed, failed, "duplicates and junk do not reach the floor",
            Not dedup.IsValid AndAlso dedup.Calls.Count = 44999, $"{dedup.Calls.Count} calls")

        ' --- Other rejections ------------------------------------------------
        Dim tiny = ClassMasterScpList.Parse(Synthetic(200), "", False)
        Check(sb, passed, failed, "a 200-call hand-made list is rejected", Not tiny.IsValid, tiny.RejectReason)

        ' A page with no usable calls must come back invalid with an empty call list rather than a
        ' partial one.
        Dim htmlInfo = ClassMasterScpList.Parse({"<!DOCTYPE html>", "<html><body>503 Service Unavailable</body></html>"}, "", True)
        Check(sb, passed, failed, "an HTML error page is rejected",
            Not htmlInfo.IsValid AndAlso htmlInfo.Calls.Count = 0, htmlInfo.RejectReason)

        ' --- Release header --------------------------------------------------
        Dim withRelease As New List(Of String) From {"!!Order,1,1", "#", "# Super Check Partial", "# Release 2026.10.02"}
        ' The header lines come before 45,000 valid calls, so the header can be parsed on a list
        ' that is otherwise valid.
        withRelease.AddRange(full)
        Dim headerInfo = ClassMasterScpList.Parse(withRelease, "", True)
        Check(sb, passed, failed, "release header parsed",
            headerInfo.ReleaseDate.HasValue AndAlso headerInfo.ReleaseDate.Value = New Date(2026, 10, 2), headerInfo.ReleaseText)

        ' --- Download: a cancelled update must not disturb the active list ---
        Dim wroteBefore As Date = If(System.IO.File.Exists(ClassMasterScpList.DownloadedDatabasePath),
            System.IO.File.GetLastWriteTimeUtc(ClassMasterScpList.DownloadedDatabasePath), Date.MinValue)
        ' Declared outside the Using block because it is filled after the cancellation checks
        ' finish.
        Dim activeNow As ClassMasterScpList.ScpListInfo
        Dim appDataCopy As String
        Using cts As New CancellationTokenSource()
            ' Cancelling before the call means the download starts with a token that is already
            ' cancelled.
            cts.Cancel()
            Dim result = ClassMasterScpList.DownloadUpdateAsync(cts.Token, Nothing).GetAwaiter().GetResult()
            ' Date.MinValue stands for an absent file, so absent before and after counts as
            ' unchanged.
            Dim wroteAfter As Date = If(System.IO.File.Exists(ClassMasterScpList.DownloadedDatabasePath),
                System.IO.File.GetLastWriteTimeUtc(ClassMasterScpList.DownloadedDatabasePath), Date.MinValue)
            Check(sb, passed, failed, "cancelled download keeps the current list",
                result.Success = False AndAlso result.Message.StartsWith("Update cancelled") _
                AndAlso wroteBefore = wroteAfter, result.Message)
            Check(sb, passed, failed, "cancelled download reports one plain line",
                result.Message = "Update cancelled; the current list stays.", result.Message)
        End Using
        ' MASTER.SCP is shipping only: the bundled copy is active and nothing
        ' is copied under AppData.
        activeNow = ClassMasterScpList.GetActive()
        ' The path under the AppData root where a copied MASTER.SCP would land; its absence is
        ' part of the check.
        appDataCopy = System.IO.Path.Combine(ClassAppDataPaths.GetRoot(), "SCP", "MASTER.SCP")
        Check(sb, passed, failed, "MASTER.SCP: only the copy included with the app is used",
            activeNow.IsDownloaded = False AndAlso
            String.Equals(activeNow.SourcePath, ClassMasterScpList.BundledPath, StringComparison.OrdinalIgnoreCase) AndAlso
            Not System.IO.File.Exists(appDataCopy), activeNow.SourcePath)

        ' --- Offline database (SCP.DB) --------------------------------------
        RunFullDatabaseTests(sb, passed, failed, shipped)

        ' Inserted at position zero because the totals are known only after every check has
        ' appended its line.
        sb.Insert(0, $"MASTER.SCP tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' SCP.DB — the offline database: the shipped copy under Resources,
    ''' validation and the MASTER.SCP fallback.
    ''' </summary>
    Private Sub RunFullDatabaseTests(sb As StringBuilder, ByRef passed As Integer, ByRef failed As Integer,
                                     shipped As ClassMasterScpList.ScpListInfo)
        ' The database shipped with the app under Resources.
        Dim dbInfo = ClassScpDatabase.ReadFile(System.IO.Path.Combine(
            System.IO.Path.GetDirectoryName(GetType(ClassMasterScpList).Assembly.Location),
            "Resources", "SCP.DB"), False)
        ' The shipped database is read in the same way as the shipped list, from Resources beside
        ' the assembly.
        Check(sb, passed, failed, "shipped SCP.DB is valid", dbInfo.IsValid, dbInfo.RejectReason)
        Check(sb, passed, failed, "shipped SCP.DB has a generation date", dbInfo.GeneratedUtc.HasValue, dbInfo.ReleaseText)
        Check(sb, passed, failed, "shipped SCP.DB holds more calls than MASTER.SCP",
            dbInfo.Calls.Count > shipped.Calls.Count, $"{dbInfo.Calls.Count} vs {shipped.Calls.Count}")
        ' MASTER.SCP entries must be a subset of the full database.
        Dim dbSet As New HashSet(Of String)(dbInfo.Calls, StringComparer.Ordinal)
        ' Ordinal lookup means a call differing only in case from a database entry counts as
        ' missing.
        Dim notSuperset = shipped.Calls.Where(Function(c) Not dbSet.Contains(c)).ToList()
        ' Only the first five missing calls go into the detail, keeping a failure line short.
        Check(sb, passed, failed, "every MASTER.SCP call is in SCP.DB", notSuperset.Count = 0, String.Join(",", notSuperset.Take(5)))
        Check(sb, passed, failed, "ON4MA (below the 50k threshold) is in SCP.DB, not in MASTER.SCP",
            dbSet.Contains("ON4MA") AndAlso Not shipped.Calls.Contains("ON4MA"), "")
        ' Compares the read order with an ordinal sort, so culture-aware ordering would fail this
        ' check.
        Check(sb, passed, failed, "SCP.DB calls are sorted ordinally",
            dbInfo.Calls.SequenceEqual(dbInfo.Calls.OrderBy(Function(c) c, StringComparer.Ordinal)), "")

        ' A new GUID in N format gives a fresh folder each run, so leftovers from an earlier run
        ' cannot affect these checks.
        Dim tempDir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "OpenShackScpDbTest-" & Guid.NewGuid().ToString("N"))
        System.IO.Directory.CreateDirectory(tempDir)
        Try
            ' none.db is never created, so the reader must report the exact reason text rather
            ' than throw.
            Dim missingInfo = ClassScpDatabase.ReadFile(System.IO.Path.Combine(tempDir, "none.db"), False)
            Check(sb, passed, failed, "a missing SCP.DB is rejected", Not missingInfo.IsValid AndAlso missingInfo.RejectReason = "file not found", missingInfo.RejectReason)
            Dim errorDb As String = System.IO.Path.Combine(tempDir, "error.db")
            ' Plain HTML text is not a SQLite file; the reader must turn the failure into a reject
            ' reason starting with read error.
            System.IO.File.WriteAllText(errorDb, "<html><body>502 Bad Gateway</body></html>")
            Dim errorInfo = ClassScpDatabase.ReadFile(errorDb, False)
            Check(sb, passed, failed, "an error page saved as SCP.DB is rejected, not thrown",
                Not errorInfo.IsValid AndAlso errorInfo.RejectReason.StartsWith("read error"), errorInfo.RejectReason)

            ' A constructed but structurally sound database under the 60,000 floor.
            Dim sparseDb As String = System.IO.Path.Combine(tempDir, "small.db")
            Dim smallInfo As ClassScpDatabase.ScpDatabaseInfo
            ' Pooling=False makes disposing the connection release the file handle; with pooling
            ' the handle could stay open and block the delete.
            Using sparseConn As New Microsoft.Data.Sqlite.SqliteConnection($"Data Source={sparseDb};Pooling=False")
                sparseConn.Open()
                Using createSmall = sparseConn.CreateCommand()
                    createSmall.CommandText =
                        "CREATE TABLE callsigns (callsign TEXT PRIMARY KEY); " &
                        "CREATE TABLE metadata (key TEXT, value TEXT); " &
                        "INSERT INTO metadata VALUES ('generated', '2026-10-14T00:02:30Z'); " &
                        "INSERT INTO callsigns VALUES ('DL2CC'), ('on4ma'), ('TEST'), ('SP6CIK');"
                    createSmall.ExecuteNonQuery()
                End Using
            End Using
            ' Read only after the writing connection is disposed, so the reader sees the committed
            ' rows.
            smallInfo = ClassScpDatabase.ReadFile(sparseDb, False)
            Check(sb, passed, failed, "a database under 60,000 calls is rejected",
                Not smallInfo.IsValid AndAlso smallInfo.RejectReason.StartsWith("only 3 callsigns"), smallInfo.RejectReason)
            ' Entries are upper-cased and filtered exactly as MASTER.SCP input
            ' is (TEST is dropped).
            Check(sb, passed, failed, "SCP.DB entries are upper-cased and filtered like MASTER.SCP (TEST dropped)",
                smallInfo.Calls.SequenceEqual({"DL2CC", "ON4MA", "SP6CIK"}) AndAlso
                smallInfo.ReleaseText = "2026.10.14", String.Join(",", smallInfo.Calls) & " " & smallInfo.ReleaseText)
            ' The reader closes its connection, leaving the file unlocked.
            System.IO.File.Delete(sparseDb)
            ' If the reader left the file open, File.Delete would throw and end the run instead of
            ' recording a FAIL.
            Check(sb, passed, failed, "the reader leaves the file unlocked", Not System.IO.File.Exists(sparseDb), "")
        Finally
            ' Cleanup errors are swallowed so a leftover temp folder cannot change the report.
            Try
                System.IO.Directory.Delete(tempDir, True)
            Catch
            End Try
        End Try

        ' The recognition list falls back to MASTER.SCP and never ends up empty.
        Check(sb, passed, failed, "recognition falls back to MASTER.SCP, never to an empty list",
            ClassMasterScpList.GetFullCallsigns().Count >= 45000, ClassMasterScpList.GetFullCallsigns().Count.ToString())
    End Sub

    ''' <summary>
    ''' Builds distinct calls of the form DL{i}X, from DL0X up to DL{count-1}X, so count is also the
    ''' number of distinct entries.
    ''' </summary>
    Private Function Synthetic(count As Integer) As List(Of String)
        Dim list As New List(Of String)(count)
        For i = 0 To count - 1
            list.Add($"DL{i}X")
        Next
        Return list
    End Function

    ''' <summary>
    ''' The detail text appears only on FAIL lines; passing checks show just their name.
    ''' </summary>
    Private Sub Check(sb As StringBuilder, ByRef passed As Integer, ByRef failed As Integer,
                      name As String, ok As Boolean, detail As String)
        If ok Then
            passed += 1
            sb.AppendLine($"PASS  {name}")
        Else
            failed += 1
            sb.AppendLine($"FAIL  {name}  ({detail})")
        End If
    End Sub

End Module
End Namespace
