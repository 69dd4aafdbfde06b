' Pushes the keyer settings shown on this form to the connected box as a fixed series of text
' commands. The click handler first copies every control value into locals, then awaits
' SendCommand for each setting in turn with a 30 ms pause after each one. Some values are checked
' or skipped before sending. The handler ends with a save command, but only when no box session is
' active. The _keyerApplyInProgress flag is raised for the whole sequence.
Imports System.Windows.Forms
Imports System.Threading.Channels
Imports System.Net.Sockets
Imports System.Text.Json
Namespace CW1
Partial Public Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

    Private Async Sub btnKeyerApply_Click(sender As Object, e As EventArgs) Handles btnKeyerApply.Click
        ' The flag is set before any command goes out, and the Finally block clears it even if a
        ' send throws partway through.
        _keyerApplyInProgress = True
        Try
            ' A SelectedIndex of -1 (nothing selected) gives 0, which fails the 1 to 4 check
            ' below, so no paddle command is sent. Index 2 gives paddle 3.
            Dim paddleNr = cmbPaddle.SelectedIndex + 1   ' 1-based
            ' Only index 1 maps to "R". Any other index, including -1, falls back to "L".
            Dim orientVal = If(cmbOrient.SelectedIndex = 1, "R", "L")
            Dim wpm As Integer = Convert.ToInt32(nudWpm.Value)
            Dim swDot As Integer = Convert.ToInt32(nudSwitchpoint.Value)
            Dim swDash As Integer = Convert.ToInt32(nudSwitchpointDash.Value)
            Dim isFarnsworthOn As Boolean = swFarnsworth.Checked
            Dim farnsworth As Integer = Convert.ToInt32(nudFarnsworth.Value)
            Dim weight As Integer = Convert.ToInt32(nudWeight.Value)
            Dim ratio As Integer = Convert.ToInt32(nudRatio.Value)
            Dim isPauseMemoryOn As Boolean = swPauseMemory.Checked
            Dim compressionMs As Integer = Convert.ToInt32(nudComp.Value)
            Dim isWatchdogOn As Boolean = swWatchdog.Checked
            Dim watchdogSec As Integer = Convert.ToInt32(nudWatchdog.Value)
            ' When no priority is selected, "LAST" is sent.
            Dim priorityVal As String = If(cmbUltiPriority.SelectedItem IsNot Nothing, cmbUltiPriority.SelectedItem.ToString(), "LAST")
            Dim isCwActiveHigh As Boolean = swCwPolarity.Checked
            Dim isPttActiveHigh As Boolean = swPttPolarity.Checked
            ' All values are captured before the first Await. Edits the user makes while the sends
            ' are in flight therefore do not change what this run sends.
            Dim activeHighOnly As Boolean = OutputsActiveHighOnly
            Dim isAutospaceOn As Boolean = swAutospace.Checked

            ' ── Paddle ──────────────────────────────────────────────────────────
            If paddleNr >= 1 AndAlso paddleNr <= 4 Then
                Await SendCommand($"KEYER:PADDLE:{paddleNr}", True)
                ' Each setting command is followed by the same 30 ms pause. The final save is the
                ' only command without one.
                Await Task.Delay(30)
            End If

            ' ── Orientation ─────────────────────────────────────────────────────
            Await SendCommand($"KEYER:ORIENT:{orientVal}", True)
            Await Task.Delay(30)

            ' ── WPM ─────────────────────────────────────────────────────────────
            Await SendCommand($"KEYER:WPM:{wpm}", True)
            Await Task.Delay(30)

            ' ── Switchpoint Dot ──────────────────────────────────────────────────
            Await SendCommand($"KEYER:SWITCHPOINT:DOT:{swDot}", True)
            Await Task.Delay(30)

            ' ── Switchpoint Dash ──────────────────────────────────────────────────
            Await SendCommand($"KEYER:SWITCHPOINT:DASH:{swDash}", True)
            Await Task.Delay(30)

            ' ── Pause memory ────────────────────────────────────────────────────
            Await SendCommand(If(isPauseMemoryOn, "KEYER:PAUSEMEMORY:ON", "KEYER:PAUSEMEMORY:OFF"), True)
            Await Task.Delay(30)

            ' ── Farnsworth ──────────────────────────────────────────────────────
            If isFarnsworthOn Then
                ' A Farnsworth value equal to or above WPM is refused and Farnsworth is switched
                ' off instead. With WPM 20, a value of 20 logs the message and sends OFF, while 15
                ' sends "KEYER:FARNSWORTH:15".
                If farnsworth >= wpm Then
                    AppendLog($"Farnsworth ({farnsworth}) must be lower than WPM ({wpm}) - not applied.")
                    Await SendCommand("KEYER:FARNSWORTH:OFF", True)
                Else
                    Await SendCommand($"KEYER:FARNSWORTH:{farnsworth}", True)
                End If
            Else
                Await SendCommand("KEYER:FARNSWORTH:OFF", True)
            End If
            Await Task.Delay(30)

            ' ── Weight ──────────────────────────────────────────────────────────
            Await SendCommand($"KEYER:WEIGHT:{weight}", True)
            Await Task.Delay(30)

            ' ── Ratio ───────────────────────────────────────────────────────────
            Await SendCommand($"KEYER:RATIO:{ratio}", True)
            Await Task.Delay(30)

            ' ── Compensation ────────────────────────────────────────────────────
            Await SendCommand($"KEYER:COMP:{compressionMs}", True)
            Await Task.Delay(30)

            ' ── Watchdog ────────────────────────────────────────────────────────
            If isWatchdogOn Then
                ' Enabling takes two commands: ON first, then the timeout in seconds after its own
                ' pause.
                Await SendCommand("KEYER:WATCHDOG:ON", True)
                Await Task.Delay(30)
                Await SendCommand($"KEYER:WATCHDOG:{watchdogSec}", True)
            Else
                Await SendCommand("KEYER:WATCHDOG:OFF", True)
            End If
            Await Task.Delay(30)

            ' ── Keying priority ──────────────────────────────────────────────────
            Await SendCommand($"KEYER:PRIORITY:{priorityVal}", True)
            Await Task.Delay(30)

            ' ── Output polarity: not sent to boxes whose outputs are active-high only.
            If activeHighOnly Then
                AppendLog("Output polarity not sent: this box's KEY/PTT outputs are active-high only.")
            Else
                Dim swPolarityVal = If(isCwActiveHigh, "KEYER:OUTPUT:ACTIVEHIGH", "KEYER:OUTPUT:ACTIVELOW")
                Await SendCommand(swPolarityVal, True)
                Await Task.Delay(30)
                Dim pttPolarityVal = If(isPttActiveHigh, "PTT:OUTPUT:ACTIVEHIGH", "PTT:OUTPUT:ACTIVELOW")
                Await SendCommand(pttPolarityVal, True)
                Await Task.Delay(30)
            End If

            ' ── Autospace ───────────────────────────────────────────────────────
            Dim autospaceVal As String = If(isAutospaceOn, "KEYER:AUTOSPACE:ON", "KEYER:AUTOSPACE:OFF")
            Await SendCommand(autospaceVal, True)
            Await Task.Delay(30)

            ' ── Auto-save config so settings survive a power cycle ───────────────
            ' Skipped while a box session is active.
            If Not ClassQsoOwnTxKeyer.AnyBoxSessionActive Then
                Await SendCommand("SAVE:NOW", True)
            End If
        Catch ex As Exception
            ' Any exception stops the remaining commands. Commands already sent are not rolled
            ' back, and only the message is logged.
            AppendLog("Keyer apply error: " & ex.Message)
        Finally
            _keyerApplyInProgress = False
        End Try
    End Sub

End Class
End Namespace
