' These are small state holders nested in the arena engine. Each one captures a cancellation
' token, a timestamp or generation snapshot, and an engine reference for one delayed background
' action: a pile-up sweep, a silence give-up, a double-call recovery, an S&P CQ spawn, or a band
' station's life. The timed actions sleep through ClassArenaQuietWait.Slept and then re-check the
' engine against the captured snapshot. If anything moved on, they quietly exit instead of acting
' on stale state. None of the copy constructors copy the engine reference, so it must be assigned
' before any async method runs.
Imports System.Threading

Namespace CW1

    Partial Public Class ClassContestArenaEngine

        Partial Friend NotInheritable Class LidImpatientContext

            Friend Async Function StartCallerAsync() As Task
                ' The caller answers with tail-end text after a delay of 300 + Next(600), which is
                ' 300 to 899 ms, on the parent's token.
                Await Parent.Engine.CallInFromPileUpAsync(Caller, ClassQsoContentGenerator.Instance.BuildTailEnd(Caller.Persona),
                                                          300 + _rnd.Next(600), Parent.Token)
            End Function

        End Class

        Friend NotInheritable Class PileUpSweepState
            Public QuietDelayMs As Integer
            Public CancelToken As CancellationToken
            Public LastTxUtc As DateTime
            Public Engine As ClassContestArenaEngine

            ''' <summary>
            ''' A Nothing source leaves every field at its default. Engine is not copied.
            ''' </summary>
            Public Sub New(other As PileUpSweepState)
                If other IsNot Nothing Then
                    QuietDelayMs = other.QuietDelayMs
                    CancelToken = other.CancelToken
                    LastTxUtc = other.LastTxUtc
                End If
            End Sub

            Friend Function CallCallerAsync(c As ClassContestCaller) As Task
                ' The start delay is _rnd.Next(500), so 0 to 499 ms, giving each stayer its own
                ' random start.
                Return Engine.CallInFromPileUpAsync(c, ClassQsoContentGenerator.Instance.BuildTailEnd(c.Persona), _rnd.Next(500), CancelToken)
            End Function

            Friend Async Function SweepPileUpAsync() As Task
                ' When Slept returns False the sweep is dropped without touching the pile-up.
                If Not Await ClassArenaQuietWait.Slept(QuietDelayMs, CancelToken) Then Exit Function
                ' The sweep is abandoned if any of these hold: the engine stopped, a QSO partner
                ' was picked, we are transmitting, the user is keying, or _lastOwnTxUtc no longer
                ' matches the snapshot (another own transmission happened since this sweep was
                ' scheduled).
                If Not Engine.IsRunning OrElse Engine.QsoHasActivePartner OrElse Engine._router.IsOwnTransmitting _
                    OrElse Engine._lastOwnTxUtc <> LastTxUtc OrElse Engine._userKeyingActive Then Exit Function
                Dim stayers As New List(Of ClassContestCaller)
                For Each bg In Engine.QsoPileUpSnapshot()
                    ' Each caller independently stays with probability 0.7. With 10 callers, about
                    ' 7 stay on average and the rest leave with "GAVE UP".
                    If _rnd.NextDouble() < 0.7 Then
                        stayers.Add(bg)
                    Else
                        Engine.LeavePileUp(bg, "GAVE UP")
                    End If
                Next
                ' If everyone left, there is nobody left to call.
                If stayers.Count = 0 Then Exit Function
                ' All stayers call concurrently, and the sweep completes only when every call has
                ' finished.
                Await Task.WhenAll(stayers.Select(Function(c) CallCallerAsync(c)))
            End Function
        End Class

        Friend NotInheritable Class AnswerRepeatContext
            Public Policy As ClassArenaStationPolicy
            Public IsAnswering As Boolean
            Public GiveUpToken As CancellationToken
            Public [Operator] As ClassQsoSimOperator
            Public RepeatGeneration As Integer
            Public SilenceTxUtc As DateTime
            Public Engine As ClassContestArenaEngine

            ''' <summary>
            ''' Copies every field except Engine, which the caller must set.
            ''' </summary>
            Public Sub New(other As AnswerRepeatContext)
                If other IsNot Nothing Then
                    Policy = other.Policy
                    IsAnswering = other.IsAnswering
                    GiveUpToken = other.GiveUpToken
                    [Operator] = other.[Operator]
                    RepeatGeneration = other.RepeatGeneration
                    SilenceTxUtc = other.SilenceTxUtc
                End If
            End Sub

            Friend Async Function RunSilenceGiveUpAsync() As Task
                ' Plays up to Policy.SilenceNudges nudges, each after its own delay, then waits
                ' once more and gives up. The give-up is reached only if no check exits early.
                For nudge = 1 To Policy.SilenceNudges
                    ' The delay index is zero-based (nudge - 1), and IsAnswering is passed so the
                    ' policy can vary it.
                    If Not Await ClassArenaQuietWait.Slept(Policy.SilenceNudgeDelayMs(nudge - 1, IsAnswering, _rnd), GiveUpToken) Then Exit Function
                    ' A RepeatGeneration that differs from _repeatWatchGen means this watch is no
                    ' longer the current one. A changed _lastOwnTxUtc means the user transmitted,
                    ' so the silence ended.
                    If Not Engine.IsRunning OrElse Not Engine.IsCurrentPartner([Operator]) _
                        OrElse RepeatGeneration <> Engine._repeatWatchGen OrElse Engine._lastOwnTxUtc <> SilenceTxUtc _
                        OrElse Engine.QsoUserBusy OrElse Engine.QsoPartnerSounding Then Exit Function
                    Dim nudgeText = [Operator].NudgeWhenUserSilent()
                    ' An empty nudge still uses up its loop slot and its delay; it just plays
                    ' nothing.
                    If String.IsNullOrEmpty(nudgeText) Then Continue For
                    Await Engine.PlayQsoPartnerAsync(Engine.PartnerCaller(), nudgeText)
                Next
                If Not Await ClassArenaQuietWait.Slept(Policy.GiveUpDelayMs(_rnd), GiveUpToken) Then Exit Function
                ' Same staleness checks as inside the loop, repeated because the final delay gives
                ' the user time to reply.
                If Not Engine.IsRunning OrElse Not Engine.IsCurrentPartner([Operator]) _
                    OrElse RepeatGeneration <> Engine._repeatWatchGen OrElse Engine._lastOwnTxUtc <> SilenceTxUtc _
                    OrElse Engine.QsoUserBusy OrElse Engine.QsoPartnerSounding Then Exit Function
                ' GoodbyeOnAir only controls the on-air farewell. The note, the log line and
                ' ClearOperator happen either way.
                If Policy.GoodbyeOnAir Then
                    Await Engine.PlayQsoPartnerAsync(Engine.PartnerCaller(),
                        ClassQsoContentGenerator.Instance.BuildGiveUp([Operator].Persona, Engine._cfg.MyCall, Engine._cfg.Style.Id))
                End If
                Engine.PostNote($"{[Operator].Persona.Callsign} GAVE UP — THE FREQUENCY WAS SILENT TOO LONG")
                Engine.LogLine("··", $"{[Operator].Persona.Callsign} GAVE UP (USER SILENT)")
                Engine.ClearOperator()
            End Function
        End Class

        Friend NotInheritable Class DoubleRecoveryContext
            Public RecoveryToken As CancellationToken
            Public RecoveryPolicy As ClassArenaStationPolicy
            Public RecoveryOperator As ClassQsoSimOperator
            Public RecoveryGeneration As Integer
            Public RecoveryTxUtc As DateTime
            Public RecoveryEngine As ClassContestArenaEngine

            Public Sub New(other As DoubleRecoveryContext)
                If other IsNot Nothing Then
                    RecoveryToken = other.RecoveryToken
                    RecoveryPolicy = other.RecoveryPolicy
                    RecoveryOperator = other.RecoveryOperator
                    RecoveryGeneration = other.RecoveryGeneration
                    RecoveryTxUtc = other.RecoveryTxUtc
                End If
            End Sub

            Friend Async Function RunDoubleRecoveryAsync() As Task
                ' Polls every 300 ms until the partner stops sounding, so the recovery never talks
                ' over it.
                Do While RecoveryEngine.QsoPartnerSounding
                    If Not Await ClassArenaQuietWait.Slept(300, RecoveryToken) Then Exit Function
                Loop
                If Not Await ClassArenaQuietWait.Slept(RecoveryPolicy.DoubleRecoveryDelayMs(_rnd), RecoveryToken) Then Exit Function
                If Not RecoveryEngine.IsRunning OrElse Not RecoveryEngine.IsCurrentPartner(RecoveryOperator) _
                    OrElse RecoveryGeneration <> RecoveryEngine._repeatWatchGen OrElse RecoveryEngine._lastOwnTxUtc <> RecoveryTxUtc _
                    OrElse RecoveryEngine.QsoUserBusy OrElse RecoveryEngine.QsoPartnerSounding Then Exit Function
                Dim sent = RecoveryOperator.NudgeWhenUserSilent()
                ' With no nudge text, nothing is played and the watch is not re-armed.
                If String.IsNullOrEmpty(sent) Then Exit Function
                Await RecoveryEngine.PlayQsoPartnerAsync(RecoveryEngine.PartnerCaller(), sent)
                ' The answer-repeat watch is re-armed only if a partner is still active after
                ' playback finishes.
                If RecoveryEngine.QsoHasActivePartner Then RecoveryEngine.ArmAnswerRepeatWatch(RecoveryOperator, RecoveryToken, False)
            End Function
        End Class

        Friend NotInheritable Class CqingSpawnContext
            Public SpDelayMs As Integer
            Public SpCancelToken As CancellationToken
            Public SpEngine As ClassContestArenaEngine

            ''' <summary>
            ''' Fields are assigned by the creator after construction.
            ''' </summary>
            Public Sub New()
            End Sub

            Friend Async Function RunSpCqAsync() As Task
                If Not Await ClassArenaQuietWait.Slept(SpDelayMs, SpCancelToken) Then Exit Function
                ' The token is checked again even after Slept succeeds, and the spawn is skipped
                ' if a QSO partner already exists.
                If Not SpEngine.IsRunning OrElse SpCancelToken.IsCancellationRequested OrElse SpEngine.QsoHasActivePartner Then Exit Function
                Dim spPersona = SpEngine.CreateQsoPersona(True)
                ' The new operator starts in the Cqing state, so the user plays the caller in this
                ' QSO.
                Dim spSim As New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, spPersona, SpEngine._cfg.Style.Id, SpEngine._cfg.MyCall, QsoOperatorState.Cqing, Nothing, True)
                Dim spCall = SpEngine.PutPartner(spSim)
                ' Marks the current QSO as S&P before the station is started.
                SpEngine._currentQsoIsSp = True
                ' The hint is posted only in AutoMode.
                If SpEngine._cfg.QsoMode = QsoTrainerMode.AutoMode Then SpEngine.PostNote($"{spPersona.Callsign} CALLS CQ — YOU ARE THE CALLER NOW (ENTER SENDS YOUR CALL)")
                SpEngine.StartSpStation(spCall, SpCancelToken)
            End Function
        End Class

        Friend NotInheritable Class ArenaBandClosure
            Public BandCaller As ClassContestCaller
            Public BandStation As ClassArenaBandStation
            Public BandContext As ArenaBandContext
            Public BandCancelToken As CancellationToken
            Public BandEngine As ClassContestArenaEngine

            Public Sub New()
            End Sub

            ''' <summary>
            ''' The station argument is unused; the bound BandCaller decides what is played.
            ''' </summary>
            Friend Function CqTextAsync(s As ClassArenaBandStation, text As String) As Task(Of Boolean)
                Return BandEngine.PlaySpCqAsync(BandCaller, text)
            End Function

            ''' <summary>
            ''' Permission is judged for BandCaller, not for the station passed in.
            ''' </summary>
            Friend Function MayCq(s As ClassArenaBandStation) As Boolean
                Return BandEngine.SpMayCq(BandCaller)
            End Function

            Friend Sub StationLeft(s As ClassArenaBandStation)
                BandEngine.SpStationLeft(s, BandCaller)
            End Sub

            Friend Function RunBandLifeAsync() As Task
                ' Runs the station's life loop with the bound context and token; this closure
                ' supplies the engine callbacks.
                Return BandStation.RunLifeAsync(BandContext, BandCancelToken)
            End Function
        End Class

        Partial Friend NotInheritable Class AutoIdleContext
            Public StartToken As CancellationToken
            Public StartGeneration As Integer
            Public StartEngine As ClassContestArenaEngine

            ''' <summary>
            ''' Copies the token and generation only; StartEngine must be assigned separately.
            ''' </summary>
            Public Sub New(other As AutoIdleContext)
                If other IsNot Nothing Then
                    StartToken = other.StartToken
                    StartGeneration = other.StartGeneration
                End If
            End Sub
        End Class

    End Class
End Namespace
