Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Namespace CW1

''' <summary>
''' The DXCC country file (cty.dat, which ships beside the program): resolves a callsign to its
''' entity, zones, continent and position by its longest matching prefix, with the file's exact
''' callsign entries (=CALL) first.
''' </summary>
Public Class ClassCtyDat

    Private Shared ReadOnly _instance As New Lazy(Of ClassCtyDat)(Function() New ClassCtyDat(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cty.dat")))

    Public Shared ReadOnly Property Instance As ClassCtyDat
        Get
            Return _instance.Value
        End Get
    End Property

    Private Class Entity
        Public Name As String
        Public Prefix As String
        Public CqZone As Integer
        Public ItuZone As Integer
        Public Continent As String
        Public Lat As Double
        Public Lon As Double
    End Class

    Private Class PrefixRule
        Public Entity As Entity
        Public CqZone As Integer
        Public ItuZone As Integer
        Public Continent As String
        Public Lat As Double
        Public Lon As Double
    End Class

    Private ReadOnly _prefixes As New Dictionary(Of String, PrefixRule)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _exact As New Dictionary(Of String, PrefixRule)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _mainPrefixes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private _longestPrefix As Integer

    ''' <summary>Suffixes that say where or how the operator is, not which country.</summary>
    Private Shared ReadOnly OperatingSuffixes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "P", "M", "A", "B", "QRP", "LH", "J", "R", "T", "AM", "MM", "YOTA"}

    Private Shared ReadOnly PrefixToken As New Regex("^(=?)([A-Z0-9/]+)(.*)$", RegexOptions.Compiled)

    Private Sub New(file As String)
        Try
            If System.IO.File.Exists(file) Then Load(System.IO.File.ReadAllText(file))
        Catch ex As Exception
            ' Without a readable file every lookup comes back unresolved.
        End Try
    End Sub

    Private Sub Load(text As String)
        Dim inv = CultureInfo.InvariantCulture
        For Each record In text.Split(";"c)
            Dim fields = record.Split(":"c)
            If fields.Length < 9 Then Continue For
            Dim e As New Entity With {
                .Name = fields(0).Trim(),
                .CqZone = Integer.Parse(fields(1).Trim(), inv),
                .ItuZone = Integer.Parse(fields(2).Trim(), inv),
                .Continent = fields(3).Trim(),
                .Lat = Double.Parse(fields(4).Trim(), inv),
                .Lon = -Double.Parse(fields(5).Trim(), inv),
                .Prefix = fields(7).Trim()}
            ' Entities marked with * count for the WAE list only, not as DXCC entities.
            If Not e.Prefix.StartsWith("*") Then _mainPrefixes.Add(e.Prefix)
            For Each raw In fields(8).Split(","c)
                Dim token = raw.Trim()
                If token.Length = 0 Then Continue For
                Dim m = PrefixToken.Match(token)
                If Not m.Success Then Continue For
                Dim rule As New PrefixRule With {.Entity = e, .CqZone = e.CqZone, .ItuZone = e.ItuZone,
                                                 .Continent = e.Continent, .Lat = e.Lat, .Lon = e.Lon}
                Dim modifiers = m.Groups(3).Value
                Dim o = Regex.Match(modifiers, "\((\d+)\)")
                If o.Success Then rule.CqZone = Integer.Parse(o.Groups(1).Value, inv)
                o = Regex.Match(modifiers, "\[(\d+)\]")
                If o.Success Then rule.ItuZone = Integer.Parse(o.Groups(1).Value, inv)
                o = Regex.Match(modifiers, "\{(\w+)\}")
                If o.Success Then rule.Continent = o.Groups(1).Value
                o = Regex.Match(modifiers, "<([-\d.]+)/([-\d.]+)>")
                If o.Success Then
                    rule.Lat = Double.Parse(o.Groups(1).Value, inv)
                    rule.Lon = -Double.Parse(o.Groups(2).Value, inv)
                End If
                Dim key = m.Groups(2).Value
                If m.Groups(1).Value = "=" Then
                    _exact(key) = rule
                Else
                    _prefixes(key) = rule
                    _longestPrefix = Math.Max(_longestPrefix, key.Length)
                End If
            Next
        Next
    End Sub

    ''' <summary>The main prefixes of the DXCC entities in the file.</summary>
    Public ReadOnly Property MainPrefixes As IReadOnlyCollection(Of String)
        Get
            Return _mainPrefixes
        End Get
    End Property

    ''' <summary>Whether the code is the main prefix of a DXCC entity (e.g. DL, KH6, 9A; not HQ, which is Honduras' HR).</summary>
    Public Function IsMainDxccPrefix(code As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(code) AndAlso _mainPrefixes.Contains(code.Trim())
    End Function

    ''' <summary>Resolves a callsign, portable forms included (DL/W1AW, W1AW/P, W1AW/4); /MM and /AM have no DXCC.</summary>
    Public Function Resolve(callsign As String) As CtyMatch
        Dim result As New CtyMatch()
        Dim full = If(callsign, "").Trim().ToUpperInvariant()
        If full.Length = 0 Then Return result
        Dim rule As PrefixRule = Nothing
        If _exact.TryGetValue(full, rule) Then Return ToMatch(rule, full, False)

        Dim parts = full.Split("/"c).Where(Function(p) p.Length > 0).ToList()
        If parts.Count = 0 Then Return result
        Dim isPortable = parts.Count > 1
        If parts.Skip(1).Any(Function(p) p = "MM" OrElse p = "AM") Then
            result.HomeCall = parts(0)
            result.IsPortable = True
            result.NoDxcc = True
            Return result
        End If
        ' The home call is the longest part; a shorter part other than an operating suffix is
        ' the prefix the operator works under, and a lone digit moves the call area.
        Dim home = parts.OrderByDescending(Function(p) p.Length).First()
        Dim lookup = home
        For Each p In parts
            If p Is home OrElse OperatingSuffixes.Contains(p) Then Continue For
            If p.Length = 1 AndAlso Char.IsDigit(p(0)) Then
                Dim m = Regex.Match(home, "^([A-Z0-9]*?[A-Z])(\d)")
                If m.Success Then lookup = m.Groups(1).Value & p
            Else
                lookup = p
            End If
        Next
        rule = Nothing
        For length = Math.Min(lookup.Length, _longestPrefix) To 1 Step -1
            If _prefixes.TryGetValue(lookup.Substring(0, length), rule) Then Exit For
        Next
        If rule Is Nothing Then
            result.HomeCall = home
            result.IsPortable = isPortable
            Return result
        End If
        Return ToMatch(rule, home, isPortable)
    End Function

    Private Shared Function ToMatch(rule As PrefixRule, home As String, isPortable As Boolean) As CtyMatch
        Return New CtyMatch With {
            .DxccName = rule.Entity.Name, .DxccPrefix = rule.Entity.Prefix,
            .CqZone = rule.CqZone, .ItuZone = rule.ItuZone, .Continent = rule.Continent,
            .LatDeg = rule.Lat, .LonDeg = rule.Lon, .HasLocation = True,
            .HomeCall = home, .IsPortable = isPortable, .Resolved = True}
    End Function

End Class

End Namespace
