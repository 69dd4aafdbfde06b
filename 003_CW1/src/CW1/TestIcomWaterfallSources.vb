' Runs self-checks for the Icom waterfall path in sequence and returns a pass count. The checks
' cover endpoint migration from legacy CAT settings, JSON spectrum packet decoding, the relay wire
' format, the scope adapter's frames and the gate on them, translation of CI-V frames into rigctld
' commands, and the splitter that shares one serial port between rigctld and the waterfall tap.
' Later checks reuse earlier state: the restored sweep feeds the adapter, and the adapter's
' captured frames feed the gate and rigctld checks. One splitter instance keeps its buffered bytes
' across feeds until Reset.
Imports CW1

Namespace CW1
Module TestIcomWaterfallSources

    Public Function RunTests() As String
        Dim passed = 0
        ' Counts a passing check. A failing one throws with its description, so the run stops at
        ' the first failure and the caller sees which check broke.
        Dim ok = Sub(condition As Boolean, description As String)
                     If condition Then passed += 1 Else Throw New InvalidOperationException(description)
                 End Sub

        ' Legacy layout where the scope shares the CAT COM port. Migration is expected to move the
        ' port and baud rate into the Icom waterfall settings and empty the CAT port.
        Dim legacyConnection As New ClassRemoteConnectSettings With {
            .HostCatTransport = "COM",
            .HostRadioCOMPort = "COM17",
            .HostRadioCOMBaudrate = 57600}
        legacyConnection.Waterfall.Icom.Enabled = True
        legacyConnection.Waterfall.Icom.MigrateEndpoint(legacyConnection)
        ok(legacyConnection.Waterfall.Icom.Source = "Dedicated COM" AndAlso
           legacyConnection.Waterfall.Icom.ComPort = "COM17" AndAlso
           legacyConnection.Waterfall.Icom.BaudRate = 57600, "Legacy serial settings")
        ok(legacyConnection.HostRadioCOMPort = "", "Previous scope port released from CAT")

        ' A CAT port set after migration must not be taken again, so a second MigrateEndpoint
        ' call, as on the next load, leaves it in place.
        legacyConnection.HostRadioCOMPort = "COM25"
        legacyConnection.Waterfall.Icom.MigrateEndpoint(legacyConnection)
        ok(legacyConnection.HostRadioCOMPort = "COM25", "New independent CAT port survives next load")

        ' The same migration over TCP joins host and port into one endpoint, here
        ' "localhost:7777", and clears the CAT host.
        Dim legacyTcpConnection As New ClassRemoteConnectSettings With {
            .HostCatTransport = "TCP",
            .HostRadioTCPIP = "localhost",
            .HostRadioTCPPort = 7777}
        legacyTcpConnection.Waterfall.Icom.Enabled = True
        legacyTcpConnection.Waterfall.Icom.MigrateEndpoint(legacyTcpConnection)
        ok(legacyTcpConnection.Waterfall.Icom.TcpEndpoint = "localhost:7777" AndAlso
           legacyTcpConnection.HostRadioTCPIP = "", "Legacy TCP bridge")
        ' With the waterfall not enabled and no CAT transport named, migration is expected to
        ' choose rigctld and leave the existing CAT port alone.
        Dim freshWithCat As New ClassRemoteConnectSettings With {.HostRadioCOMPort = "COM25"}
        freshWithCat.Waterfall.Icom.MigrateEndpoint(freshWithCat)
        ok(freshWithCat.Waterfall.Icom.Source = "rigctld" AndAlso
           freshWithCat.HostRadioCOMPort = "COM25", "Fresh scope with existing CAT forwarder")

        ' One packet holds two spectra. The CENTER one is given by centre and span, the FIXED one
        ' by its two edges, and data is a hex string with one byte per sample.
        Dim center = "{""id"":0,""length"":3,""data"":""0080c8"",""type"":""CENTER"",""centerFreq"":14025000,""span"":25000}"
        Dim fixed = "{""id"":1,""length"":2,""data"":""1876"",""type"":""FIXED"",""lowFreq"":7000000,""highFreq"":7050000}"
        Dim packet = "{""vfos"":[{""rx"":true,""freq"":14026000}],""spectra"":[" & center & "," & fixed & "]}"
        ' DecodePacket fills this ByRef argument with the RX VFO frequency, and Nothing makes it
        ' start at zero.
        Dim vfo As Long = Nothing
        ' A trailing NUL is appended to the bytes, and decoding must still succeed.
        Dim sweeps = ClassIcomWaterfallSource.DecodePacket(System.Text.Encoding.UTF8.GetBytes(packet & vbNullChar), vfo)
        ok(sweeps.Count = 2 AndAlso vfo = 14026000, "Both receivers and RX VFO")
        ' The edges are centre ± half the span: 14025000 − 12500 = 14012500 and 14025000 + 12500 =
        ' 14037500. The hex "0080c8" becomes the bytes 00, 80, C8.
        ok(sweeps(0).LowerEdgeHz = 14012500 AndAlso
           sweeps(0).UpperEdgeHz = 14037500 AndAlso
           sweeps(0).WaveformData.SequenceEqual(New Byte() {0, &H80, &HC8}),
           "Hamlib center and hex samples")
        ' Round trip through the relay frame. The FIXED sweep's centre is the midpoint (7000000 +
        ' 7050000) / 2 = 7025000, and receiver index 1 and the mode must survive packing.
        Dim restored = ClassScopeSweepFrame.UnpackSweep(ClassScopeSweepFrame.PackSweep(sweeps(1)))
        ok(restored.ScopeIndex = 1 AndAlso restored.CenterFrequencyHz = 7025000 AndAlso restored.Mode = ScopeMode.Fixed, "Sub receiver survives WebRTC")
        ok(ClassScopeSweepFrame.UnpackSweep(ClassScopeSweepFrame.PackSweep(sweeps(0))).ScopeIndex = 0, "Original main-only wire format")
        ' Damaging one spectrum's hex data drops only that spectrum, so Count falls from 2 to 1.
        Dim malformedSecond = packet.Replace("0080c8", "00xxc8")
        ok(ClassIcomWaterfallSource.DecodePacket(System.Text.Encoding.UTF8.GetBytes(malformedSecond), vfo).Count = 1, "One malformed receiver does not discard the other")
        ok(ClassIcomWaterfallSource.DecodePacket(System.Text.Encoding.UTF8.GetBytes("{"), vfo).Count = 0, "Damaged UDP packet")
        ok(ClassIcomWaterfallSource.DecodePacket(System.Text.Encoding.UTF8.GetBytes("{""spectra"":[]}"), vfo).Count = 0, "Status-only UDP packet")

        Dim sentFrames As New List(Of Byte())
        ' Every frame the adapter would send is captured in sentFrames, so later checks can
        ' inspect and replay them.
        Dim scopeAdapter As New ClassIcomScopeAdapter("IC-7610", &H98, AddressOf sentFrames.Add)
        Dim tappedSweeps = 0
        AddHandler scopeAdapter.SweepCompleted, Sub(s) tappedSweeps += 1
        scopeAdapter.StartScope()
        ' The relayed sweep carries receiver index 1, which the adapter is expected to adopt for
        ' the controls that follow.
        scopeAdapter.PushRelayedSweep(restored)
        scopeAdapter.SelectScopeEdge(3)
        scopeAdapter.SetScopeMode(ScopeMode.Fixed)
        scopeAdapter.TuneTo(14025000)
        scopeAdapter.RequestScopeEdgeRead()
        ' Byte 6 is the first byte after preamble, addresses, command and subcommand. In the third
        ' sent frame it must be 1, the receiver of the relayed sweep.
        ok(tappedSweeps = 1 AndAlso sentFrames(2)(6) = &H1,
           "Relayed sweep targets correct receiver for subsequent controls")
        ok(sentFrames.All(Function(c) ClassIcomWaterfallSource.AllowsCommand(c, &H98, True)),
           "Waterfall controls accepted for guest")
        ok(Not ClassIcomWaterfallSource.AllowsCommand(sentFrames(0), &HB2, False), "Foreign radio address")
        ' Two valid frames joined in one buffer are refused, so a second command cannot ride
        ' behind an allowed one.
        ok(Not ClassIcomWaterfallSource.AllowsCommand(sentFrames(0).Concat(sentFrames(1)).ToArray(), &H98, False),
           "Appended commands")
        ' Command 1C 00 01 is refused even though the frame is well formed.
        ok(Not ClassIcomWaterfallSource.AllowsCommand(FromHexString("FEFE98E01C0001FD"), &H98, True), "PTT denied")
        ' Command 05 with a run of FD bytes where its BCD frequency belongs is refused.
        ok(Not ClassIcomWaterfallSource.AllowsCommand(FromHexString("FEFE98E005FDFDFDFDFDFD"), &H98, False),
           "Malformed frequency payload denied")

        ' After StopScope a relayed sweep no longer reaches SweepCompleted, so the count stays at
        ' 1.
        scopeAdapter.StopScope()
        scopeAdapter.PushRelayedSweep(restored)
        ok(tappedSweeps = 1, "Paused display")

        ' An unchanged frequency is reported once, and once more after each request.
        Dim reportedFrequencies As New List(Of Long)
        AddHandler scopeAdapter.VfoChanged, AddressOf reportedFrequencies.Add
        ' Frequency bytes are BCD, least significant pair first: 00 50 02 14 00 reads as
        ' 0014025000, that is 14025000 Hz.
        Dim frequencyAnswer = FromHexString("FEFEE098030050021400FD")
        scopeAdapter.HandleInboundBytes(frequencyAnswer)
        scopeAdapter.HandleInboundBytes(frequencyAnswer)
        ok(reportedFrequencies.Count = 1 AndAlso reportedFrequencies(0) = 14025000,
           "An unchanged frequency is reported once")
        Dim sentBeforeRequest = sentFrames.Count
        ' A request sends one 03 read and arms one extra report. The next identical answer is
        ' raised again, and the one after it is not.
        scopeAdapter.RequestFrequencyReport()
        ok(sentFrames.Count = sentBeforeRequest + 1 AndAlso
           sentFrames.Last().SequenceEqual(FromHexString("FEFE98E003FD")),
           "Report on request: one frequency read goes out")
        scopeAdapter.HandleInboundBytes(frequencyAnswer)
        ok(reportedFrequencies.Count = 2 AndAlso reportedFrequencies(1) = 14025000,
           "Report on request: the unchanged frequency is reported again")
        scopeAdapter.HandleInboundBytes(frequencyAnswer)
        ok(reportedFrequencies.Count = 2, "Report on request: once only")

        ' Frames go to rigctld as W commands that count the echo and the answer,
        ' or as Hamlib's own commands.
        Dim rigCommands = sentFrames.Select(Function(c) ClassIcomWaterfallSource.BuildRigCommand(c, " currVFO")).ToList()
        ' Every captured frame, once translated for rigctld, must use the counted W form or a
        ' named Hamlib command.
        ok(Not rigCommands.Any(Function(c) c.StartsWith("+w ", StringComparison.Ordinal)),
           "No single-frame w command reaches rigctld")
        ' The trailing number is the byte count rigctld waits for: the 8-byte echo plus the 6-byte
        ' FB acknowledgement gives 14.
        ok(ClassIcomWaterfallSource.BuildRigCommand(FromHexString("FEFE98E0271001FD"), " currVFO") =
           "+W \0xfe\0xfe\0x98\0xe0\0x27\0x10\0x01\0xfd 14",
           "Scope on: W with echo (8) + FB (6)")
        ' The edge read's answer is 9 bytes, so the count is 8 + 9 = 17.
        ok(ClassIcomWaterfallSource.BuildRigCommand(FromHexString("FEFE98E0271600FD"), " currVFO") =
           "+W \0xfe\0xfe\0x98\0xe0\0x27\0x16\0x00\0xfd 17",
           "Edge read: W with echo (8) + answer (9)")
        ok(ClassIcomWaterfallSource.BuildRigCommand(FromHexString("FEFE98E027140001FD"), "") =
           "+W \0xfe\0xfe\0x98\0xe0\0x27\0x14\0x00\0x01\0xfd 15",
           "Scope mode: W with echo (9) + FB (6)")
        ' Command 27 11 maps to set_func SPECTRUM, and the second argument is placed after the
        ' command name as the VFO part.
        ok(ClassIcomWaterfallSource.BuildRigCommand(FromHexString("FEFE98E0271101FD"), " currVFO") =
           "+\set_func currVFO SPECTRUM 1",
           "Scope data output goes through Hamlib's own command")
        ' An empty second argument leaves the command without a VFO. The BCD bytes 00 50 02 07 00
        ' become 7025000.
        ok(ClassIcomWaterfallSource.BuildRigCommand(FromHexString("FEFE98E003FD"), " currVFO") =
           "+\get_freq currVFO" AndAlso
           ClassIcomWaterfallSource.BuildRigCommand(FromHexString("FEFE98E0050050020700FD"), "") =
           "+\set_freq 7025000",
           "Frequency read and set go through Hamlib's own commands")

        ' The echo and the answer can come together in one reply. The radio's
        ' answer is the last one, and it must be taken from behind the echo.
        Dim lastRigCommand = FromHexString("FEFE98E0271600FD")
        ' The Reply line holds the 8-byte echo followed by the 9-byte answer. Only the bytes after
        ' the part matching lastRigCommand are returned.
        Dim rawReply = "send_cmd_rx: currVFO:\0xfe\0xfe\0x98\0xe0\0x27\0x16\0x00\0xfd 17" & vbLf &
            "Reply: \0xFE\0xFE\0x98\0xE0\0x27\0x16\0x00\0xFD\0xFE\0xFE\0xE0\0x98\0x27\0x16\0x00\0x02\0xFD 17" & vbLf &
            "RPRT 0" & vbLf
        ok(ClassIcomWaterfallSource.RadioAnswerFromRawReply(rawReply, lastRigCommand).SequenceEqual(
           FromHexString("FEFEE098271600 02FD".Replace(" ", ""))),
            "Raw reply: the radio's answer is taken from behind the echo")

        ' When rigctld gets no echo, the message names the radio's echo setting.
        Dim echoHint As Func(Of String, String) =
            Function(reply As String)
                ' Maps a reply to the IOException message that RadioAnswerFromRawReply raises, or
                ' to an empty string when it succeeds.
                Try
                    ClassIcomWaterfallSource.RadioAnswerFromRawReply(
                        reply, lastRigCommand)
                    Return ""
                Catch ex As System.IO.IOException
                    Return ex.Message
                End Try
            End Function
        ok(echoHint("send_cmd_rx: currVFO:x 17" & vbLf &
                    "Reply: RPRT 0" & vbLf).Contains("CI-V USB Echo Back"),
           "Raw reply: nothing came back (rigctld waited for the echo) names the radio's echo setting")
        ok(echoHint("Reply: \0xFE\0xFE\0xE0\0x98\0x27\0x16\0x00\0x02\0xFD 9" & vbLf &
                    "RPRT 0" & vbLf).Contains("CI-V USB Echo Back"),
           "Raw reply: the answer without the echo names the radio's echo setting")
        ' The reply begins with a scope-on frame instead of the echo of the edge read, and this is
        ' reported as unexpected.
        ok(echoHint("Reply: \0xFE\0xFE\0x98\0xE0\0x27\0x10\0x01\0xFD\0xFE\0xFE\0x98\0xE0\0x27 13" & vbLf &
                    "RPRT 0" & vbLf).StartsWith("unexpected reply"),
           "Raw reply: another frame in front of the echo is reported")
        ' The echo matches, but what follows stops after the subcommand with no FD, and this is
        ' reported as incomplete.
        ok(echoHint("Reply: \0xFE\0xFE\0x98\0xE0\0x27\0x16\0x00\0xFD\0xFE\0xFE\0xE0\0x98\0x27 13" & vbLf &
                    "RPRT 0" & vbLf).StartsWith("incomplete answer"),
           "Raw reply: a cut-off answer is reported")

        ' One serial port, shared with rigctld. Rigctld gets its own frames in
        ' order, plus every byte outside a frame; the tap gets the scope frames,
        ' its own answers, the frequency answers and the transceive frames.
        Dim splitter = New ClassCivStreamSplitter
        Dim toHost As New List(Of Byte)
        Dim toTap As New List(Of Byte())
        Dim feedIntoTheSplitter =
            Sub(hex As String)
                Dim chunk = FromHexString(hex.Replace(" ", ""))
                ' Frames from the radio at 98 addressed to E1 belong to the tap. The chunk length
                ' is passed separately from the array.
                Dim split = splitter.Process(chunk, chunk.Length, &H98, &HE1)
                toHost.AddRange(split.ToHost)
                toTap.AddRange(split.ToTap)
            End Sub
        Dim rigGetFreqAnswer = "FEFEE098250024940107 00FD".Replace(" ", "")
        Dim ownScopeFrame = "FEFEE09827000001150000000000FD"
        Dim foreignTransceiveFrame = "FEFEE198271600 02FD".Replace(" ", "")
        Dim rigGetModeCommand = "FEFE98E1271600FD"
        Dim rigGetFreqCommand = "FEFE98E02500FD"
        Dim hostSetFreqCommand = "FEFE0098000050020700FD"
        ' One chunk holds six frames: rigctld's echo, a scope frame, rigctld's 25 00 answer, a
        ' frame from E1 to the radio, an answer to E1, and a frame from the radio to address 00.
        feedIntoTheSplitter(rigGetFreqCommand & ownScopeFrame & rigGetFreqAnswer &
                            rigGetModeCommand & foreignTransceiveFrame & hostSetFreqCommand)
        ' The frame from E1 to the radio reaches neither side, and the frames for rigctld keep
        ' their order.
        ok(ToHexString(toHost.ToArray()) = rigGetFreqCommand & rigGetFreqAnswer & hostSetFreqCommand,
           "Shared port: rigctld gets its echo, its answer and the transceive frame, in order")
        ' The 25 00 answer and the frame to address 00 go to both sides, while the scope frame and
        ' the answer to E1 go only to the tap.
        ok(toTap.Count = 4 AndAlso
           ToHexString(toTap(0)) = ownScopeFrame AndAlso
           ToHexString(toTap(1)) = rigGetFreqAnswer AndAlso
           ToHexString(toTap(2)) = foreignTransceiveFrame AndAlso
           ToHexString(toTap(3)) = hostSetFreqCommand,
           "Shared port: the tap gets the scope frame, rigctld's frequency answer, its own answer and the transceive frame")
        toHost.Clear()
        toTap.Clear()
        ' 41 and 42 lie outside any frame and pass straight to the host. The FE may start a
        ' preamble, so it is held.
        feedIntoTheSplitter("41 42 FE")
        feedIntoTheSplitter("FE E0 98 03 00 50")
        ok(ToHexString(toHost.ToArray()) = "4142", "Shared port: bytes outside a frame pass at once, a frame in progress is held")
        ' The held bytes complete an 03 answer, which goes to both sides. A scope frame then
        ' starts and stays buffered until the next call.
        feedIntoTheSplitter("02 07 00 FD FE FE E0 98 27 00")
        feedIntoTheSplitter("00 02 15 11 22 FD 43")
        ' The 43 after the scope frame's FD is forwarded right away, behind the completed
        ' frequency answer.
        ok(ToHexString(toHost.ToArray()) = "4142FEFEE098030050020700FD43" AndAlso
           toTap.Count = 2 AndAlso
           ToHexString(toTap(0)) = "FEFEE098030050020700FD" AndAlso
           ToHexString(toTap(1)) = "FEFEE098270000021511 22FD".Replace(" ", ""),
           "Shared port: split frames are put together again and routed, nothing is lost or reordered")

        ' Extra FE bytes before the addresses do not shift them, so routing still sees E0 or E1 as
        ' the destination.
        ok(ClassCivStreamSplitter.Route(FromHexString("FEFEFEFEE098FBFD"), &H98, &HE1) =
           ClassCivStreamSplitter.FrameRoute.Host AndAlso
           ClassCivStreamSplitter.Route(FromHexString("FEFEFEE198FBFD"), &H98, &HE1) =
           ClassCivStreamSplitter.FrameRoute.Tap,
           "Shared port: a longer preamble does not hide the addresses")
        ' Scope data (27 00) addressed to E0 still went to the tap, but a 27 14 answer to E0 stays
        ' with rigctld.
        ok(ClassCivStreamSplitter.Route(FromHexString("FEFEE098271400 01FD".Replace(" ", "")), &H98, &HE1) =
           ClassCivStreamSplitter.FrameRoute.Host,
           "Shared port: rigctld's own scope settings (27 14 to E0) stay with rigctld")
        Dim rigGetFreq As Func(Of String, ClassCivStreamSplitter.FrameRoute) =
               Function(hex As String) ClassCivStreamSplitter.Route(FromHexString(hex), &H98, &HE1)
        ' Both the 03 answer and the selected-VFO answer 25 00 carry the current frequency, so the
        ' tap gets a copy.
        ok(rigGetFreq("FEFEE098030050020700FD") = ClassCivStreamSplitter.FrameRoute.Both AndAlso
           rigGetFreq("FEFEE09825000050020700FD") = ClassCivStreamSplitter.FrameRoute.Both,
           "Shared port: the frequency answer to rigctld (03 and 25 00) goes to rigctld and to the tap")
        ok(rigGetFreq("FEFEE09825010050020700FD") = ClassCivStreamSplitter.FrameRoute.Host AndAlso
           rigGetFreq("FEFEE098040301FD") = ClassCivStreamSplitter.FrameRoute.Host AndAlso
           rigGetFreq("FEFE98E003FD") = ClassCivStreamSplitter.FrameRoute.Host AndAlso
           rigGetFreq("FEFE98E025000050020700FD") = ClassCivStreamSplitter.FrameRoute.Host,
           "Shared port: the other VFO (25 01), the mode answer, and the echo of rigctld's read and SET stay with rigctld")
        ' A 25 00 answer is rewritten in the form of an 03 answer. The extra FE and the 00
        ' selector byte are dropped, and the same five BCD bytes are kept.
        Dim tappedFrequencyFrame = ClassIcomWaterfallSource.SelectedVfoAnswerAsFrequencyFrame(
                FromHexString("FEFEFEE09825000050020700FD"), &H98)
        ok(tappedFrequencyFrame IsNot Nothing AndAlso
           ToHexString(tappedFrequencyFrame) = "FEFEE098030050020700FD",
           "Shared port: a 25 00 answer reaches the waterfall as the frequency answer 03")
        ok(ClassIcomWaterfallSource.SelectedVfoAnswerAsFrequencyFrame(
               FromHexString("FEFEE09825010050020700FD"), &H98) Is Nothing AndAlso
           ClassIcomWaterfallSource.SelectedVfoAnswerAsFrequencyFrame(
               FromHexString("FEFEE098030050020700FD"), &H98) Is Nothing AndAlso
           ClassIcomWaterfallSource.SelectedVfoAnswerAsFrequencyFrame(
               FromHexString("FEFEE0B225000050020700FD"), &H98) Is Nothing,
           "Shared port: only a 25 00 answer of this radio is rewritten")

        ' Reset clears what the earlier feeds left buffered, so the next check starts with no
        ' frame in progress.
        splitter.Reset()
        Dim bulkBytes = Enumerable.Repeat(CByte(&H55), 3000).ToArray()
        ' A preamble followed by 3000 non-frame bytes is forwarded in one call: all 3002 bytes
        ' reach the host, and nothing reaches the tap.
        Dim garbage = splitter.Process(FromHexString("FEFE").Concat(bulkBytes).ToArray(),
                                       3002, &H98, &HE1)
        ok(garbage.ToHost.Length = 3002 AndAlso garbage.ToTap.Count = 0,
           "Shared port: a preamble that never ends is passed on, not held back")

        ' Native CI-V input from the serial port, fed in pieces.
        Using source = New ClassIcomWaterfallSource(&H98, Sub(message)
                                                          End Sub)
            ' Events are captured into locals, and the empty message handler ignores the source's
            ' messages.
            Dim sweep As ClassSpectrumSweep = Nothing
            Dim frequencyFrame As Byte() = Nothing
            AddHandler source.Sweep, Sub(s) sweep = s
            AddHandler source.Readback, Sub(b) frequencyFrame = b
            Dim sweepFrame = FromHexString("FEFEE09827000001010100000007000000050700001723FD")
            ' The frame is fed in two pieces, split after seven bytes, so the source must hold the
            ' first piece until the FD arrives.
            source.OnSerialBytes(sweepFrame.Take(7).ToArray())
            source.OnSerialBytes(sweepFrame.Skip(7).ToArray())
            ok(sweep IsNot Nothing AndAlso sweep.Mode = ScopeMode.Fixed AndAlso
               sweep.WaveformData.SequenceEqual(New Byte() {&H17, &H23}),
               "Fragmented native scope input")
            Dim readbackAnswer = FromHexString("FEFEE098030050020700FD")
            ' A frequency answer from the radio is raised through Readback byte for byte
            ' unchanged.
            source.OnSerialBytes(readbackAnswer)
            ok(frequencyFrame IsNot Nothing AndAlso frequencyFrame.SequenceEqual(readbackAnswer), "Native VFO readback")
        End Using
        ' Every failure throws inside ok, so reaching this line means every check passed and the
        ' failed count is always zero.
        Return $"{passed} passed, 0 failed."
    End Function

End Module
End Namespace
