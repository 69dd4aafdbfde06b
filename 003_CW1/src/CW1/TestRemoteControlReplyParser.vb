' Checks three helpers used by the remote control code: the keyword taken from an extended
' get_level/get_func reply header, the main-antenna reply parser, and the two-way mapping between
' the VOX delay slider's percent and a radio's level range. RunTests passes one output builder and
' two ByRef counters through each test group in turn. Every check goes through Assert, which
' records PASS or FAIL and never throws, so one failure does not hide the checks after it. The
' summary line is added only after all groups finish, because the counts are known only then.
Imports System.Text

Namespace CW1
''' <summary>
''' Tests for the parsing of the lines the host sends back to the remote station and for
''' the scaling of the VOX delay slider. Each test writes a PASS or FAIL line.
''' </summary>
Public Module TestRemoteControlReplyParser

    Public Function RunTests() As String
        Dim output As New StringBuilder()
        Dim passed As Integer = 0
        Dim failed As Integer = 0

        RunExtendedHeaderKeywordTests(output, passed, failed)
        RunIcomAntennaTests(output, passed, failed)
        RunVoxDelayScaleTests(output, passed, failed)

        ' Inserting at index 0 puts the totals above the PASS and FAIL lines already written, and
        ' the two vbCrLf leave a blank line between them.
        output.Insert(0, String.Format("RemoteControlReplyParser tests: {0} passed, {1} failed.{2}{3}",
                                       passed, failed, vbCrLf, vbCrLf))
        Return output.ToString()
    End Function

    ''' <summary>
    ''' Each reply is written as ASCII text of escaped byte tokens, and its bytes are handed to
    ''' ParseMainAntennaReply with the same second argument, &amp;H98, for every case; a rejected
    ''' reply comes back as a nullable with no value.
    ''' </summary>
    Private Sub RunIcomAntennaTests(output As StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        For antenna As Integer = 0 To 1
            For rxValue As Integer = 0 To 1
                ' The nested loops cover all four pairs of antenna 0..1 and rx 0..1, and both
                ' digits are written into the last frame of the text.
                Dim replyText As String = "\0xFE\0xFE\0x98\0xE0\0x29\0x00\0x12" _
                    & "\0xFD\0xFE\0xFE\0xE0\0x98\0x29\0x00\0x12" _
                    & String.Format("\0x0{0}\0x0{1}\0xFD 18", antenna, rxValue)

                Dim result As (Antenna As Integer, Rx As Boolean)? =
                    ClassIcomVendorExtension.ParseMainAntennaReply(Encoding.ASCII.GetBytes(replyText), &H98)

                ' The parser must report antennas one-based, so a stored 0 reads back as antenna
                ' 1, and Rx is True only when the digit is 1.
                Assert(output, passed, failed,
                       String.Format("MAIN ANT{0} RX={1}", antenna + 1, rxValue),
                       result.HasValue AndAlso
                        result.Value.Antenna = antenna + 1 AndAlso
                        result.Value.Rx = (rxValue = 1))
            Next
        Next

        ' Each of these texts must produce no value. They all share one test name, so a FAIL line
        ' does not say which text was accepted.
        Dim badTexts() As String = {
            "\0xFE\0xFE\0x98\0xE0\0x29\0x00\0x12\0xFD",
            "\0xFE\0xFE\0xE0\0x98\0x29\0x00\0x12\0x00\0x02\0xFD",
            "\0xFE\0xFE\0xE0\0x98\0x29\0x00\0x12".Replace("\0x29\0x00", "\0x29\0x01") &
                "\0x00\0x01\0xFD",
            "\0xFE\0xFE\0xE0\0x98\0x29\0x00\0x12".Replace("\0x98", "\0x94") &
                "\0x00\0x01\0xFD",
            "\0xFE\0xFE\0xE0\0x98\0x29\0x00\0x12\0x01\0x01"}
        For Each badText As String In badTexts
            Assert(output, passed, failed,
                   "ignore incomplete, unrelated or invalid frame",
                   Not ClassIcomVendorExtension.ParseMainAntennaReply(
                       Encoding.ASCII.GetBytes(badText), &H98).HasValue)
        Next
    End Sub

    Private Sub RunVoxDelayScaleTests(output As StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== VOX delay slider scale ==")

        ' The number a percent maps onto depends on the radio's range, so the top and the
        ' bottom of the slider have to land there no matter which radio is connected.
        Assert(output, passed, failed, "0..30: 50 % → 15",
               FormRemoteControlV2.VoxDelayPercentToLevel(50, 0, 30) = 15)
        Assert(output, passed, failed, "0..20: 100 % → 20",
               FormRemoteControlV2.VoxDelayPercentToLevel(100, 0, 20) = 20)
        ' With a nonzero minimum, 0 % must give the minimum itself: in 3..300 the lowest level is
        ' 3, not 0.
        Assert(output, passed, failed, "3..300: 0 % stays on the minimum",
               FormRemoteControlV2.VoxDelayPercentToLevel(0, 3, 300) = 3)
        Assert(output, passed, failed, "3..300: 100 % → 300",
               FormRemoteControlV2.VoxDelayPercentToLevel(100, 3, 300) = 300)
        ' 140 % is clamped to 100 % first, so it gives the top of the range, 30.
        Assert(output, passed, failed, "out-of-range percent is clamped",
               FormRemoteControlV2.VoxDelayPercentToLevel(140, 0, 30) = 30)

        ' Reading the slider back without it being touched must give back the value that
        ' is stored on the radio; a raw level is not a percent.
        Assert(output, passed, failed, "0..30: level 1 is 3 %, not 100 %",
               FormRemoteControlV2.VoxDelayLevelToPercent(1, 0, 30) = 3)
        Assert(output, passed, failed, "0..30: level 3 → 10 %",
               FormRemoteControlV2.VoxDelayLevelToPercent(3, 0, 30) = 10)
        Assert(output, passed, failed, "3..300: minimum reads 0 %",
               FormRemoteControlV2.VoxDelayLevelToPercent(3, 3, 300) = 0)
        Assert(output, passed, failed, "level above the range is clamped",
               FormRemoteControlV2.VoxDelayLevelToPercent(90, 0, 30) = 100)
        ' A range with equal ends has no width to divide by, and the expected result is 0 % rather
        ' than an error.
        Assert(output, passed, failed, "empty range reads 0 %",
               FormRemoteControlV2.VoxDelayLevelToPercent(5, 0, 0) = 0)

        ' Each pair is a minimum and a maximum. Every percent from 0 to 100 is turned into a
        ' level, that level is read back as a percent, and the percent is converted again; the
        ' level must not change. On a narrow range such as 0..20, several percents share one
        ' level, so the percent read back can differ while the level stays put.
        Dim ranges As Integer()() = New Integer()() {
            New Integer() {0, 20}, New Integer() {0, 30}, New Integer() {3, 300}}
        For Each range As Integer() In ranges
            Dim stable As Boolean = True
            For percent As Integer = 0 To 100
                Dim level As Integer = FormRemoteControlV2.VoxDelayPercentToLevel(percent, range(0), range(1))
                If FormRemoteControlV2.VoxDelayPercentToLevel(
                    FormRemoteControlV2.VoxDelayLevelToPercent(level, range(0), range(1)),
                    range(0), range(1)) <> level Then stable = False
            Next
            Assert(output, passed, failed,
                   String.Format("{0}..{1}: readback does not drift the setting", range(0), range(1)),
                   stable)
        Next
    End Sub

    ''' <summary>
    ''' The expected results show the rule: the keyword is the text after a colon when there is one,
    ''' otherwise the whole argument, trimmed and upper-cased. An empty argument, Nothing, or an
    ''' argument that ends in a colon gives an empty string.
    ''' </summary>
    Private Sub RunExtendedHeaderKeywordTests(output As StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== get_level / get_func header keyword (VFO and non-VFO mode) ==")
        ' VFO mode: the header carries the VFO prefix.
        Assert(output, passed, failed, "VFO mode 'VFOA:RFPOWER' → RFPOWER",
               FormRemoteControlV2.ExtendedHeaderKeyword("VFOA:RFPOWER") = "RFPOWER")
        Assert(output, passed, failed, "VFO mode 'Main:STRENGTH' → STRENGTH",
               FormRemoteControlV2.ExtendedHeaderKeyword("Main:STRENGTH") = "STRENGTH")
        Assert(output, passed, failed, "VFO mode 'Sub:NR' → NR",
               FormRemoteControlV2.ExtendedHeaderKeyword("Sub:NR") = "NR")
        Assert(output, passed, failed, "VFO mode 'currVFO:TUNER' → TUNER",
               FormRemoteControlV2.ExtendedHeaderKeyword("currVFO:TUNER") = "TUNER")
        ' Non-VFO mode: the header is just the keyword.
        Assert(output, passed, failed, "non-VFO 'RFPOWER' → RFPOWER",
               FormRemoteControlV2.ExtendedHeaderKeyword("RFPOWER") = "RFPOWER")
        Assert(output, passed, failed, "non-VFO 'RIT' → RIT",
               FormRemoteControlV2.ExtendedHeaderKeyword("RIT") = "RIT")
        Assert(output, passed, failed, "non-VFO 'STRENGTH' → STRENGTH",
               FormRemoteControlV2.ExtendedHeaderKeyword("STRENGTH") = "STRENGTH")
        ' Robustness: case and surrounding whitespace must not matter.
        Assert(output, passed, failed, "keyword is upper-cased",
               FormRemoteControlV2.ExtendedHeaderKeyword("vfoa:rfpower") = "RFPOWER")
        ' The spaces next to the colon are removed too, so the trim applies to the part after the
        ' colon and not only to the ends of the whole argument.
        Assert(output, passed, failed, "surrounding whitespace is trimmed",
               FormRemoteControlV2.ExtendedHeaderKeyword("  Main : KEYSPD  ") = "KEYSPD")
        Assert(output, passed, failed, "empty argument → no keyword",
               FormRemoteControlV2.ExtendedHeaderKeyword("") = "")
        Assert(output, passed, failed, "Nothing → no keyword",
               FormRemoteControlV2.ExtendedHeaderKeyword(Nothing) = "")
        Assert(output, passed, failed, "'Main:' (VFO, no keyword) → no keyword",
               FormRemoteControlV2.ExtendedHeaderKeyword("Main:") = "")
    End Sub

    ''' <summary>
    ''' The counters are ByRef, so every group adds to the same totals kept by RunTests. A false
    ''' condition is counted and written out, never thrown.
    ''' </summary>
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
