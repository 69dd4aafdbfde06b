' Holds the CW1 form's control fields and one helper that turns the Farnsworth setting into a
' number. Every control is declared WithEvents, so methods can handle its events with a Handles
' clause. SelectedFarnsworthWpm returns that setting as an integer, with 0 meaning the spacing is
' off.
Namespace CW1
Partial Public Class FormRufzXPTX
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>
    ''' Because this field is WithEvents, assigning a new Timer to it moves any Handles-bound
    ''' handlers from the old instance to the new one.
    ''' </summary>
    Friend WithEvents TimerCompetition As Timer
    Friend WithEvents BtnTimeline As ClassRemoteControlV2RigButton
    Friend WithEvents ButtonStart As ClassRemoteControlV2RigButton
    Friend WithEvents BtnMetrics As ClassRemoteControlV2RigButton
    Friend WithEvents ButtonStop As ClassRemoteControlV2RigButton
    Friend WithEvents LabelInstructions As Label
    Friend WithEvents GroupBoxSettings As ClassRemoteControlV2GroupBox
    Friend WithEvents LabelLeaderboardEligibility As Label
    Friend WithEvents cmbWaitTime As ComboBox
    Friend WithEvents LabelWaittime As Label
    Friend WithEvents CmbTimeout As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents ComboBoxFrequency As ComboBox
    Friend WithEvents LabelFrequency As Label
    Friend WithEvents ComboBoxStartWPM As ComboBox
    Friend WithEvents LabelStartWPM As Label
    Friend WithEvents GroupBoxStatus As ClassRemoteControlV2GroupBox
    Friend WithEvents LabelBestSpeedVal As Label
    Friend WithEvents LabelBestSpeed As Label
    Friend WithEvents LabelCurrentSpeedVal As Label
    Friend WithEvents LabelMessage As Label
    Friend WithEvents LabelCurrentSpeed As Label
    Friend WithEvents LabelScoreVal As Label
    Friend WithEvents LabelScore As Label
    Friend WithEvents LabelTimeLeftVal As Label
    Friend WithEvents LabelTimeLeft As Label
    Friend WithEvents GroupBoxInput As ClassRemoteControlV2GroupBox
    Friend WithEvents TextBoxDecoded As TextBox
    Friend WithEvents LabelDL4MM As Label
    Friend WithEvents GroupBoxActions As ClassRemoteControlV2GroupBox
    Friend WithEvents BoxKeyerPanel As ClassBoxKeyerPanel
    Friend WithEvents SliderMinutes As ClassRemoteControlV2Slider
    Friend WithEvents lblDuration As System.Windows.Forms.Label
    Friend WithEvents cmbWPMplus As ComboBox
    Friend WithEvents lblWPMplus As Label
    Friend WithEvents cmbWPMinus As ComboBox
    Friend WithEvents lblWPMinus As Label
    Friend WithEvents cmbSuccessConsecutivePlus As ComboBox
    Friend WithEvents lblSuccessConsecutivePlus As Label
    Friend WithEvents cmbMissesConsecutiveMinus As ComboBox
    Friend WithEvents lblMissesConsecutiveMinus As Label
    Friend WithEvents cmbCallRepeats As ComboBox
    Friend WithEvents lblCallRepeats As Label
    Friend WithEvents chkUseBoxAudio As ClassRemoteControlV2CheckBox
    Friend WithEvents chkStraightKey As ClassRemoteControlV2CheckBox
    Friend WithEvents cmbFarnsworth As ComboBox
    Friend WithEvents lblFarnsworth As Label
    ''' <summary>
    ''' The six column fields below belong to this grid. Declaring them as fields lets code reach a
    ''' column by name instead of by its index.
    ''' </summary>
    Friend WithEvents dgvResults As DataGridView
    Friend WithEvents LnkRunLeaderboard As ClassLeaderboardSummaryLink
    Friend WithEvents colIndex As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colTime As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colCallsign As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colUserInput As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colWpm As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPoints As System.Windows.Forms.DataGridViewTextBoxColumn
    ''' <summary>
    ''' This field is Private WithEvents, so only this class can replace the instance. Replacing it
    ''' detaches Handles-bound handlers from the previous FormDecoding.
    ''' </summary>
    Private WithEvents _decodingForm As FormDecoding

    ''' <summary>
    ''' Returns 0 when nothing is selected or when the item's text is "off" in any letter case.
    ''' Otherwise it converts the item with CInt, so "18" or 18 gives 18. OrElse keeps ToString off
    ''' a null item. If evaluates only the chosen branch, so CInt never receives "off". Any other
    ''' non-numeric item makes CInt throw InvalidCastException.
    ''' </summary>
    Private Function SelectedFarnsworthWpm() As Integer
        Return If(cmbFarnsworth.SelectedItem Is Nothing OrElse
                  String.Equals(cmbFarnsworth.SelectedItem.ToString(), "off", StringComparison.OrdinalIgnoreCase),
                  0,
                  CInt(cmbFarnsworth.SelectedItem))
    End Function

End Class
End Namespace
