Namespace CW1
Partial Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents btnMacro3Clear As ClassRemoteControlV2RigButton
    Friend WithEvents txtMacro4 As TextBox
    Friend WithEvents btnMacro4Set As ClassRemoteControlV2RigButton
    Friend WithEvents btnMacro4Clear As ClassRemoteControlV2RigButton
    Friend WithEvents txtOutput As TextBox
    Friend WithEvents PanelLogBottom As Panel
    Friend WithEvents txtLogInput As TextBox
    Friend WithEvents btnLogSend As ClassRemoteControlV2RigButton
    Friend WithEvents MaterialLabel1 As Label
    Friend WithEvents MaterialLabel5 As Label
    Friend WithEvents MaterialLabel3 As Label
    Friend WithEvents MaterialLabel2 As Label
    Friend WithEvents lblBtSwitchConnHint As Label
    Friend WithEvents MaterialLabel7 As Label
    Friend WithEvents MaterialLabel8 As Label
    Friend WithEvents lblBtGainCaption As Label
    Friend WithEvents tabEthernet As TabPage
    Friend WithEvents swEthOnOff As ClassRemoteControlV2CheckBox
    Friend WithEvents lblEthStatus As Label
    Friend WithEvents swEthDhcp As ClassRemoteControlV2CheckBox
    Friend WithEvents txtEthIp As TextBox
    Friend WithEvents txtEthMask As TextBox
    Friend WithEvents txtEthGw As TextBox
    Friend WithEvents txtEthDns As TextBox
    Friend WithEvents btnEthApply As ClassRemoteControlV2RigButton
    Friend WithEvents btnEthShow As ClassRemoteControlV2RigButton
    Friend WithEvents btnEthClear As ClassRemoteControlV2RigButton
    Friend WithEvents lblEthReply As Label
    Friend WithEvents lblEthLiveHeader As Label
    Friend WithEvents txtEthLive As TextBox
    Friend WithEvents lblEthInfo As Label
    Friend WithEvents lblBtS3Notice As Label
    Friend WithEvents lblAudioPaLive As Label
    Friend WithEvents lblAudioKeyHeader As Label
    Friend WithEvents lblAudioKeyRuntimeWarn As Label
    Friend WithEvents swAudioKey As ClassRemoteControlV2CheckBox
    Friend WithEvents lblAudioKeyFreq As Label
    Friend WithEvents nudAudioKeyFreq As NumericUpDown
    Friend WithEvents lblAudioKeyBw As Label
    Friend WithEvents nudAudioKeyBw As NumericUpDown
    Friend WithEvents lblAudioKeyWpm As Label
    Friend WithEvents nudAudioKeyWpm As NumericUpDown
    Friend WithEvents swAudioKeyAfc As ClassRemoteControlV2CheckBox
    Friend WithEvents btnAudioKeyApply As ClassRemoteControlV2RigButton
    Friend WithEvents btnAudioKeyCenter As ClassRemoteControlV2RigButton
    Friend WithEvents btnAudioKeyStatsReset As ClassRemoteControlV2RigButton
    Friend WithEvents lblAudioKeyLive As Label
    Friend WithEvents lblAudioKeyStats As Label
    Friend WithEvents tabS3Board As TabPage
    Friend WithEvents lblS3BoardHeader As Label
    Friend WithEvents lblS3BoardInfo As Label
    Friend WithEvents lblS3UsbHeader As Label
    Friend WithEvents lblS3UsbInfo As Label
    Friend WithEvents lblS3ButtonsHeader As Label
    Friend WithEvents lblS3ButtonsInfo As Label
    Friend WithEvents lblS3LedHeader As Label
End Class
End Namespace
