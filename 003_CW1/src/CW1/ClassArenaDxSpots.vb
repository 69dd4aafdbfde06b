Imports System.Threading

Namespace CW1
''' <summary>
''' The active DX spot markers shown in the lines view.
''' 
''' On our own band, every station currently on the frequency (calling CQ, or in a ghost
''' or user QSO) carries one spot, which keeps its first-seen time for as long as the
''' station stays on the frequency. The spots for the other bands are pushed in
''' wholesale (SetOtherBands). The user can add one more spot (their own) directly.
''' <see cref="Spots"/> is the composed read model the view bakes.
''' </summary>
Public NotInheritable Class ClassArenaDxSpots
    Private ReadOnly _lock As New Object()
    Private _spots As ArenaDxSpot() = Array.Empty(Of ArenaDxSpot)()   ' published map (read by the UI)

    ' Our own band's spots — derived by Update(): one spot per station on the
    ' frequency, keeping first-seen time (written under _lock).
    Private _bandSpots As ArenaDxSpot() = Array.Empty(Of ArenaDxSpot)()

    ' Other bands' spots — pushed in wholesale by SetOtherBands (written under _lock).
    Private _otherSpots As ArenaDxSpot() = Array.Empty(Of ArenaDxSpot)()

    ' The user's own manually-added spot.
    Private _ownSpot As ArenaDxSpot

    ''' <summary>The composed spots: our band's, then the user's own, then the other bands'.</summary>
    Public ReadOnly Property Spots As ArenaDxSpot()
        Get
            Return Volatile.Read(_spots)
        End Get
    End Property

    ' A station counts as on the frequency while it is calling CQ, or in a ghost or a
    ' user QSO; in any other state it carries no spot.
    Private Shared Function IsOnFrequency(st As ClassArenaBandStation) As Boolean
        Select Case st.State
            Case ArenaBandStationState.Cqing, ArenaBandStationState.GhostQso, ArenaBandStationState.UserQso
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Recomputes this band's spots from the band's live stations. A station that is
    ''' on the frequency yields one spot, stamped with its first-seen time (preserved
    ''' if already present). Once the station leaves the frequency it yields no spot
    ''' and the entry falls away. When nothing changed, nothing is rebuilt or published.
    ''' </summary>
    ''' <param name="band">The arena band; nothing happens when it is <c>Nothing</c>.</param>
    ''' <param name="nowUtc">The current UTC time, used as the first-seen stamp of a newly-seen station.</param>
    Public Sub Update(band As ClassArenaBand, nowUtc As Date)
        If band Is Nothing Then Return

        SyncLock _lock

            ' ---- 1. Snapshot the stations currently ON the frequency. ----------
            Dim stations As IReadOnlyList(Of ClassArenaBandStation) = band.Stations
            Dim prev As ArenaDxSpot() = _bandSpots

            ' Count-and-compare pre-pass: walk the on-frequency stations once checking
            ' each against the same index in the existing spot list; if anything
            ' differs (a frequency or identity change, or a dropout/arrival), rebuild.
            Dim onCount As Integer = 0
            Dim allMatch As Boolean = True
            For i As Integer = 0 To stations.Count - 1
                Dim st As ClassArenaBandStation = stations(i)
                If Not IsOnFrequency(st) Then Continue For
                If allMatch Then
                    ' A station past the end of the old list is an arrival. The length check also
                    ' keeps prev(onCount) in range.
                    If onCount >= prev.Length OrElse
                       prev(onCount).Hz <> st.FrequencyHz OrElse
                       Not String.Equals(prev(onCount).Callsign, st.Persona.Callsign, StringComparison.Ordinal) Then
                        allMatch = False
                    End If
                End If
                onCount += 1
            Next
            ' The comparison is by position, so the same stations in a new order still cause a
            ' rebuild. A change to SpotComment alone never republishes.
            If allMatch AndAlso onCount = prev.Length Then
                ' Every station re-asserts the same spot, so no rebuild and no
                ' publish is needed.
                Return
            End If

            ' ---- 2. Something on the band changed — re-commit the spot list. --------
            Dim list As New List(Of ArenaDxSpot)(onCount)
            For i As Integer = 0 To stations.Count - 1
                Dim st As ClassArenaBandStation = stations(i)
                If Not IsOnFrequency(st) Then Continue For

                Dim hz As Long = st.FrequencyHz
                Dim [call] As String = st.Persona.Callsign
                ' Find this station's existing spot (matched by exact callsign +
                ' frequency) and carry its first-seen time forward; otherwise stamp it now.
                Dim firstSeen As Date = nowUtc
                ' The match needs both callsign and frequency. A station that moves from 7030000
                ' to 7031000 Hz gets a fresh first-seen time of nowUtc.
                For Each idx As ArenaDxSpot In prev
                    If idx.Hz = hz AndAlso String.Equals(idx.Callsign, [call], StringComparison.Ordinal) Then
                        firstSeen = idx.SpottedUtc
                        Exit For
                    End If
                Next

                ' Band spots carry zero band and report values and are never marked as the user's
                ' own.
                list.Add(New ArenaDxSpot([call], hz, firstSeen, st.SpotComment, 0, 0, 0, False))
            Next

            _bandSpots = list.ToArray()
            Compose()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces the other-band spots wholesale with the given snapshot. Each new spot
    ''' is reconciled against the matching existing one by exact callsign + frequency,
    ''' preserving its first-seen time so its age keeps ticking. A list with the same
    ''' callsigns and frequencies in the same order publishes nothing.
    ''' </summary>
    ''' <param name="spots">The new other-band spots (or <c>Nothing</c> for an empty list).</param>
    Public Sub SetOtherBands(spots As IEnumerable(Of ArenaDxSpot))
        SyncLock _lock
            Dim prev As ArenaDxSpot() = _otherSpots

            ' Reconcile: carry every preserved spot's first-seen forward; only mutate
            ' if something changed.
            Dim list As New List(Of ArenaDxSpot)()
            ' Passing Nothing gives an empty list, which clears any other-band spots that were
            ' set.
            If spots IsNot Nothing Then
                ' If prev holds two spots with the same callsign and Hz, the first of them
                ' supplies the match.
                Dim byCallHz = prev.GroupBy(Function(s) (s.Callsign, s.Hz)).ToDictionary(Function(g) g.Key, Function(g) g.First())
                For Each ns As ArenaDxSpot In spots
                    Dim match As ArenaDxSpot = Nothing
                    If byCallHz.TryGetValue((ns.Callsign, ns.Hz), match) Then
                        ' Only the first-seen time is carried over. Comment, band and reports come
                        ' from the new snapshot.
                        list.Add(New ArenaDxSpot(ns.Callsign, ns.Hz, match.SpottedUtc, ns.Comment, ns.BandMeters, ns.ReportSnrDb, ns.ReportWpm, False))
                    Else
                        ' An unmatched spot keeps the SpottedUtc it arrived with.
                        list.Add(ns)
                    End If
                Next
            End If

            ' Skip if the reconcile produced an identical list.
            If list.Count = prev.Length AndAlso
                   list.Select(Function(s) (s.Callsign, s.Hz)).SequenceEqual(prev.Select(Function(s) (s.Callsign, s.Hz))) Then
                Return
            End If

            _otherSpots = list.ToArray()
            Compose()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sets the user's own DX spot (one — a new one replaces the old). The callsign is
    ''' stored trimmed and uppercased. Returns <c>True</c> if the spot changed (a new
    ''' one), <c>False</c> if the input was invalid or the spot was already there.
    ''' </summary>
    ''' <param name="callsign">The spotted station's callsign (must be non-empty).</param>
    ''' <param name="hz">The spot's ABSOLUTE frequency in Hz (must be positive).</param>
    ''' <param name="nowUtc">The spot's first-seen time (UTC).</param>
    Public Function SetOwn(callsign As String, hz As Long, nowUtc As Date, wpm As Integer, snrDb As Integer) As Boolean
        If String.IsNullOrWhiteSpace(callsign) OrElse hz <= 0 Then Return False
        SyncLock _lock
            Dim ex As ArenaDxSpot = _ownSpot
            ' The callsign comparison ignores case, so re-adding the same call at the same Hz
            ' returns False and keeps the original first-seen time.
            If ex IsNot Nothing AndAlso ex.Hz = hz AndAlso
               String.Equals(ex.Callsign, callsign.Trim(), StringComparison.OrdinalIgnoreCase) Then Return False
            ' The user's spot is stored with an empty comment and band zero, and it is flagged as
            ' the user's own.
            _ownSpot = New ArenaDxSpot(callsign.Trim().ToUpperInvariant(), hz, nowUtc, "", 0, snrDb, wpm, True)
            Compose()
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Clears the user's own spot. Returns <c>True</c> if it was set, <c>False</c> if it
    ''' was already clear.
    ''' </summary>
    Public Function ClearOwn() As Boolean
        SyncLock _lock
            If _ownSpot Is Nothing Then Return False
            _ownSpot = Nothing
            Compose()
            Return True
        End SyncLock
    End Function

    ''' <summary>The current own spot, or <c>Nothing</c> when the user has not added one.</summary>
    Public ReadOnly Property Own As ArenaDxSpot
        Get
            Return _ownSpot
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the composed <see cref="Spots"/> from the three sources and publishes it:
    ''' our band's first, then the user's own spot (if set), then the other bands'.
    ''' Caller must hold <c>_lock</c>.
    ''' </summary>
    Private Sub Compose()
        Dim own As ArenaDxSpot = _ownSpot
        Dim ownCount As Integer = If(own Is Nothing, 0, 1)

        ' VB gives the upper bound, not the length. With 3 band spots, an own spot and 2
        ' other-band spots, the bound is 5, so there are 6 slots. When all sources are empty, the
        ' bound is -1, which gives a zero-length array.
        Dim arr(_bandSpots.Length + ownCount + _otherSpots.Length - 1) As ArenaDxSpot
        _bandSpots.CopyTo(arr, 0)
        If own IsNot Nothing Then arr(_bandSpots.Length) = own
        _otherSpots.CopyTo(arr, _bandSpots.Length + ownCount)
        ' Readers never take _lock, so each publish hands over a new, fully built array and no
        ' published array is changed afterwards. A reader therefore sees either the old list or
        ' the new one, never a half-filled one.
        Volatile.Write(_spots, arr)
    End Sub

    ''' <summary>Drops every spot.</summary>
    Public Sub Clear()
        SyncLock _lock
            _ownSpot = Nothing
            _bandSpots = Array.Empty(Of ArenaDxSpot)()
            _otherSpots = Array.Empty(Of ArenaDxSpot)()
            ' This publishes the empty array directly, with the same result Compose would give
            ' once all three sources are empty.
            Volatile.Write(_spots, Array.Empty(Of ArenaDxSpot)())
        End SyncLock
    End Sub


    ''' <summary>A station heard keying on the band: the cluster spots it at its frequency (once per
    ''' call and frequency).</summary>
    Public Sub NoteHeard(callsign As String, hz As Long, keyed As Boolean)
        If Not keyed OrElse hz <= 0 OrElse String.IsNullOrWhiteSpace(callsign) Then Return
        SyncLock _lock
            For Each spot In _bandSpots
                If spot.Hz = hz AndAlso String.Equals(spot.Callsign, callsign, StringComparison.Ordinal) Then Return
            Next
            _bandSpots = _bandSpots.Where(Function(sp) Not String.Equals(sp.Callsign, callsign, StringComparison.Ordinal)).
                Concat({New ArenaDxSpot(callsign, hz, DateTime.UtcNow, "", 0, 0, 0, False)}).ToArray()
            Compose()
        End SyncLock
    End Sub

End Class
End Namespace
