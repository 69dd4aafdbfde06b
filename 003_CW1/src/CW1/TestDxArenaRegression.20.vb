' Tests how the arena engine handles a farewell that is still pending after the user sends a
' sign-off such as TU or 73 TU. Five scenarios each run against their own engine and router: four
' are built by FarewellFixture and the contest one is built by hand. EndFixture runs in a Finally
' block, so a failed Check or a timeout still ends that engine. Private members are reached by
' reflection to simulate paddle keying, cancelling the session and a decoded over. Every await is
' bounded by a three-second WaitAsync, so a hung farewell surfaces as a timeout.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Linq
Imports System.Net.Http
Imports System.Reflection
Imports System.Threading
Imports Concentus
Imports Concentus.Enums
Imports Concentus.Structs
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports NAudio.Dsp
Imports NAudio.Wave
Imports SIPSorcery.Media
Imports SIPSorceryMedia.Abstractions

Namespace CW1
Partial Module TestDxArenaRegression

    Private Async Function TestPendingFarewellAsync() As Task
        ' Both texts run the same sequence, and each pass builds a fresh router and engine so that
        ' PartnerMessages starts empty.
        For Each CurrentText In New String() {"TU", "TU QRZ"}
            Dim Router As New FarewellRouter()
            Dim FirstEngine = FarewellFixture(Router)
            Try
                Dim FirstPartner = QsoPartner(FirstEngine)
                Dim Snapshot = Fields("PELVIDEX")
                Snapshot.OpName = "FLOYD"
                ' Logging by hand first makes QsoCount one, and the last check relies on that to
                ' show the farewell adds no second record.
                FirstEngine.LogManually(Snapshot)
                ' The send is not awaited yet, so the checks and the paddle keying below happen
                ' while the partner's reply delay is running.
                Dim Pending = FirstEngine.SendFreeTextAsync(CurrentText)
                Check($"{CurrentText} keeps PELVIDEX available during reply delay", FirstEngine.HasActiveOperator)
                ' Keying the paddle while the reply is pending must hold the farewell back; the
                ' next await only waits for the send task to settle.
                InvokePrivate(FirstEngine, "Paddle_KeyingActivityChanged", New Object() {True})
                Await Pending.WaitAsync(TimeSpan.FromSeconds(3))
                Check($"{CurrentText} holds the farewell while the paddle is keyed", Router.PartnerMessages.Count = 0)
                Check($"{CurrentText} retains the same station after holding its farewell",
                      FirstEngine.HasActiveOperator AndAlso Object.ReferenceEquals(QsoPartner(FirstEngine), FirstPartner))
                ' The paddle is released before the user's own 73TU is decoded, which is the point
                ' where the held farewell may go out.
                InvokePrivate(FirstEngine, "Paddle_KeyingActivityChanged", New Object() {False})
                Dim OwnFarewell = New List(Of CwToken) From {New CwToken("73TU", "")}
                ' ProcessDecodedOverAsync is private, so it is invoked by reflection and its
                ' result is cast to Task so a timeout can be applied.
                Await CType(GetType(ClassContestArenaEngine).GetMethod("ProcessDecodedOverAsync",
                    BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(FirstEngine,
                    New Object() {OwnFarewell, "73TU", False, QsoConversationKind.OwnPaddle, True}), Task).WaitAsync(TimeSpan.FromSeconds(3))
                Check($"{CurrentText} followed by paddle 73TU receives one farewell",
                      Router.PartnerMessages.Count = 1 AndAlso Router.PartnerMessages(0).Contains("73"))
                Check($"{CurrentText} releases PELVIDEX only after his farewell",
                      Not FirstEngine.HasActiveOperator AndAlso FirstPartner.State = QsoOperatorState.Done)
                Check($"{CurrentText} keeps the logged QSO without a second completed record",
                      FirstEngine.QsoCount = 1 AndAlso GetField(Of ClassQsoSimOperator)(FirstEngine, "_completedOp") Is Nothing)
            Finally
                EndFixture(FirstEngine)
            End Try
        Next

        Dim DuplicateRouter As New FarewellRouter()
        Dim SecondEngine = FarewellFixture(DuplicateRouter)
        Try
            Dim OriginalPartner = QsoPartner(SecondEngine)
            ' A speed factor of 1.0 gives the first TU a reply delay; zero lets the 73 TU that
            ' follows answer at once, while the first send is still pending.
            OriginalPartner.Persona.ReactionSpeedFactor = 1.0
            Dim SecondSend = SecondEngine.SendFreeTextAsync("TU")
            OriginalPartner.Persona.ReactionSpeedFactor = 0.0
            Await SecondEngine.SendFreeTextAsync("73 TU")
            Dim SecondPartner As New ClassQsoSimOperator(ClassQsoContentGenerator.Instance,
                                                         Persona("QUADETRA"), "standard", "RENREDEX",
                                                         QsoOperatorState.AnsweredCq, Nothing, True)
            ' The partner is swapped before the first send settles, so the checks show the stale
            ' send neither adds a message nor clears the new partner.
            SetQsoPartner(SecondEngine, SecondPartner)
            Await SecondSend.WaitAsync(TimeSpan.FromSeconds(3))
            Check("a newer sign-off supersedes the old farewell without a duplicate", DuplicateRouter.PartnerMessages.Count = 1)
            Check("a stale farewell cannot clear the next station", Object.ReferenceEquals(QsoPartner(SecondEngine), SecondPartner))
        Finally
            EndFixture(SecondEngine)
        End Try

        ' With HoldPartner set, the test waits on PartnerStarted and then ends playback itself
        ' through FinishPartner(False), which the later checks treat as an interruption.
        Dim ThirdRouter As New FarewellRouter() With {.HoldPartner = True}
        Dim ThirdEngine = FarewellFixture(ThirdRouter)
        Try
            Dim ThirdSend = ThirdEngine.SendFreeTextAsync("73 TU")
            Await ThirdRouter.PartnerStarted.Task.WaitAsync(TimeSpan.FromSeconds(3))
            Check("the station remains available while the farewell is playing", ThirdEngine.HasActiveOperator)
            ThirdRouter.FinishPartner(False)
            Await ThirdSend.WaitAsync(TimeSpan.FromSeconds(3))
            Check("an interrupted farewell does not finish the QSO", ThirdEngine.HasActiveOperator)
            ThirdRouter.HoldPartner = False
            ' The expected count of two is the interrupted attempt plus this retry, and the retry
            ' must also release the station.
            Await ThirdEngine.SendFreeTextAsync("73 TU")
            Check("a fresh sign-off retries the interrupted farewell",
                  ThirdRouter.PartnerMessages.Count = 2 AndAlso Not ThirdEngine.HasActiveOperator)
        Finally
            EndFixture(ThirdEngine)
        End Try

        Dim StopRouter As New FarewellRouter()
        Dim StopEngine = FarewellFixture(StopRouter)
        Try
            Dim Pending = StopEngine.SendFreeTextAsync("TU")
            ' Cancelling the private session token while the reply delay is still running
            ' simulates stopping the session.
            GetField(Of CancellationTokenSource)(StopEngine, "_sessionCts").Cancel()
            Await Pending.WaitAsync(TimeSpan.FromSeconds(3))
            Check("stopping during the reply delay sends no late farewell", StopRouter.PartnerMessages.Count = 0)
        Finally
            EndFixture(StopEngine)
        End Try

        ' A contest station that intentionally declines a reply must still finish silently.
        Dim FifthRouter As New FarewellRouter()
        Dim ContestStyle = QsoStyleDefinition.BuiltInStyles().First(Function(s) s.IsContest)
        Dim ContestEngine = New ClassContestArenaEngine(FifthRouter)
        SeedEngine(ContestEngine,
                   New ContestArenaSessionConfig With {.Style = ContestStyle, .Contest = ContestStyle.Contest,
                                                       .MyCall = "RENREDEX"})
        ' The pool gets a CancellationToken that is already cancelled and callbacks that do
        ' nothing, and it is stored in the private _pool field of the engine under test.
        Dim Pool = New ClassContestCallerPool(New ContestPoolConfig With {.Contest = ContestStyle.Contest,
                                                                          .StyleId = ContestStyle.Id,
                                                                          .UserCall = "RENREDEX", .MaxVoices = 2},
                                              New ClassContestBandAudio(),
                                              New CancellationToken(True), Function() Persona("TORBERIA"),
                                              Sub(msg) Return, Sub(kind, text) Return, Sub(win, [call]) Return,
                                              Sub() Return, Sub() Return)
        SetField(ContestEngine, "_pool", Pool)
        Try
            Dim Style = ContestStyle
            Dim ContestPartner As New ClassQsoSimOperator(ClassQsoContentGenerator.Instance,
                                                          Persona("TORBERIA"), Style.Id, "RENREDEX",
                                                          QsoOperatorState.SentExchange, Style.Contest, True)
            ' Both user-sent flags are set to match the SentExchange state, so the TU that follows
            ' acts as the user's final.
            Pool.AddPartner(New ClassContestCaller(ContestPartner.Persona, ContestPartner) With {.UserSentNumeric = True, .UserSentReport = True})
            Await ContestEngine.SendFreeTextAsync("TU")
            ' This case passes only when the caller reaches Done, the station is released, and no
            ' partner message was sent.
            Check("a contest caller's intentional silent final still completes",
                  ContestPartner.State = QsoOperatorState.Done AndAlso Not ContestEngine.HasActiveOperator AndAlso
                  FifthRouter.PartnerMessages.Count = 0)
        Finally
            EndFixture(ContestEngine)
        End Try
    End Function

End Module
End Namespace
