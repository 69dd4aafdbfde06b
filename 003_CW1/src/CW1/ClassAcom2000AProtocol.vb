Option Strict On

Namespace CW1

''' <summary>
''' Protocol definitions of the ACOM 2000A amplifier.
'''
''' A frame goes like this &lt;destination&gt;&lt;source&gt;&lt;command&gt; &lt;parameter1&gt;..&lt;parameterN&gt;&lt;NULL&gt;.
''' Most numbers are <i>dec-to-ASCII</i>: printable, with the most
''' significant digit first. One byte becomes two characters — every
''' nibble is added to 0x30.
''' </summary>
Public NotInheritable Class ClassAcom2000AProtocol

    ''' <summary>First byte of an amplifier address ('@').</summary>
    Public Const TypeAmplifier As Integer = &H40
    ''' <summary>First byte of an antenna selector address ('P').</summary>
    Public Const TypeSelector As Integer = &H50
    ''' <summary>First byte of a transceiver address ('`').</summary>
    Public Const TypeTransceiver As Integer = &H60
    ''' <summary>First byte of a controlling PC address ('p').</summary>
    Public Const TypePc As Integer = &H70

    ''' <summary>Address every equipment listens to.</summary>
    Public Const BroadcastAddress As Byte = &HFF

    ''' <summary>Default address of the amplifier itself ('A').</summary>
    Public Const DefaultAmplifierAddress As Byte = &H41
    ''' <summary>Default address of the PC ('q').</summary>
    Public Const DefaultPcAddress As Byte = &H71

    ''' <summary>Unsolicited byte range of the forward power LED.</summary>
    Public Const ForwardLedFirst As Integer = &H80
    ''' <summary>
    ''' Both limits are inclusive. 0x80 .. 0x90 gives the 17 forward levels 0 .. 16.
    ''' </summary>
    Public Const ForwardLedLast As Integer = &H90
    ''' <summary>Unsolicited byte range of the reflected power LED.</summary>
    Public Const ReflectedLedFirst As Integer = &HA0
    ''' <summary>
    ''' Also inclusive. 0xA0 .. 0xA8 gives the reflected levels 0 .. 8.
    ''' </summary>
    Public Const ReflectedLedLast As Integer = &HA8

    ''' <summary>Range of both LEDs, in watts, at the +16 / +8 extreme.</summary>
    Public Const ForwardLedFullScaleW As Double = 2400
    ''' <summary>
    ''' ForwardLedFullScaleW pairs with forward level 16 and this one with reflected level 8. The
    ''' watt helpers scale linearly from zero.
    ''' </summary>
    Public Const ReflectedLedFullScaleW As Double = 450

    ''' <summary>Maximum length of a frame in the ACOM 2000A.</summary>
    Public Const MaxFrameLength As Integer = 255

    ''' <summary>Fixed amount of segments of the ACOM 2000A.</summary>
    Public Const SegmentCount As Integer = 250

    ''' <summary>Letters the amplifier knows how to measure, in index order.</summary>
    Public Const MeasurementLetters As String = "befhijklmnopqrstwxyz"

    ''' <summary>Highest frequency covered by the segment table.</summary>
    Public Const SegmentTopKhz As Integer = 30000

    ''' <summary>
    ''' Indexed by the position of the letter in MeasurementLetters. This array and MeasurementUnits
    ''' must keep their 20 entries in that same order.
    ''' </summary>
    Private Shared ReadOnly MeasurementNames() As String = { _
        "BIAS", "DC-INPUT", "DRIVE", "FREQ.", "FWD-P", "FIL-V", "GAIN", "HV", _
        "IF-FRONT", "IF-REAR", "I-GRID", "I-PLATE", "I-SCREEN", "MAINS", _
        "PLATE-RF", "RFL-P", "SCREEN-V", "TEMP-F", "TEMP-R", "VSWR"}

    Private Shared ReadOnly MeasurementUnits() As String = { _
        "V", "W", "W", "kHz", "W", "V", "dB", "V", "A", "A", "mA", "mA", "mA", _
        "V", "V", "W", "V", "°C", "°C", ""}

    ''' <summary>
    ''' Indexed by the band number of a W1 answer. Index 0 is the empty label, and
    ''' TryDecodeSegmentInfo rejects any band at or past the end of this array.
    ''' </summary>
    Private Shared ReadOnly BandLabels() As String = _
        {"", "160", "80", "40", "30", "20", "17", "15", "12", "10"}

    ''' <summary>
    ''' Codes absent from this table still decode. ErrorText reports them as an unknown code with
    ''' the number.
    ''' </summary>
    Private Shared ReadOnly ErrorTexts As New Dictionary(Of Integer, String) From { _
        {1, "COVER INTERLOCK OPEN"}, _
        {2, "+5V TOO HIGH"}, _
        {3, "+12V TOO HIGH"}, _
        {4, "-12V TOO HIGH"}, _
        {5, "LINE VOLTAGE TOO HIGH"}, _
        {7, "SCREEN VOLTAGE ON BEFORE TIMEOUT OVER"}, _
        {8, "IG2 PRESENT IT SHOULD BE ZERO"}, _
        {9, "IG1 PRESENT IT SHOULD BE ZERO"}, _
        {10, "Ip PRESENT IT SHOULD BE ZERO"}, _
        {13, "+48V TOO HIGH"}, _
        {14, "ANTENNA RELAY CLOSED IT SHOULD BE OPEN"}, _
        {15, "INPUT RELAY CLOSED IT SHOULD BE OPEN"}, _
        {16, "QSK BREAK IN FAULT PROCESSOR CONFLICT"}, _
        {17, "RF PLATE PRESENT IT SHOULD BE ZERO"}, _
        {18, "RF GRID POWER PRESENT IT SHOULD BE ZERO"}, _
        {19, "HEATERS ON BEFORE TIMEOUT STARTED"}, _
        {21, "REAR TUBE EXHAUST TEMP TOO HIGH"}, _
        {22, "FRONT TUBE EXHAUST TEMP TOO HIGH"}, _
        {23, "HV TOO LOW AT POWER ON"}, _
        {24, "BIAS TOO LOW AT POWER ON"}, _
        {26, "G2 CURRENT TOO HIGH"}, _
        {27, "G1 EXCESSIVE GRID CURRENT"}, _
        {30, "Ip PRESENT SHOULD BE ZERO"}, _
        {31, "HEATER VOLTAGE TOO HIGH"}, _
        {33, "HEATER CURRENT TOO HIGH"}, _
        {35, "BIAS VOLTAGE TOO LOW"}, _
        {36, "G2 CONTROL CIRCUIT MALFUNCTION"}, _
        {37, "AUTOMATIC PROTECTION DRIVE POWER REMOVED"}, _
        {38, "REMOVE AND REDUCE DRIVE POWER"}, _
        {39, "HIGH VOLTAGE TOO LOW"}, _
        {40, "G2 VOLTAGE TOO LOW"}, _
        {41, "HIGH VOLTAGE TOO HIGH"}, _
        {42, "HEATER VOLTAGE TOO LOW"}, _
        {43, "HEATER CURRENT TOO LOW"}, _
        {45, "LOW AIRFLOW"}, _
        {46, "ANTENNA RELAY OPEN IT SHOULD BE CLOSED"}, _
        {47, "DRIVE POWER TOO HIGH"}, _
        {48, "REFLECTED POWER TOO HIGH"}, _
        {49, "EXCESSIVE PLATE CURRENT"}, _
        {50, "EXCESSIVE G2 CURRENT"}, _
        {54, "ARC FAULT"}, _
        {55, "DRIVE FREQUENCY OUT OF RANGE"}, _
        {58, "BIAS CONTROL CIRCUIT MALFUNCTION"}, _
        {59, "BAND SWITCH SYSTEM MALFUNCTION"}, _
        {60, "DETECTED RF POWER AT WRONG TIME"}, _
        {61, "ADC OVERFLOW"}, _
        {62, "MICROPROCESSOR CONFLICT"}, _
        {63, "FREQUENCY VIOLATION"}, _
        {65, "LOW GAIN"}, _
        {66, "+5V TOO LOW"}, _
        {67, "+12V TOO LOW"}, _
        {68, "-12V TOO LOW"}, _
        {69, "LINE AC VOLTAGE TOO LOW"}, _
        {70, "+48V TOO LOW"}, _
        {71, "G2 VOLTAGE TOO HIGH"}, _
        {72, "AUTO PROTECTION ARC FAULT 5 TIMES"}, _
        {73, "TUNE CAPACITOR SYSTEM MALFUNCTION"}, _
        {74, "LOAD CAPACITOR SYSTEM MALFUNCTION"}, _
        {75, "MOTOR VOLTAGE TOO LOW"}, _
        {76, "MOTOR VOLTAGE TOO HIGH"}, _
        {77, "+24V TOO LOW"}, _
        {78, "+24V TOO HIGH"}, _
        {80, "ANTENNA CONTROL UNIT MALFUNCTION"}}

    ' Lower limits of the segments, in kHz
    Private Shared ReadOnly SegmentLowKhz() As Integer = BuildSegmentTable()

    ''' <summary>
    ''' The class has only Shared members, so no instance is ever made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds the 250 lower limits from 1750 kHz upward, widening the step at fixed frequencies. A
    ''' step changes only when Low lands exactly on a Case value, so each switch point must be
    ''' reachable from the previous one by whole steps: 16 steps of 25, 57 of 50, 100 of 100, 46 of
    ''' 150, 3 of 200, 16 of 250 and 12 of 300. That makes 250 in all. Changing a step or a boundary
    ''' changes SegmentCount and every segment number after it.
    ''' </summary>
    Private Shared Function BuildSegmentTable() As Integer()
        Dim Lows As New List(Of Integer)(SegmentCount)
        Dim Low As Integer = 1750
        Dim Step_ As Integer = 25
        While Low < SegmentTopKhz
            Select Case Low
                Case 1750 : Step_ = 25
                Case 2150 : Step_ = 50
                Case 5000 : Step_ = 100
                Case 15000 : Step_ = 150
                Case 21900 : Step_ = 200
                Case 22500 : Step_ = 250
                Case 26500
                    Step_ = 300
            End Select
            Lows.Add(Low)
            ' 3500 kHz is not a whole number of 300 kHz steps, so the clamp ends the loop at
            ' SegmentTopKhz. The last segment, 29800 .. 30000, is therefore only 200 kHz wide.
            Low = Math.Min(Low + Step_, SegmentTopKhz)
        End While
        Return Lows.ToArray()
    End Function

    ''' <summary>
    ''' Address of the amplifier itself, i.e. the type byte plus the frequency
    ''' group (1 .. 15).
    ''' </summary>
    Public Shared Function AmplifierAddress(ByVal group As Integer) As Byte
        ' Group 0 is excluded because it would give the bare type byte 0x40.
        If group < 1 OrElse group > 15 Then
            Throw New ArgumentOutOfRangeException(NameOf(group))
        End If
        ' The group sits in the low nibble. Group 1 gives 0x41, the DefaultAmplifierAddress.
        Return CByte(TypeAmplifier Or group)
    End Function

    ''' <summary>Whether an address is one of the amplifier addresses.</summary>
    Public Shared Function IsAmplifierAddress(ByVal address As Integer) As Boolean
        ' Only the high nibble is compared, so 0x40 .. 0x4F all match, including 0x40, which
        ' AmplifierAddress never produces.
        Return (address And &HF0) = TypeAmplifier
    End Function

    ''' <summary>dec-to-ASCII of a single byte, two printable characters.</summary>
    Public Shared Function EncodeByte(ByVal value As Integer) As String
        If value < 0 OrElse value > &HFF Then Throw New ArgumentOutOfRangeException(NameOf(value))
        ' Example: 200 = 0xC8 becomes 0x3C and 0x38, i.e. "<8". The output characters always lie
        ' in 0x30 .. 0x3F, clear of the terminators and the LED byte ranges.
        Return ChrW(AscW("0"c) + (value >> 4)) &
               ChrW(AscW("0"c) + (value And &HF))
    End Function

    ''' <summary>Inverse of <see cref="EncodeByte"/>. Returns -1 on wrong data.</summary>
    Public Shared Function DecodeByte(ByVal high As Byte, ByVal low As Byte) As Integer
        Dim hi As Integer = high - &H30
        Dim lo As Integer = low - &H30
        ' Both characters must lie in 0x30 .. 0x3F. A real result is 0 .. 255, so -1 cannot
        ' collide with one.
        If hi < 0 OrElse hi > &HF OrElse lo < 0 OrElse lo > &HF Then Return -1
        Return (hi << 4) Or lo
    End Function

    ''' <summary>
    ''' Builds the frame of a command: the frame goes like
    ''' &lt;destination&gt;&lt;source&gt;&lt;command&gt; &lt;parameters&gt;&lt;NULL&gt;.
    ''' The terminating 0x00 separates one command from the next.
    ''' </summary>
    Public Shared Function BuildFrame(ByVal destination As Byte,
                                      ByVal source As Byte,
                                      ByVal command As String) As Byte()
        If String.IsNullOrEmpty(command) Then Throw New ArgumentException("Command is empty.", NameOf(command))
        ' Destination, source and the trailing null take three bytes, so the whole frame stays
        ' within MaxFrameLength.
        If command.Length + 3 > MaxFrameLength Then Throw New ArgumentException("Command is too long.", NameOf(command))
        Dim Buffer(command.Length + 2) As Byte
        Buffer(0) = destination
        Buffer(1) = source
        For I As Integer = 0 To command.Length - 1
            Dim LetterValue As Integer = AscW(command(I))
            ' 0x00 and 0x0D end a frame at the reader, and bytes from 0x80 up include the
            ' unsolicited LED ranges, so none of them may appear inside a command.
            If LetterValue < &H1 OrElse LetterValue > &H7F OrElse LetterValue = &HD Then
                Throw New ArgumentException(String.Format("Character 0x{0:X2} cannot travel inside a frame.", LetterValue), NameOf(command))
            End If
            Buffer(2 + I) = CByte(LetterValue)
        Next
        ' The array allocation already zeroes this byte; it is the terminator the reader waits
        ' for.
        Buffer(Buffer.Length - 1) = 0
        Return Buffer
    End Function

    Public Shared Function BuildOperate(ByVal amplifier As Byte, ByVal pc As Byte) As Byte()
        Return BuildFrame(amplifier, pc, "O")
    End Function

    Public Shared Function BuildStandby(ByVal amplifier As Byte, ByVal pc As Byte) As Byte()
        Return BuildFrame(amplifier, pc, "S")
    End Function

    Public Shared Function BuildPowerOff(ByVal amplifier As Byte, ByVal pc As Byte) As Byte()
        Return BuildFrame(amplifier, pc, "0")
    End Function

    ''' <summary>Asks for status 7. The answer comes to the PC.</summary>
    Public Shared Function BuildStatusRequest(ByVal amplifier As Byte, ByVal pc As Byte) As Byte()
        Return BuildFrame(amplifier, pc, "W7")
    End Function

    ''' <summary>Selects an antenna, 0 .. 9.</summary>
    Public Shared Function BuildSelectAntenna(ByVal amplifier As Byte, ByVal pc As Byte, ByVal antenna As Integer) As Byte()
        If antenna < 0 OrElse antenna > 9 Then Throw New ArgumentOutOfRangeException(NameOf(antenna))
        ' The antenna travels as a single digit '0' .. '9', not as dec-to-ASCII.
        Return BuildFrame(amplifier, pc, "W3" & ChrW(AscW("0"c) + antenna))
    End Function

    ''' <summary>Selects a frequency segment, a number from 0 to 249.</summary>
    Public Shared Function BuildSelectSegment(ByVal amplifier As Byte, ByVal pc As Byte, ByVal segment As Integer) As Byte()
        If segment < 0 OrElse segment >= SegmentCount Then Throw New ArgumentOutOfRangeException(NameOf(segment))
        ' Example: segment 93 = 0x5D gives "W25=".
        Return BuildFrame(amplifier, pc, "W2" & EncodeByte(segment))
    End Function

    ''' <summary>
    ''' Starts a secondary measurement, two different letters among "befhijklmnopqrstwxyz".
    ''' It runs until a <see cref="BuildStopMeasuring"/> is sent.
    ''' </summary>
    Public Shared Function BuildStartMeasuring(ByVal amplifier As Byte, ByVal pc As Byte, ByVal first As Char, ByVal second As Char) As Byte()
        If Not IsMeasurementLetter(first) Then Throw New ArgumentOutOfRangeException(NameOf(first))
        If Not IsMeasurementLetter(second) Then Throw New ArgumentOutOfRangeException(NameOf(second))
        If first = second Then Throw New ArgumentException("The two measurements must differ.")
        Return BuildFrame(amplifier, pc, "M" & first & second)
    End Function

    Public Shared Function BuildStopMeasuring(ByVal amplifier As Byte, ByVal pc As Byte) As Byte()
        Return BuildFrame(amplifier, pc, "MM")
    End Function

    ''' <summary>Sets the default tuning of a segment and antenna pair.</summary>
    Public Shared Function BuildSetDefaultTuning(ByVal amplifier As Byte, ByVal pc As Byte,
                                                 ByVal segment As Integer,
                                                 ByVal antenna As Integer) As Byte()
        If segment < 0 OrElse segment >= SegmentCount Then Throw New ArgumentOutOfRangeException(NameOf(segment))
        If antenna < 0 OrElse antenna > 9 Then Throw New ArgumentOutOfRangeException(NameOf(antenna))
        ' Example: segment 93 with antenna 2 gives "W85=2".
        Return BuildFrame(amplifier, pc, "W8" & EncodeByte(segment) & ChrW(AscW("0"c) + antenna))
    End Function

    ''' <summary>Clears the frequency cell.</summary>
    Public Shared Function BuildClearFrequencyCell(ByVal amplifier As Byte, ByVal pc As Byte) As Byte()
        Return BuildFrame(amplifier, pc, "F")
    End Function

    ''' <summary>Asks for the tune marker.</summary>
    Public Shared Function BuildTuneMarkerRequest(ByVal amplifier As Byte, ByVal pc As Byte) As Byte()
        Return BuildFrame(amplifier, pc, "P")
    End Function

    ''' <summary>
    ''' Asks for an automatic tuning. The amplifier answers with a Q frame:
    ''' 0 no match, 1 close enough, 2 perfect match, 3 no tune at all was done.
    ''' </summary>
    Public Shared Function BuildStartAutoTune(ByVal amplifier As Byte, ByVal pc As Byte) As Byte()
        Return BuildFrame(amplifier, pc, "Q")
    End Function

    ''' <summary>Decodes a P answer, the tune marker (two dec-to-ASCII digits or one digit).</summary>
    Public Shared Function TryDecodeTuneMarker(ByVal message As Acom2000AMessage, ByRef marker As Integer) As Boolean
        marker = 0
        If Not IsFrame(message, "P", 1) Then Return False
        Dim Parameters() As Byte = message.Parameters
        ' The two-character form wins whenever both characters decode. Only otherwise is the first
        ' character read alone.
        If Parameters.Length >= 2 Then
            Dim Two As Integer = DecodeByte(Parameters(0), Parameters(1))
            If Two >= 0 Then
                marker = Two
                Return True
            End If
        End If
        ' In the single form, one character '0' .. '?' carries markers 0 .. 15.
        Dim Single_ As Integer = Parameters(0) - AscW("0"c)
        If Single_ < 0 OrElse Single_ > 15 Then Return False
        marker = Single_
        Return True
    End Function

    ''' <summary>Decodes a Q answer: 0 no match, 1 close enough, 2 perfect match, 3 no tune at all.</summary>
    Public Shared Function TryDecodeTuneResult(ByVal message As Acom2000AMessage, ByRef result As Integer) As Boolean
        result = -1
        If Not IsFrame(message, "Q", 1) Then Return False
        ' IsFrame guarantees at least one parameter. Only the characters '0' .. '3' are accepted.
        Dim Value As Integer = message.Parameters(0) - AscW("0"c)
        If Value < 0 OrElse Value > 3 Then Return False
        result = Value
        Return True
    End Function

#Region "Secondary measurements"

    Public Shared Function IsMeasurementLetter(ByVal letter As Char) As Boolean
        Return MeasurementLetters.IndexOf(letter) >= 0
    End Function

    ''' <summary>The long name of a measurement, "" on a wrong letter.</summary>
    Public Shared Function MeasurementName(ByVal letter As Char) As String
        Dim Index As Integer = MeasurementLetters.IndexOf(letter)
        Return If(Index >= 0, MeasurementNames(Index), "")
    End Function

    ''' <summary>The unit of a measurement, "" on a wrong letter or when it has none.</summary>
    Public Shared Function MeasurementUnit(ByVal letter As Char) As String
        Dim Index As Integer = MeasurementLetters.IndexOf(letter)
        Return If(Index >= 0, MeasurementUnits(Index), "")
    End Function

    ''' <summary>
    ''' Decodes the physical value carried by a measurement answer. On false the
    ''' message is not a measurement, the value is not usable.
    ''' </summary>
    Public Shared Function TryDecodeMeasurement(ByVal message As Acom2000AMessage, ByRef value As Double) As Boolean
        value = 0
        If message Is Nothing OrElse message.Kind <> Acom2000AMessageKind.Frame Then Return False
        If message.Command Is Nothing OrElse message.Command.Length <> 1 Then Return False
        Dim Letter As Char = message.Command(0)
        If Not IsMeasurementLetter(Letter) Then Return False
        Dim Parameters() As Byte = message.Parameters
        ' These four letters carry two dec-to-ASCII bytes, n and m, so they need four parameter
        ' characters. The other letters use n only and leave Second at 0.
        Dim TwoBytes As Boolean = Letter = "e"c OrElse Letter = "k"c OrElse Letter = "z"c OrElse Letter = "h"c
        If Parameters.Length < If(TwoBytes, 4, 2) Then Return False
        Dim First As Integer = DecodeByte(Parameters(0), Parameters(1))
        If First < 0 Then Return False
        Dim Second As Integer = 0
        If TwoBytes Then
            Second = DecodeByte(Parameters(2), Parameters(3))
            If Second < 0 Then Return False
        End If

        ' Every letter of MeasurementLetters needs a Case here, or its answer would return True
        ' with value 0.
        Select Case Letter
            Case "b"c ' bias -> -n/2
                ' Example: n = 80 gives -40.
                value = (-First) / 2.0
            Case "e"c ' filament volt -> n * m * 0.16
                value = First * Second * 0.16
            Case "f"c ' drive pow -> n*n/512
                value = First * First / 512.0
            Case "h"c ' gain -> (n * 2^8 + m)*2
                value = ((First << 8) Or Second) * 2.0
            Case "i"c ' ig1 -> n*n/16
                value = First * First / 16.0
            Case "j"c ' ig2 -> n/16
                value = First / 16.0
            Case "k"c ' vswr -> 10log(32n*n/(m*m))
                ' If either byte is zero, the result is NaN instead of a division by zero or a
                ' logarithm of zero. True is still returned.
                value = If(Second = 0 OrElse First = 0, Double.NaN,
                           10 * Math.Log10(32 * First * First / (Second * CDbl(Second))))
            Case "l"c ' hv -> n*16
                value = First * 16.0
            Case "m"c ' ip -> n/16
                value = First / 16.0
            Case "n"c ' ip -> n/16
                value = First / 16.0
            Case "o"c ' vf -> n/10
                value = First / 10.0
            Case "p"c ' rf Pwr out -> n*10
                value = First * 10.0
            Case "q"c ' rflc Pwr -> n
                value = First
            Case "r"c ' Vg -> n*10/8
                value = First * 10.0 / 8.0
            Case "s"c ' Vfila -> n*12
                value = First * 12.0
            Case "t"c ' Vp -> n*n/100
                value = First * First / 100.0
            Case "w"c ' Temp -> n*2
                value = First * 2.0
            Case "x"c, "y"c ' Temp -> (n-136)*2
                ' Example: n = 150 gives 28. The offset 136 is 0x88, the same one ErrorText
                ' applies to codes 21 and 22.
                value = (First - 136) * 2.0
            Case "z"c ' vswr -> (2.5*n + m)/(2.5*n - m)
                ' Example: n = 40, m = 20 gives (100 + 20) / (100 - 20) = 1.5. When both are zero
                ' the value is NaN. When m reaches 2.5 n the ratio would divide by zero or turn
                ' negative, so it is reported as infinite.
                Dim Denominator As Double = 2.5 * First - Second
                If First = 0 AndAlso Second = 0 Then
                    value = Double.NaN
                ElseIf Denominator <= 0 Then
                    value = Double.PositiveInfinity
                Else
                    value = (2.5 * First + Second) / Denominator
                End If
        End Select
        ' True also covers NaN and infinite values, so callers must test for them before display
        ' or arithmetic.
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Decodes a U answer, i.e. the status of the front panel leds. The
    ''' protection and heater leds take two bits each: bit 1 blinking, bit 2 lit.
    ''' </summary>
    Public Shared Function TryDecodeLedStatus(ByVal message As Acom2000AMessage, ByRef status As Acom2000ALedStatus) As Boolean
        status = Nothing
        If Not IsFrame(message, "U", 2) Then Return False
        ' Each character carries one nibble: '0' .. '?' stand for 0 .. 15.
        Dim ProtectionHeater As Integer = message.Parameters(0) - AscW("0"c)
        Dim OperateDrivePlate As Integer = message.Parameters(1) - AscW("0"c)
        If ProtectionHeater < 0 OrElse ProtectionHeater > 15 OrElse
           OperateDrivePlate < 0 OrElse OperateDrivePlate > 15 Then Return False
        ' Example: '9' = 1001b sets protection to Lit (bits 10) and heater to Blinking (bits 01).
        ' The second character gives operate, drive and plate in bits 0, 1 and 2.
        status = New Acom2000ALedStatus With {
            .Protection = TwoBitLed(ProtectionHeater >> 2 And 3),
            .Heater = TwoBitLed(ProtectionHeater And 3),
            .Operate = (OperateDrivePlate And 1) <> 0,
            .Drive = (OperateDrivePlate And 2) <> 0,
            .Plate = (OperateDrivePlate And 4) <> 0}
        Return True
    End Function

    Private Shared Function TwoBitLed(ByVal bits As Integer) As Acom2000ALedState
        ' When both bits are set, blinking takes precedence over lit.
        If (bits And 1) <> 0 Then Return Acom2000ALedState.Blinking
        If (bits And 2) <> 0 Then Return Acom2000ALedState.Lit
        Return Acom2000ALedState.Off
    End Function

    Public Shared Function TryDecodeSegmentInfo(ByVal message As Acom2000AMessage, ByRef info As Acom2000ASegmentInfo) As Boolean
        info = Nothing
        ' The five characters are two for the segment, then the antenna digit, the user-tuned flag
        ' '0' or '1', and the band digit.
        If Not IsFrame(message, "W1", 5) Then Return False
        Dim Parameters() As Byte = message.Parameters
        Dim Segment As Integer = DecodeByte(Parameters(0), Parameters(1))
        Dim Antenna As Integer = Parameters(2) - AscW("0"c)
        Dim UserTuned As Integer = Parameters(3) - AscW("0"c)
        Dim Band As Integer = Parameters(4) - AscW("0"c)
        ' A DecodeByte failure gives -1, which is rejected here as well.
        If Segment < 0 OrElse Segment >= SegmentCount Then Return False
        If Antenna < 0 OrElse Antenna > 9 OrElse UserTuned < 0 OrElse UserTuned > 1 Then Return False
        If Band < 0 OrElse Band >= BandLabels.Length Then Return False
        info = New Acom2000ASegmentInfo With {
            .Segment = Segment,
            .Antenna = Antenna,
            .IsUserTuned = UserTuned = 1,
            .Band = Band}
        Return True
    End Function

    Public Shared Function TryDecodeAirTemperatureBars(ByVal message As Acom2000AMessage, ByRef bars As Integer) As Boolean
        bars = 0
        If Not IsFrame(message, "I", 1) Then Return False
        Dim Value As Integer = message.Parameters(0) - AscW("0"c)
        ' A single character '0' .. '=' carries 0 .. 13 bars.
        If Value < 0 OrElse Value > 13 Then Return False
        bars = Value
        Return True
    End Function

    ''' <summary>Decodes an E answer: the error code and, when present, its parameter.</summary>
    Public Shared Function TryDecodeError(ByVal message As Acom2000AMessage,
                                          ByRef code As Integer,
                                          ByRef parameter As Integer) As Boolean
        code = 0
        parameter = -1
        If Not IsFrame(message, "E", 2) Then Return False
        Dim Parameters() As Byte = message.Parameters
        Dim Codewise As Integer = DecodeByte(Parameters(0), Parameters(1))
        If Codewise < 0 Then Return False
        code = Codewise
        ' The parameter stays -1 when it is absent or does not decode, and ErrorText treats -1 as
        ' no parameter.
        If Parameters.Length >= 4 Then parameter = DecodeByte(Parameters(2), Parameters(3))
        Return True
    End Function

    ''' <summary>The text associated to an error code.</summary>
    Public Shared Function ErrorText(ByVal code As Integer, ByVal parameter As Integer) As String
        Dim Description As String = Nothing
        If Not ErrorTexts.TryGetValue(code, Description) Then
            Return String.Format("UNKNOWN ERROR CODE {0}", code)
        End If
        If parameter >= 0 Then
            Select Case code
                Case 21, 22
                    ' Example: parameter 0xA0 = 160 gives (160 - 136) * 2 = 48 °C, the same scale
                    ' as the x and y measurements.
                    Description &= String.Format(" {0} {1}C", (parameter - &H88) * 2, ChrW(&HB0))
                Case 48
                    ' Uses integer division: parameter 150 gives 22500 \ 100 = 225 W.
                    Description &= String.Format(" = {0} W", parameter * parameter \ 100)
            End Select
        End If
        Return Description
    End Function

    ''' <summary>The band label of the front selector ("", "160", "80", .. , "10").</summary>
    Public Shared Function BandLabel(ByVal band As Integer) As String
        If band < 0 OrElse band >= BandLabels.Length Then Return ""
        Return BandLabels(band)
    End Function

#Region "Segment table"

    ''' <summary>Lower limit, in kHz, of a segment (0 .. 249).</summary>
    Public Shared Function SegmentLowerKhz(ByVal segment As Integer) As Integer
        If segment < 0 OrElse segment >= SegmentLowKhz.Length Then Throw New ArgumentOutOfRangeException(NameOf(segment))
        Return SegmentLowKhz(segment)
    End Function

    ''' <summary>Upper limit, in kHz, of a segment.</summary>
    Public Shared Function SegmentUpperKhz(ByVal segment As Integer) As Integer
        If segment < 0 OrElse segment >= SegmentLowKhz.Length Then Throw New ArgumentOutOfRangeException(NameOf(segment))
        If segment = SegmentLowKhz.Length - 1 Then Return SegmentTopKhz
        Return SegmentLowKhz(segment + 1)
    End Function

    ''' <summary>Segment containing a frequency, -1 when outside the amplifier coverage.</summary>
    Public Shared Function SegmentFromFrequency(ByVal frequencyKhz As Integer) As Integer
        ' Frequencies below 1750 kHz or above 30000 kHz lie outside every segment.
        If frequencyKhz < SegmentLowKhz(0) OrElse frequencyKhz > SegmentTopKhz Then Return -1
        ' The top limit is closed and belongs to the last segment, 249.
        If frequencyKhz = SegmentTopKhz Then Return SegmentLowKhz.Length - 1
        Dim Index As Integer = Array.BinarySearch(SegmentLowKhz, frequencyKhz)
        ' An exact lower limit starts its own segment. Otherwise the complement of the
        ' BinarySearch result points at the first larger limit, and the frequency belongs to the
        ' segment before it. Example: 7050 kHz lies between 7000 (segment 93) and 7100, giving 93.
        Return If(Index >= 0, Index, (Not Index) - 1)
    End Function

#End Region

    ''' <summary>Power in watts displayed by the forward LED at a level.</summary>
    Public Shared Function ForwardLedWatts(ByVal level As Integer) As Double
        ' Levels are clamped to 0 .. 16. Example: level 8 gives 2400 * 8 / 16 = 1200 W.
        Return ForwardLedFullScaleW * Math.Max(0, Math.Min(16, level)) / 16.0
    End Function

    ''' <summary>Power in watts displayed by the reflected LED at a level.</summary>
    Public Shared Function ReflectedLedWatts(ByVal level As Integer) As Double
        ' Levels are clamped to 0 .. 8. Example: level 4 gives 225 W.
        Return ReflectedLedFullScaleW * Math.Max(0, Math.Min(8, level)) / 8.0
    End Function

#Region "Answer helpers"

    Private Shared Function IsFrame(ByVal message As Acom2000AMessage,
                                    ByVal command As String,
                                    ByVal minParameters As Integer) As Boolean
        ' Callers index Parameters up to minParameters - 1 right after this check, so this length
        ' test keeps those reads in range. The command match is exact and case-sensitive.
        Return message IsNot Nothing _
               AndAlso message.Kind = Acom2000AMessageKind.Frame _
               AndAlso String.Equals(message.Command, command, StringComparison.Ordinal) _
               AndAlso message.Parameters.Length >= minParameters
    End Function

#End Region

End Class

End Namespace
