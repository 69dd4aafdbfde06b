Imports System.Text.RegularExpressions

Namespace CW1
Public NotInheritable Class ClassIaruHqService

    ''' <summary>
    ''' Neither constant is read anywhere in this class.
    ''' </summary>
    Public Const HqCallerShare As Double = 1.0 / 6
    Public Const HqBandCap As Double = 0.25

    ' Sanity floor: a saved copy with fewer stations than this is treated as
    ' garbled and rejected.
    Friend Const MinimumStations As Integer = 80

    Public NotInheritable Class HqStation
        Public Property Callsign As String = ""
        Public Property Society As String = ""
    End Class

    ' Internal parse result with validity flags and source provenance.
    Friend NotInheritable Class HqList
        Public Property Stations As New List(Of HqStation)
        Public Property Generated As Date?
        Public Property SourceFile As String = ""
        Public Property IsValid As Boolean
        Public Property RejectReason As String = ""
    End Class

    Private Shared _active As HqList
    Private Shared _byCall As Dictionary(Of String, String)   ' CALLSIGN (upper) -> society
    Private Shared _societies As HashSet(Of String)           ' distinct society values, upper
    ''' <summary>
    ''' A candidate text is accepted only if Parse finds at least MinimumStations valid, distinct
    ''' stations in it.
    ''' </summary>
    Private Shared ReadOnly _file As New ClassN1mmCallHistoryFile(
        "IaruHq", "IARU_", "iaru",
        System.IO.Path.Combine("IARU", "IARU_HQ.txt"), "IARU_HQ.txt",
        Function(t) Parse(t, "").IsValid,
        7)

    ' Callsigns are alphanumeric with at least one digit and an optional
    ' /suffix; a society is a short alphanumeric tag starting with a letter.
    Private Shared ReadOnly _callRegex As New Regex("^[A-Z0-9]{1,4}[0-9][A-Z0-9]*(/[A-Z0-9]{1,4})?$", RegexOptions.Compiled)
    Private Shared ReadOnly _societyRegex As New Regex("^[A-Z][A-Z0-9]{1,5}$", RegexOptions.Compiled)

    Private Shared ReadOnly _lock As New Object()
    ''' <summary>
    ''' One queue per band in meters. Reload replaces the whole dictionary so that no queue keeps
    ''' stations from an older list.
    ''' </summary>
    Private Shared _rotations As New Dictionary(Of Integer, Queue(Of HqStation))

    ' Official HQ codes that are not multi-operator societies.
    Private Shared ReadOnly _officialCodes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"AC", "R1", "R2", "R3"}

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property BundledPath As String
        Get
            Return _file.BundledPath
        End Get
    End Property

    Public Shared ReadOnly Property DownloadedPath As String
        Get
            Return _file.DownloadedPath
        End Get
    End Property

    Public Shared ReadOnly Property Count As Integer
        Get
            EnsureLoaded()
            SyncLock _lock
                Return If(_active Is Nothing, 0, _active.Stations.Count)
            End SyncLock
        End Get
    End Property

    ''' <summary>Distinct HQ societies — the number of possible HQ multiplier values.</summary>
    Friend Shared ReadOnly Property SocietyCount As Integer
        Get
            EnsureLoaded()
            SyncLock _lock
                Return If(_societies Is Nothing, 0, _societies.Count)
            End SyncLock
        End Get
    End Property

    Public Shared ReadOnly Property SourceInfo As String
        Get
            EnsureLoaded()
            SyncLock _lock
                If _active Is Nothing OrElse Not _active.IsValid Then Return "no IARU HQ list"
                Dim source As String = If(_active.SourceFile.Length > 0, _active.SourceFile, "IARU HQ list")
                Dim gen As String = If(_active.Generated.HasValue, " · generated " & _active.Generated.Value.ToString("yyyy-MM-dd"), "")
                Return $"{source}{gen} · {_active.Stations.Count} stations"
            End SyncLock
        End Get
    End Property

    ''' <summary>True when the value is not empty and not one of the official
    ''' codes (AC, R1, R2, R3).</summary>
    Public Shared Function IsMultiOperator(society As String) As Boolean
        ' Nothing and surrounding blanks count as empty. The official codes match regardless of
        ' case.
        Dim s As String = (If(society, "")).Trim()
        Return s.Length > 0 AndAlso Not _officialCodes.Contains(s)
    End Function

    ''' <summary>Round-robin pick of the next HQ station for <paramref name="bandMeters"/>:
    ''' one random station per society, in random order, before repeating.
    ''' With <paramref name="onAir"/>, stations for which it returns True are
    ''' skipped, at most as many times as there are societies; Nothing means
    ''' no HQ station is free right now.</summary>
    Public Shared Function NextStation(bandMeters As Integer,
                                       Optional onAir As Func(Of HqStation, Boolean) = Nothing) As HqStation
        EnsureLoaded()
        ' This is taken from the societies count on the first pass and fixed for the call. It
        ' bounds how many busy stations are skipped before giving up.
        Dim groupCount As Integer = -1
        Dim attempts As Integer = 0
        Do
            Dim candidate As HqStation
            SyncLock _lock
                If _active Is Nothing OrElse _active.Stations.Count = 0 Then Return Nothing
                ' One rotation per band; at most one pass over the societies is scanned.
                If groupCount < 0 Then groupCount = _societies.Count

                Dim queue As Queue(Of HqStation) = Nothing
                ' A missing or exhausted queue is rebuilt with one random station per society,
                ' shuffled. Ten societies give ten picks before any society repeats on that band.
                If Not _rotations.TryGetValue(bandMeters, queue) OrElse queue.Count = 0 Then
                    Dim bySociety = _active.Stations.GroupBy(Function(s) s.Society).
                                                      Select(Function(g) g.ElementAt(SharedRandom.Next(g.Count()))).
                                                      OrderBy(Function(s) SharedRandom.Next()).ToList()
                    queue = New Queue(Of HqStation)(bySociety)
                    _rotations(bandMeters) = queue
                End If

                ' Stations rejected by onAir are not requeued, so they are gone for the rest of
                ' this pass. If the queue runs dry mid-loop, the next iteration rebuilds it.
                candidate = queue.Dequeue()
            End SyncLock

            ' onAir runs outside the lock, so a slow check does not block other callers.
            If onAir Is Nothing OrElse Not onAir(candidate) Then Return candidate
            attempts += 1
        Loop While attempts < groupCount
        Return Nothing
    End Function

    Public Shared Function TryGetSociety(callsign As String, ByRef society As String) As Boolean
        society = ""
        If String.IsNullOrWhiteSpace(callsign) Then Return False
        EnsureLoaded()

        Dim index As Dictionary(Of String, String)
        SyncLock _lock
            ' Reload swaps in a new dictionary instead of editing this one, so the captured
            ' reference can be read outside the lock.
            index = _byCall
        End SyncLock
        Return index IsNot Nothing AndAlso index.TryGetValue(callsign.Trim().ToUpperInvariant(), society)
    End Function

    ''' <summary>IARU HQ multiplier key for an exchange token: the token itself
    ''' when it is a known society or not purely numeric, and an empty string
    ''' for purely numeric text.</summary>
    Public Shared Function HqMultiplierKey(exchange As String) As String
        Dim key As String = (If(exchange, "")).Trim().ToUpperInvariant()
        If key.Length = 0 Then Return ""
        EnsureLoaded()
        Dim societies As HashSet(Of String)
        SyncLock _lock
            societies = _societies
        End SyncLock
        If societies IsNot Nothing AndAlso societies.Contains(key) Then Return key
        ' All is true for an empty string, so a normalized result with no characters also yields
        ' "".
        Dim numeric As String = ClassContestDefinition.NormalizeNumeric(key)
        If numeric.All(Function(ch) ch >= "0"c AndAlso ch <= "9"c) Then
            Return ""
        End If
        Return key
    End Function

    Public Shared Sub StartBackgroundRefresh()
        EnsureLoaded()
        _file.StartBackgroundRefresh(AddressOf Reload)
    End Sub

    ''' <summary>Parses a call history file: '#' comment lines may carry
    ''' "Generated yyyy-MM-dd", a "!!Order!!" line gives the column positions,
    ''' all other lines contain station data.</summary>
    Friend Shared Function Parse(text As String, sourceFile As String) As HqList
        Dim result As New HqList With {.SourceFile = If(sourceFile, "")}
        If String.IsNullOrWhiteSpace(text) Then
            result.RejectReason = "empty file"
            Return result
        End If
        Dim callCol As Integer = 0
        Dim sectCol As Integer = 1
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Splitting on LF and trimming CR handles both LF and CRLF files.
        For Each rawLine In text.Split(ControlChars.Lf)
            Dim line As String = rawLine.TrimEnd(ControlChars.Cr).Trim()
            If line.Length = 0 Then Continue For
            If line.StartsWith("#", StringComparison.Ordinal) Then
                Dim gen As Match = Regex.Match(line.TrimStart("#"c).Trim(), "^Generated\s+(\d{4}-\d{2}-\d{2})", RegexOptions.IgnoreCase)
                If gen.Success Then
                    Dim gd As Date
                    ' Only the first valid Generated date is kept; later ones are ignored.
                    If Not result.Generated.HasValue AndAlso Date.TryParseExact(gen.Groups(1).Value, "yyyy-MM-dd",
                                                                                System.Globalization.CultureInfo.InvariantCulture,
                                                                                System.Globalization.DateTimeStyles.None, gd) Then
                        result.Generated = gd
                    End If
                End If
                Continue For
            End If
            Dim fields As String() = line.Split(","c).Select(Function(x) x.Trim()).ToArray()
            ' The first field is "!!Order!!" itself, so positions shift down by one. For example,
            ' "!!Order!!,Call,Sect" gives callCol 0 and sectCol 1. If either name is absent, the
            ' defaults of 0 and 1 stay.
            If line.StartsWith("!!Order!!", StringComparison.OrdinalIgnoreCase) Then
                Dim c As Integer = Array.FindIndex(fields, Function(x) x.Equals("Call", StringComparison.OrdinalIgnoreCase))
                Dim s As Integer = Array.FindIndex(fields, Function(x) x.Equals("Sect", StringComparison.OrdinalIgnoreCase))
                If c > 0 AndAlso s > 0 Then
                    callCol = c - 1
                    sectCol = s - 1
                End If
                Continue For
            End If
            ' Lines too short to hold both columns are skipped.
            If fields.Length <= Math.Max(callCol, sectCol) Then Continue For
            Dim call0 As String = fields(callCol).ToUpperInvariant()
            Dim sect As String = fields(sectCol).ToUpperInvariant()
            ' seen.Add comes last, so only well-formed entries are recorded. For a repeated
            ' callsign, the first occurrence wins.
            If _callRegex.IsMatch(call0) AndAlso _societyRegex.IsMatch(sect) AndAlso seen.Add(call0) Then
                result.Stations.Add(New HqStation With {.Callsign = call0, .Society = sect})
            End If
        Next
        ' A rejected list still carries the stations it did parse.
        If result.Stations.Count < MinimumStations Then
            result.RejectReason = $"only {result.Stations.Count} stations (at least {MinimumStations} expected)"
            Return result
        End If
        result.IsValid = True
        Return result
    End Function

    ''' <summary>
    ''' The lock is released before Reload, so file reading happens unlocked. Two threads arriving
    ''' together may both reload, and the later swap wins.
    ''' </summary>
    Private Shared Sub EnsureLoaded()
        SyncLock _lock
            If _active IsNot Nothing Then Return
        End SyncLock
        Reload()
    End Sub

    Private Shared Sub Reload()
        Dim loaded = _file.LoadBest()
        ' Item1 is the file text and Item2 the source name passed to Parse. Empty text counts as
        ' no list.
        Dim list As HqList = If(loaded.Item1.Length > 0,
                                Parse(loaded.Item1, loaded.Item2),
                                New HqList() With {.RejectReason = "no usable list"})
        If Not list.IsValid Then Debug.WriteLine($"IaruHqService: list {list.SourceFile} rejected — {list.RejectReason}")
        Dim index As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim societies As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' An invalid list leaves the call index and society set empty.
        If list.IsValid Then
            For Each station In list.Stations
                index(station.Callsign) = station.Society
                societies.Add(station.Society)
            Next
        End If
        SyncLock _lock
            _active = list
            _byCall = index
            _societies = societies
            _rotations = New Dictionary(Of Integer, Queue(Of HqStation))
        End SyncLock
        If list.IsValid Then Debug.WriteLine($"IaruHqService: loaded {list.Stations.Count} stations from {list.SourceFile}")
    End Sub

End Class
End Namespace
