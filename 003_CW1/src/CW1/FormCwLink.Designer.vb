Namespace CW1
Partial Class FormCwLink
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents CmbScenario As ComboBox
    Friend WithEvents LblScenarioDesc As Label
    Friend WithEvents PicScenario As PictureBox
    Friend WithEvents TabSelector As ClassRemoteControlV2TabStrip
    Friend WithEvents Tabs As TabControl
    Friend WithEvents TabLink As TabPage
    Friend WithEvents TabFlex As TabPage
    Friend WithEvents TabK4 As TabPage
    Friend WithEvents TabBox As TabPage
    Friend WithEvents TabStatus As TabPage

    Friend WithEvents LblListenPort As Label
    Friend WithEvents TxtListenPort As TextBox
    Friend WithEvents LblTargetHost As Label
    Friend WithEvents TxtTargetHost As TextBox
    Friend WithEvents LblTargetPort As Label
    Friend WithEvents TxtTargetPort As TextBox
    Friend WithEvents LblAuthKey As Label
    Friend WithEvents TxtAuthKey As TextBox
    Friend WithEvents ChkShowKey As ClassRemoteControlV2CheckBox
    Friend WithEvents LblRemoteTarget As Label
    Friend WithEvents CmbRemoteTarget As ComboBox
    Friend WithEvents BtnSetupStationBox As ClassRemoteControlV2RigButton
    Friend WithEvents LblJbFloor As Label
    Friend WithEvents TxtJbFloor As TextBox

    Friend WithEvents LblMode As Label
    Friend WithEvents CmbMode As ComboBox
    Friend WithEvents LblRelays As Label
    Friend WithEvents TxtRelays As TextBox
    Friend WithEvents LblLinkHint As Label
    Friend WithEvents GrpAddresses As ClassRemoteControlV2GroupBox
    Friend WithEvents TxtAddresses As TextBox
    Friend WithEvents BtnCopyAddresses As ClassRemoteControlV2RigButton
    Friend WithEvents LblFlexHost As Label
    Friend WithEvents TxtFlexHost As TextBox
    Friend WithEvents LblFlexPort As Label
    Friend WithEvents TxtFlexPort As TextBox
    Friend WithEvents LblStation As Label
    Friend WithEvents CmbStation As ComboBox
    Friend WithEvents LblFlexState As Label
    Friend WithEvents ChkFootswitch As ClassRemoteControlV2CheckBox
    Friend WithEvents BtnPtt As ClassRemoteControlV2RigButton
    Friend WithEvents LblPttState As Label
    Friend WithEvents BtnDecoder As ClassRemoteControlV2RigButton
    Friend WithEvents BtnKeyer As ClassRemoteControlV2RigButton
    Friend WithEvents LblK4Host As Label
    Friend WithEvents TxtK4Host As TextBox
    Friend WithEvents LblK4Port As Label
    Friend WithEvents TxtK4Port As TextBox
    Friend WithEvents LblK4Password As Label
    Friend WithEvents TxtK4Password As TextBox
    Friend WithEvents ChkK4ShowPassword As ClassRemoteControlV2CheckBox
    Friend WithEvents LblK4State As Label
    Friend WithEvents ChkK4Footswitch As ClassRemoteControlV2CheckBox

End Class
End Namespace
