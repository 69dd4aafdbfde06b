Namespace CW1
''' <summary>The Settings window's Theme tab: presets, levels, tone and accent, previewed live and kept on OK/Apply.</summary>
Partial Public Class FormSettings

    ''' <summary>The presets in the order of the preset list, with their text, muted, surface and border levels and their description; Custom keeps the sliders.</summary>
    Private Shared ReadOnly ThemePresets() As (Name As String, Text As Integer, Muted As Integer, Surfaces As Integer, Borders As Integer, Description As String) = {
        ("Clear", 45, 30, 4, 10, "Clear moves normal text closer to white and separates cards slightly, without changing status or signal colours."),
        ("Bright", 80, 60, 6, 20, "Bright lifts normal and muted text well towards white and sets cards and borders further apart, for a bright room."),
        ("Classic", 0, 0, 0, 0, "Classic keeps the original dark console: text, cards and borders at their designed shades."),
        ("Soft", 25, 15, 2, 5, "Soft lifts text a little and keeps cards and borders close to the original, for a dim room."),
        ("High Contrast", 100, 100, 12, 50, "High Contrast shows all text at full brightness, with strongly separated cards and borders."),
        ("Custom", -1, -1, -1, -1, "Custom keeps the levels set with the sliders below.")}

    ''' <summary>The profile that the Theme tab's controls describe.</summary>
    Private Function GetThemeSettingsFromControls() As ClassRemoteControlV2ThemeSettings
        Return New ClassRemoteControlV2ThemeSettings With {
            .Preset = ThemePresets(Math.Max(0, cmbThemePreset.SelectedIndex)).Name,
            .TextVisibility = CInt(sliderThemeText.Value),
            .MutedTextVisibility = CInt(sliderThemeMuted.Value),
            .SurfaceSeparation = CInt(sliderThemeSurfaces.Value),
            .BorderContrast = CInt(sliderThemeBorders.Value),
            .Tone = If(cmbThemeTone.SelectedItem, "Neutral").ToString(),
            .Accent = If(cmbThemeAccent.SelectedItem, "Amber").ToString(),
            .CustomAccentArgb = _customThemeAccentArgb}
    End Function

    ''' <summary>Sets the Theme tab's controls to a profile without previewing each step.</summary>
    Private Sub ShowThemeSettings(settings As ClassRemoteControlV2ThemeSettings)
        _isUpdatingThemeControls = True
        Try
            cmbThemePreset.SelectedIndex = Math.Max(0, Array.FindIndex(ThemePresets, Function(p) p.Name = settings.Preset))
            SetThemeLevel(sliderThemeText, settings.TextVisibility)
            SetThemeLevel(sliderThemeMuted, settings.MutedTextVisibility)
            SetThemeLevel(sliderThemeSurfaces, settings.SurfaceSeparation)
            SetThemeLevel(sliderThemeBorders, settings.BorderContrast)
            cmbThemeTone.SelectedItem = settings.Tone
            cmbThemeAccent.SelectedItem = settings.Accent
            _customThemeAccentArgb = settings.CustomAccentArgb
            pnlThemeAccentSwatch.BackColor = ClassRemoteControlV2Theme.AccentColor
        Finally
            _isUpdatingThemeControls = False
        End Try
    End Sub

    ''' <summary>Sets a level's slider and its % readout.</summary>
    Private Shared Sub SetThemeLevel(slider As ClassRemoteControlV2Slider, value As Integer)
        slider.Value = value
        slider.ValueText = slider.Value & "%"
    End Sub

    ''' <summary>Puts the controls' profile in force for the preview; only OK/Apply save it.</summary>
    Private Sub PreviewTheme()
        If _isLoadingSettings OrElse _isUpdatingThemeControls Then Return
        ClassRemoteControlV2Theme.ApplySettings(GetThemeSettingsFromControls(), False)
        pnlThemeAccentSwatch.BackColor = ClassRemoteControlV2Theme.AccentColor
    End Sub

    ''' <summary>Cancel or closing without saving takes the preview back.</summary>
    Private Sub RestoreSavedThemePreview()
        If _savedThemeSettings IsNot Nothing Then ClassRemoteControlV2Theme.ApplySettings(_savedThemeSettings, False)
    End Sub

    Private Sub cmbThemePreset_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbThemePreset.SelectedIndexChanged
        If cmbThemePreset.SelectedIndex < 0 Then Return
        Dim preset = ThemePresets(cmbThemePreset.SelectedIndex)
        lblThemePresetDescription.Text = preset.Description
        If _isUpdatingThemeControls Then Return
        If preset.Text >= 0 Then
            _isUpdatingThemeControls = True
            SetThemeLevel(sliderThemeText, preset.Text)
            SetThemeLevel(sliderThemeMuted, preset.Muted)
            SetThemeLevel(sliderThemeSurfaces, preset.Surfaces)
            SetThemeLevel(sliderThemeBorders, preset.Borders)
            _isUpdatingThemeControls = False
        End If
        PreviewTheme()
    End Sub

    ''' <summary>Moving a level makes the profile Custom.</summary>
    Private Sub ThemeLevel_ValueChanged(sender As Object, e As EventArgs) Handles sliderThemeText.ValueChanged, sliderThemeMuted.ValueChanged, sliderThemeSurfaces.ValueChanged, sliderThemeBorders.ValueChanged
        If _isUpdatingThemeControls Then Return
        _isUpdatingThemeControls = True
        cmbThemePreset.SelectedIndex = ThemePresets.Length - 1
        _isUpdatingThemeControls = False
        PreviewTheme()
    End Sub

    Private Sub ThemeColour_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbThemeTone.SelectedIndexChanged, cmbThemeAccent.SelectedIndexChanged
        PreviewTheme()
    End Sub

    Private Sub btnThemeAccentCustom_Click(sender As Object, e As EventArgs) Handles btnThemeAccentCustom.Click
        Using picker As New ColorDialog With {.Color = Color.FromArgb(_customThemeAccentArgb), .FullOpen = True}
            If picker.ShowDialog(Me) <> DialogResult.OK Then Return
            _customThemeAccentArgb = picker.Color.ToArgb()
        End Using
        _isUpdatingThemeControls = True
        cmbThemeAccent.SelectedItem = "Custom"
        _isUpdatingThemeControls = False
        PreviewTheme()
    End Sub

    Private Sub btnThemeRecommended_Click(sender As Object, e As EventArgs) Handles btnThemeRecommended.Click
        ShowThemeSettings(New ClassRemoteControlV2ThemeSettings())
        PreviewTheme()
    End Sub

End Class
End Namespace
