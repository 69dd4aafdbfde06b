Namespace CW1
''' <summary>
''' The in-memory station set for one Training Arena: the stations that run CQ, search,
''' move between bands and go QRT.
'''
'''  * A station is in one place at a time: a state (Running, Searching, Qrt), a band and a
'''    frequency.
'''  * The per-band key (<see cref="ClassArenaStationSet.KeyFor"/>) is the bare callsign for a
'''    single operator, else CALL@homeBand, so a callsign can own a member on several bands.
'''  * Holds are leases with an expiry: an expired lease frees its member by itself, the next
'''    time the member is looked at.
'''
''' Single-lock; the <see cref="MemberMoved"/> events are raised after the lock is released.
''' </summary>
Friend NotInheritable Class ClassArenaStationSet

    ' ============================================================
    ' Tunables
    ' ============================================================

    ''' <summary>Default lifetime of a lease, in seconds.</summary>
    Friend Const DefaultGraceSeconds As Double = 30.0

    ' ============================================================
    ' State
    ' ============================================================

    Private ReadOnly _lock As New Object()
    Private ReadOnly _members As New List(Of ArenaStationMember)()
    ''' <summary>Per-BAND key → member (<see cref="ClassArenaStationSet.KeyFor"/>).</summary>
    Private ReadOnly _byKey As New Dictionary(Of String, ArenaStationMember)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Number of non-QRT members per callsign.</summary>
    Private ReadOnly _onAirByCall As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _rnd As Random
    Private ReadOnly _now As Func(Of DateTime)
    ''' <summary>Per band meters: [0] non-QRT members, [1] of which IARU HQ, [2] those
    ''' running, [3] of which IARU HQ.</summary>
    Private ReadOnly _countsOn As New Dictionary(Of Integer, Integer())()
    Private _joins As Integer
    Private _reuses As Integer
    Private _qrts As Integer

    ''' <summary>Raised, outside the set lock, for every member whose place changed.</summary>
    Friend Event MemberMoved(member As ArenaStationMember, fromPlace As ArenaMemberPlace, toPlace As ArenaMemberPlace)

    ''' <summary>True when new members reserve their persona's serial at <see cref="Join"/>.</summary>
    Friend ReadOnly LiveSerials As Boolean

    ' ============================================================
    ' Construction
    ' ============================================================

    Friend Sub New(Optional rnd As Random = Nothing, Optional now As Func(Of DateTime) = Nothing, Optional liveSerials As Boolean = False)
        _rnd = If(rnd, SharedRandom)
        ' All lease times and SinceUtc values come from this clock, which defaults to UTC now.
        _now = If(now, Function() DateTime.UtcNow)
        Me.LiveSerials = liveSerials
    End Sub

#Region "Read"

    ''' <summary>How many members this set holds.</summary>
    Friend ReadOnly Property Count As Integer
        Get
            SyncLock _lock
                Return _members.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>Lifetime joins, reuses and moves into QRT.</summary>
    Friend ReadOnly Property Stats As (Joins As Integer, Reuses As Integer, Qrts As Integer)
        Get
            SyncLock _lock
                Return (_joins, _reuses, _qrts)
            End SyncLock
        End Get
    End Property

    ''' <summary>A copy of the member list. Expired leases are resolved first, so no member
    ''' in the result still carries a lease that has run out.</summary>
    Friend Function Snapshot() As List(Of ArenaStationMember)
        ' Moves are collected under the lock and raised after it, so MemberMoved handlers never
        ' run while the lock is held.
        Dim moved As New List(Of (member As ArenaStationMember, fromPlace As ArenaMemberPlace, toPlace As ArenaMemberPlace))()
        Dim result As List(Of ArenaStationMember)
        SyncLock _lock
            Dim now = _now()
            For Each m In _members
                ResolveLease(m, now, moved)
            Next
            ' The list is new but the members are the live objects, so their state can change
            ' after this returns.
            result = _members.ToList()
        End SyncLock
        RaiseMoved(moved)
        Return result
    End Function

    ''' <summary>The HOME band a persona's member is keyed on: the given band for a multi
    ''' operator or a persona declaring more than one transmitter, else 0.</summary>
    Friend Shared Function HomeBandFor(persona As QsoPersona, bandMeters As Integer) As Integer
        If persona Is Nothing OrElse bandMeters <= 0 Then Return 0
        ' For example, a single operator with one transmitter on 40 m gets 0, while a multi
        ' operator on 40 m gets 40.
        If ClassIaruHqService.IsMultiOperator(persona.IaruHqText) OrElse persona.Transmitters > 1 Then Return bandMeters
        Return 0
    End Function

    ''' <summary>How many non-QRT members the callsign has.</summary>
    Friend Function OnAirWithCall(callsign As String) As Integer
        Dim key = If(callsign, "").Trim().ToUpperInvariant()
        SyncLock _lock
            Dim c As Integer
            Return If(_onAirByCall.TryGetValue(key, c), c, 0)
        End SyncLock
    End Function

    ''' <summary>True when the callsign (declaring 2 to 5 transmitters) already has at least as
    ''' many members on air as it declared transmitters; never for a QRT place. Caller holds
    ''' _lock.</summary>
    Private Function OverTransmitters(callsign As String, transmitters As Integer, place As ArenaMemberPlace) As Boolean
        ' Transmitters of 0, 1 or 6 and more impose no limit. A QRT target never adds to the
        ' on-air count.
        If transmitters <= 1 OrElse transmitters >= 6 OrElse place.State = ArenaMemberState.Qrt Then Return False
        Dim onAir As Integer
        ' The count covers all bands of the callsign. For example, with 2 transmitters and 2
        ' members on air, a third member is refused.
        Return _onAirByCall.TryGetValue(callsign, onAir) AndAlso onAir >= transmitters
    End Function

    ''' <summary>The set key of a callsign: bare when homeBandMeters is 0, else CALL@homeBand.</summary>
    Friend Shared Function KeyFor(callsign As String, homeBandMeters As Integer) As String
        Dim c = (If(callsign, "")).Trim().ToUpperInvariant()
        ' For example, " k1abc " with 20 gives "K1ABC@20", and with 0 or a negative band gives
        ' "K1ABC".
        Return If(homeBandMeters <= 0, c, $"{c}@{homeBandMeters}")
    End Function

    ''' <summary>The member keyed on the callsign at the given band, else the callsign's bare
    ''' (single-operator) member, else Nothing.</summary>
    Friend Function MemberOf(callsign As String, Optional bandMeters As Integer = 0) As ArenaStationMember
        If String.IsNullOrWhiteSpace(callsign) Then Return Nothing
        Dim m As ArenaStationMember = Nothing
        SyncLock _lock
            ' A single operator keyed bare is found whatever band is asked for.
            If bandMeters > 0 AndAlso _byKey.TryGetValue(KeyFor(callsign, bandMeters), m) Then Return m
            Return If(_byKey.TryGetValue(KeyFor(callsign, 0), m), m, Nothing)
        End SyncLock
    End Function

    ''' <summary>The band's counters: non-QRT members, of which IARU HQ, members on the air (running or
    ''' held), of which IARU HQ. All zero for a band with no counters yet.</summary>
    Friend Function HqCountsOn(meters As Integer) As (Population As Integer, IaruHq As Integer, OnAir As Integer, IaruHqOnAir As Integer)
        SyncLock _lock
            Dim r As Integer() = Nothing
            ' A band gets its counter array only when a member is first counted there.
            If Not _countsOn.TryGetValue(meters, r) Then Return (0, 0, 0, 0)
            ' A held member is on the air too, running or not.
            Dim now = _now()
            Dim held = _members.Where(Function(m) m.BandMeters = meters AndAlso m.State = ArenaMemberState.Searching AndAlso
                                                  m.CurrentLease IsNot Nothing AndAlso m.CurrentLease.IsLive(now)).ToList()
            Return (r(0), r(1), r(2) + held.Count, r(3) + held.Where(Function(m) m.IsIaruHq).Count())
        End SyncLock
    End Function

    ''' <summary>Is the member under <paramref name="key"/> held by a live lease or running?
    ''' Resolves the member's lease first (see <see cref="Snapshot"/>).</summary>
    Friend Function IsOnAir(key As String) As Boolean
        If String.IsNullOrWhiteSpace(key) Then Return False
        Dim moved As New List(Of (member As ArenaStationMember, fromPlace As ArenaMemberPlace, toPlace As ArenaMemberPlace))()
        Dim onAir As Boolean
        SyncLock _lock
            Dim m As ArenaStationMember = Nothing
            If _byKey.TryGetValue(key, m) Then
                ' The lease is resolved before the state is read. An expired Part lease can leave
                ' the member Running, and that new state is what is tested.
                onAir = ResolveLease(m, _now(), moved) OrElse m.State = ArenaMemberState.Running
            End If
        End SyncLock
        RaiseMoved(moved)
        Return onAir
    End Function

    ''' <summary>Is this member held by a live lease?</summary>
    Friend Function IsHeld(member As ArenaStationMember) As Boolean
        If member Is Nothing Then Return False
        Dim moved As New List(Of (member As ArenaStationMember, fromPlace As ArenaMemberPlace, toPlace As ArenaMemberPlace))()
        Dim held As Boolean
        SyncLock _lock
            held = ResolveLease(member, _now(), moved)
        End SyncLock
        RaiseMoved(moved)
        Return held
    End Function

#End Region

#Region "Take"

    ''' <summary>Leases ONE free member of the given band in <paramref name="fromState"/>:
    ''' collects the unheld members there, filters them by <paramref name="eligible"/>, and
    ''' tries up to <paramref name="tries"/> of them in random order. With
    ''' <paramref name="reuseScale"/> > 0 the take only goes ahead with probability
    ''' N/(N+reuseScale) over the N eligible members. A candidate is taken with the probability
    ''' <paramref name="accept"/> gives for its persona. The lease runs out after
    ''' <paramref name="graceSeconds"/> (see <see cref="ResolveLease"/>).</summary>
    Friend Function Take(meters As Integer, role As ArenaSetRole, fromState As ArenaMemberState,
                ByVal eligible As Func(Of ArenaStationMember, Boolean),
                ByVal accept As Func(Of QsoPersona, Double),
                tries As Integer, reuseScale As Integer,
                Optional graceSeconds As Double = DefaultGraceSeconds) As ArenaSetLease

        Dim pool As New List(Of ArenaStationMember)()
        Dim moved As New List(Of (member As ArenaStationMember, fromPlace As ArenaMemberPlace, toPlace As ArenaMemberPlace))()
        Dim picked As List(Of ArenaStationMember)
        Dim free As Integer
        SyncLock _lock
            ' Resolving a lease may move the member, so band and state are checked again after it.
            Dim now = _now()
            ' The first band and state test keeps members elsewhere from having their leases
            ' resolved by this call. The second test catches members that moved when their lease
            ' ended.
            For Each m In _members
                If m.BandMeters = meters AndAlso m.State = fromState AndAlso
                        Not ResolveLease(m, now, moved) AndAlso
                        m.BandMeters = meters AndAlso m.State = fromState Then pool.Add(m)
            Next
        End SyncLock
        RaiseMoved(moved)
        ' eligible and accept run outside the lock on a list that may already be stale. TryLease
        ' checks the lease, band and state again, so a candidate that changed meanwhile just
        ' yields Nothing.
        picked = If(eligible Is Nothing, pool, pool.Where(eligible).ToList())
        free = picked.Count
        If free = 0 Then Return Nothing
        ' One chance of a take per call: N free stations of an N+K pool.
        If reuseScale > 0 AndAlso _rnd.NextDouble() >= CDbl(free) / (free + reuseScale) Then Return Nothing
        ' At least one try and at most one per eligible member. For example, tries 0 with 5 free
        ' gives 1 try, and tries 10 with 3 free gives 3.
        For i = 0 To Math.Min(Math.Max(1, tries), free) - 1
            Dim j = i + _rnd.Next(free - i)                   ' partial Fisher–Yates
            Dim m = picked(j) : picked(j) = picked(i) : picked(i) = m
            ' The acceptance roll is the candidate's own.
            If accept Is Nothing OrElse Not (_rnd.NextDouble() >= accept(m.Persona)) Then
                Dim lease = TryLease(m, role, meters, fromState, graceSeconds)
                If lease IsNot Nothing Then
                    ' TryLease took and released its own lock, so the counter needs the lock
                    ' again.
                    SyncLock _lock : _reuses += 1 : End SyncLock
                    Return lease
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>A draw that only picks: one free member of the band in
    ''' <paramref name="fromState"/> whose call the path filter <paramref name="admitted"/>
    ''' accepts (held members excluded). Its lease comes back released, the member free
    ''' where it is.</summary>
    Friend Function Take(meters As Integer, role As ArenaSetRole, fromState As ArenaMemberState,
                         admitted As Func(Of String, Boolean)) As ArenaSetLease
        Dim lease = Take(meters, role, fromState,
                         If(admitted Is Nothing, Nothing, Function(m As ArenaStationMember) admitted(m.Callsign)),
                         Nothing, 12, 0)
        If lease IsNot Nothing Then Release(lease, lease.Member.Place)
        Return lease
    End Function

    ''' <summary>Leases a member when it is unheld and still on <paramref name="meters"/> in
    ''' <paramref name="fromState"/>; a Part lease also puts the member into Running. Nothing
    ''' for a held member or one that moved meanwhile.</summary>
    Friend Function TryLease(member As ArenaStationMember, role As ArenaSetRole, meters As Integer,
                fromState As ArenaMemberState, Optional graceSeconds As Double = DefaultGraceSeconds) As ArenaSetLease
        If member Is Nothing Then Return Nothing
        Dim moved As New List(Of (member As ArenaStationMember, fromPlace As ArenaMemberPlace, toPlace As ArenaMemberPlace))()
        Dim lease As ArenaSetLease = Nothing
        SyncLock _lock
            Dim now = _now()
            If Not ResolveLease(member, now, moved) AndAlso
                    member.BandMeters = meters AndAlso member.State = fromState Then
                lease = New ArenaSetLease(member, role, meters, now, graceSeconds)
                member.CurrentLease = lease
                ' Set right after the lease, while still under the lock.
                member.BackToOwnSpeed()
                ' A Part lease puts the member straight into Running.
                If role = ArenaSetRole.Part AndAlso member.State <> ArenaMemberState.Running Then
                    ' Same bracket as in ApplyPlace. The -1 removes the member from the searching
                    ' counters, and the +1 after the state change adds it to the running counters.
                    Dim prev = member.Place
                    CountPlace(member, -1)
                    member.State = ArenaMemberState.Running : member.SinceUtc = now
                    CountPlace(member, 1)
                    moved.Add((member, prev, member.Place))
                End If
            End If
        End SyncLock
        RaiseMoved(moved)
        Return lease
    End Function

#End Region

#Region "Place transitions"

    ''' <summary>Adopts the member a callsign already has under its key (moving it to
    ''' <paramref name="place"/>) or creates a member at the place (<paramref name="activator"/>
    ''' flags an activator). With a <paramref name="role"/> the member is returned with a new
    ''' lease. (Nothing, Nothing) when the existing member is held, when a new member would
    ''' exceed the declared transmitters, or when the existing member fails
    ''' <paramref name="compatible"/> or cannot be moved.</summary>
    Friend Function Join(persona As QsoPersona, place As ArenaMemberPlace, role As ArenaSetRole?,
                Optional compatible As Func(Of ArenaStationMember, Boolean) = Nothing,
                Optional graceSeconds As Double = DefaultGraceSeconds,
                Optional activator As Boolean = False) As (member As ArenaStationMember, lease As ArenaSetLease)
        If persona Is Nothing OrElse String.IsNullOrWhiteSpace(persona.Callsign) Then Return (Nothing, Nothing)
        Dim moved As New List(Of (member As ArenaStationMember, fromPlace As ArenaMemberPlace, toPlace As ArenaMemberPlace))()
        Dim result = (member:=DirectCast(Nothing, ArenaStationMember), lease:=DirectCast(Nothing, ArenaSetLease))
        Dim adopt As ArenaStationMember = Nothing
        ' The key depends on the target band only for multi operator or multi transmitter
        ' personas. For example, K1ABC in such a persona joining on 20 m is keyed K1ABC@20.
        Dim key = KeyFor(persona.Callsign, HomeBandFor(persona, place.BandMeters))
        SyncLock _lock
            Dim now = _now()
            If _byKey.TryGetValue(key, adopt) Then
                ' A held member is not adopted.
                If ResolveLease(adopt, now, moved) Then
                    adopt = Nothing
                Else
                    result = (adopt, Nothing)
                End If
            ElseIf OverTransmitters(persona.Callsign.Trim().ToUpperInvariant(), persona.Transmitters, place) Then
                ' No new member past the declared transmitters.
                adopt = Nothing
            Else
                ' No member under this key yet: create one.
                Dim m = New ArenaStationMember(persona, place, now, _rnd) With {.Activator = activator}
                persona.SetMember = m
                If LiveSerials Then persona.SerialGiven = 1  ' named: reserve the run's serial
                ' The member must be in both _members and _byKey, and CountPlace must follow so
                ' the counters include it.
                _members.Add(m) : _byKey(m.Key) = m
                CountPlace(m, 1)
                _joins += 1
                ' A new member gets a lease only when a role is given.
                Dim l = If(role.HasValue, New ArenaSetLease(m, role.Value, place.BandMeters, now, graceSeconds), Nothing)
                If l IsNot Nothing Then m.CurrentLease = l
                result = (m, l)
                adopt = Nothing
            End If
        End SyncLock
        RaiseMoved(moved)

        If adopt Is Nothing Then Return result                            ' fresh member, or the seat held off

        ' Adopting the existing member: the caller's filter decides first, then the member is
        ' moved when it is still unheld and, coming out of QRT, stays within its transmitters.
        If compatible IsNot Nothing AndAlso Not compatible(adopt) Then Return (Nothing, Nothing)
        Dim reused As ArenaSetLease = Nothing
        Dim gotIt As Boolean = False
        ' The first phase's moves were already raised at the RaiseMoved call above. Without
        ' clearing, they would be raised a second time.
        moved.Clear()
        SyncLock _lock
            Dim now = _now()
            ' compatible ran outside the lock, so the member may have been leased or moved since
            ' the first check. Both the lease and the transmitter limit are checked again here.
            ' A running member keeps its run: it is not drawn into a role off it.
            If Not ResolveLease(adopt, now, moved) AndAlso
                    Not (role.HasValue AndAlso adopt.State = ArenaMemberState.Running AndAlso place.State <> ArenaMemberState.Running) AndAlso
                    (adopt.State <> ArenaMemberState.Qrt OrElse
                      Not OverTransmitters(adopt.Callsign, adopt.Transmitters, place)) Then
                Dim previous = adopt.Place
                ApplyPlace(adopt, place, now)
                ' Recorded even when the new place equals the old one, so MemberMoved can fire
                ' with equal from and to places.
                moved.Add((adopt, previous, adopt.Place))
                If role IsNot Nothing Then
                    reused = New ArenaSetLease(adopt, role.Value, place.BandMeters, now, graceSeconds)
                    adopt.CurrentLease = reused
                End If
                adopt.BackToOwnSpeed()
                _reuses += 1
                gotIt = True
            End If
        End SyncLock
        RaiseMoved(moved)
        ' Nothing converts to the tuple (Nothing, Nothing).
        Return If(gotIt, CType((adopt, reused), (member As ArenaStationMember, lease As ArenaSetLease)), Nothing)
    End Function

    ''' <summary>Sets a member's frequency under the set lock.</summary>
    Friend Sub SetRunFrequency(member As ArenaStationMember, hz As Long)
        If member Is Nothing Then Return
        SyncLock _lock
            ' Frequency does not enter any counter, and no MemberMoved is raised for this change.
            member.FrequencyHz = hz
        End SyncLock
    End Sub

    ''' <summary>Hands a lease back before it expires, optionally with the member's next place.
    ''' Without one, a Part member keeps running on <paramref name="holderHz"/> (0 = the
    ''' holder's or its own frequency) and any other member goes searching (see
    ''' <see cref="EndLease"/>).</summary>
    Friend Sub Release(lease As ArenaSetLease,
                Optional ByVal nextPlace As ArenaMemberPlace? = Nothing, Optional holderHz As Long = 0)
        If lease Is Nothing Then Return
        ' EndLease uses the lease's NextPlace in preference to the Part and Searching defaults.
        If nextPlace.HasValue Then lease.NextPlace = nextPlace
        Dim moved As New List(Of (member As ArenaStationMember, fromPlace As ArenaMemberPlace, toPlace As ArenaMemberPlace))()
        SyncLock _lock
            EndLease(lease, _now(), moved, holderHz)
        End SyncLock
        RaiseMoved(moved)
    End Sub

    ''' <summary>Releases every unreleased lease in the given roles on a band. Returns how many
    ''' leases were released.</summary>
    Friend Function ReleaseRoles(meters As Integer, ParamArray roles() As ArenaSetRole) As Integer
        Dim moved As New List(Of (member As ArenaStationMember, fromPlace As ArenaMemberPlace, toPlace As ArenaMemberPlace))()
        Dim n As Integer
        SyncLock _lock
            Dim now = _now()
            For Each m In _members
                Dim ls = m.CurrentLease
                ' Leases already released are skipped, so each lease is counted at most once.
                If ls IsNot Nothing AndAlso Not ls.IsReleased AndAlso
                        ls.BandMeters = meters AndAlso roles.Contains(ls.Role) Then
                    EndLease(ls, now, moved, 0)
                    n += 1
                End If
            Next
        End SyncLock
        RaiseMoved(moved)
        Return n
    End Function

    ''' <summary>Moves an unheld member to <paramref name="place"/>. A QRT member whose call is
    ''' already at its declared transmitters stays put. Returns whether the member moved.</summary>
    Friend Function MoveFree(member As ArenaStationMember, place As ArenaMemberPlace) As Boolean
        If member Is Nothing Then Return False
        Dim moved As New List(Of (member As ArenaStationMember, fromPlace As ArenaMemberPlace, toPlace As ArenaMemberPlace))()
        Dim hasMoved As Boolean
        SyncLock _lock
            Dim now = _now()
            hasMoved = Not ResolveLease(member, now, moved) AndAlso
                    (member.State <> ArenaMemberState.Qrt OrElse
                      Not OverTransmitters(member.Callsign, member.Transmitters, place))
            If hasMoved Then
                Dim prev = member.Place
                ApplyPlace(member, place, now)
                moved.Add((member, prev, member.Place))
            End If
        End SyncLock
        RaiseMoved(moved)
        Return hasMoved
    End Function

    ''' <summary>Adds <paramref name="n"/> QSOs to the member (see
    ''' <see cref="ArenaStationMember.AddQsos"/>); with <paramref name="liveSerial"/> the
    ''' persona's <c>SerialGiven</c> follows the member's count.</summary>
    Friend Sub CountQso(member As ArenaStationMember, Optional n As Integer = 1, Optional liveSerial As Boolean = False)
        ' A zero or negative n changes nothing.
        If member Is Nothing OrElse n <= 0 Then Return
        Dim given = member.AddQsos(n)
        ' The persona's next serial is one past the value AddQsos returns, so 5 gives 6.
        If liveSerial AndAlso member.Persona IsNot Nothing Then member.Persona.SerialGiven = given + 1
    End Sub

    ''' <summary>The unheld members of a band in <paramref name="state"/>, leases resolved.</summary>
    Friend Function FreeOn(meters As Integer, state As ArenaMemberState) As List(Of ArenaStationMember)
        Dim moved As New List(Of (member As ArenaStationMember, fromPlace As ArenaMemberPlace, toPlace As ArenaMemberPlace))()
        Dim pool As New List(Of ArenaStationMember)()
        SyncLock _lock
            Dim now = _now()
            For Each m In _members
                If m.BandMeters = meters AndAlso m.State = state AndAlso
                        Not ResolveLease(m, now, moved) AndAlso
                        m.BandMeters = meters AndAlso m.State = state Then pool.Add(m)
            Next
        End SyncLock
        RaiseMoved(moved)
        Return pool
    End Function

    ''' <summary>The members working QSOs now: on the air, running, with QSOs made.</summary>
    Friend Function AllActiveQsos() As List(Of ArenaStationMember)
        SyncLock _lock
            Return _members.Where(Function(m) m.State = ArenaMemberState.Running AndAlso m.QsoCount > 0).ToList()
        End SyncLock
    End Function

    ''' <summary>The members running on a band, held or not.</summary>
    Friend Function RunningOn(meters As Integer) As List(Of ArenaStationMember)
        SyncLock _lock
            ' No leases are resolved here, so members whose lease has expired are listed as they
            ' stand.
            Return _members.Where(Function(m) m.State = ArenaMemberState.Running AndAlso m.BandMeters = meters).ToList()
        End SyncLock
    End Function

    ''' <summary>True while the member's lease is live; an expired lease is ended here.
    ''' Caller holds _lock.</summary>
    Private Function ResolveLease(m As ArenaStationMember, now As DateTime, moved As List(Of (member As ArenaStationMember, fromPlace As ArenaMemberPlace, toPlace As ArenaMemberPlace))) As Boolean
        Dim l = m.CurrentLease
        If l Is Nothing Then Return False
        If l.IsLive(now) Then Return True
        ' An expired lease ends with holderHz 0, so it falls back to the holder's or the member's
        ' frequency.
        EndLease(l, now, moved, 0)
        Return False
    End Function

    ''' <summary>Marks a lease released and, when it is still the member's current lease, moves
    ''' the member to its resting place. Caller holds _lock.</summary>
    Private Sub EndLease(lease As ArenaSetLease, now As DateTime, moved As List(Of (member As ArenaStationMember, fromPlace As ArenaMemberPlace, toPlace As ArenaMemberPlace)), holderHz As Long)
        lease.MarkReleased()
        Dim m = lease.Member
        ' A lease that is no longer the member's current one is only marked released. The member
        ' keeps its place and its newer lease, so releasing a stale lease changes nothing else.
        If m.CurrentLease IsNot lease Then Return
        m.CurrentLease = Nothing
        Dim prev = m.Place

        ' The resting place: the lease's next place when given; a Part member keeps running on
        ' the holder frequency (given, else the holding band station's, else its own); any other
        ' member goes searching on the lease's band.
        Dim rest As ArenaMemberPlace
        If lease.NextPlace IsNot Nothing Then
            rest = lease.NextPlace.Value
        ElseIf lease.Role = ArenaSetRole.Part Then
            ' Frequency order: holderHz when positive, else the holder's frequency when the holder
            ' is a ClassArenaBandStation, else the member's own. For example, holderHz 0 with the
            ' holder on 14025000 gives 14025000.
            Dim hz = If(holderHz > 0, holderHz, m.FrequencyHz)
            Dim holder = TryCast(lease.Holder, ClassArenaBandStation)
            If holder IsNot Nothing AndAlso holderHz <= 0 Then hz = holder.FrequencyHz
            rest = New ArenaMemberPlace(ArenaMemberState.Running, lease.BandMeters, hz)
        Else
            ' Searching members carry frequency 0.
            rest = New ArenaMemberPlace(ArenaMemberState.Searching, lease.BandMeters, 0L)
        End If
        ApplyPlace(m, rest, now)
        moved.Add((m, prev, m.Place))
    End Sub

#End Region

#Region "Place machinery"

    ''' <summary>Moves a member to a place, keeping the counters in step; a move into QRT is
    ''' counted, and a change of state or band restarts <c>SinceUtc</c>. Caller holds
    ''' _lock.</summary>
    Private Sub ApplyPlace(m As ArenaStationMember, place As ArenaMemberPlace, now As DateTime)
        ' Only a move from a non-QRT state into QRT is counted. QRT to QRT adds nothing.
        If place.State = ArenaMemberState.Qrt AndAlso m.State <> ArenaMemberState.Qrt Then _qrts += 1
        ' A frequency change alone keeps SinceUtc.
        If m.State <> place.State OrElse m.BandMeters <> place.BandMeters Then m.SinceUtc = now
        ' Take the member off the counters before changing its place and add it back after.
        ' CountPlace reads the member's current state and band, so both calls must bracket the
        ' change or the wrong band and state counters drift.
        CountPlace(m, -1)
        m.State = place.State : m.BandMeters = place.BandMeters : m.FrequencyHz = place.FrequencyHz
        CountPlace(m, 1)
    End Sub

    ''' <summary>Adds <paramref name="delta"/> for a non-QRT member to its call's count and to
    ''' its band's counters. Caller holds _lock.</summary>
    Private Sub CountPlace(m As ArenaStationMember, delta As Integer)
        ' QRT members are never counted. Moving out of QRT therefore only adds, and moving into
        ' QRT only subtracts.
        If m.State = ArenaMemberState.Qrt Then Return
        Dim t As Integer
        _onAirByCall.TryGetValue(m.Callsign, t)
        ' Entries that drop to zero stay in the dictionary, and OnAirWithCall returns 0 for them
        ' as for absent calls.
        _onAirByCall(m.Callsign) = t + delta
        Dim r As Integer() = Nothing
        If Not _countsOn.TryGetValue(m.BandMeters, r) Then
            ' Indexes 0 to 3: non-QRT, IARU HQ non-QRT, running, IARU HQ running.
            r = New Integer(3) {}
            _countsOn(m.BandMeters) = r
        End If
        r(0) += delta
        If m.IsIaruHq Then r(1) += delta
        ' Running members are also counted as on air.
        If m.State = ArenaMemberState.Running Then
            r(2) += delta
            If m.IsIaruHq Then r(3) += delta
        End If
    End Sub

    Private Sub RaiseMoved(moved As List(Of (member As ArenaStationMember, fromPlace As ArenaMemberPlace, toPlace As ArenaMemberPlace)))
        For Each mv In moved
            RaiseEvent MemberMoved(mv.member, mv.fromPlace, mv.toPlace)
        Next
    End Sub

#End Region


    ''' <summary>A band station left the band: the member it held is free again at its frequency.</summary>
    Friend Sub OnStationLeft(station As ClassArenaBandStation)
        Dim lease = station?.SetLease
        If lease Is Nothing Then Return
        ' A runner taken off the band (a band change) runs on there; one that left its frequency
        ' has its next place on the lease.
        Dim rest As ArenaMemberPlace? = Nothing
        If lease.NextPlace Is Nothing AndAlso lease.Role = ArenaSetRole.Runner AndAlso station.FrequencyHz > 0 Then _
            rest = New ArenaMemberPlace(ArenaMemberState.Running, lease.BandMeters, station.FrequencyHz)
        Release(lease, rest, station.FrequencyHz)
    End Sub

End Class
End Namespace
