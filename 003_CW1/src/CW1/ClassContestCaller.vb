Namespace CW1

''' <summary>
''' One station calling the user in the pile: its persona and simulated operator, where it sits in
''' the pile, its signal, and what has passed between it and the user in the current QSO.
''' </summary>
Public Class ClassContestCaller
    Implements IArenaSetHolder

    Public Sub New(persona As QsoPersona, Optional op As ClassQsoSimOperator = Nothing)
        Me.Persona = persona
        Me.Op = op
        SetLease = ArenaSetLease.ClaimPending(persona, Me)
        ' A set member sends its own running number; a station outside the set one from 1 to 250.
        SerialSent = If(persona?.SetMember IsNot Nothing, persona.SerialGiven, SharedRandom.Next(1, 251))
    End Sub

    ''' <summary>The station set member this caller holds while it calls (Nothing outside a set).</summary>
    Friend ReadOnly SetLease As ArenaSetLease

    Private ReadOnly Property HeldSetLease As ArenaSetLease Implements IArenaSetHolder.SetLease
        Get
            Return SetLease
        End Get
    End Property

    ''' <summary>A pile caller keeps its member until it is gone, whatever pile ends.</summary>
    Friend Sub EndPile() Implements IArenaSetHolder.EndPile
    End Sub

    Friend ReadOnly Property HoldsSetMember As Boolean Implements IArenaSetHolder.HoldsSetMember
        Get
            Return State <> ContestCallerState.Gone
        End Get
    End Property

    Public ReadOnly Property Persona As QsoPersona
    Public ReadOnly Property Op As ClassQsoSimOperator
    Public Property State As ContestCallerState = ContestCallerState.Waiting

    ' ---- the signal ----
    Public Property FrequencyHz As Long
    ''' <summary>The caller's tone against the user's pitch.</summary>
    Public Property PitchOffsetHz As Integer
    Public Property Amplitude As Double = 1.0
    Public Property QsbPercent As Double
    Public Property FlutterPercent As Double
    ''' <summary>The band station behind this caller, when it came off the band.</summary>
    Public Property BandStation As ClassArenaBandStation

    ' ---- behaviour ----
    ''' <summary>Calls left before the caller gives up.</summary>
    Public Property Patience As Integer = 5
    Public Property Skill As Integer = 1
    ''' <summary>A lid's report in place of the clean one, e.g. "57N"; Nothing for none.</summary>
    Public Property LidRstText As String
    Public Property LidImpatient As Boolean
    ''' <summary>A pile caller pushed aside while another QSO runs.</summary>
    Public Property Parked As Boolean

    ' ---- the current over ----
    Public Property OverText As String = ""
    Public Property OverStartedUtc As Date = Date.MinValue
    Public Property KeySpans As IReadOnlyList(Of ValueTuple(Of Integer, Integer)) = Array.Empty(Of ValueTuple(Of Integer, Integer))
    Public Property Sounding As Boolean
    Public Property SoundingEndedUtc As Date = Date.MinValue
    ''' <summary>A station over cut this caller's over short.</summary>
    Public Property VoiceCut As Boolean

    ' ---- the QSO with the user ----
    Public Property InteractionSeq As Integer
    Public Property ReplyTimerSeq As Integer
    Public Property QuietNudges As Integer
    ''' <summary>A reply held back while the user was sending, with the state and interaction it belongs to.</summary>
    Public Property HeldReply As String
    Public Property HeldReplyState As QsoOperatorState
    Public Property HeldReplySeq As Integer
    Public Property UserSentReport As Boolean
    Public Property UserSentNumeric As Boolean
    ''' <summary>The serial this caller sent, 0 before it sent one.</summary>
    Public Property SerialSent As Integer
    Public Property AwaitingCallConfirm As Boolean
    Public Property AwaitingTuConfirm As Boolean
    ''' <summary>The user's call as the caller miscopied it, or Nothing.</summary>
    Public Property BustedMyCall As String
    ''' <summary>The part of the user's call the caller copied, or Nothing.</summary>
    Public Property PartialMyCall As String
    Public Property NeedsMyCallAgain As Boolean

    Public Function IsKeyingAt(nowUtc As Date) As Boolean
        Return Sounding AndAlso ClassArenaBand.IsKeyedAt(KeySpans, OverStartedUtc, nowUtc)
    End Function

    ''' <summary>The over as this caller sends it: a lid's report replaces the first report word
    ''' (5NN, 599 or ENN standing alone), nothing else.</summary>
    Public Function ShapeText(text As String) As String
        If String.IsNullOrEmpty(LidRstText) OrElse String.IsNullOrEmpty(text) Then Return text
        Dim words = text.Split(" "c)
        For i = 0 To words.Length - 1
            If words(i) = "5NN" OrElse words(i) = "599" OrElse words(i) = "ENN" Then
                words(i) = LidRstText
                Exit For
            End If
        Next
        Return String.Join(" ", words)
    End Function

End Class

End Namespace
