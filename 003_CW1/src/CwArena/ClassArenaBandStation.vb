' Simulates one persistent CW station on a shared band, driven by a background loop that moves
' between the states CQing, moving (listen, QRL?, listen), user QSO and ghost QSO. After a CQ, or
' right after a finished QSO, the loop may roll a pile-up of ghost callers. PileAsync keys those
' callers concurrently, lets the user offer a call while the pile is open, and picks one caller
' with a clarity model built from amplitude, filter offset and time overlap. It then works that
' caller, hands the station to the user, or asks again. Other threads talk to the station through
' volatile or interlocked fields (state, frequency, pile flag, offered call, interjection) and
' request methods, and the band context supplies every playback, logging and band callback. The
' user side calls BeginUserQso and EndUserQso around a user QSO; EndUserQso restores the WPM saved
' at the start and sends the station back to CQing.
Imports System.Threading

Namespace CW1
    ''' <summary>One on-the-air station of the band simulator. Persistent: cycles
    ''' CQ → reply → QSO → leave → (maybe) come back. The band Form supplies
    ''' <see cref="Op"/>, <see cref="Persona"/>, <see cref="FrequencyHz"/> and
    ''' <see cref="Amplitude"/>.</summary>
    Partial Public Class ClassArenaBandStation
        Implements IArenaSetHolder

        ''' <summary>The shared persona — built once, handed to roster card and station.</summary>
        Public ReadOnly Persona As QsoPersona

        ''' <summary>The callsign claim this station holds at the band.</summary>
        Friend ReadOnly SetLease As ArenaSetLease

        ''' <summary>
        ''' Exposes the same lease through the interface under a private name, so the Friend field
        ''' keeps the plain name SetLease inside the assembly.
        ''' </summary>
        Private ReadOnly Property HeldSetLease As ArenaSetLease Implements IArenaSetHolder.SetLease
            Get
                Return SetLease
            End Get
        End Property

        ''' <summary>A band station keeps its set member while it is on the air, whatever pile ends.</summary>
        Friend Sub EndPile() Implements IArenaSetHolder.EndPile
        End Sub

        ''' <summary>
        ''' Set by MarkOffBand and never cleared in this class; together with HasLeft it decides
        ''' whether the station still counts as holding its set member.
        ''' </summary>
        Private _offBand As Boolean

        Friend Sub MarkOffBand()
            ' A volatile write, so a thread reading HoldsSetMember sees the off-band mark without
            ' taking a lock.
            Threading.Volatile.Write(_offBand, True)
        End Sub

        Friend ReadOnly Property HoldsSetMember As Boolean Implements IArenaSetHolder.HoldsSetMember
            Get
                ' The member is held only while the station has neither left the band nor been
                ' marked off band; either condition alone releases it.
                Return Not HasLeft AndAlso Not Threading.Volatile.Read(_offBand)
            End Get
        End Property

        ''' <summary>The station's CQ operator archetype.</summary>
        Public Property Op As ClassQsoSimOperator

        ''' <summary>Builds a fresh archetype after a QSO with the user.</summary>
        Public Property OpFactory As Func(Of ClassQsoSimOperator)

        ''' <summary>
        ''' The frequency is written by MoveToFreeSpot on the station's loop and read by band code
        ''' on other threads, so every access goes through Volatile.
        ''' </summary>
        Private _frequencyHz As Long
        Public Property FrequencyHz As Long
            Get
                Return Threading.Volatile.Read(_frequencyHz)
            End Get
            Set(value As Long)
                Threading.Volatile.Write(_frequencyHz, value)
            End Set
        End Property

        ''' <summary>The band plan's band that the station's frequency lies in.</summary>
        Public ReadOnly Property Band As ClassArenaBandPlan.BandEntry
            Get
                ' Recomputed from the current frequency on every read, so after a QSY the band
                ' follows the new dial frequency.
                Return ClassArenaBandPlan.DialBand(FrequencyHz)
            End Get
        End Property

        Public Property Amplitude As Double = 0.5
        Public Property QsbPercent As Double = 0
        Public Property FlutterPercent As Double = 0

        ''' <summary>
        ''' Stored as an Integer because Volatile.Read and Volatile.Write have no overload for an
        ''' enum type; the getter and setter convert to and from ArenaBandStationState. A new
        ''' station starts in Cqing.
        ''' </summary>
        Private _state As Integer = ArenaBandStationState.Cqing
        Public Property State As ArenaBandStationState
            Get
                Return CType(Threading.Volatile.Read(_state), ArenaBandStationState)
            End Get
            Set(value As ArenaBandStationState)
                Threading.Volatile.Write(_state, CInt(value))
            End Set
        End Property

        ''' <summary>True while the station is keying.</summary>
        Public Property IsTransmitting As Boolean
        ''' <summary>What the station last put on the air and the UtcNow that its
        ''' over ended.</summary>
        Public Property LastText As String = ""
        ''' <summary>
        ''' Set in KeyAsync's Finally block, moved back by the context's OverTailMs when that
        ''' callback exists; it stays DateTime.MinValue until the first over has been played.
        ''' </summary>
        Public Property LastOverEndedUtc As DateTime = DateTime.MinValue
        ''' <summary>The key-down spans and start of the current over, for
        ''' <see cref="IsKeyingAt"/>.</summary>
        Public Property OverStartedUtc As DateTime = DateTime.MinValue
        ''' <summary>
        ''' Spans are in milliseconds from OverStartedUtc. The empty default gives IsKeyingAt
        ''' something to test before the first over.
        ''' </summary>
        Public Property KeySpans As IReadOnlyList(Of (StartMs As Integer, EndMs As Integer)) =
            Array.Empty(Of (StartMs As Integer, EndMs As Integer))()
        ''' <summary>
        ''' True only while an over is playing and nowUtc lies inside one of its key-down spans;
        ''' between elements of the same over it is False even though IsTransmitting is True.
        ''' </summary>
        Public Function IsKeyingAt(nowUtc As DateTime) As Boolean
            Return IsTransmitting AndAlso ClassArenaBand.IsKeyedAt(KeySpans, OverStartedUtc, nowUtc)
        End Function

        ''' <summary>
        ''' Copy-on-write list. Readers take the current array with one volatile read and never
        ''' lock, and writers serialize on _onAirLock and publish a whole new array.
        ''' </summary>
        Private ReadOnly _onAirLock As New Object
        Private _onAirGhosts As ArenaBandGhost() = Array.Empty(Of ArenaBandGhost)()
        ''' <summary>The ghosts that are keying right now.</summary>
        Public ReadOnly Property OnAirGhosts As ArenaBandGhost()
            Get
                Return Threading.Volatile.Read(_onAirGhosts)
            End Get
        End Property
        ''' <summary>
        ''' Copies the current array, adds the ghost only if it is not already present, and
        ''' publishes the copy, so a ghost keyed twice appears once.
        ''' </summary>
        Private Sub AddOnAirGhost(ghost As ArenaBandGhost)
            SyncLock _onAirLock
                Dim l As New List(Of ArenaBandGhost)(_onAirGhosts)
                If Not l.Contains(ghost) Then l.Add(ghost)
                Threading.Volatile.Write(_onAirGhosts, l.ToArray())
            End SyncLock
        End Sub
        ''' <summary>
        ''' Publishes a new array only when the ghost was present; removing an absent ghost leaves
        ''' the array untouched.
        ''' </summary>
        Private Sub RemoveOnAirGhost(ghost As ArenaBandGhost)
            SyncLock _onAirLock
                Dim l As New List(Of ArenaBandGhost)(_onAirGhosts)
                If l.Remove(ghost) Then Threading.Volatile.Write(_onAirGhosts, l.ToArray())
            End SyncLock
        End Sub

        ''' <summary>Consecutive unanswered CQs.</summary>
        Public Property UnansweredCqs As Integer
        ''' <summary>Leave the band after this many unanswered CQs (0 = never).</summary>
        Public Property LeaveAfterCqs As Integer
        ''' <summary>Fixed ms to the first CQ. Negative = random.</summary>
        Public Property StartDelayMs As Integer = -1
        Public Property SpotComment As String = ""
        ''' <summary>Whether the station will work the user.</summary>
        Public Property WorksUser As Boolean = True

        ''' <summary>Times the station has been called out.</summary>
        Public Property Protests As Integer

        ''' <summary>
        ''' Holds at most one pending text. A newer Interject overwrites an older one that
        ''' ListenAsync has not yet sent, and ListenAsync takes it with Interlocked.Exchange so each
        ''' text is keyed once.
        ''' </summary>
        Private _interjection As String = Nothing
        ''' <summary>
        ''' Plain flags set by RequestMove and RequestGhostQso and consumed, that is reset to False,
        ''' by the loop in LifeAsync before it acts on them.
        ''' </summary>
        Private _moveRequested As Boolean
        Private _ghostRequested As Boolean
        ''' <summary>
        ''' 1 only during the listen that follows a QRL? in the Moving state; LifeAsync writes it
        ''' before and after that listen.
        ''' </summary>
        Private _checkingFrequency As Integer
        Public ReadOnly Property IsCheckingFrequency As Boolean
            Get
                Return Threading.Volatile.Read(_checkingFrequency) <> 0
            End Get
        End Property

        ''' <summary>
        ''' 1 while PileAsync accepts a user call. It is cleared before the offered call is taken,
        ''' so an OfferUserCall that slips in late sees the pile closed and withdraws its offer.
        ''' </summary>
        Private _pileOpen As Integer
        ''' <summary>The user call offered into the current pile-up
        ''' (<see cref="OfferUserCall"/>), consumed once when the pile resolves.</summary>
        Private _userCall As ArenaBandUserCall
        ''' <summary>
        ''' Callers from a pile the user won. LifeAsync replaces the list with a new empty one
        ''' before running them again or releasing them.
        ''' </summary>
        Private _pendingGhosts As New List(Of ArenaBandGhost)

        ''' <summary>Callsign (or "YOU") of the last pile-up's winner.</summary>
        Public Property LastPileWinner As String = ""

        ''' <summary>
        ''' Callers at least this many hertz apart do not disturb each other in Clarity; the leakage
        ''' formula there divides by the literal 150, which equals this width.
        ''' </summary>
        Public Const MaskWidthHz As Integer = 150
        ''' <summary>
        ''' Used three ways: the share of a call that forms the head window in PickFromPile, the
        ''' chance that a multi-caller pile has three callers rather than two, and the cutoff that
        ''' makes a contest station ask for a partial call 60% of the time.
        ''' </summary>
        Public Const PartialAnswerShare As Double = 0.4
        ''' <summary>
        ''' Chance that a contest station asks "?", "AGN" or "QRZ?" after a garbled pile instead of
        ''' working its pick.
        ''' </summary>
        Public Const GarbledAskShare As Double = 0.6
        ''' <summary>
        ''' A pick is garbled only when both its head window and its tail window fall below this
        ''' clarity.
        ''' </summary>
        Public Const GarbledBelow As Double = 0.6
        ''' <summary>
        ''' Set just before a re-ask recurses into PileAsync, and read and cleared at the start of
        ''' PileAsync, so a repeated pile cannot ask again.
        ''' </summary>
        Private _pileAskedAgain As Boolean
        ''' <summary>
        ''' The listener commits to the first caller if nobody else starts within the first two
        ''' thirds of its call; for a call from 0 to 3000 ms the commit point is 2000 ms.
        ''' </summary>
        Public Const CommitFraction As Double = 0.6666666666666666
        ''' <summary>
        ''' An early pick needs at least this clarity in each half of its call.
        ''' </summary>
        Public Const EarlyClarity As Double = 0.75
        ''' <summary>
        ''' Polling interval, in milliseconds, for the early ear and for waiting while the user
        ''' keys.
        ''' </summary>
        Private Const EarlyListenTickMs As Integer = 100

        ''' <summary>The caller's entrant tier: -1 = not yet asked.</summary>
        Private _entrantTier As Integer = -1

        ''' <summary>
        ''' Upper bound applied after the entrant-tier bonus in RollPileSizeFor.
        ''' </summary>
        Public Const MaxPileSize As Integer = 5

        ''' <summary>
        ''' 0 means no WPM has been saved; BeginUserQso fills it and EndUserQso restores it and
        ''' resets it to 0.
        ''' </summary>
        Private _wpmBeforeUserQso As Integer
        ''' <summary>
        ''' Set after every finished QSO. The next CQing round first tries to draw callers or
        ''' listens before it sends a CQ.
        ''' </summary>
        Private _tuJustSent As Boolean
        ''' <summary>
        ''' _qsosMade counts closings and switches contest CQs to the short form; _idEveryQsos (0 =
        ''' not yet rolled) and _qsosSinceId control how often ClosingText appends the callsign.
        ''' </summary>
        Private _qsosMade As Integer
        Private _idEveryQsos As Integer
        Private _qsosSinceId As Integer

        Public Property HasLeft As Boolean
        Private _leaveRequested As Boolean
        ''' <summary>The noise floor under this station's QTH. NaN = not yet determined.</summary>
        Public Property StationDb As Double = Double.NaN
        ''' <summary>Since when the station has been closed; DateTime.MinValue = not closed.</summary>
        Public Property ClosedSinceUtc As DateTime = DateTime.MinValue
        Private _leaveFrequencyRequested As Boolean

        ''' <summary>Longest wait for the user's decision on an offered call.</summary>
        Friend Shared UserCallDecisionCapMs As Integer = 25000
        ''' <summary>
        ''' About 0.316. A caller whose filtered amplitude is below this can never be an early pick.
        ''' </summary>
        Public Shared ReadOnly EarlyMinAmplitude As Double = 10 ^ -0.5

        ''' <summary>
        ''' The frequency goes straight into the backing field, and the lease is claimed with this
        ''' instance as its holder before the station runs.
        ''' </summary>
        Public Sub New(persona As QsoPersona, op As ClassQsoSimOperator, frequencyHz As Long)
            Me.Persona = persona
            Me.Op = op
            _frequencyHz = frequencyHz
            SetLease = ArenaSetLease.ClaimPending(persona, Me)
        End Sub

        Public ReadOnly Property PileOpen As Boolean
            Get
                Return Threading.Volatile.Read(_pileOpen) <> 0
            End Get
        End Property

        ''' <summary>Offers the user's call into the open pile-up.</summary>
        Public Function OfferUserCall(offer As ArenaBandUserCall) As Boolean
            ' A closed pile rejects the offer at once. The compare-exchange then stores the offer
            ' only when no offer is pending, so a second concurrent offer is refused.
            If Not PileOpen Then Return False
            If Interlocked.CompareExchange(Of ArenaBandUserCall)(_userCall, offer, Nothing) IsNot Nothing Then Return False
            ' lost a race against the pile closing: withdraw the offer again
            If Not PileOpen AndAlso Object.ReferenceEquals(
                    Interlocked.CompareExchange(Of ArenaBandUserCall)(_userCall, Nothing, offer), offer) Then Return False
            ' The offer stands; PileAsync later takes it with Interlocked.Exchange and completes
            ' its Decision.
            Return True
        End Function

        ''' <summary>One caller's share of the mix in t0..t1, every other caller's
        ''' adjacent leakage included.</summary>
        Private Shared Function Clarity(callers As IList(Of ArenaPileCaller), i As Integer, t0 As Double, t1 As Double) As Double
            ' Clarity is signal / (signal + rival). For example, a caller with amplitude 0.5 at 0
            ' Hz and one rival with amplitude 0.5 at 50 Hz covering the whole window give rival =
            ' (1 − 50/150) × 0.5 = 0.333 and clarity 0.5 / 0.833 = 0.6.
            Dim c = callers(i)
            Dim signal As Double = c.Amplitude * FilterFactor(c.OffsetHz)
            ' A caller outside the filter, or an empty or reversed window, has clarity 0, which
            ' also avoids dividing by zero below.
            If signal <= 0.0 OrElse t1 <= t0 Then Return 0.0
            Dim rival As Double = 0.0
            For j = 0 To callers.Count - 1
                If j = i Then Continue For
                Dim other = callers(j)
                Dim delta As Integer = Math.Abs(c.OffsetHz - other.OffsetHz)
                ' Rivals 150 Hz or more away leak nothing into this caller.
                If delta >= MaskWidthHz Then Continue For
                ' Only the part of the rival's call that falls inside t0..t1 counts, weighted by
                ' the share of the window it covers; a rival covering half the window contributes
                ' half its leakage.
                Dim overlap As Double = Math.Min(t1, other.EndMs) - Math.Max(t0, other.StartMs)
                If overlap <= 0 Then Continue For
                ' Leakage falls linearly with spacing, from full at 0 Hz to zero at 150 Hz, and is
                ' scaled by the rival's own filtered amplitude.
                rival += (1.0 - delta / 150.0) * other.Amplitude * FilterFactor(other.OffsetHz) * (overlap / (t1 - t0))
            Next
            Return signal / (signal + rival)
        End Function

        ''' <summary>One caller's listener-side value: filtered amplitude times its
        ''' best repeat's clarity.</summary>
        Public Shared Function CopyScore(callers As IList(Of ArenaPileCaller), i As Integer) As Double
            ' For example, amplitude 0.5 at 300 Hz gives a filter factor of 0.833 and a filtered
            ' signal of 0.417, which is then multiplied by the best repeat's clarity.
            Dim c = callers(i)
            Return c.Amplitude * FilterFactor(c.OffsetHz) * BestRepeatClarity(callers, i)
        End Function

        ''' <summary>Repeat-aware clarity: the callsign is heard once any repeat is
        ''' copyable.</summary>
        Private Shared Function BestRepeatClarity(callers As IList(Of ArenaPileCaller), i As Integer) As Double
            Dim c = callers(i)
            ' A Repeats value of 0 or less counts as one repeat. The call's time span is cut into
            ' equal parts, one per repeat.
            Dim parts As Integer = Math.Max(1, c.Repeats)
            Dim partMs As Double = (c.EndMs - c.StartMs) / parts
            Dim best As Double = 0.0
            For p = 0 To parts - 1
                Dim p0 As Double = c.StartMs + p * partMs
                ' a repeat is judged by its halves
                Dim mid As Double = p0 + partMs / 2.0
                ' Each repeat scores the mean clarity of its two halves, and the best repeat wins.
                ' For a call from 0 to 2000 ms with two repeats, a rival covering only 0–1000 ms
                ' spoils the first repeat but leaves the second one clean.
                best = Math.Max(best, (Clarity(callers, i, p0, mid) + Clarity(callers, i, mid, p0 + partMs)) / 2.0)
            Next
            Return best
        End Function

        ''' <summary>Picks one call out of a pile-up collision.</summary>
        Public Shared Function PickFromPile(callers As IList(Of ArenaPileCaller),
                                            rnd As Random) As ArenaPilePick
            ' This result object is filled in and returned as the pick; Index stays −1 only when
            ' there are no callers.
            Dim empty As New ArenaPilePick With {.Index = -1}
            If callers.Count = 0 Then Return empty

            ' the onset: the earliest call (the first of a tie)
            Dim earliest As Integer = 0
            ' The strict comparison keeps the lowest index among equal start times.
            For i = 1 To callers.Count - 1
                If callers(i).StartMs < callers(earliest).StartMs Then earliest = i
            Next
            Dim first = callers(earliest)
            Dim committedAtMs As Double = first.StartMs + CommitFraction * (first.EndMs - first.StartMs)

            ' a clean head start before the commit point: the listener stays on that call
            If callers.Count > 1 AndAlso Enumerable.Range(0, callers.Count).
                All(Function(i) i = earliest OrElse callers(i).StartMs >= committedAtMs) AndAlso
                Clarity(callers, earliest, first.StartMs, committedAtMs) >= 0.7 AndAlso
                rnd.NextDouble() < 0.8 Then
                ' Committed pick: it needs more than one caller, no other caller starting before
                ' the commit point, the first caller at clarity 0.7 or better up to that point,
                ' and an 80% roll.
                empty.Index = earliest
                empty.Committed = True
            Else
                ' Otherwise the highest CopyScore wins after random jitter of ×0.85 to ×1.15.
                ' Because best starts at −1, even all-zero scores yield index 0, so a non-empty
                ' pile always has a pick.
                Dim best As Double = -1
                For i = 0 To callers.Count - 1
                    Dim score As Double = CopyScore(callers, i) * (0.85 + 0.3 * rnd.NextDouble())
                    If score > best Then
                        empty.Index = i
                        best = score
                    End If
                Next
            End If

            Dim pick = callers(empty.Index)
            ' A caller who sent the call at least twice and had one clean repeat counts as fully
            ' copied; Garbled and HeadOnly stay unset.
            If pick.Repeats >= 2 AndAlso
               BestRepeatClarity(callers, empty.Index) >= 0.7 Then Return empty
            ' only part of the call may have come through
            Dim period = pick.EndMs - pick.StartMs
            ' The head window is the first 40% of the call and the tail window is the last 25%.
            Dim head As Double = Clarity(callers, empty.Index, pick.StartMs, pick.StartMs + PartialAnswerShare * period)
            Dim tail As Double = Clarity(callers, empty.Index, pick.EndMs - 0.25 * period, pick.EndMs)
            ' A lone caller is never garbled; with rivals, both ends must stay under GarbledBelow.
            empty.Garbled = callers.Count > 1 AndAlso head < GarbledBelow AndAlso tail < GarbledBelow
            ' Clear head and lost tail: only the start of the call was copied. CopiedFraction is
            ' how far the call had run when the next later caller started. For a pick at 0–2000 ms
            ' and a next start at 1200 ms it is 0.6; it is clamped to 0..1 and falls back to 0.5
            ' when nobody starts later.
            If head >= 0.7 AndAlso tail < 0.5 Then
                empty.HeadOnly = True
                ' how far the caller got before the next call started
                Dim nextStart As Double = Double.MaxValue
                For i = 0 To callers.Count - 1
                    If i <> empty.Index AndAlso callers(i).StartMs > pick.StartMs AndAlso
                       callers(i).StartMs < nextStart Then nextStart = callers(i).StartMs
                Next
                empty.CopiedFraction = If(nextStart < Double.MaxValue AndAlso period > 0,
                    Math.Max(0.0, Math.Min(1.0, (nextStart - pick.StartMs) / period)), 0.5)
            ElseIf tail >= 0.7 AndAlso head < 0.5 Then
                ' Clear tail and lost head marks a tail-only copy; in every other case HeadOnly
                ' remains Nothing and the call counts as whole.
                empty.HeadOnly = False
            End If
            Return empty
        End Function

        ''' <summary>The early pick: the strongest finished call that is clean in
        ''' both halves; -1 if none.</summary>
        Public Shared Function EarlyPick(callers As IList(Of ArenaPileCaller),
                                         finished As IList(Of Boolean)) As Integer
            ' Starting bestScore at 0 means a candidate needs a positive score, and only callers
            ' whose call has finished are considered.
            Dim best As Integer = -1
            Dim bestScore As Double = 0.0
            For i = 0 To callers.Count - 1
                If Not finished(i) Then Continue For
                Dim c = callers(i)
                If c.Amplitude * FilterFactor(c.OffsetHz) < EarlyMinAmplitude Then Continue For
                Dim mid As Double = (c.StartMs + c.EndMs) / 2.0
                ' Both halves must reach EarlyClarity, so a call stepped on at either end cannot
                ' be picked early.
                If Clarity(callers, i, c.StartMs, mid) < EarlyClarity OrElse
                   Clarity(callers, i, mid, c.EndMs) < EarlyClarity Then Continue For
                Dim score As Double = CopyScore(callers, i)
                If score > bestScore Then
                    best = i
                    bestScore = score
                End If
            Next
            Return best
        End Function

        ''' <summary>A head or tail part of the callsign. Nothing when the callsign
        ''' is too short.</summary>
        Public Shared Function PartOfCall(callsign As String, head As Boolean,
                                          rnd As Random) As String
            ' A null callsign becomes empty and, like any call shorter than four characters,
            ' yields Nothing.
            Dim s As String = If(callsign, "").Trim().ToUpperInvariant()
            If s.Length < 4 Then Return Nothing
            ' The part is 2 or 3 characters but at most one fewer than the call, so the whole call
            ' is never returned. For "DL1ABC" and a roll of 1, the part is 3 characters: head
            ' "DL1", tail "ABC".
            Dim len As Integer = Math.Min(s.Length - 1, 2 + rnd.Next(2))
            Return If(head, s.Substring(0, len), s.Substring(s.Length - len))
        End Function

        ''' <summary>The prefix of the call that was copied, by the fraction heard.
        ''' Nothing when the callsign is too short to take apart.</summary>
        Public Shared Function PrefixOfCall(callsign As String, fraction As Double) As String
            Dim s As String = If(callsign, "").Trim().ToUpperInvariant()
            If s.Length < 4 Then Return Nothing
            ' The length is the rounded fraction of the call, at least 2 and at most one fewer
            ' than the call. For "DL1ABC" and 0.6, CInt(3.6) = 4 gives "DL1A".
            Dim len As Integer = Math.Max(2, Math.Min(s.Length - 1, CInt(fraction * s.Length)))
            Return s.Substring(0, len)
        End Function

        ''' <summary>The receive filter's shape: full up to 250 Hz, down to half at
        ''' 400 Hz, nothing past it.</summary>
        Private Shared Function FilterFactor(offsetHz As Integer) As Double
            ' For 325 Hz the result is 1 − 0.5 × 75 / 150 = 0.75. The factor reaches 0.5 at 400 Hz
            ' and drops to 0 just past it.
            Dim a As Integer = Math.Abs(offsetHz)
            If a > 400 Then Return 0.0
            If a <= 250 Then Return 1.0
            Return 1.0 - 0.5 * (a - 250) / 150.0
        End Function

        ''' <summary>How many callers answer a CQ.</summary>
        Public Shared Function RollPileSize(rnd As Random, activity As Integer) As Integer
            ' Activity is clamped to 1..9, and the chance of more than one caller is 0.25 + 0.05 ×
            ' activity: 0.40 at activity 3 and 0.70 at activity 9. The result is 1, 2 or 3.
            If rnd.NextDouble() >= 0.25 + 0.05 * Math.Max(1, Math.Min(9, activity)) Then Return 1
            Return If(rnd.NextDouble() < PartialAnswerShare, 3, 2)
        End Function

        Friend Function EntrantTier(ctx As ArenaBandContext) As Integer
            ' Computed on the first call and cached; without a context or a contest the tier is 0.
            If _entrantTier < 0 Then
                _entrantTier = If(ctx Is Nothing OrElse ctx.Contest Is Nothing, 0,
                                  ClassArenaContestEntrants.TierOf(Persona.Callsign, ctx.Contest.Id))
            End If
            Return _entrantTier
        End Function

        ''' <summary>The pile size, enlarged for entrant tiers.</summary>
        Public Shared Function RollPileSizeFor(rnd As Random, activity As Integer, tier As Integer) As Integer
            ' Tier 1 adds 2 callers with 20% chance and 1 caller with 60% chance; tier 2 adds 1
            ' caller with 35% chance; other tiers add none. A base of 3 plus 2 for tier 1 reaches
            ' the cap of 5.
            Dim size As Integer = RollPileSize(rnd, activity)
            If tier = 1 Then
                Dim roll As Double = rnd.NextDouble()
                size += If(roll < 0.2, 2, If(roll < 0.8, 1, 0))
            ElseIf tier = 2 AndAlso rnd.NextDouble() < 0.35 Then
                size += 1
            End If
            Return Math.Min(MaxPileSize, size)
        End Function

        Public Sub Interject(text As String)
            ' Blank text is ignored; any other text replaces an interjection that has not yet been
            ' keyed.
            If Not String.IsNullOrWhiteSpace(text) Then
                Threading.Volatile.Write(_interjection, text)
            End If
        End Sub

        ''' <summary>Makes the station pick another free frequency.</summary>
        Public Sub RequestMove()
            ' Honored by LifeAsync after the QRL? listen when Moving, and at two points of the
            ' CQing round.
            _moveRequested = True
        End Sub

        Public Sub RequestGhostQso()
            _ghostRequested = True
        End Sub

        ''' <summary>A user QSO is on the air with this station; remember the
        ''' station's WPM.</summary>
        Public Sub BeginUserQso()
            ' The WPM is saved only on entering a user QSO, so a repeated call during the QSO
            ' cannot overwrite the saved value.
            If State <> ArenaBandStationState.UserQso Then _wpmBeforeUserQso = Persona.Wpm
            State = ArenaBandStationState.UserQso
        End Sub

        ''' <summary>The user QSO ended. The station goes back to CQing.</summary>
        Public Sub EndUserQso()
            ' Clearing the unanswered count and setting _tuJustSent make the next CQing round try
            ' for callers before a CQ. A new operator archetype replaces Op only when the factory
            ' exists and returns an object.
            UnansweredCqs = 0
            _tuJustSent = True
            ' fresh archetype for the next callsign
            If OpFactory IsNot Nothing Then
                Dim newOp = OpFactory.Invoke()
                If newOp IsNot Nothing Then Op = newOp
            End If
            ' The state returns to Cqing only from UserQso, so a station that has moved on in the
            ' meantime keeps its state.
            If State = ArenaBandStationState.UserQso Then State = ArenaBandStationState.Cqing
            ' back to the WPM the station had before the QSO
            If _wpmBeforeUserQso > 0 Then
                Persona.Wpm = _wpmBeforeUserQso
                _wpmBeforeUserQso = 0
            End If
        End Sub

        ''' <summary>A CQ's chance to bring callers, by band activity.</summary>
        Private Shared Function CallerDrawShare(activity As Integer) As Double
            ' Activity is clamped to 1..9: 0.50 at activity 3 and 0.80 at activity 9.
            Return 0.35 + 0.05 * Math.Max(1, Math.Min(9, activity))
        End Function

        ''' <summary>
        ''' Adds 0.15 for tier 1 and 0.08 for tier 2, capped at 0.95; activity 9 with tier 1 gives
        ''' 0.80 + 0.15 = 0.95.
        ''' </summary>
        Friend Shared Function CallerDrawShare(activity As Integer, tier As Integer) As Double
            Dim cap As Double = 0.95
            Dim share As Double = CallerDrawShare(activity)
            Dim bonus As Double
            Select Case tier
                Case 2 : bonus = 0.08
                Case 1 : bonus = 0.15
                Case Else : bonus = 0.0
            End Select
            Return Math.Min(cap, share + bonus)
        End Function

        ''' <summary>
        ''' Pause and Halt forward every wait in this class to ClassArenaQuietWait with the same
        ''' token.
        ''' </summary>
        Private Shared Function Pause(ms As Integer, ct As CancellationToken) As Task
            Return ClassArenaQuietWait.Pause(ms, ct)
        End Function
        Private Shared Function Halt(ct As CancellationToken) As Task
            Return ClassArenaQuietWait.Halt(ct)
        End Function

        ''' <summary>The CQ text to send on the next round.</summary>
        Friend Function CqTextNow(ctx As ArenaBandContext) As String
            ' Outside a contest a repeat CQ follows an unanswered one. Pile-up contests always use
            ' the operator's CQ. Other contests send the short CQ right after a QSO, the long CQ
            ' after three or more unanswered ones, and the operator's CQ otherwise.
            If ctx.Contest Is Nothing Then
                Return If(UnansweredCqs > 0, Op.CqRepeatText(), Op.CqText())
            End If
            If ctx.Contest.IsPileUp Then
                Return Op.CqText()
            End If
            Dim crowded As ClassQsoContentGenerator = ClassQsoContentGenerator.Instance
            If UnansweredCqs = 0 AndAlso _qsosMade > 0 Then
                Return crowded.BuildContestCqShort(Persona, ctx.Contest.Id)
            ElseIf UnansweredCqs >= 3 Then
                Return crowded.BuildContestCqLong(Persona, ctx.Contest.Id)
            End If
            Return Op.CqText()
        End Function

        ''' <summary>QSOs between callsign IDs in the closing, rolled once per run.</summary>
        Friend Function IdEveryQsos(rnd As Random) As Integer
            ' Rolled once: 70% of runs identify after every QSO, the rest every 2 to 4 QSOs.
            If _idEveryQsos = 0 Then _idEveryQsos = If(rnd.NextDouble() < 0.7, 1, 2 + rnd.Next(3))
            Return _idEveryQsos
        End Function
        ''' <summary>The closing over: a plain TU, or the usual closing with the
        ''' station's own callsign appended.</summary>
        Friend Function ClosingText(usual As String, rnd As Random) As String
            ' Every closing counts as a QSO, even an empty one. An empty closing is returned
            ' unchanged and does not advance the ID counter.
            _qsosMade += 1
            If String.IsNullOrEmpty(usual) Then Return usual
            _qsosSinceId += 1
            ' With an interval of 3, the first two QSOs close with "TU" and the third sends the
            ' usual closing with the callsign, after which the counter restarts.
            If _qsosSinceId < IdEveryQsos(rnd) Then Return "TU"
            _qsosSinceId = 0
            ' The callsign is appended only when the closing does not already contain it.
            Return If(usual.Contains(Persona.Callsign), usual, $"{usual} {Persona.Callsign}")
        End Function

        ''' <summary>Rolls a pile of callers.</summary>
        Private Function RollPile(ctx As ArenaBandContext, count As Integer) As List(Of ArenaBandGhost)
            Dim rnd As Random = ctx.Rnd
            Dim callers As New List(Of ArenaBandGhost)
            For n = 1 To count
                ' Without a CreateGhost callback the caller is built from CreatePersona and a
                ' rolled signal strength; LifeAsync rolls piles only when CreatePersona is set.
                Dim g As ArenaBandGhost = If(ctx.CreateGhost Is Nothing,
                    New ArenaBandGhost With {.Persona = ctx.CreatePersona.Invoke(),
                                             .Amplitude = ClassQsoContentGenerator.RollSignalStrengthArena(-26.0, False)},
                    ctx.CreateGhost.Invoke(Me))
                ' 70% of callers land within ±60 Hz and the rest within ±250 Hz, where the filter
                ' still passes them at full strength.
                g.OffsetHz = If(rnd.NextDouble() < 0.7, rnd.Next(-60, 61), rnd.Next(-250, 251))
                callers.Add(g)
            Next
            Return callers
        End Function

        Private Shared Sub EndPiles(ghosts As IEnumerable(Of ArenaBandGhost))
            For Each g In ghosts
                g.EndPile()
            Next
        End Sub

        ''' <summary>The early ear: a call to pick while the pile is still calling,
        ''' as an index into ghosts (ghosts.Count = the user's offered call, -1 = none
        ''' or the user keying).</summary>
        Private Function EarlyCandidate(ctx As ArenaBandContext, ghosts As List(Of ArenaBandGhost),
                                        callIns As List(Of Task), pileStartUtc As DateTime) As Integer
            ' Builds a provisional pile of every call heard so far, timed from the pile start, and
            ' asks EarlyPick for a clean finished call.
            Dim nowUtc = DateTime.UtcNow
            Dim um As ArenaBandUserCall = Threading.Volatile.Read(_userCall)
            Dim userOver As ArenaBandUserCall = If(um Is Nothing AndAlso ctx.UserOverNow IsNot Nothing, ctx.UserOverNow.Invoke(Me), Nothing)
            Dim userKeyed As Boolean = ctx.UserKeyingAt(Me)
            ' When the user has an over under way that was not offered, lies inside the filter and
            ' is between key-downs at this instant, no early pick is made.
            If userOver IsNot Nothing AndAlso Not userKeyed AndAlso FilterFactor(userOver.OffsetHz) > 0.0 Then Return -1
            Dim elapsedMs As New Func(Of DateTime, Double)(Function(t) (t - pileStartUtc).TotalMilliseconds)
            Dim callers As New List(Of ArenaPileCaller)
            Dim finished As New List(Of Boolean)
            Dim senderIx As New List(Of Integer)
            For i = 0 To ghosts.Count - 1
                Dim g = ghosts(i)
                ' Ghosts whose timestamps predate this pile, meaning they have not started calling
                ' yet, are left out, as are inconsistent timestamps.
                If g.CallStartedUtc < pileStartUtc OrElse g.CallEndedUtc < g.CallStartedUtc Then Continue For
                callers.Add(New ArenaPileCaller(g.Amplitude, g.OffsetHz,
                                                elapsedMs.Invoke(g.CallStartedUtc), elapsedMs.Invoke(g.CallEndedUtc), 1))
                ' A ghost counts as finished only when its keying task has completed and its
                ' planned end has passed.
                finished.Add(callIns(i).IsCompleted AndAlso g.CallEndedUtc <= nowUtc)
                senderIx.Add(i)
            Next
            ' An offered call is mapped to index ghosts.Count. An unoffered user over is mapped to
            ' −1 and never counts as finished, so it can only disturb other callers, never be
            ' picked.
            If um IsNot Nothing Then
                callers.Add(New ArenaPileCaller(um.Amplitude, um.OffsetHz,
                                                elapsedMs.Invoke(um.StartedUtc), elapsedMs.Invoke(um.EndedUtc), 1))
                finished.Add(um.EndedUtc <= nowUtc)
                senderIx.Add(ghosts.Count)
            ElseIf userOver IsNot Nothing Then
                callers.Add(New ArenaPileCaller(userOver.Amplitude, userOver.OffsetHz,
                                                elapsedMs.Invoke(userOver.StartedUtc), elapsedMs.Invoke(userOver.EndedUtc), 1))
                finished.Add(False)
                senderIx.Add(-1)
            End If
            Dim pick As Integer = EarlyPick(callers, finished)
            Return If(pick < 0, -1, senderIx(pick))
        End Function

        Private Function CallInText(ctx As ArenaBandContext, ghost As ArenaBandGhost, pileSize As Integer, callAgain As Boolean) As String
            Dim callsign As String = ghost.Persona.Callsign
            ' A single caller in a casual QSO sends a full answer to the CQ. Otherwise a caller
            ' sends its call once when calling again or on a 60% roll, and twice in the remaining
            ' cases.
            If ctx.Contest Is Nothing AndAlso pileSize = 1 Then
                Return ClassQsoContentGenerator.Instance.BuildAnswerToCq(ghost.Persona, Persona.Callsign, False)
            ElseIf callAgain OrElse ctx.Rnd.NextDouble() < 0.6 Then
                Return callsign
            End If
            Return $"{callsign} {callsign}"
        End Function

        Public Sub RequestLeave()
            ' LifeAsync honors this only at the top of a round while the station is CQing or
            ' moving, so a QSO under way is finished first.
            Threading.Volatile.Write(_leaveRequested, True)
        End Sub

        Friend Sub RequestLeaveFrequency()
            Threading.Volatile.Write(_leaveFrequencyRequested, True)
        End Sub

        Friend ReadOnly Property LeaveFrequencyRequested As Boolean
            Get
                Return Threading.Volatile.Read(_leaveFrequencyRequested)
            End Get
        End Property

        ''' <summary>Leaves the frequency and the band.</summary>
        Private Sub LeaveFrequency(ctx As ArenaBandContext, why As String)
            ' The LeavingFrequency callback runs before HasLeft is set, and its text, when not
            ' empty, is appended to the log line.
            Dim cataloged = ctx.LeavingFrequency?.Invoke(Me)
            HasLeft = True
            ctx.Log?.Invoke("··", $"{Persona.Callsign} LEAVES {ClassArenaVfo.Format(FrequencyHz)} AFTER {why}" &
                If(String.IsNullOrEmpty(cataloged), "", " — " & cataloged))
            ctx.Band?.Remove(Me)
        End Sub

        ''' <summary>A station's CQ streak ran dry: it goes QRT.</summary>
        Private Sub Leave(ctx As ArenaBandContext)
            ' Unlike LeaveFrequency, this also raises StationLeft after removing the station from
            ' the band.
            HasLeft = True
            ctx.Log?.Invoke("··", $"{Persona.Callsign} LEFT AFTER {UnansweredCqs} UNANSWERED CQS")
            ctx.Band?.Remove(Me)
            ctx.StationLeft?.Invoke(Me)
        End Sub

        ''' <summary>QSYs to a free frequency.</summary>
        Private Sub MoveToFreeSpot(ctx As ArenaBandContext)
            If ctx.Band Is Nothing Then Return
            ' Asks for a spot 250 Hz clear around the current frequency. When none is found, the
            ' station stays where it is and its state is unchanged.
            Dim spot = ctx.Band.FindFreeSpot(250, FrequencyHz)
            If spot Is Nothing Then Return
            Dim oldHz As Long = FrequencyHz
            FrequencyHz = spot.Value
            Protests = 0
            UnansweredCqs = 0
            ' Moving makes LifeAsync listen, send QRL? and listen again before it CQs on the new
            ' frequency.
            State = ArenaBandStationState.Moving
            ctx.Log?.Invoke("··", $"{Persona.Callsign} QSY {ClassArenaVfo.Format(oldHz)} → {ClassArenaVfo.Format(spot.Value)}")
        End Sub

        ''' <summary>Waits for the user's decision on an offered call; Nothing when
        ''' none came.</summary>
        Friend Async Function AwaitUserCallDecisionAsync(offer As ArenaBandUserCall, ct As CancellationToken) As Task(Of Boolean?)
            ' Gives the user up to UserCallDecisionCapMs to decide, then reports the decision or
            ' Nothing.
            If offer Is Nothing Then Return Nothing
            Dim decision As Task(Of Boolean) = offer.Decision.Task
            Try
                Await Task.WhenAny(decision, Task.Delay(UserCallDecisionCapMs, ct))
            Catch ex As OperationCanceledException
            End Try
            If decision.IsCompleted Then Return decision.Result
            ' If the pile has not yet taken the offer, the offer is withdrawn here and the wait
            ' ends with no decision.
            If Object.ReferenceEquals(Interlocked.CompareExchange(Of ArenaBandUserCall)(_userCall, Nothing, offer), offer) Then Return Nothing
            Try
                ' The pile already took the offer, so its Decision is about to be set; two more
                ' seconds are allowed before giving up.
                Await Task.WhenAny(decision, Task.Delay(2000, ct))
            Catch ex As OperationCanceledException
            End Try
            If decision.IsCompleted Then Return decision.Result
            ' With still no decision, a user QSO the pile started is closed so the station does
            ' not stay in UserQso.
            If State = ArenaBandStationState.UserQso Then EndUserQso()
            Return Nothing
        End Function

        ''' <summary>Runs the station's life until it leaves or the token is cancelled.</summary>
        Public Async Function RunLifeAsync(ctx As ArenaBandContext, ct As CancellationToken) As Task
            ' Without a cancellable token the life task is awaited to its end.
            Dim life As Task = LifeAsync(ctx, ct)
            If Not ct.CanBeCanceled Then
                Await life
                Return
            End If
            ' Returns as soon as the life ends or the token is cancelled, without waiting for the
            ' life task to unwind. The asynchronous-continuation option keeps the awaiting code
            ' from running inline on the cancelling thread.
            Dim cancelled As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            Using registration = ct.Register(Sub() cancelled.TrySetResult(True))
                Await Task.WhenAny(life, cancelled.Task).ConfigureAwait(False)
            End Using
        End Function

        Private Async Function LifeAsync(ctx As ArenaBandContext, ct As CancellationToken) As Task
            Dim rnd As Random = ctx.Rnd
            Try
                ' A fixed StartDelayMs of 0 or more is used as given; otherwise the first CQ comes
                ' after 0 to 3999 ms.
                Await Pause(If(StartDelayMs >= 0, StartDelayMs, rnd.Next(4000)), ct)
                Do While Not ct.IsCancellationRequested
                    ' Leave requests are honored only between QSOs, while CQing or moving.
                    If Threading.Volatile.Read(_leaveRequested) AndAlso
                       (State = ArenaBandStationState.Cqing OrElse State = ArenaBandStationState.Moving) Then
                        HasLeft = True
                        ctx.Log?.Invoke("··", $"{Persona.Callsign} FADED OUT — ITS PATH CLOSED")
                        ctx.Band?.Remove(Me)
                        Return
                    End If
                    ' Leaving the frequency needs the LeavingFrequency callback; without it the
                    ' request stays set and is ignored here.
                    If Threading.Volatile.Read(_leaveFrequencyRequested) AndAlso ctx.LeavingFrequency IsNot Nothing AndAlso
                       (State = ArenaBandStationState.Cqing OrElse State = ArenaBandStationState.Moving) Then
                        LeaveFrequency(ctx, "ITS RUN")
                        Return
                    End If

                    Select Case State
                        Case ArenaBandStationState.UserQso
                            ' During a user QSO the loop only polls; the user side ends the QSO
                            ' through EndUserQso.
                            Await Pause(250, ct)

                        Case ArenaBandStationState.Moving
                            ' Listens 3 to 8 s on the new spot; an interjection or a state change
                            ' can cut this short.
                            Await ListenAsync(ctx, 3000 + rnd.Next(5000), ct)
                            If State <> ArenaBandStationState.Moving Then Continue Do
                            Await KeyAsync(ctx, If(rnd.NextDouble() < 0.5, "QRL?", "QRL? QRL?"), ct)
                            ' The flag is raised only for the listen after the QRL?, so
                            ' IsCheckingFrequency marks that window alone.
                            Threading.Volatile.Write(_checkingFrequency, 1)
                            Await ListenAsync(ctx, 2500 + rnd.Next(2500), ct)
                            Threading.Volatile.Write(_checkingFrequency, 0)
                            ' A move request during the check means the frequency is busy: the
                            ' station QSYs again and repeats the whole check.
                            If _moveRequested Then
                                _moveRequested = False
                                ctx.Log?.Invoke("··", $"{Persona.Callsign} HEARD TRAFFIC AFTER ITS QRL? — MOVES ON")
                                MoveToFreeSpot(ctx)
                                Continue Do
                            End If
                            If State <> ArenaBandStationState.Moving Then Continue Do
                            State = ArenaBandStationState.Cqing

                        Case Else
                            ' Piles are rolled only when a persona factory exists; without one the
                            ' station just CQs and listens.
                            Dim canRoll As Boolean = ctx.CreatePersona IsNot Nothing
                            Dim activity As Integer = If(ctx.Activity IsNot Nothing, ctx.Activity.Invoke(), 3)
                            If _pendingGhosts.Count > 0 Then
                                ' callers left over from a pile the user won call again
                                Dim pending = _pendingGhosts
                                _pendingGhosts = New List(Of ArenaBandGhost)
                                ' Callers left over from the user's pile call again 70% of the
                                ' time; otherwise their piles are ended.
                                If canRoll AndAlso rnd.NextDouble() < 0.7 Then
                                    Await PileAsync(ctx, pending, True, ct)
                                    ' GhostQso is reset to Cqing; a pile that gave the station to
                                    ' the user leaves it in UserQso.
                                    If State = ArenaBandStationState.GhostQso Then State = ArenaBandStationState.Cqing
                                    Continue Do
                                End If
                                EndPiles(pending)
                            End If
                            If Await HoldForUserCallAsync(ctx, ct) Then Continue Do
                            ' Right after a QSO the station first tries to draw callers without a
                            ' CQ, the way a running station listens after TU.
                            If _tuJustSent Then
                                _tuJustSent = False
                                If canRoll AndAlso rnd.NextDouble() < CallerDrawShare(activity, EntrantTier(ctx)) Then
                                    Await PileAsync(ctx, RollPile(ctx, RollPileSizeFor(rnd, activity, EntrantTier(ctx))), False, ct)
                                    If State = ArenaBandStationState.GhostQso Then State = ArenaBandStationState.Cqing
                                    UnansweredCqs = 0
                                    Continue Do
                                End If
                                Await ListenAsync(ctx, 2500 + rnd.Next(2500), ct)
                                If State <> ArenaBandStationState.Cqing Then Continue Do
                                If Await HoldForUserCallAsync(ctx, ct) Then Continue Do
                            End If
                            If _moveRequested Then
                                _moveRequested = False
                                MoveToFreeSpot(ctx)
                                Continue Do
                            End If
                            ' CQs blocked by MayCq are not counted as unanswered.
                            If ctx.MayCq Is Nothing OrElse ctx.MayCq.Invoke(Me) Then
                                Await KeyAsync(ctx, CqTextNow(ctx), ct)
                                UnansweredCqs += 1
                            End If
                            If canRoll AndAlso rnd.NextDouble() < CallerDrawShare(activity, EntrantTier(ctx)) Then
                                Await PileAsync(ctx, RollPile(ctx, RollPileSizeFor(rnd, activity, EntrantTier(ctx))), False, ct)
                                If State = ArenaBandStationState.GhostQso Then State = ArenaBandStationState.Cqing
                                UnansweredCqs = 0
                                Continue Do
                            End If
                            ' The context's CQ pause wins; otherwise contests listen 3 to 6 s and
                            ' casual stations listen 6 to 10 s.
                            Dim listenMs As Integer = If(ctx.CqPauseMs IsNot Nothing, ctx.CqPauseMs.Invoke(),
                                If(ctx.Contest IsNot Nothing, 3000 + rnd.Next(3000), 6000 + rnd.Next(4000)))
                            Await ListenAsync(ctx, listenMs, ct)
                            If State <> ArenaBandStationState.Cqing Then Continue Do
                            If _moveRequested Then
                                _moveRequested = False
                                MoveToFreeSpot(ctx)
                                Continue Do
                            End If
                            ' A requested ghost QSO rolls exactly one caller, and only when a pile
                            ' can be rolled.
                            If _ghostRequested Then
                                _ghostRequested = False
                                If canRoll Then
                                    Await PileAsync(ctx, RollPile(ctx, 1), False, ct)
                                    If State = ArenaBandStationState.GhostQso Then State = ArenaBandStationState.Cqing
                                    UnansweredCqs = 0
                                    Continue Do
                                End If
                            End If
                            ' A fixed LeaveAfterCqs makes the station leave once that many CQs go
                            ' unanswered. Otherwise a random threshold of 8 to 15 applies: 30%
                            ' move, 30% leave the frequency when the callback exists, and the rest
                            ' keep CQing with the count reset.
                            If LeaveAfterCqs > 0 Then
                                If UnansweredCqs >= LeaveAfterCqs Then
                                    Leave(ctx)
                                    Return
                                End If
                            ElseIf UnansweredCqs >= 8 + rnd.Next(8) Then
                                Dim unanswered As Integer = UnansweredCqs
                                UnansweredCqs = 0
                                Dim roll As Double = rnd.NextDouble()
                                If roll < 0.3 Then
                                    MoveToFreeSpot(ctx)
                                ElseIf roll < 0.6 AndAlso ctx.LeavingFrequency IsNot Nothing Then
                                    LeaveFrequency(ctx, $"{unanswered} UNANSWERED CQS")
                                    Return
                                End If
                            End If
                    End Select
                Loop
            Catch ex As OperationCanceledException
            Catch ex As Exception
                ' Any other exception ends the station's life and is only logged.
                ctx.Log?.Invoke("!!", $"BAND STATION {Persona.Callsign} LOOP FAILED: {ex.Message}")
            End Try
        End Function

        ''' <summary>While the user is keying, waits for the user to finish; True
        ''' when the station was taken by the user meanwhile.</summary>
        Friend Async Function HoldForUserCallAsync(ctx As ArenaBandContext, ct As CancellationToken) As Task(Of Boolean)
            ' Waits in 100 ms ticks for at most 6 s while the user keys, then allows a 400 ms
            ' grace. It returns True for any state other than Cqing, such as UserQso set through
            ' BeginUserQso meanwhile.
            If Not ctx.UserKeyingAt(Me) Then Return False
            Dim waitedMs As Integer = 0
            While ctx.UserKeyingAt(Me) AndAlso waitedMs < 6000 AndAlso Not ct.IsCancellationRequested
                Await Pause(EarlyListenTickMs, ct)
                waitedMs += EarlyListenTickMs
            End While
            Await Pause(400, ct)
            Return State <> ArenaBandStationState.Cqing
        End Function

        ''' <summary>Keys one over of the station.</summary>
        Private Async Function KeyAsync(ctx As ArenaBandContext, text As String, ct As CancellationToken) As Task
            ' The over is posted even when no playback is set; without playback nothing is keyed
            ' and the keying state is untouched.
            If Not String.IsNullOrWhiteSpace(text) Then ctx.PostOver?.Invoke(Persona.Callsign, text)
            If String.IsNullOrWhiteSpace(text) OrElse ctx.PlayStation Is Nothing Then Return
            LastText = text
            ' Spans and start time are set before IsTransmitting, so IsKeyingAt never pairs a live
            ' flag with the previous over's spans.
            KeySpans = ClassArenaBand.MorseKeySpans(text, Persona.Wpm)
            OverStartedUtc = DateTime.UtcNow
            IsTransmitting = True
            ctx.Band?.RaiseTransmitting(Me, text, True)
            Try
                Await ctx.PlayStation.Invoke(Me, text)
            Finally
                ' Runs even when playback fails or is cancelled, so the station never stays marked
                ' as transmitting.
                IsTransmitting = False
                LastOverEndedUtc = DateTime.UtcNow.AddMilliseconds(-If(ctx.OverTailMs?.Invoke(Me), 0.0))
                ctx.Band?.RaiseTransmitting(Me, text, False)
            End Try
            Await Halt(ct)
        End Function

        ''' <summary>Listens for pauseMs, keying interjections, until the state changes.</summary>
        Private Async Function ListenAsync(ctx As ArenaBandContext, pauseMs As Integer, ct As CancellationToken) As Task
            ' Interjections are keyed as they arrive and do not count toward the listen time,
            ' which advances in 200 ms steps.
            Dim waitedMs As Integer = 0
            While waitedMs < pauseMs AndAlso Not ct.IsCancellationRequested
                Dim said As String = Interlocked.Exchange(Of String)(_interjection, Nothing)
                If said IsNot Nothing Then
                    Await KeyAsync(ctx, said, ct)
                    Continue While
                End If
                ' Stops early once the state leaves Cqing or Moving, or when a ghost QSO is
                ' requested while CQing.
                If (State <> ArenaBandStationState.Cqing AndAlso State <> ArenaBandStationState.Moving) OrElse
                   (_ghostRequested AndAlso State = ArenaBandStationState.Cqing) Then Exit While
                Await Pause(200, ct)
                waitedMs += 200
            End While
        End Function

        ''' <summary>Runs one pile-up: the callers call in, one is picked, and the
        ''' station works it (or hands it to the user).</summary>
        Private Async Function PileAsync(ctx As ArenaBandContext, ghosts As List(Of ArenaBandGhost), callAgain As Boolean, ct As CancellationToken) As Task
            ' The re-ask flag is captured and cleared first, so only the direct re-ask pile sees
            ' it set.
            Dim askedAgain As Boolean = _pileAskedAgain
            _pileAskedAgain = False
            State = ArenaBandStationState.GhostQso
            Dim gen As ClassQsoContentGenerator = ClassQsoContentGenerator.Instance
            Dim rnd As Random = ctx.Rnd
            Dim pauseMs As New Func(Of Integer)(Function() 300 + rnd.Next(600))
            ' From here the user may offer a call with OfferUserCall until the pile closes.
            Threading.Volatile.Write(_pileOpen, 1)
            Dim pileStartUtc As DateTime = DateTime.UtcNow
            Dim callIns As New List(Of Task)
            For Each ghost As ArenaBandGhost In ghosts
                Dim text As String = CallInText(ctx, ghost, ghosts.Count, callAgain)
                ' CallRepeats is the number of words in the text equal to the caller's callsign,
                ' at least 1; "DL1ABC DL1ABC" gives 2.
                ghost.CallRepeats = Math.Max(1, text.Split(" "c, StringSplitOptions.None).
                    Count(Function(w) String.Equals(w, ghost.Persona.Callsign, StringComparison.OrdinalIgnoreCase)))
                Dim delayMs As Integer = rnd.Next(500)
                Dim durationMs As Integer = ClassArenaBand.MorseDurationMs(text, ghost.Persona.Wpm)
                ' Each caller keys on its own task after a random 0 to 499 ms delay; CallEndedUtc
                ' is the planned end taken from the Morse duration, not the end of playback.
                callIns.Add(Task.Run(Async Function()
                                         Await Pause(delayMs, ct)
                                         ghost.CallStartedUtc = DateTime.UtcNow
                                         ghost.CallEndedUtc = ghost.CallStartedUtc.AddMilliseconds(durationMs)
                                         Await KeyGhostAsync(ctx, ghost, text, ct)
                                     End Function))
            Next
            Dim allIn As Task = Task.WhenAll(callIns)
            ' Everybody has called once every keying is done and every call's planned end has
            ' passed (a playback may return before its sound has gone out).
            Dim allHeard As Func(Of Boolean) = Function() allIn.IsCompleted AndAlso ghosts.All(Function(g) g.CallEndedUtc <= DateTime.UtcNow)
            Dim early As Integer = -1
            ' Each tick waits for the keying or 100 ms, then tries the early ear; a pick ends the
            ' listening before everybody has finished.
            While Not allHeard()
                If allIn.IsCompleted Then Await Pause(EarlyListenTickMs, ct) Else Await Task.WhenAny(allIn, Pause(EarlyListenTickMs, ct))
                Await Halt(ct)
                If allHeard() Then Exit While
                early = EarlyCandidate(ctx, ghosts, callIns, pileStartUtc)
                If early >= 0 Then Exit While
            End While

            Dim stillCalling As Integer = 0
            Dim userStillSending As Boolean = False
            Dim userCall As ArenaBandUserCall
            If early >= 0 Then
                ' An early pick closes the pile at once and takes whatever call the user had
                ' offered; callers still keying are counted for the log.
                Threading.Volatile.Write(_pileOpen, 0)
                userCall = Interlocked.Exchange(Of ArenaBandUserCall)(_userCall, Nothing)
                stillCalling = callIns.Where(Function(t) Not t.IsCompleted).Count()
                userStillSending = userCall Is Nothing AndAlso ctx.UserKeyingAt(Me)
            Else
                ' Without an early pick, the station waits for every call, pauses 300 to 899 ms,
                ' and gives a keying user up to 2.5 s more before closing.
                Await allIn
                Await Halt(ct)
                Await Pause(pauseMs.Invoke(), ct)
                Dim waitedMs As Integer = 0
                While ctx.UserKeyingAt(Me) AndAlso waitedMs < 2500
                    Await Pause(EarlyListenTickMs, ct)
                    waitedMs += EarlyListenTickMs
                End While
                Threading.Volatile.Write(_pileOpen, 0)
                userCall = Interlocked.Exchange(Of ArenaBandUserCall)(_userCall, Nothing)
            End If

            ' Time zero is the earliest start among the ghosts and the offered call, so caller
            ' times here can differ from those in EarlyCandidate. The ghost list must not be
            ' empty.
            Dim pileStartMs As DateTime = ghosts.Min(Function(g) g.CallStartedUtc)
            If userCall IsNot Nothing AndAlso userCall.StartedUtc < pileStartMs Then pileStartMs = userCall.StartedUtc
            ' Callers keep the ghost order and the user's call goes last, so index ghosts.Count
            ' means the user, matching EarlyCandidate's index.
            Dim callers As List(Of ArenaPileCaller) = ghosts.Select(Function(g) New ArenaPileCaller(g.Amplitude, g.OffsetHz,
                (g.CallStartedUtc - pileStartMs).TotalMilliseconds, (g.CallEndedUtc - pileStartMs).TotalMilliseconds, g.CallRepeats)).ToList()
            If userCall IsNot Nothing Then
                callers.Add(New ArenaPileCaller(userCall.Amplitude, userCall.OffsetHz,
                    (userCall.StartedUtc - pileStartMs).TotalMilliseconds, (userCall.EndedUtc - pileStartMs).TotalMilliseconds, 1))
            End If

            Dim pick As ArenaPilePick
            If early < 0 Then
                pick = PickFromPile(callers, rnd)
            Else
                pick = New ArenaPilePick With {.Index = early}
            End If
            Dim userWon As Boolean = userCall IsNot Nothing AndAlso pick.Index = ghosts.Count
            Dim wonCall As String = If(userWon, userCall.Callsign, ghosts(pick.Index).Persona.Callsign)
            Dim caught As String = Nothing
            ' A head-only copy gives the copied prefix, a tail-only copy gives a tail part, and a
            ' whole copy leaves caught as Nothing.
            If pick.HeadOnly.HasValue Then
                caught = If(pick.HeadOnly.Value, PrefixOfCall(wonCall, pick.CopiedFraction), PartOfCall(wonCall, False, rnd))
            End If
            LastPileWinner = If(userWon, "YOU", wonCall)
            Dim membersOnly As Boolean = ctx.Contest IsNot Nothing AndAlso Not userWon AndAlso
                ClassQsoContentGenerator.MarathonRstOnly(ghosts(pick.Index).Persona, ctx.Contest, Persona.ClubMember) AndAlso
                Persona.ClubMember
            ' In a contest, a partly copied ghost is asked for its call on a 60% roll; otherwise
            ' the station works the partial call directly.
            Dim asksForCall As Boolean = caught IsNot Nothing AndAlso Not userWon AndAlso ctx.Contest IsNot Nothing AndAlso
                Not membersOnly AndAlso rnd.NextDouble() >= PartialAnswerShare
            Dim userListening As Boolean = ctx.UserListening IsNot Nothing AndAlso ctx.UserListening.Invoke(Me)

            ' The pile is logged only when the user called, is still sending, or is listening to
            ' this station.
            If userCall IsNot Nothing OrElse userStillSending OrElse userListening Then
                Dim lines As New List(Of String)
                For w = 0 To callers.Count - 1
                    Dim who As String = If(w < ghosts.Count, ghosts(w).Persona.Callsign, "YOU")
                    lines.Add(String.Format("{0}{1} {2} {3:+#;-#;0} HZ ", who,
                                            If(callers(w).Repeats >= 2, $" ×{callers(w).Repeats}", ""),
                                            ClassQsoContentGenerator.SMeter(callers(w).Amplitude), callers(w).OffsetHz) &
                              String.Format("{0:0.0}–{1:0.0} S", callers(w).StartMs / 1000.0, callers(w).EndMs / 1000.0))
                Next
                Dim how As String = If(early >= 0,
                    String.Format(" AT ONCE ({0} STILL CALLING{1})", stillCalling, If(userStillSending, ", YOU STILL SENDING", "")),
                    If(callers.Count > 1, " AFTER THE PILE-UP (NOBODY LOUD AND CLEAN)", ""))
                Dim byText As String = If(caught Is Nothing, "", If(asksForCall, $" — ASKS {caught}?", $" BY {caught}"))
                ctx.Log?.Invoke("··", String.Format("PILE-UP AT {0}: {1} → {2}{3}", Persona.Callsign, String.Join(", ", lines), LastPileWinner, how) &
                                $"{byText}{If(pick.Committed, " (WAS ALREADY COPYING IT)", "")}")
            End If

            ' The user won: the partial copy goes with the call, every ghost waits for the next
            ' round, and the station switches to UserQso before Decision is set.
            If userWon Then
                ' the user won the pile: the other callers wait for the next round
                userCall.PartialCall = caught
                _pendingGhosts = ghosts.ToList()
                State = ArenaBandStationState.UserQso
                userCall.Decision.TrySetResult(True)
                Await allIn
                Return
            End If
            ' A user who called but lost is told so here, before any re-ask.
            If userCall IsNot Nothing Then userCall.Decision.TrySetResult(False)

            ' Asks again only for a garbled contest pile without an early pick or any user
            ' involvement, once per pile, on a 60% roll; the same callers then call again.
            If pick.Garbled AndAlso early < 0 AndAlso userCall Is Nothing AndAlso Not userStillSending AndAlso
               Not askedAgain AndAlso ctx.Contest IsNot Nothing AndAlso rnd.NextDouble() < GarbledAskShare Then
                If userListening Then ctx.Log?.Invoke("··", $"PILE-UP AT {Persona.Callsign}: NOBODY CAME THROUGH — ASKS AGAIN")
                Await Pause(pauseMs.Invoke(), ct)
                Await KeyAsync(ctx, If(rnd.NextDouble() < 0.6, "?", If(rnd.NextDouble() < 0.5, "AGN", "QRZ?")), ct)
                Await Pause(pauseMs.Invoke(), ct)
                _pileAskedAgain = True
                Await PileAsync(ctx, ghosts, True, ct)
                Return
            End If

            ' After an early pick the station pauses briefly before answering, since others may
            ' still be calling.
            If early >= 0 Then Await Pause(200 + rnd.Next(300), ct)
            Dim winner As ArenaBandGhost = ghosts(pick.Index)
            If ctx.Contest Is Nothing Then
                Await ConversationAsync(ctx, winner, caught, ct)
            ElseIf membersOnly Then
                ' Members-only refusals go out 70% of the time; otherwise a full exchange is
                ' worked with no closing ID.
                If rnd.NextDouble() < 0.7 Then
                    Await KeyAsync(ctx, ClassQsoContentGenerator.MembersOnlyRefusal(wonCall), ct)
                Else
                    Await KeyAsync(ctx, gen.BuildContestExchange(Persona, ctx.Contest, wonCall, True, False), ct)
                    Await Pause(pauseMs.Invoke(), ct)
                    Await KeyGhostAsync(ctx, winner, gen.BuildContestExchange(winner.Persona, ctx.Contest, Persona.Callsign, False, True), ct)
                    ctx.GhostQsoMade?.Invoke(Me, winner)
                    Await Pause(pauseMs.Invoke(), ct)
                    Dim final As String = gen.BuildContestFinal(Persona, True, ctx.Contest, False)
                    If Not String.IsNullOrEmpty(final) Then Await KeyAsync(ctx, final, ct)
                End If
            ElseIf caught IsNot Nothing AndAlso Not asksForCall Then
                ' The partial call goes out with the exchange, and the caller answers with its
                ' full call and exchange.
                Await KeyAsync(ctx, $"{caught} {ClassQsoContentGenerator.ContestExchangeText(Persona, ctx.Contest, True)}", ct)
                Await Pause(pauseMs.Invoke(), ct)
                Await KeyGhostAsync(ctx, winner, $"{wonCall} {ClassQsoContentGenerator.ContestExchangeText(winner.Persona, ctx.Contest, True)}", ct)
                ctx.GhostQsoMade?.Invoke(Me, winner)
                Await Pause(pauseMs.Invoke(), ct)
                Await KeyAsync(ctx, $"{wonCall} TU", ct)
            Else
                If asksForCall Then
                    Await AskForCallAsync(ctx, winner, caught, ct)
                    Await Pause(pauseMs.Invoke(), ct)
                End If
                Await KeyAsync(ctx, gen.BuildContestExchange(Persona, ctx.Contest, wonCall, True, True), ct)
                Await Pause(pauseMs.Invoke(), ct)
                Await KeyGhostAsync(ctx, winner, gen.BuildContestExchange(winner.Persona, ctx.Contest, Persona.Callsign, False, True), ct)
                ctx.GhostQsoMade?.Invoke(Me, winner)
                Await Pause(pauseMs.Invoke(), ct)
                ' One QSO in ten asks for the number again.
                If rnd.NextDouble() < 0.1 Then
                    Await KeyAsync(ctx, gen.BuildFillRequest("NR", True, False, False), ct)
                    Await Pause(pauseMs.Invoke(), ct)
                    Await KeyGhostAsync(ctx, winner, gen.BuildContestRepeat(winner.Persona, ctx.Contest, True), ct)
                    Await Pause(pauseMs.Invoke(), ct)
                End If
                Dim closing As String = ClosingText(gen.BuildContestFinal(Persona, True, ctx.Contest, winner.Persona.ClubMember), rnd)
                If Not String.IsNullOrEmpty(closing) Then Await KeyAsync(ctx, closing, ct)
            End If

            ' All call-ins must finish before the next round. The winner's pile ends here, and the
            ' others call again 70% of the time unless the station is about to leave its
            ' frequency.
            Await allIn
            _tuJustSent = True
            winner.EndPile()
            Dim others As List(Of ArenaBandGhost) = ghosts.Where(Function(g) g IsNot winner).ToList()
            Dim callAgainNow As Boolean = others.Count > 0 AndAlso rnd.NextDouble() < 0.7
            If callAgainNow AndAlso Threading.Volatile.Read(_leaveFrequencyRequested) AndAlso ctx.LeavingFrequency IsNot Nothing Then
                callAgainNow = False
            End If
            If Not callAgainNow Then EndPiles(others)
            If callAgainNow Then
                Await Pause(pauseMs.Invoke(), ct)
                Await PileAsync(ctx, others, True, ct)
                Return
            End If
            ' A pause of 0.8 to 2.3 s closes the pile before the life loop's next round.
            Await Pause(800 + rnd.Next(1500), ct)
        End Function

        ''' <summary>Asks for the rest of a partly copied call; the caller repeats it.</summary>
        Friend Async Function AskForCallAsync(ctx As ArenaBandContext, won As ArenaBandGhost, caught As String, ct As CancellationToken) As Task
            Dim callsign As String = won.Persona.Callsign
            ' The partial call with a question mark asks the caller to repeat; the caller sends
            ' its call once or twice with equal chance.
            Await KeyAsync(ctx, $"{caught}?", ct)
            Await Pause(300 + ctx.Rnd.Next(600), ct)
            Await KeyGhostAsync(ctx, won, If(ctx.Rnd.NextDouble() < 0.5, callsign, $"{callsign} {callsign}"), ct)
        End Function

        ''' <summary>A casual QSO between the station and the winning caller.</summary>
        Friend Async Function ConversationAsync(ctx As ArenaBandContext, won As ArenaBandGhost, caught As String, ct As CancellationToken) As Task
            Dim gen As ClassQsoContentGenerator = ClassQsoContentGenerator.Instance
            Dim rnd As Random = ctx.Rnd
            Dim randomPauseMs As New Func(Of Integer)(Function() 600 + rnd.Next(900))
            ' Names and QTH are exchanged only in the "standard" and "ragchew" styles, and only
            ' "ragchew" adds the two info overs.
            Dim style As String = StyleIdFor(ctx)
            ' The QSO is held in German only when both stations' entities are German-speaking;
            ' both personas are then taken in their German form.
            Dim german As Boolean = ClassQsoContentGenerator.IsGermanSpeakingEntity(EntityOf(Persona)) AndAlso
                ClassQsoContentGenerator.IsGermanSpeakingEntity(EntityOf(won.Persona))
            Dim mine As QsoPersona = gen.PersonaSpeaking(Persona, german)
            Dim theirs As QsoPersona = gen.PersonaSpeaking(won.Persona, german)
            Dim withNames As Boolean = style = "standard" OrElse style = "ragchew"
            Dim myName As String = If(withNames, mine.OpName, "")
            Dim theirName As String = If(withNames, theirs.OpName, "")
            ' A partly copied call is first asked back, and the caller answers as if to the CQ.
            If caught IsNot Nothing Then
                Await KeyAsync(ctx, $"{caught}?", ct)
                Await Pause(randomPauseMs.Invoke(), ct)
                Await KeyGhostAsync(ctx, won, gen.BuildAnswerToCq(theirs, mine.Callsign, False), ct)
                Await Pause(randomPauseMs.Invoke(), ct)
            End If
            Await KeyAsync(ctx, gen.BuildExchangeOver(mine, style, theirs.Callsign, "", False, True, "", "", True), ct)
            Await Pause(randomPauseMs.Invoke(), ct)
            Await KeyGhostAsync(ctx, won, gen.BuildExchangeOver(theirs, style, mine.Callsign, myName, True, False,
                mine.RstGiven.ToString(Globalization.CultureInfo.InvariantCulture), If(withNames, mine.Qth, ""), True), ct)
            Await Pause(randomPauseMs.Invoke(), ct)
            If style = "ragchew" Then
                Await KeyAsync(ctx, gen.BuildInfoOver(mine, theirs.Callsign, theirName, ""), ct)
                Await Pause(randomPauseMs.Invoke(), ct)
                Await KeyGhostAsync(ctx, won, gen.BuildInfoOver(theirs, mine.Callsign, myName, ""), ct)
                Await Pause(randomPauseMs.Invoke(), ct)
            End If
            ' Either final is skipped when it comes back empty; the QSO is reported and logged
            ' either way.
            Dim myFinal As String = gen.BuildFinal(mine, style, theirs.Callsign, theirName, True, If(withNames, theirs.Qth, ""))
            If Not String.IsNullOrEmpty(myFinal) Then
                Await KeyAsync(ctx, myFinal, ct)
                Await Pause(randomPauseMs.Invoke(), ct)
            End If
            Dim theirFinal As String = gen.BuildFinal(theirs, style, mine.Callsign, myName, False, If(withNames, mine.Qth, ""))
            If Not String.IsNullOrEmpty(theirFinal) Then
                Await KeyGhostAsync(ctx, won, theirFinal, ct)
            End If
            ctx.GhostQsoMade?.Invoke(Me, won)
            Dim heard As String = $"BAND QSO {Persona.Callsign} ↔ {won.Persona.Callsign}{If(german, " (DE)", "")} @ {ClassArenaVfo.Format(FrequencyHz)}"
            ctx.Log?.Invoke("··", heard)
            ctx.PostLog?.Invoke(heard)
        End Function

        ''' <summary>Keys one over of a ghost caller.</summary>
        Private Async Function KeyGhostAsync(ctx As ArenaBandContext, ghost As ArenaBandGhost, text As String, ct As CancellationToken) As Task
            ' Mirrors KeyAsync for a caller: posted always, keyed only with PlayGhost. While
            ' keying, the ghost is listed in OnAirGhosts instead of raising the band's
            ' transmitting event.
            If Not String.IsNullOrWhiteSpace(text) Then ctx.PostOver?.Invoke(ghost.Persona.Callsign, text)
            If String.IsNullOrWhiteSpace(text) OrElse ctx.PlayGhost Is Nothing Then Return
            ghost.KeySpans = ClassArenaBand.MorseKeySpans(text, ghost.Persona.Wpm)
            ghost.OverStartedUtc = DateTime.UtcNow
            ghost.IsTransmitting = True
            AddOnAirGhost(ghost)
            Try
                Await ctx.PlayGhost.Invoke(Me, ghost, text)
            Finally
                ' Clears the flag and the on-air entry even when playback fails or is cancelled.
                ghost.IsTransmitting = False
                RemoveOnAirGhost(ghost)
            End Try
            Await Halt(ct)
        End Function

    End Class
End Namespace
