Namespace CW1
Partial Class FormMorseTrainer
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents SplitMain As SplitContainer
    Friend WithEvents BoxKeyerPanel As ClassBoxKeyerPanel
    Friend WithEvents TlpLeft As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LblLessonTitle As System.Windows.Forms.Label
    Friend WithEvents LblLessonChars As System.Windows.Forms.Label
    Friend WithEvents PnlNewChar As System.Windows.Forms.Panel
    Friend WithEvents LblProgressTitle As System.Windows.Forms.Label
    Friend WithEvents PnlProgress As ClassCharacterProgressPanel
    Friend WithEvents LblConnectionTitle As System.Windows.Forms.Label
    Friend WithEvents LblConnectionStatus As System.Windows.Forms.Label
    Friend WithEvents BtnConnect As ClassRemoteControlV2RigButton
    Friend WithEvents PnlRight As System.Windows.Forms.Panel
    Friend WithEvents FlpTopButtons As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents BtnStartStop As ClassRemoteControlV2RigButton
    Friend WithEvents BtnSettings As ClassRemoteControlV2RigButton
    Friend WithEvents BtnLessons As ClassRemoteControlV2RigButton
    Friend WithEvents BtnAlphabet As ClassRemoteControlV2RigButton
    Friend WithEvents BtnGame As ClassRemoteControlV2RigButton
    Friend WithEvents BtnGameSummit As ClassRemoteControlV2RigButton
    Friend WithEvents NumCharWpm As ClassRemoteControlV2Stepper
    Friend WithEvents NumEffWpm As ClassRemoteControlV2Stepper
    Friend WithEvents NumGroupLength As ClassRemoteControlV2Stepper
    Friend WithEvents LblLandingInfo As System.Windows.Forms.Label
    Friend WithEvents PnlProgressSummary As ClassMorseTrainerProgressCard
    Friend WithEvents FlpAudioControls As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents BtnRepeat As ClassRemoteControlV2RigButton
    Friend WithEvents BtnSkip As ClassRemoteControlV2RigButton
    Friend WithEvents LblPrompt As System.Windows.Forms.Label
    Friend WithEvents LblInputInstruction As System.Windows.Forms.Label
    Friend WithEvents TxtInput As System.Windows.Forms.TextBox
    Friend WithEvents LblKeyingStatus As System.Windows.Forms.Label
    Friend WithEvents LblFeedback As ClassMorsePatternLabel
    Friend WithEvents PnlCopyDiff As ClassTrainerCopyDiffPanel
    Friend WithEvents PnlHistoryRail As ClassTrainerDiffHistoryPanel
    Friend WithEvents PnlKeyingStrip As ClassTrainerKeyingStrip
    Friend WithEvents GrpKeyingTiming As System.Windows.Forms.GroupBox
    Friend WithEvents LblKeyDashes As System.Windows.Forms.Label
    Friend WithEvents PbKeyDashes As System.Windows.Forms.ProgressBar
    Friend WithEvents LblKeyInside As System.Windows.Forms.Label
    Friend WithEvents PbKeyInside As System.Windows.Forms.ProgressBar
    Friend WithEvents LblKeySpeed As System.Windows.Forms.Label
    Friend WithEvents LblKeyUneven As System.Windows.Forms.Label
    Friend WithEvents LblSessionStats As System.Windows.Forms.Label
    Friend WithEvents PnlSessionComplete As ClassRemoteControlV2CardPanel
    Friend WithEvents TlpSessionComplete As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LblSessionCompleteTitle As System.Windows.Forms.Label
    Friend WithEvents LblSessionCompleteSummary As ClassMorsePatternLabel
    Friend WithEvents PnlSessionReport As ClassTrainerSessionReportPanel
    Friend WithEvents FlpSessionButtons As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents BtnSessionContinue As ClassRemoteControlV2RigButton
    Friend WithEvents BtnNextLesson As ClassRemoteControlV2RigButton
    Friend WithEvents BtnDrill As ClassRemoteControlV2RigButton
    Friend WithEvents BtnSessionEnd As ClassRemoteControlV2RigButton
    Friend WithEvents TimerKeyingTimeout As System.Windows.Forms.Timer
End Class
End Namespace
