Namespace CW1
''' <summary>
''' CW Lab Decoder: the lab window's input settings (device, gain, band mode, spectrum height and
''' the live line), loaded from and saved to its own settings store.
''' </summary>
Public Class FormCwPileupDecoder
    Inherits ClassRemoteControlV2FormBase

    Private ReadOnly TxtDevice As New TextBox With {.Width = 220}
    Private ReadOnly NudGain As New NumericUpDown With {.Minimum = 1D, .Maximum = 20D, .DecimalPlaces = 1, .Increment = 0.5D, .Width = 70}
    Private ReadOnly CmbBandMode As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 90}
    Private ReadOnly NudSpectrumHeight As New NumericUpDown With {.Minimum = 60D, .Maximum = 600D, .Width = 70}
    Private ReadOnly ChkLiveLine As New CheckBox With {.Text = "Live line", .AutoSize = True}
    Private ReadOnly _settings As CwPileupDecoderSettings

    Public Sub New()
        Text = "CW Lab Decoder"
        ClientSize = New Size(640, 140)
        BackColor = ClassRemoteControlV2Theme.Surface
        Padding = New Padding(8, 44, 8, 8)
        CmbBandMode.Items.AddRange({"Auto", "Narrow", "Wide"})
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        For Each pair In {("Input", CType(TxtDevice, Control)), ("Gain", NudGain), ("Band", CmbBandMode), ("Spectrum", NudSpectrumHeight)}
            bar.Controls.Add(New Label With {.Text = pair.Item1, .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)})
            bar.Controls.Add(pair.Item2)
        Next
        bar.Controls.Add(ChkLiveLine)
        Controls.Add(bar)
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            Dim chromeBar As New ClassRemoteControlV2ChromeBar With {
                .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "CW LAB DECODER"}
            Controls.Add(chromeBar)
            chromeBar.BringToFront()
        End If
        _settings = ClassCwPileupDecoderSettingsStore.LoadSettings()
        TxtDevice.Text = _settings.DeviceName
        NudGain.Value = CDec(_settings.InputGain)
        CmbBandMode.SelectedItem = If(CmbBandMode.Items.Contains(_settings.BandMode), _settings.BandMode, "Auto")
        NudSpectrumHeight.Value = Math.Max(NudSpectrumHeight.Minimum, Math.Min(NudSpectrumHeight.Maximum, CDec(_settings.SpectrumHeight)))
        ChkLiveLine.Checked = _settings.ShowLiveLine
        AddHandler FormClosing, AddressOf SaveOnClose
    End Sub

    Private Sub SaveOnClose(sender As Object, e As FormClosingEventArgs)
        _settings.DeviceName = TxtDevice.Text.Trim()
        _settings.InputGain = CDbl(NudGain.Value)
        _settings.BandMode = CStr(CmbBandMode.SelectedItem)
        _settings.SpectrumHeight = CInt(NudSpectrumHeight.Value)
        _settings.ShowLiveLine = ChkLiveLine.Checked
        ClassCwPileupDecoderSettingsStore.SaveSettings(_settings)
    End Sub
End Class
End Namespace
