Namespace CW1
Partial Class FormContestArena

    Private components As System.ComponentModel.IContainer
    Friend WithEvents BtnF10 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF11 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF12 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF4 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF5 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF6 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF7 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF8 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnF9 As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnKeyboardSend As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnLogView As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnStation As ClassTrainerConsoleKeycapButton
    Friend WithEvents BtnSummaryView As ClassTrainerConsoleKeycapButton
    Friend WithEvents CmbBand As ComboBox
    Friend WithEvents DgvLog As DataGridView
    Friend WithEvents LblBand As Label
    Friend WithEvents LblKeyboard As Label
    Friend WithEvents LblPaddleDecode As Label
    Friend WithEvents LblPaddleHeard As Label
    Friend WithEvents LblRateAverage As Label
    Friend WithEvents LblRateFive As Label
    Friend WithEvents LblRateQuality As Label
    Friend WithEvents LblRateShort As Label
    Friend WithEvents LblShow As Label
    Friend WithEvents LblStatus As Label
    Friend WithEvents LedBox As ClassTrainerConsoleLed
    Friend WithEvents LedEsm As ClassTrainerConsoleLed
    Friend WithEvents LedRx As ClassTrainerConsoleLed
    Friend WithEvents LedTx As ClassTrainerConsoleLed
    Friend WithEvents LnkRunLeaderboard As ClassLeaderboardSummaryLink
    Friend WithEvents PanelConversation As Panel
    Friend WithEvents PanelKeyboard As Panel
    Friend WithEvents PanelLog As Panel
    Friend WithEvents PanelLogViews As Panel
    Friend WithEvents PanelPaddleDecode As Panel
    Friend WithEvents PanelRates As Panel
    Friend WithEvents PanelShowBar As Panel
    Friend WithEvents PanelStatus As Panel
    Friend WithEvents RateChart As ClassContestRateChart
    Friend WithEvents RtbConversation As RichTextBox
    Friend WithEvents RtbSessionSummary As RichTextBox
    Friend WithEvents SegRateFive As ClassRemoteControlV2SegmentDisplay
    Friend WithEvents SplitterLog As Splitter
    Friend WithEvents TxtKeyboardSend As TextBox
    Friend WithEvents TxtPaddleDecode As TextBox
End Class
End Namespace
