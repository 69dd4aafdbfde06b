' Serves a subset of rigctl-style semantic commands for FlexRadio 6xxx rigs by turning them into
' ZZ or Kenwood CAT text, sending that text through the command hub and rendering the answers as
' plain or extended rigctl replies. Matches and ClaimsHubCommand decide which rigs and command
' shapes are taken. HandleHubCommandAsync sends split-frequency reads and mode reads and sets to
' dedicated multi-step methods. Everything else goes through TryTranslateToCat, then QueryCatAsync
' or WriteCatAsync, and finally FormatReply. The shared tables (edge cut lists, width tables, mode
' and AGC code maps) both build set commands and decode read answers, so their index order is part
' of the wire format.
Imports System.Globalization
Imports System.Text

Namespace CW1
''' <summary>
''' FlexRadio 6xxx vendor extension: answers selected rigctl semantic commands
''' by translating them into SmartSDR ZZ/Kenwood CAT commands, sending them
''' through the command hub and formatting Hamlib-style replies.
''' </summary>
Public Class ClassFlexVendorExtension
    Inherits ClassRigVendorExtensionBase

    ' Hamlib model id shared by the FLEX-6xxx models.
    Public Const HamlibModelFlex6xxx As Integer = 2036

    ''' <summary>
    ''' Millisecond timeout shared by every query and every write this extension sends through the
    ''' hub.
    ''' </summary>
    Private Const RawTimeoutMs As Integer = 1500
    ''' <summary>
    ''' Line feed that ends every reply line, including the final RPRT status line; ValueReply,
    ''' ErrorReply and the hand-built replies all join lines with it.
    ''' </summary>
    Private Const Lf As String = ChrW(&HA)

    ' Filter centre the digi edge selection aims for.
    Private Const DigiCentreHz As Integer = 1500

    ' Low-cut target for the SSB edge selection.
    Private Const SsbLowCutTargetHz As Integer = 150

    ' Passband reported for modes without a known width table.
    Private Const HamlibDefaultWidthHz As Integer = 3000

    ''' <summary>
    ''' Matched case-insensitively by ClaimsHubCommand. NB appears both here as an on/off function
    ''' and in the level lists as a level, and the two translate to different mnemonics (NB versus
    ''' ZZNL).
    ''' </summary>
    Private Shared ReadOnly HandledFunctionNames() As String = {"RIT", "XIT", "NR", "NB"}
    ''' <summary>
    ''' STRENGTH can only be read, so it is absent from SettableLevelNames and is also rejected
    ''' again in TryTranslateToCat.
    ''' </summary>
    Private Shared ReadOnly HandledLevelNames() As String = {"STRENGTH", "AF", "AGC", "MICGAIN", "CWPITCH", "NB", "RF"}

    ''' <summary>
    ''' Levels accepted for the L verb. Each name here needs a branch in EncodeLevelValue; otherwise
    ''' the set is claimed, then logged as having no CAT mapping.
    ''' </summary>
    Private Shared ReadOnly SettableLevelNames() As String = {"AF", "AGC", "MICGAIN", "CWPITCH", "NB", "RF"}

    ' High-cut (SH) and low-cut (SL) edges. The indices used on the CAT wire
    ' are the zero-based positions in these lists.
    Friend Shared ReadOnly EdgeHighCutHz() As Integer = {1400, 1600, 1800, 2000, 2200, 2400, 2600, 2800,
                                                         3000, 3400, 4000, 5000}
    ''' <summary>
    ''' Both edge lists are ascending and hold twelve entries each, so SL and SH indices run 00 to
    ''' 11. The narrowest reachable pair is 1400 − 1000 = 400 Hz and the widest is 5000 − 0 = 5000
    ''' Hz.
    ''' </summary>
    Friend Shared ReadOnly EdgeLowCutHz() As Integer = {0, 50, 100, 200, 300, 400, 500, 600, 700, 800, 900, 1000}

    ' Filter rows offered per mode family.
    Private Shared ReadOnly DigiFilterRowHz() As Integer = {500, 1000, 1500, 2000, 3000, 4000}
    ''' <summary>
    ''' The SSB and digi rows are only offered through GetExtendedFiltersForMode; set_mode does not
    ''' snap to them but picks edges itself in ChooseEdges.
    ''' </summary>
    Private Shared ReadOnly SsbFilterRowHz() As Integer = {2400, 2700, 2900, 3300, 4000}
    ''' <summary>
    ''' Every width in this CW row also exists in SmartSdrCwPresetHz, so choosing one of them in
    ''' set_mode lands on an exact preset.
    ''' </summary>
    Private Shared ReadOnly CwFilterRowHz() As Integer = {50, 100, 250, 400, 500, 800}

    ' ZZFI numeric CW filter presets, by index.
    Friend Shared ReadOnly SmartSdrCwPresetHz() As Integer = {3000, 1000, 800, 500, 400, 250, 100, 50}

    ' Width tables for filter-index reads.
    ' SSB:
    Private Shared ReadOnly HamlibSsbWidthsHz() As Integer = {4000, 3300, 2900, 2700, 2400, 2100, 1800, 1600}
    ' AM:
    Private Shared ReadOnly HamlibAmWidthsHz() As Integer = {20000, 16000, 14000, 12000, 10000, 8000, 6000, 5600}

    ''' <summary>
    ''' The extension holds no instance state; all behaviour comes from the shared tables and the
    ''' hub passed into each call.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property ExtensionKey As String
        Get
            ' The key doubles as the tag on every hub log event and as the first argument of each
            ' SendRigctldAsciiCommandAsync call.
            Return "Flex-SmartSdrCat"
        End Get
    End Property

    Public Overrides ReadOnly Property Priority As Integer
        Get
            Return 10
        End Get
    End Property

    Public Overrides Function Matches(dumpCaps As ClassDumpCapsInfo) As Boolean
        ' Both conditions must hold: a FlexRadio manufacturer and the single FLEX-6xxx model id,
        ' so other models from the same maker are rejected.
        If Not MatchManufacturer(dumpCaps, "FlexRadio") Then Return False
        Return MatchModelIds(dumpCaps, New Integer() {HamlibModelFlex6xxx})
    End Function

    Public Overrides ReadOnly Property HandledFunctions As IReadOnlyCollection(Of String)
        Get
            Return HandledFunctionNames
        End Get
    End Property

    Public Overrides ReadOnly Property HandledLevels As IReadOnlyCollection(Of String)
        Get
            Return HandledLevelNames
        End Get
    End Property

    Public Overrides Function ClaimsHubCommand(semanticCommand As String) As Boolean
        ' A command is claimed only when its shape fits what HandleHubCommandAsync can serve:
        ' reads take no argument and sets take exactly one. Names are checked against the lists
        ' above, and the argument arrives upper-cased from SplitSemantic.
        Dim verb As String = Nothing, arg As String = Nothing, value As String = Nothing
        If Not SplitSemantic(semanticCommand, verb, arg, value) Then Return False
        Select Case verb
            Case "u"
                Return arg IsNot Nothing AndAlso ContainsName(HandledFunctionNames, arg)
            Case "U"
                Return arg IsNot Nothing AndAlso value IsNot Nothing AndAlso ContainsName(HandledFunctionNames, arg)
            Case "l"
                Return arg IsNot Nothing AndAlso ContainsName(HandledLevelNames, arg)
            Case "L"
                Return arg IsNot Nothing AndAlso value IsNot Nothing AndAlso ContainsName(SettableLevelNames, arg)
            ' i has no case in TryTranslateToCat but is still claimed, because
            ' HandleHubCommandAsync serves the split frequency read itself before translation; m
            ' is likewise served by ReadModeAsync.
            Case "j", "z", "s", "i", "m", "f"
                ' Bare reads only.
                Return arg Is Nothing
            ' Numeric range is not checked at claim time, so a value such as F 0 is claimed and
            ' then fails in TryTranslateToCat.
            Case "J", "Z", "I", "F"
                ' Sets with exactly one argument.
                Return arg IsNot Nothing AndAlso value Is Nothing
            Case "M"
                Dim modeCode As Integer
                ' Requires a mode with an edge or CW handler, a ZZMD code and a whole-number
                ' width. M USB 2400 and M CWR 500 are claimed; M DIGU 2000 passes ClaimsModeSet
                ' but has no ZZMD code; M FM 10000 and a bare M USB are refused.
                Return arg IsNot Nothing AndAlso ClaimsModeSet(arg) AndAlso ZzmdModeCode(arg).HasValue AndAlso
                       value IsNot Nothing AndAlso Integer.TryParse(value.Trim(), NumberStyles.Integer,
                                                                    CultureInfo.InvariantCulture, modeCode)
            Case Else
                Return False
        End Select
    End Function

    ' Filter row for the mode family: digi, SSB or CW; Nothing for the rest.
    Public Overrides Function GetExtendedFiltersForMode(modeKey As String) As IReadOnlyList(Of Integer)
        ' The row is chosen by name only; AM, FM and unknown modes get Nothing.
        If IsDigiModeName(modeKey) Then Return DigiFilterRowHz
        If IsSsbModeName(modeKey) Then Return SsbFilterRowHz
        If IsCwModeName(modeKey) Then Return CwFilterRowHz
        Return Nothing
    End Function

    ''' <summary>Split a semantic command string into its verb, its argument
    ''' (upper-cased) and the remaining tokens as the value. The verb's case
    ''' is preserved.</summary>
    Friend Shared Function SplitSemantic(semanticCommand As String, ByRef verb As String, ByRef arg As String,
                                         ByRef value As String) As Boolean
        ' Outputs are cleared first, so a False return never leaves values from an earlier call in
        ' the caller's variables.
        verb = Nothing : arg = Nothing : value = Nothing
        If String.IsNullOrWhiteSpace(semanticCommand) Then Return False
        ' Only the space character separates tokens, and runs of spaces collapse; a tab stays
        ' inside a token. Example: '  M  usb 2400 ' gives verb M, arg USB and value 2400.
        Dim tokens() As String = semanticCommand.Trim().Split(New Char() {" "c},
                                                              StringSplitOptions.RemoveEmptyEntries)
        If tokens.Length = 0 Then Return False
        verb = tokens(0)
        If tokens.Length >= 2 Then arg = tokens(1).ToUpperInvariant()
        ' Everything after the argument is rejoined with single spaces, so 'U RIT 1 extra' yields
        ' value '1 extra', which the later numeric parses reject.
        If tokens.Length >= 3 Then value = String.Join(" ", tokens, 2, tokens.Length - 2)
        Return True
    End Function

    ''' <summary>Translate a handled semantic command into SmartSDR CAT text
    ''' (terminator included). Reads expect a reply starting with
    ''' <paramref name="replyPrefix"/>; sets expect none.</summary>
    Friend Shared Function TryTranslateToCat(semanticCommand As String, ByRef catCommand As String,
                                             ByRef expectsReply As Boolean, ByRef replyPrefix As String) As Boolean
        ' Outputs start cleared, so when translation fails expectsReply is False and replyPrefix
        ' is Nothing. For reads, replyPrefix is the mnemonic that QueryCatAsync later searches for
        ' in the raw answer.
        catCommand = Nothing : expectsReply = False : replyPrefix = Nothing
        Dim verb As String = Nothing, arg As String = Nothing, value As String = Nothing
        If Not SplitSemantic(semanticCommand, verb, arg, value) Then Return False

        Select Case verb
            Case "u"
                Dim fm = FunctionMnemonic(arg)
                If fm Is Nothing Then Return False
                ' Function read: u RIT becomes ZZRT; and the answer after ZZRT is later expected
                ' to be 0 or 1.
                catCommand = fm & ";"
                expectsReply = True
                replyPrefix = fm
                Return True
            Case "U"
                Dim fm = FunctionMnemonic(arg)
                Dim flag As Integer
                ' Only 0 or 1 is accepted: U NR 1 becomes ZZNR1; and U NB 0 becomes the
                ' Kenwood-style NB0;.
                If fm Is Nothing OrElse value Is Nothing OrElse
                   Not Integer.TryParse(value.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, flag) OrElse
                   (flag <> 0 AndAlso flag <> 1) Then Return False
                catCommand = fm & flag.ToString(CultureInfo.InvariantCulture) & ";"
                Return True
            Case "l"
                Dim mnemonic = LevelMnemonic(arg)
                If mnemonic Is Nothing Then Return False
                catCommand = mnemonic & ";"
                expectsReply = True
                replyPrefix = mnemonic
                Return True
            Case "L"
                Dim mnemonic = LevelMnemonic(arg)
                ' STRENGTH has a mnemonic for reading but no set form.
                If mnemonic Is Nothing OrElse value Is Nothing OrElse arg = "STRENGTH" Then Return False
                ' EncodeLevelValue returns Nothing for out-of-range input such as L AF 1.5, and
                ' that makes the whole translation fail.
                Dim payload As String = EncodeLevelValue(arg, value.Trim())
                If payload Is Nothing Then Return False
                ' Example: L AF 0.5 gives ZZAG050; and L CWPITCH 600 gives PT600;.
                catCommand = mnemonic & payload & ";"
                Return True
            Case "j"
                catCommand = "ZZRG;"
                expectsReply = True
                replyPrefix = "ZZRG"
                Return True
            Case "z"
                catCommand = "ZZXG;"
                expectsReply = True
                replyPrefix = "ZZXG"
                Return True
            Case "J", "Z"
                ' Integer Hz offset, ±99999.
                Dim hz As Integer
                ' The offset comes from arg because these set verbs carry a single token. J -50
                ' becomes ZZRG-00050; and Z 2500 becomes ZZXG+02500;. Magnitudes above 99999 are
                ' refused, so FormatOffset always yields exactly five digits.
                If arg Is Nothing OrElse Not Integer.TryParse(arg, NumberStyles.Integer,
                                                              CultureInfo.InvariantCulture, hz) OrElse
                   Math.Abs(hz) > 99999 Then Return False
                catCommand = (If(verb = "J", "ZZRG", "ZZXG")) & FormatOffset(hz) & ";"
                Return True
            Case "s"
                catCommand = "ZZSW;"
                expectsReply = True
                replyPrefix = "ZZSW"
                Return True
            Case "I", "F"
                ' F = VFO A, I = VFO B, 11-digit decimal Hz.
                Dim hz As Long
                ' The upper bound keeps the D11 padding at exactly eleven digits. F 14074000
                ' becomes ZZFA00014074000; and I 7074000 becomes ZZFB00007074000;. Zero and
                ' negative values are refused.
                If arg Is Nothing OrElse Not Long.TryParse(arg, NumberStyles.Integer, CultureInfo.InvariantCulture, hz) OrElse
                   hz <= 0 OrElse hz > 99999999999L Then Return False
                catCommand = (If(verb = "F", "ZZFA", "ZZFB")) & hz.ToString("D11", CultureInfo.InvariantCulture) & ";"
                Return True
            Case "f"
                ' f reads VFO A only; the VFO B read for split is done separately with the Kenwood
                ' FB query in HandleHubCommandAsync.
                catCommand = "ZZFA;"
                expectsReply = True
                replyPrefix = "ZZFA"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>Render the rigctl reply text for a handled semantic getter
    ''' from the raw CAT payload (the answer after the echoed mnemonic, without
    ''' the terminator). A <c>Nothing</c> payload produces the error reply.</summary>
    Friend Shared Function FormatReply(semanticCommand As String, extended As Boolean, catPayload As String) As String
        Dim verb As String = Nothing, arg As String = Nothing, value As String = Nothing
        ' Extended replies carry a header line, the value lines and RPRT 0; plain replies carry
        ' only the value lines. A command that cannot be split gets a bare RPRT -1 with no header
        ' in either form.
        If Not SplitSemantic(semanticCommand, verb, arg, value) Then Return "RPRT -1" & Lf

        Select Case verb
            Case "u"
                Dim header = $"get_func: {arg}"
                Dim flag As Integer
                ' The payload must parse as 0 or 1. A payload of 1 yields '1' in plain form, or
                ' the header, '1' and 'RPRT 0' in extended form.
                If catPayload Is Nothing OrElse Not Integer.TryParse(catPayload.Trim(), flag) OrElse
                   (flag <> 0 AndAlso flag <> 1) Then Return ErrorReply(extended, header)
                Return ValueReply(extended, header, flag.ToString(CultureInfo.InvariantCulture))

            Case "l"
                Dim header = $"get_level: {arg}"
                ' DecodeLevelValue handles a Nothing payload itself, so a failed query reaches the
                ' error reply through its Nothing result.
                Dim rendered = DecodeLevelValue(arg, catPayload)
                If rendered Is Nothing Then Return ErrorReply(extended, header)
                Return ValueReply(extended, header, rendered)

            Case "j", "z"
                Dim header = If(verb = "j", "get_rit:", "get_xit:")
                Dim label = If(verb = "j", "RIT: ", "XIT: ")
                Dim hz As Integer
                ' TryParseOffset accepts the signed five-digit form, so '+00050' reports 50 and
                ' '-01200' reports -1200. The extended RIT/XIT reply adds a label line that
                ' ValueReply lacks, which is why the reply is built by hand here.
                If Not TryParseOffset(catPayload, hz) Then Return ErrorReply(extended, header)
                Dim text = hz.ToString(CultureInfo.InvariantCulture)
                If extended Then
                    Return header & Lf & label & text & Lf & "RPRT 0" & Lf
                End If
                Return text & Lf

            Case "s"
                Dim split As Integer
                If catPayload Is Nothing OrElse Not Integer.TryParse(catPayload.Trim(), split) OrElse
                   (split <> 0 AndAlso split <> 1) Then Return ErrorReply(extended, "get_split_vfo:")
                ' A split flag of 1 names VFOB as the transmit VFO and 0 names VFOA. The plain
                ' reply is two lines, for example '1' then 'VFOB'.
                Dim txVfo = If(split = 1, "VFOB", "VFOA")
                If extended Then
                    Return "get_split_vfo:" & Lf & "Split: " & split.ToString(CultureInfo.InvariantCulture) &
                           Lf & "TX VFO: " & txVfo & Lf & "RPRT 0" & Lf
                End If
                Return split.ToString(CultureInfo.InvariantCulture) & Lf & txVfo & Lf

            Case "f"
                Dim hz As Long
                ' The padded payload '00014074000' parses to 14074000 and is reported without
                ' leading zeros; zero or unreadable values give the error reply.
                If catPayload Is Nothing OrElse
                   Not Long.TryParse(catPayload.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, hz) OrElse
                   hz <= 0 Then Return ErrorReply(extended, "get_freq:")
                Dim text = hz.ToString(CultureInfo.InvariantCulture)
                If extended Then Return "get_freq:" & Lf & "Frequency: " & text & Lf & "RPRT 0" & Lf
                Return text & Lf

            Case Else
                ' m and i are not formatted here but by their own methods, so reaching this branch
                ' produces the bare error.
                Return "RPRT -1" & Lf
        End Select
    End Function

    ''' <summary>Render the get_split_freq reply for the TX VFO frequency.</summary>
    Friend Shared Function FormatSplitFreqReply(extended As Boolean, hz As Long?) As String
        ' Receives either a fresh FB reading or a cached VFO frequency. When no positive value is
        ' available, the result is the error reply.
        If Not hz.HasValue OrElse hz.Value <= 0 Then Return ErrorReply(extended, "get_split_freq:")
        Dim text = hz.Value.ToString(CultureInfo.InvariantCulture)
        If extended Then Return "get_split_freq:" & Lf & "TX Frequency: " & text & Lf & "RPRT 0" & Lf
        Return text & Lf
    End Function

    ''' <summary>Render the get_mode reply.</summary>
    Friend Shared Function FormatModeReply(extended As Boolean, modeName As String, widthHz As Integer) As String
        ' A Nothing mode name is the only error signal ReadModeAsync uses, and it passes width 0
        ' alongside it, which is ignored. Example plain reply: 'USB' then '2700'.
        If modeName Is Nothing Then Return ErrorReply(extended, "get_mode:")
        Dim width = widthHz.ToString(CultureInfo.InvariantCulture)
        If extended Then Return "get_mode:" & Lf & "Mode: " & modeName & Lf & "Passband: " & width & Lf & "RPRT 0" & Lf
        Return modeName & Lf & width & Lf
    End Function

    ''' <summary>Numeric ZZMD mode code for a Hamlib mode name.
    ''' Nothing = modes this extension does not drive.</summary>
    Friend Shared Function ZzmdModeCode(modeName As String) As Integer?
        ' A null name is treated as empty, and matching ignores case. DIGU and DIGL have no code
        ' here even though IsDigiModeName accepts them, which is why M DIGU is not claimed.
        Select Case If(modeName, "").ToUpperInvariant()
            Case "LSB" : Return 0
            Case "USB" : Return 1
            Case "CWR" : Return 3
            Case "CW" : Return 4
            Case "FM" : Return 5
            Case "AM" : Return 6
            Case "PKTUSB" : Return 7
            Case "PKTLSB" : Return 9
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>Hamlib mode name for a ZZMD mode code, with the AM/FM
    ''' variants collapsed onto AM and FM.</summary>
    Friend Shared Function ModeNameFromZzmdCode(code As Integer) As String
        ' Several codes collapse onto one name, so those codes do not survive a round trip: code
        ' 11 reads back as FM, but FM is written as 5. For the eight names ZzmdModeCode knows,
        ' name → code → name returns the same name.
        Select Case code
            Case 0 : Return "LSB"
            Case 1 : Return "USB"
            Case 3 : Return "CWR"
            Case 4 : Return "CW"
            Case 5, 11, 12, 20, 40 : Return "FM"
            Case 6, 10 : Return "AM"
            Case 7 : Return "PKTUSB"
            Case 9, 30 : Return "PKTLSB"
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>Modes whose set_mode this extension handles: the edge-filter
    ''' modes and CW/CWR.</summary>
    Friend Shared Function ClaimsModeSet(modeName As String) As Boolean
        ' USB, LSB, PKTUSB, PKTLSB, DIGU, DIGL, CW and CWR pass this test; set_mode also needs a
        ' ZZMD code.
        Return UsesEdgeFilters(modeName) OrElse IsCwModeName(modeName)
    End Function

    Friend Shared Function IsCwModeName(modeName As String) As Boolean
        Dim m = If(modeName, "").ToUpperInvariant()
        Return m = "CW" OrElse m = "CWR"
    End Function

    ''' <summary>First index in a descending width table whose value does not
    ''' exceed <paramref name="widthHz"/>; the last index when none does.</summary>
    Friend Shared Function PresetIndexForWidth(table() As Integer, widthHz As Integer) As Integer
        ' Relies on the table being sorted widest first. With SmartSdrCwPresetHz, 600 Hz returns
        ' index 3 (500 Hz) and 5000 Hz returns index 0 (3000 Hz). 30 Hz, below every entry, falls
        ' through to index 7 (50 Hz).
        For i = 0 To table.Length - 1
            If table(i) <= widthHz Then Return i
        Next
        Return table.Length - 1
    End Function

    ''' <summary>
    ''' Null-tolerant and case-insensitive like the other mode tests; DIGU and DIGL count as data
    ''' modes here.
    ''' </summary>
    Friend Shared Function IsDigiModeName(modeName As String) As Boolean
        Select Case If(modeName, "").ToUpperInvariant()
            Case "PKTUSB", "PKTLSB", "DIGU", "DIGL" : Return True
        End Select
        Return False
    End Function

    Friend Shared Function IsSsbModeName(modeName As String) As Boolean
        Select Case If(modeName, "").ToUpperInvariant()
            Case "USB", "LSB" : Return True
        End Select
        Return False
    End Function

    ''' <summary>The edge-filter mode family: USB, LSB and the data modes.</summary>
    Friend Shared Function UsesEdgeFilters(modeName As String) As Boolean
        ' Edge-filter modes take their width from the SL/SH index pair; every other mode uses the
        ' ZZFI index.
        Return IsSsbModeName(modeName) OrElse IsDigiModeName(modeName)
    End Function

    ''' <summary>Choose the edge indices realising <paramref name="widthHz"/>
    ''' in the given edge-filter mode.</summary>
    Friend Shared Sub ChooseEdges(modeName As String, widthHz As Integer, ByRef lowIdx As Integer,
                                  ByRef highIdx As Integer)
        ' Any name other than USB or LSB takes the digi rule. SetModeAsync calls this only after
        ' UsesEdgeFilters is True.
        If IsSsbModeName(modeName) Then
            ChooseSsbEdges(widthHz, lowIdx, highIdx)
        Else
            ChooseDigiEdges(widthHz, lowIdx, highIdx)
        End If
    End Sub

    ''' <summary>Choose the edge indices for the data modes: the width closest
    ''' to <paramref name="widthHz"/>, ties going to the filter whose centre is
    ''' closest to 1500 Hz.</summary>
    Friend Shared Sub ChooseDigiEdges(widthHz As Integer, ByRef lowIdx As Integer, ByRef highIdx As Integer)
        ' Integer division gives the filter centre. For 1500 Hz the exact pairs are 100-1600,
        ' 300-1800, 500-2000, 700-2200 and 900-2400, with centres 850, 1050, 1250, 1450 and 1650.
        ' 700-2200 is 50 Hz from 1500 and wins, giving low index 8 and high index 4.
        ChooseEdgePair(widthHz, Function(lo As Integer, hz As Integer) Math.Abs((hz + lo) \ 2 - DigiCentreHz),
                       lowIdx, highIdx)
    End Sub

    ''' <summary>Choose the edge indices for USB / LSB: the width closest to
    ''' <paramref name="widthHz"/>, ties going to the low cut closest to
    ''' 150 Hz.</summary>
    Friend Shared Sub ChooseSsbEdges(widthHz As Integer, ByRef lowIdx As Integer, ByRef highIdx As Integer)
        ' For 2700 Hz the exact pairs are 100-2800, 300-3000 and 700-3400. The 100 Hz low cut is
        ' 50 Hz from the target and wins, giving SL02 and SH07. 100 and 200 are equally close to
        ' 150, so a tie between them keeps the 100 Hz pair found first.
        ChooseEdgePair(widthHz, Function(lo As Integer, hz As Integer) Math.Abs(lo - SsbLowCutTargetHz),
                       lowIdx, highIdx)
    End Sub

    ''' <summary>
    ''' Exhaustive search over all 144 low/high pairs. The main score is the gap between the pair's
    ''' width and the request, and the caller's tie score only separates equal gaps. Strict
    ''' comparisons keep the earliest pair (lower low index, then lower high index) when both scores
    ''' tie. Requests outside 400..5000 Hz land on an extreme pair; for example, 10000 Hz gives
    ''' 0-5000.
    ''' </summary>
    Private Shared Sub ChooseEdgePair(widthHz As Integer, tieError As Func(Of Integer, Integer, Integer),
                                      ByRef lowIdx As Integer, ByRef highIdx As Integer)
        ' The first pair examined always replaces these defaults because bestError starts at
        ' Integer.MaxValue, so the outputs are always valid indices.
        lowIdx = 0 : highIdx = 0
        Dim bestError As Integer = Integer.MaxValue
        Dim bestTieError As Integer = Integer.MaxValue
        For i = 0 To EdgeLowCutHz.Length - 1
            For j = 0 To EdgeHighCutHz.Length - 1
                Dim width = EdgeHighCutHz(j) - EdgeLowCutHz(i)
                Dim tie = tieError(EdgeLowCutHz(i), EdgeHighCutHz(j))
                If Math.Abs(width - widthHz) < bestError OrElse
                   (Math.Abs(width - widthHz) = bestError AndAlso tie < bestTieError) Then
                    bestError = Math.Abs(width - widthHz)
                    bestTieError = tie
                    lowIdx = i : highIdx = j
                End If
            Next
        Next
    End Sub

    ''' <summary>Filter width of an edge-filter mode from the raw SL and SH
    ''' answers (zero-based indices): EdgeHighCutHz(SH) − EdgeLowCutHz(SL).
    ''' Nothing for unreadable replies.</summary>
    Friend Shared Function WidthFromEdgeIndices(slPayload As String, shPayload As String) As Integer?
        ' Example: SL '02' and SH '07' give 2800 − 100 = 2700 Hz. Each index is range-checked
        ' against its own table, so the result always lies between 400 and 5000 Hz.
        Dim lowIdx As Integer, highIdx As Integer
        If slPayload Is Nothing OrElse shPayload Is Nothing OrElse
           Not Integer.TryParse(slPayload.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, lowIdx) OrElse
           Not Integer.TryParse(shPayload.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, highIdx) OrElse
           lowIdx < 0 OrElse lowIdx >= EdgeLowCutHz.Length OrElse
           highIdx < 0 OrElse highIdx >= EdgeHighCutHz.Length Then Return Nothing
        Return EdgeHighCutHz(highIdx) - EdgeLowCutHz(lowIdx)
    End Function

    ''' <summary>Filter width of a non-edge-filter mode from the raw ZZFI
    ''' index answer: the AM table, the CW preset table or the SSB table, and
    ''' the default width for other modes. Nothing when the index is
    ''' unparsable or out of range.</summary>
    Friend Shared Function WidthFromFilterIndex(modeName As String, fiPayload As String) As Integer?
        ' One bounds check covers all three lookups because the SSB, AM and CW preset tables each
        ' hold eight entries. Index 3 reads as 500 Hz in CW, 12000 Hz in AM and 2700 Hz in USB. FM
        ' or any other name reports 3000 Hz whatever the index, but only once the index parses and
        ' is in range.
        Dim idx As Integer
        If fiPayload Is Nothing OrElse
           Not Integer.TryParse(fiPayload.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, idx) OrElse
           idx < 0 OrElse idx >= HamlibSsbWidthsHz.Length Then Return Nothing
        Select Case If(modeName, "").ToUpperInvariant()
            Case "AM"
                Return HamlibAmWidthsHz(idx)
            Case "CW", "CWR"
                Return SmartSdrCwPresetHz(idx)
            Case "USB", "LSB"
                Return HamlibSsbWidthsHz(idx)
            Case Else
                Return HamlibDefaultWidthHz
        End Select
    End Function

#Region "Translation tables"

    ''' <summary>Rigctl function -> CAT mnemonic.</summary>
    Friend Shared Function FunctionMnemonic(name As String) As String
        ' NB maps to the plain Kenwood mnemonic and the others to ZZ forms. Each mnemonic serves
        ' both the read (mnemonic plus ;) and the set (mnemonic plus 0 or 1).
        Select Case If(name, "").ToUpperInvariant()
            Case "RIT" : Return "ZZRT"
            Case "XIT" : Return "ZZXS"
            Case "NR" : Return "ZZNR"
            Case "NB" : Return "NB"
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>Rigctl level -> CAT mnemonic.</summary>
    Friend Shared Function LevelMnemonic(name As String) As String
        ' Each mnemonic is both the read command and the prefix searched for in the answer;
        ' CWPITCH uses the Kenwood PT form.
        Select Case If(name, "").ToUpperInvariant()
            Case "STRENGTH" : Return "ZZSM"
            Case "AF" : Return "ZZAG"
            Case "AGC" : Return "ZZGT"
            Case "MICGAIN" : Return "ZZMG"
            Case "CWPITCH" : Return "PT"
            Case "NB" : Return "ZZNL"
            Case "RF" : Return "ZZAR"
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>Encode a rigctl level value (0..1 for the percentage levels,
    ''' the Hamlib AGC code for <c>L AGC</c>, Hz for CWPITCH) into the CAT set
    ''' payload.</summary>
    Friend Shared Function EncodeLevelValue(name As String, value As String) As String
        ' Percentage levels become three digits: 0.5 gives 050 and 1 gives 100. CInt rounds halves
        ' to even, so 0.125 (12.5) gives 012 and 0.375 (37.5) gives 038.
        Select Case If(name, "").ToUpperInvariant()
            Case "AF", "MICGAIN", "NB", "RF"
                Dim fraction As Double
                If Not Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, fraction) OrElse
                   fraction < 0 OrElse fraction > 1 Then Return Nothing
                Dim percent = CInt(fraction * 100)
                Return percent.ToString("D3", CultureInfo.InvariantCulture)
            Case "AGC"
                Dim level As Integer
                If Not Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, level) Then Return Nothing
                ' Codes outside the Hamlib-to-ZZGT table, for example 7, make the set fail.
                Dim flexCode = AgcFlexFromHamlib(level)
                If flexCode Is Nothing Then Return Nothing
                Return flexCode.Value.ToString(CultureInfo.InvariantCulture)
            Case "CWPITCH"
                Dim hz As Integer
                If Not Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, hz) Then Return Nothing
                ' Three-digit form, 100..999 Hz.
                If hz < 100 OrElse hz > 999 Then Return Nothing
                Return hz.ToString("D3", CultureInfo.InvariantCulture)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>Decode a raw CAT level answer into the rigctl reporting unit.</summary>
    Friend Shared Function DecodeLevelValue(name As String, catPayload As String) As String
        ' Each branch parses the trimmed payload with the invariant culture and returns Nothing
        ' when it cannot; FormatReply turns that into the error reply.
        If catPayload Is Nothing Then Return Nothing
        Dim raw As String = catPayload.Trim()
        Select Case If(name, "").ToUpperInvariant()
            Case "STRENGTH"
                Dim m As Integer
                If Not Integer.TryParse(raw, NumberStyles.Integer, CultureInfo.InvariantCulture, m) Then Return Nothing
                Return StrengthDbFromZzsm(m).ToString(CultureInfo.InvariantCulture)
            Case "AF", "MICGAIN", "NB", "RF"
                Dim code As Integer
                If Not Integer.TryParse(raw, NumberStyles.Integer, CultureInfo.InvariantCulture, code) Then Return Nothing
                If code < 0 OrElse code > 100 Then Return Nothing
                ' Inverse of the set scaling: 045 gives 0.45 and 100 gives 1.00; codes outside
                ' 0..100 are refused.
                Return (code / 100.0).ToString("0.00", CultureInfo.InvariantCulture)
            Case "AGC"
                Dim flexCode As Integer
                If Not Integer.TryParse(raw, NumberStyles.Integer, CultureInfo.InvariantCulture, flexCode) Then Return Nothing
                Dim hamlibCode = AgcHamlibFromFlex(flexCode)
                If hamlibCode Is Nothing Then Return Nothing
                ' Example: a ZZGT answer of 3 reports Hamlib code 5, while 1 has no mapping and
                ' the read fails.
                Return hamlibCode.Value.ToString(CultureInfo.InvariantCulture)
            Case "CWPITCH"
                Dim hz As Integer
                If Not Integer.TryParse(raw, NumberStyles.Integer, CultureInfo.InvariantCulture, hz) Then Return Nothing
                ' The pitch is reported as read, with no range check on reads: '600' and '0600'
                ' both give 600.
                Return hz.ToString(CultureInfo.InvariantCulture)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>ZZSM reading (clamped to 0..260) -> STRENGTH value:
    ''' raw / 2 − 140 + 73.</summary>
    Friend Shared Function StrengthDbFromZzsm(raw As Integer) As Integer
        ' Readings are clamped before scaling. 160 gives 80 − 140 + 73 = 13. 300 is clamped to 260
        ' and gives 63. 1 gives −66.5, which CInt rounds to the even −66.
        Return CInt(Math.Max(0, Math.Min(260, raw)) / 2.0 - 140 + 73)
    End Function

    ''' <summary>Hamlib AGC code -> ZZGT code.</summary>
    Friend Shared Function AgcFlexFromHamlib(hamlibCode As Integer) As Integer?
        ' Several Hamlib codes share one ZZGT code, so a set followed by a read need not return
        ' the same value. 1 is written as 4 and read back as 2; 4 and 6 are written as 3 and read
        ' back as 5.
        Select Case hamlibCode
            Case 0 : Return 0
            Case 3 : Return 2
            Case 4, 5, 6 : Return 3
            Case 1, 2 : Return 4
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>ZZGT code -> Hamlib AGC code.</summary>
    Friend Shared Function AgcHamlibFromFlex(flexCode As Integer) As Integer?
        ' Covers exactly the four ZZGT codes AgcFlexFromHamlib writes (0, 2, 3, 4); any other
        ' answer gives Nothing and an error reply.
        Select Case flexCode
            Case 0 : Return 0
            Case 2 : Return 3
            Case 3 : Return 5
            Case 4 : Return 2
            Case Else : Return Nothing
        End Select
    End Function

#End Region

#Region "Raw CAT parsing helpers"

    ''' <summary>RIT/XIT offset as the signed 5-digit ZZRG/ZZXG payload.</summary>
    Friend Shared Function FormatOffset(hz As Integer) As String
        ' Examples: 2500 gives +02500, −50 gives −00050 and 0 gives +00000. Callers keep the
        ' magnitude at most 99999, so the digits stay at five.
        Return If(hz < 0, "-", "+") & Math.Abs(hz).ToString("D5", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Parse a signed RIT/XIT offset payload (<c>+02500</c>,
    ''' <c>-00050</c>, or a bare <c>650</c>).</summary>
    Friend Shared Function TryParseOffset(catPayload As String, ByRef hz As Integer) As Boolean
        ' Besides trimming, a leading sign is the only extra allowed. Decimals, thousands
        ' separators or inner spaces fail, and hz is 0 on failure.
        hz = 0
        If String.IsNullOrWhiteSpace(catPayload) Then Return False
        Return Integer.TryParse(catPayload.Trim(), NumberStyles.AllowLeadingSign,
                                CultureInfo.InvariantCulture, hz)
    End Function

    ''' <summary>Extract the raw CAT payload for a mnemonic from a reply: the
    ''' text between the mnemonic and the next terminator. Nothing when the
    ''' mnemonic or the terminator is missing.</summary>
    Friend Shared Function ExtractCatValue(replyText As String, mnemonic As String) As String
        ' Uses the first ordinal occurrence of the mnemonic, and the payload may be empty.
        ' 'ZZFA00014074000;' with ZZFA yields '00014074000', while 'ZZFA;' yields an empty string
        ' that the numeric parsers later reject.
        If String.IsNullOrEmpty(replyText) OrElse String.IsNullOrEmpty(mnemonic) Then Return Nothing
        Dim index = replyText.IndexOf(mnemonic, StringComparison.Ordinal)
        If index < 0 Then Return Nothing
        Dim start = index + mnemonic.Length
        Dim terminator = replyText.IndexOf(";"c, start)
        If terminator < 0 Then Return Nothing
        Return replyText.Substring(start, terminator - start)
    End Function

    ''' <summary>
    ''' Shared by the get_func and get_level replies, whose extended form has exactly one value line
    ''' after the header.
    ''' </summary>
    Private Shared Function ValueReply(extended As Boolean, header As String, valueText As String) As String
        If extended Then Return header & Lf & valueText & Lf & "RPRT 0" & Lf
        Return valueText & Lf
    End Function

    ''' <summary>
    ''' The extended error repeats the header before RPRT -1; the plain form is the status line
    ''' alone.
    ''' </summary>
    Private Shared Function ErrorReply(extended As Boolean, header As String) As String
        If extended Then Return header & Lf & "RPRT -1" & Lf
        Return "RPRT -1" & Lf
    End Function

    ''' <summary>
    ''' Linear, case-insensitive ordinal comparison; a Nothing name matches no entry because the
    ''' lists contain no Nothing.
    ''' </summary>
    Private Shared Function ContainsName(names() As String, name As String) As Boolean
        For Each entry In names
            If String.Equals(entry, name, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

#End Region

#Region "Hub hooks"

    ''' <summary>Log which capabilities this extension answers over CAT.</summary>
    Public Overrides Async Function PrimeCacheAsync(hub As ClassRigctldCommandHub) As Task
        ' Returns without logging when no hub is given. Awaiting the completed task does no I/O:
        ' nothing is read from the radio, and only the capability summary is logged.
        If hub Is Nothing Then Return
        Await Task.CompletedTask.ConfigureAwait(False)
        hub.LogVendorExtensionEvent(ExtensionKey, "EXT-PRIME",
                                    "FlexRadio 6xxx via SmartSDR CAT: VFO A/B " &
                                    "frequency (ZZFA/ZZFB), mode (ZZMD, incl. CWR), SSB/DIGI filters (SL/SH), " &
                                    "CW filters (ZZFI), RIT/XIT, NR, NB, S-meter, AF, RF gain (ZZAR), AGC, " &
                                    "mic gain, CW pitch and split readback answered by ZZ/Kenwood CAT instead of Hamlib")
    End Function

    Public Overrides Async Function HandleHubCommandAsync(semanticCommand As String, extended As Boolean,
                                                           hub As ClassRigctldCommandHub) As Task(Of String)
        ' A Nothing result, from a missing hub, an unsplittable command or a failed translation,
        ' differs from RPRT -1. RPRT -1 is returned once a command is understood but its write or
        ' its answer fails.
        If hub Is Nothing Then Return Nothing

        Dim verb As String = Nothing, arg As String = Nothing, value As String = Nothing
        If SplitSemantic(semanticCommand, verb, arg, value) Then
            ' Split TX frequency (i): ask the radio for VFO B, falling back to
            ' the cached VFO B, then VFO A frequency.
            If verb = "i" Then
                ' Uses the Kenwood FB query rather than ZZFB. Its payload is parsed untrimmed, and
                ' only a positive value is taken before the cache fallbacks.
                Dim fbText = Await QueryCatAsync(hub, "FB;", "FB").ConfigureAwait(False)
                Dim fb As Long
                If fbText IsNot Nothing AndAlso
                   Long.TryParse(fbText, NumberStyles.Integer, CultureInfo.InvariantCulture, fb) AndAlso
                   fb > 0 Then Return FormatSplitFreqReply(extended, fb)
                Dim cachedB = hub.GetCachedVfoBFrequency()
                ' VFO A is used only when the cached VFO B value is not positive; if both are
                ' non-positive, FormatSplitFreqReply returns the error reply.
                Return FormatSplitFreqReply(extended, If(cachedB > 0, cachedB, hub.GetCachedVfoAFrequency()))
            End If

            ' Mode read: ZZMD plus the filter width.
            If verb = "m" Then
                Return Await ReadModeAsync(hub, extended).ConfigureAwait(False)
            End If

            ' Mode set: ZZMD plus the filter edges or the CW preset.
            If verb = "M" Then Return Await SetModeAsync(hub, arg, value).ConfigureAwait(False)

            ' i, m and M must be intercepted above, because TryTranslateToCat has no case for them
            ' and would report no mapping.
            Dim catCommand As String = Nothing
            Dim expectsReply As Boolean = False
            Dim replyPrefix As String = Nothing
            If Not TryTranslateToCat(semanticCommand, catCommand, expectsReply, replyPrefix) Then
                hub.LogVendorExtensionEvent(ExtensionKey, "EXT-CMD",
                                            $"no CAT mapping for '{semanticCommand}'")
                Return Nothing
            End If

            ' Sets expect no answer, so success only means the hub call did not throw; the reply
            ' is RPRT 0 or RPRT -1 accordingly.
            If Not expectsReply Then
                ' Set-direction — fire it.
                Dim ok = Await WriteCatAsync(hub, catCommand).ConfigureAwait(False)
                hub.LogVendorExtensionEvent(ExtensionKey, "EXT-SET",
                    $"{semanticCommand} → {catCommand} {If(ok, "sent", "FAILED")}")
                Return If(ok, "RPRT 0" & Lf, "RPRT -1" & Lf)
            End If

            ' A Nothing payload, from an exception or a missing echo, flows into FormatReply and
            ' becomes the error reply for that getter.
            Dim responsePayload = Await QueryCatAsync(hub, catCommand, replyPrefix).ConfigureAwait(False)
            Return FormatReply(semanticCommand, extended, responsePayload)
        End If
        Return Nothing
    End Function

#End Region

#Region "Readback and CAT primitives"

    ''' <summary>rigctl get_mode: read the mode via ZZMD, then the filter width
    ''' from SL/SH for the edge-filter modes or from ZZFI for the others.</summary>
    Private Async Function ReadModeAsync(hub As ClassRigctldCommandHub, extended As Boolean) As Task(Of String)
        ' ZZMD is read first because the mode decides whether SL/SH or ZZFI holds the width. Any
        ' failing step, including an unknown ZZMD code, collapses to the get_mode error reply.
        Dim zzmdCode = Await ReadZzmdAsync(hub).ConfigureAwait(False)
        If Not zzmdCode.HasValue Then Return FormatModeReply(extended, Nothing, 0)

        Dim modeName As String = ModeNameFromZzmdCode(zzmdCode.Value)
        If modeName Is Nothing Then
            hub.LogVendorExtensionEvent(ExtensionKey, "EXT-READ",
                                        $"get_mode: ZZMD {zzmdCode.Value} has no Hamlib mode")
            Return FormatModeReply(extended, Nothing, 0)
        End If

        Dim widthHz As Integer?
        If UsesEdgeFilters(modeName) Then
            ' SL and SH are queried one after the other, and if either fails the width fails too.
            ' Example: mode code 1 with SL 02 and SH 07 reports USB and 2700.
            Dim slText = Await QueryCatAsync(hub, "SL;", "SL").ConfigureAwait(False)
            Dim shText = Await QueryCatAsync(hub, "SH;", "SH").ConfigureAwait(False)
            widthHz = WidthFromEdgeIndices(slText, shText)
        Else
            ' CW, CWR, AM and FM read the ZZFI index. AM and CW map it through their tables, and
            ' FM reports the default width.
            Dim fiText = Await QueryCatAsync(hub, "ZZFI;", "ZZFI").ConfigureAwait(False)
            widthHz = WidthFromFilterIndex(modeName, fiText)
        End If

        If Not widthHz.HasValue Then
            hub.LogVendorExtensionEvent(ExtensionKey, "EXT-READ",
                                        $"get_mode {modeName}: filter width unreadable")
            Return FormatModeReply(extended, Nothing, 0)
        End If
        Return FormatModeReply(extended, modeName, widthHz.Value)
    End Function

    ''' <summary>rigctl set_mode: send ZZMD only when the radio's current mode
    ''' differs, then, for a positive width, the SL/SH edges (edge-filter
    ''' modes) or the ZZFI preset (CW).</summary>
    Private Async Function SetModeAsync(hub As ClassRigctldCommandHub, modeName As String,
                                        widthText As String) As Task(Of String)
        Dim newZzmd = ZzmdModeCode(modeName)
        ' Repeats the claim checks because HandleHubCommandAsync routes every M command here
        ' without consulting ClaimsHubCommand; the mode name arrives upper-cased.
        If Not newZzmd.HasValue OrElse Not ClaimsModeSet(modeName) OrElse widthText Is Nothing Then
            Return "RPRT -1" & Lf
        End If

        Dim newWidth As Integer
        ' The width must be a whole number. A width of 0 or less leaves the filter untouched and
        ' changes only the mode.
        If Not Integer.TryParse(widthText.Trim(), NumberStyles.Integer,
                                CultureInfo.InvariantCulture, newWidth) Then Return "RPRT -1" & Lf

        Dim sequence As New List(Of String)
        ' Reading the current mode first avoids resending ZZMD for an unchanged mode; if that read
        ' fails, ZZMD is sent anyway. The code is two digits, so USB becomes ZZMD01;.
        Dim currentZzmd = Await ReadZzmdAsync(hub).ConfigureAwait(False)
        If Not currentZzmd.HasValue OrElse currentZzmd.Value <> newZzmd.Value Then
            sequence.Add("ZZMD" & newZzmd.Value.ToString("D2", CultureInfo.InvariantCulture) & ";")
        End If

        Dim appliedNewWidth = "mode only"
        ' Example: M PKTUSB 1500 from another mode queues ZZMD07; SL08; SH04; (700-2200 Hz). M CW
        ' 600 queues ZZFI03; (preset 3 = 500 Hz), preceded by ZZMD04; if the mode differs.
        If newWidth > 0 Then
            If UsesEdgeFilters(modeName) Then
                Dim lowIdx As Integer, highIdx As Integer
                ChooseEdges(modeName, newWidth, lowIdx, highIdx)
                sequence.Add("SL" & lowIdx.ToString("D2", CultureInfo.InvariantCulture) & ";")
                sequence.Add("SH" & highIdx.ToString("D2", CultureInfo.InvariantCulture) & ";")
                appliedNewWidth = $"{EdgeLowCutHz(lowIdx)}-{EdgeHighCutHz(highIdx)} Hz"
            Else
                ' Only CW and CWR reach this branch, because every other mode that passes the
                ' checks uses edge filters.
                Dim fiIndex = PresetIndexForWidth(SmartSdrCwPresetHz, newWidth)
                sequence.Add("ZZFI" & fiIndex.ToString("D2", CultureInfo.InvariantCulture) & ";")
                appliedNewWidth = $"preset {fiIndex} = {SmartSdrCwPresetHz(fiIndex)} Hz"
            End If
        End If

        Dim ok = True
        ' Commands go out in queue order, ZZMD before the filter commands. The first failed write
        ' stops the rest, so earlier commands in the sequence may already have been applied.
        For Each command As String In sequence
            If Not Await WriteCatAsync(hub, command).ConfigureAwait(False) Then
                ok = False
                Exit For
            End If
        Next

        ' An empty sequence (same mode and a non-positive width) is still logged and answered with
        ' RPRT 0.
        hub.LogVendorExtensionEvent(ExtensionKey, "EXT-SET",
            $"M {modeName} {newWidth} → {If(sequence.Count > 0, String.Join("", sequence), "nothing to change")} ({appliedNewWidth}) {If(ok, "sent", "FAILED")}")
        Return If(ok, "RPRT 0" & Lf, "RPRT -1" & Lf)
    End Function

    Private Async Function ReadZzmdAsync(hub As ClassRigctldCommandHub) As Task(Of Integer?)
        ' Returns Nothing for a failed query or a non-numeric payload. The code is not
        ' range-checked here; ModeNameFromZzmdCode deals with unknown codes.
        Dim text = Await QueryCatAsync(hub, "ZZMD;", "ZZMD").ConfigureAwait(False)
        Dim code As Integer
        If text Is Nothing OrElse Not Integer.TryParse(text.Trim(), NumberStyles.Integer,
                                                       CultureInfo.InvariantCulture, code) Then
            Return Nothing
        End If
        Return code
    End Function

    ''' <summary>Send one CAT query and return the raw payload after the echoed
    ''' <paramref name="mnemonic"/>. A failure or a missing echo is logged and
    ''' yields Nothing.</summary>
    Private Async Function QueryCatAsync(hub As ClassRigctldCommandHub, catCommand As String,
                                         mnemonic As String) As Task(Of String)
        Dim raw As Byte()
        Try
            ' Any exception from the hub is logged with its type and message and turned into
            ' Nothing, so callers see a failed query rather than an exception.
            raw = Await hub.SendRigctldAsciiCommandAsync(ExtensionKey, catCommand, True, 64, RawTimeoutMs).ConfigureAwait(False)
        Catch ex As Exception
            hub.LogVendorExtensionEvent(ExtensionKey, "EXT-READ",
                                        $"{catCommand} failed: {ex.GetType().Name}: {ex.Message}")
            Return Nothing
        End Try

        ' A Nothing byte array becomes an empty reply, which ExtractCatValue rejects, so it is
        ' logged like an answer without the expected echo. Bytes are decoded as ASCII.
        Dim replyText = If(raw Is Nothing, "", Encoding.ASCII.GetString(raw))
        Dim payload = ExtractCatValue(replyText, mnemonic)
        If payload Is Nothing Then
            hub.LogVendorExtensionEvent(ExtensionKey, "EXT-READ",
                                        $"{catCommand} → '{replyText.Trim()}' (no {mnemonic} answer)")
        End If
        Return payload
    End Function

    Private Async Function WriteCatAsync(hub As ClassRigctldCommandHub, catCommand As String) As Task(Of Boolean)
        Try
            ' The returned bytes are ignored; True here means only that the hub call finished
            ' without an exception.
            Await hub.SendRigctldAsciiCommandAsync(ExtensionKey, catCommand, False, 0, RawTimeoutMs).ConfigureAwait(False)
            Return True
        Catch ex As Exception
            hub.LogVendorExtensionEvent(ExtensionKey, "EXT-SET",
                                        $"{catCommand} failed: {ex.GetType().Name}: {ex.Message}")
            Return False
        End Try
    End Function

#End Region

End Class
End Namespace
