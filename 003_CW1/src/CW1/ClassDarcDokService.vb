' Loads a station list of callsign and DOK pairs through a shared call-history file helper, then
' parses it, requires at least 1000 unique stations and publishes it under one lock. The published
' state is the active list, a case-insensitive callsign-to-DOK lookup and a shuffled rotation
' queue. EnsureLoaded runs Reload on first use, and the background refresh also calls Reload.
' Reload swaps all shared state together and clears the rotation and the non-member pool, so both
' are rebuilt lazily from the new list. NextStation mixes occasional non-member stations, with DOK
' "NM", into the shuffled list stations. Further helpers check DOK formats, give the district
' letter and score QSOs by country or continent through ClassCtyDat.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Linq
Imports System.Text.RegularExpressions

Namespace CW1
Public NotInheritable Class ClassDarcDokService

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The validator lambda lets the helper accept candidate text only if Parse marks it valid; the
    ''' other arguments are passed through unchanged.
    ''' </summary>
    Private Shared ReadOnly _file As New ClassN1mmCallHistoryFile(
        "Wag", "WAG_", "wag",
        IO.Path.Combine("WAG", "WAG.txt"), "WAG.txt",
        Function(text) Parse(text).IsValid,
        7)

    Public Shared ReadOnly Property BundledPath As String
        Get
            Return _file.BundledPath
        End Get
    End Property

    ''' <summary>
    ''' Optional prefix of up to four characters plus a slash, then one to three characters, at
    ''' least one digit, at least one letter and an optional slash suffix. "DL1ABC/P" matches; "ABC"
    ''' fails because it has no digit.
    ''' </summary>
    Private Shared ReadOnly _callRegex As New Regex(
        "^([A-Z0-9]{1,4}/)?[A-Z0-9]{1,3}[0-9]+[A-Z]+[A-Z0-9]*(/[A-Z0-9]{1,4})?$",
        RegexOptions.Compiled)

    ''' <summary>
    ''' One to eight letters or digits, at least one of them a letter, so "B01" passes and "123"
    ''' fails.
    ''' </summary>
    Private Shared ReadOnly _dokRegex As New Regex(
        "^(?=.*[A-Z])[A-Z0-9]{1,8}$",
        RegexOptions.Compiled)

    ''' <summary>
    ''' Guards every field below. Readers copy the lookup or pool reference under the lock and use
    ''' it outside; Reload assigns new collections rather than mutating these two.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()
    Private Shared _active As WagList
    Private Shared _source As String = ""
    Private Shared _byCall As Dictionary(Of String, String)
    Private Shared _rotation As Queue(Of WagStation)
    Private Shared _nonMemberCalls As List(Of String)

    Public Shared ReadOnly Property SourceInfo As String
        Get
            EnsureLoaded()
            SyncLock _lock
                If _active Is Nothing OrElse Not _active.IsValid Then Return "no WAG list"
                ' With an empty source this gives, for example, "WAG list · 1234 stations".
                Return $"{If(_source.Length > 0, _source, "WAG list")} · {_active.Stations.Count} stations"
            End SyncLock
        End Get
    End Property

    Public Const WagGermanShareForGermanUser As Double = 0.3
    Public Const XmasEasterGermanCallerShare As Double = 0.8
    Public Const Darc10mGermanCallerShare As Double = 0.8
    Public Const NonMemberShare As Double = 0.1
    Public Const NonMemberDok As String = "NM"

    ''' <summary>
    ''' A resolver exception counts as not German.
    ''' </summary>
    Public Shared Function IsGermanCall(callsign As String) As Boolean
        If String.IsNullOrWhiteSpace(callsign) Then Return False
        Try
            Dim m As CtyMatch = ClassCtyDat.Instance.Resolve(callsign.Trim().ToUpperInvariant)
            Return m.Resolved AndAlso m.DxccPrefix = "DL"
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the first letter of the DOK, so "B01" gives "B"; "NM", empty input or a DOK without
    ''' letters gives "".
    ''' </summary>
    Public Shared Function District(dok As String) As String
        Dim s As String = (If(dok, "")).Trim().ToUpperInvariant
        If s.Length = 0 OrElse s = NonMemberDok Then Return ""
        For Each c As Char In s
            If c >= "A"c AndAlso c <= "Z"c Then Return c.ToString
        Next
        Return ""
    End Function

    Public Shared Function IsDok(value As String) As Boolean
        Return _dokRegex.IsMatch((If(value, "")).Trim().ToUpperInvariant)
    End Function

    ''' <summary>
    ''' Only two-character entries change: "B1" becomes "B01". "NM" and other lengths come back
    ''' trimmed and upper-cased.
    ''' </summary>
    Public Shared Function NormalizeUserDok(value As String) As String
        Dim s As String = (If(value, "")).Trim().ToUpperInvariant
        If s = NonMemberDok OrElse s.Length <> 2 Then Return s
        Return s(0) & "0" & s(1)
    End Function

    ''' <summary>
    ''' Needs three or more characters, so a raw "B1" fails until NormalizeUserDok has turned it
    ''' into "B01".
    ''' </summary>
    Public Shared Function IsValidUserDok(value As String) As Boolean
        Dim s As String = (If(value, "")).Trim().ToUpperInvariant
        Return s = NonMemberDok OrElse (s.Length >= 3 AndAlso IsDok(s))
    End Function

    ''' <summary>
    ''' A non-German user always scores 3. A German user scores 1 for a German partner, 3 for a
    ''' European one and 5 otherwise, including partners the resolver cannot place.
    ''' </summary>
    Public Shared Function WagQsoPoints(userCall As String, partnerCall As String) As Integer
        If Not IsGermanCall(userCall) Then Return 3
        If IsGermanCall(partnerCall) Then Return 1
        Try
            Dim m As CtyMatch = ClassCtyDat.Instance.Resolve((If(partnerCall, "")).Trim().ToUpperInvariant)
            If m.Resolved AndAlso m.Continent = "EU" Then Return 3
        Catch
        End Try
        Return 5
    End Function

    Public Shared Function TryGetDok(callsign As String, ByRef dok As String) As Boolean
        dok = ""
        If String.IsNullOrWhiteSpace(callsign) Then Return False
        EnsureLoaded()
        Dim lookup As Dictionary(Of String, String)
        SyncLock _lock
            lookup = _byCall
        End SyncLock
        ' The lookup is empty when the list was rejected, so every call then returns False.
        Return lookup IsNot Nothing AndAlso lookup.TryGetValue(callsign.Trim.ToUpperInvariant, dok)
    End Function
    Public Shared Function NextStation() As WagStation
        EnsureLoaded()

        ' About 10% of draws go to a non-member; if the pool is empty, the draw falls through to
        ' the list.
        If SharedRandom.NextDouble() < NonMemberShare Then
            Dim nonMember As String = NextNonMemberCall()
            If nonMember IsNot Nothing Then Return New WagStation With {.Callsign = nonMember, .Dok = NonMemberDok}
        End If

        SyncLock _lock
            If _active Is Nothing OrElse Not _active.IsValid OrElse _active.Stations.Count = 0 Then Return Nothing
            ' The queue is refilled by sorting on random keys, so each station comes out once per
            ' cycle before the next shuffle.
            If _rotation Is Nothing OrElse _rotation.Count = 0 Then
                _rotation = New Queue(Of WagStation)(_active.Stations.OrderBy(Function(s) SharedRandom.Next()))
            End If
            Return _rotation.Dequeue()
        End SyncLock
    End Function

    Private Shared Function NextNonMemberCall() As String
        Dim pool As List(Of String)
        SyncLock _lock
            pool = _nonMemberCalls
        End SyncLock
        ' The pool is built outside the lock; concurrent builders both finish and the last
        ' assignment is kept. A call qualifies if it starts with "D", has no slash, resolves to DL
        ' and is absent from the list.
        If pool Is Nothing Then
            pool = New List(Of String)()
            Dim dummy As String = ""
            For Each callsign As String In New ClassTexts().LoadMasterCallsigns()
                Dim call2 As String = callsign.Trim().ToUpperInvariant
                If call2.StartsWith("D") AndAlso Not call2.Contains("/"c) AndAlso
                   IsGermanCall(call2) AndAlso Not TryGetDok(call2, dummy) Then pool.Add(call2)
            Next
            SyncLock _lock
                _nonMemberCalls = pool
            End SyncLock
        End If
        If pool.Count = 0 Then Return Nothing
        Return pool(SharedRandom.Next(pool.Count))
    End Function
    Public Shared Sub StartBackgroundRefresh()
        EnsureLoaded()
        ' The initial load happens before the helper starts calling Reload in the background.
        _file.StartBackgroundRefresh(AddressOf Reload)
    End Sub

    Public NotInheritable Class WagStation
        Public Property Callsign As String = ""
        Public Property Dok As String = ""
    End Class

    Friend Const MinimumStations As Integer = 1000

    Friend NotInheritable Class WagList
        Public Property Stations As New List(Of WagStation)
        Public Property IsValid As Boolean
        Public Property RejectReason As String = ""
    End Class

    ''' <summary>
    ''' A "!!Order!!" line defines the columns. Each index is reduced by one because the line's
    ''' first field is the marker itself: "!!Order!!,Call,Exch1" gives Call=0 and Exch1=1, so
    ''' "DL1ABC,B01" yields DL1ABC with B01.
    ''' </summary>
    Friend Shared Function Parse(text As String) As WagList
        Dim result As New WagList()
        If String.IsNullOrWhiteSpace(text) Then
            result.RejectReason = "empty file"
            Return result
        End If

        Dim callIndex As Integer = -1
        Dim dokIndex As Integer = -1
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each rawLine As String In text.Split(ChrW(10))
            Dim line As String = rawLine.TrimEnd(ChrW(13)).Trim()
            If line.Length = 0 OrElse line.StartsWith("#", StringComparison.Ordinal) Then Continue For
            Dim f() As String = line.Split(","c).Select(Function(x) x.Trim()).ToArray()

            If line.StartsWith("!!Order!!", StringComparison.OrdinalIgnoreCase) Then
                callIndex = Array.FindIndex(f, Function(x) x.Equals("Call", StringComparison.OrdinalIgnoreCase)) - 1
                dokIndex = Array.FindIndex(f, Function(x) x.Equals("Exch1", StringComparison.OrdinalIgnoreCase)) - 1
                Continue For
            End If

            ' Rows before the header, rows without a Call or Exch1 column (index -2) and short
            ' rows are skipped.
            If callIndex < 0 OrElse dokIndex < 0 OrElse f.Length <= Math.Max(callIndex, dokIndex) Then Continue For

            Dim call2 As String = f(callIndex).ToUpperInvariant()
            Dim dok As String = f(dokIndex).ToUpperInvariant()

            If Not _callRegex.IsMatch(call2) OrElse Not _dokRegex.IsMatch(dok) Then Continue For
            ' "NM" rows never enter the list; for duplicate calls the first row wins.
            If dok = NonMemberDok Then Continue For
            If Not seen.Add(call2) Then Continue For

            result.Stations.Add(New WagStation() With {.Callsign = call2, .Dok = dok})
        Next

        If result.Stations.Count < MinimumStations Then
            result.RejectReason = $"only {result.Stations.Count} stations (at least {MinimumStations} expected)"
        Else
            result.IsValid = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reload runs outside the lock, so two first callers may both load; Reload replaces the state
    ''' as a whole each time.
    ''' </summary>
    Private Shared Sub EnsureLoaded()
        SyncLock _lock
            If _active IsNot Nothing Then Return
        End SyncLock
        Reload()
    End Sub

    Private Shared Sub Reload()
        Dim text As String
        Dim source As String
        Dim file As (Text As String, Source As String) = _file.LoadBest()
        text = file.Text
        source = file.Source
        Dim r As WagList
        ' An empty load still yields a non-null, invalid list, so EnsureLoaded does not retry and
        ' only a later refresh can replace it.
        If text.Length = 0 Then
            r = New WagList()
            r.RejectReason = "no usable list"
        Else
            r = Parse(text)
        End If

        Dim lookup As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' A rejected list leaves the lookup empty, which makes every TryGetDok miss.
        If r.IsValid Then
            For Each s As WagStation In r.Stations
                lookup(s.Callsign) = s.Dok
            Next
        End If
        SyncLock _lock
            _active = r
            _source = source
            _byCall = lookup
            ' Clearing these forces NextStation and NextNonMemberCall to rebuild them from the new
            ' list.
            _rotation = Nothing
            _nonMemberCalls = Nothing
        End SyncLock
    End Sub

End Class
End Namespace
