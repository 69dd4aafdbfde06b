Namespace CW1
Partial Class FormContestArena
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents PanelHeader As Panel
    Friend WithEvents LblStyle As Label
    Friend WithEvents CmbStyle As ComboBox
    Friend WithEvents LblMode As Label
    Friend WithEvents CmbMode As ComboBox
    Friend WithEvents LblDuration As Label
    Friend WithEvents CmbDuration As ComboBox
    Friend WithEvents BtnEsm As ClassTrainerConsoleKeycapButton
    Friend WithEvents LblWpm As Label
    Friend WithEvents SegWpm As ClassRemoteControlV2SegmentDisplay
    Friend WithEvents BtnWpmDown As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnWpmUp As ClassTrainerConsoleKeycapButton
    Friend WithEvents LblSerial As Label
    Friend WithEvents SegSerial As ClassRemoteControlV2SegmentDisplay
    Friend WithEvents LblScore As Label
    Friend WithEvents SegScore As ClassRemoteControlV2SegmentDisplay
    Friend WithEvents LblClock As Label
    Friend WithEvents SegClock As ClassRemoteControlV2SegmentDisplay
    Friend WithEvents BtnMacros As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnStartStop As ClassTrainerConsoleKeycapButton
    Friend WithEvents PanelStation As Panel
    Friend WithEvents LblMyCall As Label
    Friend WithEvents TxtMyCall As TextBox
    Friend WithEvents LblMyName As Label
    Friend WithEvents TxtMyName As TextBox
    Friend WithEvents LblMyZone As Label
    Friend WithEvents TxtMyZone As TextBox
    Friend WithEvents LblMyItu As Label
    Friend WithEvents TxtMyItu As TextBox
    Friend WithEvents LblMyNumber As Label
    Friend WithEvents TxtMyNumber As TextBox
    Friend WithEvents LblActivity As Label
    Friend WithEvents NudActivity As NumericUpDown
    Friend WithEvents LblVoices As Label
    Friend WithEvents NudVoices As NumericUpDown
    Friend WithEvents LblInput As Label
    Friend WithEvents PnlInput As Panel
    Friend WithEvents BtnInputPaddle As ClassRemoteControlV2SegmentedRadioButton
    Friend WithEvents BtnInputKeyboard As ClassRemoteControlV2SegmentedRadioButton
    Friend WithEvents LblRit As Label
    Friend WithEvents SegRit As ClassRemoteControlV2SegmentDisplay
    Friend WithEvents BtnRitUp As ClassTrainerConsoleKeycapButton
    Friend WithEvents PanelVfo As Panel
    Friend WithEvents KnobVfo As ClassRemoteControlV2VfoKnob
    Friend WithEvents LblVfo As Label
    Friend WithEvents SegVfo As ClassRemoteControlV2SegmentDisplay
    Friend WithEvents BtnVfoStep As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnVfoUp As ClassRemoteControlV2RigButton
    Friend WithEvents BtnVfoDown As ClassRemoteControlV2RigButton
    Friend WithEvents PnlOpMode As Panel
End Class
End Namespace
