Imports System.Threading
Namespace CW1
''' <summary>
''' A synthetic calling station. As an IArenaSetHolder, it keeps its set member until the pile ends
''' or it ages out.
''' </summary>
Public Class ArenaBandGhost
    Implements IArenaSetHolder

    ' Synthetic station's persona
    Public Property Persona As QsoPersona

    Friend Property SetLease As ArenaSetLease Implements IArenaSetHolder.SetLease

    ''' <summary>
    ''' The creation time starts the MaxPileLife window.
    ''' </summary>
    Private ReadOnly _createdUtc As DateTime = DateTime.UtcNow
    Private _pileDone As Boolean

    Friend Sub EndPile() Implements IArenaSetHolder.EndPile
        ' Paired with the volatile read in HoldsSetMember, so the flag is seen by readers on other
        ' threads.
        Volatile.Write(_pileDone, True)
    End Sub

    ' A de-faulted pile can strand EndPile, so a long-past ghost stands down anyway
    Friend ReadOnly Property HoldsSetMember As Boolean Implements IArenaSetHolder.HoldsSetMember
        Get
            Return Not Volatile.Read(_pileDone) AndAlso DateTime.UtcNow - _createdUtc < MaxPileLife
        End Get
    End Property

    ''' <summary>
    ''' After five minutes HoldsSetMember turns False even if EndPile never ran; a ghost created six
    ''' minutes ago no longer holds its member.
    ''' </summary>
    Friend Shared ReadOnly MaxPileLife As TimeSpan = TimeSpan.FromMinutes(5)

    Public Property Amplitude As Double

    ' NaN until the user hears it
    Public Property AmplitudeAtUser As Double = Double.NaN

    ' Percent flutter
    Public Property FlutterPercent As Double

    ' The amplitude at the user, else the seeded one
    Public ReadOnly Property HeardAmplitude As Double
        Get
            Return If(Double.IsNaN(AmplitudeAtUser), Amplitude, AmplitudeAtUser)
        End Get
    End Property

    ' Offset in Hz
    Public Property OffsetHz As Integer

    ' Call/pileup timings
    Public Property CallStartedUtc As Date

    Public Property CallEndedUtc As Date

    ' The number of identical repeats the call is broadcast again.
    Public Property CallRepeats As Integer = 1

    ' The timeline tx key state for the synthetic over
    Public Property IsTransmitting As Boolean

    ' The wall clock UTC instant this over's tape began playing
    Public Property OverStartedUtc As Date = Date.MinValue

    ' The rendered over's key-down spans, in Tape-ms
    Public Property KeySpans As IReadOnlyList(Of ValueTuple(Of Integer, Integer)) = Array.Empty(Of ValueTuple(Of Integer, Integer))

    Public Function IsKeyingAt(nowUtc As Date) As Boolean
        ' IsTransmitting gates the span check, so clearing it stops keying whatever KeySpans
        ' holds. The spans are read relative to OverStartedUtc.
        Return IsTransmitting AndAlso ClassArenaBand.IsKeyedAt(KeySpans, OverStartedUtc, nowUtc)
    End Function

End Class
End Namespace
