' Loads a call-history list that maps callsigns and short group prefixes to IOTA references, and
' serves random stations and reference lookups from it. Reload takes the best text from _file,
' Parse splits it into station rows and prefix rows, and only a valid parse fills the callsign
' map. Reload then swaps all shared state in at once under _lock. Every public lookup calls
' EnsureLoaded first, so the first use loads the list, and StartBackgroundRefresh passes Reload to
' _file as its refresh callback.
Imports System.Text.RegularExpressions

Namespace CW1
Public NotInheritable Class ClassIotaService

    Public Const IslandCallerShare As Double = 0.25

    ''' <summary>
    ''' Parse marks a list invalid below either threshold. Reload still installs an invalid list,
    ''' but its callsign map stays empty and NextStation returns Nothing.
    ''' </summary>
    Friend Const MinimumStations As Integer = 500
    Friend Const MinimumPrefixes As Integer = 50

    Public NotInheritable Class IotaStation
        Public Property Callsign As String = ""
        Public Property Reference As String = ""
    End Class

    Friend NotInheritable Class IotaList
        Public Property Stations As New List(Of IotaStation)
        Public Property Prefixes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Property IsValid As Boolean
        Public Property RejectReason As String = ""
    End Class

    ' The IOTA call-history file, read through its "Call" and "Sect" columns.
    Private Shared ReadOnly _file As New ClassN1mmCallHistoryFile(
        "Iota",
        "IOTA_",
        "iota",
        IO.Path.Combine("IOTA", "IOTA.txt"),
        "IOTA.txt",
        Function(text) Parse(text).IsValid,
        7)

    ' Callsign tokens, with an optional portable prefix or suffix.
    Private Shared ReadOnly _callRegex As New Regex(
        "^([A-Z0-9]{1,4}/)?[A-Z0-9]{1,3}[0-9]+[A-Z]+[A-Z0-9]*(/[A-Z0-9]{1,4})?$",
        RegexOptions.Compiled)
    ' Group tokens: a bare 1-4 char prefix.
    Private Shared ReadOnly _prefixRegex As New Regex("^[A-Z0-9]{1,4}$", RegexOptions.Compiled)
    ''' <summary>
    ''' A continent code, an optional hyphen and three digits, so "EU-005" and "EU005" both match.
    ''' </summary>
    Private Shared ReadOnly _refRegex As New Regex("^(AF|AN|AS|EU|NA|OC|SA)-?\d{3}$", RegexOptions.Compiled)

    ' DXCC prefixes whose calls are excluded — see IsExcludedCall.
    Private Shared ReadOnly _excludedEntities As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "UA", "UA9", "UA2", "R1FJ", "EU"
    }

    ''' <summary>
    ''' Guards the four fields below. Reload replaces all of them in one locked block, so readers
    ''' never see a mix of old and new lists.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()
    Private Shared _active As IotaList
    Private Shared _source As String = ""
    Private Shared _byCall As Dictionary(Of String, String)
    ''' <summary>
    ''' Reload sets this to Nothing, so the next draw reshuffles from the new list.
    ''' </summary>
    Private Shared _rotation As Queue(Of IotaStation)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Bundled seed location of the IOTA list.
    ''' </summary>
    Public Shared ReadOnly Property BundledPath As String
        Get
            Return _file.BundledPath
        End Get
    End Property

    ''' <summary>
    ''' Source/size note of the loaded list.
    ''' </summary>
    Public Shared ReadOnly Property SourceInfo As String
        Get
            EnsureLoaded()
            SyncLock _lock
                If _active Is Nothing OrElse Not _active.IsValid Then Return "no IOTA list"
                Return $"{If(_source.Length > 0, _source, "IOTA list")} · {_active.Stations.Count} stations · {_active.Stations.Select(Function(s) s.Reference).Distinct().Count()} references"
            End SyncLock
        End Get
    End Property

    Public Shared Function NormalizeReference(value As String) As String
        ' Inner spaces are removed before matching, so " eu 005 " becomes "EU005". A failed match
        ' yields "".
        Dim normalized = (If(value, "")).Trim().ToUpperInvariant().Replace(" ", "")
        If Not _refRegex.IsMatch(normalized) Then Return ""
        Return normalized.Replace("-", "")
    End Function

    ''' <summary>
    ''' A random IOTA station. Draws without repeats until every listed
    ''' station has been returned.
    ''' </summary>
    Public Shared Function NextStation() As IotaStation
        EnsureLoaded()
        SyncLock _lock
            If _active Is Nothing OrElse Not _active.IsValid OrElse _active.Stations.Count = 0 Then Return Nothing
            ' Shuffles by ordering on random keys and refills only when the queue is drained. Each
            ' pass returns every station once, though a new pass may begin with the station that
            ' ended the last one.
            If _rotation Is Nothing OrElse _rotation.Count = 0 Then _rotation = New Queue(Of IotaStation)(_active.Stations.OrderBy(Function(s) SharedRandom.Next()))
            Return _rotation.Dequeue()
        End SyncLock
    End Function

    ''' <summary>
    ''' Resolves the IOTA reference for a callsign and returns the normalized
    ''' reference. Exact listed callsign wins; failing that, a listed group
    ''' prefix of the stripped call, then the resolved DXCC prefix of the
    ''' stripped call.
    ''' </summary>
    Public Shared Function TryGetReference(callsign As String, ByRef reference As String) As Boolean
        reference = ""
        ' A blank callsign returns False without loading the list.
        Dim call0 = (If(callsign, "")).Trim().ToUpperInvariant()
        If call0.Length = 0 Then Return False
        EnsureLoaded()
        Dim byCall As Dictionary(Of String, String), prefixes As Dictionary(Of String, String)
        SyncLock _lock
            ' Only the references are copied under the lock. Reload replaces whole dictionaries
            ' rather than changing them, so searching them outside the lock still reads one
            ' consistent list.
            byCall = _byCall
            prefixes = _active?.Prefixes
        End SyncLock
        If byCall IsNot Nothing AndAlso byCall.TryGetValue(call0, reference) Then Return True
        If prefixes Is Nothing Then Return False
        ' Strip a portable suffix or prefix: the longest slash-separated part.
        Dim core = call0.Split("/"c).OrderByDescending(Function(p) p.Length).First()
        ' Direct prefix of the core call (1-4 chars).
        For length = Math.Min(4, core.Length) To 1 Step -1
            ' Tries the longest prefix first: for "G4ABC" that is G4AB, G4A, G4, then G.
            If prefixes.TryGetValue(core.Substring(0, length), reference) Then Return True
        Next
        ' The DXCC entity prefix.
        Try
            ' Any exception from the resolver is swallowed, and the lookup falls through to not
            ' found.
            Dim m = ClassCtyDat.Instance.Resolve(core)
            If m.Resolved AndAlso Not String.IsNullOrEmpty(m.DxccPrefix) AndAlso
               prefixes.TryGetValue(m.DxccPrefix, reference) Then Return True
        Catch
        End Try
        ' A failed TryGetValue leaves reference as Nothing, so it is reset to "".
        reference = ""
        Return False
    End Function

    ''' <summary>
    ''' True when the callsign's resolved DXCC prefix is one of
    ''' EU/UA/UA9/UA2/R1FJ.
    ''' </summary>
    Public Shared Function IsExcludedCall(callsign As String) As Boolean
        Try
            Dim match = ClassCtyDat.Instance.Resolve((If(callsign, "")).Trim().ToUpperInvariant())
            ' Returns False when resolution fails or throws.
            Return match.Resolved AndAlso _excludedEntities.Contains(match.DxccPrefix)
        Catch
            Return False
        End Try
    End Function

    Public Shared Sub StartBackgroundRefresh()
        EnsureLoaded()
        ' Loads first, so a list is in place before the refresh starts.
        _file.StartBackgroundRefresh(AddressOf Reload)
    End Sub

    Friend Shared Function Parse(text As String) As IotaList
        Dim list As New IotaList()
        If String.IsNullOrWhiteSpace(text) Then
            list.RejectReason = "empty file"
            Return list
        End If
        Dim colCall = -1, colSect = -1
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Splits on LF and trims CR, so both LF and CRLF files parse.
        For Each raw In text.Split(ControlChars.Lf)
            Dim line = raw.TrimEnd(ControlChars.Cr).Trim()
            If line.Length = 0 OrElse line.StartsWith("#", StringComparison.Ordinal) Then Continue For
            Dim fields = line.Split(","c).Select(Function(x) x.Trim()).ToArray()
            If line.StartsWith("!!Order!!", StringComparison.OrdinalIgnoreCase) Then
                ' Header indexes count the "!!Order!!" marker, so subtracting 1 maps them to data
                ' fields. For "!!Order!!,Call,Sect", Call becomes column 0 and Sect column 1. A
                ' missing name gives -2.
                colCall = Array.FindIndex(fields, Function(x) x.Equals("Call", StringComparison.OrdinalIgnoreCase)) - 1
                colSect = Array.FindIndex(fields, Function(x) x.Equals("Sect", StringComparison.OrdinalIgnoreCase)) - 1
                Continue For
            End If
            ' Rows before a header naming both columns, and rows too short for either column, are
            ' skipped.
            If colCall < 0 OrElse colSect < 0 OrElse fields.Length <= Math.Max(colCall, colSect) Then Continue For
            Dim token = fields(colCall).ToUpperInvariant()
            Dim ref = NormalizeReference(fields(colSect))
            If ref.Length = 0 Then Continue For
            ' "VP8" fails the callsign pattern because it needs letters after the digits, so it is
            ' stored as a prefix. "K1A" is stored as a station.
            If _callRegex.IsMatch(token) Then
                ' For a duplicate callsign the first row wins. For a duplicate prefix, on the next
                ' branch, the last row wins.
                If seen.Add(token) Then list.Stations.Add(New IotaStation() With {.Callsign = token, .Reference = ref})
            ElseIf _prefixRegex.IsMatch(token) Then
                list.Prefixes(token) = ref
            End If
        Next
        If list.Stations.Count < MinimumStations OrElse list.Prefixes.Count < MinimumPrefixes Then
            list.RejectReason = $"only {list.Stations.Count} stations / {list.Prefixes.Count} prefixes (at least {MinimumStations} / {MinimumPrefixes} expected)"
        Else
            list.IsValid = True
        End If
        Return list
    End Function

    Private Shared Sub EnsureLoaded()
        SyncLock _lock
            ' The check and the load are not one locked step, so two first callers may both run
            ' Reload. Each installs a complete set of state.
            If _active IsNot Nothing Then Return
        End SyncLock
        Reload()
    End Sub

    Private Shared Sub Reload()
        Dim loaded = _file.LoadBest()
        ' Item1 is the text and Item2 the source note. Empty text gives an invalid list rather
        ' than calling Parse.
        Dim parsed = If(loaded.Item1.Length > 0, Parse(loaded.Item1), New IotaList() With {.RejectReason = "no usable list"})
        ' Only a valid list feeds the callsign lookup.
        Dim byCallNew As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If parsed.IsValid Then
            For Each station In parsed.Stations
                byCallNew(station.Callsign) = station.Reference
            Next
        End If

        SyncLock _lock
            _active = parsed
            _source = loaded.Item2
            _byCall = byCallNew
            _rotation = Nothing
        End SyncLock
    End Sub

End Class
End Namespace
