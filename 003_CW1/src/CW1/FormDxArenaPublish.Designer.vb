Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormDxArenaPublish
    Inherits ClassRemoteControlV2FormBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        PnlCard = New ClassRemoteControlV2CardPanel
        LblSummary = New Label
        LblCallsign = New Label
        TxtCallsign = New TextBox
        LblStatus = New Label
        LnkLeaderboard = New LinkLabel
        BtnPublish = New ClassRemoteControlV2RigButton
        BtnCancel = New ClassRemoteControlV2RigButton
        SuspendLayout()
        '
        'PnlCard
        '
        PnlCard.Location = New Point(16, 58)
        PnlCard.Size = New Size(568, 280)
        PnlCard.Controls.AddRange(New Control() {LblSummary, LblCallsign, TxtCallsign, LblStatus, LnkLeaderboard, BtnPublish, BtnCancel})
        '
        'LblSummary
        '
        LblSummary.Location = New Point(20, 16)
        LblSummary.Size = New Size(528, 56)
        LblSummary.Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)
        '
        'LblCallsign
        '
        LblCallsign.Location = New Point(20, 88)
        LblCallsign.Size = New Size(190, 24)
        LblCallsign.Text = "LEADERBOARD CALLSIGN"
        '
        'TxtCallsign
        '
        TxtCallsign.Location = New Point(224, 84)
        TxtCallsign.Size = New Size(210, 29)
        TxtCallsign.Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)
        TxtCallsign.CharacterCasing = CharacterCasing.Upper
        TxtCallsign.MaxLength = 24
        TxtCallsign.TabIndex = 0
        '
        'LblStatus
        '
        LblStatus.Location = New Point(20, 130)
        LblStatus.Size = New Size(528, 72)
        LblStatus.Text = "Publish this score to the world leaderboard, or cancel to keep it local."
        '
        'LnkLeaderboard
        '
        LnkLeaderboard.Location = New Point(20, 226)
        LnkLeaderboard.Size = New Size(242, 28)
        LnkLeaderboard.Text = "View DX Arena leaderboard"
        LnkLeaderboard.TextAlign = ContentAlignment.MiddleLeft
        LnkLeaderboard.TabIndex = 3
        LnkLeaderboard.TabStop = True
        '
        'BtnPublish
        '
        BtnPublish.Location = New Point(278, 220)
        BtnPublish.Size = New Size(136, 40)
        BtnPublish.Caption = "PUBLISH"
        BtnPublish.TabIndex = 1
        '
        'BtnCancel
        '
        BtnCancel.Location = New Point(428, 220)
        BtnCancel.Size = New Size(120, 40)
        BtnCancel.Caption = "CANCEL"
        BtnCancel.TabIndex = 2
        '
        'FormDxArenaPublish
        '
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(600, 354)
        Controls.Add(PnlCard)
        Font = New Font("Segoe UI", 9.0F)
        FormBorderStyle = FormBorderStyle.None
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Publish this run?"
        ResumeLayout(False)
    End Sub

    Friend WithEvents PnlCard As ClassRemoteControlV2CardPanel
    Friend WithEvents LblSummary As Label
    Friend WithEvents LblCallsign As Label
    Friend WithEvents TxtCallsign As TextBox
    Friend WithEvents LblStatus As Label
    Friend WithEvents LnkLeaderboard As LinkLabel
    Friend WithEvents BtnPublish As ClassRemoteControlV2RigButton
    Friend WithEvents BtnCancel As ClassRemoteControlV2RigButton
End Class
End Namespace
