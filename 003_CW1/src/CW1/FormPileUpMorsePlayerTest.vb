Imports System.Reflection

Namespace CW1
''' <summary>
''' PileUp Sound Config: sets up how a pile-up station sounds (speed, tone, fist, chirp, clicks,
''' hum, noise, fading, QSB, flutter, receiver filter) and plays a text with it.
''' </summary>
Partial Public Class FormPileUpMorsePlayerTest

    ''' <summary>The settings offered: the parameter's property, its label and its range.</summary>
    Private Shared ReadOnly Settings As (Name As String, Label As String, Min As Decimal, Max As Decimal, Places As Integer)() = {
        ("Wpm", "Speed (WPM)", 5, 60, 0), ("Frequency", "Tone (Hz)", 300, 1200, 0), ("Amplitude", "Level", 0, 1, 2),
        ("VariationPercent", "Fist wander (%)", 0, 50, 0), ("DotDashRatio", "Dash : dot (bug: above 3)", 2, 6, 1),
        ("ChirpShiftHz", "Chirp shift (Hz)", 0, 200, 0), ("ChirpDurationPercent", "Chirp length (% of a dot)", 0, 300, 0),
        ("KeyClickPercent", "Key clicks (%)", 0, 100, 0), ("HumPercent", "Hum (%)", 0, 100, 0),
        ("AddNoisePercent", "Noise (%)", 0, 100, 0), ("FadingPercent", "Fading depth (%)", 0, 100, 0),
        ("FadingFrequencyHz", "Fading rate (Hz)", 0, 5, 2), ("Qsb2Percent", "QSB (%)", 0, 100, 0),
        ("Flutter2Percent", "Flutter (%)", 0, 100, 0), ("RxFilterBandwidthHz", "RX filter (Hz)", 100, 3000, 0)}

    Private ReadOnly _player As New ClassPileUpMorsePlayer()
    Private ReadOnly _parameter As New ClassPileUpParameter()

    Public Sub New()
        InitializeComponent()
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            Dim chromeBar As New ClassRemoteControlV2ChromeBar With {
                .Location = New Point(0, 0),
                .Size = New Size(ClientSize.Width, 40),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
                .BrandText = "PILEUP SOUND CONFIG"
            }
            Controls.Add(chromeBar)
            chromeBar.BringToFront()
        End If
        For Each setting In Settings
            Dim prop = GetType(ClassPileUpParameter).GetProperty(setting.Name)
            Dim box As New NumericUpDown With {.Minimum = setting.Min, .Maximum = setting.Max, .DecimalPlaces = setting.Places,
                .Increment = If(setting.Places = 0, 1D, 0.05D), .Width = 100}
            box.Value = Math.Max(setting.Min, Math.Min(setting.Max, Convert.ToDecimal(prop.GetValue(_parameter))))
            AddHandler box.ValueChanged, Sub() prop.SetValue(_parameter, Convert.ChangeType(box.Value, prop.PropertyType))
            TblParameters.Controls.Add(New Label With {.Text = setting.Label, .AutoSize = True, .Anchor = AnchorStyles.Left})
            TblParameters.Controls.Add(box)
        Next
    End Sub

    Private Async Sub BtnPlay_Click(sender As Object, e As EventArgs) Handles BtnPlay.Click
        BtnPlay.Enabled = False
        Try
            Await _player.PlayTextAsync(TxtText.Text, _parameter, Nothing, Threading.CancellationToken.None)
        Catch ex As Exception
            MessageBox.Show(Me, "Playback failed: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            If Not IsDisposed Then BtnPlay.Enabled = True
        End Try
    End Sub

    Private Sub BtnStop_Click(sender As Object, e As EventArgs) Handles BtnStop.Click
        _player.StopPlayback()
    End Sub

    Private Sub FormPileUpMorsePlayerTest_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        _player.StopPlayback()
    End Sub
End Class
End Namespace
