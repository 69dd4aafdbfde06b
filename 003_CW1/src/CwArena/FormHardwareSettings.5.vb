' Handlers for the WiFi page send text commands to the connected device and then schedule
' follow-up WIFI:SHOW status queries. ScheduleWifiStatusRefresh runs fire-and-forget, and a shared
' generation counter lets only the newest scheduled refresh keep querying. When a connection is
' expected, it polls up to three times until _wifiLastStatus reads CONNECTED or WiFi is disabled;
' otherwise it queries once. Switch handlers ignore changes while _suppressUiEvents is set or no
' device is connected, and every handler logs errors instead of throwing.
Imports System.Collections.Concurrent
Imports System.Management
Imports System.IO.Ports
Imports System.Threading.Channels
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.Threading
Imports QRCoder
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports Newtonsoft.Json

Namespace CW1
Partial Public Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

    ' ── WiFi control (WiFi page – ESP32) ────────────────────────────────

    Private Async Sub btnWifiDisconnect_Click(sender As Object, e As EventArgs) Handles btnWifiDisconnect.Click
        Try
            ' The refresh does not expect a connection, so exactly one delayed WIFI:SHOW follows.
            Await SendCommand("WIFI:DISCONNECT", True)
            ScheduleWifiStatusRefresh(expectConnect:=False)
        Catch ex As Exception
            AppendLog("WiFi disconnect error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub btnWifiClear_Click(sender As Object, e As EventArgs) Handles btnWifiClear.Click
        Try
            ' Any answer other than Yes leaves the device settings untouched.
            If MessageBox.Show("This will erase SSID, password and static IP settings from the device. Continue?", "Clear WiFi Settings", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
                Return
            End If

            Await SendCommand("WIFI:CLEAR", True)
            Await Task.Delay(SIDETONE_MIN_HZ_SOLO)
            ' The settings are queried right after clearing, and the scheduled refresh queries
            ' them once more later.
            Await SendCommand("WIFI:SHOW", True)
            ScheduleWifiStatusRefresh(expectConnect:=False)
        Catch ex As Exception
            AppendLog("WiFi clear error: " & ex.Message)
        End Try
    End Sub

    ' Schedules delayed refreshes (WIFI:SHOW). The delay lets the ESP32 apply the
    ' operation; expectConnect keeps refreshing until the status is CONNECTED.
    Private Async Sub ScheduleWifiStatusRefresh(expectConnect As Boolean)
        ' Taking a new generation first makes any earlier pending refresh see a mismatch after its
        ' next delay and return.
        Dim generation = Interlocked.Increment(_wifiRefreshGeneration)

        Try
            Dim maxAttempts = If(expectConnect, 3, 1)
            For attempt = 1 To maxAttempts
                Await Task.Delay(NETWORK_REFRESH_DELAY_MS)
                ' Form state can change during each await, so a closed form, a dropped link or a
                ' pending box restart cancels the remaining attempts.
                If generation <> _wifiRefreshGeneration OrElse IsDisposed OrElse Not _isConnected OrElse _boxRestartPending Then Return
                AppendLog($"Auto refresh: WIFI:SHOW ({attempt * NETWORK_REFRESH_DELAY_MS \ AUDIO_KEY_POLL_MS} s after the WiFi action)")
                Await SendCommand("WIFI:SHOW", True)

                ' Disconnect, clear and off actions need only a single status query.
                If Not expectConnect Then
                    Exit For
                End If

                Await Task.Delay(500)

                ' The loop stops once the status is CONNECTED or WiFi is off; after three attempts
                ' it ends without further logging.
                If _wifiLastStatus = "CONNECTED" OrElse Not _wifiEnabled Then
                    Exit For
                End If
            Next
        Catch ex As Exception
            AppendLog("WiFi auto refresh error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub swWifiOnOff_CheckedChanged(sender As Object, e As EventArgs) Handles swWifiOnOff.CheckedChanged
        Try
            ' Switch changes made while _suppressUiEvents is set do not send commands to the
            ' device.
            If _suppressUiEvents OrElse Not _isConnected Then
                Return
            End If

            ' The Bluetooth UI is updated before the command is sent, so it follows the new switch
            ' position even if sending fails.
            UpdateBluetoothUiState()

            If swWifiOnOff.Checked Then
                Await SendCommand("WIFI:ON", True)
                ScheduleWifiStatusRefresh(expectConnect:=True)
            Else
                Await SendCommand("WIFI:OFF", True)
                ScheduleWifiStatusRefresh(expectConnect:=False)
            End If
        Catch ex As Exception
            AppendLog("WiFi on/off error: " & ex.Message)
        End Try
    End Sub

    ' Toggle audio sidetone.
    Private Async Sub swSidetone_CheckedChanged(sender As Object, e As EventArgs) Handles swSidetone.CheckedChanged
        Try
            If _suppressUiEvents OrElse Not _isConnected Then
                Return
            End If
            Await SendCommand(If(swSidetone.Checked, "SIDETONE:ON", "SIDETONE:OFF"), True)
        Catch ex As Exception
            AppendLog("Sidetone toggle error: " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
