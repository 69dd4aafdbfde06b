Imports System.Threading

Namespace CW1

    ''' <summary>Where an arena set member wants to be next: calling CQ on a
    ''' band and frequency, searching a band, or QRT.</summary>
    Friend Structure ArenaMemberPlace

        Public Sub New(state As ArenaMemberState, bandMeters As Integer, Optional frequencyHz As Long = 0)
            Me.State = state
            Me.BandMeters = bandMeters
            ' Only a Running place keeps a frequency; searching and QRT places always store 0.
            Me.FrequencyHz = If(state = ArenaMemberState.Running, frequencyHz, 0)
        End Sub

        Public State As ArenaMemberState
        Public BandMeters As Integer
        Public FrequencyHz As Long

        Public Overrides Function ToString() As String
            Select Case State
                Case ArenaMemberState.Running
                    Return $"CQ {BandMeters} M {ClassArenaVfo.Format(FrequencyHz)}"
                Case ArenaMemberState.Searching
                    Return $"S&P {BandMeters} M"
                Case Else
                    Return "QRT"
            End Select
        End Function

    End Structure

    ''' <summary>The seat a persona holds in an arena set. The first holder
    ''' to claim it binds it, and release happens once only. With no holder
    ''' the seat stays live until its grace window lapses.</summary>
    Friend NotInheritable Class ArenaSetLease

        Friend ReadOnly Member As ArenaStationMember
        Friend ReadOnly Role As ArenaSetRole
        Friend ReadOnly BandMeters As Integer
        Friend ReadOnly TakenUtc As Date

        Private ReadOnly _graceUntilUtc As Date
        Private _holder As IArenaSetHolder
        Private _released As Integer

        Friend Property NextPlace As ArenaMemberPlace?

        Friend Sub New(member As ArenaStationMember, role As ArenaSetRole, bandMeters As Integer,
                       nowUtc As Date, graceSeconds As Double)
            Me.Member = member
            Me.Role = role
            Me.BandMeters = bandMeters
            TakenUtc = nowUtc
            ' The grace window is at least one second, even when zero or a negative number is
            ' passed.
            _graceUntilUtc = nowUtc.AddSeconds(Math.Max(1.0, graceSeconds))
        End Sub

        ''' <summary>Binds the seat to a holder, first holder wins; a claim
        ''' by another holder fails, a repeat by the same holder succeeds.</summary>
        Friend Function Claim(holder As IArenaSetHolder) As Boolean
            If holder Is Nothing Then Return False
            ' The holder is set only if none is set yet. Either way the prior value comes back, in
            ' one atomic step.
            Dim previous = Interlocked.CompareExchange(_holder, holder, Nothing)
            ' A repeat claim by the same holder succeeds, so retrying is harmless.
            Return previous Is Nothing OrElse ReferenceEquals(previous, holder)
        End Function

        Friend ReadOnly Property Holder As IArenaSetHolder
            Get
                Return Volatile.Read(_holder)
            End Get
        End Property

        Friend ReadOnly Property IsReleased As Boolean
            Get
                Return Volatile.Read(_released) <> 0
            End Get
        End Property

        ''' <summary>The once-only gate: True for the first caller only.</summary>
        Friend Function MarkReleased() As Boolean
            ' Only the caller that swaps out the 0 gets True. Every later caller, on any thread,
            ' gets False.
            Return Interlocked.Exchange(_released, 1) = 0
        End Function

        ''' <summary>True while this seat is unreleased and either its holder
        ''' still holds the set member or, with no holder, the grace window
        ''' has not lapsed.</summary>
        Friend Function IsLive(nowUtc As Date) As Boolean
            If IsReleased Then Return False
            Dim current = Holder
            ' An unheld seat lives until the caller's clock reaches the grace end; the comparison
            ' is strict.
            If current Is Nothing Then Return nowUtc < _graceUntilUtc
            ' Once a holder binds, the grace window no longer matters; liveness follows the holder
            ' alone.
            Return current.HoldsSetMember
        End Function

        ''' <summary>Hands a persona's current lease to a new holder when that
        ''' lease is unreleased and has no holder yet; Nothing otherwise, and
        ''' on a lost claim race.</summary>
        Friend Shared Function ClaimPending(persona As QsoPersona, holder As IArenaSetHolder) As ArenaSetLease
            ' A null persona, or one without a set member, yields Nothing.
            Dim member = persona?.SetMember
            If member Is Nothing Then Return Nothing
            Dim current = member.CurrentLease
            ' Another holder can still claim between this check and Claim. Claim then returns
            ' False, and Nothing is returned.
            If current Is Nothing OrElse current.IsReleased OrElse current.Holder IsNot Nothing Then Return Nothing
            Return If(current.Claim(holder), current, Nothing)
        End Function

    End Class
End Namespace
