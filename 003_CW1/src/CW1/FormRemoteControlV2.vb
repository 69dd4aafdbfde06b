' Drives three rig controls from the remote-control form: the rig's own TUNE, the advanced noise
' blanker level, and the inner and outer passband-tuning edges. TUNE shares the _tuneGeneration
' counter and the _tune* flags with other tune code; each async run keeps a copy of the counter
' and stops as soon as the counter moves on. A noise blanker change sends the level through the
' hub's vendor extension, then reads it back until the rig confirms it, and finally hands the
' result to the UI thread. Passband-tuning moves try the vendor extension first and fall back to a
' generic level command.
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Runtime.InteropServices

Namespace CW1
Partial Public Class FormRemoteControlV2
    Inherits ClassRemoteControlV2FormBase

    ' TUNE run through the rig's own tune command: send the start request,
    ' then poll the rig until it reports TX or the deadline passes. The guard
    ' flags mirror the polled path (_tuneActive / _tuneCarrierSent / ...).
    Private Async Sub StartNativeTuneAsync(ext As IRigVendorExtension)
        ' Bumping the counter makes any earlier tune run stale; every check of generation against
        ' _tuneGeneration after an await lets an older run return without touching the flags.
        _tuneGeneration += 1
        Dim generation As Integer = _tuneGeneration
        _tuneActive = True
        _tuneNative = True
        _tuneSawTx = False
        _tuneCarrierSent = True
        If _tuneButton IsNot Nothing Then
            _tuneButton.IsActive = True
        End If
        If _ledTune IsNot Nothing Then
            _ledTune.IsOn = True
        End If
        StartTuneSafety()
        RaiseDebug(String.Format("TUNE (rig-native, {0}): sending the radio's TUNE (power = its TUN PWR setting).", ext.ExtensionKey))
        Dim carrierSent As Boolean = False
        Try
            carrierSent = Await ext.TrySetTuneCarrierAsync(True, _hub)
        Catch ex As Exception
            RaiseDebug("TUNE (rig-native) start failed: " & ex.Message)
        End Try
        ' While the start command was awaited, anything that bumped the counter took over this
        ' tune, so this run returns and leaves the flags and cleanup to the newer run.
        If generation <> _tuneGeneration Then
            Return
        End If
        If Not carrierSent Then
            EndNativeTuneIfCurrent(generation, "the start command could not be sent")
            Return
        End If
        ' The rig gets up to 4000 ms to report TX: the query goes out at most every 500 ms (about
        ' 8 queries at 0, 500 … 3500 ms), and ObserveNativeTuneTx is checked every 100 ms so the
        ' loop can stop early once _tuneSawTx is set.
        Dim deadlineUtc As DateTime = DateTime.UtcNow.AddMilliseconds(4000)
        Dim nextQueryUtc As DateTime = DateTime.UtcNow
        While generation = _tuneGeneration AndAlso Not _tuneSawTx AndAlso DateTime.UtcNow < deadlineUtc
            If DateTime.UtcNow >= nextQueryUtc Then
                SendQuery("t")
                nextQueryUtc = DateTime.UtcNow.AddMilliseconds(500)
            End If
            Await Task.Delay(100)
            ObserveNativeTuneTx()
        End While
        ' Only the run that is still current ends the tune on a timeout; a stale run returns
        ' silently.
        If generation = _tuneGeneration Then
            If Not _tuneSawTx Then
                EndNativeTuneIfCurrent(generation, String.Format("the rig did not report TX within {0} s", 4))
            Else
                RaiseDebug("TUNE (rig-native): the rig reports TX - TUNE carrier on.")
            End If
        End If
    End Sub

    ' Advanced NB new-value animation: send the radio's absolute level and
    ' show the confirmed old value next to the requested one until the rig
    ' reports the new one.
    Private Async Sub OnNoiseBlankerSettingCommitted(setting As RigExtensionNoiseBlankerSetting, requestedValue As Integer)
        ' One context object carries the setting, slider, hub and read result through the awaits,
        ' because ConfigureAwait(False) lets the code after them run off the UI thread.
        Dim context As New NoiseBlankerContext()
        context.Form = Me
        context.Setting = setting
        context.RequestedValue = requestedValue
        context.Hub = _hub
        If context.Hub Is Nothing Then
            Return
        End If
        context.Vendor = context.Hub.GetVendorExtension()
        If context.Vendor Is Nothing OrElse Not context.Vendor.SupportsNoiseBlankerShape Then
            Return
        End If
        context.Slider = NoiseBlankerSlider(context.Setting)
        If context.Slider Is Nothing Then
            Return
        End If
        context.FallbackValue = ConfirmedNoiseBlankerValue(context.Setting)
        ' Nothing is sent when the confirmed value already equals the request, for example
        ' confirmed 5 and requested 5.
        If context.FallbackValue.HasValue AndAlso context.FallbackValue.Value = context.RequestedValue Then
            Return
        End If
        context.Slider.Enabled = False
        ' The slider shows old→new while the change is pending: a confirmed 3 and a request of 7
        ' give "3→7", and an unknown old value gives "—→7".
        Dim oldText As String = If(context.FallbackValue.HasValue, context.FallbackValue.Value.ToString(CultureInfo.InvariantCulture), "—")
        context.Slider.ValueText = oldText & "→" & context.RequestedValue.ToString(CultureInfo.InvariantCulture)
        Dim commandSent As Boolean = False
        context.ReadValue = Nothing
        Try
            commandSent = Await context.Vendor.TrySetNoiseBlankerSettingAsync(context.Setting, context.RequestedValue, context.Hub).ConfigureAwait(False)
            If commandSent Then
                Dim readback As New NoiseBlankerConfirmationLogger()
                readback.Capture = context
                ' Waits 500 ms after a successful send before the first read-back; at most 3 reads
                ' follow, spaced by NoiseBlankerReadbackRetryDelayMs.
                Await Task.Delay(500).ConfigureAwait(False)
                Dim readValueAsync As Func(Of Task(Of Integer?)) = AddressOf readback.Capture.ReadNoiseBlankerSettingAsync
                readback.Source = If(readback.Capture.Setting = RigExtensionNoiseBlankerSetting.Depth, "EXT-NBDEPTH", "EXT-NBWIDTH")
                Dim pendingContext As NoiseBlankerContext = readback.Capture
                pendingContext.ReadValue = Await ReadNoiseBlankerUntilRequestedAsync(readback.Capture.RequestedValue, 3, NoiseBlankerReadbackRetryDelayMs, readValueAsync, AddressOf readback.LogConfirmationAttempt).ConfigureAwait(False)
            End If
        Catch ex As Exception
            RaiseDebug("Advanced NB update failed: " & ex.Message)
        End Try
        ' Runs in every path after the try, including an unsent command or a failed read, and
        ' marshals ConfirmNoiseBlanker onto the UI thread.
        RunOnUi(AddressOf context.ConfirmNoiseBlanker)
        If Not commandSent Then
            RaiseDebug(String.Format("Advanced NB {0} command was not sent.", context.Setting))
        ElseIf Not context.ReadValue.HasValue Then
            RaiseDebug(String.Format("Advanced NB {0} read-back failed; displayed value left unchanged.", context.Setting))
        ElseIf context.ReadValue.Value <> context.RequestedValue Then
            RaiseDebug(String.Format("Advanced NB {0} requested {1}, but the rig kept {2} after {3} read-back attempts.", context.Setting, context.RequestedValue, context.ReadValue.Value, 3))
        End If
    End Sub

    ' Reads the value up to maximumAttempts times, pausing retryDelayMs
    ' between reads, and stops as soon as the rig reports the requested value.
    ' Returns the last value read, or Nothing when no read succeeded.
    Friend Shared Async Function ReadNoiseBlankerUntilRequestedAsync(requestedValue As Integer, maximumAttempts As Integer, retryDelayMs As Integer, readValueAsync As Func(Of Task(Of Integer?)), Optional onAttempt As Action(Of Integer, Integer?) = Nothing) As Task(Of Integer?)
        If readValueAsync Is Nothing Then
            Throw New ArgumentNullException("readValueAsync")
        End If
        ' A maximumAttempts of 0 or less still gives one read, and a negative delay counts as no
        ' delay.
        Dim attemptLimit As Integer = Math.Max(1, maximumAttempts)
        Dim retryDelay As Integer = Math.Max(0, retryDelayMs)
        Dim lastValue As Integer? = Nothing
        For attempt As Integer = 1 To attemptLimit
            Dim value As Integer? = Await readValueAsync().ConfigureAwait(False)
            If onAttempt IsNot Nothing Then
                onAttempt(attempt, value)
            End If
            ' A failed read (Nothing) is still passed to onAttempt but leaves lastValue unchanged;
            ' reads of 4, Nothing and 4 for a request of 6 therefore return 4.
            If value.HasValue Then
                lastValue = value
                If value.Value = requestedValue Then
                    Return value
                End If
            End If
            ' The delay happens only between reads, never after the last one.
            If attempt < attemptLimit AndAlso retryDelay > 0 Then
                Await Task.Delay(retryDelay).ConfigureAwait(False)
            End If
        Next
        Return lastValue
    End Function

    ' PBT_IN = the inner ring, PBT_OUT = the outer ring. The rig extension is
    ' tried first; when it does not handle the move, the generic
    ' "L PBT_IN" / "L PBT_OUT" command is sent instead.
    Private Async Sub OnPbtInCommitted(v As Integer)
        ' Because of ConfigureAwait(False), the fallback SendRig call may run on a thread-pool
        ' thread.
        Dim handled As Boolean = Await TryVendorPbtAsync(RigExtensionPbtEdge.Inner, v).ConfigureAwait(False)
        If Not handled Then
            ' The slider value is mapped as 0.5 + v / 100 before InvF2 formats it: v = 20 gives
            ' 0.7, v = 0 gives 0.5 and v = -50 gives 0.
            SendRig("L PBT_IN " & InvF2(0.5 + v / 100.0))
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the inner edge, applied to the outer edge with PBT_OUT and the same 0.5 + v /
    ''' 100 mapping.
    ''' </summary>
    Private Async Sub OnPbtOutCommitted(v As Integer)
        Dim handled As Boolean = Await TryVendorPbtAsync(RigExtensionPbtEdge.Outer, v).ConfigureAwait(False)
        If Not handled Then
            SendRig("L PBT_OUT " & InvF2(0.5 + v / 100.0))
        End If
    End Sub
End Class
End Namespace
