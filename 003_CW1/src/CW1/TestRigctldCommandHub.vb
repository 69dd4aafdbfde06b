' Self-checking tests for the rigctld command hub, returned as a text report instead of thrown.
' RunTests calls each group in a fixed order, and every group threads the same StringBuilder and
' the ByRef passed and failed counters down to Assert, which writes one PASS or FAIL line per
' check. Static helpers of the hub are called directly with literal inputs. The timing groups
' build a hub with a capturing backend and consumer, drive it through NotifyTransportReady and
' HandleInboundData, poll concurrent queues with bounded sleeps, and call Reset on the hub.
Namespace CW1
Public Module TestRigctldCommandHub

    ''' <summary>
    ''' Returns the whole report. A failed check does not stop later checks, so only the header
    ''' counts show the outcome.
    ''' </summary>
    Public Function RunTests() As String
        Dim output As New System.Text.StringBuilder()
        Dim passed As Integer = 0
        Dim failed As Integer = 0

        ' Each group that needs a hub builds its own, so no hub state carries from one group to
        ' the next; only the counters and the report are shared.
        RunLongCommandVfoTests(output, passed, failed)
        RunSemanticNormalizationTests(output, passed, failed)
        RunResponseFramingTests(output, passed, failed)
        RunCacheConversionTests(output, passed, failed)
        RunWireVfoAttributionTests(output, passed, failed)
        RunFacadeAndPttTests(output, passed, failed)
        RunLateDumpCapsTests(output, passed, failed)
        RunLateReplyTests(output, passed, failed)
        RunFrequencySetPendingTests(output, passed, failed)
        RunTransportReadyTests(output, passed, failed)
        RunAsciiWriteTests(output, passed, failed)
        RunVfoBModeReadTests(output, passed, failed)
        RunOffsetLimitTests(output, passed, failed)
        RunSetGraceSeriesTests(output, passed, failed)

        ' Inserted at index 0 after all groups have run, because the totals are known only then;
        ' the blank line separates the header from the first group heading.
        output.Insert(0, $"RigctldCommandHub tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
        Return output.ToString()
    End Function

    Private Sub RunLongCommandVfoTests(ByVal output As System.Text.StringBuilder,
                                       ByRef passed As Integer,
                                       ByRef failed As Integer)
        output.AppendLine("== Long command VFO adaptation ==")

        ' AssertTransform strips a leading + and expects the VFO name Main right after the verb
        ' and before any arguments; for example, \set_freq 14074000 becomes \set_freq Main
        ' 14074000.
        AssertTransform(output, passed, failed, "get frequency", "\get_freq", "\get_freq Main")
        AssertTransform(output, passed, failed, "get mode", "\get_mode", "\get_mode Main")
        AssertTransform(output, passed, failed, "set frequency", "\set_freq 14074000", "\set_freq Main 14074000")
        AssertTransform(output, passed, failed, "set mode", "\set_mode PKTUSB 3000", "\set_mode Main PKTUSB 3000")
        AssertTransform(output, passed, failed, "set PTT", "\set_ptt 1", "\set_ptt Main 1")
        ' Split getters and setters are expected to become the plain frequency commands aimed at
        ' the second VFO name, Sub, instead of keeping their split verb.
        AssertTransform(output, passed, failed, "split frequency getter", "\get_split_freq", "\get_freq Sub")
        AssertTransform(output, passed, failed, "split frequency setter", "\set_split_freq 14020670", "\set_freq Sub 14020670")
        ' A command that already names a VFO must come back unchanged and still count as handled,
        ' since AssertTransform also requires handled to be True.
        AssertTransform(output, passed, failed, "explicit VFO is not duplicated", "\get_freq Main", "\get_freq Main")
        AssertTransform(output, passed, failed, "extended prefix is retained", "+\get_mode", "+\get_mode Main")
    End Sub

    Private Sub RunSemanticNormalizationTests(ByVal output As System.Text.StringBuilder,
                                              ByRef passed As Integer,
                                              ByRef failed As Integer)
        output.AppendLine("== Long command semantic normalization ==")

        ' The long verb is expected to map to its single-letter short form with the arguments
        ' kept: \get_freq gives f and \set_mode gives M. The leading + of an extended command is
        ' dropped as well, so +\get_mode Main gives m Main.
        AssertEqual(output, passed, failed, "get_freq semantic verb",
                    "f Main",
                    ClassRigctldCommandHub.NormalizeCommandForHubSemantics("\get_freq Main"))
        AssertEqual(output, passed, failed, "set_mode semantic verb",
                    "M Main PKTUSB 3000",
                    ClassRigctldCommandHub.NormalizeCommandForHubSemantics("\set_mode Main PKTUSB 3000"))
        AssertEqual(output, passed, failed, "extended long getter semantic verb",
                    "m Main",
                    ClassRigctldCommandHub.NormalizeCommandForHubSemantics("+\get_mode Main"))
        ' A long command with no short equivalent keeps its long form.
        AssertEqual(output, passed, failed, "true special command remains special",
                    "\get_rig_info",
                    ClassRigctldCommandHub.NormalizeCommandForHubSemantics("\get_rig_info"))
    End Sub

    Private Sub RunResponseFramingTests(ByVal output As System.Text.StringBuilder,
                                        ByRef passed As Integer,
                                        ByRef failed As Integer)
        output.AppendLine("== Long command response framing ==")

        ' The counts are the value lines a plain reply carries: one line for a frequency, two for
        ' mode plus passband, and one for a PTT state. The Integer result is compared as text
        ' through ToString.
        AssertEqual(output, passed, failed, "get_freq completes after one line",
                    "1",
                    ClassRigctldCommandHub.GetExpectedGetResponseLineCount("\get_freq Main").ToString())
        AssertEqual(output, passed, failed, "get_mode completes after two lines",
                    "2",
                    ClassRigctldCommandHub.GetExpectedGetResponseLineCount("\get_mode Main").ToString())
        AssertEqual(output, passed, failed, "get_ptt completes after one line",
                    "1",
                    ClassRigctldCommandHub.GetExpectedGetResponseLineCount("\get_ptt Main").ToString())
    End Sub

    Private Sub RunCacheConversionTests(ByVal output As System.Text.StringBuilder,
                                        ByRef passed As Integer,
                                        ByRef failed As Integer)
        output.AppendLine("== Cached response conversion ==")

        ' The input is an extended reply made of an echo line, key: value lines and an RPRT line.
        ' The expected output keeps only the values, each on its own LF-terminated line, and drops
        ' the echo and RPRT lines.
        AssertConverted(output, passed, failed, "frequency omits command-echo VFO",
                        "get_freq: Main" & vbLf & "Frequency: 14074000" & vbLf & "RPRT 0" & vbLf,
                        "14074000" & vbLf)
        AssertConverted(output, passed, failed, "mode contains only mode and passband",
                        "get_mode: Main" & vbLf & "Mode: PKTUSB" & vbLf & "Passband: 3300" & vbLf & "RPRT 0" & vbLf,
                        "PKTUSB" & vbLf & "3300" & vbLf)
        ' The TX VFO value Main is a value line rather than the echo, so it survives while the
        ' echo's Main does not.
        AssertConverted(output, passed, failed, "split retains returned TX VFO value",
                        "get_split_vfo: Main" & vbLf & "Split: 0" & vbLf & "TX VFO: Main" & vbLf & "RPRT 0" & vbLf,
                        "0" & vbLf & "Main" & vbLf)
    End Sub

    Private Sub RunWireVfoAttributionTests(ByVal output As System.Text.StringBuilder,
                                           ByRef passed As Integer,
                                           ByRef failed As Integer)
        output.AppendLine("== Wire VFO attribution ==")

        ' The echo line's VFO is mapped to an index given as text. Main and VFOA map to 0, and Sub
        ' and VFOB map to 1. AssertWireVfo passes Main and Sub as the rig's own names.
        AssertWireVfo(output, passed, failed, "native main name",
                      "get_freq: Main" & vbLf & "Frequency: 14074000" & vbLf & "RPRT 0" & vbLf, "0")
        AssertWireVfo(output, passed, failed, "native sub name",
                      "get_freq: Sub" & vbLf & "Frequency: 14020670" & vbLf & "RPRT 0" & vbLf, "1")
        AssertWireVfo(output, passed, failed, "standard VFOA name",
                      "get_freq: VFOA" & vbLf & "Frequency: 3513000" & vbLf & "RPRT 0" & vbLf, "0")
        AssertWireVfo(output, passed, failed, "standard VFOB name",
                      "get_freq: VFOB" & vbLf & "Frequency: 3506950" & vbLf & "RPRT 0" & vbLf, "1")
        AssertWireVfo(output, passed, failed, "mode echo carries the VFO too",
                      "get_mode: Sub" & vbLf & "Mode: CW" & vbLf & "Passband: 500" & vbLf & "RPRT 0" & vbLf, "1")
        ' In Main:STRENGTH the part after the colon is a level name, so the index comes from Main
        ' alone.
        AssertWireVfo(output, passed, failed, "level keyword after the VFO is stripped",
                      "get_level: Main:STRENGTH" & vbLf & "-51" & vbLf & "RPRT 0" & vbLf, "0")
        ' Nothing is expected for currVFO, an unknown name, a reply without an echo line and an
        ' empty reply. AssertWireVfo prints Nothing as (none), so these cases compare as text.
        AssertWireVfo(output, passed, failed, "currVFO is refused",
                      "get_freq: currVFO" & vbLf & "Frequency: 14074000" & vbLf & "RPRT 0" & vbLf, Nothing)
        AssertWireVfo(output, passed, failed, "bare value line has no VFO",
                      "14074000" & vbLf, Nothing)
        AssertWireVfo(output, passed, failed, "unknown VFO name is refused",
                      "get_freq: MEM" & vbLf & "Frequency: 14074000" & vbLf & "RPRT 0" & vbLf, Nothing)
        AssertWireVfo(output, passed, failed, "empty response has no VFO",
                      "", Nothing)
    End Sub

    Private Sub RunFacadeAndPttTests(ByVal output As System.Text.StringBuilder,
                                     ByRef passed As Integer,
                                     ByRef failed As Integer)
        output.AppendLine("== External facade and PTT ==")

        ' No backend is attached, yet the reply is checked right after SendCommand. The test
        ' therefore expects the hub to answer chk_vfo for this consumer itself and to deliver the
        ' answer before SendCommand returns.
        Dim hub As New ClassRigctldCommandHub()
        Dim received As String = ""
        ' The callback overwrites received, so only the last delivery is compared.
        hub.RegisterConsumer("RigProxy", Sub(data, commandText) received = System.Text.Encoding.ASCII.GetString(data))
        hub.SendCommand("RigProxy", System.Text.Encoding.ASCII.GetBytes("\chk_vfo" & vbLf))
        AssertEqual(output, passed, failed, "proxy advertises translated non-VFO facade", "0" & vbLf, received)
        ' The PTT checks below call static parsers and need no hub.
        hub.Reset()

        ' pttState is reused. The first case leaves it True, so the second case passes only if the
        ' parser writes False into it; a parser that left the ByRef value untouched would fail.
        Dim pttState As Boolean = False
        Assert(output, passed, failed, "long PTT on parses",
               ClassRigctldCommandHub.TryParsePttSetState("\set_ptt 1", pttState) AndAlso pttState)
        Assert(output, passed, failed, "VFO-aware long PTT off parses",
               ClassRigctldCommandHub.TryParsePttSetState("\set_ptt Main 0", pttState) AndAlso Not pttState)
    End Sub

    ''' <summary>Once the transport reports ready, the initialization starts at
    ''' once: the first chk_vfo must leave within 500 ms.</summary>
    Private Sub RunTransportReadyTests(ByVal output As System.Text.StringBuilder,
                                       ByRef passed As Integer,
                                       ByRef failed As Integer)
        output.AppendLine("== Transport ready starts initialization at once ==")

        Dim hub As New ClassRigctldCommandHub()
        Dim commands As New System.Collections.Concurrent.ConcurrentQueue(Of String)()
        ' -1 marks that nothing has been written yet, so the backend callback records the time of
        ' the first write only.
        Dim firstCommandMs As Long = -1
        ' This stopwatch is started just before NotifyTransportReady, so the recorded time is
        ' measured from the ready signal.
        Dim otherStopwatch As New System.Diagnostics.Stopwatch()
        ' The backend callback receives each byte block the hub writes to the wire and queues it
        ' as text. This lets the test inspect order and timing without a real connection.
        hub.AttachBackend(New ClassRigctldBackend("test",
            Sub(data)
                Dim wire As String = System.Text.Encoding.ASCII.GetString(data)
                If firstCommandMs < 0 Then firstCommandMs = otherStopwatch.ElapsedMilliseconds
                commands.Enqueue(wire)
            End Sub))
        ' An active consumer alone gives the hub a reason to initialize, so the 300 ms sleep shows
        ' that it still waits for the transport.
        hub.SetConsumerActive("RemoteControl", True)

        ' Without transport ready nothing may be sent, even with an active
        ' consumer.
        Threading.Thread.Sleep(300)
        Assert(output, passed, failed, "consumer before transport ready sends nothing", commands.IsEmpty)

        otherStopwatch.Start()
        hub.NotifyTransportReady()

        Dim waitStopwatch As New Stopwatch()
        waitStopwatch.Start()
        ' Polls every 10 ms for at most 2500 ms, well past the 500 ms limit. A late command is
        ' therefore still captured and reported with its measured time instead of as missing.
        Do While commands.IsEmpty AndAlso waitStopwatch.ElapsedMilliseconds < 2500
            Threading.Thread.Sleep(10)
        Loop

        Dim firstWire As String = ""
        ' TryPeek leaves firstWire as an empty string when nothing was queued, so a timeout gives
        ' a readable FAIL instead of an exception.
        commands.TryPeek(firstWire)
        AssertEqual(output, passed, failed, "first command after transport ready", "\chk_vfo" & vbLf, firstWire)
        ' The firstCommandMs >= 0 check rules out the case where nothing was sent at all, which
        ' would otherwise pass the < 500 test.
        Assert(output, passed, failed,
               $"chk_vfo leaves within 500 ms of transport ready ({firstCommandMs} ms)",
               firstCommandMs >= 0 AndAlso firstCommandMs < 500)
        hub.Reset()
    End Sub

    ''' <summary>A late reply of an earlier command that arrives while another
    ''' command waits must not be taken as that command's answer: the reply name
    ''' says which command it belongs to.</summary>
    Private Sub RunLateReplyTests(ByVal output As System.Text.StringBuilder,
                                  ByRef passed As Integer,
                                  ByRef failed As Integer)
        output.AppendLine("== Late replies of earlier commands ==")

        ' The expected reply name follows the command; only extended commands
        ' with a known name are checked.
        AssertEqual(output, passed, failed, "reply name: short read",
                    "get_freq", ClassRigctldCommandHub.ExpectedReplyName("+f Main"))
        ' Set commands map to set_ names the same way, and arguments such as 7019000 do not enter
        ' the name.
        AssertEqual(output, passed, failed, "reply name: short set",
                    "set_freq", ClassRigctldCommandHub.ExpectedReplyName("+F Main 7019000"))
        AssertEqual(output, passed, failed, "reply name: long form",
                    "get_level", ClassRigctldCommandHub.ExpectedReplyName("+\get_level Main STRENGTH"))
        AssertEqual(output, passed, failed, "reply name: level read",
                    "get_level", ClassRigctldCommandHub.ExpectedReplyName("+l Main STRENGTH"))
        AssertEqual(output, passed, failed, "reply name: not extended = not checked",
                    "", ClassRigctldCommandHub.ExpectedReplyName("f Main"))
        AssertEqual(output, passed, failed, "reply name: unknown command = not checked",
                    "", ClassRigctldCommandHub.ExpectedReplyName("+\dump_caps"))
        ' A raw W command carries a byte string, so it has no reply name to check.
        AssertEqual(output, passed, failed, "reply name: raw command = not checked",
                    "", ClassRigctldCommandHub.ExpectedReplyName("W \0xFE\0xFE\0x98\0xE0\0x03\0xFD 17"))

        ' LeadingReplyLength: length and name of a leading complete reply.
        Dim replyName As String = ""
        ' ritReply is 22 characters long: "get_rit: Main" plus LF gives 14, and "RPRT -9" plus LF
        ' gives 8. With levelReply appended, LeadingReplyLength must stop at the end of the first
        ' RPRT line and return 22, not the length of both replies.
        Dim ritReply As String = "get_rit: Main" & vbLf & "RPRT -9" & vbLf
        Dim levelReply As String = "get_level: Main:STRENGTH" & vbLf & "23" & vbLf & "RPRT 0" & vbLf
        AssertEqual(output, passed, failed, "leading reply: length",
                    ritReply.Length.ToString(), ClassRigctldCommandHub.LeadingReplyLength(ritReply & levelReply, replyName).ToString())
        AssertEqual(output, passed, failed, "leading reply: name",
                    "get_rit", replyName)
        ' The returned length is ignored here and only the name is checked. This shows that a bare
        ' VFO line in front of the echo is passed over when the name is looked for.
        ClassRigctldCommandHub.LeadingReplyLength("Main" & vbLf & "get_freq: Main" & vbLf & "Frequency: 7019000" & vbLf & "RPRT 0" & vbLf, replyName)
        AssertEqual(output, passed, failed, "leading reply: a VFO line in front is skipped",
                    "get_freq", replyName)
        ' "RPRT -11" plus LF is 9 characters. A result of 9 shows that a lone RPRT line counts as
        ' a complete reply even without an echo, and the name is then cleared to empty.
        Dim bare As Integer = ClassRigctldCommandHub.LeadingReplyLength("RPRT -11" & vbLf, replyName)
        Assert(output, passed, failed, "leading reply: a bare RPRT has no name", bare = 9 AndAlso replyName = "")
        ' A reply cut off before its RPRT line must yield 0, which means waiting for more data.
        Assert(output, passed, failed, "leading reply: incomplete = nothing yet",
               ClassRigctldCommandHub.LeadingReplyLength("get_freq: Main" & vbLf & "Frequency: 70", replyName) = 0)

        ' End to end through the hub.
        Dim hub As New ClassRigctldCommandHub()
        Dim otherCommands As New System.Collections.Concurrent.ConcurrentQueue(Of String)()
        Dim deliveries As New System.Collections.Concurrent.ConcurrentQueue(Of String)()
        ' otherCommands records every wire write in order. deliveries records each delivery as
        ' "command => data", so both the command and its reply can be checked.
        hub.AttachBackend(New ClassRigctldBackend("test", Sub(data) otherCommands.Enqueue(System.Text.Encoding.ASCII.GetString(data))))
        hub.RegisterConsumer("HubTest", Sub(data, commandText) deliveries.Enqueue(commandText & " => " & System.Text.Encoding.ASCII.GetString(data)))
        ' Both commands are queued before the transport is ready, so they must wait behind the
        ' hub's own startup commands.
        hub.SendCommand("HubTest", System.Text.Encoding.ASCII.GetBytes("+j" & vbLf))
        hub.SendCommand("HubTest", System.Text.Encoding.ASCII.GetBytes("+z" & vbLf))
        hub.NotifyTransportReady()

        ' Answer the setup commands so the hub gets to the own commands.
        Dim otherStopwatch As New System.Diagnostics.Stopwatch()
        ' Returns the 1-based position of the command in a snapshot of the wire queue, or 0 after
        ' 3000 ms. The position lets later checks tell whether anything else was written after it.
        Dim waitFor As Func(Of String, Integer) =
            Function(command As String) As Integer
                otherStopwatch.Restart()
                Do
                    Dim index As Integer = Array.IndexOf(otherCommands.ToArray(), command & vbLf)
                    If index >= 0 Then Return index + 1
                    Threading.Thread.Sleep(10)
                Loop While otherStopwatch.ElapsedMilliseconds < 3000
                Return 0
            End Function
        ' The startup commands are answered only if they show up. These replies are the short
        ' forms the test uses to complete chk_vfo and dump_caps, after which the hub is expected
        ' to write the queued +j.
        If waitFor("\chk_vfo") > 0 Then hub.HandleInboundData(System.Text.Encoding.ASCII.GetBytes("0" & vbLf))
        If waitFor("\dump_caps") > 0 Then hub.HandleInboundData(System.Text.Encoding.ASCII.GetBytes("Caps dump for model: 1" & vbLf & "RPRT 0" & vbLf))
        Dim ownCommand As Integer = waitFor("+j")
        Assert(output, passed, failed, "the read is on the wire", ownCommand > 0)

        ' A late get_level reply arrives while the read waits: it must neither
        ' be delivered nor release the queue.
        deliveries.Clear()
        ' The reply name get_level does not match +j. Deliveries were cleared just above, so the
        ' emptiness check concerns this reply alone.
        Dim lateReply As String = "get_level: STRENGTH" & vbLf & "23" & vbLf & "RPRT 0" & vbLf
        hub.HandleInboundData(System.Text.Encoding.ASCII.GetBytes(lateReply))
        ' 100 ms gives the hub time to act on the data before the test checks that it did not
        ' deliver it.
        Threading.Thread.Sleep(100)
        Assert(output, passed, failed, "a reply that names another command is not delivered",
               deliveries.IsEmpty)
        ' A count equal to the position of +j means nothing was written after +j, so the waiting
        ' read still holds the queue.
        Assert(output, passed, failed, "the waiting command keeps the queue",
               otherCommands.Count = ownCommand)

        ' The command's own reply is delivered and the next command follows.
        Dim ownRitReply As String = "get_rit: " & vbLf & "RIT: 0" & vbLf & "RPRT 0" & vbLf
        ' This echo carries no VFO after the colon, so the test relies on the name get_rit alone
        ' to match +j.
        hub.HandleInboundData(System.Text.Encoding.ASCII.GetBytes(ownRitReply))
        ' +z may be written only after the reply to +j, so its position must come right after that
        ' of +j.
        Dim nextCommand As Integer = waitFor("+z")
        Dim deliveredLines As String() = deliveries.ToArray()
        AssertEqual(output, passed, failed, "the command's own reply is delivered",
                    "+j => " & ownRitReply, If(deliveredLines.Length > 0, deliveredLines(0), ""))
        Assert(output, passed, failed, "the next command follows", nextCommand = ownCommand + 1)

        ' Two late replies in front of the own reply, the first one split
        ' across two chunks: only the own reply is delivered.
        Dim xitReply As String = "get_xit: " & vbLf & "XIT: 0" & vbLf & "RPRT 0" & vbLf
        ' get_mode and get_level do not match +z, whose reply the test takes to be get_xit. Index
        ' 1 is checked because index 0 holds the delivery for +j.
        hub.HandleInboundData(System.Text.Encoding.ASCII.GetBytes("get_mode: " & vbLf & "Mode: CW" & vbLf))
        hub.HandleInboundData(System.Text.Encoding.ASCII.GetBytes("Passband: 500" & vbLf & "RPRT 0" & vbLf & lateReply & xitReply))
        otherStopwatch.Restart()
        ' Waits up to 1000 ms for a second delivery. If none arrives, the loop times out and the
        ' check below fails on an empty string.
        Do While deliveries.Count < 2 AndAlso otherStopwatch.ElapsedMilliseconds < 1000
            Threading.Thread.Sleep(10)
        Loop
        deliveredLines = deliveries.ToArray()
        AssertEqual(output, passed, failed, "two late replies in front are dropped, the own reply is delivered alone",
                    "+z => " & xitReply, If(deliveredLines.Length > 1, deliveredLines(1), ""))

        ' A command without a known reply name is not checked: the hub forwards
        ' its answer whatever it contains.
        hub.SendCommand("HubTest", System.Text.Encoding.ASCII.GetBytes("+\get_powerstat" & vbLf))
        ' The test treats +\get_powerstat as a command with no known reply name.
        Dim powerStatIndex As Integer = waitFor("+\get_powerstat")
        Assert(output, passed, failed, "the command without a known reply name is on the wire", powerStatIndex > 0)
        ' ritReply is named get_rit, which a checked command would not accept here; the test
        ' expects it to be delivered to +\get_powerstat anyway.
        hub.HandleInboundData(System.Text.Encoding.ASCII.GetBytes(ritReply))
        otherStopwatch.Restart()
        Do While deliveries.Count < 3 AndAlso otherStopwatch.ElapsedMilliseconds < 1000
            Threading.Thread.Sleep(10)
        Loop
        deliveredLines = deliveries.ToArray()
        ' EndsWith is used because the delivery text starts with the command and " => ".
        Assert(output, passed, failed, "a command without a known reply name is not checked",
               deliveredLines.Length > 2 AndAlso deliveredLines(2).EndsWith(ritReply))

        hub.Reset()
    End Sub

    ''' <summary>A frequency SET is pending while it waits in the queue and until
    ''' rigctld has answered it.</summary>
    Private Sub RunFrequencySetPendingTests(ByVal output As System.Text.StringBuilder,
                                            ByRef passed As Integer,
                                            ByRef failed As Integer)
        output.AppendLine("== Frequency SET pending ==")

        Dim hub As New ClassRigctldCommandHub()
        Dim wireCommands As New System.Collections.Concurrent.ConcurrentQueue(Of String)()
        hub.AttachBackend(New ClassRigctldBackend("test", Sub(data) wireCommands.Enqueue(System.Text.Encoding.ASCII.GetString(data))))
        ' The consumer is empty because only the wire and the pending flag matter in this test.
        hub.RegisterConsumer("HubTest",
                             Sub(data, commandText)
                             End Sub)

        ' Nothing queued: ready.
        Assert(output, passed, failed, "nothing queued = not pending",
               Not hub.IsFrequencySetPending())

        ' A queued read does not make the SET pending.
        hub.SendCommand("HubTest", System.Text.Encoding.ASCII.GetBytes("+j" & vbLf))
        ' The read was queued before the transport is ready, so it stays in the queue. A queued
        ' read must not count as a pending SET.
        Assert(output, passed, failed, "a read alone = not pending",
               Not hub.IsFrequencySetPending())

        ' Establish the link, then let a read stand on the wire.
        hub.NotifyTransportReady()
        Dim otherStopwatch As New System.Diagnostics.Stopwatch()
        ' Unlike waitFor above, this only reports whether the command was written within 3000 ms,
        ' not where.
        Dim waitForWire As Func(Of String, Boolean) =
            Function(command As String) As Boolean
                otherStopwatch.Restart()
                Do
                    If wireCommands.ToArray().Contains(command & vbLf) Then Return True
                    Threading.Thread.Sleep(10)
                Loop While otherStopwatch.ElapsedMilliseconds < 3000
                Return False
            End Function
        If waitForWire.Invoke("\chk_vfo") Then hub.HandleInboundData(System.Text.Encoding.ASCII.GetBytes("0" & vbLf))
        If waitForWire.Invoke("\dump_caps") Then hub.HandleInboundData(System.Text.Encoding.ASCII.GetBytes("Caps dump for model: 1" & vbLf & "RPRT 0" & vbLf))
        Assert(output, passed, failed, "the read is on the wire", waitForWire.Invoke("+j"))

        ' The SET is queued while the read stands on the wire and waits.
        hub.SendCommand("HubTest", System.Text.Encoding.ASCII.GetBytes("F 7019000" & vbLf))
        ' The SET just queued is a short-form frequency SET without a VFO argument, and it must
        ' count as pending from the moment it is queued.
        Assert(output, passed, failed, "pending while the SET waits behind another command",
               hub.IsFrequencySetPending())
        Assert(output, passed, failed, "the SET is not on the wire yet",
               Not wireCommands.ToArray().Contains("F 7019000" & vbLf))

        ' The read is answered: the SET goes on the wire, rigctld has not
        ' answered it yet.
        hub.HandleInboundData(System.Text.Encoding.ASCII.GetBytes("get_rit: " & vbLf & "RIT: 0" & vbLf & "RPRT 0" & vbLf))
        ' The get_rit reply just handed over answers the standing +j read and frees the wire for
        ' the SET.
        Assert(output, passed, failed, "the SET is on the wire", waitForWire.Invoke("F 7019000"))
        Assert(output, passed, failed, "pending while rigctld has not answered the SET",
               hub.IsFrequencySetPending())

        ' rigctld answers the SET: done.
        hub.HandleInboundData(System.Text.Encoding.ASCII.GetBytes("RPRT 0" & vbLf))
        ' A bare RPRT line above was the SET's whole answer.
        otherStopwatch.Restart()
        ' Polled for up to 1000 ms instead of checked once, so the flag may clear shortly after
        ' the data is handed over.
        Do While hub.IsFrequencySetPending() AndAlso otherStopwatch.ElapsedMilliseconds < 1000
            Threading.Thread.Sleep(10)
        Loop
        Assert(output, passed, failed, "not pending once rigctld has answered the SET",
               Not hub.IsFrequencySetPending())

        hub.Reset()
    End Sub

    ''' <summary>ASCII commands (wire: <c>W SL00; 0</c>): one at a time, each
    ''' completed by rigctld's NUL, the next waits for the reply.</summary>
    Private Sub RunAsciiWriteTests(ByVal output As System.Text.StringBuilder,
                                   ByRef passed As Integer,
                                   ByRef failed As Integer)
        output.AppendLine("== ASCII CAT writes (W <cmd> 0) ==")

        Dim hub As New ClassRigctldCommandHub()
        Dim wireCommands As New System.Collections.Concurrent.ConcurrentQueue(Of String)()
        hub.AttachBackend(New ClassRigctldBackend("test",
                                                  Sub(data)
                                                      wireCommands.Enqueue(System.Text.Encoding.ASCII.GetString(data))
                                                  End Sub))

        ' Two writes in a row.
        Dim sL00 As System.Threading.Tasks.Task(Of Byte()) =
            hub.SendRigctldAsciiCommandAsync("HubTest", "SL00;", False, 0, 1500)
        Dim sH08 As System.Threading.Tasks.Task(Of Byte()) =
            hub.SendRigctldAsciiCommandAsync("HubTest", "SH08;", False, 0, 1500)
        ' Both writes were requested before the transport was ready, so neither can be on the wire
        ' yet. The returned tasks are checked below for completion.
        hub.NotifyTransportReady()

        Dim otherStopwatch As New System.Diagnostics.Stopwatch()
        otherStopwatch.Start()
        Do While wireCommands.IsEmpty AndAlso otherStopwatch.ElapsedMilliseconds < 1000
            Threading.Thread.Sleep(10)
        Loop
        ' The extra 100 ms after the first write gives a wrongly released second write time to
        ' appear, so a count of one really means it was held back.
        Threading.Thread.Sleep(100)

        Dim wireAfter As String() = wireCommands.ToArray()
        AssertEqual(output, passed, failed, "first write on the wire",
                    "W SL00; 0" & vbLf, If(wireAfter.Length > 0, wireAfter(0), ""))
        Assert(output, passed, failed, "second write waits for the first reply",
               wireAfter.Length = 1)

        ' rigctld's NUL completes the first write, the second goes out
        Assert(output, passed, failed, "first write not complete before rigctld answers", Not sL00.IsCompleted)
        ' New Byte(0) {} is a one-element array holding a single zero byte, the NUL that rigctld
        ' sends to end the reply to a W command.
        hub.HandleInboundData(New Byte(0) {})
        otherStopwatch.Restart()
        Do While wireCommands.Count < 2 AndAlso otherStopwatch.ElapsedMilliseconds < 1000
            Threading.Thread.Sleep(10)
        Loop
        wireAfter = wireCommands.ToArray()
        ' Wait(500) returns True only if the task finished within 500 ms; it does not throw on
        ' timeout.
        Assert(output, passed, failed, "first write completes on rigctld's NUL", sL00.Wait(500))
        AssertEqual(output, passed, failed, "second write follows",
                    "W SH08; 0" & vbLf, If(wireAfter.Length > 1, wireAfter(1), ""))

        ' A second NUL completes the second write the same way.
        hub.HandleInboundData(New Byte(0) {})
        Assert(output, passed, failed, "second write completes on its NUL", sH08.Wait(500))

        hub.Reset()
    End Sub

    ''' <summary>Whether VFO B's mode is read directly follows the targetable
    ''' features of the caps dump.</summary>
    Private Sub RunVfoBModeReadTests(ByVal output As System.Text.StringBuilder,
                                     ByRef passed As Integer,
                                     ByRef failed As Integer)
        output.AppendLine("== VFO B mode read gate ==")

        Dim hub As New ClassRigctldCommandHub()
        ' With no caps known, the gate defaults to allowing the read.
        Assert(output, passed, failed, "before dump_caps the read stays allowed", hub.CanReadVfoBModeDirectly())

        ' Only the Targetable features line decides the gate, and MODE in it allows the direct
        ' read.
        hub.ParseDumpCapsForTest("Model name:" & vbTab & "IC-7300" & vbLf & "Targetable features: FREQ MODE" & vbLf)
        Assert(output, passed, failed, "FREQ MODE: direct read", hub.CanReadVfoBModeDirectly())
        ' An own mode SET on Sub is expected to fill the cached VFO B mode, and readback is then
        ' offered.
        hub.ApplySetCommandForTest("M Sub CW 500")
        Assert(output, passed, failed, "FREQ MODE: own write is known", hub.HasCachedVfoBMode())
        Assert(output, passed, failed, "FREQ MODE: readback offered", hub.SupportsVfoBModeReadback())

        hub.ParseDumpCapsForTest("Model name:" & vbTab & "IC-7610" & vbLf & "Targetable features: FREQ MODE SPECTRUM" & vbLf)
        Assert(output, passed, failed, "more features after MODE: direct read", hub.CanReadVfoBModeDirectly())

        ' Without MODE the direct read is off, the cached mode from the earlier SET no longer
        ' counts, and a new own SET does not fill it either.
        hub.ParseDumpCapsForTest("Model name:" & vbTab & "TS-480" & vbLf & "Targetable features: FREQ" & vbLf)
        Assert(output, passed, failed, "FREQ only: no direct read", Not hub.CanReadVfoBModeDirectly())
        Assert(output, passed, failed, "FREQ only: remembered mode counts as unknown", Not hub.HasCachedVfoBMode())
        Assert(output, passed, failed, "FREQ only: no readback offered", Not hub.SupportsVfoBModeReadback())
        hub.ApplySetCommandForTest("M Sub USB 2400")
        Assert(output, passed, failed, "FREQ only: own write stays unknown", Not hub.HasCachedVfoBMode())

        ' None is treated like a list without MODE.
        hub.ParseDumpCapsForTest("Model name:" & vbTab & "IC-7410" & vbLf & "Targetable features: None" & vbLf)
        Assert(output, passed, failed, "None: no direct read", Not hub.CanReadVfoBModeDirectly())

        ' A dump without the line restores the default instead of keeping the earlier FREQ-only
        ' result.
        hub.ParseDumpCapsForTest("Model name:" & vbTab & "Old build" & vbLf)
        Assert(output, passed, failed, "dump without the line keeps the read", hub.CanReadVfoBModeDirectly())

        ' MODEL must not match MODE, so the feature list is read as whole words.
        hub.ParseDumpCapsForTest("Targetable features: MODEL" & vbLf)
        Assert(output, passed, failed, "only the whole word MODE counts", Not hub.CanReadVfoBModeDirectly())

        ' Here Reset comes before a check because the test is that it restores the default.
        hub.Reset()
        Assert(output, passed, failed, "Reset forgets the rig", hub.CanReadVfoBModeDirectly())
    End Sub

    ''' <summary>Offset limits: parsing of the caps dump lines, the clamping of
    ''' a knob turn, and which offset the readout shows.</summary>
    Private Sub RunOffsetLimitTests(ByVal output As System.Text.StringBuilder,
                                    ByRef passed As Integer,
                                    ByRef failed As Integer)
        output.AppendLine("== RIT/XIT offset limits ==")

        ' The caps line looks different with every rig.
        AssertEqual(output, passed, failed, "IC-7300 9.999 kHz", "9999",
                    ClassRigctldCommandHub.ParseDumpCapsOffsetLimitHz(" -9.999kHz/+9.999kHz").ToString())
        ' The expected values read the digits after the point as a whole number of hertz added to
        ' the kilohertz. 9.999 gives 9000 + 999 = 9999, 10.0 gives 10000 + 0, and 1.50 gives 1000
        ' + 50 = 1050.
        AssertEqual(output, passed, failed, "TS-480 9.990 kHz", "9990",
                    ClassRigctldCommandHub.ParseDumpCapsOffsetLimitHz(" -9.990kHz/+9.990kHz").ToString())
        AssertEqual(output, passed, failed, "unpadded 10.0 kHz", "10000",
                    ClassRigctldCommandHub.ParseDumpCapsOffsetLimitHz(" -10.0kHz/+10.0kHz").ToString())
        AssertEqual(output, passed, failed, "unpadded 1.50 kHz = 1050 Hz", "1050",
                    ClassRigctldCommandHub.ParseDumpCapsOffsetLimitHz(" -1.50kHz/+1.50kHz").ToString())
        ' A result of 0 stands for no offset, whether the rig reports zero or the text cannot be
        ' parsed.
        AssertEqual(output, passed, failed, "no RIT = 0", "0",
                    ClassRigctldCommandHub.ParseDumpCapsOffsetLimitHz(" -0.0kHz/+0.0kHz").ToString())
        AssertEqual(output, passed, failed, "garbage = 0", "0",
                    ClassRigctldCommandHub.ParseDumpCapsOffsetLimitHz(" unknown").ToString())

        ' The caps dump yields both limits.
        Dim hub As New ClassRigctldCommandHub()
        ' 0 means no known limit before any caps dump.
        Assert(output, passed, failed, "before dump_caps no limit", hub.GetMaxRitHz() = 0 AndAlso hub.GetMaxXitHz() = 0)
        ' Max IF-SHIFT has the same format but must not be taken for either limit.
        hub.ParseDumpCapsForTest("Model name:" & vbTab & "IC-7300" & vbLf &
                                 "Max RIT: -9.999kHz/+9.999kHz" & vbLf &
                                 "Max XIT: -9.990kHz/+9.990kHz" & vbLf &
                                 "Max IF-SHIFT: -0.0kHz/+0.0kHz" & vbLf)
        AssertEqual(output, passed, failed, "dump_caps Max RIT", "9999", hub.GetMaxRitHz().ToString())
        AssertEqual(output, passed, failed, "dump_caps Max XIT", "9990", hub.GetMaxXitHz().ToString())

        ' A new dump that does not carry the line forgets the old limit.
        hub.ParseDumpCapsForTest("Model name:" & vbTab & "Other" & vbLf)
        Assert(output, passed, failed, "a new dump without the lines forgets the limit", hub.GetMaxRitHz() = 0)
        ' The RIT limit is set again only so that Reset has something to clear.
        hub.ParseDumpCapsForTest("Max RIT: -9.999kHz/+9.999kHz" & vbLf)
        hub.Reset()
        Assert(output, passed, failed, "Reset forgets the limit", hub.GetMaxRitHz() = 0)

        ' The clamping of a knob turn.
        AssertEqual(output, passed, failed, "clamp above", "9999", FormRemoteControlV2.ClampOffsetHz(10010, 9999).ToString())
        ' ClampOffsetHz(value, limit) keeps the value within -limit and +limit. 10010 becomes 9999
        ' and -10500 becomes -9999, while a limit of 0 turns clamping off, so 12000 stays 12000.
        AssertEqual(output, passed, failed, "clamp below", "-9999", FormRemoteControlV2.ClampOffsetHz(-10500, 9999).ToString())
        AssertEqual(output, passed, failed, "inside unchanged", "9980", FormRemoteControlV2.ClampOffsetHz(9980, 9999).ToString())
        AssertEqual(output, passed, failed, "no limit unchanged", "12000", FormRemoteControlV2.ClampOffsetHz(12000, 0).ToString())

        ' Which offset the readout shows.
        AssertEqual(output, passed, failed, "tuning XIT reads XIT (RIT on too)",
                    "XIT", FormRemoteControlV2.SelectOffsetReadback("XIT", True, True))
        ' The arguments are the offset being tuned, whether RIT is on and whether XIT is on. The
        ' tuned offset wins. When idle, XIT is shown only if it is the only one on; otherwise RIT
        ' is shown.
        AssertEqual(output, passed, failed, "tuning RIT reads RIT",
                    "RIT", FormRemoteControlV2.SelectOffsetReadback("RIT", False, True))
        AssertEqual(output, passed, failed, "idle, only XIT on reads XIT",
                    "XIT", FormRemoteControlV2.SelectOffsetReadback("", False, True))
        AssertEqual(output, passed, failed, "idle, both on reads RIT",
                    "RIT", FormRemoteControlV2.SelectOffsetReadback("", True, True))
        AssertEqual(output, passed, failed, "idle, both off reads RIT",
                    "RIT", FormRemoteControlV2.SelectOffsetReadback("", False, False))

        ' The knob target follows the priority SPLIT, RIT, XIT.
        AssertEqual(output, passed, failed, "knob lower: nothing on tunes the VFO", "", FormRemoteControlV2.KnobLowerTarget(False, False, False))
        ' The arguments are whether SPLIT, RIT and XIT are on. SPLIT beats both offsets and RIT
        ' beats XIT. An empty string means the knob tunes the VFO itself.
        AssertEqual(output, passed, failed, "knob lower: SPLIT on tunes VFO B", "VFOB", FormRemoteControlV2.KnobLowerTarget(True, False, False))
        AssertEqual(output, passed, failed, "knob lower: RIT on sets RIT", "RIT", FormRemoteControlV2.KnobLowerTarget(False, True, False))
        AssertEqual(output, passed, failed, "knob lower: XIT on sets XIT", "XIT", FormRemoteControlV2.KnobLowerTarget(False, False, True))
        AssertEqual(output, passed, failed, "knob lower: RIT and XIT on sets RIT", "RIT", FormRemoteControlV2.KnobLowerTarget(False, True, True))
        AssertEqual(output, passed, failed, "knob lower: SPLIT and RIT on tunes VFO B", "VFOB", FormRemoteControlV2.KnobLowerTarget(True, True, False))
        AssertEqual(output, passed, failed, "knob lower: SPLIT and XIT on tunes VFO B", "VFOB", FormRemoteControlV2.KnobLowerTarget(True, False, True))
    End Sub

    ''' <summary>During a series of SETs a poll reply that was on the wire before
    ''' a SET carries the old state and is dropped instead of being cached; once
    ''' the grace period has expired, poll replies are cached again.</summary>
    Private Sub RunSetGraceSeriesTests(ByVal output As System.Text.StringBuilder,
                                       ByRef passed As Integer,
                                       ByRef failed As Integer)
        output.AppendLine("== SET grace across a series of SETs ==")

        ' Builds the extended get_freq reply for VFOA with the given frequency, as the hub would
        ' receive it for a +f VFOA poll.
        Dim vfoAReply As Func(Of Long, String) =
            Function(hz As Long) _
                "get_freq: VFOA" & vbLf &
                "Frequency: " & hz.ToString() & vbLf &
                "RPRT 0" & vbLf
        Dim vfoBReply As Func(Of Long, String) =
            Function(hz As Long) _
                "get_freq: VFOB" & vbLf &
                "Frequency: " & hz.ToString() & vbLf &
                "RPRT 0" & vbLf

        ' Two VFOs on the link: VFO A holds the DX, VFO B the split TX.
        Dim hub As New ClassRigctldCommandHub()
        hub.AttachBackend(New ClassRigctldBackend("test",
                                                  Sub(data)
                                                  End Sub))
        hub.RegisterConsumer("HubTest",
                             Sub(data, commandText)
                             End Sub)
        ' With VFO mode on, both polls name their VFO, so each reply fills its own cache slot.
        hub.SetVfoModeForTest(True)
        hub.CachePollReplyForTest("+f VFOA", vfoAReply(10105000))
        hub.CachePollReplyForTest("+f VFOB", vfoBReply(10107430))
        Assert(output, passed, failed, "poll replies fill the cache: A = DX 10105000, B = TX 10107430",
               hub.GetCachedVfoAFrequency() = 10105000 AndAlso hub.GetCachedVfoBFrequency() = 10107430)

        ' A swap arms the grace period; a reply from before it is dropped.
        hub.SwapVfos("HubTest")
        ' The swap just done exchanged the cached values to A 10107430 and B 10105000. This poll,
        ' still reporting A at 10105000, belongs to before the SET and must not undo the swap.
        hub.CachePollReplyForTest("+f VFOA", vfoAReply(10105000))
        AssertEqual(output, passed, failed, "first SET: a reply from before it is dropped",
                    "10107430", hub.GetCachedVfoAFrequency().ToString())
        ' Ends the grace directly instead of waiting for it to run out.
        hub.ExpireCacheGraceForTest()

        ' The second swap gives A 10105000 and B 10107430, so the following reply of 10107430 for
        ' A predates this SET.
        hub.SwapVfos("HubTest")
        hub.CachePollReplyForTest("+f VFOA", vfoAReply(10107430))
        AssertEqual(output, passed, failed, "second SET: stale VFO A reply is dropped",
                    "10105000", hub.GetCachedVfoAFrequency().ToString())

        ' A third press swaps both values, not one frequency into both VFOs.
        hub.CachePollReplyForTest("+f VFOB", vfoBReply(10107430))
        ' The B reply just cached equals B's value after the second swap, so B stays 10107430
        ' either way. The third swap must then exchange both slots.
        hub.SwapVfos("HubTest")
        ' Assert is called directly here so that the failure detail can show both cached values.
        Assert(output, passed, failed, "third press swaps 10107430 / 10105000, not one frequency into both",
               hub.GetCachedVfoAFrequency() = 10107430 AndAlso hub.GetCachedVfoBFrequency() = 10105000,
               $"A={hub.GetCachedVfoAFrequency()} B={hub.GetCachedVfoBFrequency()}")
        hub.ExpireCacheGraceForTest()

        ' After expiry, a fourth swap gives A 10105000 and B 10107430, which makes the following B
        ' reply of 10105000 stale.
        hub.SwapVfos("HubTest")
        hub.CachePollReplyForTest("+f VFOB", vfoBReply(10105000))
        AssertEqual(output, passed, failed, "SET after a dropped series: stale VFO B reply is dropped",
                    "10107430", hub.GetCachedVfoBFrequency().ToString())

        ' Once the grace is over, the poll reply caches as usual.
        hub.ExpireCacheGraceForTest()
        ' 10107500 differs from both earlier values, so seeing it proves that the reply was
        ' cached.
        hub.CachePollReplyForTest("+f VFOA", vfoAReply(10107500))
        AssertEqual(output, passed, failed, "after the grace a poll reply is cached",
                    "10107500", hub.GetCachedVfoAFrequency().ToString())
        hub.Reset()

        ' A SET before any poll reply arms the grace as well.
        Dim raceHub As New ClassRigctldCommandHub()
        ' This fresh hub has no backend or consumer, because the cache helpers are called directly
        ' and no wire traffic is needed.
        raceHub.SetVfoModeForTest(True)
        ' The SET's cache effect puts 7019000 into VFO A before any poll, and the following poll
        ' reporting 7021000 must not overwrite it.
        raceHub.QueueSetCacheEffectsForTest("F VFOA 7019000")
        raceHub.CachePollReplyForTest("+f VFOA", vfoAReply(7021000))
        AssertEqual(output, passed, failed, "SET before any poll: stale reply is dropped",
                    "7019000", raceHub.GetCachedVfoAFrequency().ToString())
        ' CW is cached first. The two mode SETs target VFOA, and the test expects them not to hold
        ' back the later RTTY reply for VFOB.
        raceHub.CachePollReplyForTest("+m VFOB", "get_mode: VFOB" & vbLf & "Mode: CW" & vbLf & "Passband: 500" & vbLf & "RPRT 0" & vbLf)
        raceHub.QueueSetCacheEffectsForTest("M VFOA USB 2400")
        raceHub.QueueSetCacheEffectsForTest("M VFOA LSB 2400")
        raceHub.CachePollReplyForTest("+m VFOB", "get_mode: VFOB" & vbLf & "Mode: RTTY" & vbLf & "Passband: 500" & vbLf & "RPRT 0" & vbLf)
        AssertEqual(output, passed, failed, "main mode SETs leave VFO B's mode reply alone",
                    "RTTY", raceHub.GetCachedVfoBMode())

        ' The split state rides the same grace.
        raceHub.CachePollReplyForTest("+s VFOA", "get_split_vfo: VFOA" & vbLf & "Split: 0" & vbLf & "TX VFO: VFOA" & vbLf & "RPRT 0" & vbLf)
        ' Split 0 was cached just before these two I SETs. The reply that reports split 1
        ' afterwards falls inside their grace and is dropped, so the state stays 0 when read as
        ' text.
        raceHub.QueueSetCacheEffectsForTest("I 7020000")
        raceHub.QueueSetCacheEffectsForTest("I 7020500")
        raceHub.CachePollReplyForTest("+s VFOA", "get_split_vfo: VFOA" & vbLf & "Split: 1" & vbLf & "TX VFO: VFOB" & vbLf & "RPRT 0" & vbLf)
        AssertEqual(output, passed, failed, "set_split_freq series: split reply in the grace is dropped",
                    "0", raceHub.GetCachedSplitState().ToString())
        raceHub.Reset()

        ' Without VFO mode the second SET drops the stale reply too.
        Dim singleVfoHub As New ClassRigctldCommandHub()
        ' Without SetVfoModeForTest the polls name no VFO, and the test reads their frequency back
        ' through the VFO A getter.
        singleVfoHub.CachePollReplyForTest("+f", "get_freq:" & vbLf & "Frequency: 3510000" & vbLf & "RPRT 0" & vbLf)
        singleVfoHub.QueueSetCacheEffectsForTest("F 3511000")
        ' After two SETs the cached value is the last one, 3512000. The reply with 3511000
        ' reflects only the first SET and is dropped.
        singleVfoHub.QueueSetCacheEffectsForTest("F 3512000")
        singleVfoHub.CachePollReplyForTest("+f", "get_freq:" & vbLf & "Frequency: 3511000" & vbLf & "RPRT 0" & vbLf)
        AssertEqual(output, passed, failed, "non-VFO mode: second SET drops the stale reply too",
                    "3512000", singleVfoHub.GetCachedVfoAFrequency().ToString())
        singleVfoHub.Reset()
    End Sub

    ''' <summary>A dump_caps reply that arrives after its command timed out is
    ''' absorbed, so that only the replies after it reach the consumer.</summary>
    Private Sub RunLateDumpCapsTests(ByVal output As System.Text.StringBuilder,
                                     ByRef passed As Integer,
                                     ByRef failed As Integer)
        output.AppendLine("== Late dump_caps absorption ==")
        ' The caps text is built in parts so it can be fed split at different points: a header, an
        ' end that carries the RPRT line, and an ordinary reply that must survive.
        Dim capsHeader As String = "Caps dump for model: 3092" & vbLf & "Model name:" & vbTab & "IC-7760" & vbLf
        Dim capsEnd As String = vbTab & "Mode list:  CW USB LSB" & vbLf & "Overall backend warnings: 0" & vbLf & "RPRT 0" & vbLf
        Dim readReply As String = "get_level: VFOA:STRENGTH" & vbLf & "-52" & vbLf & "RPRT 0" & vbLf

        ' Not armed: chunks pass unchanged.
        Dim hub As New ClassRigctldCommandHub()
        ' AssertAbsorb feeds one chunk to AbsorbLateDumpCaps and compares what it lets through.
        AssertAbsorb(output, passed, failed, "not armed: chunk passes unchanged", hub, readReply, readReply)

        ' Only a timed-out dump_caps arms the absorber.
        hub.ArmLateDumpCapsForTest("+f VFOA", "")
        ' ArmLateDumpCapsForTest takes the timed-out command and the text already received for it.
        ' A command other than dump_caps leaves the absorber off.
        AssertAbsorb(output, passed, failed, "other command timeouts do not arm", hub, capsHeader, capsHeader)

        ' A caps reply that was already complete does not arm.
        hub.ArmLateDumpCapsForTest("\dump_caps", capsHeader & capsEnd)
        ' A received text that already holds the RPRT line leaves nothing late to absorb.
        AssertAbsorb(output, passed, failed, "complete caps reply does not arm", hub, readReply, readReply)

        ' While the header is awaited, an unrelated reply is left alone.
        hub.ArmLateDumpCapsForTest("\dump_caps", "")
        ' Armed with nothing received, absorption starts only once the caps header shows up, so a
        ' normal reply before it passes.
        AssertAbsorb(output, passed, failed, "awaiting header: unrelated reply left alone", hub, readReply, readReply)

        ' After the header the caps text is absorbed up to RPRT and the
        ' following reply survives.
        AssertAbsorb(output, passed, failed, "caps text without RPRT is absorbed whole", hub, capsHeader, "")
        ' After the header chunk above, which was swallowed whole, this chunk is cut right after
        ' the caps RPRT line.
        AssertAbsorb(output, passed, failed, "caps end + next reply: only the reply remains", hub, capsEnd & readReply, readReply)

        ' Once absorbed, absorption is off.
        AssertAbsorb(output, passed, failed, "after completion: chunks pass unchanged", hub, capsHeader, capsHeader)

        ' A header split across chunks.
        hub.ArmLateDumpCapsForTest("\dump_caps", "")
        ' "Caps du" is only a prefix of the header, yet it is held back, so the absorber must keep
        ' partial header text across chunks.
        AssertAbsorb(output, passed, failed, "header split across chunks: first part absorbed", hub, "Caps du", "")
        AssertAbsorb(output, passed, failed, "header split across chunks: rest absorbed up to RPRT", hub, "mp for model: 3092" & vbLf & capsEnd & readReply, readReply)

        ' Part of the caps reply arrived before the timeout: its continuation
        ' is absorbed.
        hub.ArmLateDumpCapsForTest("\dump_caps", capsHeader)
        ' The absorber is armed with the header already received, so the next chunk is the caps
        ' continuation and is swallowed.
        AssertAbsorb(output, passed, failed, "partial caps: continuation absorbed", hub, capsEnd, "")

        ' A reply echo ends the absorption of a partial caps reply.
        hub.ArmLateDumpCapsForTest("\dump_caps", capsHeader)
        ' A chunk that starts with a reply echo shows that the caps text is over, so it passes and
        ' absorption ends. The capsEnd fed next then passes too.
        AssertAbsorb(output, passed, failed, "partial caps: a reply echo ends absorption", hub, readReply, readReply)
        AssertAbsorb(output, passed, failed, "partial caps: stays off after the echo", hub, capsEnd, capsEnd)

        ' The reply echo may come after a VFO line.
        hub.ArmLateDumpCapsForTest("\dump_caps", capsHeader)
        ' A bare VFO line may come before the echo, as in the LeadingReplyLength checks.
        Dim freqReply As String = "VFOA" & vbLf & "get_freq: VFOA" & vbLf & "Frequency: 7021000" & vbLf & "RPRT 0" & vbLf
        AssertAbsorb(output, passed, failed, "partial caps: echo after a VFO line ends absorption", hub, freqReply, freqReply)

        ' Reset must disarm the absorber, so the header then passes untouched.
        hub.ArmLateDumpCapsForTest("\dump_caps", "")
        hub.Reset()
        AssertAbsorb(output, passed, failed, "Reset clears an armed absorber", hub, capsHeader, capsHeader)

        ' Through HandleInboundData only the reply reaches the consumer.
        Dim forwardHub As New ClassRigctldCommandHub()
        ' End to end: the two inbound chunks are absorbed before delivery, and the consumer
        ' appends whatever reaches it, so only readReply should arrive.
        Dim deliveredData As New System.Text.StringBuilder()
        forwardHub.RegisterConsumer("Probe", Sub(data, commandText) deliveredData.Append(System.Text.Encoding.ASCII.GetString(data)))
        forwardHub.ArmLateDumpCapsForTest("\dump_caps", "")
        forwardHub.HandleInboundData(System.Text.Encoding.ASCII.GetBytes(capsHeader))
        forwardHub.HandleInboundData(System.Text.Encoding.ASCII.GetBytes(capsEnd & readReply))
        AssertEqual(output, passed, failed, "HandleInboundData forwards only the reply", readReply, deliveredData.ToString())
        forwardHub.Reset()
    End Sub

    ''' <summary>
    ''' Converts the chunk to ASCII bytes and back around AbsorbLateDumpCaps, so an empty result
    ''' compares as an empty string. Each call advances the absorber state of the hub it is given.
    ''' </summary>
    Private Sub AssertAbsorb(ByVal output As System.Text.StringBuilder,
                             ByRef passed As Integer,
                             ByRef failed As Integer,
                             ByVal name As String,
                             ByVal hub As ClassRigctldCommandHub,
                             ByVal chunk As String,
                             ByVal expectedRest As String)
        Dim actual As String = System.Text.Encoding.ASCII.GetString(hub.AbsorbLateDumpCaps(System.Text.Encoding.ASCII.GetBytes(chunk)))
        AssertEqual(output, passed, failed, name, expectedRest, actual)
    End Sub

    ''' <summary>
    ''' Splits a leading + off into the separate prefix argument of TryMakeLongCommandVfoAware and
    ''' passes Main and Sub as the VFO names. Both handled and the exact text must match for a PASS.
    ''' </summary>
    Private Sub AssertTransform(ByVal output As System.Text.StringBuilder,
                                ByRef passed As Integer,
                                ByRef failed As Integer,
                                ByVal name As String,
                                ByVal command As String,
                                ByVal expected As String)
        Dim prefix As String = ""
        Dim commandCore As String = command
        If commandCore.StartsWith("+") Then
            prefix = "+"
            commandCore = commandCore.Substring(1)
        End If

        Dim transformed As String = ""
        Dim handled As Boolean = ClassRigctldCommandHub.TryMakeLongCommandVfoAware(commandCore,
                                                                                   prefix,
                                                                                   "Main",
                                                                                   "Sub",
                                                                                   transformed)

        Assert(output, passed, failed, name, handled AndAlso transformed = expected,
               $"expected '{expected}', got '{transformed}', handled={handled}")
    End Sub

    ''' <summary>
    ''' Round-trips through ASCII bytes because ConvertExtendedToNonExtended works on byte arrays.
    ''' </summary>
    Private Sub AssertConverted(ByVal output As System.Text.StringBuilder,
                                ByRef passed As Integer,
                                ByRef failed As Integer,
                                ByVal name As String,
                                ByVal source As String,
                                ByVal expected As String)
        Dim actual As String = System.Text.Encoding.ASCII.GetString(
            ClassRigctldCommandHub.ConvertExtendedToNonExtended(System.Text.Encoding.ASCII.GetBytes(source)))
        AssertEqual(output, passed, failed, name, expected, actual)
    End Sub

    ''' <summary>
    ''' Main and Sub are given as the rig's own names.
    ''' </summary>
    Private Sub AssertWireVfo(ByVal output As System.Text.StringBuilder,
                              ByRef passed As Integer,
                              ByRef failed As Integer,
                              ByVal name As String,
                              ByVal response As String,
                              ByVal expected As String)
        Dim actual As String = ClassRigctldCommandHub.WireVfoIndexForProtocol(
            System.Text.Encoding.ASCII.GetBytes(response), "Main", "Sub")
        ' Nothing on either side is shown as (none), so an expected absence compares as text and
        ' prints readably.
        AssertEqual(output, passed, failed, name, If(expected, "(none)"), If(actual, "(none)"))
    End Sub

    ''' <summary>
    ''' Compares with =, under which Nothing and an empty string are equal in VB. The detail escapes
    ''' CR and LF so that line endings are visible in the one-line report.
    ''' </summary>
    Private Sub AssertEqual(ByVal output As System.Text.StringBuilder,
                            ByRef passed As Integer,
                            ByRef failed As Integer,
                            ByVal name As String,
                            ByVal expected As String,
                            ByVal actual As String)
        Assert(output, passed, failed, name, actual = expected,
               $"expected '{Escape(expected)}', got '{Escape(actual)}'")
    End Sub

    ''' <summary>
    ''' The only place where the counters change.
    ''' </summary>
    Private Sub Assert(ByVal output As System.Text.StringBuilder,
                       ByRef passed As Integer,
                       ByRef failed As Integer,
                       ByVal name As String,
                       ByVal condition As Boolean,
                       Optional ByVal detail As String = "")
        If condition Then
            passed += 1
            output.AppendLine("PASS: " & name)
        Else
            failed += 1
            ' A failure line adds the detail after a dash only when one was given.
            output.AppendLine("FAIL: " & name & If(detail.Length > 0, " — " & detail, ""))
        End If
    End Sub

    ''' <summary>
    ''' Nothing becomes an empty string first, so the Replace calls never run on Nothing.
    ''' </summary>
    Private Function Escape(ByVal value As String) As String
        Return If(value, "").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>")
    End Function

End Module
End Namespace
