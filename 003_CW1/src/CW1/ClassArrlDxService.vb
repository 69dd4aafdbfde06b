Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' ARRL DX view of the contest: W/VE stations send their state or province, everyone else the
''' power. Holds the call history of both sides (the N1MM "arrldxcw_usdx" file, downloaded or
''' bundled), the side of a call and the fallback exchange of a call not in the list.
''' </summary>
Public NotInheritable Class ClassArrlDxService
    Private Sub New()
    End Sub

    ' A list with fewer stations on either side is not used.
    Friend Const MinimumStations As Integer = 1

    Public NotInheritable Class ArrlDxStation
        Public Property Callsign As String = ""
        ''' <summary>The state / province (W/VE side) or the power (DX side).</summary>
        Public Property Exchange As String = ""
    End Class

    Friend NotInheritable Class ArrlDxList
        Public Property Wve As New List(Of ArrlDxStation)
        Public Property Dx As New List(Of ArrlDxStation)
        ''' <summary>Rows whose filled column does not fit the side of the call.</summary>
        Public Property WrongSide As Integer
        Public Property SourceFile As String = ""
        Public Property IsValid As Boolean
        Public Property RejectReason As String = ""
    End Class

    Private Shared ReadOnly _file As New ClassN1mmCallHistoryFile(
        "ArrlDx", "arrldx", "arrldxcw_usdx",
        System.IO.Path.Combine("ARRLDX", "ARRLDX_CW.txt"), "ARRLDX_CW.txt",
        Function(t) Parse(t).IsValid,
        30)

    Private Shared ReadOnly _states As String() = {
        "AL", "AZ", "AR", "CA", "CO", "CT", "DE", "DC", "FL", "GA", "ID", "IL", "IN", "IA", "KS", "KY", "LA",
        "ME", "MD", "MA", "MI", "MN", "MS", "MO", "MT", "NE", "NV", "NH", "NJ", "NM", "NY", "NC", "ND", "OH",
        "OK", "OR", "PA", "RI", "SC", "SD", "TN", "TX", "UT", "VT", "VA", "WA", "WV", "WI", "WY",
        "NB", "NS", "QC", "ON", "MB", "SK", "AB", "BC", "NL", "PE", "NT", "NU", "YT"}

    ''' <summary>The states and provinces a W/VE station sends.</summary>
    Public Shared ReadOnly StateCodes As New HashSet(Of String)(_states, StringComparer.OrdinalIgnoreCase)

    ' The state of each US call area and the province of each Canadian prefix, for calls not in the list.
    Private Shared ReadOnly _usAreaState As String() = {"MN", "MA", "NY", "PA", "FL", "TX", "CA", "WA", "OH", "IL"}
    Private Shared ReadOnly _veProvince As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"VE1", "NS"}, {"VE2", "QC"}, {"VE3", "ON"}, {"VE4", "MB"}, {"VE5", "SK"}, {"VE6", "AB"}, {"VE7", "BC"},
        {"VE8", "NT"}, {"VE9", "NB"}, {"VO1", "NL"}, {"VO2", "NL"}, {"VY0", "NU"}, {"VY1", "YT"}, {"VY2", "PE"}}

    ' US (not KH/KL/KP) and Canadian call shapes, when cty.dat cannot tell.
    Private Shared ReadOnly _usShape As New Regex("^(A[A-K]|K(?![HLP])[A-Z]?|[NW][A-Z]?)[0-9]", RegexOptions.Compiled)
    Private Shared ReadOnly _veShape As New Regex("^(V[A-GOY]|C[F-KYZ]|X[J-O])[0-9]", RegexOptions.Compiled)
    Private Shared ReadOnly _powerShape As New Regex("^([0-9]{1,4}W?|1?KW?)$", RegexOptions.Compiled)

    Private Shared _active As ArrlDxList
    Private Shared _byCall As Dictionary(Of String, String)
    Private Shared ReadOnly _lock As New Object()

    Public Shared ReadOnly Property BundledPath As String
        Get
            Return _file.BundledPath
        End Get
    End Property

    ''' <summary>A W/VE call (the USA without Alaska, Hawaii and the territories, and Canada).</summary>
    Public Shared Function IsWveCall(callsign As String) As Boolean
        Dim c = If(callsign, "").Trim().ToUpperInvariant()
        If c.Length = 0 Then Return False
        Try
            Dim m = ClassCtyDat.Instance.Resolve(c)
            If m IsNot Nothing AndAlso m.Resolved Then Return m.DxccPrefix = "K" OrElse m.DxccPrefix = "VE"
        Catch
        End Try
        Return _usShape.IsMatch(c) OrElse _veShape.IsMatch(c)
    End Function

    ''' <summary>A power the DX side sends: a number of watts (with or without W), K, KW, 1K or 1KW.</summary>
    Public Shared Function IsValidPower(text As String) As Boolean
        Return _powerShape.IsMatch(If(text, "").Trim().ToUpperInvariant())
    End Function

    ''' <summary>The exchange of a call not in the list: the state of its call area or the province of
    ''' its prefix on the W/VE side, a plain 100 W on the DX side.</summary>
    Public Shared Function FallbackExchange(callsign As String, wve As Boolean) As String
        If Not wve Then Return "100"
        Dim c = If(callsign, "").Trim().ToUpperInvariant()
        Dim m = Regex.Match(c, "^([A-Z]{1,2})([0-9])")
        If Not m.Success Then Return "MA"
        Dim province As String = Nothing
        If _veProvince.TryGetValue(m.Groups(1).Value & m.Groups(2).Value, province) Then Return province
        If _veShape.IsMatch(c) Then Return "ON"
        Return _usAreaState(AscW(m.Groups(2).Value(0)) - AscW("0"c))
    End Function

    ''' <summary>The exchange the list holds for a call.</summary>
    Public Shared Function TryGetExchange(callsign As String, ByRef exchange As String) As Boolean
        exchange = ""
        If String.IsNullOrWhiteSpace(callsign) Then Return False
        EnsureLoaded()
        Dim index As Dictionary(Of String, String)
        SyncLock _lock
            index = _byCall
        End SyncLock
        Return index IsNot Nothing AndAlso index.TryGetValue(callsign.Trim().ToUpperInvariant(), exchange)
    End Function

    ''' <summary>Parses a call history file: '#' lines are comments, each "!!Order!!" line starts a
    ''' section and names its columns. A W/VE call takes its state from the State column, a DX call
    ''' its power from the Power column; a row with the other side's column filled is skipped as
    ''' wrong-sided, one with an unknown state or power is skipped.</summary>
    Friend Shared Function Parse(text As String, Optional sourceFile As String = "") As ArrlDxList
        Dim result As New ArrlDxList With {.SourceFile = If(sourceFile, "")}
        If String.IsNullOrWhiteSpace(text) Then
            result.RejectReason = "empty file"
            Return result
        End If
        Dim callCol = 0, stateCol = -1, powerCol = -1
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each rawLine In text.Split(ControlChars.Lf)
            Dim line = rawLine.TrimEnd(ControlChars.Cr).Trim()
            If line.Length = 0 OrElse line.StartsWith("#", StringComparison.Ordinal) Then Continue For
            Dim fields = line.Split(","c).Select(Function(x) x.Trim()).ToArray()
            If line.StartsWith("!!Order!!", StringComparison.OrdinalIgnoreCase) Then
                Dim col = Function(name As String) Array.FindIndex(fields, Function(x) x.Equals(name, StringComparison.OrdinalIgnoreCase)) - 1
                callCol = Math.Max(0, col("Call"))
                stateCol = col("State")
                powerCol = col("Power")
                Continue For
            End If
            If fields.Length <= callCol Then Continue For
            Dim callsign = fields(callCol).ToUpperInvariant()
            If callsign.Length = 0 OrElse seen.Contains(callsign) Then Continue For
            Dim state = If(stateCol >= 0 AndAlso stateCol < fields.Length, fields(stateCol).ToUpperInvariant(), "")
            Dim power = If(powerCol >= 0 AndAlso powerCol < fields.Length, fields(powerCol).ToUpperInvariant(), "")
            If IsWveCall(callsign) Then
                If state.Length = 0 Then
                    If power.Length > 0 Then result.WrongSide += 1
                ElseIf StateCodes.Contains(state) Then
                    result.Wve.Add(New ArrlDxStation With {.Callsign = callsign, .Exchange = state})
                    seen.Add(callsign)
                End If
            ElseIf power.Length > 0 Then
                If IsValidPower(power) Then
                    result.Dx.Add(New ArrlDxStation With {.Callsign = callsign, .Exchange = power})
                    seen.Add(callsign)
                End If
            ElseIf state.Length > 0 Then
                result.WrongSide += 1
            End If
        Next
        ' Callers always come from the other side, so a list needs both.
        If result.Wve.Count < MinimumStations OrElse result.Dx.Count < MinimumStations Then
            result.RejectReason = $"{result.Wve.Count} W/VE and {result.Dx.Count} DX stations (both sides expected)"
            Return result
        End If
        result.IsValid = True
        Return result
    End Function

    Private Shared Sub EnsureLoaded()
        SyncLock _lock
            If _active IsNot Nothing Then Return
        End SyncLock
        Dim loaded = _file.LoadBest()
        Dim list = If(loaded.Item1.Length > 0, Parse(loaded.Item1, loaded.Item2), New ArrlDxList With {.RejectReason = "no usable list"})
        Dim index As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If list.IsValid Then
            For Each s In list.Wve.Concat(list.Dx)
                index(s.Callsign) = s.Exchange
            Next
        End If
        SyncLock _lock
            _active = list
            _byCall = index
        End SyncLock
    End Sub

End Class
End Namespace
