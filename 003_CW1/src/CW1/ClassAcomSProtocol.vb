' Builds outgoing request frames and checks and decodes incoming response frames for the
' amplifier's serial link, through shared functions that keep no state between calls. BuildFrame
' is the one place that adds the start byte, total length and checksum. BuildCommand wraps it with
' a fixed four-byte command payload, and the named builders wrap BuildCommand or BuildFrame. Each
' decoder checks length, header and checksum before it reads fields at fixed offsets through
' ReadUInt16LE. KnownLengths feeds ExpectedLength, which lets the frame reader reject a 0x55 byte
' whose length field does not match its id. Dictionaries and an array map soft-fault indices and
' LPF channels to display text.
Imports System
Imports System.Collections.Generic

Namespace CW1
''' <summary>
''' Stateless ACOM Serial Protocol support: frame building and parsing.
''' Frame format: [start][id][length (total incl. start & checksum)][payload][checksum].
''' Checksum: two's complement of the unsigned byte-sum of the frame (checksum
''' byte excluded). Multi-byte values in responses are little-endian.
''' </summary>
Public NotInheritable Class ClassAcomSProtocol
    ''' <summary>
    ''' Private constructor, so the class is never instantiated and every member is used through the
    ''' type.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Start byte of every frame (0x55).</summary>
    Public Const StartByte As Byte = &H55

    ''' <summary>Largest frame in the protocol (telemetry = 72 bytes).</summary>
    Public Const MaxFrameLength As Integer = 72

    ''' <summary>Smallest frame (4 bytes; WRONG_FRAME / telemetry off).</summary>
    Public Const MinFrameLength As Integer = 4

    ' ---- Message identifiers (0x01-0x7F device responses, 0x80-0xFF requests) ----
    Public Const MsgWrongFrame As Byte = &H1
    Public Const MsgRequest As Byte = &H2
    Public Const MsgConfiguration As Byte = &H11
    ''' <summary>
    ''' The ATU and ASEL parameter ids have no entry in KnownLengths. ExpectedLength returns 0 for
    ''' them, and any length from 4 to 72 is then accepted.
    ''' </summary>
    Public Const MsgAtuParameters As Byte = &H16
    Public Const MsgAselParameters As Byte = &H17
    Public Const MsgErrorBits As Byte = &H21
    Public Const MsgAntennaBand As Byte = &H27
    Public Const MsgTelemetry As Byte = &H2F
    ''' <summary>
    ''' Ids sent from this side have the high bit set (0x81 and up), and replies from the amplifier
    ''' stay below 0x80.
    ''' </summary>
    Public Const MsgCommand As Byte = &H81
    Public Const MsgAck As Byte = &H86
    Public Const MsgTelemetryOff As Byte = &H91
    Public Const MsgTelemetryOn As Byte = &H92

    ' ---- Command identifiers ----
    Public Const CmdRequestMessage As Byte = &H1
    Public Const CmdModeChange As Byte = &H2
    Public Const CmdClearSoftFaults As Byte = &H8
    Public Const CmdAntennaBand As Byte = &H9

    ' ---- Mode codes ----
    Public Const ModeStandby As Byte = 5
    Public Const ModeOperate As Byte = 6
    Public Const ModeAtac As Byte = 8
    Public Const ModeTurnOff As Byte = 10

    ' ---- Special band values (command byte 4) ----
    Public Const BandNext As Byte = &H80
    Public Const BandPrevious As Byte = &H40

    ''' <summary>Telemetry error byte value that means no error is present.</summary>
    Public Const NoErrorCode As Integer = 255

    ''' <summary>Expected total frame length per known message id.</summary>
    Private Shared ReadOnly KnownLengths As New Dictionary(Of Byte, Integer) From {
        {MsgWrongFrame, 4},
        {MsgRequest, 5},
        {MsgConfiguration, 30},
        {MsgErrorBits, 24},
        {MsgAntennaBand, 17},
        {MsgTelemetry, 72}
    }

    ' --------------------------------------------------------------------------
    ' Checksum & framing
    ' --------------------------------------------------------------------------

    ''' <summary>
    ''' Checksum: two's complement of the unsigned byte-sum, excluding the
    ''' checksum byte itself (computed over the first <paramref name="count"/>
    ''' bytes of <paramref name="data"/>).
    ''' </summary>
    Public Shared Function Checksum(data As Byte(), count As Integer) As Byte
        ' An Integer cannot overflow here: even 72 bytes of 0xFF sum to only 18,360.
        Dim sum As Integer = 0
        For i As Integer = 0 To count - 1
            sum += data(i)
        Next
        ' Worked example with the telemetry-on frame 55 92 04: the sum is 235 (0xEB), so the
        ' result is 256 - 235 = 21 (0x15), and the four bytes then total 256. The final And 255
        ' turns a low byte of 0 into 0 instead of 256, which CByte would reject.
        Dim result As Integer = (256 - (sum And &HFF)) And &HFF
        Return CByte(result)
    End Function

    ''' <summary>
    ''' Returns True when the total byte-sum of <paramref name="count"/> bytes
    ''' starting at <paramref name="offset"/> is 0 modulo 256, i.e. the frame's
    ''' checksum byte is consistent with the rest of the frame.
    ''' </summary>
    Public Shared Function IsChecksumValid(data As Byte(), offset As Integer, count As Integer) As Boolean
        Dim sum As Integer = 0
        For i As Integer = offset To offset + count - 1
            sum += data(i)
        Next
        ' The checksum byte is included in the sum here, so a consistent frame always totals a
        ' multiple of 256.
        Return (sum And &HFF) = 0
    End Function

    ''' <summary>Build a complete frame: start, id, total length (incl. start + checksum), payload, checksum.</summary>
    Public Shared Function BuildFrame(messageId As Byte, payload As Byte()) As Byte()
        ' A Nothing payload is treated like an empty one and gives a 4-byte frame.
        Dim payloadLength As Integer = If(payload Is Nothing, 0, payload.Length)
        Dim total As Integer = payloadLength + 4
        Dim frame(total - 1) As Byte
        frame(0) = StartByte
        frame(1) = messageId
        ' CByte throws an OverflowException once total passes 255, so payloads are limited to 251
        ' bytes.
        frame(2) = CByte(total)
        If payloadLength > 0 Then
            Array.Copy(payload, 0, frame, 3, payloadLength)
        End If
        ' The checksum slot is still zero when this runs, and it is excluded by passing total - 1
        ' as the count.
        frame(total - 1) = Checksum(frame, total - 1)
        Return frame
    End Function

    ' --------------------------------------------------------------------------
    ' Request message construction (DTM -> PA)
    ' --------------------------------------------------------------------------

    ''' <summary>Generic command frame [0x81][cmd][param high][param low][00].</summary>
    Public Shared Function BuildCommand(command As Byte, parameter As Integer) As Byte()
        ' Only the low 16 bits are kept, and they are written high byte first, the reverse of the
        ' little-endian order used in responses. Parameter 0x0305 becomes the bytes 03 05, inside
        ' the 8-byte frame 55 81 08 cmd 03 05 00 checksum.
        Dim p As Integer = parameter And &HFFFF
        Return BuildFrame(MsgCommand, New Byte() {command, CByte(p >> 8), CByte(p And &HFF), 0})
    End Function

    ''' <summary>Mode-change request (ON_LINE / STANDBY / ATAC_ON / TURN_OFF).</summary>
    Public Shared Function BuildModeChange(mode As Byte) As Byte()
        ' Only the four modes this side may request are accepted; any other value throws instead
        ' of being sent.
        Select Case mode
            Case ModeStandby, ModeOperate, ModeAtac, ModeTurnOff
                ' The mode travels in the low parameter byte, so operate produces the payload 02
                ' 00 06 00.
                Return BuildCommand(CmdModeChange, mode)
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(mode), $"Mode 0x{mode:X2} is not sent by DTM.")
        End Select
    End Function

    Public Shared Function BuildOperate() As Byte()
        Return BuildModeChange(ModeOperate)
    End Function

    Public Shared Function BuildStandby() As Byte()
        Return BuildModeChange(ModeStandby)
    End Function

    ''' <summary>PA TURN_OFF request.</summary>
    Public Shared Function BuildPowerOff() As Byte()
        Return BuildModeChange(ModeTurnOff)
    End Function

    Public Shared Function BuildAtac() As Byte()
        Return BuildModeChange(ModeAtac)
    End Function

    Public Shared Function BuildClearSoftFaults() As Byte()
        Return BuildCommand(CmdClearSoftFaults, 0)
    End Function

    ''' <summary>
    ''' ANTENNA_BAND command. <paramref name="antenna"/> is 1-10;
    ''' <paramref name="band"/> is 1-10 or BandNext/BandPrevious.
    ''' </summary>
    Public Shared Function BuildAntennaBand(antenna As Integer, band As Integer) As Byte()
        ' Checked before encoding because the antenna shares the 16-bit parameter with the band;
        ' an antenna above 255 would spill past the high byte.
        If antenna < 1 OrElse antenna > 10 Then Throw New ArgumentOutOfRangeException(NameOf(antenna))
        If Not ((band >= 1 AndAlso band <= 10) OrElse band = BandNext OrElse band = BandPrevious) Then
            Throw New ArgumentOutOfRangeException(NameOf(band))
        End If
        ' Antenna in the high byte, band in the low byte. Antenna 2 with BandNext (0x80) gives
        ' 0x0280 and the payload bytes 09 02 80 00.
        Return BuildCommand(CmdAntennaBand, (antenna << 8) Or band)
    End Function

    ''' <summary>REQUEST_MESSAGE (outside telemetry mode) for a given message id.</summary>
    Public Shared Function BuildRequestMessage(messageId As Byte) As Byte()
        ' The requested id goes into the low parameter byte, with a zero high byte.
        Return BuildCommand(CmdRequestMessage, messageId)
    End Function

    Public Shared Function BuildTelemetryOn() As Byte()
        ' No payload, so this is the minimal 4-byte frame whose checksum works out to 0x15.
        Return BuildFrame(MsgTelemetryOn, Nothing)
    End Function

    Public Shared Function BuildTelemetryOff() As Byte()
        Return BuildFrame(MsgTelemetryOff, Nothing)
    End Function

    Public Shared Function BuildAck(messageId As Byte) As Byte()
        ' Produces the 5-byte frame 55 86 05 id checksum, echoing the id being acknowledged.
        Return BuildFrame(MsgAck, New Byte() {messageId})
    End Function

    ' --------------------------------------------------------------------------
    ' Response message parsing (PA -> DTM)
    ' --------------------------------------------------------------------------

    ''' <summary>True for message ids the DTM must acknowledge with [86][id].</summary>
    Public Shared Function RequiresAck(messageId As Byte) As Boolean
        ' Every id except telemetry requires an ack, including WRONG_FRAME and ids the protocol
        ' table does not list.
        Return messageId <> MsgTelemetry
    End Function

    ''' <summary>Expected total length for a known message id, or 0 when unknown.</summary>
    Public Shared Function ExpectedLength(messageId As Byte) As Integer
        Dim length As Integer
        ' An id not in the table returns 0, which the frame reader treats as "any length within
        ' the min/max bounds".
        If KnownLengths.TryGetValue(messageId, length) Then
            Return length
        End If
        Return 0
    End Function

    ''' <summary>Little-endian 16-bit read.</summary>
    Public Shared Function ReadUInt16LE(frame As Byte(), offset As Integer) As Integer
        ' Low byte first, so the bytes E8 03 give 1000.
        Return CInt(frame(offset)) Or (CInt(frame(offset + 1)) << 8)
    End Function

    ''' <summary>Decode a 72-byte telemetry frame. Returns False on any structural error.</summary>
    Public Shared Function TryDecodeTelemetry(frame As Byte(), ByRef telemetry As AcomSTelemetry) As Boolean
        ' The out value is cleared first, so every False return leaves the caller holding Nothing,
        ' never a stale object.
        telemetry = Nothing

        If frame Is Nothing OrElse frame.Length <> MaxFrameLength Then Return False
        ' The length byte must equal the telemetry size as well as the array length, so a frame
        ' with a matching id but a wrong declared length is refused.
        If frame(0) <> StartByte OrElse frame(1) <> MsgTelemetry OrElse frame(2) <> MaxFrameLength Then Return False
        If Not IsChecksumValid(frame, 0, frame.Length) Then Return False

        ' A raw value of 255 means no error and is stored as -1, so a real code can never be
        ' confused with "none".
        Dim errorCode As Integer = frame(66)

        ' The raw values are scaled by fixed divisors: DC and drive power in tenths of a watt, SWR
        ' in hundredths (raw 150 gives 1.50), HV in tenths of a volt and drain current in
        ' milliamps. Byte 69 is split into two nibbles, so 0x35 gives fan speed 3 and LPF channel
        ' 5. Bytes not listed here are not decoded.
        telemetry = New AcomSTelemetry With {
            .ModeByte = frame(3),
            .Flags1 = ReadUInt16LE(frame, 4),
            .Flags2 = ReadUInt16LE(frame, 6),
            .DcPowerW = ReadUInt16LE(frame, 8) / 10.0,
            .TemperatureRaw = ReadUInt16LE(frame, 16),
            .DrivePowerW = ReadUInt16LE(frame, 20) / 10.0,
            .ForwardPowerW = ReadUInt16LE(frame, 22),
            .ReflectedPowerW = ReadUInt16LE(frame, 24),
            .Swr = ReadUInt16LE(frame, 26) / 100.0,
            .HvVolts = ReadUInt16LE(frame, 40) / 10.0,
            .DrainCurrentA = ReadUInt16LE(frame, 44) / 1000.0,
            .FrequencyKhz = ReadUInt16LE(frame, 48),
            .ErrorCode = If(errorCode = NoErrorCode, -1, errorCode),
            .ErrorParameter = ReadUInt16LE(frame, 67),
            .FanSpeed = (CInt(frame(69)) >> 4) And &HF,
            .LpfChannel = CInt(frame(69)) And &HF,
            .ErrorIsLastHardFault = (frame(70) And 1) <> 0
        }
        ' Reached only after all three structural checks pass, so the out value is never Nothing
        ' when this returns True.
        Return True
    End Function

    ''' <summary>Decode a 17-byte ANTENNA_BAND message.</summary>
    Public Shared Function TryDecodeAntennaBand(frame As Byte(), ByRef info As AcomSAntennaBand) As Boolean
        ' Cleared first so a rejected frame leaves the caller with Nothing.
        info = Nothing

        If frame Is Nothing OrElse frame.Length <> 17 Then Return False
        If frame(0) <> StartByte OrElse frame(1) <> MsgAntennaBand OrElse frame(2) <> 17 Then Return False
        If Not IsChecksumValid(frame, 0, frame.Length) Then Return False

        ' Bytes 3-7 are single-byte fields and bytes 8-15 hold four little-endian kHz bounds, band
        ' low and high then segment low and high. Byte 16 is the checksum and is not read as data.
        info = New AcomSAntennaBand With {
            .Antenna = frame(3),
            .AntennaType = frame(4),
            .Band = frame(5),
            .SegmentCount = frame(6),
            .Segment = frame(7),
            .BandLowKhz = ReadUInt16LE(frame, 8),
            .BandHighKhz = ReadUInt16LE(frame, 10),
            .SegmentLowKhz = ReadUInt16LE(frame, 12),
            .SegmentHighKhz = ReadUInt16LE(frame, 14)
        }
        Return True
    End Function

    ''' <summary>
    ''' Decode an ERROR_BITS frame. Each set bit becomes a soft-fault index
    ''' '(byte - 3) * 8 + bit'. Returns an empty list for any malformed frame.
    ''' </summary>
    Public Shared Function DecodeErrorBits(frame As Byte()) As List(Of Integer)
        ' A new list is returned on every path, so callers get an empty list, never Nothing, for a
        ' bad frame.
        Dim indices As New List(Of Integer)

        If frame Is Nothing OrElse frame.Length <> 24 Then Return indices
        If frame(0) <> StartByte OrElse frame(1) <> MsgErrorBits OrElse frame(2) <> 24 Then Return indices
        If Not IsChecksumValid(frame, 0, frame.Length) Then Return indices

        ' Bytes 3-22 are the 20 bitmap bytes, giving indices 0-159; byte 23 is the checksum.
        For byteIndex As Integer = 3 To 22
            Dim value As Integer = frame(byteIndex)
            ' Zero bytes are skipped, since most of the bitmap is usually clear.
            If value = 0 Then Continue For
            For bit As Integer = 0 To 7
                If (value And (1 << bit)) <> 0 Then
                    ' Bits are taken least significant first. Byte 4 holding 0x21 sets bits 0 and
                    ' 5, which gives indices 8 and 13.
                    indices.Add((byteIndex - 3) * 8 + bit)
                End If
            Next
        Next

        Return indices
    End Function

    ''' <summary>Human-readable label for a soft-fault index.</summary>
    Public Shared Function ErrorText(code As Integer) As String
        Dim text As String = Nothing
        ' Indices are looked up in ErrorTexts, which is defined further down the class but is
        ' shared and initialized before first use.
        If ErrorTexts.TryGetValue(code, text) Then Return text
        ' Indices with no text fall back to a hex label, so index 20 is shown as "ERROR 0x14".
        Return $"ERROR 0x{code:X2}"
    End Function

    ' LPF channel index (telemetry byte 69, low 4 bits) -> band label
    Private Shared ReadOnly LpfBandLabels As String() = {
        "", "160", "80", "40/60", "30", "20", "17", "15", "12", "10", "6", "4"
    }

    ' Soft-fault texts (ERROR_BITS bytes 3-22, LSB first).
    Private Shared ReadOnly ErrorTexts As New Dictionary(Of Integer, String) From {
        {0, "HOT SWITCHING ATTEMPT"},
        {1, "OUTPUT RELAY CLOSED IT SHOULD BE OPEN"},
        {2, "OUTPUT RELAY OPEN IT SHOULD BE CLOSED"},
        {3, "DRIVE POWER DETECTED AT WRONG TIME"},
        {4, "REFLECTED POWER WARNING"},
        {5, "EXCESSIVE REFLECTED POWER"},
        {6, "DRIVE POWER TOO HIGH"},
        {7, "EXCESSIVE DRIVE POWER"},
        {8, "HOT SWITCHING ATTEMPT"},
        {9, "DRIVE FREQUENCY OUT OF RANGE"},
        {10, "FREQUENCY VIOLATION"},
        {11, "OUTPUT DISBALANCE"},
        {12, "DETECTED RF POWER AT WRONG TIME"},
        {13, "PA LOAD SWR TOO HIGH"},
        {14, "STOP TRANSMISSION FIRST"},
        {15, "REMOVE DRIVE POWER IMMEDIATELY"},
        {16, "5V TOO LOW"},
        {17, "5V TOO HIGH"},
        {18, "26V TOO LOW"},
        {19, "26V TOO HIGH"},
        {21, "PAM1 FAN SPEED TOO LOW"},
        {22, "PAM2 FAN SPEED TOO LOW"},
        {23, "LPF FAN SPEED TOO LOW"},
        {24, "PAM1 DISSIPATION POWER TOO HIGH"},
        {25, "PAM2 DISSIPATION POWER TOO HIGH"},
        {26, "PAM1 DISSIPATION POWER WARNING"},
        {27, "PAM2 DISSIPATION POWER WARNING"},
        {28, "PAM1 TEMPERATURE TOO HIGH"},
        {29, "PAM2 TEMPERATURE TOO HIGH"},
        {30, "PAM1 EXCESSIVE TEMPERATURE"},
        {31, "PAM2 EXCESSIVE TEMPERATURE"},
        {32, "PAM1 HV TOO LOW"},
        {33, "PAM1 HV TOO HIGH"},
        {34, "PAM1 CURRENT SHOULD BE ZERO"},
        {35, "PAM1 IDLE CURRENT TOO LOW"},
        {36, "PAM1 CURRENT WARNING"},
        {37, "PAM1 EXCESSIVE CURRENT"},
        {38, "BIAS_1A VOLTAGE ERROR"},
        {39, "BIAS_1B VOLTAGE ERROR"},
        {40, "BIAS_1C VOLTAGE ERROR"},
        {41, "BIAS_1D VOLTAGE ERROR"},
        {42, "BIAS_1A SHOULD BE ZERO"},
        {43, "BIAS_1B SHOULD BE ZERO"},
        {44, "BIAS_1C SHOULD BE ZERO"},
        {45, "BIAS_1D SHOULD BE ZERO"},
        {46, "PAM1 GAIN TOO LOW"},
        {47, "PAM1 GAIN TOO HIGH"},
        {48, "PAM1 HV SHOULD BE ZERO"},
        {49, "PAM1 CURRENT SHOULD BE ZERO"},
        {50, "PAM1 EXCESSIVE TEMPERATURE"},
        {51, "PAM1 TEMPERATURE TOO HIGH"},
        {52, "BIAS_1A SHOULD BE ZERO"},
        {53, "BIAS_1B SHOULD BE ZERO"},
        {54, "BIAS_1C SHOULD BE ZERO"},
        {55, "BIAS_1D SHOULD BE ZERO"},
        {56, "PSU1 EXCESSIVE TEMPERATURE"},
        {57, "PAM1 EXCESSIVE CURRENT. CHECK SWR OR REDUCE DRIVE POWER"},
        {64, "PAM2 HV TOO LOW"},
        {65, "PAM2 HV TOO HIGH"},
        {66, "PAM2 CURRENT SHOULD BE ZERO"},
        {67, "PAM2 IDLE CURRENT TOO LOW"},
        {68, "PAM2 CURRENT WARNING"},
        {69, "PAM2 EXCESSIVE CURRENT"},
        {70, "BIAS_2A VOLTAGE ERROR"},
        {71, "BIAS_2B VOLTAGE ERROR"},
        {72, "BIAS_2C VOLTAGE ERROR"},
        {73, "BIAS_2D VOLTAGE ERROR"},
        {74, "BIAS_2A SHOULD BE ZERO"},
        {75, "BIAS_2B SHOULD BE ZERO"},
        {76, "BIAS_2C SHOULD BE ZERO"},
        {77, "BIAS_2D SHOULD BE ZERO"},
        {78, "PAM2 GAIN TOO LOW"},
        {79, "PAM2 GAIN TOO HIGH"},
        {80, "PAM2 HV SHOULD BE ZERO"},
        {81, "PAM2 CURRENT SHOULD BE ZERO"},
        {82, "PAM2 EXCESSIVE TEMPERATURE"},
        {83, "PAM2 TEMPERATURE TOO HIGH"},
        {84, "BIAS_2A SHOULD BE ZERO"},
        {85, "BIAS_2B SHOULD BE ZERO"},
        {86, "BIAS_2C SHOULD BE ZERO"},
        {87, "BIAS_2D SHOULD BE ZERO"},
        {88, "PSU2 EXCESSIVE TEMPERATURE"},
        {89, "PAM2 EXCESSIVE CURRENT. CHECK SWR OR REDUCE DRIVE POWER"},
        {96, "PSU1/CONTROL MALFUNCTION"},
        {97, "PSU2/CONTROL MALFUNCTION"},
        {98, "PSU1 EXCESSIVE TEMPERATURE"},
        {99, "PSU2 EXCESSIVE TEMPERATURE"},
        {100, "DISPLAY UNIT COMMUNICATION ERROR"},
        {101, "ATU MODEM EXCESSIVE TEMPERATURE"},
        {102, "ATU POWER SWITCH ALARM"},
        {103, "ATU POWER SWITCH ALARM AT POWER ON"},
        {104, "ETHERNET CONTROLLER NOT RESPONDING"},
        {105, "AUDIO MEMORY NOT RESPONDING"},
        {108, "LOSS OF AUDIO DATA"},
        {109, "LOSS OF ETHERNET SETTINGS"},
        {110, "LOSS OF EEPROM DATA"},
        {111, "LOSS OF EEPROM DATA"},
        {112, "CAT ERROR"},
        {128, "ATU NOT RESPONDING"},
        {129, "ATU-AMP COMMUNICATION ERROR"},
        {130, "AMP-ATU COMMUNICATION ERROR"},
        {131, "ASEL NOT RESPONDING"},
        {132, "ASEL-AMP COMMUNICATION ERROR"},
        {133, "AMP-ASEL COMMUNICATION ERROR"},
        {134, "NO TUNING SETTINGS PREPARED"},
        {135, "NO ANTENNA SETTINGS PREPARED"},
        {136, "ATU CAN NOT BE RE-TUNED UNTIL RF POWER IS PRESENT"},
        {137, "ANTENNA CAN NOT BE CHANGED UNTIL RF POWER IS PRESENT"},
        {138, "ATU TUNING CYCLE UNSUCCESSFUL"},
        {139, "ATU MEMORY FAIL"}
    }

    ''' <summary>LPF band label for a telemetry channel index.</summary>
    Public Shared Function LpfBandLabel(channel As Integer) As String
        ' Negative or too-large channels return an empty string rather than throwing, and channel
        ' 0 also maps to an empty string.
        If channel < 0 OrElse channel >= LpfBandLabels.Length Then Return ""
        Return LpfBandLabels(channel)
    End Function

    ''' <summary>PA temperature sensor offset in Kelvin (model dependent).</summary>
    Public Shared Function TemperatureOffset(model As String) As Integer
        ' Nothing is treated as an empty string, and the match ignores case and surrounding
        ' spaces, so " 700s " returns 282. Any unlisted model gets the plain Celsius-to-Kelvin
        ' offset of 273.
        Select Case If(model, "").Trim().ToUpperInvariant()
            Case "500S", "700S", "2020S" : Return 282
            Case "1200S" : Return 281
            Case Else : Return 273
        End Select
    End Function

End Class
End Namespace
