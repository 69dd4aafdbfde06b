Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' Russian oblast / region view of the contest. Regions cannot be detected
''' from the callsign alone, so this service holds the official RDXC
''' "RUSSIAN REGIONS" table (prefix digit + suffix letter -> region code). The
''' table is loaded from the downloaded copy or the bundled one, and can be
''' fetched and refreshed from the website.
''' </summary>
Public NotInheritable Class ClassRdxcService
    Private Sub New()
    End Sub

    Friend Const MinimumRows As Integer = 80

    Private Const SourceUrl As String = "https://www.rdxc.org/info"

    ' The downloaded copy is re-fetched at most once a month.
    Private Const RefreshDays As Double = 30.0

    Private Const TableHeader As String = "Name;Abbr;Px;Sx;"

    Public Const RussianCallerShare As Double = 1.0 / 3.0

    Private Shared ReadOnly _russianShape As New Regex(
        "^(R[A-Z]?|U[A-I])(\d)([A-Z]+)$", RegexOptions.Compiled)

    ' The Russian DXCC entities.
    Private Shared ReadOnly _russianEntities As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) _
        From {"UA", "UA9", "UA2", "R1FJ"}

    ' The parsed region table -- the downloaded copy if present, else the bundle.
    Friend NotInheritable Class RegionTable
        Public Property Map As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Public Property Codes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Property Rows As Integer
        Public Property IsValid As Boolean
        Public Property RejectReason As String = ""
    End Class

    Private Shared _table As RegionTable
    Private Shared _russianCalls As List(Of String)
    Private Shared _fetchRunning As Boolean
    Private Shared ReadOnly _lock As New Object

    Public Shared ReadOnly Property BundledPath As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "RDXC_OBLASTS.txt")
        End Get
    End Property

    Public Shared ReadOnly Property DownloadedPath As String
        Get
            Return Path.Combine(ClassAppDataPaths.GetRoot(), "RDXC", "RDXC_OBLASTS.txt")
        End Get
    End Property

    Public Shared ReadOnly Property OblastCount As Integer
        Get
            Dim t = ActiveTable()
            Return If(t.IsValid, t.Codes.Count, 0)
        End Get
    End Property

    ''' <summary>
    ''' True for RI1A calls, and for calls of Russian shape that resolve to one
    ''' of the Russian DXCC entities.
    ''' </summary>
    Public Shared Function IsRussianCall(callsign As String) As Boolean
        Dim base = BaseCall(callsign)
        ' RI1A calls count as Russian without the shape or cty.dat check.
        If base.StartsWith("RI1A", StringComparison.Ordinal) Then Return True
        If Not _russianShape.IsMatch(base) Then Return False
        Try
            Dim m = ClassCtyDat.Instance.Resolve(base)
            Return m.Resolved AndAlso _russianEntities.Contains(m.DxccPrefix)
        Catch
            Return False
        End Try
    End Function

    Public Shared Function TryGetOblast(callsign As String, ByRef oblast As String) As Boolean
        oblast = OblastFor(ActiveTable(), callsign)
        Return oblast.Length > 0
    End Function

    Public Shared Function IsOblastCode(code As String) As Boolean
        Dim t = ActiveTable()
        ' Nothing is treated as an empty code, which is never in the set.
        Return t.IsValid AndAlso t.Codes.Contains(If(code, "").Trim())
    End Function

    ''' <summary>
    ''' A random Russian callsign from the master callsign list that maps to a
    ''' region, or Nothing if there is none. The list is built once and cached.
    ''' </summary>
    Public Shared Function NextRussianCall() As String
        Dim calls As List(Of String)
        SyncLock _lock
            calls = _russianCalls
        End SyncLock
        If calls Is Nothing Then
            Dim t = ActiveTable()
            calls = New List(Of String)()
            If t.IsValid Then
                For Each raw In New ClassTexts().LoadMasterCallsigns()
                    Dim c = raw.Trim().ToUpperInvariant()
                    ' The table lookups come first, so only calls that have a region reach the
                    ' cty.dat lookup.
                    If _russianShape.IsMatch(c) AndAlso OblastFor(t, c).Length > 0 AndAlso IsRussianCall(c) Then
                        calls.Add(c)
                    End If
                Next
            End If
            SyncLock _lock
                If ReferenceEquals(_table, t) Then _russianCalls = calls
            End SyncLock
        End If
        ' An empty list is cached as well, so there is no retry until a refresh resets it.
        If calls.Count = 0 Then Return Nothing
        Return calls(SharedRandom.Next(calls.Count))
    End Function

    Private Shared Function SafeResolve(callsign As String) As CtyMatch
        Try
            Dim m = ClassCtyDat.Instance.Resolve(If(callsign, "").Trim().ToUpperInvariant())
            Return If(m.Resolved, m, Nothing)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' QSO points credited to <paramref name="userCall"/>: a non-Russian working a
    ''' Russian scores 10; Russian-to-Russian scores 2 on the same continent, else 5;
    ''' otherwise 2 within the same DXCC entity, 3 on the same continent, else 5.
    ''' </summary>
    Public Shared Function QsoPoints(userCall As String, partnerCall As String) As Integer
        Dim uRu = IsRussianCall(userCall)
        Dim pRu = IsRussianCall(partnerCall)
        ' A non-Russian working a Russian.
        If pRu AndAlso Not uRu Then Return 10
        ' An unresolved call makes both the same-continent and same-entity tests false, so it
        ' scores 5.
        Dim uM = SafeResolve(userCall), pM = SafeResolve(partnerCall)
        ' An empty continent never counts as a match.
        Dim sameContinent = uM IsNot Nothing AndAlso pM IsNot Nothing AndAlso
                            Not String.IsNullOrEmpty(uM.Continent) AndAlso uM.Continent = pM.Continent
        ' Russian-to-Russian.
        If uRu AndAlso pRu Then Return If(sameContinent, 2, 5)
        ' Same DXCC entity.
        If uM IsNot Nothing AndAlso pM IsNot Nothing AndAlso
           Not String.IsNullOrEmpty(uM.DxccPrefix) AndAlso uM.DxccPrefix = pM.DxccPrefix Then
            Return 2
        End If
        Return If(sameContinent, 3, 5)
    End Function

    ''' <summary>
    ''' Loads the table and, when the downloaded copy is missing or older than
    ''' RefreshDays, fetches a fresh one in the background (one fetch at a time).
    ''' </summary>
    Public Shared Sub StartBackgroundRefresh()
        ActiveTable()
        ' If the file date cannot be read, a fetch is attempted anyway.
        Dim due = True
        Try
            due = Not File.Exists(DownloadedPath) OrElse
                  (DateTime.UtcNow - File.GetLastWriteTimeUtc(DownloadedPath)).TotalDays >= RefreshDays
        Catch
        End Try
        If due Then
            SyncLock _lock
                ' Only one fetch runs at a time. The Finally clears the flag even when the fetch
                ' throws.
                If _fetchRunning Then Return
                _fetchRunning = True
            End SyncLock
            Task.Run(Async Function()
                         Try
                             Await RefreshFromWebsiteAsync().ConfigureAwait(False)
                         Catch ex As Exception
                         Finally
                             SyncLock _lock
                                 _fetchRunning = False
                             End SyncLock
                         End Try
                     End Function)
        End If
    End Sub

    ' -----------------------------------------------------------------------

    Private Shared Function ActiveTable() As RegionTable
        ' The cache is checked under the lock but the files are parsed outside it, so two threads
        ' may both parse. Only the first result is stored and every caller gets that one. The
        ' result is never Nothing: when neither file yields a valid table, an invalid one with a
        ' reason is cached. It stays cached until a website refresh installs a new table.
        SyncLock _lock
            If _table IsNot Nothing Then Return _table
        End SyncLock
        Dim loaded As RegionTable = Nothing
        For Each candidate In {DownloadedPath, BundledPath}
            Try
                If Not File.Exists(candidate) Then Continue For
                Dim t = ParseTable(File.ReadAllText(candidate, Encoding.UTF8))
                If t.IsValid Then
                    loaded = t
                    Exit For
                End If
            Catch ex As Exception
            End Try
        Next
        If loaded Is Nothing Then loaded = New RegionTable With {.RejectReason = "no usable regions table"}
        SyncLock _lock
            If _table Is Nothing Then _table = loaded
            Return _table
        End SyncLock
    End Function

    ''' <summary>
    ''' Looks up digit (the /digit portable suffix, else the call's own digit) plus
    ''' the first suffix letter; an RI call with digit 1 tries the RI1 row first.
    ''' </summary>
    Friend Shared Function OblastFor(table As RegionTable, callsign As String) As String
        If table Is Nothing OrElse Not table.IsValid Then Return ""
        ' Calls are upper-cased here because Map compares ordinally.
        Dim call_ = (If(callsign Is Nothing, "", callsign)).Trim().ToUpperInvariant()
        Dim portable = ""
        ' Only a trailing "/digit" overrides the call's own digit. For example, "UA3ABC/9" looks
        ' up "9A".
        Dim sp = Regex.Match(call_, "/(\d)$")
        If sp.Success Then portable = sp.Groups(1).Value
        Dim parts = _russianShape.Match(BaseCall(call_))
        If Not parts.Success Then Return ""
        Dim px = parts.Groups(1).Value
        If portable.Length = 0 Then portable = parts.Groups(2).Value
        ' Group 3 matches at least one letter, so Substring cannot fail.
        Dim letter = parts.Groups(3).Value.Substring(0, 1)
        Dim oblast As String = Nothing
        ' RI rows are stored under their whole prefix, for example "RI1" plus a letter. That key
        ' is tried before the plain digit-plus-letter key.
        If px = "RI" AndAlso portable = "1" AndAlso table.Map.TryGetValue("RI1" & letter, oblast) Then Return oblast
        Return If(table.Map.TryGetValue(portable & letter, oblast), oblast, "")
    End Function

    Private Shared Function BaseCall(callsign As String) As String
        Dim c = (If(callsign Is Nothing, "", callsign)).Trim().ToUpperInvariant()
        ' The longest slash-separated part is taken as the base. For example, "DL/R1AB/P" gives
        ' "R1AB". On equal lengths, the first part wins.
        Dim parts = c.Split("/"c).Where(Function(p) p.Length > 0).ToList()
        If parts.Count <= 1 Then Return c
        Return parts.OrderByDescending(Function(p) p.Length).First()
    End Function

    Friend Shared Function ParseTable(text As String) As RegionTable
        Dim t As New RegionTable()
        Dim iAbbr = -1, iPx = -1, iSx = -1
        For Each raw In (If(text, "")).Split(ControlChars.Lf)
            Dim line = raw.TrimEnd(ControlChars.Cr).Trim()
            If line.Length = 0 OrElse line.StartsWith("#", StringComparison.Ordinal) Then Continue For
            Dim cells = line.Split(";"c).Select(Function(c) c.Trim()).ToArray()
            ' The header line fixes the column positions. Rows before any header are skipped.
            If line.StartsWith(TableHeader, StringComparison.OrdinalIgnoreCase) Then
                iAbbr = Array.IndexOf(cells, "Abbr")
                iPx = Array.IndexOf(cells, "Px")
                iSx = Array.IndexOf(cells, "Sx")
                Continue For
            End If
            If iAbbr < 0 OrElse iPx < 0 OrElse iSx < 0 OrElse cells.Length <= Math.Max(iAbbr, Math.Max(iPx, iSx)) Then Continue For
            Dim code = cells(iAbbr).ToUpperInvariant()
            Dim px = cells(iPx).Replace(" ", "").ToUpperInvariant()
            ' Only single-letter Sx entries are kept. A row left with none is skipped.
            Dim portables = cells(iSx).Replace(" ", "").ToUpperInvariant().Split(","c).Where(Function(c) c.Length = 1).ToArray()
            If Not Regex.IsMatch(code, "^[A-Z]{2}$") OrElse portables.Length = 0 Then Continue For
            Dim prefixes As String()
            If px.StartsWith("RI") Then
                prefixes = {px}
            ElseIf Regex.IsMatch(px, "^R\d(,\d)*$") Then
                prefixes = px.Substring(1).Split(","c)
            Else
                Continue For
            End If
            For Each prefix In prefixes
                For Each portable In portables
                    ' A later row with the same prefix and letter overwrites the earlier code.
                    t.Map(prefix & portable) = code
                Next
            Next
            t.Codes.Add(code)
            t.Rows += 1
        Next
        ' Rows counts accepted rows, not map keys. Below the minimum, the table is invalid, so a
        ' truncated or reshaped page is never used.
        If t.Rows < MinimumRows Then
            t.RejectReason = $"only {t.Rows} region rows (at least {MinimumRows} expected)"
        Else
            t.IsValid = True
        End If
        Return t
    End Function

    ''' <summary>
    ''' Fetches the RDXC page, extracts the RUSSIAN REGIONS table and installs
    ''' it -- but only if it parses into a sane table. Installing it resets the
    ''' cached Russian callsign list.
    ''' </summary>
    Friend Shared Async Function RefreshFromWebsiteAsync() As Task(Of Boolean)
        Using http As New HttpClient()
            http.Timeout = TimeSpan.FromSeconds(30)
            http.DefaultRequestHeaders.UserAgent.ParseAdd("Mozilla/5.0")
            http.DefaultRequestHeaders.UserAgent.ParseAdd("(Windows NT 10.0; Win64; x64)")
            http.DefaultRequestHeaders.UserAgent.ParseAdd("OpenShack/" & ClassAppVersion.GetInstalledVersion())
            Dim page = Await http.GetStringAsync(SourceUrl).ConfigureAwait(False)
            Dim tableText = ExtractTableFromPage(page)
            Dim fresh = ParseTable(tableText)
            ' A table that does not parse leaves both the current table and the saved file
            ' untouched.
            If Not fresh.IsValid Then Return False
            ' The note line starts with "#", so ParseTable skips it when the file is reloaded.
            Dim content = $"# OpenShack source: {SourceUrl} (RUSSIAN REGIONS table, fetched {DateTime.UtcNow:yyyy-MM-dd})" & vbCrLf &
                          tableText
            Directory.CreateDirectory(Path.GetDirectoryName(DownloadedPath))
            ' The file is written beside the target and then moved over it. This way the loader
            ' never reads a half-written table.
            Dim tmp = DownloadedPath & ".tmp"
            File.WriteAllText(tmp, content, Encoding.UTF8)
            MoveFile(tmp, DownloadedPath, True)
            SyncLock _lock
                ' The cached Russian calls were filtered against the old table, so the list is
                ' dropped and rebuilt on next use.
                _table = fresh
                _russianCalls = Nothing
            End SyncLock
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Pulls the RUSSIAN REGIONS table out of the page: the data-part1 div holds
    ''' the header row, the data-part2 div holds the data rows.
    ''' </summary>
    Friend Shared Function ExtractTableFromPage(html As String) As String
        Dim m = Regex.Match(If(html, ""), "<div class=""t431__data-part1""[^>]*>(" & Regex.Escape(TableHeader) & "[^<]*)</div>\s*" &
                                          "<div class=""t431__data-part2""[^>]*>(.*?)</div>", RegexOptions.Singleline)
        If Not m.Success Then Return ""
        Dim body = WebUtility.HtmlDecode(m.Groups(2).Value)
        ' Splitting on both CR and LF and dropping empties means CRLF line ends leave no blank
        ' rows.
        Dim rows = body.Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries).
                        Select(Function(r) r.Trim()).Where(Function(r) r.Length > 0)
        ' The header is put first, so ParseTable sees the column names before the data rows.
        Return WebUtility.HtmlDecode(m.Groups(1).Value).Trim() & vbCrLf & String.Join(vbCrLf, rows) & vbCrLf
    End Function
End Class
End Namespace
