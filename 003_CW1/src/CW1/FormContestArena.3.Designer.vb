Namespace CW1
Partial Class FormContestArena
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents ChkWaterfall As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkSpots As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkPartial As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkCluster As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkBands As ClassRemoteControlV2CheckBox
    Friend WithEvents LblCrowd As Label
    Friend WithEvents NudCrowd As NumericUpDown
    Friend WithEvents PanelBands As Panel
    Friend WithEvents LblBands As Label
    Friend WithEvents LblCondx As Label
    Friend WithEvents CmbCondx As ComboBox
    Friend WithEvents LblBandLoc As Label
    Friend WithEvents TxtBandLoc As TextBox
    Friend WithEvents LblUtc As Label
    Friend WithEvents LblUtcValue As Label
    Friend WithEvents BtnBand160 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnBand80 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnBand40 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnBand30 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnBand20 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnBand17 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnBand15 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnBand12 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnBand10 As ClassTrainerConsoleKeycapButton
    Friend WithEvents ChkEye As ClassRemoteControlV2CheckBox
    Friend WithEvents PanelEntry As Panel
    Friend WithEvents LblCall As Label
    Friend WithEvents TxtCall As TextBox
    Friend WithEvents LblRstS As Label
    Friend WithEvents TxtRstS As TextBox
    Friend WithEvents LblRstR As Label
    Friend WithEvents TxtRstR As TextBox
    Friend WithEvents LblName As Label
    Friend WithEvents TxtName As TextBox
    Friend WithEvents LblQth As Label
    Friend WithEvents TxtQth As TextBox
    Friend WithEvents LblComment As Label
    Friend WithEvents TxtComment As TextBox
    Friend WithEvents PanelFKeys As FlowLayoutPanel
    Friend WithEvents BtnF1 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF2 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF3 As ClassTrainerConsoleKeycapButton

End Class
End Namespace
