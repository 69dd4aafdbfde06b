' Handles the button that, once the user confirms, asks the device to clear all Bluetooth LE bonds
' and then reopen advertising, logging any failure instead of raising it.
Namespace CW1
Partial Public Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

    Private Async Sub btnBleBondsClear_Click(sender As Object, e As EventArgs) Handles btnBleBondsClear.Click
        ' Any answer other than Yes, including closing the dialog, exits before any command is
        ' sent.
        If MessageBox.Show("Forget all paired phones and tablets? Each one must pair again (PIN 737373).",
                           "Clear Bluetooth LE bonds", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Exit Sub
        Try
            Await SendCommand("BLE:BONDS:CLEAR", True)
            Await Task.Delay(SIDETONE_MIN_HZ_SOLO)
            Await SendCommand("BLE:SHOW", True) ' reopen advertising so a phone can re-pair now
        Catch ex As Exception
            AppendLog("Bluetooth LE bonds error: " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
