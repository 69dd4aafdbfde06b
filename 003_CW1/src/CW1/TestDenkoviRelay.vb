' Runs offline self-checks over the relay board code and returns them as one text report. Each
' test group appends PASS/FAIL lines to a shared StringBuilder and raises the shared pass and fail
' counters, all through Assert. The groups cover relay bit order, click planning with an interlock
' group, switch payloads, the switch form's display, settings saved as JSON, the driver with no
' board attached, and open-failure reasons. Only after every group has run is the summary line put
' at the top of the report.
Imports Newtonsoft.Json

Namespace CW1
Public Module TestDenkoviRelay

    ''' <summary>
    ''' Off-board offline test for the Denkovi relay board. No board is needed - the
    ''' D2XX driver is talked to against a serial number that cannot exist, so the
    ''' open is expected to fail. Returns the report text.
    ''' </summary>
    Public Function RunTests() As String
        ' The builder and both counters are passed to every group; the counters go ByRef, so the
        ' totals build up across all groups.
        Dim output As New System.Text.StringBuilder()
        Dim passed As Integer = 0
        Dim failed As Integer = 0

        ' RunSwitchDisplayTest writes no heading of its own, so its lines appear under the Payload
        ' heading.
        RunBitOrderTests(output, passed, failed)
        RunPlanToggleTests(output, passed, failed)
        RunPayloadTests(output, passed, failed)
        RunSwitchDisplayTest(output, passed, failed)
        RunSettingsTests(output, passed, failed)
        RunDriverTests(output, passed, failed)
        RunOpenFailureTests(output, passed, failed)

        ' Inserting at position 0 puts the summary above every result line even though it can only
        ' be counted last, e.g. "Denkovi relay tests: 40 passed, 0 failed." followed by a blank
        ' line.
        output.Insert(0, $"Denkovi relay tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
        Return output.ToString()
    End Function

    ''' <summary>
    ''' Relay n maps to bit n-1, but FormatRelays writes relay 1 first, so its text runs opposite to
    ''' hex digit order: &amp;HF0 sets bits 4-7, which are relays 5-8, and reads "00001111".
    ''' </summary>
    Private Sub RunBitOrderTests(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== Bit order ==")
        Assert(output, passed, failed, "relay 1 = bit 0", ClassDenkoviUsbRelayBoard.RelayBit(1) = 1)
        Assert(output, passed, failed, "relay 8 = bit 7", ClassDenkoviUsbRelayBoard.RelayBit(8) = 128)
        Assert(output, passed, failed, "0x01 reads 10000000", ClassDenkoviUsbRelayBoard.FormatRelays(&H1) = "10000000")
        Assert(output, passed, failed, "0xF0 reads 00001111 (relays 5-8 on)", ClassDenkoviUsbRelayBoard.FormatRelays(&HF0) = "00001111")
    End Sub

    ''' <summary>
    ''' PlanToggle returns the state to write and may also return an intermediate break step to
    ''' write first. These checks treat the third argument 7 as the interlock group of relays 1-3
    ''' (bits 0-2, the &amp;H7 used below) and 0 as no group.
    ''' </summary>
    Private Sub RunPlanToggleTests(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== Click plan ==")

        ' Plain toggles, board groups 3 of 8: relays are 1-3, free relays are 4-8.
        Dim breakStep As Byte?
        Dim after As Byte = ClassAuxDevDenkoviRelay.PlanToggle(&H0, 5, 7, breakStep)
        Assert(output, passed, failed, "free relay 5 off -> on", after = &H10 AndAlso Not breakStep.HasValue)

        ' &H11 is relays 1 and 5; clicking 5 clears only bit 4 and leaves &H01.
        after = ClassAuxDevDenkoviRelay.PlanToggle(&H11, 5, 7, breakStep)
        Assert(output, passed, failed, "free relay 5 on -> off, relay 1 untouched", after = &H1 AndAlso Not breakStep.HasValue)

        after = ClassAuxDevDenkoviRelay.PlanToggle(&H1, 6, 7, breakStep)
        Assert(output, passed, failed, "free relay 6 on beside interlocked relay 1", after = &H21 AndAlso Not breakStep.HasValue)

        ' With group 0, &H30 (relays 5 and 6) plus a click on 7 just adds bit 6, giving &H70.
        after = ClassAuxDevDenkoviRelay.PlanToggle(&H30, 7, 0, breakStep)
        Assert(output, passed, failed, "no interlock group: relays 5, 6, 7 all on", after = &H70 AndAlso Not breakStep.HasValue)

        ' Interlock group relays 1-3.
        after = ClassAuxDevDenkoviRelay.PlanToggle(&H0, 2, 7, breakStep)
        Assert(output, passed, failed, "group relay 2 on, none on before: no break step", after = &H2 AndAlso Not breakStep.HasValue)

        ' Switching a group relay on while another group relay is lit gives a break step that
        ' clears the old one (&H0) before the final &H2 is written.
        after = ClassAuxDevDenkoviRelay.PlanToggle(&H1, 2, 7, breakStep)
        Assert(output, passed, failed, "group relay 2 on while relay 1 on: relay 1 off first",
               breakStep.HasValue AndAlso breakStep.Value = &H0 AndAlso after = &H2)

        ' &H31 is relays 1, 5 and 6; clicking 3 breaks to &H30 (only relay 1 cleared) and then
        ' lands on &H34 (relays 3, 5 and 6).
        after = ClassAuxDevDenkoviRelay.PlanToggle(&H31, 3, 7, breakStep)
        Assert(output, passed, failed, "group switch keeps free relays 5+6 on",
               breakStep.HasValue AndAlso breakStep.Value = &H30 AndAlso after = &H34)

        ' &H3 has relays 1 and 2 on; both are cleared in the single break step, then only bit 2
        ' (&H4) is set.
        after = ClassAuxDevDenkoviRelay.PlanToggle(&H3, 3, 7, breakStep)
        Assert(output, passed, failed, "two group relays found on (set elsewhere): both off before relay 3",
               breakStep.HasValue AndAlso breakStep.Value = &H0 AndAlso after = &H4)

        ' Turning a group relay off cannot leave two group relays on, so no break step is
        ' produced.
        after = ClassAuxDevDenkoviRelay.PlanToggle(&H2, 2, 7, breakStep)
        Assert(output, passed, failed, "group relay 2 on -> off: nothing else switches", after = &H0 AndAlso Not breakStep.HasValue)

        ' &H12 is relays 2 and 5; clicking free relay 5 clears bit 4 only, leaving group relay 2
        ' at &H2.
        after = ClassAuxDevDenkoviRelay.PlanToggle(&H12, 5, 7, breakStep)
        Assert(output, passed, failed, "free relay 5 off with group relay 2 on: group untouched", after = &H2 AndAlso Not breakStep.HasValue)

        ' Exhaustive check: for every state and every click, the toggle lands, only the
        ' clicked relay changes, free relays never interlock, and a group switch breaks
        ' nothing but the rest of its own group (free relays that are on stay on).
        Dim allOk As Boolean = True
        ' 256 states times 8 clicks gives 2048 cases, all folded into one pass/fail result.
        For state As Integer = 0 To 255
            For index As Integer = 1 To 8
                Dim bitBreak As Byte? = Nothing
                Dim status As Byte = ClassAuxDevDenkoviRelay.PlanToggle(CByte(state), index, 7, bitBreak)
                ' Bit of the clicked relay, e.g. index 3 gives 4.
                Dim bit As Integer = 1 << (index - 1)

                ' The XOR of the states before and after holds the changed bits; the clicked bit
                ' must be among them.
                If ((status Xor state) And bit) = 0 Then allOk = False                      ' landing
                ' &HF8 covers relays 4-8. Any change there other than the clicked bit fails; "And
                ' &HFF" keeps Not bit within byte range. Changes inside the group are checked on
                ' the next line.
                If ((status Xor state) And &HF8 And Not bit And &HFF) <> 0 Then allOk = False ' bystanders
                ' When an off group relay is clicked, the group bits after must equal exactly that
                ' bit: state &H3 with a click on 3 must leave (status And 7) = 4.
                If (bit And &H7) <> 0 AndAlso (state And bit) = 0 AndAlso (status And &H7) <> bit Then allOk = False ' group: rest of the group broken
                ' The break step must be a subset of the starting state: it may only turn relays
                ' off, never turn on one that was off.
                If bitBreak.HasValue AndAlso (bitBreak.Value And Not state And &HFF) <> 0 Then allOk = False ' UI only clears lit relays
            Next
        Next

        ' A failure reports only this line, with no details of the failing state or relay.
        Assert(output, passed, failed, "all 256 states x 8 relays: flip, interlock and break rules hold", allOk)
    End Sub

    ''' <summary>
    ''' Payload checks: serialising and parsing a switch model, and reading button states from its
    ''' readback string.
    ''' </summary>
    Private Sub RunPayloadTests(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== Payload ==")

        Dim model As New AuxSwitchModel With {
            .ModelId = "SWITCH_21", .DeviceName = "Relays",
            .Label1 = "Ant 1", .Label2 = "Ant 2",
            .States = "01000000"
        }
        ' The readback string is the last field, written as ",ST=" followed by one character per
        ' relay.
        Dim payload As String = ClassAuxDevicePayload.SerializeSwitch(model)
        Assert(output, passed, failed, "relay payload carries ST=01000000", payload.EndsWith(",ST=01000000"))

        Dim parsed As AuxSwitchModel = ClassAuxDevicePayload.ParseSwitch(payload)
        Assert(output, passed, failed, "round trip keeps the readback",
               parsed IsNot Nothing AndAlso parsed.States = "01000000" AndAlso parsed.Label2 = "Ant 2")
        ' GetButtonState gives a nullable Boolean per button; relay 2's character is "1" and relay
        ' 1's is "0".
        Assert(output, passed, failed, "relay 2 reads on, relay 1 off", CBool(parsed.GetButtonState(2) AndAlso Not parsed.GetButtonState(1)))
        ' Button 9 has no character in the eight-character readback, so its state is Nothing
        ' rather than off.
        Assert(output, passed, failed, "button 9 (no relay) has no state", parsed.GetButtonState(9) Is Nothing)

        ' A "-" character stands for an unknown state, so even relay 1 reports Nothing.
        Dim offlineModel As New AuxSwitchModel With {.States = "--------"}
        Assert(output, passed, failed, "offline board: state unknown", offlineModel.GetButtonState(1) Is Nothing)

        ' A URL switcher carries no ST field, so its buttons never have a state.
        Dim urlPayload As String = ClassAuxDevicePayload.SerializeSwitch(New AuxSwitchModel With {.ModelId = "SWITCH_8", .DeviceName = "URL Switcher", .Label1 = "PA on"})
        Assert(output, passed, failed, "URL switcher payload has no ST field", urlPayload.IndexOf(",ST=", System.StringComparison.Ordinal) < 0 AndAlso urlPayload.EndsWith(",L10="))
        Assert(output, passed, failed, "URL switcher button has no state", ClassAuxDevicePayload.ParseSwitch(urlPayload).GetButtonState(1) Is Nothing)

        ' A clone that differs only in States must count as changed, while an untouched clone must
        ' not, so the readback is part of the change comparison.
        Dim changedModel As AuxSwitchModel = model.Clone()
        changedModel.States = "10000000"
        Assert(output, passed, failed, "a readback change counts as a change", changedModel.HasChangedFrom(model) AndAlso Not model.Clone().HasChangedFrom(model))
    End Sub

    Private Sub RunSwitchDisplayTest(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        ' Model number 21 matches the SWITCH_21 prefix of the payloads below; Using disposes the
        ' form after the checks.
        Using form As New FormRemoteConnectUrlSwitcher(21, CType(Nothing, IAuxDevCommandSink))
            ' Unknown state after start-up: every LED stays unlit, including the ones
            ' with a relay, until the board is read.
            form.UpdateFromPayload("SWITCH_21:STATUS:L1=Relay 1,L2=Relay 2,ST=--------")
            Assert(output, passed, failed, "unknown startup readback leaves the LED unlit", form.btnSwitch1.Caption = "Relay 1" AndAlso Not form.btnSwitch1.IsActive)

            ' A relay with a known on state lights its button - only then.
            form.UpdateFromPayload("SWITCH_21:STATUS:L1=Relay 1,L2=Relay 2,ST=1")
            Assert(output, passed, failed, "only the button with confirmed on readback lights", form.btnSwitch1.IsActive AndAlso Not form.btnSwitch2.IsActive)

            ' An off readback clears the indicator. A stateless (URL) device never shows one.
            form.UpdateFromPayload("SWITCH_21:STATUS:L1=Relay 1,L2=Relay 2")
            Assert(output, passed, failed, "stateless status clears the active indicator", Not form.btnSwitch1.IsActive AndAlso Not form.btnSwitch1.ShowActiveLed)
        End Using
    End Sub

    ''' <summary>
    ''' Settings checks: a relay config goes through a JSON round trip inside the full settings
    ''' object.
    ''' </summary>
    Private Sub RunSettingsTests(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== Settings ==")

        Dim config As New DenkoviRelayConfig With {.Enabled = True, .SerialNumber = "DAE0006K"}
        For i As Integer = 1 To 8
            ' Relay 4 has an empty name and relays 1-3 are interlocked, so both empty strings and
            ' mixed flags are checked after loading.
            config.Relays.Add(New DenkoviRelayEntry With {.Name = If(i = 4, "", $"Relay {i}"), .Interlock = i <= 3})
        Next

        Dim settings As ClassRemoteConnectSettings = JsonConvert.DeserializeObject(Of ClassRemoteConnectSettings)(JsonConvert.SerializeObject(New ClassRemoteConnectSettings With {.DenkoviRelay = config}))
        Dim loaded As DenkoviRelayConfig = settings.DenkoviRelay

        ' A count of 8 shows that loading did not add the stored entries on top of entries already
        ' in the list; by default Json.NET adds items into an existing list.
        Assert(output, passed, failed, "eight relays after load (no doubling)", loaded.Relays.Count = 8)
        Assert(output, passed, failed, "serial, names and interlock flags survive", loaded.SerialNumber = "DAE0006K" AndAlso loaded.Relays(0).Interlock AndAlso Not loaded.Relays(3).Interlock AndAlso loaded.Relays(3).Name = "" AndAlso loaded.Relays(7).Name = "Relay 8")

        ' "{}" stands for a settings file with no relay section; loading it must still give a
        ' config object, not Nothing.
        Assert(output, passed, failed, "old settings file without the section loads defaults", JsonConvert.DeserializeObject(Of ClassRemoteConnectSettings)("{}").DenkoviRelay IsNot Nothing)
        ' "Is" tests reference identity: the aux settings must hold the same config instance, not
        ' a copy.
        Assert(output, passed, failed, "aux settings carry the relay board to the hub", settings.ToAuxDeviceSettings().DenkoviRelay Is loaded)
    End Sub

    ''' <summary>
    ''' Driver checks that run with no board attached: device listing, opening an unknown serial,
    ''' and COM port lookup.
    ''' </summary>
    Private Sub RunDriverTests(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== Driver (no board) ==")

        Dim listError As String = Nothing
        Dim devices As List(Of ClassDenkoviUsbRelayBoard.FtdiDeviceInfo) = Nothing
        Dim threw As Boolean = False
        Try
            ' ListDevices reports problems through listError; the try block proves it returns
            ' instead of throwing, and the list must not be Nothing even when it is empty.
            devices = ClassDenkoviUsbRelayBoard.ListDevices(listError)
        Catch ex As Exception
            threw = True
        End Try
        Assert(output, passed, failed, $"device list returns without throwing ({If(listError, $"{devices?.Count} FTDI device(s)")})", Not threw AndAlso devices IsNot Nothing)

        Using board As New ClassDenkoviUsbRelayBoard("ZZ-NO-SUCH-BOARD")
            ' Open returns an error text, or Nothing on success.
            Dim openError As String = board.Open()
            Assert(output, passed, failed, $"unknown serial: open fails with a message ({openError})", openError IsNot Nothing AndAlso Not board.IsOpen)
            ' While the board is not open, ReadRelays gives Nothing and WriteRelays gives False.
            Assert(output, passed, failed, "closed transport: no readback, no write", board.ReadRelays() Is Nothing AndAlso Not board.WriteRelays(CByte(1)))

            ' When the driver is absent the reason is already reported as not found and
            ' there is no port lookup, so only check the reason on a working D2XX driver.
            If openError <> "FTDI D2XX driver (ftd2xx.dll) not found. Install the FTDI CDM driver from ftdichip.com." Then
                ' Either reason is accepted because, as the classification checks below show, the
                ' answer depends on whether any other device entry is open on the machine.
                Assert(output, passed, failed, $"unknown serial: reason not found, no COM port ({board.LastOpenFailure})", (board.LastOpenFailure = ClassDenkoviUsbRelayBoard.OpenFailureKind.NotFound OrElse board.LastOpenFailure = ClassDenkoviUsbRelayBoard.OpenFailureKind.NotFoundOrInUse) AndAlso board.LastComPort = "")
            End If
        End Using

        ' An unknown serial has no registry entry, so the lookup returns an empty string.
        Assert(output, passed, failed, "unknown serial: no COM port in the registry", ClassDenkoviUsbRelayBoard.FindComPort("ZZ-NO-SUCH-BOARD") = "")
        ' Both an empty port name and COM999 must report the port as absent.
        Assert(output, passed, failed, "no COM port: not present", Not ClassDenkoviUsbRelayBoard.IsComPortPresent("") AndAlso Not ClassDenkoviUsbRelayBoard.IsComPortPresent("COM999"))

        Using board As New ClassDenkoviUsbRelayBoard("")
            ' An empty serial gives this fixed text from Open.
            Assert(output, passed, failed, "no serial: 'No relay board selected.'", board.Open() = "No relay board selected.")
        End Using
    End Sub

    ''' <summary>
    ''' Offline part of the open-failure check: the reason classification, the text a
    ''' failure reason produces, the FTDIBUS registry key matching, and the click
    ''' result text. These never need a board.
    ''' </summary>
    Private Sub RunOpenFailureTests(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== Open failure reason ==")

        ' Per these cases: if the first flag is True the reason is Other. Otherwise a present COM
        ' port means InUse whatever the last flag, a known but absent port means NotFound, and
        ' with no port the last flag chooses between NotFound and NotFoundOrInUse.
        Assert(output, passed, failed, "COM port present, board not free: in use", ClassDenkoviUsbRelayBoard.ClassifyOpenFailure(False, "COM7", True, True) = ClassDenkoviUsbRelayBoard.OpenFailureKind.InUse)
        Assert(output, passed, failed, "COM port present, no open FTDI entry: still in use", ClassDenkoviUsbRelayBoard.ClassifyOpenFailure(False, "COM7", True, False) = ClassDenkoviUsbRelayBoard.OpenFailureKind.InUse)
        Assert(output, passed, failed, "COM port known but absent: not found", ClassDenkoviUsbRelayBoard.ClassifyOpenFailure(False, "COM7", False, True) = ClassDenkoviUsbRelayBoard.OpenFailureKind.NotFound)
        Assert(output, passed, failed, "no COM port, nothing open: not found", ClassDenkoviUsbRelayBoard.ClassifyOpenFailure(False, "", False, False) = ClassDenkoviUsbRelayBoard.OpenFailureKind.NotFound)
        Assert(output, passed, failed, "no COM port, something open: not found or in use", ClassDenkoviUsbRelayBoard.ClassifyOpenFailure(False, "", False, True) = ClassDenkoviUsbRelayBoard.OpenFailureKind.NotFoundOrInUse)
        Assert(output, passed, failed, "listed free but open failed: other", ClassDenkoviUsbRelayBoard.ClassifyOpenFailure(True, "COM7", True, False) = ClassDenkoviUsbRelayBoard.OpenFailureKind.Other)

        ' The text is built from the serial, the reason, the port and the driver's own message.
        Dim inUseText As String = ClassDenkoviUsbRelayBoard.DescribeOpenFailure("DAE06Lvj", ClassDenkoviUsbRelayBoard.OpenFailureKind.InUse, "COM7", "device not opened")
        Assert(output, passed, failed, $"in-use text names board, port, other program ({inUseText})", inUseText.Contains("DAE06Lvj (COM7)") AndAlso inUseText.Contains("in use by another program") AndAlso inUseText.Contains("Close COM7"))
        Dim notFoundText As String = ClassDenkoviUsbRelayBoard.DescribeOpenFailure("DAE06Lvj", ClassDenkoviUsbRelayBoard.OpenFailureKind.NotFound, "COM7", "device not found")
        Assert(output, passed, failed, $"not-found text asks for plug and power ({notFoundText})", notFoundText.Contains("(COM7) not found") AndAlso notFoundText.Contains("plugged in and powered"))

        ' The registry key ends with the serial, optionally followed by one channel letter, and
        ' the match is case-sensitive.
        Assert(output, passed, failed, "FTDIBUS key with channel letter matches", ClassDenkoviUsbRelayBoard.FtdiBusKeyMatchesSerial("VID_0403+PID_6001+DAE06LvjA", "DAE06Lvj"))
        Assert(output, passed, failed, "FTDIBUS key without channel letter matches", ClassDenkoviUsbRelayBoard.FtdiBusKeyMatchesSerial("VID_0403+PID_6001+DAE06Lvj", "DAE06Lvj"))
        Assert(output, passed, failed, "FTDIBUS key: serial is case-sensitive", Not ClassDenkoviUsbRelayBoard.FtdiBusKeyMatchesSerial("VID_0403+PID_6001+DAE06LVJA", "DAE06Lvj"))
        Assert(output, passed, failed, "FTDIBUS key: other board does not match", Not ClassDenkoviUsbRelayBoard.FtdiBusKeyMatchesSerial("VID_0403+PID_6001+AJ02X841A", "DAE06Lvj"))
        ' "DAE06LvjXA" has two characters after the serial, more than one channel letter, so it
        ' must not match.
        Assert(output, passed, failed, "FTDIBUS key: prefix of a longer serial does not match", Not ClassDenkoviUsbRelayBoard.FtdiBusKeyMatchesSerial("VID_0403+PID_6001+DAE06LvjXA", "DAE06Lvj"))

        ' Only InUse puts the port in the click text; NotFound drops it, and NotFoundOrInUse and
        ' None both fall back to "BOARD OFFLINE".
        Assert(output, passed, failed, "click result: BOARD IN USE (COM7)", ClassAuxDevDenkoviRelay.OfflineResultText(ClassDenkoviUsbRelayBoard.OpenFailureKind.InUse, "COM7") = "BOARD IN USE (COM7)")
        Assert(output, passed, failed, "click result: BOARD NOT FOUND", ClassAuxDevDenkoviRelay.OfflineResultText(ClassDenkoviUsbRelayBoard.OpenFailureKind.NotFound, "COM7") = "BOARD NOT FOUND")
        Assert(output, passed, failed, "click result: ambiguous stays BOARD OFFLINE", ClassAuxDevDenkoviRelay.OfflineResultText(ClassDenkoviUsbRelayBoard.OpenFailureKind.NotFoundOrInUse, "") = "BOARD OFFLINE" AndAlso ClassAuxDevDenkoviRelay.OfflineResultText(ClassDenkoviUsbRelayBoard.OpenFailureKind.None, "") = "BOARD OFFLINE")
    End Sub

    ''' <summary>
    ''' The one place where results are recorded. Each check adds one PASS or FAIL line under its
    ''' name and raises the matching counter, which reaches the caller through ByRef.
    ''' </summary>
    Private Sub Assert(output As System.Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer, name As String, condition As Boolean)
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
