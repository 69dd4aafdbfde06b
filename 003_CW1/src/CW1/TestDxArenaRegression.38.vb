' Regression test for a contest caller that holds its reply when the user's over ends with the
' exchange. Each scenario starts a user over, switches the user's transmit state on and then off,
' and checks the log lines and station overs gathered by the pool callbacks. The first caller
' never hears an exchange, so it must air its held reply. A second caller then hears the exchange
' again and must send its exchange exactly once, with no R TU.
Imports System.Threading
Imports CW1

Namespace CW1
Partial Module TestDxArenaRegression

    Private Async Function TestArenaHeldReplyAsync() As Task
        Dim contest As ClassContestDefinition = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww")
        Dim fx As QsoStyleDefinition = QsoStyleDefinition.FromContest(contest)
        Dim qsos As New List(Of String)
        Dim lines As New List(Of String)
        Using cts As New CancellationTokenSource()
            Using audio As New ClassContestBandAudio()
                ' The pool reports through callbacks: log text is appended to lines and each
                ' station over to qsos, which the checks read later.
                Dim pool As New ClassContestCallerPool(New ContestPoolConfig With {
                    .Contest = contest,
                    .StyleId = fx.Id, .UserCall = "RENREDEX", .MaxVoices = 2,
                    .RequireReport = True, .UserSendsNumber = True}, audio, cts.Token,
                    Function() Persona("K1ABC"), Sub(x) Return,
                    Sub(c, r) lines.Add(r), Sub(c, r) qsos.Add(r), Sub() Return, Sub() Return)
                Dim Voice = Function([call] As String) New ClassContestCaller(pool, Persona([call]), vocabulary:=fx)
                Dim StationOvers = Function() qsos.Count

                ' RT2F ends his over with the exchange — a held-reply station. The user
                ' gives HIS call too; the reply is held.
                Dim f2 As ClassContestCaller = Voice("RT2F")
                ' The over is begun before the transmit state turns on and is awaited only
                ' afterwards, so the pool sees the user keyed while the over is pending.
                Dim firstOver As Task(Of Boolean) =
                    pool.HandleUserOverAsync(QsoUserActionKind.HisCallAndExchange, "RT2F", True, False, Nothing, True, False, Nothing, False)
                pool.OnUserTxStateChanged(True)
                Await firstOver
                Check(String.Format("held reply: never aired, so not sent — RT2F waits for the exchange, its reply kept ({0}, {1} station overs)",
                    f2.Op.State, StationOvers()),
                    lines.Any(Function(l) l.StartsWith("RT2F HELD ITS REPLY")) _
                    AndAlso StationOvers() = 0 AndAlso f2.Op.State = QsoOperatorState.ListeningToUser _
                    AndAlso f2.HeldReply IsNot Nothing)
                ' Switching transmit off ends the user's over with no further exchange, which
                ' should release the held reply.
                pool.OnUserTxStateChanged(False)

                ' He never sends the exchange — the over goes unanswered, the reply goes.
                Dim spun As Date = Date.UtcNow.AddSeconds(4)
                While StationOvers() = 0 AndAlso Date.UtcNow < spun
                    Await Task.Delay(25)
                End While
                Dim g As String = If(StationOvers() > 0, qsos(0), "")
                Check(String.Format("held reply: the over came to nothing — RT2F sends its exchange after all ('{0}')", g),
                    g.Contains("5NN") AndAlso f2.Op.State = QsoOperatorState.SentExchange _
                    AndAlso f2.HeldReply Is Nothing _
                    AndAlso lines.Any(Function(l) l.StartsWith("RT2F SENDS ITS HELD REPLY")) _
                    AndAlso pool.ActiveCaller Is f2)

                ' Removing RT2F through reflection from the pool's private list, and clearing
                ' qsos, leaves G4CMQ the only caller and makes qsos(0) its over.
                GetField(Of List(Of ClassContestCaller))(pool, "_callers").Remove(f2)
                qsos.Clear()
                Dim f3 As ClassContestCaller = Voice("G4CMQ")
                Dim secondOver As Task(Of Boolean) =
                    pool.HandleUserOverAsync(QsoUserActionKind.HisCallAndExchange, "G4CMQ", True, False, Nothing, True, False, Nothing, False)
                pool.OnUserTxStateChanged(True)
                Await secondOver
                pool.OnUserTxStateChanged(False)

                ' An exchange-only over with no call repeats the exchange to the pending station;
                ' the check expects it to return False.
                Dim roll As Task(Of Boolean) =
                    pool.HandleUserOverAsync(QsoUserActionKind.ExchangeOnly, "", True, False, Nothing, True, False, Nothing, False)
                Dim m1 As Boolean = Await roll
                ' A fixed wait gives a duplicate over time to appear, since the check requires
                ' exactly one.
                Await Task.Delay(1500)
                Dim e2 As String = If(StationOvers() > 0, qsos(0), "")
                Check(String.Format("held reply, then the exchange again: the station sends its exchange, no R TU, once ('{0}')",
                    String.Join(" | ", qsos)),
                    Not m1 AndAlso StationOvers() = 1 _
                    AndAlso e2.Contains("5NN") AndAlso Not e2.Contains("TU") _
                    AndAlso f3.Op.State = QsoOperatorState.SentExchange AndAlso pool.ActiveCaller Is f3 _
                    AndAlso Not lines.Any(Function(l) l.StartsWith("G4CMQ SENDS ITS HELD REPLY")))

                ' Cancels the pool's token before the pool and audio are disposed.
                cts.Cancel()
            End Using
        End Using
    End Function

End Module
End Namespace
