Namespace CW1
Partial Class FormRemoteConnectAuxDevice
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents lblKpaOnlyTitle As Label
    Friend WithEvents barKpaOnlyPwr As ClassRemoteControlV2AmpBargraph
    Friend WithEvents barKpaOnlySwr As ClassRemoteControlV2AmpBargraph
    Friend WithEvents lblKpaOnlyBand As Label
    Friend WithEvents lblKpaOnlyStatus As Label
    Friend WithEvents lblKpaOnlyFault As Label
    Friend WithEvents lblKpaOnlyTemp As Label
    Friend WithEvents btnKpaOnlyOperate As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpaOnlyStandby As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpaOnlyPowerOn As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpaOnlyPowerOff As ClassRemoteControlV2RigButton

    Friend WithEvents lblKatOnlyTitle As Label
    Friend WithEvents lblKatOnlySwr As Label
    Friend WithEvents lblKatOnlyAnt As Label
    Friend WithEvents lblKatOnlyBypass As Label
    Friend WithEvents lblKatOnlyInTune As Label
    Friend WithEvents btnKatOnlyTune As ClassRemoteControlV2RigButton
    Friend WithEvents btnKatOnlyAnt1 As ClassRemoteControlV2RigButton
    Friend WithEvents btnKatOnlyAnt2 As ClassRemoteControlV2RigButton
    Friend WithEvents btnKatOnlyAnt3 As ClassRemoteControlV2RigButton
    Friend WithEvents btnKatOnlyModeAuto As ClassRemoteControlV2RigButton
    Friend WithEvents btnKatOnlyModeMan As ClassRemoteControlV2RigButton
    Friend WithEvents btnKatOnlyModeByp As ClassRemoteControlV2RigButton
    Friend WithEvents btnKatOnlyPowerOn As ClassRemoteControlV2RigButton
    Friend WithEvents btnKatOnlyPowerOff As ClassRemoteControlV2RigButton

    Friend WithEvents tabKpa1500 As TabPage
    Friend WithEvents cardKpa1500Amp As ClassRemoteControlV2CardPanel
    Friend WithEvents cardKpa1500Tuner As ClassRemoteControlV2CardPanel
    Friend WithEvents lblKpa1500AmpTitle As Label
    Friend WithEvents barKpa1500Pwr As ClassRemoteControlV2AmpBargraph
    Friend WithEvents barKpa1500Swr As ClassRemoteControlV2AmpBargraph
    Friend WithEvents lblKpa1500Band As Label
    Friend WithEvents lblKpa1500Status As Label
    Friend WithEvents lblKpa1500Fault As Label
    Friend WithEvents lblKpa1500Temp As Label
    Friend WithEvents lblKpa1500VoltCurrent As Label
    Friend WithEvents btnKpa1500Operate As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpa1500Standby As ClassRemoteControlV2RigButton
    Friend WithEvents lblKpa1500TunerTitle As Label
    Friend WithEvents lblKpa1500TunerSwr As Label
    Friend WithEvents lblKpa1500TunerAnt As Label
    Friend WithEvents lblKpa1500Bypass As Label
    Friend WithEvents lblKpa1500InTune As Label
    Friend WithEvents btnKpa1500Tune As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpa1500Ant1 As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpa1500Ant2 As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpa1500BypOn As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpa1500BypOff As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpa1500PowerOn As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpa1500PowerOff As ClassRemoteControlV2RigButton

    Friend WithEvents cardUbStatus As ClassRemoteControlV2CardPanel
    Friend WithEvents cardUbControl As ClassRemoteControlV2CardPanel
    Friend WithEvents lblUbTitle As Label
End Class
End Namespace
