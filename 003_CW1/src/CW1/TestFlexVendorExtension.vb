' Runs a self-checking suite against ClassFlexVendorExtension, the rigctld command hub and the
' remote-connect command-line parser, and returns the results as text instead of throwing on a
' failed check. RunTests creates one StringBuilder and two counters and hands them, the counters
' ByRef, to eight section routines in a fixed order, so the report lists the sections in that
' order. Every check goes through Assert, which appends a PASS or FAIL line and increments one
' counter. Most checks call Shared members of the extension directly, the claim and match checks
' use fresh instances, and the --vfo checks use a hub switched into vfo mode first. No routine
' catches exceptions, so a check that throws ends the run with no report returned.
Namespace CW1
Public Module TestFlexVendorExtension

    ''' <summary>
    ''' Run the FlexVendorExtension checks and return a report. No radio and no UI are
    ''' needed. Each check writes a PASS or FAIL line, so the report can be read
    ''' without attaching a debugger.
    ''' </summary>
    Public Function RunTests() As String
        Dim sb As New Text.StringBuilder()
        ' Both counters start at zero and are changed only by Assert, through the ByRef parameters
        ' each section routine passes along.
        Dim passed As Integer = 0
        Dim failed As Integer = 0

        ' Each section appends its own '== ... ==' heading, so reordering these calls reorders the
        ' report; the sections share nothing but the builder and the two counters.
        RunMatchTests(sb, passed, failed)
        RunClaimTests(sb, passed, failed)
        RunTranslateTests(sb, passed, failed)
        RunReplyTests(sb, passed, failed)
        RunScaleTests(sb, passed, failed)
        RunExtractTests(sb, passed, failed)
        RunDigiFilterTests(sb, passed, failed)
        RunCommandLineTests(sb, passed, failed)

        ' The totals are prepended only after every section has run, because they are not known
        ' earlier; with 120 passes and 2 failures the report starts 'FlexVendorExtension tests:
        ' 120 passed, 2 failed.' followed by a blank line.
        sb.Insert(0, $"FlexVendorExtension tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The Slice A case has the same manufacturer as the accepted 6xxx case and still must not
    ''' match, so a match on the manufacturer alone would fail this section.
    ''' </summary>
    Private Sub RunMatchTests(output As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== Model matching ==")

        Dim ext As New ClassFlexVendorExtension()
        Assert(output, passed, failed, "FlexRadio 6xxx (2036) matches",
               ext.Matches(New ClassDumpCapsInfo With {.Manufacturer = "FlexRadio", .ModelName = "6xxx", .ModelId = 2036}))
        Assert(output, passed, failed, "SmartSDR Slice A (23005) does not match",
               Not ext.Matches(New ClassDumpCapsInfo With {.Manufacturer = "FlexRadio", .ModelName = "SmartSDR Slice A", .ModelId = 23005}))
        Assert(output, passed, failed, "Kenwood TS-2000 (2014) does not match",
               Not ext.Matches(New ClassDumpCapsInfo With {.Manufacturer = "Kenwood", .ModelName = "TS-2000", .ModelId = 2014}))
        ' Only Contains is checked on HandledFunctions and HandledLevels; their full contents and
        ' order are not pinned down here.
        Assert(output, passed, failed, "handled functions include RIT and XIT",
               ext.HandledFunctions.Contains("RIT") AndAlso ext.HandledFunctions.Contains("XIT"))
        Assert(output, passed, failed, "handled levels include STRENGTH and AF",
               ext.HandledLevels.Contains("STRENGTH") AndAlso ext.HandledLevels.Contains("AF"))
    End Sub

    ''' <summary>
    ''' The network endpoint taken from a Flex rigctld command line. All cases run
    ''' without UI.
    ''' </summary>
    Private Sub RunCommandLineTests(output As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== Flex rigctld command line ==")

        ' The '-r' and '--rig-file=' forms give a host:port endpoint; a COM port, a
        ' missing '-r', an invalid port or an empty line give none.
        Dim cases As (String, String)() = {
            ("-m 2036 -r 127.0.0.1:60000 -t 4532 -T 127.0.0.1", "127.0.0.1:60000"),
            ("-m 2036 --rig-file=127.0.0.1:60000 -t 4532", "127.0.0.1:60000"),
            ("-m 2036 -r flexpc:5002 -t 4532", "flexpc:5002"),
            ("-m 3073 -r COM5 -s 115200 -t 4532 -T 127.0.0.1 --vfo", ""),
            ("-m 2036 -t 4532 -T 127.0.0.1", ""),
            ("-m 2036 -r 127.0.0.1:abc -t 4532", ""),
            ("-m 2036 -r 127.0.0.1:70000", ""),
            ("", "")
        }

        ' Each tuple is (command line, expected endpoint). A port must be numeric and within
        ' range: ':abc' and ':70000', which is above the 65535 TCP maximum, both give an empty
        ' result, while a host name such as flexpc is kept as written.
        For Each c In cases
            ' NetworkRigPathFromCommandLine is called as a Shared member of FormRemoteConnect, so
            ' no form instance is created.
            Dim result As String = FormRemoteConnect.NetworkRigPathFromCommandLine(c.Item1)
            ' VB string '=' treats Nothing as equal to an empty string, so these cases cannot tell
            ' a Nothing result apart from an empty one.
            Assert(output, passed, failed, $"network rig path of '{c.Item1}' is '{c.Item2}' (got '{result}')",
                   result = c.Item2)
        Next
    End Sub

    ''' <summary>
    ''' Checks which hub commands the extension takes over and which it leaves to rigctld, then how
    ''' a hub in --vfo mode rewrites commands before offering them. ClaimsHubCommand is called on an
    ''' instance, while the later translation uses the Shared TryTranslateToCat.
    ''' </summary>
    Private Sub RunClaimTests(output As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== Claimed hub commands ==")

        Dim ext As New ClassFlexVendorExtension()

        ' Commands this vendor extension owns.
        Dim claimed As String() = {
            "u RIT", "u XIT", "u NR", "u NB",
            "U RIT 1", "U XIT 0",
            "l STRENGTH", "l AF", "l AGC", "l MICGAIN", "l CWPITCH", "l NB",
            "L AF 0.50", "L AGC 3", "L NB 0.4",
            "j", "z", "J 100", "Z -150",
            "s", "i", "I 14257650",
            "m", "M PKTUSB 3000", "M PKTLSB 500", "M PKTUSB 3300",
            "M USB 2400", "M LSB 2400", "M LSB 3300", "M CW 500", "M CWR 400",
            "M CWR 0", "M USB 0", "M LSB -1", "M PKTUSB 0",
            "l RF", "L RF 0.50",
            "f", "F 14036545"
        }

        ' Claims depend on the argument count, not just the command letter: 'M PKTUSB 3000' is
        ' claimed but 'M PKTUSB' is not, 'U RIT 1' is claimed but 'U RIT' is not, and 'F 14036545'
        ' is claimed while bare 'F' and 'F 14025000 1' are not. Passbands of 0 or -1, as in 'M USB
        ' 0' and 'M LSB -1', are still claimed.
        For Each cmd In claimed
            Assert(output, passed, failed, $"claims '{cmd}'", ext.ClaimsHubCommand(cmd))
        Next

        ' Commands left to rigctld.
        Dim leftToRigctld As String() = {
            "F", "F 14025000 1",
            "M AM 6000", "M FM 12000",
            "M RTTY 500", "M PKTUSB",
            "M DIGU 3000",
            "t", "T 1", "S 1", "S 0",
            "l RFPOWER", "L RFPOWER 0.5", "l KEYSPD", "u TUNER", "U VOX 1",
            "L STRENGTH 5", ' not settable
            "\dump_caps", "x", "", "U RIT" ' unknown, empty, no value
        }

        ' 'L STRENGTH 5' is refused even though STRENGTH is a handled level, since it can only be
        ' read; 'M AM 6000', 'M FM 12000' and 'M RTTY 500' show that mode sets are claimed only
        ' for some modes, the same split ClaimsModeSet is checked for later.
        For Each cmd In leftToRigctld
            Assert(output, passed, failed, $"leaves '{cmd}' to rigctld", Not ext.ClaimsHubCommand(cmd))
        Next

        ' In --vfo mode the hub rewrites commands to their semantic form before offering
        ' them to the extension.
        Dim vfoHub As New ClassRigctldCommandHub()
        ' Vfo mode has to be on before any VendorClaimSemanticForTest call below, since the
        ' rewrites checked here are the ones of that mode; ext stays a separate object that knows
        ' nothing of the hub's mode.
        vfoHub.SetVfoModeForTest(True)

        ' VFO B reads and mode changes are not offered to the extension.
        Dim notOfferedInVfoMode As String() = {
            "+f VFOB", "M VFOB CW 500", "+m VFOB", "+f Sub", "F VFOB"
        }
        ' Is Nothing is used instead of '=' because VB string equality would also accept an empty
        ' string; here the hub must return no command at all.
        For Each cmd In notOfferedInVfoMode
            Assert(output, passed, failed, $"--vfo: '{cmd}' is not offered to the extension (VFO B)",
                   vfoHub.VendorClaimSemanticForTest(cmd) Is Nothing)
        Next

        ' VFO A commands lose their vfo name; a VFO B frequency set becomes the split
        ' frequency set "I".
        Dim claimSemantic As (String, String)() = {
            ("F VFOA 14027000", "F 14027000"),
            ("+f VFOA", "f"),
            ("+m VFOA", "m"),
            ("+u VFOA RIT", "u RIT"),
            ("S VFOA 1 VFOB", "S 1"),
            ("+s VFOA", "s"),
            ("+i", "i"),
            ("I 14027000", "I 14027000"),
            ("F Main 14027000", "F 14027000"),
            ("F VFOB 14027000", "I 14027000"),
            ("F Sub 14027000", "I 14027000")
        }
        ' Each tuple is (raw --vfo command, text offered to the extension). VFO A and Main lose
        ' their name and the '+' prefix, giving short forms such as 'f' or 'u RIT', and 'S VFOA 1
        ' VFOB' keeps only the split flag; VFO B and Sub frequency sets are kept but turned into
        ' 'I', so they go down the split-frequency path.
        For Each c In claimSemantic
            Dim result As String = vfoHub.VendorClaimSemanticForTest(c.Item1)
            ' As with '=' above, a Nothing result would pass only against an empty expectation,
            ' and none of these expectations is empty.
            Assert(output, passed, failed, $"'{c.Item1}' is offered as '{c.Item2}' (got '{result}')",
                   result = c.Item2)
        Next
        ' The rewritten commands are claimed by the extension: VFO A goes to ZZFA,
        ' VFO B is written to VFO B.
        Assert(output, passed, failed, "the extension still claims VFO A by name in --vfo mode ('F VFOA 14027000' → ZZFA)",
               ext.ClaimsHubCommand(vfoHub.VendorClaimSemanticForTest("F VFOA 14027000")))
        ' The three locals receive the ByRef outputs of TryTranslateToCat. AndAlso short-circuits,
        ' so translation is tried only when the rewritten command is claimed; the semantic form is
        ' computed once per call. The expected CAT text pads the frequency to 11 digits, so
        ' 14027000 becomes 00014027000 after ZZFB.
        Dim translated As String = Nothing, isGet As Boolean = False, expectedPrefix As String = Nothing
        Assert(output, passed, failed, "--vfo: 'F VFOB 14027000' is claimed and written to VFO B (ZZFB)",
               ext.ClaimsHubCommand(vfoHub.VendorClaimSemanticForTest("F VFOB 14027000")) AndAlso
               ClassFlexVendorExtension.TryTranslateToCat(vfoHub.VendorClaimSemanticForTest("F VFOB 14027000"),
                                                          translated, isGet, expectedPrefix) AndAlso
               translated = "ZZFB00014027000;" AndAlso Not isGet)
    End Sub

    ''' <summary>
    ''' Checks TryTranslateToCat, the Shared mapping from a hub command to one CAT string, plus
    ''' whether a reply is expected and which mnemonic it begins with. Gets expect a reply led by
    ''' the queried mnemonic; sets expect no reply and a Nothing prefix.
    ''' </summary>
    Private Sub RunTranslateTests(output As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== Hub command → SmartSDR CAT ==")

        ' Function get: a reply with the mnemonic is expected.
        CheckTranslate(output, passed, failed, "u RIT", "ZZRT;", True, "ZZRT")
        CheckTranslate(output, passed, failed, "u XIT", "ZZXS;", True, "ZZXS")
        CheckTranslate(output, passed, failed, "u NR", "ZZNR;", True, "ZZNR")
        CheckTranslate(output, passed, failed, "u NB", "NB;", True, "NB")
        ' Function set: no reply expected.
        CheckTranslate(output, passed, failed, "U RIT 1", "ZZRT1;", False, Nothing)
        CheckTranslate(output, passed, failed, "U XIT 0", "ZZXS0;", False, Nothing)
        CheckTranslate(output, passed, failed, "U NB 1", "NB1;", False, Nothing)

        ' Levels get.
        CheckTranslate(output, passed, failed, "l STRENGTH", "ZZSM;", True, "ZZSM")
        CheckTranslate(output, passed, failed, "l AF", "ZZAG;", True, "ZZAG")
        CheckTranslate(output, passed, failed, "l AGC", "ZZGT;", True, "ZZGT")
        CheckTranslate(output, passed, failed, "l MICGAIN", "ZZMG;", True, "ZZMG")
        CheckTranslate(output, passed, failed, "l CWPITCH", "PT;", True, "PT")
        CheckTranslate(output, passed, failed, "l NB", "ZZNL;", True, "ZZNL")
        CheckTranslate(output, passed, failed, "l RF", "ZZAR;", True, "ZZAR")

        ' Levels set, values as three-digit percentages.
        CheckTranslate(output, passed, failed, "L RF 0.50", "ZZAR050;", False, Nothing)
        CheckTranslate(output, passed, failed, "L AF 0.50", "ZZAG050;", False, Nothing)
        CheckTranslate(output, passed, failed, "L AF 1", "ZZAG100;", False, Nothing)
        ' The 0.00 to 1.00 value becomes a zero-padded three-digit percentage: 0.07 gives 007, 0.5
        ' gives 050 and 1 gives 100.
        CheckTranslate(output, passed, failed, "L MICGAIN 0.07", "ZZMG007;", False, Nothing)
        CheckTranslate(output, passed, failed, "L NB 0.4", "ZZNL040;", False, Nothing)

        ' AGC: Hamlib values rewritten to SmartSDR numbers.
        CheckTranslate(output, passed, failed, "L AGC 0 (off)", "ZZGT0;", False, Nothing, "L AGC 0")
        CheckTranslate(output, passed, failed, "L AGC 3 (slow)", "ZZGT2;", False, Nothing, "L AGC 3")
        CheckTranslate(output, passed, failed, "L AGC 5 (medium)", "ZZGT3;", False, Nothing, "L AGC 5")
        CheckTranslate(output, passed, failed, "L AGC 2 (fast)", "ZZGT4;", False, Nothing, "L AGC 2")
        ' CWPITCH is sent in hertz as given, not as a percentage, so 600 stays PT600;.
        CheckTranslate(output, passed, failed, "L CWPITCH 600", "PT600;", False, Nothing)

        ' RIT/XIT get and set.
        CheckTranslate(output, passed, failed, "j", "ZZRG;", True, "ZZRG")
        CheckTranslate(output, passed, failed, "z", "ZZXG;", True, "ZZXG")
        ' Offsets get an explicit sign and five digits: 100 becomes +00100, -150 becomes -00150,
        ' and zero still gets a plus sign.
        CheckTranslate(output, passed, failed, "J 100", "ZZRG+00100;", False, Nothing)
        CheckTranslate(output, passed, failed, "J -150", "ZZRG-00150;", False, Nothing)
        CheckTranslate(output, passed, failed, "Z 0", "ZZXG+00000;", False, Nothing)

        ' Split get.
        CheckTranslate(output, passed, failed, "s", "ZZSW;", True, "ZZSW")

        ' Split frequency: written to VFO B.
        CheckTranslate(output, passed, failed, "I 14257650", "ZZFB00014257650;", False, Nothing)

        ' VFO A frequency set and get.
        CheckTranslate(output, passed, failed, "F 14036545 (VFO A by name)", "ZZFA00014036545;", False, Nothing, "F 14036545")
        CheckTranslate(output, passed, failed, "f (VFO A by name)", "ZZFA;", True, "ZZFA", "f")

        ' Refused translations: not settable, out of range, overflow, invalid value,
        ' and "i", which needs the hub's split state.
        Dim plainCat As String = Nothing, plainIsGet As Boolean = False, plainPrefix As String = Nothing
        ' The plain* locals are reused for every refusal; only the Boolean result is checked, not
        ' what the outputs hold after a refusal.
        Assert(output, passed, failed, "L STRENGTH is not settable",
               Not ClassFlexVendorExtension.TryTranslateToCat("L STRENGTH 5", plainCat, plainIsGet, plainPrefix))
        Assert(output, passed, failed, "L AF 1.5 (out of range) is refused",
               Not ClassFlexVendorExtension.TryTranslateToCat("L AF 1.5", plainCat, plainIsGet, plainPrefix))
        ' 123456 needs six digits, one more than the signed five-digit offset field holds.
        Assert(output, passed, failed, "J 123456 (beyond 5 digits) is refused",
               Not ClassFlexVendorExtension.TryTranslateToCat("J 123456", plainCat, plainIsGet, plainPrefix))
        Assert(output, passed, failed, "U RIT 2 (not 0/1) is refused",
               Not ClassFlexVendorExtension.TryTranslateToCat("U RIT 2", plainCat, plainIsGet, plainPrefix))
        ' 'i' is claimed by ClaimsHubCommand but has no fixed CAT string; its reply is built with
        ' FormatSplitFreqReply from a frequency the caller supplies.
        Assert(output, passed, failed, "'i' has no static mapping (needs hub split state)",
               Not ClassFlexVendorExtension.TryTranslateToCat("i", plainCat, plainIsGet, plainPrefix))
    End Sub

    ''' <summary>
    ''' The command defaults to the label, so labels that are exactly the command need no extra
    ''' argument, while labels with text in parentheses pass the command separately.
    ''' </summary>
    Private Sub CheckTranslate(output As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer,
                               name As String, expectedCat As String, expectedReply As Boolean,
                               expectedPrefix As String, Optional command As String = Nothing)
        Dim cat As String = Nothing
        Dim isGet As Boolean = False
        Dim prefix As String = Nothing
        Dim ok As Boolean = ClassFlexVendorExtension.TryTranslateToCat(If(command, name), cat, isGet, prefix)
        ' The prefix is compared with String.Equals instead of '=', so when Nothing is expected,
        ' an empty prefix fails; a set must report no prefix at all.
        Assert(output, passed, failed, $"{name} → {expectedCat}",
               ok AndAlso cat = expectedCat AndAlso isGet = expectedReply AndAlso
               String.Equals(prefix, expectedPrefix, StringComparison.Ordinal))
    End Sub

    ''' <summary>
    ''' Checks how raw CAT answer values become rigctld replies. Extended replies are a header,
    ''' value lines and 'RPRT 0'; non-extended replies are just the value lines; a Nothing answer
    ''' stands for a refusal and gives the header plus 'RPRT -1' in extended form.
    ''' </summary>
    Private Sub RunReplyTests(output As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== CAT answer → rigctld reply ==")

        ' Replies end each line with LF alone, so the expectations use a bare LF; vbCrLf here
        ' would make every comparison fail.
        Dim lf As String = ChrW(&HA)

        ' Functions: header line, value, RPRT.
        Assert(output, passed, failed, "u RIT '1' extended",
               ClassFlexVendorExtension.FormatReply("u RIT", True, "1") =
               $"get_func: RIT{lf}1{lf}RPRT 0{lf}")
        Assert(output, passed, failed, "u XIT '0' non-extended",
               ClassFlexVendorExtension.FormatReply("u XIT", False, "0") = $"0{lf}")
        Assert(output, passed, failed, "u RIT rejected → header + RPRT -1",
               ClassFlexVendorExtension.FormatReply("u RIT", True, Nothing) =
               $"get_func: RIT{lf}RPRT -1{lf}")

        ' Levels: dB relative to S9 for STRENGTH, 0.00 .. 1.00 for the others.
        Assert(output, passed, failed, "l STRENGTH ZZSM 134 → 0 dB (S9)",
               ClassFlexVendorExtension.FormatReply("l STRENGTH", True, "134") =
               $"get_level: STRENGTH{lf}0{lf}RPRT 0{lf}")
        ' ZZSM values arrive as zero-padded digits; 080 gives -27 because 134 is S9 at 0 dB and
        ' each step is half a dB, so 54 steps below is 27 dB under S9.
        Assert(output, passed, failed, "l STRENGTH ZZSM 080 → -27 dB",
               ClassFlexVendorExtension.FormatReply("l STRENGTH", True, "080") =
               $"get_level: STRENGTH{lf}-27{lf}RPRT 0{lf}")
        Assert(output, passed, failed, "l AF ZZAG 050 → 0.50",
               ClassFlexVendorExtension.FormatReply("l AF", True, "050") =
               $"get_level: AF{lf}0.50{lf}RPRT 0{lf}")
        ' RF is read from ZZAR, the same mnemonic used to set RF in the translation checks, and
        ' decodes like AF: 075 gives 0.75.
        Assert(output, passed, failed, "l RF ZZAR 075 → 0.75 (AGC threshold = RF gain)",
               ClassFlexVendorExtension.FormatReply("l RF", True, "075") =
               $"get_level: RF{lf}0.75{lf}RPRT 0{lf}")
        Assert(output, passed, failed, "RF is a handled and settable level",
               (New ClassFlexVendorExtension()).HandledLevels.Contains("RF"))

        ' AGC SmartSDR code → Hamlib value.
        Assert(output, passed, failed, "l AGC ZZGT 3 (med) → 5",
               ClassFlexVendorExtension.FormatReply("l AGC", True, "3") =
               $"get_level: AGC{lf}5{lf}RPRT 0{lf}")

        ' Non-extended value-only level.
        Assert(output, passed, failed, "l CWPITCH PT 600 → 600",
               ClassFlexVendorExtension.FormatReply("l CWPITCH", False, "600") = $"600{lf}")

        ' RIT/XIT readback.
        Assert(output, passed, failed, "j ZZRG +00100 extended",
               ClassFlexVendorExtension.FormatReply("j", True, "+00100") =
               $"get_rit:{lf}RIT: 100{lf}RPRT 0{lf}")
        ' Offsets arrive signed and zero-padded and are printed as plain integers, +00100 as 100
        ' and -00150 as -150; the extended form puts the value after 'RIT: ' under a 'get_rit:'
        ' header.
        Assert(output, passed, failed, "z ZZXG -00150 non-extended",
               ClassFlexVendorExtension.FormatReply("z", False, "-00150") = $"-150{lf}")

        ' Split: split state and TX VFO.
        Assert(output, passed, failed, "s ZZSW 1 → split on, TX VFOB (extended)",
               ClassFlexVendorExtension.FormatReply("s", True, "1") =
               $"get_split_vfo:{lf}Split: 1{lf}TX VFO: VFOB{lf}RPRT 0{lf}")
        ' ZZSW 1 means split on with VFO B as the TX VFO and 0 means split off with VFO A; the
        ' non-extended reply carries the two values on two lines.
        Assert(output, passed, failed, "s ZZSW 0 → split off, TX VFOA (non-extended)",
               ClassFlexVendorExtension.FormatReply("s", False, "0") = $"0{lf}VFOA{lf}")
        Assert(output, passed, failed, "s rejected → header + RPRT -1",
               ClassFlexVendorExtension.FormatReply("s", True, Nothing) =
               $"get_split_vfo:{lf}RPRT -1{lf}")

        ' Split frequency.
        Assert(output, passed, failed, "i 14257650 extended",
               ClassFlexVendorExtension.FormatSplitFreqReply(True, 14257650L) =
               $"get_split_freq:{lf}TX Frequency: 14257650{lf}RPRT 0{lf}")

        ' VFO A frequency from the 11-digit ZZFA value: extended as the whole get_freq
        ' block, non-extended just the frequency.
        Assert(output, passed, failed, "f ZZFA 00014036545 extended",
               ClassFlexVendorExtension.FormatReply("f", True, "00014036545") =
               $"get_freq:{lf}Frequency: 14036545{lf}RPRT 0{lf}")
        ' The 11-digit ZZFA value loses its leading zeros, so 00014036545 prints as 14036545 in
        ' both forms.
        Assert(output, passed, failed, "f ZZFA non-extended",
               ClassFlexVendorExtension.FormatReply("f", False, "00014036545") = $"14036545{lf}")
        Assert(output, passed, failed, "f rejected → header + RPRT -1",
               ClassFlexVendorExtension.FormatReply("f", True, Nothing) =
               $"get_freq:{lf}RPRT -1{lf}")
        ' The hub strips the extended reply to the frequency.
        Assert(output, passed, failed, "hub strips f reply to the frequency",
               Text.Encoding.ASCII.GetString(ClassRigctldCommandHub.ConvertExtendedToNonExtended(
                   Text.Encoding.ASCII.GetBytes(ClassFlexVendorExtension.FormatReply("f", True, "00014036545")))) =
               $"14036545{lf}")

        ' FormatSplitFreqReply takes the frequency itself, not a CAT answer, and Nothing gives the
        ' refused form with 'RPRT -1'.
        Assert(output, passed, failed, "i non-extended",
               ClassFlexVendorExtension.FormatSplitFreqReply(False, 14257650L) = $"14257650{lf}")
        Assert(output, passed, failed, "i unknown → RPRT -1",
               ClassFlexVendorExtension.FormatSplitFreqReply(True, Nothing) =
               $"get_split_freq:{lf}RPRT -1{lf}")

        ' Extended replies stripped by the hub for non-extended clients.
        Dim hubStrip As Func(Of String, String) =
            Function(ext As String)
                ' ConvertExtendedToNonExtended works on bytes, so each reply is encoded to ASCII
                ' and decoded back around the call.
                Return Text.Encoding.ASCII.GetString(ClassRigctldCommandHub.ConvertExtendedToNonExtended(
                    Text.Encoding.ASCII.GetBytes(ext)))
            End Function
        ' Each stripped result must equal the value lines alone, with the header, labels such as
        ' 'RIT: ' and the RPRT line removed, the same text the non-extended FormatReply gives.
        Assert(output, passed, failed, "hub strips 'get_func: RIT/1/RPRT 0' to '1'",
               hubStrip(ClassFlexVendorExtension.FormatReply("u RIT", True, "1")) = $"1{lf}")
        Assert(output, passed, failed, "hub strips split reply to '1/VFOB'",
               hubStrip(ClassFlexVendorExtension.FormatReply("s", True, "1")) = $"1{lf}VFOB{lf}")
        Assert(output, passed, failed, "hub strips split-freq reply to the frequency",
               hubStrip(ClassFlexVendorExtension.FormatSplitFreqReply(True, 14257650L)) = $"14257650{lf}")
        Assert(output, passed, failed, "hub strips RIT offset reply to '100'",
               hubStrip(ClassFlexVendorExtension.FormatReply("j", True, "+00100")) = $"100{lf}")
        Assert(output, passed, failed, "hub strips STRENGTH reply to '-27'",
               hubStrip(ClassFlexVendorExtension.FormatReply("l STRENGTH", True, "080")) = $"-27{lf}")
    End Sub

    ''' <summary>
    ''' Calls the numeric conversions directly, so a failure here points at a scale rather than at
    ''' reply formatting.
    ''' </summary>
    Private Sub RunScaleTests(output As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== Scales ==")

        ' The expected values fit half a dB per ZZSM step from -140 dBm at 0, with S9 at -73 dBm:
        ' step 134 is -140 + 67 = -73 dBm, 0 dB over S9, and step 260 is -10 dBm, 63 dB over.
        Assert(output, passed, failed, "ZZSM 000 → -140 dBm → -67 dB",
               ClassFlexVendorExtension.StrengthDbFromZzsm(0) = -67)
        Assert(output, passed, failed, "ZZSM 134 → -73 dBm → 0 dB (S9)",
               ClassFlexVendorExtension.StrengthDbFromZzsm(134) = 0)
        Assert(output, passed, failed, "ZZSM 260 → -10 dBm → +63 dB",
               ClassFlexVendorExtension.StrengthDbFromZzsm(260) = 63)
        ' Values beyond the top step are clamped, so 999 reads the same +63 as 260.
        Assert(output, passed, failed, "ZZSM above range clamps",
               ClassFlexVendorExtension.StrengthDbFromZzsm(999) = 63)

        ' AGC round trips off / slow / medium / fast; SUPERFAST and AUTO map to fast
        ' and medium.
        Assert(output, passed, failed, "AGC round trip off/slow/med/fast",
               ClassFlexVendorExtension.AgcHamlibFromFlex(ClassFlexVendorExtension.AgcFlexFromHamlib(0).Value) = 0 AndAlso
               ClassFlexVendorExtension.AgcHamlibFromFlex(ClassFlexVendorExtension.AgcFlexFromHamlib(3).Value) = 3 AndAlso
               ClassFlexVendorExtension.AgcHamlibFromFlex(ClassFlexVendorExtension.AgcFlexFromHamlib(5).Value) = 5 AndAlso
               ClassFlexVendorExtension.AgcHamlibFromFlex(ClassFlexVendorExtension.AgcFlexFromHamlib(2).Value) = 2)
        ' SUPERFAST and AUTO map one way only: they become Flex 4 and 3, which read back as Hamlib
        ' 2 and 5, so they do not round trip.
        Assert(output, passed, failed, "AGC SUPERFAST (1) → Flex fast (4)",
               ClassFlexVendorExtension.AgcFlexFromHamlib(1) = 4)
        Assert(output, passed, failed, "AGC AUTO (6) → Flex med (3)",
               ClassFlexVendorExtension.AgcFlexFromHamlib(6) = 3)
        ' ZZGT 1 has no Hamlib value and gives Nothing, so callers must handle a missing AGC
        ' value.
        Assert(output, passed, failed, "ZZGT 1 (undefined) → Nothing",
               ClassFlexVendorExtension.AgcHamlibFromFlex(1) Is Nothing)

        ' Offset formatting.
        Assert(output, passed, failed, "offset +100 formats +00100",
               ClassFlexVendorExtension.FormatOffset(100) = "+00100")
        Assert(output, passed, failed, "offset -150 formats -00150",
               ClassFlexVendorExtension.FormatOffset(-150) = "-00150")
        Dim offsetValue As Integer
        ' TryParseOffset follows the Try pattern: the Boolean tells whether parsing worked and the
        ' value comes back ByRef; an empty string is refused.
        Assert(output, passed, failed, "offset '-00150' parses",
               ClassFlexVendorExtension.TryParseOffset("-00150", offsetValue) AndAlso offsetValue = -150)
        Assert(output, passed, failed, "offset '' does not parse",
               Not ClassFlexVendorExtension.TryParseOffset("", offsetValue))

        ' Level value encoding: 0.00 .. 1.00 as a three-digit percentage.
        Assert(output, passed, failed, "AF 0.5 encodes 050; 050 decodes 0.50",
               ClassFlexVendorExtension.EncodeLevelValue("AF", "0.5") = "050" AndAlso
               ClassFlexVendorExtension.DecodeLevelValue("AF", "050") = "0.50")
        ' Decoding refuses percentages above 100 instead of returning a value above 1.00.
        Assert(output, passed, failed, "AF 101 % decodes to Nothing",
               ClassFlexVendorExtension.DecodeLevelValue("AF", "101") Is Nothing)
        ' EncodeLevelValue takes the level name because the rule depends on it: AF uses the
        ' percentage form, while CWPITCH takes hertz and refuses 50 as below 100.
        Assert(output, passed, failed, "CWPITCH 50 (below 100) is refused",
               ClassFlexVendorExtension.EncodeLevelValue("CWPITCH", "50") Is Nothing)
    End Sub

    ''' <summary>
    ''' Checks ExtractCatValue, which finds the mnemonic in a raw answer and returns the text
    ''' between it and the closing semicolon. Refused, empty or unterminated answers give Nothing,
    ''' the same value that FormatReply reports as 'RPRT -1'.
    ''' </summary>
    Private Sub RunExtractTests(output As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== CAT reply extraction ==")

        Assert(output, passed, failed, "'ZZRT1;' → '1'",
               ClassFlexVendorExtension.ExtractCatValue("ZZRT1;", "ZZRT") = "1")
        ' Trailing LF and NUL after the semicolon are ignored, so an answer read with leftover
        ' bytes still yields the value.
        Assert(output, passed, failed, "'ZZRT1;' with trailing LF/NUL → '1'",
               ClassFlexVendorExtension.ExtractCatValue("ZZRT1;" & vbLf & vbNullChar, "ZZRT") = "1")
        Assert(output, passed, failed, "'FB00014257650;' → 11 digits",
               ClassFlexVendorExtension.ExtractCatValue("FB00014257650;", "FB") = "00014257650")
        ' A '?;' answer has no mnemonic to find, so it gives Nothing rather than '?'.
        Assert(output, passed, failed, "'?;' (rejected) → Nothing",
               ClassFlexVendorExtension.ExtractCatValue("?;", "FB") Is Nothing)
        Assert(output, passed, failed, "empty → Nothing",
               ClassFlexVendorExtension.ExtractCatValue("", "ZZSM") Is Nothing)
        Assert(output, passed, failed, "missing terminator → Nothing",
               ClassFlexVendorExtension.ExtractCatValue("ZZSM12", "ZZSM") Is Nothing)
        ' Bytes before the mnemonic, here a CR, are skipped rather than treated as part of the
        ' value.
        Assert(output, passed, failed, "leading junk before the mnemonic is skipped",
               ClassFlexVendorExtension.ExtractCatValue(vbCr & "ZZSM134;", "ZZSM") = "134")
    End Sub

    ''' <summary>
    ''' SSB and DIGI filter edges (SL/SH), filter readback by ZZFI index, ZZMD mode
    ''' codes, the SmartSDR CW presets and the get_mode reply.
    ''' </summary>
    Private Sub RunDigiFilterTests(output As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        ' Edge choices are given as indices and turned into hertz with EdgeLowCutHz and
        ' EdgeHighCutHz, so every expectation is stated in Hz.
        output.AppendLine("== SSB and DIGI filters (SL/SH) and get_mode ==")

        ' Each call is (requested width, expected low edge, expected high edge) in Hz. Widths from
        ' 500 Hz up are reached exactly, but 100 gives 1000-1400, a 400 Hz passband wider than
        ' asked.
        CheckDigiEdges(output, passed, failed, 3000, 0, 3000)
        CheckDigiEdges(output, passed, failed, 3300, 100, 3400)
        CheckDigiEdges(output, passed, failed, 4000, 0, 4000)
        CheckDigiEdges(output, passed, failed, 2000, 400, 2400)
        CheckDigiEdges(output, passed, failed, 1500, 700, 2200)
        CheckDigiEdges(output, passed, failed, 1000, 1000, 2000)
        CheckDigiEdges(output, passed, failed, 500, 900, 1400)
        CheckDigiEdges(output, passed, failed, 100, 1000, 1400)

        ' Every width of the DIGI filter row is reached exactly with SL/SH edges.
        Dim ext As New ClassFlexVendorExtension()
        Dim digiRows As IReadOnlyList(Of Integer) = ext.GetExtendedFiltersForMode("PKTUSB")
        ' All returns True on an empty list, so the Count > 0 guard keeps an empty row from
        ' passing; the lambda sends each row width through ChooseDigiEdges and requires the edges
        ' to differ by exactly that width.
        Assert(output, passed, failed, "PKTUSB filter row is set exactly by SL/SH",
               digiRows IsNot Nothing AndAlso digiRows.Count > 0 AndAlso
               digiRows.All(Function(w As Integer)
                                Dim l As Integer, h As Integer
                                ClassFlexVendorExtension.ChooseDigiEdges(w, l, h)
                                Return ClassFlexVendorExtension.EdgeHighCutHz(h) -
                                       ClassFlexVendorExtension.EdgeLowCutHz(l) = w
                            End Function))
        ' A Nothing row means the extension supplies no list of its own for that mode, so AM keeps
        ' the list reported by dump_caps.
        Assert(output, passed, failed, "PKTLSB has the same row", ext.GetExtendedFiltersForMode("PKTLSB") IsNot Nothing)
        Assert(output, passed, failed, "CW has the preset row", ext.GetExtendedFiltersForMode("CW") IsNot Nothing)
        Assert(output, passed, failed, "AM keeps the dump_caps list", ext.GetExtendedFiltersForMode("AM") Is Nothing)

        ' SSB filter widths set with SL/SH.
        CheckSsbEdges(output, passed, failed, 2400, 200, 2600)
        ' SSB keeps a low edge of 100 or 200 Hz where it can: 2400 gives 200-2600 and 2700 gives
        ' 100-2800, while 4000 starts at 0.
        CheckSsbEdges(output, passed, failed, 2700, 100, 2800)
        CheckSsbEdges(output, passed, failed, 2900, 100, 3000)
        CheckSsbEdges(output, passed, failed, 3300, 100, 3400)
        CheckSsbEdges(output, passed, failed, 4000, 0, 4000)

        ' Both SSB modes offer only widths of at least 2400 Hz, each reached exactly
        ' with SL/SH.
        For Each ssbMode As String In {"USB", "LSB"}
            ' Rows must be at least 2400 Hz wide, so narrower SSB widths are never offered from
            ' these lists.
            Dim rows As IReadOnlyList(Of Integer) = ext.GetExtendedFiltersForMode(ssbMode)
            Assert(output, passed, failed, $"{ssbMode} filter row is set exactly by SL/SH, all ≥ 2400 Hz",
                   rows IsNot Nothing AndAlso rows.Count > 0 AndAlso
                   rows.All(Function(w As Integer)
                                Dim l As Integer, h As Integer
                                ClassFlexVendorExtension.ChooseEdges(ssbMode, w, l, h)
                                Return w >= 2400 AndAlso
                                       ClassFlexVendorExtension.EdgeHighCutHz(h) -
                                       ClassFlexVendorExtension.EdgeLowCutHz(l) = w
                            End Function))
        Next

        ' ChooseEdges uses the rule of the mode family.
        Dim lowIx As Integer, highIx As Integer
        ' ChooseEdges picks the rule from the mode name, so PKTUSB must give the same 400-2400
        ' pair ChooseDigiEdges gives for 2000.
        ClassFlexVendorExtension.ChooseEdges("PKTUSB", 2000, lowIx, highIx)
        Assert(output, passed, failed, "ChooseEdges PKTUSB uses the DIGI rule (2000 → 400-2400)",
               ClassFlexVendorExtension.EdgeLowCutHz(lowIx) = 400 AndAlso
               ClassFlexVendorExtension.EdgeHighCutHz(highIx) = 2400)

        ' Families with edge filters; CW, AM and FM have none.
        Assert(output, passed, failed, "SSB and DIGI use edge filters, CW/AM/FM do not",
               ClassFlexVendorExtension.UsesEdgeFilters("USB") AndAlso
               ClassFlexVendorExtension.UsesEdgeFilters("LSB") AndAlso
               ClassFlexVendorExtension.UsesEdgeFilters("PKTUSB") AndAlso
               Not ClassFlexVendorExtension.UsesEdgeFilters("CW") AndAlso
               Not ClassFlexVendorExtension.UsesEdgeFilters("AM") AndAlso
               Not ClassFlexVendorExtension.UsesEdgeFilters("FM"))

        ' Width read back from SL/SH edge indices.
        Assert(output, passed, failed, "SL 00 / SH 08 reads 3000 Hz",
               ClassFlexVendorExtension.WidthFromEdgeIndices("00", "08").GetValueOrDefault() = 3000)
        ' GetValueOrDefault turns a missing width into 0, which fails the comparison, so the
        ' positive cases need no HasValue check.
        Assert(output, passed, failed, "SL 02 / SH 09 reads 3300 Hz",
               ClassFlexVendorExtension.WidthFromEdgeIndices("02", "09").GetValueOrDefault() = 3300)
        ' An index outside the edge table and a refused SL answer, passed as Nothing, both give no
        ' width.
        Assert(output, passed, failed, "SH 12 (beyond the table) → Nothing",
               Not ClassFlexVendorExtension.WidthFromEdgeIndices("00", "12").HasValue)
        Assert(output, passed, failed, "SL rejected → Nothing",
               Not ClassFlexVendorExtension.WidthFromEdgeIndices(Nothing, "08").HasValue)

        ' Width read back from a ZZFI filter index.
        Assert(output, passed, failed, "LSB ZZFI 02 → 2900 (guide example: 2.7K < bw ≤ 2.9K)",
               ClassFlexVendorExtension.WidthFromFilterIndex("LSB", "02").GetValueOrDefault() = 2900)
        ' ZZFI indices mean different widths per mode: 02 is 2900 in LSB, while 04 is 2400 in USB
        ' but 400 in CW.
        Assert(output, passed, failed, "USB ZZFI 04 → 2400",
               ClassFlexVendorExtension.WidthFromFilterIndex("USB", "04").GetValueOrDefault() = 2400)
        Assert(output, passed, failed, "CW ZZFI 04 → 400",
               ClassFlexVendorExtension.WidthFromFilterIndex("CW", "04").GetValueOrDefault() = 400)
        Assert(output, passed, failed, "AM ZZFI 00 → 20000", ClassFlexVendorExtension.WidthFromFilterIndex("AM", "00").GetValueOrDefault() = 20000)
        ' FM gives 3000 for index 03 without a table of its own, and index 08 is refused for USB.
        Assert(output, passed, failed, "FM (no Hamlib table) → 3000", ClassFlexVendorExtension.WidthFromFilterIndex("FM", "03").GetValueOrDefault() = 3000)
        Assert(output, passed, failed, "ZZFI 08 is rejected, as in Hamlib",
               Not ClassFlexVendorExtension.WidthFromFilterIndex("USB", "08").HasValue)

        ' ZZMD mode codes and their Hamlib mode names, both ways.
        Dim modes As (String, Integer)() = {
            ("LSB", 0), ("USB", 1), ("CWR", 3), ("CW", 4),
            ("FM", 5), ("AM", 6), ("PKTUSB", 7), ("PKTLSB", 9)
        }
        ' ZzmdModeCode returns a nullable; If(..., -1) turns a missing code into -1, which no
        ' expected code equals, so a missing mapping fails instead of throwing. Each pair is
        ' checked both ways.
        For Each m As (Item1 As String, Item2 As Integer) In modes
            Assert(output, passed, failed, $"ZZMD {m.Item2:00} ↔ {m.Item1}",
                   If(ClassFlexVendorExtension.ZzmdModeCode(m.Item1), -1) = m.Item2 AndAlso
                   ClassFlexVendorExtension.ModeNameFromZzmdCode(m.Item2) = m.Item1)
        Next

        ' Further ZZMD codes read back as the nearest Hamlib mode.
        Dim unmapped As (Integer, String)() = {
            (10, "AM"), (11, "FM"), (12, "FM"), (20, "FM"), (30, "PKTLSB"), (40, "FM")
        }
        ' These codes are checked only from code to name, each reading back as the nearest Hamlib
        ' mode.
        For Each u As (Item1 As Integer, Item2 As String) In unmapped
            Assert(output, passed, failed, $"ZZMD {u.Item1} reads back as {u.Item2}",
                   ClassFlexVendorExtension.ModeNameFromZzmdCode(u.Item1) = u.Item2)
        Next
        Assert(output, passed, failed, "ZZMD 02 (undocumented) has no Hamlib mode",
               ClassFlexVendorExtension.ModeNameFromZzmdCode(2) Is Nothing)
        Assert(output, passed, failed, "RTTY has no ZZMD code (not set through the extension)",
               Not ClassFlexVendorExtension.ZzmdModeCode("RTTY").HasValue)

        ' SmartSDR's CW filter presets and the preset chosen for a requested width.
        Dim presets As Integer()
        ' The array order is the ZZFI index order: position 3 holds 500 and position 4 holds 400,
        ' matching the CW and CWR readbacks for indices 03 and 04.
        presets = ClassFlexVendorExtension.SmartSdrCwPresetHz
        Assert(output, passed, failed, "SmartSDR CW table is 3000/1000/800/500/400/250/100/50",
               presets.SequenceEqual({3000, 1000, 800, 500, 400, 250, 100, 50}))
        Dim presetRequests As (Integer, Integer)() = {
            (800, 2), (500, 3), (400, 4), (250, 5),
            (3000, 0), (1000, 1), (1500, 1), (50, 7), (20, 7), (5000, 0), (600, 3)
        }
        ' A request gets the widest preset not wider than it, so 1500 gives 1000 at index 1 and
        ' 600 gives 500 at index 3; 5000 gives the widest at index 0, and 20, below every preset,
        ' gives the narrowest at index 7.
        For Each r As (Item1 As Integer, Item2 As Integer) In presetRequests
            Assert(output, passed, failed, $"CW {r.Item1} Hz → ZZFI{r.Item2:00}",
                   ClassFlexVendorExtension.PresetIndexForWidth(presets, r.Item1) = r.Item2)
        Next
        Assert(output, passed, failed, "CW ZZFI 03 reads 500 (radio-confirmed)",
               ClassFlexVendorExtension.WidthFromFilterIndex("CW", "03").GetValueOrDefault() = 500)
        Assert(output, passed, failed, "CWR ZZFI 04 → 400 (CW table)",
               ClassFlexVendorExtension.WidthFromFilterIndex("CWR", "04").GetValueOrDefault() = 400)

        ' CW and CWR share one filter row, and each of its widths is a preset.
        Dim cwRows As IReadOnlyList(Of Integer) = ext.GetExtendedFiltersForMode("CW")
        Dim cwrRows As IReadOnlyList(Of Integer) = ext.GetExtendedFiltersForMode("CWR")
        ' Indexing the preset array with PresetIndexForWidth and getting w back shows each row
        ' width is an exact preset, not one rounded to a preset.
        Assert(output, passed, failed, "CW and CWR share one preset row, each a SmartSDR CW preset that reads back as itself",
               cwRows IsNot Nothing AndAlso cwrRows IsNot Nothing AndAlso
               cwRows.SequenceEqual(cwrRows) AndAlso
               cwRows.All(Function(w As Integer) presets(ClassFlexVendorExtension.PresetIndexForWidth(presets, w)) = w))

        ' Only CW, SSB and DIGI modes are set through the extension.
        Assert(output, passed, failed, "CW, CWR, SSB, DIGI set through the extension; AM, FM, RTTY not",
               ClassFlexVendorExtension.ClaimsModeSet("CW") AndAlso ClassFlexVendorExtension.ClaimsModeSet("CWR") AndAlso
               ClassFlexVendorExtension.ClaimsModeSet("LSB") AndAlso ClassFlexVendorExtension.ClaimsModeSet("PKTUSB") AndAlso
               Not ClassFlexVendorExtension.ClaimsModeSet("AM") AndAlso Not ClassFlexVendorExtension.ClaimsModeSet("FM") AndAlso
               Not ClassFlexVendorExtension.ClaimsModeSet("RTTY"))

        ' get_mode: mode name and passband, extended and non-extended.
        Dim lf As String = ChrW(&HA)
        ' The extended get_mode block has a 'Mode:' and a 'Passband:' line; the non-extended reply
        ' carries the same two values on bare lines.
        Assert(output, passed, failed, "get_mode reply extended",
               ClassFlexVendorExtension.FormatModeReply(True, "PKTUSB", 3000) =
               $"get_mode:{lf}Mode: PKTUSB{lf}Passband: 3000{lf}RPRT 0{lf}")
        Assert(output, passed, failed, "get_mode reply non-extended",
               ClassFlexVendorExtension.FormatModeReply(False, "LSB", 2400) = $"LSB{lf}2400{lf}")
        ' A Nothing mode means the mode could not be read; the reply is then the header plus 'RPRT
        ' -1', and the passband does not appear.
        Assert(output, passed, failed, "get_mode unreadable → header + RPRT -1",
               ClassFlexVendorExtension.FormatModeReply(True, Nothing, 0) = $"get_mode:{lf}RPRT -1{lf}")
        ' The hub strips the extended get_mode reply to mode and passband.
        Dim hubStripModeReply As String = Text.Encoding.ASCII.GetString(ClassRigctldCommandHub.ConvertExtendedToNonExtended(
            Text.Encoding.ASCII.GetBytes(ClassFlexVendorExtension.FormatModeReply(True, "PKTUSB", 3300))))
        ' Stripping the extended get_mode reply must leave the mode and passband in that order,
        ' the same as the non-extended FormatModeReply.
        Assert(output, passed, failed, "hub strips get_mode reply to 'PKTUSB/3300'",
               hubStripModeReply = $"PKTUSB{lf}3300{lf}")
    End Sub

    ''' <summary>
    ''' ChooseSsbEdges returns edge indices, not Hz, so both are converted before comparing, which
    ''' keeps the expectations in Hz.
    ''' </summary>
    Private Sub CheckSsbEdges(output As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer,
                              widthHz As Integer, expectedLowHz As Integer, expectedHighHz As Integer)
        Dim low As Integer, high As Integer
        ClassFlexVendorExtension.ChooseSsbEdges(widthHz, low, high)
        Assert(output, passed, failed, $"SSB {widthHz} Hz → SL/SH {expectedLowHz}-{expectedHighHz} Hz",
               ClassFlexVendorExtension.EdgeLowCutHz(low) = expectedLowHz AndAlso
               ClassFlexVendorExtension.EdgeHighCutHz(high) = expectedHighHz)
    End Sub

    ''' <summary>
    ''' Uses the same EdgeLowCutHz and EdgeHighCutHz conversion as the SSB helper, so both families
    ''' are read through one index-to-Hz mapping.
    ''' </summary>
    Private Sub CheckDigiEdges(output As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer,
                               widthHz As Integer, expectedLowHz As Integer, expectedHighHz As Integer)
        Dim low As Integer, high As Integer
        ClassFlexVendorExtension.ChooseDigiEdges(widthHz, low, high)
        Assert(output, passed, failed, $"DIGI {widthHz} Hz → SL/SH {expectedLowHz}-{expectedHighHz} Hz",
               ClassFlexVendorExtension.EdgeLowCutHz(low) = expectedLowHz AndAlso
               ClassFlexVendorExtension.EdgeHighCutHz(high) = expectedHighHz)
    End Sub

    ''' <summary>
    ''' Every check ends here: exactly one of the two ByRef counters goes up and one PASS or FAIL
    ''' line with the check name is appended. The condition is evaluated by the caller before the
    ''' call, so an exception inside it escapes before any line is written.
    ''' </summary>
    Private Sub Assert(output As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer,
                       name As String, condition As Boolean)
        If condition Then
            passed += 1
            output.AppendLine($"PASS: {name}")
        Else
            failed += 1
            output.AppendLine($"FAIL: {name}")
        End If
    End Sub

End Module
End Namespace
