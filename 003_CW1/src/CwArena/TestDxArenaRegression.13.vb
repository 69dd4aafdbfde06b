Imports System.Reflection

Namespace CW1

Partial Module TestDxArenaRegression

    ''' <summary>
    ''' Runs one set of checks against either the contest engine or the QSO engine, and the label
    ''' keeps failures from the two runs apart.
    ''' </summary>
    Private Async Function TestEngineTransmissionsAsync(contest As Boolean) As Task
        Dim router As New ControlledRouter
        Dim style = QsoStyleDefinition.FromContest(ClassContestDefinition.Dxpedition())
        Dim engine As IQsoTrainingEngine
        If contest Then
            engine = New ClassContestArenaEngine(router)
            SeedEngine(engine, New ContestArenaSessionConfig With {
                .Style = style, .Contest = style.Contest, .MyCall = "DL2CC"})
        Else
            ' The QSO path replaces the contest style, so the key set built below comes from the
            ' standard style, not the contest one.
            style = QsoStyleDefinition.BuiltInStyles() _
                .Single(Function(s) s.Id = "standard")
            engine = QsoEngine(router, style, QsoTrainerMode.RunMode,
                QsoLevelPreset.BuiltInLevels()(0), "DL2CC", "", "")
        End If
        Dim label = If(contest, "Contest", "QSO")
        Dim keySet = ClassCwMessageMacros.GetDefaultKeySet(style, True)
        Dim spoken As New List(Of String)
        AddHandler engine.ConversationAppend,
            Sub(kind, text) spoken.Add(text)

        ' TU+log in the call field sends the corrected call.
        SetField(engine, "_lastSentHisCall", "DL8LAX")
        ' The last sent call is set to a different value first, so the message can only start with
        ' DL8LAS if it came from the call field.
        Await engine.SendTuAndLogAsync(keySet, Fields("DL8LAS"))
        Check($"{label} TU+log transmits corrected call",
            router.Messages.Last.StartsWith("DL8LAS "))

        ' An aborted send drops its incomplete queue entries; the shorter
        ' conversation does NOT arm ESM.
        router.Hold = True
        Dim abortTask = engine.SendHisCallAndExchAsync(keySet, Fields("DL8LAS"), Nothing)
        engine.AbortTransmissions()
        ' The two-second bound makes a hung abort fail with a timeout instead of stalling the
        ' whole suite.
        Await abortTask.WaitAsync(TimeSpan.FromSeconds(2))
        Dim abortCtx = engine.BuildEsmState(Fields("DL8LAS"))
        Check($"{label} aborted stack does not arm ESM",
            Not abortCtx.HisCallSent AndAlso Not abortCtx.ExchSent AndAlso
            Not abortCtx.TuSent)
        Check($"{label} aborted stack is explicitly discarded",
            spoken.Any(Function(s) s.Contains("INCOMPLETE OVER DISCARDED")))
        Check($"{label} aborted queue drains",
            Not GetField(Of Boolean)(engine, "_ownTxPumpRunning"))

        ' Aborting a live function key can return through the pump's
        ' cancelled-wait path before the audio route finishes. The send gate
        ' and keyer activity must clear with it, otherwise the next macro has
        ' no pump and sits in the UI invisibly. This is narrower than
        ' the acoustic-bleed fix and must stay covered.
        router.DeferAbortCompletion = True
        ' With abort completion deferred, this send stays pending while the next macro runs.
        ' Release and normal completion must come before that send, and FinishAbort only after it.
        Dim abortedKeyTx = engine.SendFunctionKeyAsync(4, keySet, Fields("DL8LAS"), Nothing)
        engine.AbortTransmissions()
        router.Hold = False
        router.CompleteNormally = True
        Await engine.SendFunctionKeyAsync(4, keySet, Fields("G3ABC"), Nothing)
        router.FinishAbort()
        Await abortedKeyTx.WaitAsync(TimeSpan.FromSeconds(2))
        Check($"{label} next macro survives cancelled pump return",
            router.Messages.Last = "G3ABC" AndAlso GetField(Of Boolean)(engine, "_HisCallSent"))
        router.DeferAbortCompletion = False

        ' Function-key macros can be terminated, but free text is parsed into
        ' authoritative prefix state first. Aborting TU must not make a later
        ' complete TU invisible to the collapse/capture gate.
        router.Hold = True
        ' Earlier sends may already have set this flag, so it is cleared here, otherwise the
        ' aborted-text check would pass or fail for the wrong reason.
        SetField(engine, "_TuSent", False)
        Dim abortedFreeText = engine.SendFreeTextAsync("TU")
        engine.AbortTransmissions()
        Await abortedFreeText.WaitAsync(TimeSpan.FromSeconds(2))
        Check($"{label} aborted free text is not parsed",
            Not GetField(Of Boolean)(engine, "_TuSent"))
        router.Hold = False
        router.CompleteNormally = True
        Await engine.SendFreeTextAsync("TU")
        Check($"{label} next complete free text is parsed",
            GetField(Of Boolean)(engine, "_TuSent"))

        ' A lone QRZ? in the callsign field is still meaningful by itself: it
        ' sends and does not become a poisoned all-QRZ over.
        Dim beforeQrz = router.Messages.Count
        ' The count is taken beforehand so the check can prove exactly one message went out.
        Await engine.SendHisCallAndExchAsync(keySet, Fields("QRZ?"), Nothing)
        Check($"{label} QRZ in callsign field sends only the query",
            router.Messages.Count = beforeQrz + 1 AndAlso
            router.Messages.Last = "QRZ?")

        ' The historical QSO bug is narrower than the contest fix: when the
        ' partner interrupts a user action that has already acquired the shared
        ' route and overlapped the next entry, the doubled completed prefix
        ' remains eligible for authoritative collapse. This set-field async
        ' pump completes before the cancelled continuation, unlike a contest
        ' send whose synchronous router wait returns only after the cancelled
        ' pump has exposed the successor for retirement.
        If Not contest Then
            router.Hold = True
            SetField(engine, "_userDoubledDuringPartnerTx", True)
            Dim beforeDoubled = router.Messages.Count
            Dim doubledTask = engine.SendFunctionKeyAsync(4, keySet,
                    Fields("DL8LAS"), Nothing)
            Await engine.SendFunctionKeyAsync(1, keySet,
                    Fields("DL8LAS"), Nothing)
            ' Releases the held send so the first completed message reaches the router.
            router.FinishSend(True)
            Dim doubledDeadline = DateTime.UtcNow.AddSeconds(2)
            ' Polls until both messages arrive or the deadline passes. The check below then
            ' reports a shortfall instead of the loop waiting forever.
            While router.Messages.Count < beforeDoubled + 2 AndAlso
                  DateTime.UtcNow < doubledDeadline
                Await Task.Delay(10)
            End While
            Check("QSO doubled prefix completes before the cancelled suffix",
                router.Messages.Count = beforeDoubled + 2)
            engine.AbortTransmissions()
            Await doubledTask.WaitAsync(TimeSpan.FromSeconds(2))
            Check("QSO retains double handling for completed messages after Esc",
                spoken.Any(Function(s) s.StartsWith("DOUBLED —")))
        End If

        EndFixture(engine)
    End Function

    ' A stranger protesting mid-message asked for patience; a stranger on a
    ' silent band has nothing better to do than listen. So the first gets the
    ' timing hint ("TIME YOUR PROTEST"), the second has its protest noted.
    Private Async Function TestDeafStrangerProtestAsync() As Task
        ' Each deaf state gets a fresh pool and spoken list, so nothing carries over between the
        ' two runs.
        For Each deaf In {False, True}
            Dim spoken As New List(Of String)
            Dim config As New ContestPoolConfig With {
                .Contest = ClassContestDefinition.Dxpedition(), .MaxVoices = 2}
            ' The token is created already cancelled. Only spoken text is captured, and every
            ' other callback is a no-op.
            Dim pool As New ClassContestCallerPool(config, Nothing,
                    New Threading.CancellationToken(True), Function() Persona("DL8LAS"),
                    Sub(t) spoken.Add(t), Sub(a, b)
                    End Sub, Sub(a, b)
                    End Sub, Sub()
                    End Sub, Sub()
                    End Sub)
            ' The episode state is a private nested type, so it is built and filled through
            ' reflection.
            Dim qrmType =
                GetType(ClassContestCallerPool).GetNestedType(
                "QrmEpisodeState", BindingFlags.NonPublic)
            Dim qrm = Activator.CreateInstance(qrmType)
            ' Transmitting marks the stranger as being mid-message when the user's QSY over
            ' arrives.
            qrmType.GetField("Transmitting").SetValue(qrm, True)
            qrmType.GetField("Deaf").SetValue(qrm, deaf)
            SetField(pool, "_qrmEpisode", qrm)

            Await pool.HandleUserOverAsync(QsoUserActionKind.Qsy, "QSY",
                False, False, Nothing, False, False, Nothing, False)

            Dim hinted = spoken.Any(Function(t) t.Contains("TIME YOUR PROTEST"))
            Dim protested As Boolean = CBool(qrmType.GetField("Protested").GetValue(qrm))
            If deaf Then
                Check("a deaf stranger gets no timing hint; the protest is noted for its loop",
                      Not hinted AndAlso protested)
            Else
                Check("a stranger mid-message still earns the timing hint",
                      hinted AndAlso Not protested)
            End If
        Next
    End Function

End Module

End Namespace
