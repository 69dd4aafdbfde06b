' Regression checks for the own-transmission keyer, run against both the PC and the box sinks: a
' message is started, the live callsign is edited while it plays, and the test then compares what
' was actually sent with the expected call. Each case builds a fresh ClassQsoOwnTxKeyer, calls
' StartAsync before PlayMessageAsync and StopAsync at the end. PC output is read from the private
' _buffer field, and box output from the commands captured by BoxSendCommand. The cancellation
' test reuses one keyer across several Abort calls, so each step also depends on the previous
' abort leaving it able to play again.
Option Strict On
Option Explicit On

Namespace CW1
Partial Module TestDxArenaRegression

    Private Async Function TestLiveShrinkAsync() As Task
        For Each sink As QsoAudioSink In New QsoAudioSink() {QsoAudioSink.Pc, QsoAudioSink.Box}
            Dim boxOut As New List(Of String)
            Dim keyer As New ClassQsoOwnTxKeyer() With {
                    .Sink = sink,
                    .Wpm = 30,
                    .TurnaroundMsOverride = 50,
                    .PcOutputFactory = Function() New ControlledWavePlayer(),
                    .BoxSendCommand = Function(command As String)
                                          ' Box commands are recorded under the same lock used
                                          ' when reading them below, since the callback may run
                                          ' while the test inspects the list.
                                          SyncLock boxOut
                                              boxOut.Add(command)
                                          End SyncLock
                                          Return Task.CompletedTask
                                      End Function}
            Await keyer.StartAsync()
            Dim buffered = keyer.PlayMessageAsync("JA3YB", "JA3YB", Function() False)
            Dim loaded As Boolean = False
            Dim loadWatch = Stopwatch.StartNew()
            ' The first edit is retried every 20 ms for up to 600 ms until the keyer accepts it,
            ' so the later edits only count once the message is loaded; if it is never accepted,
            ' loaded stays False and keyedChanged fails the check.
            Do Until loaded OrElse loadWatch.ElapsedMilliseconds >= 600
                Await Task.Delay(20)
                loaded = keyer.UpdateLiveCall("JA3YBJ")
            Loop
            ' The sequence adds J then K, backs both out to the original call, then appends K;
            ' each step must be accepted, leaving JA3YBK as the call to key.
            Dim keyedChanged As Boolean = loaded AndAlso keyer.UpdateLiveCall("JA3YBJK")
            Dim shrunk As Boolean = keyer.UpdateLiveCall("JA3YBJ") AndAlso keyer.UpdateLiveCall("JA3YB")
            Dim grownChanged As Boolean = keyer.UpdateLiveCall("JA3YBK")
            ' An emptied field changes nothing
            Dim cleared As Boolean = keyer.UpdateLiveCall("")
            ' WaitAsync throws TimeoutException after 8 s instead of returning, so a hung send
            ' fails the test with an exception rather than through complete.
            Dim complete As Boolean = Await buffered.WaitAsync(TimeSpan.FromSeconds(8))
            Dim finalized As String
            If sink = QsoAudioSink.Pc Then
                finalized = GetField(Of ClassWinkeySendBuffer)(keyer, "_buffer").SentText
            Else
                Dim text As String
                SyncLock boxOut
                    text = String.Join(" ", boxOut)
                End SyncLock
                ' For the box, the captured commands are searched for three fixed WINKEY byte
                ' sequences; only when all are present is the result taken as JA3YBK, otherwise
                ' the raw command text appears in the failure message.
                finalized = If(text.Contains("WINKEY:BYTES:160107160301") AndAlso
                        text.Contains("WINKEY:BYTES:160106160301") AndAlso
                        text.Contains("WINKEY:BYTES:1602064B"),
                    "JA3YBK", text)
            End If
            Check($"{sink} live edit: J and K typed during the send and taken back with Backspace are not keyed, the K typed then is — ""{finalized}"" goes out; an emptied field changes nothing (added {keyedChanged}, taken back {shrunk}, retyped {grownChanged}, emptied {cleared}, finished {complete})",
                keyedChanged AndAlso shrunk AndAlso grownChanged AndAlso Not cleared AndAlso
                complete <> False AndAlso finalized = "JA3YBK")
            Await keyer.StopAsync()
        Next
        ' Each replacement is a different typing route from DL3CC to DL2CC, and every route must
        ' end with DL2CC keyed.
        Dim replacements As (name As String, steps As String())() = {
            ("Backspace, 3 replaced by 2", {"DL3CC", "DL2CC"}),
            ("Backspace, Delete the 3, type 2", {"DL3CC", "DLCC", "DL2CC"}),
            ("select all, type it again", {"D", "DL", "DL2", "DL2C", "DL2CC"})}
        For Each sink0 As QsoAudioSink In New QsoAudioSink() {QsoAudioSink.Pc, QsoAudioSink.Box}
            Dim received As New List(Of String)
            For Each replacement In replacements
                Dim boxOut2 As New List(Of String)
                Dim keyer2 As New ClassQsoOwnTxKeyer() With {
                    .Sink = sink0,
                    .Wpm = 25,
                    .TurnaroundMsOverride = 50,
                    .PcOutputFactory = Function() New ControlledWavePlayer(),
                    .BoxSendCommand = Function(command As String)
                                          SyncLock boxOut2
                                              boxOut2.Add(command)
                                          End SyncLock
                                          Return Task.CompletedTask
                                      End Function}
                Await keyer2.StartAsync()
                Dim buffered = keyer2.PlayMessageAsync("DL3CCA", "DL3CCA", Function() False)
                ' Going by the check's wording, this 560 ms wait is meant to leave the keyer
                ' sending the L of the fired DL3CCA at 25 WPM.
                Await Task.Delay(560)
                Dim live As String = ""
                For Each callsign In replacement.steps
                    ' Each step's acceptance is logged as + or -, building the pattern the check
                    ' compares; in the select-all route the lone D is expected to be refused and
                    ' the four later steps accepted.
                    live &= If(keyer2.UpdateLiveCall(callsign), "+", "-")
                    Await Task.Delay(25)
                Next
                Await buffered.WaitAsync(TimeSpan.FromSeconds(8))
                Dim sent As String
                If sink0 = QsoAudioSink.Pc Then
                    sent = GetField(Of ClassWinkeySendBuffer)(keyer2, "_buffer").SentText
                Else
                    SyncLock boxOut2
                        ' KeyedByBoxQueue gets the captured commands, the fired call and 2; its
                        ' result must read DL2CC, just like the PC buffer's SentText.
                        sent = KeyedByBoxQueue(boxOut2, "DL3CCA", 2)
                    End SyncLock
                End If
                received.Add($"{replacement.name}: {sent} ({live})")
                Await keyer2.StopAsync()
            Next
            ' received holds one entry per route in order, so indexes 0 to 2 match the three
            ' replacements.
            Check($"{sink0} live edit, DL3CCA fired and the keyer in the L: put right to DL2CC — {String.Join("; ", received)}",
                    received.Count = 3 AndAlso
                    received(0).Contains(": DL2CC (++)") AndAlso received(1).Contains(": DL2CC (+++)") AndAlso received(2).Contains(": DL2CC (-++++)"))
        Next
    End Function

    Private Async Function TestPcCancellationAsync() As Task
        Dim keyer As New ClassQsoOwnTxKeyer() With {
                .Sink = QsoAudioSink.Pc,
                .Wpm = 60,
                .TurnaroundMsOverride = 50,
                .PcOutputFactory = Function() New ControlledWavePlayer()}
        Await keyer.StartAsync()
        ' Abort during the drain reports incomplete
        Dim slow = keyer.PlayMessageAsync("TEST TEST TEST", "", Nothing)
        ' Aborting straight after the call must make the pending task return False within 2 s.
        keyer.Abort()
        Check("PC abort during drain reports incomplete",
                Not Await slow.WaitAsync(TimeSpan.FromSeconds(2)))
        ' The PC is not stuck; the next message plays complete
        Check("PC accepts next complete message after abort",
                Await keyer.PlayMessageAsync("E", "", Nothing).WaitAsync(TimeSpan.FromSeconds(2)))
        Dim spaced = keyer.PlayMessageAsync("TU DL2CC", "", Nothing)
        ' At 60 WPM this 330 ms wait is meant to fall in the gap after TU, so LastAbortKeyedWords
        ' must name only that word.
        Await Task.Delay(330)
        keyer.Abort()
        ' The aborted message is awaited before LastAbortKeyedWords is read, so the value reflects
        ' the finished abort.
        Await spaced.WaitAsync(TimeSpan.FromSeconds(2))
        Check($"Esc in the word gap after 'TU' reports 'TU' as keyed ('{keyer.LastAbortKeyedWords}')",
                keyer.LastAbortKeyedWords = "TU")
        Dim blocking = keyer.PlayMessageAsync("TU DL2CC", "", Nothing)
        ' A 60 ms abort lands inside the first word, so no complete word may be reported.
        Await Task.Delay(60)
        keyer.Abort()
        Await blocking.WaitAsync(TimeSpan.FromSeconds(2))
        Check("Esc inside the first word reports nothing keyed",
                keyer.LastAbortKeyedWords = "")
        Await keyer.StopAsync()
    End Function

End Module
End Namespace
