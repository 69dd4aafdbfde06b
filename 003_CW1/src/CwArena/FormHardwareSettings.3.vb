Namespace CW1

Partial Public Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

    ' ========================================
    ' SEND COMMAND
    ' ========================================

    ''' <summary>Sends one command; False when the send threw.</summary>
    Private Async Function SendCommand(cmd As String, Optional logCommand As Boolean = True) As Task(Of Boolean)
        ' The Box restart drops every socket. While it reboots, the reconnect is
        ' still in flight and _isConnected may already read TRUE - so there is a
        ' window where the flag says "connected" but nothing receives data yet.
        ' Hold all traffic until ReconnectAfterBoxRestart clears the pending flag.
        If _isConnected AndAlso _boxRestartPending Then
            ' A held command is dropped, not queued; the full reload after the reconnect brings
            ' the form back in line with the device.
            AppendLog("Held while the Box restarts: " & cmd)
            Return True
        End If

        Try
            ' The entry is written before the port checks, so it records the request, not a
            ' confirmed send.
            If logCommand Then AppendLog("> " & cmd)

            If _isNetworkMode Then
                If _network IsNot Nothing AndAlso _network.IsConnected Then
                    Await _network.WriteAsync(cmd & vbCrLf)
                End If
            Else
                If _serialPort Is Nothing OrElse Not _serialPort.IsOpen Then Return True
                _serialPort.Write(cmd & vbCrLf)
            End If
        Catch ex As Exception
            AppendLog("Send error: " & ex.Message)
            Return False
        End Try
        Return True
    End Function


    ' ================================================================
    ' REFRESH ALL SETTINGS
    ' ================================================================

    Private Async Function RefreshAllSettings() As Task
        If Not _isConnected Then Return

        ' Clear user-edit tracking so a (re)connect or explicit refresh
        ' really loads every value from the device.
        _wifiSsidUserPicked = False

        If Not ClassQsoOwnTxKeyer.AnyBoxSessionActive Then
            Await SendCommand("AUTOSAVE:ON")
        End If

        ' Set before the request goes out, so it is already in place when the answer arrives.
        _showAllPending = True

        ' From here on every field is really loaded from the device
        ' again - only now the user edits count.
        _ethFieldsUserEdited = False
        _audioKeyFieldsUserEdited = False

        Await SendCommand("SHOW:ALL")

        ' Start the BLE feature-answer watch after the SHOW:ALL request.
        StartBleFeatureCheck()

        StartBoardDetectionCheck()
    End Function


    ' ================================================================
    ' RECONNECT AFTER A BOX RESTART  (sec 5.2)
    ' ================================================================

    Private Async Sub ReconnectAfterBoxRestart(Optional alreadyReset As Boolean = False)
        ' This guard keeps a second call from starting while one is running; network mode is never
        ' handled here.
        If _boxRestartPending OrElse _isNetworkMode Then Return
        _boxRestartPending = True
        ' With alreadyReset the restart counts as seen, so the poll loop ends at once and only the
        ' settling delay remains.
        _boxRestartSeen = alreadyReset
        _boxRestartCancelled = False
        ' The S3 shows no ROM banner on its native USB - follow its COM port
        ' through the USB drop and re-enumeration instead.
        Dim followS3Usb = IsS3Board AndAlso Not alreadyReset
        ' The stored port number becomes the port name, e.g. 5 gives "COM5".
        Dim comPort As String = "COM" & ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort
        Try
            AppendLog(If(alreadyReset,
                "The Box restarted - reconnecting...",
                "The Box restarts to switch between Bluetooth and WiFi - reconnecting when it is back..."))
            If followS3Usb Then
                AppendLog($"S3 box: following {comPort} through the USB restart (no ROM banner on native USB).")
                Await WaitForS3UsbReenumerationAsync(comPort)
                If _boxRestartCancelled OrElse Me.IsDisposed Then Return
            Else
                ' Bounded poll: wait until the restart is seen, cancelled or
                ' the timeout expires.
                Dim elapsedMs = 0
                ' Reaching the timeout is not a failure: the loop just ends and the reconnect
                ' still runs. Only a cancel stops it.
                Do While Not _boxRestartSeen AndAlso Not _boxRestartCancelled AndAlso
                   elapsedMs < S3_RESTART_TIMEOUT_MS
                    Await Task.Delay(S3_RESTART_POLL_MS)
                    elapsedMs += S3_RESTART_POLL_MS
                    If Me.IsDisposed Then Return
                Loop
                If _boxRestartCancelled Then Return
                ' Short settling time before the reconnect.
                Await Task.Delay(4000)
                If Me.IsDisposed Then Return
            End If

            If _serialPort IsNot Nothing OrElse _isConnected Then
                DisconnectFromDevice(False)
            End If
            Await ConnectToDevice()
            ' Only the S3 path gets one more try, because its COM port may not have re-enumerated
            ' yet when the first connect runs.
            If followS3Usb AndAlso Not _isConnected AndAlso Not Me.IsDisposed Then
                AppendLog($"{comPort} not ready yet - one more attempt in 2 s.")
                Await Task.Delay(S3_RESTART_SETTLE_MS)
                If Me.IsDisposed Then Return
                Await ConnectToDevice()
            End If

            ' Cleared before the refresh on purpose: while the flag is set and the port reads
            ' connected, SendCommand holds every command, so SHOW:ALL would be dropped.
            _boxRestartPending = False
            If _isConnected Then Await RefreshAllSettings()
        Catch ex As Exception
            AppendLog("Reconnect after the Box restart failed: " & ex.Message)
        Finally
            ' Covers the early Returns and exceptions; a stuck flag would block every later
            ' restart at the entry guard and keep holding all traffic.
            If _boxRestartPending Then _boxRestartPending = False
        End Try
    End Sub

    ' ========================================================================
    ' SIDETONE SHAPE - 4 RADIO BUTTONS (v1.8.15)
    ' ========================================================================

    Private Async Sub rbSidetoneShape_Click(sender As Object, e As EventArgs) Handles rbSidetoneShapeSine.Click, rbSidetoneShapeSinePlus.Click, rbSidetoneShapeCrisp.Click, rbSidetoneShapeSquare.Click
        If _suppressUiEvents OrElse Not _isConnected Then Return

        Dim shape = Me.SidetoneShapeRadios().FirstOrDefault(Function(p) p.Item1 Is sender).Item2
        ' An empty shape, or the one the device already reported, sends nothing, so echoing the
        ' device's own state never sends the command back.
        If String.IsNullOrEmpty(shape) OrElse shape = _reportedSidetoneShape Then Return

        Try
            Await SendCommand($"SIDETONE:SHAPE:{shape}")
        Catch ex As Exception
            AppendLog("Sidetone shape error: " & ex.Message)
        End Try
    End Sub

    ' ========================================================================
    ' IPV6 SWITCH  (v1.8.8)
    ' ========================================================================

    Private Async Sub Ipv6WatchTimer_Tick(sender As Object, e As EventArgs)
        ' The count drops before the check, so the tick that reaches zero stops the watch without
        ' sending.
        _ipv6WatchTriesLeft -= 1
        If _ipv6WatchTriesLeft <= 0 OrElse Not _isConnected OrElse IsDisposed Then
            StopIpv6AddressWatch()
            ' A disconnect or dispose stops the watch quietly; the timeout is logged only while
            ' still connected.
            If _isConnected AndAlso _ipv6WatchTriesLeft <= 0 Then
                AppendLog("No IPv6 address after 15 s — the network may not offer IPv6.")
            End If
            Return
        End If

        Try
            Await SendCommand("WIFI:SHOW")
        Catch ex As Exception
            StopIpv6AddressWatch()
            AppendLog("IPv6 address re-read failed: " & ex.Message)
        End Try
    End Sub

    Private Async Sub swWifiIpv6_CheckedChanged(sender As Object, e As EventArgs) Handles swWifiIpv6.CheckedChanged
        If _suppressUiEvents OrElse Not _isConnected Then Return
        Dim isChecked As Boolean = swWifiIpv6.Checked
        If isChecked = _wifiIpv6On Then Return
        Try
            If Not Await SendCommand("WIFI:IPV6:" & If(isChecked, "ON", "OFF")) Then Return
            _wifiIpv6On = isChecked
            AppendLog(If(isChecked,
                "IPv6 dual-stack ON — the box acquires a SLAAC address after each association.",
                "IPv6 dual-stack OFF — all box sockets revert to IPv4. A running Box-2-Box link drops and reconnects over IPv4."))
            ' Read-back refresh so the displayed state always mirrors firmware RAM.
            Await SendCommand("WIFI:SHOW")
        Catch ex As Exception
            AppendLog("IPv6 switch error: " & ex.Message)
        End Try
    End Sub

End Class

End Namespace
