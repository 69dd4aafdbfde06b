' Runs a self-check of the ACOM amplifier protocol helpers and returns the results as a text
' report. It tests two protocols: a binary S-series protocol with checksummed frames, and a 2000A
' protocol that carries values as ASCII nibble characters in zero- or CR-terminated units. Each
' group receives the same StringBuilder and the two ByRef counters. Each group appends a heading
' and one PASS or FAIL line per check through Assert. Local builders create the expected wire
' bytes so that encoders, decoders, stream readers and the segment table are compared against
' fixed numbers.
Namespace CW1
Public Module TestAcomProtocol
    '''<summary>Runs every ACOM-protocol test and returns the report.</summary>
    Public Function RunTests() As String
        Dim output As New System.Text.StringBuilder
        Dim passed As Integer
        Dim failed As Integer

        ' The groups share nothing but the output and the two counters, so their order only
        ' affects the order of the report.
        RunSeriesFrameTests(output, passed, failed)
        RunSeriesDecodeTests(output, passed, failed)
        RunSeriesReaderTests(output, passed, failed)
        Run2000AFrameTests(output, passed, failed)
        Run2000AReaderTests(output, passed, failed)
        Run2000ADecodeTests(output, passed, failed)
        Run2000ASegmentTests(output, passed, failed)

        ' The summary is inserted at position 0 after every group has run, so it shows the final
        ' totals at the top of the report.
        output.Insert(0, $"AcomProtocol tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
        Return output.ToString()
    End Function

#Region "=== S-series: frames and checksums ==="

    Private Sub RunSeriesFrameTests(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== S-series: frames and checksums ==")

        ' S-series frames read 0x55, message id, total length, payload, checksum byte. The bytes
        ' sum to zero modulo 256, for example 85 + 1 + 4 + 166 = 256.
        Assert(output, passed, failed, "wrong-frame reply is 55 01 04 A6 (ACOM example)", SameBytes(ClassAcomSProtocol.BuildFrame(1, Nothing), 85, 1, 4, 166))
        ' The length byte counts the whole frame: 4 with no payload, 8 with the 4-byte command
        ' payloads below, and 5 for the 1-byte ack.
        Assert(output, passed, failed, "telemetry off is 55 91 04 16", SameBytes(ClassAcomSProtocol.BuildTelemetryOff(), 85, 145, 4, 22))
        Assert(output, passed, failed, "telemetry on is 55 92 04 15", SameBytes(ClassAcomSProtocol.BuildTelemetryOn(), 85, 146, 4, 21))
        Assert(output, passed, failed, "operate matches N0CALL 55 81 08 02 00 06 00 1A", SameBytes(ClassAcomSProtocol.BuildOperate(), 85, 129, 8, 2, 0, 6, 0, 26))
        Assert(output, passed, failed, "standby matches N0CALL 55 81 08 02 00 05 00 1B", SameBytes(ClassAcomSProtocol.BuildStandby(), 85, 129, 8, 2, 0, 5, 0, 27))
        Assert(output, passed, failed, "power off matches N0CALL 55 81 08 02 00 0A 00 16", SameBytes(ClassAcomSProtocol.BuildPowerOff(), 85, 129, 8, 2, 0, 10, 0, 22))
        Assert(output, passed, failed, "ATAC is mode 08", SameBytes(ClassAcomSProtocol.BuildAtac(), 85, 129, 8, 2, 0, 8, 0, 24))
        ' 85 + 134 + 5 + 39 + 249 = 512, which is again zero modulo 256.
        Assert(output, passed, failed, "ack of 0x27 is 55 86 05 27 F9", SameBytes(ClassAcomSProtocol.BuildAck(39), 85, 134, 5, 39, 249))
        ' Frame index 3 holds the command word 0x09, index 4 the antenna and index 5 the band. The
        ' checksum 0x11 brings the sum to 256.
        Assert(output, passed, failed, "antenna 3 band 5: antenna in the high byte, band in the low byte", SameBytes(ClassAcomSProtocol.BuildAntennaBand(3, 5), 85, 129, 8, 9, 3, 5, 0, 17))
        Assert(output, passed, failed, "next band uses 0x80", ClassAcomSProtocol.BuildAntennaBand(1, 128)(5) = 128)
        Assert(output, passed, failed, "request message 0x16 puts the id in the low byte", SameBytes(ClassAcomSProtocol.BuildRequestMessage(22), 85, 129, 8, 1, 0, 22, 0, 11))
        ' The length argument 8 covers the whole 8-byte command frame.
        Assert(output, passed, failed, "every built frame sums to zero", ClassAcomSProtocol.IsChecksumValid(ClassAcomSProtocol.BuildClearSoftFaults(), 0, 8))
        Assert(output, passed, failed, "antenna 0 is rejected", Throws(Sub() ClassAcomSProtocol.BuildAntennaBand(0, 5)))
        Assert(output, passed, failed, "band 11 is rejected", Throws(Sub() ClassAcomSProtocol.BuildAntennaBand(1, 11)))
        Assert(output, passed, failed, "service mode is never built", Throws(Sub() ClassAcomSProtocol.BuildModeChange(4)))
        ' 47 is 0x2F, the telemetry id. 39 is 0x27 (antenna/band) and 33 is 0x21 (error bits).
        Assert(output, passed, failed, "telemetry needs no ack", Not ClassAcomSProtocol.RequiresAck(47))
        Assert(output, passed, failed, "antenna/band and error messages need an ack", ClassAcomSProtocol.RequiresAck(39) AndAlso ClassAcomSProtocol.RequiresAck(33))
    End Sub

    Private Sub RunSeriesDecodeTests(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== S-series: decoding ==")

        Dim telemetry As AcomSTelemetry = Nothing
        ' Builds the default telemetry frame: no error, and forward power 0x03E8 = 1000 W.
        Dim decodeOk As Boolean = ClassAcomSProtocol.TryDecodeTelemetry(BuildTelemetryFrame(errorCode:=&HFF, forwardLow:=&HE8), telemetry)
        Assert(output, passed, failed, "hand-built 0x2F decodes", decodeOk)
        If decodeOk Then
            Assert(output, passed, failed, "mode 0x70 is transmit, operate, not standby",
                telemetry.IsTransmitting AndAlso telemetry.IsOperate AndAlso Not telemetry.IsStandby AndAlso telemetry.ModeName = "TRANSMIT")
            Assert(output, passed, failed, "flags1 bit 4 = on by RS-232", telemetry.PoweredOnByRs232)
            Assert(output, passed, failed, "DC power 4000 -> 400.0 W", Math.Abs(telemetry.DcPowerW - 400.0) < 0.001)
            ' The raw value 314 comes from BuildTelemetryFrame, and subtracting the model offset
            ' gives degrees C.
            Assert(output, passed, failed, "1200S temperature 314 - 281 = 33 C", telemetry.TemperatureRaw - ClassAcomSProtocol.TemperatureOffset("1200S") = 33)
            Assert(output, passed, failed, "drive 200 -> 20.0 W", Math.Abs(telemetry.DrivePowerW - 20.0) < 0.001)
            Assert(output, passed, failed, "forward 1000 W, reflected 25 W", telemetry.ForwardPowerW = 1000 AndAlso telemetry.ReflectedPowerW = 25)
            Assert(output, passed, failed, "SWR 150 -> 1.50", Math.Abs(telemetry.Swr - 1.5) < 0.0001)
            Assert(output, passed, failed, "HV 500 -> 50.0 V, ID 30000 mA -> 30.0 A", Math.Abs(telemetry.HvVolts - 50.0) < 0.001 AndAlso Math.Abs(telemetry.DrainCurrentA - 30.0) < 0.001)
            Assert(output, passed, failed, "frequency 14100 kHz", telemetry.FrequencyKhz = 14100)
            ' Error byte 0xFF decodes as -1, meaning no error.
            Assert(output, passed, failed, "error 0xFF = none", telemetry.ErrorCode = -1)
            ' byte 69 = &H25 -> fan 2, LPF 0x05 = 20 m
            Assert(output, passed, failed, "byte 69 0x25: fan 2, LPF 5 = 20 m", telemetry.FanSpeed = 2 AndAlso telemetry.LpfChannel = 5 AndAlso ClassAcomSProtocol.LpfBandLabel(telemetry.LpfChannel) = "20")
        End If

        Dim with9 As AcomSTelemetry = Nothing
        Assert(output, passed, failed, "error code 0x0D decodes as PA LOAD SWR TOO HIGH",
            ClassAcomSProtocol.TryDecodeTelemetry(BuildTelemetryFrame(errorCode:=&HD, forwardLow:=&HE8), with9) AndAlso
            with9.ErrorCode = &HD AndAlso ClassAcomSProtocol.ErrorText(with9.ErrorCode) = "PA LOAD SWR TOO HIGH")

        ' Frame index 22 is payload index 19, the low byte of forward power. Flipping one bit
        ' there must make the frame sum non-zero.
        Dim damaged() As Byte = BuildTelemetryFrame(errorCode:=&HFF, forwardLow:=&HE8)
        damaged(22) = CByte(damaged(22) Xor &H1)
        ' The earlier telemetry variable is reused. Only the False result matters here.
        Assert(output, passed, failed, "a flipped bit fails the checksum", Not ClassAcomSProtocol.TryDecodeTelemetry(damaged, telemetry))

        ' The payload reads antenna 2, antenna type 1, band 5, 4 segments, segment 1, then four
        ' little-endian kHz words: 176,54 = 0x36B0 = 14000; 142,56 = 0x388E = 14478; 20,55 =
        ' 0x3714 = 14100; 120,55 = 0x3778 = 14200.
        Dim msg() As Byte = ClassAcomSProtocol.BuildFrame(39, {2, 1, 5, 4, 1, 176, 54, 142, 56, 20, 55, 120, 55})
        Dim band As AcomSAntennaBand = Nothing
        Assert(output, passed, failed, "0x27 decodes antenna 2, band 5, segment 1 of 4",
            ClassAcomSProtocol.TryDecodeAntennaBand(msg, band) AndAlso
            band.Antenna = 2 AndAlso band.AntennaType = 1 AndAlso band.Band = 5 AndAlso
            band.SegmentCount = 4 AndAlso band.Segment = 1)
        Assert(output, passed, failed, "0x27 edges 14000-14478, segment 14100-14200 kHz",
            band IsNot Nothing AndAlso band.BandLowKhz = 14000 AndAlso band.BandHighKhz = 14478 AndAlso
            band.SegmentLowKhz = 14100 AndAlso band.SegmentHighKhz = 14200)

        ' The payload has 20 zero bytes with two bits set. The expected codes fit code = 8 ×
        ' payload index + bit number: 1 × 8 + 5 = 13 = 0x0D and 14 × 8 + 0 = 112 = 0x70.
        Dim errPayload(19) As Byte
        errPayload(1) = &H20
        errPayload(14) = &H1
        Dim errorCodes As List(Of Integer) = ClassAcomSProtocol.DecodeErrorBits(ClassAcomSProtocol.BuildFrame(33, errPayload))
        ' The expected order is ascending code order.
        Assert(output, passed, failed, "0x21 bits decode to codes 0x0D and 0x70", errorCodes.Count = 2 AndAlso errorCodes(0) = &HD AndAlso errorCodes(1) = &H70)
        Assert(output, passed, failed, "unknown error code gets a hex label", ClassAcomSProtocol.ErrorText(&H14) = "ERROR 0x14")
        ' "2020s" is written in lower case, so the lookup is expected to ignore case. "1400S" has
        ' no entry and is expected to fall back to 273.
        Assert(output, passed, failed, "temperature offsets 600S 273, 2020S 282, unknown 273",
            ClassAcomSProtocol.TemperatureOffset("600S") = 273 AndAlso ClassAcomSProtocol.TemperatureOffset("2020s") = 282 AndAlso
            ClassAcomSProtocol.TemperatureOffset("1400S") = 273)
        Assert(output, passed, failed, "LPF labels 3 = 40/60, 11 = 4, 12 = none",
            ClassAcomSProtocol.LpfBandLabel(3) = "40/60" AndAlso ClassAcomSProtocol.LpfBandLabel(11) = "4" AndAlso ClassAcomSProtocol.LpfBandLabel(12) = "")
    End Sub

    Private Sub RunSeriesReaderTests(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== S-series: stream reassembly ==")

        ' The frame is 72 bytes: 4 bytes of framing plus 68 bytes of payload.
        Dim telemetryFrame() As Byte = BuildTelemetryFrame(errorCode:=&HFF, forwardLow:=&HE8)
        Dim wrongFrameReply() As Byte = ClassAcomSProtocol.BuildFrame(1, Nothing)

        Dim reader As New ClassAcomSFrameReader
        ' The three leading bytes come before any 0x55, so the reader must drop them before it
        ' finds the telemetry frame.
        Dim buffer() As Byte = Concatenate(New Byte() {0, &H12, &H34}, telemetryFrame, wrongFrameReply)
        Dim frames As List(Of Byte()) = reader.Push(buffer, buffer.Length)
        Assert(output, passed, failed, "garbage, telemetry, wrong-frame reply -> 2 frames",
            frames.Count = 2 AndAlso frames(0)(1) = &H2F AndAlso frames(1)(1) = &H1)
        Assert(output, passed, failed, "the 3 garbage bytes are counted", reader.DiscardedBytes = 3)

        reader = New ClassAcomSFrameReader
        ' The frame is delivered in slices of 10 + 40 + 22 = 72 bytes. The two partial pushes must
        ' return nothing, and the reader must keep the bytes between calls.
        Dim again As Integer = reader.Push(telemetryFrame.Take(10).ToArray, 10).Count
        again += reader.Push(telemetryFrame.Skip(10).Take(40).ToArray, 40).Count
        Dim last As List(Of Byte()) = reader.Push(telemetryFrame.Skip(50).ToArray, 22)
        Assert(output, passed, failed, "frame split over three reads arrives once, at the end",
            again = 0 AndAlso last.Count = 1 AndAlso last(0).Length = 72)

        reader = New ClassAcomSFrameReader
        Dim damaged() As Byte = BuildTelemetryFrame(errorCode:=&HFF, forwardLow:=&HE8)
        ' Frame index 30 is payload index 27, which BuildTelemetryFrame leaves at zero. Inverting
        ' it leaves the frame length intact but breaks the checksum.
        damaged(30) = CByte(damaged(30) Xor &HFF)
        buffer = Concatenate(damaged, wrongFrameReply)
        frames = reader.Push(buffer, buffer.Length)
        Assert(output, passed, failed, "bad checksum is dropped, the next frame survives",
            frames.Count = 1 AndAlso frames(0)(1) = &H1 AndAlso reader.ChecksumFailures = 1)

        reader = New ClassAcomSFrameReader
        ' The length byte 0x10 = 16 does not match the 72 bytes a 0x2F frame has. The reader must
        ' resynchronise on the 0x55 of the wrong-frame reply that follows.
        buffer = Concatenate(New Byte() {&H55, &H2F, &H10}, wrongFrameReply)
        frames = reader.Push(buffer, buffer.Length)
        Assert(output, passed, failed, "false start with the wrong length for 0x2F is skipped",
            frames.Count = 1 AndAlso frames(0)(1) = &H1)

        reader = New ClassAcomSFrameReader
        ' A low byte of 0x55 puts a start-byte value in the middle of the payload. Forward power
        ' becomes 0x0355 = 853 W.
        Dim steeringFrame() As Byte = BuildTelemetryFrame(errorCode:=&HFF, forwardLow:=&H55)
        frames = reader.Push(steeringFrame, steeringFrame.Length)
        Dim back As AcomSTelemetry = Nothing
        Assert(output, passed, failed, "a 0x55 data byte inside telemetry does not split the frame",
            frames.Count = 1 AndAlso ClassAcomSProtocol.TryDecodeTelemetry(frames(0), back) AndAlso back.ForwardPowerW = 853)
    End Sub

    ''' <summary>Builds a complete, checksum-correct 0x2F frame for the decoder tests.</summary>
    ''' <param name="errorCode">The error byte of the frame (255 for none).</param>
    ''' <param name="forwardLow">The low byte of the forward power element; the
    ''' high byte is always &H03.</param>
    Private Function BuildTelemetryFrame(errorCode As Integer, Optional ByVal forwardLow As Integer = &HE8) As Byte()
        ' Payload index n lands at frame index n + 3, after the 0x55, id and length bytes. The
        ' damage tests above use this offset when they pick frame bytes 22 and 30.
        Dim payload(67) As Byte              ' frame is 72 bytes total, 4 + 68 data
        payload(0) = &H70                    ' mode: TRANSMIT, operate, not standby
        payload(1) = &H10                    ' flags1: on by RS-232
        PutLittleEndian(payload, 5, 4000)    ' DC power generated
        PutLittleEndian(payload, 13, 314)    ' temperature raw, 1200S = 33 C
        PutLittleEndian(payload, 17, 200)    ' drive power
        ' 0x300 Or 0xE8 = 0x3E8 = 1000, and 0x300 Or 0x55 = 0x355 = 853.
        PutLittleEndian(payload, 19, &H300 Or forwardLow) ' forward power
        PutLittleEndian(payload, 21, 25)     ' reflected power
        PutLittleEndian(payload, 23, 150)    ' SWR 1.50
        PutLittleEndian(payload, 37, 500)    ' HV
        PutLittleEndian(payload, 41, 30000)  ' drain current
        PutLittleEndian(payload, 45, 14100)  ' frequency
        ' CByte raises an overflow for values above 255. The callers pass 0xFF or 0x0D.
        payload(63) = CByte(errorCode)       ' error byte
        payload(66) = &H25                   ' fan 2, LPF 0x05 = 20 m
        Return ClassAcomSProtocol.BuildFrame(&H2F, payload)
    End Function

    Private Sub PutLittleEndian(buffer() As Byte, offset As Integer, value As Integer)
        ' Low byte first. Only 16 bits are stored, and 30000 = 0x7530 is the largest value used.
        buffer(offset) = CByte(value And &HFF)
        buffer(offset + 1) = CByte((value >> 8) And &HFF)
    End Sub

#End Region

#Region "=== 2000A: addresses, numbers, frames ==="

    Private Sub Run2000AFrameTests(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== 2000A: addresses, numbers, frames ==")

        ' The expected addresses are 0x40 + group.
        Assert(output, passed, failed, "amplifier group 1 = 0x41, group 15 = 0x4F",
            ClassAcom2000AProtocol.AmplifierAddress(1) = &H41 AndAlso ClassAcom2000AProtocol.AmplifierAddress(15) = &H4F)
        Assert(output, passed, failed, "group 0 is rejected", Throws(Sub() ClassAcom2000AProtocol.AmplifierAddress(0)))
        Assert(output, passed, failed, "0x41 is an amplifier, 0x71 is not",
            ClassAcom2000AProtocol.IsAmplifierAddress(&H41) AndAlso Not ClassAcom2000AProtocol.IsAmplifierAddress(&H71))

        ' Each nibble becomes the character '0' + nibble, so 10 to 15 map to ':' through '?'. 165
        ' = 0xA5 gives ':' and '5', and 255 gives "??".
        Assert(output, passed, failed, "165 encodes as :5, 0 as 00, 255 as ??",
            ClassAcom2000AProtocol.EncodeByte(165) = ":5" AndAlso ClassAcom2000AProtocol.EncodeByte(0) = "00" AndAlso
            ClassAcom2000AProtocol.EncodeByte(255) = "??")
        ' 'A' (0x41) lies outside '0' to '?' (0x30 to 0x3F), so it is not a nibble digit.
        Assert(output, passed, failed, ":5 decodes as 165, a non-digit as -1",
            ClassAcom2000AProtocol.DecodeByte(Asc(":"c), Asc("5"c)) = 165 AndAlso
            ClassAcom2000AProtocol.DecodeByte(Asc("A"c), Asc("5"c)) = -1)

        ' Outgoing frames read destination (amplifier 0x41), source (PC 0x71), command characters,
        ' parameter characters, then a 0 terminator.
        Assert(output, passed, failed, "operate = 41 71 4F 00", SameBytes(ClassAcom2000AProtocol.BuildOperate(&H41, &H71), 65, 113, 79, 0))
        Assert(output, passed, failed, "standby = 41 71 53 00", SameBytes(ClassAcom2000AProtocol.BuildStandby(&H41, &H71), 65, 113, 83, 0))
        Assert(output, passed, failed, "power off = 41 71 30 00", SameBytes(ClassAcom2000AProtocol.BuildPowerOff(&H41, &H71), 65, 113, 48, 0))
        Assert(output, passed, failed, "status request = 41 71 57 37 00", SameBytes(ClassAcom2000AProtocol.BuildStatusRequest(&H41, &H71), 65, 113, 87, 55, 0))
        ' Segment 165 is sent as the nibble pair ':5' after the command "W2".
        Assert(output, passed, failed, "segment 165 = 41 71 57 32 3A 35 00", SameBytes(ClassAcom2000AProtocol.BuildSelectSegment(&H41, &H71, 165), 65, 113, 87, 50, 58, 53, 0))
        Assert(output, passed, failed, "antenna 3 = 41 71 57 33 33 00", SameBytes(ClassAcom2000AProtocol.BuildSelectAntenna(&H41, &H71, 3), 65, 113, 87, 51, 51, 0))
        Assert(output, passed, failed, "measure FWD-P + VSWR = 41 71 4D 69 7A 00", SameBytes(ClassAcom2000AProtocol.BuildStartMeasuring(&H41, &H71, "i"c, "z"c), 65, 113, 77, 105, 122, 0))
        Assert(output, passed, failed, "stop measuring = 41 71 4D 4D 00", SameBytes(ClassAcom2000AProtocol.BuildStopMeasuring(&H41, &H71), 65, 113, 77, 77, 0))
        ' The frame reads "W8", then segment 165 as ':5', then antenna 3 as a single digit.
        Assert(output, passed, failed, "DEF tuning segment 165 antenna 3 = 41 71 57 38 3A 35 33 00", SameBytes(ClassAcom2000AProtocol.BuildSetDefaultTuning(&H41, &H71, 165, 3), 65, 113, 87, 56, 58, 53, 51, 0))
        Assert(output, passed, failed, "clear frequency cell = 41 71 46 00", SameBytes(ClassAcom2000AProtocol.BuildClearFrequencyCell(&H41, &H71), 65, 113, 70, 0))
        Assert(output, passed, failed, "drive marker request = 41 71 50 00, start auto-tune = 41 71 51 00",
            SameBytes(ClassAcom2000AProtocol.BuildTuneMarkerRequest(&H41, &H71), 65, 113, 80, 0) AndAlso
            SameBytes(ClassAcom2000AProtocol.BuildStartAutoTune(&H41, &H71), 65, 113, 81, 0))

        Dim marker As Integer
        ' These replies run from amplifier 0x41 to PC 0x71 and are parsed without a terminator. A
        ' single marker character is one nibble, so '<' (0x3C) gives 12. Two characters are read
        ' as a byte, so '0','7' gives 7.
        Dim bHex As Boolean = ClassAcom2000AProtocol.TryDecodeTuneMarker(Acom2000AMessage.ParseFrame({&H71, &H41, &H50, &H37}, 4), marker) AndAlso marker = 7
        Dim bAcom As Boolean = ClassAcom2000AProtocol.TryDecodeTuneMarker(Acom2000AMessage.ParseFrame({&H71, &H41, &H50, &H3C}, 4), marker) AndAlso marker = 12
        Dim pair As Boolean = ClassAcom2000AProtocol.TryDecodeTuneMarker(Acom2000AMessage.ParseFrame({&H71, &H41, &H50, &H30, &H37}, 5), marker) AndAlso marker = 7
        Assert(output, passed, failed, "P marker: one character 7 and < (12) as ACOM writes it, nibble pair 07 too",
            bHex AndAlso bAcom AndAlso pair)

        ' Both measurement selectors must differ.
        Assert(output, passed, failed, "the same measurement twice is rejected", Throws(Sub() ClassAcom2000AProtocol.BuildStartMeasuring(&H41, &H71, "i"c, "i"c)))
        ' Segments run 0 to 249 and antennas are a single digit, so 250 and 10 lie out of range.
        Assert(output, passed, failed, "segment 250 and antenna 10 are rejected",
            Throws(Sub() ClassAcom2000AProtocol.BuildSelectSegment(&H41, &H71, 250)) AndAlso Throws(Sub() ClassAcom2000AProtocol.BuildSelectAntenna(&H41, &H71, 10)))

        Assert(output, passed, failed, "a CR inside a command is rejected", Throws(Sub() ClassAcom2000AProtocol.BuildFrame(&H41, &H71, "O" & Chr(13))))
    End Sub

    Private Sub Run2000AReaderTests(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== 2000A: stream splitting ==")

        ' The buffer holds a lone LED byte 0x88, a broadcast heartbeat FF 41 'L' 00, and a W1
        ' frame from 0x41 to 0x71. The W1 frame has LED byte 0xA2 embedded after the command,
        ' followed by five parameter characters and a terminator.
        Dim buffer() As Byte = {&H88, &HFF, &H41, &H4C, 0,
                                &H71, &H41, &H57, &H31, &HA2, &H3A, &H35, &H33, &H31, &H35, 0}
        Dim reader As New ClassAcom2000AFrameReader
        Dim messages As List(Of Acom2000AMessage) = reader.Push(buffer, buffer.Length)
        Assert(output, passed, failed, "4 units: FWD LED, L, RFL LED, W1",
            messages.Count = 4 AndAlso messages(0).Kind = Acom2000AMessageKind.ForwardLed AndAlso messages(0).LedLevel = 8 AndAlso
            messages(1).Command = "L" AndAlso messages(2).Kind = Acom2000AMessageKind.ReflectedLed AndAlso messages(2).LedLevel = 2 AndAlso
            messages(3).Command = "W1")
        ' The reader is expected to lift 0xA2 out as its own unit, so W1 keeps exactly its five
        ' parameter characters.
        Assert(output, passed, failed, "the LED byte did not end up inside W1",
            messages.Count = 4 AndAlso messages(3).Parameters.Length = 5)
        ' Destination 0xFF is broadcast, so the message counts as addressed to PC 0x71.
        Assert(output, passed, failed, "heartbeat is broadcast from the amplifier",
            messages.Count = 4 AndAlso messages(1).Destination = &HFF AndAlso messages(1).Source = &H41 AndAlso messages(1).IsAddressedTo(&H71))
        Assert(output, passed, failed, "a frame for PC 0x72 is not for 0x71",
            Not Acom2000AMessage.ParseFrame({&H72, &H41, &H4F}, 3).IsAddressedTo(&H71))

        Assert(output, passed, failed, "LED forward 8 = 1200 W, reflected 2 = 112.5 W",
            ClassAcom2000AProtocol.ForwardLedWatts(8) = 1200 AndAlso ClassAcom2000AProtocol.ReflectedLedWatts(2) = 112.5)
        ' Levels above full scale must not extrapolate: forward 20 and reflected 9 both give their
        ' maximum.
        Assert(output, passed, failed, "LED levels clamp at full scale",
            ClassAcom2000AProtocol.ForwardLedWatts(20) = 2400 AndAlso ClassAcom2000AProtocol.ReflectedLedWatts(9) = 450)

        reader = New ClassAcom2000AFrameReader
        ' The first push holds only the header and the command letter, with no terminator, so
        ' nothing may come out until the rest arrives.
        Dim first As Integer = reader.Push({&H71, &H41, &H57}, 3).Count
        Dim second As List(Of Acom2000AMessage) = reader.Push({&H31, &H3A, &H35, &H33, &H31, &H35, 0}, 7)
        Assert(output, passed, failed, "a frame split over two reads arrives once",
            first = 0 AndAlso second.Count = 1 AndAlso second(0).Command = "W1")

        reader = New ClassAcom2000AFrameReader
        ' The first unit ends at CR (0x0D). "MM" must parse as one two-letter command with no
        ' parameters, not as "M" with parameter 'M'.
        messages = reader.Push({&H71, &H41, &H4F, &HD, &H71, &H41, &H4D, &H4D, 0}, 9)
        Assert(output, passed, failed, "CR terminates too; MM is one two-character command",
            messages.Count = 2 AndAlso messages(0).Command = "O" AndAlso messages(1).Command = "MM" AndAlso messages(1).Parameters.Length = 0)

        reader = New ClassAcom2000AFrameReader
        ' 0x71 alone is too short to hold both addresses and counts as malformed. The empty unit
        ' between the two zeros must produce neither a message nor a malformed count.
        messages = reader.Push({&H71, 0, 0}, 3)
        Assert(output, passed, failed, "a 1-byte unit is malformed, an empty one is ignored",
            messages.Count = 0 AndAlso reader.MalformedFrames = 1)

        reader = New ClassAcom2000AFrameReader
        ' 300 bytes of 0x41 with no terminator overflow whatever the reader allows for one unit.
        Dim endless(299) As Byte
        For index = 0 To endless.Length - 1
            endless(index) = &H41
        Next
        reader.Push(endless, endless.Length)
        ' The leading 0 may end a leftover fragment of the run as its own message, so the check
        ' only needs the last message to be "O".
        messages = reader.Push({0, &H71, &H41, &H4F, 0}, 5)
        Assert(output, passed, failed, "an unterminated run is dropped and the next frame still parses",
            reader.DiscardedBytes > 0 AndAlso messages.Count >= 1 AndAlso messages(messages.Count - 1).Command = "O")
    End Sub

    Private Sub Run2000ADecodeTests(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== 2000A: decoding ==")

        Dim segmentInfo As Acom2000ASegmentInfo = Nothing
        ' ':5' = 0xA5 = 165. It is followed by the antenna digit 3, the user-tuned flag 1 and band
        ' 5.
        Assert(output, passed, failed, "W1 :5 3 1 5 -> segment 165, antenna 3, USR, band 20 m",
            ClassAcom2000AProtocol.TryDecodeSegmentInfo(Frame("W1", Asc(":"c), Asc("5"c), Asc("3"c), Asc("1"c), Asc("5"c)), segmentInfo) AndAlso
            segmentInfo.Segment = 165 AndAlso segmentInfo.Antenna = 3 AndAlso segmentInfo.IsUserTuned AndAlso segmentInfo.Band = 5 AndAlso
            ClassAcom2000AProtocol.BandLabel(segmentInfo.Band) = "20")
        ' ':' is nibble 10, which cannot be an antenna.
        Assert(output, passed, failed, "W1 with antenna digit ':' (10) is rejected",
            Not ClassAcom2000AProtocol.TryDecodeSegmentInfo(Frame("W1", Asc(":"c), Asc("5"c), Asc(":"c), Asc("1"c), Asc("5"c)), segmentInfo))

        Dim leds As Acom2000ALedStatus = Nothing
        ' Two nibble characters carry the LED bits. '9' and '5' are nibbles 9 and 5.
        Assert(output, passed, failed, "U 9 5 -> PROT lit, HEATER blinking, OPR, no DRIVE, PLATE",
            ClassAcom2000AProtocol.TryDecodeLedStatus(Frame("U", Asc("9"c), Asc("5"c)), leds) AndAlso
            leds.Protection = Acom2000ALedState.Lit AndAlso leds.Heater = Acom2000ALedState.Blinking AndAlso
            leds.Operate AndAlso Not leds.Drive AndAlso leds.Plate)
        Assert(output, passed, failed, "U 0 2 -> standby with DRIVE",
            ClassAcom2000AProtocol.TryDecodeLedStatus(Frame("U", Asc("0"c), Asc("2"c)), leds) AndAlso
            Not leds.Operate AndAlso leds.Drive AndAlso leds.Protection = Acom2000ALedState.Off)

        Dim bars As Integer
        ' '>' is nibble 14, above the largest accepted bar count.
        Assert(output, passed, failed, "I 7 -> 7 bars; I > (14) is rejected",
            ClassAcom2000AProtocol.TryDecodeAirTemperatureBars(Frame("I", Asc("7"c)), bars) AndAlso bars = 7 AndAlso
            Not ClassAcom2000AProtocol.TryDecodeAirTemperatureBars(Frame("I", Asc(">"c)), bars))

        Dim errorCode As Integer
        Dim errorParameter As Integer
        ' '2','=' is 0x2D = 45. With no parameter characters, the parameter comes back as -1 and
        ' the text has no value appended.
        Assert(output, passed, failed, "E 2= -> 45 LOW AIRFLOW, no parameter",
            ClassAcom2000AProtocol.TryDecodeError(Frame("E", Asc("2"c), Asc("="c)), errorCode, errorParameter) AndAlso
            errorCode = 45 AndAlso errorParameter = -1 AndAlso
            ClassAcom2000AProtocol.ErrorText(errorCode, errorParameter) = "LOW AIRFLOW")
        ' Code 0x30 = 48 and parameter 0x64 = 100. The text is expected to append the parameter as
        ' watts.
        Assert(output, passed, failed, "E 30 64 -> REFLECTED POWER TOO HIGH = 100 W",
            ClassAcom2000AProtocol.TryDecodeError(Frame("E", Asc("3"c), Asc("0"c), Asc("6"c), Asc("4"c)), errorCode, errorParameter) AndAlso
            ClassAcom2000AProtocol.ErrorText(errorCode, errorParameter) = "REFLECTED POWER TOO HIGH = 100 W")
        Assert(output, passed, failed, "E 16 :0 -> FRONT TUBE EXHAUST TEMP TOO HIGH 48 C",
            ClassAcom2000AProtocol.TryDecodeError(Frame("E", Asc("1"c), Asc("6"c), Asc(":"c), Asc("0"c)), errorCode, errorParameter) AndAlso
            ClassAcom2000AProtocol.ErrorText(errorCode, errorParameter) = "FRONT TUBE EXHAUST TEMP TOO HIGH 48 °C")
        Assert(output, passed, failed, "unknown code 99 is labelled", ClassAcom2000AProtocol.ErrorText(99, -1) = "UNKNOWN ERROR CODE 99")

        ' Each measurement parameter is one byte written as two nibble characters: '9','<' = 0x9C
        ' = 156.
        AssertMeasurement(output, passed, failed, "FWD-P 0x9C -> 1521 W", Frame("i", Asc("9"c), Asc("<"c)), 1521.0)
        AssertMeasurement(output, passed, failed, "RFL-P 0x32 -> 25 W", Frame("t", Asc("3"c), Asc("2"c)), 25.0)
        AssertMeasurement(output, passed, failed, "HV 0xB4 -> 2880 V", Frame("l", Asc(";"c), Asc("4"c)), 2880.0)
        AssertMeasurement(output, passed, failed, "TEMP-F 0xA0 -> 48 C", Frame("x", Asc(":"c), Asc("0"c)), 48.0)
        ' Four characters form the 16-bit value 0x1B8A = 7050, and the expected result is 14100
        ' kHz.
        AssertMeasurement(output, passed, failed, "FREQ 0x1B8A -> 14100 kHz", Frame("h", Asc("1"c), Asc(";"c), Asc("8"c), Asc(":"c)), 14100.0)
        ' VSWR, GAIN and DC-INPUT carry two bytes each: '6','4' = 0x64 = 100 and '3','2' = 0x32 =
        ' 50. For GAIN, '8','0' = 128 and '4','0' = 64.
        AssertMeasurement(output, passed, failed, "VSWR 100/50 -> 1.5", Frame("z", Asc("6"c), Asc("4"c), Asc("3"c), Asc("2"c)), 1.5)
        ' 10 × log10(128) ≈ 21.07 dB, as the test name states.
        AssertMeasurement(output, passed, failed, "GAIN 128/64 -> 21.07 dB", Frame("k", Asc("8"c), Asc("0"c), Asc("4"c), Asc("0"c)), 10 * Math.Log10(128))
        AssertMeasurement(output, passed, failed, "BIAS 0x64 -> -50 V", Frame("b", Asc("6"c), Asc("4"c)), -50.0)
        AssertMeasurement(output, passed, failed, "DC-INPUT 100*50 -> 800 W", Frame("e", Asc("6"c), Asc("4"c), Asc("3"c), Asc("2"c)), 800.0)
        AssertMeasurement(output, passed, failed, "I-PLATE 0x50 -> 800 mA", Frame("p", Asc("5"c), Asc("0"c)), 800.0)
        AssertMeasurement(output, passed, failed, "MAINS 0xB8 -> 230 V", Frame("r", Asc(";"c), Asc("8"c)), 230.0)

        Dim vswr As Double
        ' With both bytes zero there is no signal, and the decode is expected to succeed with NaN
        ' rather than fail.
        Assert(output, passed, failed, "VSWR 0/0 is NaN (no signal)",
            ClassAcom2000AProtocol.TryDecodeMeasurement(Frame("z", Asc("0"c), Asc("0"c), Asc("0"c), Asc("0"c)), vswr) AndAlso Double.IsNaN(vswr))
        ' ':' and '1' give 0x0A = 10 and 0x1E = 30 (spelled '1','>'), so the second value exceeds
        ' the first and the result must be positive infinity.
        Assert(output, passed, failed, "VSWR 10/30 is off the scale",
            ClassAcom2000AProtocol.TryDecodeMeasurement(Frame("z", Asc("0"c), Asc(":"c), Asc("1"c), Asc(">"c)), vswr) AndAlso Double.IsPositiveInfinity(vswr))
        Assert(output, passed, failed, "a non-digit parameter is rejected",
            Not ClassAcom2000AProtocol.TryDecodeMeasurement(Frame("i", Asc("A"c), Asc("0"c)), vswr))
        ' VSWR needs four characters. Two are not enough.
        Assert(output, passed, failed, "VSWR with only one byte is rejected",
            Not ClassAcom2000AProtocol.TryDecodeMeasurement(Frame("z", Asc("6"c), Asc("4"c)), vswr))

        Assert(output, passed, failed, "names and units: i = FWD-P W, x = TEMP-F C",
            ClassAcom2000AProtocol.MeasurementName("i"c) = "FWD-P" AndAlso ClassAcom2000AProtocol.MeasurementUnit("i"c) = "W" AndAlso
            ClassAcom2000AProtocol.MeasurementName("x"c) = "TEMP-F" AndAlso ClassAcom2000AProtocol.MeasurementUnit("x"c) = "°C")
    End Sub

    Private Sub Run2000ASegmentTests(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== 2000A: segment table ==")

        ' Segment widths change across the 1750 to 30000 kHz range, so spot checks are placed
        ' where the expected width changes.
        Assert(output, passed, failed, "segment 0 = 1750-1775 kHz",
            ClassAcom2000AProtocol.SegmentLowerKhz(0) = 1750 AndAlso ClassAcom2000AProtocol.SegmentUpperKhz(0) = 1775)
        Assert(output, passed, failed, "segment 16 = 2150-2200 (50 kHz from 2150)",
            ClassAcom2000AProtocol.SegmentLowerKhz(16) = 2150 AndAlso ClassAcom2000AProtocol.SegmentUpperKhz(16) = 2200)
        Assert(output, passed, failed, "segment 73 = 5000-5100 (100 kHz from 5000)",
            ClassAcom2000AProtocol.SegmentLowerKhz(73) = 5000 AndAlso ClassAcom2000AProtocol.SegmentUpperKhz(73) = 5100)
        Assert(output, passed, failed, "segment 163 = 14000-14100",
            ClassAcom2000AProtocol.SegmentLowerKhz(163) = 14000 AndAlso ClassAcom2000AProtocol.SegmentUpperKhz(163) = 14100)
        Assert(output, passed, failed, "segment 165 = 14200-14300",
            ClassAcom2000AProtocol.SegmentLowerKhz(165) = 14200 AndAlso ClassAcom2000AProtocol.SegmentUpperKhz(165) = 14300)
        Assert(output, passed, failed, "segment 173 = 15000-15150 (150 kHz from 15000)",
            ClassAcom2000AProtocol.SegmentLowerKhz(173) = 15000 AndAlso ClassAcom2000AProtocol.SegmentUpperKhz(173) = 15150)
        Assert(output, passed, failed, "widths 200 from 21900, 250 from 22500, 300 from 26500",
            WidthAt(21900) = 200 AndAlso WidthAt(22500) = 250 AndAlso WidthAt(26500) = 300)
        ' The table holds segments 0 to 249, and index 250 must throw.
        Assert(output, passed, failed, "segment 249 ends at 30000; there is no 250",
            ClassAcom2000AProtocol.SegmentUpperKhz(249) = 30000 AndAlso Throws(Sub() ClassAcom2000AProtocol.SegmentLowerKhz(250)))

        Dim contiguous As Boolean = True
        ' Compares each upper edge with the next lower edge, covering the 249 adjacent pairs among
        ' 250 segments.
        For index = 0 To 248
            If ClassAcom2000AProtocol.SegmentUpperKhz(index) <> ClassAcom2000AProtocol.SegmentLowerKhz(index + 1) Then contiguous = False
        Next
        Assert(output, passed, failed, "all 250 segments are contiguous", contiguous)

        ' Lower edges are inclusive and upper edges exclusive (1775 belongs to segment 1). The
        ' exception is 30000, which still maps to the last segment, 249.
        Assert(output, passed, failed, "frequency lookups: 1750->0, 1774->0, 1775->1, 14050->163, 30000->249",
            ClassAcom2000AProtocol.SegmentFromFrequency(1750) = 0 AndAlso ClassAcom2000AProtocol.SegmentFromFrequency(1774) = 0 AndAlso
            ClassAcom2000AProtocol.SegmentFromFrequency(1775) = 1 AndAlso ClassAcom2000AProtocol.SegmentFromFrequency(14050) = 163 AndAlso
            ClassAcom2000AProtocol.SegmentFromFrequency(30000) = 249)
        Assert(output, passed, failed, "outside the range -> -1",
            ClassAcom2000AProtocol.SegmentFromFrequency(1749) = -1 AndAlso ClassAcom2000AProtocol.SegmentFromFrequency(30001) = -1)
    End Sub

    Private Function WidthAt(lowKhz As Integer) As Integer
        ' Returns -1 when lowKhz is out of range or is not exactly a segment's lower edge. This
        ' keeps a frequency inside a segment from reporting a partial width.
        Dim segment As Integer = ClassAcom2000AProtocol.SegmentFromFrequency(lowKhz)
        If segment < 0 OrElse ClassAcom2000AProtocol.SegmentLowerKhz(segment) <> lowKhz Then Return -1
        Return ClassAcom2000AProtocol.SegmentUpperKhz(segment) - lowKhz
    End Function

    ''' <summary>Builds a 2000A message for the decoder tests.
    ''' <code>Frame("W1", Asc(":"c), Asc("5"c), Asc("3"c), Asc("1"c), Asc("5"c))</code>.</summary>
    Private Function Frame(command As String, ParamArray parameters() As Integer) As Acom2000AMessage
        ' Every test frame runs from amplifier 0x41 to PC 0x71. The command characters and raw
        ' parameter bytes follow without a terminator, because ParseFrame is given the count
        ' directly. CByte raises an overflow for parameters above 255.
        Dim bytes As New List(Of Byte) From {&H71, &H41}
        For Each character As Char In command
            bytes.Add(CByte(AscW(character)))
        Next
        For Each parameter As Integer In parameters
            bytes.Add(CByte(parameter))
        Next
        Return Acom2000AMessage.ParseFrame(bytes.ToArray, bytes.Count)
    End Function

    Private Sub AssertMeasurement(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer, name As String, message As Acom2000AMessage, expected As Double)
        Dim value As Double
        ' The tolerance 0.001 allows for floating-point results such as the gain logarithm. On
        ' failure the decoded value is added to the report line.
        Dim ok As Boolean = ClassAcom2000AProtocol.TryDecodeMeasurement(message, value) AndAlso Math.Abs(value - expected) < 0.001
        Assert(output, passed, failed, name & If(ok, "", $" (got {value})"), ok)
    End Sub

#End Region

#Region "=== Helpers ==="

    Private Function SameBytes(actual() As Byte, ParamArray expected() As Integer) As Boolean
        ' A Nothing array or a length mismatch fails before any byte is compared. The Integer
        ' expected values are compared numerically with the Byte elements.
        If actual Is Nothing OrElse actual.Length <> expected.Length Then Return False
        For index = 0 To expected.Length - 1
            If actual(index) <> expected(index) Then Return False
        Next
        Return True
    End Function

    Private Function Concatenate(ParamArray parts()() As Byte) As Byte()
        ' The parts are joined in argument order to simulate one read that holds several frames
        ' back to back.
        Dim result As New List(Of Byte)
        For Each part As Byte() In parts
            result.AddRange(part)
        Next
        Return result.ToArray
    End Function

    ''' <summary>True if the call throws. Keeps the "should fail" checks tidy.</summary>
    Private Function Throws(action As Action) As Boolean
        Try
            action.Invoke()
            Return False
        Catch
            Return True
        End Try
    End Function

    Private Sub Assert(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer, name As String, condition As Boolean)
        ' The counters are ByRef, so every group adds to the totals that RunTests reports.
        If condition Then
            passed += 1
            output.AppendLine("PASS: " & name)
        Else
            failed += 1
            output.AppendLine("FAIL: " & name)
        End If
    End Sub

#End Region

End Module
End Namespace
