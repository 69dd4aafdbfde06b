Imports System.Collections.Concurrent
Imports NAudio.CoreAudioApi
Imports System.Runtime.InteropServices

Namespace CW1
Public Module TestBoxAudioEnhancementsLive

    ''' <summary>
    ''' PROPVARIANT type tag for a 32-bit unsigned integer. A reading counts as 1 only when both
    ''' this tag and the value match.
    ''' </summary>
    Private Const VT_UI4 As UShort = 19

    ''' <summary>
    ''' Live checks against the real audio endpoints. Apart from the one opt-in write below,
    ''' nothing is written: the report shows what the endpoints hold right now.
    '''
    ''' The only write: set the environment variable DTM_FX_REWRITE_CAPTURE_ID to a box
    ''' capture endpoint id. If that endpoint reads 1, the same 1 is written back. That
    ''' exercises the exact write call without changing any setting. Any other observed
    ''' value is skipped.
    ''' </summary>
    Public Function RunTests() As String

        '--- Pass/fail helper -------------------------------------------------------
        Dim passed = 0, failed = 0
        Dim report As New System.Text.StringBuilder

        Dim check As Action(Of Boolean, String) =
            Sub(ok As Boolean, name As String)
                If ok Then
                    passed += 1
                    report.AppendLine("PASS " & name)
                Else
                    failed += 1
                    report.AppendLine("FAIL " & name)
                End If
            End Sub

        '--- No automatic run may start while these checks run.
        ClassBoxAudioEnhancements.SuspendForTests = True

        ' Finally clears the suspend flag even when a check throws. Otherwise automatic runs would
        ' stay blocked after the test.
        Try
            ' What is on the boxes right now? This call is read-only.
            Dim statuses As IReadOnlyList(Of ClassBoxAudioEnhancements.EndpointStatus) = ClassBoxAudioEnhancements.ReadBoxEndpoints("live check (read only)")
            For Each st As ClassBoxAudioEnhancements.EndpointStatus In statuses
                report.AppendLine("INFO box endpoint " & st.ToString() &
                                  " parent '" & st.DeviceInstanceId & "'")
            Next
            report.AppendLine("INFO found " & statuses.Count & " matching endpoint(s) on this PC.")

            '--- Read a whole snapshot ------------------------------------------------
            check(
                statuses.All(Function(s) s.ErrorText = "" AndAlso s.Enhancements <> 0),
                "Disable_SysFx readable on every box endpoint")
            check(
                statuses.All(Function(s) ClassBoxAudioEnhancements.IsBoxAudioDevice(s.Name)),
                "Only OpenShack-named endpoints selected")
            check(
                statuses.All(Function(s) s.Changed = False AndAlso s.ValueAfter = ""),
                "Read-only snapshot wrote nothing")
            report.AppendLine("INFO status line: " & ClassBoxAudioEnhancements.DescribeStatus(statuses))

            '--- The worker-thread call the UI uses -------------------------------------
            ' The same read on a worker thread must give the same result.
            Dim statusesMTA As IReadOnlyList(Of ClassBoxAudioEnhancements.EndpointStatus) =
                Threading.Tasks.Task.Run(
                    Function() ClassBoxAudioEnhancements.ReadBoxEndpoints("live check (read only, worker thread)")).Result
            ' Zip pairs by position and stops at the shorter list. The count check keeps a short
            ' list from passing, and both reads must list endpoints in the same order. ErrorText
            ' is checked on the worker result only.
            check(
                statusesMTA.Count = statuses.Count AndAlso
                statusesMTA.Zip(statuses,
                    Function(a, b) a.EndpointId = b.EndpointId AndAlso a.Enhancements = b.Enhancements AndAlso a.ErrorText = "").All(
                    Function(same) same),
                "Worker-thread (MTA) read gives the same result as the STA read")

            '--- SysFx of every box render endpoint (read only) --------------------------
            ' Used at the end: none may have changed.
            Dim sysfxBefore As Dictionary(Of String, String) =
                New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each st As ClassBoxAudioEnhancements.EndpointStatus In statuses.Where(Function(x) x.Flow = DataFlow.Render)
                ' RawText carries hr, type, value and text. A read that fails later, or changes
                ' type, therefore also counts as a change.
                sysfxBefore(st.EndpointId) = RawText(ClassBoxAudioEnhancements.ReadDisableSysFx(st.EndpointId))
            Next

            '--- Write guard accepts every box endpoint -----------------------------------
            check(
                statuses.All(Function(s) ClassBoxAudioEnhancements.BoxEndpointRefusal(s.EndpointId, Nothing) = ""),
                "Write guard accepts every box endpoint (own lookup: active, OpenShack name)")

            '--- Guard against every other active endpoint on this PC (read only) --------
            ' A read-only scan in its own COM session: the OpenShack-named active endpoints
            ' must match the box set. Every other active endpoint is accepted when it is
            ' selected explicitly and refused otherwise.
            Dim activeIds As HashSet(Of String) =
                New HashSet(Of String)(statuses.Select(Function(s) s.EndpointId), StringComparer.OrdinalIgnoreCase)
            Dim scannedActiveIds As New List(Of String)()
            ' Holds the OpenShack-named active ids. scannedActiveIds holds all other active ids.
            Dim scanActiveIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Using enumerator As New MMDeviceEnumerator()
                For Each device As MMDevice In enumerator.EnumerateAudioEndPoints(DataFlow.All, DeviceState.Active)
                    ' Each MMDevice is disposed inside the loop, so no endpoint object outlives
                    ' the scan.
                    Using device
                        ' This scan's own name filter. The SetEquals check below compares it with
                        ' what ReadBoxEndpoints selected.
                        If device.FriendlyName.Contains("OpenShack", StringComparison.OrdinalIgnoreCase) Then
                            scanActiveIds.Add(device.ID)
                        Else
                            scannedActiveIds.Add(device.ID)
                        End If
                    End Using
                Next
            End Using
            check(
                activeIds.SetEquals(scanActiveIds),
                "Read-only scan matches the active Windows device names")
            check(
                scannedActiveIds.All(
                    Function(id As String) ClassBoxAudioEnhancements.BoxEndpointRefusal(id, id) = ""),
                "Manual write guard accepts each explicitly selected active endpoint (read only)")
            ' Every non-box endpoint the guard accepts without an explicit selection is
            ' reported and fails the check below.
            Dim refusedActive As List(Of String) =
                scannedActiveIds.Where(Function(id As String) ClassBoxAudioEnhancements.BoxEndpointRefusal(id, Nothing) = "").ToList()
            For Each id As String In refusedActive
                report.AppendLine("INFO guard accepted a non-box endpoint: " & id)
            Next
            check(refusedActive.Count = 0,
                  "Write guard refuses every other active endpoint on this PC (" &
                  scannedActiveIds.Count & " checked)")
            ' An endpoint id Windows does not know at all: always refused.
            Dim unknownId As String = ClassBoxAudioEnhancements.BoxEndpointRefusal("{0.0.0.00000000}.{00000000-0000-0000-0000-000000000000}", Nothing)
            report.AppendLine("INFO guard on an unknown endpoint id: " & unknownId)
            check(unknownId <> "",
                  "Write guard refuses an endpoint id Windows does not know")

            '--- Endpoint notification client registers and unregisters cleanly -------
            ' A scratch COM session with its own client (not the production one); any
            ' callbacks received meanwhile are reported.
            Dim probeNotifications As New ConcurrentQueue(Of String)()
            Using enumerator As New MMDeviceEnumerator()
                Dim client As New ClassBoxAudioEnhancements.EndpointNotificationClient(
                    Sub(reason) probeNotifications.Enqueue(reason))
                Dim registerError As String = ""
                Try
                    ' Unregister sits in the same Try, so it is skipped when registering throws.
                    enumerator.RegisterEndpointNotificationCallback(client)
                    enumerator.UnregisterEndpointNotificationCallback(client)
                Catch ex As Exception
                    registerError = $"{ex.GetType().Name}, HRESULT 0x{ex.HResult:X8}: {ex.Message}"
                End Try
                check(registerError = "",
                      "Endpoint notification client registers and unregisters without an exception" &
                      If(registerError = "", "", " (" & registerError & ")"))
            End Using
            For Each n As String In probeNotifications
                report.AppendLine("INFO notification during the probe: " & n)
            Next

            '--- Write step: only the same-value rewrite of the capture endpoint ------
            ' Only with DTM_FX_REWRITE_CAPTURE_ID set AND a box capture endpoint that
            ' reads exactly 1. Nothing changes (1 -> 1), but the real write path is
            ' exercised.
            Dim captureTarget As String = Environment.GetEnvironmentVariable(
                "DTM_FX_REWRITE_CAPTURE_ID")
            ' Whitespace only counts as not set.
            If String.IsNullOrWhiteSpace(captureTarget) Then
                report.AppendLine("INFO same-value rewrite not requested (DTM_FX_REWRITE_CAPTURE_ID not set)")
            Else
                Dim captureBefore As ClassBoxAudioEnhancements.EndpointStatus =
                    statuses.FirstOrDefault(
                        Function(s) s.Flow = DataFlow.Capture AndAlso
                            String.Equals(s.EndpointId, captureTarget.Trim(), StringComparison.OrdinalIgnoreCase))
                If captureBefore Is Nothing Then
                    check(False,
                          "Same-value rewrite: box capture endpoint " & captureTarget &
                          " not found (nothing written)")
                Else
                    Dim readBefore As ClassBoxAudioEnhancements.SysFxReading = ClassBoxAudioEnhancements.ReadDisableSysFx(captureBefore.EndpointId)
                    ' Re-read just before writing instead of trusting the snapshot. Any other type
                    ' or value skips the write, so the setting is never changed.
                    If readBefore.Succeeded AndAlso
                       readBefore.VarType = VT_UI4 AndAlso readBefore.Value = 1UI Then
                        Dim setError As String = Nothing
                        Dim hr As Integer =
                            ClassBoxAudioEnhancements.WriteDisableSysFxOff(captureBefore.EndpointId, setError, Nothing)
                        ' setError starts as Nothing, and VB string comparison treats Nothing like
                        ' "". So this only reports when the guard returned actual refusal text.
                        If setError <> "" Then
                            report.AppendLine("INFO capture rewrite refused by the guard: " & setError)
                        End If
                        Dim readAfter As ClassBoxAudioEnhancements.SysFxReading = ClassBoxAudioEnhancements.ReadDisableSysFx(captureBefore.EndpointId)
                        report.AppendLine("INFO capture rewrite: before " & RawText(readBefore) &
                                          ", SetPropertyValue hr=0x" & hr.ToString("X8") &
                                          ", after " & RawText(readAfter))
                        check(hr = 0, "Same-value rewrite (1 -> 1) on the capture endpoint returns S_OK")
                        check(readAfter.Succeeded AndAlso readAfter.VarType = VT_UI4 AndAlso readAfter.Value = 1UI,
                              "Capture endpoint reads back 1 (enhancements Off)")
                    Else
                        ' Once a rewrite was requested, skipping it is a failure.
                        check(False,
                              "Same-value rewrite skipped: capture value is " & RawText(readBefore) &
                              ", not 1 (nothing written)")
                    End If
                End If
            End If

            '--- Every render endpoint is unchanged compared to the start state -------
            For Each kv In sysfxBefore
                Dim rawNow As String = RawText(ClassBoxAudioEnhancements.ReadDisableSysFx(kv.Key))
                check(rawNow = kv.Value,
                      "Render endpoint " & kv.Key & " unchanged (" & kv.Value & " -> " & rawNow & ")")
            Next

        Catch ex As Exception
            ' An exception counts as one failure, and every check after the throwing line in the
            ' Try is skipped.
            failed += 1
            report.AppendLine("FAIL exception: " & ex.ToString())
        Finally
            ClassBoxAudioEnhancements.SuspendForTests = False
        End Try

        ' Runs after the flag is cleared and outside the Try, so it is reported even after an
        ' exception.
        check(ClassBoxAudioEnhancements.LastStatus Is Nothing, "No automatic run was started by the live check")

        report.AppendLine($"{passed} passed, {failed} failed.")
        Return report.ToString()

    End Function

    Private Function RawText(ByVal reading As ClassBoxAudioEnhancements.SysFxReading) As String
        Return $"hr=0x{reading.HResult:X8} vt={reading.VarType} value={reading.Value} ({reading.Text})"
    End Function

End Module
End Namespace
