' Sends text commands to a connected device from macro, manual-send and audio key controls, and
' runs two timed background checks. The macro slot 3 and 4 handlers do nothing unless
' S3MacroSlots34Available is set. The BLE check waits four seconds and then reports missing
' firmware support. The audio key poll timer sends SHOW, and STATS when reported, only while the
' audio tab is showing. Every send failure is written to the log instead of being raised.
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.IO.Ports

Namespace CW1
Partial Public Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase
    Private Async Sub btnMacro3Clear_Click(sender As Object, e As EventArgs) Handles btnMacro3Clear.Click
        ' When slots 3 and 4 are unavailable the handler exits silently and no command is sent.
        If Not S3MacroSlots34Available Then Exit Sub
        Try
            Await SendCommand("MACRO:CLEAR:3", True)
        Catch ex As Exception
            AppendLog("Macro 3 clear error: " & ex.Message)
        End Try
    End Sub
    Private Async Sub btnMacro4Set_Click(sender As Object, e As EventArgs) Handles btnMacro4Set.Click
        If Not S3MacroSlots34Available Then Exit Sub
        Try
            ' The box text is appended unchanged, so an empty box sends "MACRO:SET:4:".
            Await SendCommand($"MACRO:SET:4:{txtMacro4.Text}", True)
        Catch ex As Exception
            AppendLog("Macro 4 set error: " & ex.Message)
        End Try
    End Sub
    Private Async Sub btnMacro4Clear_Click(sender As Object, e As EventArgs) Handles btnMacro4Clear.Click
        If Not S3MacroSlots34Available Then Exit Sub
        Try
            Await SendCommand("MACRO:CLEAR:4", True)
        Catch ex As Exception
            AppendLog("Macro 4 clear error: " & ex.Message)
        End Try
    End Sub
    Private Async Sub btnLogSend_Click(sender As Object, e As EventArgs) Handles btnLogSend.Click
        Dim t = txtLogInput.Text
        If String.IsNullOrEmpty(t) Then Exit Sub
        ' The box is cleared before the await, so text that fails to send is not restored.
        txtLogInput.Text = ""
        Try
            Await SendCommand(t, True)
        Catch ex As Exception
            AppendLog("Send error: " & ex.Message)
        End Try
    End Sub
    Private Async Sub StartBleFeatureCheck()
        ' Each call bumps the generation, so an older call waking after its delay sees a newer
        ' value and does nothing.
        _bleCheckGeneration += 1
        Dim myGen As Integer = _bleCheckGeneration
        If Not _bleReported Then lblBleStatus.Text = "BLE: reading..."
        Await Task.Delay(4000)
        ' The timeout message is shown only while still connected and only if no BLE report
        ' arrived during the wait.
        If myGen = _bleCheckGeneration AndAlso Not Me.IsDisposed AndAlso _isConnected AndAlso Not _bleReported Then
            lblBleStatus.Text = "BLE: not reported by this firmware - 1.62 or newer required"
            UpdateBleUiState()
        End If
    End Sub
    Private Async Sub AudioKeyPollTimer_Tick(sender As Object, e As EventArgs)
        If Not _isConnected OrElse Not _audioKeyReported OrElse Not swAudioKey.Checked OrElse _boxRestartPending OrElse Not Me.Visible OrElse Not Object.ReferenceEquals(tabMain.SelectedTab, tabAudio) Then Exit Sub
        ' The cap is checked once per tick, but each send increments the counter, so a tick
        ' starting at 3 can reach 5.
        If System.Threading.Volatile.Read(_audioKeyPollsPending) >= 4 Then Exit Sub
        Try
            System.Threading.Interlocked.Increment(_audioKeyPollsPending)
            Await SendCommand("AUDIOKEY:SHOW", False)
            If _audioKeyStatsReported Then
                System.Threading.Interlocked.Increment(_audioKeyPollsPending)
                Await SendCommand("AUDIOKEY:STATS", False)
            End If
        Catch ex As Exception
            AppendLog("Audio key poll error: " & ex.Message)
        End Try
    End Sub
    Private Async Sub swAudioKey_CheckedChanged(sender As Object, e As EventArgs) Handles swAudioKey.CheckedChanged
        ' This lets Checked be set from code without echoing a command to the device.
        If _suppressUiEvents OrElse Not _isConnected Then Exit Sub
        Try
            Await SendCommand(If(swAudioKey.Checked, "AUDIOKEY:ON", "AUDIOKEY:OFF"), True)
        Catch ex As Exception
            AppendLog("Audio key toggle error: " & ex.Message)
        End Try
    End Sub
End Class
End Namespace
