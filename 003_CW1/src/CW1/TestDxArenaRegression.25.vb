' Regression tests drive the own-transmission keyer and the QSO audio router against fake wave
' players and a captured list of Box commands. Each test sets fast 60 WPM timing with a turnaround
' override and injects an output factory or command delegate so it can observe what the keyer
' opens and sends. It then starts the keyer, plays short messages, asserts through Check, and
' stops the keyer. Timeouts and elapsed-time bounds are tuned against these turnaround overrides.
Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>
    ''' A send whose third argument always returns True serves as the baseline and must take the
    ''' full 1500 ms turnaround.
    ''' </summary>
    Private Async Function TestHangEndsEarlyAsync() As Task
        Dim keyer As New ClassQsoOwnTxKeyer With {
            .Sink = QsoAudioSink.Pc,
            .Wpm = 60,
            .TurnaroundMsOverride = 1500
        }
        keyer.PcOutputFactory = Function() New ControlledWavePlayer()
        Await keyer.StartAsync()

        Dim elapsed = Stopwatch.StartNew()
        Check("full T/R hang runs when nothing is stacked",
              Await keyer.PlayMessageAsync("E", "", Function() True))
        Dim hangMs = elapsed.ElapsedMilliseconds

        Dim hangOver = False
        elapsed.Restart()
        ' The second send gets a predicate that starts False. It flips to True after 300 ms, and
        ' the send should then finish without waiting out the rest of the hang.
        Dim stacked = keyer.PlayMessageAsync("E", "", Function() hangOver)
        Await Task.Delay(300)
        hangOver = True
        Check("a message stacked during the hang completes the over",
              Await stacked.WaitAsync(TimeSpan.FromSeconds(3)))
        Dim waitedMs = elapsed.ElapsedMilliseconds
        ' At 60 WPM a dot lasts 1200/60 = 20 ms, so E is brief. The 900 ms bound leaves margin
        ' over the 300 ms delay while staying well under the 1500 ms baseline.
        Check($"a stacked message ends the hang early ({waitedMs} ms instead of {hangMs} ms)",
              hangMs >= 1500 AndAlso waitedMs < 900)

        Await keyer.StopAsync()
    End Function

    Private Async Function TestPcOutputRecoveryAsync() As Task
        Dim created As New List(Of ControlledWavePlayer)()
        Dim diagnostics As New List(Of String)()
        Dim keyer As New ClassQsoOwnTxKeyer With {
            .Sink = QsoAudioSink.Pc,
            .Wpm = 60,
            .TurnaroundMsOverride = 50
        }
        ' Every output the keyer opens is recorded. The count then shows how many replacements
        ' each recovery step made.
        keyer.PcOutputFactory = Function()
                                    Dim output = New ControlledWavePlayer()
                                    created.Add(output)
                                    Return output
                                End Function
        AddHandler keyer.DiagnosticMessage, Sub(message) diagnostics.Add(message)
        Await keyer.StartAsync()

        ' Simulate Windows stopping the shared output while TX is idle.
        created.Last().FailPlayback()
        Check("idle audio failure is recorded", diagnostics.Any(Function(entry) entry.Contains("SIDETONE OUTPUT STOPPED")))

        Check("next message recovers a stopped sidetone",
              Await keyer.PlayMessageAsync("E", "", Nothing))
        ' created(0) is the output opened by StartAsync. The send after its failure must open a
        ' second output and dispose this one.
        Check("stopped output is replaced and disposed",
              created.Count = 2 AndAlso created(0).Disposed)

        created.Last().Pause()
        Check("next message also recovers a paused sidetone",
              Await keyer.PlayMessageAsync("E", "", Nothing))
        Check("paused output is replaced", created.Count = 3)

        ' A longer text keeps playback running when the failure fires. The task is expected to
        ' fault with InvalidOperationException within 2 seconds instead of returning True.
        Dim txMessage = keyer.PlayMessageAsync("TEST TEST TEST", "", Nothing)
        created.Last().FailPlayback()
        Dim failedDuringTx = False
        Try
            Await txMessage.WaitAsync(TimeSpan.FromSeconds(2))
        Catch ex As InvalidOperationException
            failedDuringTx = True
        End Try
        Check("audio failure during TX cannot report a completed message", failedDuringTx)

        Check("next message recovers after mid-TX failure",
              Await keyer.PlayMessageAsync("E", "", Nothing))

        ' Esc only stops playback; the next send reopens the sidetone.
        keyer.Abort()
        Check("Esc retires its output without immediately restarting it",
              created.Last().Disposed AndAlso created.Last().PlayCount = 1)
        Check("next send after Esc reopens the sidetone",
              Await keyer.PlayMessageAsync("E", "", Nothing))

        Await keyer.StopAsync()
        ' StopAsync must dispose the last output as well as every replaced one.
        Check("all fake audio outputs are disposed",
              created.All(Function(output) output.Disposed))
    End Function

    Private Async Function TestBoxQsoAudioAsync() As Task
        Dim commands As New List(Of String)()
        Dim keyer As New ClassQsoAudioRouter With {
            .Sink = QsoAudioSink.Box,
            .OwnWpm = 60,
            .OwnToneHz = 600,
            .BoxSidetoneHz = 650,
            .TurnaroundMsOverride = 50
        }
        ' Commands are recorded rather than transmitted. Returning a completed task lets each Box
        ' send finish at once.
        keyer.BoxSendCommand = Function(command)
                                   commands.Add(command)
                                   Return Task.CompletedTask
                               End Function
        Await keyer.StartOwnTxKeyerAsync()
        Check("Box QSO startup gates rig outputs off",
              commands.Contains("KEYOUT:OFF") AndAlso commands.Contains("PTT:OFF"))

        Check("own QSO CW completes via Box WinKey relay",
              Await keyer.QueueOwnAsync("EE", Nothing, ""))
        Check("own QSO CW reaches the Box transport intact",
              commands.Contains("WINKEY:BYTES:4545"))

        Dim partner = Persona("TORBERIA")
        partner.Wpm = 60
        partner.ToneHz = 620
        Check("partner QSO CW completes via Box announce",
              Await keyer.PlayPartnerAsync("EE", partner))
        Check("partner QSO CW uses its own pitch on the Box",
              commands.Contains("ANNOUNCEWPMFREQ:60:670:EE"))

        Await keyer.StopOwnTxKeyerAsync()
        Check("Box QSO releases its keyer session",
              Not ClassQsoOwnTxKeyer.AnyBoxSessionActive)
    End Function
End Module
End Namespace
