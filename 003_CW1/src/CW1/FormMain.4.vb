' Small holder classes each capture a value plus a reference to the main window, so that a
' WinForms event handler or a later call can act on that saved state. One shows release notes in a
' modal read-only dialog. One confirms a firmware update, then opens the browser and ends the
' application. The others dismiss a battery notice, apply a hardware strip setting, or clear a
' card highlight when a form closes.
Imports System.IO.Ports
Imports System.Net.Http
Imports System.Text.Json
Imports Newtonsoft.Json.Linq
Imports NAudio.Dsp
Imports NAudio.Wave
Imports Concentus
Imports Concentus.Enums
Imports Concentus.Structs

Namespace CW1
Partial Public Class FormMain
    Inherits ClassRemoteControlV2FormBase

    Friend NotInheritable Class ReleaseNotesDisplay
        Public ReleaseNotes As String
        Public Owner As FormMain.MainWindowContext

        Friend Sub OnReleaseNotesLinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
            ShowReleaseNotes()
        End Sub

        Friend Sub ShowReleaseNotes()
            ' Each call builds a new dialog, so notes changed between calls show their latest
            ' text.
            Dim notesDialog As New Form With {
                 .Text = "Release Notes",
                 .Size = New Size(520, 400),
                 .MinimumSize = New Size(400, 260),
                 .StartPosition = FormStartPosition.CenterParent,
                 .FormBorderStyle = FormBorderStyle.Sizable,
                 .MaximizeBox = True,
                 .MinimizeBox = False
            }
            Dim notesBox As New RichTextBox With {
                 .Dock = DockStyle.Fill,
                 .ReadOnly = True,
                 .DetectUrls = True,
                 .ScrollBars = RichTextBoxScrollBars.Vertical,
                 .Font = New Font("Segoe UI", 10),
                 .Text = ReleaseNotes,
                 .BorderStyle = BorderStyle.None,
                 .BackColor = ClassRemoteControlV2Theme.ReadoutWell,
                 .ForeColor = ClassRemoteControlV2Theme.ButtonText
            }
            ' Links found in the notes open through the shell, so the system's default handler
            ' opens each URL.
            AddHandler notesBox.LinkClicked, Sub(s, le) Process.Start(New ProcessStartInfo(le.LinkText) With {.UseShellExecute = True})
            notesDialog.Controls.Add(notesBox)
            notesDialog.ShowDialog(Owner.Owner)
            ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here
            ' after the modal loop returns.
            notesDialog.Dispose()
        End Sub
    End Class

    Friend NotInheritable Class FirmwareUpdatePrompt
        Public BrowserUrl As String
        Public Owner As FormMain.MainWindowContext

        Friend Sub OnFirmwareLinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
            ConfirmAndOpenBrowser()
        End Sub

        Friend Sub ConfirmAndOpenBrowser()
            ' Only OK opens the URL and exits the application, in that order. Cancel or closing
            ' the box leaves the app running and unchanged.
            If MessageBox.Show(Owner.Owner,
                               $"This will close the application and open your web browser at:{Environment.NewLine}{Environment.NewLine}" &
                               $"{BrowserUrl}{Environment.NewLine}{Environment.NewLine}" &
                               "Please note: Firefox and Safari are not supported for firmware flashing — use Chrome or Edge.",
                               "Firmware Update",
                               MessageBoxButtons.OKCancel,
                               MessageBoxIcon.Information) = DialogResult.OK Then
                Process.Start(New ProcessStartInfo(BrowserUrl) With {.UseShellExecute = True})
                Application.Exit()
            End If
        End Sub
    End Class

    Friend NotInheritable Class BatteryNoticeHandler
        Public BatteryNoticeText As String
        Public Owner As FormMain

        Friend Sub OnDismissBatteryNotice(sender As Object, e As EventArgs)
            DismissBatteryNotice()
        End Sub

        Friend Sub DismissBatteryNotice()
            ' This acts only while the notice on screen is the text this handler captured. If "Low
            ' battery" is shown and captured, it is recorded as dismissed and the shown text is
            ' cleared to "". If a newer notice has replaced it, nothing changes.
            If Owner._batteryNoticeShown = BatteryNoticeText Then
                Owner._batteryNoticeDismissed = BatteryNoticeText
                Owner._batteryNoticeShown = ""
            End If
        End Sub
    End Class

    Friend NotInheritable Class HardwareStripUpdater
        Public ShowStrip As Boolean
        Public Owner As FormMain

        Friend Sub ApplyHardwareStrip()
            ' Passes on the flag captured when this updater was created, not a value read at call
            ' time.
            Owner.UpdateHardwareNotificationStrip(ShowStrip)
        End Sub
    End Class

    Friend NotInheritable Class CardHighlightReset
        Public Button As ClassRemoteControlV2RigButton
        Public CardId As String
        Public Owner As FormMain

        Private Function MatchesRigButton(ByVal pItem As ValueTuple(Of FormMain.MenuItemDefinition, ClassRemoteControlV2RigButton)) As Boolean
            ' Compares by reference, so only this exact button instance matches.
            Return pItem.Item2 Is Button
        End Function

        Friend Sub OnFormClosed(sender As Object, e As FormClosedEventArgs)
            ClearCardHighlight()
        End Sub

        Friend Sub ClearCardHighlight()
            ' Turns off the highlight for the captured card id once the related form has closed.
            Owner.SetCardHighlight(CardId, False)
        End Sub
    End Class

End Class
End Namespace
