Option Strict On
Option Explicit On

Namespace CW1
Public NotInheritable Class ClassCommonwealthService
    'Service for the Commonwealth Contest: which contacts between Commonwealth
    'call areas score, how many points, and who the next calling station is.
    '
    'THE CALL-AREA LIST - ActiveList uses the last downloaded copy of the
    'Commonwealth Call Areas table, falling back to a bundled copy. The
    'downloader (RefreshFromWebsiteAsync) refuses tables that look wrong: a bad
    'download keeps the previously good active list. Each area line is
    '"PREFIX NAME" or "/SUFFIX NAME".
    Friend Const MinimumAreas As Integer = 120
    Public Const AreaBonusPoints As Integer = 20
    Public Const BonusContactsPerArea As Integer = 3

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property BundledPath As String
        Get
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "COMMONWEALTH_CALL_AREAS.txt")
        End Get
    End Property
    Public Shared ReadOnly Property DownloadedPath As String
        Get
            Return IO.Path.Combine(ClassAppDataPaths.GetRoot(), "COMMONWEALTH", "COMMONWEALTH_CALL_AREAS.txt")
        End Get
    End Property
    Private Const SourceUrl As String = "https://www.rsgbcc.org/hf/information/codes.shtml"
    Private Const RefreshDays As Double = 30.0

    Private Shared _list As AreaList                          'cache; Nothing = not loaded yet
    Private Shared _calls As List(Of ([Call] As String, Area As CallArea))    'calling pool, cached
    Private Shared _fetchRunning As Boolean

    'prefixes that denote a UK call area
    Private Shared ReadOnly _ukPrefixes As New HashSet(Of String)(StringComparer.Ordinal) From {
        "G", "GD", "GI", "GJ", "GM", "GU", "GW"
    }

    'callsign parts that never name a location
    Private Shared ReadOnly _noLocation As New HashSet(Of String)(StringComparer.Ordinal) From {
        "P", "M", "MM", "AM", "QRP", "A", "B"
    }

#Region " Call area list "
    Public NotInheritable Class CallArea
        Public Property Name As String = ""
        Public Property Prefixes As New List(Of String)
        Public Property Suffixes As New List(Of String)
        Public ReadOnly Property IsUk As Boolean
            Get
                ' An area counts as UK when any of its prefixes is a UK prefix.
                Return Prefixes.Any(Function(p) _ukPrefixes.Contains(p))
            End Get
        End Property
    End Class
    Friend NotInheritable Class AreaList
        Public Property Areas As New List(Of CallArea)
        Public Property IsValid As Boolean
        Public Property RejectReason As String = ""
    End Class

    'one table row: "PREFIX NAME" for ordinary areas or "/SUFFIX NAME"
    'for areas given by a suffix
    Private Shared ReadOnly _entryShape As New Text.RegularExpressions.Regex(
        "^(?<px>/?[0-9A-Z]+(?:/[0-9])?(?:\s*,\s*/?[0-9A-Z]+(?:/[0-9])?)*)\s+(?<name>\S.*)$",
        Text.RegularExpressions.RegexOptions.Compiled)

    Friend Shared Function ExtractListFromPage(html As String) As String
        'the area table is the body of the <table border="0" width="100%">
        'on codes.shtml, one "PREFIX NAME" per <br/>
        Dim m = System.Text.RegularExpressions.Regex.Match(If(html, ""),
            "<table border=""0"" width=""100%"">(.*?)</table>",
            Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
        If Not m.Success Then Return ""
        ' The text is split at each <br> and </td>. Remaining tags become spaces, entities are
        ' decoded and runs of whitespace collapse to one space, and empty cells are dropped.
        Dim lines = Text.RegularExpressions.Regex.Split(m.Groups(1).Value, "<br\s*/?>|</td>",
            Text.RegularExpressions.RegexOptions.IgnoreCase).
            Select(Function(c) Text.RegularExpressions.Regex.Replace(Net.WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Replace(c, "<[^>]+>", " ")), "\s+", " ").Trim()).
            Where(Function(c) c.Length > 0)
        ' Each line, including the last, ends in CRLF, so the text can be written directly after
        ' the header.
        Return String.Join(vbCrLf, lines) & vbCrLf
    End Function
    Friend Shared Function ParseList(text As String) As AreaList
        Dim list As New AreaList
        ' Splitting on LF and trimming a trailing CR accepts both LF and CRLF files.
        For Each raw In If(text, "").Split(Chr(10))
            Dim line = raw.TrimEnd(Chr(13)).Trim()
            If line.Length = 0 OrElse line.StartsWith("#", StringComparison.Ordinal) Then Continue For
            Dim m = _entryShape.Match(line)
            ' Lines without the PREFIX NAME shape, such as headings, are silently dropped.
            If Not m.Success Then Continue For
            Dim area As New CallArea With {.Name = m.Groups("name").Value.Trim()}
            For Each part In m.Groups("px").Value.Split(Chr(44))
                Dim px = part.Trim()
                If px.Length = 0 Then Continue For
                If px.StartsWith("/", StringComparison.Ordinal) Then
                    area.Suffixes.Add(px.Substring(1))
                ElseIf System.Text.RegularExpressions.Regex.IsMatch(px, "^[0-9A-Z]+/[0-9]$") Then
                    'an item such as VE1/9 stands for VE1 and VE9
                    Dim dxccPrefix = px.Substring(0, px.IndexOf(Chr(47)))
                    area.Prefixes.Add(dxccPrefix)
                    ' The last character of the first prefix is replaced by the digit after the
                    ' slash. For example, VE1/9 gives VE1 and VE9.
                    area.Prefixes.Add(dxccPrefix.Substring(0, dxccPrefix.Length - 1) & px.Substring(px.Length - 1))
                Else
                    area.Prefixes.Add(px)
                End If
            Next
            If area.Prefixes.Count + area.Suffixes.Count > 0 Then list.Areas.Add(area)
        Next
        ' Fewer than MinimumAreas parsed rows marks the list invalid. This rejects a truncated or
        ' changed page.
        If list.Areas.Count < MinimumAreas Then
            list.RejectReason = $"only {list.Areas.Count} call areas (at least {MinimumAreas} expected)"
        Else
            list.IsValid = True
        End If
        Return list
    End Function

    'find the call area a callsign belongs to: a suffix area first, then the
    'longest matching prefix, with cty.dat to choose between areas
    Friend Shared Function AreaFor(list As AreaList, callsign As String) As CallArea
        If list Is Nothing OrElse Not list.IsValid Then Return Nothing
        Dim call_ = If(callsign, "").Trim().ToUpperInvariant()
        If call_.Length = 0 Then Return Nothing
        Dim match = SafeResolve(call_)
        Dim parts = call_.Split(Chr(47), StringSplitOptions.None).Where(Function(p) p.Length > 0).ToList()
        ' The longest part is treated as the home callsign. On equal lengths the first such part
        ' is kept, because OrderByDescending is stable.
        Dim location = If(parts.Count > 0, parts.OrderByDescending(Function(p) p.Length).First(), call_)
        'a suffix area named by another part of the callsign wins
        Dim area As CallArea
        ' A suffix-named area wins over any prefix match. Only parts other than the home callsign
        ' are checked, in callsign order.
        For Each part As String In parts.Where(Function(p) p <> location)
            area = list.Areas.FirstOrDefault(Function(a) a.Suffixes.Contains(part))
            If area IsNot Nothing Then Return area
        Next
        'a prefix before the callsign, or a location after it, names the area
        Dim prefixPart = location
        Dim index = parts.IndexOf(location)
        ' A part before the home callsign is taken as the prefix. For example, VP9/G4ABC looks up
        ' VP9. It is always parts(0), even when more parts come between.
        If index > 0 Then
            prefixPart = parts(0)
        Else
            ' When the longest part comes first, the first later part that is neither a portable
            ' marker nor all digits names the location instead. For example, VE3ABC/VY2 looks up
            ' VY2, while G4ABC/P and G4ABC/2 keep G4ABC.
            Dim later = parts.Skip(index + 1).FirstOrDefault(Function(p) Not _noLocation.Contains(p) AndAlso Not p.All(AddressOf Char.IsDigit))
            If later IsNot Nothing Then prefixPart = later
        End If
        Dim bestAreas = LongestPrefixAreas(list, prefixPart)
        ' The cty.dat fallback is used only when no row prefix matched at all.
        If bestAreas.Count = 0 AndAlso match IsNot Nothing AndAlso
           Not String.IsNullOrEmpty(match.DxccPrefix) Then
            'a callsign that no row lists: fall back to cty.dat's DXCC prefix
            'and the callsign's district
            Dim district = prefixPart.FirstOrDefault(AddressOf Char.IsDigit)
            ' FirstOrDefault on Char yields ChrW(0) when prefixPart has no digit, so the fallback
            ' is skipped.
            If district <> ChrW(0) Then
                ' Leading asterisks are dropped from cty.dat's prefix before the district digit is
                ' appended. For example, VE with district 3 gives VE3.
                Dim dxccLocation = match.DxccPrefix.TrimStart(Chr(42)) & district
                bestAreas = list.Areas.Where(Function(a) a.Prefixes.Contains(dxccLocation)).ToList()
            End If
        End If
        If bestAreas.Count = 0 Then Return Nothing
        ' Without a cty.dat match, ties go to the area listed first in the table.
        If bestAreas.Count = 1 OrElse match Is Nothing Then Return bestAreas(0)
        Return bestAreas.OrderByDescending(Function(a) NameOverlap(a.Name, match.DxccName)).First()
    End Function

    'the areas with the longest prefix that the location starts with
    Private Shared Function LongestPrefixAreas(list As AreaList, location As String) As List(Of CallArea)
        Dim best As Integer = 0
        Dim bestAreas As New List(Of CallArea)
        For Each area As CallArea In list.Areas
            For Each prefix As String In area.Prefixes
                ' Shorter prefixes are ignored. An equal-length match adds the area, and a longer
                ' one restarts the list.
                If prefix.Length < best OrElse Not location.StartsWith(prefix, StringComparison.Ordinal) Then Continue For
                If prefix.Length > best Then
                    best = prefix.Length
                    bestAreas.Clear()
                End If
                If Not bestAreas.Contains(area) Then bestAreas.Add(area)
            Next
        Next
        Return bestAreas
    End Function

    'tiebreak for areas sharing a prefix: how many words of two letters or
    'more the two names have in common
    Private Shared Function NameOverlap(a As String, b As String) As Integer
        ' Names are split on anything that is not a letter, and one-letter words are ignored. For
        ' example, "Isle of Man" against "Isle of Man" gives ISLE, OF and MAN, an overlap of 3.
        Dim words = Function(s As String) As HashSet(Of String)
                        Return Text.RegularExpressions.Regex.Split(If(s, "").ToUpperInvariant(), "[^A-Z]+").Where(Function(w) w.Length > 1).ToHashSet()
                    End Function
        Dim wa = words(a)
        Return words(b).Where(Function(w) wa.Contains(w)).Count()
    End Function

#End Region

#Region " Calling pool "
    'every master callsign that lies in a call area, with its area; built
    'once per list and cached
    Private Shared Function CommonwealthCalls() As List(Of ([Call] As String, Area As CallArea))
        ' The pool is built outside the lock, so two first calls may both build it. The last one
        ' stored is kept.
        SyncLock _lock
            If _calls IsNot Nothing Then Return _calls
        End SyncLock
        Dim list = ActiveList()
        Dim calls As New List(Of ([Call] As String, Area As CallArea))
        If list.IsValid Then
            Dim firstChars = list.Areas.SelectMany(Function(a) a.Prefixes).Select(Function(p) p.Chars(0)).ToHashSet()
            For Each call_ In (New ClassTexts()).LoadMasterCallsigns()
                Dim s = call_.Trim().ToUpperInvariant()
                ' Calls with "/" are skipped, and so are calls whose first letter starts no
                ' prefix. This is a cheap filter before the full AreaFor lookup.
                If s.Length = 0 OrElse s.Contains("/"c) OrElse Not firstChars.Contains(s.Chars(0)) Then Continue For
                Dim area = AreaFor(list, s)
                If area IsNot Nothing Then calls.Add((s, area))
            Next
        End If
        SyncLock _lock
            If ReferenceEquals(_list, list) Then _calls = calls
        End SyncLock
        Return calls
    End Function
    Private Shared Function SafeResolve(callsign As String) As CtyMatch
        Try
            Dim match = ClassCtyDat.Instance.Resolve((If(callsign, "")).Trim().ToUpperInvariant())
            ' A callsign that cty.dat cannot resolve gives Nothing, just as an exception does.
            Return If(match.Resolved, match, Nothing)
        Catch
            Return Nothing  'cty.dat not loaded
        End Try
    End Function
#End Region

#Region " Scoring "
    Public Shared Function AreaOf(callsign As String) As CallArea
        Return AreaFor(ActiveList(), callsign)
    End Function

    Public Shared Function IsCommonwealthCall(callsign As String) As Boolean
        Return AreaOf(callsign) IsNot Nothing
    End Function

    'a contact scores when both stations are in call areas, the areas differ
    'and they are not both UK areas
    Public Shared Function IsScoringContact(userCall As String, partnerCall As String) As Boolean
        Dim mine = AreaOf(userCall)
        Dim theirs = AreaOf(partnerCall)
        If mine Is Nothing OrElse theirs Is Nothing Then Return False
        ' Areas are compared by instance. This relies on both lookups returning objects from the
        ' same cached list.
        If ReferenceEquals(mine, theirs) Then Return False
        ' Two different UK areas do not score with each other.
        Return Not mine.IsUk OrElse Not theirs.IsUk
    End Function

    'QSO points of a contact: 0 if it doesn't score, 5 on the same
    'continent, 10 otherwise
    Public Shared Function QsoPoints(userCall As String, partnerCall As String) As Integer
        If Not IsScoringContact(userCall, partnerCall) Then Return 0
        Dim mine = SafeResolve(userCall)
        Dim theirs = SafeResolve(partnerCall)
        If mine IsNot Nothing AndAlso theirs IsNot Nothing AndAlso
           Not String.IsNullOrEmpty(mine.Continent) AndAlso mine.Continent = theirs.Continent Then Return 5
        Return 10
    End Function

#End Region

#Region " Next caller "
    'a random callsign from the pool whose call area differs from the user's
    '(and not both UK); Nothing if none is found
    Public Shared Function NextCaller(userCall As String) As String
        Dim area = AreaOf(userCall)
        If area Is Nothing Then Return Nothing  'user is not in a call area
        Dim calls = CommonwealthCalls()
        If calls.Count = 0 Then Return Nothing  'no usable call area list
        ' The number of tries is bounded. If every pick shares the user's area, or both are UK,
        ' the result is Nothing.
        For i = 1 To 200
            Dim candidate = calls(SharedRandom.Next(calls.Count))
            If Not ReferenceEquals(candidate.Area, area) AndAlso
               (Not area.IsUk OrElse Not candidate.Area.IsUk) Then Return candidate.Call
        Next
        Return Nothing
    End Function
#End Region

#Region " Refresh "
    'fetches the latest call area list in the background when the downloaded
    'copy is missing or older than RefreshDays, so it never holds anything up
    Public Shared Sub StartBackgroundRefresh()
        ActiveList()    'make sure the last good active list is loaded
        ' This starts True, so a file-system error while checking the file date still triggers a
        ' fetch.
        Dim due As Boolean = True
        Try
            due = Not IO.File.Exists(DownloadedPath) OrElse
                  (Date.UtcNow - IO.File.GetLastWriteTimeUtc(DownloadedPath)).TotalDays >= RefreshDays
        Catch
        End Try
        If due Then
            SyncLock _lock
                ' Only one fetch runs at a time. Returning inside SyncLock releases the lock.
                If _fetchRunning Then Return
                _fetchRunning = True
            End SyncLock
            Task.Run(Async Function()
                         Try
                             ' Download and parse errors are swallowed here. Finally always clears
                             ' the flag, so a later call can retry.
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
    'download the latest call area list to DownloadedPath:
    'true = refreshed
    Friend Shared Async Function RefreshFromWebsiteAsync() As Task(Of Boolean)
        Using client As New Net.Http.HttpClient()
            ' A timeout or HTTP error throws out of this function. StartBackgroundRefresh catches
            ' it.
            client.Timeout = TimeSpan.FromSeconds(30)
            'a browser-like User-Agent
            client.DefaultRequestHeaders.UserAgent.ParseAdd("Mozilla/5.0")
            client.DefaultRequestHeaders.UserAgent.ParseAdd("(Windows NT 10.0; Win64; x64)")
            client.DefaultRequestHeaders.UserAgent.ParseAdd("OpenShack/" & ClassAppVersion.GetInstalledVersion())
            Dim html = Await client.GetStringAsync(SourceUrl).ConfigureAwait(False)
            Dim list = ExtractListFromPage(html)
            Dim parsed = ParseList(list)
            If Not parsed.IsValid Then
                'a bad download keeps the existing active list
                Return False
            End If
            'a comment line with the source and dates; ParseList skips it
            Dim date_ = System.Text.RegularExpressions.Regex.Match(html, "Updated\s+([^<]+?)\s*<")
            Dim header = $"# OpenShack source: {SourceUrl} (Commonwealth Call Areas" _
                       & If(date_.Success, $", updated {date_.Groups(1).Value.Trim()}", "") _
                       & $", fetched {Date.UtcNow:yyyy-MM-dd})" & vbCrLf
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(DownloadedPath))
            ' The list is written to a temporary file and then moved over the old one. ActiveList
            ' therefore never reads a half-written file.
            Dim temp = DownloadedPath & ".tmp"
            IO.File.WriteAllText(temp, header & list, System.Text.Encoding.UTF8)
            MoveFile(temp, DownloadedPath, True)
            SyncLock _lock
                ' The cache is replaced only after the file has been written. If the write fails,
                ' the old list stays active.
                _list = parsed
                _calls = Nothing        'the calling pool will be rebuilt from the new list
            End SyncLock
            Return True
        End Using
    End Function
#End Region

#Region " Information "
    Public Shared ReadOnly Property AreaCount As Integer
        Get
            Dim active = ActiveList()
            If Not active.IsValid Then
                Return 0
            End If
            Return active.Areas.Count
        End Get
    End Property

    'One-line summary of the active call-area list for the diagnostic log
    Public Shared ReadOnly Property SourceInfo As String
        Get
            Dim active = ActiveList()
            If Not active.IsValid Then
                Return "no call area list"
            Else
                Return $"{active.Areas.Count} call areas"
            End If
        End Get
    End Property
#End Region

#Region " Loading "
    Private Shared Function ActiveList() As AreaList
        SyncLock _lock
            If _list IsNot Nothing Then Return _list
        End SyncLock
        Dim chosen As AreaList = Nothing
        ' The downloaded copy is tried first, then the bundled one. Missing, unreadable or invalid
        ' files are skipped.
        For Each path In {DownloadedPath, BundledPath}
            Try
                If Not IO.File.Exists(path) Then Continue For
                Dim candidate = ParseList(IO.File.ReadAllText(path, System.Text.Encoding.UTF8))
                If candidate.IsValid Then
                    chosen = candidate
                    Exit For
                End If
            Catch ex As Exception
            End Try
        Next
        If chosen Is Nothing Then 'there is no available list
            ' This list is invalid, so every lookup returns Nothing and AreaCount is 0. It is
            ' still cached, and only a successful refresh replaces it.
            chosen = New AreaList With {.RejectReason = "no usable call area list"}
        End If
        SyncLock _lock
            ' If another thread stored a list meanwhile, that list is kept. All callers then share
            ' one instance, which the ReferenceEquals checks depend on.
            If _list Is Nothing Then _list = chosen
            Return _list
        End SyncLock
    End Function

    Private Shared ReadOnly _lock As New Object
#End Region
End Class
End Namespace
