Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks

Namespace CW1
Module TestIcomRigctldScopeLive
    ' Live test against a real rigctld with Icom and the IC-705 scope on the
    ' screen: performs what the dialog does - start the scope, keep the
    ' rigctld control running beside it - and checks whether the sweeps come
    ' back in time, unaffected by any rigctld poll. Skipped unless the
    ' rigctld and UDP ports are set in the environment.
    Public Function RunTests() As String
        Dim rigctldVal As String = Environment.GetEnvironmentVariable("OPENSHACK_SCOPE_LIVE_RIGCTLD")
        Dim udpVal As String = Environment.GetEnvironmentVariable("OPENSHACK_SCOPE_LIVE_UDP")
        Dim rigctldPort As Integer
        Dim udpPort As Integer
        ' Both ports must parse as integers. A missing or non-numeric value in either one skips
        ' the whole test.
        If Not Integer.TryParse(rigctldVal, rigctldPort) OrElse Not Integer.TryParse(udpVal, udpPort) Then
            Return "Icom rigctld scope live: skipped (set OPENSHACK_SCOPE_LIVE_RIGCTLD and OPENSHACK_SCOPE_LIVE_UDP)."
        End If

        Dim civVal As String = Environment.GetEnvironmentVariable("OPENSHACK_SCOPE_LIVE_CIV")
        ' The address is read as hex and defaults to 98 when unset. A value that is not hex or is
        ' above FF throws here instead of skipping the test.
        Dim civ As Byte = Convert.ToByte(If(String.IsNullOrWhiteSpace(civVal), "98", civVal), 16)
        Dim Log As New StringBuilder()
        Dim PassCount As Integer = 0
        Dim FailCount As Integer = 0
        Dim Check As Action(Of Boolean, String) =
            Sub(ok As Boolean, name As String)
                If ok Then
                    PassCount += 1
                Else
                    FailCount += 1
                End If
                ' Check keeps the counts and the log lines in step. Every call adds exactly one
                ' PASS or FAIL line.
                Log.AppendLine((If(ok, "PASS ", "FAIL ")) & name)
            End Sub

        ' Counters and the problem lists filled while the scope and the
        ' control connection run side by side.
        Dim SweepCount As Integer = 0
        Dim ReadbackCount As Integer = 0
        Dim EdgeReadbackCount As Integer = 0
        Dim CommandErrors As New List(Of String)
        Dim PollCount As Integer = 0
        Dim PollErrorCount As Integer = 0
        Dim WorstPollMs As Long = 0
        Dim PollErrors As New List(Of String)

        ' Example: civ &H98 with tail "27 10 01" gives "FEFE98E0271001FD", which is FE FE 98 E0 27
        ' 10 01 FD. Spaces are removed after joining, so a tail must hold whole hex byte pairs or
        ' FromHexString throws.
        Dim BuildFrame As Func(Of String, Byte()) =
            Function(tail As String) FromHexString(("FEFE" & civ.ToString("X2") & "E0" & tail & "FD").Replace(" ", ""))

        ' Is there a rigctld with the Icom IC-705 on this port.
        Dim transceiver As ClassIcomWaterfallSource = New ClassIcomWaterfallSource(civ,
            Sub(message As String)
                ' Missing IC-705 readout - not a test error.
            End Sub)
        Using transceiver
            Dim Cancellation As New CancellationTokenSource()
            Try
                ' Counter and the control connection running beside the
                ' scope from the start - like the dialog.
                AddHandler transceiver.Sweep, Sub(s As ClassSpectrumSweep) Interlocked.Increment(SweepCount)
                AddHandler transceiver.Readback,
                    Sub(bytes As Byte())
                        Interlocked.Increment(ReadbackCount)
                        ' Only 9-byte frames with 27 16 at offsets 4 and 5 count as edge
                        ' readbacks. That is FE FE, address, E0, 27 16, two data bytes and FD.
                        If bytes.Length = 9 AndAlso bytes(4) = &H27S AndAlso bytes(5) = &H16S Then
                            Interlocked.Increment(EdgeReadbackCount)
                        End If
                    End Sub
                AddHandler transceiver.Problem,
                    Sub(message As String)
                        SyncLock CommandErrors
                            CommandErrors.Add(message)
                        End SyncLock
                    End Sub

                ' Fill bandscope at the Icom's own settings - the dialog
                ' reads this in right after connecting.
                transceiver.OpenRig("127.0.0.1", rigctldPort, udpPort)

                ' Use a rigctld for rig control, like the dialog. A timeout
                ' of 30 s in Icom protocol mode - the dialog does this so
                ' that the control connection does not expire between two
                ' F7 polls.
                Dim Session As New ClassRemoteRigctldSession("127.0.0.1", rigctldPort, False, False, "", "", Sub(message As String)
                                                                                                          ' in the test not shown
                                                                                                      End Sub, 30000, 9000)
                ' One F7 poll per field of the Icom status display plus a
                ' readback of the scope start over the control connection.
                Dim Commands() As (prefix As String, answer As String) = {
                    ("+f Main", "get_freq:"), ("+m Main", "get_mode:"), ("+t Main", "get_ptt:"),
                    ("+s Main", "get_split_vfo:"), ("+j Main", "get_rit:"), ("+z Main", "get_xit:"),
                    ("+f Sub", "get_freq:"), ("+u Main RIT", "get_func:")}
                ' Repeat the control polls until the end of the test so that
                ' the effect on the scope can be seen also towards the end.
                Dim control As Task = Task.Run(
                    Async Function() As Task
                        Dim commandCount As Integer = 0
                        Dim Stopwatch As Stopwatch
                        While Not Cancellation.IsCancellationRequested
                            ' Commands are polled round-robin. For example, the 10th poll
                            ' (commandCount 9) uses index 9 Mod 8 = 1, which is "+m Main".
                            Dim poll = Commands(commandCount Mod Commands.Length)
                            commandCount += 1
                            Stopwatch = Stopwatch.StartNew()
                            Try
                                ' CancellationToken.None lets a running exchange finish after
                                ' Cancel. The loop only stops between polls, so each exchange can
                                ' take up to 3000 ms.
                                Dim ret As String = Await Session.ExchangeAsync(poll.prefix, 3000, CancellationToken.None).ConfigureAwait(False)
                                If Not ret.StartsWith(poll.answer, StringComparison.Ordinal) Then
                                    PollErrorCount += 1
                                    SyncLock PollErrors
                                        PollErrors.Add($"{poll.prefix} -> {ret.Replace(vbLf, " | ")}")
                                    End SyncLock
                                End If
                            Catch ex As Exception
                                PollErrorCount += 1
                                SyncLock PollErrors
                                    PollErrors.Add($"{poll.prefix} -> {ex.Message}")
                                End SyncLock
                            End Try
                            ' Only the control task writes PollCount, PollErrorCount and
                            ' WorstPollMs.
                            PollCount += 1
                            ' Failed and timed-out polls are also timed, so one 3000 ms timeout
                            ' alone pushes the worst poll past the 1000 ms check.
                            WorstPollMs = Math.Max(WorstPollMs, Stopwatch.ElapsedMilliseconds)
                            Await Task.Delay(40).ConfigureAwait(False)
                        End While
                    End Function)
                ' Wait briefly until the scope runs and not only the rigs
                ' startup is in the window, then turn on the scope, usage
                ' check and delete it again and see how much of that gets
                ' through if the control connection is running beside it.
                Thread.Sleep(1500)
                ' How did the control perform only between the control
                ' connection and the scope start (start-up frame)?
                Dim beforePolls As Integer = PollCount
                ' Snapshot taken before any scope command, so the failure text can show how many
                ' poll errors came before the scope start.
                Dim beforeProblem As Integer = PollErrorCount
                ' The start sequence is sent twice, 3 s apart. This exercises a repeated scope
                ' start while polls are running.
                For round As Integer = 1 To 2
                    transceiver.Submit(BuildFrame.Invoke("27 10 01"), False)
                    transceiver.Submit(BuildFrame.Invoke("27 11 01"), False)
                    transceiver.Submit(BuildFrame.Invoke("03"), False)
                    transceiver.Submit(BuildFrame.Invoke("27 16 00"), False)
                    Thread.Sleep(3000)
                Next
                ' Also turn on the positive second edge and check for its
                ' answer connection.
                transceiver.Submit(BuildFrame.Invoke("27 14 00 01"), False)
                transceiver.Submit(BuildFrame.Invoke("27 16 00 02"), False)
                transceiver.Submit(BuildFrame.Invoke("27 14 00 00"), False)
                ' This snapshot includes the 1.5 s start-up wait and both 3 s rounds. Only sweeps
                ' after this point count toward recentSweeps.
                Dim beforeSweeps As Integer = SweepCount
                Thread.Sleep(5000)
                ' The last 5 seconds: the window in which the rigctld
                ' ONCE broke the scope (more control polls have gone
                ' through by now).
                Dim recentSweeps As Integer = SweepCount - beforeSweeps
                ' The control task sees the cancellation only after its current exchange and 40 ms
                ' delay. Wait gives up after 5 s without throwing, and its result is not checked.
                Cancellation.Cancel()
                control.Wait(5000)
                Log.AppendLine($"INFO sweeps {SweepCount} (last 5 s: {recentSweeps}), readbacks {ReadbackCount}, polls {PollCount}, worst poll {WorstPollMs} ms")
                ' The lock is held because the Problem handler can still add messages while the
                ' list is counted and joined. Only the first three messages are shown.
                SyncLock CommandErrors
                    Check.Invoke(CommandErrors.Count = 0, "No scope command failed" & (If(CommandErrors.Count > 0, ": " & String.Join(" | ", CommandErrors.Take(3)), "")))
                End SyncLock

                ' With just the counters from the start and the control
                ' connection beside the scope the sweeps come back.
                Check.Invoke(beforeSweeps >= 20, $"Sweeps arrive after the scope start ({beforeSweeps} in the first 6 s)")
                ' And not just at the start of the test: sweeps must
                ' still arrive in the last 5 seconds of the test even
                ' though control polls went through there too.
                Check.Invoke(recentSweeps >= 25, $"Sweeps keep coming after the repeated start and the controls ({recentSweeps} in the last 5 s)")
                ' The effect on the scope itself: by now so many edge
                ' reads came back as started them, and reads of the
                ' frequency came through.
                Check.Invoke(EdgeReadbackCount >= 2, $"The edge read comes back as a 27 16 readback ({EdgeReadbackCount})")
                ' This passes only if at least one readback is not a 9-byte 27 16 edge readback.
                Check.Invoke(ReadbackCount > EdgeReadbackCount, "The frequency read comes back as a readback")
                ' And the control itself: every poll answered in the
                ' round belonging to its query - a wrong answer at the
                ' start happens once after a pause and would be given
                ' by smearing replies over the open connection.
                SyncLock PollErrors
                    Check.Invoke(PollErrorCount = 0, $"Rig control beside the scope: every one of {PollCount} polls got its own reply" & (If(PollErrorCount > 0, $" - {PollErrorCount} wrong or failed (before the scope start: {beforeProblem} of {beforePolls}): " & String.Join(" | ", PollErrors.Take(3)), "")))
                End SyncLock
                ' Beside the scope a poll like the one from the status
                ' display must not take more than about a second.
                Check.Invoke(WorstPollMs < 1000, $"Rig control beside the scope stays fast (worst poll {WorstPollMs} ms)")
            Finally
                If Not Cancellation Is Nothing Then Cancellation.Dispose()
            End Try
        End Using

        ' The summary goes at the front after every Check has run, so the pass and fail counts are
        ' final.
        Log.Insert(0, $"Icom rigctld scope live: {PassCount} passed, {FailCount} failed.{vbCrLf}")
        Return Log.ToString()
    End Function
End Module
End Namespace
