' Runs offline pass/fail checks of the audio-enhancement helpers, the picker's context menu and
' the endpoint notification client, and returns the results as a text report. RunTests builds one
' check delegate that counts and records each result, then hands it to the Check routines in a
' fixed order while ClassBoxAudioEnhancements.SuspendForTests is set. An exception in any routine
' skips the routines after it and counts as a single failure. Once the flag is cleared again, two
' more checks confirm that no automatic run left a LastStatus and that the settings file's stamp
' did not change. Status and Snapshot build the fixture records the status checks compare.
Option Strict On

Imports System.Reflection
Imports System.Windows.Forms
Imports NAudio.CoreAudioApi

Namespace CW1
' Offline checks of the operator tooling around the Windows audio enhancement setting: matching
' of the Box endpoint, the picker command and its state, and the bookkeeping of the automatic (non-interactive)
' run. Everything checked here runs without COM.
Public Module TestBoxAudioEnhancements

    ''' <summary>
    ''' USB identity stored as the box-device field of every fixture record; CheckEndpointMatching
    ''' passes it as a name to show that this identity alone is not a match.
    ''' </summary>
    Private Const BOX_AUDIO As String = "{1}.USB\VID_303A&PID_0002&MI_02\6&2B3C4E66&0&0002"

    ''' <summary>
    ''' Render endpoint id; it differs from CAPTURE_ID so the checks can tell whether a selection
    ''' spreads to another id, and the log-line check expects it verbatim in the text.
    ''' </summary>
    Private Const RENDER_ID As String = "{0.0.0.00000000}.{B73BEC41-501B-4206-8F12-9DF702808F7E}"

    ''' <summary>
    ''' Capture endpoint id, used for the microphone fixtures and for the offline placeholder in the
    ''' picker check.
    ''' </summary>
    Private Const CAPTURE_ID As String = "{0.0.1.00000000}.{88C2A8F0-D262-49B0-AA0F-CD6DFFDFDEAB}"

    ''' <summary>
    ''' Expected leading text of every DescribeStatus result compared in CheckStatusText.
    ''' </summary>
    Private Const PREFIX As String = "Windows audio enhancements (USB sound card): "

    ''' <summary>
    ''' Runs all offline checks and returns a report with the single test results. Nothing is
    ''' written to the COM interface or the settings file.
    ''' </summary>
    Public Function RunTests() As String
        ' Report and both counters are captured by the check lambda, so every routine adds to the
        ' same totals.
        Dim report As New Text.StringBuilder
        Dim passed As Integer = 0
        Dim failed As Integer = 0

        ' Single recorder for all checks: a true result increments passed and writes "PASS name",
        ' anything else increments failed and writes "FAIL name".
        Dim check As Action(Of Boolean, String) =
                    Sub(ok As Boolean, name As String)
                        If ok Then
                            passed += 1
                            report.AppendLine($"PASS {name}")
                        Else
                            failed += 1
                            report.AppendLine($"FAIL {name}")
                        End If
                    End Sub

        ' The stamp is taken before any check runs so the final comparison catches a write made
        ' anywhere during the run; a missing file gives "absent" on both sides.
        Dim settingsPath = ClassGeneralSettingsStore.FilePath
        Dim settingsStamp = SettingsFileStamp(settingsPath)

        ' Set for the whole sequence and cleared in Finally, so the flag is reset even when a
        ' routine throws.
        ClassBoxAudioEnhancements.SuspendForTests = True
        Try
            CheckEndpointMatching(check)
            CheckPickerCommand(check)
            CheckConfiguredDevices(check)
            CheckValueInterpretation(check)
            CheckStatusText(check)
            CheckLogLine(check)
            CheckWriteGuard(check)
        Catch ex As Exception
            ' Routines after the one that threw are not run, and the exception with its stack
            ' trace goes into the report.
            failed += 1
            report.AppendLine("FAIL exception: " & ex.ToString)
        Finally
            ClassBoxAudioEnhancements.SuspendForTests = False
        End Try

        ' Runs after the flag is cleared; it passes only while LastStatus is still Nothing.
        check(ClassBoxAudioEnhancements.LastStatus Is Nothing, "No automatic run was started by the offline checks")
        ' Equal stamps mean the file kept its existence, length and last write time.
        check(SettingsFileStamp(settingsPath) = settingsStamp, "User settings file untouched by the harness")

        ' The totals include the two final checks and any exception failure.
        report.AppendLine($"{passed} passed, {failed} failed.")
        Return report.ToString
    End Function

    ''' <summary>
    ''' IsBoxAudioDevice matches the branded friendly name regardless of case, not the USB identity.
    ''' CanDisableForEndpoint takes an endpoint id, a name and a selected id: a matching selected id
    ''' allows even an ordinary name, a different selected id refuses even a branded one, a Nothing
    ''' selection (automatic scan) refuses ordinary names, and empty ids refuse.
    ''' </summary>
    Private Sub CheckEndpointMatching(check As Action(Of Boolean, String))
        check(ClassBoxAudioEnhancements.IsBoxAudioDevice("Lautsprecher (OpenShack USB Audio)"), "Branded playback device")
        check(ClassBoxAudioEnhancements.IsBoxAudioDevice("Microphone (new OPENSHACK model 7)"), "Case-insensitive branded capture device")
        check(Not ClassBoxAudioEnhancements.IsBoxAudioDevice(BOX_AUDIO), "USB identity alone does not match")
        check(Not ClassBoxAudioEnhancements.IsBoxAudioDevice("V2 S3 Audio"), "Unbranded legacy name requires operator action")
        check(Not ClassBoxAudioEnhancements.IsBoxAudioDevice(Nothing), "Missing name does not match")
        check(ClassBoxAudioEnhancements.CanDisableForEndpoint(RENDER_ID, "USB Codec", RENDER_ID),
              "Explicitly selected ordinary device")
        check(Not ClassBoxAudioEnhancements.CanDisableForEndpoint(CAPTURE_ID, "OpenShack", RENDER_ID),
              "Manual command never expands beyond the selected id")
        check(Not ClassBoxAudioEnhancements.CanDisableForEndpoint(RENDER_ID, "USB Codec", Nothing),
              "Automatic scan skips ordinary devices")
        check(Not ClassBoxAudioEnhancements.CanDisableForEndpoint("", "USB Codec", ""), "Missing ids cannot grant a manual write")
    End Sub

    ''' <summary>
    ''' ResolveConfiguredDevices takes saved selections and connected candidates. In the first call
    ''' only renderSelection survives: the placeholder with the same name and flow is dropped as a
    ''' duplicate, the empty capture entry is not treated as a default, and the branded entry gets
    ''' no separate pass.
    ''' </summary>
    Private Sub CheckConfiguredDevices(check As Action(Of Boolean, String))
        Dim renderSelection As New ClassRemoteAudioDevice(RENDER_ID, "USB codec", DataFlow.Render)
        Dim capture As New ClassRemoteAudioDevice(CAPTURE_ID, "USB codec", DataFlow.Capture)
        Dim batteryMenu As New ClassRemoteAudioDevice("box", "OpenShack audio", DataFlow.Render)
        ' The capture candidate has the same name as the render selection but the other flow, so a
        ' name-only lookup would be ambiguous.
        Dim candidates = {capture, renderSelection, batteryMenu}

        Dim resolved = ClassBoxAudioEnhancements.ResolveConfiguredDevices(
            {renderSelection,
             ClassRemoteAudioDevice.CreatePlaceholder("old", "USB codec", DataFlow.Render),
             New ClassRemoteAudioDevice("", "", DataFlow.Capture),
             batteryMenu}, candidates)

        check(resolved.SequenceEqual({renderSelection}),
              "Only selected direction, no implicit default, no duplicate or second Box pass")

        ' A placeholder matched only by name and flow: against a render-only list it resolves to
        ' nothing, and against the full candidates it resolves to the capture device with
        ' CAPTURE_ID.
        Dim retiredMicrophone = ClassRemoteAudioDevice.CreatePlaceholder("retired", "USB codec", DataFlow.Capture)
        check(ClassBoxAudioEnhancements.ResolveConfiguredDevices(
            {retiredMicrophone}, {renderSelection}).Count = 0,
              "Absent capture never switches playback")

        Dim resolvedMicrophone = ClassBoxAudioEnhancements.ResolveConfiguredDevices({retiredMicrophone}, candidates)
        check(resolvedMicrophone.SequenceEqual({capture}), "Reconnected selection resolves under its new id")

        ' Same name and flow but another id, listed first, so a first-match by name would pick it
        ' instead of the saved id.
        Dim sameNameOtherDevice As New ClassRemoteAudioDevice("other", renderSelection.Name, DataFlow.Render)
        Dim kept = ClassBoxAudioEnhancements.ResolveConfiguredDevices(
            {renderSelection}, {sameNameOtherDevice, renderSelection})
        check(kept.SequenceEqual({renderSelection}), "Saved id wins when two devices have the same name")
    End Sub

    ''' <summary>
    ''' The picker menu is exercised without showing it: the Opening handlers run via reflection,
    ''' then the first item's Enabled state is read.
    ''' </summary>
    Private Sub CheckPickerCommand(check As Action(Of Boolean, String))
        Using combo As New ComboBox
            ClassAudioEnhancementsMenu.AttachRemote(combo)
            Dim commandOnly = combo.ContextMenuStrip
            ' OnOpening is protected on ToolStripDropDown, so it is found with NonPublic binding
            ' and invoked with a fresh CancelEventArgs.
            Dim beginMethod = GetType(ToolStripDropDown).GetMethod("OnOpening", BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim update As Func(Of Boolean) =
                Function()
                    ' Each call re-runs the opening logic, so the result reflects the combo's
                    ' current selection.
                    beginMethod.Invoke(commandOnly, New Object() {New System.ComponentModel.CancelEventArgs})
                    Return commandOnly.Items(0).Enabled
                End Function

            check(commandOnly.Items(0).Text = "Turn off Windows audio enhancements" AndAlso
                  Not update(), "No selection: Windows command is unavailable")

            ' A placeholder stands for a device that is not connected, so selecting it must keep
            ' the command disabled.
            combo.Items.Add(ClassRemoteAudioDevice.CreatePlaceholder(CAPTURE_ID, "Offline radio", DataFlow.Capture))
            combo.SelectedIndex = 0
            check(Not update(), "Offline device cannot be targeted")

            combo.Items.Add(New ClassRemoteAudioDevice(RENDER_ID, "USB codec", DataFlow.Render))
            combo.SelectedIndex = 1
            check(update(), "Connected selected device offers the Windows command")
        End Using

        Dim scheduledNameScans As New List(Of String)
        ' The client schedules a name scan by calling the supplied delegate; collecting the
        ' endpoint ids in a list makes the number of scans countable.
        Dim client As New ClassBoxAudioEnhancements.EndpointNotificationClient(AddressOf scheduledNameScans.Add)
        client.OnPropertyValueChanged(RENDER_ID, PropertyKeys.PKEY_Device_FriendlyName)
        ' A key with an empty GUID and id 0 represents any other property change, which must not
        ' add a scan.
        client.OnPropertyValueChanged(RENDER_ID, New PropertyKey(Guid.Empty, 0))
        check(scheduledNameScans.Count = 1, "Only a friendly-name change schedules a new name scan")
    End Sub

    ''' <summary>
    ''' InterpretDisableSysFx maps a variant type and value: type 0 (VT_EMPTY) gives On, type 19
    ''' (VT_UI4) gives Off for 1, On for 0 and Unknown for 2, and types 8 and 11 give Unknown. The
    ''' CInt check relies on Unknown being the enum's zero value.
    ''' </summary>
    Private Sub CheckValueInterpretation(check As Action(Of Boolean, String))
        Dim interpret As Func(Of UShort, UInt32, ClassBoxAudioEnhancements.EnhancementState) =
            Function(vt As UShort, value As UInt32) ClassBoxAudioEnhancements.InterpretDisableSysFx(vt, value)
        check(interpret(0, 0) = ClassBoxAudioEnhancements.EnhancementState.On,
              "Not set (VT_EMPTY) = enhancements On (Windows default)")
        check(interpret(19, 1) = ClassBoxAudioEnhancements.EnhancementState.Off, "VT_UI4 1 = enhancements Off")
        check(interpret(19, 0) = ClassBoxAudioEnhancements.EnhancementState.On, "VT_UI4 0 = enhancements On")
        check(interpret(19, 2) = ClassBoxAudioEnhancements.EnhancementState.Unknown, "Undefined VT_UI4 value = Unknown (is rewritten to 1)")
        check(CInt(interpret(8, 0)) = 0 AndAlso interpret(11, 1) = ClassBoxAudioEnhancements.EnhancementState.Unknown, "Unexpected types (BSTR, BOOL) = Unknown")

        ' The raw-value text for the log is "not set" for an empty variant, the number for VT_UI4,
        ' and "unexpected type vt=N" otherwise.
        check(ClassBoxAudioEnhancements.DescribeDisableSysFxValue(0, 0) = "not set" AndAlso
              ClassBoxAudioEnhancements.DescribeDisableSysFxValue(19, 1) = "1" AndAlso
              ClassBoxAudioEnhancements.DescribeDisableSysFxValue(8, 0) = "unexpected type vt=8",
              "Raw value texts for the log")
    End Sub

    ''' <summary>
    ''' DescribeStatus gives "checking…" for Nothing, "not found on this PC" for an empty snapshot,
    ''' and one state per role otherwise; two speakers Off and Unknown report Unknown.
    ''' NeedsAttention is true for On, Unknown or any error text. A list-failure record turns a
    ''' missing role into Unknown with an error note, but does not change roles that were found.
    ''' </summary>
    Private Sub CheckStatusText(check As Action(Of Boolean, String))
        Dim speakerOff = Status(DataFlow.Render, ClassBoxAudioEnhancements.EnhancementState.Off)
        Dim micOff = Status(DataFlow.Capture, ClassBoxAudioEnhancements.EnhancementState.Off)
        Dim speakerOn = Status(DataFlow.Render, ClassBoxAudioEnhancements.EnhancementState.On)
        Dim speakerError = Status(DataFlow.Render, ClassBoxAudioEnhancements.EnhancementState.On,
                                  "Windows refused the change (HRESULT 0x80070005)")
        Dim micUnknown = Status(DataFlow.Capture, ClassBoxAudioEnhancements.EnhancementState.Unknown,
                                "reading the setting failed (HRESULT 0x80004002)")

        check(ClassBoxAudioEnhancements.DescribeStatus(Nothing) = PREFIX & "checking…",
              "Before the first run: checking…")
        check(ClassBoxAudioEnhancements.DescribeStatus(Snapshot()) = PREFIX & "not found on this PC",
              "No box endpoint: not found on this PC")
        check(ClassBoxAudioEnhancements.DescribeStatus(Snapshot(speakerOff, micOff)) = PREFIX & "speaker Off, microphone Off",
              "Both Off")
        check(ClassBoxAudioEnhancements.DescribeStatus(Snapshot(speakerOn, micOff)) = PREFIX & "speaker On, microphone Off",
              "Speaker On (read-only result) is reported")
        check(ClassBoxAudioEnhancements.DescribeStatus(Snapshot(micOff)) = PREFIX & "speaker not found, microphone Off",
              "Only the microphone present")
        check(ClassBoxAudioEnhancements.DescribeStatus(Snapshot(speakerError, micUnknown)) =
              PREFIX & "speaker On (error, see Log tab), microphone Unknown (error, see Log tab)",
              "Errors point to the Log tab")
        check(ClassBoxAudioEnhancements.DescribeStatus(Snapshot(
            speakerOff, Status(DataFlow.Render, ClassBoxAudioEnhancements.EnhancementState.Unknown))).Contains("speaker Unknown"),
              "Two speakers (two boxes): the worst state wins")
        check(Not ClassBoxAudioEnhancements.NeedsAttention(Snapshot(speakerOff, micOff)) AndAlso
              Not ClassBoxAudioEnhancements.NeedsAttention(Snapshot()) AndAlso
              Not ClassBoxAudioEnhancements.NeedsAttention(Nothing),
              "Warning colour off for Off/Off, not found and checking")
        check(ClassBoxAudioEnhancements.NeedsAttention(Snapshot(speakerOn, micOff)) AndAlso
              ClassBoxAudioEnhancements.NeedsAttention(Snapshot(micUnknown)) AndAlso
              ClassBoxAudioEnhancements.NeedsAttention(Snapshot(
                  Status(DataFlow.Capture, ClassBoxAudioEnhancements.EnhancementState.Off, "x"))),
              "Warning colour on for On, Unknown or any error")

        ' A list-failure record stands for an incomplete endpoint list rather than for one
        ' endpoint.
        Dim listFailure = ClassBoxAudioEnhancements.EndpointStatus.ForListFailure(
            "listing the Windows audio endpoints failed (COMException, HRESULT 0x88890004)")
        check(listFailure.IsListFailure AndAlso Not speakerOff.IsListFailure AndAlso Not micOff.IsListFailure,
              "List-failure record is recognised; endpoint records are not")
        check(ClassBoxAudioEnhancements.DescribeStatus(Snapshot(listFailure)) =
              PREFIX & "Unknown (error, see Log tab)" AndAlso
              ClassBoxAudioEnhancements.NeedsAttention(Snapshot(listFailure)),
              "List failed, nothing found: Unknown in amber (not 'not found on this PC')")
        check(ClassBoxAudioEnhancements.DescribeStatus(Snapshot(micOff, listFailure)) =
              PREFIX & "speaker Unknown (error, see Log tab), microphone Off" AndAlso
              ClassBoxAudioEnhancements.NeedsAttention(Snapshot(micOff, listFailure)),
              "List incomplete, only the microphone found: speaker Unknown in amber")
        check(ClassBoxAudioEnhancements.DescribeStatus(Snapshot(speakerOff, micOff, listFailure)) =
              PREFIX & "speaker Off, microphone Off" AndAlso
              Not ClassBoxAudioEnhancements.NeedsAttention(Snapshot(speakerOff, micOff, listFailure)),
              "List incomplete but both sides found Off: Off/Off in the normal colour")
    End Sub

    ''' <summary>
    ''' The constructor arguments are name, flow, endpoint id, USB identity, state, changed flag,
    ''' value before, value after and error text; with changed True and before "not set", after "1",
    ''' the line reports the switch.
    ''' </summary>
    Private Sub CheckLogLine(check As Action(Of Boolean, String))
        Dim renderStatus As New ClassBoxAudioEnhancements.EndpointStatus(
            "Speakers (V2 S3 Audio)", DataFlow.Render, RENDER_ID, BOX_AUDIO,
            ClassBoxAudioEnhancements.EnhancementState.Off, True, "not set", "1", "")
        Dim text = renderStatus.ToString
        check(text.Contains("'Speakers (V2 S3 Audio)'") AndAlso
              text.Contains("[Render, {0.0.0.00000000}.{B73BEC41-501B-4206-8F12-9DF702808F7E}]") AndAlso
              text.Contains("enhancements Off") AndAlso
              text.Contains("before: not set, after: 1") AndAlso
              text.Contains("switched off now"),
              "Log line: name, flow, endpoint id, before/after and the change")

        ' Changed is False and the error text is set, so the line must end with " - " plus the
        ' error and must not claim a change.
        Dim captureStatus As New ClassBoxAudioEnhancements.EndpointStatus(
            "Microphone (V2 S3 Audio)", DataFlow.Capture, CAPTURE_ID, BOX_AUDIO,
            ClassBoxAudioEnhancements.EnhancementState.On, False, "0", "0",
            "Windows refused the change (HRESULT 0x80070005)")
        check(captureStatus.ToString.EndsWith(" - Windows refused the change (HRESULT 0x80070005)") AndAlso
              Not captureStatus.ToString.Contains("switched off now"),
              "Log line: error text with HRESULT, no change claimed")
        check(renderStatus.RoleText = "speaker" AndAlso captureStatus.RoleText = "microphone" AndAlso
              renderStatus.FlowText = "Render" AndAlso captureStatus.FlowText = "Capture",
              "Render = speaker, Capture = microphone")

        ' A list-failure record uses the role "endpoint list" and the flow "All", has Unknown (0)
        ' as its state and is not changed; its text is the fixed lead-in plus the reason.
        Dim listFailure = ClassBoxAudioEnhancements.EndpointStatus.ForListFailure(
            "an audio endpoint could not be read (COMException, HRESULT 0x80070490)")
        check(listFailure.RoleText = "endpoint list" AndAlso
              listFailure.FlowText = "All" AndAlso
              listFailure.ToString = "could not be checked completely - an audio endpoint could not be read " &
                  "(COMException, HRESULT 0x80070490)" AndAlso
              CInt(listFailure.Enhancements) = 0 AndAlso Not listFailure.Changed,
              "Log line for an incomplete endpoint list: reason with HRESULT, Unknown, nothing changed")
    End Sub

    ''' <summary>
    ''' Both the write and the guard must reject an empty or Nothing id before any lookup, so no COM
    ''' access is needed here.
    ''' </summary>
    Private Sub CheckWriteGuard(check As Action(Of Boolean, String))
        ' Refusal comes before any COM access.
        Dim reason As String = Nothing
        ' &H80070057 is E_INVALIDARG, returned together with the reason "no endpoint id".
        check(ClassBoxAudioEnhancements.WriteDisableSysFxOff("", reason, Nothing) = &H80070057 AndAlso
              reason = "no endpoint id" AndAlso
              ClassBoxAudioEnhancements.WriteDisableSysFxOff(Nothing, Nothing, Nothing) = &H80070057,
              "Write refused (E_INVALIDARG, reason given, no COM call) without an endpoint id")
        check(ClassBoxAudioEnhancements.BoxEndpointRefusal("", Nothing) = "no endpoint id",
              "Guard refuses a missing endpoint id before any lookup")
    End Sub

    ''' <summary>
    ''' Builds a fixture for one flow with the matching name and id, changed False, before "1",
    ''' after empty; an empty errorText counts as no error in NeedsAttention.
    ''' </summary>
    Private Function Status(flow As DataFlow, state As ClassBoxAudioEnhancements.EnhancementState,
                            Optional errorText As String = "") As ClassBoxAudioEnhancements.EndpointStatus
        Dim name = If(flow = DataFlow.Capture, "Microphone (V2 S3 Audio)", "Speakers (V2 S3 Audio)")
        Dim endpoint = If(flow = DataFlow.Capture, CAPTURE_ID, RENDER_ID)
        Return New ClassBoxAudioEnhancements.EndpointStatus(
            name, flow, endpoint, BOX_AUDIO, state, False, "1", "", errorText)
    End Function

    ''' <summary>
    ''' Calling it with no arguments gives an empty list, which DescribeStatus reports as not found,
    ''' unlike Nothing, which means checking.
    ''' </summary>
    Private Function Snapshot(ParamArray statuses As ClassBoxAudioEnhancements.EndpointStatus()
                              ) As IReadOnlyList(Of ClassBoxAudioEnhancements.EndpointStatus)
        Return New List(Of ClassBoxAudioEnhancements.EndpointStatus)(statuses).AsReadOnly
    End Function

    ' Existence, size and modification time of the settings file, read without opening it.
    Private Function SettingsFileStamp(path As String) As String
        ' FileInfo reads only file metadata, so taking the stamp neither opens nor locks the file.
        Dim file As New IO.FileInfo(path)
        ' "absent" differs from any length:ticks stamp, so creating the file during the run also
        ' fails the comparison.
        If Not file.Exists Then Return "absent"
        ' Length and UTC ticks are joined into one string, so a single equality test detects a
        ' change in either.
        Return $"{file.Length}:{file.LastWriteTimeUtc.Ticks}"
    End Function

End Module
End Namespace
