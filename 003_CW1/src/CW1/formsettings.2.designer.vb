Namespace CW1
Partial Class FormSettings
    Inherits Global.CW1.ClassRemoteControlV2FormBase

    Friend WithEvents TlpLicense As TableLayoutPanel
    Friend WithEvents LblCodeCaption As Label
    Friend WithEvents PnlCodeEntry As Panel
    Friend WithEvents TxtLicenseCode As TextBox
    Friend WithEvents BtnActivate As ClassRemoteControlV2RigButton
    Friend WithEvents BtnDeactivate As ClassRemoteControlV2RigButton
    Friend WithEvents LblActivateStatus As Label
    Friend WithEvents LblActiveLicensesHeader As Label
    Friend WithEvents FlpActiveLicenses As FlowLayoutPanel
    Friend WithEvents LblMachineIdCaption As Label
    Friend WithEvents TxtMachineId As TextBox
    Friend WithEvents TlpOutput As TableLayoutPanel
    Friend WithEvents PanelButtons As Panel
    Friend WithEvents LabelRec As Label
    Friend WithEvents BtnOk As ClassRemoteControlV2RigButton
    Friend WithEvents BtnCancel As ClassRemoteControlV2RigButton
    Friend WithEvents BtnApply As ClassRemoteControlV2RigButton
    Friend WithEvents TableLayoutPanelChat As TableLayoutPanel
    Friend WithEvents LabelApiUrl As Label
    Friend WithEvents TxtApiUrl As TextBox
    Friend WithEvents LabelApiKey As Label
    Friend WithEvents TxtApiKey As TextBox
    Friend WithEvents LabelApiModel As Label
    Friend WithEvents TxtApiModel As TextBox
    Friend WithEvents LabelApiPrompt As Label
    Friend WithEvents PanelApiPrompt As Panel
    Friend WithEvents TxtApiPrompt As TextBox
    Friend WithEvents BtnDefaultPrompt As ClassRemoteControlV2RigButton
    Friend WithEvents nudRecordingTime As ClassRemoteControlV2Slider
    Friend WithEvents LblVersion As TextBox
    Friend WithEvents tabSelector As ClassRemoteControlV2TabStrip
    Friend WithEvents tabMain As TabControl
    Friend WithEvents tabPageLicense As TabPage
    Friend WithEvents tabPageCompetition As TabPage
    Friend WithEvents tabPageChatAI As TabPage
    Friend WithEvents tabPageTheme As TabPage
    Friend WithEvents tabPageAdvanced As TabPage
    Friend WithEvents cardThemeOptions As ClassRemoteControlV2CardPanel
    Friend WithEvents lblThemeOptionsHeader As Label
    Friend WithEvents lblThemePreset As Label
    Friend WithEvents cmbThemePreset As ComboBox
    Friend WithEvents lblThemePresetDescription As Label
    Friend WithEvents sliderThemeText As ClassRemoteControlV2Slider
    Friend WithEvents sliderThemeMuted As ClassRemoteControlV2Slider
    Friend WithEvents sliderThemeSurfaces As ClassRemoteControlV2Slider
    Friend WithEvents sliderThemeBorders As ClassRemoteControlV2Slider
    Friend WithEvents lblThemeTone As Label
    Friend WithEvents cmbThemeTone As ComboBox
    Friend WithEvents lblThemeAccent As Label
    Friend WithEvents cmbThemeAccent As ComboBox
    Friend WithEvents pnlThemeAccentSwatch As Panel
    Friend WithEvents btnThemeAccentCustom As ClassRemoteControlV2RigButton
    Friend WithEvents lblThemeLiveHint As Label
    Friend WithEvents btnThemeRecommended As ClassRemoteControlV2RigButton
    Friend WithEvents cardThemePreview As ClassRemoteControlV2CardPanel
    Friend WithEvents lblThemePreviewHeader As Label
    Friend WithEvents lblThemePreviewHeading As Label
    Friend WithEvents lblThemePreviewBody As Label
    Friend WithEvents lblThemePreviewMuted As Label
    Friend WithEvents pnlThemePreviewReadout As Panel
End Class
End Namespace
