Imports System.Environment
Imports System.Net.Http
Imports System.Text.Json
Imports System.Threading
Imports System.Threading.Tasks
Imports Newtonsoft.Json
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Media

Namespace CW1
Partial Public Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

#Region "Button Handlers"

    Private Async Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        Try
            If _isConnected Then
                ' Disconnect
                DisconnectFromDevice(True)
            Else
                ' 2026-07-25: independently of the socket/unlock state the user may have changed
                ' the Connection tab without pressing Apply, so it differs from the saved data. In
                ' that case apply automatically (that persists everything, Wi-Fi included).
                If ConnectionTabDiffersFromSaved() Then
                    AppendLog("CONNECT: the Connection tab shows other settings than the saved ones - saving and connecting to what is shown.")
                    ' ApplyConnectionChange handles the connect itself, so Return skips the
                    ' connect and refresh below.
                    Await ApplyConnectionChange()
                    Return
                End If

                ' Connect
                Await ConnectToDevice()

                ' Load all settings after connecting (the ESP may just have been plugged in)
                If _isConnected Then
                    Await Task.Delay(SIDETONE_MIN_HZ_SOLO)
                    Await RefreshAllSettings()
                End If
            End If
        Catch ex As Exception
            AppendLog($"Connection error: {ex.Message}")
        End Try
    End Sub

    Private Async Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        Try
            If _isConnected Then
                Await RefreshAllSettings()
            Else
                ' When disconnected, Refresh only rebuilds the port list because there is no
                ' device to query.
                RefreshComPortList()
            End If
        Catch ex As Exception
            AppendLog($"Refresh error: {ex.Message}")
        End Try
    End Sub

    Private Async Sub btnWifiScan_Click(sender As Object, e As EventArgs) Handles btnWifiScan.Click
        ' Wi-Fi requires the radio off; a paused radio cannot scan.
        If _bluetoothRadioActive Then
            lblWifiStatus.Text = "WiFi: paused - switch Bluetooth off and restart into WiFi before scanning"
            Exit Sub
        End If
        Try
            ' Stays disabled until the scan flag is cleared or the 15 s timeout below runs out.
            btnWifiScan.Enabled = False
            lvWifiScan.Items.Clear()
            lvWifiScan.Focus()
            _wifiScanInProgress = True

            ' 2026-07-25: the ESP now always starts with WiFi OFF. For a scan the WiFi therefore
            ' gets turned ON automatically first. The toggle is its own "WiFi on/off" state (not a
            ' connection change), so this does not rewire the Apply button.
            If swWifiOnOff.Checked = False Then
                ' The loop below then ends only on a confirmation that arrives after this command.
                _wifiEnabled = False                                  ' re-arm the ON confirmation
                Await SendCommand("WIFI:ON", True)
                ' Wait for the ENABLED broadcast (up to about 0.9 s, in 30 ms steps).
                For PollCount As Integer = 0 To 29
                    If _wifiEnabled Then Exit For
                    Await Task.Delay(30)
                Next
                ' Without a confirmation the scan still gets tried at least.
                If Not _wifiEnabled Then AppendLog("WiFi enable confirmation not received — scanning anyway.")
            End If

            Await SendCommand("WIFI:SCAN", True)

            ' The device sends results asynchronously
            ScheduleWifiStatusRefresh(False)

            ' Timeout: if no result within 15 seconds, re-enable button
            Await Task.Delay(15000)
            ' Only the flag decides. If it was already cleared, the button is left as it is.
            If _wifiScanInProgress Then
                _wifiScanInProgress = False
                btnWifiScan.Enabled = True
                AppendLog("WiFi scan timed out — no response from device.")
            End If
        Catch ex As Exception
            AppendLog($"Scan error: {ex.Message}")
            _wifiScanInProgress = False
            btnWifiScan.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Reads every field before the first Await, so edits made while commands are being sent do not
    ''' change what goes out.
    ''' </summary>
    Private Async Sub btnWifiApply_Click(sender As Object, e As EventArgs) Handles btnWifiApply.Click
        Try
            Dim ssid As String = cmbWifiSsid.Text
            Dim Password As String = txtWifiPassword.Text
            Dim UseDhcp As Boolean = swWifiDhcp.Checked
            Dim Ip As String = txtWifiIp.Text
            Dim Mask As String = txtWifiMask.Text
            Dim Gateway As String = txtWifiGw.Text
            Dim Dns As String = txtWifiDns.Text

            ' Send SSID
            If Not String.IsNullOrEmpty(ssid) Then
                Await SendCommand($"WIFI:SSID:{ssid}", True)
                ' Short pause so the device can process the command before the next one.
                _wifiSsidUserPicked = False
                Await Task.Delay(30)
            End If

            ' Send password
            If Not String.IsNullOrEmpty(Password) Then
                Await SendCommand($"WIFI:PASS:{Password}", True)
                Await Task.Delay(30)
            End If

            ' DHCP or static
            If UseDhcp Then
                Await SendCommand("WIFI:DHCP", True)
            ElseIf Not String.IsNullOrEmpty(Ip) Then
                Await SendCommand($"WIFI:STATIC:{Ip},{Mask},{Gateway},{Dns}", True)
            End If

            ' Save only while no box session is active; otherwise the user has to apply again later.
            If Not ClassQsoOwnTxKeyer.AnyBoxSessionActive Then
                ' Same 30 ms gap as between the earlier commands, so SAVE follows the last
                ' setting.
                Await Task.Delay(30)
                Await SendCommand("WIFI:SAVE", True)
            Else
                AppendLog("WiFi settings sent but not saved yet: close the QSO Trainer / DX Arena and click Apply again.")
            End If

            ScheduleWifiStatusRefresh(False)
        Catch ex As Exception
            AppendLog($"WiFi apply error: {ex.Message}")
        End Try
    End Sub

    Private Async Sub btnWifiConnect_Click(sender As Object, e As EventArgs) Handles btnWifiConnect.Click
        Try
            Await SendCommand("WIFI:CONNECT", True)
            ScheduleWifiStatusRefresh(True)
        Catch ex As Exception
            AppendLog($"WiFi connect error: {ex.Message}")
        End Try
    End Sub

#End Region

End Class
End Namespace
