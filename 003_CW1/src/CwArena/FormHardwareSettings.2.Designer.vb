Namespace CwArena
Partial Class FormHardwareSettings
    Inherits CwArena.ClassRemoteControlV2FormBase

    Friend WithEvents rbSidetoneShapeSine As CwArena.ClassRemoteControlV2RadioButton
    Friend WithEvents rbSidetoneShapeSinePlus As CwArena.ClassRemoteControlV2RadioButton
    Friend WithEvents rbSidetoneShapeCrisp As CwArena.ClassRemoteControlV2RadioButton
    Friend WithEvents rbSidetoneShapeSquare As CwArena.ClassRemoteControlV2RadioButton
    Friend WithEvents lblVolumeHeader As Label
    Friend WithEvents lblSpkVol As Label
    Friend WithEvents nudSpkVol As NumericUpDown
    Friend WithEvents lblHpVol As Label
    Friend WithEvents nudHpVol As NumericUpDown
    Friend WithEvents btnVolumeApply As CwArena.ClassRemoteControlV2RigButton
    Friend WithEvents lblLineInHeader As Label
    Friend WithEvents swAudioMix As CwArena.ClassRemoteControlV2CheckBox
    Friend WithEvents swMixMode As CwArena.ClassRemoteControlV2CheckBox
    Friend WithEvents lblMixVol As Label
    Friend WithEvents nudMixVol As NumericUpDown
    Friend WithEvents swMixFilter As CwArena.ClassRemoteControlV2CheckBox
    Friend WithEvents lblFilterLowCut As Label
    Friend WithEvents nudFilterLowCut As NumericUpDown
    Friend WithEvents lblFilterHighCut As Label
    Friend WithEvents nudFilterHighCut As NumericUpDown
    Friend WithEvents btnLineInApply As CwArena.ClassRemoteControlV2RigButton
    Friend WithEvents lblAudioRoute As Label
    Friend WithEvents cmbAudioRoute As ComboBox
    Friend WithEvents swAudioPaOff As CwArena.ClassRemoteControlV2CheckBox
    Friend WithEvents lblAudioPaRuntimeWarn As Label
    Friend WithEvents lblBtHeader As Label
    Friend WithEvents swBluetoothAudio As CwArena.ClassRemoteControlV2CheckBox
    Friend WithEvents lblBtWifiHint As Label
    Friend WithEvents lblBtStatus As Label
    Friend WithEvents lblBtSerialOnlyHint As Label
    Friend WithEvents nudBtGain As NumericUpDown
    Friend WithEvents btnBtPair As CwArena.ClassRemoteControlV2RigButton
    Friend WithEvents btnBtApply As CwArena.ClassRemoteControlV2RigButton
    Friend WithEvents btnBtShow As CwArena.ClassRemoteControlV2RigButton
    Friend WithEvents ttBluetooth As ToolTip
    Friend WithEvents tabBluetooth As TabPage
    Friend WithEvents lblBleHeader As Label
    Friend WithEvents swBle As CwArena.ClassRemoteControlV2CheckBox
    Friend WithEvents btnBlePair As CwArena.ClassRemoteControlV2RigButton

    Friend WithEvents btnBleKick As CwArena.ClassRemoteControlV2RigButton

    Friend WithEvents btnBleShow As CwArena.ClassRemoteControlV2RigButton

    Friend WithEvents lblBleStatus As Label

    Friend WithEvents lblBleDiag As Label

    Friend WithEvents btnBleBondsClear As CwArena.ClassRemoteControlV2RigButton

    Friend WithEvents lblPaddle As Label
    Friend WithEvents cmbPaddle As ComboBox
    Friend WithEvents lblOrient As Label
    Friend WithEvents cmbOrient As ComboBox
    Friend WithEvents lblWpm As Label
    Friend WithEvents nudWpm As NumericUpDown
    Friend WithEvents lblSwitchpoint As Label
    Friend WithEvents nudSwitchpoint As NumericUpDown
    Friend WithEvents lblSwitchpointDash As Label
    Friend WithEvents nudSwitchpointDash As NumericUpDown
    Friend WithEvents swPauseMemory As CwArena.ClassRemoteControlV2CheckBox

    Friend WithEvents btnKeyerApply As CwArena.ClassRemoteControlV2RigButton

End Class
End Namespace
