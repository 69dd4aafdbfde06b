Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormChatRoomAccess

    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents RoomLabel As Label

    Friend WithEvents AdminLabel As Label

    Friend WithEvents AdminKey As TextBox

    Friend WithEvents CopyAdmin As ClassRemoteControlV2RigButton

    Friend WithEvents NewAdmin As ClassRemoteControlV2RigButton

    Friend WithEvents StudentLabel As Label

    Friend WithEvents StudentKey As TextBox

    Friend WithEvents CopyStudent As ClassRemoteControlV2RigButton

    Friend WithEvents NewStudent As ClassRemoteControlV2RigButton

    Friend WithEvents RequireKey As ClassRemoteControlV2CheckBox

    Friend WithEvents NoteLabel As Label

    Friend WithEvents EntryLabel As Label

    Friend WithEvents KeyEntry As TextBox

    Friend WithEvents UnlockButton As ClassRemoteControlV2RigButton

    Friend WithEvents StatusLabel As Label

    Friend WithEvents CloseButton As ClassRemoteControlV2RigButton

    Private Sub InitializeComponent()

        RoomLabel = New Label With {
            .Font = New Font("Segoe UI", 15, FontStyle.Bold),
            .AutoEllipsis = True,
            .Location = New Point(24, 60),
            .Size = New Size(552, 46)}
        AdminLabel = New Label With {
            .Text = "Admin key",
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .Location = New Point(24, 114),
            .Size = New Size(260, 24)}
        AdminKey = New TextBox With {
            .ReadOnly = True,
            .AutoSize = False,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Consolas", 22, FontStyle.Bold),
            .TextAlign = HorizontalAlignment.Center,
            .Location = New Point(24, 142),
            .Size = New Size(260, 44)}
        CopyAdmin = New ClassRemoteControlV2RigButton With {
            .Caption = "Copy",
            .Location = New Point(300, 142),
            .Size = New Size(120, 44)}
        NewAdmin = New ClassRemoteControlV2RigButton With {
            .Caption = "New key",
            .Location = New Point(436, 142),
            .Size = New Size(140, 44)}
        StudentLabel = New Label With {
            .Text = "Student key",
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .Location = New Point(24, 208),
            .Size = New Size(260, 24)}
        StudentKey = New TextBox With {
            .ReadOnly = True,
            .AutoSize = False,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Consolas", 22, FontStyle.Bold),
            .TextAlign = HorizontalAlignment.Center,
            .Location = New Point(24, 236),
            .Size = New Size(260, 44)}
        CopyStudent = New ClassRemoteControlV2RigButton With {
            .Caption = "Copy",
            .Location = New Point(300, 236),
            .Size = New Size(120, 44)}
        NewStudent = New ClassRemoteControlV2RigButton With {
            .Caption = "New key",
            .Location = New Point(436, 236),
            .Size = New Size(140, 44)}
        RequireKey = New ClassRemoteControlV2CheckBox With {
            .Text = "Access with key only",
            .Location = New Point(24, 300),
            .Size = New Size(552, 34)}
        NoteLabel = New Label With {
            .Text = "Keep the admin key to manage this room on another device or after everyone leaves. " +
                "With access off, anyone can join; with access on, a key and an updated app are required.",
            .Location = New Point(24, 342),
            .Size = New Size(552, 58)}
        EntryLabel = New Label With {
            .Text = "Admin key",
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .Location = New Point(24, 114),
            .Size = New Size(552, 24)}
        KeyEntry = New TextBox With {
            .UseSystemPasswordChar = True,
            .MaxLength = 5,
            .CharacterCasing = CharacterCasing.Upper,
            .AutoSize = False,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Consolas", 22, FontStyle.Bold),
            .TextAlign = HorizontalAlignment.Center,
            .Location = New Point(24, 142),
            .Size = New Size(260, 44)}
        UnlockButton = New ClassRemoteControlV2RigButton With {
            .Caption = "Unlock admin controls",
            .Location = New Point(300, 142),
            .Size = New Size(276, 44)}
        StatusLabel = New Label With {
            .Location = New Point(24, 414),
            .Size = New Size(342, 52)}
        CloseButton = New ClassRemoteControlV2RigButton With {
            .Caption = "Back to chat",
            .Location = New Point(386, 422),
            .Size = New Size(190, 44)}

        SuspendLayout()

        AutoScaleDimensions = New SizeF(7, 15)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(600, 490)
        Font = New Font("Segoe UI", 9)

        Controls.AddRange(New Control() {
            RoomLabel, AdminLabel, AdminKey, CopyAdmin, NewAdmin,
            StudentLabel, StudentKey, CopyStudent, NewStudent,
            RequireKey, NoteLabel, EntryLabel, KeyEntry,
            UnlockButton, StatusLabel, CloseButton})

        FormBorderStyle = FormBorderStyle.None
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Room settings"

        ResumeLayout(False)

    End Sub

End Class
End Namespace
