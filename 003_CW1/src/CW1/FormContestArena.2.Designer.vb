Namespace CW1
Partial Class FormContestArena
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents BtnOpRun As ClassRemoteControlV2SegmentedRadioButton
    Friend WithEvents BtnOpSp As ClassRemoteControlV2SegmentedRadioButton
    Friend WithEvents LblVfoTx As Label
    Friend WithEvents SegVfoTx As ClassRemoteControlV2SegmentDisplay
    Friend WithEvents LedSplit As ClassTrainerConsoleLed
    Friend WithEvents MeterS As ClassRemoteControlV2AnalogMeter
    Friend WithEvents LedMeterTx As ClassRemoteControlV2Led
    Friend WithEvents ChkVfo As ClassRemoteControlV2CheckBox
    Friend WithEvents BtnRitDown As ClassTrainerConsoleKeycapButton
    Friend WithEvents LblBw As Label
    Friend WithEvents SegBw As ClassRemoteControlV2SegmentDisplay
    Friend WithEvents BtnBwUp As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnBwDown As ClassTrainerConsoleKeycapButton
    Friend WithEvents LblTxDelay As Label
    Friend WithEvents CmbTxDelay As ComboBox
    Friend WithEvents LblAudioOutput As Label
    Friend WithEvents CmbAudioOutput As ComboBox
    Friend WithEvents ChkQrn As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkQrm As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkQsb As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkFlutter As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkLids As ClassRemoteControlV2CheckBox
    Friend WithEvents LblVolume As Label
    Friend WithEvents NudVolume As ClassSuffixNumericUpDown
    Friend WithEvents LblPitch As Label
    Friend WithEvents NudPitch As NumericUpDown
    Friend WithEvents LblSidetoneVolume As Label
    Friend WithEvents NudSidetoneVolume As ClassSuffixNumericUpDown
    Friend WithEvents ChkStraightKey As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkBoxAudio As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkAutoLog As ClassRemoteControlV2CheckBox
    Friend WithEvents LblLevel As Label
    Friend WithEvents CmbLevel As ComboBox
    Friend WithEvents LblMyQth As Label
    Friend WithEvents TxtMyQth As TextBox
    Friend WithEvents LblMyLoc As Label
    Friend WithEvents TxtMyLoc As TextBox
    Friend WithEvents LblMyState As Label
    Friend WithEvents TxtMyState As TextBox
    Friend WithEvents LblMyPower As Label
    Friend WithEvents TxtMyPower As TextBox
    Friend WithEvents LblMyOblast As Label
    Friend WithEvents TxtMyOblast As TextBox
    Friend WithEvents LblMyDok As Label
    Friend WithEvents TxtMyDok As TextBox
    Friend WithEvents ChkPrefill As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkNoise As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkN1MMBridge As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkLogger As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkTx As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkMon As ClassRemoteControlV2CheckBox
End Class
End Namespace
