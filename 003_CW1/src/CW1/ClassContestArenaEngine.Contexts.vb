Imports System.Threading

Namespace CW1
Partial Public Class ClassContestArenaEngine

    ''' <summary>The engine and the band conditions a set tick works with.</summary>
    Friend NotInheritable Class ConditionsContext
        Public Engine As ClassContestArenaEngine
        Public Conditions As ClassArenaBandConditions
        Public Sub New(other As ConditionsContext)
            If other IsNot Nothing Then Engine = other.Engine : Conditions = other.Conditions
        End Sub
    End Class

    ''' <summary>One home band of the HQ pass.</summary>
    Friend NotInheritable Class BandLoopContext
        Public Context As ConditionsContext
        Public HomeMeters As Integer
        Public Sub New(other As BandLoopContext)
            If other IsNot Nothing Then Context = other.Context : HomeMeters = other.HomeMeters
        End Sub
        ''' <summary>A new persona for an HQ station of this band.</summary>
        Public Function CreateMeterPersona() As QsoPersona
            Dim engine = Context.Engine
            Dim cfg = engine._cfg
            If cfg Is Nothing Then Return Nothing
            Return engine.CreateConcurrentMemberPersona(False, HomeMeters)
        End Function
    End Class

    ''' <summary>The band entry and the acceptance weight of the HQ pass.</summary>
    Friend NotInheritable Class BandMemberContext
        Public MeterContext As BandLoopContext
        Public Segment As ClassArenaBandPlan.BandEntry
        Public Weight As Func(Of QsoPersona, Double)
        Public Sub New(other As BandMemberContext)
            If other IsNot Nothing Then MeterContext = other.MeterContext : Segment = other.Segment : Weight = other.Weight
        End Sub
        Public Function Acceptance(p As QsoPersona) As Double
            Dim c = MeterContext.Context.Conditions
            Return If(c Is Nothing OrElse p Is Nothing, 1.0, c.Acceptance(Segment, p.Callsign))
        End Function
        ''' <summary>An HQ member at home on this band (or with no home band).</summary>
        Public Function MatchesHomeBand(m As ArenaStationMember) As Boolean
            Return m IsNot Nothing AndAlso m.IsIaruHq AndAlso (m.HomeBandMeters <= 0 OrElse m.HomeBandMeters = MeterContext.HomeMeters)
        End Function
    End Class

    ''' <summary>The band and conditions a data runner joins under.</summary>
    Friend NotInheritable Class ConditionsAcceptanceContext
        Public Segment As ClassArenaBandPlan.BandEntry
        Public Conditions As ClassArenaBandConditions
        Public Sub New(other As ConditionsAcceptanceContext)
            If other IsNot Nothing Then Segment = other.Segment : Conditions = other.Conditions
        End Sub
        Public Function Acceptance(p As QsoPersona) As Double
            Return If(Conditions Is Nothing OrElse p Is Nothing, 1.0, Conditions.Acceptance(Segment, p.Callsign))
        End Function
    End Class

    ''' <summary>The running counts and rates of one set tick.</summary>
    Friend NotInheritable Class MeterTracker
        Public Engine As ClassContestArenaEngine
        ''' <summary>The tick's length in minutes.</summary>
        Public RunsPerHour As Double
        Public MeterLevels As Dictionary(Of Integer, Double)
        Public RunMinutes As Func(Of Integer, Double)
        Public MeterCounts As Dictionary(Of Integer, Integer)
        Public Sub New(other As MeterTracker)
            If other IsNot Nothing Then
                Engine = other.Engine : RunsPerHour = other.RunsPerHour : MeterLevels = other.MeterLevels
                RunMinutes = other.RunMinutes : MeterCounts = other.MeterCounts
            End If
        End Sub
        ''' <summary>The band's activity level (0..1), read once per tick.</summary>
        Public Function GetMeterLevel(meters As Integer) As Double
            Dim level As Double
            If MeterLevels.TryGetValue(meters, level) Then Return level
            Dim c = Engine._conditions
            Dim seg = ClassArenaBandPlan.ByMeters(meters)
            level = If(c Is Nothing OrElse seg Is Nothing, 1.0, ClassArenaBandConditions.FillFor(c.BandStats(seg).Activity))
            MeterLevels(meters) = level
            Return level
        End Function
        ''' <summary>The chance that a run on the band ends this tick: runs last about an hour on
        ''' a lively band, less on a quiet one.</summary>
        Public Function RunRate(meters As Integer) As Double
            Return RunsPerHour / 60.0 * (1.5 - 0.5 * GetMeterLevel(meters))
        End Function
        Public Sub AddMeterCount(meters As Integer, delta As Integer)
            Dim n As Integer
            MeterCounts.TryGetValue(meters, n)
            MeterCounts(meters) = n + delta
        End Sub
    End Class

    Friend NotInheritable Class PopulateContext
        Public Tracker As MeterTracker
        Public Conditions As ClassArenaBandConditions
        Public Sub New(other As PopulateContext)
            If other IsNot Nothing Then Tracker = other.Tracker : Conditions = other.Conditions
        End Sub
    End Class

    Friend NotInheritable Class BandEntryContext
        Public Tracker As PopulateContext
        Public MeterEntry As KeyValuePair(Of Integer, Integer)
        Public Sub New(other As BandEntryContext)
            If other IsNot Nothing Then Tracker = other.Tracker : MeterEntry = other.MeterEntry
        End Sub
    End Class

    ''' <summary>Another band that gets new runners this tick.</summary>
    Friend NotInheritable Class OtherBandContext
        Public Context As BandEntryContext
        Public Segment As ClassArenaBandPlan.BandEntry
        Public Filter As Func(Of ArenaStationMember, Boolean)
        Public Sub New(other As OtherBandContext)
            If other IsNot Nothing Then Context = other.Context : Segment = other.Segment
        End Sub
        ''' <summary>A searcher that may start a run here (HQ members only where their places are free).</summary>
        Public Function PassesRunStart(m As ArenaStationMember) As Boolean
            Dim engine = Context.Tracker.Tracker.Engine
            Return engine.MayStartRun(m, Context.MeterEntry.Key, False)
        End Function
    End Class

    Friend NotInheritable Class BandLaunchContext
        Public BandContext As ArenaBandContext
        Public Token As CancellationToken
        Public Sub New(other As BandLaunchContext)
            If other IsNot Nothing Then BandContext = other.BandContext : Token = other.Token
        End Sub
    End Class

    ''' <summary>One new station's life on the user's band.</summary>
    Friend NotInheritable Class RunLifeContext
        Public Context As BandLaunchContext
        Public Station As ClassArenaBandStation
        Public Sub New(other As RunLifeContext)
            If other IsNot Nothing Then Context = other.Context : Station = other.Station
        End Sub
        Public Function RunLife() As Task
            Return Station.RunLifeAsync(Context.BandContext, Context.Token)
        End Function
    End Class

    ''' <summary>One band station's over: logs the moment the station joins the receiver.</summary>
    Friend NotInheritable Class StationJoinLogger
        Public Engine As ClassContestArenaEngine
        Public BandStation As ClassArenaBandStation
        Public Text As String
        Public Persona As QsoPersona
        Public Sub LogJoin(lateMs As Integer)
            If lateMs > 0 AndAlso Persona IsNot Nothing Then
                Engine.LogLine("··", $"{Persona.Callsign} JOINS THE RECEIVER {lateMs} MS INTO THE OVER")
            End If
        End Sub
    End Class

    ''' <summary>The engine and the session token of the own-TX pump.</summary>
    Friend NotInheritable Class CancelContext
        Public Engine As ClassContestArenaEngine
        Public Token As CancellationToken
    End Class

    ''' <summary>One own message of the pump: its send, its abort generation and the callback
    ''' when it went out whole.</summary>
    Friend NotInheritable Class OwnTxCompletion
        Public Context As CancelContext
        Public PendingTx As PendingOwnTx
        Public Generation As Integer
        Public Sub RaiseAppend()
            Context.Engine.ShowOwnInTx(PendingTx.Text)
        End Sub
        ''' <summary>Runs the message's callback unless an abort came since it was sent.</summary>
        Public Sub CompleteIfCurrent()
            If Generation = Volatile.Read(Context.Engine._ownAbortGeneration) Then PendingTx.OnCompleted?.Invoke()
        End Sub
    End Class

    Partial Friend NotInheritable Class LidImpatientContext
        Public Parent As CancelContext
        Public Caller As ClassContestCaller
    End Class

End Class
End Namespace
