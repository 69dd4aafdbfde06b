Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FormChatReport
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents PromptText As Label
    Friend WithEvents ReasonLabel As Label
    Friend WithEvents ReasonText As TextBox
    Friend WithEvents DraftText As TextBox
    Friend WithEvents StatusText As Label
    Friend WithEvents MailButton As ClassRemoteControlV2RigButton
    Friend WithEvents CopyButton As ClassRemoteControlV2RigButton
    Friend WithEvents CloseButtonControl As ClassRemoteControlV2RigButton

    Private Sub InitializeComponent()
        Me.PromptText = New Label With {.Location = New Point(20, 58), .Size = New Size(600, 58)}
        Me.ReasonLabel = New Label With {.Location = New Point(20, 126), .Size = New Size(600, 24)}
        Me.ReasonText = New TextBox With {
            .Location = New Point(20, 152),
            .Size = New Size(600, 60),
            .Multiline = True,
            .MaxLength = 1000,
            .ScrollBars = ScrollBars.Vertical}
        Me.DraftText = New TextBox With {
            .Location = New Point(20, 226),
            .Size = New Size(600, 224),
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Vertical}
        Me.StatusText = New Label With {.Location = New Point(20, 462), .Size = New Size(600, 44)}
        Me.MailButton = New ClassRemoteControlV2RigButton With {.Location = New Point(20, 516), .Size = New Size(228, 38)}
        Me.CopyButton = New ClassRemoteControlV2RigButton With {.Location = New Point(262, 516), .Size = New Size(190, 38)}
        Me.CloseButtonControl = New ClassRemoteControlV2RigButton With {.Location = New Point(468, 516), .Size = New Size(152, 38)}
        Me.SuspendLayout()
        Me.AutoScaleDimensions = New SizeF(7.0F, 15.0F)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(640, 574)
        Me.Controls.AddRange(New Control() {
            Me.PromptText, Me.ReasonLabel, Me.ReasonText, Me.DraftText,
            Me.StatusText, Me.MailButton, Me.CopyButton, Me.CloseButtonControl})
        Me.FormBorderStyle = FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Text = "Report"
        Me.ResumeLayout(False)
    End Sub

End Class
End Namespace
