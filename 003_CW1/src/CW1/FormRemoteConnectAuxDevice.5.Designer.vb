Namespace CW1
Partial Class FormRemoteConnectAuxDevice
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents btnOmPowerOperate As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnOmPowerStandby As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnOmPowerReset As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnOmPowerAntDn As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnOmPowerAntUp As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents tabAcom As TabPage

    Friend WithEvents cardAcomAmp As CW1.ClassRemoteControlV2CardPanel
    Friend WithEvents barAcomPwr As CW1.ClassRemoteControlV2AmpBargraph
    Friend WithEvents barAcomSwr As CW1.ClassRemoteControlV2AmpBargraph
    Friend WithEvents lblAcomBand As Label
    Friend WithEvents lblAcomFreq As Label
    Friend WithEvents lblAcomTemp As Label
    Friend WithEvents lblAcomFault As Label
    Friend WithEvents lblAcomStatus As Label
    Friend WithEvents lblAcomAnt As Label
    Friend WithEvents lblAcomVoltCurrent As Label
    Friend WithEvents btnAcomPower As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnAcomOperate As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnAcomStandby As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnAcomTune As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnAcomReset As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnAcomAntDn As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnAcomAntUp As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents tabDu4000 As System.Windows.Forms.TabPage
    Friend WithEvents cardDuStatus As CW1.ClassRemoteControlV2CardPanel
    Friend WithEvents lblDuTitle As System.Windows.Forms.Label
    Friend WithEvents lblDuPower As System.Windows.Forms.Label
    Friend WithEvents lblDuFrequency As System.Windows.Forms.Label
    Friend WithEvents lblDuSwr As System.Windows.Forms.Label
    Friend WithEvents lblDuMeter As System.Windows.Forms.Label
    Friend WithEvents lblDuTemperature As System.Windows.Forms.Label
    Friend WithEvents lblDuAntenna As System.Windows.Forms.Label
    Friend WithEvents lblDuCat As System.Windows.Forms.Label
    Friend WithEvents lblDuFan As System.Windows.Forms.Label
    Friend WithEvents lblDuFault As System.Windows.Forms.Label
    Friend WithEvents cardDuControl As CW1.ClassRemoteControlV2CardPanel
    Friend WithEvents btnDuPowerOn As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnDuPowerOff As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnDuCatActive As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnDuCatPassive As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents cardDuAntenna As CW1.ClassRemoteControlV2CardPanel
    Friend WithEvents lblDuTuned As System.Windows.Forms.Label
    Friend WithEvents lblDuDirect As System.Windows.Forms.Label
    Friend WithEvents btnDuPos1 As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnDuPos2 As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnDuPos3 As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnDuPos4 As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnDuPos5 As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnDuPos6 As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnDuPos7 As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnDuPos8 As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents btnDuPos9 As CW1.ClassRemoteControlV2RigButton
    Friend WithEvents toolTipStack As ToolTip
    Friend WithEvents tabStackMax As TabPage

    Friend WithEvents cardStackStatus As CW1.ClassRemoteControlV2CardPanel
    Friend WithEvents lblStackTitle As Label
End Class
End Namespace
