' Loads a list of published contest entrants from a text file and indexes it for lookup by base
' callsign and for weighted random draws per contest. Reload chooses between a downloaded copy and
' a bundled copy by build date. Parse turns the comma-separated text into Entrant records and
' rejects lists that are too short. Activate builds the by-call index, one pool per contest id and
' a universal pool, then swaps all shared state under one lock. Every public lookup calls
' EnsureLoaded first, so the first caller triggers loading, while StartBackgroundRefresh may
' rebuild the file on a worker task, reload it and queue messages for TakeNews.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace CW1
Public NotInheritable Class ClassArenaContestEntrants

    ''' <summary>
    ''' A parsed list with fewer unique call-and-contest entries than this is rejected by Parse and
    ''' never becomes valid.
    ''' </summary>
    Friend Const MinimumEntrants As Integer = 1000
    ''' <summary>
    ''' Age in days after which RefreshDue treats the active list as stale.
    ''' </summary>
    Friend Const RefreshDays As Double = 365
    ''' <summary>
    ''' Minimum days between refresh attempts, measured from the last write of the attempt marker
    ''' file.
    ''' </summary>
    Friend Const RetryDays As Double = 30
    '-- How many transmitters can be on the air at once.
    Public Const MultiMultiTransmitters As Integer = 6

    Friend Const RunnerShare As Double = 0.85
    Friend Const CallerShare As Double = 0.3

    Public Const BigGunContestActivity As Double = 0.8

    ''' <summary>
    ''' The same name is used for the bundled file under Resources and for the downloaded copy in
    ''' the cache folder.
    ''' </summary>
    Friend Const BundledFileName As String = "ARENA_CONTEST_ENTRANTS.txt"

    Private Const CacheFolder As String = "ArenaContestEntrants"
    Private Const AttemptFileName As String = "last_attempt.txt"

    '-- Inside a VHF contest no entry is looked up by callsign.
    Friend Const VhfContestId As String = "marconi"

    ''' <summary>
    ''' Key of the universal pool in _pools; ContestIdOf yields only letters and digits, so it never
    ''' collides with a contest's own pool.
    ''' </summary>
    Private Const AllContests As String = "*"

    ''' <summary>
    ''' The list in use; Nothing means not yet loaded, which makes EnsureLoaded call Reload. An
    ''' invalid list is also stored here, so loading is not retried on every call.
    ''' </summary>
    Private Shared _active As EntrantList
    Private Shared _activeOrigin As String = ""
    ''' <summary>
    ''' Base call, ignoring case, to every entry sharing that base call, one per contest row kept.
    ''' </summary>
    Private Shared _byCall As Dictionary(Of String, List(Of Entrant))
    ''' <summary>
    ''' Draw pools by contest id, plus the universal pool under AllContests.
    ''' </summary>
    Private Shared _pools As Dictionary(Of String, Pool)
    ''' <summary>
    ''' Messages for TakeNews; AddNews stops adding at 20 until they are taken.
    ''' </summary>
    Private Shared ReadOnly _news As New List(Of String)
    ''' <summary>
    ''' Set while a refresh task runs, so StartBackgroundRefresh starts no second one.
    ''' </summary>
    Private Shared _refreshRunning As Boolean
    ''' <summary>
    ''' Memo for CallsOf: the pool last asked for and its distinct calls.
    ''' </summary>
    Private Shared _callsOfPool As Pool
    Private Shared _callsOf As String() = Array.Empty(Of String)
    Private Shared ReadOnly _lock As New Object

    ''' <summary>
    ''' Finds the header line anywhere in the text, since Multiline lets ^ and $ match at line
    ''' breaks; group 1 is the build date, group 2 the optional sources. Format writes this same
    ''' line.
    ''' </summary>
    Private Shared ReadOnly _headerRegex As New Regex("^#\s*OpenShack contest entrants\s*·\s*built\s+(\d{4}-\d{2}-\d{2})\s*(?:·\s*(.*))?$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
    ''' <summary>
    ''' Accepted callsign shape after upper-casing: an optional prefix of up to four characters and
    ''' a slash, then one to four characters, a digit and any more, then an optional slash suffix. A
    ''' call without a digit after its first four characters is rejected.
    ''' </summary>
    Private Shared ReadOnly _callRegex As New Regex("^([A-Z0-9]{1,4}/)?[A-Z0-9]{1,4}[0-9][A-Z0-9]*(/[A-Z0-9]{1,4})?$", RegexOptions.Compiled)

    ''' <summary>
    ''' Only these class names pass Parse; DrawWeight, PowerRank and the signal helpers branch on
    ''' them.
    ''' </summary>
    Private Shared ReadOnly _classes As New HashSet(Of String)(StringComparer.Ordinal) From {
        "M-HP", "M-LP", "SO-HP", "SO-LP", "SO-QRP"}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Selects which running sums Draw searches and which weight DrawWeight returns.
    ''' </summary>
    Public Enum DrawRole
        Runner = 0
        Caller = 1
    End Enum

    ''' <summary>
    ''' One row of the list: a callsign's result in one contest, or in one band of it.
    ''' </summary>
    Public NotInheritable Class Entrant
        Public Property Callsign As String = ""
        Public Property ClassName As String = ""
        ''' <summary>
        ''' 0 means all bands; Draw treats 0 on either side as matching any band.
        ''' </summary>
        Public Property BandMeters As Integer
        Public Property Score As Long
        Public Property Qsos As Integer
        ''' <summary>
        ''' Clamped to 0.03..1 by Parse and again by DrawWeight.
        ''' </summary>
        Public Property AirShare As Double = 1
        '-- The big-gun tier: 1, 2, or 0 for none.
        Public Property Tier As Integer
        ''' <summary>
        ''' Upper-cased results name as written in the file; ContestId maps it to a short id.
        ''' </summary>
        Public Property Contest As String = ""
        '-- DOK, IOTA reference or oblast; comma-free.
        Public Property Exchange As String = ""
        '-- Transmitters on the air at once: 1; 2 = multi-two; 6 = multi-multi, one per band.
        Public Property Transmitters As Integer = 1

        Public ReadOnly Property ContestId As String
            Get
                Return ClassArenaContestEntrants.ContestIdOf(Contest)
            End Get
        End Property

        ''' <summary>
        ''' Relative chance of this entry being drawn in a role. Tier 1 is strongly favoured as
        ''' runner (12) but plain as caller (1), and tier 2 less so. Untiered HP classes get 1.5 and
        ''' SO-QRP gets 0.6 in both roles. The result is scaled by AirShare clamped to at least
        ''' 0.03, so a tier 2 runner with AirShare 0.4 weighs 5 × 0.4 = 2.
        ''' </summary>
        Public Function DrawWeight(role As DrawRole) As Double
            Dim w As Double
            If Tier = 1 Then
                w = If(role = DrawRole.Runner, 12, 1)
            ElseIf Tier = 2 Then
                w = If(role = DrawRole.Runner, 5, 1.5)
            ElseIf ClassName.EndsWith("HP", StringComparison.Ordinal) Then
                w = 1.5
            ElseIf ClassName = "SO-QRP" Then
                w = 0.6
            Else
                w = 1
            End If
            Return w * Math.Max(0.03, Math.Min(1, AirShare))
        End Function
    End Class

    ''' <summary>
    ''' Result of Parse: the entries plus the header data. IsValid is set only when at least
    ''' MinimumEntrants entries were kept; otherwise RejectReason says why.
    ''' </summary>
    Friend NotInheritable Class EntrantList
        Public Property Entrants As New List(Of Entrant)
        Public Property BuiltUtc As DateTime = DateTime.MinValue
        Public Property Sources As String = ""
        Public Property IsValid As Boolean
        Public Property RejectReason As String = ""
    End Class

    ''' <summary>
    ''' Maps a results name to a contest id by its upper-cased prefix, checked in order, so
    ''' "cqww-ssb" gives "cqww". An unknown name or Nothing gives "", and such entries join only the
    ''' universal pool.
    ''' </summary>
    Public Shared Function ContestIdOf(resultName As String) As String
        Dim u = (If(resultName, "")).ToUpperInvariant
        If u.StartsWith("CQWW-", StringComparison.Ordinal) Then Return "cqww"
        If u.StartsWith("CQWPX-", StringComparison.Ordinal) Then Return "wpx"
        If u.StartsWith("ARRLDX-", StringComparison.Ordinal) Then Return "arrldx"
        If u.StartsWith("IARU-", StringComparison.Ordinal) Then Return "iaru"
        If u.StartsWith("RDXC-", StringComparison.Ordinal) Then Return "rdxc"
        If u.StartsWith("IOTA-", StringComparison.Ordinal) Then Return "iota"
        If u.StartsWith("CWOPEN-", StringComparison.Ordinal) Then Return "cwopen"
        If u.StartsWith("WAG-", StringComparison.Ordinal) Then Return "wag"
        If u.StartsWith("DARCXMAS-", StringComparison.Ordinal) OrElse u.StartsWith("DARCEASTER-", StringComparison.Ordinal) Then Return "xmaseaster"
        If u.StartsWith("DARC10M-", StringComparison.Ordinal) Then Return "darc10m"
        If u.StartsWith("MWC-", StringComparison.Ordinal) Then Return "mwc"
        If u.StartsWith("RSGB80CC-", StringComparison.Ordinal) Then Return "rsgb80cc"
        If u.StartsWith("COMMONWEALTH-", StringComparison.Ordinal) Then Return "commonwealth"
        Return ""
    End Function

    ''' <summary>
    ''' Tells whether the active list has a pool for this id; the lookup ignores case because _pools
    ''' uses OrdinalIgnoreCase.
    ''' </summary>
    Public Shared Function HasOwnResults(contestId As String) As Boolean
        If String.IsNullOrEmpty(contestId) Then Return False
        EnsureLoaded()
        SyncLock _lock
            Return _pools IsNot Nothing AndAlso _pools.ContainsKey(contestId)
        End SyncLock
    End Function

    ''' <summary>
    ''' Distinct callsigns of one contest's pool, or Nothing if the id is empty or has no pool.
    ''' Repeated calls for the same pool return the same shared array.
    ''' </summary>
    Public Shared Function CallsOf(contestId As String) As IReadOnlyList(Of String)
        If String.IsNullOrEmpty(contestId) Then Return Nothing
        EnsureLoaded()
        SyncLock _lock
            Dim pool As Pool = Nothing
            If _pools Is Nothing OrElse Not _pools.TryGetValue(contestId, pool) Then
                Return Nothing
            End If
            ' Compares references, so a new pool instance from Activate forces a rebuild even for
            ' the same id.
            If pool IsNot _callsOfPool Then
                _callsOfPool = pool
                _callsOf = pool.Entrants.Select(
                Function(e) e.Callsign).Distinct(StringComparer.OrdinalIgnoreCase).ToArray()
            End If
            Return _callsOf
        End SyncLock
    End Function

    ''' <summary>
    ''' Looks up by base call, so a portable form finds the same entries as the plain call. Blank
    ''' calls and the VHF contest give Nothing.
    ''' </summary>
    Public Shared Function Find(callsign As String, Optional contestId As String = Nothing) As Entrant
        If String.IsNullOrWhiteSpace(callsign) Then Return Nothing
        If String.Equals(contestId, VhfContestId, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        EnsureLoaded()
        Dim key = BaseCall(callsign)
        Dim entries As List(Of Entrant) = Nothing
        SyncLock _lock
            If _byCall Is Nothing OrElse Not _byCall.TryGetValue(key, entries) Then
                Return Nothing
            End If
        End SyncLock
        '-- The contest's own entry; else the best-tiered, most powerful one.
        If Not String.IsNullOrEmpty(contestId) Then
            Dim own = entries.FirstOrDefault(Function(e) e.ContestId = contestId)
            If own IsNot Nothing Then Return own
        End If
        ' Tier 1 first, then tier 2, then untiered (mapped to 9); ties go to the higher PowerRank,
        ' so M-HP beats SO-HP. The group is never empty, because Activate creates each group
        ' together with its first entry.
        Return entries.OrderBy(Function(e) If(e.Tier = 0, 9, e.Tier)).
            ThenByDescending(Function(e) PowerRank(e.ClassName)).First
    End Function

    '-- The big-gun tier of one call.
    Public Shared Function TierOf(callsign As String, Optional contestId As String = Nothing) As Integer
        Dim e = Find(callsign, contestId)
        ' 0 when no entry is found.
        Return If(e?.Tier, 0)
    End Function

    ''' <summary>
    ''' Ordering used by Find; SO-QRP and any other class rank 0.
    ''' </summary>
    Private Shared Function PowerRank(className As String) As Integer
        Select Case className
            Case "M-HP" : Return 4
            Case "SO-HP" : Return 3
            Case "M-LP" : Return 2
            Case "SO-LP" : Return 1
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' Random signal level in dB, uniform over 6 dB for tiered entries and 8 dB for the rest. Tier
    ''' 1 gives 16..22, tier 2 10..16, HP classes 4..12, SO-QRP -16..-8 and the others -4..4.
    ''' </summary>
    Public Shared Function StationDbFor(e As Entrant, rnd As Random) As Double
        Dim r = rnd.NextDouble
        If e.Tier = 1 Then Return 16 + 6 * r
        If e.Tier = 2 Then Return 10 + 6 * r
        Select Case e.ClassName
            Case "M-HP", "SO-HP" : Return 4 + 8 * r
            Case "SO-QRP" : Return -16 + 8 * r
            Case Else : Return -4 + 8 * r
        End Select
    End Function

    ''' <summary>
    ''' The midpoint of the StationDbFor range for the same entrant, for example 19 for tier 1
    ''' (16..22); Nothing gives 0.
    ''' </summary>
    Public Shared Function TypicalStationDb(e As Entrant) As Double
        If e Is Nothing Then Return 0
        If e.Tier = 1 Then Return 19
        If e.Tier = 2 Then Return 13
        Select Case e.ClassName
            Case "M-HP", "SO-HP" : Return 8
            Case "SO-QRP" : Return -12
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' Linear amplitude from a random attenuation: tier 1 0 to -4 dB, tier 2 0 to -8 dB, HP classes
    ''' -4 to -14 dB. For example, -6 dB gives 10^(-6/20) ≈ 0.50. Other classes get Nothing, leaving
    ''' the amplitude to the caller.
    ''' </summary>
    Public Shared Function BaseAmplitudeFor(e As Entrant, rnd As Random) As Double?
        Dim dB As Double
        If e.Tier = 1 Then
            dB = -4 * rnd.NextDouble
        ElseIf e.Tier = 2 Then
            dB = -8 * rnd.NextDouble
        ElseIf e.ClassName = "M-HP" OrElse e.ClassName = "SO-HP" Then
            dB = -4 - 10 * rnd.NextDouble
        Else
            Return Nothing
        End If
        Return Math.Pow(10, dB / 20)
    End Function

    '-- The contest's own pool; else the universal one.
    Public Shared Function Draw(contestId As String, bandMeters As Integer, rnd As Random, role As DrawRole, Optional fits As Func(Of Entrant, Boolean) = Nothing) As Entrant
        EnsureLoaded()
        Dim pool As Pool = Nothing
        SyncLock _lock
            If _pools Is Nothing Then Return Nothing
            ' An empty id, or one without its own pool, falls back to the universal pool.
            If String.IsNullOrEmpty(contestId) OrElse Not _pools.TryGetValue(contestId, pool) Then
                _pools.TryGetValue(AllContests, pool)
            End If
        End SyncLock
        If pool Is Nothing OrElse pool.Entrants.Length = 0 Then Return Nothing
        ' Inverse-CDF pick: a uniform value below the total is located in the running sums, so
        ' each entry's chance is its weight over the total. For example, sums [12, 13.5, 18.5] and
        ' a pick of 13.0 give index 1.
        Dim cum = If(role = DrawRole.Runner, pool.RunnerCumulative, pool.CallerCumulative)
        Dim total = cum(cum.Length - 1)
        ' Up to 40 weighted draws, rejecting entries on another band or refused by fits. After 40
        ' misses the result is Nothing, even if a matching entry exists.
        For attempt = 1 To 40
            Dim pick = rnd.NextDouble * total
            Dim idx = Array.BinarySearch(cum, pick)
            ' An exact hit gives that index; a miss gives the complement of the first larger sum's
            ' index, which Not turns back.
            If idx < 0 Then idx = Not idx
            ' Keeps the index within the array.
            idx = Math.Min(idx, pool.Entrants.Length - 1)
            Dim e = pool.Entrants(idx)
            If (e.BandMeters = 0 OrElse bandMeters = 0 OrElse e.BandMeters = bandMeters) AndAlso
               (fits Is Nothing OrElse fits(e)) Then Return e
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' One-line summary of the active list, also used in news messages.
    ''' </summary>
    Public Shared ReadOnly Property SourceInfo As String
        Get
            EnsureLoaded()
            SyncLock _lock
                If _active Is Nothing OrElse Not _active.IsValid Then
                    Return $"no contest entrants list ({If(_active?.RejectReason, "not loaded")})"
                End If
                Dim tier1 = _active.Entrants.Where(Function(e) e.Tier = 1).Count
                Dim tier2 = _active.Entrants.Where(Function(e) e.Tier = 2).Count
                Dim multiTwo = _active.Entrants.Where(Function(e) e.Transmitters = 2).Count
                Dim multiMulti = _active.Entrants.Where(Function(e) e.Transmitters >= MultiMultiTransmitters).Count
                Return $"{_activeOrigin}, built {_active.BuiltUtc:yyyy-MM-dd}{If(_active.Sources.Length > 0, " · " & _active.Sources, "")} · " &
                       $"{_active.Entrants.Count} entries, {tier1} tier 1, {tier2} tier 2, {multiTwo} multi-two, {multiMulti} multi-multi"
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns all queued messages joined with " | " and empties the queue, or Nothing when there
    ''' are none.
    ''' </summary>
    Public Shared Function TakeNews() As String
        SyncLock _lock
            If _news.Count = 0 Then Return Nothing
            Dim t = String.Join(" | ", _news)
            _news.Clear()
            Return t
        End SyncLock
    End Function

    Private Shared Sub AddNews(text As String)
        SyncLock _lock
            If _news.Count < 20 Then _news.Add(text)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Loads on first use only; once _active is set, even to an invalid list, later calls return at
    ''' once.
    ''' </summary>
    Private Shared Sub EnsureLoaded()
        SyncLock _lock
            If _active IsNot Nothing Then Return
        End SyncLock
        Reload()
    End Sub

    '-- The later-built of the downloaded and the bundled file wins.
    Private Shared Sub Reload()
        Dim dl = ReadList(DownloadedPath)
        Dim bd = ReadList(BundledPath)
        ' A tie in build date goes to the downloaded file.
        If dl.IsValid AndAlso (Not bd.IsValid OrElse dl.BuiltUtc >= bd.BuiltUtc) Then
            Activate(dl, $"{BundledFileName} (downloaded)")
        ElseIf bd.IsValid Then
            Activate(bd, $"{BundledFileName} (bundled)")
        Else
            ' With neither file valid, an empty invalid list is activated, so loading is not
            ' retried and SourceInfo can report both reasons.
            Activate(New EntrantList With {.RejectReason = $"bundled: {bd.RejectReason}; downloaded: {dl.RejectReason}"}, "")
        End If
    End Sub

    ''' <summary>
    ''' Builds every index before taking the lock, then swaps the four fields together, so readers
    ''' under the lock see the old set or the new one, never a mix.
    ''' </summary>
    Private Shared Sub Activate(list As EntrantList, origin As String)
        Dim byCall As New Dictionary(Of String, List(Of Entrant))(StringComparer.OrdinalIgnoreCase)
        For Each e In list.Entrants
            Dim key = BaseCall(e.Callsign)
            Dim grp As List(Of Entrant) = Nothing
            If Not byCall.TryGetValue(key, grp) Then
                grp = New List(Of Entrant)
                byCall(key) = grp
            End If
            grp.Add(e)
        Next
        Dim pools As New Dictionary(Of String, Pool)(StringComparer.OrdinalIgnoreCase)
        ' Entries with an unknown contest (empty id) get no pool of their own.
        For Each grp In list.Entrants.Where(Function(e) e.ContestId.Length > 0).GroupBy(Function(e) e.ContestId)
            pools(grp.Key) = BuildPool(grp)
        Next
        ' The universal pool takes, for each base call, the entry with the highest runner weight,
        ' so a call appears once however many contests it entered.
        pools(AllContests) = BuildPool(byCall.Values.Select(
            Function(l) l.OrderByDescending(Function(e) e.DrawWeight(DrawRole.Runner)).First))
        SyncLock _lock
            _active = list
            _activeOrigin = origin
            _byCall = byCall
            _pools = pools
        End SyncLock
    End Sub

    ''' <summary>
    ''' Running sums of runner and caller weights in entry order; the last element is the total Draw
    ''' scales its pick by. Every weight is positive, so the sums rise with each entry. An empty
    ''' input gives empty arrays, which Draw rejects before indexing.
    ''' </summary>
    Private Shared Function BuildPool(entries As IEnumerable(Of Entrant)) As Pool
        Dim arr = entries.ToArray
        Dim runner(arr.Length - 1) As Double
        Dim caller(arr.Length - 1) As Double
        Dim r As Double = 0
        Dim c As Double = 0
        For i = 0 To arr.Length - 1
            r += arr(i).DrawWeight(DrawRole.Runner)
            c += arr(i).DrawWeight(DrawRole.Caller)
            runner(i) = r
            caller(i) = c
        Next
        Return New Pool With {.Entrants = arr, .RunnerCumulative = runner, .CallerCumulative = caller}
    End Function

    Friend Shared Sub UseListForTests(list As EntrantList)
        ' Clearing _active makes the next lookup reload from the files; a given list is installed
        ' as if loaded.
        If list Is Nothing Then
            SyncLock _lock
                _active = Nothing
            End SyncLock
        Else
            Activate(list, "test list")
        End If
    End Sub

    ''' <summary>
    ''' A missing file, or any read or parse exception, becomes an invalid list whose RejectReason
    ''' says why, so Reload can fall back to the other file.
    ''' </summary>
    Private Shared Function ReadList(filePath As String) As EntrantList
        Try
            If Not File.Exists(filePath) Then Return New EntrantList With {.RejectReason = "missing"}
            Return Parse(File.ReadAllText(filePath, Encoding.UTF8))
        Catch ex As Exception
            Return New EntrantList With {.RejectReason = ex.Message}
        End Try
    End Function

    Friend Shared Function Parse(text As String) As EntrantList
        Dim list As New EntrantList
        If String.IsNullOrWhiteSpace(text) Then
            list.RejectReason = "empty"
            Return list
        End If
        Dim m = _headerRegex.Match(text)
        If Not m.Success Then
            list.RejectReason = "no OpenShack contest entrants header"
            Return list
        End If
        Dim ci = CultureInfo.InvariantCulture
        ' The build date is read as UTC midnight. An impossible date throws here, and ReadList
        ' turns that into a rejected list.
        list.BuiltUtc = DateTime.SpecifyKind(DateTime.ParseExact(m.Groups(1).Value, "yyyy-MM-dd", ci), DateTimeKind.Utc)
        list.Sources = m.Groups(2).Value.Trim
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Splits on LF and strips a trailing CR, so both LF and CRLF files parse.
        For Each raw In text.Split(ControlChars.Lf)
            Dim ln = raw.TrimEnd(ControlChars.Cr).Trim
            If ln.Length = 0 OrElse ln.StartsWith("#", StringComparison.Ordinal) Then Continue For
            Dim a = ln.Split(","c)
            ' Rows need the eight fields up to CONTEST; EXCH and TX are optional.
            If a.Length < 8 Then Continue For
            Dim cs = a(0).Trim.ToUpperInvariant
            Dim cls = a(1).Trim.ToUpperInvariant
            Dim band As Integer, score As Long, qsos As Integer, air As Double, tier As Integer
            ' Any bad field drops the row silently: a wrong callsign shape, an unknown class, a
            ' non-numeric band, score, QSOs or tier, a tier outside 0..2, or an AIR value that is
            ' not an invariant-culture number.
            If Not _callRegex.IsMatch(cs) OrElse Not _classes.Contains(cls) OrElse
               Not Integer.TryParse(a(2), band) OrElse Not Long.TryParse(a(3), score) OrElse
               Not Integer.TryParse(a(4), qsos) OrElse
               Not Double.TryParse(a(5), NumberStyles.Float, ci, air) OrElse
               Not Integer.TryParse(a(6), tier) OrElse tier < 0 OrElse tier > 2 Then Continue For
            Dim contest = a(7).Trim.ToUpperInvariant
            Dim tx = If(a.Length >= 9, a(8).Trim.ToUpperInvariant, "")
            Dim transmitters As Integer = 1
            ' A missing or non-numeric TX means 1, and the result is clamped to 1..6, so 8 becomes
            ' 6.
            If a.Length >= 10 AndAlso Not Integer.TryParse(a(9), transmitters) Then transmitters = 1
            transmitters = Math.Max(1, Math.Min(MultiMultiTransmitters, transmitters))
            ' Only the first row for each callsign and contest pair is kept, so duplicates do not
            ' count toward MinimumEntrants.
            If seen.Add(cs & "|" & contest) Then
                list.Entrants.Add(New Entrant With {
                    .Callsign = cs, .ClassName = cls, .BandMeters = band, .Score = score, .Qsos = qsos,
                    .AirShare = Math.Max(0.03, Math.Min(1, air)), .Tier = tier, .Contest = contest, .Exchange = tx,
                    .Transmitters = transmitters})
            End If
        Next
        If list.Entrants.Count < MinimumEntrants Then
            list.RejectReason = $"only {list.Entrants.Count} entries (at least {MinimumEntrants} expected)"
        Else
            list.IsValid = True
        End If
        Return list
    End Function

    ''' <summary>
    ''' Writes the text Parse reads: the header its regex matches, two comment lines, then one row
    ''' per entry sorted by contest and then by score, highest first. Commas are removed from
    ''' Exchange so the field count stays fixed. AIR is rounded to two decimals, so a round trip can
    ''' change AirShare slightly.
    ''' </summary>
    Friend Shared Function Format(entrants As IEnumerable(Of Entrant), builtUtc As DateTime, sources As IEnumerable(Of String)) As String
        Dim ci = CultureInfo.InvariantCulture
        Dim b As New StringBuilder
        ' The "·" separators must stay as written, because _headerRegex requires them.
        b.Append("# OpenShack contest entrants · built ").Append(builtUtc.ToString("yyyy-MM-dd", ci))
        Dim src = String.Join(", ", sources)
        If src.Length > 0 Then b.Append(" · ").Append(src)
        b.Append(vbLf)
        b.Append("# The entries of the published results named above: class, band (0 = all), score, QSOs, share of the contest on the air, big-gun tier (1, 2; 0 = none), exchange (DOK, IOTA reference or oblast), transmitters on the air at once (1; 2 = multi-two; 6 = multi-multi, one per band).").Append(vbLf)
        b.Append("# CALL,CLASS,BAND,SCORE,QSOS,AIR,TIER,CONTEST,EXCH,TX").Append(vbLf)
        For Each e In entrants.OrderBy(Function(x) x.Contest).ThenByDescending(Function(x) x.Score)
            b.Append(e.Callsign).Append(","c).Append(e.ClassName).Append(","c).Append(e.BandMeters).Append(","c)
            b.Append(e.Score).Append(","c).Append(e.Qsos).Append(","c).Append(e.AirShare.ToString("0.00", ci)).Append(","c)
            b.Append(e.Tier).Append(","c).Append(e.Contest).Append(","c).Append((If(e.Exchange, "")).Replace(",", "")).Append(","c)
            b.Append(e.Transmitters).Append(vbLf)
        Next
        Return b.ToString
    End Function

    '-- The longest part of a portable call.
    Friend Shared Function BaseCall(callsign As String) As String
        Dim u = callsign.Trim.ToUpperInvariant
        If u.IndexOf("/"c) < 0 Then Return u
        Dim parts = u.Split("/"c)
        ' Parts of equal length go to the earlier one, because OrderByDescending is stable.
        ' Activate and Find both key on this, so their keys match.
        Return parts.OrderByDescending(Function(p) p.Length).First
    End Function

    ''' <summary>
    ''' Starts a refresh on a worker task only when one is due and none is running, then returns at
    ''' once. Errors during the check are swallowed, the running flag is cleared in Finally, and
    ''' refresh failures go to the news queue.
    ''' </summary>
    Public Shared Sub StartBackgroundRefresh()
        Try
            EnsureLoaded()
            Dim built As DateTime
            SyncLock _lock
                ' A missing or invalid list counts as built at MinValue, so it is due at once
                ' unless an attempt falls within RetryDays.
                built = If(_active IsNot Nothing AndAlso _active.IsValid, _active.BuiltUtc, DateTime.MinValue)
                If _refreshRunning Then Return
            End SyncLock
            If Not RefreshDue(built, LastAttemptUtc(), DateTime.UtcNow) Then Return
            SyncLock _lock
                _refreshRunning = True
            End SyncLock
            Task.Run(Async Function()
                         Try
                             Await RefreshAsync().ConfigureAwait(False)
                         Catch ex As Exception
                             AddNews($"CONTEST ENTRANTS: REFRESH FAILED ({ex.GetBaseException.Message}) — KEEPING {SourceInfo}")
                         Finally
                             SyncLock _lock
                                 _refreshRunning = False
                             End SyncLock
                         End Try
                     End Function)
        Catch
        End Try
    End Sub

    '-- Due once the list is RefreshDays old, and then at most once every RetryDays.
    Friend Shared Function RefreshDue(builtUtc As DateTime, lastAttemptUtc As DateTime, nowUtc As DateTime) As Boolean
        ' For example, a list built 400 days ago with the last attempt 10 days ago is not due,
        ' because 10 < 30; it becomes due 30 days after that attempt.
        If (nowUtc - builtUtc).TotalDays < RefreshDays Then Return False
        Return (nowUtc - lastAttemptUtc).TotalDays >= RetryDays
    End Function

    ''' <summary>
    ''' The marker's write time, not its text, counts as the last attempt; the result is MinValue
    ''' when the file is absent or unreadable.
    ''' </summary>
    Private Shared Function LastAttemptUtc() As DateTime
        Try
            If File.Exists(AttemptPath) Then Return File.GetLastWriteTimeUtc(AttemptPath)
        Catch
        End Try
        Return DateTime.MinValue
    End Function

    ''' <summary>
    ''' Builds a new text from the current entries and installs it only if Parse accepts it.
    ''' Otherwise only the attempt marker and the news change, leaving the downloaded file as it
    ''' was.
    ''' </summary>
    Private Shared Async Function RefreshAsync() As Task
        Directory.CreateDirectory(Path.GetDirectoryName(DownloadedPath))
        Dim current As List(Of Entrant)
        SyncLock _lock
            ' ToList gives the builder its own list rather than the active one.
            current = If(_active?.Entrants, New List(Of Entrant)).ToList()
        End SyncLock
        Dim result = Await ClassArenaContestEntrantSources.BuildAsync(current).ConfigureAwait(False)
        Dim failNote = If(result.Failures.Count > 0, $" (FAILED: {String.Join("; ", result.Failures)})", "")
        '-- Only a whole, sane new file replaces the downloaded one.
        Dim list = Parse(result.Text)
        If Not list.IsValid Then
            File.WriteAllText(AttemptPath, $"{DateTime.UtcNow:O} failed: {list.RejectReason}{failNote}", Encoding.UTF8)
            AddNews($"CONTEST ENTRANTS: REFRESH GAVE NO USABLE LIST — {list.RejectReason}{failNote}; KEEPING {SourceInfo}")
            Return
        End If
        ' The text goes to a temporary file first and is then moved over DownloadedPath, so a
        ' failed write does not leave that file half-written.
        Dim tmp = DownloadedPath & ".tmp"
        File.WriteAllText(tmp, result.Text, New UTF8Encoding(False))
        MoveFile(tmp, DownloadedPath, True)
        File.WriteAllText(AttemptPath, $"{DateTime.UtcNow:O} ok", Encoding.UTF8)
        ' Reload applies the build-date rule again, so a new list older than the bundled one still
        ' loses.
        Reload()
        AddNews($"CONTEST ENTRANTS: NEW LIST FROM THE RESULTS — {SourceInfo}{failNote}")
    End Function

    ''' <summary>
    ''' Under the app data root's cache folder; RefreshAsync creates the folder before writing.
    ''' </summary>
    Public Shared ReadOnly Property DownloadedPath As String
        Get
            Return Path.Combine(ClassAppDataPaths.GetRoot(), CacheFolder, BundledFileName)
        End Get
    End Property

    Private Shared ReadOnly Property AttemptPath As String
        Get
            Return Path.Combine(ClassAppDataPaths.GetRoot(), CacheFolder, AttemptFileName)
        End Get
    End Property

    Public Shared ReadOnly Property BundledPath As String
        Get
            ' Under Resources beside the program's base directory.
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", BundledFileName)
        End Get
    End Property

    ''' <summary>
    ''' One draw pool: the entries and the running sums of their runner and caller weights, index
    ''' for index.
    ''' </summary>
    Private NotInheritable Class Pool
        Public Entrants() As Entrant
        Public RunnerCumulative() As Double
        Public CallerCumulative() As Double
    End Class

End Class
End Namespace
