Imports System.Threading

Namespace CW1
Partial Public Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

    Private Async Sub swEthOnOff_CheckedChanged(sender As Object, e As EventArgs) Handles swEthOnOff.CheckedChanged
        ' Ignore changes made by the form itself and changes while not connected.
        If _suppressUiEvents OrElse Not _isConnected Then Return
        Dim wantEnabled As Boolean = swEthOnOff.Checked
        Try
            ' The warning is needed only over a network connection that does not already run over
            ' Ethernet, because that connection ends when Ethernet takes over.
            If wantEnabled AndAlso _isNetworkMode AndAlso Not EthCarriesNetwork Then
                If ClassThemedMessageBox.Show(Me,
                        "The Box uses Ethernet first as soon as the cable has a link and an address. " &
                        "This WiFi connection then ends." & vbCrLf & vbCrLf &
                        "Reconnect afterwards to the Box's Ethernet address (shown on the Ethernet tab over USB)." & vbCrLf & vbCrLf &
                        "Switch Ethernet on?",
                        "Ethernet", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
                    ' Puts the switch back to the box's state without running this handler again
                    ' and sending a command.
                    _suppressUiEvents = True
                    swEthOnOff.Checked = _ethEnabledOnBox
                    _suppressUiEvents = False
                    Return
                End If
            End If
            Await SendCommand(If(wantEnabled, "ETH:ON", "ETH:OFF"), True)
            ScheduleEthStatusRefresh(wantEnabled)
        Catch ex As Exception
            AppendLog("Ethernet on/off error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Queries ETH:SHOW once the box has had time to act on an Ethernet
    ''' action. When a connect is expected, it asks up to three times until the
    ''' link is connected. A newer Ethernet action supersedes a pending refresh.</summary>
    Private Async Sub ScheduleEthStatusRefresh(expectConnect As Boolean)
        ' Each call takes a new generation number; an older pending refresh sees the mismatch
        ' after its delay and stops, so only the latest Ethernet action is followed up.
        Dim generation As Integer = Interlocked.Increment(_ethRefreshGeneration)
        Try
            Dim maxAttempts As Integer = If(expectConnect, 3, 1)
            For attempt As Integer = 1 To maxAttempts
                Await Task.Delay(NETWORK_REFRESH_DELAY_MS)
                ' Checked after every delay, because the form, the connection or a box restart can
                ' change while waiting.
                If generation <> _ethRefreshGeneration OrElse IsDisposed OrElse Not _isConnected OrElse _boxRestartPending Then Return
                AppendLog($"Auto refresh: ETH:SHOW ({attempt * NETWORK_REFRESH_DELAY_MS \ AUDIO_KEY_POLL_MS} s after the Ethernet action)")
                Await SendCommand("ETH:SHOW", True)
                If Not expectConnect Then Return
                Await Task.Delay(500)
                ' Stops once the link reports CONNECTED or Ethernet is off on the box; otherwise
                ' it tries again, up to three queries in all.
                If _ethLastStatus = "CONNECTED" OrElse Not _ethEnabledOnBox Then Return
            Next
        Catch ex As Exception
            AppendLog("Ethernet auto refresh error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub btnEthApply_Click(sender As Object, e As EventArgs) Handles btnEthApply.Click
        If Not _isConnected Then Return
        Dim dhcp As Boolean = swEthDhcp.Checked
        Dim ip As String = txtEthIp.Text.Trim
        Dim mask As String = txtEthMask.Text.Trim
        Dim gw As String = txtEthGw.Text.Trim
        Dim dns As String = txtEthDns.Text.Trim
        ' Reconnect the Ethernet link after saving only if Ethernet is already on.
        Dim restartEthLink As Boolean = _ethEnabledOnBox
        ' A fixed address needs all four fields; with DHCP the fields are not sent.
        If Not dhcp AndAlso (ip = "" OrElse mask = "" OrElse gw = "" OrElse dns = "") Then
            AddEthReply("Enter IP address, netmask, gateway and DNS server for a fixed address.", True)
            Return
        End If

        Try
            ' Clears earlier replies so that only the replies to this Apply are left.
            _ethReplies.Clear()
            If dhcp Then
                Await SendCommand("ETH:DHCP", True)
            Else
                Await SendCommand($"ETH:STATIC:{ip},{mask},{gw},{dns}", True)
            End If
            ' Save only while no QSO Trainer / DX Arena session is active; otherwise
            ' the sent settings stay unsaved until the next Apply.
            If Not ClassQsoOwnTxKeyer.AnyBoxSessionActive Then
                Await Task.Delay(30)
                Await SendCommand("ETH:SAVE", True)
            Else
                AppendLog("Ethernet settings sent but not saved yet: close the QSO Trainer / DX Arena and click Apply again.")
            End If
            If restartEthLink Then
                ' ETH:CONNECT restarts the link, so it must not overtake the SAVE.
                Await Task.Delay(30)
                Await SendCommand("ETH:CONNECT", True)
            End If
            _ethFieldsUserEdited = False
            ' A connect is expected only when the link was restarted; otherwise a single status
            ' query follows.
            ScheduleEthStatusRefresh(restartEthLink)
        Catch ex As Exception
            AppendLog("Ethernet apply error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub btnEthShow_Click(sender As Object, e As EventArgs) Handles btnEthShow.Click
        Try
            _ethFieldsUserEdited = False
            Await SendCommand("ETH:SHOW", True)
        Catch ex As Exception
            AppendLog("Ethernet status error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub btnEthClear_Click(sender As Object, e As EventArgs) Handles btnEthClear.Click
        If ClassThemedMessageBox.Show(Me,
                "This erases the Box's Ethernet settings (back to DHCP, no fixed address) and switches Ethernet off. Continue?",
                "Clear Ethernet Settings", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            Try
                Await SendCommand("ETH:CLEAR", True)
                ' Clear also switches Ethernet off, so no connect is expected.
                ScheduleEthStatusRefresh(False)
            Catch ex As Exception
                AppendLog("Ethernet clear error: " & ex.Message)
            End Try
        End If
    End Sub

#Region "S3 restart"

    ''' <summary>Polls until the USB serial port is back after the box restart:
    ''' waits first for the port to disappear, then for it to reappear, and leaves
    ''' the driver two more seconds. Returns False when the restart is cancelled,
    ''' the form is disposed or the timeout is reached.</summary>
    Private Async Function WaitForS3UsbReenumerationAsync(portName As String) As Task(Of Boolean)
        Dim elapsedMs As Integer = 0
        Dim sawAbsence As Boolean = False
        ' Elapsed time only adds up the poll delays, so the real wait can run longer than
        ' S3_RESTART_TIMEOUT_MS.
        While elapsedMs < S3_RESTART_TIMEOUT_MS
            If _boxRestartCancelled OrElse IsDisposed Then Return False
            ' A broken serial handle counts as absent even while the port name is still listed.
            Dim portVisible As Boolean = ClassComPortHelper.IsPortPresent(portName) AndAlso
                                         Not SerialHandleBroken()
            If Not sawAbsence Then
                If Not portVisible Then
                    sawAbsence = True
                    AppendLog($"{portName} disappeared after {elapsedMs} ms - the S3 box is restarting.")
                    ' Close the stale handle so the reconnect can open the port again.
                    If _serialPort IsNot Nothing Then
                        DisconnectFromDevice(False)
                    End If
                End If
            ElseIf ClassComPortHelper.IsPortPresent(portName) Then
                ' For example, a settle time of 2000 ms shows as "2 s".
                AppendLog($"{portName} is back after {elapsedMs} ms - reconnecting in {S3_RESTART_SETTLE_MS / 1000} s.")
                Await Task.Delay(S3_RESTART_SETTLE_MS)
                Return True
            End If
            Await Task.Delay(S3_RESTART_POLL_MS)
            elapsedMs += S3_RESTART_POLL_MS
        End While
        AppendLog(If(sawAbsence,
                     $"{portName} did not come back within {S3_RESTART_TIMEOUT_MS \ 1000} s - trying to reconnect anyway.",
                     $"{portName} did not disappear within {S3_RESTART_TIMEOUT_MS \ 1000} s - trying to reconnect anyway."))
        Return False
    End Function

#End Region

End Class
End Namespace
