' Two regression tests drive arena engines against a ControlledRouter. While Hold is set, the
' router keeps each send open until FinishSend, so the test decides when each transmission
' completes and observes ordering by polling the router's Messages count. The first test checks
' when an unmatched CW partial parks a hand-seeded caller pile and which later sends reopen it,
' including a QRZ that finishes while a function-key send is stacked behind it. The second test
' checks that the ESM cursor callback fires exactly once, when the call completes, and never from
' aborts or from a preceding queued macro.
Namespace CW1
Partial Module TestDxArenaRegression

    Private Async Function TestQrzAfterWrongPartialAsync() As Task
        Dim r As New ControlledRouter With {.CompleteNormally = True}
        Dim eng As New ClassContestArenaEngine(r)
        Dim style = QsoStyleDefinition.FromContest(ClassContestDefinition.Dxpedition())
        SeedEngine(eng, New ContestArenaSessionConfig With {
            .Style = style, .Contest = style.Contest, .MyCall = "RENREDEX"})
        ' The pool gets an already-cancelled token and do-nothing callbacks, and its caller list
        ' is then filled by reflection, so the pile holds exactly the two callers added below.
        Dim pool As New ClassContestCallerPool(
            New ContestPoolConfig With {.Contest = style.Contest, .MaxVoices = 2},
            Nothing, New Threading.CancellationToken(True),
            Function() Persona("DL5QXZ"), Sub(s) Return, Sub(a, b) Return,
            Sub(a, b) Return, Sub() Return, Sub() Return)
        SetField(eng, "_pool", pool)
        Dim callers As List(Of ClassContestCaller) = GetField(Of List(Of ClassContestCaller))(pool, "_callers")
        ' Both callers start Waiting with Patience 10, and neither matches the "CW" partial sent
        ' next.
        For Each cs As String In {"KC7ZQX", "F8ZQX"}
            Dim ps As QsoPersona = Persona(cs)
            callers.Add(New ClassContestCaller(ps, New ClassQsoSimOperator(
                Nothing, ps, style.Id, "RENREDEX", QsoOperatorState.AnsweredCq,
                style.Contest, True)) With {
                .State = ContestCallerState.Waiting, .Patience = 10})
        Next
        ' CW forces the message kind regardless of what it names -- it must
        ' not be a second way to reach QRZ.
        Dim k = ClassCwMessageMacros.GetDefaultKeySet(style, True)
        Await eng.SendHisCallAndExchAsync(k, Fields("CW"), Nothing)
        Check("unmatched CW partial correctly leaves KC7ZQX/F8ZQX standing by",
            pool.ActiveCaller Is Nothing AndAlso callers.All(Function(c) c.Parked))
        ' With Hold set, key 4 is started first and not awaited, then key 1 sends QRZ?. FinishSend
        ' releases only the in-flight send.
        r.Hold = True
        Dim beforeHold = r.Messages.Count
        Dim exchFirst = eng.SendFunctionKeyAsync(4, k, Fields("QRZ?"), Nothing)
        Await eng.SendFunctionKeyAsync(1, k, Fields("QRZ?"), Nothing)
        r.FinishSend(True)
        Dim deadline = DateTime.UtcNow.AddSeconds(2)
        ' The loop polls for up to two seconds. The check then requires exactly two new messages,
        ' not just at least two.
        While r.Messages.Count < beforeHold + 2 AndAlso DateTime.UtcNow < deadline
            Await Task.Delay(10)
        End While
        Check("QRZ completed before the stacked exchange starts",
            r.Messages.Count = beforeHold + 2)
        ' The abort cancels whatever is still stacked. The two-second WaitAsync makes sure that
        ' task has finished before the pile and ExchSent are inspected.
        eng.AbortTransmissions()
        Await exchFirst.WaitAsync(TimeSpan.FromSeconds(2))
        Check("completed QRZ reopens the parked pile after Esc",
            callers.All(Function(c) Not c.Parked))
        Check("cancelled exchange does not arm ESM", eng.ExchSent = False)
        r.Hold = False

        ' The pile is parked again with the same partial, so each free-text check below starts
        ' from a parked state.
        Await eng.SendHisCallAndExchAsync(k, Fields("CW"), Nothing)
        Await eng.SendFreeTextAsync("CQ TEST")
        Check("a CQ without MY CALL leaves the pile standing by (practice too)",
            callers.All(Function(c) c.Parked))
        Await eng.SendFreeTextAsync("QRZ?")
        Check("a bare QRZ? without MY CALL reopens the pile",
            callers.All(Function(c) Not c.Parked))

        EndFixture(eng)
    End Function

    ' ESM is a call sender: the cursor advances when the CALL completes, not
    ' when its exchange completes. Pin that for the queued path too — a
    ' preceding macro holds the gate while the call is enqueued. Practice and
    ' contest alike: same call, same completion.

    Private Async Function TestEsmCallCompletionAsync(contest As Boolean) As Task
        ' Hold is set from the start, so the first call message stays in flight until FinishSend.
        Dim r As New ControlledRouter With {.Hold = True}
        Dim style = QsoStyleDefinition.FromContest(ClassContestDefinition.Dxpedition())
        Dim eng As IQsoTrainingEngine
        If contest Then
            eng = New ClassContestArenaEngine(r)
            SeedEngine(eng, New ContestArenaSessionConfig With {
                .Style = style, .Contest = style.Contest, .MyCall = "RENREDEX"})
        Else
            style = QsoStyleDefinition.BuiltInStyles().
                Single(Function(s) s.Id = "standard")
            ' The practice path uses the built-in "standard" style and the first built-in level
            ' instead of the contest definition.
            eng = QsoEngine(r, style, QsoTrainerMode.RunMode,
                QsoLevelPreset.BuiltInLevels()(0), "RENREDEX", "", "")
        End If
        Dim kind As String = If(contest, "Contest", "QSO")
        Dim count As Integer
        Dim k = ClassCwMessageMacros.GetDefaultKeySet(style, True)
        Try
            Dim call1 = eng.EsmEnterAsync(k, Fields("DL5QXZ"), Sub() count += 1)
            Check(kind & " ESM stays in CALL while the call sends",
                count = 0 AndAlso r.Messages.Count = 1)
            ' Releasing the call send lets the exchange start as a second message, and the
            ' callback should have run once while call1 is still pending.
            r.FinishSend(True)
            Dim callWatch = Stopwatch.StartNew()
            While r.Messages.Count < 2 AndAlso callWatch.ElapsedMilliseconds < 2000
                Await Task.Delay(10)
            End While
            Check(kind & " ESM advances once at call end while exchange still sends",
                count = 1 AndAlso r.Messages.Count = 2 AndAlso Not call1.IsCompleted)
            eng.AbortTransmissions()
            Await call1.WaitAsync(TimeSpan.FromSeconds(2))
            Check(kind & " exchange abort cannot repeat the call completion",
                count = 1)
            ' This callback writes -1000, so any invocation would break the count = 1 checks that
            ' follow.
            Dim call2 = eng.EsmEnterAsync(k, Fields("DL5QXZ"),
                Sub() Threading.Volatile.Write(count, -1000))
            eng.AbortTransmissions()
            Await call2.WaitAsync(TimeSpan.FromSeconds(2))
            Check(kind & " aborted call cannot advance the cursor", count = 1)

            ' Key 0 with empty fields is held in flight. The awaited ESM call is therefore only
            ' enqueued behind it, and the message count must not grow.
            Dim preceding = eng.SendFunctionKeyAsync(0, k, Fields(""), Nothing)
            Dim queuedCountBefore = r.Messages.Count
            Await eng.EsmEnterAsync(k, Fields("DL5QXZ"),
                Sub() Threading.Volatile.Write(count, -2000))
            Check(kind & " queued ESM call does not advance at enqueue",
                count = 1 AndAlso r.Messages.Count = queuedCountBefore)
            ' Finishing the preceding macro lets exactly one more message start, and the -2000
            ' callback must not have run.
            r.FinishSend(True)
            callWatch.Restart()
            While r.Messages.Count = queuedCountBefore AndAlso
                    callWatch.ElapsedMilliseconds < 2000
                Await Task.Delay(10)
            End While
            Check(kind & " preceding macro cannot complete the queued call",
                count = 1 AndAlso r.Messages.Count = queuedCountBefore + 1)
            eng.AbortTransmissions()
            Await preceding.WaitAsync(TimeSpan.FromSeconds(2))
            Check(kind & " aborted queued call has no late completion", count = 1)
        Finally
            EndFixture(eng)
        End Try
    End Function

End Module
End Namespace
