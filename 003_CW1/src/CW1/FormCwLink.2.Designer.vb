Namespace CW1
Partial Class FormCwLink
    Inherits ClassRemoteControlV2FormBase

    Private components As System.ComponentModel.IContainer

    Friend WithEvents TabB2b As TabPage
    Friend WithEvents LblB2bRole As Label
    Friend WithEvents CmbB2bRole As ComboBox
    Friend WithEvents LblB2bMode As Label
    Friend WithEvents CmbB2bMode As ComboBox
    Friend WithEvents ChkB2bEnable As ClassRemoteControlV2CheckBox
    Friend WithEvents LblB2bTarget As Label
    Friend WithEvents TxtB2bTarget As TextBox
    Friend WithEvents LblB2bTargetPort As Label
    Friend WithEvents TxtB2bTargetPort As TextBox
    Friend WithEvents LblB2bAuth As Label
    Friend WithEvents TxtB2bAuth As TextBox
    Friend WithEvents ChkB2bShowKey As ClassRemoteControlV2CheckBox
    Friend WithEvents LblB2bProf As Label
    Friend WithEvents CmbB2bProf As ComboBox
    Friend WithEvents LblB2bJbMin As Label
    Friend WithEvents TxtB2bJbMin As TextBox
    Friend WithEvents ChkB2bUdp As ClassRemoteControlV2CheckBox
    Friend WithEvents LblB2bUdpInt As Label
    Friend WithEvents CmbB2bUdpInt As ComboBox
    Friend WithEvents BtnB2bApply As ClassRemoteControlV2RigButton
    Friend WithEvents BtnB2bRefresh As ClassRemoteControlV2RigButton
    Friend WithEvents BtnB2bResetStats As ClassRemoteControlV2RigButton
    Friend WithEvents LblB2bWifiState As Label
    Friend WithEvents TxtB2bStatus As TextBox
    Friend WithEvents LblComPort As Label
    Friend WithEvents CmbComPort As ComboBox
    Friend WithEvents ChkEmulatorSidetone As ClassRemoteControlV2CheckBox
    Friend WithEvents LblEmulatorOutput As Label
    Friend WithEvents CmbEmulatorOutput As ComboBox
    Friend WithEvents LblEmulatorVolume As Label
    Friend WithEvents TrkEmulatorSidetone As TrackBar
    Friend WithEvents LblEmulatorVolumeValue As Label
    Friend WithEvents LblBoxState As Label
    Friend WithEvents LblBoxTabHint As Label
    Friend WithEvents LblClientState As Label
    Friend WithEvents LblRtt As Label
    Friend WithEvents LblJb As Label
    Friend WithEvents LblEdges As Label
    Friend WithEvents LblUdp As Label
    Friend WithEvents BtnStatusRefresh As ClassRemoteControlV2RigButton
    Friend WithEvents BtnStatusResetStats As ClassRemoteControlV2RigButton
    Friend WithEvents TxtLog As TextBox
    Friend WithEvents TabAdvanced As TabPage
    Friend WithEvents LblAdvancedHeader As Label
    Friend WithEvents ChkShortcutDesktop As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkShortcutStartup As ClassRemoteControlV2CheckBox
    Friend WithEvents LblAdvancedHint As Label
    Friend WithEvents BtnStart As ClassRemoteControlV2RigButton
    Friend WithEvents LblRunState As Label

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
End Namespace
