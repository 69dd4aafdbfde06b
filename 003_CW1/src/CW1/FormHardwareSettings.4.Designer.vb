Namespace CW1
Partial Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents PanelTop As Panel
    Friend WithEvents btnConnect As ClassRemoteControlV2RigButton
    Friend WithEvents lblStatus As Label
    Friend WithEvents btnRefresh As ClassRemoteControlV2RigButton
    Friend WithEvents lblFirmwareVersion As TextBox
    Friend WithEvents lblMacAddress As TextBox
    Friend WithEvents lblBoardType As TextBox
    Friend WithEvents lblBatteryStatus As Label
    Friend WithEvents lblConnectionHint As Label
    Friend WithEvents tabSelector As ClassRemoteControlV2TabStrip
    Friend WithEvents tabMain As TabControl
    Friend WithEvents tabConnection As TabPage
    Friend WithEvents TlpConnection As TableLayoutPanel
    Friend WithEvents LabelComHw As Label
    Friend WithEvents ComboBoxLocalKeyerComPort As ComboBox
    Friend WithEvents LabelHardwareIP As Label
    Friend WithEvents TxtHardwareIP As TextBox
    Friend WithEvents ChkConnectNetwork As ClassRemoteControlV2CheckBox
    Friend WithEvents btnApplyConnection As ClassRemoteControlV2RigButton
    Friend WithEvents lblConnectionTabHint As Label
    Friend WithEvents tabWifi As TabPage
    Friend WithEvents tabAudio As TabPage
    Friend WithEvents tabKeyer As TabPage
    Friend WithEvents tabPttCw As TabPage
    Friend WithEvents tabMacros As TabPage
    Friend WithEvents tabLog As TabPage
    Friend WithEvents lblWifiStatus As TextBox
    Friend WithEvents lblSsid As Label
    Friend WithEvents cmbWifiSsid As ComboBox
    Friend WithEvents btnWifiScan As ClassRemoteControlV2RigButton
    Friend WithEvents lvWifiScan As ListView
    Friend WithEvents txtWifiPassword As TextBox
    Friend WithEvents swWifiDhcp As ClassRemoteControlV2CheckBox
    Friend WithEvents swWifiIpv6 As ClassRemoteControlV2CheckBox
    Friend WithEvents lblWifiIpv6Caption As Label
    Friend WithEvents txtWifiIpv6 As TextBox
    Friend WithEvents txtWifiIp As TextBox
    Friend WithEvents txtWifiMask As TextBox
    Friend WithEvents txtWifiGw As TextBox
    Friend WithEvents txtWifiDns As TextBox
    Friend WithEvents btnWifiApply As ClassRemoteControlV2RigButton
    Friend WithEvents btnWifiConnect As ClassRemoteControlV2RigButton
    Friend WithEvents btnWifiDisconnect As ClassRemoteControlV2RigButton
    Friend WithEvents btnWifiClear As ClassRemoteControlV2RigButton
    Friend WithEvents swWifiOnOff As ClassRemoteControlV2CheckBox
    Friend WithEvents lblWifiBtHint As Label
    Friend WithEvents lblSidetoneHeader As Label
    Friend WithEvents swSidetone As ClassRemoteControlV2CheckBox
    Friend WithEvents lblSidetoneFreq As Label
    Friend WithEvents nudSidetoneFreq As NumericUpDown
    Friend WithEvents lblSidetoneGain As Label
    Friend WithEvents nudSidetoneGain As NumericUpDown
    Friend WithEvents lblSidetoneMixHp As Label
    Friend WithEvents nudSidetoneMixHp As NumericUpDown
    Friend WithEvents lblSidetoneMixSpk As Label
    Friend WithEvents nudSidetoneMixSpk As NumericUpDown
    Friend WithEvents lblSidetoneRamp As Label
    Friend WithEvents nudSidetoneRamp As NumericUpDown
    Friend WithEvents btnSidetoneApply As ClassRemoteControlV2RigButton
    Friend WithEvents lblSidetoneShape As Label
End Class
End Namespace
