' Runs a live check in which rigctld and an Icom waterfall source work one rig at once over one
' serial port. The port is opened by a ClassRigPortPassThrough, rigctld is started against that
' pass-through's TCP loopback port, and the waterfall source then attaches to the same
' pass-through through OpenShare. A background task polls rigctld in a fixed rotation while the
' test thread submits scope frames, and the waterfall's Sweep, Readback and Problem handlers
' update shared counters. Results go through one check delegate into a log whose summary header is
' added last.
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports CW1.ClassIcomSpectrumProcessor

Namespace CW1
''' <summary>
''' The waterfall and the rig control working one rig at the same time over
''' one serial port: the waterfall source takes a side channel on the port
''' already handed to the pass-through (ClassRigPortPassThrough.OpenShare), so
''' rigctld keeps working through the loopback beside the waterfall sweep.
''' </summary>
''' <remarks>Set OPENSHACK_SCOPE_SHARE_COM to the COM port the Icom sits on
''' and, if the set address is not the default 0x98,
''' OPENSHACK_SCOPE_LIVE_CIV.</remarks>
Friend Module TestIcomRigPortShareLive

    ''' <summary>
    ''' TCP port rigctld listens on; the same value is used for the -t argument, the readiness probe
    ''' and the remote session.
    ''' </summary>
    Private Const RigctldPort As Integer = 45933

    Public Function RunTests() As String
        ' An unset or blank variable skips the whole test and reports no pass or fail counts.
        Dim com As String = Environment.GetEnvironmentVariable("OPENSHACK_SCOPE_SHARE_COM")
        If String.IsNullOrWhiteSpace(com) Then
            Return "Icom rig port share live: skipped (set " &
                  "OPENSHACK_SCOPE_SHARE_COM)."
        End If

        Dim civText As String = Environment.GetEnvironmentVariable("OPENSHACK_SCOPE_LIVE_CIV")
        ' The address is parsed as hex, so "A4" gives 164; the rigctld argument and every scope
        ' frame reuse it. This parse runs before the Try, so text that is not hex throws out of
        ' RunTests.
        Dim civTap As Byte = Convert.ToByte(If(String.IsNullOrWhiteSpace(civText), "98", civText), 16)

        Dim log As New StringBuilder()
        Dim passed As Integer = 0
        Dim failed As Integer = 0

        ' Every result goes through this closure, which bumps passed or failed and appends one
        ' PASS or FAIL line. The final header uses those totals.
        Dim check As Action(Of Boolean, String) = Sub(ok As Boolean, name As String)
                                                      If ok Then
                                                          passed += 1
                                                      Else
                                                          failed += 1
                                                      End If

                                                      log.AppendLine(If(ok, "PASS ", "FAIL ") & name)
                                                  End Sub

        Dim rigctldPath As String = ClassRigctldProcessManager.HamlibToolPath("rigctld")
        ' A missing rigctld is reported as one failure, before any port is opened or process
        ' started.
        If Not IO.File.Exists(rigctldPath) Then
            Return "Icom rig port share live: 0 passed, 1 failed." & vbCrLf &
                  "FAIL rigctld.exe not found at " & rigctldPath
        End If

        ' counts and the readings come from the waterfall's own threads
        ' and the poll loop
        Dim sweepCount As Integer = 0
        Dim readbackCount As Integer = 0
        Dim edgeReadbacks As Integer = 0
        Dim freqReadbacks As Integer = 0
        ' Written by the waterfall's readback handler and read by this thread, so it is only
        ' touched through Interlocked.Exchange and Interlocked.Read to keep the 64-bit value
        ' whole.
        Dim lastFrequency As Long = 0
        Dim waterfallProblems As New List(Of String)
        ' The poll figures up to wrongPolls are written by the poller task alone; the final checks
        ' read them after the task is cancelled and waited on.
        Dim pollsSent As Integer = 0
        Dim pollsWrong As Integer = 0
        Dim worstPollMilliseconds As Long = 0
        Dim wrongPolls As New List(Of String)

        ' frames for the waterfall sweep source
        Dim toScope As Func(Of String, Byte()) =
            Function(tail As String) FromHexString(
                ("FEFE" & civTap.ToString("X2") & "E0" & tail & "FD").Replace(" ", ""))

        Dim passThrough As New ClassRigPortPassThrough(
            Sub(text As String)
                log.AppendLine("LOG  " & text) ' rigctld's own output
            End Sub)
        Dim rigctld As Process = Nothing

        Try
            Dim hint As String = ""
            ' A port that cannot be opened ends the test with one failure and the hint text.
            ' Because the Return sits inside the Try, the Finally still disposes the pass-through.
            If Not passThrough.Open(com, New ClassSerialKeyingBox.SerialSettings() _
                                    With {.BaudRate = 115200}, False, False, True, hint) Then
                Return "Icom rig port share live: 0 passed, 1 failed." & vbCrLf &
                      "FAIL " & com & " cannot be opened: " & hint
            End If

            ' rigctld is never given the COM port. It talks to the pass-through's loopback port at
            ' the same 115200 baud, with the tapped address written as hex (0x98 by default), and
            ' listens only on 127.0.0.1.
            rigctld = Process.Start(New ProcessStartInfo(rigctldPath,
                $"-m 3078 -r 127.0.0.1:{passThrough.CatLoopbackPort} -s 115200 -t " &
                $"{RigctldPort} -T 127.0.0.1 --vfo --civaddr=0x{civTap:X2}") With {
                    .UseShellExecute = False,
                    .CreateNoWindow = True})

            Dim listening As Boolean = False
            ' Up to 100 connection attempts 100 ms apart, about 10 s in all. The first successful
            ' connect exits the loop, and a refused connect throws SocketException and waits. If
            ' rigctld never listens, the check fails but the test still goes on.
            For t As Integer = 1 To 100
                Try
                    Using probe As New TcpClient()
                        probe.Connect("127.0.0.1", RigctldPort)
                        listening = True
                    End Using
                    Exit For
                Catch ex As SocketException
                    Thread.Sleep(100)
                End Try
            Next
            check(listening, "rigctld accepts connections on the loopback rig path")

            Thread.Sleep(3000)

            ' The Using disposes the source before the tap check near the end, so that check sees
            ' the state after closing.
            Using source As New ClassIcomWaterfallSource(civTap, Sub(message As String)
                                                                 End Sub)
                Using cancel As New CancellationTokenSource()
                    ' Sweep and Readback are raised on the waterfall's own threads, so the
                    ' counters are changed with Interlocked.
                    AddHandler source.Sweep, Sub(s As ClassSpectrumSweep)
                                                 Interlocked.Increment(sweepCount)
                                             End Sub
                    AddHandler source.Readback, Sub(bytes As Byte())
                                                    Interlocked.Increment(readbackCount)
                                                    ' The frames built by toScope put the rig address in
                                                    ' byte 2 and E0 in byte 3. A reply from the rig
                                                    ' swaps them, so byte 2 is E0. A nine-byte reply
                                                    ' whose bytes 4 and 5 are 27 16 counts as an edge
                                                    ' readback.
                                                    If bytes.Length = 9 AndAlso bytes(4) = &H27 AndAlso bytes(5) = &H16 AndAlso bytes(2) = &HE0 Then
                                                        Interlocked.Increment(edgeReadbacks)
                                                    End If
                                                    ' Eleven bytes leaves five data bytes between
                                                    ' command byte 03 at index 4 and the final byte.
                                                    ' Those five bytes are decoded from index 5 as the
                                                    ' frequency.
                                                    If bytes.Length = 11 AndAlso bytes(4) = &H3 AndAlso bytes(2) = &HE0 Then
                                                        Interlocked.Increment(freqReadbacks)
                                                        Interlocked.Exchange(lastFrequency, ClassIcomSpectrumProcessor.DecodeBcdFrequency(bytes, 5))
                                                    End If
                                                End Sub
                    ' The list is filled from the source's threads and read later under the same
                    ' lock.
                    AddHandler source.Problem, Sub(message As String)
                                                   SyncLock waterfallProblems
                                                       waterfallProblems.Add(message)
                                                   End SyncLock
                                               End Sub

                    ' the waterfall takes a side channel on the port rigctld
                    ' already has
                    source.OpenShare(passThrough)
                    check(source.IsOpen, "The waterfall source is open on the shared port")

                    Dim session As New ClassRemoteRigctldSession("127.0.0.1", RigctldPort, False, False, "", "",
                                                                 Sub(message As String)
                                                                 End Sub, 30000, 9000)
                    ' Each poll is a rigctld extended-protocol command paired with the prefix its
                    ' reply must start with. A reply meant for another command fails the prefix
                    ' test.
                    Dim polls() As (cmd As String, start As String) = {
                        ("+f Main", "get_freq:"), ("+m Main", "get_mode:"),
                        ("+t Main", "get_ptt:"), ("+s Main", "get_split_vfo:"),
                        ("+j Main", "get_rit:"), ("+z Main", "get_xit:"),
                        ("+f Sub", "get_freq:"), ("+u Main RIT", "get_func:")}

                    ' rig control beside the sweep until cancelled
                    Dim poller As Task = Task.Run(Async Function() As Task
                                                      ' The counter cycles through the eight polls: plan 9
                                                      ' gives 9 Mod 8 = 1, the "+m Main" poll.
                                                      Dim plan As Integer = 0
                                                      Do While Not cancel.IsCancellationRequested
                                                          Dim p = polls(plan Mod polls.Length)
                                                          plan += 1
                                                          Dim watch = Stopwatch.StartNew()
                                                          ' Each exchange uses CancellationToken.None, so a
                                                          ' poll in flight always finishes. Cancellation only
                                                          ' stops the loop between polls.
                                                          Try
                                                              Dim reply As String =
                                                                  Await session.ExchangeAsync(p.cmd, 3000,
                                                                                              CancellationToken.None) _
                                                                      .ConfigureAwait(False)
                                                              ' Both a reply with the wrong prefix and an
                                                              ' exception count as wrong. Each is logged with its
                                                              ' command, and newlines are flattened to " | ".
                                                              If Not reply.StartsWith(p.start, StringComparison.Ordinal) Then
                                                                  pollsWrong += 1
                                                                  SyncLock wrongPolls
                                                                      wrongPolls.Add($"{p.cmd} -> {reply.Replace(vbLf, " | ")}")
                                                                  End SyncLock
                                                              End If
                                                          Catch ex As Exception
                                                              pollsWrong += 1
                                                              SyncLock wrongPolls
                                                                  wrongPolls.Add($"{p.cmd} -> {ex.Message}")
                                                              End SyncLock
                                                          End Try
                                                          pollsSent += 1
                                                          ' Latency is taken after the reply or the exception,
                                                          ' so a failed or timed-out poll can set the worst
                                                          ' time.
                                                          worstPollMilliseconds = Math.Max(worstPollMilliseconds, watch.ElapsedMilliseconds)
                                                          Await Task.Delay(40).ConfigureAwait(False)
                                                      Loop
                                                  End Function)
                    ' About 1.5 s of polling runs with only the waterfall attached. The two
                    ' snapshots below record how many polls ran and failed before any scope frame.
                    Thread.Sleep(1500)

                    Dim pollsBeforeStart As Integer = pollsSent
                    Dim wrongBeforeStart As Integer = pollsWrong

                    ' scope start repeated mid-sweep, with an edge read each time
                    For r As Integer = 1 To 2
                        ' Each of the two rounds sends 27 10 01, 27 11 01, a 03 frequency read and
                        ' the 27 16 00 edge read. Two rounds are what the edge and frequency
                        ' readback checks need to reach their minimum of 2.
                        source.Submit(toScope("27 10 01"), False)
                        source.Submit(toScope("27 11 01"), False)
                        source.Submit(toScope("03"), False)
                        source.Submit(toScope("27 16 00"), False) ' edge read

                        Thread.Sleep(3000)
                    Next
                    ' After the rounds, three more 27 14 and 27 16 frames are sent before the late
                    ' sweep window starts.
                    source.Submit(toScope("27 14 00 01"), False)
                    source.Submit(toScope("27 16 00 02"), False)
                    source.Submit(toScope("27 14 00 00"), False)

                    ' Sweeps counted up to here are tested against a minimum of 20. Sweeps in the
                    ' next 5 s are tested separately against a minimum of 25.
                    Dim sweepsBeforeCheck As Integer = sweepCount
                    Thread.Sleep(5000)
                    Dim sweepsLateWindow As Integer = sweepCount - sweepsBeforeCheck
                    ' Polling stops before the frequency step, so the session is used only from
                    ' this thread afterwards. Wait gives up after 5 s, and its result is not used.
                    cancel.Cancel()
                    poller.Wait(5000)

                    ' rig control sets a frequency and the waterfall learns
                    ' it from rigctld's own reads of the rig: VFO Main, 7012340 Hz
                    Dim setReply As String = session.ExchangeAsync("+F Main " & CStr(7012340L),
                                                                   3000, CancellationToken.None).GetAwaiter().GetResult()
                    ' frequency reads through rigctld until the waterfall sees the new value
                    Dim freqWatch = Stopwatch.StartNew()
                    ' Each "+f Main" makes rigctld read the rig, and the waterfall's readback
                    ' handler decodes the reply. The loop polls every 250 ms until lastFrequency
                    ' equals 7012340 or 3 s pass.
                    While Interlocked.Read(lastFrequency) <> 7012340L AndAlso freqWatch.ElapsedMilliseconds < 3000
                        session.ExchangeAsync("+f Main", 3000, CancellationToken.None).GetAwaiter().GetResult()
                        Thread.Sleep(250)
                    End While

                    ' In rigctld's extended replies, "RPRT 0" reports success.
                    check(setReply.Contains("RPRT 0"), "Rig control sets the frequency through rigctld")
                    check(Interlocked.Read(lastFrequency) = 7012340L,
                          "The waterfall learns the frequency rig control has set from rigctld's own reads " &
                          $"({Interlocked.Read(lastFrequency)} after {freqWatch.ElapsedMilliseconds} ms)")

                    ' This INFO line also records the pass-through's own statistics and the poll
                    ' figures from before the scope frames.
                    log.AppendLine(
                        $"INFO sweeps {sweepCount} (last 5 s: {sweepsLateWindow}), " &
                        $"readbacks {readbackCount}, polls {pollsSent} (before the scope start: " &
                        $"{pollsBeforeStart}, {wrongBeforeStart} failed), worst poll " &
                        $"{worstPollMilliseconds} ms, {passThrough.DescribeStatistics()}")
                    ' The lock keeps the handler from adding messages while the list is counted
                    ' and its first three entries are joined.
                    SyncLock waterfallProblems
                        check(waterfallProblems.Count = 0,
                              "No scope command failed" & If(waterfallProblems.Count > 0,
                                                             ": " & String.Join(" | ", waterfallProblems.Take(3)), ""))
                    End SyncLock

                    check(sweepsBeforeCheck >= 20,
                          $"Sweeps arrive after the scope start ({sweepsBeforeCheck} in the first 6 s)")
                    check(sweepsLateWindow >= 25,
                          "Sweeps keep coming after the repeated start and the controls " &
                          $"({sweepsLateWindow} in the last 5 s)")
                    check(edgeReadbacks >= 2,
                          $"The edge read comes back as a 27 16 readback addressed to E0 ({edgeReadbacks})")
                    check(freqReadbacks >= 2,
                          $"The frequency read comes back as a readback addressed to E0 ({freqReadbacks})")

                    SyncLock wrongPolls
                        check(pollsWrong = 0,
                              $"Rig control beside the scope: every one of {pollsSent} polls got its own reply" &
                              If(pollsWrong > 0, $" - {pollsWrong} wrong or failed: " &
                                 String.Join(" | ", wrongPolls.Take(3)), ""))
                    End SyncLock
                    check(worstPollMilliseconds < 500L,
                          $"Rig control beside the scope stays fast (worst poll {worstPollMilliseconds} ms)")
                End Using
            End Using

            ' By this point the Using blocks have disposed the source, and the pass-through must
            ' no longer report a tap.
            check(Not passThrough.HasCivTap, "Closing the waterfall source detaches the tap")

        Catch ex As Exception
            ' Any exception counts as one more failure, with its full text. Checks already logged
            ' keep their results.
            failed += 1
            log.AppendLine("FAIL " & ex.ToString())
        Finally
            ' rigctld is killed before the pass-through is disposed. Errors from Kill are
            ' swallowed so the dispose always runs.
            Try
                If rigctld IsNot Nothing AndAlso Not rigctld.HasExited Then
                    rigctld.Kill()
                End If
            Catch
            End Try

            passThrough.Dispose()
        End Try

        ' The header goes at the front only once the totals are final, for example "2 passed, 1
        ' failed.", followed by the PASS, FAIL, LOG and INFO lines.
        log.Insert(0, $"Icom rig port share live: {passed} passed, {failed} failed.{vbCrLf}")
        Return log.ToString()
    End Function

End Module
End Namespace
