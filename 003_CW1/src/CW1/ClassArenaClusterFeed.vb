Option Strict On
Option Explicit On

Namespace CW1
    ''' <summary>
    ''' A spot in the local cluster list: the handful of fields that
    ''' <see cref="ClassArenaClusterFeed"/> needs.
    ''' </summary>
    Public NotInheritable Class ArenaClusterSpot
        Public ReadOnly Property Hz As Long
        Public ReadOnly Property DxCall As String
        ''' <summary>The callsign of the spotting station.</summary>
        Public ReadOnly Property Spotter As String
        Public ReadOnly Property Comment As String
        Public ReadOnly Property SpottedUtc As Date
        ''' <summary>Band in metres, zero off the band plan - for the band filter.</summary>
        Public ReadOnly Property BandMeters As Integer
        ''' <summary>The normalised textual form of the spot.</summary>
        Public ReadOnly Property Line As String
        Public Sub New(hz As Long, dxCall As String, spotter As String, comment As String,
                       spottedUtc As Date, Optional line As String = "")
            Me.Hz = hz
            Me.DxCall = If(dxCall, "")
            Me.Spotter = If(spotter, "")
            Me.Comment = If(comment, "")
            Me.SpottedUtc = spottedUtc
            Me.Line = If(line, "")
            ' BandMeters is fixed at construction from Hz; it is 0 when DialBand returns Nothing.
            Dim band = ClassArenaBandPlan.DialBand(hz)
            Me.BandMeters = If(band Is Nothing, 0, band.Meters)
        End Sub
        Public ReadOnly Property FrequencyDisplay As String
            Get
                ' Kilohertz with one decimal in invariant culture, e.g. 14025300 Hz gives
                ' "14025.3".
                Return (Me.Hz / 1000.0).ToString("0.0", Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
        Public ReadOnly Property TimeDisplay As String
            Get
                Return Me.SpottedUtc.ToString("HHmm", Globalization.CultureInfo.InvariantCulture) & "Z"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The pure core of the local DX cluster view: from the raw skimmer reports of each query it
    ''' keeps the spot list - one spot per callsign and band, the latest report replacing the
    ''' earlier one - and filters it by the operator's own key words.
    ''' </summary>
    Public NotInheritable Class ClassArenaClusterFeed
        ''' <summary>Cap for the spot list; the oldest spots are dropped first.</summary>
        Public Const MaxSpots As Integer = 500

        ''' <summary>
        ''' Ordered oldest first, so trimming from the front drops the oldest spots.
        ''' </summary>
        Private ReadOnly _spots As New List(Of ArenaClusterSpot)
        ''' <summary>The frequency and time each call was last announced at, so that it is only
        ''' reported again once its frequency moved or the <see cref="ClassArenaClusterServer.RespotInterval"/>
        ''' has run out. Calls missing from the latest reports are forgotten.</summary>
        Private ReadOnly _announced As New Dictionary(Of String, (Hz As Long, At As Date))(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The current spot list - one spot per callsign and band, most recent last.</summary>
        Public ReadOnly Property Spots As IReadOnlyList(Of ArenaClusterSpot)
            Get
                Return _spots
            End Get
        End Property

        ''' <summary>
        ''' Fold in the reports of one query and return the spots newly worth putting out. A call
        ''' reported more than once in the same query counts once; a call already announced at the
        ''' same frequency within <see cref="ClassArenaClusterServer.RespotInterval"/> is left out.
        ''' </summary>
        Public Function Update(reports As IReadOnlyList(Of ClassArenaClusterServer.SkimmerReport),
                               spotter As String, nowUtc As DateTime) As List(Of ArenaClusterSpot)
            Dim core As New List(Of ArenaClusterSpot)
            Dim slotCalls As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If reports IsNot Nothing Then
                For Each report In reports
                    Dim call1 = If(report.Callsign, "").Trim().ToUpperInvariant()
                    ' Empty calls, frequencies of zero or less, and repeats within the same query
                    ' are skipped; the first report of a call wins.
                    If call1.Length = 0 OrElse report.Hz <= 0 OrElse Not slotCalls.Add(call1) Then Continue For
                    Dim previous As (Hz As Long, At As Date) = Nothing
                    If _announced.TryGetValue(call1, previous) _
                        AndAlso previous.Hz = report.Hz AndAlso nowUtc - previous.At < ClassArenaClusterServer.RespotInterval Then Continue For
                    ' The time is only refreshed when a spot goes out, so suppressed repeats do
                    ' not extend the interval.
                    _announced(call1) = (report.Hz, nowUtc)
                    Dim spot As New ArenaClusterSpot(report.Hz, call1, spotter, CommentFor(report),
                                                     nowUtc, LineFor(report, spotter, nowUtc))
                    ' This replaces the same call on the same band only; the same call on another
                    ' band stays listed. All off-plan spots share band 0.
                    _spots.RemoveAll(Function(s) s.BandMeters = spot.BandMeters AndAlso
                                                 String.Equals(s.DxCall, spot.DxCall, StringComparison.OrdinalIgnoreCase))
                    _spots.Add(spot)
                    core.Add(spot)
                Next
            End If
            ' Calls missing from this query are forgotten, so a call that comes back is announced
            ' again even within the interval. The keys are copied first because the dictionary
            ' cannot change while its keys are enumerated.
            For Each key In (From k In _announced.Keys Where Not slotCalls.Contains(k)).ToList()
                _announced.Remove(key)
            Next
            ' e.g. 503 spots drops the first 3.
            If _spots.Count > MaxSpots Then _spots.RemoveRange(0, _spots.Count - MaxSpots)
            Return core
        End Function

        ''' <summary>The comment of a report in cluster form - mode, snr, speed and "CQ" followed by
        ''' the report's own comment, if any.</summary>
        Public Shared Function CommentFor(report As ClassArenaClusterServer.SkimmerReport) As String
            ' e.g. SNR 12, speed 25 and no comment give "CW 12 dB 25 WPM CQ".
            Dim what = If(String.IsNullOrWhiteSpace(report.Comment), "CQ", "CQ " & report.Comment.Trim())
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "CW {0} dB {1} WPM {2}",
                                 report.SnrDb, report.Wpm, what)
        End Function

        ''' <summary>The normalised one line textual form of a report.</summary>
        Public Shared Function LineFor(report As ClassArenaClusterServer.SkimmerReport,
                                       spotter As String, utc As Date) As String
            Return ClassArenaClusterServer.FormatSkimmerLine(spotter, report.Hz,
                                                             (If(report.Callsign, "")).Trim().ToUpperInvariant(),
                                                             report.SnrDb, report.Wpm, report.Comment, utc)
        End Function

        Public Sub Clear()
            _spots.Clear()
            ' After clearing, every call counts as new and is announced again.
            _announced.Clear()
        End Sub

        Public Structure Filter
            Public Frequency As String
            Public DxCall As String
            Public Spotter As String
            Public Comment As String
            ''' <summary>Most recent minutes to show; zero or less for everything on the list.</summary>
            Public MaxAgeMinutes As Integer
            ''' <summary>Band in metres; zero or less shows every band.</summary>
            Public BandMeters As Integer
        End Structure

        ''' <summary>True when the spot shows up under the filter - every key word must match on its
        ''' own field.</summary>
        Public Shared Function Passes(spot As ArenaClusterSpot, filter As Filter,
                                      nowUtc As DateTime) As Boolean
            If spot Is Nothing Then Return False
            ' A spot exactly at the age limit still passes, and one timed after nowUtc always
            ' passes.
            If filter.MaxAgeMinutes > 0 AndAlso (nowUtc - spot.SpottedUtc).TotalMinutes > filter.MaxAgeMinutes Then Return False
            If filter.BandMeters > 0 AndAlso spot.BandMeters <> filter.BandMeters Then Return False
            ' The frequency filter is matched against the kHz display text, not against Hz.
            Return Matches(spot.FrequencyDisplay, filter.Frequency) AndAlso
                   Matches(spot.DxCall, filter.DxCall) AndAlso
                   Matches(spot.Spotter, filter.Spotter) AndAlso
                   Matches(spot.Comment, filter.Comment)
        End Function

        ''' <summary>Empty key words always match; otherwise, with a '*' or '?' in the key words it
        ''' is a wildcard pattern, anything else a case indifferent part of the value.</summary>
        Public Shared Function Matches(value As String, filterText As String) As Boolean
            Dim text = If(filterText, "").Trim()
            If text.Length = 0 Then Return True
            Dim actual = If(value, "")
            ' Upper casing both sides makes the pattern case indifferent; in pattern mode the
            ' other Like specials such as # and [ ] also apply.
            If text.IndexOfAny({"*"c, "?"c}) >= 0 Then
                Try
                    Return actual.ToUpperInvariant() Like text.ToUpperInvariant()
                Catch ex As ArgumentException
                    Return False
                End Try
            End If
            Return actual.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0
        End Function
    End Class
End Namespace
