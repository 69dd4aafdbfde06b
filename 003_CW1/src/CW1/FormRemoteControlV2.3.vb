Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports Newtonsoft.Json

Namespace CW1
Partial Public Class FormRemoteControlV2
    Inherits ClassRemoteControlV2FormBase

    Implements IVfoKnobListener
    Implements IRemoteControlForm
    Implements IMessageFilter

    ' ------------------------------------------------------------------
    ' -- Digi SEL control (Icom). The DIGI-SEL button toggles the
    ' function and the DIGI SHIFT slider moves the shift code. Each
    ' command is confirmed by a read-back, and the controls show the
    ' state that the radio confirmed.
    ' ------------------------------------------------------------------

    ' Toggle or shift the Icom DIGI-SEL. Driven by the DIGI-SEL button
    ' and by the DIGI SHIFT slider.
    '   toggle = True : the DIGI-SEL button was clicked
    '   shift >= 0    : the new DIGI SHIFT value from the slider
    Private Async Sub UpdateDigiSelAsync(Optional toggle As Boolean = False, Optional shift As Integer = -1)
        Dim digiSel = IcomDigiSelExtension()
        If digiSel Is Nothing OrElse _changingDigiSel Then Return
        ' Any toggle or slider value makes this a change. Otherwise it is a passive read, which is
        ' skipped while another read is running.
        Dim isToggle = toggle OrElse shift >= 0
        If Not isToggle AndAlso _readingDigiSel Then Return
        Dim hub = _hub
        If isToggle Then
            _changingDigiSel = True
            _btnDigiSel.Enabled = False
            _sliderDigiSelShift.Enabled = False
            If shift >= 0 Then
                ' For example, a confirmed shift of 3 and a slider at 5 shows "3→5". With nothing
                ' confirmed yet it shows "—→5".
                _sliderDigiSelShift.ValueText =
                    $"{If(_digiSelConfirmed.HasValue, _digiSelConfirmed.Value.Item2.ToString(Globalization.CultureInfo.InvariantCulture), "—")}" &
                    $"→{shift.ToString(Globalization.CultureInfo.InvariantCulture)}"
            End If
        Else
            _readingDigiSel = True
        End If
        Try
            ' Read the radio's confirmed digi state. It stays a true
            ' tri-state, so a failed or unsupported read (Nothing) is
            ' not mistaken for a confirmed state.
            Dim digiState As (Enabled As Boolean, Shift As Integer)? = Await digiSel.ReadDigiSelAsync(hub)
            ' The hub is captured before the await. If the form closed or the hub changed
            ' meanwhile, the result belongs to a stale connection and no control is updated.
            If IsDisposed OrElse Disposing OrElse Not ReferenceEquals(_hub, hub) Then Return
            ' A passive read yields once a change has started, so it cannot overwrite the state
            ' the change will confirm.
            If Not isToggle AndAlso _changingDigiSel Then Return
            ' If the first read gives Nothing, no command is sent and the controls show the
            ' unknown state.
            If isToggle AndAlso digiState.HasValue Then
                Dim desired = digiState.Value
                Dim sent = False
                If toggle Then
                    Await digiSel.SetDigiSelEnabledAsync(hub, Not digiState.Value.Enabled)
                    sent = True
                ElseIf shift <> digiState.Value.Shift Then
                    ' Only move the shift when it differs from the radio's value.
                    Await digiSel.SetDigiSelShiftAsync(hub, shift)
                    sent = True
                End If
                If sent Then
                    ' desired holds the state read before sending, so the logged word is the
                    ' opposite of its Enabled value.
                    Dim raiseLog = If(toggle, $"DIGI-SEL {If(desired.Enabled, "OFF", "ON")}", $"DIGI-SEL center {shift}")
                    digiState = Await digiSel.ReadDigiSelAsync(hub)
                    If IsDisposed OrElse Disposing OrElse Not ReferenceEquals(_hub, hub) Then Return
                    ' A toggle counts as confirmed when Enabled now differs from the value read
                    ' before sending. A shift counts as confirmed when the radio reports exactly
                    ' the requested value.
                    Dim confirmed = digiState.HasValue AndAlso
                        If(toggle, digiState.Value.Enabled <> desired.Enabled, digiState.Value.Shift = shift)
                    RaiseDebug($"{raiseLog}: {If(confirmed, "confirmed by the radio", "not confirmed, showing the radio's value")}")
                End If
            End If
            ShowDigiSelState(digiState)
        Catch ex As Exception
            ' Field-pattern: never silent. A user clicking the button
            ' and seeing nothing happen -> radio maybe in a state we
            ' don't yet model -> they file the bug -> we look here.
            RaiseDebug("DIGI-SEL command failed: " & ex.Message)
            If Not IsDisposed AndAlso Not Disposing AndAlso ReferenceEquals(_hub, hub) Then _
                ShowDigiSelState(Nothing)
        Finally
            If isToggle Then _changingDigiSel = False Else _readingDigiSel = False
        End Try
    End Sub

    ' ------------------------------------------------------------------
    ' -- IP+ control (Icom). _changingIpPlus guards a live set-and-verify;
    ' _readingIpPlus guards a passive read.
    ' ------------------------------------------------------------------

    ' Drive the IP+ control. A click on the IP+ button toggles it.
    ' toggle = True : the IP+ button was clicked
    Private Async Sub UpdateIpPlusAsync(Optional toggle As Boolean = False)
        Dim ipPlus = IcomIpPlusExtension()
        If ipPlus Is Nothing OrElse _changingIpPlus OrElse
           (Not toggle AndAlso _readingIpPlus) Then Return
        Dim hub = _hub
        If toggle Then
            _changingIpPlus = True
            _btnIpPlus.Enabled = False
        Else
            _readingIpPlus = True
        End If
        Try
            ' Nullable<Boolean> on purpose: the read can give True, False,
            ' or no answer (Nothing). On a set we flip the state we just
            ' read; the radio's value is shown as it is.
            ' Read first, then send: a toggle is never commanded on a
            ' radio that won't answer the read.
            Dim ipPlusReadResult = Await ipPlus.ReadIpPlusAsync(hub)
            If IsDisposed OrElse Disposing OrElse Not ReferenceEquals(_hub, hub) Then Return
            ' A passive read yields once a toggle has started, so it cannot overwrite the toggled
            ' state.
            If Not toggle AndAlso _changingIpPlus Then Return
            If toggle AndAlso ipPlusReadResult.HasValue Then
                Dim desired = ipPlusReadResult.Value
                Await ipPlus.SetIpPlusAsync(hub, Not desired)
                ' Re-read the radio's confirmed state and show it as it is.
                ipPlusReadResult = Await ipPlus.ReadIpPlusAsync(hub)
                If IsDisposed OrElse Disposing OrElse Not ReferenceEquals(_hub, hub) Then Return
                ' The toggle is confirmed when the re-read value differs from the value read
                ' before sending.
                RaiseDebug($"IP+ {If(desired, "OFF", "ON")}: " &
                    If(ipPlusReadResult.HasValue AndAlso ipPlusReadResult.Value <> desired,
                        "confirmed by the radio", "not confirmed, showing the radio's value"))
            End If
            ShowIpPlusState(ipPlusReadResult)
        Catch ex As Exception
            ' Field-pattern: never silent. A user clicking the button
            ' and seeing nothing happen -> radio maybe in a state we
            ' don't yet model -> they file the bug -> we look here.
            RaiseDebug("IP+ command failed: " & ex.Message)
            If Not IsDisposed AndAlso Not Disposing AndAlso ReferenceEquals(_hub, hub) Then _
                ShowIpPlusState(Nothing)
        Finally
            ' Each call clears only the flag it set.
            If toggle Then _changingIpPlus = False Else _readingIpPlus = False
        End Try
    End Sub

    ' ------------------------------------------------------------------
    ' -- Transverter. Track the state, mirror it on the button and send
    ' it through the rig's vendor extension.
    ' ------------------------------------------------------------------
    Private Async Sub OnToggleTransverter()
        ' The local state and the button flip even when no vendor extension is available.
        Dim value = Not _transverterEnabled
        _transverterEnabled = value
        If _btnTransverter IsNot Nothing Then _btnTransverter.IsActive = value
        Dim vendorExtension As IRigVendorExtension = _hub?.GetVendorExtension()
        If vendorExtension Is Nothing Then Return

        ' Nothing runs after this await, so resuming off the UI thread touches no control.
        Await vendorExtension.TrySetTransverterEnabledAsync(value, _hub).ConfigureAwait(False)
    End Sub

    ' Modulation input on transmit: set from the live combo selection,
    ' gated on _suppressModInputEvent so a sync doesn't re-echo.
    Private Async Sub OnModInputChanged()
        If _suppressModInputEvent Then Return
        If _cboModInput Is Nothing Then Return
        ' The combo's item index is sent as the source value, so the item order fixes what each
        ' entry selects. -1 means no selection.
        Dim value = _cboModInput.SelectedIndex
        If value < 0 Then Return
        Dim vendorExtension As IRigVendorExtension = _hub?.GetVendorExtension()
        If vendorExtension Is Nothing OrElse Not vendorExtension.SupportsModInput Then Return

        Await vendorExtension.TrySetModInputSourceAsync(value, _hub).ConfigureAwait(False)
    End Sub

End Class
End Namespace
