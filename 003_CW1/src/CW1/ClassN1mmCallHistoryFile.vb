Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

Namespace CW1

''' <summary>
''' Shared self-updater for the N1MM call-history files.
''' </summary>
''' <remarks>
''' The N1MM WordPress "CMDM" download pages publish the call-history tables as
''' files whose slug embeds a year and a revision, e.g. "callhistory_2025-1-txt"
''' or "callhistory_a-2025-1-txt". A search page lists them; the newest slug for
''' this instance's prefix is picked, its detail page's download form is posted,
''' and the result is validated, tagged with its source and moved over the cache.
''' A failed download keeps the previous cache (or the bundled copy).
''' </remarks>
Public NotInheritable Class ClassN1mmCallHistoryFile

    Private Const SiteRoot As String = "https://n1mmwp.hamdocs.com"
    Private Const MaxDownloadBytes As Integer = 4 * 1024 * 1024
    ' Timeout for every N1MM request.
    Private Shared ReadOnly HttpTimeout As TimeSpan = TimeSpan.FromSeconds(30)

    ' "# OpenShack source: <file> (<url>)" — the tag line written above a download.
    Private Shared ReadOnly _tagRegex As New Regex(
        "^#\s*OpenShack source:\s*(\S+)\s*\((\S+)\)",
        RegexOptions.IgnoreCase Or RegexOptions.Multiline)

    Private ReadOnly _logTag As String
    Private ReadOnly _searchTerm As String
    Private ReadOnly _slugPrefix As String
    Private ReadOnly _cacheRelativePath As String
    Private ReadOnly _bundledFileName As String
    Private ReadOnly _isValid As Func(Of String, Boolean)
    Private ReadOnly _refreshDays As Double

    Private ReadOnly _lock As New Object
    Private _fetchRunning As Boolean

    Public Sub New(logTag As String, searchTerm As String, slugPrefix As String,
                   cacheRelativePath As String, bundledFileName As String,
                   isValid As Func(Of String, Boolean), refreshDays As Double)
        _logTag = logTag
        _searchTerm = searchTerm
        ' Slugs found on the site are lowercased, so a lowercase prefix keeps the comparisons
        ' consistent.
        _slugPrefix = slugPrefix.ToLowerInvariant()
        _cacheRelativePath = cacheRelativePath
        _bundledFileName = bundledFileName
        _isValid = isValid
        _refreshDays = refreshDays
    End Sub

    Public ReadOnly Property BundledPath As String
        Get
            Return System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", _bundledFileName)
        End Get
    End Property

    Public ReadOnly Property DownloadedPath As String
        Get
            Return System.IO.Path.Combine(ClassAppDataPaths.GetRoot(), _cacheRelativePath)
        End Get
    End Property

    ''' <summary>The freshest valid copy — the cached download OR the bundled
    ''' file, whichever is newer — with its source file name ("" if neither).</summary>
    Public Function LoadBest() As (String, String)
        Dim cached = ReadValid(DownloadedPath)
        Dim bundled = ReadValid(BundledPath)
        Dim best As String = ""
        If cached.Length > 0 AndAlso bundled.Length > 0 Then
            ' A tie goes to the cached copy. An untagged bundled file has version (-1,-1), so any
            ' valid tagged cache wins.
            best = If(CompareVersions(SourceSlug(cached), SourceSlug(bundled)) >= 0, cached, bundled)
        ElseIf cached.Length > 0 Then
            best = cached
        Else
            best = bundled
        End If
        ' If neither copy is valid, both values are empty.
        If best.Length = 0 Then Return ("", "")
        Dim m = _tagRegex.Match(best)
        Return (best, If(m.Success, m.Groups(1).Value, ""))
    End Function

    ''' <summary>Starts a background refresh when the cache is missing or older
    ''' than the refresh interval; only one refresh runs at a time.
    ''' <paramref name="onUpdated"/> is called after a new file was written.</summary>
    Public Sub StartBackgroundRefresh(onUpdated As Action)
        ' If the timestamp check throws, this stays True and a refresh is still attempted.
        Dim throttled As Boolean = True
        Try : throttled = Not File.Exists(DownloadedPath) OrElse
                          (DateTime.UtcNow - File.GetLastWriteTimeUtc(DownloadedPath)).TotalDays >= _refreshDays
        Catch : End Try
        If throttled Then
            ' The check and the set happen under one lock, so two callers can't both start a
            ' refresh.
            SyncLock _lock
                If _fetchRunning Then Return
                _fetchRunning = True
            End SyncLock
            Task.Run(Async Function()
                         Try
                             ' Failures from GetStringAsync or the file writes end up in the Catch
                             ' above. onUpdated runs only after a successful write.
                             If Await RefreshFromWebsiteAsync().ConfigureAwait(False) Then onUpdated?.Invoke()
                         Catch ex As Exception
                         Finally
                             ' This runs even when the refresh throws, so later refreshes aren't
                             ' blocked for good.
                             SyncLock _lock
                                 _fetchRunning = False
                             End SyncLock
                         End Try
                     End Function)
        End If
    End Sub

    ''' <summary>The lowercase slug with the HIGHEST <c>slugPrefix</c>[_-]YYYY-N-txt
    ''' on a search results page (callhistory_2025-1-txt, callhistory_a-2025-1-txt, …).
    ''' Empty if nothing matched.</summary>
    Friend Shared Function FindNewestSlug(html As String, slugPrefix As String) As String
        ' The prefix is matched literally, and either separator is accepted. With prefix
        ' "callhistory", "callhistory_a-2025-1-txt" doesn't match, because four digits must follow
        ' the separator.
        Dim rx As New Regex("/mmfiles/(" & Regex.Escape(slugPrefix) & "[_-](\d{4})-(\d{1,4})-txt)/",
                            RegexOptions.IgnoreCase)
        Dim best As String = ""
        For Each m As Match In rx.Matches(If(html, ""))
            Dim slug = m.Groups(1).Value.ToLowerInvariant()
            If best.Length = 0 OrElse CompareVersions(slug, best) > 0 Then best = slug
        Next
        Return best
    End Function

    ''' <summary>The slug in the URL of the first source tag line ("" if no tag).</summary>
    Friend Shared Function SourceSlug(text As String) As String
        Dim m = _tagRegex.Match(If(text, ""))
        If Not m.Success Then Return ""
        Dim u = Regex.Match(m.Groups(2).Value, "/mmfiles/([^/]+)/", RegexOptions.IgnoreCase)
        Return If(u.Success, u.Groups(1).Value.ToLowerInvariant(), "")
    End Function

    Private Shared Function CompareVersions(a As String, b As String) As Integer
        Dim va = SlugVersion(a), vb = SlugVersion(b)
        ' The year is compared before the revision, and both are compared as numbers. So 2025-1
        ' beats 2024-12, and 2025-10 beats 2025-9, which plain string order would get wrong.
        If va.Item1 <> vb.Item1 Then Return va.Item1.CompareTo(vb.Item1)
        Return va.Item2.CompareTo(vb.Item2)
    End Function

    ''' <summary>The comparable (year, revision) of a "-txt" slug; (-1,-1) if not valid.</summary>
    Friend Shared Function SlugVersion(slug As String) As (Integer, Integer)
        Dim m = Regex.Match(If(slug, ""), "[_-](\d{4})-(\d{1,4})-txt$", RegexOptions.IgnoreCase)
        ' A slug without a version sorts below every valid one. Two unversioned slugs compare
        ' equal.
        If Not m.Success Then Return (-1, -1)
        Return (Integer.Parse(m.Groups(1).Value), Integer.Parse(m.Groups(2).Value))
    End Function

    ''' <summary>The CMDM download form's action URL and hidden fields, or Nothing.</summary>
    Friend Shared Function ParseDownloadForm(html As String, pageUri As Uri) As DownloadForm
        Dim m = Regex.Match(If(html, ""),
                            "<form[^>]*class=""[^""]*CMDM-downloadForm[^""]*""[^>]*>(.*?)</form>",
                            RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not m.Success Then Return Nothing
        Dim ma = Regex.Match(m.Value, "action=""([^""]+)""", RegexOptions.IgnoreCase)
        If Not ma.Success Then Return Nothing
        ' A relative or entity-encoded action is decoded and resolved against the detail page's
        ' URL.
        Dim form As New DownloadForm With {.Action = New Uri(pageUri, WebUtility.HtmlDecode(ma.Groups(1).Value)).ToString()}
        For Each inp As Match In Regex.Matches(m.Groups(1).Value, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim it = inp.Value
            If Regex.IsMatch(it, "type=""hidden""", RegexOptions.IgnoreCase) Then
                Dim mn = Regex.Match(it, "name=""([^""]+)""", RegexOptions.IgnoreCase)
                Dim mv = Regex.Match(it, "value=""([^""]*)""", RegexOptions.IgnoreCase)
                ' If a field name repeats, the later value wins. A hidden input without a value is
                ' sent as "".
                If mn.Success Then form.Fields(mn.Groups(1).Value) = If(mv.Success, WebUtility.HtmlDecode(mv.Groups(1).Value), "")
            End If
        Next
        ' A form without cmdm_nonce is treated the same as no form.
        If Not form.Fields.ContainsKey("cmdm_nonce") Then Return Nothing
        Return form
    End Function

    Private Function ReadValid(filePath As String) As String
        Try
            If Not File.Exists(filePath) Then Return ""
            Dim text = File.ReadAllText(filePath, System.Text.Encoding.UTF8)
            ' A file that fails validation or can't be read is treated as absent.
            Return If(_isValid(text), text, "")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Resolves this instance's newest file, then downloads it:
    ''' search page → newest slug → detail page → download form → POST. True on
    ''' a validated write to the cache, false otherwise (best available version stands).</summary>
    Friend Async Function RefreshFromWebsiteAsync() As Task(Of Boolean)
        ' Cookies are kept across the search, detail and POST requests made with this one client.
        Using handler = New HttpClientHandler With {.AllowAutoRedirect = True, .UseCookies = True},
              client = New HttpClient(handler)
            ' Browser-like User-Agent plus the application name and its version.
            client.Timeout = HttpTimeout
            client.DefaultRequestHeaders.UserAgent.ParseAdd("Mozilla/5.0")
            client.DefaultRequestHeaders.UserAgent.ParseAdd("(Windows NT 10.0; Win64; x64)")
            client.DefaultRequestHeaders.UserAgent.ParseAdd("OpenShack/" & ClassAppVersion.GetInstalledVersion())

            ' 1. Find this file kind's newest file.
            Dim searchUrl = $"{SiteRoot}/mmfiles/categories/callhistory/?CMDsearch={Uri.EscapeDataString(_searchTerm)}"
            Dim newest = FindNewestSlug(Await client.GetStringAsync(searchUrl).ConfigureAwait(False), _slugPrefix)
            ' If the search finds no slug for this prefix, the current cache stays as it is.
            If newest.Length = 0 Then Return False

            ' 2. Same slug as the cached copy → current; touch the cache.
            If String.Equals(SourceSlug(ReadValid(DownloadedPath)), newest, StringComparison.OrdinalIgnoreCase) Then
                ' Touching the file restarts the refresh interval, so no new check runs until
                ' _refreshDays pass.
                File.SetLastWriteTimeUtc(DownloadedPath, DateTime.UtcNow)
                Return False
            End If

            ' 3. Detail page → the newest file's download form.
            Dim pageUrl = $"{SiteRoot}/mmfiles/{newest}/"
            Dim form = ParseDownloadForm(Await client.GetStringAsync(pageUrl).ConfigureAwait(False), New Uri(pageUrl))
            If form Is Nothing Then Return False

            ' The last path segment of the action URL is unescaped, so "%20" becomes a space.
            Dim sourceFile = Uri.UnescapeDataString(New Uri(form.Action).Segments.Last())
            Dim data As Byte()
            Using request As New HttpRequestMessage(HttpMethod.Post, form.Action)
                request.Headers.Referrer = New Uri(pageUrl)
                request.Content = New FormUrlEncodedContent(form.Fields)
                Using response As HttpResponseMessage = Await client.SendAsync(request).ConfigureAwait(False)
                    If Not response.IsSuccessStatusCode Then Return False
                    data = Await response.Content.ReadAsByteArrayAsync().ConfigureAwait(False)
                End Using
            End Using

            ' The limit is 4 × 1024 × 1024 = 4,194,304 bytes. A larger body is rejected and the
            ' cache is left untouched.
            If data.Length > MaxDownloadBytes Then Return False
            Dim text = System.Text.Encoding.UTF8.GetString(data)
            If Not _isValid(text) Then Return False

            ' 4. Stamp with the confirmed source, atomic write-over.
            Dim tagged = $"# OpenShack source: {sourceFile} ({pageUrl})" & vbCrLf & text
            Dim destination = DownloadedPath
            Directory.CreateDirectory(Path.GetDirectoryName(destination))
            Dim tempPath = destination & ".tmp"
            System.IO.File.WriteAllText(tempPath, tagged, System.Text.Encoding.UTF8)
            ' The temp file is moved over the cache in one step, so a failed write leaves the
            ' previous cache in place.
            MoveFile(tempPath, destination, True)
            Return True
        End Using
    End Function

    ''' <summary>The N1MM download form's action URL and hidden fields.</summary>
    Friend NotInheritable Class DownloadForm
        Public Property Action As String = ""
        Public Property Fields As New Dictionary(Of String, String)(StringComparer.Ordinal)
    End Class

End Class

End Namespace
