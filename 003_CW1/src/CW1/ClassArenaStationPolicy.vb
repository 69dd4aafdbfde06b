Namespace CW1

    ''' <summary>
    ''' The behaviour policy for one arena station, derived from its
    ''' QsoStyle: contest or conversational. Stateless: the constructor
    ''' derives everything from one flag, and each accessor is a pure read.
    ''' </summary>
    Public NotInheritable Class ClassArenaStationPolicy

        Public ReadOnly Property Conversational As Boolean

        ' How many times a station asks 'are you there?' before giving up.
        Public ReadOnly Property SilenceNudges As Integer = 3

        ' Conversational stations close the call over the air; contest
        ' stations send no courtesy sign-off.
        Public ReadOnly Property GoodbyeOnAir As Boolean

        Public ReadOnly Property LeaveAfterCqs As Integer

        Public ReadOnly Property RequireReport As Boolean

        ''' <summary>
        ''' The constructor is private, so ForStyle can only hand out these two instances.
        ''' </summary>
        Public Shared ReadOnly Contest As New ClassArenaStationPolicy(False)
        Public Shared ReadOnly ConversationalStyle As New ClassArenaStationPolicy(True)

        Private Sub New(conversational As Boolean)
            Me.Conversational = conversational
            GoodbyeOnAir = conversational
            LeaveAfterCqs = If(conversational, 5, 0)
            RequireReport = Not conversational
        End Sub

        ''' <summary>The policy for one QsoStyle, read from its mode.</summary>
        Public Shared Function ForStyle(style As QsoStyleDefinition) As ClassArenaStationPolicy
            ' A missing style is treated as contest.
            If style Is Nothing OrElse style.IsContest Then Return Contest
            Return ConversationalStyle
        End Function

        ''' <summary>How long this operator waits, unprompted, before asking
        ''' 'are you there?' after a call has gone dark. On the conversational
        ''' path the first nudge after a bare call comes sooner than every
        ''' later one; on the contest path each nudge waits longer, plus or
        ''' minus 1.2 seconds.</summary>
        Public Function SilenceNudgeDelayMs(nudgesSoFar As Integer, afterBareCall As Boolean,
                                            rnd As Random) As Integer
            If Conversational Then
                ' Random.Next(n) returns 0 to n-1. The first nudge after a bare call comes at 6000
                ' to 8999 ms, and later ones at 12000 to 17999 ms.
                If nudgesSoFar = 0 AndAlso afterBareCall Then Return 6000 + rnd.Next(3000)
                Return 12000 + rnd.Next(6000)
            End If
            ' The mean grows 3500 ms per earlier nudge. Nudge 0 lands at 4800 to 7200 ms; nudge 2
            ' lands at 11800 to 14200 ms.
            Return CInt(GaussLim(rnd, 6000 + 3500 * nudgesSoFar, 1200))
        End Function

        ''' <summary>The quiet after the last nudge before giving up. Zero
        ''' means no give-up at all for contest stations.</summary>
        Public Function GiveUpDelayMs(rnd As Random) As Integer
            If Not Conversational Then Return 0
            Return 20000 + rnd.Next(10000)
        End Function

        ''' <summary>After a double-call: the operator settles, then answers.</summary>
        Public Function DoubleRecoveryDelayMs(rnd As Random) As Integer
            If Not Conversational Then Return 1200 + rnd.Next(1000)
            Return 2200 + rnd.Next(1800)
        End Function

        ''' <summary>Reading the exchange before answering; on the
        ''' conversational path scaled by the station's reaction speed.</summary>
        Public Function ThinkTimeMs(rnd As Random, reactionSpeedFactor As Double) As Integer
            If Conversational Then
                ' With a factor of 1.5, this gives about 600 to 1948 ms.
                Return CInt((400 + rnd.Next(900)) * reactionSpeedFactor)
            End If
            Return 100 + rnd.Next(500)
        End Function

        ''' <summary>The pause before a chaser opens with his callsign.</summary>
        Public Function FirstReplyDelayMs(rnd As Random) As Integer
            If Not Conversational Then Return 100 + rnd.Next(500)
            ' Next(1201) makes the upper end inclusive: 300 to 1500 ms.
            Return 300 + rnd.Next(1201)
        End Function

        ''' <summary>The share of chasers who tail-end to a conversational CQ.
        ''' Zero for contest stations; polite half-duplex operators tail-end
        ''' less, 12 percent against 22.</summary>
        Public Function TailEndShare(politeHalfDuplex As Boolean) As Double
            If Not Conversational Then Return 0
            Return If(politeHalfDuplex, 0.12, 0.22)
        End Function

        ''' <summary>The tail-ender's arrival gap behind the primary call.</summary>
        Public Function TailEndDelayMs(rnd As Random) As Integer
            Return 900 + rnd.Next(1600)
        End Function

        ''' <summary>How many calls a chase sends while left behind: two for
        ''' conversational stations, one for contest stations.</summary>
        Public ReadOnly Property LeftBehindCalls As Integer
            Get
                Return If(Conversational, 2, 1)
            End Get
        End Property

        ''' <summary>The pause between left-behind calls.</summary>
        Public Function LeftBehindPauseMs(rnd As Random) As Integer
            If Not Conversational Then Return 2000 + rnd.Next(1500)
            Return 6000 + rnd.Next(3000)
        End Function

        ''' <summary>The gap between stations. Identical in every style.</summary>
        Public Function RespawnDelayMs(rnd As Random) As Integer
            ' Between 2000 and 4499 ms.
            Return 2000 + rnd.Next(2500)
        End Function

        ''' <summary>The shared noise generator. Summing three uniform draws and
        ''' clamping keeps the distribution tight around the mean while the
        ''' hard limit still holds.</summary>
        Private Shared Function GaussLim(rnd As Random, mean As Double, limit As Double) As Double
            ' The three draws sum to between 0 and 3, with mean 1.5, so g falls between -1 and 1,
            ' centred on 0. Draws of 0.2, 0.5 and 0.8 give g = 0, which is exactly the mean.
            Dim g As Double = (rnd.NextDouble() + rnd.NextDouble() + rnd.NextDouble()) / 1.5 - 1.0
            Return mean + Math.Max(-1.0, Math.Min(1.0, g)) * limit
        End Function

        ''' <summary>How far off the caller a tail-ender calls: 50 to 300 Hz either side.</summary>
        Public Function ReliefDialOffsetHz(rnd As Random) As Long
            Return (50 + rnd.Next(251)) * If(rnd.Next(2) = 0, -1, 1)
        End Function

    End Class
End Namespace
