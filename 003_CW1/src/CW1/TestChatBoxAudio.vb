' Runs self-checks of ClassChatBoxAudio against a scripted box that records every command, answers
' with fixed reply strings and keeps its own simulated millisecond clock, so timing, queue depth
' and late writes can be measured without real waiting. RunAsync covers playback at several
' pitches, Stop during a write and a failed safety acknowledgement, then calls CheckRefillAsync
' and CheckCancellationAsync. Each check either appends a PASS line or throws, so the first
' failure ends the run. TaskCompletionSource gates on the box let a test freeze the player inside
' a write, a reply or a wait, call StopAsync there, and then release it.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace CW1
Module TestChatBoxAudio

    ''' <summary>
    ''' Blocks the caller until the whole async suite finishes. Every await inside uses
    ''' ConfigureAwait(False), so the continuations do not need the calling thread's context to
    ''' resume.
    ''' </summary>
    Public Function RunTests() As String
        Return RunAsync().GetAwaiter().GetResult()
    End Function

    ''' <summary>
    ''' Shared assertions for a completed stream. The written edges must match the requested timings
    ''' exactly, as (type, microseconds) pairs in order, with frequency ignored. At most 128 edges
    ''' may ever be pending on the box. There must be at least one TX:CLEAR, and each one must be
    ''' recorded at or after the scheduled end of the stream.
    ''' </summary>
    Private Sub CheckExact(box As FakeBox, timings As IList(Of ClassTiming), check As Action(Of Boolean, String), label As String)
        check(
            box.Edges.Select(Function(e) (e.Item1, e.Item2)).SequenceEqual(timings.Select(Function(t) (t.TimingType, t.TimingMicroSeconds))),
            label & ": exact duration/order including tail")
        check(
            box.MaxQueued <= 128,
            label & $": firmware queue bounded ({box.MaxQueued})")
        check(
            box.Clears.Count > 0 AndAlso box.Clears.All(Function(c) c.Item1 >= c.Item2),
            label & ": cleanup follows the complete tail")
    End Sub

    ''' <summary>
    ''' Scripted device. Send receives timing writes, Request handles text commands, and Delay
    ''' advances NowMs instead of sleeping. Epoch, EndMs and _ends turn the writes into a playback
    ''' schedule that the checks inspect.
    ''' </summary>
    Private Class FakeBox
        Public Commands As New List(Of String)
        Public Frequency As Integer = 680
        Public Enabled As Boolean
        Public Cache As Integer = 300
        Public Busy As Boolean
        ''' <summary>
        ''' When set, Send waits on this gate before recording the write. When left as Nothing,
        ''' writes complete immediately.
        ''' </summary>
        Public HoldWrite As TaskCompletionSource(Of Boolean)
        ''' <summary>
        ''' Completed at the start of the first Send, so a test knows a write is in flight before it
        ''' calls StopAsync.
        ''' </summary>
        Public Writing As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        Public NowMs As Double
        Public WriteMs As Double = 2.0
        Public ReplyMs As Double = 2.0
        ''' <summary>
        ''' A negative value means no stream is scheduled. The first write sets it to NowMs plus
        ''' Cache, and TX:CLEAR resets it to -1.
        ''' </summary>
        Public Epoch As Double = -1.0
        Public EndMs As Double
        Public Slip, Diluted, LateMarks, MaxQueued As Integer
        Public Clears As New List(Of (Double, Double))
        ''' <summary>
        ''' One entry per accepted write: (timing type, duration in microseconds, sidetone frequency
        ''' at write time).
        ''' </summary>
        Public Edges As New List(Of (Integer, Long, Integer))
        ''' <summary>
        ''' Request pauses on the command equal to this string. It signals CommandStarted and then
        ''' waits for ReleaseCommand.
        ''' </summary>
        Public HoldCommand As String
        Public CommandStarted As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        Public ReleaseCommand As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        ''' <summary>
        ''' When true, Delay signals Waiting and then waits with an infinite delay, so only
        ''' cancelling the token ends that wait.
        ''' </summary>
        Public HoldWait As Boolean
        Public Waiting As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        ''' <summary>
        ''' Hook run after each simulated delay, used to change box state while the player is
        ''' waiting.
        ''' </summary>
        Public OnWait As Action
        ''' <summary>
        ''' Scheduled end time in milliseconds of each edge still queued. Entries that have already
        ''' ended are dropped on the next write, and the remaining count gives MaxQueued.
        ''' </summary>
        Private _ends As New Queue(Of Double)

        ''' <summary>
        ''' Pushes the schedule later by slip plus dilution and updates the counters that TX:SHOW
        ''' reports. For example, Extend(400, 175) moves EndMs and every queued end 575 ms later.
        ''' </summary>
        Public Sub Extend(slipMs As Integer, dilutionMs As Integer)
            Slip += slipMs
            Diluted += dilutionMs
            EndMs += slipMs + dilutionMs
            _ends = New Queue(Of Double)(_ends.Select(Function(value) value + slipMs + dilutionMs))
        End Sub

        Public Function Player() As ClassChatBoxAudio
            ' The player is built with this box's clock and delay, so all of its timing runs on
            ' NowMs.
            Return New ClassChatBoxAudio(AddressOf Send, AddressOf Request, Function() True, Function() NowMs, AddressOf Delay)
        End Function

        Public Async Function Send(command As String) As Task
            Writing.TrySetResult(True)
            If HoldWrite IsNot Nothing Then Await HoldWrite.Task.ConfigureAwait(False)
            Commands.Add(command)
            NowMs += WriteMs
            ' A write has the form "TX:index type microseconds", for example "TX:1 1 89000".
            ' Dropping the first three characters leaves index, type and duration.
            Dim parts = command.Substring(3).Split(" "c)
            Dim voltage = Integer.Parse(parts(1))
            Dim duration = Long.Parse(parts(2))
            ' The first write after a start or a clear opens the schedule. Playback begins Cache
            ' ms after the write, so the default cache of 300 gives a 300 ms lead.
            If Epoch < 0 Then
                Epoch = NowMs + Cache
                EndMs = Epoch
            End If
            ' A type-0 write that arrives after everything queued has already finished counts as
            ' late. The refill checks require this count to stay at zero.
            If voltage = 0 AndAlso NowMs > EndMs Then LateMarks += 1
            While _ends.Count > 0 AndAlso _ends.Peek() <= NowMs
                _ends.Dequeue()
            End While
            ' Durations are in microseconds and the schedule is in milliseconds. For example,
            ' 37000 adds 37 ms.
            EndMs += duration / 1000.0
            _ends.Enqueue(EndMs)
            MaxQueued = Math.Max(MaxQueued, _ends.Count)
            Edges.Add((voltage, duration, Frequency))
            Busy = True
        End Function

        Public Async Function Request(command As String, pattern As String) As Task(Of String)
            Commands.Add(command)
            If command = HoldCommand Then
                CommandStarted.TrySetResult(True)
                Await ReleaseCommand.Task.ConfigureAwait(False)
            End If
            ' Each reply costs ReplyMs of simulated time. With the 30 ms settings, queries eat
            ' into the buffered audio.
            NowMs += ReplyMs
            Dim response As String = Nothing
            Select Case command
                Case "KEYOUT:OFF" : response = "<KEYOUT disabled>"
                Case "PTT:OFF" : response = "<PTT enabled=OFF>"
                Case "AUTOSAVE:OFF" : response = "<AUTOSAVE OFF>"
                ' Reports the current sidetone state, so the player can read the original settings
                ' and restore them later.
                Case "SIDETONE:SHOW" : response = $"<SIDETONE enabled={If(Enabled, "ON", "OFF")} freq={Frequency}Hz gain=100%>"
                Case "TX:SHOW" : response = $"<TX state={If(Busy, "playing", "idle")} JB={Cache}ms dep=- diluted={Diluted}ms slip={Slip}ms>"
                Case "TX:FLUSH"
                    ' Removes whatever lead time remains before the epoch, so playback starts now.
                    ' For example, with Epoch 302 and NowMs 10, the whole schedule shifts 292 ms
                    ' earlier. When the epoch has already passed, it removes 0.
                    Dim removed = Math.Max(0, Epoch - NowMs)
                    Epoch -= removed : EndMs -= removed
                    _ends = New Queue(Of Double)(_ends.Select(Function(value) value - removed))
                    response = "<TX flush>"
                Case "TX:CLEAR"
                    ' Records (time of clear, scheduled end). CheckExact requires the first value
                    ' to be at least the second, so a clear must not cut off the tail.
                    Clears.Add((NowMs, EndMs)) : Busy = False : Epoch = -1 : _ends.Clear() : response = "<TX cleared>"
                Case "SIDETONE:OFF" : Enabled = False : response = "<SIDETONE enabled=OFF>"
                Case "SIDETONE:ON" : Enabled = True : response = "<SIDETONE enabled=ON>"
                Case Else
                    If command.StartsWith("SIDETONE:FREQ:") Then
                        Frequency = Integer.Parse(command.Split(":"c)(2))
                        response = $"<SIDETONE freq={Frequency}Hz>"
                    ElseIf command.StartsWith("TX:CACHE:") Then
                        Cache = Integer.Parse(command.Split(":"c)(2))
                        response = $"<TX cache set to {Cache}ms>"
                    End If
            End Select
            ' Unknown commands leave the reply as Nothing, and replies that fail the caller's
            ' pattern also throw. Either case surfaces as a failure in the player.
            If response Is Nothing OrElse Not Regex.IsMatch(response, pattern) Then Throw New InvalidOperationException($"Unexpected command: {command}")
            Return response
        End Function

        Public Async Function Delay(ms As Double, token As Threading.CancellationToken) As Task
            ' The cancellation check before and after the time step lets Stop end a wait even when
            ' the wait itself is not held.
            token.ThrowIfCancellationRequested()
            If HoldWait Then
                Waiting.TrySetResult(True)
                Await Task.Delay(-1, token).ConfigureAwait(False)
            End If
            NowMs += ms
            OnWait?.Invoke()
            token.ThrowIfCancellationRequested()
        End Function
    End Class

    Private Async Function RunAsync() As Task(Of String)
        Dim Report = New StringBuilder()
        Dim PassCount = 0
        ' Each check throws on failure instead of recording it. That is why the final line can
        ' always report 0 failed.
        Dim Check As Action(Of Boolean, String) = Sub(ok As Boolean, name As String)
                                                      If Not ok Then Throw New InvalidOperationException(name)
                                                      PassCount += 1
                                                      Report.AppendLine("PASS " & name)
                                                  End Sub

        Dim Timings = New List(Of ClassTiming) From {
            New ClassTiming With {.TimingType = 0, .TimingMicroSeconds = 37000},
            New ClassTiming With {.TimingType = 1, .TimingMicroSeconds = 89000},
            New ClassTiming With {.TimingType = 0, .TimingMicroSeconds = 143000}
        }
        ' The pitches cover values below, inside and above the 550 to 750 range passed to Clamp.
        For Each requested In {400, 550, 620, 750, 800}
            Dim Box = New FakeBox()
            Dim Player3 = Box.Player()
            Await Player3.PlayAsync(Timings, requested, CancellationToken.None).ConfigureAwait(False)
            Check(Box.Frequency = Clamp(requested, 550, 750), $"{requested} Hz uses the requested clamp")
            Check(Box.Commands.Where(Function(c) Regex.IsMatch(c, "^TX:\d+ ")).
                  SequenceEqual({"TX:0 0 37000", "TX:1 1 89000", "TX:2 0 143000"}), "Uneven hand-key durations preserved")
            Await Player3.FinishAsync(CancellationToken.None).ConfigureAwait(False)
            Check(Box.Frequency = 680 AndAlso Not Box.Enabled AndAlso Box.Cache = 300, "Original sidetone and cache restored")
            ' The first three commands must turn off key output, PTT and autosave before any
            ' timing write.
            Check(Box.Commands.Take(3).SequenceEqual({"KEYOUT:OFF", "PTT:OFF", "AUTOSAVE:OFF"}), "Practice guards precede raw timing")
            Check(Not Box.Commands.Any(Function(c) Regex.IsMatch(c, "^(KEYOUT|PTT|AUTOSAVE):ON$")), "Playback never enables RF or persistence")
        Next

        ' This box holds the first write open so that Stop is issued while the write is still
        ' pending.
        Dim cancelledBox = New FakeBox() With {.HoldWrite = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)}
        Dim LivePlayer = cancelledBox.Player()
        Dim SendTask = LivePlayer.PlayAsync(Timings, 650, CancellationToken.None)
        Await cancelledBox.Writing.Task.ConfigureAwait(False)
        Dim StopTask = LivePlayer.StopAsync()
        ' While the write is held, Stop must not have sent TX:CLEAR yet.
        Check(Not cancelledBox.Commands.Contains("TX:CLEAR"), "Stop waits for the outstanding write")
        cancelledBox.HoldWrite.SetResult(True)
        Dim Cancelled As Boolean
        Try
            Await SendTask.ConfigureAwait(False)
        Catch ex As OperationCanceledException
            Cancelled = True
        End Try
        Await StopTask.ConfigureAwait(False)
        Check(Cancelled, "Stop cancels playback")
        Check(cancelledBox.Commands.Where(Function(c) Regex.IsMatch(c, "^TX:\d+ ")).Count() = 1, "No later timing after Stop")
        Check(cancelledBox.Commands.IndexOf("TX:CLEAR") > cancelledBox.Commands.IndexOf("TX:0 0 37000"), "CLEAR follows the final accepted write")
        Check(cancelledBox.Frequency = 680 AndAlso Not cancelledBox.Enabled, "Stop restores the original tone")

        Dim unavailable = New FakeBox()
        ' Uses the box's Send and Request, but the PTT:OFF acknowledgement fails with a timeout.
        ' PlayAsync must then propagate the timeout and write no timing at all.
        Dim FaultPlayer = New ClassChatBoxAudio(AddressOf unavailable.Send,
                                                Function(command As String, pattern As String) As Task(Of String)
                                                    If command = "PTT:OFF" Then
                                                        Return Task.FromException(Of String)(New TimeoutException("No PTT acknowledgement"))
                                                    End If
                                                    Return unavailable.Request(command, pattern)
                                                End Function,
                                                Function() True)
        Dim TimedOut As Boolean
        Try
            Await FaultPlayer.PlayAsync(Timings, 650, CancellationToken.None).ConfigureAwait(False)
        Catch ex As TimeoutException
            TimedOut = True
        End Try
        ' Stop still runs after the failed setup, so cleanup is exercised on a partly configured
        ' player.
        Await FaultPlayer.StopAsync().ConfigureAwait(False)
        Check(TimedOut AndAlso Not unavailable.Commands.Any(Function(c) Regex.IsMatch(c, "^TX:\d+ ")),
              "Missing safety acknowledgement prevents received playback")

        Await CheckRefillAsync(Check).ConfigureAwait(False)
        Await CheckCancellationAsync(Check).ConfigureAwait(False)

        Report.AppendLine($"{PassCount} passed, 0 failed.")
        Return Report.ToString()
    End Function

    Private Async Function CheckRefillAsync(check As Action(Of Boolean, String)) As Task
        ' With 8 timings per repeat, 17 repeats give 136 timings, just over the 128-edge queue
        ' limit, and 160 give 1280. Both force refills.
        For Each elements In {17, 160}
            ' Slow 30 ms writes and replies make every status query and write use up buffered play
            ' time.
            Dim box = New FakeBox() With {.WriteMs = 30.0, .ReplyMs = 30.0}
            Dim chatBox = box.Player()
            Dim Timings As New List(Of ClassTiming)
            For repeat = 1 To elements
                For Each duration In {1, 1, 1, 1, 1, 1, 3, 3}
                    ' Uses Timings.Count Mod 2 rather than the repeat index. The types keep
                    ' alternating across repeats, and because each repeat has 8 entries, each
                    ' repeat starts with type 0.
                    Timings.Add(New ClassTiming With {.TimingType = Timings.Count Mod 2, .TimingMicroSeconds = duration * 26667})
                Next
            Next
            Await chatBox.PlayAsync(Timings, 680, CancellationToken.None).ConfigureAwait(False)
            Await chatBox.FinishAsync(CancellationToken.None).ConfigureAwait(False)
            check(box.LateMarks = 0, $"{elements} repeated V at 45 WPM: delayed stream has no late marks ({box.LateMarks})")
            CheckExact(box, Timings, check, $"{elements} repeated V")
            ' Fewer status queries than one per 8 timings. For 136 timings, that means at most 16
            ' TX:SHOW commands.
            check(box.Commands.Where(Function(c) c = "TX:SHOW").Count() < Timings.Count / 8.0, "Status queries are bounded by refill batches")
        Next

        ' 600 alternating timings whose durations cycle through 37000 + 0 to 6 × 11000 µs, that is
        ' 37 ms to 103 ms.
        Dim LiveTimings = Enumerable.Range(0, 600).Select(Function(i) New ClassTiming With {.TimingType = i Mod 2, .TimingMicroSeconds = 37000 + (i Mod 7) * 11000}).ToList()
        Dim LiveBox = New FakeBox() With {.WriteMs = 30.0, .ReplyMs = 30.0}
        Dim BatchPlayer = LiveBox.Player()
        ' The offsets 0, 128, 256, 384 and 512 give five PlayAsync calls on one player, the last
        ' with 88 timings. Exactly one TX:FLUSH must appear across all of them.
        For Offset = 0 To LiveTimings.Count - 1 Step 128
            Await BatchPlayer.PlayAsync(LiveTimings.Skip(Offset).Take(128).ToList(), 650, CancellationToken.None).ConfigureAwait(False)
        Next
        Await BatchPlayer.FinishAsync(CancellationToken.None).ConfigureAwait(False)
        CheckExact(LiveBox, LiveTimings, check, "Irregular same-sender live chunks")
        check(LiveBox.LateMarks = 0 AndAlso LiveBox.Commands.Where(Function(c) c = "TX:FLUSH").Count() = 1,
              "Live chunks preserve one epoch without starving delivery")
        check(LiveBox.Frequency = 680 AndAlso Not LiveBox.Enabled AndAlso LiveBox.Cache = 300,
              "Live session restores original settings")

        Dim refillBox = New FakeBox()
        Dim SettingsPlayer = refillBox.Player()
        Dim ExtendedFlag = False
        ' Fires once, on the first wait after 128 edges are on the box. It shifts the schedule by
        ' 575 ms, so the player must re-read status before it refills.
        refillBox.OnWait = Sub()
                               If refillBox.Edges.Count = 128 AndAlso Not ExtendedFlag Then
                                   ExtendedFlag = True
                                   refillBox.Extend(400, 175)
                               End If
                           End Sub
        Await SettingsPlayer.PlayAsync(LiveTimings, 680, CancellationToken.None).ConfigureAwait(False)
        Await SettingsPlayer.FinishAsync(CancellationToken.None).ConfigureAwait(False)
        check(ExtendedFlag, "Firmware slip and dilution change during a refill wait")
        CheckExact(refillBox, LiveTimings, check, "Refill refresh after firmware extension")

        ' A 120 ms write cost delays the first edges. The two batches use different pitches, so
        ' each batch must end with its own clear after its full tail.
        Dim ExtendedBox = New FakeBox() With {.WriteMs = 120.0}
        Dim ExtendPlayer = ExtendedBox.Player()
        Await ExtendPlayer.PlayAsync(LiveTimings.Take(4).ToList(), 620, CancellationToken.None).ConfigureAwait(False)
        Await ExtendPlayer.PlayAsync(LiveTimings.Skip(4).Take(4).ToList(), 740, CancellationToken.None).ConfigureAwait(False)
        Await ExtendPlayer.FinishAsync(CancellationToken.None).ConfigureAwait(False)
        check(ExtendedBox.Clears.Count = 2 AndAlso ExtendedBox.Clears.All(Function(c) c.Item1 >= c.Item2),
              "Pitch transition and delayed first writes retain both complete tails")
        check(ExtendedBox.Edges.Take(4).All(Function(e) e.Item3 = 620) AndAlso
              ExtendedBox.Edges.Skip(4).All(Function(e) e.Item3 = 740),
              "Pitch transition preserves the requested tone per edge")
        check(ExtendedBox.Frequency = 680 AndAlso Not ExtendedBox.Enabled AndAlso ExtendedBox.Cache = 300,
              "Pitch transition restores original settings")
    End Function

    Private Async Function CheckCancellationAsync(Check As Action(Of Boolean, String)) As Task
        ' 300 equal 40 ms timings, enough that Stop can always land before the stream is fully
        ' written.
        Dim Timings = Enumerable.Range(0, 300).Select(Function(i) New ClassTiming With {.TimingType = i Mod 2, .TimingMicroSeconds = 40000}).ToList()
        ' Each pass freezes setup at a different command, and Stop must wait for that reply before
        ' it cleans up.
        For Each Command As String In {"PTT:OFF", "SIDETONE:FREQ:650", "TX:CACHE:1000"}
            Dim Box = New FakeBox() With {.HoldCommand = Command}
            Dim Player4 = Box.Player()
            Dim SetupTask = Player4.PlayAsync(Timings, 650, CancellationToken.None)
            Await Box.CommandStarted.Task.WaitAsync(TimeSpan.FromSeconds(5)).ConfigureAwait(False)
            Dim SetupStopTask = Player4.StopAsync()
            ' Checked right after the call. StopAsync must not have finished while the held reply
            ' is still outstanding.
            Check(Not SetupStopTask.IsCompleted, $"Stop waits for setup reply: {Command}")
            Box.ReleaseCommand.SetResult(True)
            Check(Await WasCancelledAsync(SetupTask).ConfigureAwait(False), $"Setup cancelled: {Command}")
            Await SetupStopTask.ConfigureAwait(False)
            Check(Box.Edges.Count = 0 AndAlso Box.Frequency = 680 AndAlso Not Box.Enabled AndAlso Box.Cache = 300,
                  $"Cancelled setup sends no edges and restores settings: {Command}")
        Next

        ' Freezes the player in three places: in a refill delay, in a refill TX:SHOW reply, and in
        ' FinishAsync's wait for the tail to play out.
        For Each Scenario In {"refill wait", "refill reply", "tail"}
            Dim box = New FakeBox()
            Dim Player2 = box.Player()
            Dim PlayTask As Task
            If Scenario = "tail" Then
                Await Player2.PlayAsync(Timings.Take(4).ToList(), 680, CancellationToken.None).ConfigureAwait(False)
                box.HoldWait = True
                PlayTask = Player2.FinishAsync(CancellationToken.None)
                Await box.Waiting.Task.WaitAsync(TimeSpan.FromSeconds(5)).ConfigureAwait(False)
            ElseIf Scenario = "refill reply" Then
                ' The hold is armed only after the first delay, so setup's TX:SHOW passes and the
                ' first refill status query blocks.
                box.OnWait = Sub() box.HoldCommand = "TX:SHOW"
                PlayTask = Player2.PlayAsync(Timings, 680, CancellationToken.None)
                Await box.CommandStarted.Task.WaitAsync(TimeSpan.FromSeconds(5)).ConfigureAwait(False)
            Else
                box.HoldWait = True
                PlayTask = Player2.PlayAsync(Timings, 680, CancellationToken.None)
                Await box.Waiting.Task.WaitAsync(TimeSpan.FromSeconds(5)).ConfigureAwait(False)
            End If
            ' Edge count captured before Stop. No edge may be added after this point.
            Dim EdgeCount = box.Edges.Count
            Dim RefillStopTask = Player2.StopAsync()
            If Scenario = "refill reply" Then
                Check(Not box.Commands.Contains("TX:CLEAR"), "Stop does not overtake the refill status reply")
                box.ReleaseCommand.SetResult(True)
            End If
            Check(Await WasCancelledAsync(PlayTask).ConfigureAwait(False), $"Stop cancels {Scenario}")
            Await RefillStopTask.WaitAsync(TimeSpan.FromSeconds(5)).ConfigureAwait(False)
            Check(box.Edges.Count = EdgeCount AndAlso box.Commands.Contains("TX:CLEAR") AndAlso Not Player2.Active, $"No later edge after Stop during {Scenario}")
        Next
    End Function

    ''' <summary>
    ''' True only for cancellation. If the operation does not finish within 5 seconds, WaitAsync
    ''' throws TimeoutException, which is not caught. That exception and any other fault propagate
    ''' and end the run.
    ''' </summary>
    Private Async Function WasCancelledAsync(operation As Task) As Task(Of Boolean)
        Try
            Await operation.WaitAsync(TimeSpan.FromSeconds(5)).ConfigureAwait(False)
            Return False
        Catch ex As OperationCanceledException
            Return True
        End Try
    End Function

End Module
End Namespace
