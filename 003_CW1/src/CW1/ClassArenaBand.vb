Imports System.Threading

Namespace CW1

''' <summary>
''' One band of the arena: the segment it covers and the stations on it. Places new stations at
''' the minimum spacing, keeps the user's marked run frequency clear, finds free spots and keys a
''' station's over. Also the arena's Morse timing (spans and durations at a speed).
''' </summary>
Public Class ClassArenaBand

    ''' <summary>The closest two stations are placed to each other.</summary>
    Public Const MinSpacingHz As Integer = 250
    ''' <summary>How far around the kept-clear run frequency no station is placed.</summary>
    Public Const KeepClearDistanceHz As Integer = 700

    ' Stations on 60 kHz at each Activity 1..9.
    Private Shared ReadOnly CountByActivity As Integer() = {18, 32, 48, 68, 90, 112, 134, 157, 180}

    Private ReadOnly _rnd As Random
    Private ReadOnly _lock As New Object()
    Private _stations As New List(Of ClassArenaBandStation)()
    Private _segment As ClassArenaBandPlan.BandEntry

    Public Event StationRemoved(station As ClassArenaBandStation)
    Public Event StationTransmitting(station As ClassArenaBandStation, callSign As String, keyed As Boolean)

    Public Sub New(rnd As Random, Optional segment As ClassArenaBandPlan.BandEntry = Nothing)
        _rnd = If(rnd, New Random())
        _segment = If(segment, ClassArenaBandPlan.Band20)
    End Sub

    Public ReadOnly Property Segment As ClassArenaBandPlan.BandEntry
        Get
            Return _segment
        End Get
    End Property

    ''' <summary>The user's marked run frequency that stations keep clear of; 0 for none.</summary>
    Public Property KeepClearHz As Long

    ''' <summary>The band's noise level in S-units (S1 on a quiet band).</summary>
    Public Property NoiseSUnits As Double = 1.0

    Public ReadOnly Property Count As Integer
        Get
            SyncLock _lock
                Return _stations.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>A snapshot of the stations, in the order they joined.</summary>
    Public ReadOnly Property Stations As ClassArenaBandStation()
        Get
            SyncLock _lock
                Return _stations.ToArray()
            End SyncLock
        End Get
    End Property

    ''' <summary>How full the band is: 1 when every minimum-spacing slot holds a station.</summary>
    Public ReadOnly Property FillRatio As Double
        Get
            Return Math.Min(1.0, Count * MinSpacingHz / CDbl(Math.Max(1L, _segment.WidthHz)))
        End Get
    End Property

    Public Shared Function StationCountFor(activity As Integer) As Integer
        Return CountByActivity(Math.Max(1, Math.Min(9, activity)) - 1)
    End Function

    Public Sub Add(station As ClassArenaBandStation)
        If station Is Nothing Then Return
        SyncLock _lock
            If Not _stations.Contains(station) Then _stations.Add(station)
        End SyncLock
    End Sub

    Public Sub Remove(station As ClassArenaBandStation)
        Dim removed As Boolean
        SyncLock _lock
            removed = _stations.Remove(station)
        End SyncLock
        If removed Then RaiseEvent StationRemoved(station)
    End Sub

    ''' <summary>Moves the band to another segment: every station leaves, nothing is kept clear.</summary>
    Public Sub ChangeSegment(segment As ClassArenaBandPlan.BandEntry)
        Dim gone As List(Of ClassArenaBandStation)
        SyncLock _lock
            gone = _stations
            _stations = New List(Of ClassArenaBandStation)()
            _segment = If(segment, _segment)
            KeepClearHz = 0
        End SyncLock
        For Each st In gone
            RaiseEvent StationRemoved(st)
        Next
    End Sub

    Public Function IsKeptClear(hz As Long) As Boolean
        Dim mark = KeepClearHz
        Return mark > 0 AndAlso Math.Abs(hz - mark) <= KeepClearDistanceHz
    End Function

    ''' <summary>No station within clearanceHz of hz.</summary>
    Public Function IsFree(hz As Long, clearanceHz As Integer) As Boolean
        Return Not Stations.Any(Function(s) Math.Abs(s.FrequencyHz - hz) < clearanceHz)
    End Function

    Public Function StationsWithin(hz As Long, windowHz As Integer) As List(Of ClassArenaBandStation)
        Return Stations.Where(Function(s) Math.Abs(s.FrequencyHz - hz) <= windowHz).ToList()
    End Function

    ''' <summary>The station closest to hz within windowHz, or Nothing.</summary>
    Public Function NearestStation(hz As Long, windowHz As Integer) As ClassArenaBandStation
        Return StationsWithin(hz, windowHz).OrderBy(Function(s) Math.Abs(s.FrequencyHz - hz)).FirstOrDefault()
    End Function

    ''' <summary>Whether one of the band's stations runs this operator.</summary>
    Public Function IsInSet(op As ClassQsoSimOperator) As Boolean
        Return op IsNot Nothing AndAlso Stations.Any(Function(s) s.Op Is op)
    End Function

    ''' <summary>The frequency a station is heard on.</summary>
    Public Function RxHzOf(station As ClassArenaBandStation) As Long
        Return If(station Is Nothing, 0L, station.FrequencyHz)
    End Function

    ''' <summary>A free spot, clearanceHz from every station and off the kept-clear window: near
    ''' nearHz (a QSY of a few kHz) when it is set, else anywhere in the segment. Nothing when the
    ''' band has no room.</summary>
    Public Function FindFreeSpot(clearanceHz As Integer, nearHz As Long) As Long?
        Dim lo = _segment.StartHz + MinSpacingHz
        Dim hi = _segment.EndHz - MinSpacingHz
        For attempt = 1 To 200
            Dim hz As Long
            If nearHz > 0 Then
                Dim offset = _rnd.Next(1, 17) * 250L * If(_rnd.Next(2) = 0, -1, 1)
                hz = nearHz + offset
            Else
                hz = lo + CLng(_rnd.NextDouble() * (hi - lo))
            End If
            If hz >= lo AndAlso hz <= hi AndAlso IsFree(hz, clearanceHz) AndAlso Not IsKeptClear(hz) Then Return hz
        Next
        Return Nothing
    End Function

    ''' <summary>Where a new station goes: a free spot at the minimum spacing; spread evenly over the
    ''' segment for sparse QSO-style bands and pile-ups.</summary>
    Public Function PickFrequencyForNewStation(spread As Boolean) As Long
        If spread Then
            ' The widest gap between neighbours (segment edges included) takes the station, near its middle.
            Dim edges As New List(Of Long) From {_segment.StartHz}
            edges.AddRange(Stations.Select(Function(s) s.FrequencyHz).OrderBy(Function(f) f))
            edges.Add(_segment.EndHz)
            Dim best = 0
            For i = 1 To edges.Count - 1
                If edges(i) - edges(i - 1) > edges(best + 1) - edges(best) Then best = i - 1
            Next
            Dim gap = edges(best + 1) - edges(best)
            Dim hz = edges(best) + gap \ 2 + CLng((_rnd.NextDouble() - 0.5) * gap * 0.3)
            If Not IsKeptClear(hz) Then Return hz
        End If
        Dim spot = FindFreeSpot(MinSpacingHz, 0L)
        If spot.HasValue Then Return spot.Value
        ' A full band: scan for the first slot that still fits.
        Dim scanHz = _segment.StartHz + MinSpacingHz
        While scanHz < _segment.EndHz
            If IsFree(scanHz, MinSpacingHz) AndAlso Not IsKeptClear(scanHz) Then Return scanHz
            scanHz += 50
        End While
        Return _segment.StartHz + CLng(_rnd.NextDouble() * _segment.WidthHz)
    End Function

    Public Sub RaiseTransmitting(station As ClassArenaBandStation, text As String, keyed As Boolean)
        RaiseEvent StationTransmitting(station, If(station?.Persona?.Callsign, ""), keyed)
    End Sub

    ''' <summary>Keys one over of a station: it transmits for the over's Morse duration.</summary>
    Public Async Function PlayStation(station As ClassArenaBandStation, text As String) As Task(Of Boolean)
        If station Is Nothing OrElse String.IsNullOrWhiteSpace(text) Then Return False
        station.KeySpans = MorseKeySpans(text, station.Persona.Wpm)
        station.OverStartedUtc = DateTime.UtcNow
        station.IsTransmitting = True
        RaiseTransmitting(station, text, True)
        Try
            Await Task.Delay(MorseDurationMs(text, station.Persona.Wpm))
        Finally
            station.IsTransmitting = False
            station.LastOverEndedUtc = DateTime.UtcNow
            RaiseTransmitting(station, text, False)
        End Try
        Return True
    End Function

#Region "Morse timing"

    Private Shared ReadOnly Codes As New Dictionary(Of Char, String) From {
        {"A"c, ".-"}, {"B"c, "-..."}, {"C"c, "-.-."}, {"D"c, "-.."}, {"E"c, "."}, {"F"c, "..-."},
        {"G"c, "--."}, {"H"c, "...."}, {"I"c, ".."}, {"J"c, ".---"}, {"K"c, "-.-"}, {"L"c, ".-.."},
        {"M"c, "--"}, {"N"c, "-."}, {"O"c, "---"}, {"P"c, ".--."}, {"Q"c, "--.-"}, {"R"c, ".-."},
        {"S"c, "..."}, {"T"c, "-"}, {"U"c, "..-"}, {"V"c, "...-"}, {"W"c, ".--"}, {"X"c, "-..-"},
        {"Y"c, "-.--"}, {"Z"c, "--.."}, {"0"c, "-----"}, {"1"c, ".----"}, {"2"c, "..---"},
        {"3"c, "...--"}, {"4"c, "....-"}, {"5"c, "....."}, {"6"c, "-...."}, {"7"c, "--..."},
        {"8"c, "---.."}, {"9"c, "----."}, {"/"c, "-..-."}, {"?"c, "..--.."}, {"="c, "-...-"},
        {"."c, ".-.-.-"}, {","c, "--..--"}, {"+"c, ".-.-."}, {"-"c, "-....-"}}

    ''' <summary>The key-down spans (ms from the over's start) of text at wpm: a dit is 1200/wpm ms,
    ''' a dah three, one unit between elements, three between letters, seven between words.</summary>
    Public Shared Function MorseKeySpans(text As String, wpm As Integer) As IReadOnlyList(Of (StartMs As Integer, EndMs As Integer))
        Dim unit = 1200.0 / Math.Max(1, wpm)
        Dim spans As New List(Of (StartMs As Integer, EndMs As Integer))()
        Dim t = 0.0
        Dim pendingGap = 0
        ' Keying markup is no sound; each blank is a word gap of its own, as the voices key it.
        Dim keyed = System.Text.RegularExpressions.Regex.Replace(If(text, ""), "\{[^}]*\}|\[[^\]]*\]", "")
        For Each ch In keyed.ToUpperInvariant()
            If ch = " "c Then
                If spans.Count > 0 Then pendingGap += 7
                Continue For
            End If
            Dim code As String = Nothing
            If Not Codes.TryGetValue(ch, code) Then Continue For
            If spans.Count > 0 Then t += unit * Math.Max(pendingGap, 3)
            pendingGap = 0
            For i = 0 To code.Length - 1
                If i > 0 Then t += unit
                Dim len = If(code(i) = "-"c, 3, 1) * unit
                spans.Add((CInt(Math.Round(t)), CInt(Math.Round(t + len))))
                t += len
            Next
        Next
        Return spans
    End Function

    ''' <summary>The over's length in ms, without a trailing gap.</summary>
    Public Shared Function MorseDurationMs(text As String, wpm As Integer) As Integer
        Dim spans = MorseKeySpans(text, wpm)
        Return If(spans.Count = 0, 0, spans(spans.Count - 1).EndMs)
    End Function

    ''' <summary>Whether an over that started at overStartedUtc has the key down at nowUtc.</summary>
    Public Shared Function IsKeyedAt(spans As IReadOnlyList(Of (StartMs As Integer, EndMs As Integer)), overStartedUtc As Date, nowUtc As Date) As Boolean
        If spans Is Nothing OrElse spans.Count = 0 OrElse overStartedUtc = Date.MinValue Then Return False
        Dim ms = (nowUtc - overStartedUtc).TotalMilliseconds
        For Each s In spans
            If ms < s.StartMs Then Return False
            If ms < s.EndMs Then Return True
        Next
        Return False
    End Function

#End Region

End Class

End Namespace
