Imports System.IO
Imports System.Reflection
Imports NAudio.CoreAudioApi
Imports CW1

Namespace CW1
Partial Module TestDxArenaRegression

    ' --- A kept frequency clears again once it stays clear for half a minute -----

    ''' <summary>A kept run frequency stays kept while the receiver is within 2 kHz of it, however
    ''' long. Farther away it is freed after 30 s, and a return within that time restarts the 30 s.</summary>
    Private Sub TestKeptClearRunFrequency()
        Dim engine As New ClassContestArenaEngine(New ControlledRouter With {.CompleteNormally = True})
        Dim band As New ClassArenaBand(New Random(5), ClassArenaBandPlan.Band20)
        band.KeepClearHz = 14025000L
        Dim vfo As New ClassArenaVfo(14025000L, ClassArenaBandPlan.Band20)
        ' The engine's private band and VFO are replaced so that it watches exactly the instances
        ' this test moves.
        SetField(engine, "_band", band)
        SetField(engine, "_vfo", vfo)
        ' The watch takes the time as an argument, so the test steps a fixed clock instead of
        ' waiting in real time.
        Dim t0 As New DateTime(2026, 11, 9, 8, 0, 0, DateTimeKind.Utc)
        ' Within 2 kHz the frequency stays kept, however long.
        vfo.SetRx(14026500L)                          ' 1.5 kHz away: within 2 kHz
        engine.WatchKeptClearFrequency(t0)
        engine.WatchKeptClearFrequency(t0.AddSeconds(60))   ' a full minute later: still held
        Dim heldDuringRun = (band.KeepClearHz = 14025000L)
        ' Farther away the 30 s start; a return restarts them ...
        vfo.SetRx(14028000L)                          ' 4 kHz away
        engine.WatchKeptClearFrequency(t0.AddSeconds(61))   ' clock starts
        engine.WatchKeptClearFrequency(t0.AddSeconds(80))   ' 19 s clear: still held
        Dim heldByKeptFar = (band.KeepClearHz = 14025000L)
        vfo.SetRx(14025200L)                          ' back right next to it
        engine.WatchKeptClearFrequency(t0.AddSeconds(85))   ' ... before 30 s: clock restarts
        vfo.SetRx(14030000L)                          ' 5 kHz away
        engine.WatchKeptClearFrequency(t0.AddSeconds(86))   ' clock starts again
        engine.WatchKeptClearFrequency(t0.AddSeconds(110))  ' 24 s clear: still held
        Dim heldByKeptAtTwentySix = (band.KeepClearHz = 14025000L)
        engine.WatchKeptClearFrequency(t0.AddSeconds(117))  ' 31 s clear: cleared
        Dim clearedAfterMinute = (band.KeepClearHz = 0L)
        Check("run frequency: kept clear within 2 kHz however long, and for under 30 s farther " &
              "away (a return restarts the 30 s); 30 s away frees it",
            heldDuringRun AndAlso heldByKeptFar AndAlso heldByKeptAtTwentySix AndAlso clearedAfterMinute _
            AndAlso Not band.IsKeptClear(14025000L))

        ' --- a CQ on the start frequency claims it again. Before the first own transmission no QRM
        ' stranger or tuner sits on it; tuned elsewhere or once on the air, QRM weighs as before.
        vfo.SetRx(14025000L)
        vfo.MarkCq()                                  ' a CQ from the start frequency
        ' KeepClearHz is 0 here after the release above, so a held value afterwards can only come
        ' from this claim.
        InvokePrivate(engine, "ClaimRunFrequency")
        Check("run frequency: the next CQ claims it again", band.KeepClearHz = 14025000L)

        Using cts As New Threading.CancellationTokenSource(), audio As New ClassContestBandAudio()
            Dim contest = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "arrldx")
            Dim cfg As New ContestPoolConfig With {.Contest = contest, .StyleId = QsoStyleDefinition.FromContest(contest).Id, .UserCall = "RENREDEX", .MaxVoices = 2, .Band = band, .Vfo = vfo}
            Dim callerPool As New ClassContestCallerPool(cfg, audio, cts.Token, Function() Persona("K1ABC"),
                                                         Sub(s)
                                                         End Sub,
                                                         Sub(c, n)
                                                         End Sub,
                                                         Sub(c, s)
                                                         End Sub,
                                                         Sub()
                                                         End Sub,
                                                         Sub()
                                                         End Sub)
            ' Still on the start frequency and no own transmission yet.
            Dim freeBefore = callerPool.StartFrequencyStillFree()
            ' Tuned elsewhere, then back and once on the air: QRM weighs again.
            vfo.SetRx(14031000L)
            ' 6 kHz away from the start frequency.
            Dim freeAfter = callerPool.StartFrequencyStillFree()
            vfo.SetRx(14025000L)
            ' A TX on followed by off counts as the first own transmission.
            callerPool.OnUserTxStateChanged(True)
            callerPool.OnUserTxStateChanged(False)
            Dim freeAfterTx = callerPool.StartFrequencyStillFree()
            Check("run frequency: no QRM stranger or tuner on it before the first own " &
                  "transmission; tuned elsewhere or once on the air, QRM as before",
                freeBefore AndAlso Not freeAfter AndAlso Not freeAfterTx)
            ' Callers are stopped before the token is cancelled and before the Using block
            ' disposes the shared audio.
            callerPool.StopAll()
            cts.Cancel()
        End Using
    End Sub

    ' --- a run's own band audio plays after the keep-alive session -------------

    ''' <summary>A run puts a Bluetooth keep-alive session into its audio. Afterwards the band noise
    ''' must still play on the one shared stream, which the band's timing report shows.</summary>
    Private Sub TestLiveBandOutputAfterKeepAlive()
        Dim device As MMDevice = Nothing
        Try : device = ClassPCAudioOutput.GetRenderDevice() : Catch : End Try
        ' With no render device the test passes as skipped instead of failing on a machine without
        ' audio output.
        If device Is Nothing Then
            Check("live band output: no render device on this PC — skipped", True) : Return
        End If
        Dim keepAlive As New ClassBluetoothCwKeepAlive("regression")
        Using band As New ClassContestBandAudio()
            ' The keep-alive session starts before the band noise, which is the order this test
            ' covers.
            Try : keepAlive.Start(0F) : band.SetMasterVolume(0F) : band.StartNoise(False, 1.0F, False, True, False, False, False)
                Dim latest As String = Nothing
                With Stopwatch.StartNew()
                    ' Polls every 50 ms for up to 3 s and stops early once the shared-stream
                    ' report appears.
                    While .ElapsedMilliseconds < 3000 AndAlso (latest Is Nothing OrElse Not latest.Contains("AUDIO THREAD"))
                        ' If keeps the previous report when no new one is returned, so a later
                        ' empty poll cannot wipe a report already seen.
                        Threading.Thread.Sleep(50) : latest = If(band.TakeOutputTimingReport(), latest)
                    End While
                End With
                Check($"live band output: after the run's keep-alive session the band plays on the one shared stream ({If(latest, "no report — the band took another path")})", latest IsNot Nothing AndAlso latest.Contains("AUDIO THREAD"))
            Finally : band.StopNoise() : keepAlive.Stop() : End Try
        End Using
    End Sub


    ' --- diagnostics: lines written before a run are not lost in its log -------

    Private Sub TestRunLogDiagnostics()
        Dim engine As New ClassContestArenaEngine()
        ' write more lines before the run than are kept, so the oldest five drop out.
        Dim preRunLines = 200
        For i = 1 To preRunLines + 5
            engine.LogDiagnostic($"before {i}")
        Next
        Dim first As New StringWriter
        engine.StartRunLog(first, {"=== HEADER ==="})
        engine.LogDiagnostic("BAND -> 40 M (wheel)")
        ' closing the log writes the footer "Ended …" after the header, the history and the run's line.
        InvokePrivate(engine, "CloseSessionLog")
        ' RemoveEmptyEntries drops the empty piece after the last newline, which the exact line
        ' counts below depend on. 205 lines are written before the run and the newest 200 ("before
        ' 6" to "before 205") are expected, so header + 200 + the run's line + footer = 203 lines.
        Dim lines = first.ToString.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        ' Skip(1) and Take(201) keep the header and footer out of this test, since neither carries
        ' the tag; the length guard keeps Substring(8, 5) from throwing on a short line.
        Dim secLine As Func(Of String, Boolean) = Function(l) l.Length > 13 AndAlso l.Substring(8, 5) = " DBG "
        ' header, a capped history in order (newest = "before 205" when the cap is 200), then the
        ' line written in the run, and last of all the footer.
        Check($"run log: lines from before the run follow the header with their time, the newest {preRunLines} kept, then the run's own",
            lines.Length = preRunLines + 3 AndAlso lines(0) = "=== HEADER ===" AndAlso lines(1).EndsWith(" DBG before 6") AndAlso
            lines(preRunLines).EndsWith($" DBG before {preRunLines + 5}") AndAlso
            lines.Skip(1).Take(preRunLines + 1).All(AddressOf secLine.Invoke) _
            AndAlso lines(preRunLines + 1).EndsWith(" DBG BAND -> 40 M (wheel)") AndAlso
            lines(preRunLines + 2).StartsWith("Ended"))
        ' A line between runs goes to the next run's log only.
        engine.LogDiagnostic("between runs")
        ' This log should hold only its header, the one line since the last close and the footer,
        ' 3 lines, so history already written to the first log must not be repeated.
        Dim second As New StringWriter
        engine.StartRunLog(second, {"=== NEXT ==="})
        InvokePrivate(engine, "CloseSessionLog")
        Dim lines2 = second.ToString.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Check("run log: a line between runs goes to the next run's log only, once",
            lines2.Length = 3 AndAlso lines2(1).EndsWith(" DBG between runs") AndAlso
            Not first.ToString.Contains("between runs"))
    End Sub

End Module
End Namespace
