Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormAbout
    Inherits ClassRemoteControlV2FormBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        PicLogo = New PictureBox()
        LblAppName = New Label()
        LblTagline = New Label()
        LblVersion = New Label()
        LblBuild = New Label()
        LblCopyright = New Label()
        LnkSupport = New LinkLabel()
        LnkForum = New LinkLabel()
        LnkManual = New LinkLabel()
        LnkShop = New LinkLabel()
        LnkNotices = New LinkLabel()
        BtnClose = New ClassRemoteControlV2RigButton()
        CType(PicLogo, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' PicLogo
        ' 
        PicLogo.BackColor = Color.Transparent
        PicLogo.Location = New Point(28, 54)
        PicLogo.Name = "PicLogo"
        PicLogo.Size = New Size(72, 72)
        PicLogo.SizeMode = PictureBoxSizeMode.Zoom
        PicLogo.TabStop = False
        ' 
        ' LblAppName
        ' 
        LblAppName.AutoSize = True
        LblAppName.Font = New Font("Segoe UI", 30F, FontStyle.Bold, GraphicsUnit.Point)
        LblAppName.Location = New Point(116, 62)
        LblAppName.Name = "LblAppName"
        LblAppName.TabIndex = 0
        LblAppName.Text = "OpenShack"
        ' 
        ' LblTagline
        ' 
        LblTagline.AutoSize = True
        LblTagline.Font = New Font("Segoe UI", 13F, FontStyle.Regular, GraphicsUnit.Point)
        LblTagline.Location = New Point(118, 102)
        LblTagline.Name = "LblTagline"
        LblTagline.TabIndex = 1
        LblTagline.Text = "HamRadio - wherever you are"
        ' 
        ' LblVersion
        ' 
        LblVersion.AutoSize = True
        LblVersion.Font = New Font("Segoe UI", 15F, FontStyle.Bold, GraphicsUnit.Point)
        LblVersion.Location = New Point(28, 140)
        LblVersion.Name = "LblVersion"
        LblVersion.TabIndex = 2
        LblVersion.Text = "Version"
        ' 
        ' LblBuild
        ' 
        LblBuild.AutoSize = True
        LblBuild.Font = New Font("Segoe UI", 11F, FontStyle.Regular, GraphicsUnit.Point)
        LblBuild.Location = New Point(28, 168)
        LblBuild.Name = "LblBuild"
        LblBuild.TabIndex = 3
        LblBuild.Text = ""
        ' 
        ' LblCopyright
        ' 
        LblCopyright.AutoSize = True
        LblCopyright.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LblCopyright.Location = New Point(28, 204)
        LblCopyright.Name = "LblCopyright"
        LblCopyright.TabIndex = 4
        LblCopyright.Text = "(c) 2026 Bradelia GmbH - OpenShack. All rights reserved."
        ' 
        ' LnkSupport
        ' 
        LnkSupport.AutoSize = True
        LnkSupport.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LnkSupport.Location = New Point(28, 232)
        LnkSupport.Name = "LnkSupport"
        LnkSupport.TabIndex = 5
        LnkSupport.TabStop = True
        LnkSupport.Text = "Support: support@radioapp.example"
        ' 
        ' LnkForum
        ' 
        LnkForum.AutoSize = True
        LnkForum.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LnkForum.Location = New Point(28, 274)
        LnkForum.Name = "LnkForum"
        LnkForum.TabIndex = 6
        LnkForum.TabStop = True
        LnkForum.Text = "Support forum: https://forum.radioapp.example"
        ' 
        ' LnkManual
        ' 
        LnkManual.AutoSize = True
        LnkManual.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LnkManual.Location = New Point(28, 302)
        LnkManual.Name = "LnkManual"
        LnkManual.TabIndex = 7
        LnkManual.TabStop = True
        LnkManual.Text = "User manual: https://radioapp.example/manual"
        ' 
        ' LnkShop
        ' 
        LnkShop.AutoSize = True
        LnkShop.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LnkShop.Location = New Point(28, 330)
        LnkShop.Name = "LnkShop"
        LnkShop.TabIndex = 8
        LnkShop.TabStop = True
        LnkShop.Text = "Shop: https://shop.radioapp.example"
        ' 
        ' LnkNotices
        ' 
        LnkNotices.AutoSize = True
        LnkNotices.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point)
        LnkNotices.Location = New Point(28, 358)
        LnkNotices.Name = "LnkNotices"
        LnkNotices.TabIndex = 9
        LnkNotices.TabStop = True
        LnkNotices.Text = "Open-source & third-party licenses"
        ' 
        ' BtnClose
        ' 
        BtnClose.Location = New Point(352, 400)
        BtnClose.Margin = New Padding(4, 6, 4, 6)
        BtnClose.Name = "BtnClose"
        BtnClose.Size = New Size(100, 36)
        BtnClose.TabIndex = 10
        BtnClose.Caption = "Close"
        ' 
        ' FormAbout
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(480, 452)
        Controls.Add(PicLogo)
        Controls.Add(LblAppName)
        Controls.Add(LblTagline)
        Controls.Add(LblVersion)
        Controls.Add(LblBuild)
        Controls.Add(LblCopyright)
        Controls.Add(LnkSupport)
        Controls.Add(LnkForum)
        Controls.Add(LnkManual)
        Controls.Add(LnkShop)
        Controls.Add(LnkNotices)
        Controls.Add(BtnClose)
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        DoubleBuffered = True
        MaximizeBox = False
        Name = "FormAbout"
        Padding = New Padding(3, 46, 3, 3)
        StartPosition = FormStartPosition.CenterParent
        Text = "About"
        CType(PicLogo, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents PicLogo As PictureBox
    Friend WithEvents LblAppName As Label
    Friend WithEvents LblTagline As Label
    Friend WithEvents LblVersion As Label
    Friend WithEvents LblBuild As Label
    Friend WithEvents LblCopyright As Label
    Friend WithEvents LnkSupport As LinkLabel
    Friend WithEvents LnkForum As LinkLabel
    Friend WithEvents LnkManual As LinkLabel
    Friend WithEvents LnkShop As LinkLabel
    Friend WithEvents LnkNotices As LinkLabel
    Friend WithEvents BtnClose As ClassRemoteControlV2RigButton
End Class
End Namespace
