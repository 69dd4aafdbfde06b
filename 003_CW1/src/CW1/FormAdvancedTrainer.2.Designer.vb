Namespace CW1
    Partial Class FormAdvancedTrainer
        Inherits ClassRemoteControlV2FormBase

        Friend WithEvents SplitMain As SplitContainer
        Friend WithEvents BoxKeyerPanel As ClassBoxKeyerPanel
        Friend WithEvents TlpLeft As TableLayoutPanel
        Friend WithEvents LblStatsTitle As Label
        Friend WithEvents PnlProgress As ClassCharacterProgressPanel
        Friend WithEvents LblConnectionTitle As Label
        Friend WithEvents LblConnectionStatus As Label
        Friend WithEvents BtnConnect As ClassRemoteControlV2RigButton
        Friend WithEvents PnlRight As Panel
        Friend WithEvents FlpTopButtons As FlowLayoutPanel
        Friend WithEvents BtnStartStop As ClassRemoteControlV2RigButton
        Friend WithEvents BtnSettings As ClassRemoteControlV2RigButton
        Friend WithEvents BtnSessions As ClassRemoteControlV2RigButton
        Friend WithEvents BtnAlphabet As ClassRemoteControlV2RigButton
        Friend WithEvents BtnGame As ClassRemoteControlV2RigButton
        Friend WithEvents BtnGameSummit As ClassRemoteControlV2RigButton
        Friend WithEvents NumCharWpm As ClassRemoteControlV2Stepper
        Friend WithEvents NumEffWpm As ClassRemoteControlV2Stepper
        Friend WithEvents NumGroupLength As ClassRemoteControlV2Stepper
        Friend WithEvents ChkLettersOnly As ClassRemoteControlV2CheckBox
        Friend WithEvents LblTrainingTitle As Label
        Friend WithEvents LblLandingInfo As Label
        Friend WithEvents FlpAudioControls As FlowLayoutPanel
        Friend WithEvents BtnRepeat As ClassRemoteControlV2RigButton
        Friend WithEvents BtnSkip As ClassRemoteControlV2RigButton
        Friend WithEvents BtnReveal As ClassRemoteControlV2RigButton
        Friend WithEvents LblPrompt As Label
        Friend WithEvents LblInputInstruction As Label
        Friend WithEvents TxtInput As TextBox
        Friend WithEvents LblKeyingStatus As Label
        Friend WithEvents LblFeedback As Label
        Friend WithEvents PnlCopyDiff As ClassTrainerCopyDiffPanel
        Friend WithEvents PnlHistoryRail As ClassTrainerDiffHistoryPanel
        Friend WithEvents PnlKeyingStrip As ClassTrainerKeyingStrip
        Friend WithEvents LblSessionStats As Label
        Friend WithEvents PnlSessionComplete As ClassRemoteControlV2CardPanel
        Friend WithEvents TlpSessionComplete As TableLayoutPanel
        Friend WithEvents LblSessionCompleteTitle As Label
        Friend WithEvents LblSessionCompleteSummary As Label
        Friend WithEvents PnlSessionReport As ClassTrainerSessionReportPanel
        Friend WithEvents FlpSessionButtons As FlowLayoutPanel
        Friend WithEvents BtnSessionContinue As ClassRemoteControlV2RigButton
        Friend WithEvents BtnDrill As ClassRemoteControlV2RigButton
        Friend WithEvents BtnSessionEnd As ClassRemoteControlV2RigButton
        Friend WithEvents TimerKeyingTimeout As System.Windows.Forms.Timer
        Friend WithEvents SwTextMode As ClassRemoteControlV2CheckBox
        Friend WithEvents LblPromptSourceCaption As Label
        Friend WithEvents CmbPromptSource As ComboBox
        Friend WithEvents LblItemsPerPromptCaption As Label
        Friend WithEvents CmbItemsPerPrompt As ComboBox
        Friend WithEvents LblSelectedTextFile As Label
    End Class
End Namespace
