Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' The station pool of the VHF locator contests, read from the published contest robot pages:
''' the newest contest edition with results, its participants (call, WWL, cross-checked QSOs,
''' the QSO list's part id) and a participant's QSO list (the calls and locators worked). The
''' log a session draws its callers from is the biggest one near the user's locator.
''' </summary>
Public NotInheritable Class ClassVhfLocatorService

    ''' <summary>A participant's published log.</summary>
    Public NotInheritable Class RobotLog
        Public Property Callsign As String = ""
        Public Property Locator As String = ""
        Public Property Qsos As Integer
        Public Property PartId As Integer
    End Class

    ''' <summary>A station worked in a log: its call and locator.</summary>
    Public NotInheritable Class VhfStation
        Public Property Callsign As String = ""
        Public Property Locator As String = ""
    End Class

    ''' <summary>A log smaller than this is not a pool of its own.</summary>
    Private Const MinPoolQsos As Integer = 200
    ''' <summary>How far a log counts as covering the user's locator.</summary>
    Private Const NearKm As Double = 300.0

    Private Shared ReadOnly _lock As New Object()
    Private Shared _stationsOverride As VhfStation()

    Private Sub New()
    End Sub

    ''' <summary>The newest edition of the Marconi contest whose results are published (a results
    ''' table or a CSV export): its contest id and year; Nothing when there is none.</summary>
    Public Shared Function ParseRobotContestList(html As String) As (Integer, Integer)?
        Dim best As (Integer, Integer)? = Nothing
        For Each row As Match In Regex.Matches(If(html, ""), "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            Dim cells = CellTexts(row.Groups(1).Value)
            If cells.Count = 0 OrElse cells(0).IndexOf("MARCONI", StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
            Dim published = Regex.Match(row.Groups(1).Value, "prg_(?:resultstable|xcsv)\.php\?cont_id=(\d+)", RegexOptions.IgnoreCase)
            Dim year = Regex.Match(cells(0), "\b(\d{4})\b")
            If Not published.Success OrElse Not year.Success Then Continue For
            Dim entry = (CInt(published.Groups(1).Value), CInt(year.Groups(1).Value))
            If Not best.HasValue OrElse entry.Item2 > best.Value.Item2 Then best = entry
        Next
        Return best
    End Function

    ''' <summary>The participants of a contest's stations table: call, WWL, cross-checked QSOs and
    ''' the part id of the QSO list; one without a published QSO list is left out.</summary>
    Public Shared Function ParseRobotParticipants(html As String) As List(Of RobotLog)
        Dim result As New List(Of RobotLog)
        Dim rows = RowsOf(html)
        If rows.Count = 0 Then Return result
        Dim header = CellTexts(rows(0), "th")
        Dim callCol = header.FindIndex(Function(h) h.Equals("Call", StringComparison.OrdinalIgnoreCase))
        Dim wwlCol = header.FindIndex(Function(h) h.Equals("WWL", StringComparison.OrdinalIgnoreCase))
        Dim qsoCol = header.FindIndex(Function(h) h.Equals("Cross checked QSOs", StringComparison.OrdinalIgnoreCase))
        If callCol < 0 OrElse wwlCol < 0 Then Return result
        For Each row In rows.Skip(1)
            Dim part = Regex.Match(row, "master_v_qsos_part_id=(\d+)", RegexOptions.IgnoreCase)
            Dim cells = CellTexts(row)
            If Not part.Success OrElse cells.Count <= Math.Max(callCol, wwlCol) Then Continue For
            Dim qsos As Integer
            If qsoCol >= 0 AndAlso qsoCol < cells.Count Then Integer.TryParse(cells(qsoCol), qsos)
            result.Add(New RobotLog With {.Callsign = cells(callCol).ToUpperInvariant(), .Locator = cells(wwlCol).ToUpperInvariant(),
                                          .Qsos = qsos, .PartId = CInt(part.Groups(1).Value)})
        Next
        Return result
    End Function

    ''' <summary>The calls and locators of a log's QSO list (its RX Call and RX WWL columns).</summary>
    Public Shared Function ParseRobotQsos(html As String) As List(Of VhfStation)
        Dim result As New List(Of VhfStation)
        Dim rows = RowsOf(html)
        If rows.Count = 0 Then Return result
        Dim header = CellTexts(rows(0), "th")
        Dim callCol = header.FindIndex(Function(h) h.Equals("RX Call", StringComparison.OrdinalIgnoreCase))
        Dim wwlCol = header.FindIndex(Function(h) h.Equals("RX WWL", StringComparison.OrdinalIgnoreCase))
        If callCol < 0 OrElse wwlCol < 0 Then Return result
        For Each row In rows.Skip(1)
            Dim cells = CellTexts(row)
            If cells.Count <= Math.Max(callCol, wwlCol) OrElse cells(callCol).Length = 0 Then Continue For
            result.Add(New VhfStation With {.Callsign = cells(callCol).ToUpperInvariant(), .Locator = cells(wwlCol).ToUpperInvariant()})
        Next
        Return result
    End Function

    ''' <summary>The log the callers come from: the biggest one within 300 km of the user's locator,
    ''' else the nearest big one; without a locator the biggest. Logs under 200 QSOs never count.</summary>
    Public Shared Function ChooseLog(logs As IEnumerable(Of RobotLog), myLocator As String) As RobotLog
        Dim big = If(logs, Enumerable.Empty(Of RobotLog)()).Where(Function(l) l IsNot Nothing AndAlso l.Qsos >= MinPoolQsos).ToList()
        If big.Count = 0 Then Return Nothing
        If String.IsNullOrWhiteSpace(myLocator) Then Return big.OrderByDescending(Function(l) l.Qsos).First()
        Dim withKm = big.Select(Function(l) (Log:=l, Km:=ClassMaidenhead.DistanceKm(myLocator, l.Locator))).
                         Where(Function(x) x.Km >= 0).ToList()
        If withKm.Count = 0 Then Return big.OrderByDescending(Function(l) l.Qsos).First()
        Dim near = withKm.Where(Function(x) x.Km <= NearKm).ToList()
        If near.Count > 0 Then Return near.OrderByDescending(Function(x) x.Log.Qsos).First().Log
        Return withKm.OrderBy(Function(x) x.Km).First().Log
    End Function

    ''' <summary>Puts a fixed station pool in place of the published one (Nothing: the published
    ''' one again); True while a fixed pool is in place.</summary>
    Public Shared Function UseStationsForTests(stations As VhfStation()) As Boolean
        SyncLock _lock
            _stationsOverride = stations
            Return stations IsNot Nothing
        End SyncLock
    End Function

    ''' <summary>The pool in place: the fixed one, else none (no published log was read).</summary>
    Public Shared Function Stations() As IReadOnlyList(Of VhfStation)
        SyncLock _lock
            Return If(_stationsOverride, Array.Empty(Of VhfStation)())
        End SyncLock
    End Function

    Private Shared Function RowsOf(html As String) As List(Of String)
        Return Regex.Matches(If(html, ""), "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline Or RegexOptions.IgnoreCase).
            Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    ''' <summary>The text of each cell of a row, tags and line breaks taken out.</summary>
    Private Shared Function CellTexts(row As String, Optional tag As String = "td") As List(Of String)
        Return Regex.Matches(row, "<" & tag & "\b[^>]*>(.*?)</" & tag & ">", RegexOptions.Singleline Or RegexOptions.IgnoreCase).
            Cast(Of Match)().
            Select(Function(m) Regex.Replace(Regex.Replace(m.Groups(1).Value, "<[^>]*>", ""), "\s+", " ").Trim()).ToList()
    End Function
End Class
End Namespace
