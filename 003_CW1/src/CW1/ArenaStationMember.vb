Imports System.Threading

Namespace CW1
''' <summary>
''' One member of a transmitting station set: the static identity
''' (callsign, home band, station-key, IARU-HQ, transmitter count,
''' joined time) together with its runtime state.
'''
''' The mutable runtime stuff &#8212; state, actual band, frequency, since-when
''' &#8212; is read through the owning set's lock.
''' </summary>
Friend NotInheritable Class ArenaStationMember
    Friend ReadOnly Persona As QsoPersona
    Friend ReadOnly Callsign As String
    Friend ReadOnly HomeBandMeters As Integer
    Friend ReadOnly Transmitters As Integer
    Friend ReadOnly Key As String
    Friend ReadOnly IsIaruHq As Boolean
    Friend ReadOnly JoinedUtc As DateTime

    ''' <summary>
    ''' Where this station sits relative to our own S-meter right now.
    ''' NaN until first rolled; read through <see cref="StationDbOr"/>.
    ''' </summary>
    Friend Property StationDb As Double = Double.NaN

    ''' <summary>
    ''' This station's base CW signal level, 0..1 &#8212; rolled on first use,
    ''' kept for the station's whole stay so each keeps its relative
    ''' loudness. NaN until first rolled.
    ''' </summary>
    Friend Property BaseAmplitude As Double = Double.NaN

    ''' <summary>
    ''' Whether this member is currently the pileup's activator.
    ''' </summary>
    Friend Property Activator As Boolean

    ''' <summary>Home-band WPM &#8212; the speed we work them at. The member
    ''' reverts to it through <see cref="BackToOwnSpeed"/>.</summary>
    Friend ReadOnly HomeWpm As Integer

    ''' <summary>The portable-prefix decoration an activator configures with;
    ''' Nothing until set.</summary>
    Friend Property Lids As (LidsVariant As String, ActiveLid As Boolean, LotwLid As Boolean)?

    Friend State As ArenaMemberState
    Friend BandMeters As Integer
    Friend FrequencyHz As Long
    Friend SinceUtc As DateTime

    Private _lease As ArenaSetLease
    ''' <summary>
    ''' The member's live worked-by-a-tx lease, read and written with
    ''' volatile semantics so concurrent workers see the latest value.
    ''' </summary>
    Friend Property CurrentLease As ArenaSetLease
        Get
            Return Volatile.Read(_lease)
        End Get
        Set(value As ArenaSetLease)
            Volatile.Write(_lease, value)
        End Set
    End Property

    Private _qsoCount As Integer
    ''' <summary>A member's running QSO total this activity session &#8212;
    ''' bumped through <see cref="AddQsos"/>.</summary>
    Friend ReadOnly Property QsoCount As Integer
        Get
            Return Volatile.Read(_qsoCount)
        End Get
    End Property

    ''' <summary>Atomic counter increment &#8212; returns the new total.
    ''' Negative counts are ignored.</summary>
    Friend Function AddQsos(n As Integer) As Integer
        ' Negative n is clamped to zero, so the total never goes down; n <= 0 just returns the
        ' current total. Interlocked.Add wraps rather than throwing on overflow.
        Return Interlocked.Add(_qsoCount, Math.Max(0, n))
    End Function

    Private ReadOnly _rollLock As New Object

    Friend Sub New(persona As QsoPersona, place As ArenaMemberPlace, nowUtc As DateTime, rnd As Random)
        Me.Persona = persona
        ' A Nothing persona gives an empty callsign. Trimming and upper-casing must happen before
        ' KeyFor, so " dl1abc" and "DL1ABC" give the same Key.
        Callsign = If(persona?.Callsign, "").Trim().ToUpperInvariant()
        HomeBandMeters = ClassArenaStationSet.HomeBandFor(persona, place.BandMeters)
        Key = ClassArenaStationSet.KeyFor(Callsign, HomeBandMeters)
        IsIaruHq = persona IsNot Nothing AndAlso persona.IaruHqText.Length > 0
        ' Always at least 1, even when the persona is Nothing or reports 0 or a negative count.
        Transmitters = If(persona IsNot Nothing, Math.Max(1, persona.Transmitters), 1)
        JoinedUtc = nowUtc
        SinceUtc = nowUtc
        State = place.State
        BandMeters = place.BandMeters
        FrequencyHz = place.FrequencyHz
        ' The three draws happen in this fixed order, so reordering them changes what every member
        ' gets for a given seed.
        FlutterRoll = rnd.NextDouble()
        QsbRoll = rnd.NextDouble()
        DepthRoll = rnd.NextDouble()
        ' A value of 0 means there is no home speed, and BackToOwnSpeed then leaves Persona.Wpm
        ' unchanged.
        HomeWpm = If(persona IsNot Nothing, persona.Wpm, 0)
    End Sub

    ''' <summary>Revert to <see cref="HomeWpm"/>.</summary>
    Friend Sub BackToOwnSpeed()
        If HomeWpm > 0 AndAlso Persona IsNot Nothing Then Persona.Wpm = HomeWpm
    End Sub

    ''' <summary>The variance rolls, drawn once from the seeded RNG when the
    ''' member is created, so a member's behaviour follows the seed rather
    ''' than the clock.</summary>
    Friend ReadOnly FlutterRoll As Double
    Friend ReadOnly QsbRoll As Double
    Friend ReadOnly DepthRoll As Double

    ''' <summary>This member's base CW level for the session, rolled once on
    ''' first use so a station keeps the loudness difference to the others
    ''' across its whole stay.</summary>
    Friend Function BaseAmplitudeOr(roll As Func(Of Double)) As Double
        SyncLock _rollLock
            ' The roll runs at most once, inside the lock, so concurrent first callers all get the
            ' same value. If roll returns NaN, the next call rolls again.
            If Double.IsNaN(BaseAmplitude) Then BaseAmplitude = roll()
            Return BaseAmplitude
        End SyncLock
    End Function

    ''' <summary>This member's station-to-us S-meter parity, first-touch lazy
    ''' like <see cref="BaseAmplitudeOr"/>. NaN until first rolled.</summary>
    Friend Function StationDbOr(roll As Func(Of Double)) As Double
        SyncLock _rollLock
            ' Shares _rollLock with BaseAmplitudeOr, so the two lazy rolls never run at the same
            ' time.
            If Double.IsNaN(StationDb) Then StationDb = roll()
            Return StationDb
        End SyncLock
    End Function

    Friend ReadOnly Property Place As ArenaMemberPlace
        Get
            ' Builds a new value from three fields that are read separately. Read it under the
            ' owning set's lock so the fields agree.
            Return New ArenaMemberPlace(State, BandMeters, FrequencyHz)
        End Get
    End Property

    ''' <summary>Where this runner goes when it leaves its frequency, without a band
    ''' choice of its own: 40 % S&amp;P on its band, 25 % S&amp;P and 25 % CQ (at a spot inside
    ''' the band) on another contest band, 10 % QRT.</summary>
    Friend Function DrawLeavePlace() As ArenaMemberPlace
        Dim roll = SharedRandom.NextDouble()
        If roll < 0.4 Then Return New ArenaMemberPlace(ArenaMemberState.Searching, BandMeters, 0L)
        If roll >= 0.9 Then Return New ArenaMemberPlace(ArenaMemberState.Qrt, BandMeters, 0L)
        Dim others = ClassArenaBandPlan.ContestMeters.Where(Function(m) m <> BandMeters).ToList()
        Dim other = ClassArenaBandPlan.ByMeters(others(SharedRandom.Next(others.Count)))
        If roll < 0.65 Then Return New ArenaMemberPlace(ArenaMemberState.Searching, other.Meters, 0L)
        Return New ArenaMemberPlace(ArenaMemberState.Running, other.Meters,
                                    other.StartHz + CLng(SharedRandom.NextDouble() * other.WidthHz))
    End Function

    ''' <summary>Whether the member can call as one who knows the call: any call but its own.</summary>
    Friend Function KnowsCall(callsign As String) As Boolean
        Dim c = If(callsign, "").Trim().ToUpperInvariant()
        Return c.Length > 0 AndAlso c <> Me.Callsign
    End Function

End Class
End Namespace
