Imports System.Reflection
Imports System.Text

Namespace CW1
Public Module TestIcomVendorExtension
    Public Function RunTests() As String
        Dim output As New StringBuilder()
        Dim passed As Integer = 0
        Dim failed As Integer = 0

        RunModelGatingTests(output, passed, failed)
        RunDepthEncodingTests(output, passed, failed)
        RunWidthEncodingTests(output, passed, failed)
        RunReplyParserTests(output, passed, failed)
        RunReadbackRetryTests(output, passed, failed)
        RunDigiSelTests(output, passed, failed)
        RunIpPlusTests(output, passed, failed)
        RunVfoBFrequencyTests(output, passed, failed)

        output.Insert(0, $"IcomVendorExtension tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
        Return output.ToString()
    End Function

    Private Sub RunModelGatingTests(output As StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== Model-specific control gating ==")

        Dim ic7760 As New ClassIcomVendorExtension()
        Assert(output, passed, failed, "IC-7760 selects Icom extension",
               ic7760.Matches(New ClassDumpCapsInfo() With {.Manufacturer = "Icom", .ModelName = "IC-7760"}))
        Assert(output, passed, failed, "IC-7760 exposes advanced NB controls",
               ic7760.SupportsNoiseBlankerShape)

        Assert(output, passed, failed, "known IC-7610 map exposes controls",
               ic7760.Matches(New ClassDumpCapsInfo() With {.Manufacturer = "Icom", .ModelName = "IC-7610"}) AndAlso
               ic7760.SupportsNoiseBlankerShape)
        Assert(output, passed, failed, "unknown Icom remains matched",
               ic7760.Matches(New ClassDumpCapsInfo() With {.Manufacturer = "Icom", .ModelName = "IC-705"}))
        Assert(output, passed, failed, "unknown NB map remains hidden",
               Not ic7760.SupportsNoiseBlankerShape)

        Assert(output, passed, failed, "non-Icom does not match",
               Not ic7760.Matches(New ClassDumpCapsInfo() With {.Manufacturer = "Kenwood", .ModelName = "TS-890S"}))
    End Sub

    Private Sub RunDepthEncodingTests(output As StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== NB Depth BCD conversion ==")

        Dim raw As Byte
        Assert(output, passed, failed, "IC-7760 depth 1 encodes as 00",
               ClassIcomVendorExtension.TryEncodeNoiseBlankerDepth(1, 0, raw) AndAlso raw = 0)
        Assert(output, passed, failed, "IC-7760 depth 10 encodes as 09",
               ClassIcomVendorExtension.TryEncodeNoiseBlankerDepth(10, 0, raw) AndAlso raw = 9)
        Assert(output, passed, failed, "01..10 model depth 10 encodes as BCD 10",
               ClassIcomVendorExtension.TryEncodeNoiseBlankerDepth(10, 1, raw) AndAlso raw = &H10)

        Dim depth As Integer
        Assert(output, passed, failed, "BCD 09 decodes to IC-7760 depth 10",
               ClassIcomVendorExtension.TryDecodeNoiseBlankerDepth(9, 0, depth) AndAlso depth = 10)
        Assert(output, passed, failed, "non-BCD depth is rejected",
               Not ClassIcomVendorExtension.TryDecodeNoiseBlankerDepth(250, 0, depth))
        Assert(output, passed, failed, "depth outside 1..10 is rejected",
               Not ClassIcomVendorExtension.TryEncodeNoiseBlankerDepth(11, 0, raw))
    End Sub

    Private Sub RunWidthEncodingTests(output As StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== NB Width scale and BCD conversion ==")

        Dim high, low As Byte
        Assert(output, passed, failed, "width 1 encodes as BCD 0000",
               ClassIcomVendorExtension.TryEncodeNoiseBlankerWidth(1, high, low) AndAlso high = 0 AndAlso low = 0)
        Assert(output, passed, failed, "width 100 encodes as BCD 0255",
               ClassIcomVendorExtension.TryEncodeNoiseBlankerWidth(100, high, low) AndAlso
               high = 2 AndAlso low = &H55)
        Assert(output, passed, failed, "width 50 encodes as BCD 0126",
               ClassIcomVendorExtension.TryEncodeNoiseBlankerWidth(50, high, low) AndAlso
               high = 1 AndAlso low = &H26)

        Dim decoded As Integer
        Dim allRoundTrip As Boolean = True
        For value = 1 To 100
            If Not ClassIcomVendorExtension.TryEncodeNoiseBlankerWidth(value, high, low) OrElse
               Not ClassIcomVendorExtension.TryDecodeNoiseBlankerWidth(high, low, decoded) OrElse
               decoded <> value Then
                allRoundTrip = False
                Exit For
            End If
        Next
        Assert(output, passed, failed, "all 100 display values round-trip exactly", allRoundTrip)
        Assert(output, passed, failed, "raw width above 255 is rejected",
               Not ClassIcomVendorExtension.TryDecodeNoiseBlankerWidth(2, &H56, decoded))
        Assert(output, passed, failed, "non-BCD width is rejected",
               Not ClassIcomVendorExtension.TryDecodeNoiseBlankerWidth(0, &HFA, decoded))
    End Sub

    Private Sub RunReplyParserTests(output As StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== CI-V 1A 05 reply parsing ==")

        Dim depthReply = Encoding.ASCII.GetBytes("noise \0xFE\0xFE\0xE0\0xB2\0x1A\0x05\0x03\0x63\0x09\0xFD 10" & vbLf)
        Dim depthRaw As Byte
        Assert(output, passed, failed, "one-byte Depth reply parses from rigctld escapes",
               ClassIcomVendorExtension.TryParseOneByte1A05Reply(depthReply, &H3, &H63, depthRaw) AndAlso
               depthRaw = 9)

        Dim widthReply = Encoding.ASCII.GetBytes("\0xFE\0xFE\0xB2\0xE0\0x1A\0x05\0x03\0x64\0xFD\0xFE\0xFE\0xE0\0xB2\0x1A\0x05\0x03\0x64\0x02\0x55\0xFD 20" & vbLf)
        Dim widthHigh, widthLow As Byte
        Assert(output, passed, failed, "two-byte Width reply skips echo and parses response",
               ClassIcomVendorExtension.TryParseTwoByte1A05Reply(widthReply, &H3, &H64, widthHigh, widthLow) AndAlso
               widthHigh = 2 AndAlso widthLow = &H55)
        Assert(output, passed, failed, "wrong Width sub-address is rejected",
               Not ClassIcomVendorExtension.TryParseTwoByte1A05Reply(widthReply, &H2, &H91, widthHigh, widthLow))
    End Sub

    Private Sub RunReadbackRetryTests(output As StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== NB read-back retry policy ==")

        Dim FirstReadValues As New Queue(Of Integer?)()
        FirstReadValues.Enqueue(5)
        FirstReadValues.Enqueue(8)
        Dim depthReadCount = 0
        Dim depthResult = FormRemoteControlV2.ReadNoiseBlankerUntilRequestedAsync(
            8, 3, 0, Function() As Task(Of Integer?)
                         depthReadCount += 1
                         Return Task.FromResult(FirstReadValues.Dequeue())
                     End Function, Nothing).GetAwaiter().GetResult()
        Assert(output, passed, failed, "stale first read retries until requested value",
               depthResult.HasValue AndAlso depthResult.Value = 8 AndAlso depthReadCount = 2)

        Dim SecondReadValues As New Queue(Of Integer?)()
        SecondReadValues.Enqueue(5)
        SecondReadValues.Enqueue(5)
        SecondReadValues.Enqueue(5)
        Dim SecondReadCalls = 0
        Dim widthResult = FormRemoteControlV2.ReadNoiseBlankerUntilRequestedAsync(
            8, 3, 0, Function() As Task(Of Integer?)
                         SecondReadCalls += 1
                         Return Task.FromResult(SecondReadValues.Dequeue())
                     End Function, Nothing).GetAwaiter().GetResult()
        Assert(output, passed, failed, "bounded retries return the last authoritative rig value",
               widthResult.HasValue AndAlso widthResult.Value = 5 AndAlso SecondReadCalls = 3)

        Dim ThirdReadValues As New Queue(Of Integer?)()
        ThirdReadValues.Enqueue(5)
        ThirdReadValues.Enqueue(Nothing)
        ThirdReadValues.Enqueue(Nothing)
        Dim errorResult = FormRemoteControlV2.ReadNoiseBlankerUntilRequestedAsync(
            8, 3, 0, Function() As Task(Of Integer?)
                         Return Task.FromResult(ThirdReadValues.Dequeue())
                     End Function, Nothing).GetAwaiter().GetResult()
        Assert(output, passed, failed, "later read failures preserve the last actual rig value",
               errorResult.HasValue AndAlso errorResult.Value = 5)
    End Sub

    Private Sub RunDigiSelTests(output As StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== DIGI-SEL (16 4E / 14 13) ==")

        Dim ic7760 As New ClassIcomVendorExtension()

        For Each model In {"IC-7610", "IC-7760"}
            ic7760.Matches(New ClassDumpCapsInfo() With {.Manufacturer = "Icom", .ModelName = model})
            Assert(output, passed, failed, $"{model} offers DIGI-SEL", ic7760.SupportsDigiSel)
        Next

        For Each model In {"IC-7300", "IC-7300MK2", "IC-705", "IC-9700", "IC-7850/7851", ""}
            ic7760.Matches(New ClassDumpCapsInfo() With {.Manufacturer = "Icom", .ModelName = model})
            Assert(output, passed, failed, $"'{model}' does not offer DIGI-SEL", Not ic7760.SupportsDigiSel)
        Next

        ic7760.Matches(New ClassDumpCapsInfo() With {.Manufacturer = "Kenwood", .ModelName = "IC-7610"})
        Assert(output, passed, failed, "a non-Icom rig never offers DIGI-SEL",
               Not ic7760.SupportsDigiSel)

        ' The on/off frame: FE FE <radio> <controller> 16 4E 01|00 FD
        Assert(output, passed, failed, "ON frame is FE FE B2 E0 16 4E 01 FD",
               FrameHex(ClassIcomVendorExtension.BuildFunctionSwitchFrame(&HB2, &H4E, True)) =
               "FE FE B2 E0 16 4E 01 FD")
        Assert(output, passed, failed, "OFF frame is FE FE 98 E0 16 4E 00 FD",
               FrameHex(ClassIcomVendorExtension.BuildFunctionSwitchFrame(&H98, &H4E, False)) =
               "FE FE 98 E0 16 4E 00 FD")

        ' DIGI-SEL Shift: FE FE <radio> <controller> 14 13 <BCD 2 bytes> FD
        Assert(output, passed, failed, "center 128 is BCD 01 28",
               FrameHex(ClassIcomVendorExtension.BuildDigiSelShiftFrame(&HB2, 128)) =
               "FE FE B2 E0 14 13 01 28 FD")
        Assert(output, passed, failed, "center 0 and 255 are BCD 00 00 / 02 55",
               FrameHex(ClassIcomVendorExtension.BuildDigiSelShiftFrame(&HB2, 0)) =
               "FE FE B2 E0 14 13 00 00 FD" AndAlso
               FrameHex(ClassIcomVendorExtension.BuildDigiSelShiftFrame(&HB2, 255)) =
               "FE FE B2 E0 14 13 02 55 FD")
        Assert(output, passed, failed, "center outside 0..255 is never sent",
               ClassIcomVendorExtension.BuildDigiSelShiftFrame(&HB2, 256) Is Nothing AndAlso
               ClassIcomVendorExtension.BuildDigiSelShiftFrame(&HB2, -1) Is Nothing)

        ' Parse a function-switch answer with the rigctld echo
        Dim onReply = ClassIcomVendorExtension.ParseFunctionSwitchReply(
            Encoding.ASCII.GetBytes("\0xFE\0xFE\0xB2\0xE0\0x16\0x4E\0xFD\0xFE\0xFE\0xE0\0xB2\0x16\0x4E\0x01\0xFD 15" & Chr(10)),
            &HB2, &H4E)
        Assert(output, passed, failed, "ON reply parses after the echo", onReply.HasValue AndAlso onReply.Value)

        ' Addressed DIGI-SEL directly to the controller, without an echo
        Dim offReply = Encoding.ASCII.GetBytes("\0xFE\0xFE\0xE0\0x98\0x16\0x4E\0x00\0xFD 8" & Chr(10))
        Dim parsedOff = ClassIcomVendorExtension.ParseFunctionSwitchReply(offReply, &H98, &H4E)
        Assert(output, passed, failed, "OFF reply parses without echo", parsedOff.HasValue AndAlso (Not parsedOff.Value))
        Assert(output, passed, failed, "a reply from another CI-V address is ignored",
               Not ClassIcomVendorExtension.ParseFunctionSwitchReply(offReply, &HB2, &H4E).HasValue)

        ' A NG (FA) answer carries no state
        Dim ngReply = Encoding.ASCII.GetBytes("\0xFE\0xFE\0xE0\0xB2\0xFA\0xFD 6" & Chr(10))
        Assert(output, passed, failed, "an NG (FA) answer gives no state",
               Not ClassIcomVendorExtension.ParseFunctionSwitchReply(ngReply, &HB2, &H4E).HasValue AndAlso
               Not ClassIcomVendorExtension.ParseDigiSelShiftReply(ngReply, &HB2).HasValue)

        ' Parse the DIGI-SEL Shift answer (14 13)
        Dim shift = ClassIcomVendorExtension.ParseDigiSelShiftReply(
            Encoding.ASCII.GetBytes("\0xFE\0xFE\0xB2\0xE0\0x14\0x13\0xFD\0xFE\0xFE\0xE0\0xB2\0x14\0x13\0x02\0x00\0xFD 16" & Chr(10)),
            &HB2)
        Assert(output, passed, failed, "center reply 02 00 reads 200", shift.HasValue AndAlso shift.Value = 200)
        Dim tooHighReply = Encoding.ASCII.GetBytes("\0xFE\0xFE\0xE0\0xB2\0x14\0x13\0x02\0x56\0xFD" & Chr(10))
        Dim garbledReply = Encoding.ASCII.GetBytes("\0xFE\0xFE\0xE0\0xB2\0x14\0x13\0x00\0xFA\0xFD" & Chr(10))
        Assert(output, passed, failed, "center above 255 or non-BCD is rejected",
               Not ClassIcomVendorExtension.ParseDigiSelShiftReply(tooHighReply, &HB2).HasValue AndAlso
               Not ClassIcomVendorExtension.ParseDigiSelShiftReply(garbledReply, &HB2).HasValue)

        Dim otherReply = Encoding.ASCII.GetBytes("\0xFE\0xFE\0xE0\0xB2\0x14\0x12\0x01\0x00\0xFD" & Chr(10))
        Assert(output, passed, failed, "an NB level (14 12) reply is not taken for the center",
               Not ClassIcomVendorExtension.ParseDigiSelShiftReply(otherReply, &HB2).HasValue)
    End Sub

    Private Sub RunIpPlusTests(output As StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== IP+ (16 65) ==")

        Dim ic7760 As New ClassIcomVendorExtension()

        ' IP+ on IC-7300, IC-7610 and IC-7760
        For Each model In {"IC-7300", "IC-7300MK2", "IC-7610", "IC-7760"}
            ic7760.Matches(New ClassDumpCapsInfo() With {.Manufacturer = "Icom", .ModelName = model})
            Assert(output, passed, failed, $"{model} offers IP+", ic7760.SupportsIpPlus)
        Next

        For Each model In {"IC-705", "IC-9700", "IC-905", "IC-7850/7851", ""}
            ic7760.Matches(New ClassDumpCapsInfo() With {.Manufacturer = "Icom", .ModelName = model})
            Assert(output, passed, failed, $"'{model}' does not offer IP+", Not ic7760.SupportsIpPlus)
        Next

        ic7760.Matches(New ClassDumpCapsInfo() With {.Manufacturer = "Kenwood", .ModelName = "IC-7300"})
        Assert(output, passed, failed, "a non-Icom rig never offers IP+",
               Not ic7760.SupportsIpPlus)

        ic7760.Matches(New ClassDumpCapsInfo() With {.Manufacturer = "Icom", .ModelName = "IC-7300"})
        Assert(output, passed, failed, "IC-7300 has IP+ but not DIGI-SEL",
               ic7760.SupportsIpPlus AndAlso Not ic7760.SupportsDigiSel)

        Assert(output, passed, failed, "ON frame is FE FE 94 E0 16 65 01 FD",
               FrameHex(ClassIcomVendorExtension.BuildFunctionSwitchFrame(&H94, &H65, True)) =
               "FE FE 94 E0 16 65 01 FD")
        Assert(output, passed, failed, "OFF frame is FE FE B2 E0 16 65 00 FD",
               FrameHex(ClassIcomVendorExtension.BuildFunctionSwitchFrame(&HB2, &H65, False)) =
               "FE FE B2 E0 16 65 00 FD")

        Dim onBytes = Encoding.ASCII.GetBytes("\0xFE\0xFE\0x94\0xE0\0x16\0x65\0xFD\0xFE\0xFE\0xE0\0x94\0x16\0x65\0x01\0xFD 15" & Chr(10))
        Dim onReply = ClassIcomVendorExtension.ParseFunctionSwitchReply(onBytes, &H94, &H65)
        Assert(output, passed, failed, "IP+ ON reply parses after the echo",
               onReply.HasValue AndAlso onReply.Value)

        ' The code is shared, but the sub-code is 16 4E for DIGI-SEL.
        Assert(output, passed, failed, "an IP+ reply is not taken for DIGI-SEL",
               Not ClassIcomVendorExtension.ParseFunctionSwitchReply(onBytes, &H94, &H4E).HasValue)

        Dim odd = Encoding.ASCII.GetBytes("\0xFE\0xFE\0xE0\0x94\0x16\0x65\0x02\0xFD" & Chr(10))
        Assert(output, passed, failed, "a value other than 00/01 gives no state",
               Not ClassIcomVendorExtension.ParseFunctionSwitchReply(odd, &H94, &H65).HasValue)
    End Sub

    Private Sub RunVfoBFrequencyTests(output As StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== VFO frequencies (25 00 / 25 01) ==")

        Dim Extension As New ClassIcomVendorExtension()

        For Each model In {"IC-705", "IC-7300", "IC-7300MK2", "IC-7610", "IC-7760"}
            Extension.Matches(New ClassDumpCapsInfo() With {.Manufacturer = "Icom", .ModelName = model})
            Assert(output, passed, failed, $"{model} writes VFO B with 25 01",
                   Extension.SupportsVfoBFrequency)
        Next

        For Each model In {"IC-9700", "IC-905", "IC-7410", "IC-9100", "IC-7200", ""}
            Extension.Matches(New ClassDumpCapsInfo() With {.Manufacturer = "Icom", .ModelName = model})
            Assert(output, passed, failed, $"'{model}' leaves VFO B to Hamlib",
                   Not Extension.SupportsVfoBFrequency)
        Next

        ' FE FE <radio> <ctrl> 25 <0 VFO A / 1 VFO B> <BCD bytes, least-significant byte first> FD
        Assert(output, passed, failed, "VFO B 14.027.100 on an IC-7300 is FE FE 94 E0 25 01 00 71 02 14 00 FD",
               FrameHex(ClassIcomVendorExtension.BuildVfoFrequencyFrame(&H94, 1, 14027100L)) =
               "FE FE 94 E0 25 01 00 71 02 14 00 FD")
        Assert(output, passed, failed, "VFO B 1296.123.450 on an IC-7760 is FE FE B2 E0 25 01 50 34 12 96 12 FD",
               FrameHex(ClassIcomVendorExtension.BuildVfoFrequencyFrame(&HB2, 1, CLng(1296123450))) =
               "FE FE B2 E0 25 01 50 34 12 96 12 FD")
        Assert(output, passed, failed, "VFO A (Main) 14.025.000 on an IC-7760 is FE FE B2 E0 25 00 00 50 02 14 00 FD",
               FrameHex(ClassIcomVendorExtension.BuildVfoFrequencyFrame(&HB2, 0, CLng(14025000))) =
               "FE FE B2 E0 25 00 00 50 02 14 00 FD")
        Assert(output, passed, failed, "no frame for 0 Hz",
               ClassIcomVendorExtension.BuildVfoFrequencyFrame(&H94, 1, 0L) Is Nothing)
        Assert(output, passed, failed, "no frame for target 2",
               ClassIcomVendorExtension.BuildVfoFrequencyFrame(&H94, 2, CLng(14025000)) Is Nothing)

        Dim vfoFreq As Long
        Dim vfoTarget As Byte
        Assert(output, passed, failed, "'I 14027100' parses as VFO B",
               ClassIcomVendorExtension.TryParseVfoFrequencySet("I 14027100", vfoTarget, vfoFreq) AndAlso
               vfoFreq = 14027100L AndAlso vfoTarget = 1)
        Assert(output, passed, failed, "'I 14027100.000000' parses",
               ClassIcomVendorExtension.TryParseVfoFrequencySet("I 14027100.000000", vfoTarget, vfoFreq) AndAlso
               vfoFreq = 14027100L)
        Assert(output, passed, failed, "'F 14025000' parses as VFO A",
               ClassIcomVendorExtension.TryParseVfoFrequencySet("F 14025000", vfoTarget, vfoFreq) AndAlso
               vfoFreq = 14025000L AndAlso vfoTarget = 0)
        For Each badVFOCommand In {"i", "f", "I", "I 0", "I abc", "I 14027100 1", "X CW 500", "F 14025000 1"}
            Assert(output, passed, failed, $"'{badVFOCommand}' is not a VFO frequency set",
                   Not ClassIcomVendorExtension.TryParseVfoFrequencySet(badVFOCommand, vfoTarget, vfoFreq))
        Next

        Assert(output, passed, failed, "FB after the echo is an acknowledgement",
               ClassIcomVendorExtension.IsCivAcknowledged(New Byte() {&HFE, &HFE, &H94, &HE0, &H25, 1, 0, &H71, 2, &H14, 0, &HFD, &HFE, &HFE, &HE0, &H94, &HFB, &HFD}))
        Assert(output, passed, failed, "FB without echo is an acknowledgement",
               ClassIcomVendorExtension.IsCivAcknowledged(New Byte() {&HFE, &HFE, &HE0, &H94, &HFB, &HFD}))
        Assert(output, passed, failed, "FA (NG) is not",
               Not ClassIcomVendorExtension.IsCivAcknowledged(New Byte() {&HFE, &HFE, &HE0, &H94, &HFA, &HFD}))
        Assert(output, passed, failed, "an echo alone is not",
               Not ClassIcomVendorExtension.IsCivAcknowledged(New Byte() {&HFE, &HFE, &H94, &HE0, &H25, 1, 0, &H71, 2, &H14, 0, &HFD}))
        Assert(output, passed, failed, "silence is not",
               Not ClassIcomVendorExtension.IsCivAcknowledged(Array.Empty(Of Byte)()))

        Dim FieldFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim SetField = Sub(name As String, value As Object) GetType(ClassIcomVendorExtension).GetField(name, FieldFlags).SetValue(Extension, value)
        Dim hub As New ClassRigctldCommandHub()

        Extension.Matches(New ClassDumpCapsInfo() With {.Manufacturer = "Icom", .ModelName = "IC-7300"})
        SetField("_hub", hub)
        SetField("_civAddr", CByte(&H94))
        Assert(output, passed, failed, "not claimed before the echo length is known",
               Not Extension.ClaimsHubCommand("I 14027100"))

        SetField("_civEchoBack", True)
        Assert(output, passed, failed, "claimed once address and echo are known, radio receiving",
               Extension.ClaimsHubCommand("I 14027100"))
        Assert(output, passed, failed, "VFO A sets stay with Hamlib",
               Not Extension.ClaimsHubCommand("F 14027100"))

        hub.ApplySetCommandForTest("T 1")
        Assert(output, passed, failed, "IC-7300: VFO B not claimed while transmitting (Hamlib swaps 25 00/01 on split TX)",
               Not Extension.ClaimsHubCommand("I 14027100"))
        Assert(output, passed, failed, "IC-7300: VFO A not claimed while transmitting",
               Not Extension.ClaimsHubCommand("F 14027100"))
        hub.ApplySetCommandForTest("T 0")
        Assert(output, passed, failed, "claimed again after unkey",
               Extension.ClaimsHubCommand("I 14027100"))
        Assert(output, passed, failed, "only the IC-7760 writes both VFOs while transmitting",
               Not Extension.WritesVfosWhileTransmitting)

        ' IC-7760: The guide says it can write both VFOs while transmitting.
        Extension.Matches(New ClassDumpCapsInfo() With {.Manufacturer = "Icom", .ModelName = "IC-7760"})
        SetField("_hub", hub)
        SetField("_civAddr", CByte(&HB2))
        SetField("_civEchoBack", False)
        Assert(output, passed, failed, "IC-7760 writes both VFOs while transmitting",
               Extension.WritesVfosWhileTransmitting)

        Assert(output, passed, failed, "IC-7760 receiving: VFO B claimed",
               Extension.ClaimsHubCommand("I 14027100"))
        Assert(output, passed, failed, "IC-7760 receiving: VFO A stays with Hamlib (25 00, no select)",
               Not Extension.ClaimsHubCommand("F 14025000"))
        hub.ApplySetCommandForTest("T 1")
        Assert(output, passed, failed, "IC-7760 transmitting: VFO B claimed (25 01)",
               Extension.ClaimsHubCommand("I 14027100"))
        Assert(output, passed, failed, "IC-7760 transmitting: VFO A claimed (25 00)",
               Extension.ClaimsHubCommand("F 14025000"))
        hub.ApplySetCommandForTest("T 0")
        Assert(output, passed, failed, "IC-7760 after unkey: VFO A back to Hamlib",
               Not Extension.ClaimsHubCommand("F 14025000"))

        ' IC-7610: Hamlib addresses Main/Sub and their receive buffers correctly while transmitting.
        Extension.Matches(New ClassDumpCapsInfo() With {.Manufacturer = "Icom", .ModelName = "IC-7610"})
        SetField("_hub", hub)
        SetField("_civAddr", CByte(&H98))
        SetField("_civEchoBack", False)
        hub.ApplySetCommandForTest("T 1")
        Assert(output, passed, failed, "IC-7610 transmitting: Hamlib addresses Main/Sub right, nothing claimed",
               Not Extension.WritesVfosWhileTransmitting AndAlso
               Not Extension.ClaimsHubCommand("F 14025000") AndAlso
               Not Extension.ClaimsHubCommand("I 14027100"))
        hub.ApplySetCommandForTest("T 0")

        Extension.Matches(New ClassDumpCapsInfo() With {.Manufacturer = "Icom", .ModelName = "IC-9700"})
        SetField("_hub", hub)
        SetField("_civAddr", CByte(&HA2))
        SetField("_civEchoBack", False)
        Assert(output, passed, failed, "IC-9700 (guide not checked) is not claimed",
               Not Extension.ClaimsHubCommand("I 14027100"))

        ' While Sub is selected, Hamlib names it as VFO A ("F Sub"); it must be rewritten, otherwise it would write to the wrong VFO
        hub.SetVfoModeForTest(True)
        Assert(output, passed, failed, "'F Sub 14027100' is offered as 'I 14027100'",
               hub.VendorClaimSemanticForTest("F Sub 14027100") = "I 14027100")
        Assert(output, passed, failed, "'F Main 14027100' stays a VFO A set",
               hub.VendorClaimSemanticForTest("F Main 14027100") = "F 14027100")
    End Sub

    Private Function FrameHex(bytes As Byte()) As String
        If bytes Is Nothing Then Return "(nothing)"
        Return String.Join(" ", bytes.Select(Function(b) b.ToString("X2")))
    End Function

    Private Sub Assert(output As StringBuilder, ByRef passed As Integer, ByRef failed As Integer,
                       name As String, condition As Boolean)
        If condition Then
            passed += 1
            output.AppendLine("PASS: " & name)
        Else
            failed += 1
            output.AppendLine("FAIL: " & name)
        End If
    End Sub

End Module
End Namespace
