Namespace CW1
Partial Class FormQsoTrainer
    Inherits System.Windows.Forms.Form

    Friend WithEvents PanelHeader As System.Windows.Forms.Panel
    Friend WithEvents LblStyle As System.Windows.Forms.Label
    Friend WithEvents CmbStyle As System.Windows.Forms.ComboBox
    Friend WithEvents LblLevel As System.Windows.Forms.Label
    Friend WithEvents CmbLevel As System.Windows.Forms.ComboBox
    Friend WithEvents LblMode As System.Windows.Forms.Label
    Friend WithEvents CmbMode As System.Windows.Forms.ComboBox
    Friend WithEvents BtnEsm As ClassTrainerConsoleKeycapButton
    Friend WithEvents LblAudio As System.Windows.Forms.Label
    Friend WithEvents CmbAudio As System.Windows.Forms.ComboBox
    Friend WithEvents LblWpm As System.Windows.Forms.Label
    Friend WithEvents SegWpm As ClassRemoteControlV2SegmentDisplay
    Friend WithEvents BtnWpmDown As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnWpmUp As ClassTrainerConsoleKeycapButton
    Friend WithEvents LblClock As System.Windows.Forms.Label
    Friend WithEvents SegClock As ClassRemoteControlV2SegmentDisplay
    Friend WithEvents BtnMacros As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnStartStop As ClassTrainerConsoleKeycapButton
    Friend WithEvents PanelStation As System.Windows.Forms.Panel
    Friend WithEvents LblMyCall As System.Windows.Forms.Label
    Friend WithEvents TxtMyCall As System.Windows.Forms.TextBox
    Friend WithEvents LblMyName As System.Windows.Forms.Label
    Friend WithEvents TxtMyName As System.Windows.Forms.TextBox
    Friend WithEvents LblMyQth As System.Windows.Forms.Label
    Friend WithEvents TxtMyQth As System.Windows.Forms.TextBox
    Friend WithEvents LblMyZone As System.Windows.Forms.Label
    Friend WithEvents TxtMyZone As System.Windows.Forms.TextBox
    Friend WithEvents LblMyNumber As System.Windows.Forms.Label
    Friend WithEvents TxtMyNumber As System.Windows.Forms.TextBox
    Friend WithEvents LblVolume As System.Windows.Forms.Label
    Friend WithEvents NudVolume As System.Windows.Forms.NumericUpDown
    Friend WithEvents LblSidetoneVolume As System.Windows.Forms.Label
    Friend WithEvents NudSidetoneVolume As System.Windows.Forms.NumericUpDown
    Friend WithEvents ChkStraightKey As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkQrn As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkQrm As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkQsb As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkFlutter As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkEye As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkTx As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkMon As ClassRemoteControlV2CheckBox
    Friend WithEvents LblMyItu As Label
    Friend WithEvents TxtMyItu As TextBox
    Friend WithEvents PanelEntry As System.Windows.Forms.Panel
    Friend WithEvents LblCall As System.Windows.Forms.Label
    Friend WithEvents TxtCall As System.Windows.Forms.TextBox
    Friend WithEvents LblRstS As System.Windows.Forms.Label
    Friend WithEvents TxtRstS As System.Windows.Forms.TextBox
    Friend WithEvents LblRstR As System.Windows.Forms.Label
    Friend WithEvents TxtRstR As System.Windows.Forms.TextBox
    Friend WithEvents LblName As System.Windows.Forms.Label
    Friend WithEvents TxtName As System.Windows.Forms.TextBox
    Friend WithEvents LblQth As System.Windows.Forms.Label
    Friend WithEvents TxtQth As System.Windows.Forms.TextBox
    Friend WithEvents LblComment As System.Windows.Forms.Label
    Friend WithEvents TxtComment As System.Windows.Forms.TextBox
    Friend WithEvents PanelFKeys As Windows.Forms.FlowLayoutPanel
End Class
End Namespace
