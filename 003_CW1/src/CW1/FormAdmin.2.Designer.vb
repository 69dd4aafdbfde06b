Namespace CW1
Partial Public Class FormAdmin
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents LblNewsListTitle As System.Windows.Forms.Label
    Friend WithEvents LstNews As System.Windows.Forms.ListBox
    Friend WithEvents PnlNewsListBtns As System.Windows.Forms.Panel
    Friend WithEvents BtnNewNews As ClassRemoteControlV2RigButton
    Friend WithEvents BtnDeleteNews As ClassRemoteControlV2RigButton

    Friend WithEvents TlpNewsEditor As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LblNewsTitleCap As System.Windows.Forms.Label
    Friend WithEvents TxtNewsTitle As System.Windows.Forms.TextBox
    Friend WithEvents LblNewsBodyCap As System.Windows.Forms.Label
    Friend WithEvents TxtNewsBody As System.Windows.Forms.TextBox
    Friend WithEvents LblNewsExpiresCap As System.Windows.Forms.Label
    Friend WithEvents DtpNewsExpires As System.Windows.Forms.DateTimePicker
    Friend WithEvents ChkNewsActive As ClassRemoteControlV2CheckBox
    Friend WithEvents BtnSaveNews As ClassRemoteControlV2RigButton
    Friend WithEvents LblSaveNewsStatus As System.Windows.Forms.Label

    Friend WithEvents tabPageVersion As System.Windows.Forms.TabPage
    Friend WithEvents TlpVersion As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LblAppVerCap As System.Windows.Forms.Label
    Friend WithEvents TxtAppVersion As System.Windows.Forms.TextBox
    Friend WithEvents LblFwVerCap As System.Windows.Forms.Label
    Friend WithEvents TxtFirmwareVersion As System.Windows.Forms.TextBox
    Friend WithEvents LblDownloadCap As System.Windows.Forms.Label
    Friend WithEvents TxtDownloadUrl As System.Windows.Forms.TextBox
    Friend WithEvents LblFwUrlCap As System.Windows.Forms.Label
    Friend WithEvents TxtFirmwareUpdateUrl As System.Windows.Forms.TextBox
    Friend WithEvents LblReleaseNotesCap As System.Windows.Forms.Label
    Friend WithEvents TxtReleaseNotes As System.Windows.Forms.TextBox
    Friend WithEvents BtnSaveVersion As ClassRemoteControlV2RigButton
    Friend WithEvents BtnUseBuildVersion As ClassRemoteControlV2RigButton
    Friend WithEvents LblVersionStatus As System.Windows.Forms.Label

    Friend WithEvents tabPageAudit As System.Windows.Forms.TabPage
    Friend WithEvents DgvAudit As System.Windows.Forms.DataGridView
    Friend WithEvents PnlAuditBar As System.Windows.Forms.Panel
    Friend WithEvents BtnRefreshAudit As ClassRemoteControlV2RigButton
    Friend WithEvents LblAuditStatus As System.Windows.Forms.Label

    Friend WithEvents tabPageWebScores As System.Windows.Forms.TabPage
    Friend WithEvents ScWebScores As System.Windows.Forms.SplitContainer
    Friend WithEvents DgvWebScores As System.Windows.Forms.DataGridView
    Friend WithEvents TxtWebScoreDetails As System.Windows.Forms.TextBox
    Friend WithEvents PnlWebScoresBar As System.Windows.Forms.Panel
    Friend WithEvents BtnRefreshWebScores As ClassRemoteControlV2RigButton
    Friend WithEvents BtnDeleteWebScore As ClassRemoteControlV2RigButton
    Friend WithEvents BtnRepublishWebScores As ClassRemoteControlV2RigButton
    Friend WithEvents TxtWebScoreFilter As System.Windows.Forms.TextBox
    Friend WithEvents BtnClearWebScoreFilter As ClassRemoteControlV2RigButton
    Friend WithEvents LblWebScoresStatus As System.Windows.Forms.Label

    Friend WithEvents ScCodesOuter As System.Windows.Forms.SplitContainer
    Friend WithEvents PnlCodesNotes As System.Windows.Forms.Panel
    Friend WithEvents LblCodesNotesCaption As System.Windows.Forms.Label
    Friend WithEvents DgvCodesNotes As System.Windows.Forms.DataGridView
    Friend WithEvents PnlCodesNotesInput As System.Windows.Forms.Panel
    Friend WithEvents TxtNewCodesNote As System.Windows.Forms.TextBox
    Friend WithEvents BtnAddCodesNote As ClassRemoteControlV2RigButton
    Friend WithEvents BtnDelCodesNote As ClassRemoteControlV2RigButton
    Friend WithEvents LblCodesNotesStatus As System.Windows.Forms.Label

    Friend WithEvents ScHardwareOuter As System.Windows.Forms.SplitContainer
    Friend WithEvents PnlHardwareNotes As System.Windows.Forms.Panel
    Friend WithEvents LblHardwareNotesCaption As System.Windows.Forms.Label
    Friend WithEvents DgvHardwareNotes As System.Windows.Forms.DataGridView
    Friend WithEvents PnlHardwareNotesInput As System.Windows.Forms.Panel
End Class
End Namespace
