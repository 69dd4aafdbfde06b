Namespace CW1
Partial Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents btnKeyerReset As ClassRemoteControlV2RigButton
    Friend WithEvents swCwPolarity As ClassRemoteControlV2CheckBox
    Friend WithEvents swPttPolarity As ClassRemoteControlV2CheckBox
    Friend WithEvents swFarnsworth As ClassRemoteControlV2CheckBox
    Friend WithEvents nudFarnsworth As NumericUpDown
    Friend WithEvents lblWeight As Label
    Friend WithEvents nudWeight As NumericUpDown
    Friend WithEvents lblRatio As Label
    Friend WithEvents nudRatio As NumericUpDown
    Friend WithEvents lblComp As Label
    Friend WithEvents nudComp As NumericUpDown
    Friend WithEvents swWatchdog As ClassRemoteControlV2CheckBox
    Friend WithEvents nudWatchdog As NumericUpDown
    Friend WithEvents lblUltiPriority As Label
    Friend WithEvents cmbUltiPriority As ComboBox
    Friend WithEvents swAutospace As ClassRemoteControlV2CheckBox
    Friend WithEvents lblAnnounceHeader As Label
    Friend WithEvents txtAnnounce As TextBox
    Friend WithEvents btnAnnounce As ClassRemoteControlV2RigButton
    Friend WithEvents swKeyout As ClassRemoteControlV2CheckBox
    Friend WithEvents lblKeyoutWarn As Label
    Friend WithEvents swPtt As ClassRemoteControlV2CheckBox
    Friend WithEvents lblPttWarn As Label
    Friend WithEvents swCwWorldCwPttOut As ClassRemoteControlV2CheckBox
    Friend WithEvents lblPttDelay As Label
    Friend WithEvents nudPttDelay As NumericUpDown
    Friend WithEvents lblPttLead As Label
    Friend WithEvents nudPttLead As NumericUpDown
    Friend WithEvents lbl1stExtension As Label
    Friend WithEvents nud1stExtension As NumericUpDown
    Friend WithEvents btnPttDelayLeadApply As ClassRemoteControlV2RigButton
    Friend WithEvents btnPttApply As ClassRemoteControlV2RigButton
    Friend WithEvents btnPttRx As ClassRemoteControlV2RigButton
    Friend WithEvents lblPttDuration As Label
    Friend WithEvents nudPttDuration As NumericUpDown
    Friend WithEvents swFootswitch As ClassRemoteControlV2CheckBox
    Friend WithEvents lblFsWarn As Label
    Friend WithEvents lblTuneDuration As Label
    Friend WithEvents nudTuneDuration As NumericUpDown
    Friend WithEvents btnTune As ClassRemoteControlV2RigButton
    Friend WithEvents btnTuneOff As ClassRemoteControlV2RigButton
    Friend WithEvents lblKey3 As Label
    Friend WithEvents cmbKey3 As ComboBox
    Friend WithEvents lblKey4 As Label
    Friend WithEvents cmbKey4 As ComboBox
    Friend WithEvents txtMacro1 As TextBox
    Friend WithEvents btnMacro1Set As ClassRemoteControlV2RigButton
    Friend WithEvents btnMacro1Clear As ClassRemoteControlV2RigButton
    Friend WithEvents txtMacro2 As TextBox
    Friend WithEvents btnMacro2Set As ClassRemoteControlV2RigButton
    Friend WithEvents btnMacro2Clear As ClassRemoteControlV2RigButton
    Friend WithEvents lblKey5 As Label
    Friend WithEvents cmbKey5 As ComboBox
    Friend WithEvents lblKey6 As Label
    Friend WithEvents cmbKey6 As ComboBox
    Friend WithEvents txtMacro3 As TextBox
    Friend WithEvents btnMacro3Set As ClassRemoteControlV2RigButton
End Class
End Namespace
