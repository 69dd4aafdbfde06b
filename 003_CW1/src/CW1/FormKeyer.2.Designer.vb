Namespace CW1
Partial Class FormKeyer
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents TabSelector As ClassRemoteControlV2TabStrip
    Friend WithEvents TabMain As ClassRemoteControlV2TabHost
    Friend WithEvents TabCw As TabPage
    Friend WithEvents TabVoice As TabPage
    Friend WithEvents TabSettings As TabPage

    Friend WithEvents TlpCwMain As TableLayoutPanel
    Friend WithEvents TlpCwLeft As TableLayoutPanel
    Friend WithEvents LblConnectionTitle As Label
    Friend WithEvents LblConnectionStatus As Label
    Friend WithEvents BtnConnect As ClassRemoteControlV2RigButton
    Friend WithEvents TxtSend As TextBox
    Friend WithEvents BtnSend As ClassRemoteControlV2RigButton
    Friend WithEvents LblCwRouteHint As Label
    Friend WithEvents BtnEnableCwRoute As ClassRemoteControlV2RigButton
    Friend WithEvents LblWpm As Label
    Friend WithEvents FlpWpm As FlowLayoutPanel
    Friend WithEvents BtnWpmMinus As ClassRemoteControlV2RigButton
    Friend WithEvents NumWpm As NumericUpDown
    Friend WithEvents BtnWpmPlus As ClassRemoteControlV2RigButton
    Friend WithEvents LblSidetone As Label
    Friend WithEvents FlpSidetone As FlowLayoutPanel
    Friend WithEvents BtnGainMinus As ClassRemoteControlV2RigButton
    Friend WithEvents NumSidetoneGain As NumericUpDown
    Friend WithEvents BtnGainPlus As ClassRemoteControlV2RigButton
    Friend WithEvents LblFkeysHint As Label
    Friend WithEvents TxtLog As TextBox
    Friend WithEvents TlpMacros As TableLayoutPanel
    Friend WithEvents LblF1 As Label
    Friend WithEvents LblF2 As Label
    Friend WithEvents LblF3 As Label
    Friend WithEvents LblF4 As Label
    Friend WithEvents LblF5 As Label
    Friend WithEvents LblF6 As Label
    Friend WithEvents LblF7 As Label
    Friend WithEvents LblF8 As Label
    Friend WithEvents LblF9 As Label
    Friend WithEvents LblF10 As Label
    Friend WithEvents TxtMacro1 As TextBox
    Friend WithEvents TxtMacro2 As TextBox
    Friend WithEvents TxtMacro3 As TextBox
    Friend WithEvents TxtMacro4 As TextBox
    Friend WithEvents TxtMacro5 As TextBox
    Friend WithEvents TxtMacro6 As TextBox
    Friend WithEvents TxtMacro7 As TextBox
    Friend WithEvents TxtMacro8 As TextBox
    Friend WithEvents TxtMacro9 As TextBox
    Friend WithEvents TxtMacro10 As TextBox
    Friend WithEvents BtnMacro1 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnMacro2 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnMacro3 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnMacro4 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnMacro5 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnMacro6 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnMacro7 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnMacro8 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnMacro9 As ClassRemoteControlV2RigButton
    Friend WithEvents BtnMacro10 As ClassRemoteControlV2RigButton
    Friend WithEvents LblVoiceSource As Label

End Class
End Namespace
