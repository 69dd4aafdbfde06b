Namespace CW1
Partial Class FormRemoteConnectAuxDevice
    Inherits CW1.ClassRemoteControlV2FormBase


    Friend WithEvents tabControl1 As ClassRemoteControlV2TabHost
    Friend WithEvents tabSpeExpert As TabPage
    Friend WithEvents tabKpaKat As TabPage
    Friend WithEvents tabKpaOnly As TabPage
    Friend WithEvents tabKatOnly As TabPage
    Friend WithEvents tabUltrabeam As TabPage

    ' ════════════════════════════════════════════════════════════════════
    '  LAYOUT — 6 tabs, device cards
    ' ════════════════════════════════════════════════════════════════════

    ' SPE Expert: amp card with 2 bargraphs, 1 tuner card
    Friend WithEvents cardSpeAmp As ClassRemoteControlV2CardPanel
    Friend WithEvents cardSpeTuner As ClassRemoteControlV2CardPanel

    ' KPA500 + KAT500 single tab, 2 cards
    Friend WithEvents cardKpaKatAmp As ClassRemoteControlV2CardPanel
    Friend WithEvents cardKpaKatTuner As ClassRemoteControlV2CardPanel

    ' Standalone KPA500 / KAT500
    Friend WithEvents cardKpaOnly As ClassRemoteControlV2CardPanel
    Friend WithEvents cardKatOnly As ClassRemoteControlV2CardPanel

    ' ─── SPE Amp card contents ───
    Friend WithEvents lblSpeAmpTitle As Label
    Friend WithEvents barSpePwr As ClassRemoteControlV2AmpBargraph
    Friend WithEvents barSpeSwr As ClassRemoteControlV2AmpBargraph
    Friend WithEvents lblSpeBand As Label
    Friend WithEvents lblSpeStatus As Label
    Friend WithEvents lblSpeFault As Label
    Friend WithEvents lblSpeTemp As Label

    ' ─── SPE Tuner card contents ───
    Friend WithEvents lblSpeTunerTitle As Label
    Friend WithEvents lblSpeTunerSwr As Label
    Friend WithEvents lblSpeTunerAnt As Label
    Friend WithEvents lblSpeBypass As Label
    Friend WithEvents lblSpeInTune As Label
    Friend WithEvents lblSpeRxTx As Label
    Friend WithEvents lblSpeInput As Label

    ' ─── SPE Expert buttons ───
    Friend WithEvents btnSpeOperate As ClassRemoteControlV2RigButton
    Friend WithEvents btnSpeStandby As ClassRemoteControlV2RigButton
    Friend WithEvents btnSpePowerOn As ClassRemoteControlV2RigButton
    Friend WithEvents btnSpeTune As ClassRemoteControlV2RigButton
    Friend WithEvents btnSpeAntNext As ClassRemoteControlV2RigButton
    Friend WithEvents lblSpePwrLevel As Label
    Friend WithEvents btnSpePwrCycle As ClassRemoteControlV2RigButton
    Friend WithEvents btnSpeInput As ClassRemoteControlV2RigButton

    ' ─── KPA500 + KAT500 combined card contents ───
    Friend WithEvents lblKpaKatAmpTitle As Label
    Friend WithEvents barKpaKatPwr As ClassRemoteControlV2AmpBargraph
    Friend WithEvents barKpaKatSwr As ClassRemoteControlV2AmpBargraph
    Friend WithEvents lblKpaKatBand As Label
    Friend WithEvents lblKpaKatStatus As Label
    Friend WithEvents lblKpaKatFault As Label
    Friend WithEvents lblKpaKatTemp As Label
    Friend WithEvents lblKpaKatTunerTitle As Label
    Friend WithEvents lblKpaKatTunerSwr As Label
    Friend WithEvents lblKpaKatTunerAnt As Label
    Friend WithEvents lblKpaKatBypass As Label
    Friend WithEvents lblKpaKatInTune As Label

    ' ─── KPA500 + KAT500 combined buttons (12 total) ───
    Friend WithEvents btnKpaKatOperate As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpaKatStandby As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpaKatPowerOn As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpaKatPowerOff As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpaKatTune As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpaKatAnt1 As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpaKatAnt2 As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpaKatAnt3 As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpaKatModeAuto As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpaKatModeMan As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpaKatModeByp As ClassRemoteControlV2RigButton
    Friend WithEvents btnKpaKatTunerPower As ClassRemoteControlV2RigButton

End Class
End Namespace
