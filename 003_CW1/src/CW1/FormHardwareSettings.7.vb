' Runs a timed transmit cycle on the connected hardware. The apply handler sends the delay, lead
' and first-extension settings, switches PTT on if it was off, enables transmit and starts a
' timer. The timer tick or the RX button then calls ReleaseXmit, which disables transmit and puts
' the PTT switch back to the state saved before transmitting. _suppressUiEvents is held around
' programmatic switch changes so handlers that check it send no duplicate command.
Namespace CW1
Partial Public Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

    Private Async Sub btnPttApply_Click(sender As Object, e As EventArgs) Handles btnPttApply.Click
        If Not _isConnected Then Return
        Try
            Dim delay = Convert.ToInt32(nudPttDelay.Value)
            Dim lead = Convert.ToInt32(nudPttLead.Value)
            Dim ext = Convert.ToInt32(nud1stExtension.Value)
            Dim duration = Convert.ToInt32(nudPttDuration.Value)
            Dim isPttOn = swPtt.Checked

            ' The prior PTT state is saved only while no cycle is running, so pressing apply again
            ' does not record the forced-on state as the one to restore.
            If Not _xmitTimer.Enabled Then _pttStateBeforeXmit = isPttOn
            Await SendCommand($"PTT:DELAY:{delay}", True)
            Await Task.Delay(30)
            Await SendCommand($"PTT:LEAD:{lead}", True)
            Await Task.Delay(30)
            Await SendCommand($"KEYER:1STEXT:{ext}", True)
            Await Task.Delay(30)

            If Not isPttOn Then
                ' The flag is raised only while the switch is set in code, because PTT:ON is sent
                ' explicitly just below.
                _suppressUiEvents = True
                swPtt.Checked = True
                _suppressUiEvents = False
                Await SendCommand("PTT:ON", True)
                Await Task.Delay(30)
            End If

            Await SendCommand("PTT:SET:ON", True)

            ' The interval is duration times AUDIO_KEY_POLL_MS, while the log reports duration in
            ' seconds.
            _xmitTimer.Interval = duration * AUDIO_KEY_POLL_MS
            _xmitTimer.Start()
            AppendLog($"XMIT active — auto-RX in {duration}s")
        Catch ex As Exception
            AppendLog("XMIT error: " & ex.Message)
        End Try
    End Sub
    Private Async Sub btnPttRx_Click(sender As Object, e As EventArgs) Handles btnPttRx.Click
        Try
            Await ReleaseXmit()
        Catch ex As Exception
            AppendLog("RX error: " & ex.Message)
        End Try
    End Sub
    Private Async Sub XmitTimer_Tick(sender As Object, e As EventArgs)
        Try
            Await ReleaseXmit()
        Catch ex As Exception
            AppendLog("XMIT timer error: " & ex.Message)
        End Try
    End Sub
    Private Async Function ReleaseXmit() As Task
        ' The timer is stopped before the connection check, so a disconnected release still
        ' cancels the pending tick.
        _xmitTimer.Stop()
        If Not _isConnected Then Return
        Await SendCommand("PTT:SET:OFF", True)
        ' Example: PTT was off before apply, so it was forced on, and here it is switched back off
        ' with PTT:OFF sent.
        If swPtt.Checked <> _pttStateBeforeXmit Then
            Await Task.Delay(30)
            _suppressUiEvents = True
            swPtt.Checked = _pttStateBeforeXmit
            _suppressUiEvents = False
            Await SendCommand(If(_pttStateBeforeXmit, "PTT:ON", "PTT:OFF"), True)
        End If
        AppendLog("RX — PTT released")
    End Function
    Private Async Sub swFootswitch_CheckedChanged(sender As Object, e As EventArgs) Handles swFootswitch.CheckedChanged
        ' Programmatic switch changes and a disconnected state send nothing.
        If _suppressUiEvents OrElse Not _isConnected Then Return
        Try
            Await SendCommand(FootswitchCommand(swFootswitch.Checked), True)
        Catch ex As Exception
            AppendLog("Footswitch toggle error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub btnTune_Click(sender As Object, e As EventArgs) Handles btnTune.Click
        Try
            Await SendCommand($"TUNE:{Convert.ToInt32(nudTuneDuration.Value)}", True)
        Catch ex As Exception
            AppendLog("Tune error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub btnTuneOff_Click(sender As Object, e As EventArgs) Handles btnTuneOff.Click
        Try
            Await SendCommand("TUNE:OFF", True)
        Catch ex As Exception
            AppendLog("Tune off error: " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
