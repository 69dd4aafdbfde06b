Namespace CW1
Partial Class FormHardwareSettings
    Inherits CW1.ClassRemoteControlV2FormBase

    Friend WithEvents rbSidetoneShapeSine As CW1.ClassRemoteControlV2RadioButton
    Friend WithEvents rbSidetoneShapeSinePlus As CW1.ClassRemoteControlV2RadioButton
    Friend WithEvents rbSidetoneShapeCrisp As CW1.ClassRemoteControlV2RadioButton
    Friend WithEvents rbSidetoneShapeSquare As CW1.ClassRemoteControlV2RadioButton
    Friend WithEvents lblVolumeHeader As Label
    Friend WithEvents lblSpkVol As Label
    Friend WithEvents nudSpkVol As NumericUpDown
    Friend WithEvents lblHpVol As Label
    Friend WithEvents nudHpVol As NumericUpDown
    Friend WithEvents btnVolumeApply As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents lblLineInHeader As Label
    Friend WithEvents swAudioMix As CW1.ClassRemoteControlV2CheckBox
    Friend WithEvents swMixMode As CW1.ClassRemoteControlV2CheckBox
    Friend WithEvents lblMixVol As Label
    Friend WithEvents nudMixVol As NumericUpDown
    Friend WithEvents swMixFilter As CW1.ClassRemoteControlV2CheckBox
    Friend WithEvents lblFilterLowCut As Label
    Friend WithEvents nudFilterLowCut As NumericUpDown
    Friend WithEvents lblFilterHighCut As Label
    Friend WithEvents nudFilterHighCut As NumericUpDown
    Friend WithEvents btnLineInApply As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents lblAudioRoute As Label
    Friend WithEvents cmbAudioRoute As ComboBox
    Friend WithEvents swAudioPaOff As CW1.ClassRemoteControlV2CheckBox
    Friend WithEvents lblAudioPaRuntimeWarn As Label
    Friend WithEvents lblBtHeader As Label
    Friend WithEvents lblBtWifiHint As Label
    Friend WithEvents lblBtStatus As Label
    Friend WithEvents lblBtSerialOnlyHint As Label
    Friend WithEvents nudBtGain As NumericUpDown
    Friend WithEvents btnBtPair As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnBtApply As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnBtShow As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents ttBluetooth As ToolTip
    Friend WithEvents tabBluetooth As TabPage
    Friend WithEvents lblBleHeader As Label
    Friend WithEvents btnBlePair As CW1.ClassRemoteControlV2RigButton

    Friend WithEvents btnBleKick As CW1.ClassRemoteControlV2RigButton

    Friend WithEvents btnBleShow As CW1.ClassRemoteControlV2RigButton

    Friend WithEvents lblBleStatus As Label

    Friend WithEvents lblBleDiag As Label

    Friend WithEvents btnBleBondsClear As CW1.ClassRemoteControlV2RigButton

    Friend WithEvents lblPaddle As Label
    Friend WithEvents lblOrient As Label
    Friend WithEvents lblWpm As Label
    Friend WithEvents lblSwitchpoint As Label
    Friend WithEvents lblSwitchpointDash As Label

    Friend WithEvents btnKeyerApply As CW1.ClassRemoteControlV2RigButton

End Class
End Namespace
