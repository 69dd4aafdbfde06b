' Turns this form's button clicks and switch changes into text commands for the connected device,
' sent through SendCommand, and reports any failure through AppendLog so the exception does not
' leave the handler. The switch handlers send nothing while _suppressUiEvents is set or
' _isConnected is false. The PTT apply handler sends its values in a fixed order with short pauses
' between them.
Option Strict On
Option Explicit On

Imports System.IO.Ports
Imports System.Threading.Tasks
Imports System.Net.Sockets

Namespace CW1
Partial Public Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase


#Region "Form Lifecycle - Events"

    Private Async Sub btnKeyerReset_Click(sender As Object, e As EventArgs) Handles btnKeyerReset.Click
        Try
            Await SendCommand("KEYER:RESET", True)
            ' Waits half a second after the reset before RefreshAllSettings reloads the form's
            ' values from the device.
            Await Task.Delay(500)
            Await RefreshAllSettings()
        Catch ex As Exception
            AppendLog("Keyer reset error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub btnAnnounce_Click(sender As Object, e As EventArgs) Handles btnAnnounce.Click
        If Not _isConnected Then Return
        ' Text that is empty or only whitespace sends nothing; for example, " CQ " becomes the
        ' command "ANNOUNCE:CQ".
        Dim msg As String = txtAnnounce.Text.Trim()
        If String.IsNullOrEmpty(msg) Then Return
        Try
            Await SendCommand($"ANNOUNCE:{msg}", True)
            AppendLog($"Announce sent: {msg}")
        Catch ex As Exception
            AppendLog("Announce error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub swKeyout_CheckedChanged(sender As Object, e As EventArgs) Handles swKeyout.CheckedChanged
        If _suppressUiEvents OrElse Not _isConnected Then Return
        Try
            Await SendCommand(If(swKeyout.Checked, "KEYOUT:ON", "KEYOUT:OFF"), True)
        Catch ex As Exception
            AppendLog("Keyout toggle error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub swPtt_CheckedChanged(sender As Object, e As EventArgs) Handles swPtt.CheckedChanged
        If _suppressUiEvents OrElse Not _isConnected Then Return
        Try
            Await SendCommand(If(swPtt.Checked, "PTT:ON", "PTT:OFF"), True)
        Catch ex As Exception
            AppendLog("PTT toggle error: " & ex.Message)
        End Try
    End Sub

    #End Region

    #Region "PTT Settings (Delay, Lead, 1st Extension)"

    Private Async Sub btnPttDelayLeadApply_Click(sender As Object, e As EventArgs) Handles btnPttDelayLeadApply.Click
        If _isConnected = False Then Return
        Try
            ' CInt rounds each Decimal to the nearest integer, with halves going to the even
            ' value.
            Dim dly As Integer = CInt(nudPttDelay.Value)
            Dim lead As Integer = CInt(nudPttLead.Value)
            Dim ext1st As Integer = CInt(nud1stExtension.Value)
            ' Delay and lead are sent only when HasPttOutput is true, each followed by a 30 ms
            ' pause; the first-extension value is always sent.
            If HasPttOutput = True Then
            Await SendCommand($"PTT:DELAY:{dly}", True)
            Await Task.Delay(30)
            Await SendCommand($"PTT:LEAD:{lead}", True)
            Await Task.Delay(30)
            End If
            Await SendCommand($"KEYER:1STEXT:{ext1st}", True)
        Catch ex As Exception
            AppendLog("PTT delay/lead/1st ext apply error: " & ex.Message)
        End Try
    End Sub


#End Region


End Class
End Namespace
