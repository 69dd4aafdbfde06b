' Collects the published results of a set of CW contests and turns them into one ranked, formatted
' entrant list. BuildAsync runs each source's Fetch function in turn over one shared HttpClient.
' Every request goes through GetPoliteAsync, which spaces out calls to the same host using the
' shared _lastRequest table. The Parse functions turn pages into Entrant objects via MakeEntrant;
' a negative air share marks an entry for AirByQsos to resolve once its whole page is parsed.
' Multi-round contests are combined by MergeSessions. Rank then sets the tiers on the combined
' list before ClassArenaContestEntrants.Format writes the text.
Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' Fetches the published entry lists of several CW contests (CQ, ARRL/IARU, RDXC, RSGB, DARC, MWC,
''' CW Open), parses them into entrants, ranks them and formats the combined list.
''' </summary>
Friend NotInheritable Class ClassArenaContestEntrantSources

    ''' <summary>
    ''' Upper cap on tier 2 in Rank: within one contest label, at most this many high-power entries
    ''' get tier 2 worldwide, even when 20% of the field is more.
    ''' </summary>
    Friend Const KeepWorldwide As Integer = 400
    ''' <summary>
    ''' Upper cap on the continent tier-2 count in Rank; 20% of a continent's entries, rounded up,
    ''' is cut down to this.
    ''' </summary>
    Friend Const KeepPerContinent As Integer = 40
    ''' <summary>
    ''' Upper cap on tier 1 worldwide in Rank; 5% of a contest's high-power entries, rounded up, is
    ''' cut down to this.
    ''' </summary>
    Friend Const TopWorldwide As Integer = 100
    ''' <summary>
    ''' Upper cap on the continent tier-1 count in Rank, applied after rounding 5% of that
    ''' continent's entries up.
    ''' </summary>
    Friend Const TopPerContinent As Integer = 10

    ''' <summary>
    ''' The fewest entries a source must parse to for its list to be used; a source below it falls back
    ''' to that source's entries from the previous list.
    ''' </summary>
    Friend Const MinimumPerSource As Integer = 25

    ''' <summary>
    ''' FetchRdxcAsync appends terr_id and db_yr to this query to choose the territory page and the
    ''' year.
    ''' </summary>
    Private Const RdxcUrl As String = "https://ua9qcq.com/results_new.php?lang=en&testid=25&ctg_id=all&ov_id=0&db_dt=0"
    ''' <summary>
    ''' FetchRsgbAsync and FetchRsgb80mCcAsync append Contest, year and Date parameters to this
    ''' script address.
    ''' </summary>
    Private Const RsgbUrl As String = "https://www.rsgbcc.org/cgi-bin/hfresults.pl"
    ''' <summary>
    ''' FetchMwcAsync prefixes this to the decoded relative round links it finds on the rounds page.
    ''' </summary>
    Private Const MwcSite As String = "https://memorial-ok1wc.cz/"

    ''' <summary>How many of the newest MWC rounds are fetched.</summary>
    Friend Const MwcRounds As Integer = 12

    ''' <summary>
    ''' Set as HttpClient.Timeout in BuildAsync. A request that runs longer throws, and BuildAsync
    ''' records that as the failure of the source being fetched.
    ''' </summary>
    Private Shared ReadOnly HttpTimeout As TimeSpan = TimeSpan.FromSeconds(90)

    ''' <summary>
    ''' Captures one table row's inner HTML. The lazy match with Singleline lets a row span several
    ''' lines but stop at its own closing tag.
    ''' </summary>
    Private Shared ReadOnly _rowRegex As New Regex(
        "<tr[^>]*>(.*?)</tr>", RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Singleline)

    ''' <summary>
    ''' Captures td cells only; header cells written as th are read by _thRegex instead.
    ''' </summary>
    Private Shared ReadOnly _cellRegex As New Regex(
        "<td[^>]*>(.*?)</td>", RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Singleline)

    ''' <summary>
    ''' Matches any single tag; callers either delete tags or replace them with a space (TextOf) to
    ''' leave only text.
    ''' </summary>
    Private Shared ReadOnly _tagRegex As New Regex("<[^>]+>", RegexOptions.Compiled)

    ''' <summary>
    ''' Captures the option list of the CQ page's year selector, named Form_Year, for NewestCqYear.
    ''' </summary>
    Private Shared ReadOnly _yearOptionRegex As New Regex(
        "name=""Form_Year""[^>]*>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    ''' <summary>
    ''' Four-digit option values in single quotes; the \d{4} pattern guarantees Integer.Parse
    ''' succeeds on the captured group.
    ''' </summary>
    Private Shared ReadOnly _optionValueRegex As New Regex("value='(\d{4})'", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Reads the total from a pager line, so "Page 1 of 3" yields 3 for FetchCqAsync's page loop.
    ''' </summary>
    Private Shared ReadOnly _pagesRegex As New Regex("Page\s+\d+\s+of\s+(\d+)", RegexOptions.IgnoreCase)

    ''' <summary>The ARRL scores page's tab-separated download link.</summary>
    Private Shared ReadOnly _arrlDownloadRegex As New Regex(
        "dbdownloads\.php\?eid=\d+&(?:amp;)?iid=\d+&(?:amp;)?tsv", RegexOptions.IgnoreCase)

    ''' <summary>The RDXC page's year selector.</summary>
    Private Shared ReadOnly _rdxcYearRegex As New Regex(
        "<select name='db_yr'>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    ''' <summary>
    ''' The RDXC callsign sits in a bold cell of width 100, sometimes after a leading &amp;nbsp;,
    ''' which is matched but not captured.
    ''' </summary>
    Private Shared ReadOnly _rdxcCallRegex As New Regex(
        "<td width='100'><b><font[^>]*>(?:&nbsp;)?([A-Z0-9/]+)</b>", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Numbers followed by &amp;nbsp;&lt;br&gt; in an RDXC row. ParseRdxcTable reads the first as
    ''' the score and the second as the QSO count.
    ''' </summary>
    Private Shared ReadOnly _rdxcNumberRegex As New Regex(">([\d,]+)&nbsp;<br>", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' The RDXC category text sits in a small-font cell directly before the cell of width 20.
    ''' </summary>
    Private Shared ReadOnly _rdxcCategoryRegex As New Regex(
        "size=-2>&nbsp;([^<]+)</font></p></td><td width='20'>", RegexOptions.IgnoreCase)

    ''' <summary>The RDXC place column: "&lt;code&gt;: &lt;place&gt;" pairs.</summary>
    Private Shared ReadOnly _rdxcPlacesRegex As New Regex(
        "<td width='150'><p align='left'><font[^>]*>(.*?)</font>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    ''' <summary>The RSGB results page title with its year.</summary>
    Private Shared ReadOnly _rsgbTitleRegex As New Regex(
        "RSGB Contest Results[^<]*?(\d{4})", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Tokenizer for DARC pages: one alternation whose group number tells the match kind (1 h1, 2
    ''' h2, 3 h3, 4 thead, 5 tbody). Matches arrive in document order, so each heading is seen
    ''' before the tables below it.
    ''' </summary>
    Private Shared ReadOnly _darcTokenRegex As New Regex(
        "<h1>(.*?)</h1>|<h2>(.*?)</h2>|<h3>(.*?)</h3>|<thead>(.*?)</thead>|<tbody>(.*?)</tbody>",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Singleline)

    ''' <summary>
    ''' Captures header cells; ParseDarcTable uses it to read column names from a thead block.
    ''' </summary>
    Private Shared ReadOnly _thRegex As New Regex(
        "<th[^>]*>(.*?)</th>", RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Singleline)

    ''' <summary>
    ''' Accepts an optional prefix of 1-4 characters with a slash, then 1-4 characters followed by a
    ''' digit and any further letters or digits, then an optional slash suffix. "DL1ABC" passes as
    ''' DL + 1 + ABC, and "DL1ABC/P" adds the suffix; "ABCDEF" fails for lack of a digit.
    ''' </summary>
    Private Shared ReadOnly _plainCallRegex As New Regex(
        "^([A-Z0-9]{1,4}/)?[A-Z0-9]{1,4}[0-9][A-Z0-9]*(/[A-Z0-9]{1,4})?$", RegexOptions.Compiled)

    ''' <summary>The least time between two requests to the same host.</summary>
    Friend Shared ReadOnly PerHostGap As TimeSpan = TimeSpan.FromSeconds(2)
    ''' <summary>
    ''' Per host, the time from which the next request's gap is counted. It is shared by every call
    ''' in the process and read or written only under _lastRequestLock. Host names compare without
    ''' regard to case.
    ''' </summary>
    Private Shared ReadOnly _lastRequest As New Dictionary(Of String, Date)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Guards _lastRequest, so that concurrent GetPoliteAsync calls compute and reserve their slots
    ''' one at a time.
    ''' </summary>
    Private Shared ReadOnly _lastRequestLock As New Object

    ''' <summary>
    ''' The type is never instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>The newest year on a CQ page's year selector.</summary>
    Friend Shared Function NewestCqYear(html As String) As Integer
        ' A null page is treated as empty. Without the selector the result is 0, which
        ' FetchCqAsync turns into an exception.
        Dim m As Match = _yearOptionRegex.Match(If(html, ""))
        If Not m.Success Then Return 0
        ' The years are all option values inside the selector; the largest is taken, whatever
        ' order the options are listed in.
        Dim years As List(Of Integer) =
            (From o As Match In _optionValueRegex.Matches(CStr(m.Groups(1).Value))
             Select Integer.Parse(o.Groups(1).Value)).ToList
        Return If(years.Count = 0, 0, years.Max)
    End Function

    ''' <summary>One CQ score page into entries. The header row names the columns.</summary>
    Friend Shared Function ParseCqTable(html As String, label As String, singleOpHours As Double, multiOpHours As Double) As List(Of ClassArenaContestEntrants.Entrant)
        Dim entries As New List(Of ClassArenaContestEntrants.Entrant)
        ' The column indexes stay -1 until a header row is found; iCall < 0 is the "header not yet
        ' seen" test for every row.
        Dim iCall As Integer = -1, iCategory As Integer = -1, iScore As Integer = -1
        Dim iQsos As Integer = -1, iHours As Integer = -1
        For Each m As Match In _rowRegex.Matches(If(html, ""))
            Dim row As List(Of String) =
                (From c As Match In _cellRegex.Matches(CStr(m.Groups(1).Value))
                 Select WebUtility.HtmlDecode(_tagRegex.Replace(CStr(c.Groups(1).Value), "")).Trim).ToList
            ' Rows with fewer than five cells are skipped, both when looking for the header and
            ' when reading data.
            If row.Count < 5 Then Continue For
            If iCall < 0 Then
                ' Matches a column by case-insensitive prefix, so "Call" also finds "Callsign".
                ' The leftmost matching cell wins.
                Dim at As Func(Of String, Integer) =
                    Function(name As String) row.FindIndex(Function(c As String) c.StartsWith(name, StringComparison.OrdinalIgnoreCase))
                ' Only the call, category and score columns are required. A missing QSOs or Hours
                ' column leaves its index at -1, and cell() then returns "".
                If at("Call") >= 0 AndAlso at("Category") >= 0 AndAlso at("Score") >= 0 Then
                    iCall = at("Call")
                    iCategory = at("Category")
                    iScore = at("Score")
                    iQsos = at("QSOs")
                    iHours = at("Hours")
                End If
            Else
                ' Out-of-range indexes give "", so short rows and missing optional columns parse
                ' to 0 rather than throwing.
                Dim cell As Func(Of Integer, String) =
                    Function(i As Integer) If(i >= 0 AndAlso i < row.Count, row(i), "")
                Dim cls As (className As String, bandMeters As Integer) = CqClass(cell(iCategory))
                ' Categories that CqClass does not rank (for example check logs) are dropped here.
                If cls.className Is Nothing Then Continue For
                Dim score As Long = ParseNumber(cell(iScore))
                ' The QSO count is clamped to Integer.MaxValue before CInt, so a huge number
                ' cannot overflow the conversion.
                Dim qsos As Integer = CInt(Math.Min(Integer.MaxValue, ParseNumber(cell(iQsos))))
                Dim hours As Double
                ' Parsed with the invariant culture, so a dot is the decimal point. On failure
                ' hours stays 0 and AirShareFor falls back to the QSO count.
                Double.TryParse(cell(iHours), NumberStyles.Float, CultureInfo.InvariantCulture, hours)
                ' Multi-operator classes (prefix "M-") are measured against the multi-op contest
                ' length. For example, the CQ WPX source passes 36 single-op and 48 multi-op
                ' hours.
                Dim shareHours As Double = If(cls.className.StartsWith("M-", StringComparison.Ordinal),
                                              multiOpHours, singleOpHours)
                ' Worked example: 24 hours on the air against 48 contest hours gives an air share
                ' of 0.5. With no hours and 750 QSOs it is 750/1500 = 0.5.
                Dim e As ClassArenaContestEntrants.Entrant = MakeEntrant(
                    cell(iCall), cls.className, cls.bandMeters, score, qsos,
                    AirShareFor(hours, shareHours, qsos), label)
                ' MakeEntrant returns Nothing for an unusable callsign or a score of 0 or less, so
                ' such rows are dropped silently.
                If e IsNot Nothing Then
                    e.Transmitters = MultiTransmittersOf(cell(iCategory))
                    entries.Add(e)
                End If
            End If
        Next
        Return entries
    End Function

    ''' <summary>How many transmitters a multi-operator category word names.</summary>
    Friend Shared Function MultiTransmittersOf(category As String) As Integer
        ' The patterns are tested most specific first. "MULTI-MULTI" gives 6 and "MULTI-TWO" gives
        ' 2; everything else, single-op included, gives 1.
        Dim cat As String = If(category, "").ToUpperInvariant
        If cat.Contains("MULTI-MULTI") Then Return 6
        If cat.Contains("MULTI-TWO") Then Return 2
        Return 1
    End Function

    ''' <summary>The station class and band of a CQ category cell; no class for categories not ranked.</summary>
    Friend Shared Function CqClass(category As String) As (className As String, bandMeters As Integer)
        ' Multi categories rank with no band (0): low power if the text contains LOW, high power
        ' otherwise.
        Dim cat As String = If(category, "").ToUpperInvariant
        If cat.StartsWith("MULTI", StringComparison.Ordinal) Then
            Return If(cat.Contains("LOW"), ("M-LP", 0), ("M-HP", 0))
        End If
        ' Only categories starting with "SO " or "SA " are single-op. Anything else, such as a
        ' check-log category, yields no class.
        If Not cat.StartsWith("SO ", StringComparison.Ordinal) AndAlso
           Not cat.StartsWith("SA ", StringComparison.Ordinal) Then Return (Nothing, 0)
        ' QRP is tested before LOW, and LOW before HIGH. A single-op text that names none of them
        ' is not ranked.
        Dim className As String =
            If(cat.Contains("QRP"), "SO-QRP", If(cat.Contains("LOW"), "SO-LP", If(cat.Contains("HIGH"), "SO-HP", Nothing)))
        If className Is Nothing Then Return (Nothing, 0)
        ' The band must appear as a whole word such as "40M". "SO 40M HIGH" gives (SO-HP, 40), and
        ' an all-band category gives band 0. Because of the \b anchor, "10M" is not found inside
        ' "160M".
        Dim m As Match = Regex.Match(cat, "\b(160|80|40|20|15|10)M\b")
        Return (className, If(m.Success, Integer.Parse(m.Groups(1).Value), 0))
    End Function

    ''' <summary>One ARRL/IARU tab-separated score file into entries, labelled with the family and the
    ''' year of the first row that names one.</summary>
    Friend Shared Function ParseArrlTsv(tsv As String, family As String, contestHours As Double) As (label As String, entries As List(Of ClassArenaContestEntrants.Entrant))
        Dim entries As New List(Of ClassArenaContestEntrants.Entrant)
        ' Splits on line feeds and strips any trailing carriage return, so both LF and CRLF files
        ' work; blank lines are dropped.
        Dim lines As List(Of String) = If(tsv, "").Split(ControlChars.Lf).Select(Function(l As String) l.TrimEnd(ControlChars.Cr)).
            Where(Function(l As String) l.Length > 0).ToList
        ' A header with no data rows gives an empty label and an empty list. BuildAsync then
        ' treats the source as short.
        If lines.Count < 2 Then Return ("", entries)
        ' Header names are trimmed and lower-cased and then matched exactly, unlike the prefix
        ' match used for CQ pages.
        Dim header As List(Of String) = lines(0).Split(ControlChars.Tab).Select(Function(h As String) h.Trim.ToLowerInvariant).ToList
        Dim iYear As Integer = header.IndexOf("year")
        Dim iCall As Integer = header.IndexOf("call")
        Dim iCat As Integer = header.IndexOf("cat")
        Dim iScore As Integer = header.IndexOf("score")
        Dim iQso As Integer = header.IndexOf("qso")
        Dim iMinutes As Integer = header.IndexOf("minutes_on")
        ' The call, cat and score columns are required. A missing year, qso or minutes_on column
        ' reads as "" and parses to 0.
        If iCall < 0 OrElse iCat < 0 OrElse iScore < 0 Then Return ("", entries)
        ' The label takes the year of the first row that has a parseable one. TryParse on an empty
        ' or bad cell resets year to 0, so later rows keep trying.
        Dim year As Integer = 0
        For Each line As String In lines.Skip(1)
            Dim fields() As String = line.Split(ControlChars.Tab)
            Dim cell As Func(Of Integer, String) =
                Function(i As Integer) If(i >= 0 AndAlso i < fields.Length, fields(i).Trim, "")
            If year = 0 Then Integer.TryParse(cell(iYear), year)
            ' Phone and unknown categories return no class and are skipped. costHours is the mode
            ' factor that scales the air share.
            Dim cls As (className As String, bandMeters As Integer, costHours As Double) = ArrlClass(cell(iCat))
            If cls.className Is Nothing Then Continue For
            Dim score As Long = ParseNumber(cell(iScore))
            Dim qsos As Integer = CInt(Math.Min(Integer.MaxValue, ParseNumber(cell(iQso))))
            ' Minutes on the air become hours. For example, 1440 minutes is 24 h, which against
            ' the 24 contest hours of the IARU source gives a share of 1.
            Dim hours As Double = ParseNumber(cell(iMinutes)) / 60
            ' The clamped share is multiplied by the mode factor and clamped again in MakeEntrant.
            ' For example, 0.5 on a mixed entry (0.6) gives 0.3, and 0.03 × 0.6 = 0.018 is raised
            ' back to 0.03.
            Dim e As ClassArenaContestEntrants.Entrant = MakeEntrant(
                cell(iCall), cls.className, cls.bandMeters, score, qsos,
                AirShareFor(hours, contestHours, qsos) * cls.costHours, "")
            If e IsNot Nothing Then
                e.Transmitters = ArrlTransmitters(cell(iCat))
                entries.Add(e)
            End If
        Next
        ' Entries are built with an empty label and stamped here, once the year is known. Without
        ' a year the label is the bare family name.
        Dim label As String = If(year > 0, $"{family}-{year}", family)
        For Each e As ClassArenaContestEntrants.Entrant In entries
            e.Contest = label
        Next
        Return (label, entries)
    End Function

    ''' <summary>The station class, band and air-time factor of an ARRL/IARU category code; phone
    ''' entries and unknown codes yield no class.</summary>
    Friend Shared Function ArrlClass(category As String) As (className As String, bandMeters As Integer, costHours As Double)
        ' The code is upper-cased and split on hyphens; each token is examined separately.
        Dim cat As String = If(category, "").Trim.ToUpperInvariant
        If cat.Length = 0 Then Return (Nothing, 0, 0)
        Dim toks() As String = cat.Split("-"c)
        ' Any "PH" token marks a phone entry, which is never ranked.
        If toks.Contains("PH") Then Return (Nothing, 0, 0)
        ' A "MIX" token sets the factor to 0.6 for mixed-mode entries; the first token can still
        ' override it.
        Dim localCost As Double = If(toks.Contains("MIX"), 0.6, 1)
        Dim bandMeters As Integer = 0
        For Each tok As String In toks
            Dim b As Integer
            ' Only the six contest bands are recognised. If several band tokens appear, the last
            ' one wins.
            If Integer.TryParse(tok, b) AndAlso {160, 80, 40, 20, 15, 10}.Contains(b) Then bandMeters = b
        Next
        ' The first token decides multi-operator and special codes. HQ always takes 0.6. R1, R2,
        ' R3 and AC rank as all-band SO-HP at 0.6.
        Select Case toks(0)
            Case "HQ", "MM", "M2" : Return ("M-HP", 0, If(toks(0) = "HQ", 0.6, localCost))
            Case "MSHP" : Return ("M-HP", 0, localCost)
            Case "MSLP", "M2LP" : Return ("M-LP", 0, localCost)
            Case "R1", "R2", "R3", "AC" : Return ("SO-HP", 0, 0.6)
        End Select
        ' For single-op codes, "SOU" and then "SO" are removed from each token, and the first
        ' token naming a power is used. For example, "SOLP-40" gives "LP" and band 40, so (SO-LP,
        ' 40, 1).
        If toks(0).StartsWith("SO", StringComparison.Ordinal) Then
            Dim power As String = toks.Select(Function(t As String) t.Replace("SOU", "").Replace("SO", "")).
                FirstOrDefault(Function(p As String) p = "HP" OrElse p = "LP" OrElse p = "QRP" _
                                   OrElse p.EndsWith("HP") OrElse p.EndsWith("LP") OrElse p.EndsWith("QRP"))
            If power Is Nothing Then Return (Nothing, 0, 0)
            ' QRP is tested before LP, and anything else with a power token is high power.
            Dim cls As String = If(power.EndsWith("QRP"), "SO-QRP", If(power.EndsWith("LP"), "SO-LP", "SO-HP"))
            Return (cls, bandMeters, localCost)
        End If
        Return (Nothing, 0, 0)
    End Function

    ''' <summary>How many transmitters an ARRL/IARU category code names.</summary>
    Friend Shared Function ArrlTransmitters(category As String) As Integer
        ' Only the first hyphen-separated token counts: MM gives 6, M2 or M2LP gives 2, and every
        ' other code gives 1.
        Dim head As String = (If(category, "").Trim.ToUpperInvariant).Split("-"c)(0)
        If head = "MM" Then Return 6
        If head = "M2" OrElse head = "M2LP" Then Return 2
        Return 1
    End Function

    ''' <summary>The newest year on an RDXC page's year selector.</summary>
    Friend Shared Function NewestRdxcYear(html As String) As Integer
        ' Same scheme as NewestCqYear, applied to the RDXC db_yr selector; returns 0 when the
        ' selector or its options are missing.
        Dim m As Match = _rdxcYearRegex.Match(If(html, ""))
        If Not m.Success Then Return 0
        Dim years As List(Of Integer) =
            (From o As Match In Regex.Matches(CStr(m.Groups(1).Value), "value='(\d{4})'")
             Select Integer.Parse(CStr(o.Groups(1).Value))).ToList
        Return If(years.Count = 0, 0, years.Max)
    End Function

    ''' <summary>One RDXC results page into entries. For Russian stations the exchange is the last
    ''' region code in the place column that is not a continent or country code.</summary>
    Friend Shared Function ParseRdxcTable(html As String, label As String, russian As Boolean) As List(Of ClassArenaContestEntrants.Entrant)
        Dim entries As New List(Of ClassArenaContestEntrants.Entrant)
        ' Splitting on "<tr bgcolor=" makes each chunk one row's HTML up to the next such row. The
        ' first chunk comes before any row and is skipped.
        For Each row As String In If(html, "").Split(New String() {"<tr bgcolor="}, StringSplitOptions.None).Skip(1)
            Dim callMatch As Match = _rdxcCallRegex.Match(row)
            Dim categoryMatch As Match = _rdxcCategoryRegex.Match(row)
            ' A row needs both a callsign and a category cell; other rows, such as headings, are
            ' ignored.
            If Not callMatch.Success OrElse Not categoryMatch.Success Then Continue For
            Dim numbers As List(Of Long) =
                (From nm As Match In _rdxcNumberRegex.Matches(row) Select ParseNumber(CStr(nm.Groups(1).Value))).ToList
            ' The first number is the score and the second the QSO count; rows with fewer than two
            ' are skipped.
            If numbers.Count < 2 Then Continue For
            Dim cls As (className As String, bandMeters As Integer, shareHours As Double) = RdxcClass(categoryMatch.Groups(1).Value)
            If cls.className Is Nothing Then Continue For
            Dim exchange As String = ""
            ' FetchRdxcAsync sets russian for territories 1 and 2 only, so territory 3 entries
            ' never carry an exchange.
            If russian Then
                Dim m As Match = _rdxcPlacesRegex.Match(row)
                If m.Success Then
                    ' Collects two-letter codes followed by a colon and a number. For "WW: 12 EU:
                    ' 5 RU: 3 MO: 1" the codes are WW, EU, RU and MO; after the filter the last is
                    ' MO.
                    Dim areaCodes As IEnumerable(Of String) =
                        From mp As Match In Regex.Matches(CStr(m.Groups(1).Value), "\b([A-Z]{2}):\s*\d+")
                        Select CStr(mp.Groups(1).Value)
                    exchange = areaCodes.LastOrDefault(Function(c As String) c <> "WW" AndAlso c <> "EU" _
                                                           AndAlso c <> "AS" AndAlso c <> "RU")
                    If exchange Is Nothing Then exchange = ""
                End If
            End If
            Dim rdxcQsos As Integer = CInt(Math.Min(Integer.MaxValue, numbers(1)))
            Dim e As ClassArenaContestEntrants.Entrant = MakeEntrant(
                callMatch.Groups(1).Value, cls.className, cls.bandMeters, numbers(0), rdxcQsos, -cls.shareHours, label, exchange)
            If e IsNot Nothing Then
                e.Transmitters = MultiTransmittersOf(categoryMatch.Groups(1).Value)
                entries.Add(e)
            End If
        Next
        AirByQsos(entries)
        Return entries
    End Function

    ''' <summary>The station class, band and air-time factor of an RDXC category heading; phone,
    ''' check-log and SWL categories yield no class.</summary>
    Friend Shared Function RdxcClass(category As String) As (className As String, bandMeters As Integer, shareHours As Double)
        Dim cat As String = (If(category, "").Trim.ToUpperInvariant)
        ' Phone, check-log and SWL categories, and an empty text, are never ranked.
        If cat.Length = 0 OrElse cat.Contains("SSB") OrElse cat.Contains("CHECK") OrElse cat.Contains("SWL") Then
            Return (Nothing, 0, 0)
        End If
        ' Mixed-mode categories get 0.6 and CW 1. A category that names neither gets 0.8.
        Dim costHours As Double = If(cat.Contains("MIXED"), 0.6, If(cat.Contains("CW"), 1, 0.8))
        ' Multi categories have no band and split only on LOW. Any other text must start with
        ' SINGLE to be ranked.
        If cat.StartsWith("MULTI", StringComparison.Ordinal) Then
            Return If(cat.Contains("LOW"), ("M-LP", 0, costHours), ("M-HP", 0, costHours))
        End If
        If Not cat.StartsWith("SINGLE", StringComparison.Ordinal) Then Return (Nothing, 0, 0)
        ' QRP is tested before LOW; a single-op category naming neither is high power. For
        ' example, "SINGLE OPERATOR CW LOW POWER" gives (SO-LP, 0, 1).
        Dim className As String = If(cat.Contains("QRP"), "SO-QRP", If(cat.Contains("LOW"), "SO-LP", "SO-HP"))
        Dim m As Match = Regex.Match(cat, "\b(160|80|40|20|15|10)M\b")
        Return (className, If(m.Success, Integer.Parse(m.Groups(1).Value), 0), costHours)
    End Function

    ''' <summary>Merges session lists into one entry per base call: scores summed, QSOs averaged, class
    ''' and exchange from the best-scoring session, and the air share the fraction of sessions entered.</summary>
    Friend Shared Function MergeSessions(sessions As List(Of List(Of ClassArenaContestEntrants.Entrant)),
                                         label As String) As List(Of ClassArenaContestEntrants.Entrant)
        Dim merged As New List(Of ClassArenaContestEntrants.Entrant)
        ' With no sessions the result is empty. This check also keeps the share division below
        ' from dividing by zero.
        If sessions.Count = 0 Then Return merged
        ' Each entry is tagged with the position of its session list, so appearances can be
        ' counted per session.
        Dim tagged As IEnumerable(Of (entrant As ClassArenaContestEntrants.Entrant, session As Integer)) =
            sessions.SelectMany(Function(s As List(Of ClassArenaContestEntrants.Entrant), i As Integer) s.Select(Function(e As ClassArenaContestEntrants.Entrant) (entrant:=e, session:=i)))
        ' Grouping uses ClassArenaContestEntrants.BaseCall, so entries whose calls share a base
        ' call merge into one line. That base call becomes the merged callsign.
        Dim callGroups As IEnumerable(Of IGrouping(Of String, (entrant As ClassArenaContestEntrants.Entrant, session As Integer))) =
            tagged.GroupBy(Function(x) ClassArenaContestEntrants.BaseCall(x.entrant.Callsign))
        For Each callGroup As IGrouping(Of String, (entrant As ClassArenaContestEntrants.Entrant, session As Integer)) In callGroups
            ' A call seen twice in the same session counts once toward the share, but both scores
            ' still add to the sum.
            Dim runSessions As Integer = callGroup.Select(Function(x) x.session).Distinct.Count
            ' Class, band and exchange come from the highest-scoring appearance. On equal scores
            ' the earlier one is used.
            Dim latest As ClassArenaContestEntrants.Entrant = callGroup.OrderByDescending(Function(x) x.entrant.Score).First.entrant
            ' Worked example: a call in 3 of 12 sessions with scores 100, 200 and 300 gets score
            ' 600, a share of 3/12 = 0.25 and its class from the 300 entry. QSOs are averaged and
            ' rounded by CInt; each session's own air share is discarded.
            merged.Add(New ClassArenaContestEntrants.Entrant With {
                .Callsign = callGroup.Key, .ClassName = latest.ClassName, .BandMeters = latest.BandMeters,
                .Score = callGroup.Sum(Function(x) x.entrant.Score),
                .Qsos = CInt(callGroup.Average(Function(x) x.entrant.Qsos)),
                .AirShare = Math.Max(0.03, Math.Min(1, runSessions / sessions.Count)),
                .Contest = label, .Exchange = latest.Exchange})
        Next
        Return merged
    End Function

    ''' <summary>One RSGB results page into entries. Section headings set the class; header rows name
    ''' the columns. 12-hour entries count half the air time; the IOTA reference becomes the exchange.</summary>
    Friend Shared Function ParseRsgbTable(html As String, label As String) As List(Of ClassArenaContestEntrants.Entrant)
        Dim entries As New List(Of ClassArenaContestEntrants.Entrant)
        ' The heading carries across rows until the next section heading, so every data row uses
        ' the most recent section for its class.
        Dim heading As String = ""
        Dim col As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ' Splitting on "<tr" makes each chunk start inside a row's opening tag; the text before
        ' the first row is skipped.
        For Each row As String In If(html, "").Split(New String() {"<tr"}, StringSplitOptions.None).Skip(1)
            ' A section heading row sets the heading and clears the column map. Data rows are
            ' ignored until a header row follows.
            If row.Contains("secheadertext") Then
                Dim hm As Match = Regex.Match(row, "class=""secheadertext""[^>]*>(.*?)</div>", RegexOptions.Singleline)
                If hm.Success Then heading = TextOf(hm.Groups(1).Value)
                col.Clear()
                Continue For
            End If
            Dim cells As List(Of String) = (From c As Match In _cellRegex.Matches(row) Select CStr(c.Groups(1).Value)).ToList
            ' A header row maps the first word of each column's label to its cell index. For
            ' example, "Callsign (Op)" maps as "Callsign", with non-breaking spaces treated as
            ' separators. If two columns share a name, the first one wins.
            If row.Contains("newheadertext") Then
                col.Clear()
                For i As Integer = 0 To cells.Count - 1
                    Dim lead As Match = Regex.Match(cells(i), "newheadertext"">([^<]*)")
                    Dim name As String = If(lead.Success, WebUtility.HtmlDecode(lead.Groups(1).Value).Trim.
                        Split({" "c, ChrW(160)}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault, Nothing)
                    If name IsNot Nothing AndAlso Not col.ContainsKey(name) Then col(name) = i
                Next
                Continue For
            End If
            ' Rows before a header, or under a header without a Callsign column, or too short to
            ' reach that column, are skipped.
            If col.Count = 0 OrElse Not col.ContainsKey("Callsign") OrElse cells.Count <= col("Callsign") Then Continue For
            Dim cell As Func(Of String, String) =
                Function(name As String) If(col.ContainsKey(name) AndAlso col(name) < cells.Count, TextOf(cells(col(name))), "")
            ' Only the first word of the callsign cell is kept, cut at a space or an opening
            ' parenthesis, so operator notes are dropped.
            Dim callsign As String = cell("Callsign").Split({" "c, "("c}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault
            Dim cls As (className As String, costHours As Double) = RsgbClass(heading, cell("Power"), cell("Mode"))
            If callsign Is Nothing OrElse cls.className Is Nothing Then Continue For
            ' A Total column is preferred; Score is read only when Total is empty or missing.
            Dim score As Long = ParseNumber(If(cell("Total").Length > 0, cell("Total"), cell("Score")))
            Dim qsos As Integer = CInt(Math.Min(Integer.MaxValue, ParseNumber(cell("QSOs"))))
            ' The case-sensitive "12-HOURS" text in Time or Category halves the factor. For
            ' example, a CW entry's cap drops from 1 to 0.5, and AirByQsos then limits its share
            ' to 0.5.
            Dim halved As Boolean = (cell("Time") & " " & cell("Category")).Contains("12-HOURS")
            ' Whatever ClassIotaService.NormalizeReference returns becomes the exchange; Nothing
            ' becomes "".
            Dim reference As String = ClassIotaService.NormalizeReference(cell("IOTA"))
            Dim e As ClassArenaContestEntrants.Entrant = MakeEntrant(callsign, cls.className, 0, score, qsos,
                            -(cls.costHours * If(halved, 0.5, 1)), label, If(reference, ""))
            If e IsNot Nothing Then entries.Add(e)
        Next
        AirByQsos(entries)
        Return entries
    End Function

    ''' <summary>One RSGB section heading, power and mode into a class and the air-time factor of its
    ''' mode; phone and SWL sections yield no class.</summary>
    Friend Shared Function RsgbClass(section As String, power As String, mode As String) As (className As String, costHours As Double)
        Dim head As String = (If(section, "")).ToUpperInvariant
        Dim pow As String = (If(power, "")).Trim.ToUpperInvariant
        Dim md As String = (If(mode, "")).Trim.ToUpperInvariant
        ' Phone (by mode or section) and SWL sections give no class, so their rows are skipped.
        If md = "SSB" OrElse head.Contains("SWL") OrElse head.Contains("SSB") Then Return (Nothing, 0)
        ' Only a mode of exactly MIXED lowers the factor to 0.6; every other mode keeps 1.
        Dim cost As Double = If(md = "MIXED", 0.6, 1)
        ' Multi and HQ sections split on the row's power alone: LOW gives M-LP, anything else
        ' M-HP.
        If head.Contains("MULTI") OrElse head.Contains("HQ") Then Return If(pow = "LOW", ("M-LP", cost), ("M-HP", cost))
        ' The tests run in order QRP, low, high, plain single. "100W" does not start with "10W",
        ' so a 100 W section falls to the low-power test. For example, "Single Operator 100W" with
        ' mode CW gives (SO-LP, 1).
        If head.Contains("5W") OrElse head.Contains("QRP") OrElse head.StartsWith("10W", StringComparison.Ordinal) OrElse pow = "QRP" Then Return ("SO-QRP", cost)
        If head.Contains("LOW POWER") OrElse head.StartsWith("100W", StringComparison.Ordinal) OrElse pow = "LOW" Then Return ("SO-LP", cost)
        If head.Contains("HIGH POWER") OrElse pow = "HIGH" Then Return ("SO-HP", cost)
        If head.Contains("SINGLE") Then Return ("SO-LP", cost)
        Return (Nothing, 0)
    End Function

    ''' <summary>One DARC results page into entries: each h3 heading sets the class, each table head
    ''' names the columns, and parsing stops at the check-log or penalty section. The DOK becomes the
    ''' exchange.</summary>
    Friend Shared Function ParseDarcTable(html As String, label As String) As List(Of ClassArenaContestEntrants.Entrant)
        Dim entries As New List(Of ClassArenaContestEntrants.Entrant)
        ' The class is Nothing until the first h3, so any table before a class heading is skipped.
        Dim cls As (className As String, costHours As Double) = (Nothing, 0)
        Dim headers As New List(Of String)
        For Each tok As Match In _darcTokenRegex.Matches(If(html, ""))
            ' An h2 starting with "Checklog" or "Penalt" ends parsing; everything after it is
            ' ignored. An h1 match changes nothing.
            If tok.Groups(2).Success Then
                Dim t1 As String = TextOf(tok.Groups(2).Value)
                If t1.StartsWith("Checklog", StringComparison.OrdinalIgnoreCase) Then Exit For
                If t1.StartsWith("Penalt", StringComparison.OrdinalIgnoreCase) Then Exit For
            ElseIf tok.Groups(3).Success Then
                ' Each h3 replaces the class. A heading DarcClass does not rank sets it to
                ' Nothing, which skips later tables until a ranked heading.
                cls = DarcClass(TextOf(tok.Groups(3).Value))
            ElseIf tok.Groups(4).Success Then
                ' Column names come from the latest thead. Soft hyphens (U+00AD) are removed so
                ' hyphenated headings still match names such as "QSOs".
                headers = (From t As Match In _thRegex.Matches(tok.Groups(4).Value)
                           Select TextOf(t.Groups(1).Value).Replace(ChrW(173), "")).ToList
            ElseIf tok.Groups(5).Success AndAlso cls.className IsNot Nothing AndAlso headers.Count > 0 Then
                For Each rowMatch As Match In _rowRegex.Matches(tok.Groups(5).Value)
                    Dim cells As List(Of String) = (From c As Match In _cellRegex.Matches(rowMatch.Groups(1).Value)
                                                    Select TextOf(c.Groups(1).Value)).ToList
                    ' Looks up a column by exact, case-insensitive name. A missing column or a
                    ' short row gives "", which parses to 0 or an empty call.
                    Dim cell As Func(Of String, String) =
                        Function(name As String) If(headers.FindIndex(Function(h As String) _
                            h.Equals(name, StringComparison.OrdinalIgnoreCase)) >= 0 AndAlso
                            headers.FindIndex(Function(h As String) h.Equals(name, StringComparison.OrdinalIgnoreCase)) < cells.Count,
                            cells(headers.FindIndex(Function(h As String) h.Equals(name, StringComparison.OrdinalIgnoreCase))), "")
                    ' The DOK is kept as the exchange only when ClassDarcDokService.IsDok accepts
                    ' it and it is not "NM".
                    Dim dok As String = cell("DOK").ToUpperInvariant
                    Dim e As ClassArenaContestEntrants.Entrant = MakeEntrant(
                        cell("Callsign"), cls.className, 0, ParseNumber(cell("Result")),
                        CInt(Math.Min(Integer.MaxValue, ParseNumber(cell("QSOs")))), -cls.costHours, label,
                        If(ClassDarcDokService.IsDok(dok) AndAlso dok <> "NM", dok, ""))
                    If e IsNot Nothing Then entries.Add(e)
                Next
            End If
        Next
        AirByQsos(entries)
        Return entries
    End Function

    ''' <summary>One DARC section heading into a class and the air-time factor of its mode.</summary>
    Friend Shared Function DarcClass(heading As String) As (className As String, costHours As Double)
        ' The heading is lower-cased. SWL, SSB, check-log, "operators" and empty headings are
        ' never ranked.
        Dim h As String = (If(heading, "")).ToLowerInvariant
        If h.Contains("swl") OrElse h.Contains("ssb") OrElse h.Contains("checklog") OrElse
           h.Contains("operators") OrElse h.Length = 0 Then Return (Nothing, 0)
        ' Mixed and multi headings take the 0.6 factor, others 1. Every multi heading ranks as
        ' M-HP, with no low-power split.
        Dim cost As Double = If(h.Contains("mixed") OrElse h.Contains("multi"), 0.6, 1)
        If h.Contains("multi") Then Return ("M-HP", cost)
        ' QRP is checked first. Low power or trainee then gives SO-LP, high power SO-HP, and any
        ' other single-op heading SO-LP.
        If h.Contains("qrp") Then Return ("SO-QRP", cost)
        If h.Contains("low power") OrElse h.Contains("trainee") Then Return ("SO-LP", cost)
        If h.Contains("high power") Then Return ("SO-HP", cost)
        If h.Contains("single") Then Return ("SO-LP", cost)
        Return (Nothing, 0)
    End Function

    ''' <summary>One MWC round page into entries: the SO-ALL, SO-40M and SO-80M CW sections, with the
    ''' last two numeric columns of each row read as QSOs and score.</summary>
    Friend Shared Function ParseMwcRound(html As String, label As String) As List(Of ClassArenaContestEntrants.Entrant)
        Dim entries As New List(Of ClassArenaContestEntrants.Entrant)
        ' Splitting on "<h3>" makes each chunk one section title plus the table below it. The text
        ' before the first heading is skipped.
        For Each part As String In If(html, "").Split(New String() {"<h3>"}, StringSplitOptions.None).Skip(1)
            ' Case-sensitive match. Only single-op CW sections for all bands, 40 m or 80 m
            ' qualify; for example, "SO-40M-CW-LOW" gives band 40 and SO-LP.
            Dim title As Match = Regex.Match(part, "SO-(ALL|40M|80M)-CW-(LOW|QRP|HIGH)")
            If Not title.Success Then Continue For
            Dim bandMeters As Integer =
                If(title.Groups(1).Value = "ALL", 0, Integer.Parse(title.Groups(1).Value.TrimEnd("M"c)))
            Dim className As String =
                If(title.Groups(2).Value = "QRP", "SO-QRP", If(title.Groups(2).Value = "HIGH", "SO-HP", "SO-LP"))
            ' Each row's callsign comes from the ne2lb cell; the rest of the row up to </tr> is
            ' searched for numeric ne2r cells.
            For Each rm As Match In Regex.Matches(part, "<td class='ne2lb'>([^<]+)</td>(.*?)</tr>", RegexOptions.Singleline)
                Dim nums As List(Of Long) =
                    (From nm As Match In Regex.Matches(CStr(rm.Groups(2).Value), "<td class='ne2r'>(\d+)</td>")
                     Select Long.Parse(nm.Groups(1).Value)).ToList
                If nums.Count < 2 Then Continue For
                Dim e As ClassArenaContestEntrants.Entrant = MakeEntrant(
                    rm.Groups(1).Value, className, bandMeters, nums(nums.Count - 1), CInt(nums(nums.Count - 2)), 1, label)
                If e IsNot Nothing Then entries.Add(e)
            Next
        Next
        Return entries
    End Function

    ''' <summary>The CW Open logs-received page into entries: each row's count of "Z-" cells is its
    ''' score, and a third of it its air share.</summary>
    Friend Shared Function ParseCwOpenLogs(html As String) As (label As String, entries As List(Of ClassArenaContestEntrants.Entrant))
        Dim entries As New List(Of ClassArenaContestEntrants.Entrant)
        ' The label carries the year from the "Logs Received - year" heading, or is plain CWOPEN
        ' without one.
        Dim year As Match = Regex.Match(If(html, ""), "Logs Received\s*-\s*(\d{4})")
        Dim label As String = If(year.Success, $"CWOPEN-{year.Groups(1).Value}", "CWOPEN")
        For Each m As Match In _rowRegex.Matches(If(html, ""))
            Dim row As List(Of String) =
                (From c As Match In _cellRegex.Matches(CStr(m.Groups(1).Value)) Select TextOf(c.Groups(1).Value)).ToList
            ' Rows with fewer than four cells, such as headers or notes, are skipped.
            If row.Count < 4 Then Continue For
            ' Slashed zeros are turned into the digit 0 so the callsign passes _plainCallRegex.
            Dim callsign As String = row(0).Replace("Ø", "0").Replace("ø", "0")
            ' Counts the cells after the callsign that contain "Z-". Rows with none are dropped.
            Dim qsos As Integer = row.Skip(1).Count(Function(c As String) c.Contains("Z-"))
            If qsos = 0 Then Continue For
            ' The count is both score and share basis, with QSOs 0. For example, 2 marked cells
            ' give score 2 and share 2/3 ≈ 0.67, and 3 or more give share 1 after clamping.
            Dim e As ClassArenaContestEntrants.Entrant = MakeEntrant(
                callsign, "SO-LP", 0, qsos, 0, qsos / 3, label)
            If e IsNot Nothing Then entries.Add(e)
        Next
        Return (label, entries)
    End Function

    ''' <summary>The digits of a cell as a number; 0 when there are none or 18 or more.</summary>
    Private Shared Function ParseNumber(text As String) As Long
        ' Every non-digit is dropped, so "1,234,567" gives 1234567, a minus sign is lost, and
        ' "12.5" reads as 125.
        Dim digits As String = New String(If(text, "").Where(AddressOf Char.IsDigit).ToArray)
        Dim result As Long
        ' The length check keeps the value well inside Long; 18 or more digits give 0, as does an
        ' empty or null cell.
        If digits.Length > 0 AndAlso digits.Length < 18 AndAlso Long.TryParse(digits, result) Then Return result
        Return 0
    End Function

    ''' <summary>Air share from hours on the air against the contest hours, or from QSOs when the hours
    ''' are unknown, clamped to 0.03..1.</summary>
    Friend Shared Function AirShareFor(hours As Double, maxHours As Double, qsos As Integer) As Double
        ' Worked example: 12 of 48 hours gives 0.25. With no hours, 750 QSOs gives 0.5, 3000 gives
        ' 2 (clamped to 1), and 0 gives 0 (raised to 0.03).
        Dim share As Double = If(hours > 0 AndAlso maxHours > 0, hours / maxHours, qsos / 1500)
        Return Math.Max(0.03, Math.Min(1, share))
    End Function

    ''' <summary>
    ''' Builds the single Entrant shape every parser uses. It upper-cases and trims the callsign and
    ''' exchange, clamps a positive air share to 0.03..1, and returns Nothing for entries to drop.
    ''' </summary>
    Private Shared Function MakeEntrant(callsign As String, className As String, bandMeters As Integer,
                                        score As Long, qsos As Integer, air As Double,
                                        label As String, Optional exchange As String = "") As ClassArenaContestEntrants.Entrant
        Dim call_ As String = If(callsign, "").Trim.ToUpperInvariant
        ' Calls under three characters, scores of zero or less, and calls not matching
        ' _plainCallRegex are rejected.
        If call_.Length < 3 OrElse score <= 0 OrElse Not _plainCallRegex.IsMatch(call_) Then Return Nothing
        ' A negative air value is kept as is: AirByQsos resolves it later.
        Return New ClassArenaContestEntrants.Entrant With {.Callsign = call_, .ClassName = className,
                                                           .BandMeters = bandMeters, .Score = score,
                                                           .Qsos = qsos,
                                                           .AirShare = If(air < 0, air, Math.Max(0.03, Math.Min(1, air))),
                                                           .Contest = label, .Exchange = If(exchange, "").Trim.ToUpperInvariant}
    End Function

    ''' <summary>Resolves the pending (negative) air shares from QSO counts against the 90th-percentile
    ''' QSO count, capped by the entry's own factor.</summary>
    Friend Shared Sub AirByQsos(entries As List(Of ClassArenaContestEntrants.Entrant))
        ' Only entries whose share is still negative are handled; entries with a final share are
        ' left alone and do not affect the reference count.
        Dim pending = entries.Where(Function(e) e.AirShare < 0).ToList
        If pending.Count = 0 Then Return
        Dim sorted = (From e In pending Select e.Qsos).OrderBy(Function(q) q).ToList
        ' The reference is the QSO count at index floor(0.9·n), held inside the list. With 20
        ' pending entries that is index 18, the second highest; with 10 it is index 9, the
        ' highest. Math.Max keeps it at least 1 so the division below is defined.
        Dim maxQsos = Math.Max(1, sorted(Math.Min(sorted.Count - 1, CInt(Math.Floor(sorted.Count * 0.9)))))
        For Each e In pending
            ' The entry's own cap is the negated factor, clamped to 1; for example, -0.6 gives a
            ' cap of 0.6.
            Dim full As Double = Math.Min(1, -e.AirShare)
            ' Worked example: 400 QSOs against a reference of 800 gives 0.5; with a cap of 0.6 the
            ' share stays 0.5, and it is never below 0.03.
            e.AirShare = Math.Max(0.03, Math.Min(full, e.Qsos / maxQsos))
        Next
    End Sub

    Private Shared Function TextOf(html As String) As String
        ' Tags become spaces rather than vanishing so text in neighbouring elements stays apart.
        ' Entities are decoded next, then runs of whitespace collapse to one space.
        Return Regex.Replace(WebUtility.HtmlDecode(_tagRegex.Replace(If(html, ""), " ")), "\s+", " ").Trim
    End Function

    ''' <summary>Stamps each high-power entry's tier within its contest: the top 5% (at most 100) tier 1,
    ''' the top 20% (at most 400) tier 2, and within each continent the top 5% (at most 10) and
    ''' 20% (at most 40) likewise, keeping the better tier.</summary>
    Friend Shared Sub Rank(entries As List(Of ClassArenaContestEntrants.Entrant))
        ' Every entry is reset first, so entries that are not high power end with tier 0.
        For Each e In entries : e.Tier = 0 : Next
        ' Only M-HP and SO-HP entries are ranked, and they are grouped by contest label alone, so
        ' both classes share one sheet per contest.
        Dim contestGroups As IEnumerable(Of IGrouping(Of String, ClassArenaContestEntrants.Entrant)) =
            entries.Where(Function(e) e.ClassName = "M-HP" OrElse e.ClassName = "SO-HP").GroupBy(Function(e) e.Contest)
        For Each classGroup As IGrouping(Of String, ClassArenaContestEntrants.Entrant) In contestGroups
            ' Sorted by descending score; the sort is stable, so entries with equal scores keep
            ' their list order.
            Dim sheet As List(Of ClassArenaContestEntrants.Entrant) = classGroup.OrderByDescending(Function(e) e.Score).ToList
            ' Worked example: 300 entries give ceil(15) = 15 for tier 1 and ceil(60) = 60 for tier
            ' 2. 3000 entries give 150 and 600, capped to 100 and 400.
            Dim topCount As Integer = Math.Min(ClassArenaContestEntrantSources.TopWorldwide,
                                               CInt(Math.Ceiling(sheet.Count * 0.05)))
            Dim keepCount As Integer = Math.Min(ClassArenaContestEntrantSources.KeepWorldwide,
                                                CInt(Math.Ceiling(sheet.Count * 0.2)))
            ' Positions before topCount get tier 1, those before keepCount tier 2, and the rest
            ' keep 0.
            For i As Integer = 0 To sheet.Count - 1
                If i < topCount Then
                    sheet(i).Tier = 1
                ElseIf i < keepCount Then
                    sheet(i).Tier = 2
                End If
            Next
            ' GroupBy keeps the sheet order inside each group, so each continent's entries are
            ' still in descending score order. Unresolved calls form their own "??" group.
            For Each continentGroup In sheet.GroupBy(Function(e) ContinentOf(e.Callsign))
                Dim entrants As List(Of ClassArenaContestEntrants.Entrant) = continentGroup.ToList
                Dim continentTopCount As Integer = Math.Min(ClassArenaContestEntrantSources.TopPerContinent,
                                                            CInt(Math.Ceiling(entrants.Count * 0.05)))
                ' Worked example: a continent with 7 entries gets ceil(0.35) = 1 for tier 1 and
                ' ceil(1.4) = 2 for tier 2. Any non-empty continent therefore has at least one
                ' tier-1 entry.
                Dim continentKeepCount As Integer = Math.Min(Math.Min(ClassArenaContestEntrantSources.KeepPerContinent,
                                                                      CInt(Math.Ceiling(entrants.Count * 0.2))), entrants.Count)
                For i As Integer = 0 To continentKeepCount - 1
                    Dim tier As Integer = If(i < continentTopCount, 1, 2)
                    ' A continent tier only improves an entry: a worldwide tier 1 stays 1, and a
                    ' tier of 0 or 2 can be raised.
                    If entrants(i).Tier = 0 OrElse tier < entrants(i).Tier Then entrants(i).Tier = tier
                Next
            Next
        Next
    End Sub

    ''' <summary>The continent of a call, "??" when it does not resolve.</summary>
    Private Shared Function ContinentOf(callsign As String) As String
        ' Any exception from resolution, including a null callsign at Trim, is swallowed, and the
        ' call is treated as unresolved.
        Try
            Dim m As CtyMatch = ClassCtyDat.Instance.Resolve(callsign.Trim.ToUpperInvariant)
            If m.Resolved Then Return m.Continent
        Catch
        End Try
        Return "??"
    End Function

    ''' <summary>
    ''' BuildAsync's output: Text is the formatted list, Sources the contest labels used, and
    ''' Failures one message per source that failed or came up short.
    ''' </summary>
    Friend NotInheritable Class BuildResult
        ''' <summary>
        ''' Stays empty when no source, current or kept, produced any entry.
        ''' </summary>
        Public Property Text As String = ""
        Public Property Sources As New List(Of String)
        Public Property Failures As New List(Of String)
    End Class

    ''' <summary>Fetches, parses and ranks every source into one formatted list. A source that fails or
    ''' yields too few entries keeps its entries from <paramref name="previous"/>, if any.</summary>
    Friend Shared Async Function BuildAsync(Optional previous As IEnumerable(Of ClassArenaContestEntrants.Entrant) = Nothing) As Task(Of BuildResult)
        Dim result As New BuildResult
        Dim all As New List(Of ClassArenaContestEntrants.Entrant)
        ' One cookie container serves every source, so cookies set by a site during its first
        ' request go with its later requests.
        Dim cookies As New CookieContainer
        ' A single client is shared by all sources and disposed once every fetch is done. It
        ' accepts gzip and deflate bodies.
        Using http As New HttpClient(New HttpClientHandler() With {.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate, .CookieContainer = cookies, .UseCookies = True})
            http.Timeout = HttpTimeout
            ' The user agent carries the installed version from
            ' ClassAppVersion.GetInstalledVersion.
            http.DefaultRequestHeaders.UserAgent.ParseAdd($"OpenShack-DXArena/{ClassAppVersion.GetInstalledVersion()}")
            ' Each tuple holds the name used in failure messages, the label prefix used to find
            ' kept entries in the previous list, and a deferred fetch. Nothing is requested until
            ' the lambda is invoked.
            Dim tasks As New List(Of (label As String, file As String, fetch As Func(Of Task(Of (String, List(Of ClassArenaContestEntrants.Entrant)))))) From {
                ("CQ WW CW", "CQWW-CW", Function() FetchCqAsync(http, "https://www.cqww.com/scorescw.htm", "CQWW-CW", 48, 48)),
                ("CQ WPX CW", "CQWPX-CW", Function() FetchCqAsync(http, "https://cqwpx.com/scorescw.htm", "CQWPX-CW", 36, 48)),
                ("ARRL DX CW", "ARRLDX-CW", Function() FetchArrlAsync(http, "dxcw", "ARRLDX-CW", 48)),
                ("IARU HF", "IARU-HF", Function() FetchArrlAsync(http, "iaruhf", "IARU-HF", 24)),
                ("RDXC", "RDXC", Function() FetchRdxcAsync(http)),
                ("RSGB IOTA", "IOTA", Function() FetchRsgbAsync(http, "IOTA%20Contest", "IOTA")),
                ("RSGB Commonwealth", "COMMONWEALTH", Function() FetchRsgbAsync(http, "Commonwealth%20Contest", "COMMONWEALTH")),
                ("RSGB 80m CC CW", "RSGB80CC-CW", Function() FetchRsgb80mCcAsync(http)),
                ("DARC WAG", "WAG", Function() FetchDarcAsync(http, "waglog", "WAG")),
                ("DARC XMAS", "DARCXMAS", Function() FetchDarcAsync(http, "xmaslog", "DARCXMAS")),
                ("DARC Easter", "DARCEASTER", Function() FetchDarcAsync(http, "easterlog", "DARCEASTER")),
                ("DARC 10m", "DARC10M", Function() FetchDarcAsync(http, "d10mlog", "DARC10M")),
                ("OK1WC Memorial", "MWC", Function() FetchMwcAsync(http)),
                ("CW Open", "CWOPEN", Function() FetchCwOpenAsync(http))}
            ' Sources are awaited one after another in list order, so requests never overlap
            ' across sources.
            For Each source As (label As String, file As String, fetch As Func(Of Task(Of (String, List(Of ClassArenaContestEntrants.Entrant))))) In tasks
                Dim failure As String = Nothing
                Try
                    Dim fetched As (label As String, entries As List(Of ClassArenaContestEntrants.Entrant)) =
                        Await source.fetch.Invoke().ConfigureAwait(False)
                    ' A source with fewer than MinimumPerSource entries is treated as failed, and
                    ' its entries are discarded rather than merged.
                    If fetched.entries.Count < MinimumPerSource Then
                        failure = $"{source.label}: only {fetched.entries.Count} entries"
                    Else
                        all.AddRange(fetched.entries)
                        result.Sources.Add(fetched.label)
                    End If
                Catch ex As Exception
                    ' The innermost exception's message is recorded, which names the underlying
                    ' cause rather than a wrapper.
                    failure = $"{source.label}: {ex.GetBaseException.Message}"
                End Try
                If failure IsNot Nothing Then
                    ' Previous entries are kept when their label starts with the source's prefix
                    ' plus a hyphen, such as "CQWW-CW-" followed by a year. The hyphen keeps one
                    ' family's prefix from matching another's label.
                    Dim kept As List(Of ClassArenaContestEntrants.Entrant) =
                        If(previous, Enumerable.Empty(Of ClassArenaContestEntrants.Entrant)).
                        Where(Function(e As ClassArenaContestEntrants.Entrant) e.Contest.StartsWith(source.file & "-", StringComparison.OrdinalIgnoreCase)).ToList
                    If kept.Count > 0 Then
                        all.AddRange(kept)
                        ' The first kept entry's label is reported as the source, and the failure
                        ' message notes it.
                        result.Sources.Add(kept(0).Contest)
                        failure &= $" (kept {kept(0).Contest})"
                    End If
                    result.Failures.Add(failure)
                End If
            Next
        End Using
        ' With nothing at all collected, the result has failures but an empty Text.
        If all.Count = 0 Then Return result
        ' Ranking must come after all sources are combined, because Rank overwrites every tier on
        ' the list.
        Rank(all)
        result.Text = ClassArenaContestEntrants.Format(all, Date.UtcNow.Date, result.Sources)
        Return result
    End Function

    ''' <summary>CQ WW or CQ WPX: the newest year from the year selector, then up to ten score pages.</summary>
    Private Shared Async Function FetchCqAsync(http As HttpClient, pageUrl As String, family As String, singleOpHours As Double, multiOpHours As Double) As Task(Of (label As String, entries As List(Of ClassArenaContestEntrants.Entrant)))
        ' The bare score page is read only for its year selector; the scores themselves come from
        ' the paged requests below.
        Dim year As Integer = NewestCqYear(Await GetPoliteAsync(http, pageUrl).ConfigureAwait(False))
        If year = 0 Then Throw New InvalidOperationException("no year in the score page")
        Dim label As String = $"{family}-{year}"
        Dim entries As New List(Of ClassArenaContestEntrants.Entrant)
        ' pages starts at 1 so page 1 is always fetched. Its "Page x of N" line sets the real
        ' count, capped at ten pages of up to 5000 rows. For example, "Page 1 of 3" fetches pages
        ' 1 to 3.
        Dim pages As Integer = 1
        Dim pageNumber As Integer = 1
        Do While pageNumber <= pages AndAlso pageNumber <= 10
            Dim page As String = Await GetPoliteAsync(http, $"{pageUrl}?yr={year}&size=5000&page={pageNumber}").ConfigureAwait(False)
            If pageNumber = 1 Then
                Dim pagesMatch As Match = _pagesRegex.Match(page)
                If pagesMatch.Success Then pages = Integer.Parse(pagesMatch.Groups(1).Value)
            End If
            entries.AddRange(ParseCqTable(page, label, singleOpHours, multiOpHours))
            pageNumber += 1
        Loop
        Return (label, entries)
    End Function

    ''' <summary>ARRL DX CW or IARU HF: the scores page's tab-separated download.</summary>
    Private Shared Async Function FetchArrlAsync(http As HttpClient, contestCode As String, family As String, contestHours As Double) As Task(Of (label As String, entries As List(Of ClassArenaContestEntrants.Entrant)))
        Dim page As String = Await GetPoliteAsync(http, $"https://contests.arrl.org/scores.php?cn={contestCode}").ConfigureAwait(False)
        ' The download link is found in the scores page; without it the source fails with an
        ' exception.
        Dim dl As Match = _arrlDownloadRegex.Match(page)
        If Not dl.Success Then Throw New InvalidOperationException("no Download Scores link")
        ' The link may carry &amp; escapes, which are decoded before it is joined to the site
        ' root.
        Dim downloadUrl As String = "https://contests.arrl.org/" & WebUtility.HtmlDecode(dl.Value)
        Dim tsv As String = Await GetPoliteAsync(http, downloadUrl).ConfigureAwait(False)
        ' The label comes from the year inside the downloaded file, not from the page.
        Return ParseArrlTsv(tsv, family, contestHours)
    End Function

    ''' <summary>RDXC: the newest year with final results, its three territory pages.</summary>
    Private Shared Async Function FetchRdxcAsync(http As HttpClient) As Task(Of (label As String, entries As List(Of ClassArenaContestEntrants.Entrant)))
        ' The current UTC year's territory 1 page is read first; its year selector shows which
        ' years exist.
        Dim page As String = Await GetPoliteAsync(http, $"{RdxcUrl}&terr_id=1&db_yr={Date.UtcNow.Year}").ConfigureAwait(False)
        Dim year As Integer = NewestRdxcYear(page)
        If year = 0 Then Throw New InvalidOperationException("no year in the results page")
        ' If the newest year is the current one but the page does not yet say "Final results for"
        ' that year, the previous year is used instead.
        If year = Date.UtcNow.Year AndAlso page.IndexOf($"Final results for {year}", StringComparison.OrdinalIgnoreCase) < 0 Then year -= 1
        Dim entries As New List(Of ClassArenaContestEntrants.Entrant)
        Dim label As String = $"RDXC-{year}"
        For Each terr As Integer In {1, 2, 3}
            ' The page already fetched is reused only for territory 1 in the current year; every
            ' other territory and year is requested.
            Dim terrPage As String = If(terr = 1 AndAlso year = Date.UtcNow.Year,
                                        page, Await GetPoliteAsync(http, $"{RdxcUrl}&terr_id={terr}&db_yr={year}").ConfigureAwait(False))
            ' All three territory pages share one label; territories 1 and 2 are parsed with the
            ' region exchange.
            entries.AddRange(ParseRdxcTable(terrPage, label, terr <> 3))
        Next
        Return (label, entries)
    End Function

    ''' <summary>One RSGB contest's results page for the current year.</summary>
    Private Shared Async Function FetchRsgbAsync(http As HttpClient, contestParam As String, family As String) As Task(Of (label As String, entries As List(Of ClassArenaContestEntrants.Entrant)))
        ' The current UTC year is requested, but the label uses the year in the page title, which
        ' may be a different one.
        Dim index As String = Await GetPoliteAsync(http, $"{RsgbUrl}?Contest={contestParam}&year={Date.UtcNow.Year}").ConfigureAwait(False)
        Dim year As Match = _rsgbTitleRegex.Match(index)
        If Not year.Success Then Throw New InvalidOperationException("no results title")
        Dim label As String = $"{family}-{year.Groups(1).Value}"
        Return (label, ParseRsgbTable(index, label))
    End Function

    ''' <summary>80m CC CW: every session page linked from the year's index, merged into one list.</summary>
    Private Shared Async Function FetchRsgb80mCcAsync(http As HttpClient) As Task(Of (label As String, entries As List(Of ClassArenaContestEntrants.Entrant)))
        Dim index As String = Await GetPoliteAsync(http, $"{RsgbUrl}?Contest=80m%20CC%20CW&year={Date.UtcNow.Year}").ConfigureAwait(False)
        Dim year As Match = _rsgbTitleRegex.Match(index)
        If Not year.Success Then Throw New InvalidOperationException("no results title")
        Dim yearCode As String = year.Groups(1).Value
        ' Session links are found by their six-digit Date value and the title's year, with or
        ' without &amp; escapes. Duplicate links collapse to one.
        Dim sessions As List(Of String) =
            (From m As Match In Regex.Matches(index, "Contest=80m%20CC%20CW&(?:amp;)?Date=(\d{6})&(?:amp;)?year=" & yearCode)
             Select CStr(m.Groups(1).Value)).Distinct.ToList
        ' A page with a title but no CW session links fails the source.
        If sessions.Count = 0 Then Throw New InvalidOperationException("no CW sessions")
        Dim label As String = $"RSGB80CC-CW-{yearCode}"
        Dim lists As New List(Of List(Of ClassArenaContestEntrants.Entrant))
        For Each session As String In sessions
            Dim page As String = Await GetPoliteAsync(http, $"{RsgbUrl}?Contest=80m%20CC%20CW&Date={session}&year={yearCode}").ConfigureAwait(False)
            lists.Add(ParseRsgbTable(page, label))
        Next
        ' The sessions are merged, so each call's share is the fraction of sessions it entered.
        Return (label, MergeSessions(lists, label))
    End Function

    ''' <summary>One DARC contest: the log list when its heading announces final results, otherwise the
    ''' archive's newest year.</summary>
    Private Shared Async Function FetchDarcAsync(http As HttpClient, logName As String, family As String) As Task(Of (label As String, entries As List(Of ClassArenaContestEntrants.Entrant)))
        Dim baseUrl As String = $"https://dxhf2.darc.de/~{logName}/"
        ' The h1 of the log list decides whether it already holds final results. Only a heading
        ' containing "Final" and a four-digit year is used directly.
        Dim logList As String = Await GetPoliteAsync(http, baseUrl & "user.cgi?fc=loglist&form=referat&lang=en").ConfigureAwait(False)
        Dim heading As String = TextOf(Regex.Match(logList, "<h1>(.*?)</h1>", RegexOptions.Singleline).Groups(1).Value)
        Dim year As Integer = 0
        If heading.IndexOf("Final", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Dim m As Match = Regex.Match(heading, "(\d{4})")
            If m.Success Then year = Integer.Parse(m.Groups(1).Value)
        End If
        ' Otherwise the category archive is read, and the largest year in its year selector is
        ' taken as the newest final year.
        If year = 0 Then
            Dim archive As String = Await GetPoliteAsync(http, baseUrl & "arch_res.cgi?form=referat&lang=en&type=Category").ConfigureAwait(False)
            Dim yearSelect As Match = Regex.Match(archive, "<select name=""year""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim years As List(Of Integer) = If(Not yearSelect.Success, New List(Of Integer),
                                (From m As Match In Regex.Matches(yearSelect.Groups(1).Value, "value=""(\d{4})""")
                                 Select Integer.Parse(CStr(m.Groups(1).Value))).ToList)
            If years.Count = 0 Then Throw New InvalidOperationException("no final year")
            year = years.Max
            ' The archive is fetched again for that year only when its selected option is missing
            ' or names a different year. The regex expects the selected attribute just before
            ' value.
            Dim selected As Match = Regex.Match(yearSelect.Groups(1).Value, "selected=""selected"" value=""(\d{4})""")
            If Not selected.Success OrElse Integer.Parse(selected.Groups(1).Value) <> year Then
                archive = Await GetPoliteAsync(http, baseUrl & $"arch_res.cgi?form=referat&lang=en&year={year}&type=Category").ConfigureAwait(False)
            End If
            ' From here the archive page, not the log list, is what ParseDarcTable reads.
            logList = archive
        End If
        Dim label As String = $"{family}-{year}"
        Return (label, ParseDarcTable(logList, label))
    End Function

    ''' <summary>MWC: the newest rounds linked from the rounds page, one per date, merged into one list.</summary>
    Private Shared Async Function FetchMwcAsync(http As HttpClient) As Task(Of (label As String, entries As List(Of ClassArenaContestEntrants.Entrant)))
        Dim index As String = Await GetPoliteAsync(http, "https://memorial-ok1wc.cz/index.php?page=rounds").ConfigureAwait(False)
        ' Round links are matched with or without &amp; escapes and then decoded. Only the first
        ' link per six-digit jobdate stamp is kept, and the stamps sort as text, newest first. At
        ' most MwcRounds are taken.
        Dim rounds As List(Of (href As String, stamp As String)) =
            Regex.Matches(index,
                "index\.php\?page=eval3/a_eval3&(?:amp;)?kolo=\d+&(?:amp;)?rocnik=\d+&(?:amp;)?tyden=\d+&(?:amp;)?jobdate=(\d{6})&(?:amp;)?pub_level=4").
            Cast(Of Match)().
            Select(Function(m As Match) (href:=WebUtility.HtmlDecode(m.Value), stamp:=m.Groups(1).Value)).
            GroupBy(Function(r) r.stamp).
            Select(Function(g) g.First).OrderByDescending(Function(r) r.stamp).Take(ClassArenaContestEntrantSources.MwcRounds).ToList
        ' With no matching round links the source fails with an exception.
        If rounds.Count = 0 Then Throw New InvalidOperationException("no final rounds")
        ' The label is "MWC-20" followed by the first two characters of the newest stamp.
        Dim label As String = $"MWC-20{rounds(0).stamp.Substring(0, 2)}"
        Dim sessions As New List(Of List(Of ClassArenaContestEntrants.Entrant))
        For Each r In rounds
            Dim session As List(Of ClassArenaContestEntrants.Entrant) =
                ParseMwcRound(Await GetPoliteAsync(http, MwcSite & r.href).ConfigureAwait(False), label)
            ' Rounds that parse to nothing are left out, so they do not lower every call's share
            ' of sessions entered.
            If session.Count > 0 Then sessions.Add(session)
        Next
        Return (label, MergeSessions(sessions, label))
    End Function

    ''' <summary>CW Open: the logs-received page.</summary>
    Private Shared Async Function FetchCwOpenAsync(http As HttpClient) As Task(Of (label As String, entries As List(Of ClassArenaContestEntrants.Entrant)))
        ' One page gives both the label and the entries; ParseCwOpenLogs works out the label from
        ' the page heading.
        Return ParseCwOpenLogs(Await GetPoliteAsync(http, "https://cwops.contesting.com/cwopenlogsrcvd.php").ConfigureAwait(False))
    End Function

    ''' <summary>A GET that keeps <see cref="PerHostGap"/> between requests to one host. With
    ''' <paramref name="missingIsNothing"/> a 404 returns Nothing; a 429 or 503 is retried up to three
    ''' attempts, after the server's Retry-After or 20 seconds per attempt, at most two minutes.</summary>
    Friend Shared Async Function GetPoliteAsync(http As HttpClient, url As String, Optional missingIsNothing As Boolean = False) As Task(Of String)
        ' The gap is kept per host, so requests to different sites do not wait for each other.
        Dim hostName As String = New Uri(url).Host
        For attempt As Integer = 1 To 3
            Dim pause As TimeSpan = TimeSpan.Zero
            ' The pause and the reservation happen under one lock. The stored time is the moment
            ' this request will start, so a concurrent caller queues behind it. For example, a
            ' request 0.5 s after the last one to the host pauses 1.5 s.
            SyncLock _lastRequestLock
                Dim last As Date
                If _lastRequest.TryGetValue(hostName, last) Then
                    Dim due As Date = last + PerHostGap
                    If due > Date.UtcNow Then pause = due - Date.UtcNow
                End If
                _lastRequest(hostName) = Date.UtcNow + pause
            End SyncLock
            ' The wait happens outside the lock, so other hosts are not held up.
            If pause > TimeSpan.Zero Then Await Task.Delay(pause).ConfigureAwait(False)
            Using response As HttpResponseMessage = Await http.GetAsync(url).ConfigureAwait(False)
                ' Any 2xx answer returns the body at once, on any attempt.
                If response.IsSuccessStatusCode Then Return Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                If missingIsNothing AndAlso response.StatusCode = HttpStatusCode.NotFound Then Return Nothing
                ' Statuses other than 429 and 503, or either of them on the third attempt, go to
                ' EnsureSuccessStatusCode, which throws HttpRequestException.
                If (response.StatusCode <> CType(429, HttpStatusCode) AndAlso
                    response.StatusCode <> HttpStatusCode.ServiceUnavailable) OrElse
                   attempt = 3 Then response.EnsureSuccessStatusCode()
                ' A Retry-After given as a delay is used as is. Otherwise, including the date
                ' form, the wait is 20 s on attempt 1 and 40 s on attempt 2. Any wait is capped at
                ' two minutes.
                Dim wait As TimeSpan = If(response.Headers.RetryAfter?.Delta, TimeSpan.FromSeconds(20 * attempt))
                If wait > TimeSpan.FromMinutes(2) Then wait = TimeSpan.FromMinutes(2)
                SyncLock _lastRequestLock
                    ' The host's time is pushed forward by the wait. The next attempt, and any
                    ' other request to that host, then pauses about the wait plus PerHostGap.
                    _lastRequest(hostName) = Date.UtcNow + wait
                End SyncLock
            End Using
        Next
        ' The third attempt either returns or throws inside the loop, so this line is reached only
        ' if that loop logic changes.
        Throw New HttpRequestException("no answer")
    End Function

End Class
End Namespace
