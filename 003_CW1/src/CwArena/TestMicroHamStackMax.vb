' Runs a self-test of the MicroHam stack AUX driver and returns a text report with one PASS or
' FAIL line per check, headed by the totals. The pure protocol parts are checked first with fixed
' byte vectors: the packet builder, frame reader, configuration and status decoders and the
' payload serializer. Whole command flows then run through FakeStackMax, a driver subclass whose
' serial I/O goes to StackMaxEmulator. The emulator parses every frame the driver writes, records
' it in Received and queues answers for the driver to read back. The tests then check both the
' frames sent and the models the driver raises, with a fresh FakeStackMax for each flow group.
Namespace CW1

    Public Module TestMicroHamStackMax


        'Self-test for the MicroHam stack AUX driver: packet vectors, reader,
        'configuration decoder, payload round trip, the command flow against a
        'device simulator inside the driver's terminal backend, PTT hold,
        'memories, the link-loss behaviour and wrong devices.

        Public Function RunTests() As String
            Dim output As New System.Text.StringBuilder()
            Dim passed As Integer = 0
            Dim failed As Integer = 0
            RunPacketVectors(output, passed, failed)
            RunReader(output, passed, failed)
            RunConfigDecode(output, passed, failed)
            RunPayloadRoundTrip(output, passed, failed)
            RunSession(output, passed, failed)
            RunPttHold(output, passed, failed)
            RunMemories(output, passed, failed)
            RunLinkLoss(output, passed, failed)
            RunWrongDevices(output, passed, failed)
            ' The counters pass ByRef through every group and Check, and the totals are known only
            ' after the last group, so the summary is inserted at position 0 afterwards.
            output.Insert(0, $"MicroHamStackMax tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
            Return output.ToString()
        End Function

        ''' <summary>
        ''' Counts one result and writes one report line; the detail text goes only on FAIL lines,
        ''' so passing checks stay short even when a detail such as the actual hex string is
        ''' supplied.
        ''' </summary>
        Private Sub Check(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer,
                    name As String, ok As Boolean, Optional detail As String = "")
            If ok Then
                passed += 1
                output.AppendLine($"PASS {name}")
            Else
                failed += 1
                output.AppendLine($"FAIL {name}{If(Not String.IsNullOrEmpty(detail), " - " & detail, "")}")
            End If
        End Sub

        ''' <summary>
        ''' Turns space-separated hex pairs such as "EE D6 00" into bytes; repeated spaces are
        ''' dropped by RemoveEmptyEntries.
        ''' </summary>
        Private Function Bytes(hexText As String) As Byte()
            Return hexText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).
                Select(Function(h) Convert.ToByte(h, 16)).ToArray()
        End Function

        ''' <summary>
        ''' The expected strings in the checks assume this routine's uppercase, space-separated
        ''' form, e.g. "EE D6 00 D6 00".
        ''' </summary>
        Private Function H(data As Byte()) As String
            Return ClassMicroHamDeviceProtocol.Hex(data)
        End Function

        'All wire forms are checked against the vectors from the device
        'documentation.
        Private Sub RunPacketVectors(output As System.Text.StringBuilder,
                    ByRef passed As Integer, ByRef failed As Integer)
            Dim p As Byte()

            ' The vectors show the frame layout: EE, command, content length, content, then a
            ' 16-bit little-endian sum of command, length and content bytes; here D6 + 00 =
            ' 0x00D6, sent as D6 00.
            p = ClassMicroHamDeviceProtocol.BuildGetStackStatus()
            Check(output, passed, failed, "get stack status = EE D6 00 D6 00", H(p) = "EE D6 00 D6 00", H(p))

            p = ClassMicroHamDeviceProtocol.BuildGetVersion()
            Check(output, passed, failed, "get version = EE D3 00 D3 00", H(p) = "EE D3 00 D3 00", H(p))

            'set_status RX=2 TX=2 from the documentation
            p = ClassMicroHamDeviceProtocol.BuildStackEvent(14, {&H0, &H0, &H2, &H2})
            ' Sum check: D5 + 05 + 0E + 00 + 00 + 02 + 02 = 0x00EC, sent as EC 00; the 0x80 in the
            ' next vector raises the sum to 0x016E, giving 6E 01.
            Check(output, passed, failed, "set_status ANT2 vector", H(p) = "EE D5 05 0E 00 00 02 02 EC 00", H(p))

            'set_status RX=2 TX=3 from the documentation
            p = ClassMicroHamDeviceProtocol.BuildStackEvent(14, {&H80, &H0, &H2, &H4})
            Check(output, passed, failed, "set_status RX2/TX3 split vector", H(p) = "EE D5 05 0E 80 00 02 04 6E 01", H(p))

            'checksum 00EE has to be doubled
            p = ClassMicroHamDeviceProtocol.BuildStackEvent(14, {&H0, &H0, &H2, &H4})
            ' D5 + 05 + 0E + 02 + 04 = 0x00EE, and a checksum byte equal to the start marker is
            ' escaped like content, so EE EE 00 follows the content.
            Check(output, passed, failed, "checksum 0x00EE is doubled", H(p) = "EE D5 05 0E 00 00 02 04 EE EE 00", H(p))

            'BUTTON1 press and release from the documentation
            p = ClassMicroHamDeviceProtocol.BuildStackEvent(15, {&H80, &H80, &H0, &H0})
            Check(output, passed, failed, "button 1 pressed vector", H(p) = "EE D5 05 0F 80 80 00 00 E9 01", H(p))
            p = ClassMicroHamDeviceProtocol.BuildStackEvent(15, {&H0, &H0, &H0, &H80})
            Check(output, passed, failed, "button 1 released early vector", H(p) = "EE D5 05 0F 00 00 00 80 69 01", H(p))

            'set_antennas carries one byte
            p = ClassMicroHamDeviceProtocol.BuildStackEvent(3, {2})
            ' The length byte counts event code plus argument, so 03 02 gives 02, and D5 + 02 + 03
            ' + 02 = 0x00DC.
            Check(output, passed, failed, "set_antennas has length 2", H(p) = "EE D5 02 03 02 DC 00", H(p))

            'address 0x34 is sent little-endian
            p = ClassMicroHamDeviceProtocol.BuildReadConfig(&H34, 96)
            ' Content is address low byte, address high byte, then count: 34 00 60 reads 96 bytes
            ' from 0x0034, and D0 + 03 + 34 + 60 = 0x0167.
            Check(output, passed, failed, "read config address little endian", H(p) = "EE D0 03 34 00 60 67 01", H(p))

            'EE in the content is doubled
            p = ClassMicroHamDeviceProtocol.BuildPacket(&HB0, {&HEE})
            ' The length stays 01 because it counts unescaped content, and the checksum B0 + 01 +
            ' EE = 0x019F uses the single 0xEE.
            Check(output, passed, failed, "content 0xEE doubled", H(p) = "EE B0 01 EE EE 9F 01", H(p))
        End Sub

        Private Sub RunReader(output As System.Text.StringBuilder,
                    ByRef passed As Integer, ByRef failed As Integer)
            ' One reader serves every case below, so DiscardedBytes and ChecksumFailures
            ' accumulate and are compared with >= or relative to an earlier value.
            Dim reader As New ClassMicroHamFrameReader()
            Dim packets As List(Of MicroHamPacket)

            'stack status from the documentation
            packets = reader.Push(Bytes("EE B6 08 00 00 01 01 00 04 00 01 C5 00"), 13)
            Check(output, passed, failed, "reader: status answer from the document",
                  packets.Count = 1 AndAlso packets(0).Command = &HB6 AndAlso
                  H(packets(0).Content) = "00 00 01 01 00 04 00 01", "")
            Dim status As StackMaxStatus = Nothing
            ' The Boolean result is ignored; the check inspects status, which stays Nothing if
            ' decoding fails.
            Call ClassMicroHamDeviceProtocol.TryDecodeStackStatus(packets(0), status)
            Check(output, passed, failed, "decode: RX antenna 1, no split, no PTT",
                  status IsNot Nothing AndAlso status.Rx = 1 AndAlso Not status.SplitActive AndAlso Not status.PttActive, "")

            'readback in split mode, PTT and a change which waits for RX
            packets = reader.Push(Bytes("EE B6 08 80 00 01 08 05 02 01 04 53 01"), 13)
            Call ClassMicroHamDeviceProtocol.TryDecodeStackStatus(packets.FirstOrDefault(), status)
            Check(output, passed, failed, "decode: split, PTT, change waits for RX, TX = antenna 4",
                  status IsNot Nothing AndAlso status.SplitActive AndAlso status.PttActive AndAlso
                  status.ChangePending AndAlso status.ActiveSelection = 8, "")

            'a doubled 0xEE inside the frame belongs to the content
            packets = reader.Push(Bytes("EE B6 08 00 00 01 02 25 00 00 08 EE EE 00"), 14)
            Check(output, passed, failed, "reader: doubled 0xEE in the checksum",
                  packets.Count = 1 AndAlso packets(0).Content(3) = &H2, "")

            'byte-by-byte like a serial port
            Dim ok As Integer = 0
            ' Ten one-byte pushes; a packet completes only on its last byte, so the summed counts
            ' equal the number of whole frames.
            For Each b As Byte In Bytes("EE D6 00 D6 00 EE B5 00 B5 00")
                ok += reader.Push({b}, 1).Count
            Next
            Check(output, passed, failed, "reader: byte-by-byte, two packets", ok = 2, "")

            'noise in front of a packet
            packets = reader.Push(Bytes("12 34 EE B5 00 B5 00"), 7)
            Check(output, passed, failed, "reader: noise before a packet is skipped",
                  packets.Count = 1 AndAlso reader.DiscardedBytes >= 2, "")

            'a bad checksum is dropped and counted
            Dim before As Integer = reader.ChecksumFailures
            ' The bytes B5 and 00 sum to 0x00B5, but B6 00 is sent, so the frame is rejected.
            packets = reader.Push(Bytes("EE B5 00 B6 00"), 5)
            Check(output, passed, failed, "reader: bad checksum dropped and counted",
                  packets.Count = 0 AndAlso reader.ChecksumFailures = before + 1, "")

            'a stray 0xEE starts a new packet in the reader too
            packets = reader.Push(Bytes("EE B6 08 00 00 EE B5 00 B5 00"), 10)
            Check(output, passed, failed, "reader: single EE restarts a half packet",
                  packets.Count = 1 AndAlso packets(0).Command = &HB5, "")
        End Sub

        Private Sub RunConfigDecode(output As System.Text.StringBuilder,
                    ByRef passed As Integer, ByRef failed As Integer)
            ' The config bytes come from the emulator's memory image, so this decode uses the same
            ' layout the session tests later read over the simulated link.
            Dim emulator As New StackMaxEmulator()
            ' New Byte(147) holds 148 bytes, offsets 0 to 147, which cover the type, masks, BOP
            ' list and both label blocks at 12 and 32.
            Dim configBytes As Byte() = New Byte(147) {}
            Array.Copy(emulator.Eeprom, configBytes, configBytes.Length)
            Dim config As StackMaxConfigRecord = ClassMicroHamDeviceProtocol.DecodeConfig(configBytes)

            ' The expected values trace to the emulator constructor: byte 0 = 1, byte 1 = 7, byte
            ' 2 = 26, byte 6 = 7, and BOP entries 35 and 38 at offsets 8 and 9.
            Check(output, passed, failed, "config: type, antennas, split, memory",
                  config.StackType = 1 AndAlso config.SelectableMask = 7 AndAlso config.SplitEnabled AndAlso
                  config.MemoryModeEnabled AndAlso config.InhibitTimeMs = 26, "")
            Check(output, passed, failed, "config: BOP list and AUX mask",
                  config.BopList.SequenceEqual({35, 38}) AndAlso config.AuxAllowedMask = 7, "")
            ' Each label takes five bytes padded with spaces; the expected strings show the
            ' padding removed, e.g. "DX   " becomes DX.
            Check(output, passed, failed, "config: labels are 4 x 5 characters",
                  String.Join("|", config.BaseLabels) = "TOP|MID|BOT|ALL" AndAlso
                  String.Join("|", config.MemoryLabels) = "RUN|S&P|DX|LOW",
                  String.Join("|", config.BaseLabels) & " / " & String.Join("|", config.MemoryLabels))
            Check(output, passed, failed, "stack type names",
                  ClassMicroHamDeviceProtocol.StackTypeName(3) = "WX0B STACK MATCH" AndAlso
                  ClassMicroHamDeviceProtocol.StackTypeName(14) = "4 ANTENNA SWITCH", "")

            'WX0B STACK MATCH: bit 0 of the AUX mask means every enabled
            'antenna, not a single one
            configBytes(0) = 3
            ' With byte 6 cut to 1, the expected AUX mask is still 7, the same as the enabled
            ' antenna mask in byte 1.
            configBytes(6) = 1
            config = ClassMicroHamDeviceProtocol.DecodeConfig(configBytes)
            Check(output, passed, failed, "config: WX0B STACK MATCH AUX bit 0 = every enabled antenna",
                  config.AuxAllowedMask = 7, "")

            'type 5: a vertical array uses four outputs
            configBytes(0) = 5
            ' Byte 1 is cleared, yet the expected selectable mask is 0xF, so for type 5 the four
            ' outputs do not come from byte 1, and no antenna may go on AUX.
            configBytes(1) = 0
            config = ClassMicroHamDeviceProtocol.DecodeConfig(configBytes)
            Check(output, passed, failed, "config: vertical array uses four outputs",
                  config.SelectableMask = &HF AndAlso config.AuxAllowedMask = 0, "")
        End Sub

        Private Sub RunPayloadRoundTrip(output As System.Text.StringBuilder,
                    ByRef passed As Integer, ByRef failed As Integer)
            ' Rx 35 equals the first BOP entry, and labels with a comma and an equals sign must
            ' survive serialization.
            Dim model As New AuxStackModel() With {
                .ModelId = "STACK_22", .DeviceName = "micro STACK MAX 20m", .LinkUp = True, .Fault = "",
                .StackType = "micro STACK SWITCH", .Firmware = "2.7", .AntCount = 3, .SelectableMask = 7,
                .AuxAllowedMask = 7, .SplitEnabled = True, .MemoryEnabled = True,
                .Rx = 35, .Tx = 4, .AuxMask = 0, .Split = True, .Ptt = False, .Pending = True}
            model.BopList.AddRange({35, 38})
            model.Labels(0) = "TOP"
            model.Labels(1) = "MID, high"
            model.Labels(2) = "BOT=1"
            model.Labels(3) = "ALL"
            model.MemoryLabels(1) = "S&P"
            Dim payload As String = ClassAuxStackPayload.Serialize(model)
            ' The round trip passes when HasChangedFrom returns False, so the check is only as
            ' strict as that comparison.
            Dim parsed As AuxStackModel = ClassAuxStackPayload.Parse(payload)
            Check(output, passed, failed, "payload round trip", parsed IsNot Nothing AndAlso
                  Not parsed.HasChangedFrom(model), payload)
            ' Rx 35 equals BopList(0), which makes index 0 active.
            Check(output, passed, failed, "payload: active BOP is index 0", parsed IsNot Nothing AndAlso parsed.ActiveBopIndex() = 0, "")
            Check(output, passed, failed, "payload: selection text", parsed IsNot Nothing AndAlso
                  parsed.DescribeSelection(35) = "TOP+MID, high (MID, high reversed)", parsed?.DescribeSelection(35))
            ' A CMD message for the same slot must be rejected by the STATUS parser, which returns
            ' Nothing.
            Check(output, passed, failed, "payload: CMD is not parsed as STATUS", ClassAuxStackPayload.Parse("STACK_22:CMD:ANT_2") Is Nothing, "")
        End Sub

        'The complete command flow runs against a device simulator which
        'replaces the serial backend. The frames the driver writes pass the
        'reader and the handlers of the simulator, the answers pass the
        'reader and the decoder of the driver.
        Private Sub RunSession(output As System.Text.StringBuilder,
                    ByRef passed As Integer, ByRef failed As Integer)
            ' Every FakeStackMax starts from the emulator's power-on state: antennas 1 to 3
            ' enabled, RX and TX on antenna 1, no AUX and no split.
            Dim stack As New FakeStackMax()
            stack.PollOnce()
            Dim before As String = String.Join(" ", stack.Emulator.Received.Select(Function(p) p.Command.ToString("X2")))
            Check(output, passed, failed, "link-up: version, two config reads, status",
                  before = "D3 D0 D0 D6", before)
            ' STACK_22 comes from SetSlot(22) in the fake's constructor, and the device name joins
            ' the product text with the configured Name 20m.
            Dim model As AuxStackModel = stack.Last
            Check(output, passed, failed, "link-up model",
                  model IsNot Nothing AndAlso model.LinkUp AndAlso model.ModelId = "STACK_22" AndAlso
                  model.AntCount = 3 AndAlso model.SelectableMask = 7 AndAlso
                  model.Rx = 1 AndAlso model.Firmware = "2.7" AndAlso
                  model.StackType = "micro STACK SWITCH" AndAlso
                  model.DeviceName = "micro STACK MAX 20m" AndAlso model.Labels(0) = "TOP" AndAlso
                  model.Fault = "", "")

            ' index marks the end of the recorded frames, so the next check sees only what the
            ' following action sent; the same pattern recurs below.
            Dim index As Integer = stack.Emulator.Received.Count
            stack.PollOnce()
            Dim polled As String = String.Join(" ", stack.SentSince(index).Select(Function(p) p.Command.ToString("X2")))
            Check(output, passed, failed, "next poll only reads the status", polled = "D6", polled)

            index = stack.Emulator.Received.Count
            stack.ExecuteCommand("ANT_2")
            Dim events As List(Of MicroHamPacket) = stack.EventsSince(index)
            ' Content 03 02 is event 3 (set_antennas) with mask 2, which is antenna 2.
            Check(output, passed, failed, "ANT_2 sends set_antennas(2) once",
                  events.Count = 1 AndAlso H(events(0).Content) = "03 02", "")
            ' A D6 as the last frame shows the driver reads the status back right after the event
            ' instead of waiting for the next poll.
            Check(output, passed, failed, "ANT_2 readback right after the command",
                  stack.Last.Rx = 2 AndAlso stack.Emulator.Received.Last().Command = &HD6, "")

            index = stack.Emulator.Received.Count
            ' Rx is already 2 in the last model, so the driver sends no duplicate event.
            stack.ExecuteCommand("ANT_2")
            Check(output, passed, failed, "ANT_2 again sends nothing", stack.Emulator.Received.Count = index, "")

            ' Mask 8 is antenna 4, outside SelectableMask 7; index is not moved, so the count must
            ' still equal its value from before the repeated ANT_2.
            stack.ExecuteCommand("ANT_8")
            Check(output, passed, failed, "disabled antenna 4 sends nothing", stack.Emulator.Received.Count = index, "")

            ' Mask 7 selects antennas 1, 2 and 3 together; this is also the selection cancel_bop
            ' later restores in the emulator.
            stack.ExecuteCommand("ANT_7")
            Check(output, passed, failed, "ALL selects 1+2+3", stack.Last.Rx = 7, "")

            index = stack.Emulator.Received.Count
            ' Event 9 with argument 0 makes the emulator load entry 35 from offset 8, so the
            ' readback reports BOP index 0.
            stack.ExecuteCommand("BOP_0")
            events = stack.EventsSince(index)
            Check(output, passed, failed, "BOP_0 sends set_bop(0)",
                  events.Count = 1 AndAlso H(events(0).Content) = "09 00" AndAlso
                  stack.Last.ActiveBopIndex() = 0, "")
            index = stack.Emulator.Received.Count
            stack.ExecuteCommand("BOP_0")
            Check(output, passed, failed, "BOP_0 again sends nothing", stack.Emulator.Received.Count = index, "")

            ' index still points before the repeated BOP_0, which sent nothing, so the only new
            ' event is cancel_bop (08); the emulator restores the last plain selection 7, leaving
            ' no BOP active.
            stack.ExecuteCommand("BOP_OFF")
            events = stack.EventsSince(index)
            Check(output, passed, failed, "BOP_OFF sends cancel_bop",
                  events.Count = 1 AndAlso H(events(0).Content) = "08" AndAlso
                  stack.Last.ActiveBopIndex() = -1, "")
            index = stack.Emulator.Received.Count
            stack.ExecuteCommand("BOP_OFF")
            ' Only two BOP entries exist, so index 5 is out of range and sends nothing.
            stack.ExecuteCommand("BOP_5")
            Check(output, passed, failed, "BOP_OFF without BOP and BOP_5 send nothing", stack.Emulator.Received.Count = index, "")

            ' AUX_3 names antenna 3, sent as mask 4; the emulator removes it from RX, 7 And Not 4
            ' = 3, which the check sees as Rx And 4 = 0.
            stack.ExecuteCommand("AUX_3")
            events = stack.EventsSince(index)
            Check(output, passed, failed, "AUX_3 sends set_aux(4)",
                  events.Count = 1 AndAlso H(events(0).Content) = "0C 04" AndAlso
                  stack.Last.AuxMask = 4 AndAlso (stack.Last.Rx And 4) = 0, "")
            index = stack.Emulator.Received.Count
            ' Antenna 3 (mask 4) is on AUX, so the driver refuses the selection without sending
            ' anything.
            stack.ExecuteCommand("ANT_4")
            Check(output, passed, failed, "antenna on AUX cannot be selected", stack.Emulator.Received.Count = index, "")
            ' index still predates the refused ANT_4, so exactly one event means only cancel_aux
            ' went out; the emulator then keeps just the split bit.
            stack.ExecuteCommand("AUX_OFF")
            Check(output, passed, failed, "AUX_OFF sends cancel_aux",
                  stack.EventsSince(index).Count = 1 AndAlso stack.Last.AuxMask = 0, "")

            index = stack.Emulator.Received.Count
            ' Event 6 sets bit 0x80 of the emulator's AUX byte, which the readback reports as
            ' Split.
            stack.ExecuteCommand("SPLIT_ON")
            Check(output, passed, failed, "SPLIT_ON sends set_tr_split",
                  stack.EventsSince(index).Count = 1 AndAlso
                  H(stack.EventsSince(index)(0).Content) = "06" AndAlso stack.Last.Split, "")
            index = stack.Emulator.Received.Count
            stack.ExecuteCommand("SPLIT_ON")
            Check(output, passed, failed, "SPLIT_ON again sends nothing", stack.Emulator.Received.Count = index, "")
            ' index predates the ignored second SPLIT_ON, so the first event since then must be
            ' cancel_tr_split (05).
            stack.ExecuteCommand("SPLIT_OFF")
            Check(output, passed, failed, "SPLIT_OFF sends cancel_tr_split",
                  H(stack.EventsSince(index)(0).Content) = "05" AndAlso Not stack.Last.Split, "")

            ' Unknown command names must produce no frame at all.
            stack.ExecuteCommand("RESET")
            stack.ExecuteCommand("ANT_X")
            ' Version, config read, status and stack event are the only command bytes any step of
            ' this session may have produced.
            Dim readQueries As New HashSet(Of Byte)(New Byte() {&HD3, &HD0, &HD6, &HD5})
            Check(output, passed, failed, "only read queries and stack events were sent",
                  stack.Emulator.Received.All(Function(p) readQueries.Contains(p.Command)), "")
            ' No stack event with a code of 0x10 or above may appear anywhere in the session.
            Check(output, passed, failed, "no RS-232 PTT/INH enable events",
                  Not stack.Emulator.Received.Any(Function(p) p.Command = &HD5S AndAlso p.Content(0) >= &H10), "")
        End Sub

        Private Sub RunPttHold(output As System.Text.StringBuilder,
                    ByRef passed As Integer, ByRef failed As Integer)
            Dim stack As New FakeStackMax()
            stack.PollOnce()
            ' PTT is switched on inside the emulator only; the driver learns of it from the flags
            ' byte of the next status read.
            stack.Emulator.Ptt = True
            stack.PollOnce()
            Check(output, passed, failed, "PTT shown from the readback",
                  stack.Last.Ptt AndAlso Not stack.Last.Pending, "")
            ' Split is off, so the emulator holds the set_antennas mask in _pendingRx; RX stays 1
            ' and flag bit 1 reports the held change.
            stack.ExecuteCommand("ANT_2")
            Check(output, passed, failed, "change during PTT is held: RX unchanged, pending set",
                  stack.Last.Rx = 1 AndAlso stack.Last.Pending, "")
            ' Releasing PTT applies the held mask to RX and, without split, to TX, then clears
            ' both held values.
            stack.Emulator.ReleasePtt()
            stack.PollOnce()
            Check(output, passed, failed, "after PTT the held change shows",
                  stack.Last.Rx = 2 AndAlso Not stack.Last.Pending AndAlso Not stack.Last.Ptt, "")
        End Sub

        Private Sub RunMemories(output As System.Text.StringBuilder,
                    ByRef passed As Integer, ByRef failed As Integer)
            Dim stack As New FakeStackMax()
            stack.PollOnce()
            ' Memories sit at offset 160, four bytes each: AUX at +0, RX at +2, TX at +3.
            Dim index As Integer = stack.Emulator.Received.Count

            'Memory 1 matches the live state, so only the memory is read and
            'no retrieve_status is sent
            stack.ExecuteCommand("MEM_1")
            ' One D0 frame and no D5 means the driver compared the stored memory with the live
            ' state and skipped retrieve_status.
            Check(output, passed, failed, "MEM_1 equal to the live state: memory read, no event",
                  stack.EventsSince(index).Count = 0 AndAlso
                  stack.SentSince(index).Count = 1 AndAlso stack.SentSince(index)(0).Command = &HD0S, "")

            'memory 2 differs and carries an antenna selection
            index = stack.Emulator.Received.Count
            ' Argument 1 selects memory 2: the emulator reads from 160 + 1 * 4 = 164, giving RX 7.
            stack.ExecuteCommand("MEM_2")
            Dim events As List(Of MicroHamPacket) = stack.EventsSince(index)
            Check(output, passed, failed, "MEM_2 sends retrieve_status(1)",
                  events.Count = 1 AndAlso H(events(0).Content) = "02 01" AndAlso stack.Last.Rx = 7, "")

            'memory 5 is unlabelled and therefore inactive
            index = stack.Emulator.Received.Count
            stack.ExecuteCommand("MEM_5")
            Check(output, passed, failed, "MEM_5 sends nothing", stack.Emulator.Received.Count = index, "")
        End Sub

        'Two unanswered status reads keep the link, the third shows it as
        'down; commands are dropped during the outage and the controller is
        'identified again once it answers.
        Private Sub RunLinkLoss(output As System.Text.StringBuilder,
                    ByRef passed As Integer, ByRef failed As Integer)
            Dim stack As New FakeStackMax()
            stack.PollOnce()
            ' A silent emulator still records incoming frames but queues no answer, so
            ' ReceiveBytes returns Nothing as if the port had timed out.
            stack.Emulator.Silent = True
            stack.PollOnce()
            stack.PollOnce()
            Check(output, passed, failed, "two missed polls keep the link", stack.Last.LinkUp, "")
            stack.PollOnce()
            Check(output, passed, failed, "three missed polls: not answering",
                  Not stack.Last.LinkUp AndAlso stack.Last.Fault.StartsWith("Not answering"), stack.Last.Fault)
            Dim index As Integer = stack.Emulator.Received.Count
            ' The last model shows the link down, so ANT_2 must add no frame.
            stack.ExecuteCommand("ANT_2")
            Check(output, passed, failed, "commands are dropped while the link is down",
                  stack.Emulator.Received.Count = index, "")
            stack.Emulator.Silent = False
            ' The dropped command added nothing, so everything sent since index must be exactly
            ' the identification sequence of this one poll.
            stack.PollOnce()
            Dim sequence As String = String.Join(" ", stack.SentSince(index).Select(Function(p) p.Command.ToString("X2")))
            Check(output, passed, failed, "controller back: identified again",
                  sequence = "D3 D0 D0 D6" AndAlso stack.Last.LinkUp AndAlso stack.Last.Fault = "", sequence)
        End Sub

        'Wrong devices raise a clear fault message and the driver does not
        'operate them. The band decoder variant is recognized by the product
        'type in the get version answer.
        Private Sub RunWrongDevices(output As System.Text.StringBuilder,
                    ByRef passed As Integer, ByRef failed As Integer)
            Dim stack As New FakeStackMax()
            ' In bootloader mode the emulator answers every frame with command AE and no content.
            stack.Emulator.Bootloader = True
            stack.PollOnce()
            Check(output, passed, failed, "bootloader: firmware missing",
                  Not stack.Last.LinkUp AndAlso stack.Last.Fault.StartsWith("Firmware missing"), stack.Last?.Fault)
            ' A second poll checks that the driver keeps retrying only the version query and never
            ' reads config or status.
            stack.PollOnce()
            Check(output, passed, failed, "bootloader: only get version is sent",
                  stack.Emulator.Received.All(Function(p) p.Command = &HD3S), "")

            Dim decoder As New FakeStackMax()
            ' The default product type 2 is accepted as a stack controller; type 1 in the version
            ' answer makes the driver refuse the unit.
            decoder.Emulator.ProductType = &H1
            decoder.PollOnce()
            Check(output, passed, failed, "band decoder is refused",
                  Not decoder.Last.LinkUp AndAlso decoder.Last.Fault.Contains("BAND DECODER") AndAlso
                  decoder.Emulator.Received.All(Function(p) p.Command = &HD3S), decoder.Last?.Fault)
        End Sub

#Region "Device simulator"

        'Simulator of the MicroHam stack micros. Frames that have arrived are
        'decoded with the driver's own reader, answers come byte by byte
        'through the terminal backend. A change during PTT is held until PTT
        'ends, retrieve_status loads the stored AUX, RX and TX states of a
        'memory, set_bop(n) selects the stored BOP entry n, cancel_bop
        'restores the last plain selection.
        Private NotInheritable Class StackMaxEmulator

            ''' <summary>
            ''' A 256-byte memory image: config reads copy straight from it, and retrieve_status and
            ''' set_bop take their memories and BOP entries from it.
            ''' </summary>
            Public ReadOnly Eeprom(255) As Byte
            ''' <summary>
            ''' Sent twice in the version answer; 2 is accepted by the session tests, 1 is tested as
            ''' a band decoder.
            ''' </summary>
            Public ProductType As Byte = 2
            Public Bootloader As Boolean = False
            Public Silent As Boolean = False
            ''' <summary>
            ''' Bit 0x80 is the split flag and the low four bits are the antennas on AUX, as
            ''' HandleEvent uses them.
            ''' </summary>
            Public Aux As Integer = 0     'AUX mask and split flag
            ''' <summary>
            ''' RX and TX are antenna bit masks, bit 0 for antenna 1.
            ''' </summary>
            Public Rx As Integer = 1      'live states
            Public Tx As Integer = 1
            Public Ptt As Boolean = False
            ''' <summary>
            ''' Every frame parsed from the driver, in arrival order, even while Silent; the tests
            ''' slice it by index.
            ''' </summary>
            Public ReadOnly Received As New List(Of MicroHamPacket)

            ''' <summary>
            ''' Kept apart from the driver's reader, so the driver's output is parsed by its own
            ''' reader instance.
            ''' </summary>
            Private ReadOnly _reader As New ClassMicroHamFrameReader()
            ''' <summary>
            ''' Answer bytes waiting for the driver's next ReceiveBytes.
            ''' </summary>
            Private ReadOnly _out As New Queue(Of Byte)()
            ''' <summary>
            ''' -1 means nothing is held; ReleasePtt applies a held mask.
            ''' </summary>
            Private _pendingRx As Integer = -1      'change held back by PTT/INH
            Private _pendingTx As Integer = -1
            ''' <summary>
            ''' Set by set_antennas and ReleasePtt and restored by cancel_bop; set_bop leaves it
            ''' alone, so cancel_bop returns to the selection made before the BOP.
            ''' </summary>
            Private _lastPlainRx As Integer = 1

            Public Sub New()
                Eeprom(0) = 1       'stack type 1
                Eeprom(1) = 7       'antennas 1, 2 and 3
                Eeprom(2) = 26      'inhibit time
                Eeprom(4) = 14
                Eeprom(6) = 7       'split and memory mode enabled
                Eeprom(7) = 2
                Eeprom(8) = 35      'BOP list
                Eeprom(9) = 38
                ' Four five-character labels fill 20 bytes: 12 to 31 for antennas, 32 to 51 for
                ' memories.
                PutText(12, "TOP  MID  BOT  ALL  ")   'antenna labels
                PutText(32, "RUN  S&P  DX   LOW  ")   'memory labels
                'Memory 1 matches the power on state, memory 2 selects every
                'antenna
                Eeprom(160) = 0     'memory 1 AUX
                Eeprom(161) = 0
                Eeprom(162) = 1     'memory 1 RX
                Eeprom(163) = 1     'memory 1 TX
                Eeprom(164) = 0     'memory 2 AUX
                Eeprom(165) = 0
                Eeprom(166) = 7     'memory 2 RX
                Eeprom(167) = 7     'memory 2 TX
            End Sub

            ''' <summary>
            ''' One byte per character; the label strings are ASCII, so each AscW value fits a byte.
            ''' </summary>
            Private Sub PutText(address As Integer, text As String)
                For i As Integer = 0 To text.Length - 1
                    Eeprom(address + i) = CByte(AscW(text(i)))
                Next
            End Sub

            Public ReadOnly Property Flags As Integer
                Get
                    ' Flags byte of the status answer: 4 while PTT is on, 1 while a change is
                    ' held, 5 for both.
                    Return (If(Ptt, 4, 0)) Or (If(_pendingRx >= 0 OrElse _pendingTx >= 0, 1, 0))
                End Get
            End Property

            ''' <summary>
            ''' Called synchronously from the driver's SendBytes, so any answer is already queued
            ''' when the driver next reads.
            ''' </summary>
            Public Sub FromPc(data As Byte())
                For Each p As MicroHamPacket In _reader.Push(data, data.Length)
                    Received.Add(p)
                    ' Silent keeps the recording but suppresses every answer, which the link-loss
                    ' test relies on.
                    If Not Silent Then Answer(p)
                Next
            End Sub

            ''' <summary>
            ''' Hands over all queued bytes at once and empties the queue; Nothing when empty, so
            ''' the driver sees no data.
            ''' </summary>
            Public Function ToPc() As Byte()
                If _out.Count = 0 Then Return Nothing
                Dim result As Byte() = _out.ToArray()
                _out.Clear()
                Return result
            End Function

            ''' <summary>
            ''' Drops unread answers on behalf of the driver's DiscardInput.
            ''' </summary>
            Public Sub ClearOutput()
                _out.Clear()
            End Sub

            ''' <summary>
            ''' Answers use the driver's own packet builder, so escaping and checksums match what
            ''' the driver's reader expects.
            ''' </summary>
            Private Sub Send(command As Byte, content As Byte())
                Dim frame As Byte() = ClassMicroHamDeviceProtocol.BuildPacket(command, content)
                For Each b As Byte In frame
                    _out.Enqueue(b)
                Next
            End Sub

            Private Sub Answer(p As MicroHamPacket)
                ' Checked before the command switch, so in bootloader mode even get version gets
                ' only the AE reply.
                If Bootloader Then
                    Send(&HAES, Nothing)        'bootloader missing
                    Return
                End If
                Select Case p.Command
                    Case &HD3S
                        'version answer with the product type
                        Send(&HB3S, {CByte(0), CByte(3), ProductType, CByte(2), CByte(1),
                                     CByte(&H34), CByte(&H12), CByte(255), ProductType, CByte(1), CByte(1), CByte(7), CByte(2)})
                    Case &HD0S
                        ' The address arrives little-endian in the first two content bytes and the
                        ' count in the third, as in the D0 vector test.
                        Dim addr As Integer = p.Content(0) Or (CInt(p.Content(1)) << 8)
                        Dim length As Integer = p.Content(2)
                        ' data(length + 1) gives length + 2 bytes: the echoed address followed by
                        ' the requested bytes.
                        Dim data(length + 1) As Byte
                        data(0) = p.Content(0)
                        data(1) = p.Content(1)
                        Array.Copy(Eeprom, addr, data, 2, length)
                        Send(&HB0S, data)
                    Case &HD6S
                        'stack status answer: AUX, RX, TX and flags
                        Send(&HB6S, {CByte(Aux), CByte(0), CByte(Rx), CByte(Tx), CByte(Flags), CByte(0), CByte(0), CByte(0)})
                    Case &HD5S
                        ' The event is applied before the B5 acknowledge is queued, so a status
                        ' read right after it already sees the new state.
                        HandleEvent(p.Content)
                        Send(&HB5S, Nothing)
                    Case Else
                        ' Any other command gets BE with no content.
                        Send(&HBES, Nothing)
                End Select
            End Sub

            Private Sub HandleEvent(c As Byte())
                Select Case c(0)
                    Case 2      'retrieve_status
                        ' Memory n (0 to 3) starts at 160 + n * 4; And 3 keeps the argument within
                        ' the four stored memories.
                        Dim p As Integer = 160 + (c(1) And 3) * 4
                        Aux = Eeprom(p)
                        Rx = Eeprom(p + 2)
                        Tx = Eeprom(p + 3)
                    Case 3      'set_antennas: blocked with PTT/INH
                        ' Keeps only requested antennas that are enabled in Eeprom(1) and not on
                        ' AUX; e.g. request 4 while AUX holds 4 gives 0, and the event is ignored.
                        Dim v As Integer = (c(1) And Eeprom(1)) And (Not (Aux And &HF))
                        If v = 0 Then Return
                        If Ptt Then
                            ' With split on, a held change goes to TX, otherwise to RX; Flags
                            ' reports it until ReleasePtt.
                            If (Aux And &H80) <> 0 Then _pendingTx = v Else _pendingRx = v
                        Else
                            Rx = v
                            _lastPlainRx = v
                            ' Without split, TX follows RX.
                            If (Aux And &H80) = 0 Then Tx = v
                        End If
                    Case 5      'cancel_tr_split
                        Aux = Aux And &H7F
                    Case 6      'set_tr_split
                        Aux = Aux Or &H80I
                    Case 8      'cancel_bop: previous antennas again
                        Rx = _lastPlainRx
                        Tx = Rx
                    Case 9      'set_bop(n)
                        ' Argument n indexes the BOP list from offset 8, so set_bop(0) gives 35.
                        Rx = Eeprom(8 + c(1))
                        Tx = Rx
                    Case 11     'cancel_aux
                        ' Keeps only the split bit, clearing every AUX antenna.
                        Aux = Aux And &H80
                    Case 12     'set_aux
                        ' E.g. set_aux(4) with RX 7 gives AUX 4 and RX 3; if RX becomes empty it
                        ' falls back to antenna 2 when AUX holds antenna 1, otherwise to antenna
                        ' 1.
                        Aux = (Aux And &H80) Or (c(1) And &HF)
                        Rx = Rx And (Not c(1)) And &HF
                        If Rx = 0 Then Rx = If(c(1) = 1, 2I, 1I)
                End Select
            End Sub

            ''' <summary>
            ''' Applies held changes as set_antennas would have without PTT, then clears both so
            ''' Flags drops the pending bit.
            ''' </summary>
            Public Sub ReleasePtt()
                Ptt = False
                If _pendingRx >= 0 Then
                    Rx = _pendingRx
                    _lastPlainRx = _pendingRx
                    If (Aux And &H80) = 0 Then Tx = _pendingRx
                End If
                If _pendingTx >= 0 Then Tx = _pendingTx
                _pendingRx = -1
                _pendingTx = -1
            End Sub

        End Class

        'Driver whose terminal backend is the simulator. Timers are not used,
        'the tests drive the poll loop, the reader and the decoder with the
        'generated answers.
        Private NotInheritable Class FakeStackMax
            Inherits ClassAuxDevMicroHamStackMax

            ''' <summary>
            ''' Created with each fake, so every test starts from the emulator's power-on state.
            ''' </summary>
            Public ReadOnly Emulator As New StackMaxEmulator()
            Public ReadOnly Models As New List(Of AuxStackModel)
            Public ReadOnly Log As New List(Of String)

            Public Sub New()
                ' The COM port is never opened here, because the I/O overrides below route every
                ' byte to the emulator.
                MyBase.New(New StackMaxConfig() With {.Enabled = True, .ComPort = "COM99", .Name = "20m"})
                ' Slot 22 is what shows up as STACK_22 in the model IDs checked above.
                SetSlot(22)
                ' Every model the driver raises is kept, so Last reflects the newest readback.
                AddHandler StackModelUpdated, Sub(sender, model) Models.Add(model)
                AddHandler DebugMessageRaised, Sub(message As String) Log.Add(message)
            End Sub

            Protected Overrides Sub SendBytes(data As Byte())
                Emulator.FromPc(data)
            End Sub

            ''' <summary>
            ''' The wait time is ignored: answers are already queued when the driver reads, and an
            ''' empty queue yields Nothing at once.
            ''' </summary>
            Protected Overrides Function ReceiveBytes(maxWaitMs As Integer) As Byte()
                Return Emulator.ToPc()
            End Function

            Protected Overrides Sub DiscardInput()
                Emulator.ClearOutput()
            End Sub

            Public ReadOnly Property Last As AuxStackModel
                Get
                    ' Nothing until the driver has raised its first model.
                    Return If(Models.Count = 0, Nothing, Models(Models.Count - 1))
                End Get
            End Property

            ''' <summary>
            ''' All frames received from index on, reads and events alike.
            ''' </summary>
            Public Function SentSince(index As Integer) As List(Of MicroHamPacket)
                Return Emulator.Received.Skip(index).ToList()
            End Function

            ''' <summary>
            ''' Only stack events (D5), for checks on what the driver commanded.
            ''' </summary>
            Public Function EventsSince(index As Integer) As List(Of MicroHamPacket)
                Return Emulator.Received.Skip(index).Where(Function(p) p.Command = &HD5S).ToList()
            End Function

        End Class
#End Region

    End Module
End Namespace
