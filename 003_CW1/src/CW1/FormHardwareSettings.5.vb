Namespace CW1
Partial Public Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>
    ''' Errors only reach the log, because an Async Sub event handler has no caller that could catch
    ''' them.
    ''' </summary>
    Private Async Sub btnBtPair_Click(sender As Object, e As EventArgs) Handles btnBtPair.Click
        If RefuseClassicBluetoothCommand() Then Exit Sub
        Try
            Await SendCommand("BT:PAIR", True)
        Catch ex As Exception
            AppendLog("Bluetooth pairing error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub btnBtApply_Click(sender As Object, e As EventArgs) Handles btnBtApply.Click
        If RefuseClassicBluetoothCommand() Then Exit Sub
        Try
            ' Convert.ToInt32 rounds a fractional gain half to even, so 2.5 is sent as 2 and 3.5
            ' as 4.
            Await SendCommand($"BT:GAIN:{Convert.ToInt32(nudBtGain.Value)}", True)
            Await Task.Delay(30)
            Await SendCommand("BT:SHOW", True)
        Catch ex As Exception
            AppendLog("Bluetooth gain error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub btnBtShow_Click(sender As Object, e As EventArgs) Handles btnBtShow.Click
        If RefuseClassicBluetoothCommand() Then Exit Sub
        Try
            Await SendCommand("BT:SHOW", True)
        Catch ex As Exception
            AppendLog("Bluetooth status error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub swBle_CheckedChanged(sender As Object, e As EventArgs) Handles swBle.CheckedChanged
        ' The flag stops the handler from running again when the switch is reset in code below.
        ' While disconnected, nothing is sent and the switch keeps the operator's choice.
        If _suppressUiEvents OrElse Not _isConnected Then Exit Sub
        Dim bleOn As Boolean = swBle.Checked
        Dim fwBuild = ClassHardware.Instance.FirmwareBuildDate
        ' Bluetooth LE and WiFi do not run together at the same time on the Box,
        ' and on older firmware the conflict causes a restart loop instead of
        ' just the radio switching off.  Warn and hand the choice back instead of
        ' sending the command to a Box that cannot honour both radios at once.
        If bleOn AndAlso _wifiEnabled Then
            ' A missing build date counts as old firmware, so an unknown build always gets the
            ' refusal rather than the question.
            If Not fwBuild.HasValue OrElse fwBuild.Value < EXCLUSIVE_RADIO_BUILD Then
                ClassThemedMessageBox.Show(Me,
                    "This Box runs firmware older than 1.63: switching Bluetooth LE on " &
                    "while it uses WiFi makes it restart over and over." & vbCrLf & vbCrLf &
                    "Keep Bluetooth LE off while the Box uses WiFi, or update the firmware first.",
                    "Bluetooth LE", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ' Without the flag, the reset would run this handler again with the switch off and
                ' send BLE:OFF to a Box whose LE never came on.
                _suppressUiEvents = True
                swBle.Checked = False
                _suppressUiEvents = False
                Exit Sub
            End If
            ' Only switching LE on while WiFi is enabled asks; switching off never does.
            If ClassThemedMessageBox.Show(Me,
                "Bluetooth LE and WiFi do not run together on the Box. Switching " &
                "Bluetooth LE on turns the Box's WiFi off and ends a running Box-to-Box " &
                "link." & vbCrLf & vbCrLf &
                "Switching Bluetooth LE off again restarts the Box so WiFi comes back." & vbCrLf & vbCrLf &
                "Switch Bluetooth LE on?",
                "Bluetooth LE", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
                _suppressUiEvents = True
                swBle.Checked = False
                _suppressUiEvents = False
                Exit Sub
            End If
        End If
        Try
            Await SendCommand(If(bleOn, "BLE:ON", "BLE:OFF"), True)
            ' Switching the radio power takes the module a moment - give it time
            ' before asking for the refreshed status.
            Await Task.Delay(If(bleOn, 800, SIDETONE_MIN_HZ_SOLO))
            Await SendCommand("BLE:SHOW", True)
        Catch ex As Exception
            AppendLog("Bluetooth LE toggle error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The LE handlers skip RefuseClassicBluetoothCommand, so they send their commands whatever
    ''' that check would decide.
    ''' </summary>
    Private Async Sub btnBlePair_Click(sender As Object, e As EventArgs) Handles btnBlePair.Click
        Try
            Await SendCommand("BLE:PAIR", True)
        Catch ex As Exception
            AppendLog("Bluetooth LE pairing error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub btnBleKick_Click(sender As Object, e As EventArgs) Handles btnBleKick.Click
        ' asks the Box's Bluetooth LE module to drop the device that is connected right now
        Try
            Await SendCommand("BLE:KICK", True)
            Await Task.Delay(SIDETONE_MIN_HZ_SOLO)
            Await SendCommand("BLE:SHOW", True)
        Catch ex As Exception
            AppendLog("Bluetooth LE kick error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub btnBleShow_Click(sender As Object, e As EventArgs) Handles btnBleShow.Click
        Try
            Await SendCommand("BLE:SHOW", True)
        Catch ex As Exception
            AppendLog("Bluetooth LE status error: " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
