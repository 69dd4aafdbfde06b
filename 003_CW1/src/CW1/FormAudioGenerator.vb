Namespace CW1
''' <summary>CW Audio Generator: plays a typed text as Morse at the chosen speed, tone and volume.</summary>
Partial Public Class FormAudioGenerator

    Private ReadOnly _player As New ClassMorsePlayer()

    Public Sub New()
        InitializeComponent()
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            Dim chromeBar As New ClassRemoteControlV2ChromeBar With {
                .Location = New Point(0, 0),
                .Size = New Size(ClientSize.Width, 40),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
                .BrandText = "CW AUDIO GENERATOR"
            }
            Controls.Add(chromeBar)
            chromeBar.BringToFront()
        End If
    End Sub

    Private Async Sub BtnPlay_Click(sender As Object, e As EventArgs) Handles BtnPlay.Click
        _player.Frequency = CDbl(NudTone.Value)
        _player.Volume = CSng(TrkVolume.Value / 100.0)
        BtnPlay.Enabled = False
        Try
            Await _player.PlayTextAsync(TxtText.Text, CInt(NudWpm.Value), -1, False)
        Catch ex As Exception
            MessageBox.Show(Me, "Playback failed: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            If Not IsDisposed Then BtnPlay.Enabled = True
        End Try
    End Sub

    Private Sub BtnStop_Click(sender As Object, e As EventArgs) Handles BtnStop.Click
        _player.StopPlayback()
    End Sub

    Private Sub FormAudioGenerator_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        _player.StopPlayback()
    End Sub
End Class
End Namespace
