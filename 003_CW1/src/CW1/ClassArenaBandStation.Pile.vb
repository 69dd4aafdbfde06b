Imports System.Threading

Namespace CW1

Partial Public Class ClassArenaBandStation

    ''' <summary>The operator the station's run answers with (<see cref="Op"/>).</summary>
    Public ReadOnly Property [Operator] As ClassQsoSimOperator
        Get
            Return Op
        End Get
    End Property

    ''' <summary>The frequency the station runs on.</summary>
    Public ReadOnly Property RunFrequencyHz As Long
        Get
            Return FrequencyHz
        End Get
    End Property

    ''' <summary>The band segment the station sits in (<see cref="Band"/>).</summary>
    Public ReadOnly Property Segment As ClassArenaBandPlan.BandEntry
        Get
            Return Band
        End Get
    End Property

    ''' <summary>Whether a CQ at this band activity draws a caller.</summary>
    Public Shared Function ProbabilityOfDrawingCaller(activity As Integer, rnd As Random) As Boolean
        Return rnd.NextDouble() < CallerDrawShare(activity)
    End Function

    ''' <summary>How many callers answer a CQ (<see cref="RollPileSize"/>), on a busy band unless
    ''' an activity is given.</summary>
    Public Shared Function PileSize(rnd As Random, Optional activity As Integer = 9) As Integer
        Return RollPileSize(rnd, activity)
    End Function

    ''' <summary>The call the runner takes out of a pile-up collision (<see cref="PickFromPile"/>).</summary>
    Public Shared Function PickPileCaller(callers As IList(Of ArenaPileCaller), rnd As Random) As ArenaPilePick
        Return PickFromPile(callers, rnd)
    End Function

    ''' <summary>The early answer while the pile still calls (<see cref="EarlyCandidate"/>).</summary>
    Private Function EarlyPileAnswer(ctx As ArenaBandContext, ghosts As List(Of ArenaBandGhost),
                                     callIns As List(Of Task), pileStartUtc As DateTime) As Integer
        Return EarlyCandidate(ctx, ghosts, callIns, pileStartUtc)
    End Function

End Class

End Namespace
