Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormChatSafety
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents LanguageBox As ComboBox
    Friend WithEvents RulesText As Label
    Friend WithEvents ContactText As Label
    Friend WithEvents BlockedTitle As Label
    Friend WithEvents BlockedList As ListBox
    Friend WithEvents UnblockButton As ClassRemoteControlV2RigButton
    Friend WithEvents AcceptButtonControl As ClassRemoteControlV2RigButton
    Friend WithEvents CloseButtonControl As ClassRemoteControlV2RigButton
    Friend WithEvents StatusText As Label

    Private Sub InitializeComponent()
        Me.LanguageBox = New ComboBox With {
            .Location = New Point(436, 56),
            .Size = New Size(164, 28),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        Me.LanguageBox.Items.AddRange(New Object() {"English", "Deutsch"})
        Me.RulesText = New Label With {.Location = New Point(20, 96), .Size = New Size(580, 48)}
        Me.ContactText = New Label With {.Location = New Point(20, 152), .Size = New Size(580, 56)}
        Me.BlockedTitle = New Label With {.Location = New Point(20, 220), .Size = New Size(580, 48)}
        Me.BlockedList = New ListBox With {.Location = New Point(20, 274), .Size = New Size(398, 104), .IntegralHeight = False}
        Me.UnblockButton = New ClassRemoteControlV2RigButton With {.Location = New Point(436, 274), .Size = New Size(164, 36)}
        Me.StatusText = New Label With {.Location = New Point(20, 390), .Size = New Size(580, 48)}
        Me.AcceptButtonControl = New ClassRemoteControlV2RigButton With {.Location = New Point(20, 448), .Size = New Size(342, 38)}
        Me.CloseButtonControl = New ClassRemoteControlV2RigButton With {.Location = New Point(436, 448), .Size = New Size(164, 38)}
        Me.SuspendLayout()
        Me.AutoScaleDimensions = New SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(620, 506)
        Me.Controls.AddRange(New Control() _
            {Me.LanguageBox, Me.RulesText, Me.ContactText, Me.BlockedTitle, Me.BlockedList,
             Me.UnblockButton, Me.StatusText, Me.AcceptButtonControl, Me.CloseButtonControl})
        Me.FormBorderStyle = FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Text = "Chat rules & safety"
        Me.ResumeLayout(False)
    End Sub
End Class
End Namespace
